' Builds the string sent to a receipt printer from the table that TextToPrint fills. The
' constructor picks a model-specific IPrinter, and the interface methods forward to it unchanged.
' GetDataToPrint emits that model's init sequence once, then walks the rows and asks the same
' object for each row's commands. The enums are the shared vocabulary of TextToPrint, Printer and
' TSP700, and the control-character constants are what the model class builds its sequences from.
Imports System.Text


Public Class Printer
    Implements IPrinter

#Region "Declarations"

    Public Enum Model
        TSP700 = 0
    End Enum
    ''' <summary>
    ''' TSP700 maps each member to its own command, so these numbers need not match the printer's
    ''' codes: Droite is 0 here but is sent as a2. TextToPrint stores -1 to mean not set.
    ''' </summary>
    Public Enum Alignement
        Droite = 0
        Centre = 1
        Gauche = 2
    End Enum
    Public Enum FontSize
        Normal = 0
        HauteurDouble = 1
        LargeurDouble = 2
        HauteurLargeurDouble = 3
    End Enum
    Public Enum FontStyle
        Normal = 0
        Gras = 1
    End Enum
    Public Enum CoupePapier
        Partielle = 0
        Total = 1
    End Enum


    ''' <summary>
    ''' ASCII control characters under their standard names, with the decimal code in the trailing
    ''' comment. TSP700 uses ESC and GS from this set.
    ''' </summary>
    Friend Const NUL As String = Chr(&H0) '0
    Friend Const SOH As String = Chr(&H1) '1
    Friend Const STX As String = Chr(&H2) '2
    Friend Const ETX As String = Chr(&H3) '3
    Friend Const EOT As String = Chr(&H4) '4
    Friend Const ENQ As String = Chr(&H5) '5
    Friend Const ACK As String = Chr(&H6) '6
    Friend Const BEL As String = Chr(&H7) '7
    Friend Const HT As String = Chr(&H9) '9
    Friend Const VT As String = Chr(&HB) '11
    Friend Const SO As String = Chr(&HE) '14
    Friend Const SI As String = Chr(&HF) '15
    Friend Const DC1 As String = Chr(&H11) '17
    Friend Const DC2 As String = Chr(&H12) '18
    Friend Const DC3 As String = Chr(&H13) '19
    Friend Const DC4 As String = Chr(&H14) '20
    Friend Const NAK As String = Chr(&H15) '21
    Friend Const CAN As String = Chr(&H18) '24
    Friend Const ESC As String = Chr(&H1B) '27
    Friend Const GS As String = Chr(&H1D) '29

    ''' <summary>
    ''' This is the model-specific builder chosen in New. Only Model.TSP700 is matched, so any other
    ''' value leaves it Nothing.
    ''' </summary>
    Dim _TypePrinter As IPrinter = Nothing
#End Region

#Region "Constructor"

    Public Sub New(ByVal PrinterModel As Model)
        Select Case PrinterModel
            Case Model.TSP700
                _TypePrinter = New TSP700
        End Select
    End Sub
#End Region

#Region "Properties"
#End Region

#Region "Methods"
    Friend Function Init() As String Implements IPrinter.Init
        Return (_TypePrinter.Init)
    End Function
    Friend Function Align(ByVal Alignemnt As Alignement) As String Implements IPrinter.Align
        Return (_TypePrinter.Align(Alignemnt))
    End Function
    Friend Function Size(ByVal ftSize As FontSize) As String Implements IPrinter.Size
        Return (_TypePrinter.Size(ftSize))
    End Function
    Friend Function Style(ByVal ftStyle As FontStyle) As String Implements IPrinter.Style
        Return (_TypePrinter.Style(ftStyle))
    End Function
    Friend Function Coupe(ByVal tpCoupe As CoupePapier) As String Implements IPrinter.Coupe
        Return (_TypePrinter.Coupe(tpCoupe))
    End Function
    ''' <summary>
    ''' Reads the Align, FontStyle, FontSize, Text and CoupePapier columns by name, as
    ''' TextToPrint.NewLine creates them. A table with no rows yields only the Init sequence. The
    ''' order per row is alignment, style, size, text with a line break, then cut, so a cut row from
    ''' CouperPapier writes an empty line before its cut command.
    ''' </summary>
    Friend Function GetDataToPrint(ByVal dt As System.Data.DataTable) As String
        Dim sb As New System.Text.StringBuilder

        sb.Append(_TypePrinter.Init)
        For Each dr As System.Data.DataRow In dt.Rows
            sb.Append(_TypePrinter.Align(CType(dr.Item("Align"), Printer.Alignement)))
            sb.Append(_TypePrinter.Style(CType(dr.Item("FontStyle"), Printer.FontStyle)))
            sb.Append(_TypePrinter.Size(CType(dr.Item("FontSize"), Printer.FontSize)))
            sb.Append(dr.Item("Text") & vbNewLine)
            sb.Append(_TypePrinter.Coupe(CType(dr.Item("CoupePapier"), Printer.CoupePapier)))
        Next
        Return (sb.ToString())
    End Function
#End Region

End Class
