' Carries one CartePIC to NewPIC handlers, which Trans.ChargeConfig raises after adding each
' loaded board; the board is exposed read-only.
Imports System

Public Class NewPICEventArgs
    Inherits EventArgs
#Region "Declarations"
    Private _PIC As DriverPIC.CartePIC
#End Region

#Region "Constructors"


    Public Sub New(ByVal CartePIC As DriverPIC.CartePIC)
        _PIC = CartePIC
    End Sub
#End Region

    Public ReadOnly Property PIC() As DriverPIC.CartePIC
        Get
            Return (_PIC)
        End Get
    End Property

End Class
