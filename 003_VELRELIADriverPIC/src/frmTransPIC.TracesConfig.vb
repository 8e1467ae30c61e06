' Shows serial traffic with the PIC boards as coloured text, logs errors, and loads the board and
' printer settings for this partial form class. Each trace method checks the form's visibility,
' the pause box and the direction box, then calls ClearTrace before each AppendText so that
' txtTrans empties once the text would overflow it. TracerErr adds errors to the txtTrace list and
' writes them to the memory log file. GetCarteAutoConf and GetListeCarteIPK fill _CartesPIC
' through the shared PIC field and reset it to Nothing when done. GetPrinters maps the configured
' model codes to printer objects for each application.
Imports System.Threading
Imports System.Collections
Imports System
Imports System.IO.Ports
Imports VELRELIA.Port.Port

Imports VELRELIA.Global
Imports VELRELIA.Global.Variables
Imports VELRELIA.IO

Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' When checked, all four trace methods return before writing anything.
    ''' </summary>
    Friend WithEvents chkPause As System.Windows.Forms.CheckBox

#Region "Variables Globales"

    ''' <summary>
    ''' While False, TracerErr drops every message and does not update _msgBak or _TickBack.
    ''' </summary>
    Dim _TracerErreur As Boolean
    ''' <summary>
    ''' While False, TracerErr drops messages just as it does when _TracerErreur is False.
    ''' </summary>
    Dim _LiaisonOk As Boolean
    ''' <summary>
    ''' Holds the AutoConf reply "0", "-9" or "-0" when GetCarteAutoConf stops without building any
    ''' board.
    ''' </summary>
    Dim _LastErrorAutoConf As String
    ''' <summary>
    ''' Prefixes each log file line, and when it is Appli.ECS GetPrinters gives the kiosk printer to
    ''' several applications.
    ''' </summary>
    Dim _AppliConteneur As Appli

#End Region

#Region "Fonctions et sub locales"

#Region "traces"


    ''' <summary>
    ''' Last message that reached the screen; the same text arriving again straight after it is
    ''' ignored.
    ''' </summary>
    Dim _msgBak As String
    ''' <summary>
    ''' Tick count of the last message shown; the log file is written only when more than 3000 ms
    ''' have passed since it.
    ''' </summary>
    Dim _TickBack As Long
    Private Sub TracerErr(ByVal sMsg As String)

        If sMsg = _msgBak Then Exit Sub

        If _TracerErreur = False Then Exit Sub
        If _LiaisonOk = False Then Exit Sub

        ' The list is cleared in one go once it holds more than 250 entries, rather than trimmed
        ' one by one.
        If txtTrace.Items.Count > 250 Then txtTrace.Items.Clear()
        txtTrace.Items.Add(System.DateTime.Now & "  " & sMsg)

        ' _TickBack is refreshed by every message shown, so a steady stream reaches the screen but
        ' not the file. For example, with messages at 0 s, 2 s and 4 s, only the first is logged,
        ' because 2000 and 4000 ms each fall within 3000 ms of the message before.
        If Environment.TickCount > _TickBack + 3000 Then
            Try
                ' A log file over 1,000,000 bytes is renamed with the date in yyddMM order, so
                ' later writes start a new file. Any exception here, including a rename to a name
                ' that already exists, goes to the Catch, which calls ClearLogFile(False), and the
                ' current message is not logged.
                If VELRELIA.IO.File.GetFileSize(VELRELIA.Global.Variables.Memoire.FileName) > 1000000 Then
                    My.Computer.FileSystem.RenameFile(VELRELIA.Global.Variables.Memoire.FileName, "memoire_" & Format(DateTime.Now, "yyddMM").ToString)
                End If
                Variables.Memoire.AddToLogFile("[" & _AppliConteneur.ToString & "] " & sMsg)
            Catch ex As Exception
                Variables.Memoire.ClearLogFile(False)
            End Try
        End If

        _msgBak = sMsg
        _TickBack = Environment.TickCount
    End Sub
    ''' <summary>
    ''' Runs only in ASCII display mode; an empty reply is ignored.
    ''' </summary>
    Private Sub TraceDataRX(ByVal data As String)

        If data = "" Then Exit Sub
        If Not Me.Visible Then Exit Sub
        If chkPause.Checked Then Exit Sub
        If chkReception.Checked = False Then Exit Sub

        If optAfficheAscii.Checked = True Then

            Dim index As Integer
            Dim sTrace As String = ""
            Dim sError As String = ""

            Try
                ' The reply is split at the first STX (Chr(2)). Without an STX, the whole reply
                ' is shown as trace.
                index = data.IndexOf(CStr(Chr(2)))
                ' For example, "12,34" & Chr(2) & "ABCDEF" gives "12,34" as trace and Chr(2) &
                ' "ABCDEF" (7 characters) as the second part, so the STX stays at the front of the
                ' second part.
                If index < 0 Then index = data.Length
                sTrace = data.Substring(0, index)
                sError = data.Substring(index)
            Catch
            End Try

            ClearTrace(sTrace)
            txtTrans.SelectionColor = Color.Chartreuse
            txtTrans.AppendText(sTrace)

            ClearTrace(sError)
            ' The second part is blue when it is longer than 5 characters, counting the STX. With
            ' no STX it is empty, so nothing visible is added.
            If sError.Length > 5 Then
                txtTrans.SelectionColor = Color.Blue
            Else
                txtTrans.SelectionColor = Color.LimeGreen
            End If

            txtTrans.AppendText(sError)

        End If

    End Sub
    ''' <summary>
    ''' Shows one received byte in decimal or hex followed by a space; in ASCII mode it shows
    ''' nothing. Bytes flagged with bError are black.
    ''' </summary>
    Private Sub TraceDataRX(ByVal data As Byte, Optional ByVal bError As Boolean = False)

        If Not Me.Visible Then Exit Sub
        If chkPause.Checked Then Exit Sub
        If chkReception.Checked = False Then Exit Sub

        Dim str As String = ""
        If optAfficheDecimal.Checked Then
            str = data.ToString & " "
        ElseIf optAfficheHexa.Checked Then
            ' ToHex is given the byte's decimal text, such as "255", not the byte itself.
            str = VELRELIA.Conversion.Convert.ToHex(data.ToString) & " "
        Else
            Exit Sub
        End If

        ClearTrace(str)
        If bError Then
            txtTrans.SelectionColor = Color.Black
        Else
            txtTrans.SelectionColor = Color.LimeGreen
        End If
        txtTrans.AppendText(str)
    End Sub
    ''' <summary>
    ''' Splits the sent text at its first comma: the part before it is purple and the rest is red.
    ''' The comma itself is never shown.
    ''' </summary>
    Private Sub TraceDataTX(ByVal data As String)

        If Not Me.Visible Then Exit Sub
        If chkPause.Checked Then Exit Sub
        If chkEmission.Checked = False Then Exit Sub

        If optAfficheAscii.Checked = True Then

            Dim index As Integer = data.IndexOf(",")
            ' For example, "ACK" becomes ",ACK", so the purple part is empty and "ACK" shows in
            ' red.
            If index < 0 Then data = "," & data : index = 0 ' the ACK and the raw tickets carry no address part

            Dim sTrace As String = data.Substring(0, index)
            Dim sError As String = data.Substring(index + 1)

            ClearTrace(sTrace)
            txtTrans.SelectionColor = Color.Purple
            txtTrans.AppendText(sTrace)

            ClearTrace(sError)
            txtTrans.SelectionColor = Color.Red
            txtTrans.AppendText(sError)

        End If
    End Sub
    ''' <summary>
    ''' Sent bytes are always red, in decimal or hex only.
    ''' </summary>
    Private Sub TraceDataTX(ByVal data As Byte)

        If Not Me.Visible Then Exit Sub
        If chkPause.Checked Then Exit Sub
        If chkEmission.Checked = False Then Exit Sub

        Dim str As String = ""
        If optAfficheDecimal.Checked Then
            str = data.ToString & " "
        ElseIf optAfficheHexa.Checked Then
            str = VELRELIA.Conversion.Convert.ToHex(data.ToString) & " "
        Else
            Exit Sub
        End If

        ClearTrace(str)
        txtTrans.SelectionColor = Color.Red
        txtTrans.AppendText(str)
    End Sub

    ''' <summary>
    ''' Estimates how many wrapped lines the existing text plus Txt would need, and clears the box
    ''' when they would be taller than its client area. For example, a measured width of 900 px in a
    ''' 400 px box gives 3 lines; at 15 px each that is 45 px, which is more than a 40 px client
    ''' height, so the box is cleared. Errors leave the text as it is.
    ''' </summary>
    Private Sub ClearTrace(ByVal Txt As String)
        Dim s As New Size
        Try
            s = TextRenderer.MeasureText(txtTrans.Text & Txt, txtTrans.Font, txtTrans.Size, TextFormatFlags.TextBoxControl)
            Dim Cols As Integer = (s.Width \ txtTrans.ClientSize.Width) + 1
            If s.Height * Cols > txtTrans.ClientSize.Height Then
                txtTrans.Clear()
            End If
        Catch
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Parses the semicolon-separated AutoConf reply into boards. In each entry, characters 0–1 are
    ''' the address in base 16, character 3 is the type letter, character 4 is the program, and the
    ''' optional character 5 is the version, with "#" used when it is missing. For example, "1F:T32"
    ''' gives address from "1F", a T reader, program "3" and version "2". Empty entries, such as the
    ''' one after a trailing ";", are skipped.
    ''' </summary>
    Private Sub GetCarteAutoConf()
        Dim s As String = AutoConf()

        If s = "0" OrElse s = "-9" OrElse s = "-0" Then
            _LastErrorAutoConf = s
            Exit Sub
        End If

        Dim sArray() As String = s.Split(";")
        Dim l As Integer

        For l = 0 To sArray.Length - 1

            s = sArray(l)

            If s <> "" Then

                PIC = New CartePIC

                PIC.Adresse = VELRELIA.Conversion.Convert.Base16To10(s.Substring(0, 2))
                PIC.Programme = s.Substring(4, 1)
                If s.Length > 5 Then
                    PIC.Version = s.Substring(5, 1)
                Else
                    PIC.Version = "#"
                End If

                ' Any other letter leaves Type and TypeLetter as CartePIC sets them.
                Select Case s.Substring(3, 1)
                    Case "B"
                        PIC.Type = CartePIC.TypePIC.Lecteur
                        PIC.TypeLetter = "B"
                    Case "R"
                        PIC.Type = CartePIC.TypePIC.Lecteur
                        PIC.TypeLetter = "R"
                    Case "T"
                        PIC.Type = CartePIC.TypePIC.Lecteur
                        PIC.TypeLetter = "T"
                    Case "A"
                        PIC.Type = CartePIC.TypePIC.Afficheur
                        PIC.TypeLetter = "A"
                    Case "O"
                        PIC.Type = CartePIC.TypePIC.Totalisateur
                        PIC.TypeLetter = "O"
                    Case "P"
                        PIC.Type = CartePIC.TypePIC.Depileur
                        PIC.TypeLetter = "P"
                    Case "D"
                        PIC.Type = CartePIC.TypePIC.DAP
                        PIC.TypeLetter = "D"
                End Select
                PIC.Application = CartePIC.TypeApplication.Self
                PIC.Active = True

                _CartesPIC.Add(PIC.Adresse, PIC)
            End If

        Next

        ' Clears the shared field so that it does not keep referring to the last board added.
        PIC = Nothing
    End Sub
    ''' <summary>
    ''' Builds the boards from the stored grid settings; keys use the zero-based index i - 1. For
    ''' example, GridPic_NbCarte = 2 reads GridPic0_* and GridPic1_*. A count of 0 adds nothing.
    ''' </summary>
    Private Sub GetListeCarteIPK()
        Dim i As Integer
        For i = 1 To ConfigIPK.Value("GridPic_NbCarte", 0)
            PIC = New CartePIC

            PIC.Adresse = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_AdressePic", 0)
            PIC.Programme = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Prog", "0")
            PIC.Version = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Version", "0")
            PIC.Afficheur = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Afficheur", 0)
            PIC.Imprimante = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Imprimante", 0)
            PIC.LecteurAssocie2 = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Lecteur2", 0)
            PIC.LecteurAssocie3 = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Lecteur3", 0)
            PIC.Totalisateur = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Compteur", 0)
            PIC.Application = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Application", "")
            PIC.Libelle = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Lib", "")
            PIC.Etat = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Active", 1)
            ' Active is True only when Etat equals EtatPIC.Actif; the default Etat value is 1.
            PIC.Active = (PIC.Etat = CartePIC.EtatPIC.Actif)
            PIC.Borne = ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Borne", 1)

            ' Code 4 marks a hybrid reader and sets no TypeLetter. Codes outside 0–7 leave Type
            ' and TypeLetter as CartePIC sets them.
            Select Case ConfigIPK.Value("GridPic" & CStr(i - 1) & "_Type", 0)
                Case 0
                    PIC.Type = CartePIC.TypePIC.Lecteur
                    PIC.TypeLetter = "T"
                Case 1
                    PIC.Type = CartePIC.TypePIC.Lecteur
                    PIC.TypeLetter = "R"
                Case 6
                    PIC.Type = CartePIC.TypePIC.DAP
                    PIC.TypeLetter = "D"
                Case 7
                    PIC.Type = CartePIC.TypePIC.Lecteur
                    PIC.TypeLetter = "B"
                Case 4
                    PIC.Type = CartePIC.TypePIC.Lecteur
                    PIC.Hybride = True
                Case 2
                    PIC.Type = CartePIC.TypePIC.Afficheur
                    PIC.TypeLetter = "A"
                Case 3
                    PIC.Type = CartePIC.TypePIC.Totalisateur
                    PIC.TypeLetter = "O"
                Case 5
                    PIC.Type = CartePIC.TypePIC.Depileur
                    PIC.TypeLetter = "P"
            End Select

            _CartesPIC.Add(PIC.Adresse, PIC)
        Next
        PIC = Nothing
    End Sub

    ''' <summary>
    ''' For each application, model code 1 is CBM750, 2 is TSP700, 3 and 7 are ODP200, 4 is PMU23XX,
    ''' 5 is TG2460 and 6 is TG2460 built with "H". Code 0 or any other value adds no printer for
    ''' that application.
    ''' </summary>
    Private Sub GetPrinters()
        Select Case Variables.ConfigIPK.Value("iSelfImpModel", 0)
            Case 1
                Printers.Add(Appli.Selfcare, New CBM750)
            Case 2
                Printers.Add(Appli.Selfcare, New TSP700)
            Case 3, 7
                Printers.Add(Appli.Selfcare, New ODP200)
            Case 4
                Printers.Add(Appli.Selfcare, New PMU23XX)
            Case 5
                Printers.Add(Appli.Selfcare, New TG2460)
            Case 6
                Printers.Add(Appli.Selfcare, New TG2460("H"))
        End Select
        Select Case Variables.ConfigIPK.Value("iRSVImpModel", 0)
            Case 1
                Printers.Add(Appli.Reserva, New CBM750)
            Case 2
                Printers.Add(Appli.Reserva, New TSP700)
            Case 3, 7
                Printers.Add(Appli.Reserva, New ODP200)
            Case 4
                Printers.Add(Appli.Reserva, New PMU23XX)
            Case 5
                Printers.Add(Appli.Reserva, New TG2460)
            Case 6
                Printers.Add(Appli.Reserva, New TG2460("H"))
        End Select
        Select Case Variables.ConfigIPK.Value("iCFTImpModel", 0)
            Case 1
                Printers.Add(Appli.CheckIn, New CBM750)
            Case 2
                Printers.Add(Appli.CheckIn, New TSP700)
            Case 3, 7
                Printers.Add(Appli.CheckIn, New ODP200)
            Case 4
                Printers.Add(Appli.CheckIn, New PMU23XX)
            Case 5
                Printers.Add(Appli.CheckIn, New TG2460)
            Case 6
                Printers.Add(Appli.CheckIn, New TG2460("H"))
        End Select
        Select Case Variables.ConfigIPK.Value("iACCImpModel", 0)
            Case 1
                Printers.Add(Appli.CheckOut, New CBM750)
            Case 2
                Printers.Add(Appli.CheckOut, New TSP700)
            Case 3, 7
                Printers.Add(Appli.CheckOut, New ODP200)
            Case 4
                Printers.Add(Appli.CheckOut, New PMU23XX)
            Case 5
                Printers.Add(Appli.CheckOut, New TG2460)
            Case 6
                Printers.Add(Appli.CheckOut, New TG2460("H"))
        End Select
        Select Case Variables.ConfigIPK.Value("iRTDImpModel", 0)
            Case 1
                Printers.Add(Appli.RTD, New CBM750)
            Case 2
                Printers.Add(Appli.RTD, New TSP700)
            Case 3, 7
                Printers.Add(Appli.RTD, New ODP200)
            Case 4
                Printers.Add(Appli.RTD, New PMU23XX)
            Case 5
                Printers.Add(Appli.RTD, New TG2460)
            Case 6
                Printers.Add(Appli.RTD, New TG2460("H"))
        End Select
        Select Case Variables.ConfigIPK.Value("iCLTImpModel", 0)
            Case 1
                Printers.Add(Appli.JumpCoupon, New CBM750)
            Case 2
                Printers.Add(Appli.JumpCoupon, New TSP700)
            Case 3, 7
                Printers.Add(Appli.JumpCoupon, New ODP200)
            Case 4
                Printers.Add(Appli.JumpCoupon, New PMU23XX)
            Case 5
                Printers.Add(Appli.JumpCoupon, New TG2460)
            Case 6
                Printers.Add(Appli.JumpCoupon, New TG2460("H"))
        End Select
        Select Case Variables.ConfigIPK.Value("iCPYImpModel", 0)
            Case 1
                Printers.Add(Appli.CopyRight, New CBM750)
            Case 2
                Printers.Add(Appli.CopyRight, New TSP700)
            Case 3, 7
                Printers.Add(Appli.CopyRight, New ODP200)
            Case 4
                Printers.Add(Appli.CopyRight, New PMU23XX)
            Case 5
                Printers.Add(Appli.CopyRight, New TG2460)
            Case 6
                Printers.Add(Appli.CopyRight, New TG2460("H"))
        End Select

        ' Built from the kiosk setting, but only used when the container is ECS.
        Dim Printer As Object = Nothing
        Select Case Variables.ConfigIPK.Value("iKSKImpModel", 0)
            Case 1
                Printer = New CBM750
            Case 2
                Printer = New TSP700
            Case 3, 7
                Printer = New ODP200
            Case 4
                Printer = New PMU23XX
            Case 5
                Printer = New TG2460
            Case 6
                Printer = New TG2460("H")
        End Select

        If _AppliConteneur = Appli.ECS Then
            Printers.Remove(Appli.CheckOut)
            Printers.Add(Appli.CheckOut, Printer)
            Printers.Remove(Appli.JumpCoupon)
            Printers.Add(Appli.JumpCoupon, Printer)
            Printers.Remove(Appli.RTD)
            Printers.Add(Appli.RTD, Printer)
            Printers.Remove(Appli.Reserva)
            Printers.Add(Appli.Reserva, Printer)
            Printers.Add(Appli.ECS, Printer)
        End If
    End Sub
    ''' <summary>
    ''' Blocks the calling thread. CInt throws an OverflowException for values above
    ''' Integer.MaxValue.
    ''' </summary>
    Public Shared Sub xWait(ByVal MiliSecToWait As Long)
        System.Threading.Thread.Sleep(CInt(MiliSecToWait))
    End Sub

#End Region

    ''' <summary>
    ''' Builds a pipe-separated line of the form label|36|0|amount|5|1. With formuleId -1 the line
    ''' has no prefix and keeps the amount. If isFormule is True it is prefixed with "FORMULE ".
    ''' Otherwise it is indented by two spaces and the amount is blanked. For example, (3, False,
    ''' "Cafe ", "1.50") gives "  Cafe|36|0||5|1".
    ''' </summary>
    Private Function GetCafetFormule(ByVal formuleId As Integer, ByVal isFormule As Boolean, ByVal articleLib As String, ByVal mnt As String) As String

        Dim toPrint As String = ""
        If formuleId <> -1 Then
            If isFormule Then
                toPrint = "FORMULE "
            Else
                toPrint = Space(2)
                mnt = ""
            End If
        End If

        toPrint = toPrint & articleLib.Trim & "|36|" & 0 & "|"
        toPrint = toPrint & mnt & "|5|" & 1
        Return toPrint
    End Function

End Class
