Imports System.Reflection
Imports Microsoft.VisualBasic.CompilerServices
Imports VELRELIA.Config
Imports VELRELIA.DataClass
Imports VELRELIA.ClientWinSock
Imports VELRELIA.Protocole

''' <summary>
''' Start-up of the library: database connections from the settings file ConfigTS
''' (ConfigDir\TS.CFG when the application has not loaded it) and the configuration caches of
''' Variables; name of the database; update order to the TeamBox.
''' </summary>
Public Class GlobalInit

    ''' <summary>
    ''' Settings read: sIpServerBDD (default 127.0.0.1), iPortServerBDD (5432), sNomBDD (see
    ''' GetDBName), sPwdBDD (password of user postgres), sTeamBoxUser / sTeamBoxPwd (login of the
    ''' TeamBox web service). BDDServeur points at the central server sIpReseau:iPortIpReseau of
    ''' ConfigIPK when the terminal has one. Returns False when the database cannot be read.
    ''' </summary>
    Public Shared Function InitConnexionBDD() As Boolean
        If Variables.ConfigTS Is Nothing Then Variables.ConfigTS = New XMLConfig(System.IO.Path.Combine(Variables.ConfigDir, "TS.CFG"))
        Dim cfg As XMLConfig = Variables.ConfigTS
        Variables.IpBDD = CStr(cfg.Value("sIpServerBDD", "127.0.0.1"))
        Variables.PortBDD = CStr(cfg.Value("iPortServerBDD", "5432"))
        Dim sPwd As String = CStr(cfg.Value("sPwdBDD", ""))
        Variables.BDD.ConnectionString = ChaineConnexion(If(Variables.IpBDD = "", "127.0.0.1", Variables.IpBDD), Variables.PortBDD, sPwd)
        If Variables.ConfigIPK IsNot Nothing AndAlso CStr(Variables.ConfigIPK.Value("sIpReseau", "")) <> "" Then
            Variables.BDDServeur.ConnectionString = ChaineConnexion(CStr(Variables.ConfigIPK.Value("sIpReseau", "")), CStr(Variables.ConfigIPK.Value("iPortIpReseau", "5432")), sPwd)
        End If
        If Not Variables.BDD.Open() Then Return False
        Try
            Variables.ListAppli = Charger(Of Integer, TSF_Appli)("SELECT * FROM TSF_Appli", "Appli_Id")
            Variables.ListExploitSelf = Charger(Of Long, TSF_ExploitSelf)("SELECT * FROM TSF_ExploitSelf", "Etab_Id")
            ' The row class spells two authorisations "Aurorise" as the code reads them.
            Variables.ListEtabConfig = Charger(Of Long, TSF_EtabConfig)("SELECT *, (to_jsonb(e) ->> 'etabespacenum_autorisereserv')::boolean AS EtabEspaceNum_AuroriseReserv, (to_jsonb(e) ->> 'etabespacenum_autorisecafeteria')::boolean AS EtabEspaceNum_AuroriseCafeteria" _
                & " FROM TSF_EtabConfig INNER JOIN TSF_Etab USING (Etab_Id) LEFT JOIN TSF_EtabInfos USING (EtabInfos_Id) LEFT JOIN INT_EtabEspaceNum e USING (Etab_Id)", "Etab_Id")
            Variables.ListEtablissement = Charger(Of Integer, clsEtablissement)("SELECT Etab_Id, Etab_Nom FROM TSF_Etab", "Etab_Id")
            Variables.ListConfigReserv = Charger(Of Integer, RSV_Config)("SELECT * FROM RSV_Config", "Etab_Id")
            Variables.ListConfigCafet = Charger(Of Integer, CFT_Config)("SELECT * FROM CFT_Config", "Config_Id")
            Variables.ListParametre = Charger(Of String, ZZZ_Parametre)("SELECT * FROM ZZZ_Parametre", "Parametre_Nom")
            ' Rights of the current user (User_Id) through his groups; Autorisation reads them. Of two
            ' groups giving the same right, the larger access comes last and wins.
            Variables.ListDroits = Charger(Of Droit, clsDroit)("SELECT DroitGroupe_Droit_Soft, DroitGroupe_Type_Acces AS TypeAcces, DroitGroupe_Particularite AS Particularite FROM TSF_DroitGroupe INNER JOIN TSF_UsersInGroupe USING (GroupeUser_Id) WHERE User_Id = @p0 ORDER BY DroitGroupe_Type_Acces", "DroitGroupe_Droit_Soft", Variables.User_Id)
            Dim lstConfig = Charger(Of Integer, ZZZ_Config)("SELECT 0 AS Cle, * FROM ZZZ_Config LIMIT 1", "Cle")
            Variables.ConfigGeneral = lstConfig.Values.FirstOrDefault
            Dim ds As New DataSet
            If Not Variables.BDD.ExecuteSelect("SELECT Pc_IpAddress FROM ZZZ_Pc WHERE Pc_Box = True", "Box", ds, False) Then Throw New Exception(Variables.BDD.ErrorMessage)
            If ds.Tables("Box").Rows.Count > 0 Then TeamBoxClientWS.AdresseIp = CStr(Conversion.Convert.SiDbNull(ds.Tables("Box").Rows(0)(0), Conversion.Convert.RetourDbNull.ChaineVide))
            TeamBoxClientWS.User_Nom = CStr(cfg.Value("sTeamBoxUser", ""))
            TeamBoxClientWS.User_Pwd = CStr(cfg.Value("sTeamBoxPwd", ""))
            Return Variables.BDD.Close()
        Catch ex As Exception
            Variables.BDD.Close()
            Variables.BDD.ErrorMessage = ex.Message
            Return False
        End Try
    End Function

    ''' <summary>Database name: setting sNomBDD of ConfigTS, "velrelia" by default.</summary>
    Public Shared Function GetDBName() As String
        If Variables.ConfigTS Is Nothing Then Return "velrelia"
        Return CStr(Variables.ConfigTS.Value("sNomBDD", "velrelia"))
    End Function

    ''' <summary>Sends the update order to the TeamBox on its command port; throws on failure.</summary>
    Public Shared Sub EnvoyerCommandeUpdateTeamBox()
        Dim sIp As String = TeamBox.GetIpTeamBox()
        If String.IsNullOrEmpty(sIp) Then Throw New Exception("Aucune TEAM-Box n'est connue.")
        Dim sErreur As String = ""
        Dim client As New AsynchronousClient(sIp.Split(":"c)(0), 12003)
        If Not client.Send(Protocole.Action.MAJTeamBox, CStr(CInt(TeamBox.Ordre.Maj)), sErreur) Then Throw New Exception(sErreur)
    End Sub

    Private Shared Function ChaineConnexion(ByVal sHote As String, ByVal sPort As String, ByVal sPwd As String) As String
        Dim csb As New Npgsql.NpgsqlConnectionStringBuilder
        csb.Host = sHote
        csb.Port = CInt(sPort)
        csb.Database = GetDBName()
        csb.Username = "postgres"
        csb.Password = sPwd
        Return csb.ConnectionString
    End Function

    ''' <summary>Reads the rows of sSql into objects of T keyed by column sCle, filling by column name.</summary>
    Private Shared Function Charger(Of K, T As New)(ByVal sSql As String, ByVal sCle As String, ByVal ParamArray valeurs() As Object) As Dictionary(Of K, T)
        Dim ds As New DataSet
        If Not Variables.BDD.ExecuteSelect(sSql, "Liste", ds, False, valeurs) Then Throw New Exception(Variables.BDD.ErrorMessage)
        Dim lst As New Dictionary(Of K, T)
        For Each dr As DataRow In ds.Tables("Liste").Rows
            Dim o As New T
            For Each col As DataColumn In ds.Tables("Liste").Columns
                If Not IsDBNull(dr(col)) Then Affecter(o, col.ColumnName, dr(col))
            Next
            lst(CType(Conversions.ChangeType(dr(sCle), GetType(K)), K)) = o
        Next
        Return lst
    End Function

    Private Shared Sub Affecter(ByVal o As Object, ByVal sNom As String, ByVal v As Object)
        Const F As BindingFlags = BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.IgnoreCase
        Try
            Dim p As PropertyInfo = o.GetType.GetProperty(sNom, F)
            Dim fi As FieldInfo = o.GetType.GetField(sNom, F)
            Dim tp As Type = If(p IsNot Nothing AndAlso p.CanWrite, p.PropertyType, If(fi IsNot Nothing, fi.FieldType, Nothing))
            If tp Is Nothing Then Return
            If TypeOf v Is TimeSpan AndAlso tp Is GetType(Date) Then
                v = Date.MinValue.Add(CType(v, TimeSpan))
            ElseIf tp.IsEnum Then
                v = [Enum].ToObject(tp, Conversions.ChangeType(v, [Enum].GetUnderlyingType(tp)))
            Else
                v = Conversions.ChangeType(v, tp)
            End If
            If p IsNot Nothing AndAlso p.CanWrite Then p.SetValue(o, v, Nothing) Else fi.SetValue(o, v)
        Catch
            ' A column the row class cannot hold is left out.
        End Try
    End Sub

End Class
