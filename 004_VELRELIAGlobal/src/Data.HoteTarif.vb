' Answers questions about one hote and its tarifs. Each method builds SQL text, runs it through
' BDD.ExecuteSelect or BDD.ExecuteInsert, and reads the first table of the DataSet it gets back.
' The lookups report a failed query in a MessageBox (GetTotalAide does so only when asked) and
' then return a neutral value such as False, 0, -1 or NonSupprimable, or leave their ByRef outputs
' untouched; InsererTarif hands its errors to GererRetourErreur instead. Several checks run only
' when a module is switched on in ListAppli or ListParametre, so their results depend on which
' applications are activated. Both tarif lookups follow one rule: among the price rows, the first
' whose Prix_Borne passes IsBitTrue for the borne number supplies every output.
Imports System.Data
Imports System.Windows.Forms

Imports VELRELIA.Conversion.Convert

Partial Public Class Data

#Region "Fonctions Publiques"

#Region "Table Hote"

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' teste si un hote à des documents
    ''' </summary>
    ''' <param name="_Hote_Id">n° de l'hote</param>
    ''' <returns>True si l'hote a au moins un document</returns>
    ''' --------------------------------------------------------------------------------
    Public Shared Function HasDocument(ByVal _Hote_Id As Integer) As Boolean
        Dim _Liste As New DataSet
        Dim _Sql As String

        ' LIMIT 1 makes the database stop at the first match, because the caller only needs to
        ' know whether any document exists.
        _Sql = "SELECT Document_Id "
        _Sql &= "FROM TSF_Document "
        _Sql &= "WHERE Hote_Id = " & _Hote_Id & " "
        _Sql &= "LIMIT 1"

        If Not BDD.ExecuteSelect(_Sql, "Liste", _Liste) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            ' A query that fails has already returned False above, so a True result here always
            ' means at least one row was found.
            Return (_Liste.Tables(0).Rows.Count > 0)
        End If
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' teste si un hote a des droits resto
    ''' </summary>
    ''' <param name="_Hote_Id">n° de l'hote</param>
    ''' --------------------------------------------------------------------------------
    Public Shared Function HasHoteDroitResto(ByVal _Hote_Id As Integer) As Boolean
        Dim Liste As New DataSet
        Dim sql As String

        ' Every column is fetched, but only the row count is used, so any matching right makes the
        ' result True.
        sql = "  SELECT * "
        sql &= " FROM TSF_HoteDroitResto "
        sql &= " WHERE Hote_Id = " & _Hote_Id

        If Not BDD.ExecuteSelect(sql, "Liste", Liste) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            Return (Liste.Tables(0).Rows.Count > 0)
        End If
    End Function

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Teste la présence d'un hote sur une période du planning
    ''' </summary>
    ''' <param name="_Hote_Id">n° de l'hote</param>
    ''' <returns>True/False</returns>
    ''' --------------------------------------------------------------------------------
    Public Shared Function HotePresence(ByVal _Hote_Id As Integer, ByVal _DateDebut As Date, ByVal _DateFin As Date, ByRef _JourPresence As String) As Boolean
        ' When the planning module is disabled, every hote counts as present and _JourPresence is
        ' left exactly as the caller passed it.
        If Not CBool(ListParametre("UsePlanning").Parametre_Valeur) Then Return True

        Dim _Liste As New DataSet
        Dim _Sql As String

        ' The first count ignores the period. It only tells whether this hote has any planning
        ' rows at all.
        _Sql = "SELECT COUNT(*) AS NbPresence "
        _Sql &= "FROM TSF_PlanningPresence "
        _Sql &= "WHERE Hote_Id = " & _Hote_Id & " "

        If Not BDD.ExecuteSelect(_Sql, "Planning", _Liste) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            ' If there are some rows, presence must be proven inside the period. A hote with no
            ' planning rows at all is treated as always present.
            If _Liste.Tables("Planning").Rows(0).Item("NbPresence") > 0 Then
                _Sql = "SELECT TO_CHAR(PlanningPresence_Date, 'DD/MM/YY') AS PlanningPresence_Date "
                _Sql &= "FROM TSF_PlanningPresence "
                _Sql &= "WHERE Hote_Id = " & _Hote_Id & " "
                ' The upper bound is the day after _DateFin with a strict less-than, so rows at
                ' any time on the last day are still inside the period.
                _Sql &= "	AND PlanningPresence_Date >= " & ToDateBDD(_DateDebut.ToShortDateString) & " "
                _Sql &= "	AND PlanningPresence_Date < " & ToDateBDD(_DateFin.AddDays(1).ToShortDateString) & " "
                ' The same DataSet is reused under a second table name, "Presence", so the earlier
                ' "Planning" table stays beside it.
                If Not BDD.ExecuteSelect(_Sql, "Presence", _Liste) Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                Else
                    If _Liste.Tables("Presence").Rows.Count > 0 Then
                        Dim _Row As DataRow
                        For Each _Row In _Liste.Tables("Presence").Rows
                            ' The days are appended to whatever the caller already put in
                            ' _JourPresence, giving a comma-separated list of quoted 'DD/MM/YY'
                            ' values that can be placed directly in an SQL IN list.
                            If _JourPresence <> "" Then _JourPresence &= ","
                            _JourPresence &= "'" & _Row.Item("PlanningPresence_Date") & "'"
                        Next
                        Return True
                    Else
                        ' The hote has planning rows but none in the requested period, so it is
                        ' reported absent.
                        Return False
                    End If
                End If
            Else
                ' The list is cleared only on this branch. On the other branches it keeps its
                ' incoming value.
                _JourPresence = ""
                Return True
            End If
        End If
    End Function

    ''' <summary>
    ''' Decides how a hote may be removed. Any query failure, an active key loan, an unclosed
    ''' journal piece or a non-zero account balance gives NonSupprimable. A hote with no journal
    ''' entries gives Suppression when it has no creances and Archivage otherwise. Optional messages
    ''' explaining the reason are appended to strError, each on a new line.
    ''' </summary>
    Public Overloads Shared Function GetTypeSuppression(ByVal Hote_Id As Integer, Optional ByRef strError As String = Nothing) As TypeSuppression
        Dim _Result As New DataSet

        Dim _ResultClef As DataSet = Nothing
        Dim _Sql As String = String.Empty

        '- Verification table Journal
        _Sql = "SELECT COUNT (Journal_Id) as NbJournal "
        _Sql &= "FROM TSC_Journal "
        _Sql &= "WHERE Hote_Id = " & Hote_Id & " "
        ' The journal count is kept in _Result and checked only after the key-loan test, so active
        ' loans block removal even for a hote with no journal entries.
        If Not BDD.ExecuteSelect(_Sql, "Liste", _Result) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return TypeSuppression.NonSupprimable
        End If

        '- Verification table Clef en prêt
        If ListAppli(Appli.Gestion_Clef).IsActivate Then
            _Sql = "SELECT COUNT (Clef_Id) as NbClefEnPret "
            _Sql &= " FROM GCL_Pret "
            _Sql &= " WHERE Hote_Id = " & Hote_Id
            ' A loan is still active when it has no end date or its end date is after today. A
            ' loan ending today no longer counts.
            _Sql &= " AND (Pret_Fin IS NULL OR Pret_Fin > " & ToDateBDD(Date.Today.ToShortDateString) & ");"
            If Not BDD.ExecuteSelect(_Sql, "HoteClef", _ResultClef) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return TypeSuppression.NonSupprimable
            Else
                Dim NbClefEnPret As Integer = _ResultClef.Tables(0).Rows(0).Item(0)
                If NbClefEnPret > 0 Then
                    ' This message is appended whether or not the caller passed strError. The
                    ' messages further down are added only when strError is not Nothing.
                    strError = strError & vbCrLf & String.Format(IIf(NbClefEnPret = 1, "{0} clef est en cours de prêt", "{0} clefs sont en cours de prêt"), NbClefEnPret)
                    Return TypeSuppression.NonSupprimable
                End If
            End If
        End If

        '- Verification table Creance
        If _Result.Tables(0).Rows(0).Item("NbJournal") = 0 Then
            ' This branch is reached only when the hote has no journal entries at all.
            _Sql = "  SELECT COUNT (Creance_Id) as NbCreances "
            _Sql &= " FROM DRC_Creance "
            _Sql &= " WHERE Hote_Id = " & Hote_Id & " "
            If Not BDD.ExecuteSelect(_Sql, "ListeCreance", _Result) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return TypeSuppression.NonSupprimable
            Else
                If _Result.Tables("ListeCreance").Rows(0).Item("NbCreances") = 0 Then
                    Return TypeSuppression.Suppression
                Else
                    Return TypeSuppression.Archivage
                End If
            End If
        End If

        ' _Result is replaced with a fresh DataSet so that the "Liste" table read through
        ' Tables(0) below is the pieces query, not the earlier journal count.
        _Result = New DataSet

        _Sql = "  SELECT DISTINCT Journal_Piece, Journal_Date_Heure_Action "
        _Sql &= " FROM TSC_Journal "
        ' A piece with no Bfm_Id is the kind the message below calls "non cloturée". Any such
        ' piece blocks removal.
        _Sql &= " WHERE Journal_Piece IS NOT Null "
        _Sql &= "   AND Bfm_Id IS Null "
        _Sql &= "   AND Hote_Id = " & Hote_Id & " "
        ' Rows are sorted by date, so row 0, quoted in the message, is the oldest unclosed piece.
        _Sql &= " ORDER BY Journal_Date_Heure_Action, Journal_Piece "
        If Not BDD.ExecuteSelect(_Sql, "Liste", _Result) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return TypeSuppression.NonSupprimable
        ElseIf _Result.Tables(0).Rows.Count = 0 Then
            ' With every piece closed, each account the hote used must also balance. Each element
            ' of the list is read as a DataRow with Credit, Debit and Compte_Lib columns.
            Dim _ListCompteUsed As ArrayList = Journal.GetListCompteUsed(Hote_Id)
            If (Not _ListCompteUsed Is Nothing) Then
                For Each _ComptadeUsed As DataRow In _ListCompteUsed
                    Dim Credit As Integer = 0
                    Dim Debit As Integer = 0
                    If Not IsDBNull(_ComptadeUsed.Item("Credit")) Then Credit = _ComptadeUsed.Item("Credit")
                    If Not IsDBNull(_ComptadeUsed.Item("Debit")) Then Debit = _ComptadeUsed.Item("Debit")
                    ' A null Credit or Debit counts as 0. For example, Credit 1500 and Debit 1000
                    ' give a Solde of 500, which is formatted by AmountToDecimal in the message
                    ' and blocks removal.
                    Dim Solde As Integer = Credit - Debit
                    If Solde <> 0 Then
                        If Not strError Is Nothing Then
                            strError &= vbCrLf & "Solde du Compte '" & _ComptadeUsed.Item("Compte_Lib") & "' : " & AmountToDecimal(Solde)
                        End If

                        ' The check stops at the first account that does not balance, so at most
                        ' one balance line is added to strError.
                        Return TypeSuppression.NonSupprimable
                    End If
                Next
            End If

            ' Closed pieces and balanced accounts (or no used accounts at all) still leave a
            ' history, so the hote is archived rather than deleted.
            Return TypeSuppression.Archivage
        Else
            If (strError IsNot Nothing) Then
                Dim NbNonCloturees As Integer = _Result.Tables(0).Rows.Count
                ' The wording depends on the count: with several pieces it names the oldest one,
                ' and with a single piece it names just that one.
                strError &= vbCrLf & NbNonCloturees & " pièce" & IIf(NbNonCloturees > 1, "s non cloturées (la plus ancienne : n°", " non cloturée (n°") & _
                    _Result.Tables(0).Rows(0).Item("Journal_Piece") & " datant du " & _
                    _Result.Tables(0).Rows(0).Item("Journal_Date_Heure_Action").ToShortDateString & ")"
            End If

            Return TypeSuppression.NonSupprimable
        End If
    End Function

#End Region

#Region "Aide"

    ''' <summary>
    ''' The short overloads fill in the defaults: the current date, no refusal for an aid already
    ''' given, and error boxes shown.
    ''' </summary>
    Public Overloads Shared Function GetTotalAide(ByVal _Hote_Id As Integer, ByVal _Usage As Usage) As Integer
        Return GetTotalAide(_Hote_Id, _Usage, Date.Now, False)
    End Function

    Public Overloads Shared Function GetTotalAide(ByVal _Hote_Id As Integer, ByVal _Usage As Usage, ByVal _Jour As Date) As Integer
        Return GetTotalAide(_Hote_Id, _Usage, _Jour, False)
    End Function

    Public Overloads Shared Function GetTotalAide(ByVal _Hote_Id As Integer, ByVal _Usage As Usage, ByVal _Jour As Date, ByVal _bRefusDejaAide As Boolean) As Integer
        Return GetTotalAide(_Hote_Id, _Usage, _Jour, _bRefusDejaAide, True)
    End Function

    ''' <summary>
    ''' Adds up the aid amounts the hote can receive on _Jour for the given usage. The result is 0
    ''' when the aid module is inactive, when the query fails, or when an already-aided passage is
    ''' refused.
    ''' </summary>
    Public Overloads Shared Function GetTotalAide(ByVal _Hote_Id As Integer, ByVal _Usage As Usage, ByVal _Jour As Date, ByVal _bRefusDejaAide As Boolean, ByVal _bAfficheMessageBox As Boolean) As Integer
        '-----------------------
        ' Déclaration variables
        Dim _Result As New DataSet
        Dim _Sql As String
        Dim _Row As DataRow
        Dim _TotalAideHote As Integer
        Dim _IntNbPassages As Integer
        ' The time of day is dropped, so the date-only comparisons below treat the whole of _Jour
        ' alike.
        Dim _JourJ As New Date(_Jour.Year, _Jour.Month, _Jour.Day)
        Dim _bVerifAide As Boolean
        _bVerifAide = True

        If ListAppli(Appli.Gestion_Aide).IsActivate Then
            _Sql = "SELECT * "
            _Sql &= "FROM HoteAide "
            _Sql &= "WHERE Hote_Id = " & _Hote_Id & " "
            ' Usage.Tous adds no usage filter, so aids of every usage are included.
            If _Usage <> Usage.Tous Then _Sql &= "AND Aide_Usage = " & _Usage & " "

            If Not BDD.ExecuteSelect(_Sql, "Liste", _Result) Then
                If _bAfficheMessageBox Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return 0
            Else
                ' When asked to refuse an aid already given, any self passage between the meal's
                ' start hour on _Jour and _Jour itself cancels the whole aid for that meal.
                If _bRefusDejaAide AndAlso _Result.Tables(0).Rows.Count > 0 Then
                    _IntNbPassages = 0
                    _IntNbPassages = Resto.GetNbPassages(_Hote_Id, Acte.Self, _Usage, VELRELIA.DateHeure.DateHeure.GetDateTime(_Jour, Resto.GetHeureDebutRepas(_Usage)), _Jour, False)
                    If _IntNbPassages > 0 Then Return 0
                End If

                For Each _Row In _Result.Tables(0).Rows
                    ' The flag must be reset on each row. Otherwise a row that fails its threshold
                    ' would also block every row after it.
                    _bVerifAide = True 'Reinitialisation de la valeur
                    ' With a threshold set, the hote must already have at least that many self
                    ' passages between the aid's start and end dates (no end date means
                    ' open-ended) before the aid applies.
                    If Not IsDBNull(_Row.Item("HoteAide_Nb_Repas_Seuil")) AndAlso Resto.GetNbPassages(_Hote_Id, Acte.Self, _Usage, _Row.Item("HoteAide_Date_Debut"), IIf(IsDBNull(_Row.Item("HoteAide_Date_Fin")), Nothing, _Row.Item("HoteAide_Date_Fin")), False) < _Row.Item("HoteAide_Nb_Repas_Seuil") Then
                        _bVerifAide = False
                    End If

                    If _bVerifAide Then  'Aide Possible
                        'Calcul du montant d'aide de l'hote
                        If IsDBNull(_Row.Item("hoteaide_montant_max")) Then
                            If Not IsDBNull(_Row.Item("hoteaide_date_fin")) Then
                                If (_JourJ >= _Row.Item("hoteaide_date_debut") And _JourJ <= _Row.Item("hoteaide_date_fin")) Then
                                    _TotalAideHote += _Row.Item("Aide_Mnt_Aide")
                                End If
                            ElseIf (_JourJ >= _Row.Item("hoteaide_date_debut")) Then
                                _TotalAideHote += _Row.Item("Aide_Mnt_Aide")
                            End If
                        Else
                            ' With a maximum, only the start date is checked. The aid is added
                            ' only if the total already granted since the start, plus one more
                            ' amount, stays within the maximum. For example, 400 already granted
                            ' plus 150 gives 550, which is above a maximum of 500, so nothing is
                            ' added.
                            If (_JourJ >= _Row.Item("hoteaide_date_debut")) AndAlso ((Journal.GetTotalAide(_Row.Item("Aide_Id"), _Hote_Id, _Row.Item("hoteaide_date_debut"), Nothing, _bAfficheMessageBox) + (_Row.Item("Aide_Mnt_Aide"))) <= _Row.Item("hoteaide_montant_max")) Then
                                _TotalAideHote += _Row.Item("Aide_Mnt_Aide")
                            End If
                        End If
                    End If
                Next

                ' Amounts from all qualifying rows are summed, so several aids can add up on the
                ' same day.
                Return _TotalAideHote
            End If
        End If
        Return 0
    End Function

#End Region

#Region "Cartes Rempalcée"

    ''' <summary>
    ''' A replacement card is valid on _Jour when _Jour falls between its start and end dates, both
    ''' ends included.
    ''' </summary>
    Public Overloads Shared Function HasCarteRemplaceValide(ByVal _Hote_Id As Integer, ByVal _Jour As Date) As Boolean
        Dim _Liste As New DataSet
        Dim _Sql As String

        _Sql = "  SELECT * "
        _Sql &= " FROM TSF_CarteRemplace "
        _Sql &= " WHERE Hote_Id = " & _Hote_Id
        _Sql &= "   AND CarteRemplace_DateDebut <= " & ToDateBDD(_Jour)
        _Sql &= "   AND CarteRemplace_DateFin >= " & ToDateBDD(_Jour)

        If Not BDD.ExecuteSelect(_Sql, "Liste", _Liste) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            Return (_Liste.Tables(0).Rows.Count > 0)
        End If
    End Function

#End Region

#Region "Table Tarif"

    ''' <summary>
    ''' Fills the tarif outputs for a hote, an application and a borne. When the query fails or no
    ''' row matches, the ByRef arguments keep the values the caller gave them, so the caller should
    ''' preset them.
    ''' </summary>
    Public Shared Sub GetTarif(ByVal _Hote_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByRef _Tarif_Num_Tarif As Integer, ByRef _Tarif_Lib As String, ByRef _Prix_Montant As Integer, ByRef _Tarif_Id As Integer)
        Dim _Result As DataSet
        Dim _Sql As String
        Dim _Row As DataRow
        Dim _Prix_Borne As Integer

        _Sql = "SELECT * "
        _Sql &= "FROM HoteTarifPrix "
        _Sql &= "WHERE Hote_Id = " & _Hote_Id & " "
        _Sql &= "AND Appli_Id = " & _Appli_Id & " "
        ' With Usage.Tous, prices of every usage are candidates.
        If _Usage <> Usage.Tous Then _Sql &= "AND Prix_Usage = " & _Usage & " "

        _Result = New DataSet
        If Not BDD.ExecuteSelect(_Sql, "Liste", _Result) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Else
            If _Result.Tables(0).Rows.Count > 0 Then
                ' The query has no ORDER BY, so when several rows match the borne, the row chosen
                ' is whichever one the database returns first.
                For Each _Row In _Result.Tables(0).Rows
                    _Prix_Borne = SiDbNull(_Row.Item("Prix_Borne"), 3)
                    If IsBitTrue(_Prix_Borne, _Num_Borne) Then
                        _Tarif_Id = SiDbNull(_Row.Item("Tarif_Id"), 3)
                        _Tarif_Num_Tarif = SiDbNull(_Row.Item("Tarif_Num_Tarif"), 3)
                        _Tarif_Lib = SiDbNull(_Row.Item("Tarif_Lib"), 1)
                        _Prix_Montant = SiDbNull(_Row.Item("Prix_Montant"), 3)
                        Exit Sub
                    End If
                Next
            End If
        End If

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Permet de récupérer le numero de la tarif apartir du libellé
    ''' </summary>
    ''' <param name="Tarif_Lib">Libellé de la Tarif</param>
    ''' <returns>Numero du tarification</returns>
    ''' --------------------------------------------------------------------------------
    Public Overloads Shared Function GetTarifId(ByVal Tarif_Lib As String, Optional ByVal Connect As Boolean = False) As Integer
        ' Déclaration des variables Système
        Dim _Result As DataSet = Nothing
        Dim _Sql As String = String.Empty

        ' Ecriture de la requete
        _Sql = " SELECT Tarif_Id, Tarif_Lib "
        _Sql &= " FROM TSC_Tarif "
        _Sql &= " WHERE Tarif_Lib = " & ToTxtBDD(Tarif_Lib)

        ' Exécution de la requete
        If Not BDD.ExecuteSelect(_Sql, "Tarif", _Result, Connect) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Variables.Trace.AddToLogFile("GetTarifId - " & _Sql)
        Else
            If _Result.Tables(0).Rows.Count > 0 Then
                Return CInt(_Result.Tables(0).Rows(0).Item("Tarif_Id"))
            End If
        End If
        Return -1
    End Function

    ''' <summary>
    ''' Convenience overload for callers that need only the price. The number and label are read
    ''' into locals and then discarded.
    ''' </summary>
    Public Overloads Shared Sub GetTarifInfos(ByVal _Tarif_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByRef _Prix_Montant As Integer)
        Dim _Tarif_Num_Tarif As Integer = -1
        Dim _Tarif_Lib As String = ""
        GetTarifInfos(_Tarif_Id, _Appli_Id, _Usage, _Num_Borne, _Tarif_Num_Tarif, _Tarif_Lib, _Prix_Montant)
    End Sub

    ''' <summary>
    ''' Works like GetTarif, but starts from a known Tarif_Id and joins its price rows instead of
    ''' going through a hote. The outputs are left unchanged when nothing matches the borne.
    ''' </summary>
    Public Overloads Shared Sub GetTarifInfos(ByVal _Tarif_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByRef _Tarif_Num_Tarif As Integer, ByRef _Tarif_Lib As String, ByRef _Prix_Montant As Integer)
        Dim _Result As New DataSet
        Dim _Sql As String
        Dim _Row As DataRow
        Dim _Prix_Borne As Integer

        _Sql = "  SELECT * "
        _Sql &= " FROM TSC_Tarif "
        ' USING (Tarif_Id) merges the two key columns into one, so the filter below on Tarif_Id is
        ' not ambiguous.
        _Sql &= "   INNER JOIN TSC_Prix USING (Tarif_Id) "
        _Sql &= " WHERE Tarif_Id = " & _Tarif_Id & " "
        _Sql &= "   AND Appli_Id = " & _Appli_Id & " "
        If _Usage <> Usage.Tous Then _Sql &= "AND Prix_Usage = " & _Usage & " "

        If Not BDD.ExecuteSelect(_Sql, "ListeTarif", _Result) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        Else
            If _Result.Tables(0).Rows.Count > 0 Then
                For Each _Row In _Result.Tables(0).Rows
                    _Prix_Borne = SiDbNull(_Row.Item("Prix_Borne"), 3)
                    If IsBitTrue(_Prix_Borne, _Num_Borne) Then
                        _Tarif_Num_Tarif = SiDbNull(_Row.Item("Tarif_Num_Tarif"), 3)
                        _Tarif_Lib = SiDbNull(_Row.Item("Tarif_Lib"), 1)
                        _Prix_Montant = SiDbNull(_Row.Item("Prix_Montant"), 3)
                        Exit Sub
                    End If
                Next
            End If
        End If

    End Sub

    ''' --------------------------------------------------------------------------------
    ''' <summary>
    ''' Permet d'inserer un nouveau tarif dans la table TSC_Tarif en fonction du paramètre passée
    ''' </summary>
    ''' <param name="Tarif_Lib">Libellé de la Tarif</param>
    ''' <param name="Tarif_Mnt">Montant de la Tarif</param>
    ''' <param name="Tarif_Id">Id du nouveau tarif</param>
    ''' <returns>Si oui ou non l'insert c'est bien effectué et l'id dans lequel il a été ajouté</returns>
    ''' --------------------------------------------------------------------------------
    Public Overloads Shared Function InsererTarif(ByVal Tarif_Lib As String, ByVal Tarif_Mnt As Integer, Optional ByVal Tarif_Id As Integer = -1, Optional ByVal Tva_Id As Integer = -1, Optional ByVal Tarif_Num_Tarif As Integer = -1, Optional ByVal Tarif_Couleur_Edit As Integer = -1, Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Integer
        Dim _Sql As String

        ' A caller-supplied id is used as given. Only -1 asks GetNextIdTable for a new one, and -1
        ' coming back from that call means the id could not be obtained.
        If Tarif_Id = -1 Then Tarif_Id = GetNextIdTable("TSC_Tarif", bThrowExceptionAuLieuDeMessageBox)
        If Tarif_Id = -1 Then
            Return GererRetourErreur(BDD.ErrorMessage, -1, bThrowExceptionAuLieuDeMessageBox)
        End If

        _Sql = "INSERT INTO TSC_Tarif "
        _Sql &= "(Tarif_Id, Tva_Id, Appli_Id, Tarif_Num_Tarif, Tarif_Lib, Tarif_Couleur) "
        _Sql &= "VALUES ("
        _Sql &= Tarif_Id & ", "
        ' Left at -1, the VAT defaults to the lowest existing Tva_Id.
        _Sql &= IIf(Tva_Id = -1, "(SELECT MIN(Tva_Id) FROM TSC_Tva)", Tva_Id) & ", "
        ' The application is always Gestion_Couchage, whatever the caller does.
        _Sql &= Appli.Gestion_Couchage & ", "
        ' Left at -1, the number becomes the current maximum plus one across the whole table,
        ' which is 1 when the table is empty thanks to COALESCE.
        _Sql &= IIf(Tarif_Num_Tarif = -1, "(SELECT COALESCE(MAX(Tarif_Num_Tarif),0)+1 FROM TSC_Tarif)", Tarif_Num_Tarif) & ", "
        _Sql &= ToTxtBDD(Tarif_Lib) & ", "
        ' The colour value is written as given, including -1 when it is left at its default.
        _Sql &= Tarif_Couleur_Edit & ")"
        If Not BDD.ExecuteInsert(_Sql, False) Then
            Return GererRetourErreur(BDD.ErrorMessage, -1, bThrowExceptionAuLieuDeMessageBox)
        Else
            Dim _NbBornesActives As Integer = ListAppli(Appli.Gestion_Couchage).Appli_Nb_Bornes_Used
            ' 2^n - 1 sets the lowest n bits, so the price applies to every used borne. For
            ' example, 3 bornes give 7 (binary 111), which matches borne tests in GetTarif and
            ' GetTarifInfos for all three bornes.
            Dim _PrixBorne As Integer = CInt(2 ^ _NbBornesActives - 1)

            _Sql = "INSERT INTO TSC_Prix "
            _Sql &= "(Prix_Id, Tarif_Id, Prix_Usage, Prix_Montant, Prix_Borne) "
            _Sql &= "VALUES ("
            ' The price id is produced inside the SQL by NextId, not fetched beforehand like
            ' Tarif_Id.
            _Sql &= "NextId('TSC_Prix'), "
            _Sql &= Tarif_Id & ", "
            ' The single price row carries Usage.Tous, so lookups that filter on a specific usage
            ' will not find it.
            _Sql &= Usage.Tous & ", "
            _Sql &= Tarif_Mnt & ", "
            _Sql &= _PrixBorne & ")"
            If Not BDD.ExecuteInsert(_Sql, False) Then
                Return GererRetourErreur(BDD.ErrorMessage, -1, bThrowExceptionAuLieuDeMessageBox)
            Else
                Return Tarif_Id
            End If
        End If
    End Function


#End Region

#End Region

End Class
