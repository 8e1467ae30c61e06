' Recomputes a créance for one host and period and brings the accounting journal into line with
' the result, alongside small lookups on créances, periods and establishment settings.
' RecalculerCreance is the entry point. It reruns the forfait, bourse, RO and variable-subvention
' recalculations in that order. It then compares the expected amounts with account balances, posts
' the differences through TransfertEntreComptesDRC (first for the hébergement account, then for
' each funding source), and finishes with ReequilibrerCreance. GetCompteCreance supplies the
' créance-side account for every one of those transfers. CalculSoldeCreanceEtInitMontantTaux is
' pure arithmetic with no database access.
Imports System.Data.SqlClient
Imports VELRELIA.Data
Imports VELRELIA.Message
Imports VELRELIA.Const
Imports VELRELIA.Environnement
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinToolbars
Imports System.Text
Imports System.Math
Imports VELRELIA

Partial Public Class DRC

    ''' <summary>
    ''' Returns True only when every step succeeds; any failed query or sub-step leaves through Exit
    ''' Function with False. This method does not itself undo work done by steps that ran before the
    ''' failure.
    ''' </summary>
    Public Shared Function RecalculerCreance(ByVal Hote_Id As Integer,
                                             ByVal Periode_Id As Integer) As Boolean
        ' Stays False on every early exit; it is set to True only once ReequilibrerCreance has
        ' succeeded.
        Dim ReturnValue As Boolean = False
        Dim sSQL As String
        ' One DataSet is shared by every query below, and each result goes into its own named
        ' table. That is why the "EtabConfig" row can still be read when the transfers are posted
        ' further down.
        Dim Data As New DataSet
        Dim Compte_Id_Creance As Integer
        Dim Creance_Id As Integer
        Dim HoteMode As Mode
        ' Starts at 0 and is passed first to every TransfertEntreComptesDRC call in this method.
        Dim i As Integer
        Dim dr As DataRow

        'Récupération de la créance pour la période en cours
        sSQL = "  SELECT * "
        sSQL = sSQL & " FROM DRC_Creance "
        sSQL = sSQL & " WHERE Hote_Id = " & Hote_Id
        sSQL = sSQL & "   AND Periode_Id = " & Periode_Id
        If Not BDD.ExecuteSelect(sSQL, "Creance", Data, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If
        ' When the host has no créance for the period there is nothing to recalculate, so the
        ' function returns False without showing a message.
        If Data.Tables("Creance").Rows.Count = 0 Then Exit Function
        Creance_Id = Data.Tables("Creance").Rows(0)("Creance_Id")
        ' The créance's mode is read once here and handed unchanged to every transfer.
        HoteMode = Data.Tables("Creance").Rows(0)("Hote_Mode")
        'Recalcul du forfait
        If Config_bUseForfaitBareme Then
            ' The forfait is recalculated only when the barème configuration flag is on, and
            ' always before the bourse, RO and subvention steps.
            If Not RecalculerForfaitBareme(Creance_Id, Periode_Id) Then Exit Function
        End If
        'Recalcul des bourses
        If Not RecalculerBourse(Creance_Id, Periode_Id) Then Exit Function
        'Recalcul des rappels
        If Not RecalculerRO(Creance_Id, Periode_Id) Then Exit Function
        'Recalcul des subventions
        If Not RecalculerSubventionVariable(Creance_Id, Periode_Id) Then Exit Function
        'Contrôle du trop perçu
        'Récupératio du compte de la créance qui sera utilisé pour la compensation ou le remboursement du trop perçu
        Dim Histo_Creance As New CreanceHisto(Hote_Id, Periode_Id, False)
        ' Histo_Creance is built only after the four recalculations, and its amounts drive every
        ' balance computed from here on.
        i = 0
        ' GetCompteCreance returns -99 when the lookup fails; the value is used as is in the
        ' transfers below.
        Compte_Id_Creance = GetCompteCreance(Creance_Id)
        'Récupération du compte hébergement
        sSQL = "  SELECT EtabConfig_CompteHebergement "
        sSQL = sSQL & " FROM DRC_EtabConfig "
        sSQL = sSQL & "   INNER JOIN DRC_Creance ON DRC_Creance.Etab_Id = DRC_EtabConfig.Etab_Id "
        sSQL = sSQL & " WHERE DRC_Creance.Creance_Id = " & Creance_Id
        If Not BDD.ExecuteSelect(sSQL, "EtabConfig", Data, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If
        ' A créance whose establishment has no DRC configuration row stops the whole
        ' recalculation, with a message to the user.
        If Data.Tables("EtabConfig").Rows.Count = 0 Then
            msgBox.Show("Veuillez vérifier la configuration droits constatés de votre établissement", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If
        ' The transfers below read the same column from the row again rather than using this
        ' variable.
        Dim CompteHebergement As Integer = Data.Tables("EtabConfig").Rows(0)("EtabConfig_CompteHebergement")
        Dim i_SoldeRo As Integer = 0
        Dim i_SoldeRP As Integer = 0

        ' The part of the forfait that RO and RP, as recorded in the history, have not covered.
        ' Example: forfait 1000, RO 200 and RP 300 give 500.
        i_SoldeRo = Histo_Creance.mntForfait - Histo_Creance.mntRO - Histo_Creance.mntRP
        'Récupération des rappels CI non encore appliqués
        sSQL = "  SELECT SUM(CASE Rappel_Famille = " & DRC.Rappel.Famille.CIRappel & " WHEN True THEN -Rappel_Mnt_Rappel WHEN False THEN Rappel_Mnt_Rappel END) AS Rappel_Mnt_Rappel "
        sSQL = sSQL & " FROM DRC_Rappel "
        sSQL = sSQL & " WHERE Creance_Id = " & Creance_Id
        sSQL = sSQL & "   AND Rappel_Paiement_Separe = False "
        sSQL = sSQL & "   AND Rappel_Famille IN ( " & DRC.Rappel.Famille.CIRappel & ", " & DRC.Rappel.Famille.HebergementRappel & ", " & DRC.Rappel.Famille.CIEncaiss & " ) "

        If Not BDD.ExecuteSelect(sSQL, "RappelHebergement", Data, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If
        'Solde du compte hébergement
        If Data.Tables("RappelHebergement").Rows.Count > 0 Then
            ' An aggregate over no matching rows still returns one row, holding NULL, so the
            ' IsDBNull test treats it as 0. Example: 500 with a rappel sum of 50 leaves 450.
            i_SoldeRo -= IIf(IsDBNull(Data.Tables("RappelHebergement").Rows(0)("Rappel_Mnt_Rappel")), 0, Data.Tables("RappelHebergement").Rows(0)("Rappel_Mnt_Rappel"))
        End If

        ' The actual journal balance of the hébergement account for this host and period, compared
        ' below with the expected figure.
        i_SoldeRP = Journal.GetSoldeCompte(CompteHebergement, Hote_Id, Nothing, Periode_Id)
        'Si le compte Hébergement est négatif on transfert du compte créance vers le compte hébergement
        If i_SoldeRo > i_SoldeRP Then
            If Not TransfertEntreComptesDRC(i,
                                            Creance_Id,
                                            Hote_Id,
                                            HoteMode,
                                            Compte_Id_Creance,
                                            i_SoldeRo - i_SoldeRP,
                                            Data.Tables("EtabConfig").Rows(0)("EtabConfig_CompteHebergement"),
                                            Acte.DroitsConstates,
                                            False,
                                            0,
                                            0,
                                            0,
                                            0) Then Exit Function
            'Si le compte hébergement est positif
        ElseIf i_SoldeRo < i_SoldeRP Then
            ' The mirror case: the hébergement balance is above what is expected, so the surplus
            ' goes back to the créance account. Example: expected 300 against a balance of 450
            ' moves 150.
            If Not TransfertEntreComptesDRC(i,
                                            Creance_Id,
                                            Hote_Id,
                                            HoteMode,
                                            Data.Tables("EtabConfig").Rows(0)("EtabConfig_CompteHebergement"),
                                            i_SoldeRP - i_SoldeRo,
                                            Compte_Id_Creance,
                                            Acte.DroitsConstates,
                                            False,
                                            0,
                                            0,
                                            0,
                                            0) Then Exit Function
        End If
        ' Builds the expected amount per funding source from four parts, each limited to lines not
        ' paid separately. Bourse attributions and RO rappels go to the establishment's bourse
        ' source; subvention attributions and SubvRO rappels go to the source of their subvention.
        ' UNION ALL keeps two parts that yield the same source and sum as separate rows, where
        ' UNION would merge them.
        sSQL = "  SELECT EtabConfig_SourceBourse As Source_Id, SUM(BourseAttrib_Mnt_Bourse_Eleve) AS SoldeSource "
        sSQL = sSQL & " FROM DRC_BourseAttrib "
        sSQL = sSQL & "   INNER JOIN DRC_Creance ON DRC_Creance.Creance_Id = DRC_BourseAttrib.Creance_Id "
        sSQL = sSQL & "   INNER JOIN DRC_EtabConfig ON DRC_Creance.Etab_Id = DRC_EtabConfig.Etab_Id "
        sSQL = sSQL & " WHERE BourseAttrib_Paiement_Separe = False "
        sSQL = sSQL & "   AND DRC_Creance.Creance_Id = " & Creance_Id
        sSQL = sSQL & " GROUP BY EtabConfig_SourceBourse "
        sSQL = sSQL & " UNION ALL "
        sSQL = sSQL & " SELECT Source_Id, SUM(SubventionAttrib_Mnt) AS SoldeSource "
        sSQL = sSQL & " FROM DRC_SubventionAttrib "
        sSQL = sSQL & "   INNER JOIN DRC_Subvention ON DRC_Subvention.Subvention_Id = DRC_SubventionAttrib.Subvention_Id "
        sSQL = sSQL & " WHERE SubventionAttrib_Paiement_Separe = False "
        ' Attributions with no amount entered are left out here rather than counted as zero.
        sSQL = sSQL & "   AND SubventionAttrib_Mnt IS NOT Null "
        sSQL = sSQL & "   AND Creance_Id = " & Creance_Id
        sSQL = sSQL & " GROUP BY Source_Id "
        sSQL = sSQL & " UNION ALL "
        sSQL = sSQL & " SELECT EtabConfig_SourceBourse As Source_Id, SUM(Rappel_Mnt_Rappel) AS SoldeSource "
        sSQL = sSQL & " FROM DRC_Rappel "
        sSQL = sSQL & "   INNER JOIN DRC_Creance ON DRC_Creance.Creance_Id = DRC_Rappel.Creance_Id "
        sSQL = sSQL & "   INNER JOIN DRC_EtabConfig ON DRC_Creance.Etab_Id = DRC_EtabConfig.Etab_Id "
        sSQL = sSQL & " WHERE Rappel_Paiement_Separe = False "
        sSQL = sSQL & "   AND Rappel_Famille = " & Rappel.Famille.RO
        sSQL = sSQL & "   AND DRC_Rappel.Creance_Id = " & Creance_Id
        sSQL = sSQL & " GROUP BY EtabConfig_SourceBourse "
        sSQL = sSQL & " UNION ALL "
        sSQL = sSQL & " SELECT Source_Id, SUM(Rappel_Mnt_Rappel) AS SoldeSource "
        sSQL = sSQL & " FROM DRC_Rappel "
        sSQL = sSQL & "   INNER JOIN DRC_Subvention ON DRC_Subvention.Subvention_Id = DRC_Rappel.Subvention_Id "
        sSQL = sSQL & " WHERE Rappel_Paiement_Separe = False "
        sSQL = sSQL & "   AND Rappel_Famille = " & Rappel.Famille.SubvRO
        sSQL = sSQL & "   AND DRC_Rappel.Creance_Id = " & Creance_Id
        sSQL = sSQL & " GROUP BY Source_Id "
        If Not BDD.ExecuteSelect(sSQL, "SoldeSourceDRC", Data, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If
        '    'Récupération des comptes de contrepartie pour toutes les sources
        sSQL = "  SELECT Source_Id, Compte_Id, 0::int as ResteADonner "
        sSQL = sSQL & " FROM DRC_Source "
        If Not BDD.ExecuteSelect(sSQL, "Source", Data, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If
        Dim Solde_Source As New DataTable("Source")
        ' Solde_Source refers to the "Source" table of the DataSet, so every update below changes
        ' that table.
        Solde_Source = Data.Tables("Source")
        ' The key makes Rows.Find possible. Every Source_Id added below must exist in DRC_Source,
        ' because Find returns Nothing otherwise and the With block then raises an exception.
        Solde_Source.PrimaryKey = New DataColumn() {Solde_Source.Columns("Source_Id")}

        ' Several union rows can share a Source_Id, and each is added to the same row.
        For Each dr In Data.Tables("SoldeSourceDRC").Rows
            With Solde_Source.Rows.Find(dr("Source_Id"))
                .Item("ResteADonner") += dr("SoldeSource")
            End With
        Next
        'Note : pour la subvention tauxZ on applique le solde sur la source 0 : comme cela tant qu'on ne rentre pas de montant manuel
        '       c'est cette source qui est utilisée

        Dim Source_Id_TauxZ As Integer = 0
        ' Each id stays 0 unless the lookup below sets it; per the note above, source 0 is where
        ' TauxZ lands by default.
        Dim Source_Id_TauxA As Integer = 0
        Dim Source_Id_TauxB As Integer = 0
        Dim Source_Id_TauxC As Integer = 0
        Dim Source_Id_TauxD As Integer = 0
        If Not GetSourceTauxSubventions(Creance_Id,
                                        Source_Id_TauxZ,
                                        Source_Id_TauxA,
                                        Source_Id_TauxB,
                                        Source_Id_TauxC,
                                        Source_Id_TauxD) Then Exit Function
        ' Only non-zero rate amounts are added, so a zero amount never needs its source row to
        ' exist.
        If Histo_Creance.mntSubvTauxZ <> 0 Then
            With Solde_Source.Rows.Find(Source_Id_TauxZ)
                .Item("ResteADonner") += Histo_Creance.mntSubvTauxZ
            End With
        End If
        If Histo_Creance.mntSubvTauxA <> 0 Then
            With Solde_Source.Rows.Find(Source_Id_TauxA)
                .Item("ResteADonner") += Histo_Creance.mntSubvTauxA
            End With
        End If
        If Histo_Creance.mntSubvTauxB <> 0 Then
            With Solde_Source.Rows.Find(Source_Id_TauxB)
                .Item("ResteADonner") += Histo_Creance.mntSubvTauxB
            End With
        End If
        If Histo_Creance.mntSubvTauxC <> 0 Then
            With Solde_Source.Rows.Find(Source_Id_TauxC)
                .Item("ResteADonner") += Histo_Creance.mntSubvTauxC
            End With
        End If
        If Histo_Creance.mntSubvTauxD <> 0 Then
            With Solde_Source.Rows.Find(Source_Id_TauxD)
                .Item("ResteADonner") += Histo_Creance.mntSubvTauxD
            End With
        End If

        ' Si il manque 500€ de bourse et de subvention : on aura un solde créance de 500 €
        ' Cependant le solde source est de 1000€ => trop perçu de 500€
        'A ce moment il faut chercher le montant de trop perçu par source puis calculer le trop perçu par rapport à la créance

        sSQL = "  SELECT Source_Id, SUM (COALESCE(Journal_Mnt_Credit, 0) - COALESCE(Journal_Mnt_Debit, 0)) AS SoldeSource "
        sSQL = sSQL & " FROM TSC_Journal "
        sSQL = sSQL & "   INNER JOIN TSC_JournalCreance ON TSC_JournalCreance.Journal_Id = TSC_Journal.Journal_Id "
        sSQL = sSQL & " WHERE Creance_Id = " & Creance_Id
        sSQL = sSQL & "   AND Journal_Acte = " & Acte.TropPercuAvance
        sSQL = sSQL & "   AND Source_Id IS NOT Null "
        sSQL = sSQL & " GROUP BY Source_Id "

        ' Unlike the other queries, a failure here aborts without showing a message.
        If Not BDD.ExecuteSelect(sSQL, "SoldeSourceJournal", Data, False) Then
            Exit Function
        End If

        For Each dr In Data.Tables("SoldeSourceJournal").Rows
            With Solde_Source.Rows.Find(dr("Source_Id"))
                .Item("ResteADonner") += dr("SoldeSource")
            End With
        Next

        ' Settles each source on its own. A positive ResteADonner moves that amount from the
        ' source's account to the créance account, with the Source_Id passed as the tenth
        ' argument. A negative one moves the negated amount the other way, with the Source_Id
        ' passed as the eleventh argument. Example: -250 moves 250 from the créance account to the
        ' source account. Zero posts nothing.
        For Each dr In Solde_Source.Rows
            If dr("ResteADonner") > 0 Then
                If Not TransfertEntreComptesDRC(i,
                                                Creance_Id,
                                                Hote_Id,
                                                HoteMode,
                                                dr("Compte_Id"),
                                                dr("ResteADonner"),
                                                Compte_Id_Creance,
                                                Acte.DroitsConstates,
                                                False,
                                                dr("Source_Id"),
                                                0,
                                                0,
                                                0) Then
                    Exit Function
                End If
            ElseIf dr("ResteADonner") < 0 Then
                If Not TransfertEntreComptesDRC(i,
                                                Creance_Id,
                                                Hote_Id,
                                                HoteMode,
                                                Compte_Id_Creance,
                                                -dr("ResteADonner"),
                                                dr("Compte_Id"),
                                                Acte.DroitsConstates,
                                                False,
                                                0,
                                                dr("Source_Id"),
                                                0,
                                                0) Then
                    Exit Function
                End If
            End If
        Next

        ' Runs last, after every transfer for the hébergement account and the sources has been
        ' posted.
        If Not ReequilibrerCreance(Creance_Id) Then Exit Function

        ReturnValue = True

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Creance_Id is a comma-separated list of ids, and every listed créance gets the same
    ''' modification date. Returns False after a message if the update fails.
    ''' </summary>
    Public Shared Function UpdateDateModifCreance(ByVal Creance_Id As String, ByVal DateModif As Date) As Boolean
        Dim ReturnValue As Boolean = False
        Dim sSQL As String
        Dim ListeIds As New List(Of String)
        Dim Id As Integer

        ' Parts that do not parse as integers are dropped without notice. The kept ones are
        ' re-emitted from the parsed value, so "12, x, 007" becomes "12, 7".
        For Each Part As String In Split(Creance_Id, ",")
            If Integer.TryParse(Trim(Part), Id) Then ListeIds.Add(CStr(Id))
        Next

        sSQL = "  UPDATE DRC_Creance "
        sSQL = sSQL & " SET "
        sSQL = sSQL & " Creance_Modif = " & Conversion.Convert.ToDateBDD(DateModif)
        sSQL = sSQL & " WHERE Creance_Id IN ( " & String.Join(", ", ListeIds) & " ) "
        If Not BDD.ExecuteUpdate(sSQL, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If

        ReturnValue = True

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the créance row together with the host's names and the period label. It returns
    ''' Nothing when no row matches, including when the host or period join finds nothing, and
    ''' throws on a query error instead of showing a message.
    ''' </summary>
    Public Shared Function GetCreanceDataRow(ByVal Creance_Id As Integer) As DataRow
        Dim Data As New DataSet
        Dim sSql As String

        sSql = "  SELECT DRC_Creance.Hote_Id, Hote_Elenom, Hote_Elepre, Periode_Lib, DRC_Creance.Periode_Id, Creance_Constat, Bareme_Id "
        sSql &= " FROM DRC_Creance "
        sSql &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = DRC_Creance.Hote_Id "
        sSql &= "   INNER JOIN TSC_Periode ON TSC_Periode.Periode_Id = DRC_Creance.Periode_Id "
        sSql &= " WHERE Creance_Id = " & Creance_Id

        If Not BDD.ExecuteSelect(sSql, "Creance", Data, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' The table count is checked first, so an empty DataSet yields Nothing instead of an
        ' exception.
        If Data.Tables.Count > 0 AndAlso Data.Tables("Creance").Rows.Count > 0 Then
            Return Data.Tables("Creance").Rows(0)
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Finds the DRC period containing the given date, start inclusive and end exclusive, after
    ''' dropping the time part. If periods overlap, the earliest start wins. Returns Date.MinValue
    ''' when no period matches and throws on a query error.
    ''' </summary>
    Public Shared Function GetDateDebutTrimestre(ByVal theDate As Date) As Date
        Dim Data As New DataSet
        Dim sSql As String

        sSql = "  SELECT Periode_Debut "
        sSql &= " FROM TSC_Periode "
        sSql &= " WHERE Periode_Debut <= " & Conversion.Convert.ToDateBDD(theDate.Date)
        sSql &= "   AND Periode_Fin > " & Conversion.Convert.ToDateBDD(theDate.Date)
        sSql &= "   AND Appli_Id = " & Appli.DRC
        sSql &= " ORDER BY Periode_Debut "

        If Not BDD.ExecuteSelect(sSql, "DateDebutTrimestre", Data) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        If Data.Tables("DateDebutTrimestre").Rows.Count > 0 Then
            Return Data.Tables("DateDebutTrimestre").Rows(0)("Periode_Debut")
        Else
            Return Date.MinValue
        End If
    End Function

    ''' <summary>
    ''' True when the given period is the earliest-starting DRC period whose end is today or later.
    ''' That is the current period or, in a gap between periods, the next one. Example: when period
    ''' 3 has ended and period 4 has not started, only period 4 gives True. A period ending today
    ''' still counts, since the test is &gt;=.
    ''' </summary>
    Public Shared Function IsNowInPeriodeOuJusteAvant(ByVal Periode_Id As Integer) As Boolean
        Dim Data As New DataSet
        Dim sSql As String

        sSql = "  SELECT Periode_Id "
        sSql &= " FROM TSC_Periode "
        sSql &= " WHERE Periode_Fin >= " & Conversion.Convert.ToDateBDD(Now.Date)
        sSql &= "   AND Appli_Id = " & Appli.DRC
        sSql &= " ORDER BY Periode_Debut "

        If Not BDD.ExecuteSelect(sSql, "PeriodeQuiVaBien", Data) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' Returns False when no period qualifies, without comparing any id.
        Return (Data.Tables("PeriodeQuiVaBien").Rows.Count > 0 AndAlso Data.Tables("PeriodeQuiVaBien").Rows(0)("Periode_Id") = Periode_Id)
    End Function

    ''' <summary>
    ''' Works through the fixed deduction order: forfait minus RO, then TauxZ, then before-RP
    ''' amounts, TauxA, TauxB, RP, after-RP amounts, TauxC, TauxD. Each rate applies only to what
    ''' the earlier steps left. Rates are scaled by 10,000 (10000 = 100%): amount x rate / 1,000,000 is in units, which AmountToInteger turns back into cents. The ByRef rate
    ''' amounts are overwritten, and the return value is the créance balance.
    ''' </summary>
    Public Shared Function CalculSoldeCreanceEtInitMontantTaux(ByVal mntForfait As Integer,
                                                      ByVal mntRO As Integer,
                                                      ByVal txSubvZ As Integer,
                                                      ByVal mntBourseAvRP As Integer,
                                                      ByVal txSubvA As Integer,
                                                      ByVal mntSubvAvRP As Integer,
                                                      ByVal txSubvB As Integer,
                                                      ByVal mntRappelAvRP As Integer,
                                                      ByVal txRP As Integer,
                                                      ByVal mntBourseApRP As Integer,
                                                      ByVal txSubvC As Integer,
                                                      ByVal mntSubvApRP As Integer,
                                                      ByVal txSubvD As Integer,
                                                      ByVal mntRappelApRP As Integer,
                                                      ByVal mntPrelevements As Integer,
                                                      ByVal mntEncaissements As Integer,
                                                      ByVal mntReaffectations As Integer,
                                                      ByVal mntTransferts As Integer,
                                                      ByVal mntRemboursements As Integer,
                                                      ByRef mntSubvTauxZ As Integer,
                                                      ByRef mntSubvTauxA As Integer,
                                                      ByRef mntSubvTauxB As Integer,
                                                      ByRef mntRP As Integer,
                                                      ByRef mntSubvTauxC As Integer,
                                                      ByRef mntSubvTauxD As Integer) As Integer

        ' The intermediate remainders are not clamped. Only each computed rate amount is floored
        ' at 0 through Max, so once a remainder goes negative, every later rate amount is 0 rather
        ' than negative.
        Dim mntSolde As Integer
        ' - Calculs annexes -
        ' Récupération du forfait - RO
        Dim RestantForfait As Integer = mntForfait - mntRO
        ' Calcul des montants all_mntPourIsAndRP_SubvTauxZ
        mntSubvTauxZ = System.Math.Max(0, Conversion.Convert.AmountToInteger(RestantForfait * txSubvZ / 1000000))
        ' Calcul du RestantForfait AVANT RP
        Dim RestantForfaitForRP As Integer = RestantForfait - mntSubvTauxZ - mntBourseAvRP
        ' Calcul des montants SubventionTauxA AVANT RP
        mntSubvTauxA = System.Math.Max(0, Conversion.Convert.AmountToInteger(RestantForfaitForRP * txSubvA / 1000000))
        ' Calcul du RestantForfait AVANT les RP
        Dim RestantForfaitAvantSecondeSubvention As Integer = RestantForfaitForRP - mntSubvTauxA - mntSubvAvRP
        ' Calcul des montants SubventionTauxB AVANT RP
        mntSubvTauxB = System.Math.Max(0, Conversion.Convert.AmountToInteger(RestantForfaitAvantSecondeSubvention * txSubvB / 1000000))
        ' Calcul du montant de la RP due
        Dim RestantForfaitAvantRP As Integer = RestantForfaitAvantSecondeSubvention - mntSubvTauxB - mntRappelAvRP
        ' Example: forfait 1000, RO 200, txSubvZ 5000 and mntBourseAvRP 100 give Z = 400, with
        ' 300 left. txRP 10000 then gives RP = 300. With everything else at 0 the balance is
        ' -800 + 400 + 100 + 300 = 0.
        mntRP = System.Math.Max(0, Conversion.Convert.AmountToInteger(RestantForfaitAvantRP * txRP / 1000000))
        ' Si des subv et bourse était tombé APRES la RP.. on les additionne
        ' On prends aussi le cas où le montant dépasserai.. pour qu'il y'ai pas de depassement
        Dim RestantForfaitApresRP As Integer = RestantForfaitAvantRP - mntRP - mntBourseApRP
        ' Calcul des montants SubventionTauxC APRES la RP
        mntSubvTauxC = System.Math.Max(0, Conversion.Convert.AmountToInteger(RestantForfaitApresRP * txSubvC / 1000000))
        ' What is left for TauxD once TauxC and the after-RP subventions are taken out. Example: a
        ' remainder of 100 with a TauxC of 20 and 150 of subventions gives -50, so TauxD is 0.
        Dim RestantForfaitRPAdditionnelCI As Integer = RestantForfaitApresRP - mntSubvTauxC - mntSubvApRP
        ' Calcul des montants SubventionTauxD APRES la RP
        mntSubvTauxD = System.Math.Max(0, Conversion.Convert.AmountToInteger(RestantForfaitRPAdditionnelCI * txSubvD / 1000000))

        ' Calcul du solde créance
        mntSolde = -(mntForfait - mntRO)
        ' The balance starts at minus the amount due after RO, and each amount that covers the
        ' créance is added back. So 0 means fully covered, a negative value is still owed and a
        ' positive value is an excess.
        mntSolde += mntSubvTauxZ
        mntSolde += mntBourseAvRP + mntSubvTauxA + mntSubvAvRP + mntSubvTauxB + mntRappelAvRP
        mntSolde += mntRP
        mntSolde += mntBourseApRP + mntSubvTauxC + mntSubvApRP + mntSubvTauxD + mntRappelApRP
        ' Prélèvements, encaissements, réaffectations and transferts raise the balance exactly
        ' like the covering amounts above.
        mntSolde += mntPrelevements
        mntSolde += mntEncaissements
        mntSolde += mntReaffectations
        mntSolde += mntTransferts
        ' Refunds lower the balance. Example: a balance of 50 with a refund of 50 returns to 0.
        mntSolde -= mntRemboursements

        Return mntSolde

    End Function

    ''' <summary>
    ''' Returns the créance's own account unless the créance is flagged contentieux, in which case
    ''' it returns the establishment's contentieux account. A failed query or a missing créance
    ''' gives -99.
    ''' </summary>
    Public Shared Function GetCompteCreance(ByVal CreanceId As Integer) As Integer
        Dim Data As New DataSet
        Dim sSQL As String

        sSQL = "  SELECT Compte_Id, Creance_Contentieux, Etab_Id "
        sSQL = sSQL & " FROM DRC_Creance "
        sSQL = sSQL & " WHERE Creance_Id = " & CreanceId
        If Not BDD.ExecuteSelect(sSQL, "CompteCreance", Data, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -99
        End If
        If Data.Tables("CompteCreance").Rows.Count = 0 Then Return -99
        ' The "Creance" row is read through this named table; any value other than False falls
        ' through to the contentieux lookup.
        If Data.Tables("CompteCreance").Rows(0)("Creance_Contentieux") = False Then Return Data.Tables("CompteCreance").Rows(0)("Compte_Id")

        sSQL = "  SELECT EtabConfig_CompteContentieux "
        sSQL = sSQL & " FROM DRC_EtabConfig "
        sSQL = sSQL & "   INNER JOIN DRC_Creance ON DRC_Creance.Etab_Id = DRC_EtabConfig.Etab_Id "
        sSQL = sSQL & " WHERE Creance_Id = " & CreanceId
        If Not BDD.ExecuteSelect(sSQL, "CompteContentieux", Data, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -99
        End If
        ' This assumes the establishment has a DRC configuration row, since Rows(0) raises an
        ' exception on an empty result.
        Return Data.Tables("CompteContentieux").Rows(0)("EtabConfig_CompteContentieux")
    End Function

    ''' <summary>
    ''' Sets AvanceTP and CompteTP from the avance type that the créance's establishment names in
    ''' EtabConfig_TypeAvanceRappelEncaiss. It throws on a query error or a missing configuration,
    ''' so a call that returns always returns True.
    ''' </summary>
    Public Shared Function GetConfigTropPercu(ByVal CreanceId As Integer, ByRef AvanceTP As Integer, ByRef CompteTP As Integer) As Boolean
        Dim Data As New DataSet
        Dim sSql As String
        sSql = "  SELECT DRC_TypeAvance.TypeAvance_Id, DRC_TypeAvance.Compte_Id "
        sSql &= " FROM DRC_TypeAvance "
        sSql &= "   INNER JOIN DRC_EtabConfig ON DRC_EtabConfig.EtabConfig_TypeAvanceRappelEncaiss = DRC_TypeAvance.TypeAvance_Id "
        sSql &= "   INNER JOIN DRC_Creance ON DRC_EtabConfig.Etab_Id = DRC_Creance.Etab_Id "
        sSql &= " WHERE Creance_Id = " & CreanceId
        If Not BDD.ExecuteSelect(sSql, "ConfigTropPercu", Data, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If
        If Data.Tables("ConfigTropPercu").Rows.Count = 0 Then
            Throw New Exception("Veuillez vérifier la configuration droits constatés des établissements")
        End If
        AvanceTP = Data.Tables("ConfigTropPercu").Rows(0)("TypeAvance_Id")
        CompteTP = Data.Tables("ConfigTropPercu").Rows(0)("Compte_Id")
        Return True
    End Function

End Class
