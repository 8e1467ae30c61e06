' Stand-in for the TeamBox appliance as VELRELIA.Global drives it (004_VELRELIAGlobal/src/TeamBox.vb, GlobalInit.vb and
' the clients in VELRELIA.ClientWinSock.vb): its command port (12003 in the code) and its "download" share.
' TCP on 127.0.0.1. Each connection carries one UTF-8 message, read as soon as it arrives:
'   - every message is appended to the commands file as "yyyy-MM-dd HH:mm:ss<TAB>message"
'     (the update order of AsynchronousClient.Send is "<action>;<message>", e.g. "1;1"; maintenance orders are raw text);
'   - when the message is a key of the state file, its value is written back before the connection closes
'     (Remote: VersionTSAvailable, VersionTS, NumUpdateTS; TeamBox.DemanderStatusService: any key, answered by a number).
'   mono TeamBoxBox.exe [port] --state FILE --log FILE [--share DIR]
' port defaults to 12003. FILE holds key=value lines and is read again at each message, e.g. "VersionTS=5.2.0".
' With --share, DIR gets the folders of the share that Global copies into (media/cafeteria/images/articles|familles|formules,
' install/DerniereVersionTS); under Mono the code's \\<ip>\download is /<ip>/download.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Module Program
    Sub Main(args As String())
        Dim port As Integer = 12003, stateFile As String = Nothing, logFile As String = Nothing
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i)
                Case "--state" : i += 1 : stateFile = args(i)
                Case "--log" : i += 1 : logFile = args(i)
                Case "--share"
                    i += 1
                    For Each d As String In {"media/cafeteria/images/articles", "media/cafeteria/images/familles", "media/cafeteria/images/formules", "install/DerniereVersionTS"}
                        Directory.CreateDirectory(Path.Combine(args(i), d))
                    Next
                Case Else : port = Integer.Parse(args(i))
            End Select
            i += 1
        End While
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("TeamBoxBox listening on 127.0.0.1:" & port)
        Console.Out.Flush()
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Try
                    Dim flux As NetworkStream = client.GetStream()
                    flux.ReadTimeout = 5000
                    Dim buffer(4095) As Byte
                    Dim n As Integer = flux.Read(buffer, 0, buffer.Length)
                    Dim message As String = Encoding.UTF8.GetString(buffer, 0, n)
                    If logFile IsNot Nothing Then File.AppendAllText(logFile, Now.ToString("yyyy-MM-dd HH:mm:ss") & vbTab & message & vbLf)
                    Dim answer As String = Nothing
                    If stateFile IsNot Nothing AndAlso File.Exists(stateFile) Then
                        For Each line As String In File.ReadAllLines(stateFile)
                            Dim eq As Integer = line.IndexOf("="c)
                            If eq > 0 AndAlso line.Substring(0, eq).Trim() = message.Trim() Then answer = line.Substring(eq + 1).Trim()
                        Next
                    End If
                    Console.WriteLine(message & " -> " & If(answer, "(recorded)"))
                    If answer IsNot Nothing Then
                        Dim bytes As Byte() = Encoding.UTF8.GetBytes(answer)
                        flux.Write(bytes, 0, bytes.Length)
                    End If
                Catch ex As Exception
                    Console.WriteLine(ex.Message)
                End Try
            End Using
        Loop
    End Sub
End Module
