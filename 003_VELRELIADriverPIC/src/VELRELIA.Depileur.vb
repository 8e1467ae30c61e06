Namespace Global.VELRELIA.Depileur

    ''' <summary>A state code sent by the card dispenser (S0, S1, SA ... SU, or ComKO when it does not answer).</summary>
    Public Class StateReceivedEventArgs : Inherits EventArgs
        Public ReadOnly Property Etat As String
        Public Sub New(ByVal Etat As String)
            Me.Etat = Etat
        End Sub
    End Class

    ''' <summary>
    ''' Card dispenser on its own serial line. Each command is a letter and CR (D dispense, E state,
    ''' R reset) and the dispenser answers its state code and CR; every code received is also
    ''' raised as StateReceived.
    ''' </summary>
    Public Class RSDepil
        Private Const DELAI As Integer = 1000
        Private ReadOnly _Com As New VELRELIA.Port.RS232
        Private _Connecte As Boolean

        Public Event StateReceived(ByVal sender As Object, ByVal e As StateReceivedEventArgs)

        Public Property PortName As String = "COM1"

        Public ReadOnly Property IsConnected As Boolean
            Get
                Return _Connecte AndAlso _Com.EtatPort
            End Get
        End Property

        Public Function Connecter(ByVal bReset As Boolean) As String
            Return Connecter(bReset, PortName)
        End Function

        ''' <summary>Opens PortName and asks the state; returns "" when the dispenser answers, else "ComKO".</summary>
        Public Function Connecter(ByVal bReset As Boolean, ByVal PortName As String) As String
            Close()
            Me.PortName = PortName
            _Com.NumPort = PortName
            If Not _Com.OuvrirPort() Then Return "ComKO"
            _Connecte = True
            If bReset Then Reset()
            If Etat = "ComKO" Then
                Close()
                Return "ComKO"
            End If
            Return ""
        End Function

        ''' <summary>Dispenses one card and returns the dispenser's answer (S1 when it went out).</summary>
        Public Function Depiler() As String
            Return Commande("D")
        End Function

        Public ReadOnly Property Etat As String
            Get
                Return Commande("E")
            End Get
        End Property

        Public Sub Reset()
            Commande("R")
        End Sub

        Public Sub Close()
            _Connecte = False
            _Com.FermerPort()
        End Sub

        Private Function Commande(ByVal c As String) As String
            If Not IsConnected Then Return "ComKO"
            _Com.ViderBuffer()
            _Com.Envoyer(c & vbCr)
            Dim fin As DateTime = DateTime.Now.AddMilliseconds(DELAI), b As String = ""
            Do
                b = _Com.BufferIN
                If b.Contains(vbCr) Then
                    b = b.Substring(0, b.IndexOf(vbCr)).Trim()
                    Exit Do
                End If
                b = "ComKO"
                Threading.Thread.Sleep(10)
            Loop While DateTime.Now < fin
            RaiseEvent StateReceived(Me, New StateReceivedEventArgs(b))
            Return b
        End Function
    End Class

End Namespace
