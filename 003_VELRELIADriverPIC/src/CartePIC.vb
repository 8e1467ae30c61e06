''' <summary>
''' One controller board ("PIC") on the addressed serial bus. 003 and 005 name the board types and
''' states with two vocabularies matched by the type letter; the names of a letter share one value.
''' </summary>
Public Class CartePIC

    Public Enum TypePIC
        Inconnu = 0
        Lecteur = 1 : PICAutomate = 1                     ' R, T (and B readers in 003)
        Afficheur = 2 : PICAfficheur = 2 : BoutPousoirMA = 2 ' A
        Totalisateur = 3 : PICOlitec = 3 : OuvertFerme = 3   ' O
        Depileur = 4 : PICPesee = 4 : Pression = 4           ' P
        DAP = 5 : PICDaktil = 5 : Debit = 5                  ' D
    End Enum

    ''' <summary>GridPic{n}_Active stores this number; its default 1 is an active board.</summary>
    Public Enum EtatPIC
        HS = 0 : HorsService = 0
        Actif = 1 : Valide = 1
    End Enum

    ''' <summary>
    ''' Application of a board (GridPic{n}_Application). Self, Cafeteria and EnEntree carry the
    ''' Appli_Id of the schema (1, 3, 6); the others are grouped as frmTransPIC.GetCarte polls them
    ''' (GestionRepas 1/19/22, Landerix 2/5/6/8/16, CIBEUL 3).
    ''' </summary>
    Public Enum TypeApplication
        Self = 1
        SasVestiaire = 2
        Cafeteria = 3
        CoffreTV = 5
        EnEntree = 6
        Copy = 8 : Photocopieurs = 8
        Libreservice = 16
        RSV = 19 : Reservation = 19
        AdHoc = 22
        RTD = 23
    End Enum

    ''' <summary>Peripheral behind a board, by its type letter (005 Convertion.ConvertPICToPeriph).</summary>
    Public Enum TypePeriph
        NonDef = 0
        Temperature
        BoutPousoirMA
        OuvertFerme
        Pression
        Debit
        Boucle0_20mA
    End Enum

    Public Property Adresse As Integer
    Public Property Programme As String = ""
    Public Property Version As String = "#"
    Public Property Type As TypePIC = TypePIC.Inconnu
    Public Property TypeLetter As String = ""
    Public Property Application As Integer
    Public Property Active As Boolean = True
    ''' <summary>A new board is polled until it stops answering (autoconfiguration sets no state).</summary>
    Public Property Etat As EtatPIC = EtatPIC.Actif
    ''' <summary>Addresses of the display, printer and readers associated with this board (0 = none).</summary>
    Public Property Afficheur As Integer
    Public Property Imprimante As Integer
    Public Property LecteurAssocie2 As Integer
    Public Property LecteurAssocie3 As Integer
    Public Property Totalisateur As Integer
    Public Property Libelle As String = ""
    Public Property Borne As Integer = 1
    Public Property Hybride As Boolean
    ''' <summary>Polling counters: passes spent HS, missing replies, passes since a display was polled.</summary>
    Public Property ScutOutPeriode As Integer
    Public Property CompteurErreur As Integer
    Public Property CycleInterrogation As Integer
End Class
