''' <summary>
''' Builds the payloads sent with function X to a graphic display board at Adr: "G", the
''' sub-function digit, the row in 2 hex digits (rows 0 to 14 in steps of 2), the indicator digit,
''' then the text (nothing after the indicator for Effacer, which blanks the screen).
''' </summary>
Public Class AfficheurGraphique
    Public Enum SousFct
        Ecrire = 0
        Effacer = 1
    End Enum

    Public Property Adr As Integer
    Public Property Ligne As Integer
    Public Property Voyant As frmTransPIC.Voyant
    Public Property SousFonction As SousFct = SousFct.Ecrire
    Public Property Texte As String = ""

    Public Sub New(ByVal adr As Integer, ByVal voyant As frmTransPIC.Voyant)
        Me.New(adr, "", voyant)
    End Sub

    Public Sub New(ByVal adr As Integer, ByVal texte As String, ByVal voyant As frmTransPIC.Voyant)
        Me.Adr = adr
        Me.Texte = texte
        Me.Voyant = voyant
    End Sub

    Public Function GetTrame() As String
        Return GetTrame(Texte)
    End Function

    Public Function GetTrame(ByVal texte As String) As String
        Dim t As String = "G" & CInt(SousFonction) & Ligne.ToString("X2") & CInt(Voyant)
        If SousFonction = SousFct.Effacer Then Return t
        Return t & VELRELIA.Conversion.Convert.SansAccent(texte)
    End Function
End Class
