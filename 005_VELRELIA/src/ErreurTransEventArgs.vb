''' <summary>
''' Carries an error code and its description as event data; the constructor sets both strings, and
''' the properties can read or replace them afterwards.
''' </summary>
Public Class ErreurTransEventArgs
    Inherits EventArgs
#Region "Attributs"

    Private _CodeErreur As String
    Private _Description As String

#End Region


#Region "Constructeur"

    ''' <summary>
    ''' Stores both strings as given, with no check for Nothing or empty text, so event handlers may
    ''' receive either.
    ''' </summary>
    Public Sub New(ByVal CodeErreurTrans As String, ByVal DescriptionErreur As String)
        _CodeErreur = CodeErreurTrans
        _Description = DescriptionErreur
    End Sub

#End Region

#Region "Accesseurs"

    Public Property CodeErreur() As String
        Get
            Return _CodeErreur
        End Get
        Set(ByVal value As String)
            _CodeErreur = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return _Description
        End Get
        Set(ByVal value As String)
            _Description = value
        End Set
    End Property

#End Region


End Class
