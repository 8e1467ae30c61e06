Imports VELRELIA.Data
Imports VELRELIA.Conversion
Imports VELRELIA.Devises
Imports VELRELIA.Validation
Imports VELRELIA.Message
Imports VELRELIA.Config
Imports VELRELIA.Environnement
Imports VELRELIA.Organisme
Imports VELRELIA.Organisme.Produit

Imports System.Data.SqlClient
Imports System.Data.SqlTypes

Imports LitJson

Imports VELRELIA.Org.Idf

Partial Public Class CollectiviteIdfRenmemex
    Inherits Collectivite
    Public Sub New(Optional ByVal Etab_Id As Integer = -1)
        MyBase.New(Etab_Id, CollectiviteSpecificite.IdfRenmemex)
    End Sub

#Region "Constantes"
    Private Const QUALITE_TICKET As String = "TICKET"
#End Region


#Region "Remplissage de la base en auto-apprentissage au démarrage de l'AdC pour les tables spécifiques de la collectivité"

#Region "Qualités d'élève"

    ''' <summary>
    ''' Each insert throws on failure, so rows inserted before a failing one stay in the table.
    ''' </summary>
    Private Shared Sub AutoRemplirTable_RegimeEleve()

        AutoRemplirTable_RegimeEleve_Ligne(QUALITE_TICKET, "A la prestation")
        AutoRemplirTable_RegimeEleve_Ligne("FORFAIT2J", "Au forfait 2 jours")
        AutoRemplirTable_RegimeEleve_Ligne("FORFAIT3J", "Au forfait 3 jours")
        AutoRemplirTable_RegimeEleve_Ligne("FORFAIT4J", "Au forfait 4 jours")
        AutoRemplirTable_RegimeEleve_Ligne("FORFAIT5J", "Au forfait 5 jours")
        AutoRemplirTable_RegimeEleve_Ligne("FORFAIT6J", "Au forfait 6 jours")
        AutoRemplirTable_RegimeEleve_Ligne("INTERNE", "Interne (repas du midi et du soir) - Pris dans l'établissement de scolarisation ou pas")
        AutoRemplirTable_RegimeEleve_Ligne("INT-EXTERN", "Elève externe à l'établissement d'accueil pour l'internat. Facturation par l'étab d'hébergement")

    End Sub


    Private Shared Sub AutoRemplirTable_RegimeEleve_Ligne(ByVal sCode As String, ByVal sLibelle As String)
        Dim sSQL As String 'Requete SQL

        'Insertion des différents régimes dans la BDD 
        sSQL = "INSERT INTO COL_IdfRegimeEleve (" _
             & "Code, " _
             & "Libelle) " _
             & "VALUES (" _
             & Convert.ToTxtBDD(sCode) & "," _
             & Convert.ToTxtBDD(sLibelle) & ")"
        If Not BDD.ExecuteInsert(sSQL, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

    End Sub

    ''' <summary>
    ''' Same rule as the pupil categories: a failing insert leaves the earlier ones in place.
    ''' </summary>
    Private Shared Sub AutoRemplirTable_TypeJustQf()
        AutoRemplirTable_TypeJustQf_Ligne("CAF_ARS", "Caf - Attestation restauration scolaire")
        AutoRemplirTable_TypeJustQf_Ligne("CAF_AP_QF", "Caf - Attestation de paiement ou quotient familial")
        AutoRemplirTable_TypeJustQf_Ligne("REG_ARS", "Région - Attestation restauration scolaire")
        AutoRemplirTable_TypeJustQf_Ligne("SAN_JUS", "Sans justificatif")
        AutoRemplirTable_TypeJustQf_Ligne("CAS_PAR", "Cas particulier")
        AutoRemplirTable_TypeJustQf_Ligne("ATT_JUS", "En attente d'un justificatif")
    End Sub

    Private Shared Sub AutoRemplirTable_TypeJustQf_Ligne(ByVal sCode As String, ByVal sLibelle As String)
        Dim sSQL As String 'Requete SQL

        'Insertion des différents types de justificatifs dans la BDD 
        sSQL = "INSERT INTO COL_IdfTypeJustQf (" _
             & "Code, " _
             & "Libelle) " _
             & "VALUES (" _
             & Convert.ToTxtBDD(sCode) & "," _
             & Convert.ToTxtBDD(sLibelle) & ")"
        If Not BDD.ExecuteInsert(sSQL, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

    End Sub

#End Region

#Region "Tarifs"

    Private Shared Sub AutoRemplirTable_TrancheTarif()
        Dim dtmDateJour As Date

        dtmDateJour = Now.Date

        ' Rows are only seeded while today is before 31 December 2015. After that nothing is
        ' inserted, and VerifierInformationsRegion fails for any year without rows.
        If dtmDateJour < New Date(2015, 12, 31) Then

            'Pour 2015 (les valeurs sont stockées au centime) :
            AutoRemplirTable_TrancheTarif_Ligne("TRANCHE_A", "Tarif à 1,50 € au ticket / Tarif à 1,20 € au forfait", 2015,
                                             18300, 150, 120, 380, 350, 0, 230, 182)
            AutoRemplirTable_TrancheTarif_Ligne("TRANCHE_B", "Tarif à 1,70 € au ticket / Tarif à 1,40 € au forfait", 2015,
                                             35300, 170, 140, 380, 350, 0, 210, 166)
            AutoRemplirTable_TrancheTarif_Ligne("TRANCHE_C", "Tarif à 1,90 € au ticket / Tarif à 1,60 € au forfait", 2015,
                                             51800, 190, 160, 380, 350, 0, 190, 150)
            AutoRemplirTable_TrancheTarif_Ligne("TRANCHE_D", "Tarif à 2,10 € au ticket / Tarif à 1,80 € au forfait", 2015,
                                             68900, 210, 180, 380, 350, 0, 170, 134)
            AutoRemplirTable_TrancheTarif_Ligne("TRANCHE_E", "Tarif à 2,30 € au ticket / Tarif à 2,00 € au forfait", 2015,
                                             87400, 230, 200, 380, 350, 0, 150, 119)
            AutoRemplirTable_TrancheTarif_Ligne("TRANCHE_F", "Tarif à 2,50 € au ticket / Tarif à 2,20 € au forfait", 2015,
                                             107800, 250, 220, 380, 350, 0, 130, 103)
            AutoRemplirTable_TrancheTarif_Ligne("TRANCHE_G", "Tarif à 2,70 € au ticket / Tarif à 2,40 € au forfait", 2015,
                                             133300, 270, 240, 380, 350, 0, 110, 87)
            AutoRemplirTable_TrancheTarif_Ligne("TRANCHE_H", "Tarif à 3,00 € au ticket / Tarif à 2,70 € au forfait", 2015,
                                             168900, 300, 270, 380, 350, 0, 80, 63)
            AutoRemplirTable_TrancheTarif_Ligne("TRANCHE_I", "Tarif à 3,50 € au ticket / Tarif à 3,20 € au forfait", 2015,
                                             238800, 350, 320, 380, 350, 0, 30, 24)
            ' 999999900 is the top band's ceiling, far above TRANCHE_I's 238800.
            AutoRemplirTable_TrancheTarif_Ligne("TRANCHE_J", "Tarif à 4,00 € au ticket / Tarif à 3,70 € au forfait", 2015,
                                             999999900, 400, 370, 380, 350, 20, 0, 0)

        End If

    End Sub

    Private Shared Sub AutoRemplirTable_TrancheTarif_Ligne(ByVal sCode As String, ByVal sLibelle As String, ByVal iAnnee As Integer,
                                                           ByVal iVqf As Integer, ByVal iTft As Integer, ByVal iTff As Integer,
                                                           ByVal iTrt As Integer, ByVal iTrf As Integer,
                                                           ByVal iCse As Integer, ByVal iCrb As Integer, ByVal iCrn As Integer)

        ' The values follow the column list in the same order. Integers go in as plain
        ' literals, text goes through ToTxtBDD.
        Dim sSQL As String = " INSERT INTO COL_IdfTrancheTarif (Code, Libelle, Annee, Vqf, Tft, Tff, Trt, Trf, Cse, Crb, Crn)" _
            & " VALUES (" _
            & Convert.ToTxtBDD(sCode) & ", " _
            & Convert.ToTxtBDD(sLibelle) & ", " _
            & iAnnee & ", " _
            & iVqf & ", " _
            & iTft & ", " _
            & iTff & ", " _
            & iTrt & ", " _
            & iTrf & ", " _
            & iCse & ", " _
            & iCrb & ", " _
            & iCrn & ") "

        If Not BDD.ExecuteInsert(sSQL, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

    End Sub

    ''' <summary>
    ''' The checks run in order and stop at the first failure, so later problems are not
    ''' reported until it is resolved.
    ''' </summary>
    Private Shared Sub VerifierInformationsRegion(ByVal iAnnee As Integer)

        Dim dtsResultat As New DataSet
        Dim sSQL As String 'Requete SQL

        'On vérifie si la config Idf existe :
        If Not BDD.ExecuteSelect("SELECT * FROM COL_IdfConfig", "IdfConfig", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)
        If dtsResultat.Tables("IdfConfig").Rows.Count = 0 Then Throw New Exception("Configuration Idf non renseignée.")
        If IsDBNull(dtsResultat.Tables("IdfConfig").Rows(0).Item("Tarif_Id")) Then Throw New Exception("Tarif Self par défaut non renseigné.")
        If IsDBNull(dtsResultat.Tables("IdfConfig").Rows(0).Item("Source_Id")) Then Throw New Exception("Aide Self non renseignée.")
        If IsDBNull(dtsResultat.Tables("IdfConfig").Rows(0).Item("SubventionVar_Id")) Then Throw New Exception("Aide variable DRC non renseignée.")

        'L’aide régionale variable" doit exister et être liée à l’aide forfaitaire existante.
        sSQL = "  SELECT COUNT(*) "
        sSQL &= " FROM DRC_Subvention "
        sSQL &= " WHERE SubventionVar_Id = (SELECT SubventionVar_Id FROM COL_IdfConfig)"
        If Not BDD.ExecuteSelect(sSQL, "IdfAideDRC", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)
        ' Both zero and more than one matching subvention fail this check.
        If dtsResultat.Tables("IdfAideDRC").Rows(0).Item(0) <> 1 Then Throw New Exception("L'aide régionale variable doit être associée à une aide Droits Constatés et une seule.")

        'Vérifier qu’au moins un type de justificatif de Quotient Familial existe en base.
        'Récupérer si nécessaire les types de justificatifs sur WS.
        If Not BDD.ExecuteSelect("SELECT COUNT(*) FROM COL_IdfTypeJustQf", "IdfTypeJustQf", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)
        If dtsResultat.Tables("IdfTypeJustQf").Rows(0).Item(0) = 0 Then Throw New Exception("Aucun type de justificatif de Quotient Familial n'a été récupéré auprès des serveurs de la Région.")

        'Vérifier que les différentes qualités existent en base.
        'Récupérer si nécessaire les qualités auprès des WS.
        If Not BDD.ExecuteSelect("SELECT COUNT(*) FROM COL_IdfRegimeEleve", "IdfRegimeEleve", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)
        If dtsResultat.Tables("IdfRegimeEleve").Rows(0).Item(0) = 0 Then Throw New Exception("Aucune qualité n'a été récupérée auprès des serveurs de la Région.")

        'Vérifier que la correspondance qualité Région / qualité TURBO-Self existe.
        If Not BDD.ExecuteSelect("SELECT COUNT(*) FROM COL_IdfRegimeEleveRegime", "IdfRegimeEleveRegime", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)
        If dtsResultat.Tables("IdfRegimeEleveRegime").Rows(0).Item(0) = 0 Then Throw New Exception("Aucune correspondance entre les qualités de la Région et celles de TURBO-Self n'a été saisie.")

        'Vérifier que toutes les tranches de barème Self ont un tarif Self associé
        sSQL = "  SELECT COUNT(*) "
        sSQL &= " FROM TSC_Bareme "
        sSQL &= " WHERE Bareme_Id NOT IN (SELECT Bareme_Id FROM COL_IdfBaremeTarif) "
        If Not BDD.ExecuteSelect(sSQL, "IdfBaremeTarif", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)
        ' Any band in TSC_Bareme without a row in COL_IdfBaremeTarif makes this check fail.
        If dtsResultat.Tables("IdfBaremeTarif").Rows(0).Item(0) > 0 Then Throw New Exception("Au moins une tranche de barème n'a pas de tarif Self associé.")

        'Vérifier qu’au moins un tarif self existe pour l’année référencée.
        'Récupérer si nécessaire les taux auprès des WS.
        sSQL = "  SELECT COUNT(*) "
        sSQL &= " FROM COL_IdfTrancheTarif "
        sSQL &= " WHERE Annee = " & iAnnee
        If Not BDD.ExecuteSelect(sSQL, "IdfTrancheTarif", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)
        If dtsResultat.Tables("IdfTrancheTarif").Rows(0).Item(0) = 0 Then Throw New Exception("Aucune tranche de tarif pour l'année " & iAnnee & " n'a été récupérée auprès des serveurs de la Région.")

        If Not BDD.ExecuteSelect("SELECT COUNT(*) FROM COL_IdfTypeJustQf", "IdfTypeJustQf", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)
        If dtsResultat.Tables("IdfTypeJustQf").Rows(0).Item(0) = 0 Then Throw New Exception("Aucun type de justificatif de Quotient Familial n'a été récupéré auprès des serveurs de la Région.")

    End Sub


#End Region

#Region "Tables spécifiques des barèmes"


#Region "Tarifs"
    ''' <summary>
    ''' The two ByRef flags are only ever set to True here, so the caller must initialise them.
    ''' </summary>
    Private Shared Sub ModifierBaremes(ByVal iAnnee As Integer, ByRef bBaremesModifies As Boolean, ByRef bBaremesAjoutes As Boolean)
        Dim iQF As Integer
        Dim iBaremeId As Integer
        Dim sTrancheLib As String
        Dim dtsResultat As New DataSet
        Dim rowTranche As DataRow
        Dim i As Integer
        Dim iTranche As Integer
        Dim iTarifTotalPrecedent As Integer
        Dim iTarifIdPrecedent As Integer
        Dim iTarifIdCourant As Integer
        Dim iTarifIdPour1Enfant As Integer
        Dim sSQL As String
        Dim rowPeriode As DataRow
        Dim dtsTmp As DataSet
        Dim iPeriodeId As Integer
        Dim sTrancheLibClean As String
        Dim sTranchesDejaVues As String

        'On vérifie que tous les tarifs ont des lignes bien renseignées à la fois pour le serveur et l'AdC
        'Pour cela, on récupère les infos qui seront stockées :
        sSQL = "  SELECT Code, Vqf, (Trt+Cse) AS TarifTotal "
        sSQL &= " FROM COL_IdfTrancheTarif "
        sSQL &= " WHERE Annee = " & iAnnee
        ' Bands are read by rising ceiling, so "previous" in the loop always means the band
        ' with the next lower Vqf.
        sSQL &= " ORDER BY Vqf "
        If Not BDD.ExecuteSelect(sSQL, "IdfTrancheTarif", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)
        sSQL = "  SELECT Periode_Id "
        sSQL &= " FROM TSC_Periode "
        sSQL &= " WHERE Appli_Id = " & 11
        ' Only periods lying wholly inside the school year are taken: they must start on or
        ' after 1 August of iAnnee and end on or before 31 July of iAnnee+1. For 2015 that is
        ' August 2015 to July 2016. If no period matches, the period loop below does nothing.
        sSQL &= "   AND Periode_Debut >= " & Convert.ToDateBDD(CStr(New Date(iAnnee, 8, 1)))
        sSQL &= "   AND Periode_Fin <= " & Convert.ToDateBDD(CStr(New Date(iAnnee + 1, 7, 31)))
        If Not BDD.ExecuteSelect(sSQL, "Periode", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)

        sTrancheLibClean = ""
        iBaremeId = 0
        iQF = 0
        sTrancheLib = ""
        iTranche = 0
        iTarifIdPour1Enfant = 0
        iTarifTotalPrecedent = 0
        iTarifIdPrecedent = -1
        sTranchesDejaVues = ""

        For i = 0 To dtsResultat.Tables("IdfTrancheTarif").Rows.Count - 1

            rowTranche = dtsResultat.Tables("IdfTrancheTarif").Rows(i)
            sTrancheLibClean = rowTranche.Item("Code")
            iQF = rowTranche.Item("Vqf")

            ' This resets and then fills sTrancheLib, iTranche and iTarifIdPour1Enfant with
            ' the stored label, ceiling and Self tariff of the band it finds. It returns -1
            ' when no variant of the code matches.
            iBaremeId = GetBaremeIdFromBaremeLibOuEquivalent(sTrancheLibClean, sTrancheLib, iTranche, iTarifIdPour1Enfant)

            'Il faut d'abord vérifier si le barème existe, et si le tarif Self existe pour lui :
            If iBaremeId < 1 Then
                'On ajoute le barème s'il n'existe pas :
                iBaremeId = Bareme.InsererBareme(sTrancheLibClean, iQF, 0, 0, 0, 0, 0, True)

                bBaremesAjoutes = True
            Else
                'Si la tranche a changé (cas peu probable) ou si son QF a été modifié (cas probable), on modifie le barème :
                If sTrancheLibClean.CompareTo(sTrancheLib) <> 0 OrElse iQF <> iTranche Then
                    Bareme.ModifierBareme(iBaremeId, sTrancheLibClean, iQF, 0, 0, 0, 0, 0, True)
                    If iQF <> iTranche Then
                        bBaremesModifies = True
                    End If
                End If

                'S'il n'y a pas de tarif Self associé pour l'année à ce barème :
                If iTarifIdPour1Enfant = 0 Then

                    'Si ce barème doit être associé à la même tranche de tarifs que la précédente...
                    If iTarifIdPrecedent > 0 AndAlso iTarifTotalPrecedent = rowTranche.Item("TarifTotal") Then
                        sSQL = " INSERT INTO COL_IdfBaremeTarif (Bareme_Id, Tarif_Id) VALUES ( "
                        sSQL &= iBaremeId & ", "
                        sSQL &= iTarifIdPrecedent & ") "
                        If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)

                    Else
                        Throw New Exception("La tranche '" & sTrancheLib & "' n'a pas de tarif Self associé.")
                    End If
                End If

                'Chaque fin d'année scolaire, le Prix de Journée est forcé à 0. Donc on fait une exception :
                If i = 0 Then
                    'On va récupérer le tarif self le plus élevé correspondant à 1 seul enfant à charge, par défaut ;
                    'On va le stocker pour ne pas faire taper le serveur à chaque passage dans la boucle :
                    GetTarifInfos(iTarifIdPour1Enfant, Appli.Self, Usage.Dejeuner, 1, iTarifTotalPrecedent)
                    iTarifIdPrecedent = iTarifIdPour1Enfant
                End If


                ' Désormais on va voir si le tarif Self pour 1 Enfant doit être modifié :
                'S'il existe déjà un tarif pour cette tranche et que son prix à 1 enfant a changé :
                If iTarifTotalPrecedent <> rowTranche.Item("TarifTotal") Then

                    'Si la tranche s'aligne sur un tarif précedent qui est associé à un barème plus élevé :
                    If iTarifIdPrecedent = iTarifIdPour1Enfant OrElse sTranchesDejaVues.Contains("*" & iTarifIdPour1Enfant & "*") Then

                        iTarifIdPour1Enfant = DevinerTarifIdPourTranche(iAnnee, sTrancheLibClean)

                        If iTarifIdPour1Enfant < 1 Then
                            Throw New Exception("Le tarif associé à la tranche '" & sTrancheLib & "' convient à des tranches plus basses mais pas à celle-ci.")
                        End If

                        'On change le lien :
                        sSQL = " UPDATE COL_IdfBaremeTarif "
                        sSQL &= " SET Tarif_Id = " & iTarifIdPour1Enfant
                        sSQL &= " WHERE Bareme_Id = " & iBaremeId
                        If Not BDD.ExecuteUpdate(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
                        bBaremesModifies = True

                    Else
                        'Sinon, on devine l'ID du tarif le plus haut possible qui peut convenir :
                        iTarifIdCourant = DevinerTarifIdPourTranche(iAnnee, sTrancheLibClean)

                        If iTarifIdCourant < 1 Then
                            Throw New Exception("Le tarif associé à la tranche '" & sTrancheLib & "' convient à des tranches plus basses mais pas à celle-ci.")
                        End If


                        'On vérifie si ce tarif est différent de l'actuel associé
                        If iTarifIdCourant <> iTarifIdPour1Enfant Then
                            'Il sera différent nécessairement pour les premières tranches, dont les Self sont désormais réparties sur plusieurs tranches de barèmes
                            iTarifIdPour1Enfant = iTarifIdCourant
                            'On change le lien :
                            sSQL = " UPDATE COL_IdfBaremeTarif "
                            sSQL &= " SET Tarif_Id = " & iTarifIdPour1Enfant
                            sSQL &= " WHERE Bareme_Id = " & iBaremeId
                            If Not BDD.ExecuteUpdate(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
                            bBaremesModifies = True
                        End If
                    End If
                    'Sinon (si le prix de l'ancienne tranche = le nouveau)
                Else

                    ' When the total equals the previous band's, the band is relinked to that
                    ' band's tariff if it is not already on it.
                    If iTarifIdPour1Enfant <> iTarifIdPrecedent Then

                        'On doit changer l'ID de tarif pour le lui associer
                        iTarifIdPour1Enfant = iTarifIdPrecedent

                        'On change le lien :
                        sSQL = " UPDATE COL_IdfBaremeTarif "
                        sSQL &= " SET Tarif_Id = " & iTarifIdPour1Enfant
                        sSQL &= " WHERE Bareme_Id = " & iBaremeId
                        If Not BDD.ExecuteUpdate(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
                        bBaremesModifies = True

                    End If
                End If

            End If

            'Et enfin, on passe l'ID de tarif et les autres variables en "précédents" pour le prochain tour.
            iTarifTotalPrecedent = rowTranche.Item("TarifTotal")
            iTarifIdPrecedent = iTarifIdPour1Enfant

            ' This records every tariff already given to a band, which is what the test above
            ' uses to keep a higher band from sharing it.
            If Not sTranchesDejaVues.Contains("*" & iTarifIdPour1Enfant & "*") Then
                sTranchesDejaVues &= "*" & iTarifIdPour1Enfant & "*"
            End If

            'Et maintenant les périodes :

            For Each rowPeriode In dtsResultat.Tables("Periode").Rows

                iPeriodeId = rowPeriode.Item("Periode_Id")

                'On regarde si cette tranche est déjà associée à la période
                dtsTmp = New DataSet
                sSQL = "  SELECT Bareme_Plafond_1_Enfant "
                sSQL &= " FROM DRC_BaremePeriode "
                sSQL &= " WHERE Periode_Id = " & iPeriodeId
                sSQL &= "   AND Bareme_Id = " & iBaremeId
                If Not BDD.ExecuteSelect(sSQL, "BaremePeriode", dtsTmp, False) Then Throw New Exception(BDD.ErrorMessage)
                If dtsTmp.Tables("BaremePeriode").Rows.Count > 0 Then
                    'S'il existe une ligne en base BaremePeriode, on vérifie que ses infos sont bien à jour :
                    If dtsTmp.Tables("BaremePeriode").Rows(0).Item("Bareme_Plafond_1_Enfant") <> iQF Then
                        DRC.ModifierBaremePeriode(iBaremeId, iPeriodeId, iQF, 0, 0, 0, 0, 0, True)
                        bBaremesModifies = True
                    End If
                Else
                    DRC.InsererBaremePeriode(iBaremeId, iPeriodeId, iQF, 0, 0, 0, 0, 0, True)
                    bBaremesModifies = True
                End If

            Next

        Next

    End Sub

    ''' <summary>
    ''' Cherche un ID de tarif sachant uniquement le libellé de la tranche ! En s'aidant du nom du tarif
    ''' </summary>
    ''' <param name="sTrancheLib">Libellé de la tranche</param>
    Private Shared Function DevinerTarifIdPourTranche(ByVal iAnnee As Integer, ByVal sTrancheLib As String) As Integer
        ' -1 is returned when the year has no row for this code. Callers treat anything below
        ' 1 as an error.
        Dim iTarifId As Integer = -1
        Dim dtsResultat As New DataSet
        Dim nomTarif As String
        Dim sSQL As String

        sSQL = "  SELECT (Trt+Cse) AS TarifTotalArgent, (Trf+Cse) AS TarifTotalForfait "
        sSQL &= " FROM COL_IdfTrancheTarif "
        sSQL &= " WHERE Annee = " & iAnnee
        sSQL &= "   AND Code = " & Convert.ToTxtBDD(sTrancheLib)

        If Not BDD.ExecuteSelect(sSQL, "IdfTrancheTarif", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)

        If dtsResultat.Tables("IdfTrancheTarif").Rows.Count > 0 Then

            With dtsResultat.Tables("IdfTrancheTarif").Rows(0)

                'Pour identifier un tarif, le plus simple (quoi que complexe) est de passer par son nom :
                nomTarif = "Tarif " _
                        & Convert.AmountToDecimal(.Item("TarifTotalArgent")) & "/" _
                        & Convert.AmountToDecimal(.Item("TarifTotalForfait")) & " " _
                        & GetCurrencySymbol()


                sSQL = "  SELECT Tarif_Id "
                sSQL &= " FROM TSC_Tarif "
                sSQL &= " WHERE Appli_Id = " & 1
                sSQL &= "   AND Tarif_Lib = " & Convert.ToTxtBDD(nomTarif)

                If Not BDD.ExecuteSelect(sSQL, "Tarif", dtsResultat, False) Then Throw New Exception(BDD.ErrorMessage)

                If dtsResultat.Tables("Tarif").Rows.Count > 0 Then
                    iTarifId = dtsResultat.Tables("Tarif").Rows(0).Item("Tarif_Id")
                Else
                    'Si le tarif n'existe pas, on le crée.
                    iTarifId = InsererTarif(nomTarif, .Item("TarifTotalArgent"), -1, -1, -1, -1, True)
                    If iTarifId < 1 Then Throw New Exception("Erreur de création du tarif " & nomTarif & " pour la tranche " & sTrancheLib)
                End If
            End With
        End If
        Return iTarifId

    End Function

#End Region


    Public Shared Function GetBaremeIdFromBaremeLibOuEquivalent(ByVal libelleRecherche As String, ByRef Bareme_Lib As String, ByRef QF As Integer, ByRef TarifSelf As Integer) As Integer
        Dim iBaremeId As Integer

        Bareme_Lib = ""
        QF = 0
        TarifSelf = -1

        ' This loop makes at most two passes. The first tries the label as given. The second
        ' tries it after a final "_A".."_P" has been swapped for "_1".."_16". That label ends
        ' in a digit, so the second pass reaches Exit While. For example, "TRANCHE_B" tries
        ' "TRANCHE_B", "TRANCHE B", "TRANCHEB" and "B", then "TRANCHE_2", "TRANCHE 2",
        ' "TRANCHE2" and "2", and returns -1 if none of them matches.
        While iBaremeId <= 0

            iBaremeId = Collectivite.GetBaremeId(libelleRecherche, Bareme_Lib, QF, TarifSelf)
            If iBaremeId > 0 Then Return iBaremeId

            iBaremeId = Collectivite.GetBaremeId(libelleRecherche.Replace("_", " "), Bareme_Lib, QF, TarifSelf)
            If iBaremeId > 0 Then Return iBaremeId

            iBaremeId = Collectivite.GetBaremeId(libelleRecherche.Replace("_", ""), Bareme_Lib, QF, TarifSelf)
            If iBaremeId > 0 Then Return iBaremeId

            ' The prefix test ignores case but the strip length is fixed, so "tranche_X" and
            ' "TRANCHE_X" both give "X".
            If libelleRecherche.ToLower.StartsWith("tranche_") Then
                iBaremeId = Collectivite.GetBaremeId(libelleRecherche.Substring("Tranche_".Length), Bareme_Lib, QF, TarifSelf)
                If iBaremeId > 0 Then Return iBaremeId
            End If


            'Quelle tête de Turc !
            If libelleRecherche.EndsWith("_A") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "1"
            ElseIf libelleRecherche.EndsWith("_B") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "2"
            ElseIf libelleRecherche.EndsWith("_C") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "3"
            ElseIf libelleRecherche.EndsWith("_D") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "4"
            ElseIf libelleRecherche.EndsWith("_E") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "5"
            ElseIf libelleRecherche.EndsWith("_F") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "6"
            ElseIf libelleRecherche.EndsWith("_G") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "7"
            ElseIf libelleRecherche.EndsWith("_H") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "8"
            ElseIf libelleRecherche.EndsWith("_I") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "9"
            ElseIf libelleRecherche.EndsWith("_J") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "10"
            ElseIf libelleRecherche.EndsWith("_K") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "11"
            ElseIf libelleRecherche.EndsWith("_L") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "12"
            ElseIf libelleRecherche.EndsWith("_M") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "13"
            ElseIf libelleRecherche.EndsWith("_N") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "14"
            ElseIf libelleRecherche.EndsWith("_O") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "15"
            ElseIf libelleRecherche.EndsWith("_P") Then
                libelleRecherche = libelleRecherche.Substring(0, libelleRecherche.Length - 1) & "16"
            Else
                Exit While
            End If
        End While

        Return -1

    End Function

#End Region

#End Region


End Class
