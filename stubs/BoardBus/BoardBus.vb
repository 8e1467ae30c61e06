' Stand-in for the devices on the serial lines of the board drivers (005 Trans/CommandesPIC, 003 frmTransPIC): the PIC board
' bus (badge reader boards, displays, lift DAP boards 70-77, card stacker, printers behind a board), a TG2460 ticket printer
' on its own port, the RSDepil card dispenser on its own port and a plain serial badge reader. It runs on the far end of a
' socat pseudo-terminal pair whose near end is the COMn link the driver opens (start.sh makes both).
' Usage: mono BoardBus.exe PORT ROLE [N:Tpv ...]
'   PORT  the far end, e.g. COM3.sim; the files below are named after it without ".sim" (COM3.in, COM3.out ...).
'   ROLE  bus | printer | depil | reader. For bus, one N:Tpv per board: decimal address N, the type letter it answers to Z
'         (R T B reader, A display, O totaliser, P stacker, D lift), program p and version v (default "11"): 10:R 11:A 70:D 80:P
' Files:
'   PORT.out    what the device received. bus: one line per frame, the text between STX and ETX with control bytes as <hh>;
'               depil: one line per command; printer, reader: the raw bytes.
'   PORT.N.prn  bus: the raw U payloads sent to board N (the printer behind it).
'   PORT.in     input from a test, read and deleted within 20 ms (write it under another name, then rename it):
'               bus: lines "N text": reader board N answers its next Y polls with these texts ("12345678", "Q1234567",
'               "FFF00010"), lift N (70-77) takes "b0,b1,b2,b3" (input bits, 0-31 each) as its status, stacker N takes
'               "code [cards]" ("SD", "S0 5"); printer: "b0,b1,b2,b3,b4,b5", the TG2460 status answered to DLE EOT 14;
'               depil: "code [cards]"; reader: raw bytes sent to the host as they are. A bus line "N !NAK", "N !FULL" or
'               "N !M" makes board N answer its next frame with a NAK, with 80 bytes and no ETX, or as address M (decimal).
' RSDepil line protocol: the host writes "D" (dispense), "E" (state) or "R" (reset) and CR; the dispenser answers its state
' code (S0 S1 SA SB SC SD SH SI SU) and CR. A stacker starts with 10 cards in state S0.
Imports System.IO
Imports System.Text
Imports System.Threading

Module Program
    ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    ReadOnly Lock As New Object
    ReadOnly Boards As New SortedDictionary(Of Integer, Board)
    ReadOnly Depil As New Board With {.Kind = "P"c, .State = "S0"}
    Dim Base, Role As String, Tx As FileStream, PrinterState As Byte() = New Byte(5) {}

    Class Board
        Public Adr As Integer, Kind As Char, Ident As String, Param As String = "", Cards As Integer = 10, Fault As String = ""
        Public State As String = "Y" ' the idle answer to Y: "Y" for a reader, "Y" + 4 status bytes for a lift, the code for a stacker
        Public ReadOnly Badges As New Queue(Of String)
        Function IsLift() As Boolean
            Return Adr >= 70 AndAlso Adr <= 77
        End Function
        Sub Dispense() ' a fault state (SB SC SD SH SI SU) stays until a reset
            If Cards = 0 Then
                State = "SB"
            ElseIf {"S0", "S1", "SA"}.Contains(State) Then
                Cards -= 1 : State = If(Cards = 0, "SA", "S1")
            End If
        End Sub
        Sub Reset()
            State = If(Cards = 0, "SB", "S0")
        End Sub
        Sub SetStacker(s As String)
            Dim p = s.Trim().Split(" "c)
            State = p(0) : If p.Length > 1 Then Cards = CInt(p(1))
        End Sub
    End Class

    Sub Main(args As String())
        Base = If(args(0).EndsWith(".sim"), args(0).Substring(0, args(0).Length - 4), args(0)) : Role = args(1)
        For Each a In args.Skip(2)
            Dim p = a.Split(":"c), b As New Board With {.Adr = CInt(p(0)), .Kind = p(1)(0), .Ident = (p(1) & "11").Substring(0, 3)}
            If b.IsLift() Then b.State = "Y@@@@" Else If b.Kind = "P"c Then b.State = "S0"
            Boards(b.Adr) = b
        Next
        Console.WriteLine("BoardBus: stand-in for the {0} devices on {1} ({2}); input {3}.in, output {3}.out",
                          Role, args(0), String.Join(" ", args.Skip(2)), Base)
        Dim rx As New FileStream(args(0), FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        Tx = New FileStream(args(0), FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Dim t As New Thread(AddressOf WatchInput) With {.IsBackground = True}
        t.Start()
        Dim buf(255) As Byte, n As Integer, frame As StringBuilder = Nothing, line As New StringBuilder, last As Integer
        Do
            Try
                n = rx.Read(buf, 0, buf.Length)
            Catch ex As IOException ' the other end of the pair is gone
                n = 0
            End Try
            If n <= 0 Then Exit Do
            SyncLock Lock
                If Role = "printer" OrElse Role = "reader" Then Save(Base & ".out", buf.Take(n).ToArray())
                For i = 0 To n - 1
                    Dim c = ChrW(buf(i))
                    If Role = "printer" Then
                        last = ((last << 8) Or buf(i)) And &HFFFFFF
                        If last = &H100414 Then Tx.Write(PrinterState, 0, PrinterState.Length) : Tx.Flush()
                    ElseIf Role = "depil" Then
                        If c <> vbCr AndAlso c <> vbLf Then
                            line.Append(c)
                        ElseIf line.Length > 0 Then
                            DepilCommand(line.ToString()) : line.Clear()
                        End If
                    ElseIf Role = "bus" Then ' frames are STX..ETX; the ACK the host sends after each byte and bytes outside a frame (bursts) are ignored
                        If c = ChrW(2) Then
                            frame = New StringBuilder
                        ElseIf c = ChrW(3) AndAlso frame IsNot Nothing Then
                            BusFrame(frame.ToString()) : frame = Nothing
                        ElseIf c <> ChrW(6) AndAlso frame IsNot Nothing Then
                            frame.Append(c)
                        End If
                    End If
                Next
            End SyncLock
        Loop
    End Sub

    Sub BusFrame(f As String)
        Log(f)
        Dim adr As Integer, b As Board = Nothing
        If f.Length < 3 OrElse Not Integer.TryParse(f.Substring(0, 2), Globalization.NumberStyles.HexNumber, Nothing, adr) Then Return
        Dim cf = f(2), data = f.Substring(3)
        If adr = 255 Then ' broadcast: every board announces itself to Z
            If cf = "Z"c Then
                For Each b In Boards.Values
                    Reply(b.Adr, "Z" & b.Ident)
                Next
            End If
            Return
        End If
        If Not Boards.TryGetValue(adr, b) Then Return ' no board there (254 included): silence
        Dim fault = b.Fault : b.Fault = ""
        If fault = "NAK" Then Reply(adr, ChrW(&H15)) : Return
        If fault = "FULL" Then Send(ChrW(2) & Space(80)) : Return
        If fault <> "" Then adr = CInt(fault)
        Select Case cf
            Case "Y"c
                Reply(adr, If(b.Badges.Count > 0, "Y" & b.Badges.Dequeue(), b.State))
            Case "S"c
                If data = "" Then Return ' a bare S (display counter reset) gets no reply: 005 reads none
                If b.Kind <> "P"c Then Reply(adr, "S") : Return
                If data = "1" Then b.Dispense()
                Reply(adr, b.State)
            Case "X"c
                If b.Kind = "P"c Then b.Reset() ' X to a stacker is its reset
                Reply(adr, "X")
            Case "M"c ' lift parameters: written with a value, read without
                If data <> "" Then b.Param = data
                Reply(adr, "M" & b.Param)
            Case "U"c
                Save(Base & "." & adr & ".prn", Latin1.GetBytes(data))
                Reply(adr, "U")
            Case "O"c ' transparent mode: the host wants a reply that carries no data for this address
                Reply(adr, "Z" & b.Ident)
            Case "Q"c, "L"c, "C"c, "Z"c ' time sync (005 reads no reply and writes the address in decimal), broadcasts: silence
            Case Else ' W V T R P+ P-
                Reply(adr, cf)
        End Select
    End Sub

    Sub DepilCommand(c As String)
        Log(c)
        Select Case c
            Case "D" : Depil.Dispense()
            Case "R" : Depil.Reset()
            Case "E"
            Case Else : Return
        End Select
        Send(Depil.State & vbCr)
    End Sub

    Sub WatchInput()
        Dim f = Base & ".in"
        Do
            If File.Exists(f) Then
                Dim s = File.ReadAllText(f, Latin1)
                File.Delete(f)
                SyncLock Lock
                    TakeInput(s)
                End SyncLock
            End If
            Thread.Sleep(20)
        Loop
    End Sub

    Sub TakeInput(s As String)
        Select Case Role
            Case "reader" : Send(s)
            Case "printer" : PrinterState = s.Split({","c, " "c, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries).Select(Function(v) CByte(v)).ToArray()
            Case "depil" : Depil.SetStacker(s)
            Case "bus"
                For Each l In s.Split({ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
                    Dim p = l.Trim().Split({" "c}, 2), b As Board = Nothing
                    If p.Length < 2 OrElse Not Boards.TryGetValue(CInt(p(0)), b) Then Continue For
                    If p(1).StartsWith("!") Then
                        b.Fault = p(1).Substring(1)
                    ElseIf b.Kind = "P"c Then
                        b.SetStacker(p(1))
                    ElseIf b.IsLift() Then ' bit 6 set, so no status byte is STX, ETX, ACK or NAK
                        b.State = "Y" & String.Concat(p(1).Split(","c).Select(Function(v) ChrW(64 Or CInt(v))))
                    Else
                        b.Badges.Enqueue(p(1))
                    End If
                Next
        End Select
    End Sub

    Sub Reply(adr As Integer, text As String)
        Send(ChrW(2) & adr.ToString("X2") & text & ChrW(3))
    End Sub

    Sub Send(text As String)
        Dim b = Latin1.GetBytes(text)
        Tx.Write(b, 0, b.Length) : Tx.Flush()
    End Sub

    Sub Log(text As String)
        File.AppendAllText(Base & ".out", String.Concat(text.Select(Function(c) If(c < " "c OrElse c > "~"c, "<" & AscW(c).ToString("X2") & ">", c.ToString()))) & vbLf, Latin1)
    End Sub

    Sub Save(path As String, data As Byte())
        Using fs As New FileStream(path, FileMode.Append)
            fs.Write(data, 0, data.Length)
        End Using
    End Sub
End Module
