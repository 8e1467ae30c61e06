' Decodes a DAP status frame into input and output flag sets as soon as the event args are built.
' The constructor stores the address and frame, then AnalyseTrame reads the characters at
' positions 3 to 6 as four bytes. It maps their bits onto an EntreesDAP and a SortiesDAP, which
' the read-only properties expose.
Imports VELRELIA.Conversion
Imports VELRELIA.Port

Public Class EtatDAPEventArgs
    Inherits System.EventArgs

    Private _Trame As String = ""
    Private _Entree As EntreesDAP
    Private _Sortie As SortiesDAP
    Private _Adresse As Integer

    Sub New(ByVal Adr As Integer, ByVal Trame As String)
        _Trame = Trame
        _Adresse = Adr
        AnalyseTrame()
    End Sub

    ReadOnly Property EntreeDAP() As EntreesDAP
        Get
            Return _Entree
        End Get
    End Property

    ReadOnly Property SortieDAP() As SortiesDAP
        Get
            Return _Sortie
        End Get
    End Property

    ReadOnly Property Adresse() As Integer
        Get
            Return _Adresse
        End Get
    End Property

    Private Sub AnalyseTrame()
        Try
            ' A frame shorter than seven characters, or a character code above 255, throws here
            ' before either flag object is created, so EntreeDAP and SortieDAP then both return
            ' Nothing.
            Dim Comm0 As Byte = CByte(Asc(_Trame.Substring(3, 1)))
            Dim Comm1 As Byte = CByte(Asc(_Trame.Substring(4, 1)))
            Dim Comm2 As Byte = CByte(Asc(_Trame.Substring(5, 1)))
            Dim Comm3 As Byte = CByte(Asc(_Trame.Substring(6, 1)))


            _Entree = New EntreesDAP
            _Sortie = New SortiesDAP

            _Entree.AscenseurEnBas = Not IsBitTrue(Comm0, 4)
            _Entree.PoussoirMontee = Not IsBitTrue(Comm0, 3)
            _Entree.PoussoirDescente = Not IsBitTrue(Comm0, 2)
            _Entree.CelluleNiveau = Not IsBitTrue(Comm0, 1)
            _Entree.PoussoirArret = Not IsBitTrue(Comm0, 0)

            _Entree.SecuPlexiLeve = IsBitTrue(Comm1, 4)
            _Entree.ButeeRoues = Not IsBitTrue(Comm1, 3)
            _Entree.AscenseurEnHaut = Not IsBitTrue(Comm1, 2)
            _Entree.ElectroAimantDeverouille = IsBitTrue(Comm1, 1)
            ' Comm1 and Comm2 mix inputs and outputs: bit 0 here drives the buzzer output, not an
            ' input.
            _Sortie.Buzzer = IsBitTrue(Comm1, 0)

            _Sortie.MarcheMoteur = Not IsBitTrue(Comm2, 4)
            _Sortie.Frein = IsBitTrue(Comm2, 3)
            _Entree.Clef = Not IsBitTrue(Comm2, 2)
            _Sortie.Descente = IsBitTrue(Comm2, 1)
            _Sortie.Montee = IsBitTrue(Comm2, 0)

            _Entree.ArretUrgence = IsBitTrue(Comm3, 3)
            _Entree.GaletSortiePlateau = Not IsBitTrue(Comm3, 2)
            _Entree.NiveauMoins15Pltx = Not IsBitTrue(Comm3, 1)
            _Entree.BPPoussoirInhibe = IsBitTrue(Comm3, 0)

        Catch ex As Exception
            ' Errors are shown to the user and swallowed, so a bad frame does not make the
            ' constructor throw.
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function IsBitTrue(ByVal value As Byte, ByVal bit As Integer) As Boolean
        ' Callers here number bits 0 to 4; the index is raised by one before the library call.
        Return Convert.IsBitTrue(value, bit + 1)
    End Function

End Class
