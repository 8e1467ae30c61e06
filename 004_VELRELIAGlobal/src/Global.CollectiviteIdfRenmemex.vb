' Maintains regional aid data for a set of establishments, using a school year that runs from 1
' August of iAnnee to 31 July of the next year. ModifierAidesSelf replaces a host's aid links from
' one source with a new list valid over that school year. RecalculerTrimestresDRC walks every open
' period of the school year and every listed establishment, locking the receivables, adding a
' variable subsidy where it is missing and positive, recalculating each receivable, then
' unlocking. VerifierTranchesAttribuees reassigns each eligible host to the lowest scale bracket
' matching its fiscal income and child count, then pushes the corrected household data into that
' host's following receivables. Every database failure is raised as an exception carrying
' BDD.ErrorMessage.
Partial Public Class CollectiviteIdfRenmemex
    Inherits Collectivite

#Region "Enumérations"
    Public Enum TABLE_TRANSCODAGE
        REGIME_ELEVE = 1
        TYPE_JUST_QF = 2
        TRANCHE_TARIF = 3
    End Enum
    Public Enum STATUT_ELEVE
        PREBAC = 1
        POSTBAC = 2
        APPRENTIS = 3
    End Enum
#End Region

#Region "Modification des aides self d'un élève"
    ''' <summary>
    ''' Always deletes first, so an empty list or "-1" just clears the host's aids from Source_Id.
    ''' Example: iAnnee 2023 with "5, -1, ,7" inserts aids 5 and 7, each dated 2023-08-01 to
    ''' 2024-07-31.
    ''' </summary>
    Private Shared Sub ModifierAidesSelf(ByVal iAnnee As Integer, ByVal Hote_Id As Integer, ByVal Source_Id As Integer, ByVal lstAideId As String)

        Dim cmd As String = "  DELETE FROM AID_HoteAide "
        cmd += " WHERE Hote_Id = " & Hote_Id
        cmd += "   AND Aide_Id IN (SELECT Aide_Id FROM AID_Aide WHERE Source_Id = " & Source_Id & ") "
        If Not BDD.ExecuteDelete(cmd, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' A "-1" entry inside a longer list is skipped by the per-item check below.
        If lstAideId.Length > 0 AndAlso lstAideId <> "-1" Then
            For Each sAide As String In lstAideId.Split(",")
                If sAide.Trim().Length > 0 AndAlso sAide.Trim() <> "-1" Then
                    Dim sAideId As String = sAide.Trim()
                    Dim iAideId As Integer = 0
                    ' Entries that are not integers are silently skipped rather than raising an
                    ' error.
                    If Integer.TryParse(sAideId, iAideId) Then
                        cmd = "INSERT INTO AID_HoteAide "
                        cmd += " (Hote_Id, Aide_Id, HoteAide_Date_Debut, HoteAide_Date_Fin) VALUES ("
                        cmd += Hote_Id & ", "
                        cmd += sAide.Trim() & ", "
                        cmd += Conversion.Convert.ToDateBDD(New Date(iAnnee, 8, 1)) & ", "
                        cmd += Conversion.Convert.ToDateBDD(New Date((iAnnee + 1), 7, 31)) & ") "
                        If Not BDD.ExecuteInsert(cmd, False) Then
                            Throw New Exception(BDD.ErrorMessage)
                        End If
                    End If
                End If
            Next
        End If
    End Sub
#End Region

#Region "Recalcul du tarif d'un foyer ou période s'il ne doit pas être pénalisé"
    ''' <summary>
    ''' lstEtab is a comma-separated list of establishment ids. Every receivable of each open period
    ''' and establishment is recalculated, whether or not a subsidy was added to it.
    ''' </summary>
    Private Shared Sub RecalculerTrimestresDRC(ByVal iAnnee As Integer, ByVal lstEtab As String)

        Dim ds As New DataSet
        Dim cmd As String = "  SELECT TSC_Periode.Periode_Id, (AnneeCivile_Lib || ' : ' || TSC_Periode.Periode_Lib) As Periode_Lib "
        cmd += " FROM TSC_Periode "
        cmd += "   INNER JOIN TSC_AnneeCivile ON TSC_Periode.AnneeCivile_Id = TSC_AnneeCivile.AnneeCivile_Id"
        ' Only periods lying wholly inside the school year are kept, so a period that starts
        ' before 1 August or ends after 31 July is ignored.
        cmd += " WHERE Periode_Debut >= " & Conversion.Convert.ToDateBDD(New Date(iAnnee, 8, 1))
        cmd += "   AND Periode_Fin <= " & Conversion.Convert.ToDateBDD(New Date((iAnnee + 1), 7, 31))
        If Not BDD.ExecuteSelect(cmd, "PeriodesAnnee", ds) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        'Récupération de l'ID de l'aide variable associée à l'aide DRC
        Dim iSubvVarId As Integer = Collectivite.GetConfigSubventionVar()
        Dim iSubvDRCId As Integer

        cmd = "  SELECT Subvention_Id "
        cmd += " FROM DRC_Subvention "
        cmd += " WHERE SubventionVar_Id = " & iSubvVarId
        If Not BDD.ExecuteSelect(cmd, "IdfAideDRC", ds) Then
            Throw New Exception(BDD.ErrorMessage)
        End If
        ' The configured variable subsidy must map to exactly one DRC subsidy; zero matches or
        ' several matches stop the whole run.
        If ds.Tables("IdfAideDRC").Rows.Count <> 1 Then
            Throw New Exception("L'aide régionale variable doit être associée à une aide Droits Constatés et une seule.")
        End If
        iSubvDRCId = ds.Tables("IdfAideDRC").Rows(0)("Subvention_Id")

        'Récupération des périodes au sein desquelles des sessions (particulière ou ligue) sont ouvertes
        Dim iPeriodeId As Integer
        Dim iBlocageCreancesId As Integer
        Dim iEtabId As Integer
        For Each r As DataRow In ds.Tables("PeriodesAnnee").Rows
            iPeriodeId = r("Periode_Id")
            If DRC.IsPeriodeOuverte(iPeriodeId) Then
                ' Each entry is converted to an integer on assignment, so the list must hold only
                ' numeric ids.
                For Each iEtab As String In lstEtab.Split(",")
                    Dim dsCreances As New DataSet
                    iEtabId = iEtab.Trim()
                    'Vérif clôture
                    If DRC.IsPeriodeCloturee(iEtabId, iPeriodeId) Then
                        Throw New Exception("La période '" & r("Periode_Lib") & "' est cloturée. Impossible de modifier les créances.")
                    End If

                    'Blocage des créances
                    iBlocageCreancesId = DRC.GererBlocageCreances(iPeriodeId, iEtabId, "Recalcul des créances suite à modification par la Région Ile de France (RENMEMEX).", False)
                    ' -1 is the failure value returned by the locking call.
                    If iBlocageCreancesId = -1 Then
                        Throw New Exception("Erreur lors du blocage des créances")
                    End If

                    'Parcours des créances
                    cmd = "  SELECT Creance_Id, DRC_Creance.Hote_Id, Hote_Elenom, Hote_Elepre "
                    cmd += " FROM DRC_Creance "
                    cmd += "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = DRC_Creance.Hote_Id "
                    cmd += " WHERE DRC_Creance.Periode_Id = " & iPeriodeId
                    cmd += "   AND DRC_Creance.Etab_Id = " & iEtabId
                    If Not BDD.ExecuteSelect(cmd, "HotesAvecCreance", dsCreances) Then
                        Throw New Exception(BDD.ErrorMessage)
                    End If
                    If dsCreances.Tables("HotesAvecCreance").Rows.Count > 0 Then
                        fMain.ProgressBar.Position = 0
                        fMain.ProgressBar.Visible = True
                        Dim dProgress As Decimal = 0
                        For Each rCreance As DataRow In dsCreances.Tables("HotesAvecCreance").Rows
                            ' Only receivables that have no variable subsidy get one. A computed
                            ' amount of 0 adds nothing, and a negative amount is treated as an
                            ' error.
                            If Not DRC.HasSubventionVariable(rCreance("Creance_Id"), iSubvVarId) Then
                                'La créance ne comporte pas d'aide variable. Création ?
                                Dim iSubventionMotifID As Integer = DRC.GetIdSubventionMotif("")
                                'Calcul du montant de la subvention variable
                                Dim iMntSubvVar As Integer = DRC.CalculerMntSubventionVar(rCreance("Creance_Id"), iSubvDRCId)
                                If iMntSubvVar < 0 Then
                                    Throw New Exception("Erreur lors du recalcul du montant de l'aide variable de " & rCreance("Hote_Elenom") & " " & rCreance("Hote_Elepre"))
                                End If

                                If iMntSubvVar > 0 Then
                                    'Appliquer une aide variable
                                    If Not DRC.AppliquerSubventionMontant(rCreance("Creance_Id"), rCreance("Hote_Id"), iPeriodeId, iSubvDRCId, iSubventionMotifID, iMntSubvVar, rCreance("Hote_Elenom"), rCreance("Hote_Elepre")) Then
                                        Throw New Exception("Erreur lors du recalcul du montant de l'aide variable de " & rCreance("Hote_Elenom") & " " & rCreance("Hote_Elepre"))
                                    End If
                                End If
                            End If

                            'Recalcul de la créance
                            If Not DRC.RecalculerCreance(rCreance("Hote_Id"), iPeriodeId) Then
                                fMain.ProgressBar.Visible = False
                                Throw New Exception("Erreur dans RecalculerCreance de RecalculerTrimestresDRC pour " & rCreance("Hote_Elenom") & " " & rCreance("Hote_Elepre") & ".")
                            End If

                            ' The bar advances by an equal share per row. With 3 rows each step
                            ' adds 33.333…, and the label shows "33.3%", then "66.7%", then
                            ' "100.0%".
                            dProgress += (100 / dsCreances.Tables("HotesAvecCreance").Rows.Count)
                            fMain.ProgressBar.Position = dProgress
                            fMain.ProgressBar.LabelMessage = dProgress.ToString("0.0") & "%"
                        Next
                        fMain.ProgressBar.Visible = False
                    End If
                    ' The lock is released for each establishment and period pair, including pairs
                    ' that had no receivables.
                    DRC.DebloquerCreance(iBlocageCreancesId, False)
                Next
            End If
        Next
    End Sub
#End Region

#Region "Vérifier une anomalie : tranche de barème ne respecte pas le revenu fiscal du foyer"
    ''' <summary>
    ''' Applies only to establishments flagged for this regional specificity. A host is corrected
    ''' only when its stored bracket differs from the computed lowest bracket.
    ''' </summary>
    Private Shared Sub VerifierTranchesAttribuees()

        Dim cmd As String = ""
        Dim ds As New DataSet
        Dim lstEtab As String = Collectivite.GetListeEtabConcernes(CollectiviteSpecificite.IdfRenmemex)
        ' Returning early avoids building an empty IN () clause below.
        If lstEtab.Trim().Length = 0 Then Exit Sub

        ' A host with no bracket gets -1, so it compares as different from the computed bracket
        ' and is corrected.
        cmd = "  SELECT TSF_Hote.Hote_Id, HoteInfos_Revenu_Fiscal, HoteInfos_Nb_Enfants_Charge, COALESCE(TSF_HoteInfos.Bareme_Id, -1) AS Bareme_Id "
        cmd += " FROM TSF_Hote "
        cmd += "   INNER JOIN TSF_HoteInfos ON TSF_HoteInfos.HoteInfos_Id = TSF_Hote.HoteInfos_Id "
        ' The inner join keeps only hosts whose regime appears in COL_IdfRegimeEleveRegime.
        cmd += "   INNER JOIN COL_IdfRegimeEleveRegime ON COL_IdfRegimeEleveRegime.Regime_Id = TSF_Hote.Regime_Id "
        cmd += "   INNER JOIN TSF_Division ON TSF_Division.Division_Id = TSF_Hote.Division_Id "
        ' Hosts in outgoing divisions, deleted hosts and hosts without a fiscal income are
        ' excluded. Only the Hote_Elecom values 0 and 2 are kept.
        cmd += " WHERE TSF_Division.Division_Sortante = False "
        cmd += "   AND TSF_Hote.Hote_Supprime = False "
        cmd += "   AND TSF_Hote.Etab_Id IN (" & lstEtab & ")"
        cmd += "   AND TSF_Hote.Hote_Elecom IN (" & 0 & "," & 2 & ")"
        cmd += "   AND HoteInfos_Revenu_Fiscal IS NOT NULL "
        If Not BDD.ExecuteSelect(cmd, "AnomaliesBaremes", ds) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        Dim iBareme As Integer
        Dim iBaremeActuel As Integer
        Dim sCreanceSuivante As String
        Dim oInfosGeneralesFoyerTS As Bareme.InfosFoyer
        Dim iCreanceId As Integer
        For Each r As DataRow In ds.Tables("AnomaliesBaremes").Rows
            iBareme = Bareme.GetIdTrancheBaremeLaPlusBasse(r("HoteInfos_Revenu_Fiscal"), r("HoteInfos_Nb_Enfants_Charge"), False)
            iBaremeActuel = r("Bareme_Id")
            ' When a mismatch is found, the stored household info is reloaded, given the new
            ' bracket, saved together with the self-aid correction, and the same object is then
            ' propagated.
            If iBareme <> iBaremeActuel Then
                oInfosGeneralesFoyerTS = Bareme.GetInfosFoyerTS(r("Hote_Id"))
                oInfosGeneralesFoyerTS.iBaremeId = iBareme
                Bareme.ModifierInfosFoyerTSEtCorrigerDroitsAuxAidesSelfABareme(r("Hote_Id"), oInfosGeneralesFoyerTS)

                'Récupérer les créances suivantes à partir de maintenant
                sCreanceSuivante = DRC.GetCreancesSuivantesDansAnneeScolaire(r("Hote_Id"), -1, True)

                'Propager les données relevées dans ces créances
                If sCreanceSuivante <> Nothing AndAlso sCreanceSuivante.Trim.Length > 0 Then
                    For Each sCreance As String In sCreanceSuivante.Split(",")
                        ' Int32.Parse throws on any non-numeric entry, which stops the remaining
                        ' hosts.
                        iCreanceId = Int32.Parse(sCreance.Trim)
                        DRC.PropagerInfosFoyerVersCreance(oInfosGeneralesFoyerTS, iCreanceId)
                    Next
                End If
            End If
        Next

    End Sub
#End Region

End Class
