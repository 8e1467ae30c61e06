Imports System.IO.Ports

Namespace Global.VELRELIA.Port

    ''' <summary>
    ''' Text serial line of a badge reader wired straight to RS232 (and of the card dispenser).
    ''' NumPort is opened as written ("COMn"; under Mono a path relative to the working directory,
    ''' where a serial stand-in puts its link). BufferIN gathers what has arrived since ViderBuffer.
    ''' </summary>
    Public Class RS232
        Private ReadOnly _Com As New SerialPort With {.BaudRate = 9600, .Encoding = System.Text.Encoding.GetEncoding(28591)}
        Private _Buffer As String = ""

        Public Property NumPort As String = "COM1"

        ''' <summary>Opens NumPort; False when it does not exist or is taken.</summary>
        Public Function OuvrirPort() As Boolean
            Try
                If Not _Com.IsOpen Then
                    _Com.PortName = NumPort
                    _Com.Open()
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

        Public Sub FermerPort()
            If _Com.IsOpen Then _Com.Close()
        End Sub

        Public ReadOnly Property EtatPort As Boolean
            Get
                Return _Com.IsOpen
            End Get
        End Property

        ''' <summary>The text received so far (what the line holds is read in first).</summary>
        Public ReadOnly Property BufferIN As String
            Get
                If _Com.IsOpen AndAlso _Com.BytesToRead > 0 Then _Buffer &= _Com.ReadExisting()
                Return _Buffer
            End Get
        End Property

        Public Sub ViderBuffer()
            If _Com.IsOpen Then _Com.DiscardInBuffer()
            _Buffer = ""
        End Sub

        Public Sub Envoyer(ByVal Trame As String)
            _Com.Write(Trame)
        End Sub
    End Class

End Namespace
