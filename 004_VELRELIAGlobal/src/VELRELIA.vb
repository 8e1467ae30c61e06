Imports System.Resources
Imports Infragistics.Win
Imports VELRELIA.Global

Namespace Global.VELRELIA

    ''' <summary>
    ''' IBAN and BIC of French bank details (RIB: bank 5, branch 5, account 11, key 2). The BIC
    ''' codes come from the file CodesBIC.csv of the configuration folder, one line per bank
    ''' ("bank code;country;BIC") or per branch ("bank and branch code;country;BIC").
    ''' </summary>
    Public Module Iban
        Private _CodesBIC As Dictionary(Of String, String())

        ''' <summary>Loads the BIC codes (again when Recharger is True); False when the file is missing or empty.</summary>
        Public Function InitialiserCodesBIC(ByVal Recharger As Boolean) As Boolean
            If _CodesBIC IsNot Nothing AndAlso Not Recharger Then Return _CodesBIC.Count > 0
            Dim fichier As String = System.IO.Path.Combine(Variables.ConfigDir, "CodesBIC.csv")
            If Not System.IO.File.Exists(fichier) Then Return False
            _CodesBIC = New Dictionary(Of String, String())
            For Each ligne As String In System.IO.File.ReadAllLines(fichier)
                Dim champs As String() = ligne.Split(";"c)
                If champs.Length >= 3 Then _CodesBIC(champs(0).Trim) = {champs(1).Trim.ToUpper, champs(2).Trim.ToUpper}
            Next
            Return _CodesBIC.Count > 0
        End Function

        ''' <summary>Country and BIC of a bank and branch code (10 digits), found by branch, else by bank.</summary>
        Public Function GetBICPaysDepuisBanqueGuichet(ByVal BanqueGuichet As Object, ByRef Pays As String, ByRef BIC As String) As Boolean
            Dim code As String = CStr(BanqueGuichet).Trim
            Dim trouve As String() = Nothing
            If _CodesBIC Is Nothing OrElse Not (_CodesBIC.TryGetValue(code, trouve) OrElse (code.Length >= 5 AndAlso _CodesBIC.TryGetValue(code.Substring(0, 5), trouve))) Then Return False
            Pays = trouve(0)
            BIC = trouve(1)
            Return True
        End Function

        ''' <summary>IBAN of a 23-character RIB in the given country; "" when the RIB is not 23 letters or digits.</summary>
        Public Function GetIBANDepuisRIB(ByVal Rib As Object, ByVal Pays As String) As String
            Dim bban As String = Nettoyer(CStr(Rib))
            If bban.Length <> 23 OrElse Not bban.All(AddressOf Char.IsLetterOrDigit) Then Return ""
            Return Pays & (98 - Modulo97(bban & Pays & "00")).ToString("00") & bban
        End Function

        ''' <summary>True when the IBAN (spaces allowed) has a valid length and check digits.</summary>
        Public Function VerifierIBAN(ByVal sIBAN As String) As Boolean
            Dim s As String = Nettoyer(sIBAN)
            If s.Length < 15 OrElse s.Length > 34 OrElse Not s.All(AddressOf Char.IsLetterOrDigit) Then Return False
            Return Modulo97(s.Substring(4) & s.Substring(0, 4)) = 1
        End Function

        Private Function Nettoyer(ByVal s As String) As String
            Return If(s, "").Replace(" ", "").ToUpper
        End Function

        ''' <summary>Remainder by 97 of the number written with letters as 10 (A) to 35 (Z).</summary>
        Private Function Modulo97(ByVal s As String) As Integer
            Dim reste As Integer = 0
            For Each c As Char In s
                Dim v As Integer = If(Char.IsDigit(c), AscW(c) - 48, AscW(c) - 55)
                reste = (reste * If(v > 9, 100, 10) + v) Mod 97
            Next
            Return reste
        End Function
    End Module

    ''' <summary>Value lists of usages and modes, labelled from the resources.</summary>
    Public NotInheritable Class Liste

        ''' <summary>
        ''' Usages (DataValue = usage number) of an application: Acces for the access control,
        ''' otherwise the meal services switched on in ZZZ_Config (all five when it is not loaded),
        ''' then Extra when it is used.
        ''' </summary>
        Public Shared Function ListeUsage(ByVal _Appli As Appli) As ValueList
            Dim c As VELRELIA.DataClass.ZZZ_Config = Variables.ConfigGeneral
            Dim usages As New List(Of Usage)
            If _Appli = Appli.Acces Then
                usages.Add(Usage.Acces)
            Else
                If c Is Nothing OrElse c.Config_Pdj_Use Then usages.Add(Usage.Petit_Dejeuner)
                If c Is Nothing OrElse c.Config_Coll_Use Then usages.Add(Usage.Collation)
                If c Is Nothing OrElse c.Config_Dej_Use Then usages.Add(Usage.Dejeuner)
                If c Is Nothing OrElse c.Config_Gout_Use Then usages.Add(Usage.Gouter)
                If c Is Nothing OrElse c.Config_Din_Use Then usages.Add(Usage.Diner)
                If c IsNot Nothing AndAlso c.Config_Extra_Use Then usages.Add(Usage.Extra)
            End If
            Return Remplir("VELRELIA.Ressources.Usage", usages.Select(Function(u) CInt(u)))
        End Function

        ''' <summary>Billing modes Argent, Forfait, ForfaitModule, in that order of their numbers.</summary>
        Public Shared ReadOnly Property ListeMode As ValueList
            Get
                Return Remplir("VELRELIA.Ressources.Mode", {CInt(Mode.Argent), CInt(Mode.Forfait), CInt(Mode.ForfaitModule)})
            End Get
        End Property

        Private Shared Function Remplir(ByVal Ressource As String, ByVal Valeurs As IEnumerable(Of Integer)) As ValueList
            Dim rm As New ResourceManager(Ressource, GetType(VELRELIA.Ressources.Ressources).Assembly)
            Dim lst As New ValueList
            For Each v As Integer In Valeurs
                lst.ValueListItems.Add(v, rm.GetString(CStr(v)))
            Next
            Return lst
        End Function
    End Class

    ''' <summary>Helpers called bare by Global.</summary>
    Public Module Fonctions

        ''' <summary>A value list from a query: DataValue from column ColValeur, text from column ColTexte.</summary>
        Public Function RempliValueList(ByVal Sql As String, ByVal ColValeur As String, ByVal ColTexte As String) As ValueList
            Dim ds As New DataSet
            If Not Variables.BDD.ExecuteSelect(Sql, "Liste", ds) Then Throw New Exception(Variables.BDD.ErrorMessage)
            Dim lst As New ValueList
            For Each dr As DataRow In ds.Tables("Liste").Rows
                lst.ValueListItems.Add(dr(ColValeur), dr(ColTexte).ToString)
            Next
            Return lst
        End Function

        ''' <summary>
        ''' Period of an aid granted on Jour: from that day to the end of its school year
        ''' (31 July; the school year starts on 1 August).
        ''' </summary>
        Public Sub GetDatesDebutFinAide(ByVal Jour As Date, ByRef Debut As Date, ByRef Fin As Date)
            Debut = Jour.Date
            Fin = New Date(If(Jour.Month >= 8, Jour.Year + 1, Jour.Year), 7, 31)
        End Sub

        ''' <summary>
        ''' Loads the settings file Appli.CFG of the configuration folder into ConfigTS when it is
        ''' not loaded or Recharger is True, then the connections and the configuration caches
        ''' (GlobalInit.InitConnexionBDD).
        ''' </summary>
        Public Sub InitGlobalData(ByVal Appli As String, ByVal Recharger As Boolean)
            If Recharger OrElse Variables.ConfigTS Is Nothing Then Variables.ConfigTS = New VELRELIA.Config.XMLConfig(System.IO.Path.Combine(Variables.ConfigDir, Appli & ".CFG"))
            If Not GlobalInit.InitConnexionBDD() Then Throw New Exception(Variables.BDD.ErrorMessage)
        End Sub

    End Module

End Namespace
