Imports System.Net.Sockets
Imports System.Text

Namespace Global.VELRELIA.ClientWinSock

    ''' <summary>
    ''' Client of a TeamBox command port. Send writes one order as UTF-8 text
    ''' "&lt;action number&gt;;&lt;message&gt;" and closes the connection.
    ''' </summary>
    Public Class AsynchronousClient
        Private ReadOnly _Hote As String
        Private ReadOnly _Port As Integer

        Public Sub New(ByVal Adresse As String, ByVal Port As Integer)
            _Hote = Adresse.Split(":"c)(0)
            _Port = Port
        End Sub

        ''' <summary>True when the order was delivered; otherwise False with the reason in Erreur.</summary>
        Public Function Send(ByVal Action As Protocole.Action, ByVal Message As String, ByRef Erreur As String) As Boolean
            Try
                Using client As New TcpClient
                    If Not client.ConnectAsync(_Hote, _Port).Wait(5000) Then Throw New TimeoutException("Pas de réponse de " & _Hote & ":" & _Port)
                    Dim trame As Byte() = Encoding.UTF8.GetBytes(CInt(Action) & ";" & Message)
                    client.GetStream().Write(trame, 0, trame.Length)
                End Using
                Return True
            Catch ex As Exception
                Erreur = If(ex.InnerException, ex).Message
                Return False
            End Try
        End Function
    End Class

    ''' <summary>
    ''' Versions offered by a TeamBox: each query is written as UTF-8 text on its command port
    ''' (12003) and the text answered before the connection closes is the value.
    ''' </summary>
    Public Class Remote
        Private ReadOnly _Hote As String

        Public Sub New(ByVal Adresse As String)
            _Hote = Adresse.Split(":"c)(0)
        End Sub

        ''' <summary>Latest TS version available on the TeamBox.</summary>
        Public Sub VersionTSAvailable(ByRef Version As String)
            Version = Demander("VersionTSAvailable")
        End Sub

        ''' <summary>TS version of the latest patch on the TeamBox.</summary>
        Public Sub VersionTS(ByRef Version As String)
            Version = Demander("VersionTS")
        End Sub

        ''' <summary>Number of the latest patch on the TeamBox.</summary>
        Public Sub NumUpdateTS(ByRef Numero As Integer)
            Numero = CInt(Demander("NumUpdateTS"))
        End Sub

        Private Function Demander(ByVal Question As String) As String
            Using client As New TcpClient
                If Not client.ConnectAsync(_Hote, 12003).Wait(5000) Then Throw New TimeoutException("Pas de réponse de " & _Hote)
                Dim flux As NetworkStream = client.GetStream()
                flux.ReadTimeout = 5000
                Dim trame As Byte() = Encoding.UTF8.GetBytes(Question)
                flux.Write(trame, 0, trame.Length)
                client.Client.Shutdown(SocketShutdown.Send)
                Dim lecteur As New System.IO.StreamReader(flux, Encoding.UTF8)
                Return lecteur.ReadToEnd().Trim()
            End Using
        End Function
    End Class

End Namespace
