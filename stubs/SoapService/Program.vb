' Stand-in for the three remote SOAP services that VELRELIA.BravoNia calls: the catering sales
' service (ServiceCateringSales: SendSales, GetSales), the diner accounts service
' (ExternalTrade V_2_0: post, get) and the bookings service (ExternalTrade V_1_0: get). SOAP 1.1,
' document/literal wrapped, on 127.0.0.1 only; any path is served, the operation is the body's
' first element; a path with /V_1_0/ is the bookings service, whose get answers in the V_1_0
' namespaces. It keeps what it is sent in memory
' and answers from it; the bookings and cancellations that get returns come from its command line
' and from a file read again at each get.
'   mono SoapService.exe [port] [--key KEY]... [--file FILE] [booking|undo,yyyy-MM-dd,usage,internalCode1]...
' port defaults to 8765. With --key, any other identificationKey gets a SOAP fault. FILE holds
' one booking|undo,... line each, as on the command line.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Xml.Linq

Module Program
    ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"
    ReadOnly Tempuri As XNamespace = "http://tempuri.org/"
    Const Sales As String = "http://schemas.datacontract.org/2004/07/MdbProcurement.Fenraren.RestaurationCommercial.Services"
    ReadOnly SalesNs As XNamespace = Sales
    ReadOnly ContractNs As XNamespace = Sales & ".v1_1.contract"
    Const Ext As String = "http://schemas.datacontract.org/2004/07/TirelSystem.portal.externals"
    ReadOnly ExtNs As XNamespace = Ext

    ReadOnly Keys As New List(Of String)
    ReadOnly Entries As New List(Of String)
    Dim EntryFile As String
    ' What was sent: cash registers (SendSales), levels and their accounts by internalCode1 (post).
    ReadOnly Registers As New List(Of XElement)
    ReadOnly Levels As New Dictionary(Of String, XElement)
    ReadOnly Accounts As New Dictionary(Of String, XElement)

    Sub Main(args As String())
        Dim port As Integer = 8765
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i)
                Case "--key" : i += 1 : Keys.Add(args(i))
                Case "--file" : i += 1 : EntryFile = args(i)
                Case Else
                    Dim n As Integer
                    If Integer.TryParse(args(i), n) Then port = n Else Entries.Add(args(i))
            End Select
            i += 1
        End While
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("SoapService listening on http://127.0.0.1:" & port & "/")
        Console.Out.Flush()
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim answer As XElement
            Try
                Dim op As XElement = XDocument.Load(ctx.Request.InputStream).Root.Element(Soap + "Body").Elements().First()
                Dim key As String = Value(op, "identificationKey")
                If Keys.Count > 0 AndAlso Not Keys.Contains(key) Then Throw New InvalidOperationException("Unknown identification key")
                Select Case op.Name.LocalName
                    Case "SendSales" : answer = SendSales(op)
                    Case "GetSales" : answer = GetSales(op)
                    Case "post" : answer = Post(op)
                    Case "get" : answer = [Get](op, If(ctx.Request.Url.AbsolutePath.Contains("/V_1_0/"), ".V_1_0", ".V_2_0"))
                    Case Else : Throw New InvalidOperationException("Unknown operation " & op.Name.LocalName)
                End Select
            Catch ex As Exception
                status = 500
                answer = New XElement(Soap + "Fault", New XElement("faultcode", "soap:Client"), New XElement("faultstring", ex.Message), New XElement("detail"))
            End Try
            Dim body As Byte() = Encoding.UTF8.GetBytes(New XDocument(New XElement(Soap + "Envelope",
                New XAttribute(XNamespace.Xmlns + "soap", Soap), New XElement(Soap + "Body", answer))).ToString())
            ctx.Response.StatusCode = status
            ctx.Response.ContentType = "text/xml; charset=utf-8"
            ctx.Response.ContentLength64 = body.Length
            ctx.Response.OutputStream.Write(body, 0, body.Length)
            ctx.Response.Close()
        Loop
    End Sub

    Function Child(e As XElement, name As String) As XElement
        Return If(e Is Nothing, Nothing, e.Elements().FirstOrDefault(Function(c) c.Name.LocalName = name))
    End Function

    Function Children(e As XElement, name As String) As IEnumerable(Of XElement)
        Return If(e Is Nothing, Enumerable.Empty(Of XElement)(), e.Elements().Where(Function(c) c.Name.LocalName = name))
    End Function

    Function Value(e As XElement, name As String) As String
        Dim c As XElement = Child(e, name)
        Return If(c Is Nothing, Nothing, c.Value)
    End Function

    ' A date as the sender wrote it (its own clock, offset left aside), or Nothing when absent.
    Function DateOf(s As String) As Date?
        If String.IsNullOrEmpty(s) Then Return Nothing
        Return DateTimeOffset.Parse(s, Globalization.CultureInfo.InvariantCulture).DateTime.Date
    End Function

    Function InRange(d As Date?, from As Date?, [to] As Date?) As Boolean
        Return d.HasValue AndAlso (Not from.HasValue OrElse d >= from) AndAlso (Not [to].HasValue OrElse d <= [to])
    End Function

    Function Results(op As String, ns As XNamespace, message As String) As XElement
        Return New XElement(Tempuri + (op & "Response"), New XElement(Tempuri + (op & "Result"),
            New XElement(ns + "result", New XElement(ns + "message", message), New XElement(ns + "status", 0))))
    End Function

    Function SendSales(op As XElement) As XElement
        Dim regs = Children(Child(Child(op, "objMessage"), "CashRegisterList"), "CashRegister").ToList()
        Registers.AddRange(regs.Select(Function(r) New XElement(r)))
        Return Results("SendSales", SalesNs, regs.Count & " cash register(s) received")
    End Function

    ' Registers whose Identity is SearchInternalCode (when given), with their collections whose
    ' SaleDate lies between From and To (each bound when given).
    Function GetSales(op As XElement) As XElement
        Dim search As XElement = Child(op, "search")
        Dim code As String = Value(search, "SearchInternalCode")
        Dim from As Date? = DateOf(Value(search, "From")), [to] As Date? = DateOf(Value(search, "To"))
        Dim found As New List(Of XElement)
        For Each reg As XElement In Registers
            If Not String.IsNullOrEmpty(code) AndAlso Value(reg, "Identity") <> code Then Continue For
            Dim copy As New XElement(reg)
            Dim list As XElement = Child(copy, "CashCollectionList")
            If list IsNot Nothing Then
                Children(list, "CashCollection").Where(Function(c) Not InRange(DateOf(Value(c, "SaleDate")), from, [to])).ToList().ForEach(Sub(c) c.Remove())
                If Not list.HasElements Then Continue For
            End If
            found.Add(copy)
        Next
        Dim answer As XElement = Results("GetSales", SalesNs, found.Count & " cash register(s) found")
        answer.Add(New XElement(Tempuri + "objMessage", New XElement(ContractNs + "CashRegisterList", found)))
        Return answer
    End Function

    Function Post(op As XElement) As XElement
        Dim nLevels As Integer = 0, nAccounts As Integer = 0
        Dim pending As New Stack(Of XElement)(Children(Child(Child(op, "message"), "data"), "level"))
        While pending.Count > 0
            Dim lvl As XElement = pending.Pop()
            Dim code As String = If(Value(lvl, "internalCode1"), "")
            Levels(code) = New XElement(lvl) : nLevels += 1
            Dim acct As XElement = Child(lvl, "userAccount")
            If acct IsNot Nothing AndAlso acct.HasElements Then Accounts(code) = New XElement(acct) : nAccounts += 1
            For Each c As XElement In Children(Child(lvl, "childsLevel"), "level") : pending.Push(c) : Next
        End While
        Return Results("post", ExtNs, nLevels & " level(s), " & nAccounts & " account(s) received")
    End Function

    ' Bookings and cancellations whose meal date lies between from and to. A diner known from post
    ' comes back with its name and its account.
    Function [Get](op As XElement, version As String) As XElement
        Dim GetNs As XNamespace = Ext & version & ".domains.getContract", PostNs As XNamespace = Ext & version & ".domains.postContract"
        Dim from As Date? = DateOf(Value(op, "from")), [to] As Date? = DateOf(Value(op, "to"))
        Dim lines As New List(Of String)(Entries)
        If EntryFile IsNot Nothing AndAlso File.Exists(EntryFile) Then lines.AddRange(File.ReadAllLines(EntryFile))
        Dim trans As New List(Of XElement)
        For Each line As String In lines.Where(Function(l) l.Trim() <> "")
            Dim f As String() = line.Trim().Split(","c)
            If f.Length <> 4 OrElse (f(0) <> "booking" AndAlso f(0) <> "undo") Then Throw New InvalidOperationException("Bad entry " & line)
            If Not InRange(DateOf(f(1)), from, [to]) Then Continue For
            Dim recipient As New XElement(GetNs + "recipient", New XElement(PostNs + "internalCode1", f(3)))
            Dim stage As New XElement(GetNs + f(0))
            If Levels.ContainsKey(f(3)) Then recipient.Add(New XElement(PostNs + "name", Value(Levels(f(3)), "name")))
            If Accounts.ContainsKey(f(3)) Then stage.Add(New XElement(GetNs + "account", Accounts(f(3)).Elements()))
            stage.Add(New XElement(GetNs + "detail", New XElement(GetNs + "stageDetail",
                New XElement(If(version = ".V_1_0", GetNs, PostNs) + "internalCode", f(2)), New XElement(GetNs + "extraInformation", f(1)), recipient)))
            trans.Add(New XElement(GetNs + "transaction", stage))
        Next
        Dim answer As XElement = Results("get", ExtNs, trans.Count & " transaction(s)")
        answer.Add(New XElement(Tempuri + "message", New XElement(XNamespace.Get(Ext & version) + "data", trans)))
        Return answer
    End Function
End Module
