Imports System.Windows.Forms
Imports System.Text
Imports VELRELIA.Conversion
Imports VELRELIA.Ressources

Public Class ArticleAVendre

    ''' <summary>
    ''' Shared resource manager that SaveConsoArticleAVendre uses to turn keys such as
    ''' "InsertPassageJournalCpt7Ko" into report text. It is loaded from the assembly that contains
    ''' Ressources.Ressources.
    ''' </summary>
    Private Shared rmErreur As Resources.ResourceManager = New Resources.ResourceManager("VELRELIA.Ressources.Rapport", GetType(Ressources.Ressources).Assembly)

    ''' <summary>
    ''' Passing -1 as the host switches off the Hote_Id filter in the other overload, so every
    ''' journal line with this serial number is deleted and no event is written.
    ''' </summary>
    Public Shared Sub DeleteConsoArticleAVendre(ByVal _NumSerie As String)
        DeleteConsoArticleAVendre(_NumSerie, -1)
    End Sub
    ''' <summary>
    ''' The date is read before the delete because the row is gone afterwards. A failed select only
    ''' shows a message; the delete still runs, and the event then uses the undated text because no
    ''' "Conso" table exists. A host of -1 means no host filter and no event.
    ''' </summary>
    Public Shared Sub DeleteConsoArticleAVendre(ByVal _NumSerie As String, ByVal Hote_Id As Integer)
        Dim DataSet As DataSet = New DataSet
        Dim SQL As String = "  SELECT Journal_Date_Heure_Action "
        SQL = SQL & " FROM TSC_Journal "
        ' The serial number is concatenated without quotes, so _NumSerie must be a literal that
        ' compares directly with Journal_Num_Serie.
        SQL = SQL & " WHERE Journal_Num_Serie = " & _NumSerie
        If Hote_Id <> -1 Then SQL = SQL & " AND Hote_Id = " & Hote_Id
        If Not BDD.ExecuteSelect(SQL, "Conso", DataSet) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        SQL = "  DELETE "
        SQL = SQL & " FROM TSC_Journal "
        SQL = SQL & " WHERE Journal_Num_Serie = " & _NumSerie & " "
        If Hote_Id <> -1 Then SQL = SQL & " AND Hote_Id = " & Hote_Id
        If Not BDD.ExecuteDelete(SQL) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        ' Only a real host gets an event on its record. The date comes from the first selected
        ' row, printed with the current culture's short date format.
        If Hote_Id <> -1 Then
            ' This guard sends each of these cases to the undated message: a failed select (no
            ' "Conso" table), zero rows, or a null date.
            If DataSet IsNot Nothing AndAlso DataSet.Tables.Contains("Conso") AndAlso DataSet.Tables("Conso").Rows.Count > 0 AndAlso Not IsDBNull(DataSet.Tables("Conso").Rows(0).Item("Journal_Date_Heure_Action")) Then
                Dim d As Date = DataSet.Tables("Conso").Rows(0).Item("Journal_Date_Heure_Action")
                Call Evenement.SetEvenFiche(Hote_Id, Acte.ArticleAVendre, "Suppression d'une consommation du " & d.ToShortDateString)
            Else
                Call Evenement.SetEvenFiche(Hote_Id, Acte.ArticleAVendre, "Suppression d'une consommation")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Removes one unit of an article from a host's sales on a given day. It returns True when
    ''' there was nothing to remove or the removal succeeded, and False as soon as a database call
    ''' fails.
    ''' </summary>
    Public Shared Function EnleverUnArticleConsoArticleAVendre(ByVal _Hote_Id As Integer, ByVal _Article_Id As Integer, _
                                            ByVal _Date_Conso As Date) As Boolean
        Dim DataSet As DataSet = New DataSet
        Dim SQL As String = "  SELECT Journal_Num_Serie, Journal_Id, Conso_Id, Article_Id, Conso_Prix_Vente "
        SQL = SQL & " FROM ART_Conso "
        SQL = SQL & "   INNER JOIN TSC_Journal USING (Journal_Id) "
        SQL = SQL & " WHERE Journal_Id IN ( "
        SQL = SQL & "     SELECT TSC_Journal.Journal_Id "
        SQL = SQL & "     FROM ART_Conso "
        SQL = SQL & "       INNER JOIN TSC_Journal USING (Journal_Id) "
        SQL = SQL & "     WHERE Hote_Id = " & _Hote_Id
        ' Casting to date compares only the day, so sales at any time on _Date_Conso match.
        SQL = SQL & "       AND Journal_Date_Heure_Action::date = " & Conversion.Convert.ToDateBDD(_Date_Conso)
        SQL = SQL & "       AND Article_Id = " & _Article_Id
        ' DESC with LIMIT 1 picks the latest journal line of that day that contains the article,
        ' so repeated calls remove the most recent sale first.
        SQL = SQL & "     ORDER BY Journal_Date_Heure_Action DESC "
        SQL = SQL & "     LIMIT 1 "
        SQL = SQL & "   ) "
        SQL = SQL & "   AND Hote_Id = " & _Hote_Id
        ' A boolean sorts false before true, so rows of the requested article come before rows of
        ' other articles on the same journal line.
        SQL = SQL & " ORDER BY (Article_Id <> " & _Article_Id & ") "
        If Not BDD.ExecuteSelect(SQL, "Conso", DataSet, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' No row means no sale of this article that day, which counts as success.
        If DataSet.Tables("Conso").Rows.Count = 0 Then
            Return True
        ElseIf DataSet.Tables("Conso").Rows.Count = 1 Then
            SQL = "  DELETE FROM TSC_Journal "
            SQL = SQL & " WHERE Journal_Num_Serie = " & DataSet.Tables("Conso").Rows(0).Item("Journal_Num_Serie")
            SQL = SQL & "   AND Hote_Id = " & _Hote_Id
            If Not BDD.ExecuteDelete(SQL, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            Return True
        End If
        ' With several units, the first matching row is handled and Return True leaves the loop,
        ' so exactly one unit is removed. The ORDER BY guarantees that matching rows come first.
        For Each ConsoRow As DataRow In DataSet.Tables("Conso").Rows
            If ConsoRow.Item("Article_Id") = _Article_Id Then
                ' Conso_Prix_Vente was stored through AmountToInteger, so subtracting it keeps the
                ' journal amounts in the same integer unit.
                Dim Montant As Integer = ConsoRow.Item("Conso_Prix_Vente")
                SQL = "  DELETE FROM ART_Conso "
                SQL = SQL & " WHERE Conso_Id = " & ConsoRow.Item("Conso_Id")
                If Not BDD.ExecuteDelete(SQL, False) Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                If Montant <> 0 Then
                    ' The credit is reduced on the line of this serial whose credit is not null,
                    ' which is the credit line. Example: a sale of two units at 150 has a credit
                    ' of 300; removing one unit leaves 150.
                    SQL = "  UPDATE TSC_Journal "
                    SQL = SQL & " SET Journal_Mnt_Credit = COALESCE(Journal_Mnt_Credit,0) - " & Montant
                    SQL = SQL & " WHERE Journal_Num_Serie = " & ConsoRow.Item("Journal_Num_Serie")
                    SQL = SQL & "   AND Journal_Mnt_Credit IS NOT NULL "
                    If Not BDD.ExecuteUpdate(SQL, False) Then
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                    ' The debit is reduced only on the journal line these article rows point to,
                    ' which is the debit line, because SauverListeArticlesVendus attaches the
                    ' articles to the debit id.
                    SQL = "  UPDATE TSC_Journal "
                    SQL = SQL & " SET Journal_Mnt_Debit = COALESCE(Journal_Mnt_Debit,0) - " & Montant
                    SQL = SQL & " WHERE Journal_Num_Serie = " & ConsoRow.Item("Journal_Num_Serie")
                    SQL = SQL & "   AND Journal_Id = " & ConsoRow.Item("Journal_Id")
                    If Not BDD.ExecuteUpdate(SQL, False) Then
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                End If
                Return True
            End If
        Next
    End Function

    ''' <summary>
    ''' Chooses the default account assignment for article sales from the host type and lets
    ''' GetDefaultCompte fill both ids through ByRef. Any other TypeHote value leaves the caller's
    ''' ids unchanged.
    ''' </summary>
    Public Shared Sub GetCompteArticleAVendre(ByVal _Hote_EleCom As TypeHote, ByVal _Etab_Id As Integer, _
                                ByRef _Compte_Id4 As Integer, ByRef _Compte_Id7 As Integer)
        Select Case _Hote_EleCom
            Case TypeHote.Eleve : Call GetDefaultCompte(_Etab_Id, CompteAffecte.ArticleAVendreEleves, _Compte_Id4, _Compte_Id7)
            Case TypeHote.Commensal : Call GetDefaultCompte(_Etab_Id, CompteAffecte.ArticleAVendreCommensaux, _Compte_Id4, _Compte_Id7)
            Case TypeHote.Stagiaire : Call GetDefaultCompte(_Etab_Id, CompteAffecte.ArticleAVendreStagiaires, _Compte_Id4, _Compte_Id7)
        End Select
    End Sub

    ''' <summary>
    ''' Records a sale in double entry. One piece number is shared by a credit on the class 7
    ''' account and a debit on the class 4 account, both are stamped with _NumSerie, and the article
    ''' detail is then attached to the debit line. Each failing step returns False at once.
    ''' </summary>
    Public Shared Function SaveConsoArticleAVendre(ByVal _Hote_Id As Integer, ByVal _ListeArticles As DataTable, ByVal _Prix_Montant As Integer, ByVal _Date_Conso As Date, _
                            ByVal _Hote_Mode As Mode, ByVal _Compte_Id4 As Integer, ByVal _Compte_Id7 As Integer, ByVal _Detail As String, _
                            ByVal _NumSerie As String, Optional ByVal _Rapport As clsRapport = Nothing) As Boolean
        Dim DataSet As DataSet = New DataSet
        ' Without an explicit report, the shared Rapport object receives the messages.
        If _Rapport Is Nothing Then _Rapport = Rapport

        'si codes comptables 4 et 7 identiques on ne peut enregistrer la consommation
        If _Compte_Id4 = _Compte_Id7 Then
            Dim s As String = "Impossible d'enregistrer cette consommation." & vbCrLf
            s = s & "Les comptes de classe 4 et 7 sont identiques (=" & _Compte_Id4 & ")"
            MessageBox.Show(s, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            _Rapport.Add(s, Drawing.Color.Red)
            Return False
        End If

        'recup d une piece comptable
        If Not BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", DataSet, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' The first cell of the first row holds the next 'Journal_Piece' value. Both journal lines
        ' reuse it, so they form one accounting piece.
        Dim Journal_Piece As Integer = DataSet.Tables(0).Rows(0).Item(0)

        ' Any id below 1 is treated as a failed insert.
        Dim JournalId_ArticleAVendre_Credit As Integer = Journal.InsertCreditJournal(_Hote_Id, Journal_Piece, _Prix_Montant, _Hote_Mode, Acte.ArticleAVendre, _Detail, _Date_Conso, _Compte_Id7, 31683, 0)
        If JournalId_ArticleAVendre_Credit < 1 Then
            _Rapport.Add(rmErreur.GetString("InsertPassageJournalCpt7Ko") & " (" & AmountToDecimal(_Prix_Montant) & ")", Drawing.Color.Red)
            Return False
        End If
        'maj num série
        If Not BDD.ExecuteUpdate(" UPDATE TSC_Journal SET Journal_Num_Serie = " & _NumSerie & " WHERE Journal_Id = " & JournalId_ArticleAVendre_Credit, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' The debit line uses the same amount, piece and date as the credit. Its id is the key
        ' that the ART_Conso rows and the debit adjustment in EnleverUnArticleConsoArticleAVendre
        ' rely on.
        Dim JournalId_ArticleAVendre_Debit As Integer = Journal.InsertDebitJournal(_Hote_Id, Journal_Piece, _Prix_Montant, _Hote_Mode, Acte.ArticleAVendre, _Detail, _Date_Conso, _Compte_Id4, 31683, 0)
        If JournalId_ArticleAVendre_Debit < 1 Then
            _Rapport.Add(rmErreur.GetString("InsertPassageJournalCpt4Ko") & " (" & AmountToDecimal(_Prix_Montant) & ")", Drawing.Color.Red)
            Return False
        End If
        'maj num série
        If Not BDD.ExecuteUpdate(" UPDATE TSC_Journal SET Journal_Num_Serie = " & _NumSerie & " WHERE Journal_Id = " & JournalId_ArticleAVendre_Debit, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Failing to save the article detail only adds a report line. The journal lines written
        ' above stay as they are within this method.
        If Not SauverListeArticlesVendus(JournalId_ArticleAVendre_Debit, _ListeArticles) Then
            _Rapport.Add(rmErreur.GetString("InsertArticlesVendusKo") & " (" & AmountToDecimal(_Prix_Montant) & ")", Drawing.Color.Red)
            Return False
        End If

        _Rapport.Add(rmErreur.GetString("InsertPassageArticleAVendreOk") & " (" & AmountToDecimal(_Prix_Montant) & ")")
        Return True
    End Function

    ''' <summary>
    ''' Rewrites the article detail of one journal line. Existing ART_Conso rows are deleted first,
    ''' so calling it twice does not duplicate them. Each unit then gets its own row: Nb_Article = 3
    ''' gives three inserts with separate NextId values, and 0 gives none.
    ''' </summary>
    Private Shared Function SauverListeArticlesVendus(ByVal _Journal_Id As Integer, ByVal _ListeArticles As DataTable) As Boolean
        Dim SQL As String = " DELETE FROM ART_Conso WHERE Journal_Id = " & _Journal_Id
        If Not BDD.ExecuteDelete(SQL, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        For Each Rang As DataRow In _ListeArticles.Rows
            For Num As Integer = 1 To Rang.Item("Nb_Article")
                SQL = "INSERT INTO ART_Conso "
                SQL = SQL & "(Conso_Id, Journal_Id, Article_Id, Conso_Prix_Vente, Conso_Prix_Revient, Tva_Taux) "
                SQL = SQL & "VALUES ("
                SQL = SQL & "NextId('ART_Conso'), "
                SQL = SQL & _Journal_Id & ", "
                SQL = SQL & Rang.Item("Article_Id") & ", "
                ' AmountToInteger turns the sale price into the integer amount form. Cost price
                ' and VAT rate use invariant culture so the decimal separator is a dot whatever
                ' the locale, for example 5,5 is written as 5.5. DBNull becomes SQL Null.
                SQL = SQL & AmountToInteger(Rang.Item("Article_Prix_Vente")) & ", "
                SQL = SQL & If(IsDBNull(Rang.Item("Article_Prix_Revient")), "Null", CDec(Rang.Item("Article_Prix_Revient")).ToString(System.Globalization.CultureInfo.InvariantCulture)) & ", "
                SQL = SQL & If(IsDBNull(Rang.Item("Tva_Taux")), "Null", CDec(Rang.Item("Tva_Taux")).ToString(System.Globalization.CultureInfo.InvariantCulture))
                SQL = SQL & ")"
                If Not BDD.ExecuteInsert(SQL, False) Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            Next
        Next
        ' True means the old rows were cleared and every unit was inserted; the first failing
        ' statement returns False before this point.
        Return True
    End Function

End Class
