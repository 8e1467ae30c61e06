' Synchronises hand templates between the BIO_Gabarit table and biometric readers. It runs the
' external TSBiometrie.exe with a COM port, a reader PIC address and an action switch, and
' exchanges XML files with it. A save dumps a reader to a file and inserts unknown cards; for a
' terminal, it also overwrites cards whose latest qualifying passage was at that terminal.
' Propagation and restore build a file of templates from the database, push it to a reader and
' then stamp the reader's restore time. Reader rows in BIO_Lecteur are looked up or created from
' the local IP, PIC and terminal number before most operations, and failures return False or
' Nothing with a message left in ErrorMessage.
Imports System.Data
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms
Imports Microsoft.VisualBasic
Imports VELRELIA.Data
Imports VELRELIA.Variables

Public Class Biometrie

#Region "Déclarations"
	''' <summary>
	''' Written by the database helpers and the public operations when they fail; the Exec_
	''' launchers do not write it, and nothing clears it, so read it only right after a failed call.
	''' </summary>
	Private _ErrorMessage As String = ""
	''' <summary>
	''' Passed to TSBiometrie.exe as the -com argument by every Exec_ launcher.
	''' </summary>
	Private _PortCom As Integer = 1
	Private _PicTransparent As Integer = 0
#End Region

#Region "Constructeurs"
	Sub New(ByVal iPortCom As Integer)
		_PortCom = iPortCom
	End Sub
#End Region

	Public ReadOnly Property ErrorMessage() As String
		Get
			Return _ErrorMessage
		End Get
	End Property

	Public Property PortCom() As Integer
		Get
			Return _PortCom
		End Get
		Set(ByVal Value As Integer)
			_PortCom = Value
		End Set
	End Property

	Public Property PicTransparent() As Integer
		Get
			Return _PicTransparent
		End Get
		Set(ByVal Value As Integer)
			_PicTransparent = Value
		End Set
	End Property

	''' <summary>
	''' Builds an XML file of the templates assigned to a host card, for a full restore, and
	''' bRestauOrigine selects Gabarit_Valeurs_Origine instead of the current values. Returns
	''' Nothing on error (ErrorMessage set), an empty string when no row matches (iNbMains left
	''' untouched), else the temp file path with iNbMains set to the row count. Biometrie_Restaurer
	''' follows the same three-way contract for its file argument.
	''' </summary>
	Public Function Biometrie_Bdd_PreparerFichierTousLesGabarits(ByVal bRestauOrigine As Boolean, ByRef iNbMains As Integer) As String
		Try
			Dim sSQL As String = ""
			Dim dsMains As New DataSet

			' The Main_* aliases are the column names this class reads back from reader dump
			' files, so the written XML has the same layout as a dump.
			sSQL = "  SELECT Gabarit_Num AS Main_Id, "
			If bRestauOrigine Then
				sSQL += "        Gabarit_Valeurs_Origine AS Main_Detail, "
			Else
				sSQL += "        Gabarit_Valeurs AS Main_Detail, "
			End If
			sSQL += "        Gabarit_SeuilRejet AS Main_Rejet, "
			sSQL += "        Gabarit_Droits AS Main_Authorite, "
			sSQL += "        Gabarit_TimeZone AS Main_TimeZone "
			sSQL += " FROM BIO_Gabarit "
			sSQL += "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Carte = BIO_Gabarit.Gabarit_Num "
			sSQL += "   LEFT JOIN TSF_Division ON TSF_Division.Division_Id = TSF_Hote.Division_Id "
			' The inner join keeps only templates still matching a host card; the left join plus
			' this filter drops hosts in a division flagged Division_Sortante while keeping hosts
			' with no division.
			sSQL += " WHERE (TSF_Hote.Division_Id IS Null OR TSF_Division.Division_Sortante = False) "
			If Not BDD.ExecuteSelect(sSQL, "TSBiometrie", dsMains) Then
				_ErrorMessage = BDD.ErrorMessage
				Return Nothing
			End If

			If dsMains.Tables("TSBiometrie").Rows.Count = 0 Then
				Return ""
			End If

			Dim sCheminFichierMains As String = Path.Combine(Path.GetTempPath, "Gabarits_tous_les_presents.xml")
			' The temp file name is the same on every call, so the previous file is removed before
			' writing.
			If File.Exists(sCheminFichierMains) Then File.Delete(sCheminFichierMains)
			dsMains.WriteXml(sCheminFichierMains)

			iNbMains = dsMains.Tables("TSBiometrie").Rows.Count
			Return sCheminFichierMains
		Catch ex As Exception
			_ErrorMessage = ex.Message
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Dumps the reader at PIC address sLecteurATraiter into a time-stamped XML file under
	''' sBioSvgRepertoire, then merges it into the database. With iNumBorne of zero or less, only
	''' unknown cards are inserted, with a Null Lecteur_LastSvg. With a terminal number, the reader
	''' row is resolved, cards last seen at this terminal are overwritten from the dump and the
	''' reader's save time is stamped. If the tool succeeds but no file exists, it returns True
	''' without touching the database.
	''' </summary>
	Public Function Biometrie_Sauvegarder(ByVal sLecteurATraiter As String, ByVal iNumBorne As Integer, ByVal sBioSvgRepertoire As String) As Boolean
		' For example reader " 3 " saved at 14:05:09 gives a name ending in "14h05m09s svg_lecteur
		' 3.xml" after the date part.
		Dim sNomFichierSvg As String = Now.ToString("yyyy-MM-dd HH") & "h" & Now.ToString("mm") & "m" & Now.ToString("ss") & "s svg_lecteur " & sLecteurATraiter.Trim() & ".xml"

		' The trimmed text is passed where an Integer PIC is expected, so it must hold a numeric
		' address.
		If Not Exec_SauvegarderBiometrie(sLecteurATraiter.Trim(), Path.Combine(sBioSvgRepertoire, sNomFichierSvg)) Then
			_ErrorMessage = "Erreur lors de la sauvegarde des mains sur" & Chr(13) & Chr(10) & "le lecteur d'adresse PIC n°" & sLecteurATraiter.Trim()
			Return False
		End If

		If File.Exists(Path.Combine(sBioSvgRepertoire, sNomFichierSvg)) Then
			Dim dsMains As New DataSet
			dsMains.ReadXml(Path.Combine(sBioSvgRepertoire, sNomFichierSvg))

			' One timestamp is used for inserted templates, overwritten templates and the reader
			' row, so they all compare equal afterwards.
			Dim dateActuelSvg As Date = Data.GetDateHeureDePostgre()

			' -1 remains when no terminal is given; the insert helper turns it into a Null
			' Lecteur_LastSvg.
			Dim iLecteurId As Integer = -1
			If iNumBorne > 0 Then
				Dim sIpLecteur As String = Environnement.Environnement.GetIpAdresse
				iLecteurId = Me.Biometrie_Bdd_GetLecteurId(sIpLecteur, sLecteurATraiter, iNumBorne)
				If iLecteurId = -1 Then Return False
			End If

			'--- On ajoute les gabarits inconnus en base de données
			If Not Me.Biometrie_Bdd_AjouterGabaritsInconnus(iLecteurId, dsMains, dateActuelSvg) Then
				' Cards already known were skipped by the call above; the terminal step below is
				' what overwrites them.
				Return False
			End If

			' Overwriting and stamping the reader need the reader id, which only exists when a
			' terminal number was given.
			If iNumBorne > 0 Then
				'--- On actualise les gabarits des derniers présents
				If Not Me.Biometrie_Bdd_ActualiserGabarits(iLecteurId, iNumBorne, dsMains, dateActuelSvg) Then
					Return False
				End If

				'--- Sauvegarde de la date de la dernière sauvegarde sur le lecteur 
				Dim sSQL As String = "UPDATE BIO_Lecteur SET "
				' This value becomes the lower bound for passages considered by the next
				' Biometrie_Bdd_ActualiserGabarits call for this reader.
				sSQL += " Lecteur_Date_Heure_Svg = " & Conversion.Convert.ToDateBDD(dateActuelSvg)
				sSQL += " WHERE Lecteur_Id = " & iLecteurId
				If Not BDD.ExecuteUpdate(sSQL) Then
					_ErrorMessage = BDD.ErrorMessage
					Return False
				End If
			End If
		End If

		Return True
	End Function

	''' <summary>
	''' Pushes to one reader the templates changed since its last restore, then records the restore
	''' time. The transfer file comes from Biometrie_Bdd_PreparerFichierGabaritsATransferer: Nothing
	''' aborts with False, and an empty string means nothing to send but the date is still stamped.
	''' bQueCellesSansLecteurLastSvg restricts the set to templates with no Lecteur_LastSvg.
	''' </summary>
	Public Function Biometrie_Propager(ByVal sLecteurATraiter As String, ByVal iNumBorne As Integer, ByVal bQueCellesSansLecteurLastSvg As Boolean) As Boolean
		' Taken before the file is built: a template saved while the transfer runs gets a later
		' save time than this stamp, so the next propagation still picks it up.
		Dim dateActuelRestau As Date = Data.GetDateHeureDePostgre()

		'--- On cherche l'Id du lecteur traité afin de connaître la date de sa dernière restauration
		Dim iLecteurId As Integer
		Dim sIpLecteur As String = Environnement.Environnement.GetIpAdresse
		iLecteurId = Me.Biometrie_Bdd_GetLecteurId(sIpLecteur, sLecteurATraiter, iNumBorne)
		If iLecteurId = -1 Then Return False

		'--- On prepare le fichier d'envoi pour le lecteur traité
		Dim sCheminFichier As String
		sCheminFichier = Me.Biometrie_Bdd_PreparerFichierGabaritsATransferer(iLecteurId, bQueCellesSansLecteurLastSvg)
		If sCheminFichier Is Nothing Then Return False

		'--- Post restauration
		If sCheminFichier.Length > 0 AndAlso File.Exists(sCheminFichier) Then
			' Exec_PropagerMainsBiometrie uses -restauMpm with a twenty-minute limit.
			If Not Me.Exec_PropagerMainsBiometrie(sLecteurATraiter.Trim(), sCheminFichier) Then
				_ErrorMessage = "Erreur lors de la propagation des mains à" & Chr(13) & Chr(10) & "mettre à jour sur le lecteur PIC n°" & sLecteurATraiter.Trim() & "."
				Return False
			End If
		End If

		'--- Sauvegarde de la date de la dernière propagation sur le lecteur destinataire de la propagation
		Dim sSQL As String = "UPDATE BIO_Lecteur SET "
		sSQL += " Lecteur_Date_Heure_Restau = " & Conversion.Convert.ToDateBDD(dateActuelRestau)
		sSQL += " WHERE Lecteur_Id = " & iLecteurId
		If Not BDD.ExecuteUpdate(sSQL) Then
			_ErrorMessage = BDD.ErrorMessage
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Enrolls hand iMain on the reader through the tool. Afterwards it reads
	''' LastEnroll_&lt;pic&gt;.xml from the temp folder, if present, and inserts or updates the
	''' matching BIO_Gabarit row. Returns True only when that file exists, holds exactly one row
	''' whose Main_Id equals iMain, and the database write succeeds; every other path returns False.
	''' </summary>
	Public Function Biometrie_EnrollerMain(ByVal sLecteurATraiter As String, ByVal iNumBorne As Integer, ByVal iMain As Integer) As Boolean
		Dim iLecteurId As Integer = -1
		If iNumBorne > 0 Then
			Dim sIpLecteur As String = Environnement.Environnement.GetIpAdresse
			iLecteurId = Me.Biometrie_Bdd_GetLecteurId(sIpLecteur, sLecteurATraiter, iNumBorne)
			If iLecteurId = -1 Then Return False
		End If

		Dim sCheminFichierEnroll As String = Path.Combine(Path.GetTempPath, "LastEnroll_" & sLecteurATraiter.Trim() & ".xml")

		'--- On s'assure de la suppression du fichier d'enroll s'il existerait précédemment
		Try
			' Removing any earlier file means a file found after the enroll can only come from
			' this run; a failure to delete is ignored.
			If File.Exists(sCheminFichierEnroll) Then File.Delete(sCheminFichierEnroll)
		Catch ex As Exception
		End Try

		'--- On lance l'enroll individuel
		If Not Exec_EnrollerMainBiometrie(sLecteurATraiter.Trim(), iMain) Then
			_ErrorMessage = "Erreur lors de l'enrôlement de la main n°" & iMain & Chr(13) & Chr(10) & "sur le lecteur PIC n°" & sLecteurATraiter.Trim() & "."
			Return False
		End If

		'--- On traite la variation du gabarit suite à l'enroll
		If File.Exists(sCheminFichierEnroll) Then
			Dim dsMainsEnroll As New DataSet
			dsMainsEnroll.ReadXml(sCheminFichierEnroll)
			Dim dateActuelSvg As Date = Data.GetDateHeureDePostgre()

			Dim dsGabarits As New DataSet
			If Not BDD.ExecuteSelect("SELECT Gabarit_Num FROM BIO_Gabarit", "Gabarits", dsGabarits) Then
				_ErrorMessage = BDD.ErrorMessage
				Return False
			End If

			'--- On supprimer le fichier d'enroll
			Try
				' The file is removed once loaded and before its contents are checked, so it is
				' gone even when rejected.
				File.Delete(sCheminFichierEnroll)
			Catch ex As Exception
			End Try

			Dim dRows() As DataRow = Nothing
			' A file for another hand or with several rows ends in False without any database
			' write.
			If dsMainsEnroll.Tables(0).Rows.Count = 1 AndAlso dsMainsEnroll.Tables(0).Rows(0)("Main_Id") = iMain Then
				Dim drGabarit As DataRow = dsMainsEnroll.Tables(0).Rows(0)
				' Existing card numbers decide between insert (a new card, whose origine values
				' are set too) and update (origine values kept).
				dRows = dsGabarits.Tables("Gabarits").Select("Gabarit_Num = " & drGabarit("Main_Id"))
				If dRows.Length = 0 Then

					'--- On écrit une nouvelle ligne en bdd
					If Not Biometrie_Bdd_InsertGabarit(CInt(drGabarit("Main_Id")), _
																		CStr(drGabarit("Main_Detail")), _
																		CInt(drGabarit("Main_Rejet")), _
																		CInt(drGabarit("Main_Authorite")), _
																		CInt(drGabarit("Main_TimeZone")), _
																		dateActuelSvg, _
																		iLecteurId _
															) Then Return False
				Else

					'--- On remplace correctement les valeurs présentes en bdd
					If Not Biometrie_Bdd_UpdateGabarit(CInt(drGabarit("Main_Id")), _
														CStr(drGabarit("Main_Detail")), _
														CInt(drGabarit("Main_Rejet")), _
														CInt(drGabarit("Main_Authorite")), _
														CInt(drGabarit("Main_TimeZone")), _
														dateActuelSvg, _
														iLecteurId _
													) Then Return False
				End If
				Return True
			End If
		End If

		Return False
	End Function

	''' <summary>
	''' Sends a complete template file, such as one from
	''' Biometrie_Bdd_PreparerFichierTousLesGabarits, to the reader with -restauBloc, then stamps
	''' Lecteur_Date_Heure_Restau. The reader row is resolved, and created if missing, before the
	''' file argument is checked, so a Nothing file still has that effect before returning False. An
	''' empty path skips the transfer yet still stamps the date.
	''' </summary>
	Public Function Biometrie_Restaurer(ByVal sLecteurATraiter As String, ByVal iNumBorne As Integer, ByVal sFichierTousLesGabarits As String) As Boolean
		Dim dateActuelRestau As Date = Data.GetDateHeureDePostgre()

		'--- On cherche l'Id du lecteur traité afin de connaître la date de sa dernière restauration
		Dim iLecteurId As Integer
		Dim sIpLecteur As String = Environnement.Environnement.GetIpAdresse
		iLecteurId = Me.Biometrie_Bdd_GetLecteurId(sIpLecteur, sLecteurATraiter, iNumBorne)
		If iLecteurId = -1 Then Return False

		If sFichierTousLesGabarits Is Nothing Then Return False

		'--- Post restauration
		If sFichierTousLesGabarits.Length > 0 AndAlso File.Exists(sFichierTousLesGabarits) Then
			If Not Me.Exec_RestaurerMainsBiometrie(sLecteurATraiter.Trim(), sFichierTousLesGabarits) Then
				_ErrorMessage = "Erreur lors de la restauration des mains " & Chr(13) & Chr(10) & "sur le lecteur PIC n°" & sLecteurATraiter.Trim() & "."
				Return False
			End If
		End If

		'--- Sauvegarde de la date de la dernière restauration sur le lecteur 
		Dim sSQL As String = "UPDATE BIO_Lecteur SET "
		sSQL += " Lecteur_Date_Heure_Restau = " & Conversion.Convert.ToDateBDD(dateActuelRestau)
		sSQL += " WHERE Lecteur_Id = " & iLecteurId
		If Not BDD.ExecuteUpdate(sSQL) Then
			_ErrorMessage = BDD.ErrorMessage
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Runs the tool with -cal on the given PIC. Like every Exec_ launcher, it starts
	''' TSBiometrie.exe from AppDir\BIN and polls with Application.DoEvents so the calling thread
	''' keeps pumping window messages. It kills the process after the limit (here 120000 ms, two
	''' minutes) and counts exit code 0 as success. Any exception, such as a missing executable,
	''' yields False.
	''' </summary>
	Public Function Exec_CalibrerBiometrie(ByVal iPIC As Integer) As Boolean
		Dim bReussi As Boolean = False

		Try
			Dim sApp As String = AppDir & "\BIN\TSBiometrie.exe"
			Dim sArguments As String = " -com " & _PortCom & " -pic " & iPIC & " -cal"

			Using pApp As Process = Process.Start(sApp, sArguments)

				Dim dateDebut As Date = Now
				Dim iDelaiMaxEnMsec As Integer = 120000

				While (Now - dateDebut).TotalMilliseconds < iDelaiMaxEnMsec
					Application.DoEvents()
					If pApp.HasExited Then Exit While
				End While

				If Not pApp.HasExited Then
					pApp.Kill()
					bReussi = False
				Else
					bReussi = (pApp.ExitCode = 0)
				End If
			End Using

		Catch ex As Exception
		End Try

		' A fixed two-second pause follows every run, whether or not it succeeded.
		Thread.Sleep(2000)

		Return bReussi
	End Function

	''' <summary>
	''' Same launch pattern, passing iSeuil after the -seuil switch, with a two-minute limit and the
	''' closing pause.
	''' </summary>
	Public Function Exec_ModifierSeuilBiometrie(ByVal iPIC As Integer, ByVal iSeuil As Integer) As Boolean
		Dim bReussi As Boolean = False

		Try
			Dim sApp As String = AppDir & "\BIN\TSBiometrie.exe"
			Dim sArguments As String = " -com " & _PortCom & " -pic " & iPIC & " -seuil " & iSeuil

			Using pApp As Process = Process.Start(sApp, sArguments)

				Dim dateDebut As Date = Now
				Dim iDelaiMaxEnMsec As Integer = 120000

				While (Now - dateDebut).TotalMilliseconds < iDelaiMaxEnMsec
					Application.DoEvents()
					If pApp.HasExited Then Exit While
				End While

				If Not pApp.HasExited Then
					pApp.Kill()
					bReussi = False
				Else
					bReussi = (pApp.ExitCode = 0)
				End If
			End Using

		Catch ex As Exception
		End Try

		Thread.Sleep(2000)

		Return bReussi
	End Function

	''' <summary>
	''' Same launch pattern with the -dblc switch, a two-minute limit and the closing pause.
	''' </summary>
	Public Function Exec_DebloquerBiometrie(ByVal iPIC As Integer) As Boolean
		Dim bReussi As Boolean = False

		Try
			Dim sApp As String = AppDir & "\BIN\TSBiometrie.exe"
			Dim sArguments As String = " -com " & _PortCom & " -pic " & iPIC & " -dblc"

			Using pApp As Process = Process.Start(sApp, sArguments)

				Dim dateDebut As Date = Now
				Dim iDelaiMaxEnMsec As Integer = 120000

				While (Now - dateDebut).TotalMilliseconds < iDelaiMaxEnMsec
					Application.DoEvents()
					If pApp.HasExited Then Exit While
				End While

				If Not pApp.HasExited Then
					pApp.Kill()
					bReussi = False
				Else
					bReussi = (pApp.ExitCode = 0)
				End If
			End Using

		Catch ex As Exception
		End Try

		Thread.Sleep(2000)

		Return bReussi
	End Function

	''' <summary>
	''' Keeps BIO_Gabarit in step when host Hote_Id changes card number. A missing host or a current
	''' card of 0 or Null does nothing, a new number of 0 deletes the old card's templates, and a
	''' different non-zero number moves the old templates to it. Returns False only on database
	''' failure; being Shared, it cannot fill ErrorMessage.
	''' </summary>
	Public Shared Function MajNumeroCarte(ByVal Hote_Id As Integer, ByVal iNewNumCarte As Integer) As Boolean

		Dim dsCurrentNumCarte As New DataSet
		Dim sSQL As String = "  SELECT Hote_Carte "
		sSQL += " FROM TSF_Hote "
		sSQL += " WHERE Hote_Id = " & Hote_Id
		If Not BDD.ExecuteSelect(sSQL, "Hote", dsCurrentNumCarte) Then Return False

		If dsCurrentNumCarte.Tables("Hote").Rows.Count > 0 Then
			' DBNull is read as 0, so a host without a card takes the same path as card 0.
			Dim iCurrentNumCarte As Integer = If(IsDBNull(dsCurrentNumCarte.Tables("Hote").Rows(0)("Hote_Carte")), 0, CInt(dsCurrentNumCarte.Tables("Hote").Rows(0)("Hote_Carte")))

			If iCurrentNumCarte <> 0 Then
				If iNewNumCarte = 0 Then

					'--- ON SUPPRIME LES MAINS ASSOCIEES
					sSQL = "  DELETE FROM BIO_Gabarit "
					sSQL += " WHERE Gabarit_Num = " & iCurrentNumCarte
					If Not BDD.ExecuteDelete(sSQL) Then Return False

				ElseIf iCurrentNumCarte <> iNewNumCarte Then

					'--- ON SUPPRIME L'ENREGISTREMENT QUI POURRAIT EXISTER
					sSQL = "  DELETE FROM BIO_Gabarit "
					' Any template already stored under the new number is deleted first, so the
					' renumbered rows are the only ones carrying it.
					sSQL += " WHERE Gabarit_Num = " & iNewNumCarte
					If Not BDD.ExecuteDelete(sSQL) Then Return False

					'--- ON DECLENCHE UNE SAUVEGARDE DES MAINS A CE NUMERO
					sSQL = "  UPDATE BIO_Gabarit "
					sSQL += " SET "
					sSQL += "   Gabarit_Num = " & iNewNumCarte & ","
					' A fresh save time with a Null Lecteur_LastSvg lets the moved template pass
					' both filters of Biometrie_Bdd_PreparerFichierGabaritsATransferer, so the
					' next propagation sends it to every reader restored before this change.
					sSQL += "   Gabarit_Date_Heure_Svg = now(),"
					sSQL += "   Lecteur_LastSvg = Null "
					sSQL += " WHERE Gabarit_Num = " & iCurrentNumCarte
					If Not BDD.ExecuteUpdate(sSQL) Then Return False
				End If
			End If
		End If

		Return True
	End Function

	''' <summary>
	''' Deletes the templates whose number is not the card of any host with a non-zero Hote_Carte.
	''' </summary>
	Public Shared Function NettoyerMainsPlusAttribuees() As Boolean
		Dim sSQL As String = "  DELETE FROM BIO_Gabarit "
		sSQL += " WHERE Gabarit_Num NOT IN (SELECT Hote_Carte FROM TSF_Hote WHERE Hote_Carte <> 0)"
		If Not BDD.ExecuteDelete(sSQL) Then Return False

		Return True
	End Function

	''' <summary>
	''' Sets Gabarit_SeuilRejet for one template and, as MajNumeroCarte does, refreshes its save
	''' time and clears Lecteur_LastSvg so the next propagation carries the change to the readers.
	''' </summary>
	Public Shared Function ModifierSeuilRejetIndividuel(ByVal iNumGabarit As Integer, ByVal iSeuilRejet As Integer) As Boolean
		Dim sSQL As String = " UPDATE BIO_Gabarit "
		sSQL += " SET "
		sSQL += "   Gabarit_SeuilRejet = " & iSeuilRejet & ","
		sSQL += "   Gabarit_Date_Heure_Svg = now(),"
		sSQL += "   Lecteur_LastSvg = Null "
		sSQL += " WHERE Gabarit_Num = " & iNumGabarit
		If Not BDD.ExecuteUpdate(sSQL) Then Return False

		Return True
	End Function

#Region "Utilitaires BDD"
	''' <summary>
	''' Returns the BIO_Lecteur id for the local IP, PIC and terminal. When no row matches, it
	''' inserts one with an id from NextId('BIO_Lecteur') and Null save and restore dates. Every
	''' call first sets the UseBiometrie parameter to 'True', and any failure returns -1 with
	''' ErrorMessage set, which every caller treats as an abort.
	''' </summary>
	Private Function Biometrie_Bdd_GetLecteurId(ByVal sIp As String, ByVal iPic As Integer, ByVal iBorne As Integer) As Integer
		Dim iLecteurId As Integer = -1

		Try
			Dim dsLecteurId As New DataSet
			Dim sSQL As String

			sSQL = "  UPDATE ZZZ_Parametre SET "
			sSQL += "   Parametre_Valeur = 'True' "
			sSQL += " WHERE Parametre_Nom = 'UseBiometrie' "
			If Not BDD.ExecuteUpdate(sSQL) Then
				_ErrorMessage = BDD.ErrorMessage
				Return -1
			End If

			sSQL = "  SELECT Lecteur_Id "
			sSQL += " FROM BIO_Lecteur "
			sSQL += " WHERE Lecteur_Ip = " & Conversion.Convert.ToTxtBDD(sIp)
			sSQL += "   AND Lecteur_Pic = " & iPic
			sSQL += "   AND Lecteur_Borne = " & iBorne
			If Not BDD.ExecuteSelect(sSQL, "Lecteur", dsLecteurId) Then
				_ErrorMessage = BDD.ErrorMessage
				Return -1
			End If

			If dsLecteurId.Tables("Lecteur").Rows.Count > 0 Then
				' If several rows match, the first one returned is used.
				iLecteurId = dsLecteurId.Tables("Lecteur").Rows(0)("Lecteur_Id")
			Else
				Dim dsNewIdLecteur As New DataSet

				If Not BDD.ExecuteStoredProcedure("SELECT NextId('BIO_Lecteur')", dsNewIdLecteur) Then
					_ErrorMessage = BDD.ErrorMessage
					Return -1
				End If

				' The new reader's Null dates make the COALESCE fallbacks in the transfer and
				' refresh queries apply, so its first propagation takes every eligible template.
				iLecteurId = dsNewIdLecteur.Tables(0).Rows(0)(0)

				sSQL = " INSERT INTO BIO_Lecteur "
				sSQL += " (Lecteur_Id, Lecteur_Ip, Lecteur_Pic, Lecteur_Borne, Lecteur_Lib, Lecteur_Date_Heure_Svg, Lecteur_Date_Heure_Restau) "
				sSQL += " VALUES ( "
				sSQL += iLecteurId & ","
				sSQL += Conversion.Convert.ToTxtBDD(sIp) & ","
				sSQL += iPic & ","
				sSQL += iBorne & ","
				sSQL += " 'Lecteur de biométrie',"
				sSQL += "Null,"
				sSQL += "Null)"
				If Not BDD.ExecuteInsert(sSQL) Then
					_ErrorMessage = BDD.ErrorMessage
					Return -1
				End If
			End If

			Return iLecteurId
		Catch ex As Exception
			_ErrorMessage = ex.Message
		End Try

		Return -1
	End Function

	''' <summary>
	''' Inserts each dump card that BIO_Gabarit does not yet hold, tagged with the reader id (Null
	''' for -1) and dateSvg. Cards already known are left for Biometrie_Bdd_ActualiserGabarits.
	''' Afterwards every template whose save time is older than a fixed cutoff is stamped with
	''' dateSvg.
	''' </summary>
	Private Function Biometrie_Bdd_AjouterGabaritsInconnus(ByVal iLecteurId As Integer, ByVal dsMainsXml As DataSet, ByVal dateSvg As Date) As Boolean
		Dim dsGabarits As New DataSet
		' Existing numbers are loaded once and matched in memory with DataTable.Select rather than
		' one query per card.
		If Not BDD.ExecuteSelect("SELECT Gabarit_Num FROM BIO_Gabarit", "Gabarits", dsGabarits) Then
			_ErrorMessage = BDD.ErrorMessage
			Return False
		End If

		Dim dRows() As DataRow = Nothing
		For Each drGabarit As DataRow In dsMainsXml.Tables(0).Rows

			'--- Si on connait déjà cette carte, on a pas à la prendre en compte
			'--- NOTA : En effet, de toute manière, ses valeurs prendront le pas 
			'---  de celles du lecteur que l'on traite sur la base 
			dRows = dsGabarits.Tables("Gabarits").Select("Gabarit_Num = " & drGabarit("Main_Id"))
			If dRows.Length = 0 Then
				If Not Biometrie_Bdd_InsertGabarit(CInt(drGabarit("Main_Id")), _
																		CStr(drGabarit("Main_Detail")), _
																		CInt(drGabarit("Main_Rejet")), _
																		CInt(drGabarit("Main_Authorite")), _
																		CInt(drGabarit("Main_TimeZone")), _
																		dateSvg, _
																		iLecteurId _
															) Then Return False
			End If
		Next

		Dim sSQL As String = " UPDATE BIO_Gabarit "
		sSQL += " SET "
		sSQL += "   Gabarit_Date_Heure_Svg = " & Conversion.Convert.ToDateBDD(dateSvg)
		sSQL += " WHERE Gabarit_Date_Heure_Svg < '2002-01-01' "
		If Not BDD.ExecuteUpdate(sSQL) Then
			_ErrorMessage = BDD.ErrorMessage
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Overwrites database templates from the dump only for cards whose holder's latest qualifying
	''' passage was at terminal iNumBorne. A qualifying passage is a journal entry of act
	''' TypeActe.GrandMenage with Journal_Passage_Ok true and bits 4096 and 8192 of Journal_Anomalie
	''' clear. It must also be no earlier than the reader's last save (a fixed floor if it never
	''' saved) and later than the template's own save time. Example: if a host's latest such passage
	''' was at terminal 2, a dump from terminal 3 leaves that card untouched.
	''' </summary>
	Private Function Biometrie_Bdd_ActualiserGabarits(ByVal iLecteurId As Integer, ByVal iNumBorne As Integer, ByVal dsMainsXml As DataSet, ByVal dateSvg As Date) As Boolean
		Dim sSQL As String = ""
		Dim dsMains As New DataSet
		Dim iValeurAnoMain As Integer = 4096
		Dim iValeurAnoMainDemandee As Integer = 8192

		sSQL = "  SELECT JournalResto_Borne, Gabarit_Num, Journal_Date_Heure_Action "
		sSQL += " FROM TSC_Journal "
		sSQL += "	INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id "
		sSQL += "	INNER JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id "
		sSQL += "   INNER JOIN BIO_Gabarit ON BIO_Gabarit.Gabarit_Num = TSF_Hote.Hote_Carte "
		sSQL += " WHERE Hote_Carte IS NOT NULL "
		sSQL += "   AND Hote_Carte > 0 "
		sSQL += "   AND JournalResto_Borne IS NOT NULL "
		sSQL += "   AND Journal_Date_Heure_Action > Gabarit_Date_Heure_Svg "
		' The row-value IN pairs each host with its maximum action time, so older passages at
		' other terminals cannot match.
		sSQL += "   AND (TSC_Journal.Hote_Id, Journal_Date_Heure_Action) IN "
		sSQL += "    ( "
		sSQL += "     SELECT TSC_Journal.Hote_Id, MAX(Journal_Date_Heure_Action) AS DernierPassage "
		sSQL += "     FROM TSC_Journal "
		sSQL += "	    INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id "
		sSQL += "	    INNER JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id "
		sSQL += "       INNER JOIN BIO_Gabarit ON BIO_Gabarit.Gabarit_Num = TSF_Hote.Hote_Carte "
		sSQL += "     WHERE TSC_Journal.Journal_Passage_Ok "
		sSQL += "	    AND TSC_Journal.Journal_Acte = " & TypeActe.GrandMenage
		' A Null Journal_Anomalie counts as clear, since the bitwise test alone would give Null
		' and drop the row.
		sSQL += "       AND ((Journal_Anomalie & " & iValeurAnoMain.ToString & ") = 0 OR Journal_Anomalie IS NULL) "
		sSQL += "       AND ((Journal_Anomalie & " & iValeurAnoMainDemandee.ToString & ") = 0 OR Journal_Anomalie IS NULL) "
		sSQL += "       AND TSC_Journal.Journal_Date_Heure_Action >= COALESCE((SELECT Lecteur_Date_Heure_Svg FROM BIO_Lecteur WHERE Lecteur_Id = " & iLecteurId & "), '2000-01-01 00:00:00'::timestamp) "
		sSQL += "       AND TSC_Journal.Journal_Date_Heure_Action > BIO_Gabarit.Gabarit_Date_Heure_Svg "
		sSQL += "     GROUP BY TSC_Journal.Hote_Id "
		sSQL += "    ) "
		If Not BDD.ExecuteSelect(sSQL, "DerniersPassages", dsMains) Then
			_ErrorMessage = BDD.ErrorMessage
			Return False
		End If

		' When no latest passage belongs to this terminal, the dump is not scanned at all.
		Dim dRowsForBorne() As DataRow = dsMains.Tables("DerniersPassages").Select("JournalResto_Borne = " & iNumBorne)
		If dRowsForBorne.Length > 0 Then
			For Each drGabarit As DataRow In dsMainsXml.Tables(0).Rows
				Try
					' An error inside the loop, such as a dump row lacking a Main_* column,
					' returns False with the method name in ErrorMessage.
					Dim dRows() As DataRow = dsMains.Tables("DerniersPassages").Select("JournalResto_Borne = " & iNumBorne & " AND Gabarit_Num = " & drGabarit("Main_Id"))
					If dRows.Length > 0 Then
						If Not Biometrie_Bdd_UpdateGabarit(CInt(drGabarit("Main_Id")), _
															CStr(drGabarit("Main_Detail")), _
															CInt(drGabarit("Main_Rejet")), _
															CInt(drGabarit("Main_Authorite")), _
															CInt(drGabarit("Main_TimeZone")), _
															dateSvg, _
															iLecteurId _
														) Then Return False
					End If
				Catch ex As Exception
					_ErrorMessage = "Erreur dans 'Biometrie_Bdd_ActualiserGabarits'." & Chr(13) & Chr(10) & ex.Message
					Return False
				End Try
			Next
		End If

		Return True
	End Function

	''' <summary>
	''' Builds the per-reader transfer file from templates saved after the reader's last restore
	''' (all of them if it was never restored) and from hosts outside outgoing divisions. Templates
	''' last saved from this reader are left out, and with bQueCellesSansLecteurLastSvg only those
	''' with a Null Lecteur_LastSvg qualify. Returns Nothing on error, "" when no row matches, else
	''' the path Gabarits_pour_lectID&lt;id&gt;.xml in the temp folder.
	''' </summary>
	Private Function Biometrie_Bdd_PreparerFichierGabaritsATransferer(ByVal iLecteurId As Integer, ByVal bQueCellesSansLecteurLastSvg As Boolean) As String
		Try
			Dim sSQL As String = ""
			Dim dsMains As New DataSet

			sSQL = "  SELECT Gabarit_Num AS Main_Id, "
			sSQL += "        Gabarit_Valeurs AS Main_Detail, "
			sSQL += "        Gabarit_SeuilRejet AS Main_Rejet, "
			sSQL += "        Gabarit_Droits AS Main_Authorite, "
			sSQL += "        Gabarit_TimeZone AS Main_TimeZone "
			sSQL += " FROM BIO_Gabarit "
			sSQL += "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Carte = BIO_Gabarit.Gabarit_Num "
			sSQL += "   LEFT JOIN TSF_Division ON TSF_Division.Division_Id = TSF_Hote.Division_Id "
			sSQL += " WHERE Gabarit_Date_Heure_Svg > COALESCE((SELECT Lecteur_Date_Heure_Restau FROM BIO_Lecteur WHERE Lecteur_Id = " & iLecteurId & "), '0001-01-01 00:00:00'::timestamp) "
			If bQueCellesSansLecteurLastSvg Then
				sSQL += "   AND Lecteur_LastSvg IS NULL "
			Else
				' Null is tested explicitly because in SQL a Null compared with <> is not true and
				' would drop the row.
				sSQL += "   AND (Lecteur_LastSvg IS NULL OR Lecteur_LastSvg <> " & iLecteurId & ") "
			End If
			sSQL += "   AND (TSF_Hote.Division_Id IS Null OR TSF_Division.Division_Sortante = False) "

			If Not BDD.ExecuteSelect(sSQL, "TSBiometrie", dsMains) Then
				_ErrorMessage = BDD.ErrorMessage
				Return Nothing
			End If

			If dsMains.Tables("TSBiometrie").Rows.Count = 0 Then Return ""

			Dim sFichier As String = Path.Combine(Path.GetTempPath, "Gabarits_pour_lectID" & iLecteurId & ".xml")
			If File.Exists(sFichier) Then File.Delete(sFichier)
			dsMains.WriteXml(sFichier)

			Return sFichier
		Catch ex As Exception
			_ErrorMessage = ex.Message
			Return Nothing
		End Try
	End Function

	''' <summary>
	''' Inserts a new template. sValeurs fills both Gabarit_Valeurs and Gabarit_Valeurs_Origine, and
	''' later updates leave the origine column alone, so it keeps the first values stored;
	''' iLecteurId -1 becomes Null in Lecteur_LastSvg.
	''' </summary>
	Private Function Biometrie_Bdd_InsertGabarit(ByVal iNum As Integer, ByVal sValeurs As String, ByVal iSeuilRejet As Integer, ByVal iDroits As Integer, ByVal iTimeZone As Integer, ByVal dateSvg As Date, ByVal iLecteurId As Integer) As Boolean
		Dim sSQL As String = " INSERT INTO BIO_Gabarit "
		sSQL += " (Gabarit_Num, Gabarit_Valeurs, Gabarit_Valeurs_Origine, Gabarit_SeuilRejet, Gabarit_Droits, Gabarit_TimeZone, Gabarit_Date_Heure_Svg, Lecteur_LastSvg) "
		sSQL += " VALUES ( "
		sSQL += iNum & ","
		sSQL += Conversion.Convert.ToTxtBDD(sValeurs) & ","
		sSQL += Conversion.Convert.ToTxtBDD(sValeurs) & ","
		sSQL += iSeuilRejet & ","
		sSQL += iDroits & ","
		sSQL += iTimeZone & ","
		sSQL += Conversion.Convert.ToDateBDD(dateSvg) & ","
		' IIf returns Object, so concatenation renders either the id digits or the literal Null.
		sSQL += IIf(iLecteurId = -1, "Null", iLecteurId) & ")"
		If Not BDD.ExecuteInsert(sSQL) Then
			_ErrorMessage = BDD.ErrorMessage
			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Overwrites the current values, threshold, Gabarit_Droits, time zone, save time and
	''' Lecteur_LastSvg of card iNum, leaving Gabarit_Valeurs_Origine unchanged.
	''' </summary>
	Private Function Biometrie_Bdd_UpdateGabarit(ByVal iNum As Integer, ByVal sValeurs As String, ByVal iSeuilRejet As Integer, ByVal iDroits As Integer, ByVal iTimeZone As Integer, ByVal dateSvg As Date, ByVal iLecteurId As Integer) As Boolean
		Dim sSQL As String = "  UPDATE BIO_Gabarit "
		sSQL += " SET "
		sSQL += "   Gabarit_Valeurs = " & Conversion.Convert.ToTxtBDD(sValeurs) & ","
		sSQL += "   Gabarit_SeuilRejet = " & iSeuilRejet & ","
		sSQL += "   Gabarit_Droits = " & iDroits & ","
		sSQL += "   Gabarit_TimeZone = " & iTimeZone & ","
		sSQL += "   Gabarit_Date_Heure_Svg = " & Conversion.Convert.ToDateBDD(dateSvg) & ","
		sSQL += "   Lecteur_LastSvg = " & IIf(iLecteurId = -1, "Null", iLecteurId)
		sSQL += " WHERE Gabarit_Num = " & iNum
		If Not BDD.ExecuteUpdate(sSQL) Then
			_ErrorMessage = BDD.ErrorMessage
			Return False
		End If

		Return True
	End Function
#End Region

#Region "Utilitaires de confort"
	Private Function Biometrie_CalculerScore(ByVal sValeurs1 As String, ByVal sValeurs2 As String) As Integer
		'---------------------------------------------------------------------------
		'   Renvoie le score de comparaison Brut (sans prise en compte du seuil de rejet)
		'   entre deux numéros de carte, le plus petit numéro est la meilleure correspondance
		'---------------------------------------------------------------------------
		'   PARAMETRES
		'   IN  sValeurs1        Valeurs Brutes du gabarit 1 (comparé)
		'   IN  sValeurs2        Valeurs Brutes du gabarit 2 (pour comparaison)
		'
		'   REQUETTES SQL ASSOCIEES        Aucune
		'---------------------------------------------------------------------------

		If IsValeursValides(sValeurs1) = False OrElse IsValeursValides(sValeurs2) = False Then Return 3000

		' Worked example: if each of the first eight fields differs by 3 and the ninth by 1, the
		' gaps give 8 × 9 = 72 plus (1 × 2)² = 4, and 76 \ 9 = 8. Either input failing
		' IsValeursValides scores 3000, and any gap beyond 50 scores 2222. At least nine
		' comma-separated byte values are needed.
		Dim sVal1() As String = sValeurs1.Split(CChar(","))
		Dim sVal2() As String = sValeurs2.Split(CChar(","))
		Dim iCalcul As Integer = 0
		Dim iEcart As Integer
		Dim bVal1 As Byte : Dim bVal2 As Byte

		' Only the first nine fields are compared; the ninth gap is doubled before the ±50 check,
		' so a raw gap of 26 there already exceeds it.
		For i As Integer = 0 To 8
			bVal1 = CByte(sVal1(i))
			bVal2 = CByte(sVal2(i))

			If bVal1 < 32 OrElse bVal1 > 224 Then
				bVal1 = CByte(bVal1 + 64)
				bVal2 = CByte(bVal2 + 64)
			End If

			' Calcul diff
			iEcart = CInt(bVal2) - CInt(bVal1)

			' Traitement spécial pour le 9ème octet
			If i = 8 Then iEcart *= 2

			' Contrôle les infinités ... >± 50
			If Math.Abs(iEcart) <= 50 Then
				iCalcul += iEcart * iEcart
			Else
				Return 2222
			End If
		Next

		Return (iCalcul \ 9)
	End Function

	''' <summary>
	''' Dumps the reader to sCheminSauvegarde with -svg. The path is wrapped in quotes because the
	''' generated file names contain spaces, and the launch pattern uses a two-minute limit.
	''' </summary>
	Private Function Exec_SauvegarderBiometrie(ByVal iPIC As Integer, ByVal sCheminSauvegarde As String) As Boolean
		Dim bReussi As Boolean = False

		Try
			Dim sApp As String = AppDir & "\BIN\TSBiometrie.exe"
			Dim sArguments As String = " -com " & _PortCom & " -pic " & iPIC & " -svg " & Chr(34) & sCheminSauvegarde & Chr(34)

			Using pApp As Process = Process.Start(sApp, sArguments)

				Dim dateDebut As Date = Now
				Dim iDelaiMaxEnMsec As Integer = 120000

				While (Now - dateDebut).TotalMilliseconds < iDelaiMaxEnMsec
					Application.DoEvents()
					If pApp.HasExited Then Exit While
				End While

				If Not pApp.HasExited Then
					pApp.Kill()
					bReussi = False
				Else
					bReussi = (pApp.ExitCode = 0)
				End If
			End Using

		Catch ex As Exception
		End Try

		Thread.Sleep(2000)

		Return bReussi
	End Function

	''' <summary>
	''' Uses -restauMpm with the quoted file path and a twenty-minute limit (1200000 ms).
	''' </summary>
	Private Function Exec_PropagerMainsBiometrie(ByVal iPIC As Integer, ByVal sFichierMains As String) As Boolean
		Dim bReussi As Boolean = False

		Try
			Dim sApp As String = AppDir & "\BIN\TSBiometrie.exe"
			Dim sArguments As String = " -com " & _PortCom & " -pic " & iPIC & " -restauMpm " & Chr(34) & sFichierMains & Chr(34)

			Using pApp As Process = Process.Start(sApp, sArguments)

				Dim dateDebut As Date = Now
				Dim iDelaiMaxEnMsec As Integer = 1200000

				While (Now - dateDebut).TotalMilliseconds < iDelaiMaxEnMsec
					Application.DoEvents()
					If pApp.HasExited Then Exit While
				End While

				If Not pApp.HasExited Then
					pApp.Kill()
					bReussi = False
				Else
					bReussi = (pApp.ExitCode = 0)
				End If
			End Using

		Catch ex As Exception
		End Try

		Thread.Sleep(2000)

		Return bReussi
	End Function

	''' <summary>
	''' Uses -restauBloc with the quoted file path and a ten-minute limit.
	''' </summary>
	Private Function Exec_RestaurerMainsBiometrie(ByVal iPIC As Integer, ByVal sFichierMains As String) As Boolean
		Dim bReussi As Boolean = False

		Try
			Dim sApp As String = AppDir & "\BIN\TSBiometrie.exe"
			Dim sArguments As String = " -com " & _PortCom & " -pic " & iPIC & " -restauBloc " & Chr(34) & sFichierMains & Chr(34)

			Using pApp As Process = Process.Start(sApp, sArguments)

				Dim dateDebut As Date = Now
				Dim iDelaiMaxEnMsec As Integer = 600000 '10 min

				While (Now - dateDebut).TotalMilliseconds < iDelaiMaxEnMsec
					Application.DoEvents()
					If pApp.HasExited Then Exit While
				End While

				If Not pApp.HasExited Then
					pApp.Kill()
					bReussi = False
				Else
					bReussi = (pApp.ExitCode = 0)
				End If
			End Using

		Catch ex As Exception
		End Try

		Thread.Sleep(2000)

		Return bReussi
	End Function

	''' <summary>
	''' Uses -enroll iMain with a two-minute limit; unlike the other launchers, it returns at once
	''' on timeout and has no two-second pause afterwards.
	''' </summary>
	Private Function Exec_EnrollerMainBiometrie(ByVal iPIC As Integer, ByVal iMain As Integer) As Boolean
		Dim bReussi As Boolean = False

		Try
			Dim sApp As String = AppDir & "\BIN\TSBiometrie.exe"
			Dim sArguments As String = " -com " & _PortCom & " -pic " & iPIC & " -enroll " & iMain

			Using pApp As Process = Process.Start(sApp, sArguments)

				Dim dateDebut As Date = Now
				Dim iDelaiMaxEnMsec As Integer = 120000

				While (Now - dateDebut).TotalMilliseconds < iDelaiMaxEnMsec
					Application.DoEvents()
					If pApp.HasExited Then Exit While
				End While

				If Not pApp.HasExited Then
					pApp.Kill()
					Return False
				Else
					bReussi = (pApp.ExitCode = 0)
				End If
			End Using

		Catch ex As Exception
		End Try

		Return bReussi
	End Function

	''' <summary>
	''' Returns False only when the second field equals 255 and the first is at least 250; the input
	''' needs at least two numeric comma-separated fields, otherwise the indexer or CDbl throws.
	''' </summary>
	Private Function IsValeursValides(ByVal sValeurs As String) As Boolean
		Dim sVal() As String = sValeurs.Split(CChar(","))
		If CDbl(sVal(1)) = 255 AndAlso CDbl(sVal(0)) >= 250 Then Return False
		Return True
	End Function
#End Region

End Class
