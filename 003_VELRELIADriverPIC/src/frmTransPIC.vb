' Drives serial communication with the PIC boards and, depending on the host application, with a
' receipt printer and a customer display, and shows the exchanged frames in a trace window. Every
' constructor funnels into Init, which either opens a direct RS232 reader link or configures
' ComPIC, resets it and loads the board list, then sets up the printer and display ports, collects
' printers and sets the ComPIC timeout. The private helpers map function codes to protocol letters
' and read per-application display, buzzer and opening settings from ConfigIPK, keyed by the
' application of the board found in CartesPIC at a given address. The PIC field is shared state:
' NbLecteurs and IsAfficheurBiometrie use it as their loop variable, and the printer init methods
' test its state.
#Region "Imports"
Imports System.ComponentModel
Imports System.IO.Ports
Imports System.Reflection
Imports System.Resources
Imports System.Data.OleDb
Imports System.Threading
Imports System.Printing
Imports VELRELIA.Port
Imports VELRELIA.Global
#End Region

#Region "Classe frmTransPIC"
Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtTrans As System.Windows.Forms.RichTextBox
    Friend WithEvents txtPic As System.Windows.Forms.ListBox
    Friend WithEvents cmdInterrogerTout As System.Windows.Forms.Button
    Friend WithEvents cmdRazTrace As System.Windows.Forms.Button
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents cmdRazTrame As System.Windows.Forms.Button
    Friend WithEvents txtEditerMemoire As System.Windows.Forms.Button
    Friend WithEvents txtTrace As System.Windows.Forms.ListBox
    Friend WithEvents Label6 As System.Windows.Forms.Label
    Friend WithEvents Label7 As System.Windows.Forms.Label
    Friend WithEvents Label8 As System.Windows.Forms.Label
    Friend WithEvents Label9 As System.Windows.Forms.Label
    Friend WithEvents Label10 As System.Windows.Forms.Label
    Friend WithEvents PictureBox12 As System.Windows.Forms.PictureBox
    Friend WithEvents optAfficheHexa As System.Windows.Forms.RadioButton
    Friend WithEvents optAfficheDecimal As System.Windows.Forms.RadioButton
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents optAfficheAscii As System.Windows.Forms.RadioButton
    Friend WithEvents chkEmission As System.Windows.Forms.CheckBox
    Friend WithEvents chkReception As System.Windows.Forms.CheckBox

#Region "Evènements"
    Public Event Trans As TransHandler
    Public Event EtatDAP As EtatDAPHandler
    Public Event EtatPrinter As EtatPrinterHandler
    Public Event EtatDepileur As EtatDepileurHandler
#End Region

#Region "Ressources"
    ''' <summary>
    ''' Reused as the loop variable of NbLecteurs and IsAfficheurBiometrie, so after either runs it
    ''' holds the last board visited or the matching one; the three printer init methods read its
    ''' Etat, so whatever it holds at that moment decides whether a port-0 printer is skipped.
    ''' </summary>
    Private PIC As CartePIC = Nothing
    Private rmMessage As ResourceManager = _
    New ResourceManager("VELRELIA.Ressources.Materiel", GetType(VELRELIA.Ressources.Ressources).Assembly)
#End Region

#Region "Object liés à la communication"
    ''' <summary>
    ''' Created with the form so the PortCom setter can assign its Port during Init; ComImprimante
    ''' and ComAfficheurClient stay Nothing unless an init method creates them.
    ''' </summary>
    Private ComPIC As New Rs232
    Private ComImprimante As Rs232
    Private ComAfficheurClient As Rs232
    Private ComRS232 As Port.RS232
    Private ResetImpFF As Boolean
#End Region

#Region "Variables privées"
    Private Printers As New Hashtable
    Private WithEvents tmrEtatPrinter As System.Windows.Forms.Timer = New System.Windows.Forms.Timer()
    Private WithEvents Depil As Depileur.RSDepil
    Private ReadOnly Property Occupe() As Boolean
        Get
            Return _Occupe
        End Get
    End Property
    Private Property DataEmis() As String
        Get
            Return _DataEmis
        End Get
        Set(ByVal Value As String)
            _DataEmis = Value
        End Set
    End Property
    Private Property DataRecu() As String
        Get
            Return _DataRecu
        End Get
        Set(ByVal Value As String)
            _DataRecu = Value
        End Set

    End Property
    ''' <summary>
    ''' Defaults to 10000; Init lowers it to 6000 when the normal path is taken with a port number
    ''' above 0.
    ''' </summary>
    Private _DureeAttenteFF As Integer = 10000
    ''' <summary>
    ''' Keyed by board address: the lookup helpers index it with adr and read the Application of the
    ''' CartePIC stored there.
    ''' </summary>
    Private _CartesPIC As New Hashtable
    Private _TestMateriel As Boolean = False
    Private _RSDepilConnected As Boolean = False
#End Region

#Region "Proprietés publiques"

    Public ReadOnly Property ErrOccured() As Boolean
        Get
            Return _ErrOccured
        End Get
    End Property
    Public ReadOnly Property PasDeReponse() As Boolean
        Get
            Return _PasDeReponse
        End Get
    End Property
    Public ReadOnly Property TracerErreur() As Boolean
        Get
            Return _TracerErreur
        End Get
    End Property
    Public Property LiaisonOk() As Boolean
        Get
            Return _LiaisonOk
        End Get
        Set(ByVal Value As Boolean)
            _LiaisonOk = Value
        End Set
    End Property

    Public Property DureeAttenteFF() As Integer
        Get
            Return _DureeAttenteFF
        End Get
        Set(ByVal Value As Integer)
            _DureeAttenteFF = Value
        End Set
    End Property

    Public ReadOnly Property LastAdresseRecu() As Integer
        Get
            Return _LastAdresseRecu
        End Get
    End Property

    Public ReadOnly Property LastErrorAutoConf() As String
        Get
            Return _LastErrorAutoConf
        End Get
    End Property
    ''' <summary>
    ''' The setter also pushes the value to ComPIC.Port, so the stored number and the serial object
    ''' stay aligned; Init relies on this before resetting the link.
    ''' </summary>
    Public Property PortCom() As Integer
        Get
            Return _PortCom
        End Get
        Set(ByVal Value As Integer)
            _PortCom = Value
            ComPIC.Port = _PortCom
        End Set
    End Property

    Public ReadOnly Property PortOpen() As Boolean
        Get
            Return _PortOpen
        End Get
    End Property
    Public ReadOnly Property ListePicHS() As String
        Get
            Return _ListePicHS
        End Get
    End Property
    Public ReadOnly Property CartesPIC() As Hashtable
        Get
            Return _CartesPIC
        End Get
    End Property

    ''' <summary>
    ''' Counts reader boards lazily and caches the total, so boards added after the first non-zero
    ''' count are not seen; when there are no readers the count is zero and the loop reruns on every
    ''' call. Example: three boards of which two are readers give 2, and later calls return 2
    ''' without looping.
    ''' </summary>
    Public ReadOnly Property NbLecteurs() As Integer
        Get
            If _NbLecteurs = 0 Then
                For Each PIC In CartesPIC.Values
                    If PIC.Type = CartePIC.TypePIC.Lecteur Then
                        _NbLecteurs += 1
                    End If
                Next
            End If
            Return _NbLecteurs
        End Get
    End Property

    Public Property AppliConteneur() As Appli
        Get
            Return _AppliConteneur
        End Get
        Set(ByVal Value As Appli)
            _AppliConteneur = Value
        End Set
    End Property

    Public Property TestMateriel() As Boolean
        Get
            Return _TestMateriel
        End Get
        Set(ByVal value As Boolean)
            _TestMateriel = value
        End Set
    End Property

    Public Property RSDepilConnected() As Boolean
        Get
            Return _RSDepilConnected
        End Get
        Set(ByVal value As Boolean)
            _RSDepilConnected = value
        End Set
    End Property

#End Region

#Region "Constructeurs"
    ' Appelle le constructeur en spécifiant 0 comme n° de port (usage normal)
    Public Sub New()
        ' With port 0 and Appli.Indefini, none of the direct RS232 conditions in Init can match,
        ' so this leads to GetListeCarteIPK and no printer setup.
        Me.New(0)
    End Sub
    Public Sub New(ByVal NumPort As Integer)
        InitializeComponent()
        Init(NumPort, Appli.Indefini, False)
    End Sub
    Public Sub New(ByVal Application As Appli)
        InitializeComponent()
        Init(0, Application, False)
    End Sub
    Public Sub New(ByVal NumPort As Integer, ByVal Application As Appli)
        InitializeComponent()
        Init(NumPort, Application, False)
    End Sub
    Public Sub New(ByVal NumPort As Integer, ByVal Application As Appli, ByVal bIgnorerAutoConf As Boolean)
        InitializeComponent()
        Init(NumPort, Application, bIgnorerAutoConf)
    End Sub

#End Region

#Region "Init"
    ''' <summary>
    ''' Also sets _AppliConteneur, but only after the printer init methods have run, so their log
    ''' prefixes show the value held before this call.
    ''' </summary>
    Private Sub Init(ByVal NumPort As Integer, ByVal Application As Appli, ByVal bIgnorerAutoConf As Boolean)
        ' Uses the direct reader link only when the flag for the running application is set.
        ' Example: Appli.Cafet with bCFTLecteurRS232 true takes this branch even if the Self flag
        ' is false; with NumPort 0 nothing is opened and ComRS232 stays Nothing.
        If (Variables.ConfigIPK.Value("bSelfLecteurRS232", False) And Application = Appli.Self) OrElse _
         (Variables.ConfigIPK.Value("bCFTLecteurRS232", False) And Application = Appli.Cafet) OrElse _
         (Variables.ConfigIPK.Value("bKSKLecteurRS232", False) And Application = Appli.KioskParking) Then
            If NumPort > 0 Then
                ComRS232 = New Port.RS232
                ComRS232.NumPort = "COM" & NumPort
                ' A failed open only warns the user; construction carries on and ComRS232 keeps
                ' the unopened object.
                If Not ComRS232.OuvrirPort Then
                    MessageBox.Show("Le port " & ComRS232.NumPort & " n'existe pas ou est occupé.", "Liaison direct RS232", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                End If
            End If
        Else
            ' Conduite normale
            If NumPort > 0 Then
                ' Sets ComPIC.Port first, before the reset and the autoconfiguration calls that
                ' follow.
                PortCom = NumPort
                _DureeAttenteFF = 6000
                RazCommunication()
                ' bIgnorerAutoConf lets a caller skip the autoconfiguration while still resetting
                ' the link.
                If Not bIgnorerAutoConf Then GetCarteAutoConf()

            Else
                ' Without a port number the board list comes from GetListeCarteIPK instead of an
                ' autoconfiguration exchange.
                GetListeCarteIPK()
            End If
        End If

        ' Printer and display setup runs after the board setup above, because the printer init
        ' methods consult PIC's state.
        If Application = Appli.Cafet Then
            InitComImprimanteCafet()
            InitComAfficheurClient()
        End If

        If Application = Appli.KioskParking Then
            InitComImprimanteKiosk()
        End If
        If Application = Appli.Self Then
            InitComImprimanteSelf()
        End If

        _AppliConteneur = Application
        'Gestion des imprimantes
        GetPrinters()

        ' Applied last, whichever branch ran, including the direct RS232 branch where ComPIC is
        ' otherwise left untouched.
        ComPIC.Timeout = g_cTimeOut
    End Sub
#End Region

#Region "Imprimante"
    ''' <summary>
    ''' Mise ne place de l'imprimante en fonction de la config
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub InitComImprimanteCafet()
        Dim sPort As Integer
        sPort = Variables.ConfigIPK.Value("iCFTImpPortCom", 0)
        Try
            ' Model 0 means no printer; port 0 also means no printer when PIC is an active board.
            If Variables.ConfigIPK.Value("iCFTImpModel", 0) = 0 OrElse (sPort = 0 AndAlso PIC IsNot Nothing AndAlso PIC.Etat = CartePIC.EtatPIC.Actif) Then
                ComImprimante = Nothing
                Exit Sub
            End If
            ' Port -1 with the display enabled makes the printer use the customer display's port
            ' setting. Example: iCFTImpModel 2, iCFTImpPortCom -1, iCFTAffClientPortCom 3 gives
            ' ComImprimante on port 3. Note this reads bCFTActiverAfficheur with default True,
            ' while InitComAfficheurClient uses default False.
            If sPort = -1 AndAlso Variables.ConfigIPK.Value("bCFTActiverAfficheur", True) Then
                ComImprimante = New Rs232
                ComImprimante.Port = Variables.ConfigIPK.Value("iCFTAffClientPortCom", 1)
                Exit Sub
            End If

            ' Other negative values, or port 0 with no active board, fall through and leave
            ' ComImprimante as it was.
            If sPort > 0 Then
                ComImprimante = New Rs232
                ComImprimante.Port = sPort
            End If
        Catch ex As Exception
            ComImprimante = Nothing
            Variables.Memoire.AddToLogFile("[" & _AppliConteneur.ToString & "] InitComImprimanteCafet " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Opens the customer display only when bCFTActiverAfficheur is set, passing
    ''' iCFTAffClientPortCom (default 1) to the overload; any exception clears ComAfficheurClient
    ''' and is logged.
    ''' </summary>
    Private Sub InitComAfficheurClient()

        Try
            If Variables.ConfigIPK.Value("bCFTActiverAfficheur", False) Then
                InitComAfficheurClient(Variables.ConfigIPK.Value("iCFTAffClientPortCom", 1))
            End If
        Catch ex As Exception
            ComAfficheurClient = Nothing
            Variables.Memoire.AddToLogFile("[" & _AppliConteneur.ToString & "] InitComAfficheurClient " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same rules as the cafeteria version without the port -1 case; for models 5 and 6 it also
    ''' builds EtatTG2460 around the new port.
    ''' </summary>
    Private Sub InitComImprimanteKiosk()

        Dim sPort As Integer
        sPort = Variables.ConfigIPK.Value("iKSKImpPortCom", 0)
        Try
            If Variables.ConfigIPK.Value("iKSKImpModel", 0) = 0 OrElse (sPort = 0 AndAlso PIC IsNot Nothing AndAlso PIC.Etat = CartePIC.EtatPIC.Actif) Then
                ComImprimante = Nothing
                Exit Sub
            End If

            If sPort > 0 Then
                ComImprimante = New Rs232
                ComImprimante.Port = sPort
                If Variables.ConfigIPK.Value("iKSKImpModel", 0) = 5 OrElse Variables.ConfigIPK.Value("iKSKImpModel", 0) = 6 Then
                    ' Only created for a positive port, so models 5 and 6 on port 0 get no
                    ' EtatTG2460 from here.
                    EtatTG2460 = New EtatPrinterEventArgs(ComImprimante)
                End If

            End If
        Catch ex As Exception
            Console.WriteLine(ex.Message)
            ComImprimante = Nothing
            Variables.Memoire.AddToLogFile("[" & _AppliConteneur.ToString & "] InitComImprimanteKiosk " & ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Same rules as the kiosk version, with no shared-port case and no printer status object.
    ''' </summary>
    Private Sub InitComImprimanteSelf()

        Dim sPort As Integer
        sPort = Variables.ConfigIPK.Value("iSelfImpPortCom", 0)
        Try
            If Variables.ConfigIPK.Value("iSelfImpModel", 0) = 0 OrElse (sPort = 0 AndAlso PIC IsNot Nothing AndAlso PIC.Etat = CartePIC.EtatPIC.Actif) Then
                ComImprimante = Nothing
                Exit Sub
            End If

            If sPort > 0 Then
                ComImprimante = New Rs232
                ComImprimante.Port = sPort
            End If


        Catch ex As Exception
            ComImprimante = Nothing
            Variables.Memoire.AddToLogFile("[" & _AppliConteneur.ToString & "] InitComImprimanteSelf " & ex.Message)
        End Try

    End Sub

#End Region

#Region "Fonctions privées"

    ''' <summary>
    ''' Retourne le code fonction (chaine) a partir du code fonction (constante numerique) 
    ''' </summary>
    ''' <param name="CodeFonction">Code CF (constante numérique)</param>
    ''' <returns>Code CF (chaine)</returns>
    ''' <remarks></remarks>
    Private Function CFtoString(ByVal CodeFonction As CF) As String
        ' Several codes share a letter (S for Declencher, RAZ_Afficheur, Totaliser and Depiler; X
        ' for Afficher and RAZ_Depileur), so the letter alone does not identify the function; the
        ' RC3 relay codes are two characters, P+ and P-. Unlisted codes give an empty string.
        Select Case CodeFonction
            Case CF.Interroger : Return "Y"
            Case CF.Afficher : Return "X"
            Case CF.Autoconfig : Return "Z"
            Case CF.Buzzer_Off : Return "V"
            Case CF.Buzzer_On : Return "W"
            Case CF.Declencher : Return "S"
            Case CF.Synchro_Heure : Return "Q"
            Case CF.RAZ_Afficheur : Return "S"
            Case CF.Relais_Repos : Return "R"
            Case CF.Relais_Travail : Return "T"
            Case CF.Totaliser : Return "S"
            Case CF.RelaisRC3_Travail : Return "P" & "+"
            Case CF.RelaisRC3_Repos : Return "P" & "-"
            Case CF.Depiler : Return "S"
            Case CF.RAZ_Depileur : Return "X"
            Case CF.Lecteurs_OnOff : Return "L"
            Case CF.RAZ_Buffer : Return "C"
            Case CF.Parametres : Return "M"
            Case Else : Return ""
        End Select
    End Function

    ''' <summary>
    ''' Retourne la durée d'affichage (selon l'application)
    ''' </summary>
    ''' <param name="adr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDureeAffichage(ByVal adr As Integer) As String
        ' Address 0 yields an empty string; any other address must be a key of CartesPIC, whose
        ' board application picks the config key. The default 1 is returned as text.
        If adr = 0 Then Return ""
        Dim paramConfig As String = ""
        Select Case CartesPIC(adr).Application
            Case CartePIC.TypeApplication.Self : paramConfig = "iSelfAffDuree"
            Case CartePIC.TypeApplication.RSV : paramConfig = "iRSVAffDuree"
            Case CartePIC.TypeApplication.EnEntree : paramConfig = "iACCAffDuree"
            Case CartePIC.TypeApplication.Cafeteria : paramConfig = "iCFTAffDuree"
            Case CartePIC.TypeApplication.Libreservice : paramConfig = "iCLTAffDuree"
            Case CartePIC.TypeApplication.Copy : paramConfig = "iCPYAffDuree"
            Case CartePIC.TypeApplication.RTD : paramConfig = "iRTDAffDuree"
        End Select
        Return Variables.ConfigIPK.Value(paramConfig, 1)

    End Function

    ''' <summary>
    ''' Retourne la luminosité de l'affichage (selon l'application)
    ''' </summary>
    ''' <param name="adr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetBrillance(ByVal adr As Integer) As String
        If adr = 0 Then Return ""

        Dim paramConfig As String = ""
        ' Same lookup scheme as GetDureeAffichage, with a three-character default of 001.
        Select Case CartesPIC(adr).Application
            Case CartePIC.TypeApplication.Self : paramConfig = "iSelfAffBrillance"
            Case CartePIC.TypeApplication.RSV : paramConfig = "iRSVAffBrillance"
            Case CartePIC.TypeApplication.EnEntree : paramConfig = "iACCAffBrillance"
            Case CartePIC.TypeApplication.Cafeteria : paramConfig = "iCFTAffBrillance"
            Case CartePIC.TypeApplication.Libreservice : paramConfig = "iCLTAffBrillance"
            Case CartePIC.TypeApplication.Copy : paramConfig = "iCPYAffBrillance"
            Case CartePIC.TypeApplication.RTD : paramConfig = "iRTDAffBrillance"
        End Select
        Return Variables.ConfigIPK.Value(paramConfig, "001")

    End Function

    ''' <summary>
    ''' Retourne la durée d'ouverture (selon l'application)
    ''' </summary>
    ''' <param name="adr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDureeOuverture(ByVal adr As Integer) As Integer

        ' Returning Nothing from an Integer function yields 0.
        If adr = 0 Then Return Nothing

        Dim paramConfig As String = ""

        ' Only three applications have a key here, and RSV reads the Self key iSelfDureeOuverture;
        ' the default is 2.
        Select Case CartesPIC(adr).Application
            Case CartePIC.TypeApplication.Self : paramConfig = "iSelfDureeOuverture"
            Case CartePIC.TypeApplication.RSV : paramConfig = "iSelfDureeOuverture"
            Case CartePIC.TypeApplication.EnEntree : paramConfig = "iACCDureeOuverture"
        End Select
        Return Variables.ConfigIPK.Value(paramConfig, 2)

    End Function

    ''' <summary>
    ''' Retourne la durée d'un bip (selon l'application)
    ''' </summary>
    ''' <param name="adr"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetDureeBIP(ByVal adr As Integer) As Integer
        If adr = 0 Then Return 0

        Dim paramConfig As String = ""

        ' Same lookup scheme as the display duration, with a default of 500.
        Select Case CartesPIC(adr).Application
            Case CartePIC.TypeApplication.Self : paramConfig = "iSelfBuzDuree"
            Case CartePIC.TypeApplication.RSV : paramConfig = "iRSVBuzDuree"
            Case CartePIC.TypeApplication.EnEntree : paramConfig = "iACCBuzDuree"
            Case CartePIC.TypeApplication.Cafeteria : paramConfig = "iCFTBuzDuree"
            Case CartePIC.TypeApplication.Libreservice : paramConfig = "iCLTBuzDuree"
            Case CartePIC.TypeApplication.Copy : paramConfig = "iCPYBuzDuree"
            Case CartePIC.TypeApplication.RTD : paramConfig = "iRTDBuzDuree"
        End Select
        Return Variables.ConfigIPK.Value(paramConfig, 500)
    End Function

    ''' <summary>
    ''' Retourne le code du voyant
    ''' </summary>
    ''' <param name="indicator"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function GetCodeVoyant(ByVal indicator As Voyant) As String

        ' Maps each indicator to its fixed five-character code; any other value gives an empty
        ' string.
        Select Case indicator
            Case Voyant.Rouge : Return "01011"
            Case Voyant.Vert : Return "01101"
            Case Voyant.Aucun : Return "01001"
            Case Else : Return ""
        End Select

    End Function

    ''' <summary>
    ''' Scans every board rather than indexing CartesPIC by adr, and returns Hybride of the first
    ''' board whose Adresse equals adr, or False when none does; it overwrites the PIC field as it
    ''' goes.
    ''' </summary>
    Private Function IsAfficheurBiometrie(ByVal adr As Integer) As Boolean

        For Each PIC In CartesPIC.Values
            If PIC.Adresse = adr Then
                Return PIC.Hybride
            End If
        Next
        Return False
    End Function
#End Region

End Class
#End Region
