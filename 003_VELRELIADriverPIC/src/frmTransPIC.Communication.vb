Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

    ''' <summary>Read timeout of the board bus, in milliseconds per byte awaited.</summary>
    Private Const g_cTimeOut As Integer = 100

    Private _PortCom As Integer
    Private _NbLecteurs As Integer

    ''' <summary>
    ''' Reopens the board line on PortCom and empties the boards' buffers (RazCIB), so that the
    ''' auto-configuration starts on a clean bus. A port that cannot open is left closed.
    ''' </summary>
    Private Sub RazCommunication()
        FermerPort()
        ComPIC.Timeout = g_cTimeOut
        If OuvrirPort() = "0" Then RazCIB()
    End Sub

    ''' <summary>Opens the customer display's serial port.</summary>
    Private Sub InitComAfficheurClient(ByVal Port As Integer)
        ComAfficheurClient = New Rs232 With {.Port = Port, .Timeout = g_cTimeOut}
        ComAfficheurClient.Open()
    End Sub

    ''' <summary>
    ''' Prints a test ticket with the container's printer (else the first one configured): through
    ''' the serial printer port when there is one, otherwise through the board at adr.
    ''' </summary>
    Public Sub ImprimerTest(ByVal adr As Integer)
        Dim p As Printer = If(TryCast(Printers(_AppliConteneur), Printer), Printers.Values.OfType(Of Printer).FirstOrDefault)
        If p Is Nothing Then Exit Sub
        Dim t As String = p.Init & p.PreparerLigne("TEST IMPRIMANTE", Printer.FontStyle.Gras, , , Printer.Alignement.Centrer) &
            p.PreparerLigne(DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss")) & p.PreparerLigne("Adresse " & adr) & p.PreparerCoupure(Printer.CoupurePapier.Total)
        If ComImprimante IsNot Nothing Then ImprimerTicket(t) Else ImprimerTicket(adr, p, t)
    End Sub

    ''' <summary>Prints through the board at adr: function U followed by the printer's commands and text.</summary>
    Public Sub ImprimerTicket(ByVal adr As Integer, ByVal Printer As Printer, ByVal TextToPrint As String)
        If adr = 0 OrElse Printer Is Nothing Then Exit Sub
        GetTrans(adr, "U", TextToPrint, False)
    End Sub
End Class
