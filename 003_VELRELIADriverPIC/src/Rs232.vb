Imports System.IO.Ports

''' <summary>
''' Byte-level serial port of the board bus and of the serial printers and customer display.
''' The caller frames the data; the port opens "COM" &amp; Port (under Mono a path relative to the
''' working directory). Timeout is in milliseconds.
''' </summary>
Public Class Rs232
    Private ReadOnly _Com As New SerialPort With {.BaudRate = 9600, .Encoding = System.Text.Encoding.GetEncoding(28591)}
    Private _Input As Byte() = New Byte() {}

    Public Property Port As Integer
    Public Property Timeout As Integer = 200

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return _Com.IsOpen
        End Get
    End Property

    ''' <summary>Bytes got by the last Read.</summary>
    Public ReadOnly Property InputStream As Byte()
        Get
            Return _Input
        End Get
    End Property

    ''' <summary>The last Read as text, one character per byte.</summary>
    Public ReadOnly Property InputStreamString As String
        Get
            Return _Com.Encoding.GetString(_Input)
        End Get
    End Property

    Public Sub Open()
        If _Com.IsOpen Then Exit Sub
        _Com.PortName = "COM" & Port
        _Com.Open()
    End Sub

    Public Sub Close()
        If _Com.IsOpen Then _Com.Close()
    End Sub

    Public Sub Write(ByVal data As String)
        _Com.Write(data)
    End Sub

    Public Sub Write(ByVal data As Byte())
        _Com.Write(data, 0, data.Length)
    End Sub

    ''' <summary>
    ''' Waits up to Timeout for Count bytes and keeps the ones got in InputStream. Returns how
    ''' many were read, or -1 when nothing came.
    ''' </summary>
    Public Function Read(ByVal Count As Integer) As Integer
        Dim buf(Count - 1) As Byte, n As Integer = 0
        _Com.ReadTimeout = If(Timeout > 0, Timeout, SerialPort.InfiniteTimeout)
        Try
            While n < Count
                n += _Com.Read(buf, n, Count - n)
            End While
        Catch ex As TimeoutException
        End Try
        ReDim Preserve buf(n - 1)
        _Input = buf
        Return If(n = 0, -1, n)
    End Function

    Public Sub ClearInputBuffer()
        If _Com.IsOpen Then _Com.DiscardInBuffer()
        _Input = New Byte() {}
    End Sub
End Class
