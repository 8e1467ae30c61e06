''' <summary>
''' Holds the fourteen input states of the DAP unit as plain read-write Boolean properties, all
''' False until set. EtatDAPEventArgs.AnalyseTrame creates an instance and fills every flag from
''' four status characters of a received frame. Most flags there are the negation of a bit, so True
''' usually means the bit was clear. Nothing here checks or links the flags. Every setter is public,
''' so any holder of the object can overwrite a decoded value.
''' </summary>
Public Class EntreesDAP
    ''' <summary>
    ''' These five are filled from the first status character (Comm0), bits 4 down to 0 in
    ''' declaration order, each inverted.
    ''' </summary>
    Private _AscenseurEnBas As Boolean = False
    Private _PoussoirMontee As Boolean = False
    Private _PoussoirDescente As Boolean = False
    Private _CelluleNiveau As Boolean = False
    Private _PoussoirArret As Boolean = False
    ''' <summary>
    ''' SecuPlexiLeve and ElectroAimantDeverouille take bits 4 and 1 of Comm1 as they are;
    ''' ButeeRoues and AscenseurEnHaut, between them, take bits 3 and 2 inverted.
    ''' </summary>
    Private _SecuPlexiLeve As Boolean = False
    Private _ButeeRoues As Boolean = False
    Private _AscenseurEnHaut As Boolean = False
    Private _ElectroAimantDeverouille As Boolean = False
    ''' <summary>
    ''' Clef is the only input taken from Comm2, as the inverse of its bit 2; the other bits of that
    ''' character feed SortiesDAP.
    ''' </summary>
    Private _Clef As Boolean = False

    ''' <summary>
    ''' From Comm3, ArretUrgence (bit 3) and BPPoussoirInhibe (bit 0) are taken directly, while
    ''' GaletSortiePlateau and NiveauMoins15Pltx (bits 2 and 1) are inverted.
    ''' </summary>
    Private _ArretUrgence As Boolean = False
    Private _GaletSortiePlateau As Boolean = False
    Private _NiveauMoins15Pltx As Boolean = False
    Private _BPPoussoirInhibe As Boolean = False

    Property AscenseurEnBas() As Boolean
        Get
            Return _AscenseurEnBas
        End Get
        Set(ByVal Value As Boolean)
            _AscenseurEnBas = Value
        End Set
    End Property
    Property PoussoirMontee() As Boolean
        Get
            Return _PoussoirMontee
        End Get
        Set(ByVal Value As Boolean)
            _PoussoirMontee = Value
        End Set
    End Property
    Property PoussoirDescente() As Boolean
        Get
            Return _PoussoirDescente
        End Get
        Set(ByVal Value As Boolean)
            _PoussoirDescente = Value
        End Set
    End Property
    Property CelluleNiveau() As Boolean
        Get
            Return _CelluleNiveau
        End Get
        Set(ByVal Value As Boolean)
            _CelluleNiveau = Value
        End Set
    End Property
    Property PoussoirArret() As Boolean
        Get
            Return _PoussoirArret
        End Get
        Set(ByVal Value As Boolean)
            _PoussoirArret = Value
        End Set
    End Property
    Property SecuPlexiLeve() As Boolean
        Get
            Return _SecuPlexiLeve
        End Get
        Set(ByVal Value As Boolean)
            _SecuPlexiLeve = Value
        End Set
    End Property
    Property ButeeRoues() As Boolean
        Get
            Return _ButeeRoues
        End Get
        Set(ByVal Value As Boolean)
            _ButeeRoues = Value
        End Set
    End Property
    Property AscenseurEnHaut() As Boolean
        Get
            Return _AscenseurEnHaut
        End Get
        Set(ByVal Value As Boolean)
            _AscenseurEnHaut = Value
        End Set
    End Property
    Property ElectroAimantDeverouille() As Boolean
        Get
            Return _ElectroAimantDeverouille
        End Get
        Set(ByVal Value As Boolean)
            _ElectroAimantDeverouille = Value
        End Set
    End Property
    Property Clef() As Boolean
        Get
            Return _Clef
        End Get
        Set(ByVal Value As Boolean)
            _Clef = Value
        End Set
    End Property
    Property ArretUrgence() As Boolean
        Get
            Return _ArretUrgence
        End Get
        Set(ByVal Value As Boolean)
            _ArretUrgence = Value
        End Set
    End Property

    Property GaletSortiePlateau() As Boolean
        Get
            Return _GaletSortiePlateau
        End Get
        Set(ByVal Value As Boolean)
            _GaletSortiePlateau = Value
        End Set
    End Property

    Property NiveauMoins15Pltx() As Boolean
        Get
            Return _NiveauMoins15Pltx
        End Get
        Set(ByVal Value As Boolean)
            _NiveauMoins15Pltx = Value
        End Set
    End Property

    Property BPPoussoirInhibe() As Boolean
        Get
            Return _BPPoussoirInhibe
        End Get
        Set(ByVal Value As Boolean)
            _BPPoussoirInhibe = Value
        End Set
    End Property
End Class
