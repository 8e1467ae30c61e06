' Records a restaurant self-service passage as accounting rows in TSC_Journal and one detail row
' in TSC_JournalResto, using SQL text built by concatenation and run through a BddNpgsql
' connection. A paid passage (money mode, a forfait-module day whose bit is set, or a priced
' cafeteria item) draws one piece number that is shared by three kinds of row: one row per granted
' aid, a class 7 credit row for the full price and a class 4 debit row for the part not covered by
' aid. Any other passage gets a single journal row with no piece, amounts or account. The id of
' the class 4 row or of that single row is returned through Journal_Id and links the
' TSC_JournalResto row, and an optional surcharge is then recorded through SaveMajoration.
' SavePassageCafet only forwards to a longer overload.
Imports VELRELIA.Conversion.Convert
Imports VELRELIA.Ressources.clsRes
Imports VELRELIA.Database
Imports VELRELIA.Message.clsMessage
Imports System.Drawing
Imports VELRELIA.[Global].Variables
Imports VELRELIA.DateTime
Imports System.Data.SqlClient
Imports VELRELIA.Graphisme.Couleurs
Imports VELRELIA.Environnement.PostesClients
Partial Public Class Resto

    ' Valeur texte mise en forme pour une requête (Null conservé)
    Private Shared Function ToValeurBDD(ByVal _Valeur As String) As String
        ' Nothing and any casing of "Null", even with surrounding spaces, become the bare SQL
        ' keyword Null rather than a quoted string, so that optional text columns stay NULL in the
        ' database.
        If _Valeur Is Nothing OrElse String.Equals(_Valeur.Trim, "Null", StringComparison.OrdinalIgnoreCase) Then Return "Null"
        ' Any other value is formatted by ToTxtBDD, the same helper that formats the label columns
        ' in the inserts below.
        Return ToTxtBDD(_Valeur)
    End Function
    
#Region "SavePassageSelf"
    ' Enregistrement d'un passage restaurant en mode self
    Public Shared Function SavePassageSelf(ByVal _BDD As BddNpgsql, _
                                        ByVal _MessageErreur As Boolean, _
                                        ByVal _Hote_Id As Integer, _
                                        ByVal _Acte As Acte, _
                                        ByVal _Usage As Usage, _
                                        ByVal _Prix_Montant As Integer, _
                                        ByVal _Date_Passage As Date, _
                                        ByVal _Hote_Mode As Mode, _
                                        ByVal _Regime_Id As Integer, _
                                        ByVal _Num_Borne As Integer, _
                                        ByVal _Compte_Id4 As Integer, _
                                        ByVal _Compte_Id7 As Integer, _
                                        ByVal _Solde As Integer, _
                                        ByVal _Tarif_Num_Tarif As String, _
                                        ByVal _Tarif_Lib As String, _
                                        ByVal _Anomalie As Long, _
                                        ByVal _Detail As String, _
                                        ByVal _Local As Boolean, _
                                        ByVal _NumSerie As String, _
                                        ByVal _Aide As Boolean, _
                                        ByVal _Forfait_Module As Integer, _
                                        ByVal _DebitMajoration As Boolean, _
                                        Optional ByRef Journal_Id As Integer = 0, _
                                        Optional ByVal _Num_Ticket As Integer = -1, _
                                        Optional ByVal _Num_Service As Integer = -1, _
                                        Optional ByVal _PltStd As Boolean = False, _
                                        Optional ByVal _Rapport As clsRapport = Nothing) As Boolean

        ' The amounts here, such as _Prix_Montant, _Solde, MontantAide and the aid amounts, are
        ' Integers, and AmountToDecimal formats them for the report. MontantAide accumulates the
        ' aid amounts actually written for this passage.
        Dim iEtabAideId As Integer
        ' The three DataSets receive the aid rows, the next piece number and the next journal id.
        ' _DSJournal is reused for each NextId call and is read only through Tables(0).Rows(0).
        Dim _DSHoteAide, _DSPiece, _DSJournal As New DataSet
        Dim ReqSql As String
        Dim MontantAide As Integer = 0
        Dim NumPiece As Integer
        Dim Message As String

        ' Falls back to the global report when the caller passes none. The If that follows selects
        ' the accounted path when the mode is Argent, when the mode is ForfaitModule and the bit
        ' for the passage weekday (DayOfWeek + 1, so Sunday gives 1) is set in _Forfait_Module, or
        ' when the act is a cafeteria item priced above zero. Every other passage takes the Else
        ' branch near the end.
        If _Rapport Is Nothing Then _Rapport = Variables.Rapport

        ' Si la prestation est soit argent soit au forfait et utilisée aprés le solde des jours de forfaits
        If _Hote_Mode = Mode.Argent OrElse (_Hote_Mode = Mode.ForfaitModule AndAlso Conversion.Convert.IsBitTrue(_Forfait_Module, _Date_Passage.DayOfWeek + 1)) _
            OrElse (_Acte = Acte.Cafeteria AndAlso _Prix_Montant > 0) Then

            ' Si les comptes des classes 4 et 7 sont identiques
            If _Compte_Id4 = _Compte_Id7 Then
                ' Affichage d'un message d'erreur en log et eventuellement à l'écran
                Message = "Impossible d'enregistrer le passage." & vbCrLf
                ' The credit goes to account 7 and the debit to account 4, so equal ids would put
                ' both sides on one account. The passage is refused before any row is written.
                Message &= "Les comptes de classe 4 et 7 sont identiques (=" & _Compte_Id4 & ")"
                If _MessageErreur Then MessageBox.Show(Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                _Rapport.Add(Message, Color.Red)
                Return False
            End If

            ' Recherche du prochain n° de pièce
            If Not _BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", _DSPiece, False) Then
                If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            ' One piece number, taken from the Journal_Piece sequence, is written on every aid
            ' row, on the class 7 row and on the class 4 row, which groups them as one accounting
            ' entry.
            NumPiece = _DSPiece.Tables(0).Rows(0).Item(0)

            ' SI LA GESTION DES AIDES EST PARAMETREE
            If ListAppli(Appli.Restauration).IsActivate And _Aide Then

                ' Aid is considered only when the Restauration application is active, the caller
                ' asked for aid and the total returned by Data.GetTotalAide does not exceed the
                ' price. For example, a total of 500 against a price of 450 skips aid entirely and
                ' leaves MontantAide at 0.
                If Data.GetTotalAide(_Hote_Id, _Usage, _Date_Passage) <= _Prix_Montant Then

                    ' Selects the host's aids for this usage whose period covers the passage day:
                    ' the start is on or before that day, and the end is either null (open) or on
                    ' or after it. ToShortDateString drops the time, so only the day is compared.
                    ReqSql = "SELECT * "
                    ReqSql &= "FROM HoteAide "
                    ReqSql &= "WHERE Hote_Id = " & _Hote_Id & " "
                    ReqSql &= "AND Aide_Usage = " & _Usage & " "
                    ReqSql &= "AND HoteAide_Date_Debut <= " & ToDateBDD(_Date_Passage.ToShortDateString) & " "
                    ReqSql &= "AND (HoteAide_Date_Fin IS Null "
                    ReqSql &= "OR HoteAide_Date_Fin >= " & ToDateBDD(_Date_Passage.ToShortDateString) & ") "

                    If Not _BDD.ExecuteSelect(ReqSql, "Liste", _DSHoteAide) Then
                        If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If

                    Dim _RowAide As DataRow = Nothing           ' Info pour 1 aide sur un creneau donné
                    Dim Nb_Repas_Total As Integer = 0           ' Nombre de repas déjà utilisés par l'hôte sur une période donnée

                    ' On vérifie que l'hôte a du nombre de passage pour du tarif preferentiel seul
                    If _DSHoteAide.Tables(0).Rows.Count > 0 Then

                        iEtabAideId = _DSHoteAide.Tables(0).Rows(0).Item("Etab_Id")
                        ' Counts the host's passages for this act and usage from the start hour of
                        ' the meal, taken from GetHeureDebutRepas and set on the passage date, up
                        ' to the passage date itself. When no aid row exists this count is skipped
                        ' and stays 0.
                        Nb_Repas_Total = GetNbPassages(_Hote_Id, _Acte, _Usage, DateHeure.DateHeure.GetDateTime(_Date_Passage, GetHeureDebutRepas(_Usage)), _Date_Passage)

                    End If

                    ' Aid is granted only on the first passage within the current meal window. A
                    ' host who passed earlier in the same meal receives no aid. With no aid rows
                    ' the loop below simply runs zero times.
                    If Nb_Repas_Total = 0 Then

                        ' Each active aid is judged on its own, so several aids can stack on one
                        ' passage. An aid is skipped when a meal threshold is set and the host's
                        ' passages over the aid period are below it, for example 7 passages
                        ' against a threshold of 10. It is also skipped when a maximum is set and
                        ' the aid amount already booked plus this aid would exceed it, for example
                        ' 4800 + 300 = 5100 > 5000. For the threshold count an open end becomes
                        ' the default Date produced by CDate(Nothing), and for the maximum it
                        ' becomes SysMaxDate.
                        For Each _RowAide In _DSHoteAide.Tables(0).Rows

                            ' -------------------------------------- GESTION DES SEUILS DES AIDES ------------------------------------------------------------------------------

                            ' Vérifie la gestion des seuils si le champ nb de passage est rempli
                            If Not IsDBNull(_RowAide.Item("HoteAide_Nb_Repas_Seuil")) _
                                AndAlso GetNbPassages(_Hote_Id, _Acte, _Usage, _RowAide.Item("HoteAide_Date_Debut"), CDate(IIf(IsDBNull(_RowAide.Item("HoteAide_Date_Fin")), Nothing, _RowAide.Item("HoteAide_Date_Fin")))) < _RowAide.Item("HoteAide_Nb_Repas_Seuil") Then

                                ' ------------------------ ON NE DOIT RIEN FAIRE (SEUIL NON ATTEINT) ----------------------------

                            Else
                                ' Vérifie la gestion des seuils si le champ montant max est rempli
                                If Not IsDBNull(_RowAide.Item("HoteAide_Montant_Max")) _
                                    AndAlso Journal.GetTotalAide(_RowAide.Item("Aide_Id"), _RowAide.Item("Hote_Id"), _RowAide.Item("HoteAide_Date_Debut"), SiDbNull(_RowAide.Item("HoteAide_Date_Fin"), RetourDbNull.SysMaxDate)) + _RowAide.Item("Aide_Mnt_Aide") > _RowAide.Item("HoteAide_Montant_Max") Then

                                    ' ------------------------ ON NE DOIT RIEN FAIRE (MONTANT MAX ATTEINT) ----------------------------

                                Else

                                    ' --- Sauvegarde du passage hote dans la table TSC_Journal
                                    If Not _BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", _DSJournal, False) Then
                                        ' Each granted aid gets its own journal id, read back
                                        ' before the insert because the value is written
                                        ' explicitly.
                                        If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        Return False
                                    End If

                                    ' Journal_Id briefly holds this aid row's id, and the class 4
                                    ' insert below overwrites it, so the caller never receives an
                                    ' aid row id.
                                    Journal_Id = _DSJournal.Tables(0).Rows(0).Item(0)

                                    ' The aid row records only a debit, equal to the aid amount,
                                    ' on the aid's own account and carries the Aide_Id. The
                                    ' credit, VAT and balance-before columns stay null.
                                    ReqSql = "INSERT INTO TSC_Journal "
                                    ReqSql &= "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Aide_Id, Regime_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
                                    ReqSql &= "VALUES ("
                                    ReqSql &= Journal_Id & ", "
                                    ReqSql &= _Hote_Id & ", "
                                    ReqSql &= ToTxtBDD(User_Nom) & ", "
                                    ReqSql &= NumPiece & ", "
                                    ' An empty or "Null" tariff number stays NULL through
                                    ' ToValeurBDD, while the tariff label is always quoted.
                                    ReqSql &= ToValeurBDD(_Tarif_Num_Tarif) & ", "
                                    ReqSql &= ToTxtBDD(_Tarif_Lib) & ", "
                                    ReqSql &= _Usage & ", "
                                    ReqSql &= "Null, " 'Journal_Mnt_Credit
                                    ReqSql &= "Null, " 'Journal_Taux_Tva
                                    ReqSql &= "Null, " 'Journal_Solde_Avant
                                    ReqSql &= _Hote_Mode & ", "

                                    ' An anomaly code of 0 means none and is stored as NULL. The
                                    ' same rule is repeated in every insert below.
                                    If _Anomalie = 0 Then
                                        ReqSql &= "Null, "
                                    Else
                                        ReqSql &= _Anomalie & ", "
                                    End If

                                    ReqSql &= _Acte & ", "
                                    ReqSql &= ToTxtBDD(_Detail) & ", "
                                    ReqSql &= _RowAide.Item("Aide_Mnt_Aide") & ", " 'Journal_Mnt_Debit
                                    ' Journal_Date_Heure receives the moment of recording, and
                                    ' Journal_Date_Heure_Action receives the passage date. Both go
                                    ' through ToDateBDD from their default string form.
                                    ReqSql &= ToDateBDD(Now.ToString) & ", "
                                    ReqSql &= ToDateBDD(_Date_Passage.ToString) & ", "
                                    ReqSql &= _RowAide.Item("Compte_Id") & ", "
                                    ReqSql &= _RowAide.Item("Aide_Id") & ", "

                                    ' A regime id of 0 is stored as NULL, and the same applies in
                                    ' all four journal inserts.
                                    If _Regime_Id = 0 Then
                                        ReqSql &= "Null, "
                                    Else
                                        ReqSql &= _Regime_Id & ", "
                                    End If

                                    ' Concatenating a Boolean gives the text True or False, which
                                    ' the SQL receives as a boolean literal. Journal_Passage_Ok is
                                    ' always written as True.
                                    ReqSql &= _Local & ", "
                                    ReqSql &= ToValeurBDD(_NumSerie) & ", "
                                    ReqSql &= "True "
                                    ReqSql &= ")"

                                    If Not _BDD.ExecuteInsert(ReqSql, False) Then
                                        If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                        ' A failed aid insert stops the whole passage. Aid rows
                                        ' inserted earlier in the loop are already written at that
                                        ' point.
                                        _Rapport.Add(rmErreur.GetString("InsertAideJournalKo") & " (" & AmountToDecimal(_RowAide.Item("Aide_Mnt_Aide")) & ")", Color.Red)
                                        Return False
                                    Else
                                        _Rapport.Add(rmErreur.GetString("InsertAideJournalOk") & " (" & AmountToDecimal(_RowAide.Item("Aide_Mnt_Aide")) & ")")
                                        ' Only aid that was actually inserted counts toward
                                        ' MontantAide, which later reduces the class 4 debit.
                                        MontantAide += _RowAide.Item("Aide_Mnt_Aide")

                                    End If
                                    ' Passage enregistré dans le journal

                                End If

                            End If

                        Next

                    Else
                        ' On attribue PAS d'aide
                        MontantAide = 0

                    End If

                Else
                    ' The aid total already exceeds the price, so no aid is applied.
                    MontantAide = 0

                End If

            Else
                ' Aid management is off or was not requested, so the class 4 debit will equal the
                ' full price.
                MontantAide = 0

            End If

            ' Si une aide a été attribuée hors cafeteria
            If MontantAide <> 0 AndAlso _Acte <> Acte.Cafeteria Then

                ' On recalcule le montant du tarif
                Data.GetTarif(_Hote_Id, Data.GetAppli(_Acte), _Usage, _Num_Borne, 0, "", _Prix_Montant)

            End If

            ' ------------------------- Passage enregistré dans le journal compte 7 ------------------------

            ReqSql = "INSERT INTO TSC_Journal "
            ' Before this insert, if aid was granted and the act is not cafeteria, Data.GetTarif
            ' is called again with _Prix_Montant among its arguments. The amount that variable
            ' then holds is the one used for the credit, the debit and the TSC_JournalResto row.
            ReqSql &= "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Aide_Id, Regime_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
            ReqSql &= "VALUES ("
            ' The id comes from NextId inside the statement itself and is never read back, so
            ' Journal_Id does not point to this class 7 row.
            ReqSql &= "NextId('TSC_Journal'), "
            ReqSql &= _Hote_Id & ", "
            ReqSql &= ToTxtBDD(User_Nom) & ", "
            ReqSql &= NumPiece & ", "
            ReqSql &= ToValeurBDD(_Tarif_Num_Tarif) & ", "
            ReqSql &= ToTxtBDD(_Tarif_Lib) & ", "
            ReqSql &= _Usage & ", "
            ' The class 7 row credits the full price, before aid, to _Compte_Id7. It has no debit
            ' and no aid.
            ReqSql &= "" & _Prix_Montant & ", " 'Journal_Mnt_Credit
            ReqSql &= "Null, " 'Journal_Taux_Tva
            ReqSql &= "Null, " 'Journal_Solde_Avant
            ReqSql &= _Hote_Mode & ", "

            If _Anomalie = 0 Then
                ReqSql &= "Null, "
            Else
                ReqSql &= _Anomalie & ", "
            End If

            ReqSql &= _Acte & ", "
            ReqSql &= ToTxtBDD(_Detail) & ", "
            ReqSql &= "Null, " 'Journal_Mnt_Debit
            ReqSql &= ToDateBDD(Now.ToString) & ", "
            ReqSql &= ToDateBDD(_Date_Passage.ToString) & ", "
            ReqSql &= _Compte_Id7 & ", "
            ReqSql &= "Null, " 'Aide_Id
            
            If _Regime_Id = 0 Then
                ReqSql &= "Null, "
            Else
                ReqSql &= _Regime_Id & ", "
            End If

            ReqSql &= _Local & ", "
            ReqSql &= ToValeurBDD(_NumSerie) & ", "
            ReqSql &= "True "
            ReqSql &= ")"

            If Not _BDD.ExecuteInsert(ReqSql, False) Then
                If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' If this insert fails, the aid rows already inserted remain, and the method stops
                ' before the class 4 row is written.
                _Rapport.Add(rmErreur.GetString("InsertPassageJournalCpt7Ko") & " (" & AmountToDecimal(_Prix_Montant) & ")", Color.Red)
                Return False
            End If

            ' Passage enregistré TSC_Journal compte 7

            '  Sauvegarde du passage hote dans la table TSC_Journal
            If Not _BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", _DSJournal, False) Then
                If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            ' From here on, Journal_Id holds the class 4 row id. This is the value the caller
            ' receives and the one the TSC_JournalResto row links to.
            Journal_Id = _DSJournal.Tables(0).Rows(0).Item(0)

            ReqSql = "INSERT INTO TSC_Journal "
            ReqSql &= "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Aide_Id, Regime_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
            ReqSql &= "VALUES ("
            ReqSql &= Journal_Id & ", "
            ReqSql &= _Hote_Id & ", "
            ReqSql &= ToTxtBDD(User_Nom) & ", "
            ReqSql &= NumPiece & ", "
            ReqSql &= ToValeurBDD(_Tarif_Num_Tarif) & ", "
            ReqSql &= ToTxtBDD(_Tarif_Lib) & ", "
            ReqSql &= _Usage & ", "
            ReqSql &= "Null, " 'Journal_Mnt_Credit
            ReqSql &= "Null, " 'Journal_Taux_Tva
            ' Only the class 4 row stores the balance before the passage, exactly as the caller
            ' passed it in _Solde.
            ReqSql &= _Solde & ", " 'Journal_Solde_Avant
            ReqSql &= _Hote_Mode & ", "

            If _Anomalie = 0 Then
                ReqSql &= "Null, "
            Else
                ReqSql &= _Anomalie & ", "
            End If

            ReqSql &= _Acte & ", "
            ReqSql &= ToTxtBDD(_Detail) & ", "
            ' Debits the part not covered by aid. With a price of 450 and 150 of aid, the class 7
            ' credit is 450, the aid row debits 150 and this row debits 300, so the debits of the
            ' piece add up to its credit.
            ReqSql &= _Prix_Montant - MontantAide & ", " 'Journal_Mnt_Debit
            ReqSql &= ToDateBDD(Now.ToString) & ", "
            ReqSql &= ToDateBDD(_Date_Passage.ToString) & ", "
            ' The remainder is charged to the host's class 4 account. The class 7 and aid rows use
            ' other accounts.
            ReqSql &= _Compte_Id4 & ", "
            ReqSql &= "Null, " 'Aide_Id

            If _Regime_Id = 0 Then
                ReqSql &= "Null, "
            Else
                ReqSql &= _Regime_Id & ", "
            End If

            ReqSql &= _Local & ", "
            ReqSql &= ToValeurBDD(_NumSerie) & ", "
            ReqSql &= "True "
            ReqSql &= ")"

            If Not _BDD.ExecuteInsert(ReqSql, False) Then
                If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' The failure report shows the amount this row would have debited, which is the
                ' price minus aid.
                _Rapport.Add(rmErreur.GetString("InsertPassageJournalCpt4Ko") & " (" & AmountToDecimal(_Prix_Montant - MontantAide) & ")", Color.Red)
                Return False
            End If

            ' Passage enregistré dans le journal

        Else

            ' A passage outside the paid cases, such as a forfait day whose bit is not set, still
            ' gets one journal row, so the TSC_JournalResto insert below always has a Journal_Id
            ' to link to.
            If Not _BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", _DSJournal, False) Then
                If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Journal_Id = _DSJournal.Tables(0).Rows(0).Item(0)

            ReqSql = "INSERT INTO TSC_Journal "
            ReqSql &= "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Aide_Id, Regime_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
            ReqSql &= "VALUES ("
            ReqSql &= Journal_Id & ", "
            ReqSql &= _Hote_Id & ", "
            ReqSql &= ToTxtBDD(User_Nom) & ", "
            ' This row has no piece number, tariff number, amount or account. The tariff label is
            ' written as an empty literal rather than NULL.
            ReqSql &= "Null, " 'Journal_piece
            ReqSql &= "Null, " 'Journal_Num_Tarif
            ReqSql &= "'', " 'Journal_Lib_Tarif
            ReqSql &= _Usage & ", "
            ReqSql &= "Null, " 'Journal_Mnt_Credit
            ReqSql &= "Null, " 'Journal_Taux_Tva
            ReqSql &= "Null, " 'Journal_Solde_Avant
            ReqSql &= _Hote_Mode & ", "

            If _Anomalie = 0 Then
                ReqSql &= "Null, " 'Journal_Anomalie
            Else
                ReqSql &= _Anomalie & ", "
            End If

            ReqSql &= _Acte & ", "
            ReqSql &= ToTxtBDD(_Detail) & ", "
            ' Journal_Mnt_Debit is NULL, since nothing is charged on this path.
            ReqSql &= "Null, "
            ReqSql &= ToDateBDD(Now.ToString) & ", "
            ReqSql &= ToDateBDD(_Date_Passage.ToString) & ", "
            ReqSql &= "Null, " 'Compte_Id
            ReqSql &= "Null, " 'Aide
            If _Regime_Id = 0 Then
                ReqSql &= "Null, "
            Else
                ReqSql &= _Regime_Id & ", "
            End If

            ReqSql &= _Local & ", "
            ReqSql &= ToValeurBDD(_NumSerie) & ", "
            ReqSql &= "True "
            ReqSql &= ")"

            If Not _BDD.ExecuteInsert(ReqSql, False) Then
                If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' Unlike the paid path, the failure report here carries no amount.
                _Rapport.Add(rmErreur.GetString("InsertPassageJournalForfaitKo"), Color.Red)
                Return False
            End If
            ' Passage enregistré dans le journal

        End If
        ' Sauvegarde TSC_JournalResto pour les restaurants

        ReqSql = "INSERT INTO TSC_JournalResto "
        ' The restaurant detail row is written on every path. It gets its id from NextId inside
        ' the statement and is tied to the journal through Journal_Id.
        ReqSql &= "(JournalResto_Id, Journal_Id, JournalResto_Borne, JournalResto_Tag, JournalResto_Cft_Service, JournalResto_Cft_Ticket, JournalResto_Cft_Plateau, JournalResto_Lib_Tarif, JournalResto_Mnt_Tarif) "
        ReqSql &= "VALUES ("
        ReqSql &= "NextId('TSC_JournalResto'), "
        ReqSql &= Journal_Id & ", "
        ReqSql &= _Num_Borne & ", "
        ' The tag column is written as an empty literal. Service, ticket and tray are filled only
        ' for cafeteria acts. The service column is NULL on both paths, and the ticket is
        ' _Num_Ticket as given, which is -1 when the caller omits it.
        ReqSql &= "'', "
        ' Service/Ticket/Plateau
        If _Acte = Acte.Cafeteria Then
            ReqSql &= "Null, " 'JournalResto_Cft_Service
            ReqSql &= _Num_Ticket & ", " 'JournalResto_Cft_Ticket
            If _PltStd Then
                ' A standard tray is stored as True, otherwise as NULL, never as False.
                ReqSql &= "True, " 'JournalResto_Cft_Plateau
            Else
                ReqSql &= "Null, " 'JournalResto_Cft_Plateau
            End If
        Else
            ReqSql &= "Null, " 'JournalResto_Cft_Service
            ReqSql &= "Null, " 'JournalResto_Cft_Ticket
            ReqSql &= "Null, " 'JournalResto_Cft_Plateau
        End If
        ReqSql &= ToTxtBDD(_Tarif_Lib) & ", "
        ' Stores the full price as it stands after any recalculation, not the price minus aid.
        ReqSql &= _Prix_Montant & " "
        ReqSql &= ")"

        If Not _BDD.ExecuteInsert(ReqSql, False) Then
            If _MessageErreur Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            _Rapport.Add(rmErreur.GetString("InsertPassageRestoKo"), Color.Red)
            Return False
        End If


        ' The surcharge is recorded only after the passage itself has been saved.
        If _DebitMajoration Then

            ' A failed surcharge is only reported. The method still goes on and returns True.
            If Not SaveMajoration(_Hote_Id, _Prix_Montant, _Usage, _Date_Passage, _Compte_Id4, _Compte_Id7, _Anomalie, _Detail, _Local, _NumSerie, _Rapport) Then
                _Rapport.Add(rmErreur.GetString("InsertMajorationKo"), Color.Red)
            End If

        End If

        ' Passage enregistré dans TSC_JournalResto

        _Rapport.Add(rmErreur.GetString("InsertPassageRestoOk") & " (" & IIf(MontantAide = 0, AmountToDecimal(_Prix_Montant), AmountToDecimal(_Prix_Montant - MontantAide)) & ")")
        ' The success line added to the report just above shows the price minus aid. When
        ' MontantAide is 0, both IIf branches give the same amount.
        Return True

    End Function
#End Region

#Region "SavePassageCafet"
    ' Enregistrement d'un passage restaurant en mode cafeteria
    Public Shared Function SavePassageCafet(ByVal _Hote_Id As Integer, _
                                            ByVal _ListeArticles As DataTable, _
                                            ByVal _Usage As Usage, _
                                            ByVal _Prix_Montant As Integer, _
                                            ByVal _Date_Passage As Date, _
                                            ByVal _Hote_Mode As Mode, _
                                            ByVal _Regime_Id As Integer, _
                                            ByVal _Num_Borne As Integer, _
                                            ByVal _Compte_Id4 As Integer, _
                                            ByVal _Compte_Id7 As Integer, _
                                            ByVal _Solde As Integer, _
                                            ByVal _Tarif_Num_Tarif As String, _
                                            ByVal _Tarif_Lib As String, _
                                            ByVal _Anomalie As Long, _
                                            ByVal _Detail As String, _
                                            ByVal _Local As Boolean, _
                                            ByVal _NumSerie As String, _
                                            ByVal _Aide As Boolean, _
                                            ByVal _Forfait_Module As Integer, _
                                            ByVal _Num_Ticket As Integer, _
                                            ByVal _Num_Service As Integer, _
                                            ByVal _RepriseTicket As Boolean) As Boolean

        ' Passes every argument unchanged to the overload that takes one more parameter, adding 0
        ' as its final argument, and returns that overload's result as is.
        Return SavePassageCafet(_Hote_Id, _
                                    _ListeArticles, _
                                    _Usage, _
                                    _Prix_Montant, _
                                    _Date_Passage, _
                                    _Hote_Mode, _
                                    _Regime_Id, _
                                    _Num_Borne, _
                                    _Compte_Id4, _
                                    _Compte_Id7, _
                                    _Solde, _
                                    _Tarif_Num_Tarif, _
                                    _Tarif_Lib, _
                                    _Anomalie, _
                                    _Detail, _
                                    _Local, _
                                    _NumSerie, _
                                    _Aide, _
                                    _Forfait_Module, _
                                    _Num_Ticket, _
                                    _Num_Service, _
                                    _RepriseTicket, _
                                    0)

    End Function

#End Region

End Class
