Option Strict Off
Option Explicit On

Imports System.Data.SqlClient
Imports System.Reflection
Imports VELRELIA.Data
Imports VELRELIA.Conversion
Imports VELRELIA.Ressources

Imports Microsoft.Win32

Imports System.Data
Imports System.Windows.Forms
Imports Infragistics.Win
Imports LitJson

''' <summary>
''' Exigences propres à la Région Ile de France (organisme tiers payeur, via module RENMEMEX)
''' </summary>
''' <remarks></remarks>
Partial Public Class CollectiviteIdfRenmemex
    Inherits Collectivite

#Region "Méthodes"

#Region "Constantes"
    ' Variable Shared au niveau de la classe, toujours identique pour toutes les instances de la classe.
    ' Liste des formules par établissement, par première année de fréquentation.
    Private Shared FORMULES_PAR_ETAB_PAR_ANNEE As String()

#End Region


#End Region

#Region "Propagation des données auprès de toutes les COLs spécifiques"
    Public Shared Function IsSynchroRegionRequise() As Boolean
        'Calculer la date du dernier samedi
        Dim dtDernierSamediMatin As Date = VELRELIA.DateHeure.DateHeure.GetDernierLMMJVSD(Now, DayOfWeek.Saturday)

        ' Date.MinValue from this call means no successful synchronisation was ever recorded.
        Dim dteventSuccess As Date = Evenement.GetLastEventSynchroReussie(Acte.Synchro_IdfRenmemex, CType(-1, SousActe))

        'Si l'on n'a pas été au moins au matin du dernier weekend sanctuarisé, il faut effectuer les traiments quotidiens.
        If dteventSuccess = Date.MinValue OrElse dteventSuccess.Date < dtDernierSamediMatin.Date Then
            Return True
        Else
            Return False
        End If


    End Function
    Public Shared Function IsTarifUtilise(Tarif_Id As Integer) As Boolean
        Dim ds As New DataSet

        Dim req As String = "  SELECT Tarif_Id "
        req &= " FROM COL_IdfBaremeTarif "
        ' A tariff counts as used if it appears in either the bareme mapping or the
        ' configuration.
        req &= " WHERE Tarif_Id = " & Tarif_Id
        req &= " UNION "
        req &= " SELECT Tarif_Id "
        req &= " FROM COL_IdfConfig "
        req &= " WHERE Tarif_Id = " & Tarif_Id

        If Not BDD.ExecuteSelect(req, "ConfigIdfRenmemex", ds) Then
            ' On a query error the result is whatever GererRetourErreur returns, not a lookup
            ' result.
            Return GererRetourErreur(BDD.ErrorMessage, True, False)
        End If

        Return ds.Tables("ConfigIdfRenmemex").Rows.Count > 0
    End Function

    ''' <summary>
    ''' retourne la liste des régimes (Payé, gratuitié > charge, gratuité pure et simple)
    ''' </summary>
    ''' <param name="bInclureNull"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ListeRegimeEleve(bInclureNull As Boolean) As ValueList
        Dim sReq As String = ""
        Dim dv As New ValueList

        Cursor.Current = Cursors.WaitCursor

        If bInclureNull Then
            ' The empty entry lets a list be cleared. ORDER BY applies to the whole UNION, so
            ' this row is sorted with the others rather than forced first.
            sReq = "  SELECT Null as Code, '' as Libelle "
            sReq &= " UNION "
        End If
        sReq &= " SELECT Code, Libelle"
        sReq &= " FROM COL_IdfRegimeEleve"
        sReq &= " ORDER BY Code"

        dv = RempliValueList(sReq, "Code", "Libelle")

        Cursor.Current = Cursors.Default

        Return dv
    End Function

    ''' <summary>
    ''' Propage les informations (lignes) de la Région Ile de France (RENMEMEX) vers les tables génériques de Self, Kiosk, ...
    ''' Pour un organisme (collectivité spécifique), on traite toujours une année donnée
    ''' Différents cas :
    ''' - pour tous les établissements
    ''' - pour une liste d'établissements
    ''' </summary>
    ''' <param name="iAnnee"></param>
    ''' <param name="sError"></param>
    ''' <param name="bAfficherMessage"></param>
    ''' <param name="bForcerPropagation"></param>
    ''' <param name="bGererTransaction"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function PropagerInfos(iAnnee As Integer, ByRef sError As String, bAfficherMessage As Boolean, bForcerPropagation As Boolean, bGererTransaction As Boolean) As Boolean
        Dim bOk As Boolean = False
        Dim bTransactionEnCours As Boolean = False
        Dim bBaremesModifies As Boolean
        Dim bNouvellesTranches As Boolean
        Dim bTarifsSelfModifies As Boolean
        Dim bAidesSelfModifiees As Boolean
        Dim bForfaitsDRCModifies As Boolean
        Dim bAidesVariablesDRCModifiees As Boolean
        Try

            ' The rights check comes before any transaction is opened, so a refused user
            ' changes nothing.
            If Not Autorisation.HasAccessAllEtab() Then
                Throw New Exception("Les informations étant communes à tous les établissements, seul un utilisateur autorisé à tous les afficher peut lancer cette propagation." & vbCrLf & vbCrLf &
                                    "Vos droits d'utilisateur ne vous permettent pas d'exécuter cette action.")
            End If

            If bGererTransaction Then
                CommencerTransaction(True)
                bTransactionEnCours = True
            End If

            Dim sEtabs As String = GetListeEtabConcernes(CollectiviteSpecificite.IdfRenmemex)

            ' Au moins un établissement concerné par cette propagation ?
            If sEtabs.Trim().Length = 0 Then
                Throw New Exception("Aucun établissement n'est configuré en lien avec la Région Ile de France.")
            End If


            ' 0 - MODIFICATIONS DES BAREMES ET DES ASSOCIATION DE TRANCHES AUX COLONNES TARIFAIRES SELF
            bBaremesModifies = False
            bNouvellesTranches = False

            ' The baremes step gets its own transaction, committed before the new-tranches
            ' check below. The exception thrown there therefore does not roll back tranches
            ' already added, and they stay available for the user to assign a Self tariff.
            ModifierBaremes(iAnnee, bBaremesModifies, bNouvellesTranches)
            If bGererTransaction Then
                FinirTransaction(True)
                bTransactionEnCours = False
            End If

            ' barèmes ajoutés : bloquant car il faut affecter un tarif Self à la nouvelle tranche !!!
            If bNouvellesTranches Then
                Throw New Exception("De nouvelles tranches de barèmes ont été ajoutées. Veuillez configurer le tarif Self correspondant.")
            End If


            ' 1 - MISE A JOUR DES INFOS RELATIVES à LA REGION 
            If bGererTransaction Then
                CommencerTransaction(True)
                bTransactionEnCours = True
            End If

            VerifierInformationsRegion(iAnnee)

            bTarifsSelfModifies = False
            bAidesSelfModifiees = False
            bForfaitsDRCModifies = False
            bAidesVariablesDRCModifiees = False

            ModifierMontantsTarifsSelf(iAnnee, bTarifsSelfModifies)
            ModifierMontantsAidesSelf(iAnnee, bAidesSelfModifiees)
            ModifierMontantsForfaitsDRC(iAnnee, sEtabs, bForfaitsDRCModifies)
            ModifierMontantsAidesVariablesDRC(iAnnee, sEtabs, bAidesVariablesDRCModifiees)
            ' Forcing happens after the four Modifier calls, so the amounts are still updated
            ' first. Every attribution and recalculation step below then runs even when
            ' nothing changed.
            If bForcerPropagation Then
                bTarifsSelfModifies = True
                bAidesSelfModifiees = True
                bForfaitsDRCModifies = True
                bAidesVariablesDRCModifiees = True
            End If

            ' 1.5 - Tarifs Self
            ' Etape 2 : attribuer les bons tarifs self en fonction des tranches.
            ' Etape préalable : vérifier qu'il ne reste aucune tranche non attribuée. Car sinon pas de tarif à lui associer -> modifier les barèmes
            VerifierTranchesAttribuees()
            ' Bareme changes alone are enough to redo both Self attributions, since students
            ' may have moved to another tranche.
            If bBaremesModifies OrElse bTarifsSelfModifies Then
                AttribuerTarifsSelf(iAnnee, sEtabs)
            End If

            If bBaremesModifies OrElse bAidesSelfModifiees Then
                AttribuerAidesSelf(iAnnee, sEtabs)
            End If

            ' 5 - Droits aux aides (forfait, cantine)
            If bBaremesModifies OrElse bForfaitsDRCModifies OrElse bAidesVariablesDRCModifiees Then
                RecalculerTrimestresDRC(iAnnee, sEtabs)
            End If

            ' La transaction de ce processus est close.
            If bGererTransaction Then
                FinirTransaction(True)
                bTransactionEnCours = False
            End If

            bOk = True
        Catch ex As Exception
            ' sError is written only on failure; on success the caller's value is left
            ' untouched.
            sError = "Erreur lors de la propagation des informations de la Région Ile de France (RENMEMEX)." & vbCrLf & vbCrLf & "Détails :" & vbCrLf & ex.Message
            If bAfficherMessage Then
                MessageBox.Show(sError, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            ' Only a transaction opened by this call is rolled back. When bGererTransaction is
            ' False, the caller owns the transaction and must roll it back itself.
            If bGererTransaction AndAlso bTransactionEnCours Then
                Try
                    AnnulerTransaction(True)
                Catch exTransaction As Exception
                    If bAfficherMessage Then
                        MessageBox.Show(exTransaction.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                End Try
            End If
        End Try
        Return bOk

    End Function

    ''' <summary>
    ''' Vide les dossiers des élèves de l'établissement (ou de tous les établissements concernés si iEtabId &lt; 1)
    ''' puis propage de nouveau les informations de la Région Ile de France.
    ''' </summary>
    ''' <remarks></remarks>
    Public Shared Function RazDossiersIdfRenmemex(iEtabId As Integer) As Boolean
        Dim bOk As Boolean = False
        Dim sResultat As String = ""
        Dim sError As String = ""
        Dim bTransactionEnCours As Boolean = False
        Try
            If Not Autorisation.HasAccessAllEtab() Then
                Throw New Exception("Les informations étant communes à tous les établissements, seul un utilisateur autorisé à tous les afficher peut lancer cette propagation." & vbCrLf & vbCrLf &
                                    "Vos droits d'utilisateur ne vous permettent pas d'exécuter cette action.")
            End If

            Dim iAnnee As Integer
            ' The school year is named after the calendar year it starts in. With a start
            ' month of 9, a run in month 3 of year N uses N-1, and a run in month 9 uses N.
            If Now.Month >= ListParametre("MoisDebutAnneeSco").Parametre_Valeur Then
                iAnnee = Now.Year
            Else
                iAnnee = Now.Year - 1
            End If


            ' ###################################################################################
            ' Propagation des informations avant RAZ des dossiers
            ' ###################################################################################
            Dim sBackup As String = "AvantRenmemexRAZDossiers_" & Now.ToString("yyyy-MM-dd HH_mm_ss")
            ' Lets pending UI messages run before the backup, which may take a while.
            Application.DoEvents()
            ' The backup is taken before the first propagation, so it holds the state before
            ' any change made by this procedure.
            DataBase.SaveBDDDansTemp(sBackup)


            ' This first propagation opens and closes its own transactions, shows no message
            ' and is not forced. It runs before the outer transaction below, so its changes
            ' stay even if the emptying later fails.
            If Not PropagerInfos(iAnnee, sError, False, False, True) Then
                Throw New Exception(sError)
            End If


            ' One transaction covers the emptying of every establishment and the second
            ' propagation. A failure anywhere undoes all of them together.
            CommencerTransaction(True)
            bTransactionEnCours = True

            Dim sEtabs As String
            sEtabs = CStr(iEtabId)
            ' An id below 1 means every establishment linked to the Region.
            If iEtabId < 1 Then
                sEtabs = GetListeEtabConcernes(CollectiviteSpecificite.IdfRenmemex)
            End If


            ' Au moins un établissement concerné par cette propagation ?
            If sEtabs.Trim().Length = 0 Then
                Throw New Exception("Aucun établissement n'est configuré en lien avec la Région Ile de France.")
            End If

            ' For iAnnee N this gives "N/N+1". The text only appears in messages and event
            ' labels.
            Dim sAnneeSco As String = iAnnee & "/" & (iAnnee + 1)
            Dim dsASupp As DataSet

            For Each sEtab As String In sEtabs.Split(",")
                Dim iEtab As Integer = CInt(sEtab)

                If sResultat.Length > 0 Then
                    sResultat &= vbCrLf & vbCrLf
                End If
                sResultat &= ListEtabConfig(iEtab).Etab_Nom & " : "

                ' Récupère tous les dossiers qui doivent etre supprimés
                Dim iDossiersASupprimerCpt As Integer = 0
                ' Passing -1 as the school year skips both exclusions in the query, so every
                ' qualifying dossier of the establishment is emptied, including students
                ' already enrolled this year.
                dsASupp = GetDossiersElevesASupprimer(-1, iEtab, iAnnee, sError)
                If IsNothing(dsASupp) Then
                    Throw New Exception(sError)
                End If


                ' POUR EVITER LES PROBLEMES DE SUPPRESSION D'INSCRIPTION LIEE A DES FICHES FINANCIERES
                ' ON VIDE LES DOSSIERS PLUTOT QUE DE LES SUPPRIMER.
                ' ON GERE LES DROITS ENSUITE PAR PROPAGATION DES INFOS

                For Each drASupp As DataRow In dsASupp.Tables(0).Rows
                    If Not AppliquerInscriptionVide(drASupp("Hote_Id"), sAnneeSco) Then
                        Throw New Exception("Erreur lors du vidage du dossier de l'élève " & CStr(drASupp("Hote_Id")) & ".")
                    End If

                    iDossiersASupprimerCpt += 1
                Next

                sResultat &= iDossiersASupprimerCpt & " dossiers d'élèves '" & sAnneeSco & "' vidés avec succès."
            Next

            ' #########################################################################################
            ' Propagation des infos
            ' Car la RAZ entraine la suppression des droits ajoutées par la propagation
            ' #########################################################################################
            If Not PropagerInfos(iAnnee, sError, False, True, False) Then
                Throw New Exception(sError)
            End If

            FinirTransaction(True)
            bTransactionEnCours = False

            bOk = True

        Catch ex As Exception
            ' sResultat keeps the per-establishment lines already built, with the error
            ' appended after them.
            sResultat &= ex.Message
            If bTransactionEnCours Then
                Try
                    AnnulerTransaction(True)
                Catch

                End Try
            End If
        End Try

        Try
            ' The event is recorded for success and failure alike. A logging error is ignored
            ' so that the summary below is still shown.
            Evenement.SetEvenSynchro(Acte.Synchro_IdfRenmemex_RazTranche, bOk, sResultat, Now, CType(-1, SousActe))
        Catch
        End Try

        ' The summary is always shown; only its icon depends on the outcome.
        MessageBox.Show(sResultat, Application.ProductName, MessageBoxButtons.OK, IIf(bOk, MessageBoxIcon.Information, MessageBoxIcon.Error))

        Return bOk
    End Function

    ''' <summary>
    ''' Méthode utilise ponctuellement pour effectuer une affectation (l'affectation automatique des tarifs ayant été codée tardivement)
    ''' </summary>
    ''' <param name="Hote_Id"></param>
    ''' <remarks></remarks>
    Public Shared Sub AttribuerTarifSelf(Hote_Id As Integer)
        Dim ds As New DataSet
        ' -1 stands for "no tariff mapped to the bareme" and "no current Self tariff"
        ' respectively. This keeps the comparison below free of nulls.
        Dim req As String = "  SELECT COALESCE(COL_IdfBaremeTarif.Tarif_Id, -1) AS NewTarif, COALESCE(TarifEleve.Tarif_Id, -1) AS OldTarif "
        req &= " FROM COL_IdfRegimeEleveRegime "
        req &= "   INNER JOIN TSF_Hote ON TSF_Hote.Regime_Id = COL_IdfRegimeEleveRegime.Regime_Id "
        req &= "   INNER JOIN TSF_HoteInfos ON TSF_Hote.HoteInfos_Id = TSF_HoteInfos.HoteInfos_Id "
        req &= "   LEFT JOIN TSC_Bareme ON TSC_Bareme.Bareme_Id = TSF_HoteInfos.Bareme_Id "
        req &= "   LEFT JOIN COL_IdfBaremeTarif ON TSC_Bareme.Bareme_Id = COL_IdfBaremeTarif.Bareme_Id "
        ' Only tariffs of application 1 count as the student's current tariff.
        req &= "   LEFT JOIN (SELECT Tarif_Id, Hote_Id FROM TSC_HoteTarif INNER JOIN TSC_Tarif USING (Tarif_Id) WHERE TSC_Tarif.Appli_Id = " & 1 & ") AS TarifEleve ON TSF_Hote.Hote_Id = TarifEleve.Hote_Id "
        req &= " WHERE TSF_Hote.Hote_Id = " & Hote_Id
        req &= "   AND TSF_Hote.Hote_Mode IN (" & 0 & ", " & 2 & ") "
        req &= "   AND TSF_Hote.Hote_Elecom IN (" & 0 & ", " & 2 & ") "

        If Not BDD.ExecuteSelect(req, "Hote", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' No row means the student's regime is not mapped in COL_IdfRegimeEleveRegime or the
        ' mode filters exclude them; nothing is changed then.
        If ds.Tables("Hote").Rows.Count <> 0 Then
            ' Only the first row is used if the joins return several.
            Dim iTarifId As Integer = ds.Tables("Hote").Rows(0)("NewTarif")

            ' A bareme with no mapped tariff falls back to the configured default tariff.
            If iTarifId = -1 Then
                iTarifId = GetConfigTarif()
            End If

            ' The tariff is written only when it differs, so rerunning leaves unchanged
            ' students untouched.
            If iTarifId <> ds.Tables("Hote").Rows(0)("OldTarif") Then
                If Not Hote.ModifierTarifSelf(Hote_Id, iTarifId, False) Then
                    Throw New Exception(BDD.ErrorMessage)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Applique les nouveautés de l'année N+1 au dossier de l'élève 
    ''' et propage les informations de foyer aux créances suivantes dans l'année scolaire en cours. 
    ''' </summary>
    ''' <param name="drInscription"></param>
    ''' <param name="bModifierDivision"></param>
    ''' <param name="bModifierQualite"></param>
    ''' <returns>vrai si l'opération s'est bien déroulée</returns>
    ''' <remarks></remarks>
    Private Shared Function AppliquerInscription(drInscription As DataRow, bModifierDivision As Boolean, bModifierQualite As Boolean, dtQualite As DataTable, sAnneeSco As String) As Boolean
        Dim bOk As Boolean = False
        Try

            ' inutilisé lorsque ne sont pas renseigné
            Dim sDivision As String
            Dim iRegimeId As Integer

            Dim iHoteId As Integer = drInscription("Hote_Id")

            ' Récupère les données en base du dossier de l'élève avant application

            ' Récupère le Id du foyer de l'élève 
            ' Remarque: Lorsque le parent est actif, sont id est différent (corresponds au même foyer)
            Dim iFoyerActuel As Bareme.InfosFoyer = Bareme.GetInfosFoyerTS(iHoteId)

            Dim iNewFoyer As Bareme.InfosFoyer


            ' COLONNES DE BAREME
            iNewFoyer.iRevenuFiscal = -1
            iNewFoyer.iNbEnfantsCharge = -1
            iNewFoyer.bInfosFoyerForcees = False
            iNewFoyer.sTypeJustQf = ""
            iNewFoyer.sNomUtilisateur = ""
            iNewFoyer.sPrenomUtilisateur = ""
            iNewFoyer.sStatut = ""
            iNewFoyer.iBaremeId = -1

            ' ###############################################################################################"
            ' Récupérer toutes les infos nécessaires pour enregistrer leur nouvelle colonne tarif en base


            sDivision = VELRELIA.Conversion.Convert.SiDbNull(drInscription("Inscription_Division"), RetourDbNull.Chaine)

            ' Champ obligatoire       

            iRegimeId = VELRELIA.Conversion.Convert.SiDbNull(drInscription("Inscription_Regime"), RetourDbNull.Numerique)


            ' TEST : Qu'elles aient été modifiées ne change rien.
            ' Le problème étant que la Région modifie souvent les barèmes. Les élèves sont donc repassés à zéro. Ce qui déclanche l'envoi d'une nouvelle notif.
            ' Comme il n'y a pas de lien entre les 2 tables, aucun moyen de savoir s'il faut corriger les infos foyer ou pas. Elles ne sont du coup pas correctement recorrigées.
            If Not IsDBNull(drInscription("HoteInscription_Nb_Enfants_Charge")) Then
                iNewFoyer.iNbEnfantsCharge = drInscription("HoteInscription_Nb_Enfants_Charge")
            End If
            If Not IsDBNull(drInscription("HoteInscription_Revenu_Fiscal")) Then
                iNewFoyer.iRevenuFiscal = drInscription("HoteInscription_Revenu_Fiscal")
            End If
            iNewFoyer.bInfosFoyerForcees = VELRELIA.Conversion.Convert.SiDbNull(drInscription("HoteInscription_Infos_Foyer_Forcees"), RetourDbNull.vrai)

            Dim sNumEcole As String = ""
            Dim iAnnee As Integer = 0
            Dim iNiveau As Integer = 0

            ' Récupère l'Id du bareme
            iNewFoyer.iBaremeId = GetBaremeIdFromBaremeLibOuEquivalent(drInscription("HoteInscription_TrancheTarif"), sNumEcole, iAnnee, iNiveau)

            If iNewFoyer.iBaremeId < 1 Then
                Throw New Exception("Erreur lors de la recherche de l'identifiant de la tranche '" & drInscription("HoteInscription_TrancheTarif") & "'.")
            End If

            ' Champ obligatoiore
            iNewFoyer.sTypeJustQf = VELRELIA.Conversion.Convert.SiDbNull(drInscription("HoteInscription_TypeJustQf"), RetourDbNull.Chaine)

            iNewFoyer.sStatut = VELRELIA.Conversion.Convert.SiDbNull(drInscription("HoteInscription_Statut"), RetourDbNull.Chaine)

            ' Champs 'Nom Participant' et 'Prénom Participant' 
            ' Si participant n'est pas le responsable 
            iNewFoyer.sNomUtilisateur = VELRELIA.Conversion.Convert.SiDbNull(drInscription("HoteInscription_Nom_Utilisateur"), RetourDbNull.Chaine)
            iNewFoyer.sPrenomUtilisateur = VELRELIA.Conversion.Convert.SiDbNull(drInscription("HoteInscription_Prenom_Utilisateur"), RetourDbNull.Chaine)
            ' on ne met pas à jour la civilité. On met seulement le nom et le prénom.

            ' ##############################################################################################################
            ' Enregistre les nouvelles colonnes dans la base
            ' ##############################################################################################################

            ' 2 - Modification de la division
            If sDivision.Length > 0 AndAlso bModifierDivision Then
                Hote.ModifierDivision(iHoteId, sDivision, True)
            End If

            ' 3 - Modification du régime
            If bModifierQualite Then
                Hote.ModifierRegime(iHoteId, iRegimeId, dtQualite, True)
            End If

            ' 5 et 6 - Modifications des données de foyer et correction des droits aux aides
            Bareme.ModifierInfosFoyerTSEtCorrigerDroitsAuxAidesSelfABareme(iHoteId, iNewFoyer)

            ' ##########################################################################################################
            ' Créances suivantes (dans l'année en cours)

            Dim sIdAttributaires As String = DRC.GetCreancesSuivantesDansAnneeScolaire(iHoteId, -1, True)
            If Not sIdAttributaires = Nothing AndAlso sIdAttributaires.Trim.Length > 0 Then
                For Each sIdAttributaire As String In sIdAttributaires.Split(",".ToCharArray)
                    ' A non-numeric id throws here and ends in the message below with a False
                    ' result.
                    Dim iCreanceId As Integer = Integer.Parse(sIdAttributaire.Trim)

                    ' MODIFICATION DE LA DIVISION LIEE A UN DROIT DU DOSSIER
                    ' pour affectation du droit
                    If sDivision.Length > 0 AndAlso bModifierDivision Then
                        DRC.ModifierDivisionCreance(sDivision, iCreanceId, True)
                    End If

                    ' MODIFICATION DU DROIT lié à une créance  
                    ' Modifie les données de foyer de la créances
                    DRC.PropagerInfosFoyerVersCreance(iNewFoyer, iCreanceId)

                Next
            End If

            ' The event is written only after every update above succeeded.
            Evenement.SetEvenFiche(iHoteId, Acte.Synchro_IdfRenmemex_AppliquerInscription, "Inscription '" & sAnneeSco & "' appliquée avec succès.")

            bOk = True

        Catch ex As Exception
            ' Errors are shown here and not rethrown. Callers only see False, and rolling back
            ' is up to them.
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return bOk
    End Function
    ''' <summary>
    ''' Resets the student's household data to the "not provided" values (bareme -1) and pushes
    ''' that reset to the later creances of the school year. Returns False after showing its own
    ''' message on error.
    ''' </summary>
    Private Shared Function AppliquerInscriptionVide(Hote_Id As Integer, sAnneeSco As String) As Boolean

        Dim bOk As Boolean = False
        Try

            ' Récupère les données en base du dossier de l'élève avant application

            ' Récupère le Id du foyer de l'élève 
            ' Remarque: Lorsque le parent est actif, sont id est différent (corresponds au même foyer)
            Dim iFoyerActuel As Bareme.InfosFoyer = Bareme.GetInfosFoyerTS(Hote_Id)

            Dim iNewFoyer As New Bareme.InfosFoyer

            ' COLONNES DE BAREME
            iNewFoyer.iRevenuFiscal = -1
            iNewFoyer.iNbEnfantsCharge = -1
            iNewFoyer.bInfosFoyerForcees = False
            iNewFoyer.sTypeJustQf = ""
            iNewFoyer.sNomUtilisateur = ""
            iNewFoyer.sPrenomUtilisateur = ""
            iNewFoyer.sStatut = ""
            iNewFoyer.iBaremeId = -1

            ' The same household update as a real inscription, with every field empty. The
            ' rights corrections are left to the propagation that follows.
            Bareme.ModifierInfosFoyerTSEtCorrigerDroitsAuxAidesSelfABareme(Hote_Id, iNewFoyer)

            ' ##########################################################################################################
            ' Créances suivantes (dans l'année en cours)
            Dim sIdAttributaires As String = DRC.GetCreancesSuivantesDansAnneeScolaire(Hote_Id, -1, True)
            If Not sIdAttributaires = Nothing AndAlso sIdAttributaires.Trim.Length > 0 Then
                For Each sIdAttributaire As String In sIdAttributaires.Split(",".ToCharArray)
                    Dim iCreanceId As Integer = Integer.Parse(sIdAttributaire.Trim)

                    ' MODIFICATION DU DROIT lié à une créance  
                    ' Modifie les données de foyer de la créances
                    DRC.PropagerInfosFoyerVersCreance(iNewFoyer, iCreanceId)

                Next
            End If

            ' Logged only once the household and every creance were reset.
            Evenement.SetEvenFiche(Hote_Id, Acte.Synchro_IdfRenmemex_AppliquerInscription, "Inscription '" & sAnneeSco & "' non renseigné donc dossier actuel supprimé.")

            bOk = True

        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return bOk
    End Function


    ''' <summary>
    ''' Retourne les dossiers des élèves de l'établissement (non supprimés, hors divisions sortantes, avec un type de justificatif de QF) à vider.
    ''' Si iAnneeScoId est renseigné, exclut les élèves inscrits sur cette année scolaire 
    ''' et ceux ayant eu une création de droit aux aides depuis le 1er août de l'année en cours.
    ''' </summary>
    ''' <param name="iAnnee2"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function GetDossiersElevesASupprimer(iAnneeScoId As Integer, Etab_Id As Integer, iAnnee2 As Integer, ByRef sError As String) As DataSet
        Dim ds As New DataSet("DossiersElevesASupprimer")
        Try

            Dim req As String = "  SELECT TSF_Hote.Hote_Id "
            req &= " FROM TSF_HoteInfos "
            req &= "   INNER JOIN TSF_Hote ON TSF_Hote.HoteInfos_Id = TSF_HoteInfos.HoteInfos_Id "
            req &= "   INNER JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id "
            ' Only dossiers with a non-empty QF justification type are considered; others are
            ' never emptied.
            req &= " WHERE (HoteInfos_TypeJustQf IS NOT NULL AND LENGTH(HoteInfos_TypeJustQf) > 0) "
            req &= "   AND TSF_Division.Division_Sortante = False "
            req &= "   AND Hote_Supprime = False "
            req &= "   AND TSF_Hote.Etab_Id = " & Etab_Id
            req &= "   AND Hote_Elecom IN (" & 0 & "," & 2 & ")"

            ' Both exclusions apply only when a school year id is given; -1 skips them.
            If iAnneeScoId > -1 Then
                req &= "   AND TSF_Hote.Hote_Id NOT IN ("
                req &= "            SELECT HI.Hote_Id"
                req &= "            FROM TSF_HoteInscription HI "
                req &= "              INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = HI.Hote_Id "
                req &= "            WHERE Etab_Id = " & Etab_Id
                req &= "              AND AnneeSco_Id = " & iAnneeScoId
                req &= "            )"


                req &= "   AND TSF_Hote.Hote_Id NOT IN ("
                req &= "            SELECT DISTINCT TSF_EventFiche.Hote_Id"
                req &= "            FROM TSF_EventFiche "
                req &= "              INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSF_EventFiche.Hote_Id "
                req &= "              INNER JOIN TSF_HoteInfos ON TSF_Hote.HoteInfos_Id = TSF_HoteInfos.HoteInfos_Id "
                req &= "              INNER JOIN TSC_Bareme ON TSC_Bareme.Bareme_Id = TSF_HoteInfos.Bareme_Id "
                ' The ::date cast drops the time, so events on the bound day itself are
                ' included.
                req &= "            WHERE EventFiche_Date_Heure::date >= " & ToDateBDD(New Date(Now.Year, 8, 1))
                req &= "              AND EventFiche_Acte = " & 817
                req &= "              AND TSF_Hote.Etab_Id = " & Etab_Id
                req &= "            )"

            End If


            If Not BDD.ExecuteSelect(req, "DossiersElevesASupprimer", ds, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

        Catch ex As Exception
            ' Nothing signals failure to the caller, with sError already filled and the
            ' message already shown.
            ds = Nothing
            sError = "Erreur lors de la préparation des dossier élèves à supprimer." & vbCrLf & vbCrLf & "Détails :" & vbCrLf & ex.Message
            MessageBox.Show(sError, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Return ds
    End Function

    ''' <summary>
    ''' Retourne s'il faut appliquer la formule demandée pour tarifer la restauration des élèves de l'établissement en regard de l'année scolaire actuelle et de l'année de la formule. 
    ''' Il dépend de la présence ou de l'absence de formule prévue pour l'établissement. 
    ''' Cela permet d'appliquer une montée en charge de l'utilisation d'une formule. 
    ''' </summary>
    ''' <param name="sRne"></param>
    ''' <param name="iAnneeActuelle">année de l'année scolaire actuelle</param>
    ''' <param name="iAnneeFormuleAUtiliser">année utilisée dans la formule </param>
    ''' <returns>Vrai si l'établissement dispose d'une formule d'année iAnneeFormuleAUtiliser au titre de l'année iAnneeActuelle</returns>
    ''' <remarks></remarks>
    Private Shared Function IsEtabAvecFormuleDemandee(sRne As String, iAnneeActuelle As Integer, iAnneeFormuleAUtiliser As Integer) As Boolean
        Try
            If sRne Is Nothing Then
                Return False
            End If

            ' Entries are matched in upper case, so configured codes must be upper case too.
            sRne = sRne.Trim.ToUpper

            ' An uninitialised list makes the loop throw, which the catch turns into False.
            For Each sConfig As String In FORMULES_PAR_ETAB_PAR_ANNEE
                ' Entries read "<rne> <year>,<formula year>". The first entry starting with
                ' the code and current year decides, and later ones are ignored.
                If sConfig.StartsWith(sRne & " " & iAnneeActuelle) Then

                    ' The text after the comma is converted implicitly; a non-numeric value
                    ' throws and gives False.
                    Dim iFormule As Integer = sConfig.Split(",".ToCharArray)(1)

                    Return iAnneeFormuleAUtiliser = iFormule
                End If
            Next
        Catch
        End Try
        Return False
    End Function


    Private Shared Sub AutoActiverModuleAides()

        ' Application 4 gets its activation value and its used-terminals counter is reset to
        ' 0.
        Dim req As String = " UPDATE TSF_Appli SET Appli_Azip = " & ToTxtBDD("CODE_ACTIVATION_PLACEHOLDER") & ","
        req &= " Appli_Nb_Bornes_Used = 0"
        req &= " WHERE Appli_Id = " & 4

        If Not BDD.ExecuteUpdate(req, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' Reloads global data so the in-memory state reflects the update just made.
        InitGlobalData("TS", True)

    End Sub

    ''' <summary>
    ''' Associer automatique le tarif Self correspondant à la nouvelle tranche. 
    ''' En cas de nouvelle tranche revenue à la Région IdF, celui ci le fait savoir automaiquement sans prévenir
    ''' </summary>
    ''' <remarks></remarks>
    Private Shared Sub AutoAssocierTarifAuxTranches(iTarif380 As Integer, iTarif400 As Integer)
        Dim req As String
        req = "  INSERT INTO COL_IdfBaremeTarif "
        ' A tranche with CSE above 0 gets iTarif400; all others, including a null CSE, get
        ' iTarif380.
        req &= " SELECT Bareme_Id, CASE CSE > 0 WHEN True THEN " & iTarif400 & " ELSE " & iTarif380 & " END AS Tarif_Id"
        req &= " FROM TSC_Bareme"
        ' Baremes are matched to tranches by label, so a renamed bareme gets no tariff.
        req &= "   JOIN COL_IdfTrancheTarif ON TSC_Bareme.Bareme_Lib = COL_IdfTrancheTarif.Code"
        ' Only tranches of the latest year present are mapped.
        req &= " WHERE COL_IdfTrancheTarif.Annee = (SELECT MAX(Annee) FROM COL_IdfTrancheTarif)"
        ' Baremes already mapped are skipped, so running it again adds no duplicate.
        req &= "   AND Bareme_Id NOT IN (SELECT Bareme_Id FROM COL_IdfBaremeTarif)"

        If Not BDD.ExecuteInsert(req) Then
            Throw New Exception(BDD.ErrorMessage)
        End If
    End Sub

    ''' <summary>
    ''' Crée la source des aides octroyées par la Région Ile de France
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Shared Function AutoCreerSourceAide() As Integer

        ' The account is created first because the source row below stores its id.
        Dim iCompteId As Integer = GetNextIdTable("TSC_Compte", True)
        Dim iSourceId As Integer


        Dim sReq As String = " INSERT INTO TSC_Compte (Compte_Id, Compte_Cpt_Affect, Compte_Lib, Compte_Bloque, Appli_Id) VALUES ("
        sReq &= iCompteId & ","
        ' The account code is written as given.
        sReq &= 44128 & ","
        sReq &= ToTxtBDD("Aide Région") & ","
        sReq &= "False,"
        sReq &= 4 & ")"
        If Not BDD.ExecuteInsert(sReq, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If


        ' Ids come from GetNextIdTable, not from the database. No transaction is opened here,
        ' so a failure on the second insert leaves the account in place unless the caller
        ' rolls back.
        iSourceId = GetNextIdTable("AID_Source", True)

        sReq = " INSERT INTO AID_Source (Source_Id, Source_Lib, Compte_Id) VALUES ("
        sReq &= iSourceId & ","
        sReq &= ToTxtBDD("C.R.") & ","
        sReq &= iCompteId & ")"
        If Not BDD.ExecuteInsert(sReq, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        Return iSourceId
    End Function


#End Region


End Class
