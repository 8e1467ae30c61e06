Imports System.IO
Imports System.Runtime.CompilerServices
Imports VELRELIA.Config
Imports VELRELIA.Database
Imports VELRELIA.Global

''' <summary>
''' Database access of Global (BddNpgsql, GlobalInit, BaguetteMagique) against the local PostgreSQL
''' (127.0.0.1:5432, postgres/postgres), on databases made from 004_VELRELIAGlobal/sql/base.sql.
''' Tests that use the shared Variables.BDD belong to the collection "BDD".
''' </summary>
<Collection("BDD")>
Public Class GlobalBddTests

    ''' <summary>
    ''' The string ends with "Database=", so each caller appends the name of the database to connect
    ''' to.
    ''' </summary>
    Private Const Serveur As String = "Host=127.0.0.1;Port=5432;Username=postgres;Password=postgres;Database="

    ''' <summary>Drops and recreates database nom from the base schema; returns a wrapper on it.</summary>
    Friend Shared Function CreerBase(ByVal nom As String, <CallerFilePath> Optional ByVal source As String = "") As BddNpgsql
        ' Creating and dropping go through the postgres database, because a database cannot be
        ' dropped over a connection to itself. WITH (FORCE) ends any sessions still open on it.
        Dim admin As New BddNpgsql With {.ConnectionString = Serveur & "postgres"}
        Assert.True(admin.ExecuteCommand("DROP DATABASE IF EXISTS " & nom & " WITH (FORCE)"), admin.ErrorMessage)
        Assert.True(admin.ExecuteCommand("CREATE DATABASE " & nom), admin.ErrorMessage)
        Dim bdd As New BddNpgsql With {.ConnectionString = Serveur & nom}
        ' CallerFilePath holds the calling source file's path from compile time, so the script is
        ' found relative to the test sources, not the working directory.
        Dim script As String = Path.Combine(Path.GetDirectoryName(source), "..", "004_VELRELIAGlobal", "sql", "base.sql")
        ' The whole schema script is sent as one command.
        Assert.True(bdd.ExecuteCommand(File.ReadAllText(script)), bdd.ErrorMessage)
        Return bdd
    End Function

    <Fact>
    Public Sub InitConnexionBDD_ouvre_la_base_de_ConfigTS_et_remplit_les_caches()
        Dim bdd = CreerBase("velrelia_t_init")
        ' Establishment 7 gets a config row and a reservation flag, and a PC flagged as a box
        ' supplies the address checked later.
        Assert.True(bdd.ExecuteCommand("INSERT INTO TSF_Etab VALUES (7, 'Lycée Test', NULL); INSERT INTO TSF_EtabConfig (Etab_Id) VALUES (7);" _
            & "INSERT INTO INT_EtabEspaceNum (Etab_Id, EtabEspaceNum_AutoriseReserv) VALUES (7, true);" _
            & "INSERT INTO ZZZ_Pc (Pc_Nom, Pc_Box, Pc_IpAddress) VALUES ('BOX', true, '127.0.0.1:8080');"), bdd.ErrorMessage)

        ' The settings file ConfigTS: ConfigDir\TS.CFG
        Variables._ConfigDir = Path.Combine(Path.GetTempPath(), "velrelia-config-" & Guid.NewGuid.ToString("N"))
        Dim cfg As New XMLConfig(Path.Combine(Variables.ConfigDir, "TS.CFG"))
        cfg.SetValue("sIpServerBDD", "127.0.0.1")
        cfg.SetValue("iPortServerBDD", 5432)
        cfg.SetValue("sNomBDD", "velrelia_t_init")
        cfg.SetValue("sPwdBDD", "postgres", True, True)
        Variables.ConfigTS = Nothing

        ' If the call fails, the assertion message comes from the global Variables.BDD that
        ' InitConnexionBDD sets up.
        Assert.True(GlobalInit.InitConnexionBDD(), Variables.BDD.ErrorMessage)
        Assert.Equal("velrelia_t_init", GlobalInit.GetDBName())
        ' No application is activated without its activation code (the licence check stays in force).
        Assert.False(Variables.ListAppli(1).IsActivate)
        ' No entry of ListAppli may be active, not only application 1.
        Assert.DoesNotContain(Variables.ListAppli.Values, Function(a) a.IsActivate)
        ' This value comes from base.sql; the synchronisation test below changes it on the server
        ' copy only.
        Assert.Equal("53", Variables.ListParametre("VersionBDD").Parametre_Valeur)
        Assert.Equal(New TimeSpan(11, 0, 0), Variables.ConfigGeneral.Config_Dej_Debut.TimeOfDay)
        Assert.True(Variables.ConfigGeneral.Config_Dej_Use)
        Assert.Equal("Lycée Test", Variables.ListEtabConfig(7).Etab_Nom)
        Assert.True(Variables.ListEtabConfig(7).EtabEspaceNum_AuroriseReserv)
        Assert.Equal("Lycée Test", Variables.ListEtablissement(7).Etab_Nom)
        ' The box address comes from the ZZZ_Pc row with Pc_Box set.
        Assert.Equal("127.0.0.1:8080", TeamBoxClientWS.AdresseIp)

        Dim ds As New DataSet
        ' The trailing 3 is bound to @p0. True lets the call open and close its own connection,
        ' which is why IsOpen is False afterwards.
        Assert.True(Variables.BDD.ExecuteSelect("SELECT Appli_Lib FROM TSF_Appli WHERE Appli_Id = @p0", "Appli", ds, True, 3))
        Assert.Equal("Cafétéria", ds.Tables("Appli").Rows(0)(0))
        Assert.False(Variables.BDD.IsOpen())
    End Sub

    <Fact>
    Public Sub Transactions_erreurs_et_journal_SQL()
        Dim bdd = CreerBase("velrelia_t_tx")
        ' With FichierLog set, statements and errors are written to that file, which is read at
        ' the end of the test.
        bdd.FichierLog = Path.GetTempFileName()

        ' Opened by BeginTransaction, closed by the rollback, which undoes the insert.
        Assert.True(bdd.BeginTransaction())
        Assert.True(bdd.ExecuteInsert("INSERT INTO TSF_Etab VALUES (1, 'A', NULL)", False))
        Assert.True(bdd.RollbackTransaction())
        ' BeginTransaction with no argument opened the connection, and the rollback closed it
        ' again.
        Assert.False(bdd.IsOpen())
        ' Nothing to roll back on a closed connection; with False the caller's connection is required.
        Assert.True(bdd.RollbackTransaction(True))
        Assert.False(bdd.ExecuteCommand("SELECT 1", False))
        Assert.NotEqual("", bdd.ErrorMessage)

        ' Committed work stays; a statement error returns False with the server's message.
        Assert.True(bdd.Open())
        ' With False, begin and commit use the connection already opened by Open and leave it
        ' open, as IsOpen shows after the commit.
        Assert.True(bdd.BeginTransaction(False))
        Assert.True(bdd.ExecuteInsert("INSERT INTO TSF_Etab VALUES (2, 'B', NULL)", False))
        Assert.True(bdd.CommitTransaction(False))
        Assert.True(bdd.IsOpen())
        Assert.False(bdd.ExecuteUpdate("UPDATE TSF_Etab SET Colonne_Absente = 1"))
        ' PostgreSQL folds unquoted identifiers to lower case, so the error message names
        ' colonne_absente.
        Assert.Contains("colonne_absente", bdd.ErrorMessage)
        Assert.True(bdd.Close())

        Dim ds As New DataSet
        Assert.True(bdd.ExecuteSelect("SELECT Etab_Id FROM TSF_Etab", "Etab", ds))
        ' Only id 2 remains, because insert 1 was rolled back.
        Assert.Equal(1, ds.Tables("Etab").Rows.Count)
        Assert.Equal(2, CInt(ds.Tables("Etab").Rows(0)(0)))
        ' A function's result replaces the table: callers read Rows(0) of the same DataSet each time.
        Assert.True(bdd.ExecuteStoredProcedure("NextId('TSF_Etab')", ds))
        ' The call succeeds with or without a leading SELECT. Its single row lands in a table
        ' named "Table" of the DataSet passed in.
        Assert.True(bdd.ExecuteStoredProcedure("SELECT NextId('TSF_Etab')", ds))
        Assert.Equal(2, CInt(Assert.Single(ds.Tables("Table").Rows.Cast(Of DataRow))(0)))

        Dim log As String = File.ReadAllText(bdd.FichierLog)
        Assert.Contains("INSERT INTO TSF_Etab VALUES (2, 'B', NULL)", log)
        ' Failed statements are logged with the "ERREUR : " prefix next to the statements that
        ' succeeded.
        Assert.Contains("ERREUR : ", log)
    End Sub

    <Fact>
    Public Sub Synchronisation_recopie_le_serveur_dans_la_base_locale()
        Dim srv = CreerBase("velrelia_t_srv")
        ' Host 11 is marked as deleted and the version is set to 57 on the server, so the import
        ' below can show which rows and values it copies.
        Assert.True(srv.ExecuteCommand("INSERT INTO TSF_Etab VALUES (1, 'Serveur', NULL);" _
            & "INSERT INTO TSF_Hote (Hote_Id, Etab_Id, Hote_Elenom) VALUES (10, 1, 'PRESENT'), (11, 1, 'PARTI');" _
            & "UPDATE TSF_Hote SET Hote_Supprime = true WHERE Hote_Id = 11;" _
            & "UPDATE ZZZ_Parametre SET Parametre_Valeur = '57' WHERE Parametre_Nom = 'VersionBDD';"), srv.ErrorMessage)
        Dim loc = CreerBase("velrelia_t_loc")
        ' The local base starts with its own establishment and a CFT_Caisse row (1, 4), from which
        ' the borne fix-up builds its entry.
        Assert.True(loc.ExecuteCommand("INSERT INTO TSF_Etab VALUES (2, 'Local', NULL); INSERT INTO CFT_Caisse VALUES (1, 4);"), loc.ErrorMessage)

        Dim ancienne = Variables.BDD
        ' BaguetteMagique works on Variables.BDD, so the global is pointed at the local base here
        ' and restored in Finally.
        Variables.BDD = loc
        Try
            Assert.True(loc.Open())
            ' The fix-ups and the Maj_Function_* installers share one transaction, committed only
            ' after all of them have returned True.
            Assert.True(loc.BeginTransaction(False))
            Assert.True(BaguetteMagique.Corriger__TSF_Borne(), loc.ErrorMessage)
            BaguetteMagique.Synchronize__TSF_Borne_CFT_Caisse()
            ' These installers run in a fixed order, from DeleteTablesDistantes through
            ' ImportTables6, and the loop stops at the first one that returns False.
            For Each maj As Func(Of Boolean) In New Func(Of Boolean)() {AddressOf BaguetteMagique.Maj_Function_DeleteTablesDistantes, AddressOf BaguetteMagique.Maj_Function_ImportTables1,
                    AddressOf BaguetteMagique.Maj_Function_ImportTables2, AddressOf BaguetteMagique.Maj_Function_ImportTables3, AddressOf BaguetteMagique.Maj_Function_ImportTables4,
                    AddressOf BaguetteMagique.Maj_Function_ImportTables5, AddressOf BaguetteMagique.Maj_Function_ImportTables6}
                Assert.True(maj(), loc.ErrorMessage)
            Next
            Assert.True(loc.CommitTransaction(False))
            Dim ds As New DataSet
            ' Corriger__TSF_Borne and Synchronize__TSF_Borne_CFT_Caisse turned cash register 4
            ' into the borne of application 3, number 4, labelled "Caisse 4".
            Assert.True(loc.ExecuteSelect("SELECT Borne_Lib FROM TSF_Borne WHERE Appli_Id = 3 AND Borne_Num = 4", "Borne", ds, False))
            Assert.Equal("Caisse 4", ds.Tables("Borne").Rows(0)(0))

            ' As ImportExportData.ImportData runs them.
            Dim lien As String = "'hostaddr=127.0.0.1 port=5432 dbname=velrelia_t_srv user=postgres password=postgres'"
            Assert.True(loc.BeginTransaction(False))
            ' The deletion runs first, then the six imports in numeric order, all inside one
            ' transaction.
            For Each f In {"DeleteTablesDistantes", "ImportTables1(" & lien & ", '2024-2025')", "ImportTables2(" & lien & ")",
                           "ImportTables3(" & lien & ", '2025-01-15', '2025-01-01', '2025-01-31', '1,3', '10,20', 'True')",
                           "ImportTables4(" & lien & ", '2025-01-15', '1,3', '10,20', 'True')", "ImportTables5(" & lien & ", '2025-01-15', '1,3', '10,20', 'True')",
                           "ImportTables6(" & lien & ", '2025-01-15', '1,3', '10,20', 'True')"}
                ' Passing Nothing as the DataSet discards any result, and False runs the call on
                ' the connection opened above.
                Assert.True(loc.ExecuteStoredProcedure(f, Nothing, False), f & " : " & loc.ErrorMessage)
            Next
            Assert.True(loc.CommitTransaction(False))
            ds = New DataSet
            Assert.True(loc.ExecuteSelect("SELECT string_agg(Etab_Nom, ',') FROM TSF_Etab", "Etab", ds, False))
            Assert.True(loc.ExecuteSelect("SELECT string_agg(Hote_Elenom, ',') FROM TSF_Hote", "Hote", ds, False))
            Assert.True(loc.ExecuteSelect("SELECT Parametre_Valeur FROM ZZZ_Parametre WHERE Parametre_Nom = 'VersionBDD'", "Version", ds, False))
            ' The local establishment is replaced by the server's, and host 11, marked as deleted,
            ' is not copied.
            Assert.Equal("Serveur", ds.Tables("Etab").Rows(0)(0))
            Assert.Equal("PRESENT", ds.Tables("Hote").Rows(0)(0))
            Assert.Equal("57", ds.Tables("Version").Rows(0)(0))
        Finally
            ' The local connection is closed even when an assertion fails, before the global is
            ' restored.
            loc.Close()
            Variables.BDD = ancienne
        End Try
    End Sub

    <Fact>
    Public Sub GetPeriodeQuota_selon_la_frequence_et_la_validite()
        Dim d As Date, f As Date
        Dim jour As New Date(2025, 1, 15, 12, 0, 0) ' a Wednesday
        Assert.True(Journal.GetPeriodeQuota(jour, 4, DBNull.Value, DBNull.Value, d, f))
        ' With 4, the period is the week of the Wednesday: from the Monday two days earlier up to
        ' the tick before the following Monday.
        Assert.Equal({New Date(2025, 1, 13), New Date(2025, 1, 20).AddTicks(-1)}, {d, f})
        Assert.True(Journal.GetPeriodeQuota(jour, 12, New Date(2025, 1, 10), DBNull.Value, d, f))
        ' With 12, the period runs to the last tick of the month, but its start moves forward to
        ' the validity start, the 10th.
        Assert.Equal({New Date(2025, 1, 10), New Date(2025, 2, 1).AddTicks(-1)}, {d, f})
        Assert.True(Journal.GetPeriodeQuota(jour, DBNull.Value, New Date(2025, 1, 1), New Date(2025, 1, 31), d, f))
        ' With no frequency, the validity dates themselves are used, and the end is extended to
        ' the last tick of its day.
        Assert.Equal({New Date(2025, 1, 1), New Date(2025, 2, 1).AddTicks(-1)}, {d, f})
        ' A validity that ended before the given day gives False.
        Assert.False(Journal.GetPeriodeQuota(jour, 1, DBNull.Value, New Date(2025, 1, 14), d, f))
    End Sub

End Class
