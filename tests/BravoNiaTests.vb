Imports System.IO
Imports System.Net
Imports System.Web.Services.Protocols
Imports VELRELIA.BravoNia

''' <summary>
''' The SOAP proxies against the stand-in stubs/SoapService, at the addresses of tests/app.config.
''' </summary>
Public Class BravoNiaTests
    Implements IClassFixture(Of SoapServiceHost)

    ''' <summary>
    ''' The class fixture that xUnit creates once for this class and injects into each test
    ''' instance; only its BookingsFile is used here, to give the service the bookings it returns.
    ''' </summary>
    Private ReadOnly Host As SoapServiceHost

    Public Sub New(host As SoapServiceHost)
        Me.Host = host
    End Sub

    ''' <summary>
    ''' Each optional value gets its ...Specified flag set to True, because the XML serializer
    ''' leaves out a value-type member whose Specified flag is False, so SaleDate, GuestNumber and
    ''' TtcAmount would not be sent.
    ''' </summary>
    Private Shared Function Collection(day As Date, guests As Integer, amount As Decimal) As Conso.CashCollection
        Return New Conso.CashCollection With {.SaleDate = day, .SaleDateSpecified = True, .DestinationCode = "DINL", .CategoryCode = "03",
            .GuestNumber = guests, .GuestNumberSpecified = True, .TtcAmount = amount, .TtcAmountSpecified = True}
    End Function

    ''' <summary>
    ''' A leaf level that carries one account with one transaction log of -2.50 and one resource
    ''' priced 3.10; the code becomes the account key that later bookings refer to.
    ''' </summary>
    Private Shared Function Diner(code As String, name As String) As Hote.level
        Dim log As New Hote.TransactionLog With {.Amount = -2.5D, .AmountSpecified = True, .BillNumber = "P12", .Comment = "Repas",
            .TransactionDate = Date.Today, .TransactionDateSpecified = True}
        Return New Hote.level With {.internalCode1 = code, .name = name, .credit = 12.5D, .creditSpecified = True,
            .resources = {New Hote.resource With {.internalCode = "3", .price = 3.1D, .priceSpecified = True}},
            .userAccount = New Hote.account With {.internalCode = "pwd", .name = name, .transactionLogs = {log}}}
    End Function

    <Fact>
    Public Sub SalesSentAreReadBackByRegisterAndDateRange()
        ' Two sale days are sent for one register, and then a date filter reads back only the
        ' first one.
        Dim svc As Conso.ServiceCateringSales = SoapServiceHost.Sales()
        Dim reg As New Conso.CashRegister With {.Identity = "ETAB-59", .DocumentNumber = "1", .NumberDayCashCollection = 7, .NumberDayCashCollectionSpecified = True,
            .CashCollectionList = {Collection(#3/1/2030#, 42, 45.75D), Collection(#3/5/2030#, 40, 41D)}}
        Dim sent = svc.SendSales(SoapServiceHost.Key, New Conso.SalesMessage With {.CashRegisterList = {reg}})
        Assert.Equal("1 cash register(s) received", sent(0).message)

        Dim back As Conso.SalesMessage = Nothing
        ' The range from 3/1 to 3/3 keeps the 3/1 collection and leaves out the 3/5 one, so
        ' exactly one register with one collection must come back.
        Dim filter As New Conso.Filter With {.SearchInternalCode = "ETAB-59", .From = #3/1/2030#, .FromSpecified = True, .To = #3/3/2030#, .ToSpecified = True}
        svc.GetSales(SoapServiceHost.Key, filter, back)
        Dim got As Conso.CashCollection = Assert.Single(Assert.Single(back.CashRegisterList).CashCollectionList)
        Assert.Equal(#3/1/2030#, got.SaleDate)
        Assert.Equal(42, got.GuestNumber)
        Assert.Equal(45.75D, got.TtcAmount)
    End Sub

    <Fact>
    Public Sub AccountsArePosted()
        ' Three nested levels (establishment, class, diner) and one account on the diner, which
        ' gives the counts in the expected reply.
        Dim grp As New Hote.level With {.name = "6A", .internalCode1 = "6A", .childsLevel = {Diner("123.00007.7", "DUPONT Lea")}}
        Dim etab As New Hote.level With {.name = "College", .internalCode1 = "123.1", .childsLevel = {grp}}
        Dim res = SoapServiceHost.Trade().post(SoapServiceHost.Key, New Hote.postMessage With {.data = {etab}})
        Assert.Equal("3 level(s), 1 account(s) received", Assert.Single(res).message)
    End Sub

    <Fact>
    Public Sub BookingsAndCancellationsAreReadForADateRange()
        Dim svc As Hote.ExternalTrade = SoapServiceHost.Trade()
        ' The diner is posted first so the service knows the account code that both bookings file
        ' lines name.
        svc.post(SoapServiceHost.Key, New Hote.postMessage With {.data = {Diner("123.00042.7", "MARTIN Paul")}})
        ' Each line gives a kind, a date, the detail's internal code and an account code. The
        ' assertions expect the booking line in data(0) and the undo line in data(1), the reverse
        ' of the file order.
        File.WriteAllLines(Host.BookingsFile, {"undo,2030-01-12,5,123.00042.7", "booking,2030-02-10,3,123.00042.7"})

        Dim msg As Hote.getMessage = Nothing
        svc.get(SoapServiceHost.Key, #1/1/2030#, True, #1/31/2030#, True, msg)
        Assert.Equal(2, msg.data.Length)
        Dim booked As Hote.stageDetail = Assert.Single(msg.data(0).booking.detail)
        Assert.Equal("3", booked.internalCode)
        Assert.Equal("2030-01-10", booked.extraInformation)
        Assert.Equal("MARTIN Paul", booked.recipient.name)
        Assert.Equal("MARTIN Paul", msg.data(0).booking.account.name)
        Assert.Equal("5", Assert.Single(msg.data(1).undo.detail).internalCode)
    End Sub

    <Fact>
    Public Sub AWrongKeyGetsTheServiceFault()
        ' A wrong key makes the service answer with a SOAP fault, and the proxy raises it as
        ' SoapException.
        Dim ex = Assert.Throws(Of SoapException)(Sub() Call SoapServiceHost.Trade().post("WRONG", New Hote.postMessage With {.data = {}}))
        Assert.Contains("Unknown identification key", ex.Message)
    End Sub

    <Fact>
    Public Sub AFaultReachesTheAsyncHandler()
        Dim svc As Hote.ExternalTrade = SoapServiceHost.Trade()
        Dim args As Hote.getCompletedEventArgs = Nothing
        Dim done As New Threading.ManualResetEvent(False)
        ' The handler runs when the async call completes; it keeps the event args and signals the
        ' waiting test thread.
        AddHandler svc.getCompleted, Sub(s, e)
                                         args = e
                                         done.Set()
                                     End Sub
        svc.getAsync("WRONG", #1/1/2030#, True, #1/31/2030#, True, Nothing)
        ' The 10-second limit makes a callback that never comes fail the test instead of hanging
        ' it.
        Assert.True(done.WaitOne(10000))
        Assert.IsType(Of SoapException)(args.Error)
        ' The result property of a failed async call rethrows the error wrapped in
        ' TargetInvocationException, as AsyncCompletedEventArgs does when Error is set.
        Assert.Throws(Of Reflection.TargetInvocationException)(Function() args.message)
    End Sub

    <Fact>
    Public Sub AServiceThatIsNotThereFailsTheCall()
        ' Port 0 lets the OS pick a free port; the listener is stopped again so nothing listens
        ' there and the call gets a WebException.
        Dim free As New Sockets.TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim svc As New Conso.ServiceCateringSales With {.Url = "http://127.0.0.1:" & port & "/ServiceCateringSales.svc"}
        Assert.Throws(Of WebException)(Sub() svc.SendSales(SoapServiceHost.Key, New Conso.SalesMessage))
    End Sub
End Class
