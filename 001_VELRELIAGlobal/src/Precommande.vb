Imports System
Imports System.Collections.Generic
Public MustInherit Class Precommande
    Public montant As Double
    Public isReservManuel As Boolean
    ''' <summary>
    ''' The constructor creates this list, so it is never Nothing after construction. AddArticle
    ''' appends without checking for duplicates or Nothing entries.
    ''' </summary>
    Public articles As List(Of Article)

    Public Sub AddArticle(ByVal article As Article)
        articles.Add(article)
    End Sub

    ''' <summary>
    ''' The constructor is protected, so only subclasses can create instances. Each instance starts
    ''' with an empty article list that is filled through AddArticle.
    ''' </summary>
    Protected Sub New(ByVal _montant As Double, ByVal _isReservManuel As Boolean)
        montant = _montant
        isReservManuel = _isReservManuel
        articles = New List(Of Article)()
    End Sub
End Class
Public Class PrecommandeAjout
    Inherits Precommande
    Public badge As Integer
    Public nom As String
    Public prenom As String
    Public reservPour As String
    Public usage As Int16

    ''' <summary>
    ''' The amount and the manual-reservation flag are passed to the base class. The remaining
    ''' arguments are stored as given, without validation.
    ''' </summary>
    Public Sub New(ByVal _badge As Integer, ByVal _nom As String, ByVal _prenom As String, ByVal _reservPour As String, ByVal _usage As Int16, ByVal _montant As Double, ByVal _isReservManuel As Boolean)
        MyBase.New(_montant, _isReservManuel)
        badge = _badge
        nom = _nom
        prenom = _prenom
        reservPour = _reservPour
        usage = _usage
    End Sub
End Class

Public Class PrecommandeMaj
    Inherits Precommande
    ''' <summary>
    ''' This subclass carries only this identifier, in addition to the amount, flag and article list
    ''' it shares with PrecommandeAjout.
    ''' </summary>
    Public precommandeID As Integer

    Public Sub New(ByVal _precommandeID As Integer, ByVal _montant As Double, ByVal _isReservManuel As Boolean)
        MyBase.New(_montant, _isReservManuel)
        precommandeID = _precommandeID
    End Sub
End Class
