Imports VELRELIA.BravoNia

Module Program
    ' Sends today's sales of one cash register and reads them back; the service address comes from App.config.
    Sub Main(args As String())
        Dim key As String = If(args.Length > 0, args(0), "")
        Dim svc As New Conso.ServiceCateringSales
        ' Each value goes with its Specified flag set to True, because generated SOAP proxies omit
        ' an optional value field whose Specified flag is False.
        Dim jour As New Conso.CashCollection With {.SaleDate = Date.Today, .SaleDateSpecified = True, .GuestNumber = 42,
            .GuestNumberSpecified = True, .TtcAmount = 137.5D, .TtcAmountSpecified = True}
        Dim caisse As New Conso.CashRegister With {.Identity = "ETAB-1", .CashCollectionList = {jour}}
        ' Only the message of the first result that SendSales returns is printed.
        Console.WriteLine(svc.SendSales(key, New Conso.SalesMessage With {.CashRegisterList = {caisse}})(0).message)

        Dim lu As Conso.SalesMessage = Nothing
        ' The filter narrows the read to register ETAB-1 and today's date, both bounds inclusive;
        ' lu is passed in for the call to fill.
        svc.GetSales(key, New Conso.Filter With {.SearchInternalCode = "ETAB-1", .From = Date.Today, .FromSpecified = True,
            .To = Date.Today, .ToSpecified = True}, lu)
        ' Only the first register returned is read, so at least one must come back.
        For Each c In lu.CashRegisterList(0).CashCollectionList
            Console.WriteLine("{0:d}: {1} couverts, {2} EUR", c.SaleDate, c.GuestNumber, c.TtcAmount)
        Next
    End Sub
End Module
