' These routines bring the Region-funded meal aid data in line with a school year, for a
' comma-separated list of establishment ids. ModifierMontantsAidesVariablesDRC rebuilds, for each
' period from 1 August to 31 July of the following year, the variable-aid brackets and their
' regime links from the yearly tariff brackets. It reports any change through its ByRef flag.
' AttribuerTarifsSelf and AttribuerAidesSelf go through the hosts of the same establishments and
' reassign the tariff or the Region aids derived from each host's bareme. Every query goes through
' BDD, and any failure throws an Exception carrying BDD.ErrorMessage.
Partial Public Class CollectiviteIdfRenmemex
    Inherits Collectivite

    ''' <summary>
    ''' The method works on each period in four steps. It keeps a snapshot of the period's
    ''' bracket-to-regime links, deletes all of those links, then rebuilds them for each tariff
    ''' bracket and regime. Last, it purges the brackets left without links and compares the new
    ''' links with the snapshot. The flag is only ever set to True and never reset, so the caller
    ''' must start it at False.
    ''' </summary>
    Private Shared Sub ModifierMontantsAidesVariablesDRC(ByVal iAnnee As Integer, ByVal lstEtab As String, ByRef bAidesVariablesDRCModifiees As Boolean)
        Dim rowTranche As DataRow
        Dim ds As DataSet = New DataSet
        Dim QualiteEtab As DataRow
        Dim sSql As String
        Dim dsSubventionPeriode As DataSet
        Dim rowPeriode As DataRow
        Dim sTarifEtabCode As String
        Dim sLocTarifEtab As String
        Dim iSubventionVarId As Integer
        Dim iSubventionBourseId As Integer
        Dim iPeriodeId As Integer
        Dim iTarifEtabId As Integer
        Dim iVqfMax As Integer
        Dim iLocVqfMax As Integer
        Dim iCrb As Integer
        Dim bRegimeSelectionne As Boolean
        Dim bAvantRp As Boolean
        Dim bPaiementSeparea As Boolean
        Dim iSVT As Integer
        Dim iIdRegime As String
        Dim bDemiTarifJeunes2016 As Boolean
        Dim sListeAvecInternat As String
        Dim rowDsIdfTrancheTarif As DataRow
        Dim iVaqf As Integer
        Dim dsExistingSVT As DataSet
        Dim iNbRestauParJour As Integer
        Dim iRP20 As Integer
        Dim iRP30 As Integer
        Dim iRP40 As Integer
        Dim iRp100 As Integer
        Dim rowTrancheRegimeAvant, rowTrancheRegimeApres As DataRow
        Dim iLigne As Integer
        Dim bBaseSurLeJour As Boolean
        Dim iMontant As Integer

        'lecture des barèmes
        sSql = "  SELECT Code, Vqf, Crb "
        sSql &= " FROM COL_IdfTrancheTarif "
        sSql &= " WHERE Annee = " & CStr(iAnnee)
        sSql &= " ORDER BY Vqf "
        If Not BDD.ExecuteSelect(sSql, "IdfTrancheTarif", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' Regimes come from two sources: those used by hosts in Famille or Collectif mode in the
        ' listed establishments, and every regime whose code starts with "forfait" (ILIKE matches
        ' without regard to case). The second half joins TSF_Etab only to require that at least
        ' one listed establishment exists.
        sSql = "  SELECT DISTINCT COL_IdfRegimeEleveRegime.Regime_Id, NbRepasParJour "
        sSql &= " FROM COL_IdfRegimeEleveRegime "
        sSql &= "   INNER JOIN TSF_Hote ON TSF_Hote.Regime_Id = COL_IdfRegimeEleveRegime.Regime_Id "
        sSql &= " WHERE TSF_Hote.Hote_Mode IN (" & EnumHoteMode.Famille & ", " & EnumHoteMode.Collectif & ") "
        sSql &= "   AND TSF_Hote.Etab_Id IN (" & lstEtab & ") "
        sSql &= " UNION DISTINCT "
        sSql &= " SELECT DISTINCT COL_IdfRegimeEleveRegime.Regime_Id, NbRepasParJour "
        sSql &= " FROM COL_IdfRegimeEleveRegime, TSF_Etab "
        sSql &= " WHERE COL_IdfRegimeEleveRegime.Code ILIKE 'forfait%' "
        sSql &= "   AND TSF_Etab.Etab_Id IN (" & lstEtab & ") "
        If Not BDD.ExecuteSelect(sSql, "QualiteEtab", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        'boucle sur les périodes de la date de rentrée à la date de sortie sans considérer dates collèges
        sSql = "  SELECT Periode_Id "
        sSql &= " FROM TSC_Periode "
        sSql &= " WHERE Appli_Id = " & 11
        sSql &= "   AND Periode_Debut >= " & Conversion.Convert.ToDateBDD(CStr(New Date(iAnnee, 8, 1)))
        sSql &= "   AND Periode_Fin <= " & Conversion.Convert.ToDateBDD(CStr(New Date(iAnnee + 1, 7, 31)))
        If Not BDD.ExecuteSelect(sSql, "Periode", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' The variable aid must map to exactly one subvention, and that check runs before any
        ' write. Its Avant_RP and Paiement_Separe values are reused when a missing period row is
        ' created.
        iSubventionVarId = GetConfigSubventionVar()
        sSql = "  SELECT Subvention_Id, Subvention_Paiement_Separe, Subvention_Avant_RP "
        sSql &= " FROM DRC_Subvention "
        sSql &= " WHERE SubventionVar_Id = " & CStr(iSubventionVarId)
        If Not BDD.ExecuteSelect(sSql, "Subvention", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If
        If ds.Tables("Subvention").Rows.Count <> 1 Then
            Throw New Exception("L'aide variable de la Région doit être associée à une aide et une seule. Veuillez corriger ce point.")
        End If

        ' The half-tariff exception is only computed for 2016. The first listed establishment
        ' whose number passes IsEtabAvecFormuleDemandee sets it, and a null number is passed as an
        ' empty string.
        bDemiTarifJeunes2016 = False
        If iAnnee = 2016 Then
            'cas des collèges avec une formule demandée
            sSql = "  SELECT DISTINCT EtabInfos_Num_Etab "
            sSql &= " FROM TSF_EtabInfos "
            sSql &= "   INNER JOIN TSF_Etab USING (EtabInfos_Id) "
            sSql &= " WHERE Etab_Id IN (" & lstEtab & ")"
            If Not BDD.ExecuteSelect(sSql, "Etab", ds, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If
            For Each rowDsIdfTrancheTarif In ds.Tables("Etab").Rows
                If iAnnee = 2016 _
                    AndAlso IsEtabAvecFormuleDemandee(CStr(Conversion.Convert.SiDbNull(rowDsIdfTrancheTarif("EtabInfos_Num_Etab"), Conversion.Convert.RetourDbNull.ChaineVide)), 2016, 2015) Then
                    bDemiTarifJeunes2016 = True
                    Exit For
                End If
            Next
        End If
        ' Regime membership is tested at 172 as the substring "*id*", so this list must wrap each
        ' id in asterisks. For example, regime 7 matches "*7*" but not "*17*".
        sListeAvecInternat = GetQualitesAvecInternat()

        iSubventionBourseId = CInt(ds.Tables("Subvention").Rows(0)("Subvention_Id"))
        bPaiementSeparea = CBool(ds.Tables("Subvention").Rows(0)("Subvention_Paiement_Separe"))
        bAvantRp = CBool(ds.Tables("Subvention").Rows(0)("Subvention_Avant_RP"))
        ' These values are set once, outside both loops, and are not reset per period or per
        ' bracket before each call to GetBaremeIdFromBaremeLibOuEquivalent.
        sTarifEtabCode = ""
        iTarifEtabId = 0
        sLocTarifEtab = ""
        iVqfMax = 0
        iLocVqfMax = 0
        For Each rowPeriode In ds.Tables("Periode").Rows
            iPeriodeId = CInt(rowPeriode("Periode_Id"))

            'Création des subventions période n'existant pas
            dsSubventionPeriode = New DataSet
            sSql = "  SELECT SubventionPeriode_Mnt_Defo "
            sSql &= " FROM DRC_SubventionPeriode "
            sSql &= " WHERE Periode_Id = " & CStr(iPeriodeId)
            sSql &= "   AND Subvention_Id = " & CStr(iSubventionBourseId)
            If Not BDD.ExecuteSelect(sSql, "SubventionPeriode", dsSubventionPeriode, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If
            ' If the subvention has no row for this period, one is created with amount 0 before
            ' the brackets are rebuilt.
            If dsSubventionPeriode.Tables("SubventionPeriode").Rows.Count = 0 Then
                DRC.InsererSubventionPeriode(iPeriodeId, iSubventionBourseId, 0, -1, bPaiementSeparea, bAvantRp, True)
            End If

            ' This snapshot of the links before the rebuild is ordered by tranche then regime, so
            ' it can be compared row by row with the "SVT_Regime_Apres" read at 260.
            sSql = "  SELECT SubventionVarTranche_Id, Regime_Id "
            sSql &= " FROM DRC_SubventionVarTranche_Regime "
            sSql &= " WHERE SubventionVarTranche_Id IN ( "
            sSql &= "          SELECT SubventionVarTranche_Id "
            sSql &= "          FROM DRC_SubventionVarTranche "
            sSql &= "          WHERE Periode_Id = " & iPeriodeId
            sSql &= "            AND SubventionVar_Id = " & iSubventionVarId
            sSql &= "          ) "
            sSql &= " ORDER BY SubventionVarTranche_Id, Regime_Id "
            If Not BDD.ExecuteSelect(sSql, "SVT_Regime_Avant", dsSubventionPeriode, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            ' Deleting every link of the period leaves all its brackets unlinked. Brackets that
            ' are not linked again during the rebuild can then be reused at 211 or purged at 249.
            sSql = "  DELETE FROM DRC_SubventionVarTranche_Regime "
            sSql &= " WHERE SubventionVarTranche_Id IN ( "
            sSql &= "          SELECT SubventionVarTranche_Id "
            sSql &= "          FROM DRC_SubventionVarTranche "
            sSql &= "          WHERE Periode_Id = " & iPeriodeId
            sSql &= "            AND SubventionVar_Id = " & iSubventionVarId
            sSql &= "          ) "
            If Not BDD.ExecuteDelete(sSql, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            For iVaqf = 0 To ds.Tables("IdfTrancheTarif").Rows.Count - 1
                rowTranche = ds.Tables("IdfTrancheTarif").Rows(iVaqf)
                iCrb = CInt(rowTranche("Crb"))
                sTarifEtabCode = CStr(rowTranche("Code"))
                ' An unknown bracket code aborts the whole run. By this point this period's links
                ' have already been deleted.
                iTarifEtabId = GetBaremeIdFromBaremeLibOuEquivalent(sTarifEtabCode, sLocTarifEtab, iVqfMax, iLocVqfMax)
                If iTarifEtabId < 1 Then
                    Throw New Exception("La tranche de barème " & sTarifEtabCode & " n'existe pas.")
                End If
                'foreach qualité
                For Each QualiteEtab In ds.Tables("QualiteEtab").Rows
                    iIdRegime = CStr(QualiteEtab("Regime_Id"))
                    bRegimeSelectionne = True
                    ' A bracket with Crb 0 is not applied, with one exception. In 2016, when a
                    ' participating school asked for the formula, any bracket other than TRANCHE_J
                    ' is still applied to regimes with boarding, with an amount of 0 × meals = 0.
                    If iCrb = 0 Then
                        'cas d'une trancheID sans tarif demandé
                        bRegimeSelectionne = False
                        If iAnnee = 2016 AndAlso bDemiTarifJeunes2016 Then
                            'trancheID différente de trancheJ en 2016
                            If sTarifEtabCode.CompareTo("TRANCHE_J") <> 0 Then
                                'au moins un collège participant et le régime concerne un internat
                                If sListeAvecInternat.Contains("*" & iIdRegime & "*") Then
                                    bRegimeSelectionne = True
                                End If
                            End If
                        End If
                    End If
                    If bRegimeSelectionne Then
                        iNbRestauParJour = CInt(QualiteEtab("NbRepasParJour"))
                        bBaseSurLeJour = True
                        ' The daily amount is Crb times meals per day, copied into the RP20, RP30
                        ' and RP40 amounts, with RP100 set to 0. For example, Crb 150 with 2 meals
                        ' gives 300 for Mnt, Rp20, Rp30 and Rp40.
                        iMontant = iCrb * iNbRestauParJour
                        iRP20 = iMontant
                        iRP30 = iMontant
                        iRP40 = iMontant
                        iRp100 = 0
                        dsExistingSVT = New DataSet
                        ' This looks for an existing bracket of this period and bareme with
                        ' exactly the same values. Several regimes can then share one bracket row.
                        sSql = "  SELECT SubventionVarTranche_Id "
                        sSql &= " FROM DRC_SubventionVarTranche "
                        sSql &= " WHERE SubventionVar_Id = " & CStr(iSubventionVarId)
                        sSql &= "   AND Periode_Id = " & CStr(iPeriodeId)
                        sSql &= "   AND Bareme_Id = " & CStr(iTarifEtabId)
                        sSql &= "   AND SubventionVarTranche_Base_Sur_Jour = " & bBaseSurLeJour
                        sSql &= "   AND SubventionVarTranche_Mnt = " & iMontant
                        sSql &= "   AND SubventionVarTranche_Mnt_Rp20 = " & iRP20
                        sSql &= "   AND SubventionVarTranche_Mnt_Rp30 = " & iRP30
                        sSql &= "   AND SubventionVarTranche_Mnt_Rp40 = " & iRP40
                        sSql &= "   AND SubventionVarTranche_Mnt_Rp100 = " & iRp100
                        If Not BDD.ExecuteSelect(sSql, "SVT_identique", dsExistingSVT, False) Then
                            Throw New Exception(BDD.ErrorMessage)
                        End If
                        ' Linking a regime to an identical bracket does not set the flag. A change
                        ' of links alone is caught later by the snapshot comparison.
                        If dsExistingSVT.Tables("SVT_identique").Rows.Count > 0 Then
                            DRC.InsererSubventionVarTrancheRegime(CInt(dsExistingSVT.Tables("SVT_identique").Rows(0)("SubventionVarTranche_Id")), CInt(iIdRegime), True)
                        Else
                            'recherche d'une tranche existante non associée à modifier
                            bAidesVariablesDRCModifiees = True
                            sSql = "  SELECT SubventionVarTranche_Id "
                            sSql &= " FROM DRC_SubventionVarTranche "
                            sSql &= " WHERE SubventionVar_Id = " & CStr(iSubventionVarId)
                            sSql &= "   AND Periode_Id = " & CStr(iPeriodeId)
                            sSql &= "   AND Bareme_Id = " & CStr(iTarifEtabId)
                            ' Brackets of this bareme that have no link anywhere are candidates
                            ' for reuse, for example one unlinked by the delete at 142 and not yet
                            ' linked again.
                            sSql &= "   AND SubventionVarTranche_Id NOT IN (SELECT SubventionVarTranche_Id FROM DRC_SubventionVarTranche_Regime)"
                            If Not BDD.ExecuteSelect(sSql, "SVT_a_modifier", dsExistingSVT, False) Then
                                Throw New Exception(BDD.ErrorMessage)
                            End If

                            If dsExistingSVT.Tables("SVT_a_modifier").Rows.Count > 0 Then
                                'update de la première tranche existante
                                sSql = "  UPDATE DRC_SubventionVarTranche SET "
                                sSql &= "   SubventionVarTranche_Base_Sur_Jour = " & bBaseSurLeJour
                                sSql &= " , SubventionVarTranche_Mnt = " & iMontant
                                sSql &= " , SubventionVarTranche_Mnt_Rp20 = " & iRP20
                                sSql &= " , SubventionVarTranche_Mnt_Rp30 = " & iRP30
                                sSql &= " , SubventionVarTranche_Mnt_Rp40 = " & iRP40
                                sSql &= " , SubventionVarTranche_Mnt_Rp100 = " & iRp100
                                sSql &= " WHERE SubventionVarTranche_Id = " & dsExistingSVT.Tables("SVT_a_modifier").Rows(0)("SubventionVarTranche_Id")
                                If Not BDD.ExecuteUpdate(sSql, False) Then
                                    Throw New Exception(BDD.ErrorMessage)
                                End If
                                DRC.InsererSubventionVarTrancheRegime(CInt(dsExistingSVT.Tables("SVT_a_modifier").Rows(0)("SubventionVarTranche_Id")), CInt(iIdRegime), True)
                            Else
                                'création d'une ligne avec insererdrcsubventionvartranche
                                iSVT = DRC.InsererSubventionVarTranche(iPeriodeId, iSubventionVarId, iTarifEtabId, sTarifEtabCode, bBaseSurLeJour, iMontant, iRP20, iRP30, iRP40, iRp100, True)
                                DRC.InsererSubventionVarTrancheRegime(iSVT, CInt(iIdRegime), True)
                            End If
                        End If
                    End If
                Next
            Next
            'effacement du 0
            sSql = "  SELECT SubventionVarTranche_Id "
            sSql &= " FROM DRC_SubventionVarTranche "
            sSql &= " WHERE Periode_Id = " & CStr(iPeriodeId)
            sSql &= "   AND SubventionVar_Id = " & CStr(iSubventionVarId)
            sSql &= "   AND (Bareme_Id IS NULL OR SubventionVarTranche_Id NOT IN (SELECT SubventionVarTranche_Id FROM DRC_SubventionVarTranche_Regime)) "
            If Not BDD.ExecuteSelect(sSql, "SubventionVarTranche_a_supprimer", dsSubventionPeriode, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If
            If dsSubventionPeriode.Tables("SubventionVarTranche_a_supprimer").Rows.Count > 0 Then
                sSql = "  DELETE FROM DRC_SubventionVarTranche "
                sSql &= " WHERE Periode_Id = " & CStr(iPeriodeId)
                sSql &= "   AND SubventionVar_Id = " & CStr(iSubventionVarId)
                sSql &= "   AND (Bareme_Id IS NULL OR SubventionVarTranche_Id NOT IN (SELECT SubventionVarTranche_Id FROM DRC_SubventionVarTranche_Regime)) "
                If Not BDD.ExecuteDelete(sSql, False) Then
                    Throw New Exception(BDD.ErrorMessage)
                End If
                bAidesVariablesDRCModifiees = True
            End If
            ' The comparison only runs while nothing has been flagged. Once any period, or the
            ' caller, sets the flag, later periods still rebuild but skip this check.
            If Not bAidesVariablesDRCModifiees Then
                'lecture des Subventions variables associées par tranche selon les régimes
                sSql = "  SELECT SubventionVarTranche_Id, Regime_Id "
                sSql &= " FROM DRC_SubventionVarTranche_Regime "
                sSql &= " WHERE SubventionVarTranche_Id IN ( "
                sSql &= "          SELECT SubventionVarTranche_Id "
                sSql &= "          FROM DRC_SubventionVarTranche "
                sSql &= "          WHERE Periode_Id = " & iPeriodeId
                sSql &= "            AND SubventionVar_Id = " & iSubventionVarId
                sSql &= "          ) "
                sSql &= " ORDER BY SubventionVarTranche_Id, Regime_Id "
                If Not BDD.ExecuteSelect(sSql, "SVT_Regime_Apres", dsSubventionPeriode, False) Then
                    Throw New Exception(BDD.ErrorMessage)
                End If

                ' Both snapshots use the same ordering, so a different row count or any
                ' position-wise difference in tranche or regime marks the aids as modified.
                If dsSubventionPeriode.Tables("SVT_Regime_Avant").Rows.Count <> dsSubventionPeriode.Tables("SVT_Regime_Apres").Rows.Count Then
                    bAidesVariablesDRCModifiees = True
                Else
                    For iLigne = 0 To dsSubventionPeriode.Tables("SVT_Regime_Avant").Rows.Count - 1
                        rowTrancheRegimeAvant = dsSubventionPeriode.Tables("SVT_Regime_Avant").Rows(iLigne)
                        rowTrancheRegimeApres = dsSubventionPeriode.Tables("SVT_Regime_Apres").Rows(iLigne)
                        If rowTrancheRegimeAvant("SubventionVarTranche_Id") <> rowTrancheRegimeApres("SubventionVarTranche_Id") _
                            OrElse rowTrancheRegimeAvant("Regime_Id") <> rowTrancheRegimeApres("Regime_Id") Then
                            bAidesVariablesDRCModifiees = True
                            Exit For
                        End If
                    Next
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each host in Externe or Collectif mode gets the tariff mapped to its bareme in
    ''' COL_IdfBaremeTarif, or the configured default when it has no bareme or no mapping.
    ''' Hote.ModifierTarifSelf is only called when the current tariff differs.
    ''' </summary>
    Private Shared Sub AttribuerTarifsSelf(ByVal iAnnee As Integer, ByVal lstEtab As String)
        Dim ds As DataSet = New DataSet

        'lecture des barèmes
        Dim sSql As String
        sSql = "  SELECT TSC_Bareme.Bareme_Id, Tarif_Id, Bareme_Plafond_1_Enfant "
        sSql &= " FROM COL_IdfBaremeTarif "
        sSql &= "   INNER JOIN TSC_Bareme ON COL_IdfBaremeTarif.Bareme_Id = TSC_Bareme.Bareme_Id "
        sSql &= " ORDER BY Bareme_Plafond_1_Enfant "
        If Not BDD.ExecuteSelect(sSql, "IdfBaremeTarif", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        'lecture des hotes modifiés pour modifier toutes leurs leurs eleves
        sSql = "  SELECT TSF_Hote.Hote_Id, COALESCE(TarifEleve.Tarif_Id, -1) AS Tarif_Id, COL_IdfRegimeEleveRegime.Regime_Id, TSF_HoteInfos.Bareme_Id "
        sSql &= " FROM COL_IdfRegimeEleveRegime "
        sSql &= "   INNER JOIN TSF_Hote ON TSF_Hote.Regime_Id = COL_IdfRegimeEleveRegime.Regime_Id "
        sSql &= "   INNER JOIN TSF_HoteInfos ON TSF_Hote.HoteInfos_Id = TSF_HoteInfos.HoteInfos_Id "
        sSql &= "   LEFT JOIN (SELECT Tarif_Id, Hote_Id FROM TSC_HoteTarif INNER JOIN TSC_Tarif USING (Tarif_Id) WHERE TSC_Tarif.Appli_Id = " & EnumApli.CantineScolaire & ") AS TarifEleve ON TSF_Hote.Hote_Id = TarifEleve.Hote_Id "
        sSql &= " WHERE TSF_Hote.Etab_Id IN (" & lstEtab & ") "
        sSql &= "   AND TSF_Hote.Hote_Mode IN (" & EnumHoteMode.Externe & ", " & EnumHoteMode.Collectif & ") "
        sSql &= "   AND TSF_Hote.Hote_Elecom IN (" & EnumEleveMode.Externe & ", " & EnumEleveMode.Collectif & ") "
        If Not BDD.ExecuteSelect(sSql, "Hotes", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If


        Dim iTarifDefaut As Integer
        Dim iTarif As Integer
        Dim iBaremeId As Integer
        Dim rowHote As DataRow
        Dim aTarifCalcule() As DataRow
        iTarifDefaut = GetConfigTarif()
        For Each rowHote In ds.Tables("Hotes").Rows
            ' A null bareme is replaced through SiDbNull, and only a positive id is looked up.
            ' Otherwise the default tariff applies.
            iBaremeId = CInt(Conversion.Convert.SiDbNull(rowHote("Bareme_Id"), Conversion.Convert.RetourDbNull.MinValeur))
            iTarif = iTarifDefaut
            If iBaremeId > 0 Then
                ' If a bareme maps to several tariffs, the first row returned by Select wins.
                aTarifCalcule = ds.Tables("IdfBaremeTarif").Select("Bareme_Id = " & iBaremeId)
                If aTarifCalcule.Length > 0 Then
                    iTarif = CInt(aTarifCalcule(0)("Tarif_Id"))
                End If
            End If
            If rowHote("Tarif_Id") <> iTarif Then
                If Not Hote.ModifierTarifSelf(CInt(rowHote("Hote_Id")), iTarif, False) Then
                    Throw New Exception(BDD.ErrorMessage)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Each host's expected Region aids are the aids of source GetConfigSourceAide linked to its
    ''' bareme. They are compared as text with the aids it holds and their date ranges, and
    ''' ModifierAidesSelf is called when either differs.
    ''' </summary>
    Private Shared Sub AttribuerAidesSelf(ByVal iAnnee As Integer, ByVal lstEtab As String)
        Dim ds As DataSet = New DataSet

        'lecture des barèmes avec aides majorantes
        Dim sDate As String
        Dim aideRegion As Integer = GetConfigSourceAide()

        ' The expected date range is written in the same "start-end" form as AidesRegionDebutFin.
        ' For example, 2016 gives "2016-08-01-2017-07-31", which matches only when every current
        ' aid runs exactly from 1 August to 31 July.
        sDate = CStr(iAnnee) & "-08-01-" & CStr(iAnnee + 1) & "-07-31"

        Dim sSql As String
        sSql = "  SELECT TSC_Bareme.Bareme_Id, Aide_Id, Bareme_Plafond_1_Enfant "
        sSql &= " FROM AID_Aide "
        sSql &= "   INNER JOIN TSC_Bareme ON AID_Aide.Bareme_Id = TSC_Bareme.Bareme_Id "
        sSql &= " WHERE Source_Id = " & aideRegion
        sSql &= " ORDER BY Bareme_Plafond_1_Enfant "
        If Not BDD.ExecuteSelect(sSql, "BaremeAide", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        'lecture des hotes modifiés pour modifier toutes leurs leurs eleves
        sSql = "  SELECT TSF_Hote.Hote_Id, TSF_HoteInfos.Bareme_Id, "
        sSql &= "        COALESCE(GROUP_CONCAT(Aides.Aide_Id::text), '-1') AS AidesRegion, "
        sSql &= "        COALESCE(GROUP_CONCAT(DISTINCT COALESCE(Aides.HoteAide_Date_Debut::text, '0') || '-' || COALESCE(Aides.HoteAide_Date_Fin::text, '0')), 'sans date') AS AidesRegionDebutFin  "
        sSql &= " FROM COL_IdfRegimeEleveRegime "
        sSql &= "   INNER JOIN TSF_Hote ON TSF_Hote.Regime_Id = COL_IdfRegimeEleveRegime.Regime_Id "
        sSql &= "   INNER JOIN TSF_HoteInfos ON TSF_Hote.HoteInfos_Id = TSF_HoteInfos.HoteInfos_Id "
        sSql &= "   LEFT JOIN (SELECT AID_HoteAide.Aide_Id, Hote_Id, HoteAide_Date_Debut, HoteAide_Date_Fin FROM AID_HoteAide INNER JOIN AID_Aide USING (Aide_Id) WHERE Source_Id = " & aideRegion & ") AS Aides ON TSF_Hote.Hote_Id = Aides.Hote_Id "
        sSql &= " WHERE TSF_Hote.Etab_Id IN (" & lstEtab & ") "
        sSql &= "   AND TSF_Hote.Hote_Mode IN (" & EnumHoteMode.Externe & ", " & EnumHoteMode.Collectif & ") "
        sSql &= "   AND TSF_Hote.Hote_Elecom IN (" & EnumEleveMode.Externe & ", " & EnumEleveMode.Collectif & ") "
        sSql &= " GROUP BY TSF_Hote.Hote_Id, TSF_HoteInfos.Bareme_Id "
        If Not BDD.ExecuteSelect(sSql, "Hotes", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If


        Dim iBaremeId As Integer
        Dim rowHote As DataRow
        Dim sAideModifAnnuelle As String
        Dim rowAideCalcule As DataRow
        Dim aAideCalcule() As DataRow
        For Each rowHote In ds.Tables("Hotes").Rows
            iBaremeId = CInt(Conversion.Convert.SiDbNull(rowHote("Bareme_Id"), Conversion.Convert.RetourDbNull.MinValeur))
            sAideModifAnnuelle = ""
            If iBaremeId > 0 Then
                'calcul des aides
                aAideCalcule = ds.Tables("BaremeAide").Select("Bareme_Id = " & iBaremeId)
                If aAideCalcule.Length > 0 Then
                    For Each rowAideCalcule In aAideCalcule
                        ' Expected ids are joined with ", ". For example, aids 12 and 15 give "12,
                        ' 15", so an equal comparison needs the stored concatenation to use the
                        ' same separator and order.
                        If sAideModifAnnuelle.Length > 0 Then
                            sAideModifAnnuelle &= ", "
                        End If
                        sAideModifAnnuelle &= rowAideCalcule("Aide_Id")
                    Next
                End If
            End If
            ' An empty expected list becomes "-1", the same value the query uses for a host with
            ' no aid.
            If sAideModifAnnuelle.Length = 0 Then
                sAideModifAnnuelle = "-1"
            End If
            ' Hosts with no expected aid and no current aid are left alone. Otherwise an update
            ' runs when the lists differ or the dates differ. For example, the same aids stored as
            ' "0-0" instead of the school-year range still trigger ModifierAidesSelf.
            If sAideModifAnnuelle <> "-1" _
                OrElse rowHote("AidesRegion") <> "-1" Then
                If rowHote("AidesRegion") <> sAideModifAnnuelle _
                    OrElse rowHote("AidesRegionDebutFin") <> sDate Then
                    ModifierAidesSelf(iAnnee, CInt(rowHote("Hote_Id")), aideRegion, sAideModifAnnuelle)
                End If
            End If
        Next
    End Sub

End Class
