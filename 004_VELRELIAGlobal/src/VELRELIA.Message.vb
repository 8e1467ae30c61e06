Imports System.Windows.Forms

Namespace Global.VELRELIA.Message

    ''' <summary>
    ''' The message box of the suite: Show(text, caption[, buttons, icon]) returns the button
    ''' clicked. Callable shared (MessageBox.Show) or on an instance (New MessageBox).
    ''' </summary>
    Public Class MessageBox
        Public Shared Function Show(ByVal Texte As String, ByVal Titre As String, Optional ByVal Boutons As MessageBoxButtons = MessageBoxButtons.OK, Optional ByVal Icone As MessageBoxIcon = MessageBoxIcon.None) As DialogResult
            Return System.Windows.Forms.MessageBox.Show(Texte, Titre, Boutons, Icone)
        End Function
    End Class

    Public Enum PopupTrayDisplayMode
        ''' <summary>Shown above the other windows and activated.</summary>
        OnTopInEvidence = 0
    End Enum

    ''' <summary>
    ''' A small notice at the bottom right of the screen (a tray pop-up), with a title and a text
    ''' that can change while it is shown. TimeBeforeClose in seconds closes it by itself; 0 keeps
    ''' it until Close.
    ''' </summary>
    Public Class frmPopupTray
        Inherits Form

        Private ReadOnly _Titre As New Label With {.Dock = DockStyle.Top, .Height = 24, .Font = New Drawing.Font(SystemFonts.DefaultFont, FontStyle.Bold), .BackColor = SystemColors.ActiveCaption, .ForeColor = SystemColors.ActiveCaptionText, .TextAlign = ContentAlignment.MiddleLeft}
        Private ReadOnly _Texte As New Label With {.Dock = DockStyle.Fill, .TextAlign = ContentAlignment.MiddleCenter}
        Private WithEvents _Minuteur As New Timer

        Public Property TimeBeforeClose As Integer
        Public Property DisplayMode As PopupTrayDisplayMode = PopupTrayDisplayMode.OnTopInEvidence

        Public Sub New()
            FormBorderStyle = FormBorderStyle.FixedSingle
            ControlBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            Size = New Size(320, 140)
            Controls.Add(_Texte)
            Controls.Add(_Titre)
            Dim zone As Rectangle = Screen.PrimaryScreen.WorkingArea
            Location = New Point(zone.Right - Width - 8, zone.Bottom - Height - 8)
        End Sub

        Public Property PopupTitle As String
            Get
                Return _Titre.Text
            End Get
            Set(ByVal value As String)
                _Titre.Text = value
                Text = value
            End Set
        End Property

        Public Property PopupText As String
            Get
                Return _Texte.Text
            End Get
            Set(ByVal value As String)
                _Texte.Text = value
                ' The caller is usually busy on the UI thread: paint the new text now.
                If Visible Then Refresh()
            End Set
        End Property

        Protected Overrides Sub OnShown(ByVal e As EventArgs)
            TopMost = (DisplayMode = PopupTrayDisplayMode.OnTopInEvidence)
            If TimeBeforeClose > 0 Then
                _Minuteur.Interval = TimeBeforeClose * 1000
                _Minuteur.Start()
            End If
            MyBase.OnShown(e)
            Refresh()
        End Sub

        Private Sub _Minuteur_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles _Minuteur.Tick
            _Minuteur.Stop()
            Close()
        End Sub

        Protected Overrides Sub Dispose(ByVal disposing As Boolean)
            If disposing Then _Minuteur.Dispose()
            MyBase.Dispose(disposing)
        End Sub
    End Class

End Namespace
