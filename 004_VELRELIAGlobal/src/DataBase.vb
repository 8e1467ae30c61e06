' Backs up the PostgreSQL database to a file under the application's Temp folder by running an
' external tool, and brings an older schema up to the current version. UpgradeDataBase drives the
' process: it saves a backup first, then runs the numbered upgrade steps, then a batch of import
' functions, then removes duplicate indexes. Every step shares the single connection held in
' VELRELIA.Global.Variables.BDD, opening it, working inside a transaction and closing it again
' before the next step runs. The smaller helpers build SQL text by concatenation, using ToTxtBDD
' to turn values into SQL literals.
Option Strict Off
Option Explicit On

Partial Public Class DataBase

    ''' <summary>
    ''' Returns the full path of the backup file and throws when the tool exits with a nonzero code.
    ''' For example, the name "base_V5" gives AppDir\Temp\base_V5.backup.
    ''' </summary>
    Public Shared Function SaveBDDDansTemp(Optional ByVal sNomSansExtension As String = Nothing) As String
        ' Créer le répertoire Temp si besoin
        If Not System.IO.Directory.Exists(VELRELIA.Global.Variables.AppDir & "\Temp") Then
            System.IO.Directory.CreateDirectory(VELRELIA.Global.Variables.AppDir & "\Temp")
        End If

        ' In VB a string compared with Nothing also equals the empty string, so an empty name gets
        ' this default too. The timestamp uses underscores instead of colons, which Windows file
        ' names do not allow.
        If sNomSansExtension = Nothing Then sNomSansExtension = Application.ProductName & Now.ToString("yyyy-MM-dd_HH_mm_ss")

        Dim sNomComplet As String = VELRELIA.Global.Variables.AppDir & "\Temp\" & sNomSansExtension & ".backup"

        ' The main form may not exist yet, for example during startup, so the status message is
        ' set only when it does.
        If Not (VELRELIA.Global.Variables.fMain Is Nothing) Then VELRELIA.Global.Variables.fMain.SetStatusMessage("Sauvegarde de la base en cours...")

        Dim pSave As New Process
        Dim pSaveSI As New ProcessStartInfo

        Dim sNomBase As String = GlobalInit.GetDBName()

        pSaveSI.FileName = Variables.AppDir & "\BIN\SauveTS.exe"

        ' The file path is quoted because AppDir may contain spaces. The host and database name
        ' are passed unquoted.
        pSaveSI.Arguments = "-save" _
                          & " -h " & VELRELIA.Global.Variables.IpBDD _
                          & " -p " & VELRELIA.Global.Variables.PortBDD _
                          & " -u postgres" _
                          & " -f """ & sNomComplet & """" _
                          & " -d " & sNomBase

        pSave.StartInfo = pSaveSI
        pSave.Start()
        ' WaitForExit blocks the calling thread until the tool finishes. ExitCode must be read
        ' before Dispose, because the process information is released afterwards.
        pSave.WaitForExit()
        Dim nCodeSortie As Integer = pSave.ExitCode
        pSave.Dispose()

        If Not (VELRELIA.Global.Variables.fMain Is Nothing) Then VELRELIA.Global.Variables.fMain.SetStatusMessage("")

        ' The status message is cleared before the exception is thrown, so a failure does not
        ' leave "Sauvegarde en cours" on screen.
        If nCodeSortie <> 0 Then Throw New Exception("La sauvegarde de la base a échoué.")

        Return sNomComplet
    End Function

    ''' <summary>
    ''' Version is the schema number the database is at now. Returns True only when the backup,
    ''' every applicable step, the import batch and the index cleanup all succeed.
    ''' </summary>
    Public Shared Function UpgradeDataBase(ByVal Version As Integer) As Boolean
        Dim Ret As Boolean = False

        System.Windows.Forms.Cursor.Current = System.Windows.Forms.Cursors.WaitCursor

        Dim fp As New VELRELIA.Message.frmPopupTray
        fp.PopupTitle = "TURBO-Self : Mise à jour de la base de données"
        fp.TimeBeforeClose = 0
        fp.DisplayMode = VELRELIA.Message.PopupTrayDisplayMode.OnTopInEvidence
        fp.PopupText = "Sauvegarde en cours." & vbCrLf & vbCrLf & "Veuillez patienter ..."
        fp.Show()

        ' SauverBDD turns any backup error into False, so a failed backup stops the upgrade before
        ' any schema change is made.
        If Not SauverBDD(Version) Then
            ' Déjà traité dans SauverBDD
            GoTo SortieFonction
        End If

        fp.PopupText = "Adaptation de votre base de données à" & vbCrLf & "la nouvelle version de TURBO-Self." & vbCrLf & vbCrLf & "Veuillez patienter ..."

        '3.8.1
        If Version < 2 AndAlso Not UpgradeV2() Then GoTo SortieFonction
        ' Each step runs only when the starting version is below its number, in ascending order.
        ' For example, Version 5 runs UpgradeV6 through UpgradeV57. The first failure stops the
        ' chain, and steps already committed stay applied. A new step must be appended after
        ' UpgradeV57.
        ' Steps V3-V20, V22-V29, V32-V33 and V37-V53 were never shipped: their calls are left out.

        'PARTIE POUR IMPORTER DES MAJ eSMS
        If Version < 21 AndAlso Not UpgradeV21() Then GoTo SortieFonction


        If Version < 30 AndAlso Not UpgradeV30() Then GoTo SortieFonction
        If Version < 31 AndAlso Not UpgradeV31() Then GoTo SortieFonction
        If Version < 34 AndAlso Not UpgradeV34() Then GoTo SortieFonction
        If Version < 35 AndAlso Not UpgradeV35() Then GoTo SortieFonction
        If Version < 36 AndAlso Not UpgradeV36() Then GoTo SortieFonction
        If Version < 54 AndAlso Not UpgradeV54() Then GoTo SortieFonction

        If Version < 55 AndAlso Not UpgradeV55() Then GoTo SortieFonction
        If Version < 56 AndAlso Not UpgradeV56() Then GoTo SortieFonction
        If Version < 57 AndAlso Not UpgradeV57() Then GoTo SortieFonction


        ' The seven BaguetteMagique calls run inside the transaction opened here, which is
        ' committed only after the last one succeeds.
        If Not VELRELIA.Global.Variables.BDD.Open() Then GoTo SortieFonction
        ' If the transaction cannot start, the connection is closed here, because the rollback at
        ' the label only acts while the connection is open.
        If Not VELRELIA.Global.Variables.BDD.BeginTransaction(False) Then VELRELIA.Global.Variables.BDD.Close() : GoTo SortieFonction

        If Not BaguetteMagique.Maj_Function_DeleteTablesDistantes() Then GoTo SortieFonction
        If Not BaguetteMagique.Maj_Function_ImportTables1() Then GoTo SortieFonction
        If Not BaguetteMagique.Maj_Function_ImportTables2() Then GoTo SortieFonction
        If Not BaguetteMagique.Maj_Function_ImportTables3() Then GoTo SortieFonction
        If Not BaguetteMagique.Maj_Function_ImportTables4() Then GoTo SortieFonction
        If Not BaguetteMagique.Maj_Function_ImportTables5() Then GoTo SortieFonction
        If Not BaguetteMagique.Maj_Function_ImportTables6() Then GoTo SortieFonction

        If Not VELRELIA.Global.Variables.BDD.CommitTransaction() Then GoTo SortieFonction
        If Not VELRELIA.Global.Variables.BDD.Close() Then GoTo SortieFonction

        'Il faut enlever les index en double ( dû à la fonction ci-dessus)
        If Not SupprimerIndexEnDouble() Then GoTo SortieFonction

        Ret = True

' Every GoTo lands here, so the cursor is reset and the popup is closed. A step that failed
' with its transaction open is rolled back and its connection closed.
SortieFonction:
        ' The rollback runs only on failure while the connection is still open. A step that closed
        ' its connection before failing is not rolled back here.
        If Not Ret AndAlso VELRELIA.Global.Variables.BDD.IsOpen Then VELRELIA.Global.Variables.BDD.RollbackTransaction(False) : VELRELIA.Global.Variables.BDD.Close()
        System.Windows.Forms.Cursor.Current = Cursors.Default
        fp.Close()
        Return Ret
    End Function

    ''' <summary>
    ''' Copies the SMTP settings read from ConfigTS into rows of ZZZ_Parametre, sending one batch of
    ''' UPDATE statements. Exceptions are swallowed and the update result is ignored, so this never
    ''' interrupts its caller.
    ''' </summary>
    Private Shared Sub RepriseSMTP()
        Try
            Dim sServeur As String = VELRELIA.Global.Variables.ConfigTS.Value("sSMTPServeur", String.Empty)
            Dim nPort As Integer = VELRELIA.Global.Variables.ConfigTS.Value("sSMTPPort", 25)
            Dim bLoginRequis As Boolean = VELRELIA.Global.Variables.ConfigTS.Value("bLoginRequis", False)
            Dim sLogin As String = VELRELIA.Global.Variables.ConfigTS.Value("sMailLogin", String.Empty)
            Dim sPwd As String = VELRELIA.Global.Variables.ConfigTS.Value("sMailPwd", String.Empty)
            Dim bSMTPSSL As Boolean = VELRELIA.Global.Variables.ConfigTS.Value("bMailSsl", False)

            ' MailSortant is built as bit flags: HoteInfos_Mail1 adds 1, HoteInfos_Mail2 adds 2
            ' and HoteInfos_Mail2_Bis adds 4. A key that is missing reads as -1 and adds nothing.
            ' For example, with Mail1 and Mail2_Bis set, the value is 5.
            Dim nMailSortant As Integer = 0
            Dim nTemp As Integer = VELRELIA.Global.Variables.ConfigTS.Value("HoteInfos_Mail1", -1)
            If nTemp <> -1 Then nMailSortant += 1
            nTemp = VELRELIA.Global.Variables.ConfigTS.Value("HoteInfos_Mail2", -1)
            If nTemp <> -1 Then nMailSortant += 2
            nTemp = VELRELIA.Global.Variables.ConfigTS.Value("HoteInfos_Mail2_Bis", -1)
            If nTemp <> -1 Then nMailSortant += 4

            ' Each statement is an UPDATE only, so a parameter whose Parametre_Nom row does not
            ' exist is not written.
            Dim sUpdate As String = " UPDATE ZZZ_Parametre SET "
            sUpdate &= " Parametre_Valeur = " & VELRELIA.Conversion.Convert.ToTxtBDD(sServeur)
            sUpdate &= "   WHERE Parametre_Nom = 'SmtpServeur';" & vbCrLf

            sUpdate &= " UPDATE ZZZ_Parametre SET "
            sUpdate &= " Parametre_Valeur = " & VELRELIA.Conversion.Convert.ToTxtBDD(nPort)
            sUpdate &= "   WHERE Parametre_Nom = 'SmtpPort';" & vbCrLf

            sUpdate &= " UPDATE ZZZ_Parametre SET "
            sUpdate &= " Parametre_Valeur = " & VELRELIA.Conversion.Convert.ToTxtBDD(bLoginRequis)
            sUpdate &= "   WHERE Parametre_Nom = 'SmtpLoginRequis';" & vbCrLf

            sUpdate &= " UPDATE ZZZ_Parametre SET "
            sUpdate &= " Parametre_Valeur = " & VELRELIA.Conversion.Convert.ToTxtBDD(sLogin)
            sUpdate &= "   WHERE Parametre_Nom = 'SmtpLogin';" & vbCrLf

            sUpdate &= " UPDATE ZZZ_Parametre SET "
            sUpdate &= " Parametre_Valeur = " & VELRELIA.Conversion.Convert.ToTxtBDD(sPwd)
            sUpdate &= "   WHERE Parametre_Nom = 'SmtpPwd';" & vbCrLf

            sUpdate &= " UPDATE ZZZ_Parametre SET "
            sUpdate &= " Parametre_Valeur = " & VELRELIA.Conversion.Convert.ToTxtBDD(bSMTPSSL)
            sUpdate &= "   WHERE Parametre_Nom = 'SmtpPwdSecure';" & vbCrLf

            sUpdate &= " UPDATE ZZZ_Parametre SET "
            sUpdate &= " Parametre_Valeur = " & VELRELIA.Conversion.Convert.ToTxtBDD(nMailSortant)
            sUpdate &= "   WHERE Parametre_Nom = 'MailSortant';" & vbCrLf

            If Not VELRELIA.Global.Variables.BDD.ExecuteUpdate(sUpdate, False) Then
                ' Je le fait mais je m'en fout si ça plante ou pas
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Names the backup after the database and the starting version. For example, Version 30 gives
    ''' &lt;base&gt;_V30.backup. Returns False on any exception, including the nonzero-exit
    ''' exception thrown by SaveBDDDansTemp.
    ''' </summary>
    Private Shared Function SauverBDD(ByVal Version As Integer) As Boolean
        Try
            Dim sNomBase As String = GlobalInit.GetDBName()
            SaveBDDDansTemp(sNomBase & "_V" & Version)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Returns True both when the column was dropped and when it does not exist, and False only
    ''' when a query fails. Names are compared with LOWER, so a mixed-case argument matches
    ''' PostgreSQL's lowercase-folded names. The unquoted ALTER TABLE is folded the same way.
    ''' </summary>
    Private Shared Function SupprimerColonneSiExistante(ByVal sTable As String, ByVal sColonne As String) As Boolean
        Dim dtColonneASupprimer As New DataSet
        Dim sSQL As String = "  SELECT COLUMN_NAME"
        sSQL &= " FROM INFORMATION_SCHEMA.COLUMNS"
        sSQL &= " WHERE TABLE_SCHEMA = 'public'"
        sSQL &= "   AND LOWER(TABLE_NAME) = LOWER(" & VELRELIA.Conversion.Convert.ToTxtBDD(sTable) & ")"
        sSQL &= "   AND LOWER(COLUMN_NAME) = LOWER(" & VELRELIA.Conversion.Convert.ToTxtBDD(sColonne) & ")"
        If Not VELRELIA.Global.Variables.BDD.ExecuteSelect(sSQL, "ColonneASupprimer", dtColonneASupprimer) Then
            Return False
        Else
            If dtColonneASupprimer.Tables("ColonneASupprimer").Rows.Count > 0 Then
                sSQL = " ALTER TABLE " & sTable & " DROP COLUMN " & sColonne & ";" & vbCrLf
                If Not VELRELIA.Global.Variables.BDD.ExecuteCommand(sSQL) Then
                    Return False
                End If
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Two public indexes count as duplicates when they are on the same table and their definitions
    ''' match from four characters after "USING btree (". That compares the tail of the definition
    ''' after the index name, so a UNIQUE and a plain index on the same columns fall in the same
    ''' group. A definition without that text gives POSITION 0, so the substring keeps the index
    ''' name, and such an index is never grouped.
    ''' </summary>
    Private Shared Function SupprimerIndexEnDouble() As Boolean
        If Not VELRELIA.Global.Variables.BDD.Open() Then Return False
        If Not VELRELIA.Global.Variables.BDD.BeginTransaction(False) Then Return False

        Dim ds As New DataSet
        Dim sSQL As String = "  SELECT i.indexname "
        sSQL &= " FROM pg_indexes i"
        sSQL &= "   INNER JOIN pg_stat_user_indexes s ON s.indexrelname = i.indexname"
        sSQL &= " WHERE i.schemaname = 'public'"
        sSQL &= "   AND (i.tablename, substring(i.indexdef from POSITION('USING btree (' IN i.indexdef) + 4))"
        sSQL &= "       IN"
        sSQL &= "       ( SELECT tablename, substring(indexdef from POSITION('USING btree (' IN indexdef) + 4)"
        sSQL &= "         FROM pg_indexes"
        sSQL &= "         WHERE schemaname = 'public'"
        sSQL &= "         GROUP BY tablename, substring(indexdef from POSITION('USING btree (' IN indexdef) + 4)"
        sSQL &= "         HAVING COUNT(*) > 1"
        sSQL &= "       )"
        ' Indexes that back a constraint, such as primary keys and unique constraints, are left
        ' out because PostgreSQL refuses DROP INDEX on them. In a duplicate group with no such
        ' index, the index with the smallest name is kept.
        sSQL &= "   AND i.indexname NOT IN (SELECT conname FROM pg_constraint)"
        ' In a group where one index backs a constraint, that index survives and all the others
        ' are dropped. Example: idx_a and idx_b, both btree (col) on table t with no constraint,
        ' are grouped; idx_a is kept and idx_b is dropped.
        sSQL &= "   AND i.indexname NOT IN"
        sSQL &= "       ( SELECT MIN(indexname)"
        sSQL &= "         FROM pg_indexes"
        sSQL &= "         WHERE schemaname = 'public'"
        sSQL &= "         GROUP BY tablename, substring(indexdef from POSITION('USING btree (' IN indexdef) + 4)"
        sSQL &= "         HAVING bool_and(indexname NOT IN (SELECT conname FROM pg_constraint))"
        sSQL &= "       )"
        If Not VELRELIA.Global.Variables.BDD.ExecuteSelect(sSQL, "IndexASupprimer", ds, False) Then
            Return False
        End If

        Dim dr As DataRow
        ' Each DROP INDEX runs in one transaction, and the commit happens only after all of them
        ' succeed.
        For Each dr In ds.Tables("IndexASupprimer").Rows
            If Not VELRELIA.Global.Variables.BDD.ExecuteCommand("DROP INDEX " & dr("indexname"), False) Then
                Return False
            End If
        Next

        If Not VELRELIA.Global.Variables.BDD.CommitTransaction Then Return False
        If Not VELRELIA.Global.Variables.BDD.Close() Then Return False
        Return True
    End Function

    ''' <summary>
    ''' Recreates the HoteCentrale view, adds HoteRib_Cmc7 and sets VersionBDD to '2'. All three
    ''' changes run in one transaction, so the version number is recorded only if every change
    ''' commits.
    ''' </summary>
    Private Shared Function UpgradeV2() As Boolean
        ' aout 2013
        If Not VELRELIA.Global.Variables.BDD.Open() Then Return False
        If Not VELRELIA.Global.Variables.BDD.BeginTransaction(False) Then Return False

        ' The view is dropped first because PostgreSQL's CREATE OR REPLACE VIEW cannot change the
        ' column list of an existing view. If the view is absent, this statement fails and the
        ' step returns False.
        Dim req As String = "DROP VIEW HoteCentrale "
        If Not VELRELIA.Global.Variables.BDD.ExecuteCommand(req, False) Then Return False

        req = "CREATE OR REPLACE VIEW HoteCentrale AS " & vbCrLf
        req = req & vbTab & "SELECT TSF_Hote.Hote_Carte, TSF_Hote.Hote_Carte2, TSF_Hote.Hote_Carte_Codee, TSF_Hote.Hote_Id, " & vbCrLf
        req = req & vbTab & vbTab & "TSF_Hote.Hote_Elecom, TSF_Hote.Hote_Elenom, TSF_Hote.Hote_Elepre, TSF_Hote.Hote_Mode, " & vbCrLf
        req = req & vbTab & vbTab & "TSF_Hote.Hote_Carte_Pass, TSF_Hote.Hote_Cas_Particulier, TSF_Hote.Hote_Naissance, TSF_Hote.Hote_Fiche_Bloque, TSF_Hote.Hote_Supprime, TSF_Hote.Hote_Cache, " & vbCrLf
        req = req & vbTab & vbTab & "TSF_Regime.Regime_Id, TSF_Regime.Regime_Lib, " & vbCrLf
        req = req & vbTab & vbTab & "TSF_Division.Division_Lib, " & vbCrLf
        req = req & vbTab & vbTab & "TSF_Etab.Etab_Id, TSF_Etab.Etab_Nom, " & vbCrLf
        req = req & vbTab & vbTab & "TSF_HoteProfil.HoteProfil_Reserve, TSF_HoteProfil.HoteProfil_General, TSF_HoteProfil.HoteProfil_Acces, TSF_HoteProfil.HoteProfil_Self, TSF_HoteProfil.HoteProfil_Forfait_Module, TSF_HoteProfil.HoteProfil_Cafeteria, TSF_HoteProfil.Config_Id " & vbCrLf
        req = req & vbTab & "FROM TSF_Hote " & vbCrLf
        req = req & vbTab & "LEFT JOIN TSF_Regime ON TSF_Hote.Regime_Id = TSF_Regime.Regime_Id " & vbCrLf
        req = req & vbTab & "LEFT JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id " & vbCrLf
        ' This is an inner join, unlike the other three, so a host without a matching TSF_Etab row
        ' does not appear in the view.
        req = req & vbTab & "JOIN TSF_Etab ON TSF_Hote.Etab_Id = TSF_Etab.Etab_Id " & vbCrLf
        req = req & vbTab & "LEFT JOIN TSF_HoteProfil ON TSF_Hote.Hote_Id = TSF_HoteProfil.Hote_Id "
        If Not VELRELIA.Global.Variables.BDD.ExecuteCommand(req, False) Then Return False

        req = "ALTER TABLE TSC_HoteRib " & vbCrLf
        req = req & "ADD COLUMN HoteRib_Cmc7 bool DEFAULT false "
        If Not VELRELIA.Global.Variables.BDD.ExecuteCommand(req, False) Then Return False

        req = "UPDATE ZZZ_Parametre "
        req = req & "SET "
        req = req & vbTab & "Parametre_Valeur = '2' "
        req = req & "WHERE Parametre_Nom = 'VersionBDD' "
        ' Writing the version inside the same transaction lets the next run of UpgradeDataBase
        ' skip this step once it has committed.
        If Not VELRELIA.Global.Variables.BDD.ExecuteUpdate(req, False) Then Return False

        If Not VELRELIA.Global.Variables.BDD.CommitTransaction() Then Return False
        If Not VELRELIA.Global.Variables.BDD.Close() Then Return False

        Return True
    End Function

End Class
