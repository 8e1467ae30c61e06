Imports System.Text

Partial Public Class Journal

#Region "Methodes"


#Region "Solde_Edition_Recherche"
  ''' <summary>
  ''' Computes host balances by starting from the latest balance snapshot stored in TSC_HoteCompte,
  ''' which ValideCompte writes at each closing by calling GetSoldeCompte, and adding journal
  ''' credits and subtracting debits recorded after that snapshot and strictly before an optional
  ''' cutoff date. GetSolde totals one host over its accounts whose Compte_Cpt_Affect starts with 4,
  ''' GetSoldeCompte works on one account and one period, and GetSoldeCompteTable returns the same
  ''' per host, account and period for many rows in a single query. The remaining functions total
  ''' journal amounts for accounts and aids, tell whether a journal date is still after the
  ''' establishment's last GetLastDateBFM date, and forward IsQuotaOK calls with default arguments.
  ''' Every query is built by string concatenation, so list arguments are inserted verbatim.
  ''' </summary>
  Public Shared Function GetSolde(_HoteId As Integer, ByVal _DateSolde As Date, Optional ByVal _bAideInclus As Boolean = False, Optional _lstCompte As String = "") As Integer
    Dim iSolde As Integer
    Dim sSql As String

    'Recup date dernier solde
    sSql = "  SELECT MAX(HoteCompte_Date) "
    sSql &= "   FROM TSC_HoteCompte "
    sSql &= "   INNER JOIN TSC_Compte ON TSC_Compte.Compte_Id = TSC_HoteCompte.Compte_Id "
    sSql &= " WHERE Hote_Id = " & _HoteId
    ' Accounts with Appli_Id 4 are left out unless _bAideInclus is True; the explicit IS Null test
    ' keeps accounts without an Appli_Id, because "<> 4" is never true for Null in SQL.
    If Not _bAideInclus Then
      sSql &= " AND (TSC_Compte.Appli_Id IS Null OR TSC_Compte.Appli_Id <> " & 4 & " ) "
    End If
    ' _lstCompte is pasted into an IN list as a comma-separated list of ids; an empty string means
    ' every account.
    If _lstCompte.Length > 0 Then
      sSql &= " AND TSC_Compte.Compte_Id IN (" & _lstCompte & ") "
    End If
    ' A Nothing date is Date.MinValue and means no cutoff; otherwise the cutoff is exclusive, here
    ' and in the two later queries.
    If _DateSolde <> Nothing Then
      sSql &= " AND HoteCompte_Date < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde)
    End If

    Dim dsDateSoldePrecedent As New DataSet
    ' The connection opened here is closed at Fin on every path below, including the error paths.
    If Not BDD.Open Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      GoTo Fin
    End If
    If Not BDD.ExecuteSelect(sSql, "Date", dsDateSoldePrecedent, False) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      GoTo Fin
    End If
    ' MAX over no rows still yields one row holding Null, so Rows(0) always exists; Null means the
    ' host has no snapshot and the balance starts at 0.
    If IsDBNull(dsDateSoldePrecedent.Tables(0).Rows(0).Item(0)) Then
      iSolde = Nothing
    Else

      'Recup solde de la date du solde precedent
      sSql = "  SELECT HoteCompte_Solde, TSC_HoteCompte.Compte_Id "
      sSql &= "   FROM TSC_HoteCompte "
      sSql &= "   INNER JOIN TSC_Compte ON TSC_Compte.Compte_Id = TSC_HoteCompte.Compte_Id "
      sSql &= " WHERE Hote_Id = " & _HoteId
      sSql &= "   AND TSC_HoteCompte.Periode_Id IS Null "
      sSql &= "   AND TSC_Compte.Compte_Cpt_Affect LIKE '4%' "
      If Not _bAideInclus Then
        sSql &= " AND (TSC_Compte.Appli_Id IS Null OR TSC_Compte.Appli_Id <> " & 4 & " ) "
      End If
      If _lstCompte.Length > 0 Then
        sSql &= " AND TSC_Compte.Compte_Id IN (" & _lstCompte & ") "
      End If
      sSql &= "   AND HoteCompte_Date = (   SELECT MAX(HC.HoteCompte_Date) "
      sSql &= "                             FROM TSC_HoteCompte AS HC "
      sSql &= "                             WHERE HC.Hote_Id = TSC_HoteCompte.Hote_Id "
      sSql &= "                               AND HC.Periode_Id IS Null "
      sSql &= "                               AND HC.Compte_Id = TSC_HoteCompte.Compte_Id "
      If _DateSolde <> Nothing Then
        sSql &= " AND HC.HoteCompte_Date < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde)
      End If
      sSql &= "                         )"
      sSql &= " UNION ALL "
      sSql &= " SELECT HoteCompte_Solde, TSC_HoteCompte.Compte_Id "
      sSql &= "   FROM TSC_HoteCompte "
      sSql &= "   INNER JOIN TSC_Compte ON TSC_Compte.Compte_Id = TSC_HoteCompte.Compte_Id "
      sSql &= " WHERE Hote_Id = " & _HoteId
      sSql &= "   AND TSC_Compte.Compte_Cpt_Affect LIKE '4%' "
      If Not _bAideInclus Then
        sSql &= " AND (TSC_Compte.Appli_Id IS Null OR TSC_Compte.Appli_Id <> " & 4 & " ) "
      End If
      If _lstCompte.Length > 0 Then
        sSql &= " AND TSC_Compte.Compte_Id IN (" & _lstCompte & ") "
      End If
      sSql &= "   AND HoteCompte_Date = (   SELECT MAX(HC.HoteCompte_Date) "
      sSql &= "                             FROM TSC_HoteCompte AS HC "
      sSql &= "                             WHERE HC.Hote_Id = TSC_HoteCompte.Hote_Id "
      sSql &= "                               AND HC.Periode_Id = TSC_HoteCompte.Periode_Id "
      sSql &= "                               AND HC.Compte_Id = TSC_HoteCompte.Compte_Id "
      If _DateSolde <> Nothing Then
        sSql &= " AND HC.HoteCompte_Date < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde)
      End If
      sSql &= "                         )"

      Dim dsSolde As New DataSet

      If Not BDD.ExecuteSelect(sSql, "Solde", dsSolde, False) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        GoTo Fin
      End If

      ' Each row adds its balance, and Null balances are skipped.
      For Each rowSolde As DataRow In dsSolde.Tables(0).Rows
        If Not IsDBNull(rowSolde.Item("HoteCompte_Solde")) Then
          iSolde += rowSolde.Item("HoteCompte_Solde")
        End If
      Next

    End If

    'recup somme des debit / credit depuis la date du solde precedent
    sSql = "  SELECT SUM(Journal_Mnt_Credit) AS Credit, SUM(Journal_Mnt_Debit) AS Debit "
    sSql &= " FROM TSC_Journal "
    sSql &= "   INNER JOIN TSC_Compte ON TSC_Journal.Compte_Id = TSC_Compte.Compte_Id   "
    sSql &= " WHERE TSC_Journal.Hote_Id = " & _HoteId
    sSql &= "   AND Compte_Cpt_Affect like '4%' "
    If Not _bAideInclus Then
      sSql &= " AND (TSC_Compte.Appli_Id IS Null OR TSC_Compte.Appli_Id <> " & 4 & " ) "
    End If
    If _lstCompte.Length > 0 Then
      sSql &= " AND TSC_Compte.Compte_Id IN (" & _lstCompte & ") "
    End If
    If _DateSolde <> Nothing Then
      sSql &= " AND Journal_Date_Heure_Action < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde)
    End If
    ' Only when a snapshot exists is a lower bound added: per account, entries must come after
    ' that account's latest snapshot (MAX(...)+1); an account with no snapshot falls back to the
    ' year-1 date, so all of its entries before the cutoff count.
    If Not IsDBNull(dsDateSoldePrecedent.Tables(0).Rows(0).Item(0)) Then
      sSql &= " AND Journal_Date_Heure_Action >= COALESCE( "
      sSql &= "   (SELECT MAX(HC.HoteCompte_Date)+1 "
      sSql &= "    FROM TSC_HoteCompte AS HC "
      sSql &= "    WHERE HC.Compte_Id = TSC_Journal.Compte_Id "
      sSql &= "      AND HC.Hote_Id = TSC_Journal.Hote_Id "
      If _DateSolde <> Nothing Then
        sSql &= "      AND HC.HoteCompte_Date < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde)
      End If
      sSql &= "   ) "
      sSql &= "   , '0001-01-01 00:00:00') "
    End If

    Dim dsDebitCredit As New DataSet
    If Not BDD.ExecuteSelect(sSql, "DebitCredit", dsDebitCredit, False) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      GoTo Fin
    End If
    ' Credits raise and debits lower the balance: a starting balance of 190 with credits of 500
    ' and debits of 320 gives 370.
    If dsDebitCredit.Tables(0).Rows.Count > 0 Then
      If Not IsDBNull(dsDebitCredit.Tables(0).Rows(0).Item("Credit")) Then
        iSolde += dsDebitCredit.Tables(0).Rows(0).Item("Credit")
      End If
      If Not IsDBNull(dsDebitCredit.Tables(0).Rows(0).Item("Debit")) Then
        iSolde -= dsDebitCredit.Tables(0).Rows(0).Item("Debit")
      End If
    End If

' Close is retried until it succeeds, showing the error each time. After a query error the
' function returns whatever was accumulated so far, so the caller cannot tell a failure from a
' real balance.
Fin:
    While Not BDD.Close
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
    End While


    Return iSolde
  End Function

  ''' <summary>
  ''' With no date and no period, the 4-argument overload reads the stored TSC_HoteCompteSolde value
  ''' instead of recomputing.
  ''' </summary>
  Public Shared Function GetSoldeCompte(_CompteId As Integer, _HoteId As Integer) As Integer
    Return GetSoldeCompte(_CompteId, _HoteId, Nothing)
  End Function

  Public Shared Function GetSoldeCompte(_CompteId As Integer, _HoteId As Integer, _DateSolde As Date) As Integer

    ' Period 0 means "no period": snapshots and receivables whose Periode_Id is Null.
    Return GetSoldeCompte(_CompteId, _HoteId, _DateSolde, 0)
  End Function

#Region "GetSoldeCompte(...)"
  Public Shared Function GetSoldeCompte(_CompteId As Integer, _HoteId As Integer, _DateSolde As Date, _PeriodeId As Integer) As Integer
    Dim sSql As String
    Dim iSolde As Integer = 0

    ' The fast path is only taken when both the date and the period are defaults. It returns the
    ' first column of the first row, or 0 when there is no row; on a query error the message is
    ' shown and the function falls through to return 0.
    If _DateSolde = Nothing AndAlso _PeriodeId = 0 Then

      Dim dsSolde As New DataSet
      sSql = " SELECT HoteCompteSolde_Solde FROM TSC_HoteCompteSolde "
      sSql &= " WHERE Hote_Id = " & _HoteId
      sSql &= " AND Compte_Id = " & _CompteId
      If Not BDD.ExecuteSelect(sSql, "Date", dsSolde) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Else
        If dsSolde.Tables(0).Rows.Count > 0 Then
          Return dsSolde.Tables(0).Rows(0)(0)
        Else
          Return 0
        End If
      End If

    Else

      'recup date du solde precedent
      sSql = "  SELECT HoteCompte_Date, HoteCompte_Solde "
      sSql &= " FROM TSC_HoteCompte "
      sSql &= " WHERE Hote_Id = " & _HoteId & " "
      sSql &= "   AND Compte_Id = " & _CompteId & " "
      ' Snapshots are matched on the exact period, and a 0 period matches Null.
      If _PeriodeId = 0 Then
        sSql &= " AND Periode_Id Is Null "
      Else
        sSql &= " AND Periode_Id = " & _PeriodeId
      End If
      If _DateSolde <> Nothing Then
        sSql &= " AND HoteCompte_Date < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde) & " "
      End If
      ' Descending order with LIMIT 1 keeps only the latest snapshot before the cutoff.
      sSql &= " ORDER BY HoteCompte_Date DESC "
      sSql &= " LIMIT 1 "

      Dim dsDateSoldePrecedent As New DataSet
      If Not BDD.ExecuteSelect(sSql, "Date", dsDateSoldePrecedent) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        ' Nothing is 0 for an Integer, so an error looks like a zero balance.
        Return Nothing
      Else

        'recup somme des debit / credit depuis la date du solde precedent
        sSql = "  SELECT SUM(COALESCE(Journal_Mnt_Credit,0)) - SUM(COALESCE(Journal_Mnt_Debit,0)) AS Mvt "
        sSql &= " FROM TSC_Journal "
        ' Because of the LEFT JOIN, entries not linked to a receivable have a Null
        ' DRC_Creance.Periode_Id. With _PeriodeId 0 they are counted together with entries whose
        ' receivable has no period.
        sSql &= "   LEFT JOIN (TSC_JournalCreance INNER JOIN DRC_Creance ON DRC_Creance.Creance_Id = TSC_JournalCreance.Creance_Id) ON TSC_JournalCreance.Journal_Id = TSC_Journal.Journal_Id "
        sSql &= " WHERE TSC_Journal.Hote_Id = " & _HoteId & " "
        sSql &= "   AND TSC_Journal.Compte_Id = " & _CompteId & " "
        If _PeriodeId = 0 Then
          sSql &= " AND DRC_Creance.Periode_Id Is Null "
        Else
          sSql &= " AND DRC_Creance.Periode_Id = " & _PeriodeId
        End If
        If _DateSolde <> Nothing Then
          sSql &= " AND Journal_Date_Heure_Action < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde) & " "
        End If
        ' When a snapshot exists, the balance starts from it and only entries from one day after
        ' the snapshot date are added. Example: a snapshot of 120, then credits of 30 and debits
        ' of 50, gives 100.
        If dsDateSoldePrecedent.Tables.Count > 0 AndAlso dsDateSoldePrecedent.Tables(0).Rows.Count > 0 Then
          iSolde = dsDateSoldePrecedent.Tables(0).Rows(0).Item("HoteCompte_Solde")
          sSql &= " AND Journal_Date_Heure_Action >= " & VELRELIA.Conversion.Convert.ToDateBDD(CDate(dsDateSoldePrecedent.Tables(0).Rows(0).Item(0)).AddDays(1)) & " "
        End If

        Dim dsDebitCredit As New DataSet
        If Not BDD.ExecuteSelect(sSql, "DebitCredit", dsDebitCredit) Then
          MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
          If dsDebitCredit.Tables(0).Rows.Count > 0 Then
            If Not IsDBNull(dsDebitCredit.Tables(0).Rows(0).Item("Mvt")) Then
              iSolde += dsDebitCredit.Tables(0).Rows(0).Item("Mvt")
            End If
          End If
        End If

      End If

    End If

    Return iSolde
  End Function

  ''' <summary>
  ''' Returns one row per host, account and period, where SoldeCompte is the latest snapshot plus
  ''' the movements after it, or Nothing on a query error. _sCompteId must be a non-empty id list
  ''' because it is pasted into IN().
  ''' </summary>
  Public Shared Function GetSoldeCompteTable(_sCompteId As String, _sHoteId As String, _DateSolde As Date,
                                             _sPeriodeId As String, _sFilterHote As String) As DataSet

    Dim sSql As String

    ' The outer query adds the snapshot row and the movement row of each key. A key that has only
    ' a snapshot, or only movements, still gets a row.
    sSql = "  SELECT GetSoldeCompte.Hote_Id, GetSoldeCompte.Compte_Id, GetSoldeCompte.Periode_Id, SUM(GetSoldeCompte.SoldeCompte) as SoldeCompte "
    sSql &= " FROM( "

    'recup sold depuis le denier solde saisi
    sSql &= " SELECT Distinct TSC_HoteCompte.Hote_Id, Compte_Id, Periode_Id, HoteCompte_Solde AS SoldeCompte "
    sSql &= " FROM TSC_HoteCompte "
    sSql &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSC_HoteCompte.Hote_Id "
    sSql &= " WHERE Compte_Id IN (" & _sCompteId & ") "
    ' The host filter is chosen in this order: the explicit host list, else the establishments
    ' from Autorisation.GetListEtab, else _sFilterHote appended as raw SQL, which must therefore
    ' begin with AND.
    If (_sHoteId IsNot Nothing) AndAlso (_sHoteId.Length > 0) Then
      sSql &= " AND TSC_HoteCompte.Hote_Id IN (" & _sHoteId & ") "
    ElseIf (_sFilterHote Is Nothing) OrElse (_sFilterHote.Trim.Length = 0) Then
      sSql &= " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
    Else
      sSql &= _sFilterHote
    End If

    ' The period selector is either Nothing or empty for period-less rows only, "0" for every row
    ' that has a period, or a list of period ids.
    If _sPeriodeId Is Nothing OrElse _sPeriodeId.Length = 0 Then
      sSql &= " AND Periode_Id IS Null "
      'Périodes non définies
    ElseIf _sPeriodeId = "0" Then
      sSql &= " AND Periode_Id IS NOT Null "
      'Périodes sans distinction
    Else
      sSql &= " AND Periode_Id IN (" & _sPeriodeId & ") "
      'Périodes définies
    End If

    If _DateSolde <> Nothing Then
      sSql &= " AND HoteCompte_Date < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde)
    End If
    ' The latest snapshot is taken per host, account and period; COALESCE to 0 lets Null periods
    ' match each other.
    sSql &= "   AND HoteCompte_Date = (SELECT MAX(HC.HoteCompte_Date) "
    sSql &= " 			FROM TSC_HoteCompte AS HC "
    sSql &= " 			WHERE HC.Compte_Id = TSC_HoteCompte.Compte_Id "
    sSql &= " 			  AND HC.Hote_Id = TSC_HoteCompte.Hote_Id "
    If _DateSolde <> Nothing Then
      sSql &= "       AND HC.HoteCompte_Date < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde)
    End If
    sSql &= " 			  AND (COALESCE(HC.Periode_Id,0) = COALESCE(TSC_HoteCompte.Periode_Id,0)) "
    sSql &= " 			) "
    sSql &= " UNION ALL "

    'recup somme des debit credit depuis la derniere date de solde saisie
    sSql &= " SELECT TSC_Journal.Hote_Id, TSC_Journal.Compte_Id, DRC_Creance.Periode_Id, SUM(COALESCE(Journal_Mnt_Credit,0) - COALESCE(Journal_Mnt_Debit,0)) AS SoldeCompte "
    sSql &= " FROM TSC_Journal "
    sSql &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSC_Journal.Hote_Id "
    sSql &= "   LEFT JOIN TSC_JournalCreance ON TSC_JournalCreance.Journal_Id = TSC_Journal.Journal_Id "
    sSql &= "   LEFT JOIN DRC_Creance ON TSC_JournalCreance.Creance_Id = DRC_Creance.Creance_Id "
    sSql &= " WHERE TSC_Journal.Compte_Id IN (" & _sCompteId & ") "
    If (_sHoteId IsNot Nothing) AndAlso (_sHoteId.Length > 0) Then
      sSql &= " AND TSC_Journal.Hote_Id IN (" & _sHoteId & ") "
    ElseIf (_sFilterHote Is Nothing) OrElse (_sFilterHote.Trim.Length = 0) Then
      sSql &= " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
    Else
      sSql &= _sFilterHote
    End If

    If _sPeriodeId Is Nothing OrElse _sPeriodeId.Length = 0 Then
      sSql &= " AND DRC_Creance.Periode_Id IS Null "
      'Périodes non définies
    ElseIf _sPeriodeId = "0" Then
      sSql &= " AND DRC_Creance.Periode_Id IS NOT Null "
      'Périodes sans distinction
    Else
      sSql &= " AND DRC_Creance.Periode_Id IN (" & _sPeriodeId & ") "
      'Périodes définies
    End If

    If _DateSolde <> Nothing Then
      sSql &= " AND TSC_Journal.Journal_Date_Heure_Action < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde)
    End If
    ' The lower bound is per host, account and period and lies just past the latest matching
    ' snapshot. When there is none, the year-1 fallback counts every entry before the cutoff.
    sSql &= "   AND TSC_Journal.Journal_Date_Heure_Action >= COALESCE( "
    sSql &= " 						(SELECT MAX(HC.HoteCompte_Date)+1 "
    sSql &= " 						FROM TSC_HoteCompte AS HC "
    sSql &= " 						WHERE HC.Compte_Id = TSC_Journal.Compte_Id "
    sSql &= " 						  AND HC.Hote_Id = TSC_Journal.Hote_Id "
    If _DateSolde <> Nothing Then
      sSql &= "             AND HC.HoteCompte_Date < " & VELRELIA.Conversion.Convert.ToDateBDD(_DateSolde)
    End If
    sSql &= " 						  AND (COALESCE(HC.Periode_Id,0) = COALESCE(DRC_Creance.Periode_Id,0)) "
    sSql &= " 						) "
    sSql &= " 						, '0001-01-01 00:00:00') "

    sSql &= " GROUP BY TSC_Journal.Hote_Id, TSC_Journal.Compte_Id, DRC_Creance.Periode_Id "

    sSql &= " ) AS GetSoldeCompte "

    sSql &= " GROUP BY GetSoldeCompte.Hote_Id, GetSoldeCompte.Compte_Id, GetSoldeCompte.Periode_Id "
    sSql &= " ORDER BY Hote_Id, Compte_Id, Periode_Id "

    Dim dsSolde As New DataSet
    If Not BDD.ExecuteSelect(sSql, "SoldeGlobal", dsSolde) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return Nothing
    End If

    Return dsSolde
  End Function
#End Region

#End Region

#Region "Grille_Aide"
  ''' <summary>
  ''' Returns credit and debit totals for the host's accounts whose Compte_Cpt_Affect starts with 4,
  ''' counting only entries without an Aide_Id. It returns Nothing on a query error or when there
  ''' are no rows.
  ''' </summary>
  Public Shared Function GetListCompteUsed(ByVal _Hote_Id As Integer) As ArrayList
    Dim sSql As String
    Dim ds As New DataSet
    Dim listDR As New ArrayList
    Dim dr As DataRow

    ' The first half groups entries not linked to a receivable by account. The second half groups
    ' linked entries by account and receivable, so one account can appear in several rows. The ||
    ' operator concatenates the label and the account code.
    sSql = "  (SELECT (TSC_Compte.Compte_Lib || ' - ' || TSC_Compte.Compte_Cpt_Affect) As Compte_Lib, TSC_Compte.Compte_Id, "
    sSql &= "         SUM(Journal_Mnt_Credit) AS Credit, SUM(Journal_Mnt_Debit) AS Debit "
    sSql &= " FROM TSC_Journal "
    sSql &= "   INNER JOIN TSC_Compte ON TSC_Journal.Compte_Id = TSC_Compte.Compte_Id "
    sSql &= "   LEFT JOIN TSC_JournalCreance ON TSC_JournalCreance.Journal_Id = TSC_Journal.Journal_Id "
    sSql &= " WHERE Compte_Cpt_Affect LIKE '4%' "
    sSql &= "   AND Aide_Id IS Null "
    sSql &= "   AND Hote_Id = " & _Hote_Id & " "
    sSql &= "   AND JournalCreance_Id IS Null "
    sSql &= " GROUP BY Compte_Lib, TSC_Compte.Compte_Id, Compte_Cpt_Affect, Compte_Lib) "
    sSql &= " UNION ALL "
    sSql &= " (SELECT (TSC_Compte.Compte_Lib || ' - ' || TSC_Compte.Compte_Cpt_Affect) As Compte_Lib, TSC_Compte.Compte_Id, "
    sSql &= "         SUM(Journal_Mnt_Credit) AS Credit, SUM(Journal_Mnt_Debit) AS Debit "
    sSql &= " FROM TSC_Journal "
    sSql &= "   INNER JOIN TSC_Compte ON TSC_Journal.Compte_Id = TSC_Compte.Compte_Id "
    sSql &= "   INNER JOIN TSC_JournalCreance ON TSC_JournalCreance.Journal_Id = TSC_Journal.Journal_Id "
    sSql &= " WHERE Compte_Cpt_Affect LIKE '4%' "
    sSql &= "   AND Aide_Id IS Null "
    sSql &= "   AND Hote_Id = " & _Hote_Id & " "
    sSql &= "   AND JournalCreance_Id IS NOT Null "
    sSql &= " GROUP BY Compte_Lib, TSC_Compte.Compte_Id, Compte_Cpt_Affect, Compte_Lib, Creance_Id) "

    If Not BDD.ExecuteSelect(sSql, "ListeCompte", ds) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return Nothing
    End If

    For Each dr In ds.Tables(0).Rows
      listDR.Add(dr)
    Next

    Return IIf(listDR.Count = 0, Nothing, listDR)
  End Function

  ''' <summary>
  ''' This overload shows the error message box on failure.
  ''' </summary>
  Public Shared Function GetTotalAide(ByVal _Aide_Id As Integer, ByVal _Hote_Id As Integer, ByVal _Date_Debut As Date, ByVal _Date_Fin As Date) As Integer
    Return GetTotalAide(_Aide_Id, _Hote_Id, _Date_Debut, _Date_Fin, True)
  End Function

  Public Shared Function GetTotalAide(ByVal _Aide_Id As Integer, ByVal _Hote_Id As Integer, ByVal _Date_Debut As Date, ByVal _Date_Fin As Date, ByVal _bAfficheMessageBox As Boolean) As Integer
    Dim sSql As String
    Dim ds As New DataSet

    sSql = "SELECT SUM(Journal_Mnt_Debit) AS TotalAide "
    sSql &= "FROM TSC_Journal "
    sSql &= "WHERE Journal_Passage_Ok "
    sSql &= "AND Aide_Id = " & _Aide_Id & " "
    sSql &= "AND Hote_Id = " & _Hote_Id & " "
    ' The bounds are whole days: ToShortDateString drops the time, and the end is the start of the
    ' day after _Date_Fin, so the whole last day counts. A Nothing end date leaves the range open.
    sSql &= "AND Journal_Date_Heure_Action >= " & VELRELIA.Conversion.Convert.ToDateBDD(_Date_Debut.ToShortDateString) & " "
    If _Date_Fin <> Nothing Then
      sSql &= "AND Journal_Date_Heure_Action < " & VELRELIA.Conversion.Convert.ToDateBDD(_Date_Fin.AddDays(1).ToShortDateString) & " "
    End If

    If Not BDD.ExecuteSelect(sSql, "TotalAide", ds) Then
      If _bAfficheMessageBox Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      End If
      ' On a query error the function returns 0, and shows the message only when asked to.
      Return 0
    End If

    ' A SUM over no matching rows is Null, and it becomes 0 here.
    Return VELRELIA.Conversion.Convert.SiDbNull(ds.Tables(0).Rows(0).Item("TotalAide"), VELRELIA.Conversion.Convert.RetourDbNull.Zero)
  End Function
#End Region

  ''' <summary>
  ''' A journal date is modifiable only when it is strictly later than the establishment's last
  ''' GetLastDateBFM date, or when there is no such date. An equal date is not modifiable.
  ''' </summary>
  Public Shared Function IsModifiable(ByVal _DateJournal As Date, ByVal _Etab_Id As Integer) As Boolean
    Dim dDateBFM As Date

    dDateBFM = GetLastDateBFM(_Etab_Id)
    If dDateBFM = Nothing Then Return True
    If dDateBFM < _DateJournal Then Return True

    Return False
  End Function

  Public Shared Function IsQuotaOK(_Hote_Id As Integer, _Jour As Date, _Appli As Appli, _Usage As Usage, _NumBorne As Integer) As Boolean
    ' The quantity and the amount both default to 0.
    Return IsQuotaOK(_Hote_Id, _Jour, _Appli, _Usage, _NumBorne, 0, 0)
  End Function

  Public Shared Function IsQuotaOK(_Hote_Id As Integer, _Jour As Date, _Appli As Appli, _Usage As Usage,
                                   _NumBorne As Integer, _Qte As Integer,
                                   _Montant As Integer) As Boolean
    ' The remaining arguments are passed as False, 0, 0 and an empty string.
    Return IsQuotaOK(_Hote_Id, _Jour, _Appli, _Usage,
                                   _NumBorne, _Qte,
                                   _Montant, False, 0, 0,
                                   "")
  End Function


#End Region

End Class
