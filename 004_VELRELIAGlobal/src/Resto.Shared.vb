' Builds and records canteen data for the self-service and counter terminals. IsRepasPrevuSQL
' returns SQL text, not a result: the query yields one bitmask of terminals (bornes) per host on
' which a meal is planned for a given day and usage, with opposition masks optionally removed.
' IsTarifDefini checks whether a price exists for any borne whose bit is set in such a mask.
' SaveAnomalie writes a journal row and its linked resto detail row in one transaction. The
' SavePassageSelf overloads only supply defaults (help flag, surcharge debit, current forfait
' module) and pass everything on to the overload that takes the database object first.
Option Strict Off
Option Explicit On 

Imports Infragistics.Win.UltraWinGrid
Imports System.Windows.Forms
Imports System.Data
Imports System.Drawing
Imports VELRELIA.Environnement.IHM
Imports VELRELIA.Conversion

Partial Public Class Resto

#Region "Méthodes de gestion des tarifs"

#Region "Méthodes de test de détermination de tarif"

	'Detection requete sql detection droit resto pour Self ou Guichet
	Public Shared Function IsRepasPrevuSQL(ByVal _Jour As Date, _
					ByVal _Usage As Usage, _
					Optional ByVal _ConsidererOppositionsEleves As Boolean = False, _
					Optional ByVal _ConsidererOppositionsCommensaux As Boolean = False, _
					Optional ByVal _ConsidererOppositionsStagiaires As Boolean = False, _
					Optional ByVal _Appli_Id As Appli = Appli.Self, _
					Optional ByVal _ExclureForfaitModuleJoursHorsForfait As Boolean = False, _
					Optional ByVal _ComptabiliserDroitsCafet As Boolean = True) As String

		' Receives the name of the grid column for the weekday; it is spliced into a StrPos test,
		' so a right applies that day only when that column contains a '1' somewhere.
		Dim Condition As String = ""
		Dim select1 As String
		Dim insert1 As String
		Dim where1 As String
        ' True as soon as any of the three opposition flags is set; it chooses between a plain OR
        ' of rights and an OR masked by oppositions, and decides whether the opposition join is
        ' added at all.
        Dim TestIlfautFairelOpposition As Boolean

        '-----------------------------------------
		' Déterminer la condition du jour à tester
		'-----------------------------------------
        TestIlfautFairelOpposition = (_ConsidererOppositionsCommensaux Or _ConsidererOppositionsEleves Or _ConsidererOppositionsStagiaires)

        ' Maps the date to a day column of TSF_DroitRestoGrille; for example, a Wednesday date
        ' selects DroitRestoGrille_Mer.
        Select Case _Jour.DayOfWeek
			Case DayOfWeek.Sunday
				Condition = "DroitRestoGrille_Dim"
			Case DayOfWeek.Monday
				Condition = "DroitRestoGrille_Lun"
			Case DayOfWeek.Tuesday
				Condition = "DroitRestoGrille_Mar"
			Case DayOfWeek.Wednesday
				Condition = "DroitRestoGrille_Mer"
			Case DayOfWeek.Thursday
				Condition = "DroitRestoGrille_Jeu"
			Case DayOfWeek.Friday
				Condition = "DroitRestoGrille_Ven"
			Case DayOfWeek.Saturday
				Condition = "DroitRestoGrille_Sam"
			Case Else
		End Select
		'-----------------------------------------

		'-----------------------------------------
		'Construire la requete de resto
		'-----------------------------------------

		select1 = "SELECT TSF_HoteDroitResto.Hote_Id AS Hote_Id, "

		' Without oppositions, each host's mask is simply the bitwise OR of the borne masks of all
		' its matching rights, and no extra join is needed.
		If Not TestIlfautFairelOpposition Then
            insert1 = "Bit_or(TSF_DroitResto.DroitResto_Borne) AS DroitResto_Borne "
            where1 = ""
		Else
            ' With oppositions the mask becomes rights AND NOT oppositions. Example: rights 6 and
            ' opposition 2 for a host with Hote_EleCom = 0 and the pupil flag set gives 6 & ~2 =
            ' 4; with that flag off the CASE falls to ELSE 0 and the mask stays 6.
            insert1 = "Bit_or(TSF_DroitResto.DroitResto_Borne) & ~("

            insert1 = insert1 & " CASE "
            ' A host with no matching opposition row gets NULL from the aggregate over the LEFT
            ' JOIN; mapping it to 0 keeps the rights unchanged instead of making the whole
            ' expression NULL.
            insert1 = insert1 & " WHEN Bit_or(TSF_Opposition.Opposition_Borne) IS NULL THEN 0 "

            ' Hote_EleCom codes 0, 1 and 2 are tested against the three flags in turn; only the
            ' categories whose flag is set have their oppositions subtracted.
            If _ConsidererOppositionsEleves Then
                insert1 = insert1 & " WHEN TSF_Hote.Hote_EleCom = 0 THEN Bit_or(TSF_Opposition.Opposition_Borne) "
            End If
            If _ConsidererOppositionsCommensaux Then
                insert1 = insert1 & " WHEN TSF_Hote.Hote_EleCom = 1 THEN Bit_or(TSF_Opposition.Opposition_Borne) "
            End If
            If _ConsidererOppositionsStagiaires Then
                insert1 = insert1 & " WHEN TSF_Hote.Hote_EleCom = 2 THEN Bit_or(TSF_Opposition.Opposition_Borne) "
            End If

            insert1 = insert1 & " ELSE 0 "
            insert1 = insert1 & " END ) AS DroitResto_Borne "

            ' Despite its name, where1 is a join clause placed before WHERE. The LEFT JOIN keeps
            ' hosts without oppositions; an opposition counts when it matches the application, the
            ' usage or Usage.Tous, has started on or before the day, and ends on or after it or
            ' has no end.
            where1 = " LEFT JOIN TSF_Opposition ON "
            where1 = where1 & "(    TSF_Opposition.Hote_Id = TSF_Hote.Hote_Id  "
            where1 = where1 & " AND TSF_Opposition.Appli_Id = " & _Appli_Id & " "
            where1 = where1 & " AND (    TSF_Opposition.Opposition_Usage = " & _Usage & " "
            where1 = where1 & "       OR TSF_Opposition.Opposition_Usage = " & Usage.Tous
            where1 = where1 & "     ) "
            where1 = where1 & " AND TSF_Opposition.Opposition_Debut <= " & Convert.ToDateBDD(_Jour) & " "
            where1 = where1 & " AND ( "
            where1 = where1 & "     TSF_Opposition.Opposition_Fin >= " & Convert.ToDateBDD(_Jour) & " "
            where1 = where1 & "  OR TSF_Opposition.Opposition_Fin IS Null ) "
            where1 = where1 & ")"
        End If

		' The same insert1 is reused in both halves of the UNION so that both return the same two
		' columns.
		select1 = select1 & insert1

        ' First half: rights assigned directly to the host through TSF_HoteDroitResto.
        select1 = select1 & "FROM TSF_DroitResto "
		select1 = select1 & "INNER JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id "
		select1 = select1 & "INNER JOIN TSF_HoteDroitResto ON TSF_DroitResto.DroitResto_Id = TSF_HoteDroitResto.DroitResto_Id "
		select1 = select1 & "INNER JOIN TSF_Hote ON TSF_HoteDroitResto.Hote_Id = TSF_Hote.Hote_Id "
        ' The inner join to TSF_EtabConfig adds no column; it limits the result to hosts whose
        ' establishment has a configuration row.
        select1 = select1 & "INNER JOIN TSF_EtabConfig ON TSF_Hote.Etab_Id = TSF_EtabConfig.Etab_Id "

        select1 = select1 & where1

		'Condition Droit resto en service
        select1 = select1 & "WHERE TSF_DroitResto.DroitResto_En_Service "

		' When cafeteria rights must not count, rights owned by Appli.Cafet are dropped; the same
		' filter is repeated in the second half.
		If _ComptabiliserDroitsCafet = False Then
			select1 = select1 & "AND TSF_DroitResto.Appli_Id <> " & Appli.Cafet & " "
		End If

		'Condition Selection par usage
		select1 = select1 & "AND TSF_DroitRestoGrille.DroitRestoGrille_Usage = " & _Usage & " "
		' The grid row must also match the week value GetSemaine returns for this date, so one
		' right can carry different day patterns per week.
		select1 = select1 & "AND TSF_DroitRestoGrille.DroitRestoGrille_Semaine = " & GetSemaine(_Jour) & " "

		'Condition selection par jour de la semaine
		select1 = select1 & "AND StrPos(TSF_DroitRestoGrille." & Condition & ", '1' ) > 0 "
        ' Hote_EleCom is grouped as well because the CASE expression refers to it outside an
        ' aggregate.
        select1 = select1 & "GROUP BY TSF_HoteDroitResto.Hote_Id, TSF_Hote.Hote_EleCom "

		' UNION drops only rows identical in both host and mask; a host reached by both halves
		' with different masks appears twice.
		select1 = select1 & "UNION "

		' Second half: rights inherited through the host's regime via TSF_RegimeDroitResto.
		select1 = select1 & "SELECT TSF_Hote.Hote_Id AS Hote_Id, "
        select1 = select1 & insert1

        select1 = select1 & "FROM TSF_DroitResto "
		select1 = select1 & "INNER JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id "
		select1 = select1 & "INNER JOIN TSF_RegimeDroitResto ON TSF_DroitResto.DroitResto_Id = TSF_RegimeDroitResto.DroitResto_Id "
		select1 = select1 & "INNER JOIN TSF_Hote ON TSF_RegimeDroitResto.Regime_Id = TSF_Hote.Regime_Id "
        select1 = select1 & "INNER JOIN TSF_EtabConfig ON TSF_Hote.Etab_Id = TSF_EtabConfig.Etab_Id "

        select1 = select1 & where1

		'Condition Droit resto en service
        select1 = select1 & "WHERE TSF_DroitResto.DroitResto_En_Service "


		If _ComptabiliserDroitsCafet = False Then
			select1 = select1 & "AND TSF_DroitResto.Appli_Id <> " & Appli.Cafet & " "
		End If

		'Condition Selection par usage
		select1 = select1 & "AND TSF_DroitRestoGrille.DroitRestoGrille_Usage = " & _Usage & " "
		select1 = select1 & "AND TSF_DroitRestoGrille.DroitRestoGrille_Semaine = " & GetSemaine(_Jour) & " "

		'Condition selection par jour de la semaine
		select1 = select1 & "AND StrPos(TSF_DroitRestoGrille." & Condition & ", '1' ) > 0 "

        ' Direct rights take precedence: a regime right is ignored when the host has any direct
        ' right for the same application. A host with a direct right on one application still
        ' inherits the regime's rights on another.
        select1 = select1 & "AND NOT EXISTS "
        select1 = select1 & "(SELECT 1 FROM TSF_HoteDroitResto INNER JOIN TSF_DroitResto DR2 ON TSF_HoteDroitResto.DroitResto_Id = DR2.DroitResto_Id WHERE TSF_HoteDroitResto.Hote_Id = TSF_Hote.Hote_Id AND DR2.Appli_Id = TSF_DroitResto.Appli_Id)"

        select1 = select1 & "GROUP BY TSF_Hote.Hote_Id, TSF_Hote.Hote_EleCom "

		' Only the text is returned; the caller runs it and reads Hote_Id and DroitResto_Borne.
		Return select1

	End Function 'IsRepasPrevuSQL

	''' <summary>
	''' Returns True when the usage is Usage.Tous, when the day is a forfait day for the host, or
	''' when at least one borne whose bit is set in _Bornes, among the first Appli_Nb_Bornes_Used,
	''' has a price. Any exception gives False.
	''' </summary>
	Public Shared Function IsTarifDefini(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Bornes As Integer) As Boolean

		Dim Hote As Hote
		Dim Tarif_Montant As Integer
		Dim Num_Borne As Integer

		Dim Tarif_Num_Tarif As String
		Dim Tarif_Id As Integer

		Try

			If _Usage = Usage.Tous Then Return True

			' The host record is loaded only to get its mode and forfait module for IsJourForfait.
			Hote = New Hote(_Hote_Id)

			If IsJourForfait(Hote.Hote_Mode, Hote.HoteProfil_Forfait_Module, _Jour) Then Return True

			' Bornes are numbered from 1 up to the count configured for the application; bits
			' above that count are never tested.
			For Num_Borne = 1 To Variables.ListAppli(_Appli_Id).Appli_Nb_Bornes_Used
				If Convert.IsBitTrue(_Bornes, Num_Borne) Then
					' The montant is reset to -1 before each call; any value above -1 afterwards,
					' zero included, counts as a defined price and stops the loop.
					Tarif_Montant = -1
					Tarif_Num_Tarif = ""
					Tarif_Id = -1
					Data.GetTarif(_Hote_Id, _Appli_Id, _Usage, Num_Borne, Tarif_Montant, Tarif_Num_Tarif, Tarif_Id)
					If Tarif_Montant > -1 Then
						Return True
					End If
				End If
			Next Num_Borne

		Catch ex As Exception
		End Try

		' Reached when no tested borne has a price, when no bit in range is set, or after an
		' exception.
		Return False

	End Function 'IsTarifDefini

#End Region 'Méthodes de test de détermination de tarif

#Region "Anomalies"

	''' <summary>
	''' Short form: uses the shared Variables.BDD and shows errors in a message box.
	''' </summary>
	Public Shared Function SaveAnomalie(ByVal _Hote_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, _
						   ByVal _Date_Passage As Date, ByVal _Hote_Mode As Mode, ByVal _Regime_Id As Integer, ByVal _Num_Borne As Integer, ByVal _Anomalie As Long, ByVal Local As Boolean, ByVal _NumSerie As String) As Boolean
		Return SaveAnomalie(Variables.BDD, True, _Hote_Id, _Acte, _Usage, _Date_Passage, _Hote_Mode, _Regime_Id, _Num_Borne, _Anomalie, Local, _NumSerie)
	End Function 'SaveAnomalie

	''' <summary>
	''' Opens the connection, starts a transaction, reserves a journal id, inserts the TSC_Journal
	''' row and then its TSC_JournalResto row, commits and closes. On each failure it shows the
	''' error only if _MessageErreur is True, closes the connection and returns False.
	''' </summary>
	Public Shared Function SaveAnomalie(ByVal _BDD As VELRELIA.Database.BddNpgsql, ByVal _MessageErreur As Boolean, ByVal _Hote_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _Date_Passage As Date, _
					  ByVal _Hote_Mode As Mode, ByVal _Regime_Id As Integer, ByVal _Num_Borne As Integer, ByVal _Anomalie As Long, ByVal Local As Boolean, ByVal _NumSerie As String) As Boolean

		Dim DsInserted As DataSet
		Dim Requete As String

		Dim Journal_Id As Integer

		' The method opens and closes the connection itself, so the caller must not expect it to
		' remain open afterwards.
		If _BDD.Open = False Then
			If _MessageErreur = True Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return False
		End If

		'Aller chercher l'Id de la dernière sauvegarde pour journal
		If _BDD.BeginTransaction(False) = False Then
			If _MessageErreur = True Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			_BDD.Close()
			Return False
		End If

		'-----------------------------------------
		'Aller chercher le nouvel id
		'-----------------------------------------
		DsInserted = New DataSet
		' The journal id is reserved first because both inserts need it to link the detail row to
		' the journal row.
		If _BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", DsInserted, False) = False Then
			If _MessageErreur = True Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			_BDD.Close()
			Return False
		End If

		' Takes the first column of the first row; Option Strict Off lets it be assigned to an
		' Integer without an explicit conversion.
		Journal_Id = DsInserted.Tables(0).Rows(0).Item(0)

		'-----------------------------------------
		'Ajouter le record dans TSC_Journal
		'-----------------------------------------
        Requete = "INSERT INTO TSC_Journal "
		' An anomaly carries no amount, tariff, balance or account, so those columns get Null or
		' empty strings, and Journal_Passage_Ok is written as False.
		Requete = Requete & "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Regime_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
		Requete = Requete & "VALUES ("

		Requete = Requete & Journal_Id & ", "
		Requete = Requete & _Hote_Id & ", "
		Requete = Requete & "'', " 'Journal_User
		Requete = Requete & "Null, " 'Journal_Piece
		Requete = Requete & "Null, " 'Journal_Num_Tarif
		Requete = Requete & "'', " 'Journal_Lib_Tarif 
		Requete = Requete & _Usage & ", "
		Requete = Requete & "Null, " 'Journal_Mnt_Credit
		Requete = Requete & "Null, " 'Journal_Taux_Tva
		Requete = Requete & "Null, " 'Journal_Solde_Avant
		Requete = Requete & _Hote_Mode & ", "
		Requete = Requete & _Anomalie & ", "
		Requete = Requete & _Acte & ", "
		Requete = Requete & "'', " 'Journal_Detail
		Requete = Requete & "Null, " 'Journal_Mnt_Debit 
		' Two timestamps: Journal_Date_Heure is when the row is written, Journal_Date_Heure_Action
		' is the passage time passed in.
		Requete = Requete & Convert.ToDateBDD(Now.ToString) & ", "
		Requete = Requete & Convert.ToDateBDD(_Date_Passage.ToString) & ", "
		Requete = Requete & "Null, " 'Compte_Id
        Requete = Requete & _Regime_Id & ","
        ' Concatenating a Boolean yields the text True or False, which the database reads as a
        ' boolean literal.
        Requete = Requete & Local & ", "
        ' Single quotes are doubled so that a serial number containing an apostrophe stays inside
        ' the string literal.
        Requete = Requete & "'" & Replace(_NumSerie, "'", "''") & "', "
		Requete = Requete & "False "
		Requete = Requete & ")"

		If _BDD.ExecuteInsert(Requete, False) = False Then
			If _MessageErreur = True Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			_BDD.Close()
			Return False
		End If

		'----------------------------------------------------------------
		'Ajouter le record dans TSC_JournalResto
		'----------------------------------------------------------------
        Requete = "INSERT INTO TSC_JournalResto "
		Requete = Requete & "(JournalResto_Id, Journal_Id, JournalResto_Borne, JournalResto_Tag, JournalResto_Cft_Service, JournalResto_Cft_Ticket, JournalResto_Cft_Plateau) "
		Requete = Requete & "VALUES ("

		' The detail row's own id is generated by NextId inside the INSERT, since nothing else
		' needs it.
		Requete = Requete & "NextId('TSC_JournalResto'), "
		Requete = Requete & Journal_Id & ", "
		Requete = Requete & _Num_Borne & ", "
        Requete = Requete & "'', " 'JournalResto_Tag
		Requete = Requete & "Null, " 'JournalResto_Cft_Service
		Requete = Requete & "Null, " 'JournalResto_Cft_Ticket
		Requete = Requete & "False " 'JournalResto_Cft_Plateau
		Requete = Requete & ")"

		If _BDD.ExecuteInsert(Requete, False) = False Then
			If _MessageErreur = True Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			_BDD.Close()
			Return False
		End If

		' The commit comes only after both inserts succeed, so the journal row and its detail row
		' are stored together.
		If _BDD.CommitTransaction(False) = False Then
			If _MessageErreur = True Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			_BDD.Close()
			Return False
		End If

		' A False here comes after the commit, so both rows are already stored.
		If _BDD.Close = False Then
			If _MessageErreur = True Then MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return False
		End If

		Return True

	End Function 'SaveAnomalie

#End Region 'Anomalies

#Region "Passages"

	'Sauvegarder un passage sur borne SELF
	Public Shared Function SavePassageSelf(ByVal _Hote_Id As Integer, _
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
                                       Optional ByVal _Rapport As clsRapport = Nothing) As Boolean

		' Defaults _Aide to True and forwards to the overload that takes it.
		Return SavePassageSelf(_Hote_Id, _Acte, _Usage, _Prix_Montant, _Date_Passage, _Hote_Mode, _Regime_Id, _Num_Borne, _Compte_Id4, _Compte_Id7, _Solde, _Tarif_Num_Tarif, _Tarif_Lib, _Anomalie, _Detail, _Local, _NumSerie, True, _Rapport)

	End Function 'SavePassageSelf

	Public Shared Function SavePassageSelf(ByVal _Hote_Id As Integer, _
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
                                   Optional ByVal _Rapport As clsRapport = Nothing) As Boolean

		' Defaults _DebitMajoration to True and forwards to the overload that reads the forfait
		' module.
		Return SavePassageSelf(_Hote_Id, _Acte, _Usage, _Prix_Montant, _Date_Passage, _Hote_Mode, _Regime_Id, _Num_Borne, _Compte_Id4, _Compte_Id7, _Solde, _Tarif_Num_Tarif, _Tarif_Lib, _Anomalie, _Detail, _Local, _NumSerie, _Aide, True, _Rapport)

	End Function 'SavePassageSelf


	Public Shared Function SavePassageSelf(ByVal _Hote_Id As Integer, _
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
									   ByVal _DebitMajoration As Boolean, _
                                       Optional ByVal _Rapport As clsRapport = Nothing) As Boolean


		Dim DsHote As DataSet
		Dim Requete As String
		Dim Forfait_Module As Integer

		'On redétermine le forfait-module (on ne le passe pas en paramètre de la procédure, au cas où il ait changée depuis le chargement de l'élève)
		If _Hote_Mode = Mode.ForfaitModule Then

			' Only the forfait-module mode needs this value; other modes pass 0.
			Requete = "SELECT HoteProfil_Forfait_Module "
			Requete = Requete & "FROM TSF_HoteProfil "
			Requete = Requete & "WHERE Hote_Id = " & _Hote_Id & " "

			DsHote = New DataSet
			' A failure here always shows a message box, with no flag to silence it.
			If Variables.BDD.ExecuteSelect(Requete, "Liste", DsHote) = False Then
				MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
				Return False
			End If

			' A NULL column is turned into 0, the same value used for the other modes.
			Forfait_Module = Convert.SiDbNull(DsHote.Tables(0).Rows(0).Item("HoteProfil_Forfait_Module"), Convert.RetourDbNull.Zero)
		Else
			Forfait_Module = 0
		End If

		' Forwards the fetched module with _Aide and _DebitMajoration unchanged.
		Return SavePassageSelf(_Hote_Id, _Acte, _Usage, _Prix_Montant, _Date_Passage, _Hote_Mode, _Regime_Id, _Num_Borne, _Compte_Id4, _Compte_Id7, _Solde, _Tarif_Num_Tarif, _Tarif_Lib, _Anomalie, _Detail, _Local, _NumSerie, _Aide, Forfait_Module, _DebitMajoration, _Rapport)

	End Function 'SavePassageSelf

	Public Shared Function SavePassageSelf(ByVal _Hote_Id As Integer, _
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
									   ByVal _Forfait_Module As Integer, _
                                       Optional ByVal _Rapport As clsRapport = Nothing) As Boolean

		' Defaults _Aide to True when the caller already knows the forfait module.
		Return SavePassageSelf(_Hote_Id, _Acte, _Usage, _Prix_Montant, _Date_Passage, _Hote_Mode, _Regime_Id, _Num_Borne, _Compte_Id4, _Compte_Id7, _Solde, _Tarif_Num_Tarif, _Tarif_Lib, _Anomalie, _Detail, _Local, _NumSerie, True, _Forfait_Module, _Rapport)

	End Function 'SavePassageSelf

	Public Shared Function SavePassageSelf(ByVal _Hote_Id As Integer, _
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
                                       Optional ByVal _Rapport As clsRapport = Nothing) As Boolean

		' Defaults _DebitMajoration to True and forwards to the overload that adds the database.
		Return SavePassageSelf(_Hote_Id, _Acte, _Usage, _Prix_Montant, _Date_Passage, _Hote_Mode, _Regime_Id, _Num_Borne, _Compte_Id4, _Compte_Id7, _Solde, _Tarif_Num_Tarif, _Tarif_Lib, _Anomalie, _Detail, _Local, _NumSerie, _Aide, _Forfait_Module, True, _Rapport)

	End Function 'SavePassageSelf


	'Sauvegarder un passage sur borne SELF
	Public Shared Function SavePassageSelf(ByVal _Hote_Id As Integer, _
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
                                   Optional ByVal _Rapport As clsRapport = Nothing) As Boolean

        ' Every shorter overload ends here: it supplies the shared Variables.BDD, turns error
        ' messages on, and passes the fixed trailing values 0, -1, -1 and False before the report.
        Return SavePassageSelf(Variables.BDD, True, _Hote_Id, _Acte, _Usage, _Prix_Montant, _Date_Passage, _Hote_Mode, _Regime_Id, _Num_Borne, _Compte_Id4, _Compte_Id7, _Solde, _Tarif_Num_Tarif, _Tarif_Lib, _Anomalie, _Detail, _Local, _NumSerie, _Aide, _Forfait_Module, _DebitMajoration, 0, -1, -1, False, _Rapport)

    End Function 'SavePassageSelf

#End Region 'Passages

#End Region 'Méthodes de gestion des tarifs

End Class 'Resto
