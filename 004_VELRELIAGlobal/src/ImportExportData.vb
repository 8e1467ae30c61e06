' Keeps a local database (BDD) and a central server database (BDDServeur) in step in both
' directions. ExportData pushes rows flagged as local, meaning journal entries with their
' restaurant, reservation and photocopy links, reservations, late arrivals and access passages, to
' the server under new server ids, then clears their local flag. ImportData has the local database
' pull server tables through a chain of stored procedures that each receive a connection string to
' the server, all inside one local transaction. Both directions first require VerifVersion to
' accept the server's stored version. Export is guarded by a timestamp row in the server's
' ZZZ_Parametre table, which acts as a lock that goes stale after 30 minutes.
Imports VELRELIA.IO

Public Class ImportExportData
    ''' <summary>
    ''' SQL text used for Journal_Piece in the next journal insert: "Null" for a row without a
    ''' piece, otherwise the value returned by the server's NextValeur. It is Shared and is not
    ''' reset per row, so rows that share a local piece reuse the server value fetched for the first
    ''' of them.
    ''' </summary>
    Shared sRefRepasSelf As String
    ''' <summary>
    ''' Returns True when there is nothing to send or when every export step succeeds. It returns
    ''' False on a version mismatch, a connection failure, a step failure, or when another export
    ''' holds the lock.
    ''' </summary>
    Public Shared Function ExportData() As Boolean
        ' Returns before the version check, the lock and any server connection when no local table
        ' has a flagged row.
        If Not HasLocalDataToExport() Then
            Return True
        End If
        ExportData = False

        'TFS 9860 - URGENT : Dernière version 4.2.x non déployée sur serveur
        If Not VerifVersion() Then
            ExportData = False

        ElseIf Not BDDServeur.Open() Then
            ExportData = False
        Else
            ' Another export set the lock less than 30 minutes ago. Jumping to Fin returns False
            ' and skips SetSynchroEnCours(False), so the other run's lock is left in place.
            If IsSynchroEnCours() Then GoTo Fin
            ' Writes the current timestamp into the lock row before any data moves, so a
            ' concurrent caller's IsSynchroEnCours returns True.
            SetSynchroEnCours(True)
            ' The ElseIf chain runs the exports in a fixed order and stops at the first one that
            ' fails. Each export commits its own transactions, so exports that ran before the
            ' failure stay committed. The journal export comes first because it also sends the
            ' reservation passages linked to journals and clears their local flag, which keeps
            ' ExportDataReservation from sending them a second time.
            If Not BDD.Open Then
                ExportData = False
            ElseIf Not ExportDataJournal() Then
                ExportData = False
            ElseIf Not ExportDataReservation() Then
                ExportData = False
            ElseIf Not ExportDataRetard() Then
                ExportData = False
            ElseIf Not ExportDataAcces() Then
                ExportData = False
            Else
                ExportData = True
            End If
        End If
        ' Clears the lock row on every path that reaches this line, whether the steps succeeded or
        ' failed.
        SetSynchroEnCours(False)
Fin:
        ' Closes each connection only if it is still open, since the early branches may never have
        ' opened one.
        If BDDServeur.IsOpen Then BDDServeur.Close()
        If BDD.IsOpen Then BDD.Close()
    End Function


    ''' <summary>
    ''' sAppliPicUsed is a comma-separated list of application numbers. It selects which account
    ''' lists and aid flag reach the stored procedures. Returns True only when every required
    ''' procedure succeeds and the local commit and close succeed; every other outcome goes through
    ''' the rollback at Fin.
    ''' </summary>
    Public Shared Function ImportData(ByVal sAppliPicUsed As String) As Boolean
        Dim bIsAnimationUsed As Boolean
        ImportData = False
        ' Refreshes the in-memory ListAppli from the server first, because the activation checks
        ' further down read from it.
        If Not UpdateApplisLocale() Then
            FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "Erreur UpdateApplisLocale")
            ImportData = False
            'TFS 9860 - URGENT : Dernière version 4.2.x non déployée sur serveur
        ElseIf Not VerifVersion() Then
            ImportData = False
        Else

            Dim dDateCreationCompteDebut As Date
            Dim dDateCreationCompteFin As Date
            Dim sAnneeScolaire As String
            Dim sListCompteAffect As String
            Dim sDbName As String = GlobalInit.GetDBName()
            ' Builds a quoted keyword/value connection string to the server database from the
            ' network settings and the stored password. It is embedded as a literal argument in
            ' each ImportTables call, so the local database makes the connection to the server
            ' itself.
            Dim sPostgresqlLink As String = "'hostaddr=" & Variables.ConfigIPK.Value("sIpReseau") & " port=" & Variables.ConfigIPK.Value("iPortIpReseau") & " dbname=" & sDbName & " user=postgres password=" & CStr(ConfigTS.Value("sPwdBDD", "")) & "'"

            ' One local transaction wraps the delete and every import, so any failure rolls back
            ' to the data that was present before the call.
            If Not BDD.Open Then
                ImportData = False
            ElseIf Not BDD.BeginTransaction() Then
                ImportData = False
            Else

                ' The trigger stays disabled through the delete and ImportTables1 to 4, and is
                ' switched back on before ImportTables5.
                EnableTrigger("maj_solde_trigger", False)

                ' Clears the local copies of the server tables before they are imported again.
                If Not BDD.ExecuteStoredProcedure("DeleteTablesDistantes") Then
                    FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "DeleteTablesDistantes : " & BDD.ErrorMessage)
                    ImportData = False
                Else
                    FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "DeleteTablesDistantes OK")

                    'Import des donnees
                    sAnneeScolaire = GetAnneeScolaire(Now)
                    ' ImportTables1 is scoped to the current school year string returned by
                    ' GetAnneeScolaire.
                    If Not BDD.ExecuteStoredProcedure("ImportTables1(" & sPostgresqlLink & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(sAnneeScolaire) & ")") Then
                        FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables1 : " & BDD.ErrorMessage)
                        ImportData = False
                    Else
                        FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables1 OK")
                        If Not BDD.ExecuteStoredProcedure("ImportTables2(" & sPostgresqlLink & ")") Then
                            FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables2 : " & BDD.ErrorMessage)
                            ImportData = False
                        Else
                            FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables2 OK")
                            ' Takes the text before the first "/" as the starting year, so the
                            ' year string must contain a slash. For example, a year string
                            ' starting with Y gives a creation window from 1 September of Y to 31
                            ' August of Y+1.
                            Dim iAnneeDebutScolaire As Integer = CType(sAnneeScolaire.Substring(0, sAnneeScolaire.IndexOf("/")), Integer)
                            dDateCreationCompteDebut = New Date(iAnneeDebutScolaire, 9, 1)
                            dDateCreationCompteFin = New Date(iAnneeDebutScolaire + 1, 8, 31)

                            ' Both the account list and the aid flag are computed from the raw
                            ' argument, before the empty-to-"0" substitution below, so an empty
                            ' argument yields an empty list and False.
                            sListCompteAffect = GetListCompteAffectPicUsed(sAppliPicUsed)

                            bIsAnimationUsed = IsAideUtilePourAppliPicUsed(sAppliPicUsed)
                            ' The procedures receive "0" instead of empty text when no application
                            ' or account list applies.
                            If sAppliPicUsed.Length = 0 Then sAppliPicUsed = "0"
                            If sListCompteAffect.Length = 0 Then sListCompteAffect = "0"

                            ' ImportTables3 always runs. It gets today's date, the
                            ' account-creation window, the applications, the account list and the
                            ' aid flag.
                            If Not BDD.ExecuteStoredProcedure("ImportTables3(" & sPostgresqlLink & ", " & VELRELIA.Conversion.Convert.ToDateBDD(Now.ToShortDateString) & ", " & VELRELIA.Conversion.Convert.ToDateBDD(dDateCreationCompteDebut.ToShortDateString) & ", " & VELRELIA.Conversion.Convert.ToDateBDD(dDateCreationCompteFin.ToShortDateString) & "," & VELRELIA.Conversion.Convert.ToTxtBDD(sAppliPicUsed) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(sListCompteAffect) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(bIsAnimationUsed) & ")") Then
                                FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables3 : " & BDD.ErrorMessage)
                                ImportData = False
                            Else
                                FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables3 OK")
                                ' The empty Then branch means ImportTables4 runs only if at least
                                ' one of these holds: periscolaire, restauration, laverie,
                                ' animation or cantine is active, the UseAccesPeage parameter is
                                ' true, or aid is used.
                                If ListAppli(Appli.ePeriscolaire).IsActivate = False AndAlso ListAppli(Appli.eRestauration).IsActivate = False AndAlso ListAppli(Appli.eLaverie).IsActivate = False AndAlso ListAppli(Appli.eAnimation).IsActivate = False AndAlso ListAppli(Appli.eCantine).IsActivate = False AndAlso Not CBool(ListParametre("UseAccesPeage").Parametre_Valeur) AndAlso Not bIsAnimationUsed Then
                                Else
                                    If Not BDD.ExecuteStoredProcedure("ImportTables4(" & sPostgresqlLink & ", " & VELRELIA.Conversion.Convert.ToDateBDD(Now.ToShortDateString) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(sAppliPicUsed) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(sListCompteAffect) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(bIsAnimationUsed) & ")") Then
                                        FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables4 : " & BDD.ErrorMessage)
                                        ImportData = False
                                        ' Jumps straight to Fin with ImportData False, so the
                                        ' rollback undoes everything imported in this call.
                                        GoTo Fin
                                    Else
                                        FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables4 OK")
                                    End If
                                End If

                                ' Turns the trigger back on inside the same transaction, after the
                                ' bulk imports that ran without it.
                                EnableTrigger("maj_solde_trigger", True)

                                ' ImportTables5 runs only if restauration, animation or cantine is
                                ' active, or aid is used.
                                If ListAppli(Appli.eRestauration).IsActivate = False AndAlso ListAppli(Appli.eAnimation).IsActivate = False AndAlso ListAppli(Appli.eCantine).IsActivate = False AndAlso Not bIsAnimationUsed Then
                                Else
                                    If Not BDD.ExecuteStoredProcedure("ImportTables5(" & sPostgresqlLink & ", " & VELRELIA.Conversion.Convert.ToDateBDD(Now.ToShortDateString) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(sAppliPicUsed) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(sListCompteAffect) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(bIsAnimationUsed) & ")") Then
                                        FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables5 : " & BDD.ErrorMessage)
                                        ImportData = False
                                        GoTo Fin
                                    Else
                                        FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables5 OK")
                                    End If
                                End If

                                ' ImportTables6 runs only if the contact access or laverie
                                ' application is active.
                                If ListAppli(Appli.eAccesContactSec).IsActivate = True OrElse ListAppli(Appli.eLaverie).IsActivate = True Then
                                    If Not BDD.ExecuteStoredProcedure("ImportTables6(" & sPostgresqlLink & ", " & VELRELIA.Conversion.Convert.ToDateBDD(Now.ToShortDateString) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(sAppliPicUsed) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(sListCompteAffect) & ", " & VELRELIA.Conversion.Convert.ToTxtBDD(bIsAnimationUsed) & ")") Then
                                        FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables6 : " & BDD.ErrorMessage)
                                        ImportData = False
                                        GoTo Fin
                                    Else
                                        FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "ImportTables6 OK")
                                    End If
                                End If

                                ' A failure here is only logged. It does not set ImportData to
                                ' False, so the commit still happens.
                                If Not BDD.ExecuteStoredProcedure("UpdateServeurId()") Then
                                    FileRW.AddToLogFile(AppDir & "\LogCentrale.txt", "UpdateServeurId " & BDD.ErrorMessage)
                                End If

                                ' On success the connection is closed here, so the cleanup at Fin
                                ' is skipped because ImportData is True.
                                If Not BDD.CommitTransaction() Then
                                    ImportData = False
                                ElseIf Not BDD.Close Then
                                    ImportData = False
                                Else
                                    ImportData = True
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

Fin:
        ' Any False result reaches this point, including the early checks, and the result stays
        ' False whether the rollback and close succeed or not.
        If Not ImportData Then
            If Not BDD.RollbackTransaction() Then
                ImportData = False
            End If
            If Not BDD.Close Then
                ImportData = False
            End If
        End If
    End Function
#Region "Point d'entrée de la méthode"

    ''' <summary>
    ''' Passing True stores the current timestamp in the SynchroEnCoursDebut row. Passing False
    ''' stores an empty string, which IsSynchroEnCours reads as "no export running".
    ''' </summary>
    Public Shared Sub SetSynchroEnCours(Synchro As Boolean)
        ' Every exception is swallowed, so a failed lock write never stops the caller.
        Try
            Dim sql As String = ""
            sql = " UPDATE ZZZ_Parametre "
            sql = sql & " SET Parametre_Valeur = " & CType(IIf(Synchro, VELRELIA.Conversion.Convert.ToDateBDD(System.DateTime.Now), "''"), String)
            sql = sql & " WHERE Parametre_Nom = 'SynchroEnCoursDebut';"

            ' When the server connection has no connection string, the statement runs through the
            ' local connection object instead.
            If BDDServeur.ConnectionString Is Nothing OrElse BDDServeur.ConnectionString = "" Then BDDServeur = BDD
            BDDServeur.ExecuteUpdate(sql)

        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' Treats the lock as held only when the stored value is a date less than 30 minutes old. For
    ''' example, a value 10 minutes old returns True, while one 45 minutes old is cleared and
    ''' returns False.
    ''' </summary>
    Public Shared Function IsSynchroEnCours() As Boolean
        Try
            Dim sql As String = ""
            sql = " SELECT Parametre_Valeur, Parametre_Nom "
            sql &= " FROM ZZZ_Parametre"
            sql &= " WHERE Parametre_Nom = 'SynchroEnCoursDebut';"
            Dim ds As New DataSet
            Dim dt As New Date
            BDDServeur.ExecuteSelect(sql, "synchro", ds)
            ' An empty value means no export holds the lock.
            If ds.Tables(0).Rows(0)("Parametre_Valeur").ToString = "" Then
                Return False
            End If
            If IsDate(ds.Tables(0).Rows(0)("Parametre_Valeur")) Then
                dt = CType(ds.Tables(0).Rows(0)("Parametre_Valeur"), Date)
                If DateDiff(DateInterval.Minute, dt, System.DateTime.Now) < 30 Then
                    Return True
                End If
            End If
            ' Reached when the value is not a date or is 30 minutes or older. The row is reset to
            ' empty so the stale lock is released.
            sql &= " UPDATE ZZZ_Parametre "
            sql &= " SET Parametre_Valeur = ''"
            sql &= " WHERE Parametre_Nom = 'SynchroEnCoursDebut';"
            BDDServeur.ExecuteUpdate(sql)
            Return False
        Catch ex As Exception
            Return False
        End Try

    End Function
#End Region

#Region "Méthodes Utilitaires"
    ''' <summary>
    ''' Copies Appli_Azip and Appli_Nb_Bornes_Used from the server's TSF_Appli into ListAppli, keyed
    ''' by Appli_Id. Null values are replaced through SiDbNull. Returns False only if the select
    ''' fails; zero rows still return True.
    ''' </summary>
    Private Shared Function UpdateApplisLocale() As Boolean
        Dim DS As New DataSet

        'Update des Appli
        If BDDServeur.ExecuteSelect("SELECT * FROM TSF_Appli", "Appli", DS) = False Then
            Return False
        Else
            If DS.Tables(0).Rows.Count > 0 Then
                For Each dr As DataRow In DS.Tables(0).Rows
                    ' Per-row errors are ignored, such as an Appli_Id with no entry in ListAppli,
                    ' so the remaining rows are still copied.
                    Try
                        ListAppli(CType(dr("Appli_Id"), Integer)).Appli_Azip = CType(VELRELIA.Conversion.Convert.SiDbNull(dr("Appli_Azip"), VELRELIA.Conversion.Convert.RetourDbNull.EmptyString), String)
                        ListAppli(CType(dr("Appli_Id"), Integer)).Appli_Nb_Bornes_Used = CType(VELRELIA.Conversion.Convert.SiDbNull(dr("Appli_Nb_Bornes_Used"), VELRELIA.Conversion.Convert.RetourDbNull.Int32), Integer)
                    Catch
                    End Try
                Next dr
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Reads VersionBDD from the server's ZZZ_Parametre table. A failed query or a missing row
    ''' returns False.
    ''' </summary>
    Private Shared Function VerifVersion() As Boolean

        Dim sSql As String = "SELECT * "
        'TFS 8760 - Gérer l'obsolescence de la version 4.2.0 de VELRELIA
        sSql &= "FROM ZZZ_Parametre "
        sSql &= "WHERE Parametre_Nom = 'VersionBDD' "

        'initialisation des listes 
        Dim ds As New DataSet
        'exécution de la requete
        If BDDServeur.ExecuteSelect(sSql, "Liste", ds) Then

            If ds.Tables("Liste").Rows.Count > 0 Then
                'si la version est correcte
                Dim VersionBDD As Integer = CType(VELRELIA.Conversion.Convert.SiDbNull(ds.Tables("Liste").Rows(0).Item("Parametre_Valeur"), VELRELIA.Conversion.Convert.RetourDbNull.Int32), Integer)
                ' Only the exact stored value 57 passes; any other value, including a null
                ' converted by SiDbNull, returns False.
                If VersionBDD = 57 Then Return True Else Return False
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function
#End Region

#Region "Méthodes d'export de données locales"

    ''' <summary>
    ''' Sends every local journal row to the server under a fresh server Journal_Id. Its restaurant,
    ''' reservation and photocopy rows are re-linked to that id, then the row's local flag is
    ''' cleared. Returns False at the first failed statement, otherwise commits the server
    ''' transaction and then the local one.
    ''' </summary>
    Private Shared Function ExportDataJournal()

        ' Both connections need an open transaction before any statement runs. The server insert
        ' and the local flag update for a row are committed together at the end.
        If BDDServeur.BeginTransaction() = False Then Return False
        If Not BDD.BeginTransaction Then Return False

        Dim DS As New DataSet
        Dim sql As String = "SELECT * "
        sql &= "FROM TSC_Journal "
        sql &= "WHERE Journal_Local "
        ' Ordering by Journal_Piece puts rows that share a piece next to each other, which the
        ' piece numbering below relies on.
        sql &= "ORDER BY TSC_Journal.Journal_Piece "

        If Not BDD.ExecuteSelect(sql, "TSC_Journal", DS) Then Return False
        For Each rowTSC_Journal As DataRow In DS.Tables("TSC_Journal").Rows
            Dim DSJournalId As New DataSet, DSJournalPiece As New DataSet
            ' Declared without an initializer inside the loop, so in VB it keeps its value from
            ' the previous row. That lets consecutive rows with the same local piece share one
            ' server piece value.
            Dim i As Integer
            Dim iJournalId As Integer
            ' If the server already has this serial number with credits minus debits summing to
            ' zero, the journal insert is skipped. The linked reservation and photocopy rows below
            ' are still processed, and the local flag is still cleared.
            If Not IsNumSerieExists(CType(VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Num_Serie"), VELRELIA.Conversion.Convert.RetourDbNull.EmptyString), String)) Then
                If Not BDDServeur.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", DSJournalId, False) Then Return False
                iJournalId = CType(DSJournalId.Tables(0).Rows(0)(0), Integer)
                ' A null piece is written as SQL Null. A new piece number asks the server's
                ' NextValeur for a fresh value. A piece equal to the previous row keeps the same
                ' sRefRepasSelf.
                If IsDBNull(rowTSC_Journal("Journal_Piece")) Then
                    sRefRepasSelf = "Null"
                ElseIf i <> rowTSC_Journal("Journal_Piece") Then
                    i = rowTSC_Journal("Journal_Piece")
                    If Not BDDServeur.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", DSJournalPiece, False) Then Return False
                    sRefRepasSelf = CType(DSJournalPiece.Tables(0).Rows(0)(0), String)
                End If

                sql = "INSERT INTO TSC_Journal "

                sql = sql & "(Journal_Id, Hote_Id, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Journal_Local, Journal_Num_Serie, Aide_Id, Jet_Id, Fqe_Id, Bfm_Id, Regime_Id, Journal_Passage_Ok, Journal_User) "
                sql = sql & "VALUES ("

                ' The server id taken from NextId above, not the local Journal_Id, so it cannot
                ' collide with ids already on the server.
                sql = sql & iJournalId & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Hote_Id")) & ", "
                sql = sql & "" & sRefRepasSelf & ", "

                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Num_Tarif")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.ToTxtBDD(rowTSC_Journal("Journal_Lib_Tarif")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Usage")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Mnt_Credit")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Taux_Tva")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Solde_Avant")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Mode")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Anomalie")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Acte")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.ToTxtBDD(rowTSC_Journal("Journal_Detail")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Mnt_Debit")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.ToDateBDD(CType(rowTSC_Journal("Journal_Date_Heure"), String)) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.ToDateBDD(CType(rowTSC_Journal("Journal_Date_Heure_Action"), String)) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Compte_Id")) & ", "
                ' Rows written to the server are never marked local there.
                sql = sql & "False, "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Num_Serie")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Aide_Id")) & ", "

                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Jet_Id")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Fqe_Id")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Bfm_Id")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Regime_Id")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowTSC_Journal("Journal_Passage_Ok"), VELRELIA.Conversion.Convert.RetourDbNull.[Boolean]) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.ToTxtBDD(rowTSC_Journal("Journal_User")) & " "
                sql = sql & ")"

                If Not BDDServeur.ExecuteInsert(sql, False) Then Return False

                'On récupére la table de liaison TSC_JournalResto
                Dim DSJournalResto As New DataSet
                sql = "SELECT * "
                sql = sql & "FROM TSC_JournalResto "
                ' Child rows are found with the local Journal_Id but inserted under the server
                ' iJournalId.
                sql = sql & "WHERE Journal_Id = " & rowTSC_Journal("Journal_Id") & " "

                If Not BDD.ExecuteSelect(sql, "TSC_JournalResto", DSJournalResto) Then Return False
                For Each rowJournalResto As DataRow In DSJournalResto.Tables(0).Rows

                    sql = "INSERT INTO TSC_JournalResto "
                    sql = sql & "(JournalResto_Id, Journal_Id, JournalResto_Borne, JournalResto_Tag, JournalResto_Cft_Service, JournalResto_Cft_Ticket, JournalResto_Cft_Plateau, JournalResto_Lib_Tarif, JournalResto_Mnt_Tarif) "
                    sql = sql & "VALUES ("

                    ' The child id is generated by NextId inside the server-side statement, so no
                    ' separate round trip is needed.
                    sql = sql & "NextId('TSC_JournalResto'), "
                    sql = sql & "" & iJournalId & ", "
                    sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowJournalResto("JournalResto_Borne")) & ", "
                    sql = sql & "" & VELRELIA.Conversion.Convert.ToTxtBDD(rowJournalResto("JournalResto_Tag")) & ", "
                    '09/05/2012 - TFS 5214 - pb de synchro resto sur le serveur local - Modif de la méthode VELRELIA.Conversion.Convert.SiDbNull
                    sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowJournalResto("JournalResto_Cft_Service")) & ", "
                    sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowJournalResto("JournalResto_Cft_Ticket")) & ", "
                    ' A null plateau flag is sent as False.
                    sql = sql & "" & IIf(IsDBNull(rowJournalResto("JournalResto_Cft_Plateau")), False, rowJournalResto("JournalResto_Cft_Plateau")) & ", "
                    sql = sql & "" & VELRELIA.Conversion.Convert.ToTxtBDD(VELRELIA.Conversion.Convert.SiDbNull(rowJournalResto("JournalResto_Lib_Tarif"), VELRELIA.Conversion.Convert.RetourDbNull.EmptyString)) & ", "
                    sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowJournalResto("JournalResto_Mnt_Tarif")) & " "
                    sql = sql & ")"

                    If Not BDDServeur.ExecuteInsert(sql, False) Then Return False
                Next rowJournalResto

            End If
            'Synchro des réservations à l'heure hc dont le passage correspond
            Dim DSJourRsvHc As New DataSet

            sql = "SELECT * "
            sql = sql & "FROM TSC_JournalReservation "
            sql = sql & "WHERE Journal_Id = " & rowTSC_Journal("Journal_Id") & " "

            If Not BDD.ExecuteSelect(sql, "TSC_JournalReservation", DSJourRsvHc) Then Return False

            For Each rowJournalReservation As DataRow In DSJourRsvHc.Tables(0).Rows
                'on récupère la réservation
                Dim dsPassageReserv As New DataSet, DSPassageId As New DataSet
                sql = "SELECT * "
                sql = sql & "FROM RSV_Passage "
                sql = sql & "WHERE Passage_Id = " & rowJournalReservation("Passage_Id") & " "

                ' Assumes the referenced RSV_Passage exists locally, since Rows(0) is read without
                ' a count check.
                If Not BDD.ExecuteSelect(sql, "RSV_Passage", dsPassageReserv) Then Return False

                'Génération d'un nouvel ID pour le passage
                If Not BDDServeur.ExecuteStoredProcedure("SELECT NextId('RSV_Passage')", DSPassageId, False) Then Return False
                Dim iPassageIdServeur As Integer = CType(DSPassageId.Tables(0).Rows(0)(0), Integer)

                'Ajout du passage synchro + depuis local 
                sql = "INSERT INTO RSV_Passage "
                sql = sql & "(Passage_Id, Hote_Id, Passage_Usage, Passage_Reserv_Manuel, Passage_Reserv_Le, Passage_Reserv_Pour, Passage_Borne_Self, Passage_Borne_Reserv, Appli_Id, Passage_Local, Passage_Num_Serie, Passage_Ok, Passage_Anomalie) "

                sql = sql & "VALUES ("
                sql = sql & "" & iPassageIdServeur & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(dsPassageReserv.Tables(0).Rows(0)("Hote_Id")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(dsPassageReserv.Tables(0).Rows(0)("Passage_Usage")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(dsPassageReserv.Tables(0).Rows(0)("Passage_Reserv_Manuel")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.ToDateBDD(CType(dsPassageReserv.Tables(0).Rows(0)("Passage_Reserv_Le"), String)) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.ToDateBDD(CType(dsPassageReserv.Tables(0).Rows(0)("Passage_Reserv_Pour"), String)) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(dsPassageReserv.Tables(0).Rows(0)("Passage_Borne_Self")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(dsPassageReserv.Tables(0).Rows(0)("Passage_Borne_Reserv")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(dsPassageReserv.Tables(0).Rows(0)("Appli_Id")) & ", "
                sql = sql & "False, "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(dsPassageReserv.Tables(0).Rows(0)("Passage_Num_Serie")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(dsPassageReserv.Tables(0).Rows(0)("Passage_Ok"), VELRELIA.Conversion.Convert.RetourDbNull.[Boolean]) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(dsPassageReserv.Tables(0).Rows(0)("Passage_Anomalie")) & " "
                sql = sql & ")"

                If Not BDDServeur.ExecuteInsert(sql, False) Then Return False

                'Maj du passage local 
                sql = "UPDATE RSV_Passage "
                sql = sql & "SET "
                sql = sql & "Passage_Local = False "
                sql = sql & "WHERE Passage_Id = " & rowJournalReservation("Passage_Id") & " "

                ' Clearing Passage_Local here keeps ExportDataReservation, which runs later, from
                ' inserting this passage a second time.
                If Not BDD.ExecuteUpdate(sql) Then Return False

                sql = "INSERT INTO TSC_JournalReservation "
                sql = sql & "(JournalReservation_Id, Journal_Id, JournalReservation_Borne, JournalReservation_Tag, JournalReservation_Rsv_Penalite, Passage_Id) "
                sql = sql & "VALUES ("
                sql = sql & "NextId('TSC_JournalReservation'), "
                sql = sql & "" & iJournalId & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowJournalReservation("JournalReservation_Borne")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.ToTxtBDD(rowJournalReservation("JournalReservation_Tag")) & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowJournalReservation("JournalReservation_Rsv_Penalite")) & ", "
                sql = sql & "" & iPassageIdServeur & " "
                sql = sql & ")"

                If Not BDDServeur.ExecuteInsert(sql, False) Then Return False

            Next

            ' Photocopy quantities are copied one row per local row, all re-linked to the server
            ' journal id.
            Dim DSJournalPhoco As New DataSet

            sql = "SELECT * "
            sql = sql & "FROM TSC_JournalPhotocopie "
            sql = sql & "WHERE Journal_Id = " & rowTSC_Journal("Journal_Id") & " "

            If Not BDD.ExecuteSelect(sql, "TSC_JournalPhotocopie", DSJournalPhoco) Then Return False

            'on parcours les photocopies
            For Each rowJournalPhoco As DataRow In DSJournalPhoco.Tables(0).Rows

                sql = "INSERT INTO TSC_JournalPhotocopie "
                sql &= "(JournalPhotocopie_Id, Journal_Id, JournalPhotocopie_Qte) "
                sql &= "VALUES ("
                sql &= "NextId('TSC_JournalPhotocopie'), "
                sql &= "" & iJournalId & ", "
                sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(rowJournalPhoco("JournalPhotocopie_Qte")) & " "
                sql &= ")"

                If Not BDDServeur.ExecuteInsert(sql, False) Then Return False

            Next
            ' Maj du Journal Local
            sql = "UPDATE TSC_Journal "
            sql = sql & "SET "
            sql = sql & "Journal_Local = False "
            sql = sql & "WHERE Journal_Id = " & rowTSC_Journal("Journal_Id") & " "

            ' The local flag is cleared only after all of the row's children have been inserted.
            ' Both changes stay uncommitted until the end of the loop.
            If Not BDD.ExecuteUpdate(sql) Then Return False
        Next


        ' The server transaction is committed before the local one.
        If BDDServeur.CommitTransaction = False Then Return False
        If Not BDD.CommitTransaction Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Sends reservation passages still flagged local to the server under NextId values, then
    ''' clears the flag. Returns True without doing anything when the restauration application is
    ''' inactive, so ExportData moves on to the next step.
    ''' </summary>
    Private Shared Function ExportDataReservation()

        If Not ListAppli(Appli.eRestauration).IsActivate Then Return True


        If BDDServeur.BeginTransaction() = False Then Return False
        If Not BDD.BeginTransaction Then Return False

        Dim DS As New DataSet
        Dim sql As String = "SELECT * "
        sql &= "FROM RSV_Passage "
        sql &= "WHERE Passage_Local "

        If Not BDD.ExecuteSelect(sql, "RSV_Passage", DS) Then Return False
        For Each row As DataRow In DS.Tables("RSV_Passage").Rows

            sql = "INSERT INTO RSV_Passage "
            sql = sql & "(Passage_Id, Hote_Id, Passage_Usage, Passage_Reserv_Manuel, Passage_Reserv_Le, Passage_Reserv_Pour, Passage_Borne_Self, Passage_Borne_Reserv, Appli_Id, Passage_Local, Passage_Num_Serie, Passage_Ok, Passage_Anomalie) "
            sql = sql & "VALUES ("
            sql = sql & "NextId('RSV_Passage'), "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Hote_Id")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Passage_Usage")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Passage_Reserv_Manuel")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.ToDateBDD(CType(row("Passage_Reserv_Le"), String)) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.ToDateBDD(CType(row("Passage_Reserv_Pour"), String)) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Passage_Borne_Self")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Passage_Borne_Reserv")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Appli_Id")) & ", "
            sql = sql & "False, "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Passage_Num_Serie")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Passage_Ok"), VELRELIA.Conversion.Convert.RetourDbNull.[Boolean]) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Passage_Anomalie")) & " "
            sql = sql & ")"

            ' A failed insert returns at once, leaving both transactions open and uncommitted.
            If Not BDDServeur.ExecuteInsert(sql, False) Then Return False

            'Maj de l'id local
            sql = "UPDATE RSV_Passage "
            sql = sql & "SET "
            sql = sql & "Passage_Local = False "
            sql = sql & "WHERE Passage_Id = " & row("Passage_Id") & " "

            If Not BDD.ExecuteUpdate(sql) Then Return False

        Next

        If BDDServeur.CommitTransaction = False Then Return False
        If Not BDD.CommitTransaction Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Sends late-arrival rows still flagged local to the server under NextId values, then clears
    ''' the flag. Does nothing and returns True when the periscolaire application is inactive.
    ''' </summary>
    Private Shared Function ExportDataRetard()

        If Not ListAppli(Appli.ePeriscolaire).IsActivate Then Return True

        If BDDServeur.BeginTransaction() = False Then Return False
        If Not BDD.BeginTransaction Then Return False

        Dim DS As New DataSet
        Dim sql As String = "SELECT * "
        sql &= "FROM RTD_Retard "
        sql &= "WHERE Retard_Local "

        If Not BDD.ExecuteSelect(sql, "RTD_Retard", DS) Then Return False
        For Each row As DataRow In DS.Tables("RTD_Retard").Rows

            sql = "INSERT INTO RTD_Retard "
            sql = sql & "(Retard_Id, Hote_Id, Retard_Manuel, Retard_Sms, Retard_Date_Heure, Retard_Acquitte, Retard_Lettre, RetardMotif_Code, RetardMotif_Lib, Retard_Local, Retard_Num_Serie) "
            sql = sql & "VALUES ("
            sql = sql & "NextId('RTD_Retard'), "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Hote_Id")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Retard_Manuel")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Retard_Sms")) & ", "
            ' Each nullable date and text column is written as an explicit SQL Null instead of
            ' being passed to ToDateBDD or ToTxtBDD.
            If IsDBNull(row("Retard_Date_Heure")) Then
                sql = sql & " Null, "
            Else
                sql = sql & "" & VELRELIA.Conversion.Convert.ToDateBDD(CType(row("Retard_Date_Heure"), String)) & ", "
            End If
            If IsDBNull(row("Retard_Acquitte")) Then
                sql = sql & " Null, "
            Else
                sql = sql & "" & VELRELIA.Conversion.Convert.ToDateBDD(CType(row("Retard_Acquitte"), String)) & ", "
            End If
            If IsDBNull(row("Retard_Lettre")) Then
                sql = sql & " Null, "
            Else
                sql = sql & "" & VELRELIA.Conversion.Convert.ToDateBDD(CType(row("Retard_Lettre"), String)) & ", "
            End If
            If IsDBNull(row("RetardMotif_Code")) Then
                sql = sql & " Null, "
            Else
                sql = sql & "" & VELRELIA.Conversion.Convert.ToTxtBDD(row("RetardMotif_Code")) & ", "
            End If
            If IsDBNull(row("RetardMotif_Lib")) Then
                sql = sql & " Null, "
            Else
                sql = sql & "" & VELRELIA.Conversion.Convert.ToTxtBDD(row("RetardMotif_Lib")) & ", "
            End If
            sql = sql & "False, "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Retard_Num_Serie")) & " "

            sql = sql & ")"

            If Not BDDServeur.ExecuteInsert(sql, False) Then Return False

            'Maj de l'id local
            sql = "UPDATE RTD_Retard "
            sql = sql & "SET "
            sql = sql & "Retard_Local = False "
            sql = sql & "WHERE Retard_Id = " & row("Retard_Id") & " "

            If Not BDD.ExecuteUpdate(sql) Then Return False

        Next

        If BDDServeur.CommitTransaction = False Then Return False
        If Not BDD.CommitTransaction Then Return False
        Return True

    End Function

    ''' <summary>
    ''' Sends access passages still flagged local to the server under NextId values, then clears the
    ''' flag. Does nothing and returns True when the contact access application is inactive.
    ''' </summary>
    Private Shared Function ExportDataAcces()

        If Not ListAppli(Appli.eAccesContactSec).IsActivate Then Return True

        If BDDServeur.BeginTransaction() = False Then Return False
        If Not BDD.BeginTransaction Then Return False

        Dim DS As New DataSet
        Dim sql As String = "SELECT * "
        sql &= "FROM ACC_Passage "
        sql &= "WHERE Passage_Local "

        If Not BDD.ExecuteSelect(sql, "ACC_Passage", DS) Then Return False
        For Each row As DataRow In DS.Tables("ACC_Passage").Rows

            sql = "INSERT INTO ACC_Passage "
            sql = sql & "(Passage_Id, Hote_Id, Lecteur_Id, Passage_Remote, Passage_Refus, Passage_Date_Heure, Passage_Local, Passage_Num_Serie) "
            sql = sql & "VALUES ("
            sql = sql & "NextId('ACC_Passage'), "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Hote_Id")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Lecteur_Id")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Passage_Remote")) & ", "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Passage_Refus")) & ", "
            ' Passage_Date_Heure is converted without a null check, unlike the nullable dates in
            ' ExportDataRetard.
            sql = sql & "" & VELRELIA.Conversion.Convert.ToDateBDD(CType(row("Passage_Date_Heure"), String)) & ", "
            sql = sql & "False, "
            sql = sql & "" & VELRELIA.Conversion.Convert.SiDbNull(row("Passage_Num_Serie")) & " "
            sql = sql & ")"

            If Not BDDServeur.ExecuteInsert(sql, False) Then Return False

            'Maj de l'id local
            sql = "UPDATE ACC_Passage "
            sql = sql & "SET "
            sql = sql & "Passage_Local = False "
            sql = sql & "WHERE Passage_Id = " & row("Passage_Id") & " "

            If Not BDD.ExecuteUpdate(sql) Then Return False
        Next

        If BDDServeur.CommitTransaction = False Then Return False
        If Not BDD.CommitTransaction Then Return False
        Return True

    End Function

    ''' <summary>
    ''' For each application number in the comma-separated argument, fetches that application's
    ''' account list and joins the distinct lists with commas. An empty argument returns an empty
    ''' string.
    ''' </summary>
    Public Shared Function GetListCompteAffectPicUsed(ByVal sAppliPicUsed As String) As String
        GetListCompteAffectPicUsed = ""

        'Traitement des éventuels process utilisant un seul PIC
        Dim asPicUsed() As String = sAppliPicUsed.Split(",")
        ' Split always returns at least one element, so an empty or blank first entry is what
        ' marks "no applications".
        If asPicUsed.Length > 0 AndAlso asPicUsed(0).Trim.Length > 0 Then
            Dim sListCompteAffect As String = ""
            For Each oAppli As String In asPicUsed
                sListCompteAffect = GetListCompteAffect(CType(oAppli.Trim, Appli))
                ' Each list is wrapped in "*" while being collected, so a whole list already added
                ' is not added again. Duplicates are detected per whole list, not per account. For
                ' example, lists "12,14" and "12,14" give "12,14", while "1,2" and "2,3" give
                ' "1,2,2,3".
                If Not GetListCompteAffectPicUsed.Contains("*" & sListCompteAffect & "*") Then
                    If GetListCompteAffectPicUsed.Length > 0 Then GetListCompteAffectPicUsed &= ","
                    GetListCompteAffectPicUsed = GetListCompteAffectPicUsed & "*" & sListCompteAffect & "*"
                End If
            Next
            ' Strips the "*" markers once deduplication is done.
            GetListCompteAffectPicUsed = GetListCompteAffectPicUsed.Replace("*", "")
        End If
    End Function

    ''' <summary>
    ''' Checks up to four local tables, stopping at the first that has a row flagged local,
    ''' whichever applications are active.
    ''' </summary>
    Private Shared Function HasLocalDataToExport() As Boolean
        Try
            Dim DS As New DataSet
            ' A failed query counts as "has data", so ExportData goes on and attempts the export
            ' rather than skipping it.
            If Not BDD.ExecuteSelect("SELECT * FROM TSC_Journal WHERE Journal_Local LIMIT 1", "LocalJournal", DS) Then Return True
            If DS.Tables("LocalJournal").Rows.Count > 0 Then Return True
            If Not BDD.ExecuteSelect("SELECT * FROM RSV_Passage WHERE Passage_Local LIMIT 1", "LocalReservation", DS) Then Return True
            If DS.Tables("LocalReservation").Rows.Count > 0 Then Return True
            If Not BDD.ExecuteSelect("SELECT * FROM RTD_Retard WHERE Retard_Local LIMIT 1", "LocalRetard", DS) Then Return True
            If DS.Tables("LocalRetard").Rows.Count > 0 Then Return True
            If Not BDD.ExecuteSelect("SELECT * FROM ACC_Passage WHERE Passage_Local LIMIT 1", "LocalAcces", DS) Then Return True
            If DS.Tables("LocalAcces").Rows.Count > 0 Then Return True
        Catch ex As Exception
            ' An exception is treated the same way, as data to export.
            Return True
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Returns True when any comma-separated entry equals 1 numerically. For example, "4, 1"
    ''' returns True and "4,5" returns False. Every entry is passed to CDbl, so a non-numeric entry
    ''' throws.
    ''' </summary>
    Public Shared Function IsAideUtilePourAppliPicUsed(ByVal sAppliPicUsed As String) As Boolean
        'Traitement des éventuels process utilisant un seul PIC
        Dim asPicUsed() As String = sAppliPicUsed.Split(",")
        If asPicUsed.Length > 0 AndAlso asPicUsed(0).Trim.Length > 0 Then
            For Each oAppli As String In asPicUsed
                If CDbl(oAppli) = 1 Then Return True
            Next
        End If
        Return False
    End Function

    ''' <summary>
    ''' Looks on the server for journal rows with this serial number whose credits minus debits,
    ''' with nulls counted as 0, sum to zero. Returns True if such a group exists.
    ''' </summary>
    Private Shared Function IsNumSerieExists(ByVal numSerie As String) As Boolean
        Dim ds As New DataSet
        ' An empty serial number never matches, so its journal row is always inserted.
        If numSerie = "" Then Return False
        Dim sql As New Text.StringBuilder
        sql.Append("SELECT Journal_Num_Serie")
        sql.Append(" FROM TSC_Journal")
        ' The value is placed in the SQL unquoted, so it must be numeric text.
        sql.Append(" WHERE Journal_Num_Serie = " & numSerie)
        sql.Append(" GROUP BY Journal_Num_Serie ")
        sql.Append(" HAVING SUM(COALESCE(Journal_Mnt_Credit,0)-COALESCE(Journal_Mnt_Debit,0)) = 0 ")
        ' A failed query returns False, so the caller inserts the journal row.
        If Not BDDServeur.ExecuteSelect(sql.ToString, "numSerie", ds, False) Then Return False
        Return ds.Tables(0).Rows.Count > 0
    End Function

#End Region
End Class
