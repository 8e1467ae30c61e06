' Reads cards through PIC boards in one of two modes chosen by _ConnectPIC. When it is True, the
' port, polling and decoding go through the shared CommandesPIC object over DriverPIC.Rs232. When
' it is False, a Port.RS232 is read directly and the eight-character card data is decoded here. A
' Windows Forms timer polls in the current mode, and reads are reported through the Trans event
' while caught exceptions become ErreurTrans. Boards, codage, port, logging and mode are loaded
' from and saved to an XML file, and most properties forward to fields of CommandesPIC.
Imports System.Threading
Imports System.Text
Imports VELRELIA.Config

Public Class Trans
#Region "Events"
    Public Delegate Sub ErreurTransHandler(ByVal sender As Object, ByVal e As ErreurTransEventArgs)
    Public Delegate Sub EtatDAPHandler(ByVal sender As Object, ByVal e As DriverPIC.EtatDAPEventArgs)
    Public Delegate Sub NewPICHandler(ByVal sender As Object, ByVal e As NewPICEventArgs)
    Public Delegate Sub TransHandler(ByVal sender As Object, ByVal e As DriverPIC.TransEventArgs)

    ''' <summary>
    ''' Raised wherever an exception is caught, with an empty code, -9 for port opening, or the
    ''' failing step name, so errors reach callers without leaving these methods.
    ''' </summary>
    Public Event ErreurTrans As ErreurTransHandler
    Public Event Trans As TransHandler
    Public Event EtatDAP As EtatDAPHandler
    Public Event NewPIC As NewPICHandler
#End Region

#Region "Declarations"

    ''' <summary>
    ''' This must be declared before _CommandesPIC, because field initializers run in declaration
    ''' order and CommandesPIC receives this instance.
    ''' </summary>
    Dim ComPIC As New DriverPIC.Rs232
    ''' <summary>
    ''' Stays Nothing until OpenCom runs with ConnectPIC False. GetCarteRS232 and Buzzer check for
    ''' Nothing, but SetTrameDirectRS232 does not.
    ''' </summary>
    Dim ComRs232 As Port.RS232

    ''' <summary>
    ''' As a Windows Forms timer, its Tick runs on the UI thread. StartTrans sets the interval to 10
    ''' ms in PIC mode and 50 ms in direct mode.
    ''' </summary>
    Private WithEvents tmrScrut As New System.Windows.Forms.Timer
    Private _CartesPIC As New Dictionary(Of Integer, DriverPIC.CartePIC)
    Private _ConnectPIC As Boolean = True
    Private _CommandesPIC As CommandesPIC = New CommandesPIC(ComPIC)

    Private _PortCOM As Integer = 1
#End Region

#Region "Constructors"
    ''' <summary>
    ''' Gives CommandesPIC a reference back to this instance. It is set only here, so an object
    ''' assigned later through CommandePIC does not receive it.
    ''' </summary>
    Sub New()
        _CommandesPIC._Trans = Me
    End Sub
#End Region

#Region "Methods"

#Region "Events Methods"
    ''' <summary>
    ''' The returned card string is discarded, because results reach callers through events. Any
    ''' exception becomes an ErreurTrans, so the timer keeps running.
    ''' </summary>
    Private Sub tmrScrut_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrScrut.Tick
        Try
            If _ConnectPIC Then
                GetCarte()
            Else
                GetCarteRS232()
            End If
        Catch ex As Exception
            OnErreurTrans(New ErreurTransEventArgs("", ex.Message))
        End Try
    End Sub
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Nothing is consumed until eight characters have arrived, so a partial read stays buffered
    ''' for a later tick. Once eight are there, the first eight are taken and the whole buffer is
    ''' emptied, dropping anything after them.
    ''' </summary>
    Private Function GetCarteRS232() As String
        Dim Carte As String

        If ComRs232 Is Nothing Then
            Return ("")
        End If

        If ComRs232.BufferIN.Length >= 8 Then
            Carte = Convertion.AlphaNumericOnly(ComRs232.BufferIN.Substring(0, 8))
            Dim Commande As String = ""
            Dim BufferRecu As String = ComRs232.BufferIN
            ComRs232.ViderBuffer()

            ' If fewer than eight characters survive AlphaNumericOnly, Commande stays empty but
            ' the Trans event is still raised with the raw card.
            If Carte.Length = 8 Then
                ' The decoded string must begin with eight digits, or the Integer conversions
                ' below throw after the buffer has already been emptied.
                Commande = dc.DecodeCarte(Carte, _CommandesPIC._Codage)

                Dim TmpCarte As Integer
                Dim TmpOrdinal As Integer = CType(Commande.Substring(3, 5), Integer)

                TmpCarte = CType(Commande.Substring(0, 3), Integer)
                ' Ordinals above 65525 are reduced by 65525 and both parts re-padded: for example,
                ' 01265530 gives card 12 and ordinal 5, returned as 01200005.
                If TmpOrdinal > 65525 Then
                    TmpOrdinal -= 65525
                End If
                Commande = TmpCarte.ToString.PadLeft(3, "0"c) & TmpOrdinal.ToString.PadLeft(5, "0"c)
            End If

            If _CommandesPIC._Log Then
                Convertion.LogTrans(String.Format("Rs232.BufferIN {0} / Carte {1}", BufferRecu, Commande))
            End If
            OnTrans(New DriverPIC.TransEventArgs(Nothing, Carte, Carte, Commande))
            Return (Commande)
        Else
            If _CommandesPIC._Log Then
                Convertion.LogTrans(String.Format("Rs232.BufferIN {0}", ComRs232.BufferIN))
            End If
            Return ("")
        End If
    End Function
#End Region

#Region "Public Methods"
    ''' <summary>
    ''' Only direct mode with an existing ComRs232 does anything. It sends BEL five times 80 ms
    ''' apart, then S, then R after 500 ms, blocking the caller about 900 ms.
    ''' </summary>
    Public Sub Buzzer()
        If _ConnectPIC Then
        Else
            If ComRs232 IsNot Nothing Then
                For i As Integer = 1 To 5
                    SetTrameDirectRS232(Chr(&H7))
                    Thread.Sleep(80)
                Next
                SetTrameDirectRS232("S")
                Thread.Sleep(500)
                SetTrameDirectRS232("R")
            End If
        End If
    End Sub
    ''' <summary>
    ''' Closes both ports whatever the mode and marks CommandesPIC closed. ComRs232 is kept, so a
    ''' later OpenCom reuses it.
    ''' </summary>
    Public Function CloseCom() As Boolean
        'fermeture port indépendant du mode de connection
        Try
            If ComPIC.IsOpen = True Then
                ComPIC.Close()
            End If
            _CommandesPIC._IsOpen = False
            If ComRs232 IsNot Nothing Then
                ComRs232.FermerPort()
            End If
            Return (True)
        Catch ex As Exception
            OnErreurTrans(New ErreurTransEventArgs("", ex.Message))
            Return (False)
        End Try
    End Function
    Public Function GetCarte() As String
        Return (_CommandesPIC.GetCarte)
    End Function
    Public Sub GetCartesAutoConf()
        _CommandesPIC.GetCartesAutoConf()
    End Sub
    ''' <summary>
    ''' Uses its own port opened for this call, independent of ComPIC. The port is closed on success
    ''' and again in the handler, and errors go to ErreurTrans.
    ''' </summary>
    Public Sub Imprimer(ByVal PortCom As Integer, ByVal ModelImprimante As Printer.Model, ByVal Text As TextToPrint)
        Dim rs As DriverPIC.Rs232 = Nothing

        Try
            Dim p As Printer
            Dim sb As New StringBuilder

            p = New Printer(ModelImprimante)
            rs = New DriverPIC.Rs232
            rs.Port = PortCom
            rs.Open()
            rs.Write(p.GetDataToPrint(Text.data))
            rs.Close()
        Catch ex As Exception
            If rs IsNot Nothing Then
                rs.Close()
            End If
            OnErreurTrans(New ErreurTransEventArgs("", ex.Message))
        End Try
    End Sub
    Public Function OpenCom() As Boolean
        Return OpenCom(_PortCOM)
    End Function
    ''' <summary>
    ''' COM is stored before the attempt, so PortCOM changes even when opening fails. In direct mode
    ''' 3 becomes COM3, and IsOpen is not set by that branch.
    ''' </summary>
    Public Function OpenCom(ByVal COM As Integer) As Boolean
        _PortCOM = COM
        'séparation connection ordi fixe et portable
        If _ConnectPIC Then
            If ComPIC.IsOpen = True Then
                'test port déjà ouvert
                OnErreurTrans(New ErreurTransEventArgs("-9", "Port COM" & PortCOM & " déjà ouvert"))
                Return (False)
            Else
                Try
                    ComPIC.Port = _PortCOM
                    ComPIC.Open()
                    _CommandesPIC._IsOpen = True
                    Return (True)
                Catch ex As Exception
                    OnErreurTrans(New ErreurTransEventArgs("-9", ex.Message))
                    Return (False)
                End Try
            End If
        Else
            Try
                If ComRs232 Is Nothing Then
                    ComRs232 = New Port.RS232
                End If
                ComRs232.NumPort = "COM" & COM
                Return (ComRs232.OuvrirPort())
            Catch ex As Exception
                OnErreurTrans(New ErreurTransEventArgs("-9", ex.Message))
                Return (False)
            End Try
        End If
    End Function

    ''' <summary>
    ''' Rebuilds CartesPIC from keys PIC0_ to PIC(n-1)_, where n comes from GridPic_NbCarte and
    ''' defaults to 0. A duplicate Adresse makes Dictionary.Add throw, which keeps the earlier
    ''' boards and skips the global settings below.
    ''' </summary>
    Public Sub ChargeConfig(ByVal FileName As String)
        Dim XMLc As New XMLConfig(FileName)
        Dim nbPICs As Integer = XMLc.Value("GridPic_NbCarte", 0)
        Dim PIC As DriverPIC.CartePIC

        _CartesPIC.Clear()
        For i As Integer = 0 To nbPICs - 1
            PIC = New DriverPIC.CartePIC
            PIC.Adresse = CType(XMLc.Value("PIC" & i & "_Adresse"), Integer)
            PIC.Afficheur = CType(XMLc.Value("PIC" & i & "_Afficheur"), Integer)
            PIC.Application = CType(XMLc.Value("PIC" & i & "_Application"), String)
            PIC.Borne = CType(XMLc.Value("PIC" & i & "_Borne"), Integer)
            PIC.Etat = CType(XMLc.Value("PIC" & i & "_Etat"), DriverPIC.CartePIC.EtatPIC)
            PIC.Hybride = CType(XMLc.Value("PIC" & i & "_Hybride"), Boolean)
            PIC.Imprimante = CType(XMLc.Value("PIC" & i & "_Imprimante"), Integer)
            PIC.LecteurAssocie2 = CType(XMLc.Value("PIC" & i & "_LecteurAssocie2"), Integer)
            PIC.LecteurAssocie3 = CType(XMLc.Value("PIC" & i & "_LecteurAssocie3"), Integer)
            PIC.Programme = CType(XMLc.Value("PIC" & i & "_Programme"), String)
            PIC.Version = CType(XMLc.Value("PIC" & i & "_Version"), String)
            PIC.Type = CType(XMLc.Value("PIC" & i & "_Type"), DriverPIC.CartePIC.TypePIC)
            PIC.TypeLetter = CType(XMLc.Value("PIC" & i & "_TypeLetter"), String)
            PIC.Libelle = CType(XMLc.Value("PIC" & i & "_Libelle"), String)
            _CartesPIC.Add(PIC.Adresse, PIC)
            OnNewPIC(New NewPICEventArgs(PIC))
        Next
        _CommandesPIC._Codage = CType(XMLc.Value("iProg", "E"), String)
        _PortCOM = CType(XMLc.Value("iPortComSelf", 1), Integer)
        _CommandesPIC._Log = CType(XMLc.Value("bLog", False), Boolean)
        'prise en compte du mode de connection
        _ConnectPIC = CType(XMLc.Value("bRs232", False), Boolean)
    End Sub
    ''' <summary>
    ''' Boards are numbered by enumeration order, not by address, so the indices in the file may
    ''' change between saves.
    ''' </summary>
    Public Sub SaveConfig(ByVal FileName As String)
        Dim XMLc As New XMLConfig(FileName)
        Dim Indice As Integer = 0

        XMLc.Clear()
        For Each PIC As DriverPIC.CartePIC In _CartesPIC.Values
            XMLc.SetValue("PIC" & Indice & "_Adresse", PIC.Adresse, True, False)
            XMLc.SetValue("PIC" & Indice & "_Afficheur", PIC.Afficheur, True, False)
            XMLc.SetValue("PIC" & Indice & "_Application", PIC.Application, True, False)
            XMLc.SetValue("PIC" & Indice & "_Borne", PIC.Borne, True, False)
            XMLc.SetValue("PIC" & Indice & "_Etat", PIC.Etat, True, False)
            XMLc.SetValue("PIC" & Indice & "_Hybride", PIC.Hybride, True, False)
            XMLc.SetValue("PIC" & Indice & "_Imprimante", PIC.Imprimante, True, False)
            XMLc.SetValue("PIC" & Indice & "_LecteurAssocie2", PIC.LecteurAssocie2, True, False)
            XMLc.SetValue("PIC" & Indice & "_LecteurAssocie3", PIC.LecteurAssocie3, True, False)
            XMLc.SetValue("PIC" & Indice & "_Libelle", PIC.Libelle, True, False)
            XMLc.SetValue("PIC" & Indice & "_Programme", PIC.Programme, True, False)
            XMLc.SetValue("PIC" & Indice & "_Version", PIC.Version, True, False)
            XMLc.SetValue("PIC" & Indice & "_Type", PIC.Type, True, False)
            XMLc.SetValue("PIC" & Indice & "_TypeLetter", PIC.TypeLetter, True, False)
            Indice += 1
        Next
        XMLc.SetValue("GridPic_NbCarte", _CartesPIC.Values.Count, True, False)
        XMLc.SetValue("iProg", _CommandesPIC._Codage, True, False)
        XMLc.SetValue("iPortComSelf", _PortCOM, True, False)
        XMLc.SetValue("bLog", _CommandesPIC._Log, True, False)
        'prise en compte et sauvegarde du mode de connection
        XMLc.SetValue("bRs232", _ConnectPIC, True, False)
        XMLc.Save()
    End Sub
    ''' <summary>
    ''' Requires OpenCom to have created ComRs232 in direct mode; otherwise this throws
    ''' NullReferenceException, which is not caught here.
    ''' </summary>
    Public Sub SetTrameDirectRS232(ByVal trame As String)
        ComRs232.Envoyer(trame)
    End Sub
    Public Sub ShowTrans()
        _CommandesPIC.ShowTrans()
    End Sub
    Public Sub StartTrans()
        StartTrans(_CommandesPIC._Codage)
    End Sub
    ''' <summary>
    ''' The PIC-mode steps run in this order, with tmp naming the current step, so an error reads
    ''' like StartTrans (RazCIB). A SynchroDateTime failure still reports CodageCarte=, because tmp
    ''' is not updated for that step.
    ''' </summary>
    Public Sub StartTrans(ByVal CodageCarte As String)
        Dim tmp As String = ""

        Try
            If _ConnectPIC Then
                If _CartesPIC.Count > 0 Then
                    tmp = "CartesPICs=" & _CartesPIC.Count
                    _CommandesPIC.CartesPICs = _CartesPIC
                    tmp = "AllumerLecteur"
                    _CommandesPIC.AllumerLecteur()
                    tmp = "RazCIB"
                    _CommandesPIC.RazCIB()
                    tmp = "CodageCarte=" & CodageCarte
                    _CommandesPIC._Codage = CodageCarte
                    _CommandesPIC.SynchroDateTime()
                    tmrScrut.Interval = 10
                Else
                    OnErreurTrans(New ErreurTransEventArgs("", "Aucune carte configurée"))
                End If
            Else
                _CommandesPIC._Codage = CodageCarte
                tmrScrut.Interval = 50
            End If
            ' This is reached in every branch that does not throw, including after the no-board
            ' error has been reported.
            tmrScrut.Start()
        Catch ex As Exception
            OnErreurTrans(New ErreurTransEventArgs("StartTrans (" & tmp & ")", ex.Message))
        End Try
    End Sub
    ''' <summary>
    ''' Stops polling only; the ports stay open until CloseCom.
    ''' </summary>
    Public Sub StopTrans()
        Try
            tmrScrut.Stop()
            Console.WriteLine("Stop")
        Catch ex As Exception
            OnErreurTrans(New ErreurTransEventArgs("StopTrans", ex.Message))
        End Try
    End Sub

#Region "Events Call Methods"
    ''' <summary>
    ''' Friend, so other classes in the assembly can raise these events for this instance;
    ''' RaiseEvent does nothing when no handler is attached.
    ''' </summary>
    Friend Sub OnErreurTrans(ByVal e As ErreurTransEventArgs)
        RaiseEvent ErreurTrans(Me, e)
    End Sub
    Friend Overridable Sub OnTrans(ByVal e As DriverPIC.TransEventArgs)
        RaiseEvent Trans(Me, e)
    End Sub
    Friend Overridable Sub OnEtatDAP(ByVal e As DriverPIC.EtatDAPEventArgs)
        RaiseEvent EtatDAP(Me, e)
    End Sub
    Friend Overridable Sub OnNewPIC(ByVal e As NewPICEventArgs)
        RaiseEvent NewPIC(Me, e)
    End Sub
#End Region

#End Region
#End Region

#Region "Properties"
    ''' <summary>
    ''' Returns the field itself, so changes made by callers affect later SaveConfig and StartTrans
    ''' calls.
    ''' </summary>
    Public ReadOnly Property CartesPIC() As Dictionary(Of Integer, DriverPIC.CartePIC)
        Get
            Return (_CartesPIC)
        End Get
    End Property

    ''' <summary>
    ''' This property and Log, IsOpen, LastAdresseRecu, LiaisonOk and ListePicHS all read fields of
    ''' the current CommandesPIC, so replacing it through CommandePIC changes what they report.
    ''' </summary>
    Public Property Codage() As String
        Get
            Return (_CommandesPIC._Codage)
        End Get
        Set(ByVal value As String)
            _CommandesPIC._Codage = value
        End Set
    End Property

    Public Property ConnectPIC() As Boolean
        Get
            Return (_ConnectPIC)
        End Get
        Set(ByVal Value As Boolean)
            _ConnectPIC = Value
        End Set
    End Property

    Public Property CommandePIC() As CommandesPIC
        Get
            'ajout getter et setter pour mise à disposition de la classe sous forme publique
            Return (_CommandesPIC)
        End Get
        Set(ByVal value As CommandesPIC)
            _CommandesPIC = value
        End Set
    End Property

    ''' <summary>
    ''' In this class it is set True only by a successful PIC-mode OpenCom and False by CloseCom.
    ''' </summary>
    Public ReadOnly Property IsOpen() As Boolean
        Get
            Return (_CommandesPIC._IsOpen)
        End Get
    End Property
    Public ReadOnly Property LastAdresseRecu() As Integer
        Get
            Return (_CommandesPIC._LastAdresseRecu)
        End Get
    End Property
    Public ReadOnly Property LiaisonOk() As Boolean
        Get
            Return (_CommandesPIC._LiaisonOk)
        End Get
    End Property
    Public ReadOnly Property ListePicHS() As String
        Get
            'Copié depuis CommandesPIC
            Return (_CommandesPIC._ListePicHS)
        End Get
    End Property
    Public Property Log() As Boolean
        Get
            Return (_CommandesPIC._Log)
        End Get
        Set(ByVal Value As Boolean)
            _CommandesPIC._Log = Value
        End Set
    End Property
    ''' <summary>
    ''' Only the next OpenCom() and SaveConfig use the new number; an open port is not moved.
    ''' </summary>
    Public Property PortCOM() As Integer
        Get
            Return (_PortCOM)
        End Get
        Set(ByVal Value As Integer)
            _PortCOM = Value
        End Set
    End Property

#End Region

End Class
