Imports VELRELIA.Conversion
Imports VELRELIA.Ressources
Imports VELRELIA.Protocole
Imports VELRELIA.Message
Imports VELRELIA.Config
Imports VELRELIA.Data
Imports VELRELIA.Config.SocketData
Imports VELRELIA.DataClass
Imports VELRELIA.Message.Message

Imports VELRELIA.Environnement
Imports VELRELIA.Graphisme
Imports VELRELIA.Validation

Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinToolbars
Imports Infragistics.Win.UltraWinEditors
Imports VELRELIA.Config.Init

Imports VELRELIA.DateTime
Imports System.ServiceProcess

Partial Public Class Resto

    ''' <summary>
    ''' Every check below reads its report text from these two managers, so both must be set
    ''' before any check runs.
    ''' </summary>
    Private Shared rmAnomalie As New System.Resources.ResourceManager("VELRELIA.Ressources.Anomalie", GetType(VELRELIA.Ressources.Ressources).Assembly)
    Private Shared rmErreur As New System.Resources.ResourceManager("VELRELIA.Ressources.Rapport", GetType(VELRELIA.Ressources.Ressources).Assembly)

#Region "RECUPERATION DES REPAS"

#Region "NOMBRE DE REPAS CONSOMMES"

    ''' <summary>
    ''' Cette méthode retourne le nombre total de repas consommés pour un jour donné.
    ''' </summary>
    ''' <param name="_DateRepas">Jour du repas</param>
    ''' <param name="_Acte">Restauration ou autre -> Cf. enumeration "Acte"</param>
    ''' <param name="_Usage">Type d'usage ("Tous" pour pas de discrimination -> Cf. enumeration "Usage"</param>
    ''' <param name="_TypeHote">Permet de filtrer le total par type : Elève, commensal ou stagiaire (-1 pour pas de discrimination -> Cf. enumeration "TypeHote"</param>
    ''' <param name="_Borne">Sélection d'une borne spécifique. si = à -1, alors pas de discrimination -> Cf. enumeration "Appli"</param>
    ''' <returns>Le nombre total de repas consommés</returns>
    ''' <remarks>
    ''' Version : 2.2.4
    ''' Date : 20/08/03
    ''' </remarks> 
    Public Shared Function GetTotalRepas(ByVal _DateRepas As System.DateTime, ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _TypeHote As TypeHote, ByVal _Borne As Integer, ByVal _UseService As Boolean) As Integer

        ' VARIABLE
        Dim sSQL As String
        Dim mydataset As DataSet

        ' Creation de la requete sql
        sSQL = "SELECT COUNT(TSC_Journal.Journal_Num_Serie) As NbRepas "
        ' Hosts missing from TSF_Hote still drop out, because of the Etab_Id filter at the
        ' end.
        sSQL = sSQL & "FROM TSC_Journal "
        sSQL = sSQL & "	LEFT JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id "
        ' Only journal entries that have a restaurant detail row are counted.
        sSQL = sSQL & "	INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id "
        sSQL = sSQL & "WHERE TSC_Journal.Journal_Passage_Ok "
        sSQL = sSQL & "	AND TSC_Journal.Journal_Acte = " & CInt(_Acte) & " "
        sSQL = sSQL & "	AND TSC_Journal.Journal_Usage = " & CInt(_Usage) & " "
        ' The window is half-open, [day 00:00, next day 00:00). ToShortDateString drops the
        ' time, so any hour of _DateRepas gives the same day.
        sSQL = sSQL & "	AND TSC_Journal.Journal_Date_Heure_Action >= " & ToDateBDD(_DateRepas.ToShortDateString()) & " "
        sSQL = sSQL & "	AND TSC_Journal.Journal_Date_Heure_Action < " & ToDateBDD(_DateRepas.AddDays(1).ToShortDateString()) & " "
        sSQL = sSQL & "   AND TSC_Journal.Hote_Id Is Not Null"
        ' -1 means any host type.
        If _TypeHote <> -1 Then
            sSQL = sSQL & " AND TSF_Hote.Hote_EleCom = " & CInt(_TypeHote) & " "
        End If
        ' -1 means any terminal.
        If _Borne <> -1 Then
            sSQL = sSQL & " AND TSC_JournalResto.JournalResto_Borne = " & _Borne & " "
        End If
        ' Only rows with no Cft_Service value are kept.
        If _UseService Then
            sSQL = sSQL & " AND TSC_JournalResto.JournalResto_Cft_Service Is Null "
        End If
        ' Only establishments in the authorised list are counted.
        sSQL = sSQL & " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ")"

        ' Creation du filtre
        mydataset = New DataSet

        ' Lancement de la requete
        If Not BDD.ExecuteSelect(sSQL, "NbRepas", mydataset) Then
            ' On a query failure 0 is returned, so 0 can mean either an error or no meals.
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        ' COUNT always returns exactly one row, so Rows(0) exists after a successful query.
        GetTotalRepas = mydataset.Tables(0).Rows(0).Item("NbRepas")

    End Function

#End Region

#End Region
#Region "ACCES"

    ''' <summary>
    ''' Cette méthode retourne un booléen qui détermine si la consommation est permise.
    ''' </summary>
    ''' <param name="_Hote_Id">Identifiant de l'hote</param>
    ''' <param name="_TypeHote">Type d'Hote (Elève, Commensal ou Stagiaire)</param>
    ''' <param name="_Etab_Id">Identifiant de l'Etablissement</param>
    ''' <param name="_Jour">Date à tester</param>
    ''' <param name="_Usage">Repas choisi</param>
    ''' <returns>Un booléen</returns>
    ''' <remarks></remarks>
    Public Shared Function IsAccesPermisCafet(ByVal _Hote_Id As Integer, ByVal _TypeHote As TypeHote, ByVal _Etab_Id As Integer, ByVal _Jour As System.DateTime, ByVal _Usage As Usage, ByVal _NumBorne As Integer, ByVal _WithRapport As Boolean) As Boolean

        ' Variables
        Dim cptAffecte, cptAffecteCalc As CompteAffecte
        Dim mydataset As System.Data.DataSet
        Dim oHoteProfil As clsHoteProfil
        Dim ConsoPeriodique As Boolean
        Dim Solde As Integer
        Dim TarifEx As Integer
        Dim nbErreur As Integer
        Dim rmUsage As Resources.ResourceManager

        ' Each failed check adds a red report line. Without _WithRapport the first failure
        ' returns False. With it, failures are counted and a summary line is written at the
        ' end.
        nbErreur = 0

        ' Si aucun résident
        If Data.IsCartePass(_Hote_Id) Then
            ' Exit Function in a Boolean function returns False, so a pass card is refused
            ' here and no report line is written.
            Exit Function
        End If

        ' Le profil hote n'est aps chargé en Live mais uniquemnet dans la table RepasPrevu ...
        oHoteProfil = New clsHoteProfil(_Hote_Id)
        oHoteProfil.GetProfil()

        ' Test de sa presence
        If Not Data.IsPresent(_Hote_Id, _Etab_Id, _Jour) Then 'PARAMETRE
            'Ajout 11/01/2016
            Variables.Rapport.Add(rmErreur.GetString("PresenceKo"), Color.Red)
            If Not _WithRapport Then Return False
            nbErreur = nbErreur + 1
        End If

        'Lecture du resouce Manager lié à chaque usage
        rmUsage = New System.Resources.ResourceManager("VELRELIA.Ressources.Usage", GetType(VELRELIA.Ressources.Ressources).Assembly)

        ' VERIF N° 2 : Test si l'usage est autorisé pour l'hôte
        Dim aStr As String() = rmUsage.GetString(oHoteProfil.Hote_Mode).Split(" ")

        ' Split(" ") produces empty entries for repeated spaces, so they are dropped. A
        ' non-numeric token makes Convert.ToInt32 throw.
        Dim intArray As Integer() = aStr.Where(Function(s) Not String.IsNullOrEmpty(s)).Select(Function(s) System.Convert.ToInt32(s)).ToArray()

        'on verifie si au moins l'un des usage restauration cafeteria (2,3,4,7,17)ou Self(0,5,6,11,13,14,18,20) est autorisé
        Dim resultSelf As Integer = intArray.Intersect(New Integer() {0, 5, 6, 11, 13, 14, 18, 20}).Count()
        Dim resultCafeteria As Integer = intArray.Intersect(New Integer() {2, 3, 4, 7, 17}).Count()

        'Si aucun usage autorisé pour la restauration on retourne Hote non autorise
        If resultSelf = 0 AndAlso resultCafeteria = 0 Then
            Variables.Rapport.Add(rmErreur.GetString("UsageAccessKO"), Color.Red)
            If Not _WithRapport Then Return False
            nbErreur = nbErreur + 1
        End If

        ' VERIF N° 4 : (Cas poste classique) Test s'il est prevu qu'il vienne manger pour ce type de repas (Matin / Midi / Soir / Horsconso)
        ' On rend optionnelles toutes les commandes, on ne verifie donc plus si un repas a été prevu pour cet hôte.
        ' Mais ce controle reste actif pour les commandes ponctuelles.
        Dim oRepasPrevu As RepasPrevu
        Dim oRepasPrevuCollection As RepasPrevuCollection
        ' Usage.Tous skips the planned-meal, opposition and quota checks.
        If _Usage <> Usage.Tous Then

            oRepasPrevuCollection = New RepasPrevuCollection

            'Construction d'une instance de RepasPrevu
            oRepasPrevu = New RepasPrevu
            oRepasPrevu.Hote_Id = _Hote_Id
            oRepasPrevu.Date_Jour = _Jour
            ' ListEtablissement must contain _Etab_Id.
            oRepasPrevu.Heure_Jour = Variables.ListEtablissement(_Etab_Id).GetDateTimeSemaine(Semaine.ToLong(_Jour))
            oRepasPrevu.RepasPrevu_Semaine = Semaine.ToInt(_Jour)
            oRepasPrevu.Etab_Id = _Etab_Id
            oRepasPrevu.Appli_Code = Appli.Cafeteria

            'Pour le contrôle
            oRepasPrevu.Appli_Code_Consomme = Appli.Cafeteria
            oRepasPrevu.RepasPrevu_Usage = _Usage
            oRepasPrevu.RepasPrevu_Borne = _NumBorne

            'Ajout dans la liste des repas prévus
            oRepasPrevuCollection.Add(oRepasPrevu)

            Data.GetRepasPrevu(_Hote_Id, _Jour, _Usage, _Etab_Id, 1, oRepasPrevuCollection)

            If IsRepasPrevu(_Hote_Id, _Jour, _Usage, _NumBorne, oRepasPrevu.RepasPrevu_Semaine, Appli.Cafeteria) = False Then 'PARAMETRE
                'Ajout 11/01/2016
                Variables.Rapport.Add(rmAnomalie.GetString(CInt(Anomalie.UsageKO)), Color.Red)
                If Not _WithRapport Then Return False
                nbErreur = nbErreur + 1
            End If
        End If

        ' VERIF N° 5 : Test s'il est prevu qu'il vienne manger pour ce type de repas (Matin / Midi / Soir / Horsconso)
        ' Contrôle des oppositions
        If _Usage <> Usage.Tous Then
            ' This check adds no report line of its own in this method.
            If Data.IsInOpposition(_Hote_Id, _Jour, Appli.Cafeteria, _Usage, _NumBorne) Then 'PARAMETRE
                If Not _WithRapport Then Return False
                nbErreur = nbErreur + 1
            End If
        End If

        Dim SqlProfil As String

        SqlProfil = ""
        SqlProfil = SqlProfil & "SELECT Hote_Mode, Hote_Elecom, HoteProfil_Reserve, HoteProfil_Cafeteria, HoteProfil_Forfait_Module "
        SqlProfil = SqlProfil & "FROM TSF_Hote "
        SqlProfil = SqlProfil & "	INNER JOIN TSF_HoteProfil ON TSF_Hote.Hote_Id = TSF_HoteProfil.Hote_Id "
        SqlProfil = SqlProfil & "WHERE TSF_Hote.Hote_Id = " & _Hote_Id & " "

        ' Creation du filtre
        mydataset = New DataSet("Profil")

        ' Lancement de la requete
        If Not BDD.ExecuteSelect(SqlProfil, "Liste", mydataset) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Exit Function returns False here; report lines already added stay in the report.
            Exit Function
        End If

        'Verifit si le'l'usage n'est pas OUT hors conso
        If _Usage <> Usage.Extra AndAlso _Usage <> Usage.Tous AndAlso mydataset.Tables(0).Rows(0).Item("Hote_Mode") = Mode.Argent Then

            'Usage.TOUS, on recherche le premier tarif pour déterminer l'acces
            TarifEx = -1

            'Chargement de la resouce Manager liée au usage
            rmUsage = New System.Resources.ResourceManager("VELRELIA.Ressources.Usage", GetType(VELRELIA.Ressources.Ressources).Assembly)

            'recuperer le tarif hors repas Matin 
            Data.GetTarif(_Hote_Id, Appli.Cafeteria, _Usage, _NumBorne, TarifEx)

            If TarifEx = -1 Then
                Variables.Rapport.Add(rmErreur.GetString("TarifNonDefinit") & " " & _NumBorne.ToString() & " (" & rmUsage.GetString(CInt(_Usage)) & ")", Color.Red)
                If Not _WithRapport Then Return False
                nbErreur = nbErreur + 1
            End If
        End If

        ' Test si la carte est activée pour le restaurant
        ConsoPeriodique = CBool(SiDbNull(mydataset.Tables(0).Rows(0).Item("HoteProfil_Cafeteria"), False))

        If Not ConsoPeriodique Then

            Solde = 0

            Select Case mydataset.Tables(0).Rows(0).Item("Hote_Mode")

                Case Mode.Argent
                    ' Extra passages are not checked against the balance.
                    If _Usage <> Usage.Extra Then
                        ' Test sur le solde
                        Select Case _TypeHote
                            ' Récupèration du type de compte à utilisé pour récupèrer le solde.
                            Case TypeHote.Eleve : cptAffecte = CompteAffecte.CafetEleves
                            Case TypeHote.Commensal : cptAffecte = CompteAffecte.CafetCommensaux
                            Case TypeHote.Stagiaire : cptAffecte = CompteAffecte.CafetStagiaires
                        End Select

                        ' Récupération du solde du compte de l'hote
                        Solde = Journal.GetSoldeCompte(Data.GetDefaultCompte(_Etab_Id, cptAffecte, CType(DroitDAccesAuCompte.Utilisation, Integer)), _Hote_Id)

                        ' Si le montant est inférieur à 0 alors echec du controle
                        ConsoPeriodique = Solde <= 0

                        If ConsoPeriodique Then
                            Variables.Rapport.Add(rmAnomalie.GetString(CInt(Anomalie.SoldeInsuffisant)) & " (" & AmountToDecimal(Solde) & ")", Color.Red)
                            If Not _WithRapport Then Return False
                            nbErreur = nbErreur + 1
                        End If
                    End If

                Case Mode.Forfait
                    ' Test sur les jours cafétéria inclus ds le forfait
                    If IsBitTrue(CType(mydataset.Tables(0).Rows(0).Item("HoteProfil_Forfait_Module"), Integer), CInt(_Jour.DayOfWeek) + 1) Then

                        ' Test sur le solde
                        Select Case CType(mydataset.Tables(0).Rows(0).Item("Hote_EleCom"), TypeHote)
                            ' Récupèration du type de compte à utilisé pour récupèrer le solde.
                            Case TypeHote.Eleve : cptAffecteCalc = CompteAffecte.CafetEleves
                            Case TypeHote.Commensal : cptAffecteCalc = CompteAffecte.CafetCommensaux
                            Case TypeHote.Stagiaire : cptAffecteCalc = CompteAffecte.CafetStagiaires
                        End Select
                        ' Récupération du solde du compte de l'hote
                        Solde = Journal.GetSoldeCompte(Data.GetDefaultCompte(_Etab_Id, cptAffecteCalc, CType(DroitDAccesAuCompte.Utilisation, Integer)), _Hote_Id)

                        ' Si le montant est inférieur à 0 alors echec du controle
                        ConsoPeriodique = Solde <= 0

                        If ConsoPeriodique Then
                            Variables.Rapport.Add(rmAnomalie.GetString(CInt(Anomalie.SoldeInsuffisant)) & " (" & AmountToDecimal(Solde) & ")", Color.Red)
                            If Not _WithRapport Then Return False
                            nbErreur = nbErreur + 1
                        End If

                    End If

            End Select

        End If

        If _Usage <> Usage.Tous Then
            ' A quota failure adds no report line in this method.
            If Not Journal.IsQuotaOK(_Hote_Id, _Jour, Appli.Cafeteria, _Usage, _NumBorne) Then 'PARAMETRE
                If Not _WithRapport Then Return False
                nbErreur = nbErreur + 1
            End If
        End If

        ' Without a report, reaching here means every check passed.
        If Not _WithRapport Then Return True

        If nbErreur = 0 Then
            Variables.Rapport.Add(rmErreur.GetString("AccesPermisCafetOk"), Color.Green, FontStyle.Bold)
            Return True
        Else
            Variables.Rapport.Add(rmErreur.GetString("AccesPermisCafetKo"), Color.Red, FontStyle.Bold)
            Return False
        End If

    End Function

    ''' <summary>
    ''' Stops at the first failed check and returns False.
    ''' </summary>
    Public Shared Function IsAccesPermisCafet(ByVal _Hote_Id As Integer, ByVal _TypeHote As TypeHote, ByVal _Etab_Id As Integer, ByVal _Jour As System.DateTime, ByVal _Usage As Usage, ByVal _NumBorne As Integer) As Boolean
        Return IsAccesPermisCafet(_Hote_Id, _TypeHote, _Etab_Id, _Jour, _Usage, _NumBorne, False)
    End Function

    ''' <summary>
    ''' Cette méthode retourne un booléen qui détermine si la consommation est permise.
    ''' </summary>
    ''' <param name="_Hote_Id">Identifiant de l'hote</param>
    ''' <param name="_TypeHote">Type d'Hote (Elève, Commensal ou Stagiaire)</param>
    ''' <param name="_Etab_Id">Identifiant de l'Etablissement</param>
    ''' <param name="_Jour">Date à tester</param>
    ''' <param name="_Usage">Repas choisi</param>
    ''' <returns>Un booléen</returns>
    ''' <remarks></remarks>
    Public Shared Function IsAccesPermisSelf(ByVal _Hote_Id As Integer, ByVal _TypeHote As TypeHote, ByVal _Etab_Id As Integer, ByVal _Jour As System.DateTime, ByVal _Usage As Usage, ByVal _NumBorne As Integer, ByVal _WithRapport As Boolean) As Boolean

        ' Variables
        Dim tmpSelfPositif, _IsOK As Boolean
        Dim Solde As Integer
        Dim mydataset As System.Data.DataSet
        'L'objet exploitSelf
        Dim oExploitSelf As TSF_ExploitSelf

        'Nombre d'erreur  = Anomalie
        Dim nbErreur As Integer

        nbErreur = 0
        ' Si aucun résident
        If Data.IsCartePass(_Hote_Id) Then
            ' Exit Function returns False, so a pass card is refused without a report line.
            Exit Function
        End If

        ' control TOUS USAGES : Pas d'accès si l'usage "TOUS" a été choisi
        If _Usage = Usage.Tous Then
            ' In report mode the method goes on, but every later check guarded by Usage.Tous
            ' is skipped.
            Variables.Rapport.Add(rmErreur.GetString("UsageKo"), Color.Red)
            If Not _WithRapport Then Return False
            nbErreur = nbErreur + 1
        End If

        ' The week number feeds both the planned-meal check and the time-slot check.
        Dim numSemaine As Integer = Resto.GetSemaine(_Jour)

        'Recherche de l'objet exploitSelf de la borne concern2
        oExploitSelf = Variables.ListExploitSelf.Item(_Etab_Id)

        ' VERIF N° 3 : (Cas poste classique) Test s'il est prevu qu'il vienne manger pour ce type de repas
        ' (Seuil logique 2 : Poste classique Normal)
        If _Usage <> Usage.Tous Then
            If Not Convert.IsBitTrue(oExploitSelf.ExploitSelf_Autorisations, ExploitSelf_Self.Pas_Verif_Repas_Prevu) Then
                If Not IsRepasPrevu(_Hote_Id, _Jour, _Usage, _NumBorne, numSemaine, Appli.Self) Then
                    Variables.Rapport.Add(rmAnomalie.GetString(CInt(Anomalie.UsageKO)), Color.Red)
                    If Not _WithRapport Then Return False
                    nbErreur = nbErreur + 1
                End If
            End If
        End If

        ' VERIF N° 5 : Contrôle des oppositions
        If _Usage <> Usage.Tous Then
            If Not Convert.IsBitTrue(oExploitSelf.ExploitSelf_Autorisations, ExploitSelf_Self.Pas_Verif_Opposition) Then
                If Data.IsInOpposition(_Hote_Id, _Jour, Appli.Self, _Usage, _NumBorne) Then
                    If Not _WithRapport Then Return False
                    nbErreur = nbErreur + 1
                End If
            End If
        End If

        ' VERIF N° 7 : Test si l'heure de passage correspond à une plage horaire autorisée sur ce poste
        If _Usage <> Usage.Tous Then
            If Not Convert.IsBitTrue(oExploitSelf.ExploitSelf_Autorisations, ExploitSelf_Self.Pas_Verif_PH) Then
                If Not IsInPlageHoraire(_Hote_Id, _Jour, Appli.Self, _Usage, _NumBorne, numSemaine) Then
                    If Not _WithRapport Then Return False
                    nbErreur = nbErreur + 1
                End If
            End If
        End If

        Dim SqlProfil As String

        SqlProfil = ""
        SqlProfil = SqlProfil & "SELECT Hote_Mode, Hote_Elecom, HoteProfil_Reserve, HoteProfil_Self, HoteProfil_Forfait_Module "
        SqlProfil = SqlProfil & "FROM TSF_Hote "
        SqlProfil = SqlProfil & "	INNER JOIN TSF_HoteProfil ON TSF_Hote.Hote_Id = TSF_HoteProfil.Hote_Id "
        SqlProfil = SqlProfil & "WHERE TSF_Hote.Hote_Id = " & _Hote_Id & " "

        ' Creation du filtre
        mydataset = New DataSet("Profil")

        ' Lancement de la requete
        If Not BDD.ExecuteSelect(SqlProfil, "Liste", mydataset) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If

        'rechercher si usage programme donc reservatione active
        'recherche de l'usage réservé
        Dim oConfigReserv As RSV_Config
        Dim isUsagereserv As Boolean
        isUsagereserv = False

        ' Reservations are only checked when the self application is activated.
        If Variables.ListAppli(Appli.Self).IsActivate Then

            oConfigReserv = Variables.ListConfigReserv.Item(_Etab_Id)
            ' The bit tested is the usage value itself.
            tmpSelfPositif = Convert.IsBitTrue(oConfigReserv.Config_Active, CInt(_Usage))

            If tmpSelfPositif Then
                ' controle dans les reservations en live (profil et fichiers de reservations dans Self_Usager )
                tmpSelfPositif = Reserv.IsReservActive(_Etab_Id, _
                                CType(mydataset.Tables(0).Rows(0).Item("Hote_Elecom"), TypeHote), _
                                CType(mydataset.Tables(0).Rows(0).Item("Hote_Mode"), Mode), _
                                CInt(SiDbNull(mydataset.Tables(0).Rows(0).Item("HoteProfil_Forfait_Module"), 2)), _
                                _Jour)
                If tmpSelfPositif Then
                    ' When Pas_Verif_Tous_Usages is set, the reservation check is skipped.
                    tmpSelfPositif = Convert.IsBitTrue(oExploitSelf.ExploitSelf_Autorisations, ExploitSelf_Self.Pas_Verif_Tous_Usages)
                    If Not tmpSelfPositif Then
                        tmpSelfPositif = Reserv.IsReservDispense(CInt(SiDbNull(mydataset.Tables(0).Rows(0).Item("HoteProfil_Reserve"), 2)))

                        If _Usage <> Usage.Tous Then
                            If Not tmpSelfPositif Then
                                tmpSelfPositif = Reserv.IsRepasReserv(_Hote_Id, _Jour, Appli.Self, _Usage, _NumBorne)
                                ' isUsagereserv is True only when an actual reservation was
                                ' found, not when the host is dispensed.
                                isUsagereserv = tmpSelfPositif
                            End If

                            If Not tmpSelfPositif Then
                                Variables.Rapport.Add(rmAnomalie.GetString(CInt(Anomalie.UsageNonReserve)), Color.Red)
                                If Not _WithRapport Then Return False
                                nbErreur = nbErreur + 1
                            End If
                        End If 'If _Usage <> Usage.Tous Then

                    End If
                End If
            End If
        End If

        Dim ConsoPeriodiqueOut As Boolean

        ' This is 0 only when a real reservation was found and the flexible-reservation check
        ' is not disabled. _IsOK is overwritten whenever the balance check below runs.
        Dim sCond_1 As Integer = IIf(isUsagereserv AndAlso Not Convert.IsBitTrue(oExploitSelf.ExploitSelf_Autorisations, ExploitSelf_Self.Pas_Verif_Res_Flexible), 0, 1)
        _IsOK = sCond_1 = 1

        'Verifit si le'l'usage n'est pas OUT hors conso
        If _Usage <> Usage.Tous AndAlso _
            (mydataset.Tables(0).Rows(0).Item("Hote_Mode") = 0 OrElse (mydataset.Tables(0).Rows(0).Item("Hote_Mode") = 2 AndAlso IsBitTrue(CInt(SiDbNull(mydataset.Tables(0).Rows(0).Item("HoteProfil_Forfait_Module"), 0)), CInt(_Jour.DayOfWeek) + 1))) Then

            ConsoPeriodiqueOut = True
        Else
            ConsoPeriodiqueOut = False
        End If

        'Mettre le contrôle solde
        If ConsoPeriodiqueOut Then

            Dim TarifRepasEx, NbPassageAutoriseORIGINEEx As Integer
            Dim rmUsageEx As Resources.ResourceManager

            TarifRepasEx = -1
            NbPassageAutoriseORIGINEEx = 1
            rmUsageEx = New System.Resources.ResourceManager("VELRELIA.Ressources.Usage", GetType(VELRELIA.Ressources.Ressources).Assembly)

            'recuperer le tarif hors conso
            Data.GetTarif(_Hote_Id, Appli.Self, _Usage, _NumBorne, TarifRepasEx)


            If TarifRepasEx = -1 Then
                Variables.Rapport.Add(rmErreur.GetString("TarifNonDefinit") & " " & _NumBorne.ToString() & " (" & rmUsageEx.GetString(CInt(_Usage)) & ")", Color.Red)
                If Not _WithRapport Then Return False
                nbErreur = nbErreur + 1
            End If


            ' Test sur le solde
            Dim cptAffecteEx As CompteAffecte
            Dim isSelf_NbRepas As Boolean

            Solde = 0
            NbPassageAutoriseORIGINEEx = 1
            ' For a type outside these cases, the multiplier stays 1 and the account keeps its
            ' default value.
            Select Case _TypeHote
                ' Récupèration du type de compte à utilisé pour récupèrer le solde.
                Case TypeHote.Eleve
                    cptAffecteEx = CompteAffecte.SelfEleves
                    'Récupérer le nombre de passage Origine. 
                    'Si -1, on verifie sur un repas (On est à -1 si repas négatif autorise ==> accés self)
                    NbPassageAutoriseORIGINEEx = NbPassageAutoriseORIGINEEx - oExploitSelf.ExploitSelf_NbRepasNeg_Elv

                    isSelf_NbRepas = oExploitSelf.ExploitSelf_NbRepasNeg_Elv > 0

                Case TypeHote.Commensal
                    cptAffecteEx = CompteAffecte.SelfCommensaux
                    'Récupérer le nombre de passage Origine. 
                    'Si -1, on verifie sur un repas (On est à -1 si repas négatif autorise ==> accés self)
                    NbPassageAutoriseORIGINEEx = NbPassageAutoriseORIGINEEx - oExploitSelf.ExploitSelf_NbRepasNeg_Com

                    isSelf_NbRepas = oExploitSelf.ExploitSelf_NbRepasNeg_Com > 0

                Case TypeHote.Stagiaire
                    cptAffecteEx = CompteAffecte.SelfStagiaires
                    'Récupérer le nombre de passage Origine. 
                    'Si -1, on verifie sur un repas (On est à -1 si repas négatif autorise 
                    NbPassageAutoriseORIGINEEx = NbPassageAutoriseORIGINEEx - oExploitSelf.ExploitSelf_NbRepasNeg_Stg

                    isSelf_NbRepas = oExploitSelf.ExploitSelf_NbRepasNeg_Stg > 0

            End Select
            'Solde 
            Solde = Journal.GetSoldeCompte(Data.GetDefaultCompte(_Etab_Id, cptAffecteEx, CType(DroitDAccesAuCompte.Utilisation, Integer)), _Hote_Id)

            ' This overwrites the tariff read above. The earlier lookup only drives the
            ' missing-tariff report, and the balance test uses this price. A price of 0 never
            ' fails the balance.
            TarifRepasEx = GetPrixRepas(_Hote_Id, Appli.Self, _Usage, _NumBorne, _Jour)

            'Use Sol?
            _IsOK = Convert.IsBitTrue(CInt(SiDbNull(mydataset.Tables(0).Rows(0).Item("HoteProfil_Self"), 2)), 6)

            If _IsOK Then
                _IsOK = False
            Else
                NbPassageAutoriseORIGINEEx = IIf(isSelf_NbRepas, NbPassageAutoriseORIGINEEx, 1)

                If TarifRepasEx = 0 Then
                    _IsOK = False
                Else
                    ' Fails when the balance is below the price times the allowed passages.
                    ' Example: price 350 with NbRepasNeg 2 gives 1 - 2 = -1 and a threshold of
                    ' -350, so a balance of -300 passes and -400 fails. With NbRepasNeg 0 the
                    ' multiplier is 1 and the threshold is 350, so a balance of 300 fails.
                    _IsOK = Solde < (TarifRepasEx * NbPassageAutoriseORIGINEEx)
                End If
            End If

            ' Si le montant est inférieur a 0 alors echec du controle
            If _IsOK Then
                'montrer l'anomalie
                Variables.Rapport.Add(rmAnomalie.GetString(CInt(Anomalie.SoldeSelfInsuffisant)) & " (" & AmountToDecimal(Solde) & ")", Color.Red)
                If Not _WithRapport Then Return False
                nbErreur = nbErreur + 1
            End If
        End If

        ' A null module column is passed as 0, the same value the overload without a module uses.
        If _Usage <> Usage.Tous AndAlso _
            IsAnomaliePassageMultiple(_Hote_Id, CType(mydataset.Tables(0).Rows(0).Item("Hote_EleCom"), TypeHote), CType(mydataset.Tables(0).Rows(0).Item("Hote_Mode"), Mode), _
            CInt(SiDbNull(mydataset.Tables(0).Rows(0).Item("HoteProfil_Self"), 2)), _Jour, _Usage, oExploitSelf, _
            CInt(SiDbNull(mydataset.Tables(0).Rows(0).Item("HoteProfil_Forfait_Module"), 0))) Then

            If Not _WithRapport Then Return False
            nbErreur = nbErreur + 1
        End If

        If _Usage <> Usage.Tous Then
            If Not Journal.IsQuotaOK(_Hote_Id, _Jour, Appli.Self, _Usage, _NumBorne) Then 'PARAMETRE
                If Not _WithRapport Then Return False
                nbErreur = nbErreur + 1
            End If
        End If

        ' Without a report, reaching here means every check passed.
        If Not _WithRapport Then Return True

        If nbErreur = 0 Then
            Variables.Rapport.Add(rmErreur.GetString("AccesPermisSelfOk"), Color.Green, FontStyle.Bold)
            Return True
        Else
            Variables.Rapport.Add(rmErreur.GetString("AccesPermisSelfKo"), Color.Red, FontStyle.Bold)
            Return False
        End If

    End Function

    Public Shared Function IsAccesPermisSelf(ByVal _Hote_Id As Integer, ByVal _TypeHote As TypeHote, ByVal _Etab_Id As Integer, ByVal _Jour As System.DateTime, ByVal _Usage As Usage, ByVal _NumBorne As Integer) As Boolean
        ' Stops at the first failed check and returns False.
        Return IsAccesPermisSelf(_Hote_Id, _TypeHote, _Etab_Id, _Jour, _Usage, _NumBorne, False)
    End Function

    ''' <summary>
    ''' Test si le nombre de passage restants est inferieur ou non au nombre de passage restauration ou self autorises pour le type d'hote.
    ''' Contrôle sur les nombres de passages à un seul repas
    ''' </summary>
    ''' <param name="_Hote_Id"></param>
    ''' <param name="_Hote_EleCom"></param>
    ''' <param name="_Hote_Mode"></param>
    ''' <param name="_HoteProfil_Self"></param>
    ''' <param name="_Jour"></param>
    ''' <param name="_Usage"></param>
    ''' <param name="_ExploitSelf"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsAnomaliePassageMultiple(ByVal _Hote_Id As Integer, ByVal _Hote_EleCom As TypeHote, ByVal _Hote_Mode As Mode, _
                       ByVal _HoteProfil_Self As Integer, ByVal _Jour As Date, ByVal _Usage As Usage, _
                       ByVal _ExploitSelf As TSF_ExploitSelf) As Boolean
        ' A module value of 0 has no day bits set, so a ForfaitModule host is always treated
        ' with the Forfait limits.
        Return IsAnomaliePassageMultiple(_Hote_Id, _Hote_EleCom, _Hote_Mode, _
                       _HoteProfil_Self, _Jour, _Usage, _ExploitSelf, 0)

    End Function
    'ANO N°8
    Public Shared Function IsAnomaliePassageMultiple(ByVal _Hote_Id As Integer, ByVal _Hote_EleCom As TypeHote, ByVal _Hote_Mode As Mode, _
                       ByVal _HoteProfil_Self As Integer, ByVal _Jour As Date, ByVal _Usage As Usage, _
                       ByVal _ExploitSelf As TSF_ExploitSelf, _
                       ByVal _HoteProfil_Forfait_Module As Integer) As Boolean
        ' No offset is added to the passage count.
        Return IsAnomaliePassageMultiple(_Hote_Id, _Hote_EleCom, _Hote_Mode, _
                     _HoteProfil_Self, _Jour, _Usage, _ExploitSelf, _
                     _HoteProfil_Forfait_Module, 0)
    End Function

    'ANO N°8
    Public Shared Function IsAnomaliePassageMultiple(ByVal _Hote_Id As Integer, ByVal _Hote_EleCom As TypeHote, ByVal _Hote_Mode As Mode, _
                      ByVal _HoteProfil_Self As Integer, ByVal _Jour As Date, ByVal _Usage As Usage, _
                      ByVal _ExploitSelf As TSF_ExploitSelf, _
                     ByVal _HoteProfil_Forfait_Module As Integer, ByVal OffsetPassage As Integer) As Boolean

        ' The day window runs from midnight to the next midnight and is half-open.
        Dim dateHeure_du As Date = New Date(_Jour.Year, _Jour.Month, _Jour.Day, 0, 0, 0)
        Dim dateHeure_au As Date = New Date(_Jour.Year, _Jour.Month, _Jour.Day, 0, 0, 0).AddDays(1)
        Dim nbPassageSelf As Integer
        Dim modeHote_Usage As Mode
        Dim nbPassageCaf As Integer
        Dim nbPassageAutorise As Integer

        nbPassageSelf = GetNbPassages(_Hote_Id, Acte.Self, _Usage, dateHeure_du, dateHeure_au)
        ' OffsetPassage is added to the journal count before it is compared with the limit.
        nbPassageSelf = nbPassageSelf + OffsetPassage

        If Variables.ListAppli(Appli.Cafeteria).IsActivate Then
            ' When the cafeteria is active, cafeteria passages for the same usage count
            ' against the self limit too.
            nbPassageCaf = GetNbPassages(_Hote_Id, Acte.Cafeteria, _Usage, dateHeure_du, dateHeure_au, -1, _Hote_EleCom, True)
            nbPassageSelf = nbPassageSelf + nbPassageCaf
        End If

        ' With no earlier passage that day, there is never an anomaly.
        If nbPassageSelf > 0 Then
            If Convert.IsBitTrue(_HoteProfil_Self, ExploitSelf_Profil.PasseMultiple) Then
                ' On days included in the module the host is counted with the money-mode
                ' limit, otherwise with the forfait limit.
                If _Hote_Mode = Mode.ForfaitModule Then
                    If Convert.IsBitTrue(_HoteProfil_Forfait_Module, CInt(_Jour.DayOfWeek) + 1) Then
                        modeHote_Usage = Mode.Argent
                    Else
                        modeHote_Usage = Mode.Forfait
                    End If
                Else
                    modeHote_Usage = _Hote_Mode
                End If

                nbPassageAutorise = GetExploitSelf_NbPassageAutorise(_Hote_EleCom, modeHote_Usage, _ExploitSelf)

                ' Uses >=. With 2 passages allowed, one earlier passage passes and two earlier
                ' passages raise the anomaly.
                If nbPassageSelf >= nbPassageAutorise Then
                    Variables.Rapport.Add(rmAnomalie.GetString(CInt(Anomalie.PassageSelfMultiple)) & " (" & nbPassageSelf & "/" & nbPassageAutorise & ")", Color.Red)
                    Return True

                End If
            Else
                ' Without the multiple-passage profile bit, any earlier passage that day is an
                ' anomaly.
                Variables.Rapport.Add(rmAnomalie.GetString(CInt(Anomalie.PassageSelfMultiple)), Color.Red)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Test si le nombre de passage Self Restants est inferieur au nombre de passage self autorises pour ce type d'hote.
    ''' Contrôle sur les nombres de passages à un seul repas
    ''' </summary>
    ''' <param name="_Hote_Id"></param>
    ''' <param name="_Hote_EleCom"></param>
    ''' <param name="_Hote_Mode"></param>
    ''' <param name="_HoteProfil_Self"></param>
    ''' <param name="_Jour"></param>
    ''' <param name="_Usage"></param>
    ''' <param name="_ExploitSelf"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsAnomaliePassageMultiple2(ByVal _Hote_Id As Integer, ByVal _Hote_EleCom As TypeHote, ByVal _Hote_Mode As Mode, _
                      ByVal _HoteProfil_Self As Integer, ByVal _Jour As Date, ByVal _Usage As Usage, _
                      ByVal _ExploitSelf As TSF_ExploitSelf, _
                     ByVal _HoteProfil_Forfait_Module As Integer, ByVal OffsetPassage As Integer) As Boolean

        Dim dateHeure_du As Date = New Date(_Jour.Year, _Jour.Month, _Jour.Day, 0, 0, 0)
        Dim dateHeure_au As Date = New Date(_Jour.Year, _Jour.Month, _Jour.Day, 0, 0, 0).AddDays(1)
        Dim nbPassageSelf As Integer
        Dim modeHote_Usage As Mode
        Dim nbPassageAutorise As Integer

        ' Only the caller's count is used here; the journal is not read.
        nbPassageSelf = OffsetPassage

        If nbPassageSelf > 0 Then
            If Convert.IsBitTrue(_HoteProfil_Self, ExploitSelf_Profil.PasseMultiple) Then
                If _Hote_Mode = Mode.ForfaitModule Then
                    If Convert.IsBitTrue(_HoteProfil_Forfait_Module, CInt(_Jour.DayOfWeek) + 1) Then
                        modeHote_Usage = Mode.Argent
                    Else
                        modeHote_Usage = Mode.Forfait
                    End If
                Else
                    modeHote_Usage = _Hote_Mode
                End If


                nbPassageAutorise = GetExploitSelf_NbPassageAutorise(_Hote_EleCom, modeHote_Usage, _ExploitSelf)

                If nbPassageSelf >= nbPassageAutorise Then
                    Variables.Rapport.Add(rmAnomalie.GetString(CInt(Anomalie.PassageSelfMultiple)) & " (" & nbPassageSelf & "/" & nbPassageAutorise & ")", Color.Red)
                    Return True
                End If
            Else
                Variables.Rapport.Add(rmAnomalie.GetString(CInt(Anomalie.PassageSelfMultiple)), Color.Red)
                Return True
            End If
        End If
        Return False
    End Function

#End Region

End Class
