Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

    Friend WithEvents cmdFermer As System.Windows.Forms.Button

    ''' <summary>
    ''' Trace window: frames on the left (TX/RX colours explained by the legend below), the board
    ''' list and the error list on the right, the display format, the TX/RX/pause boxes and the
    ''' buttons at the bottom.
    ''' </summary>
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        txtTrans = New RichTextBox With {.Bounds = New Rectangle(8, 28, 560, 380), .ReadOnly = True, .BackColor = Color.White, .Font = New Font(FontFamily.GenericMonospace, 9)}
        txtPic = New ListBox With {.Bounds = New Rectangle(580, 28, 100, 380)}
        txtTrace = New ListBox With {.Bounds = New Rectangle(8, 436, 672, 90), .HorizontalScrollbar = True}
        Label2 = New Label With {.Bounds = New Rectangle(8, 8, 200, 18), .Text = "Trames"}
        Label3 = New Label With {.Bounds = New Rectangle(580, 8, 100, 18), .Text = "Cartes PIC"}
        Label4 = New Label With {.Bounds = New Rectangle(8, 416, 200, 18), .Text = "Erreurs"}
        Label5 = New Label With {.Bounds = New Rectangle(692, 8, 120, 18), .Text = "Légende"}
        Label6 = New Label With {.Bounds = New Rectangle(692, 28, 120, 18), .Text = "Adresse émise", .ForeColor = Color.Purple}
        Label7 = New Label With {.Bounds = New Rectangle(692, 48, 120, 18), .Text = "Trame émise", .ForeColor = Color.Red}
        Label8 = New Label With {.Bounds = New Rectangle(692, 68, 120, 18), .Text = "Reçu", .ForeColor = Color.Chartreuse, .BackColor = Color.DimGray}
        Label9 = New Label With {.Bounds = New Rectangle(692, 88, 120, 18), .Text = "Réponse", .ForeColor = Color.Blue}
        Label10 = New Label With {.Bounds = New Rectangle(692, 108, 120, 18), .Text = "Acquittement", .ForeColor = Color.LimeGreen}
        PictureBox12 = New PictureBox With {.Bounds = New Rectangle(692, 132, 32, 32)}
        GroupBox1 = New GroupBox With {.Bounds = New Rectangle(692, 170, 120, 96), .Text = "Affichage"}
        optAfficheAscii = New RadioButton With {.Bounds = New Rectangle(10, 20, 100, 20), .Text = "ASCII", .Checked = True}
        optAfficheDecimal = New RadioButton With {.Bounds = New Rectangle(10, 44, 100, 20), .Text = "Décimal"}
        optAfficheHexa = New RadioButton With {.Bounds = New Rectangle(10, 68, 100, 20), .Text = "Hexa"}
        GroupBox1.Controls.AddRange(New Control() {optAfficheAscii, optAfficheDecimal, optAfficheHexa})
        chkEmission = New CheckBox With {.Bounds = New Rectangle(692, 274, 120, 20), .Text = "Emission", .Checked = True}
        chkReception = New CheckBox With {.Bounds = New Rectangle(692, 296, 120, 20), .Text = "Réception", .Checked = True}
        chkPause = New CheckBox With {.Bounds = New Rectangle(692, 318, 120, 20), .Text = "Pause"}
        cmdInterrogerTout = New Button With {.Bounds = New Rectangle(692, 344, 120, 26), .Text = "Interroger tout"}
        cmdRazTrame = New Button With {.Bounds = New Rectangle(692, 374, 120, 26), .Text = "Effacer trames"}
        cmdRazTrace = New Button With {.Bounds = New Rectangle(692, 404, 120, 26), .Text = "Effacer erreurs"}
        txtEditerMemoire = New Button With {.Bounds = New Rectangle(692, 434, 120, 26), .Text = "Journal"}
        cmdFermer = New Button With {.Bounds = New Rectangle(692, 500, 120, 26), .Text = "Fermer"}
        SuspendLayout()
        ClientSize = New Size(820, 534)
        Controls.AddRange(New Control() {txtTrans, txtPic, txtTrace, Label2, Label3, Label4, Label5, Label6, Label7, Label8, Label9, Label10,
                          PictureBox12, GroupBox1, chkEmission, chkReception, chkPause, cmdInterrogerTout, cmdRazTrame, cmdRazTrace, txtEditerMemoire, cmdFermer})
        CancelButton = cmdFermer
        FormBorderStyle = FormBorderStyle.FixedSingle
        MaximizeBox = False
        Name = "frmTransPIC"
        Text = "Trace du bus PIC"
        ResumeLayout(False)
    End Sub
End Class
