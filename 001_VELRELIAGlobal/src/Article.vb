Imports System
Public Class Article
    Public id As Integer
    Public codeArticle As String
    Public formuleId As Integer
    Public formuleCode As String
    Public quantite As Integer
    Public isOffert As Boolean

    ''' <summary>
    ''' Only the id and the quantity come from the caller. The other fields start as empty strings,
    ''' zero and False, and the code that builds the line must set them afterwards.
    ''' </summary>
    Public Sub New(ByVal _id As Integer, ByVal _quantite As Integer)
        id = _id
        codeArticle = ""
        formuleId = 0
        formuleCode = ""
        quantite = _quantite
        isOffert = False
    End Sub
End Class

Public Class ArticleFormule
    Inherits Article

    Public Sub New(ByVal _id As Integer, ByVal _formuleId As Integer, ByVal _quantite As Integer)
        MyBase.New(_id, _quantite)
        ' This assignment must come after the base constructor, because that constructor resets
        ' formuleId to 0.
        formuleId = _formuleId
    End Sub
End Class
