''' <summary>
''' Trace window of the board bus that CommandesPIC drives, in the style of frmTransPIC: frames sent
''' ("adr,frame": address in purple, frame in red), frames received (blue), and the board addresses,
''' with the board last exchanged with selected. It traces only while shown; closing only hides it.
''' </summary>
Friend Class frmTrans
    Inherits System.Windows.Forms.Form

    Private ReadOnly txtTrans As New RichTextBox With {.Dock = DockStyle.Fill, .ReadOnly = True}
    Private ReadOnly txtPic As New ListBox With {.Dock = DockStyle.Left, .Width = 60}

    Public Sub New()
        Text = "Trans PIC"
        ClientSize = New Size(640, 400)
        Controls.AddRange(New Control() {txtTrans, txtPic})
    End Sub

    Public Sub Init(ByVal CartesPIC As Dictionary(Of Integer, DriverPIC.CartePIC))
        txtPic.Items.Clear()
        For Each PIC As DriverPIC.CartePIC In CartesPIC.Values
            txtPic.Items.Add(PIC.Adresse)
        Next
    End Sub

    Public Sub TraceDataTX(ByVal data As String)
        Dim index As Integer = data.IndexOf(",")
        Tracer(data.Substring(0, index), Color.Purple)
        Tracer(data.Substring(index + 1), Color.Red)
    End Sub

    Public Sub TraceDataRX(ByVal data As String)
        Tracer(data, Color.Blue)
    End Sub

    Public Sub ChangeEtatPIC(ByVal adr As Integer)
        txtPic.SelectedIndex = txtPic.Items.IndexOf(adr)
    End Sub

    Private Sub Tracer(ByVal data As String, ByVal Couleur As Color)
        If Not Visible OrElse data = "" Then Exit Sub
        ' Cleared when long, as frmTransPIC clears a full trace.
        If txtTrans.TextLength > 20000 Then txtTrans.Clear()
        txtTrans.SelectionStart = txtTrans.TextLength
        txtTrans.SelectionColor = Couleur
        txtTrans.AppendText(data)
    End Sub

    Private Sub frmTrans_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        e.Cancel = True
        Hide()
    End Sub
End Class
