' Collects lines of text and their print settings as rows of a DataTable, which
' Printer.GetDataToPrint later turns into commands. Any setting a caller leaves out is stored as
' -1, which matches no enum member, so no command is emitted for it.
Imports System

Public Class TextToPrint

#Region "Declarations"
    ''' <summary>
    ''' The table starts with no columns; the first NewLine call adds the schema.
    ''' </summary>
    Private _dt As New DataTable
#End Region

#Region "Constructors"
#End Region

#Region "Properties"

    Friend ReadOnly Property data() As DataTable
        Get
            Return (_dt)
        End Get
    End Property

#End Region

#Region "Methods"

    ''' <summary>
    ''' The shorter overloads pass -1 for every setting they omit. The FontSize and FontStyle
    ''' overloads are told apart by the enum type of their second argument.
    ''' </summary>
    Public Sub NewLine()
        NewLine("", CType(-1, Printer.Alignement), CType(-1, Printer.FontStyle), CType(-1, Printer.FontSize))
    End Sub
    Public Sub NewLine(ByVal Text As String)
        NewLine(Text, CType(-1, Printer.Alignement), CType(-1, Printer.FontStyle), CType(-1, Printer.FontSize))
    End Sub
    Public Sub NewLine(ByVal Text As String, ByVal Align As Printer.Alignement)
        NewLine(Text, Align, CType(-1, Printer.FontStyle), CType(-1, Printer.FontSize))
    End Sub
    Public Sub NewLine(ByVal Text As String, ByVal ftSize As Printer.FontSize)
        NewLine(Text, CType(-1, Printer.Alignement), CType(-1, Printer.FontStyle), ftSize)
    End Sub
    Public Sub NewLine(ByVal Text As String, ByVal ftStyle As Printer.FontStyle)
        NewLine(Text, CType(-1, Printer.Alignement), ftStyle, CType(-1, Printer.FontSize))
    End Sub
    Public Sub NewLine(ByVal Text As String, ByVal Align As Printer.Alignement, ByVal ftStyle As Printer.FontStyle)
        NewLine(Text, Align, ftStyle, CType(-1, Printer.FontSize))
    End Sub
    Public Sub NewLine(ByVal Text As String, ByVal Align As Printer.Alignement, ByVal ftStyle As Printer.FontStyle, ByVal ftSize As Printer.FontSize)
        Dim dr As System.Data.DataRow

        ' These column names must match the names that GetDataToPrint reads.
        If _dt.Columns.Count = 0 Then
            _dt.Columns.Add("Text", GetType(String))
            _dt.Columns.Add("Align", GetType(Printer.Alignement))
            _dt.Columns.Add("FontStyle", GetType(Printer.FontStyle))
            _dt.Columns.Add("FontSize", GetType(Printer.FontSize))
            _dt.Columns.Add("CoupePapier", GetType(Printer.CoupePapier))
        End If
        dr = _dt.NewRow
        dr.Item("Text") = Text
        dr.Item("Align") = Align
        dr.Item("FontStyle") = ftStyle
        dr.Item("FontSize") = ftSize
        ' A text row never cuts the paper; cuts are separate rows added by CouperPapier.
        dr.Item("CoupePapier") = -1
        _dt.Rows.Add(dr)
    End Sub
    ''' <summary>
    ''' Adds a cut row with empty text and unset settings. While the table has no columns the
    ''' request is ignored, so a cut asked for before any NewLine is dropped.
    ''' </summary>
    Public Sub CouperPapier(ByVal Coupe As Printer.CoupePapier)
        Dim dr As System.Data.DataRow

        If _dt.Columns.Count > 0 Then
            dr = _dt.NewRow
            dr.Item("Text") = ""
            dr.Item("Align") = -1
            dr.Item("FontStyle") = -1
            dr.Item("FontSize") = -1
            dr.Item("CoupePapier") = Coupe
            _dt.Rows.Add(dr)
        End If
    End Sub
#End Region

End Class
