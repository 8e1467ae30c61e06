''' <summary>
''' Turns the Printer enums into model-specific command strings; Printer forwards to it and TSP700
''' implements it.
''' </summary>
Public Interface IPrinter
    Function Init() As String
    Function Align(ByVal Alignemnt As Printer.Alignement) As String
    Function Style(ByVal ftStyle As Printer.FontStyle) As String
    Function Size(ByVal ftSize As Printer.FontSize) As String
    Function Coupe(ByVal tpCoupe As Printer.CoupePapier) As String
End Interface
