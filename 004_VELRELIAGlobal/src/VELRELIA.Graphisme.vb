Namespace Global.VELRELIA.Graphisme

    ''' <summary>Image helpers.</summary>
    Public NotInheritable Class Image

        ''' <summary>An image embedded in the resource assembly (e.g. "VELRELIA.Ressources.locked3.png"); Nothing when absent.</summary>
        Public Shared Function GetFromRessource(ByVal Nom As String) As System.Drawing.Image
            Dim flux As System.IO.Stream = GetType(VELRELIA.Ressources.Ressources).Assembly.GetManifestResourceStream(Nom)
            If flux Is Nothing Then Return Nothing
            Using flux
                Using img As System.Drawing.Image = System.Drawing.Image.FromStream(flux)
                    Return New Bitmap(img)
                End Using
            End Using
        End Function

        ''' <summary>
        ''' The image drawn at Largeur x Hauteur. With ConserverRatio the image keeps its proportions
        ''' and fits inside that size; HauteQualite uses bicubic smoothing.
        ''' </summary>
        Public Shared Function Resize(ByVal Source As System.Drawing.Image, ByVal Largeur As Integer, ByVal Hauteur As Double, ByVal HauteQualite As Boolean, ByVal ConserverRatio As Boolean) As System.Drawing.Image
            Dim l As Integer = Largeur, h As Integer = CInt(Hauteur)
            If ConserverRatio Then
                Dim echelle As Double = Math.Min(Largeur / Source.Width, Hauteur / Source.Height)
                l = CInt(Source.Width * echelle)
                h = CInt(Source.Height * echelle)
            End If
            Dim resultat As New Bitmap(Math.Max(l, 1), Math.Max(h, 1))
            Using g As Graphics = Graphics.FromImage(resultat)
                If HauteQualite Then g.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
                g.DrawImage(Source, 0, 0, resultat.Width, resultat.Height)
            End Using
            Return resultat
        End Function

    End Class

End Namespace
