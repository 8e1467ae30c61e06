' Shared database helpers for the cards kept in TSF_Jet. They cover activating a card with its
' quota, allocating free card numbers, checking a card's state, its terminal rights and its
' quotas, and recording passages in TSC_Journal. Each method builds SQL text by concatenation and
' runs it through the shared BDD object or a given BddNpgsql. Most show a MessageBox on failure
' and return a neutral value such as -1, 0 or False. SavePassage writes a credit line and a debit
' line that share one Journal_Piece, plus a TSC_JournalResto row tied to the debit line; the
' counting queries join TSC_JournalResto, so they see only that debit line. GetNextNumCJ calls
' GetNextNumTJ first and keeps its own numbers below the value that call returns.
Imports System.Globalization
Imports System.Resources
Imports VELRELIA.Data
Imports VELRELIA.Database

Public Class CarteJetable
    ''' <summary>
    ''' Gap limit used by GetNextNumTJ: its downward scan of used numbers stops at the first number
    ''' lying more than this far below the current candidate.
    ''' </summary>
    Private Const TROU_CJ_TJ As Integer = 1000
    ''' <summary>
    ''' Read only by IsQuotaOK, which takes the text under key "10" from it to build the over-quota
    ''' line in Variables.Rapport.
    ''' </summary>
    Private Shared rmAnomalie As New ResourceManager("VELRELIA.Ressources.Anomalie", GetType(VELRELIA.Ressources.Ressources).Assembly)

    ''' <summary>
    ''' Turns a text value into a numeric SQL literal. Example: " -12.50 " is trimmed, parsed with
    ''' the invariant culture and returned as "-12.50", keeping its scale. Thousands separators and
    ''' exponents are not allowed, so "1,5" fails the parse.
    ''' </summary>
    Private Shared Function ToNombreBDD(ByVal _Valeur As String) As String
        Dim valeur As Decimal
        If _Valeur IsNot Nothing Then
            Dim texte As String = _Valeur.Trim()
            If Decimal.TryParse(texte, NumberStyles.AllowLeadingSign Or NumberStyles.AllowDecimalPoint, CultureInfo.InvariantCulture, valeur) Then
                Return valeur.ToString(CultureInfo.InvariantCulture)
            End If
            ' Any casing of "null" becomes the bare SQL keyword, so the column gets NULL rather
            ' than the text.
            If String.Equals(texte, "Null", StringComparison.OrdinalIgnoreCase) Then Return "Null"
        End If
        ' Nothing, and text that is neither a plain number nor "null", go to ToTxtBDD untrimmed.
        Return Conversion.Convert.ToTxtBDD(_Valeur)
    End Function

    #Region "CJ"

    ''' <summary>
    ''' Creates a card row and its quota row in one transaction on the shared BDD, which it opens
    ''' and closes itself. Returns the new Jet_Id, or -1 after showing the error. _Prix_Unitaire is
    ''' stored in Tarif_Mnt, and the quota starts today for _Appli_Id, _Usage and _Borne.
    ''' </summary>
    Public Shared Function ActiveCarte(ByVal _NumCarte As Integer, _
                                        ByVal _Tarif_Id As Integer, _
                                        ByVal _Prix_Unitaire As Integer, _
                                        ByVal _JetDistrib_Id As Integer, _
                                        ByVal _User As String, _
                                        ByVal _Appli_Id As Integer, _
                                        ByVal _Quantite As Integer, _
                                        ByVal _Usage As Usage, _
                                        ByVal _Borne As Integer, _
                                        ByVal _Detail As String, _
                                        Optional ByVal _DateFinValidite As Date = Nothing) As Integer

        Dim strSQL As String = String.Empty
        Dim dsJetId As New DataSet
        Dim _Jet_Id As Integer

        If Not BDD.Open() Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        ' From here on, every failure path rolls back before closing, so a half-written card never
        ' stays in the database.
        If Not BDD.BeginTransaction(False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            BDD.Close()
            Return -1
        End If

        'Récupération du prochain Id de la carte
        If Not BDD.ExecuteStoredProcedure("SELECT NextId('TSF_Jet')", dsJetId, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            BDD.RollbackTransaction(False) : BDD.Close()
            Return -1
        End If

        ' The id is fetched before the insert, not generated inside it, because the quota row
        ' below must reference the same Jet_Id.
        _Jet_Id = CInt(dsJetId.Tables(0).Rows(0)(0))

        'Active la carte
        strSQL = "INSERT INTO TSF_Jet "
        strSQL &= "(Jet_Id, Tarif_Id, JetDistrib_Id, Jet_Cj, Jet_Active, Jet_Utilisateur, Jet_Memo, Tarif_Mnt)"
        strSQL &= "VALUES ("
        strSQL &= _Jet_Id & ", "
        strSQL &= _Tarif_Id & ","
        strSQL &= _JetDistrib_Id & ", "
        strSQL &= _NumCarte & ", "
        ' The activation time is the local clock written in the sortable "u" format. IsCarteValide
        ' later compares Jet_Active against Now.
        strSQL &= "'" & Now.ToString("u") & "',"
        strSQL &= Conversion.Convert.ToTxtBDD(_User) & ", "
        strSQL &= Conversion.Convert.ToTxtBDD(_Detail) & ", "
        strSQL &= _Prix_Unitaire & ") "
        If Not BDD.ExecuteInsert(strSQL, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            BDD.RollbackTransaction(False) : BDD.Close()
            Return -1
        End If

        'Enregistre le quota de la carte pour l'appli
        strSQL = "INSERT INTO TSF_Quota "
        strSQL &= "(Quota_Id, Jet_Id, Appli_Id, Quota_Qte, Quota_Usage, Quota_Debut, Quota_Fin, Quota_Borne) "
        strSQL &= "VALUES ("
        ' Unlike Jet_Id, the quota id is taken inside the statement, since nothing here needs it
        ' afterwards.
        strSQL &= "NextId('TSF_Quota'), "
        strSQL &= _Jet_Id & ", "
        strSQL &= _Appli_Id & ", "
        strSQL &= _Quantite & ", "
        strSQL &= _Usage & ", "
        strSQL &= Conversion.Convert.ToDateBDD(Date.Today) & ", "
        ' The optional end date defaults to Nothing, which is Date.MinValue, so an omitted end
        ' date stores NULL in Quota_Fin.
        If _DateFinValidite = Date.MinValue Then
            strSQL &= " Null, "
        Else
            strSQL &= Conversion.Convert.ToDateBDD(_DateFinValidite) & ", "
        End If
        strSQL &= _Borne & ")"
        If Not BDD.ExecuteInsert(strSQL, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            BDD.RollbackTransaction(False) : BDD.Close()
            Return -1
        End If

        ' A commit failure only closes the connection. No rollback is attempted there.
        If Not BDD.CommitTransaction(False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            BDD.Close()
            Return -1
        End If

        If Not BDD.Close() Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        ' Reached only after both inserts, the commit and the close have succeeded.
        Return _Jet_Id
    End Function

    ''' <summary>
    ''' Deletes a card, optionally with its journal lines, and detaches it from this machine's
    ''' latest recent kiosk transaction. All statements go to the server as one text in a single
    ''' ExecuteCommand call. Returns False after showing the error.
    ''' </summary>
    Public Shared Function DeleteCJ(ByVal jetId As Integer, Optional ByVal deleteJournal As Boolean = False) As Boolean
        Dim rq As String = ""
        ' The journal delete is placed before the TSF_Jet delete, so journal rows that point at
        ' the card are removed first.
        If deleteJournal Then
            rq = "DELETE FROM TSC_Journal "
            rq &= " WHERE Jet_Id = " & jetId & "; " & vbNewLine
        End If

        rq &= "DELETE FROM TSF_Jet "
        rq &= " WHERE Jet_Id = " & jetId & ";"
        'on supprime le numéro de carte de la dernière transaction de la borne

        rq &= "  UPDATE KSK_Transaction "
        rq &= "   SET Jet_Cj = null"
        rq &= " WHERE Transaction_Id = (SELECT MAX(Transaction_Id) "
        rq &= "                         FROM KSK_Transaction"
        ' Only transactions recorded from this machine's own IP address are considered.
        rq &= "                         WHERE Transaction_IP_Kiosk = " & Conversion.Convert.ToTxtBDD(Environnement.Environnement.GetIpAdresse)
        ' The window runs from 30 minutes before now to 5 minutes after. Example: at 12:00 it
        ' covers 11:30 to 12:05. Of the matching transactions, only the highest Transaction_Id has
        ' Jet_Cj cleared, and nothing changes when none falls in the window.
        rq &= "                           AND Transaction_Date_Heure BETWEEN " & Conversion.Convert.ToDateBDD(Now.AddMinutes(-30))
        rq &= "                           AND " & Conversion.Convert.ToDateBDD(Now.AddMinutes(5))
        rq &= "                         ) "
        If Not BDD.ExecuteCommand(rq) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Every overload funnels into the seven-argument version. There, -1 turns off the card, usage
    ''' and terminal filters, Date.MinValue turns off a date bound, and an establishment of 0 means
    ''' "use the authorised list".
    ''' </summary>
    Public Shared Function GetNbPassages(ByVal _Jet_Id As Integer, ByVal _Acte As Acte) As Integer
        Return GetNbPassages(_Jet_Id, _Acte, -1, -1, Date.MinValue, Date.MinValue)
    End Function

    Public Shared Function GetNbPassages(ByVal _Jet_Id As Integer, ByVal _Acte As Acte, ByVal _Borne As Integer) As Integer
        Return GetNbPassages(_Jet_Id, _Acte, -1, _Borne, Date.MinValue, Date.MinValue)
    End Function

    Public Shared Function GetNbPassages(ByVal _Jet_Id As Integer, ByVal _Acte As Acte, ByVal _DateDebut As Date, ByVal _DateFin As Date) As Integer
        Return GetNbPassages(_Jet_Id, _Acte, -1, -1, _DateDebut, _DateFin)
    End Function

    Public Shared Function GetNbPassages(ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _DateDebut As Date, ByVal _DateFin As Date) As Integer
        Return GetNbPassages(-1, _Acte, _Usage, -1, _DateDebut, _DateFin)
    End Function

    Public Shared Function GetNbPassages(ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Etab_Id As Integer) As Integer
        Return GetNbPassages(-1, _Acte, _Usage, -1, _DateDebut, _DateFin, _Etab_Id)
    End Function

    ''' <summary>
    ''' Passes establishment 0, so unless a card id is given the count is limited to
    ''' Autorisation.GetListEtab.
    ''' </summary>
    Public Shared Function GetNbPassages(ByVal _Jet_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _Borne As Integer, ByVal _DateDebut As Date, ByVal _DateFin As Date) As Integer
        Return GetNbPassages(_Jet_Id, _Acte, _Usage, _Borne, _DateDebut, _DateFin, 0)
    End Function

    ''' <summary>
    ''' Counts successful journal passages that have a TSC_JournalResto row. Of the two lines
    ''' SavePassage writes, only the debit line has such a row, so each passage counts once. Returns
    ''' 0 both when nothing matches and when the query fails.
    ''' </summary>
    Public Shared Function GetNbPassages(ByVal _Jet_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _Borne As Integer, ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Etab_Id As Integer) As Integer
        Dim strSQL As String = "SELECT COUNT(*) AS NbPassage "
        strSQL &= "FROM TSC_Journal "
        strSQL &= "	INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id "
        strSQL &= "	INNER JOIN TSF_Jet ON TSC_Journal.Jet_Id = TSF_Jet.Jet_Id "
        strSQL &= "	INNER JOIN TSF_JetDistrib ON TSF_JetDistrib.JetDistrib_Id = TSF_Jet.JetDistrib_Id "
        strSQL &= "WHERE TSC_Journal.Journal_Passage_Ok "
        strSQL &= "	AND TSC_Journal.Jet_Id IS NOT Null"
        ' A specific card id takes precedence: when it is given, both the establishment filter and
        ' the authorised-list filter are skipped.
        If _Jet_Id <> -1 Then
            strSQL &= "	AND TSC_Journal.Jet_Id = " & _Jet_Id & " "
        Else
            If _Etab_Id <> 0 Then
                strSQL &= " AND TSF_JetDistrib.Etab_Id = " & _Etab_Id & " "
            Else
                ' An empty authorised list adds no establishment condition at all, rather than
                ' matching nothing.
                Dim ListEtabs As String = Autorisation.GetListEtab()
                If ListEtabs.Length <> 0 Then
                    strSQL &= " AND TSF_JetDistrib.Etab_Id IN (" & ListEtabs & ") "
                End If
            End If
        End If
        strSQL &= "	AND TSC_Journal.Journal_Acte = " & _Acte & " "
        ' Usage.Tous behaves like -1 and counts every usage.
        If _Usage <> -1 AndAlso _Usage <> Usage.Tous Then strSQL &= "	AND TSC_Journal.Journal_Usage = " & _Usage & " "
        If _Borne <> -1 Then strSQL &= "	AND TSC_JournalResto.JournalResto_Borne = " & _Borne & " "
        ' The start bound is inclusive and the end bound exclusive. Example: a start at midnight
        ' of day D and an end at midnight of D+1 count exactly day D.
        If _DateDebut <> Nothing Then strSQL &= "	AND TSC_Journal.Journal_Date_Heure_Action >= " & Conversion.Convert.ToDateBDD(_DateDebut.ToString) & " "
        If _DateFin <> Nothing Then strSQL &= "	AND TSC_Journal.Journal_Date_Heure_Action < " & Conversion.Convert.ToDateBDD(_DateFin.ToString) & " "

        Dim dsResult As New DataSet
        If Not BDD.ExecuteSelect(strSQL, "NbPassage", dsResult) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        Return CInt(dsResult.Tables(0).Rows(0)("NbPassage"))
    End Function

    ''' <summary>
    ''' Returns the next number in the lower range: one above the highest number in use that is
    ''' still below the value from GetNextNumTJ. Returns 0 when GetNextNumTJ returns 0 or the query
    ''' fails.
    ''' </summary>
    Public Shared Function GetNextNumCJ() As Integer
        Dim strSQL As String = String.Empty
        Dim dsCarte As DataSet = Nothing
        Dim CJSuivante As Integer = 0
        ' Computed first because it caps the search. Its 0 means it has already reported a
        ' problem, so that 0 is passed straight on.
        Dim TJSuivante As Integer = GetNextNumTJ()

        If TJSuivante = 0 Then
            Return 0
        End If

        ' Candidate numbers are unpurged Jet_Cj values and unprinted replacement numbers. The
        ' replacements are shifted down by Constantes.CJ, the same offset IsCarteActive adds
        ' before comparing them with card numbers.
        strSQL = "SELECT Max(NumCarte) FROM ("
        strSQL &= " SELECT Max(Jet_Cj) As NumCarte FROM TSF_Jet WHERE Jet_Purge IS NULL AND Jet_Cj < " & TJSuivante
        strSQL &= " UNION"
        strSQL &= " SELECT Max(COALESCE(CarteRemplace_Carte,0) - " & Constantes.CJ & ") As NumCarte "
        strSQL &= "   FROM TSF_CarteRemplace "
        strSQL &= "       WHERE (COALESCE(CarteRemplace_Carte,0) - " & Constantes.CJ & ") < " & TJSuivante
        strSQL &= "   AND Not CarteRemplace_Imprimee ) As Tmp"
        If Not BDD.ExecuteSelect(strSQL, "LastCJ", dsCarte) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        ' When neither source has a number below the cap, Max yields NULL, which is mapped to 0.
        CJSuivante = Conversion.Convert.SiDbNull(dsCarte.Tables(0).Rows(0)(0), Conversion.Convert.RetourDbNull.Zero)

        ' Example: highest used number 120 gives 121. An empty result (0), or any value below 11,
        ' gives 11, so this range never hands out less than 11.
        Return CInt(IIf(CJSuivante < 11, 11, CJSuivante + 1))
    End Function

    ''' <summary>
    ''' Looks up printed replacement numbers and returns one more than the largest. Returns 65536
    ''' when the table yields no row or maxi is NULL, and 0 silently when the query fails.
    ''' </summary>
    Public Shared Function GetNextNumTJ2() As Integer
        Dim strSQL As String = String.Empty
        Dim dsCarte As DataSet = Nothing
        Dim TJSuivante As Integer = 0

        strSQL = "  SELECT Max(debut) As debut, Max(fin) As fin, "
        ' maxi is taken over all printed replacement numbers. The 65536 lower bound below applies
        ' only to the inner rows that produce debut and fin.
        strSQL &= " (SELECT Max(CarteRemplace_Carte)+1 FROM TSF_CarteRemplace WHERE CarteRemplace_Imprimee) AS maxi"
        strSQL &= "  FROM (SELECT ( SELECT COALESCE(Max(CarteRemplace_Carte)+1,-1) "
        strSQL &= "                       FROM TSF_CarteRemplace "
        strSQL &= "                           WHERE CarteRemplace_Carte < cr1.CarteRemplace_Carte AND CarteRemplace_Imprimee) As debut,"
        strSQL &= "   cr1.CarteRemplace_Carte - 1 As fin"
        strSQL &= " FROM TSF_CarteRemplace cr1"
        strSQL &= "   WHERE NOT EXISTS ("
        strSQL &= "       SELECT 1 FROM TSF_CarteRemplace cr2 WHERE cr2.CarteRemplace_Carte = cr1.CarteRemplace_Carte - 1 AND CarteRemplace_Imprimee)"
        strSQL &= " AND CarteRemplace_Carte >= " & 65536
        strSQL &= " AND CarteRemplace_Imprimee"
        strSQL &= " GROUP BY CarteRemplace_Carte) As CarteRemplace"

        If Not BDD.ExecuteSelect(strSQL, "cr", dsCarte) Then
            Return 0
        End If

        ' The table is read by index for the row count and by its name "cr" for the value. Both
        ' refer to the single result table.
        If dsCarte.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(dsCarte.Tables("cr").Rows(0)("maxi")) Then
            Return CInt(dsCarte.Tables("cr").Rows(0)("maxi"))
        End If

        Return 65536
    End Function

    ''' <summary>
    ''' Finds the top of the free range by walking down from 34465 through used numbers, in the same
    ''' number space as GetNextNumCJ. Returns 0 after a message when the query fails or the result
    ''' drops below 11.
    ''' </summary>
    Public Shared Function GetNextNumTJ() As Integer
        Dim strSQL As String = String.Empty
        Dim dsCarte As DataSet = Nothing
        Dim CJSuivante As Integer = 0
        Dim TJSuivante As Integer = 34465

        ' UNION removes duplicate numbers, and descending order lets the loop below walk downward
        ' through the contiguous block.
        strSQL = "  SELECT NumCarte FROM ( "
        strSQL &= "   SELECT (Jet_Cj) As NumCarte FROM TSF_Jet WHERE Jet_Purge IS NULL "
        strSQL &= "   UNION "
        strSQL &= "   SELECT (COALESCE(CarteRemplace_Carte,0) - " & Constantes.CJ & ") As NumCarte FROM TSF_CarteRemplace"
        strSQL &= " WHERE Not CarteRemplace_Imprimee "
        strSQL &= " ) As Tmp "
        strSQL &= " ORDER BY NumCarte DESC "

        If Not BDD.ExecuteSelect(strSQL, "NumerosJetablesUtilises", dsCarte) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        ' Example with used numbers 34464, 34463, 34000 and 500: the candidate becomes 34463, then
        ' 34462, then 33999. 500 lies more than TROU_CJ_TJ below 33999, so the loop stops and
        ' 33999 is returned. With no used numbers, 34465 is returned.
        For Each rowCarte As DataRow In dsCarte.Tables("NumerosJetablesUtilises").Rows
            ' A used number at or above the starting value is not below the threshold, so the
            ' candidate moves to just under that number. This is compared late-bound, because the
            ' column value is an Object.
            If rowCarte("NumCarte") < TJSuivante - TROU_CJ_TJ Then Exit For
            TJSuivante = CInt(rowCarte("NumCarte") - 1)
        Next

        ' 11 is also the floor used by GetNextNumCJ, so a value below it leaves no room for either
        ' range.
        If TJSuivante < 11 Then
            MessageBox.Show("Veuillez contacter l'assistance TURBO-Self afin de vérifier vos numéros de cartes jetables.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        Return TJSuivante
    End Function

    ''' <summary>
    ''' Reads the card row and classifies it. The order of precedence is burned, then expired, then
    ''' purged, then valid.
    ''' </summary>
    Public Shared Function GetSituation(ByVal _Jet_Id As Integer) As EtatCarteJet
        Dim dsJet As New DataSet
        Dim strSQL As String = "SELECT * "
        strSQL &= "FROM TSF_Jet "
        strSQL &= "WHERE Jet_Id = " & _Jet_Id & " "

        If Not BDD.ExecuteSelect(strSQL, "Liste", dsJet) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' A failed query still answers Valide, after showing the error.
            Return EtatCarteJet.Valide
        Else
            If dsJet.Tables(0).Rows.Count > 0 Then
                ' A non-null burn date wins even when the card is also expired or purged.
                If Not IsDBNull(dsJet.Tables(0).Rows(0)("Jet_Brule")) Then
                    Return EtatCarteJet.Brulee
                Else
                    If Not IsDBNull(dsJet.Tables(0).Rows(0)("Jet_Limite_Validite")) Then
                        ' Expired only when the limit is strictly before today; a card whose limit
                        ' is today is still valid.
                        If CDate(dsJet.Tables(0).Rows(0)("Jet_Limite_Validite")).CompareTo(Date.Today) < 0 Then
                            Return EtatCarteJet.Perimee
                        End If
                    End If
                    If Not IsDBNull(dsJet.Tables(0).Rows(0)("Jet_Purge")) Then
                        Return EtatCarteJet.Purgee
                    End If
                    Return EtatCarteJet.Valide
                End If
            Else
                ' No row for the id means the card was never activated.
                Return EtatCarteJet.Inactive
            End If
        End If
    End Function

    ''' <summary>
    ''' Terminal -1 and _UseService False are passed down, so neither filter applies.
    ''' </summary>
    Public Shared Function GetTotalRepas(ByVal _DateRepas As Date, ByVal _Acte As Acte, ByVal _Usage As Usage) As Integer
        Return GetTotalRepas(_DateRepas, _Acte, _Usage, -1)
    End Function

    Public Shared Function GetTotalRepas(ByVal _DateRepas As Date, ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _Borne As Integer) As Integer
        Return GetTotalRepas(_DateRepas, _Acte, _Usage, _Borne, False)
    End Function

    ''' <summary>
    ''' Counts successful passages on one calendar day for an act and a usage. Usage is always
    ''' filtered; unlike GetNbPassages, Usage.Tous gets no special treatment. Returns 0 on query
    ''' failure.
    ''' </summary>
    Public Shared Function GetTotalRepas(ByVal _DateRepas As Date, ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _Borne As Integer, ByVal _UseService As Boolean) As Integer
        Dim strSQL As String = "SELECT COUNT(TSC_Journal.Journal_Num_Serie) As NbRepas "
        strSQL &= "FROM TSC_Journal "
        strSQL &= "	INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id "
        strSQL &= "   INNER JOIN TSF_Jet ON TSC_Journal.Jet_Id = TSF_Jet.Jet_Id"
        strSQL &= "   INNER JOIN TSF_JetDistrib ON TSF_Jet.JetDistrib_Id = TSF_JetDistrib.JetDistrib_Id"
        strSQL &= " WHERE TSC_Journal.Journal_Passage_Ok "
        strSQL &= "	AND TSC_Journal.Jet_Id IS NOT Null "
        strSQL &= "	AND TSC_Journal.Journal_Acte = " & _Acte & " "
        strSQL &= "	AND TSC_Journal.Journal_Usage = " & _Usage & " "
        ' ToShortDateString drops the time, so the range is [midnight of _DateRepas, midnight of
        ' the next day) whatever hour was passed.
        strSQL &= "	AND TSC_Journal.Journal_Date_Heure_Action >= " & Conversion.Convert.ToDateBDD(_DateRepas.ToShortDateString)
        strSQL &= "	AND TSC_Journal.Journal_Date_Heure_Action < " & Conversion.Convert.ToDateBDD(_DateRepas.AddDays(1).ToShortDateString)
        If _Borne <> -1 Then strSQL &= " AND TSC_JournalResto.JournalResto_Borne = " & _Borne
        ' When set, only passages with no JournalResto_Cft_Service value are counted.
        If _UseService Then strSQL &= " AND TSC_JournalResto.JournalResto_Cft_Service Is Null"

        ' The authorised establishments always apply here, and an empty list leaves the count
        ' unrestricted.
        Dim ListEtabs As String = Autorisation.GetListEtab()
        If ListEtabs.Length <> 0 Then
            strSQL &= " AND TSF_JetDistrib.Etab_Id IN (" & ListEtabs & ")"
        End If

        Dim dsResult As New DataSet
        If Not BDD.ExecuteSelect(strSQL, "NbRepas", dsResult) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        Return CInt(dsResult.Tables(0).Rows(0)("NbRepas"))
    End Function

    ''' <summary>
    ''' Retourne le type de suppression possible pour une carte jetable
    ''' </summary>
    ''' <param name="Jet_Id">Id de la carte jetable</param>
    ''' <returns>les types suivant:
    ''' Data.TypeSuppression.Suppression: carte supprimable
    ''' Data.TypeSuppression.NonSupprimable: carte Non supprimable
    ''' </returns>
    Public Shared Function GetTypeSuppression(ByVal Jet_Id As Integer) As Data.TypeSuppression

        Dim dsJet As New DataSet
        Dim strSQL As String

        ' Only journal lines that also have a TSC_JournalResto row count, so a card whose only
        ' lines lack that row is reported as deletable.
        strSQL = " SELECT		COUNT (TSC_Journal.Journal_Id) as NbJournal "
        strSQL &= " FROM		TSC_Journal"
        strSQL &= " INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id  = TSC_JournalResto.Journal_Id"
        strSQL &= " WHERE		TSC_Journal.Jet_Id = " & Jet_Id

        If Not BDD.ExecuteSelect(strSQL, "Liste", dsJet) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Data.TypeSuppression.NonSupprimable
        End If

        If dsJet.Tables(0).Rows(0)("NbJournal") = 0 Then
            Return Data.TypeSuppression.Suppression
        End If

        Return Data.TypeSuppression.NonSupprimable
    End Function

    ''' <summary>
    ''' Checks whether terminal _NumBorne may serve this card's tariff for the given usage. It reads
    ''' every TSC_Prix row of the card's tariff and usage, and accepts as soon as
    ''' Conversion.Convert.IsBitTrue matches one row's Prix_Borne against the terminal number. No
    ''' row, or a failed query, gives False.
    ''' </summary>
    Public Shared Function IsBorneAutorisee(ByVal _Jet_Id As Integer, ByVal _Usage As Usage, ByVal _NumBorne As Integer) As Boolean
        Dim strSQL As String = "SELECT TSC_Prix.Prix_Borne "
        strSQL &= "FROM TSF_Jet "
        strSQL &= "INNER JOIN TSC_Tarif ON TSF_Jet.Tarif_Id = TSC_Tarif.Tarif_Id "
        strSQL &= "INNER JOIN TSC_Prix ON TSC_Tarif.Tarif_Id = TSC_Prix.Tarif_Id "
        strSQL &= "WHERE TSF_Jet.Jet_Id = " & _Jet_Id & " "
        strSQL &= "AND TSC_Prix.Prix_Usage = " & _Usage & " "

        Dim dsTarif As New DataSet
        If Not BDD.ExecuteSelect(strSQL, "Liste", dsTarif) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            For Each dr As DataRow In dsTarif.Tables(0).Rows
                If Conversion.Convert.IsBitTrue(CInt(dr("Prix_Borne")), _NumBorne) Then Return True
            Next
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns True only when no number in [CarteDebut, CarteFin] is in use, either as an unpurged
    ''' Jet_Cj or as an unprinted replacement. Example: CarteDebut 100 with CarteFin omitted checks
    ''' only 100.
    ''' </summary>
    Public Shared Function IsCarteActive(ByVal CarteDebut As Integer, Optional ByVal CarteRemplace_Id As Integer = -1, Optional ByVal CarteFin As Integer = -1) As Boolean

        Dim strSQL As String
        Dim dsCarte As New DataSet

        'une seule carte si aucune fin de série
        If CarteFin = -1 Then
            CarteFin = CarteDebut
        End If

        strSQL = " SELECT Jet_Cj As NumCarte"
        strSQL &= " FROM TSF_Jet"
        strSQL &= " WHERE Jet_Cj >= " & CarteDebut
        strSQL &= "   AND Jet_Cj <= " & CarteFin
        strSQL &= "   AND Jet_Purge Is Null"
        strSQL &= " UNION "
        strSQL &= " SELECT CarteRemplace_Carte As NumCarte"
        strSQL &= "   FROM TSF_CarteRemplace"
        ' Replacement numbers are stored shifted by Constantes.CJ, so the range is shifted before
        ' comparing.
        strSQL &= " WHERE CarteRemplace_Carte >= " & CarteDebut + Constantes.CJ
        strSQL &= "   AND CarteRemplace_Carte <= " & CarteFin + Constantes.CJ
        ' Lets a caller leave its own replacement row out of the check. The default -1 leaves out
        ' only a row whose id is -1.
        strSQL &= "   AND CarteRemplace_Id <> " & CarteRemplace_Id
        strSQL &= "   AND CarteRemplace_Imprimee = False"

        If Not BDD.ExecuteSelect(strSQL, "Carte", dsCarte) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            ' A failed query gives False, the same answer as "number in use".
            If dsCarte.Tables(0).Rows.Count = 0 Then Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Loads the card's activation and burn dates and delegates to the Date overload. A missing
    ''' card gives False.
    ''' </summary>
    Public Shared Function IsCarteValide(ByVal _Jet_Id As Integer) As Boolean
        Dim dsJet As New DataSet
        Dim strSQL As String = "SELECT Jet_Active, Jet_Brule "
        strSQL &= "FROM TSF_Jet "
        strSQL &= "WHERE Jet_Id = " & _Jet_Id & " "

        If Not BDD.ExecuteSelect(strSQL, "Liste", dsJet) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            If dsJet.Tables(0).Rows.Count = 0 Then
                Return False
            Else
                ' A NULL burn date is mapped to Date.MinValue, which the overload treats as never
                ' burned.
                Return IsCarteValide(dsJet.Tables(0).Rows(0)("Jet_Active"), Conversion.Convert.SiDbNull(dsJet.Tables(0).Rows(0)("Jet_Brule"), Conversion.Convert.RetourDbNull.DateMin))
            End If
        End If
    End Function

    ''' <summary>
    ''' A card is valid when it is already activated and not burned.
    ''' </summary>
    Public Shared Function IsCarteValide(ByVal _Active As Date, ByVal _Brule As Date) As Boolean
        ' _Brule = Nothing tests for Date.MinValue. Example: activated an hour ago and never
        ' burned gives True; an activation time later than Now gives False.
        If _Active <= Now And _Brule = Nothing Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Every quota row of the card for this application and usage must allow one more passage. No
    ''' quota row gives False. Offset adds passages the journal does not yet hold. NbRepasRestant
    ''' receives the remaining count from the last row that passed.
    ''' </summary>
    Public Shared Function IsQuotaOK(ByVal _Jet_Id As Integer, ByVal _Jour As Date, ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _NumBorne As Integer, Optional ByVal Offset As Integer = 0, Optional ByRef NbRepasRestant As Integer = 0) As Boolean

        Dim dsQuota As New DataSet
        Dim strSQL As String = "SELECT * "
        Dim DateDebut, DateFin As Date
        Dim NbPassages As Integer

        strSQL &= "FROM TSF_Quota "
        strSQL &= "WHERE Jet_Id = " & _Jet_Id & " "
        strSQL &= "AND Appli_Id = " & _Appli & " "
        strSQL &= "AND Quota_Usage = " & _Usage & " "

        If Not BDD.ExecuteSelect(strSQL, "Liste", dsQuota) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            If dsQuota.Tables(0).Rows.Count > 0 Then
                For Each drQuota As DataRow In dsQuota.Tables(0).Rows
                    ' bContinue records whether the row applies to this terminal and then whether
                    ' a quota period is found. It starts False, so any check that does not set it
                    ' refuses the passage.
                    Dim bContinue As Boolean = False
                    ' Test si le quota est géré par borne - autres applis
                    If IsDBNull(drQuota.Item("Quota_Borne")) OrElse drQuota.Item("Quota_Borne") = 0 Then
                        bContinue = True
                    Else
                        ' Applications not listed here leave bContinue False when the quota names
                        ' a terminal, and the method returns False.
                        Select Case _Appli
                            Case Appli.Self, Appli.Cafeteria, Appli.Photocopie
                                bContinue = Conversion.Convert.IsBitTrue(CInt(drQuota.Item("Quota_Borne")), _NumBorne)
                            Case Appli.Acces
                                ' For Acces the stored value must equal the terminal number
                                ' exactly, rather than going through IsBitTrue.
                                bContinue = (CInt(drQuota.Item("Quota_Borne")) = _NumBorne)
                        End Select
                    End If

                    If bContinue = True Then
                        ' Fills DateDebut and DateFin with the period that contains _Jour, using
                        ' the quota's frequency and its start and end dates. A False result
                        ' refuses the passage.
                        bContinue = Journal.GetPeriodeQuota(_Jour, drQuota.Item("Quota_Frequence"), drQuota.Item("Quota_Debut"), drQuota.Item("Quota_Fin"), DateDebut, DateFin)
                    End If

                    If bContinue = True Then
                        Select Case _Appli
                            Case Appli.Self, Appli.Cafeteria, Appli.Photocopie
                                ' Passages are recounted only for these three applications. For
                                ' Acces, NbPassages is not recomputed here.
                                NbPassages = GetNbPassages(_Jet_Id, Data.GetActe(_Appli), DateDebut, DateFin)
                                NbPassages += Offset
                        End Select

                        ' Example: Quota_Qte 5 with 3 passages and Offset 1 gives 4, so the
                        ' passage is allowed and 1 remains. With Offset 2 the total is 5, so it is
                        ' refused and "(5/5)" is appended to the report line in red.
                        If (NbPassages >= drQuota.Item("Quota_Qte")) Then
                            Variables.Rapport.Add(CStr(rmAnomalie.GetObject(CStr(10)) & " (" & NbPassages & "/" & drQuota.Item("Quota_Qte") & ")"), Color.Red)
                            Return False
                        Else
                            ' This is overwritten for each row that passes, so with several quotas
                            ' the caller sees the last row's remainder, not the smallest.
                            NbRepasRestant = drQuota.Item("Quota_Qte") - NbPassages
                        End If
                    Else
                        Return False
                    End If
                Next

                ' Reached only when every quota row passed.
                Return True
            Else
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Convenience form on the shared BDD, with error messages shown and no need for the journal
    ''' id.
    ''' </summary>
    Public Shared Function SavePassage(ByVal _Jet_Id As Integer, _
                                      ByVal _Acte As Acte, _
                                      ByVal _Usage As Usage, _
                                      ByVal _Prix_Montant As Integer, _
                                      ByVal _Date_Passage As Date, _
                                      ByVal _Num_Borne As Integer, _
                                      ByVal _Compte_Id4 As Integer, _
                                      ByVal _Compte_Id7 As Integer, _
                                      ByVal _Detail As String, _
                                      ByVal _Tarif_Num_Tarif As String, _
                                      ByVal _Tarif_Lib As String, _
                                      ByVal _Journal_Anomalie As Long, _
                                      ByVal _Local As Boolean, _
                                      ByVal _NumSerie As String _
                                      ) As Boolean

        Return SavePassage(BDD, True, _Jet_Id, _Acte, _Usage, _Prix_Montant, _Date_Passage, _Num_Borne, _Compte_Id4, _Compte_Id7, _Detail, _Tarif_Num_Tarif, _Tarif_Lib, _Journal_Anomalie, _Local, _NumSerie)

    End Function
    ''' <summary>
    ''' Records one passage as a credit line on _Compte_Id7 and a debit line on _Compte_Id4, both
    ''' with the same Journal_Piece. It then attaches a TSC_JournalResto row for the terminal to the
    ''' debit line and may move quota start dates earlier. The debit line's id is returned through
    ''' _Journal_Id. When _MessageErreur is False, failures return False without a MessageBox.
    ''' </summary>
    Public Shared Function SavePassage(ByVal _BDD As BddNpgsql, _
                                     ByVal _MessageErreur As Boolean, _
                                     ByVal _Jet_Id As Integer, _
                                     ByVal _Acte As Acte, _
                                     ByVal _Usage As Usage, _
                                     ByVal _Prix_Montant As Integer, _
                                     ByVal _Date_Passage As Date, _
                                     ByVal _Num_Borne As Integer, _
                                     ByVal _Compte_Id4 As Integer, _
                                     ByVal _Compte_Id7 As Integer, _
                                     ByVal _Detail As String, _
                                     ByVal _Tarif_Num_Tarif As String, _
                                     ByVal _Tarif_Lib As String, _
                                     ByVal _Journal_Anomalie As Long, _
                                     ByVal _Local As Boolean, _
                                     ByVal _NumSerie As String, _
                                     Optional ByRef _Journal_Id As Integer = 0) As Boolean

        Dim strSQL As String
        Dim dsJournal As New DataSet
        Dim dsNextJournalPiece As New DataSet

        '### Récupération de la piece ###
        If Not _BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", dsNextJournalPiece, False) Then
            If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' One piece number is drawn and written to both lines, which is what pairs the credit with
        ' its debit.
        Dim NextJournalPiece As Integer = CInt(dsNextJournalPiece.Tables(0).Rows(0)(0))

        ' Credit line: the amount goes to Journal_Mnt_Credit, and its id is generated inside the
        ' statement because nothing references it later.
        strSQL = "INSERT INTO TSC_Journal "
        strSQL &= "(Journal_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Acte, Journal_Detail, Journal_Mnt_Credit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Jet_Id, Hote_Id, Journal_Anomalie, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
        strSQL &= "VALUES ("
        strSQL &= "NextId('TSC_Journal'), "
        strSQL &= Conversion.Convert.ToTxtBDD(Variables.User_Nom) & ", "
        strSQL &= NextJournalPiece & ", "
        strSQL &= ToNombreBDD(_Tarif_Num_Tarif) & ", "
        strSQL &= Conversion.Convert.ToTxtBDD(_Tarif_Lib) & ", "
        strSQL &= _Usage & ", "
        strSQL &= _Acte & ", "
        strSQL &= Conversion.Convert.ToTxtBDD(_Detail) & ", "
        strSQL &= _Prix_Montant & ", "
        strSQL &= Conversion.Convert.ToDateBDD(Now.ToString) & ", "
        strSQL &= Conversion.Convert.ToDateBDD(_Date_Passage.ToString) & ", "
        strSQL &= _Compte_Id7 & ", "
        strSQL &= _Jet_Id & ", "
        strSQL &= "Null, "
        strSQL &= _Journal_Anomalie & ", "
        ' The Boolean is concatenated as its text, True or False.
        strSQL &= _Local & ", "
        strSQL &= ToNombreBDD(_NumSerie) & ", "
        strSQL &= "True "
        strSQL &= ")"
        If Not _BDD.ExecuteInsert(strSQL, False) Then
            If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Enregistrement du débit sur le compte
        If Not _BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", dsJournal, False) Then
            If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' The debit id is fetched explicitly because the JournalResto row, the article
        ' consumptions and the caller all need it.
        _Journal_Id = CInt(dsJournal.Tables(0).Rows(0)(0))

        ' Debit line: the same values as the credit line, except the amount goes to
        ' Journal_Mnt_Debit and the account is _Compte_Id4.
        strSQL = "INSERT INTO TSC_Journal "
        strSQL &= "(Journal_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Jet_Id, Hote_Id, Journal_Anomalie, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
        strSQL &= "VALUES ("
        strSQL &= _Journal_Id & ", "
        strSQL &= Conversion.Convert.ToTxtBDD(Variables.User_Nom) & ", "
        strSQL &= NextJournalPiece & ", "
        strSQL &= ToNombreBDD(_Tarif_Num_Tarif) & ", "
        strSQL &= Conversion.Convert.ToTxtBDD(_Tarif_Lib) & ", "
        strSQL &= _Usage & ", "
        strSQL &= _Acte & ", "
        strSQL &= Conversion.Convert.ToTxtBDD(_Detail) & ", "
        strSQL &= _Prix_Montant & ", "
        strSQL &= Conversion.Convert.ToDateBDD(Now.ToString) & ", "
        strSQL &= Conversion.Convert.ToDateBDD(_Date_Passage.ToString) & ", "
        strSQL &= _Compte_Id4 & ", "
        strSQL &= _Jet_Id & ", "
        strSQL &= "Null, "
        strSQL &= _Journal_Anomalie & ", "
        strSQL &= _Local & ", "
        strSQL &= ToNombreBDD(_NumSerie) & ", "
        strSQL &= "True "
        strSQL &= ")"
        If Not _BDD.ExecuteInsert(strSQL, False) Then
            If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Enregistrement du détail sur la borne
        strSQL = "INSERT INTO TSC_JournalResto "
        ' Only the debit line gets a terminal row, so queries joining TSC_JournalResto count each
        ' passage once.
        strSQL &= "(JournalResto_Id, Journal_Id, JournalResto_Borne) "
        strSQL &= "VALUES ("
        strSQL &= "NextId('TSC_JournalResto'), "
        strSQL &= _Journal_Id & ", "
        strSQL &= _Num_Borne & ")"
        If Not _BDD.ExecuteInsert(strSQL, False) Then
            If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        'MAJ quota - date de debut
        strSQL = " UPDATE TSF_Quota "
        ' Moves Quota_Debut back to the earlier of the card's activation date and the passage
        ' date, and only when the stored start is later. Example: start today, card activated
        ' three days ago, passage today gives a new start at the activation date. A NULL
        ' Quota_Debut is left untouched.
        strSQL &= "   SET Quota_Debut = COALESCE((SELECT CASE Jet_Active::date < " & Conversion.Convert.ToDateBDD(_Date_Passage.Date.ToString) & "::date "
        strSQL &= "                                          WHEN True THEN Jet_Active::date "
        strSQL &= "                                          ELSE " & Conversion.Convert.ToDateBDD(_Date_Passage.Date.ToString) & "::date "
        strSQL &= "                                      END "
        strSQL &= "                               FROM TSF_Jet WHERE TSF_Jet.Jet_Id = TSF_Quota.Jet_Id), Quota_Debut) "
        strSQL &= " WHERE Jet_Id = " & _Jet_Id
        strSQL &= "   AND Quota_Debut IS NOT NULL "
        strSQL &= "   AND Quota_Debut > COALESCE((SELECT CASE Jet_Active::date < " & Conversion.Convert.ToDateBDD(_Date_Passage.Date.ToString) & "::date "
        strSQL &= "                                          WHEN True THEN Jet_Active::date "
        strSQL &= "                                          ELSE " & Conversion.Convert.ToDateBDD(_Date_Passage.Date.ToString) & "::date "
        strSQL &= "                                      END "
        strSQL &= "                               FROM TSF_Jet WHERE TSF_Jet.Jet_Id = TSF_Quota.Jet_Id), Quota_Debut) "

        If Not _BDD.ExecuteUpdate(strSQL, False) Then
            If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Records a cafeteria passage, then one CFT_Conso row per article unit actually consumed, and
    ''' finally stores on the JournalResto row whether any processed article was a tray item. Always
    ''' uses the shared BDD with messages shown.
    ''' </summary>
    Public Shared Function SavePassage(ByVal _Jet_Id As Integer, _
                                        ByVal _Acte As Acte, _
                                        ByVal _Usage As Usage, _
                                        ByVal _Prix_Montant As Integer, _
                                        ByVal _Date_Passage As Date, _
                                        ByVal _Num_Borne As Integer, _
                                        ByVal _Compte_Id4 As Integer, _
                                        ByVal _Compte_Id7 As Integer, _
                                        ByVal _Detail As String, _
                                        ByVal _Tarif_Num_Tarif As String, _
                                        ByVal _Tarif_Lib As String, _
                                        ByVal _Journal_Anomalie As Long, _
                                        ByVal _Local As Boolean, _
                                        ByVal _NumSerie As String, _
                                        ByVal _ListeArticles As DataTable _
                                        ) As Boolean
        Dim i As Integer
        Dim strSQL As String
        Dim NbConso As Integer
        Dim Journal_Id As Integer
        ' _Acte and _Journal_Anomalie are not used. The act is always Cafeteria and the anomaly 0,
        ' and Journal_Id receives the debit line's id.
        If (SavePassage(BDD, True, _Jet_Id, Acte.Cafeteria, _Usage, _Prix_Montant, _Date_Passage, _Num_Borne, _Compte_Id4, _Compte_Id7, _Detail, _Tarif_Num_Tarif, _Tarif_Lib, 0, _Local, _NumSerie, Journal_Id)) Then

            Dim CftPlateau As Boolean = False
            ' Only rows with zero or more points are sold articles. Negative-point rows are read
            ' only as deductions for the same Article_Id.
            For Each row As DataRow In _ListeArticles.Select("Article_Nb_Points >= 0")

                Dim rowRet() As DataRow = _ListeArticles.Select("Article_Nb_Points < 0 AND Article_Id = " & row("Article_Id"))
                If rowRet.Length = 0 Then
                    NbConso = CInt(row("Nb_Article"))
                Else
                    ' Example: Nb_Article 3 with a matching negative row of 1 gives 2 consumption
                    ' rows. When the deduction reaches or exceeds the sold count, NbConso is zero
                    ' or less and the loop inserts nothing. Only the first matching negative row
                    ' is subtracted.
                    NbConso = CInt(row("Nb_Article") - rowRet(0)("Nb_Article"))
                End If

                ' Each unit is a separate row with the unit price, not one row carrying a
                ' quantity.
                For i = 1 To NbConso
                    ' Enregistrement de la consommation de l'article
                    strSQL = "INSERT INTO CFT_Conso "
                    strSQL &= "(Conso_Id, Journal_Id, Article_Id, Conso_Article, Conso_Mnt, Conso_Prix_Revient, Conso_Nb_Point, Tva_Taux) "
                    strSQL &= "VALUES ("
                    strSQL &= "NextId('CFT_Conso'), "
                    strSQL &= Journal_Id & ", "
                    strSQL &= row("Article_Id") & ", "
                    strSQL &= Conversion.Convert.ToTxtBDD(row("Article_Lib")) & ", "
                    strSQL &= Conversion.Convert.AmountToInteger(row("Prix_Montant")) & ", "
                    strSQL &= row("Article_Prix_Revient") & ", "
                    strSQL &= row("Article_Nb_Points") & ", "
                    ' A NULL VAT rate is written as the SQL keyword Null, and any other rate as
                    ' its value.
                    strSQL &= IIf(IsDBNull(row("Tva_Taux")), "Null", row("Tva_Taux"))
                    strSQL &= ")"
                    If Not BDD.ExecuteInsert(strSQL, False) Then
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                Next

                ' Once an article with Article_Plateau has been seen, the flag stays True for the
                ' rest of the loop.
                If Not CftPlateau Then CftPlateau = CBool(row("Article_Plateau"))

            Next

            ' Updates the JournalResto row created for the debit line, so the flag sits beside the
            ' terminal number.
            strSQL = " UPDATE TSC_JournalResto"
            strSQL &= " SET JournalResto_Cft_Plateau = " & CftPlateau
            strSQL &= " WHERE Journal_Id = " & Journal_Id
            If Not BDD.ExecuteUpdate(strSQL, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            ' True only when the passage, every consumption row and the flag update have all
            ' succeeded.
            Return True
        End If
        Return False
    End Function
#End Region

End Class
