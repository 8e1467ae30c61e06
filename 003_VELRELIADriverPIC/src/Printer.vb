''' <summary>
''' Builds the command strings of a ticket printer (ESC/POS here; a model overrides what its
''' printer does differently; parameters are written as digits, so that no command holds the
''' STX/ETX of the board bus a ticket may go through). PreparerLigne lays a line out as CBM750 does: accents removed,
''' padded to the line width (half of it at a size other than Normal); Justifier takes
''' "left|right" or columns "text|width|align|...".
''' </summary>
Public Class Printer
    Public Enum FontStyle
        Normal
        Gras
    End Enum
    Public Enum FontTaille
        Normal
        [Double]
        Espace
    End Enum
    Public Enum FontCouleur
        Noir
        Rouge
    End Enum
    ''' <summary>The callers write these numbers into "text|width|align|" columns.</summary>
    Public Enum Alignement
        Gauche = 0
        Droite = 1
        Centrer = 2
        Justifier = 3
    End Enum
    Public Enum CoupurePapier
        Partiel
        Total
    End Enum

    Protected Const ESC As String = ChrW(&H1B), GS As String = ChrW(&H1D)

    ''' <summary>Characters of a Normal line.</summary>
    Protected Overridable ReadOnly Property Colonnes As Integer = 48

    Public Overridable Function Init() As String
        Return ESC & "@"
    End Function

    Public Overridable Function PreparerLigne(ByVal Ligne As String, Optional ByVal Style As FontStyle = FontStyle.Normal, Optional ByVal Taille As FontTaille = FontTaille.Normal, Optional ByVal Couleur As FontCouleur = FontCouleur.Noir, Optional ByVal AlignementLigne As Alignement = Alignement.Gauche) As String
        Dim n As Integer = If(Taille = FontTaille.Normal, Colonnes, Colonnes \ 2)
        Return CmdStyle(Style) & CmdTaille(Taille) & CmdCouleur(Couleur) & Disposer(VELRELIA.Conversion.Convert.SansAccent(Ligne), n, AlignementLigne) & vbCrLf
    End Function

    Public Overridable Function PreparerCoupure(ByVal Coupure As CoupurePapier) As String
        Return StrDup(4, vbLf) & GS & "V" & If(Coupure = CoupurePapier.Partiel, "1", "0")
    End Function

    ''' <summary>Pulse on the cash drawer connector.</summary>
    Public Overridable Function OuvrirTiroirCaisse() As String
        Return ESC & "p0" & ChrW(25) & ChrW(250)
    End Function

    ''' <summary>Alignment done by the printer for the lines that follow (Justifier = left).</summary>
    Public Overridable Function SetAlignement(ByVal a As Alignement) As String
        Return ESC & "a" & If(a = Alignement.Centrer, "1", If(a = Alignement.Droite, "2", "0"))
    End Function

    ''' <summary>CODE39 bar code, 80 dots high, the digits printed below it.</summary>
    Public Overridable Function CodeBarre(ByVal Code As String) As String
        Return GS & "h" & ChrW(80) & GS & "H2" & GS & "k" & ChrW(4) & Code & ChrW(0) & vbLf
    End Function

    Protected Overridable Function CmdStyle(ByVal s As FontStyle) As String
        Return ESC & "E" & If(s = FontStyle.Gras, "1", "0")
    End Function
    Protected Overridable Function CmdTaille(ByVal t As FontTaille) As String
        Return GS & "!" & ChrW(If(t = FontTaille.Double, &H11, If(t = FontTaille.Espace, &H10, 0)))
    End Function
    Protected Overridable Function CmdCouleur(ByVal c As FontCouleur) As String
        Return ESC & "r" & If(c = FontCouleur.Rouge, "1", "0")
    End Function

    Protected Shared Function Disposer(ByVal Ligne As String, ByVal n As Integer, ByVal a As Alignement) As String
        If a = Alignement.Centrer Then Return Space(Math.Max(0, (n - Ligne.Length) \ 2)) & Ligne
        If a = Alignement.Droite Then Return Ligne.PadLeft(n)
        If a <> Alignement.Justifier Then Return Ligne
        Dim e() As String = Ligne.Split(New Char() {"|"c}, StringSplitOptions.RemoveEmptyEntries)
        If e.Length = 2 Then
            Dim g As String = If(e(0).Length > n - e(1).Length, e(0).Substring(0, Math.Max(0, n - e(1).Length)), e(0))
            Return g & Space(Math.Max(0, n - g.Length - e(1).Length)) & e(1)
        End If
        e = Ligne.Split("|"c)
        Dim sb As New System.Text.StringBuilder
        For i As Integer = 0 To e.Length - 3 Step 3
            Dim w As Integer = CInt(e(i + 1)), t As String = e(i)
            If t.Length > w Then t = t.Substring(0, w)
            If sb.Length > 0 Then sb.Append(" ")
            Select Case If(e(i + 2) = "", Alignement.Gauche, CType(CInt(e(i + 2)), Alignement))
                Case Alignement.Droite : sb.Append(t.PadLeft(w))
                Case Alignement.Centrer : sb.Append(Space((w - t.Length) \ 2) & t)
                Case Else : sb.Append(t.PadRight(w))
            End Select
        Next
        Return sb.ToString
    End Function
End Class

''' <summary>Star TSP700 in Star line mode (the strings of 005's TSP700), 48 columns.</summary>
Public Class TSP700
    Inherits Printer
    Public Overrides Function Init() As String
        Return ESC & "@" & ESC & GS & "t "
    End Function
    Public Overrides Function PreparerCoupure(ByVal Coupure As CoupurePapier) As String
        Return StrDup(4, vbLf) & ESC & If(Coupure = CoupurePapier.Partiel, "d1", "d2")
    End Function
    Public Overrides Function OuvrirTiroirCaisse() As String
        Return ChrW(7)
    End Function
    Public Overrides Function SetAlignement(ByVal a As Alignement) As String
        Return ESC & GS & "a" & If(a = Alignement.Centrer, "1", If(a = Alignement.Droite, "2", "0"))
    End Function
    Public Overrides Function CodeBarre(ByVal Code As String) As String
        Return ESC & "b" & "4" & "2" & "2" & ChrW(80) & Code & ChrW(&H1E) & vbLf
    End Function
    Protected Overrides Function CmdStyle(ByVal s As FontStyle) As String
        Return ESC & If(s = FontStyle.Gras, "E", "F")
    End Function
    Protected Overrides Function CmdTaille(ByVal t As FontTaille) As String
        Return ESC & "i" & If(t = FontTaille.Double, "11", If(t = FontTaille.Espace, "01", "00"))
    End Function
    Protected Overrides Function CmdCouleur(ByVal c As FontCouleur) As String
        Return ESC & If(c = FontCouleur.Rouge, "4", "5")
    End Function
End Class

''' <summary>ODP200 kiosk printer (models 3 and 7): ESC/POS with ESC i / ESC m cuts, 44 columns, one colour.</summary>

Public Class ODP200
    Inherits Printer
    Protected Overrides ReadOnly Property Colonnes As Integer = 44
    Public Overrides Function PreparerCoupure(ByVal Coupure As CoupurePapier) As String
        Return StrDup(4, vbLf) & ESC & If(Coupure = CoupurePapier.Partiel, "m", "i")
    End Function
    Protected Overrides Function CmdCouleur(ByVal c As FontCouleur) As String
        Return ""
    End Function
End Class

''' <summary>Citizen PMU-2300 kiosk printer: ESC/POS, feed-and-cut, one colour, 48 columns.</summary>
Public Class PMU23XX
    Inherits Printer
    Public Overrides Function PreparerCoupure(ByVal Coupure As CoupurePapier) As String
        Return GS & "V" & ChrW(If(Coupure = CoupurePapier.Partiel, 66, 65)) & ChrW(40)
    End Function
    Protected Overrides Function CmdCouleur(ByVal c As FontCouleur) As String
        Return ""
    End Function
End Class

''' <summary>
''' Custom TG2460 (60 mm, 36 columns): ESC/POS with Custom's cut commands. Extension names the
''' variant ("H" for the TG2460-H); its status is read by EtatPrinterEventArgs.
''' </summary>
Public Class TG2460
    Inherits Printer
    Public ReadOnly Property Extension As String
    Public Sub New(Optional ByVal Extension As String = "")
        Me.Extension = Extension
    End Sub
    Protected Overrides ReadOnly Property Colonnes As Integer = 36
    Public Overrides Function PreparerCoupure(ByVal Coupure As CoupurePapier) As String
        Return StrDup(4, vbLf) & ESC & If(Coupure = CoupurePapier.Partiel, "m", "i")
    End Function
    Protected Overrides Function CmdCouleur(ByVal c As FontCouleur) As String
        Return ""
    End Function
End Class
