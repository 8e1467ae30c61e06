''' <summary>
''' Produces the command strings for one printer model, each starting with Printer.ESC. Init sends
''' ESC "@" and then an ESC GS "t " sequence. Alignment also carries GS, with Gauche giving a0,
''' Centre a1 and Droite a2. In the size suffix the first digit follows Hauteur and the second
''' Largeur, so HauteurDouble gives i10 and LargeurDouble gives i01. Gras maps to E and Normal to F,
''' while Partielle maps to d1 and Total to d2. Any value outside an enum, such as the -1 that
''' TextToPrint stores for an unset setting, falls to Case Else and returns an empty string, so
''' nothing is sent for it.
''' </summary>
Public Class TSP700
    Implements IPrinter

#Region "Declarations"
#End Region

#Region "Constructor"
#End Region

#Region "Properties"
#End Region

#Region "Methods"
    Friend Function Init() As String Implements IPrinter.Init
        Dim Trame As String = ""

        Trame = Printer.ESC & "@"
        Trame &= Printer.ESC & Printer.GS & "t " ' Identification Caractère français
        Return (Trame)
    End Function
    Friend Function Align(ByVal Alignemnt As Printer.Alignement) As String Implements IPrinter.Align
        Select Case Alignemnt
            Case Printer.Alignement.Centre
                Return (Printer.ESC & Printer.GS & "a1")
            Case Printer.Alignement.Droite
                Return (Printer.ESC & Printer.GS & "a2")
            Case Printer.Alignement.Gauche
                Return (Printer.ESC & Printer.GS & "a0")
            Case Else
                Return ("")
        End Select
    End Function
    Friend Function Size(ByVal ftSize As Printer.FontSize) As String Implements IPrinter.Size
        Select Case ftSize
            Case Printer.FontSize.LargeurDouble
                Return (Printer.ESC & "i" & "01")
            Case Printer.FontSize.HauteurDouble
                Return (Printer.ESC & "i1" & "0")
            Case Printer.FontSize.HauteurLargeurDouble
                Return (Printer.ESC & "i11")
            Case Printer.FontSize.Normal
                Return (Printer.ESC & "i00")
            Case Else
                Return ("")
        End Select
    End Function
    Friend Function Style(ByVal ftStyle As Printer.FontStyle) As String Implements IPrinter.Style
        Select Case ftStyle
            Case Printer.FontStyle.Gras
                Return (Printer.ESC & "E")
            Case Printer.FontStyle.Normal
                Return (Printer.ESC & "F")
            Case Else
                Return ("")
        End Select
    End Function
    Friend Function Coupe(ByVal tpCoupe As Printer.CoupePapier) As String Implements IPrinter.Coupe
        Select Case tpCoupe
            Case Printer.CoupePapier.Partielle
                Return (Printer.ESC & "d1")
            Case Printer.CoupePapier.Total
                Return (Printer.ESC & "d2")
            Case Else
                Return ("")
        End Select
    End Function
#End Region

End Class
