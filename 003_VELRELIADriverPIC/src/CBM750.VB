Option Strict Off
Option Explicit On


Public Class CBM750
    Inherits Printer

    'Largeur ticket : 36 cars
    Private Const NB_CHAR_LINE As Integer = 36

    Public Overrides Function PreparerLigne(ByVal Ligne As String, Optional ByVal Style As FontStyle = FontStyle.Normal, Optional ByVal Taille As FontTaille = FontTaille.Normal, Optional ByVal Couleur As FontCouleur = FontCouleur.Noir, Optional ByVal AlignementLigne As Alignement = Alignement.Gauche) As String
        Dim sStyle As String = ""
        Dim sCouleur As String = ""
        Dim sTaille As String = ""
        Dim Space As String = ""

        Dim NbCharLine As Integer = GetNbCharLine(Style, Taille)

        Ligne = VELRELIA.Conversion.Convert.SansAccent(Ligne)
        If AlignementLigne = Alignement.Centrer Then
            If Ligne.Length < NbCharLine Then
                Space = Strings.Space((NbCharLine - Ligne.Length) / 2)
                Ligne = Space & Ligne
            End If
        ElseIf AlignementLigne = Alignement.Droite Then
            If Ligne.Length < NbCharLine Then
                Space = Strings.Space(NbCharLine - Ligne.Length)
                Ligne = Space & Ligne
            End If
        ElseIf AlignementLigne = Alignement.Justifier Then
            Dim Elmts() As String = Ligne.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
            If Elmts.Length = 2 Then
                Dim tmpLeft As String = Elmts(0)
                Dim tmpRight As String = Elmts(1)
                If tmpLeft.Length > (NbCharLine - tmpRight.Length) Then
                    tmpLeft = tmpLeft.Substring(0, NbCharLine - tmpRight.Length)
                End If
                Space = Strings.Space(NbCharLine - (tmpLeft.Length + tmpRight.Length))
                Ligne = tmpLeft & Space & tmpRight
            Else
                Dim tmpLigneOut, tmpNewString, tmpData As String
                Dim indice, tmpWidth As Integer
                Dim tmpAlign As Alignement
                tmpLigneOut = ""
                tmpNewString = ""
                Elmts = Ligne.Split(New Char() {"|"c}, StringSplitOptions.None)
                For indice = 0 To Elmts.Length - 1 Step 3
                    tmpData = Elmts(indice)
                    tmpNewString = tmpData
                    If indice + 1 >= Elmts.Length Then
                        Exit For
                    End If
                    tmpWidth = Elmts(indice + 1)
                    tmpAlign = CInt(IIf(Elmts(indice + 2) = "", Alignement.Gauche, Elmts(indice + 2)))
                    If tmpLigneOut <> "" Then
                        tmpLigneOut = tmpLigneOut & " "
                    End If
                    If tmpData.Length > tmpWidth Then tmpNewString = tmpData.Substring(0, tmpWidth)
                    Select Case tmpAlign
                        Case Alignement.Droite
                            tmpLigneOut = tmpLigneOut & Strings.Space(tmpWidth - tmpNewString.Length) & tmpNewString
                        Case Alignement.Centrer
                            tmpLigneOut = tmpLigneOut & Strings.Space((tmpWidth - tmpNewString.Length) \ 2) & tmpNewString
                        Case Else
                            tmpLigneOut = tmpLigneOut & tmpNewString & Strings.Space(tmpWidth - tmpNewString.Length)
                    End Select
                Next indice
                Ligne = tmpLigneOut
            End If
        End If

        Select Case Style
            Case FontStyle.Gras
                sStyle = Chr(&HE)
            Case FontStyle.Normal
                sStyle = Chr(&HF)
        End Select
        Select Case Taille
            Case FontTaille.Espace
                sTaille = ""
            Case FontTaille.Normal
                sTaille = ""
        End Select
        Select Case Couleur
            Case FontCouleur.Noir
                sCouleur = ""
            Case FontCouleur.Rouge
                sCouleur = Chr(&H13)
        End Select

        Ligne = sStyle & sCouleur & sTaille & Ligne & vbCrLf
        Return Ligne
    End Function
    Public Overrides Function PreparerCoupure(ByVal Coupure As CoupurePapier) As String
        Select Case Coupure
            Case CoupurePapier.Partiel
                Return vbLf & vbLf & vbLf & vbLf & vbLf & Chr(&H1B) & "P" & Chr(&H1)
            Case CoupurePapier.Total
                Return vbLf & vbLf & vbLf & vbLf & vbLf & Chr(&H1B) & "P" & Chr(&H0)
            Case Else
                Return ""
        End Select
    End Function

    Public Overrides Function OuvrirTiroirCaisse() As String
        Return MyBase.OuvrirTiroirCaisse()
    End Function

    Private Function GetNbCharLine(ByVal Style As FontStyle, ByVal Taille As FontTaille) As Integer
        If Taille = FontTaille.Normal Then
            Return 40
        Else
            Return 20
        End If
    End Function
End Class
