' Reads and maintains receivables (DRC_Creance) for the DRC class. It picks the receivable a
' payment should go to, fetches edition texts and titles, computes receivable balances from
' journal lines or from stored account balances, and links journal lines to receivables. It also
' changes a receivable's division, prepares the accounts for a payment split and rebuilds
' receivable labels. Every method builds SQL text, runs it through the shared BDD object and reads
' the result from a DataSet table named per query. Balances are credit minus debit over the
' receivable, past-receivable, litigation and advance-type accounts configured per establishment,
' so the same account filter recurs in several queries. Most methods show database errors in a
' message box and return a neutral value; GetCreanceSurLaquelleEncaisser throws instead, and
' ModifierDivisionCreance hands errors to Data.GererRetourErreur.
Imports VELRELIA.Config
Imports VELRELIA.Conversion

Partial Public Class DRC

    ''' <summary>
    ''' Returns the Creance_Id to credit a payment against for the host, or 0 when the host has no
    ''' eligible receivable. The establishment flag read first decides both the ordering of the
    ''' candidates and whether their balances are considered.
    ''' </summary>
    Public Shared Function GetCreanceSurLaquelleEncaisser(ByVal Hote_Id As Integer, _
                                                          ByVal Etab_Id As Integer) As Integer

        Dim intPlusAncienne As Integer = 0
        Dim dsetPlusAncienne As New DataSet
        Dim strQuery As String

        ' Etab_Id is used only for this configuration read; the receivable query below filters on
        ' the host and on the host's own establishment.
        strQuery = "  SELECT EtabEspaceNum_EncaissDrcCreancePlusAncienne "
        strQuery &= " FROM INT_EtabEspaceNum "
        strQuery &= " WHERE Etab_Id = " & Etab_Id
        If Not BDD.ExecuteSelect(strQuery, "PlusAncienne", dsetPlusAncienne) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        Dim blnPlusAncienne As Boolean = False
        ' A missing configuration row, or a value CBool cannot convert, lands in the Catch and is
        ' rethrown with a generic message, so callers see a single kind of error.
        Try
            blnPlusAncienne = CBool(dsetPlusAncienne.Tables("PlusAncienne").Rows(0)("EtabEspaceNum_EncaissDrcCreancePlusAncienne"))
        Catch ex As Exception
            Throw New Exception("Erreur de lecture dans la table 'PlusAncienne'. " & _
                                "Contacter le service développement au 01.02.03.04.05")
        End Try

        Dim SoldeRow As DataRow
        ' SoldeCreance is selected, and CreanceSolde joined, only in "oldest" mode, because that
        ' is the only mode whose loop below reads balances.
        strQuery = "  SELECT DRC_Creance.Creance_Id, Creance_Avis_Detail" & _
                    IIf(blnPlusAncienne, ", SoldeCreance ", "")
        strQuery &= " FROM DRC_Creance "
        strQuery &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = DRC_Creance.Hote_Id "
        strQuery &= "   INNER JOIN TSC_Periode ON TSC_Periode.Periode_Id = DRC_Creance.Periode_Id "
        If blnPlusAncienne Then
            strQuery &= " INNER JOIN CreanceSolde ON DRC_Creance.Creance_Id = CreanceSolde.Creance_Id "
        End If
        strQuery &= " WHERE DRC_Creance.Hote_Id = " & Hote_Id
        strQuery &= "   AND TSF_Hote.Etab_Id = DRC_Creance.Etab_Id "
        ' Excluded are receivables in litigation, those whose period and establishment pair
        ' appears in DRC_Cloture, and those whose establishment differs from the host's.
        strQuery &= "   AND Creance_Contentieux = False "
        strQuery &= "   AND (TSC_Periode.Periode_Id, DRC_Creance.Etab_Id) " & _
                    "NOT IN (SELECT Periode_Id, Etab_Id FROM DRC_Cloture) "
        ' The oldest period comes first when the flag is set and the newest first otherwise; the
        ' loop takes the first match in this order.
        strQuery &= " ORDER BY Periode_Debut " & IIf(blnPlusAncienne, "ASC", "DESC")
        ' Uses the same DataSet as the flag query, under a separate table name.
        If Not BDD.ExecuteSelect(strQuery, "CreanceSurLaquelleEncaisser", dsetPlusAncienne) Then
            Throw New Exception(BDD.ErrorMessage)
        End If
        If dsetPlusAncienne.Tables("CreanceSurLaquelleEncaisser").Rows.Count > 0 Then
            For Each SoldeRow In dsetPlusAncienne.Tables("CreanceSurLaquelleEncaisser").Rows
                ' In oldest mode, the first row with a negative balance is remembered even without
                ' avis detail, as a fallback if no later row has detail.
                If blnPlusAncienne Then
                    If intPlusAncienne = 0 Then
                        If SoldeRow("SoldeCreance") < 0 Then
                            intPlusAncienne = SoldeRow("Creance_Id")
                        End If
                    End If
                End If
                ' A row with avis detail wins and ends the loop: in oldest mode only if its
                ' balance is negative, otherwise unconditionally. Example with ascending rows A
                ' (balance -10, no detail) and B (balance -5, detail): A is remembered, then B
                ' replaces it and is returned. If B had no detail, A would be returned.
                If Not IsDBNull(SoldeRow("Creance_Avis_Detail")) Then
                    If blnPlusAncienne Then
                        If SoldeRow("SoldeCreance") < 0 Then
                            intPlusAncienne = SoldeRow("Creance_Id")
                            Exit For
                        End If
                    Else
                        intPlusAncienne = SoldeRow("Creance_Id")
                        Exit For
                    End If
                End If
            Next
            ' When no row matched, this falls back to the first row of the ordered list, whatever
            ' its balance or detail.
            If intPlusAncienne < 1 Then
                intPlusAncienne = dsetPlusAncienne.Tables("CreanceSurLaquelleEncaisser").Rows(0).Item("Creance_Id")
            End If
        End If

        Return intPlusAncienne
    End Function

    ''' <summary>
    ''' Returns the stored RTF content of one edition text, or an empty string when the query fails
    ''' (after a message box) or no row matches.
    ''' </summary>
    Public Shared Function GetEditionDRC_RTF(ByVal EditionTexte_Id As Integer) As String

        Dim strQuery As String = String.Empty
        Dim dsetEditionEdition As New DataSet

        strQuery = "  SELECT EditionTexte_ContenuRTF "
        strQuery &= " FROM DRC_EditionTexte "
        ' The tab only separates WHERE from the condition.
        strQuery &= " WHERE" & vbTab & "EditionTexte_Id = " & EditionTexte_Id
        If Not BDD.ExecuteSelect(strQuery, "EditionDRC_RTF", dsetEditionEdition) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If
        If dsetEditionEdition.Tables("EditionDRC_RTF").Rows.Count > 0 Then
            Return dsetEditionEdition.Tables("EditionDRC_RTF").Rows(0).Item("EditionTexte_ContenuRTF")
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Follows the same pattern as GetEditionDRC_RTF and returns the title of the edition with that
    ''' number, or an empty string.
    ''' </summary>
    Public Shared Function GetEditionDRC_Titre(ByVal Edition_Num As Integer) As String

        Dim strQuery As String = String.Empty
        Dim dsetEditionEdition As New DataSet

        strQuery = "  SELECT Edition_Titre "
        strQuery &= " FROM DRC_Edition "
        strQuery &= " WHERE" & vbTab & "Edition_Num = " & Edition_Num
        If Not BDD.ExecuteSelect(strQuery, "EditionDRC_Titre", dsetEditionEdition) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If
        If dsetEditionEdition.Tables("EditionDRC_Titre").Rows.Count > 0 Then
            Return dsetEditionEdition.Tables("EditionDRC_Titre").Rows(0).Item("Edition_Titre")
        End If

        Return ""
    End Function

    ''' <summary>
    ''' Builds a DataSet with one row per host, period and receivable holding its balance. The rows
    ''' can be restricted to comma-separated host and period id lists and to a balance sign. When
    ''' AvecAvanceChild is True, it adds a child table of per-advance-type balances linked by the
    ''' relation "rel". Returns Nothing if either query fails.
    ''' </summary>
    Public Shared Function GetListeSoldeCreance(Optional ByVal lstHoteId As String = "", _
                                                Optional ByVal lstPeriodeId As String = Nothing, _
                                                Optional ByVal type As TypeSoldeCreance = TypeSoldeCreance.Toutes, _
                                                Optional ByVal AvecAvanceChild As Boolean = True) As DataSet
        Dim strQuery As String = String.Empty
        Dim dsetRelevé As New DataSet

        strQuery = "  SELECT J.Hote_Id, Cr.Periode_Id, Cr.Creance_Id, Cr.Creance_Lib, Cr.Compte_Id,"
        ' The balance is credit minus debit summed over the journal lines. SoldeCreance divides it
        ' by 100 and formats it as text with two decimals, while SoldeCreance_Num keeps the raw
        ' integer sum. For example, credits of 5000 and debits of 12000 give SoldeCreance_Num
        ' -7000 and SoldeCreance -70 with two decimals.
        strQuery &= "   To_Char(FLOAT4(SUM( COALESCE(J.Journal_Mnt_Credit,0) - COALESCE(J.Journal_Mnt_Debit,0) )) / 100 , '9990D99') As SoldeCreance, "
        strQuery &= "   SUM( COALESCE(J.Journal_Mnt_Credit,0) - COALESCE(J.Journal_Mnt_Debit,0) ) As SoldeCreance_Num "
        strQuery &= " FROM DRC_Creance AS Cr"
        strQuery &= " INNER JOIN DRC_EtabConfig AS EC ON EC.Etab_Id = Cr.Etab_Id"
        strQuery &= " INNER JOIN TSC_Periode AS P ON P.Periode_Id = Cr.Periode_Id"
        strQuery &= " INNER JOIN TSC_JournalCreance AS JC ON JC.Creance_Id = Cr.Creance_Id"
        strQuery &= " INNER JOIN TSC_Journal AS J ON J.Journal_Id = JC.Journal_Id"
        strQuery &= " INNER JOIN TSC_Compte AS Cpt ON Cpt.Compte_Id = J.Compte_Id"
        ' Only journal lines on the establishment's receivable, past-receivable or litigation
        ' account, or on any advance-type account, count toward the balance.
        strQuery &= " WHERE" & vbTab & "(  J.Compte_Id = EC.EtabConfig_CompteCreance"
        strQuery &= " " & vbTab & "    OR J.Compte_Id = EC.EtabConfig_CompteCreancePassee"
        strQuery &= " " & vbTab & "    OR J.Compte_Id = EC.EtabConfig_CompteContentieux"
        strQuery &= " " & vbTab & "    OR J.Compte_Id IN (SELECT DRC_TypeAvance.Compte_Id FROM DRC_TypeAvance)"
        strQuery &= " " & vbTab & "    )"
        ' Id lists go through ListeIdsBDD, which parses each entry as an integer before it is
        ' placed in the IN clause; an invalid entry throws ArgumentException rather than returning
        ' Nothing.
        If lstPeriodeId <> Nothing AndAlso lstPeriodeId.Trim.Length > 0 Then
            strQuery &= " AND P.Periode_Id IN (" & ListeIdsBDD(lstPeriodeId) & ")"
        End If
        If lstHoteId.Trim.Length > 0 Then
            strQuery &= " AND Cr.Hote_Id IN ( " & ListeIdsBDD(lstHoteId) & " )"
        End If
        ' Rows are always restricted to the establishments returned by Autorisation.GetListEtab.
        strQuery &= "   AND Cr.Etab_Id IN (" & Autorisation.GetListEtab & ") "
        strQuery &= " GROUP BY J.Hote_Id, Cr.Periode_Id, Cr.Creance_Id, Cr.Creance_Lib, Cr.Compte_Id"
        ' HAVING filters on the same raw sum: above zero for CreancesAvecAvance, zero for
        ' CreancesZero and below zero for CreancesAvecResteDu. With the -7000 example, only
        ' CreancesAvecResteDu and Toutes keep the row.
        If type <> TypeSoldeCreance.Toutes Then
            strQuery &= " HAVING SUM( COALESCE(J.Journal_Mnt_Credit,0) - COALESCE(J.Journal_Mnt_Debit,0) )"
            Select Case type
                Case TypeSoldeCreance.CreancesAvecAvance
                    strQuery &= " > 0"
                Case TypeSoldeCreance.CreancesZero
                    strQuery &= " = 0"
                Case TypeSoldeCreance.CreancesAvecResteDu
                    strQuery &= " < 0"
            End Select
        End If
        strQuery &= " ORDER BY Hote_Id, Periode_Id, Creance_Id"
        If Not BDD.ExecuteSelect(strQuery, "ListeSoldeCreance", dsetRelevé) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        If AvecAvanceChild Then
            ' The child query gives the balance per receivable and advance type over every journal
            ' link that carries a TypeAvance_Id. It applies the same period, host and
            ' establishment filters, but no account filter and no sign filter.
            strQuery = "  SELECT Cr.Creance_Id, TA.TypeAvance_Id, TA.TypeAvance_Num, TA.TypeAvance_Lib,"
            strQuery &= " " & vbTab & "To_Char(FLOAT4(SUM( COALESCE(J.Journal_Mnt_Credit,0) - COALESCE(J.Journal_Mnt_Debit,0) )) / 100, '9990D99') As SoldeAvance"
            strQuery &= " FROM DRC_Creance AS Cr"
            strQuery &= " INNER JOIN TSC_Periode AS P ON P.Periode_Id = Cr.Periode_Id"
            strQuery &= " INNER JOIN TSC_JournalCreance AS JC ON JC.Creance_Id = Cr.Creance_Id"
            strQuery &= " INNER JOIN TSC_Journal AS J ON J.Journal_Id = JC.Journal_Id"
            strQuery &= " INNER JOIN DRC_TypeAvance AS TA ON TA.TypeAvance_Id = JC.TypeAvance_Id"
            strQuery &= " WHERE" & vbTab & "JC.TypeAvance_Id IS NOT NULL"
            If lstPeriodeId <> Nothing AndAlso lstPeriodeId.Trim.Length > 0 Then
                strQuery &= " AND P.Periode_Id IN (" & ListeIdsBDD(lstPeriodeId) & ")"
            End If
            If lstHoteId.Trim.Length > 0 Then
                strQuery &= " AND Cr.Hote_Id IN ( " & ListeIdsBDD(lstHoteId) & " )"
            End If
            strQuery &= "   AND Cr.Etab_Id IN (" & Autorisation.GetListEtab & ") "
            strQuery &= " GROUP BY Cr.Creance_Id, TA.TypeAvance_Id, TA.TypeAvance_Num, TA.TypeAvance_Lib"
            strQuery &= " ORDER BY Creance_Id, TypeAvance_Num"
            If Not BDD.ExecuteSelect(strQuery, "AvanceChild", dsetRelevé) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return Nothing
            End If

            Dim ParentColumn As DataColumn = dsetRelevé.Tables("ListeSoldeCreance").Columns("Creance_Id")
            Dim childColumn As DataColumn = dsetRelevé.Tables("AvanceChild").Columns("Creance_Id")
            ' createConstraints is False, so no unique or foreign key constraint is added.
            ' AvanceChild rows whose receivable was dropped by the HAVING clause therefore stay in
            ' the table without blocking the relation.
            Dim Relation As New DataRelation("rel", ParentColumn, childColumn, False)
            dsetRelevé.Relations.Add(Relation)
        End If

        Return dsetRelevé
    End Function

    ''' <summary>
    ''' Turns a comma-separated id list into normalized integer text for an SQL IN clause: "3, 7
    ''' ,12" becomes "3,7,12". Any entry that does not parse, including an empty one as in "3,,7",
    ''' throws ArgumentException quoting the whole list.
    ''' </summary>
    Private Shared Function ListeIdsBDD(ByVal lstIds As String) As String
        Dim ids As New System.Collections.Generic.List(Of String)
        For Each strId As String In lstIds.Split(","c)
            Dim intId As Integer
            If Not Integer.TryParse(strId.Trim(), intId) Then
                Throw New ArgumentException("Liste d'identifiants invalide : " & lstIds)
            End If
            ' Invariant culture keeps the digits free of locale formatting.
            ids.Add(intId.ToString(System.Globalization.CultureInfo.InvariantCulture))
        Next
        Return String.Join(",", ids)
    End Function

    ''' <summary>
    ''' Writes into SoldeCreance the raw integer balance of one receivable, using credit minus debit
    ''' and the same account filter as GetListeSoldeCreance. Returns False only when the query
    ''' fails; a receivable with no matching journal lines yields 0 and True. Unlike the list, it is
    ''' not restricted to authorized establishments.
    ''' </summary>
    Public Shared Function GetSoldeCreance(ByVal Creance_Id As Integer, _
                                           ByRef SoldeCreance As Integer) As Boolean

        Dim strQuery As String = String.Empty
        Dim dsetRelevé As New DataSet

        strQuery = "  SELECT Cr.Creance_Id, "
        strQuery &= "   SUM( COALESCE(J.Journal_Mnt_Credit,0) - COALESCE(J.Journal_Mnt_Debit,0) ) As SoldeCreance "
        strQuery &= " FROM DRC_Creance AS Cr"
        strQuery &= " INNER JOIN DRC_EtabConfig AS EC ON EC.Etab_Id = Cr.Etab_Id "
        strQuery &= " INNER JOIN TSC_Periode AS P ON P.Periode_Id = Cr.Periode_Id "
        strQuery &= " INNER JOIN TSC_JournalCreance AS JC ON JC.Creance_Id = Cr.Creance_Id "
        strQuery &= " INNER JOIN TSC_Journal AS J ON J.Journal_Id = JC.Journal_Id "
        strQuery &= " WHERE" & vbTab & "(  J.Compte_Id = EC.EtabConfig_CompteCreance "
        strQuery &= " " & vbTab & "    OR J.Compte_Id = EC.EtabConfig_CompteCreancePassee "
        strQuery &= " " & vbTab & "    OR J.Compte_Id = EC.EtabConfig_CompteContentieux "
        strQuery &= " " & vbTab & "    OR J.Compte_Id IN (SELECT DRC_TypeAvance.Compte_Id FROM DRC_TypeAvance) "
        strQuery &= " " & vbTab & "    )"
        strQuery &= " AND Cr.Creance_Id = " & Creance_Id
        strQuery &= " GROUP BY Cr.Creance_Id "
        If Not BDD.ExecuteSelect(strQuery, "SoldeCreance", dsetRelevé) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Tables(0) is the only table in this fresh DataSet, the one named SoldeCreance.
        If dsetRelevé.Tables(0).Rows.Count > 0 Then
            SoldeCreance = dsetRelevé.Tables(0).Rows(0).Item("SoldeCreance")
            Return True
        End If

        SoldeCreance = 0
        Return True
    End Function

    ''' <summary>
    ''' Sums the host's stored per-account balances from TSC_HoteCompteSolde over the same four
    ''' account families, taken from its establishment's configuration, rather than recomputing them
    ''' from journal lines.
    ''' </summary>
    Public Shared Function GetSoldeDroitConstates(ByVal _HoteId As Integer, _
                                                  ByRef _SoldeDroitConstates As Integer) As Boolean
        Dim dsetSoldeDroitConstates As New DataSet

        ' An aggregate without GROUP BY returns one row, and COALESCE makes its value 0 when no
        ' balance row matches.
        Dim strQuery As String = "  SELECT COALESCE(SUM(HoteCompteSolde_Solde),0) AS SoldeDRC "
        strQuery &= " FROM TSC_HoteCompteSolde "
        strQuery &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSC_HoteCompteSolde.Hote_Id "
        strQuery &= "   INNER JOIN DRC_EtabConfig ON DRC_EtabConfig.Etab_Id = TSF_Hote.Etab_Id "
        strQuery &= " WHERE TSC_HoteCompteSolde.Hote_Id = " & _HoteId
        strQuery &= "   AND (   TSC_HoteCompteSolde.Compte_Id = DRC_EtabConfig.EtabConfig_CompteCreance "
        strQuery &= "        OR TSC_HoteCompteSolde.Compte_Id = DRC_EtabConfig.EtabConfig_CompteCreancePassee "
        strQuery &= "        OR TSC_HoteCompteSolde.Compte_Id = DRC_EtabConfig.EtabConfig_CompteContentieux "
        strQuery &= "        OR TSC_HoteCompteSolde.Compte_Id IN (SELECT DRC_TypeAvance.Compte_Id FROM DRC_TypeAvance) "
        strQuery &= "       ) "

        If Not BDD.ExecuteSelect(strQuery, "SoldeDroitConstates", dsetSoldeDroitConstates) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        If dsetSoldeDroitConstates.Tables("SoldeDroitConstates").Rows.Count > 0 Then
            '--> Solde Droit Constatés
            _SoldeDroitConstates = dsetSoldeDroitConstates.Tables("SoldeDroitConstates").Rows(0).Item("SoldeDRC")
        Else
            _SoldeDroitConstates = 0
        End If

        Return True
    End Function

    ''' <summary>
    ''' Creates one TSC_JournalCreance row linking a journal line to a receivable and returns the
    ''' new id. Returns 0 when no id could be obtained and -1 when the insert fails, so callers must
    ''' treat values below 1 as failure.
    ''' </summary>
    Public Shared Function InsertJournalCreance(ByVal Journal_Id As Integer, _
                                                ByVal Creance_Id As Integer, _
                                                Optional ByVal Source_Id As Integer = 0, _
                                                Optional ByVal TypeAvance_Id As Integer = 0) As Integer
        Dim JournalCreance_Id As Integer = 0
        Dim dsetId As New DataSet

        ' The id is taken from the NextId database function before the insert, so it is known even
        ' though the INSERT returns nothing.
        If Not BDD.ExecuteStoredProcedure("SELECT NextId('TSC_JournalCreance')", dsetId, False) Then
            Return 0
        Else
            JournalCreance_Id = dsetId.Tables(0).Rows(0).Item(0)
            Dim strQueryInsert As String = "INSERT INTO TSC_JournalCreance "
            strQueryInsert &= "(JournalCreance_Id, Journal_Id, JournalCreance_Tag, Creance_Id, JournalCreance_Constat, Source_Id, TypeAvance_Id) "
            strQueryInsert &= "VALUES ("
            strQueryInsert &= JournalCreance_Id & ", "
            strQueryInsert &= Journal_Id & ", "
            ' Every insert stores the tag as an empty string and the constat as NULL.
            strQueryInsert &= "''" & ", "
            strQueryInsert &= Creance_Id & ", "
            strQueryInsert &= "Null" & ", "
            ' An optional id left at 0 is written as NULL; for Source_Id 0 and TypeAvance_Id 4,
            ' the tail of the statement reads "Null, 4 )".
            strQueryInsert &= IIf(Source_Id = 0, "Null", Source_Id) & ", "
            strQueryInsert &= IIf(TypeAvance_Id = 0, "Null", TypeAvance_Id) & " "
            strQueryInsert &= ")"

            If Not BDD.ExecuteInsert(strQueryInsert, False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If
        End If

        Return JournalCreance_Id
    End Function

    ''' <summary>
    ''' Sets a receivable's division code only when it differs from the stored one, compared
    ''' case-insensitively after trimming: stored "ab " and new "AB" count as equal, and nothing is
    ''' written. Returns True on success. Any exception, including the one raised when no row
    ''' matches, goes to Data.GererRetourErreur with the function name appended and Not bWithMessage
    ''' as its last argument.
    ''' </summary>
    Public Shared Function ModifierDivisionCreance(ByVal Division_Divcod As String, _
                                                   ByVal Creance_Id As Integer, _
                                                   Optional ByVal bWithMessage As Boolean = True) As Boolean
        Try
            Dim dsetInfosCreance As New DataSet
            Dim rowInfosCreance As DataRow
            Dim strQuery As String

            strQuery = "  SELECT Division_Divcod "
            strQuery &= " FROM DRC_Creance "
            strQuery &= " WHERE Creance_Id = " & Creance_Id
            ' The read and the update share the current connection.
            If Not BDD.ExecuteSelect(strQuery, "InfosActuelles", dsetInfosCreance, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If
            ' ----> Si aucun résultats, la division a déja été Supprimée
            rowInfosCreance = dsetInfosCreance.Tables("InfosActuelles").Rows(0)

            '----> On vérifie si elle a changé
            If rowInfosCreance.Item("Division_Divcod").ToUpper.Trim.CompareTo(Division_Divcod.ToUpper.Trim) <> 0 Then

                strQuery = " UPDATE DRC_Creance SET "
                strQuery &= "   Division_Divcod = " & Conversion.Convert.ToTxtBDD(Division_Divcod)
                strQuery &= " WHERE Creance_Id = " & Creance_Id
                If Not BDD.ExecuteUpdate(strQuery, False) Then
                    Throw New Exception(BDD.ErrorMessage)
                End If

            End If

            Return True

        Catch ex As Exception
            Return Data.GererRetourErreur(ex.Message & vbCrLf & "(Fonction:ModifierDivisionCreance)", False, Not bWithMessage)
        End Try
    End Function

    ''' <summary>
    ''' Fills the outputs needed to split a payment on a receivable: its receivable account, that
    ''' account's balance for the host in the receivable's period, and the account and id of the
    ''' advance type configured as EtabConfig_TypeAvanceRappelEncaiss. Returns True only when all of
    ''' these were found.
    ''' </summary>
    Public Shared Function PreparerRepartitionEncaissDRC(ByVal CreanceId As Integer, ByVal HoteId As Integer, _
                                                         ByRef CompteCreance As Integer, _
                                                         ByRef SoldeCreance As Integer, _
                                                         ByRef CompteAvance As Integer, _
                                                         ByRef TypeAvance As Integer) As Boolean

        Dim bSuccessfull As Boolean = False
        Dim dsetAvance As DataSet
        Dim strQuery As String

        CompteCreance = 0
        SoldeCreance = 0
        CompteAvance = 0

        CompteCreance = GetCompteCreance(CreanceId)
        ' Exit Function returns the Boolean default, False.
        If CompteCreance < 1 Then Exit Function

        dsetAvance = New DataSet

        strQuery = "  SELECT DRC_TypeAvance.Compte_Id, DRC_TypeAvance.TypeAvance_Id, DRC_Creance.Periode_Id "
        strQuery &= " FROM DRC_TypeAvance "
        ' The advance type comes from the receivable's establishment configuration; no row means
        ' that establishment has no such type configured, which the message reports.
        strQuery &= "   INNER JOIN DRC_EtabConfig ON DRC_EtabConfig.EtabConfig_TypeAvanceRappelEncaiss = DRC_TypeAvance.TypeAvance_Id "
        strQuery &= "   INNER JOIN DRC_Creance ON DRC_EtabConfig.Etab_Id = DRC_Creance.Etab_Id "
        strQuery &= " WHERE Creance_Id = " & CreanceId
        If Not BDD.ExecuteSelect(strQuery, "CompteAvance", dsetAvance, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        Else
            If dsetAvance.Tables("CompteAvance").Rows.Count = 0 Then
                msgBox.Show("Veuillez vérifier la configuration droits constatés de votre établissement", _
                            Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End If
        End If

        ' The balance is limited to the receivable's period, read from the same row; Nothing is
        ' passed as the third argument.
        SoldeCreance = Journal.GetSoldeCompte(
                            CompteCreance, _
                            HoteId, _
                            Nothing, _
                            dsetAvance.Tables("CompteAvance").Rows(0).Item("Periode_Id"))

        CompteAvance = dsetAvance.Tables("CompteAvance").Rows(0).Item("Compte_Id")
        TypeAvance = dsetAvance.Tables("CompteAvance").Rows(0).Item("TypeAvance_Id")
        bSuccessfull = True

        Return bSuccessfull
    End Function

    ''' <summary>
    ''' Rebuilds Creance_Lib as "&lt;Annee&gt;.&lt;Periode_Num_Trim&gt;T.&lt;elenoet&gt;" for every
    ''' receivable of a period, of a host, or of all receivables when both are -1. With bConnect
    ''' True, it opens the connection and its own transaction, then commits and closes at the end.
    ''' With bConnect False, it runs on the caller's connection and transaction and commits nothing.
    ''' </summary>
    Public Shared Function RenommerCreances(Optional ByVal Periode_Id As Integer = -1, _
                                            Optional ByVal Hote_Id As Integer = -1, _
                                            Optional ByVal bConnect As Boolean = True) As Boolean

        Dim blnSuccessfull As Boolean = False
        Dim dsetCreances As New DataSet
        Dim drRowCreances As DataRow
        Dim strElenoet As String
        Dim strQuery As String

        If bConnect Then
            If Not BDD.Open() Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return blnSuccessfull
            End If
            If Not BDD.BeginTransaction(False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                BDD.Close()
                Return blnSuccessfull
            End If
        End If

        strQuery = "  SELECT DRC_Creance.Creance_Id, "
        ' Annee is the two characters at positions 3 and 4 of the civil year label.
        strQuery &= "   Substring(AnneeCivile_Lib From 3 For 2) AS Annee, "
        strQuery &= "   Periode_Num_Trim, "
        strQuery &= "   HoteInfos_Elenoet, "
        ' oldElenoet is the third dot-separated part of the current label, the segment the rename
        ' below writes.
        strQuery &= "   SPLIT_PART(Creance_Lib, '.', 3) as oldElenoet "
        strQuery &= " FROM DRC_Creance "
        strQuery &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = DRC_Creance.Hote_Id "
        strQuery &= "   INNER JOIN TSF_HoteInfos ON TSF_Hote.HoteInfos_Id = TSF_HoteInfos.HoteInfos_Id "
        strQuery &= "   INNER JOIN TSC_Periode ON TSC_Periode.Periode_Id = DRC_Creance.Periode_Id "
        strQuery &= "   INNER JOIN TSC_AnneeCivile ON TSC_Periode.AnneeCivile_Id = TSC_AnneeCivile.AnneeCivile_Id "
        strQuery &= " WHERE True"
        If Periode_Id <> -1 Then
            strQuery &= "   AND DRC_Creance.Periode_Id = " & Periode_Id
        End If
        ' The host filter also requires the receivable's establishment to match the host's.
        If Hote_Id <> -1 Then
            strQuery &= "   AND DRC_Creance.Hote_Id = " & Hote_Id
            strQuery &= "   AND DRC_Creance.Etab_Id = TSF_Hote.Etab_Id "
        End If

        If Not BDD.ExecuteSelect(strQuery, "Creances", dsetCreances, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' With bConnect True, the transaction opened above is rolled back and the connection
            ' closed; with False, cleanup is left to the caller.
            If bConnect Then BDD.RollbackTransaction(False) : BDD.Close()
            Exit Function
        Else
            For Each drRowCreances In dsetCreances.Tables("Creances").Rows

                ' Without a host filter the existing segment is kept; with one, the host's current
                ' HoteInfos_Elenoet is used. Null becomes "00000", and values are zero-padded to
                ' five characters, so with Periode_Num_Trim 2 and elenoet 417 the label ends in
                ' ".2T.00417". SPLIT_PART returns an empty string when the label has fewer parts,
                ' which also pads to "00000".
                If Hote_Id = -1 Then
                    strElenoet = IIf(IsDBNull(drRowCreances("oldElenoet")), "00000", drRowCreances("oldElenoet").ToString.Trim.PadLeft(5, "0"c))
                Else
                    strElenoet = IIf(IsDBNull(drRowCreances("HoteInfos_Elenoet")), "00000", drRowCreances("HoteInfos_Elenoet").ToString.Trim.PadLeft(5, "0"c))
                End If

                strQuery = "  UPDATE DRC_Creance "
                strQuery &= " SET Creance_Lib = " & Conversion.Convert.ToTxtBDD(drRowCreances("Annee") & "." & drRowCreances("Periode_Num_Trim") & "T." & strElenoet)
                strQuery &= " WHERE Creance_Id = " & drRowCreances("Creance_Id")

                If Not BDD.ExecuteUpdate(strQuery, False) Then
                    msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    ' Returns False without committing; with bConnect True the renames of this
                    ' call are rolled back.
                    If bConnect Then BDD.RollbackTransaction(False) : BDD.Close()
                    Exit Function
                End If
            Next

            ' Commit and close happen only for the transaction this call opened.
            If bConnect Then
                If Not BDD.CommitTransaction(False) Then
                    msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return blnSuccessfull
                End If
                If Not BDD.Close() Then
                    msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return blnSuccessfull
                End If
            End If

            blnSuccessfull = True
        End If

        Return blnSuccessfull
    End Function

End Class
