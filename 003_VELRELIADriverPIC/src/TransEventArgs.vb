''' <summary>
''' Carries a received frame and the CartePIC it came from to event handlers, together with a
''' decoded card string and a remote command. Every constructor chains to the five-argument one. The
''' shorter forms leave CarteDecodee empty and Telecommande at Telecommand.Nothing.
''' </summary>
Public Class TransEventArgs
    Inherits System.EventArgs

    Private _PIC As CartePIC
    Private _Trame As String
    Private _CarteDecodee As String = ""
    ''' <summary>
    ''' Defaults to Telecommand.Nothing, whose value is 4, not the enum's zero value
    ''' AnnuleDernierPassage.
    ''' </summary>
    Private _Telecommande As Telecommand = Telecommand.Nothing

    Sub New(ByVal curentPIC As CartePIC, ByVal TrameReceive As String)
        Me.New(curentPIC, TrameReceive, "", "", Telecommand.Nothing)
    End Sub

    Sub New(ByVal curentPIC As CartePIC, ByVal TrameReceive As String, ByVal CmdTelecommande As Telecommand)
        Me.New(curentPIC, TrameReceive, "", "", CmdTelecommande)
    End Sub

    Sub New(ByVal curentPIC As CartePIC, ByVal TrameReceive As String, ByVal CarteBrute As String, ByVal CarteDecodee As String)
        Me.New(curentPIC, TrameReceive, CarteBrute, CarteDecodee, Telecommand.Nothing)
    End Sub

    Sub New(ByVal curentPIC As CartePIC, ByVal TrameReceive As String, ByVal CarteBrute As String, ByVal CarteDecodee As String, ByVal CmdTelecommande As Telecommand)
        _PIC = curentPIC
        _Trame = TrameReceive
        _CarteDecodee = CarteDecodee
        _Telecommande = CmdTelecommande
    End Sub

    Property PIC() As CartePIC
        Get
            Return _PIC
        End Get
        Set(ByVal Value As CartePIC)
            _PIC = Value
        End Set
    End Property
    Property Trame() As String
        Get
            Return _Trame
        End Get
        Set(ByVal Value As String)
            _Trame = Value
        End Set
    End Property
    Property CarteDecodee() As String
        Get
            Return _CarteDecodee
        End Get
        Set(ByVal Value As String)
            _CarteDecodee = Value
        End Set
    End Property
    ReadOnly Property Telecommande() As Telecommand
        Get
            Return _Telecommande
        End Get
    End Property
    ''' <summary>
    ''' Values count from 0, so Nothing is 4; None is an alias that shares 4, and Up and Down
    ''' continue from it as 5 and 6.
    ''' </summary>
    Public Enum Telecommand
        AnnuleDernierPassage
        BloquageBorne
        CarteOubliee
        Forcage
        [Nothing]
        None = [Nothing]
        Up
        Down
    End Enum
End Class
