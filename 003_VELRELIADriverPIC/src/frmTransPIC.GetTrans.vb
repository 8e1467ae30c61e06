' Drives PIC boards on the ComPIC serial link: GetTrans wraps each request in a frame of STX, hex
' address, command, message and ETX, then waits for and parses the board's reply. The buzzer,
' gate, parameter, counter, reset and card-dispenser helpers all go through it. GetTrans returns
' the reply payload, "0" when nothing usable came back, or a short negative code such as "-2" no
' reply, "-3" buffer full, "-4" STX/ETX missing, "-6" NACK, "-7" too many STX, "-9" write failure
' or "-1" other exception. The reception state it waits on (g_sMessRx and the g_iNb counters) is
' kept in form fields that each wait clears, so transactions must not overlap. Dispenser helpers
' use the RS232 Depil object when it is connected and otherwise fall back to the PIC board. The
' parameterless overloads walk CartesPIC and target the cards of the matching type.
#Region " Imports "

Imports System.IO.Ports 'Utilisation des ports com. d'origine Microsoft
Imports VELRELIA.Port 'Utilisation des ports com.
Imports System.Text
Imports Microsoft.Win32
Imports VELRELIA.Config
Imports System.Threading
Imports VELRELIA.Global
Imports System.Exception
Imports VELRELIA.Global.Exceptions
Imports VELRELIA.Depileur
Imports System.Timers
Imports VELRELIA.Conversion
Imports VELRELIA.Conversion.Convert

#End Region

Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

#Region " Variables globales "

    ''' <summary>
    ''' Raw reply text of the current GetTrans wait; it is cleared before each wait, and the wait
    ''' loop ends as soon as it becomes non-empty.
    ''' </summary>
    Private g_sMessRx As String
    ''' <summary>
    ''' Used only in the broadcast (address 255) cycle: when the wait deadline passes, its content
    ''' becomes the reply and it is then emptied.
    ''' </summary>
    Private g_sMessRxTmp As String
    ''' <summary>
    ''' True only while GetTrans is talking to address 255. In that mode a missing byte or a stop
    ''' byte does not end the wait; only the deadline does.
    ''' </summary>
    Private g_bCycleFF As Boolean
    'Variables de "GetTrans"
    Private g_iNbCar As Short          'Compteur de caractéres
    ''' <summary>
    ''' Together with the STX, NACK and character counters, reset at the start of each wait;
    ''' GetTrans reads them to pick the error code when the reply is missing or a NACK arrived.
    ''' </summary>
    Private g_iNbETX As Short          'Compteur de caractéres ETX
    Private g_iNbSTX As Short          'Compteur de caractéres STX
    Private g_iNbNACK As Short         'Compteur de caractéres NACK

    ' a transmettre les infos au PIC


#End Region

#Region " Déclarations des variables privées "
    ''' <summary>
    ''' Last raw reply text, copied from g_sMessRx after each wait and before any parsing.
    ''' </summary>
    Private _DataRecu As String
    ''' <summary>
    ''' Set True by GetTrans when a reply is missing or malformed outside the broadcast cycle, and
    ''' reset to False once a frame has been parsed.
    ''' </summary>
    Private _ErrOccured As Boolean
    ''' <summary>
    ''' Set True only for the "-2" no-reply case; reset with _ErrOccured after a successful parse.
    ''' </summary>
    Private _PasDeReponse As Boolean
    Private _PortOpen As Boolean
#End Region

#Region " Contrôles "

#End Region

#Region " Buzzer "

    ''' <summary>
    ''' Two 100 ms beeps; the gap between them is only the time of the Off/On transactions. Skipped
    ''' for address 0 or when the card's beep duration is 0.
    ''' </summary>
    Sub BeepBis(ByVal adr As Integer)
        If adr = 0 Then Exit Sub
        If GetDureeBIP(adr) = 0 Then Exit Sub
        GetTrans(adr, CFtoString(CF.Buzzer_On))
        xWait(100)
        GetTrans(adr, CFtoString(CF.Buzzer_Off))
        GetTrans(adr, CFtoString(CF.Buzzer_On))
        xWait(100)
        ' If the final Off does not come back as "0", it is sent a second time so the buzzer is
        ' not left on.
        If GetTrans(adr, CFtoString(CF.Buzzer_Off)) <> "0" Then GetTrans(adr, CFtoString(CF.Buzzer_Off))
    End Sub

    ''' <summary>
    ''' Same as BeepBis but with three 100 ms beeps.
    ''' </summary>
    Sub BeepTer(ByVal adr As Integer)
        If adr = 0 Then Exit Sub
        If GetDureeBIP(adr) = 0 Then Exit Sub
        GetTrans(adr, CFtoString(CF.Buzzer_On))
        xWait(100)
        GetTrans(adr, CFtoString(CF.Buzzer_Off))
        GetTrans(adr, CFtoString(CF.Buzzer_On))
        xWait(100)
        GetTrans(adr, CFtoString(CF.Buzzer_Off))
        GetTrans(adr, CFtoString(CF.Buzzer_On))
        xWait(100)
        If GetTrans(adr, CFtoString(CF.Buzzer_Off)) <> "0" Then GetTrans(adr, CFtoString(CF.Buzzer_Off))
    End Sub

    ''' <summary>
    ''' Six short beeps (i from 0 to 5) of about 30 ms each, each closed with an Off that is resent
    ''' once if its reply isn't "0".
    ''' </summary>
    Sub Alarme(ByVal adr As Integer)
        Dim i As Integer
        'Alarme qui fonctionne sur timer (intervalle de 30ms environ) !!!
        If adr = 0 Then Exit Sub
        If GetDureeBIP(adr) = 0 Then Exit Sub
        For i = 0 To 5
            GetTrans(adr, CFtoString(CF.Buzzer_On))
            xWait(30)
            If GetTrans(adr, CFtoString(CF.Buzzer_Off)) <> "0" Then GetTrans(adr, CFtoString(CF.Buzzer_Off))
        Next i
    End Sub

    ''' <summary>
    ''' Sounds the alarm on each card of type Lecteur, one card after the other.
    ''' </summary>
    Sub Alarme()
        For Each PIC In CartesPIC.Values
            If PIC.Type = CartePIC.TypePIC.Lecteur Then
                Alarme(PIC.Adresse)
            End If
        Next
    End Sub

#End Region

#Region " Parametres "

    ''' <summary>
    ''' Returns GetTrans's processed reply to the Parametres command, so error codes such as "-2"
    ''' come back as the value.
    ''' </summary>
    Public Function GetParametres(ByVal adr As Integer) As String
        Return GetTrans(adr, CFtoString(CF.Parametres))
    End Function
    ''' <summary>
    ''' Only the first DAP card found is queried; returns "" when CartesPIC has no DAP card.
    ''' </summary>
    Public Function GetParametres() As String
        For Each PIC In _CartesPIC.Values
            If PIC.Type = CartePIC.TypePIC.DAP Then
                Return GetParametres(PIC.Adresse)
            End If
        Next
        Return ""
    End Function
    ''' <summary>
    ''' The value is sent as the message part of the frame, after the Parametres command; the reply
    ''' is discarded.
    ''' </summary>
    Public Sub SetParametres(ByVal adr As Integer, ByVal value As String)
        GetTrans(adr, CFtoString(CF.Parametres), value, False)
    End Sub

#End Region

#Region " Décla/Rotation - Laisser/Ne pas laisser passer "

    ''' <summary>
    ''' The opening duration for this card is appended as decimal text to the Declencher command;
    ''' for example, a duration of 5 sends Declencher &amp; "5".
    ''' </summary>
    Function LaisserPasser(ByVal adr As Integer) As String
        If adr = 0 Then Return ""
        Return GetTrans(adr, CFtoString(CF.Declencher) & CStr(GetDureeOuverture(adr)))
    End Function
    ''' <summary>
    ''' Opens every Lecteur card; the individual replies are ignored and "" is always returned.
    ''' </summary>
    Function LaisserPasser() As String
        For Each PIC In CartesPIC.Values
            If PIC.Type = CartePIC.TypePIC.Lecteur Then
                LaisserPasser(PIC.Adresse)
            End If
        Next
        Return ""
    End Function

    ''' <summary>
    ''' Sends Declencher with a duration of "0", the closed counterpart of LaisserPasser.
    ''' </summary>
    Function NotLaisserPasser(ByVal adr As Integer) As String
        If adr = 0 Then Return ""
        Return GetTrans(adr, CFtoString(CF.Declencher) & "0")
    End Function

#End Region

#Region " CodeErrDepileurToString "

    ''' <summary>
    ''' Maps dispenser status codes to display text. "S1" maps to an empty string, meaning no
    ''' message, and any unlisted code is echoed after the unknown-error prefix.
    ''' </summary>
    Public Function CodeErrDepileurToString(CodeErreur As String) As String
        Select Case CodeErreur
            Case "S0"
                Return "La carte n'a pas pu être distribuée"
            Case "S1"
                Return ""
            Case "SA"
                Return "Dernière carte : Magasin cartes vide"
            Case "SB"
                Return "Magasin cartes vide"
            Case "SC"
                Return "Distributeur indisponible"
            Case "SD"
                Return "Carte non retirée"
            Case "SH"
                Return "Bourrage carte"
            Case "SI"
                Return "Incident sur le dépileur de carte"
            Case "SU"
                Return "Nombre de cartes demandées incorrect"
            Case "ComKO"
                Return "Le dépileur de carte ne répond pas"
            Case Else
                Return "Erreur inconnu : " & CodeErreur
        End Select
    End Function

#End Region

#Region " Depiler "

    ''' <summary>
    ''' A connected RS232 dispenser takes priority and adr is ignored; otherwise the PIC card at adr
    ''' receives Depiler with message "1". Address 0 without RS232 returns "0".
    ''' </summary>
    Function DepilerCarte(ByVal adr As Integer) As String
        Dim MessRX As String = ""

        If Depil IsNot Nothing AndAlso Depil.IsConnected Then
            MessRX = Depil.Depiler
        Else
            If adr = 0 Then Return "0"
            MessRX = GetTrans(adr, CFtoString(CF.Depiler), "1", False)
        End If

        Return MessRX
    End Function
    ''' <summary>
    ''' With RS232 connected, the address 0 passed here is never used, because DepilerCarte takes
    ''' the Depil branch first. Otherwise only the first Depileur card is used, and "" means none is
    ''' configured.
    ''' </summary>
    Function DepilerCarte() As String
        If Depil IsNot Nothing AndAlso Depil.IsConnected Then
            Return DepilerCarte(0)
        End If
        For Each PIC In CartesPIC.Values
            If PIC.Type = CartePIC.TypePIC.Depileur Then
                Return DepilerCarte(PIC.Adresse)
            End If
        Next
        Return ""
    End Function

#End Region

#Region " GetEtatDepileur "

    ''' <summary>
    ''' Reads the dispenser state from RS232 when connected, otherwise from the PIC card with the
    ''' Interroger command. It raises the state event and returns the state or an error code.
    ''' </summary>
    Function GetEtatDepileur(ByVal adr As Integer) As String
        Dim iMessRX As String

        ' Retourne une chaine de caractères formattée
        '------------------------------------------------------------
        If Depil IsNot Nothing AndAlso Depil.IsConnected Then
            iMessRX = Depil.Etat

            ' States SD and SI trigger a dispenser reset and are reported as an empty state.
            If iMessRX = "SD" OrElse iMessRX = "SI" Then
                RazDepileur(adr)
                iMessRX = ""
            End If

            OnEtatDepileur(New EtatDepileurEventArgs(iMessRX))

            ' The RS232 path returns here, so its state skips the semicolon removal, the 50 ms
            ' pause and the numeric filtering below.
            Return iMessRX
        Else
            If adr = 0 Then Return "0"
            iMessRX = GetTrans(adr, CFtoString(CF.Interroger))
        End If

        ' GetTrans ends Y/S frames with ";", which is removed so the state compares directly to
        ' "SD" or "SI".
        iMessRX = iMessRX.Replace(";", "")

        If iMessRX = "SD" OrElse iMessRX = "SI" Then
            RazDepileur(adr)
            iMessRX = ""
        End If
        'Afficher cet état sur la page de sécu
        OnEtatDepileur(New EtatDepileurEventArgs(iMessRX))
        xWait(50)
        ' GetTrans error codes are returned unchanged, because AlphaNumericOnly below would likely
        ' strip their minus sign; "-2" stays "-2", while any other state goes through the filter.
        Select Case iMessRX
            Case "-2", "-4", "-6", "-7"
                Return iMessRX
        End Select
        'Extraire les données numériques
        Return AlphaNumericOnly(iMessRX)
    End Function

#End Region

#Region " Ouverture de Port de Communication vers le Dépileur "

    '''<summary>
    ''' Il y a deux méthode possibles :
    ''' 1) En I2C via CIB_Depiler
    ''' 2) En RS232 via CIB_Depiler_RS232.Depil
    ''' </summary>
    Public Function OpenDepileurRSDepil() As String
        Dim CodeErreur As String = ""
        ' Each call builds a new RSDepil and replaces Depil; _RSDepilConnected records whether the
        ' connection succeeded, and the Connecter code is returned to the caller.
        Depil = New RSDepil()
        CodeErreur = Depil.Connecter(False)
        _RSDepilConnected = Depil.IsConnected
        Return CodeErreur
    End Function
    '''<summary>Methode pour connecter le dépileur à un port COM.
    ''' Utilisée en interfaces RS232 et CB</summary>
    Public Function OpenDepileurRSDepil(ByVal PortName As String) As String
        Dim CodeErreur As String = ""
        Depil = New RSDepil()
        CodeErreur = Depil.Connecter(False, PortName) ' Adaptation des composants Depileur, Port.RS232, Global
        _RSDepilConnected = Depil.IsConnected
        Return CodeErreur
    End Function
    Public Sub CloseDepileurRSDepil()
        ' Closes only when the last open attempt succeeded, as recorded in _RSDepilConnected.
        If _RSDepilConnected AndAlso Depil IsNot Nothing Then
            Depil.Close()
        End If
    End Sub

#End Region

#Region " Message de veille ou Mode service "

    'Message de veille
    Public Sub SetMessageVeille___Obsolete___Utiliser___Trans_SetMessageVeille(ByVal adr As Integer)
        ' Both lines are padded to 40 characters: the first is left-justified with LSet, the
        ' second right-justified with RSet. Application types not listed display nothing.
        If adr = 0 Then Exit Sub
        Select Case CType(CartesPIC(adr).Application, CartePIC.TypeApplication)
            Case CartePIC.TypeApplication.SasVestiaire
                Afficher___Obsolete___Utiliser___Trans_Afficher(adr, LSet(CStr(rmMessage.GetObject("Afficheur.PassezVotreCarte")), 40), _
                    RSet(CStr(rmMessage.GetObject("Afficheur.PassezVotreCarte")), 40), Defilement.Defiler, True)
            Case CartePIC.TypeApplication.CoffreTV
                Afficher___Obsolete___Utiliser___Trans_Afficher(adr, LSet(CStr(rmMessage.GetObject("Afficheur.PassezVotreCarte")), 40), _
                    RSet(CStr(rmMessage.GetObject("Afficheur.PassezVotreCarte")), 40), Defilement.Defiler, True)
            Case CartePIC.TypeApplication.AdHoc
                Afficher___Obsolete___Utiliser___Trans_Afficher(adr, LSet(CStr(rmMessage.GetObject("Afficheur.ConsultationSolde")), 40), _
                    RSet(CStr(rmMessage.GetObject("Afficheur.PassezVotreCarte")), 40), Defilement.Defiler, True)
            Case CartePIC.TypeApplication.Reservation
                Afficher___Obsolete___Utiliser___Trans_Afficher(adr, LSet(CStr(rmMessage.GetObject("Afficheur.ReservationEnCours")), 40), _
                    RSet(CStr(rmMessage.GetObject("Afficheur.PassezVotreCarte")), 40), Defilement.Defiler, True)
            Case CartePIC.TypeApplication.Photocopieurs
                Afficher___Obsolete___Utiliser___Trans_Afficher(adr, LSet(CStr(rmMessage.GetObject("Afficheur.Photocopieur")), 40), _
                    RSet(CStr(rmMessage.GetObject("Afficheur.PassezVotreCarte")), 40), Defilement.Defiler, True)
        End Select
    End Sub

    'Message de Stop
    Public Sub SetMessageStop___Obsolete___Utiliser___Trans_SetMessageStop(ByVal adr As Integer)
        If adr = 0 Then Exit Sub
        Afficher___Obsolete___Utiliser___Trans_Afficher(adr, rmMessage.GetObject("Afficheur.Stop"), _
            rmMessage.GetObject("Afficheur.Patienter"), Voyant.Rouge)
    End Sub

    'Message de Bloquage
    Public Sub SetMessageBloque___Obsolete___Utiliser___Trans_SetMessageBloque(ByVal adr As Integer)
        If adr = 0 Then Exit Sub
        ' Six spaces plus a 34-character LSet keep this first line at the same 40-character width
        ' as the second line.
        Afficher___Obsolete___Utiliser___Trans_Afficher(adr, "      " & LSet(CStr(rmMessage.GetObject("Afficheur.Bloque")), 34), _
            RSet(CStr(rmMessage.GetObject("Afficheur.Bloque")), 40), Voyant.Rouge, 0, Defilement.Defiler, 0, False)
    End Sub

#End Region

#Region " Open & Close PORT "

    'Ouverture banale du port
    Public Function OuvrirPort() As String
        ' Any exception from Open becomes "-1" and leaves _PortOpen unchanged.
        Try
            ComPIC.Open()
            _PortOpen = True
        Catch ex As Exception
            Return "-1"
        End Try
        Return "0"
    End Function
    'Fermeture banale du port
    Public Function FermerPort() As String
        Try
            ComPIC.Close()
            _PortOpen = False
        Catch ex As Exception
            Return "-1"
        End Try
        Return "0"
    End Function

    'Fermeture banale du port
    Public Function FermerPortRS232() As String
        ' Closes each of the three ports only if it exists and is open. An exception stops the
        ' remaining closes and returns "-1".
        Try
            If ComRS232 IsNot Nothing AndAlso ComRS232.EtatPort Then
                ComRS232.FermerPort()
            End If
            If ComImprimante IsNot Nothing AndAlso ComImprimante.IsOpen Then
                ComImprimante.Close()
            End If
            If ComAfficheurClient IsNot Nothing AndAlso ComAfficheurClient.IsOpen Then
                ComAfficheurClient.Close()
            End If
        Catch ex As Exception
            Return "-1"
        End Try
        Return "0"
    End Function

#End Region

#Region " ShowTrans "

    Public Sub ShowTrans()
        Me.Show()
    End Sub

#End Region

#Region " Raz "

    ''' <summary>
    ''' Reads the card six times with Interroger to drain its pending replies; the replies are
    ''' discarded.
    ''' </summary>
    Sub RazLecteur(ByVal adr As Integer)
        If adr = 0 Then Exit Sub
        For i As Integer = 1 To 6                       'Vidange du buffer d'entrée des cartes PIC
            GetTrans(adr, CFtoString(CF.Interroger))
        Next i
    End Sub

    Sub RazDepileur(ByVal adr As Integer)
        If Depil IsNot Nothing AndAlso Depil.IsConnected Then
            Depil.Reset()
        Else
            If adr = 0 Then Exit Sub
            GetTrans(adr, CFtoString(CF.RAZ_Depileur))
        End If
    End Sub

    ''' <summary>
    ''' Runs only when ComPIC has a port number above 0. The byte bursts are followed by a local
    ''' input flush and a RAZ_Buffer command to address 254.
    ''' </summary>
    Sub RazCIB()
        If ComPIC.Port > 0 Then
            ComPIC.Write(StrDup(5, Chr(4)))     'EOT - On envoie 5 EOT. On vide 5 fois le buffer d'entrée du PIC
            ComPIC.Write(StrDup(5, Chr(3)))     'ETX - On envoie 5 ETX
            xWait(20)
            ComPIC.Write(StrDup(60, Chr(6)))    'ACK - On envoies 60 ACK (vidange complète du buffer de sorti du PIC)
            xWait(20)
            ComPIC.ClearInputBuffer()
            xWait(100)
            ' This nested GetTrans resets the shared reception fields. The GetTrans that calls
            ' RazCIB on a full buffer returns "-3" right afterwards, so it does not read them
            ' again.
            GetTrans(254, CFtoString(CF.RAZ_Buffer))
        End If
    End Sub

#End Region

#Region " Totaliser "

    ''' <summary>
    ''' The counter value is sent as decimal text in the message part; address 0 sends nothing.
    ''' </summary>
    Public Sub Totaliser(ByVal adr As Integer, ByVal ValCompteur As Integer)
        If adr = 0 Then Exit Sub
        GetTrans(adr, CFtoString(CF.Totaliser), CStr(ValCompteur), False)
    End Sub

    ' Surcharge de la méthode Totaliser pour utiliser le compteur de tous les totalisateur
    ' dans l'OCX de TRANS, c'est donc une méthode de post-traitement !
    Public Sub Totaliser(ByVal ValCompteur As Integer)

        ' Sends the same counter value to every Totalisateur card.
        For Each PIC In CartesPIC.Values
            If PIC.Type = CartePIC.TypePIC.Totalisateur Then
                Totaliser(PIC.Adresse, ValCompteur)
            End If
        Next

    End Sub


#End Region

#Region " GetTrans "

    ''' <summary>
    ''' Sends one frame to the card at adr and waits for its reply. Returns the payload with the
    ''' address and command stripped, or a code string. trace is copied to _TracerErreur before
    ''' anything is sent.
    ''' </summary>
    Public Function GetTrans(ByVal adr As Integer, ByVal CF As String, ByVal msg As String, ByVal trace As Boolean) As String
        If adr = 0 Then Return "0"
        'Positionnement de la variable de trace
        _TracerErreur = trace
        ' Test du mode Self
        If VELRELIA.Global.Variables.ConfigIPK.Value("bSelfSansLecteur", False) Then
            Return "-0"
        End If
        Dim _Recept As Byte
        Dim sAdrPic As String
        'Codes retour
        Dim iRetour As String
        Dim k As Integer
        ' Both hold 1-based InStr positions, with 0 meaning not found.
        Dim ETX, STX As Integer
        Dim BUFFER As String
        Dim DataRecu As String = ""
        'Boucle d'attente de reception
        Dim iTick As Long
        Dim Attend As Boolean
        Dim data() As Byte
        Dim datum As Byte
        Try
            sAdrPic = ToHex(CStr(adr))
            g_bCycleFF = False
            If adr = 255 Then
                g_bCycleFF = True
                ' Address 255 is a broadcast: the wait is bounded by _DureeAttenteFF milliseconds
                ' from now rather than by the first missing byte.
                iTick = Environment.TickCount + _DureeAttenteFF
            End If
            Try
                'Emission des données
                _DataEmis = Chr(&H2) & sAdrPic & CF & msg & Chr(&H3)
                ComPIC.Write(_DataEmis)
                If optAfficheAscii.Checked Then
                    TraceDataTX(CStr(adr) & "," & _DataEmis)
                Else
                    data = System.Text.Encoding.ASCII.GetBytes(_DataEmis)
                    For Each datum In data
                        TraceDataTX(datum)
                    Next
                End If
                xWait(10)
            Catch
                TracerErr("Erreur u=-9 : port COM non valide")
                iRetour = "-9"
                Return iRetour
            End Try
            'Si lecture d'état du PIC, on n'attend pas de réponse
            If (CF = "L") OrElse (CF = "C") Then
                iRetour = "0"
                Return iRetour
            End If
            ' Repeated only when a reply carries a different address. The frame is not resent; the
            ' loop just waits again for the next reply.
            Do
                'RAZ des variables
                g_iNbCar = 0
                g_iNbETX = 0
                g_iNbSTX = 0
                g_iNbNACK = 0
                _ErrOccured = False
                _PasDeReponse = False
                g_sMessRx = ""
                Attend = False
                ' Ends when the reply text is filled, a no-reply condition is flagged, or a NACK
                ' is counted. Inside this method only the reset above writes those fields, so the
                ' loop depends on OnComm and other code to set them.
                While (g_sMessRx = "") And (Not Attend) And g_iNbNACK = 0
                    Try
                        _Recept = Nothing
                        ' A Read result other than -1 counts as data, and the byte is the first
                        ' element of InputStream; _Recept stays 0 when that stream is empty. A -1
                        ' result outside the broadcast cycle means no reply.
                        If ComPIC.Read(1) <> -1 Then
                            If ComPIC.InputStream.Length > 0 Then _Recept = ComPIC.InputStream(0)
                            ' Bytes 247 and 251 stop the wait. Outside the broadcast cycle they
                            ' are treated as no reply, and in it they leave the loop with whatever
                            ' has arrived.
                            If _Recept = 247 OrElse _Recept = 251 Then
                                If Not g_bCycleFF Then
                                    Attend = True
                                End If
                                Exit While
                            Else
                                If _Recept <> 0 Then TraceDataRX(_Recept, False)
                            End If
                            'Réception de la trame de réponse du PIC sous forme hexadécimal.
                            OnComm(ComPIC.InputStreamString)
                        ElseIf Not g_bCycleFF Then
                            Attend = True
                        End If
                    Catch ex As Exception
                        Console.WriteLine("GetTrans1 : " & ex.Message)
                        ' A failed read ends the wait like a missing reply, outside the FF cycle.
                        If Not g_bCycleFF Then Attend = True
                    End Try
                    ' When the broadcast deadline passes, the reply collected in g_sMessRxTmp is
                    ' used; if it is empty, the broadcast ends with "0" and no error.
                    If g_bCycleFF Then
                        If System.Environment.TickCount > iTick Then
                            g_sMessRx = g_sMessRxTmp
                            g_sMessRxTmp = ""
                            If g_sMessRx = "" Then
                                _ErrOccured = False
                                iRetour = "0"
                                Return iRetour
                            End If
                        End If
                    End If
                End While 'Attente d'une réponse.
                ' The raw reply is kept and traced before parsing; the address entry in txtPic is
                ' highlighted only when the form is visible.
                _DataRecu = g_sMessRx
                TraceDataRX(_DataRecu)
                Try
                    If Me.Visible = True Then
                        txtPic.SetSelected(txtPic.FindStringExact(CStr(adr)), True)
                    End If
                Catch ex As Exception
                    Console.WriteLine("GetTrans2 : " & ex.Message)
                End Try
                'Traitement de la réponse--------------------------------------------------
                'Si pas de réponse / OU / Reception d'un NACK
                If Attend = True Or (g_iNbNACK <> 0) Then
                    If g_bCycleFF Then
                    Else
                        'Si erreur sur le port COM
                        _ErrOccured = True
                        'Si aucun caractére reçu ou pas de caractére STX ou ETX reçu
                        If (g_iNbCar = 0) Or ((g_iNbETX = 0) And (g_iNbSTX = 0)) Then
                            TracerErr("Erreur u=-2 : pas de réponse PIC " & CStr(adr))
                            'Mise a jour visuelle
                            _PasDeReponse = True
                            iRetour = "-2"
                            Return iRetour
                        ElseIf g_iNbNACK <> 0 Then      'si réception d'un NACK,
                            If g_bCycleFF Then
                            Else
                                TracerErr("Erreur u=-6 : reçu NACK PIC " & CStr(adr))
                                iRetour = "-6"
                                Return iRetour
                            End If

                        ElseIf g_iNbCar >= 80 Then
                            RazCIB()
                            TracerErr("Erreur u=-3 : buffer plein" & CStr(adr))
                            iRetour = "-3"
                            Return iRetour
                        ElseIf (g_iNbETX > 0) And (g_iNbSTX = 0) Then
                            TracerErr("Erreur u=-4 : STX manquant PIC " & CStr(adr))
                            iRetour = "-4"
                            Return iRetour
                        ElseIf (g_iNbETX = 0) And (g_iNbSTX > 0) Then
                            TracerErr("Erreur u=-4 : ETX manquant PIC " & CStr(adr))
                            iRetour = "-4"
                            Return iRetour
                        ElseIf (g_iNbSTX > g_iNbETX) Then
                            TracerErr("Erreur u=-7 : trop de STX PIC " & CStr(adr))
                            iRetour = "-7"
                            Return iRetour
                        End If
                    End If
                End If
                'Si aucun caractére Reçu ?
                If g_sMessRx = "" Then
                    iRetour = "0"
                    Return iRetour
                End If
                BUFFER = g_sMessRx
                STX = -1
                ' Walks every STX-ETX frame in the buffer. STX starts at -1 so the loop runs at
                ' least once, and it stops after the pass in which no STX is found.
                Do Until STX = 0                        'tant que des STX trouvés, on boucle
                    STX = InStr(BUFFER, Chr(&H2))       'Recherche de l'ouverture de la trame.
                    ETX = InStr(BUFFER, Chr(&H3))       'Recherche de la fermeture de la trame.
                    If STX > 0 Then                     'Si ouverture trouvée,
                        ' STX is 1-based while Substring is 0-based, so index STX+2 is the command
                        ' letter after the two address characters; for Chr(2) & "0AY12" & Chr(3),
                        ' STX=1 and index 3 holds "Y".
                        Select Case BUFFER.Substring(STX + 2, 1) 'ET si adresse du PIC,et réponse d'ECHO (YY)
                            Case "Y", "S"                            'Pas d'erreur sur le PIC
                                ' Takes the text between STX and ETX; with STX=1 and ETX=7 in the
                                ' example above, Substring(1, 5) gives "0AY12", the address
                                ' included.
                                DataRecu = BUFFER.Substring(STX, ETX - STX - 1)
                                'Intégration de l'adresse
                                If DataRecu.Substring(0, 2) <> sAdrPic Then
                                    BUFFER = BUFFER.Substring(STX)
                                    STX = InStr(BUFFER, Chr(&H2))       'Recherche de l'ouverture de la trame.
                                    ETX = InStr(BUFFER, Chr(&H3))       'Recherche de la fermeture de la trame.
                                End If
                                DataRecu = BUFFER.Substring(STX, ETX - STX - 1)
                                DataRecu = DataRecu & ";"
                            Case "Z"
                                ' Z frames are collected only for a Z request: Mid, which is
                                ' 1-based, takes the 2 address characters plus the next 4
                                ' characters after STX. Several frames add up, each ending in ";".
                                If (CF = "Z") Then
                                    DataRecu = DataRecu & Mid(BUFFER, STX + 1, 6) & ";"
                                End If
                            Case "W"
                                DataRecu = BUFFER.Substring(STX, ETX - STX - 1) 'Pas d'erreur sur le PIC
                            Case "M"
                                'Retour de message
                                DataRecu = BUFFER.Substring(STX, ETX - STX - 1) 'Pas d'erreur sur le PIC
                            Case Else
                                'Dernière chance pour réception tardive
                                k = InStr(BUFFER, sAdrPic) - 1    'Récup. adress PIC dans trame.
                                If k > 0 Then                               'Si trouve, on teste
                                    'En principe, INStr doit retourner 2
                                    DataRecu = BUFFER.Substring(k, 3) & ";"
                                    Exit Do
                                Else
                                    iRetour = "0"
                                    Return iRetour
                                End If
                        End Select
                    End If
                    ' Drops everything up to and including this ETX; ETX is 1-based, so index ETX
                    ' is the first character after it.
                    BUFFER = BUFFER.Substring(ETX)          'Décalage du buffer de lecture.
                Loop
                _ErrOccured = False
                _PasDeReponse = False
                ' Parsing that kept nothing, for example Z frames answering a request that was not
                ' Z, returns "0".
                If DataRecu = "" Then
                    'Si rien lu, sortie fonction
                    iRetour = "0"
                    Return iRetour
                End If
                'En cycle FF, on retourne la réponse sans tenir compte de l'adresse
                If g_bCycleFF Then
                    iRetour = AlphaNumericOnly(DataRecu, ";?")
                    Return iRetour
                End If
                'En cycle normal, on teste si l'adresse est la même.
                If DataRecu.Substring(0, 2) = sAdrPic Then Exit Do
                TraceDataTX(" désordre, " & CStr(adr) & "/" & DataRecu)
            Loop
            'Si adressage de la trans, on évite de traiter les données numériques
            'Le code d'erreur (en decimal) arrive en reponse , meme en mode adressage
            If CDbl(Base16To10(sAdrPic)) >= 70 _
            AndAlso CDbl(Base16To10(sAdrPic)) <= 77 Then
                If DataRecu.Substring(2, 1) = "M" _
                AndAlso DataRecu.Length > 3 Then
                    iRetour = DataRecu.Substring(3, DataRecu.Length - 3)
                Else
                    iRetour = DataRecu
                End If
                Return iRetour
            End If
            'Si PIC lecture simple, on traite et retourne l'OE ou S3 ....sans adresse
            If (DataRecu.Substring(2, 1) = "S") Then
                iRetour = AlphaNumericOnly(DataRecu.Substring(2), ";?")
            Else
                'Retour chaine alphanumérique évolué OE100123  --> 100123
                iRetour = (AlphaNumericOnly(DataRecu.Substring(3), ";"))
            End If
        Catch ex As Exception
            TracerErr("Erreur N°" & ex.ToString & " PIC " & CStr(adr))
            iRetour = "-1"
        End Try

        Return iRetour
    End Function

    ''' <summary>
    ''' Short form with an empty message and tracing off.
    ''' </summary>
    Public Function GetTrans(ByVal adr As Integer, ByVal CF As String) As String
        Return GetTrans(adr, CF, "", False)
    End Function
    Public Function GetTrans(ByVal adr As Integer, ByVal CF As String, ByVal trace As Boolean) As String
        Return GetTrans(adr, CF, "", trace)
    End Function

#End Region

End Class
