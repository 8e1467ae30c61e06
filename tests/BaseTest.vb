Imports System.IO
Imports VELRELIA.Config
Imports VELRELIA.Global
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Start of the Global tests: a database made from base.sql, then ConfigTS and GlobalInit as an application does.</summary>
Friend Module BaseTest

    ''' <summary>Creates database nom from the base schema, runs sql on it, points ConfigTS at it and runs GlobalInit.</summary>
    Friend Function InitGlobal(ByVal nom As String, Optional ByVal sql As String = "") As VELRELIA.Database.BddNpgsql
        ' Closes the idle pooled connections of the earlier tests' databases (PostgreSQL allows 100).
        Npgsql.NpgsqlConnection.ClearAllPools()
        Dim bdd = GlobalBddTests.CreerBase(nom)
        If sql <> "" Then Assert.True(bdd.ExecuteCommand(sql), bdd.ErrorMessage)
        Variables._ConfigDir = Path.Combine(Path.GetTempPath(), "velrelia-config-" & nom)
        Directory.CreateDirectory(Variables._ConfigDir)
        Variables.AppDir = Variables._ConfigDir
        Dim cfg As New XMLConfig(Path.Combine(Variables.ConfigDir, "TS.CFG"))
        cfg.SetValue("sIpServerBDD", "127.0.0.1")
        cfg.SetValue("iPortServerBDD", 5432)
        cfg.SetValue("sNomBDD", nom)
        cfg.SetValue("sPwdBDD", "postgres", True, True)
        Variables.ConfigTS = Nothing
        Assert.True(GlobalInit.InitConnexionBDD(), Variables.BDD.ErrorMessage)
        Return bdd
    End Function

    ''' <summary>The rows of a query on bdd.</summary>
    Friend Function Lire(ByVal bdd As VELRELIA.Database.BddNpgsql, ByVal sql As String) As DataTable
        Dim ds As New DataSet
        Assert.True(bdd.ExecuteSelect(sql, "T", ds), bdd.ErrorMessage)
        Return ds.Tables("T")
    End Function

    ''' <summary>The first value of a query on bdd.</summary>
    Friend Function Valeur(ByVal bdd As VELRELIA.Database.BddNpgsql, ByVal sql As String) As Object
        Return Lire(bdd, sql).Rows(0)(0)
    End Function

    ''' <summary>Copies a stand-in tool (built beside the tests) into AppDir\BIN, where the code runs it.</summary>
    Friend Sub Outil(ByVal exe As String)
        Directory.CreateDirectory(Path.Combine(Variables.AppDir, "BIN"))
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, exe), Path.Combine(Variables.AppDir, "BIN", exe), True)
    End Sub

    ''' <summary>Brings the database of InitGlobal to version 57 as an installed site has it; the upgrade first saves it with the backup tool.</summary>
    Friend Sub MettreA57()
        Outil("SauveTS.exe")
        Environment.SetEnvironmentVariable("PGPASSWORD", "postgres") ' pg_dump, run by the backup tool, takes its password from here
        Assert.True(Global.VELRELIA.Global.DataBase.UpgradeDataBase(53), Variables.BDD.ErrorMessage)
    End Sub

End Module
