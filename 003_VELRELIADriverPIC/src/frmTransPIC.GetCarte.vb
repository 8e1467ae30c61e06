' Polls the PIC cards of a serial bus for card reads, drives their relays and a transparent serial
' mode, reads card numbers from an RS232 reader, and passes results to listeners through events.
' GetCarte walks _CartesPIC on each pass and interrogates the cards that suit the container
' application. It updates each card's Actif/HS state from the reply, raises Trans, and returns the
' first valid reply. The card that answered is skipped once on the following pass. OnComm builds
' received characters into STX/ETX frames and acknowledges each one, a timer polls printer state
' for some printer models, and the form hides instead of closing so its state survives.
Option Strict Off
Option Explicit On
Imports VELRELIA.[Global]

Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

    Public Enum TypeTicketCafet
        TicketRepas = 0
        Synthese = 1
        CoutRevient = 2
        Consommation = 3
        Passage = 4
        ListArticle = 5
        SyntheseEncaiss = 6
        Precommande = 7
        SynthesePrecommande = 8
    End Enum

    Public Enum Afficheur
        Clear_Line1
        Clear_Line2
        Clear_Lines
        Init_Date
        Test
        Reset_EEPROM
        Cafet_Fermee
    End Enum

    ''' <summary>
    ''' Statique and Defiler carry the values 0 and 16 explicitly, so code that stores or sends
    ''' these numbers depends on them staying as they are.
    ''' </summary>
    Public Enum Defilement
        Statique = 0
        Defiler = 16
    End Enum

    Public Enum Voyant
        Aucun = 0
        Vert = 1
        Rouge = 2
        RougeClignotant = 3
    End Enum

    ''' <summary>
    ''' Relais, RelaisRC3 and cmdInterrogerTout turn these commands into strings through CFtoString
    ''' and send them with GetTrans.
    ''' </summary>
    Public Enum CF
        Aucune
        Interroger
        Autoconfig
        Relais_Travail
        Relais_Repos
        Synchro_Heure
        Buzzer_On
        Buzzer_Off
        RAZ_Afficheur
        Afficher
        Declencher
        Totaliser
        RelaisRC3_Travail
        RelaisRC3_Repos
        Depiler
        RAZ_Depileur
        Lecteurs_OnOff
        RAZ_Buffer
        Parametres
    End Enum

    ''' <summary>
    ''' Impulsion is built from the other two commands: Travail is sent, the driver waits, then
    ''' Repos is sent.
    ''' </summary>
    Public Enum CommandeRelais
        Impulsion = 0
        Travail
        Repos
    End Enum

    Public Enum AppliCartePic
        [Self] = 0
        Reserv
        Cafet
        Retard
        Acces
        Consult
        Photocop
    End Enum

    Public Enum ChampsUtilsTicketCB
        Titre
        DateHeure
        EnseigneL1
        EnseigneL2
        NumContrat
        NumCarteCB
        Cryptogramme
        NumTransaction
        Montant
        MontantContreValeur
        Nom
        Prenom
        CarteTS
    End Enum

    Public Enum OpenClose
        Ouvrir
        Fermer
    End Enum

    Public Enum ChampsUtilsTicket
        Usage = 0
        UsageAbrev
        BornePassage
        BorneAutoriseSelf
        EleCom
        Nom
        Prenom
        Division
        Regime
        Mode
        Carte1
        Carte2
        Tarif
        SoldeRepas
        SoldePoints
        SoldeArgent
        NewSoldeRepas
        NewSoldePoints
        NewSoldeArgent
        Etablissement
        NumeroSerie
        DateRepasReserve
        MsgProfeseur
        MsgEleve
        Jour
        Heure
        ArticleCafet
        PassagesCafetParService
        PassagesCafetParUser
        EntetePerso
        PiedPerso
        NumeroTicket
        NumeroReleve
        MontantTotal
        RepriseTicket
        Duplicata
        [Date]
        Monnaie
        InfoEncaiss
        LibelleBorne
        Titre
        NbReservationsSelf
        ImprimeTva
        SoldeRepasSelf
        SoldeArgentSelf
        NewSoldeRepasSelf
        NewSoldeArgentSelf
        RetardMotifLib
        NumeroPrecommande
        FormuleCafet
        InfosPointsFidelite
        NbPrecommande
        SyntheseGlobale
    End Enum

    ''' <summary>
    ''' Collects received characters until an ETX completes the frame, and is emptied each time a
    ''' frame is handed on.
    ''' </summary>
    Private sBuffRx As String

    ''' <summary>
    ''' Returns the first valid reply (longer than 3 characters) of a polled card, "-9" when the
    ''' link is cut in normal mode, or "" when no card answered or the driver is busy.
    ''' </summary>
    Public Function GetCarte() As String
        Dim b As String = ""
        ' While busy, nothing is polled and the link is reported as up, so a busy pass is never
        ' mistaken for a link failure.
        If _Occupe = True Then
            _LiaisonOk = True
            Return ""
        End If
        ' Per-pass results are reset here: the HS list, the link flag and the last answering
        ' address are all rebuilt by the loop below.
        _ListePicHS = ""
        _LiaisonOk = False
        _LastAdresseRecu = 0
        For Each PIC In _CartesPIC.Values
            ' The card that returned a reply on the previous call is skipped once and the marker
            ' is cleared. The next call can therefore return an answer from another card before
            ' that one is polled again.
            If iPICDerniereReponse <> 0 AndAlso PIC.Adresse = iPICDerniereReponse Then
                iPICDerniereReponse = 0

                'Impossible de répondre : juste une erreur avec un PIC déjà en cours de lecture
                LiaisonOk = True
                Continue For
            End If

            ' bMatch is true only when the card's application type belongs to the container
            ' application; Noemys and PassBus_GarbeDor accept any type. Cards that do not match
            ' are not polled but still reach the Trans event at the end of the loop.
            Dim bMatch As Boolean = False
            'Entrée du site /Repas/Cafet
            If Me._AppliConteneur = Appli.GestionRepas And (Me.PIC.Application = CartePIC.TypeApplication.Self OrElse Me.PIC.Application = CartePIC.TypeApplication.RSV OrElse Me.PIC.Application = CartePIC.TypeApplication.AdHoc) Then
                bMatch = True
            ElseIf Me._AppliConteneur = Appli.Landerix And (Me.PIC.Application = CartePIC.TypeApplication.EnEntree OrElse Me.PIC.Application = CartePIC.TypeApplication.SasVestiaire OrElse Me.PIC.Application = CartePIC.TypeApplication.CoffreTV OrElse Me.PIC.Application = CartePIC.TypeApplication.Copy OrElse Me.PIC.Application = CartePIC.TypeApplication.Libreservice) Then
                bMatch = True
            ElseIf Me._AppliConteneur = Appli.CIBEUL And Me.PIC.Application = CartePIC.TypeApplication.Cafeteria Then
                bMatch = True
            ElseIf Me._AppliConteneur = Appli.Noemys Then
                bMatch = True
            ElseIf Me._AppliConteneur = Appli.PassBus_GarbeDor Then
                bMatch = True
            End If

            If bMatch Then
                ' In hardware-test mode every matched card is interrogated whatever its state or
                ' type. A single missing answer or "-9" marks it HS at once, with no error
                ' counter.
                If _TestMateriel Then
                    'Interrogation normale :
                    b = Interroger(PIC.Adresse)

                    ' The last reception is cleared right after the query, so _DataRecu does not
                    ' carry characters of this exchange into later checks.
                    _DataRecu = "" 'RAZ Data reçue car contient des traces de Transmission
                    If _PasDeReponse = True OrElse b = "-9" Then
                        _LiaisonOk = False
                        PIC.Etat = CartePIC.EtatPIC.HS
                    Else
                        If Len(b) > 3 Then
                            _LastAdresseRecu = PIC.Adresse
                            PIC.Etat = CartePIC.EtatPIC.Actif
                            _LiaisonOk = True
                            ' Replies from addresses 70 to 77 go to the EtatDAP event, and polling
                            ' carries on with the next card instead of returning.
                            If PIC.Adresse >= 70 AndAlso PIC.Adresse <= 77 Then
                                OnEtatDAP(New EtatDAPEventArgs(PIC.Adresse, b))
                            Else
                                'ErreurCommOK: PIC HS effectivement : Pas de réponse
                                'ErreurtCommPasOK => PIC OK effectivement joint
                                OnTrans(New TransEventArgs(Me.PIC, b))

                                iPICDerniereReponse = PIC.Adresse '111106
                                Return b
                            End If
                        Else
                            'ErreurComm PasOK avec réponse pas CRC
                            PIC.Etat = CartePIC.EtatPIC.Actif
                            LiaisonOk = True
                        End If
                    End If
                Else
                    'Traitement des PIC HS dynamique
                    If PIC.Etat = CartePIC.EtatPIC.HS Then
                        ' Each pass that finds an HS card counts up. At 100 the card is set Actif
                        ' again, so it is retried once every 100 passes.
                        PIC.ScutOutPeriode += 1
                        ' Builds the list as address plus ". ", so HS cards 4 and 12 give "4. 12.
                        ' ".
                        _ListePicHS += PIC.Adresse & ". "
                        'C'est pas actif, mais logique pour lui ré-envoyer une initialisation...
                        If PIC.ScutOutPeriode = 100 Then
                            PIC.ScutOutPeriode = 0
                            PIC.Etat = CartePIC.EtatPIC.Actif
                        End If
                    End If
                    If PIC.Etat = CartePIC.EtatPIC.Actif Then
                        If PIC.Type = CartePIC.TypePIC.Lecteur _
                            OrElse PIC.Type = CartePIC.TypePIC.Totalisateur Then

                            'Interrogation normale :
                            b = Interroger(PIC.Adresse)
                            ' "-9" is returned at once to the caller, ending the pass, so cards
                            ' after this one are not polled.
                            If b = "-9" Then
                                'Liaison coupée
                                _LiaisonOk = False

                                OnTrans(New TransEventArgs(Me.PIC, b))
                                Return b
                            ElseIf _PasDeReponse = True Then
                                'Aucune réponse : Si c'est le cas, on va marquer la carte comme HS au compteur 
                                'ErreurComm OK c'est vrai: PIC HS => 3 Fois Pas de réponse
                                'ErreurComm PasOK car liaison ok : PIC HS =>

                                PIC.CompteurErreur += 1
                                ' The third no-answer counted for this card marks it HS and
                                ' restarts the count. The HS card then waits the 100-pass period
                                ' above before it is retried.
                                If PIC.CompteurErreur = 3 Then
                                    PIC.CompteurErreur = 0
                                    PIC.Etat = CartePIC.EtatPIC.HS
                                End If
                            Else
                                ' A reply of 3 characters or fewer still proves the card is
                                ' reachable, so the link is set up but nothing is returned.
                                If Len(b) > 3 Then
                                    '-----------------------------------------------------------------
                                    '     UNE CARTE PIC DONNE UNE REPONSE CORRECTE

                                    _LastAdresseRecu = PIC.Adresse
                                    'ErrComm OK PIC OK par défaut 
                                    'ErrComm PasOK pareil 
                                    LiaisonOk = True

                                    OnTrans(New TransEventArgs(Me.PIC, b))

                                    iPICDerniereReponse = PIC.Adresse '111106
                                    Return b
                                    '-----------------------------------------------------------------

                                Else
                                    'ErrComm PasOK avec réponse pas CRC
                                    'ErrComm OK réponse avec erreur CRC pas bon. Le PIC est joint et OK 
                                    LiaisonOk = True
                                End If
                            End If

                        ElseIf PIC.Type = CartePIC.TypePIC.Afficheur Then

                            'Que dans le cas où on joue la lecture les autres actions sont mises à mal
                            'La lecture et les autres actions ne se jouent pas en parallèle
                            If PIC.CycleInterrogation > 100 Then PIC.CycleInterrogation = 0
                            ' Reset first, then incremented: the count runs 1..101, so a display
                            ' card is interrogated once every 101 passes, on the value 1.
                            PIC.CycleInterrogation += 1

                            If PIC.CycleInterrogation = 1 Then
                                'Interrogation particulière des afficheurs en mode Trace seulement
                                'avec réponse pour être sûr de traiter le PIC 
                                b = Interroger(PIC.Adresse)

                                If _PasDeReponse = True Then
                                    'Aucune réponse : Si c'est le cas, on va marquer la carte comme HS au compteur 
                                    'ErrComm OK c'est vrai: PIC HS => 3 Fois Pas de réponse
                                    'ErrComm PasOK car liaison ok : PIC HS =>

                                    PIC.CompteurErreur += 1
                                    If PIC.CompteurErreur = 3 Then
                                        PIC.CompteurErreur = 0
                                        PIC.Etat = CartePIC.EtatPIC.HS
                                    End If
                                Else
                                    '----------------------------------------------------------------
                                    LiaisonOk = True
                                    '-----------------------------------------------------------------                                                
                                End If
                            End If
                        End If
                    End If

                End If

            End If

            ' Raised for every card reached without an early return, polled or not, with whatever
            ' b holds at that moment.
            OnTrans(New TransEventArgs(Me.PIC, b))
        Next
        ' After a full pass with no reply, no card is skipped on the next call.
        iPICDerniereReponse = 0
        Return ""
    End Function

    Public Function GetCarteRS232() As String
        Return GetCarteRS232(ComRS232)
    End Function

    ''' <summary>
    ''' Returns a card number once at least 8 characters are buffered, otherwise "". The buffer
    ''' is emptied whenever a number is taken.
    ''' </summary>
    Public Function GetCarteRS232(ByVal COM_RS232 As VELRELIA.Port.RS232) As String
        If COM_RS232 Is Nothing Then Return ""
        ' The reader is only looked at once 8 characters are buffered. In hybrid mode the number
        ' plus CR LF must therefore total at least 8 characters, e.g. "1234567" followed by CR LF
        ' (9 characters).
        If COM_RS232.BufferIN.Length >= 8 Then
            Dim sNumFiche As String
            If Not Variables.ConfigIPK Is Nothing _
                AndAlso Variables.ConfigIPK.Value("bKSKModeAPLON", False) _
                AndAlso Variables.ConfigIPK.Value("bKSKLecteurRS232", False) _
                AndAlso Variables.ConfigIPK.Value("bKSKRS232Hybride", False) Then

                ' In APLON hybrid mode a number is taken only when the buffer ends with LF,
                ' with CR and LF removed. Otherwise "" is returned and the partial data is
                ' kept until the rest arrives.
                sNumFiche = COM_RS232.BufferIN
                If Not sNumFiche.EndsWith(vbLf) Then
                    Return ""
                Else
                    ' CR and LF are removed wherever they appear, not only at the end.
                    sNumFiche = COM_RS232.BufferIN.Replace(vbLf, "").Replace(vbCr, "")
                End If
            Else
                ' Only the first 8 characters are kept and passed through AlphaNumericOnly.
                ' Anything buffered beyond them is lost when the buffer is emptied below.
                sNumFiche = VELRELIA.Conversion.Convert.AlphaNumericOnly(COM_RS232.BufferIN.Substring(0, 8))
            End If
            COM_RS232.ViderBuffer()
            Return sNumFiche
        Else
            Return ""
        End If

    End Function
    Public Sub SetTrameDirectRS232(ByVal trame As String)
        ComRS232.Envoyer(trame)
    End Sub
    Public Sub RazLecteurRS232()
        ComRS232.ViderBuffer()
    End Sub

    ''' <summary>
    ''' Returns the first Lecteur card in _CartesPIC enumeration order, or Nothing when none is
    ''' configured.
    ''' </summary>
    Public Function GetFirstLecteurPic() As CartePIC
        For Each PIC In _CartesPIC.Values
            If PIC.Type = CartePIC.TypePIC.Lecteur Then Return PIC
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Address 0 is ignored. For a pulse, the wait is the card's opening duration times 300, so a
    ''' duration of 5 gives xWait(1500) between Travail and Repos.
    ''' </summary>
    Public Sub Relais(ByVal adr As Integer, ByVal TypeCommande As CommandeRelais)
        If adr = 0 Then Exit Sub

        Select Case TypeCommande
            Case CommandeRelais.Impulsion
                GetTrans(adr, CFtoString(CF.Relais_Travail))
                xWait(GetDureeOuverture(adr) * 300)
                GetTrans(adr, CFtoString(CF.Relais_Repos))
            Case CommandeRelais.Repos
                GetTrans(adr, CFtoString(CF.Relais_Repos))
            Case CommandeRelais.Travail
                GetTrans(adr, CFtoString(CF.Relais_Travail))
        End Select
    End Sub

    ''' <summary>
    ''' Same sequence as Relais but with the RC3 relay commands, and with the same duration scaling
    ''' for a pulse.
    ''' </summary>
    Public Sub RelaisRC3(ByVal adr As Integer, ByVal TypeCommande As CommandeRelais)
        If adr = 0 Then Exit Sub

        Select Case TypeCommande
            Case CommandeRelais.Impulsion
                GetTrans(adr, CFtoString(CF.RelaisRC3_Travail))
                xWait(GetDureeOuverture(adr) * 300)
                GetTrans(adr, CFtoString(CF.RelaisRC3_Repos))
            Case CommandeRelais.Repos
                GetTrans(adr, CFtoString(CF.RelaisRC3_Repos))
            Case CommandeRelais.Travail
                GetTrans(adr, CFtoString(CF.RelaisRC3_Travail))
        End Select
    End Sub

    ''' <summary>
    ''' The timer runs only when printer state is available and the configured model is 4, 5, 6 or
    ''' 23. A timer that is already running is left as it is, so repeated calls do not restart it;
    ''' exceptions are ignored.
    ''' </summary>
    Public Sub StartEtatPrinter()
        If Not EtatTG2460 Is Nothing Then
            If Variables.ConfigIPK.Value("iKSKImpModel", 0) = 5 _
                OrElse Variables.ConfigIPK.Value("iKSKImpModel", 0) = 6 _
                OrElse Variables.ConfigIPK.Value("iKSKImpModel", 0) = 4 _
                OrElse Variables.ConfigIPK.Value("iKSKImpModel", 0) = 23 Then
                Try
                    If Not tmrEtatPrinter.Enabled Then
                        tmrEtatPrinter.Interval = 2000
                        tmrEtatPrinter.Start()
                    End If
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub
    ''' <summary>
    ''' Exceptions are ignored so that stopping can be called at any time.
    ''' </summary>
    Public Sub StopEtatPrinter()
        Try
            If tmrEtatPrinter.Enabled Then
                tmrEtatPrinter.Stop()
            End If
        Catch ex As Exception

        End Try
    End Sub
    ''' <summary>
    ''' The mode is reset first. If the "O" command does not answer "0", the thrown exception leads
    ''' to the Catch, which resets the mode again. Only on success are the two byte sequences
    ''' written, each followed by a pause.
    ''' </summary>
    Public Sub ActiverModeTransparent(ByVal adr As Integer)
        If adr = 0 Then Exit Sub

        Try
            DesactiverModeTransparent()
            '0 si pas d'erreur
            If GetTrans(adr, "O", "", False) <> "0" Then Throw New Exception("")

            xWait(300)

            ComPIC.Write(New Byte() {&HB, &HE, &H11, &H13, &H14})

            xWait(100)

            ComPIC.Write(New Byte() {&H10})

            xWait(100)
        Catch ex As Exception
            DesactiverModeTransparent()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the exit sequence straight to the port and then blocks for 1500 before returning, so
    ''' every call costs that wait.
    ''' </summary>
    Public Sub DesactiverModeTransparent()
        ComPIC.Write(New Byte() {&H5A, &H5A, &H3, &H3})

        xWait(1500)
    End Sub

    Private Sub txtEditerMemoire_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles txtEditerMemoire.Click
        Try
            Process.Start(Variables.Memoire.FileName)
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Sends the interrogation command to every configured card in turn, whatever its state.
    ''' </summary>
    Private Sub cmdInterrogerTout_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdInterrogerTout.Click
        For Each PIC In CartesPIC.Values
            GetTrans(PIC.Adresse, CFtoString(CF.Interroger), True)
        Next
    End Sub

    Private Sub cmdFermer_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdFermer.Click
        Me.Hide()
    End Sub

    Private Sub chkPause_CheckedChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles chkPause.CheckedChanged

    End Sub

    ''' <summary>
    ''' The address list is filled once when the form loads, so cards added to CartesPIC later do
    ''' not appear in it.
    ''' </summary>
    Private Sub frmNoyau_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        txtPic.Items.Clear()
        For Each PIC In CartesPIC.Values
            txtPic.Items.Add(PIC.Adresse)
        Next
    End Sub

    Private Sub frmTransPIC_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Closing is cancelled and the form is hidden, so the instance, its timers and its port
        ' handling stay alive for later use.
        e.Cancel = True
        Me.Hide()
    End Sub

    Private Sub cmdRazTrame_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRazTrame.Click
        txtTrans.Clear()
    End Sub

    Private Sub cmdRazTrace_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdRazTrace.Click
        txtTrace.Items.Clear()
    End Sub

    ''' <summary>
    ''' Called for each received character. It updates the counters and builds sBuffRx into a frame,
    ''' and every non-empty character is answered with Chr(6) and traced.
    ''' </summary>
    Private Sub OnComm(ByVal sCarRx As String)

        If sCarRx = "" Then Exit Sub

        _DataRecu = sCarRx
        g_iNbCar = g_iNbCar + 1

        Select Case sCarRx
            Case Chr(2)
                g_iNbSTX = g_iNbSTX + 1
                sBuffRx = sBuffRx & sCarRx
            Case Chr(3)
                g_iNbETX = g_iNbETX + 1
                ' With no STX counted yet, an ETX is neither stored nor clears the buffer.
                ' g_iNbSTX is tested as a number, so any nonzero count passes.
                If g_iNbSTX Then
                    ' During an FF cycle, completed frames are appended to g_sMessRxTmp; otherwise
                    ' each frame replaces g_sMessRx.
                    If g_bCycleFF Then
                        g_sMessRxTmp = g_sMessRxTmp & sBuffRx & sCarRx
                        sBuffRx = ""
                    Else
                        g_sMessRx = sBuffRx & sCarRx
                        sBuffRx = ""
                    End If
                End If
                'ACK
            Case Chr(6)
                sBuffRx = sBuffRx & sCarRx
                'NACK
            Case Chr(21)
                sBuffRx = sBuffRx & sCarRx
                ' NACKs are counted only outside an FF cycle.
                If Not g_bCycleFF Then
                    g_iNbNACK = g_iNbNACK + 1
                End If
            Case Else
                sBuffRx = sBuffRx & sCarRx
        End Select
        ComPIC.Write(Chr(6))
        ' The ACK is traced as text or as a byte value depending on the display option.
        If optAfficheAscii.Checked = True Then
            TraceDataTX(Chr(6))
        Else
            TraceDataTX(CByte(6))
        End If
    End Sub

    ''' <summary>
    ''' Each tick forwards the current printer state. OnEtatPrinter raises the event only when that
    ''' state reports a change.
    ''' </summary>
    Private Sub tmrEtatPrinter_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrEtatPrinter.Tick
        OnEtatPrinter(EtatTG2460)
    End Sub

    Private Sub Depil_StateReceived(ByVal sender As Object, ByVal e As VELRELIA.Depileur.StateReceivedEventArgs) Handles Depil.StateReceived
        OnEtatDepileur(New EtatDepileurEventArgs(e))
    End Sub

    Public Delegate Sub TransHandler(ByVal sender As Object, ByVal e As TransEventArgs)
    Protected Overridable Sub OnTrans(ByVal e As TransEventArgs)
        RaiseEvent Trans(Me, e)
    End Sub

    Public Delegate Sub EtatDAPHandler(ByVal sender As Object, ByVal e As EtatDAPEventArgs)
    Protected Overridable Sub OnEtatDAP(ByVal e As EtatDAPEventArgs)
        RaiseEvent EtatDAP(Me, e)
    End Sub

    Public Delegate Sub EtatDepileurHandler(ByVal sender As Object, ByVal e As EtatDepileurEventArgs)
    Protected Overridable Sub OnEtatDepileur(ByVal e As EtatDepileurEventArgs)
        RaiseEvent EtatDepileur(Me, e)
    End Sub

    Public Delegate Sub EtatPrinterHandler(ByVal sender As Object, ByVal e As EtatPrinterEventArgs)
    Protected Overridable Sub OnEtatPrinter(ByVal e As EtatPrinterEventArgs)
        ' A missing state or one with DataChanged false raises nothing, so listeners see only
        ' changes.
        If e Is Nothing Then Exit Sub
        If e.DataChanged = False Then Exit Sub
        RaiseEvent EtatPrinter(Me, e)
    End Sub

    ''' <summary>
    ''' When True, GetCarte returns "" without polling any card.
    ''' </summary>
    Private _Occupe As Boolean
    ''' <summary>
    ''' Address of the last card that gave a valid reply during the current GetCarte pass, or 0 when
    ''' none did.
    ''' </summary>
    Private _LastAdresseRecu As Integer
    Private _ListePicHS As String

    ''' <summary>
    ''' Address of the card whose reply the last GetCarte returned; it is cleared when skipped or
    ''' when a pass ends with no reply.
    ''' </summary>
    Private iPICDerniereReponse As Integer
End Class
