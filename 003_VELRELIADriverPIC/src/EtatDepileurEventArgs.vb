' Carries a Depileur state to event handlers, either as a StateReceivedEventArgs or as text with
' every semicolon removed. Each constructor sets only one of the two, leaving the other Nothing.
Imports VELRELIA.Depileur

Public Class EtatDepileurEventArgs : Inherits EventArgs
    Private _etat As StateReceivedEventArgs
    Private _EtatCBDepil As String

    Sub New(ByVal etat As String)
        Me._EtatCBDepil = etat.Replace(";", "")
    End Sub
    Sub New(ByVal etat As StateReceivedEventArgs)
        Me._etat = etat
    End Sub
    Property Etat() As StateReceivedEventArgs
        Get
            Return _etat
        End Get
        Set(ByVal Value As StateReceivedEventArgs)
            _etat = Value
        End Set
    End Property
    ReadOnly Property EtatCBDepil() As String
        Get
            Return _EtatCBDepil
        End Get
    End Property
End Class
