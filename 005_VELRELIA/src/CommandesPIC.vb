' Drives a chain of PIC boards over one RS-232 link. Most commands go through GetTrans, which
' frames them as STX, address text, function code, payload and ETX. It then reads the reply one
' byte at a time through ReceiveCOM, checks the framing and returns either the payload or a
' negative error code as a string. The public display, buzzer, relay, gate, print and clock
' methods build payloads and route them to addresses taken from _CartesPIC. GetCartesAutoConf
' fills that dictionary from the replies to an address-255 poll, and GetCarte polls each valid
' board once per call and decodes badge frames. The receive fields are shared between GetTrans and
' ReceiveCOM, and _transEnCours makes a nested GetTrans return "0" without sending.
Imports VELRELIA.DriverPIC.CartePIC
Imports VELRELIA.DriverPIC.Rs232
Imports VELRELIA.DriverPIC

Public Class CommandesPIC

#Region " Constantes "

  ''' <summary>
  ''' ASCII control characters, used both as frame delimiters (STX/ETX) and as raw repeated bytes
  ''' written straight to the port for reader on/off and bus reset.
  ''' </summary>
  Protected Const NUL As String = Chr(&H0)
  Protected Const SOH As String = Chr(&H1)
  Protected Const STX As String = Chr(&H2)
  Protected Const ETX As String = Chr(&H3)
  Protected Const EOT As String = Chr(&H4)
  Protected Const ENQ As String = Chr(&H5)
  Protected Const ACK As String = Chr(&H6)
  Protected Const BEL As String = Chr(&H7)
  Protected Const HT As String = Chr(&H9)
  Protected Const VT As String = Chr(&HB)
  Protected Const SO As String = Chr(&HE)
  Protected Const SI As String = Chr(&HF)
  Protected Const DC1 As String = Chr(&H11)
  Protected Const DC2 As String = Chr(&H12)
  Protected Const DC3 As String = Chr(&H13)
  Protected Const DC4 As String = Chr(&H14)
  Protected Const NAK As String = Chr(&H15)
  Protected Const CAN As String = Chr(&H18)
  Protected Const ESC As String = Chr(&H1B)
  Protected Const GS As String = Chr(&H1D)

#End Region

#Region " Enuméres "

  ''' <summary>
  ''' GetCodeVoyant turns each value into a five-bit pattern; Vert also makes the four-argument
  ''' Afficher send a counter of 1.
  ''' </summary>
  Public Enum Voyant
    Aucun
    Vert
    Rouge
  End Enum

  ''' <summary>
  ''' Afficher only tests for equality with Defiler: it sends "A" as the scroll/counter parameter
  ''' and skips the 20-character padding.
  ''' </summary>
  Public Enum Defilement
    Statique
    Defiler = 16
  End Enum

  ''' <summary>
  ''' RelaisRC3 turns Impulsion into Travail, a wait, then Repos.
  ''' </summary>
  Public Enum CommandeRelais
    Impulsion
    Travail
    Repos
  End Enum

#End Region

#Region " Variables Privés "

  ''' <summary>
  ''' Port that carries every frame and raw byte this class sends or reads.
  ''' </summary>
  Private _ComPIC As Rs232

  ''' <summary>
  ''' Last complete STX..ETX frame outside the FIFO cycle; ReceiveCOM sets it on ETX, which ends
  ''' GetTrans's wait loop.
  ''' </summary>
  Private g_sMessRx As String
  ''' <summary>
  ''' During an address-255 poll, complete frames are appended here instead, and moved to g_sMessRx
  ''' once the deadline passes.
  ''' </summary>
  Private g_sMessRxTmp As String
  Private g_bCycleFF As Boolean
  ''' <summary>
  ''' Counters for one receive attempt: GetTrans clears them before each wait, ReceiveCOM increments
  ''' them, and GetTrans classifies errors from them.
  ''' </summary>
  Private g_iNbCar As Short
  Private g_iNbETX As Short
  Private g_iNbSTX As Short
  Private g_iNbNACK As Short

  ''' <summary>
  ''' Length of the address-255 collection window in milliseconds, compared against
  ''' Environment.TickCount; 10000 gives ten seconds.
  ''' </summary>
  Private _DureeAttenteFF As Integer = 10000
  ''' <summary>
  ''' Only read by GetCarte: while True, a polling pass is skipped and the link is reported as up.
  ''' </summary>
  Private _Occupe As Boolean
  ''' <summary>
  ''' Set only on GetTrans's "-2" path and cleared at the start of each receive attempt. It
  ''' therefore holds the value from the last GetTrans call that reached its receive loop, which
  ''' GetCarte reads right after Interroger.
  ''' </summary>
  Private _PasDeReponse As Boolean

  ''' <summary>
  ''' Bytes of the frame in progress. It is emptied only when an ETX completes a frame, so leftovers
  ''' carry into the next GetTrans call.
  ''' </summary>
  Private sBuffRx As String
  Private _Com As Rs232

  ''' <summary>
  ''' Trace window: GetTrans sends it every TX and RX frame whether it is shown or not; ShowTrans
  ''' displays it.
  ''' </summary>
  Private _fTrans As New frmTrans

  ''' <summary>
  ''' Re-entrancy guard: while it is True, GetTrans returns "0" without writing, and every exit path
  ''' of GetTrans clears it.
  ''' </summary>
  Private _transEnCours As Boolean

#End Region

#Region " Variables Friend "

  ''' <summary>
  ''' Updated by GetCarte on each pass: link state, out-of-service addresses as "n. " pairs, and the
  ''' last address that returned data.
  ''' </summary>
  Friend _LiaisonOk As Boolean = False
  Friend _ListePicHS As String = ""
  Friend _LastAdresseRecu As Integer
  Friend _IsOpen As Boolean = False
  Friend _Log As Boolean = False

  ''' <summary>
  ''' Event sink for every transaction, new board and error event; it is not set by the constructor
  ''' and must be assigned before use.
  ''' </summary>
  Friend _Trans As Trans
  ''' <summary>
  ''' Passed with each frame to the decoder in DecodeCarte, and written into its log lines.
  ''' </summary>
  Friend _Codage As String = "E"

  ''' <summary>
  ''' Boards keyed by bus address. AddCartePIC uses Add, so a second reply for the same address
  ''' throws, and GetTrans turns that into "-1".
  ''' </summary>
  Private _CartesPIC As New Generic.Dictionary(Of Integer, CartePIC)

#End Region

#Region " Constructeur "

  Friend Sub New(ByVal ComPIC As Rs232)
    _ComPIC = ComPIC
  End Sub

#End Region

#Region " Propriétés "

  ''' <summary>
  ''' Returns the same dictionary instance the command methods iterate; assigning a new one changes
  ''' their targets.
  ''' </summary>
  Friend Property CartesPICs() As Generic.Dictionary(Of Integer, CartePIC)
    Get
      Return _CartesPIC
    End Get

    Set(ByVal Value As Generic.Dictionary(Of Integer, CartePIC))
      _CartesPIC = Value
    End Set
  End Property

#End Region

#Region " Fonctions Public "

  ''' <summary>
  ''' No indicator light, so no counter is sent either.
  ''' </summary>
  Public Sub Afficher(ByVal ligne1 As String, _
                      ByVal ligne2 As String)

        Afficher(ligne1, ligne2, Voyant.Aucun)

    End Sub

  ''' <summary>
  ''' Sends to the display address of the first valid automate board in enumeration order that has
  ''' one, then stops. Nothing is sent if there is none.
  ''' </summary>
  Public Sub Afficher(ByVal ligne1 As String, _
                      ByVal ligne2 As String, _
                      ByVal indicator As Voyant)

    Dim PIC As CartePIC
    For Each PIC In _CartesPIC.Values

      If PIC.Type = TypePIC.PICAutomate AndAlso PIC.Afficheur <> 0 AndAlso PIC.Etat = EtatPIC.Valide Then

        Afficher(PIC.Afficheur, ligne1, ligne2, indicator)
        Return

      End If

    Next

  End Sub

  ''' <summary>
  ''' Uses the fixed display duration from GetDureeAffichage, which is 1.
  ''' </summary>
  Public Sub Afficher(ByVal adr As Integer, _
                      ByVal ligne1 As String, _
                      ByVal ligne2 As String)

    If adr = 0 Then Exit Sub

    Afficher(adr, ligne1, ligne2, Voyant.Aucun, 0, Defilement.Statique, GetDureeAffichage(adr), False)

  End Sub

  Public Sub Afficher(ByVal adr As Integer, _
                      ByVal ligne1 As String, _
                      ByVal ligne2 As String, _
                      ByVal Duree As Integer)

        If adr = 0 Then Exit Sub

        Afficher(adr, ligne1, ligne2, Voyant.Aucun, 0, Defilement.Statique, Duree, False)

    End Sub

  ''' <summary>
  ''' Only Vert sets the counter to 1, and the full overload sends it with the top line only.
  ''' </summary>
  Public Sub Afficher(ByVal adr As Integer, _
                      ByVal ligne1 As String, _
                      ByVal ligne2 As String, _
                      ByVal indicator As Voyant)

    If adr = 0 Then Exit Sub

    Dim Compteur As Integer

        If indicator = Voyant.Vert Then Compteur = 1

    Afficher(adr, ligne1, ligne2, indicator, Compteur, Defilement.Statique, GetDureeAffichage(adr), False)

  End Sub

  Public Sub Afficher(ByVal adr As Integer, _
                      ByVal ligne1 As String, _
                      ByVal ligne2 As String, _
                      ByVal defiler As Defilement, _
                      ByVal veille As Boolean)

        If adr = 0 Then Exit Sub

    Afficher(adr, ligne1, ligne2, Voyant.Aucun, 0, defiler, GetDureeAffichage(adr), veille)

  End Sub

  ''' <summary>
  ''' Each non-empty line becomes one frame: "H" or "L", the duration text, one light/brightness
  ''' character, one scroll/counter character, then the text. Static lines are padded or truncated
  ''' to 20 characters by LSet; scrolling lines are sent as they are. An empty line sends no frame
  ''' for that row. Example: Vert gives "01101" &amp; "001" = "01101001". That is converted from
  ''' base 2 to decimal text, and ChrW turns it into the single character with that code.
  ''' </summary>
  Public Sub Afficher(ByVal adr As Integer, _
                      ByVal ligne1 As String, _
                      ByVal ligne2 As String, _
                      ByVal indicator As Voyant, _
                      ByVal Compteur As Integer, _
                      ByVal defiler As Defilement, _
                      ByVal Duree As Integer, _
                      ByVal ModeVeille As Boolean)

    If adr = 0 Then Exit Sub

    Dim strTmp As String
    Dim sParamV As String
    Dim iTmp As Integer
    Dim sParamTmp As String

    Dim sParamD As String

    ' Durée d'affichage
    sParamTmp = ConvertBase10To16(Duree, 2)

    ' Standby mode sends the same eight-bit pattern as Voyant.Aucun with brightness "001",
    ' whatever indicator was passed.
    If Not ModeVeille Then
      sParamV = GetCodeVoyant(indicator) & GetBrillance(adr)
    Else
      ' positionnement du code voyant en fonction du cycle de fonctionnement
      sParamV = "01001001"
    End If

    ' Voyant GDG - décimalisation
    sParamV = ConvertBase2To10(sParamV)

    ' cf <SI>
    sParamV = ChrW(sParamV)

    ' ici on produit le parametre Compteur Defiler
    sParamD = "0"

    If defiler = Defilement.Defiler Then
      sParamD = "A"
    End If

    ' A positive counter replaces "A", so the counter wins over scrolling; 3 is sent as "3".
    If Compteur > 0 Then
      sParamD = Compteur
    End If

    If ligne1 <> "" Then   ' Affichage ligne 1
      ligne1 = SansAccent(ligne1)

      If defiler = Defilement.Statique Then
        ligne1 = LSet(ligne1, 20)
      End If

      GetTrans(adr, CFtoString(CF.Afficher), "H" & sParamTmp & sParamV & sParamD & ligne1)

    End If

    If ligne2 <> "" Then   ' Affichage ligne 2
      ligne2 = SansAccent(ligne2)

      If defiler = Defilement.Statique Then
        ligne2 = LSet(ligne2, 20)
      End If

      ' A counter of exactly 1 is sent only with the top line; larger counters go with both lines.
      If sParamD = "1" Then sParamD = "0"
      GetTrans(adr, CFtoString(CF.Afficher), "L" & sParamTmp & sParamV & sParamD & ligne2)

    End If

  End Sub

  ''' <summary>
  ''' Raw bytes written outside GetTrans: no framing, no reply is read, and the _transEnCours guard
  ''' does not apply.
  ''' </summary>
  Public Sub AllumerLecteur()

    ' LECTEUR ON
    _ComPIC.Write(StrDup(10, ENQ))

  End Sub

  ''' <summary>
  ''' GetAdrLecteurs maps each reader address to its owning automate, so iterating Values buzzes an
  ''' automate once per associated reader. One with two readers beeps twice, 500 ms each, one after
  ''' the other.
  ''' </summary>
  Public Sub Buzzer()

    Dim adr As Integer
    For Each adr In GetAdrLecteurs.Values
      Buzzer(adr)
    Next

  End Sub

  ''' <summary>
  ''' Blocks the caller for the beep length. Any result of the Off command other than "0", including
  ''' error codes, causes one more Off frame.
  ''' </summary>
  Public Sub Buzzer(ByVal adr As Integer)

    If adr = 0 Then Exit Sub

    ' si duree nulle, on ne joue pas de BIP

    If GetDureeBIP(adr) = 0 Then Exit Sub

    GetTrans(adr, CFtoString(CF.Buzzer_On))

    Threading.Thread.Sleep(GetDureeBIP(adr))

    ' Pour prendre en compte le changement d'etat electrique

    If GetTrans(adr, CFtoString(CF.Buzzer_Off)) <> "0" Then
      GetTrans(adr, CFtoString(CF.Buzzer_Off))

    End If

  End Sub

  ''' <summary>
  ''' Same raw, unframed write as AllumerLecteur, using BEL bytes.
  ''' </summary>
  Public Sub EteindreLecteur()

    ' LECTEUR OFF
    _ComPIC.Write(StrDup(10, BEL))

  End Sub

  ''' <summary>
  ''' Sends a fixed display payload in the same "H" frame format that Afficher uses.
  ''' </summary>
  Public Sub EteindreAfficheur(ByVal adr As Integer)

    If adr = 0 Then Exit Sub

    GetTrans(adr, CFtoString(CF.Afficher), "H00010011110")

  End Sub

  ''' <summary>
  ''' Targets every board of display type whatever its Etat, unlike the other overloads, which go
  ''' through an automate's Afficheur address.
  ''' </summary>
  Public Sub EteindreAfficheur()

    Dim PIC As CartePIC
    For Each PIC In _CartesPIC.Values

      If PIC.Type = TypePIC.PICAfficheur Then
        EteindreAfficheur(PIC.Adresse)
      End If

    Next

  End Sub

  ''' <summary>
  ''' Unlike Afficher, this prints on every valid automate that has a printer address, not only the
  ''' first.
  ''' </summary>
  Public Sub Imprimer(ByVal ModelImprimante As Printer.Model, _
                      ByVal txtToPrint As TextToPrint)

    Dim PIC As CartePIC
    For Each PIC In _CartesPIC.Values

      If PIC.Type = TypePIC.PICAutomate AndAlso PIC.Imprimante <> 0 AndAlso PIC.Etat = EtatPIC.Valide Then
        Imprimer(PIC.Imprimante, ModelImprimante, txtToPrint)
      End If

    Next

  End Sub

  ''' <summary>
  ''' Printer builds the model-specific data. It is sent with the "U" prefix under the Aucune
  ''' function code.
  ''' </summary>
  Public Sub Imprimer(ByVal adr As Integer, _
                      ByVal ModelImprimante As Printer.Model, _
                      ByVal txtToPrint As TextToPrint)

    If adr = 0 Then Exit Sub

    Dim cmdEtude = New Printer(ModelImprimante)

    GetTrans(adr, CFtoString(CF.Aucune), "U" & cmdEtude.GetDataToPrint(txtToPrint.data))

  End Sub

  ''' <summary>
  ''' The opening duration (2) is appended to the function code, not to the payload. After the first
  ''' board, the same command goes to LecteurAssocie2 and LecteurAssocie3; an address of 0 there
  ''' makes GetTrans return "0" without sending. adr must be a key of _CartesPIC, or the lookup
  ''' throws after the first frame is sent. Only the first board's result is returned.
  ''' </summary>
  Public Function LaisserPasser(ByVal adr As Integer) As String

    If adr = 0 Then Return ""

    LogTrans(String.Format("LaisserPasser Adr_{0}", adr.ToString))

        Dim sResult As String
        Dim Adresse As Integer

    sResult = GetTrans(adr, CFtoString(CF.Declencher) & GetDureeOuverture(adr))

    Adresse = _CartesPIC(adr).LecteurAssocie2

    GetTrans(Adresse, CFtoString(CF.Declencher) & GetDureeOuverture(Adresse))


    Adresse = _CartesPIC(adr).LecteurAssocie3

    GetTrans(Adresse, CFtoString(CF.Declencher) & GetDureeOuverture(Adresse))

    Return sResult

  End Function

  ''' <summary>
  ''' GetFirstLecteurPic returns Nothing when no automate board exists, and reading Adresse then
  ''' throws NullReferenceException.
  ''' </summary>
  Public Function LaisserPasser() As String

    Return LaisserPasser(GetFirstLecteurPic.Adresse)

  End Function

  ''' <summary>
  ''' Does nothing unless a port number is set. When called from GetTrans's buffer-full path,
  ''' _transEnCours is still True, so the polls made by Purger return "0" at once and only the raw
  ''' bursts reach the bus.
  ''' </summary>
  Public Sub RazCIB()

    If _ComPIC.Port > 0 Then

      Purger()

      ' remonter les carte en mode esclave (inhib carte maitre
      _ComPIC.Write(StrDup(5, EOT))   ' EOT

      _ComPIC.Write(StrDup(5, ETX))   ' break

      Threading.Thread.Sleep(20)

      _ComPIC.Write(StrDup(60, ACK))   ' ACK

      Threading.Thread.Sleep(20)

      ' Clears whatever the boards sent in answer to the bursts, so the next GetTrans starts on an
      ' empty input buffer.
      _ComPIC.ClearInputBuffer()
      Threading.Thread.Sleep(100)

    End If

  End Sub

  Public Sub RazCompteurAfficheur()

    Dim PIC As CartePIC
    For Each PIC In _CartesPIC.Values

      If PIC.Type = TypePIC.PICAutomate AndAlso PIC.Afficheur <> 0 AndAlso PIC.Etat = EtatPIC.Valide Then

        RazCompteurAfficheur(PIC.Afficheur)

      End If

    Next

  End Sub

  ''' <summary>
  ''' Logged only when _Log is set, like every LogTrans call.
  ''' </summary>
  Public Sub RazCompteurAfficheur(ByVal adr As Integer)

    If adr = 0 Then Exit Sub

    LogTrans(String.Format("RazCompteurAfficheur Adr_{0}", adr.ToString))

    GetTrans(adr, CFtoString(CF.RAZ_Afficheur))

  End Sub

  ''' <summary>
  ''' Impulsion holds the relay in Travail for GetDureeOuverture(adr) × 300 = 2 × 300 = 600 ms and
  ''' blocks the caller for that time.
  ''' </summary>
  Public Sub RelaisRC3(ByVal adr As Integer, ByVal TypeCommande As CommandeRelais)

    If adr = 0 Then Exit Sub

    LogTrans(String.Format("RelaisRC3 {0} Adr_{1}", TypeCommande.ToString, adr.ToString))

    Dim strTmp As String
    Select Case TypeCommande

      Case CommandeRelais.Impulsion
        GetTrans(adr, CFtoString(CF.RelaisRC3_Travail))
        Threading.Thread.Sleep(GetDureeOuverture(adr) * 300)
        GetTrans(adr, CFtoString(CF.RelaisRC3_Repos))

      Case CommandeRelais.Repos
        GetTrans(adr, CFtoString(CF.RelaisRC3_Repos))

      Case CommandeRelais.Travail
        GetTrans(adr, CFtoString(CF.RelaisRC3_Travail))

    End Select

  End Sub

  ''' <summary>
  ''' Builds frames by hand and writes them directly, so no reply is read and the _transEnCours
  ''' guard does not apply. The month is sent as Month − 1, range 0–11, in one base-16 digit, and
  ''' the year as Year − 1900 in two. Any conversion or write failure is rethrown with context,
  ''' caught by the outer Catch and raised as one error event. The first board that fails ends the
  ''' loop.
  ''' </summary>
  Public Sub SynchroDateTime()

    Dim strTmp As String
    Dim AA As String, MM As String, JJ As String, HH As String, NN As String, SS As String
    Dim dtNow As Date

    Try
      dtNow = Now

      Try
        JJ = ConvertBase10To16(dtNow.Day, 2)
        MM = ConvertBase10To16(dtNow.Month - 1, 1)
        AA = ConvertBase10To16(dtNow.Year - 1900, 2)
        HH = ConvertBase10To16(dtNow.Hour, 2)
        NN = ConvertBase10To16(dtNow.Minute, 2)
        SS = ConvertBase10To16(dtNow.Second, 2)
      Catch exp As Exception
        Throw New Exception("Erreur de convertion sur la synchro. Date (" & exp.Message & ")")
      End Try

      Dim PIC As CartePIC
            For Each PIC In _CartesPIC.Values

                If PIC.Type = TypePIC.PICAutomate AndAlso PIC.Afficheur <> 0 AndAlso PIC.Etat = EtatPIC.Valide Then

                    Try
                        strTmp = STX
                        strTmp &= ConvertBase10To16(PIC.Afficheur, 2)
                        strTmp &= CFtoString(CF.Synchro_Heure)
                        strTmp &= JJ & MM & AA & HH & NN & SS
                        ' Integer 0 is appended as the text "0" by implicit conversion.
                        strTmp &= 0   ' compteur defiler
                        strTmp &= GetBrillance(PIC.Afficheur)
                        strTmp &= ETX

                        _ComPIC.Write(strTmp)

                    Catch exp As Exception
                        Throw New Exception("Erreur sur l'envoi synchro. Date (" & exp.Message & ")")
                    End Try

                End If

            Next

    Catch exp As Exception
      _Trans.OnErreurTrans(New ErreurTransEventArgs("", exp.Message))
    End Try


  End Sub

#End Region

#Region " Fonction Privés "

  ''' <summary>
  ''' sEntry is the six characters after STX of a "Z" reply: two address characters in base 16, the
  ''' "Z" code, a type letter, a program character and an optional version character. Example:
  ''' "0AZR1" gives address 10, automate type "R", program "1" and version "#". An unknown type
  ''' letter leaves Type at its default, and the board is still added. An empty entry adds nothing.
  ''' </summary>
  Private Sub AddCartePIC(ByVal sEntry As String)

    Select Case sEntry
      Case "0", "-9", "-0"

        _Trans.OnErreurTrans(New ErreurTransEventArgs(sEntry, "Pas de carte PIC détectée."))
        Exit Sub

    End Select

    Dim PIC As CartePIC
    Dim strInfosPIC As String = sEntry

    If sEntry <> "" Then

      PIC = New CartePIC

      ' ADRESSE

      PIC.Adresse = ConvertBase16To10(sEntry.Substring(0, 2))

      ' PROGRAMME

      PIC.Programme = sEntry.Substring(4, 1)

      ' VERSION

      If sEntry.Length > 5 Then
        PIC.Version = sEntry.Substring(5, 1)
      Else
        PIC.Version = "#"
      End If

      Dim sTmp As String

      sTmp = sEntry.Substring(3, 1)

      Select Case sTmp

        Case "R"

          PIC.Type = TypePIC.PICAutomate
          PIC.TypeLetter = "R"

        Case "T"

          PIC.Type = TypePIC.PICAutomate
          PIC.TypeLetter = "T"

        Case "A"

          PIC.Type = TypePIC.PICAfficheur
          PIC.TypeLetter = "A"

        Case "O"

          PIC.Type = TypePIC.PICOlitec
          PIC.TypeLetter = "O"

        Case "P"

          PIC.Type = TypePIC.PICPesee
          PIC.TypeLetter = "P"

        Case "D"

          PIC.Type = TypePIC.PICDaktil
          PIC.TypeLetter = "D"

      End Select

      ' ajout à la collection

      _CartesPIC.Add(PIC.Adresse, PIC)

      _Trans.OnNewPIC(New NewPICEventArgs(PIC))

    End If

    PIC = Nothing

  End Sub

  ''' <summary>
  ''' Trame is ByRef: the hybrid "Q" path removes its first character and the ";" characters, and
  ''' GetCarte returns the changed text. Hybride stays True on the board once set, so later frames
  ''' from it take the hybrid branch too. A non-"Q" reply shorter than 8 characters makes Substring
  ''' throw; the outer Catch reports this as an error event.
  ''' </summary>
  Private Sub DecodeCarte(ByRef Trame As String, _
                          ByVal PIC As CartePIC)

    Dim sTmpCarte As String = ""
    Dim strResult As String = Trame
    Dim Carte As String
    Dim DapCode As String

    Try
      ' Nettoyage de la trame
      If strResult.StartsWith("Q") Then
        strResult = "h" & strResult.Substring(1)
        PIC.Hybride = True
      Else
        ' On enleve le controle de fin
        strResult = strResult.Substring(0, 8)
      End If

      If strResult.Length >= 8 OrElse strResult.StartsWith("h") Then

        ' Spéciale

        If strResult.Substring(0, 1) = "S" Then

          LogTrans(String.Format("Spéciale Adr_{0} / Trame_{1}", PIC.Adresse, strResult))
          If strResult.Substring(1, 1) = "?" Then
            ' on veut une carte Télécommande, mais elle a renvoyée une carte colisubard
            Exit Sub
          Else
            Exit Sub
          End If

        ElseIf PIC.Hybride Then

          ' Carte Hybride wiegand

          LogTrans(String.Format("Hybride / Trame_{0} Carte_{1}", strResult, sTmpCarte))

          Dim nbTmp As Long = 0
          ' Example: reply "Q1234567;" becomes "h1234567;". Asc("h") = 104 is above 70, and
          ' Chr(104 − 23) = "Q", so the card is "1234567" and Trame becomes "1234567". A code of
          ' 70 or less, or text that parses as a Long, falls through to the common decoder below.
          If Not Long.TryParse(strResult, nbTmp) Then

            ' lecture 7 digit carte hybride N°carte+check
            Carte = Asc(strResult.Substring(0, 1))

            ' Carte holds the Asc result as a String, and the comparison with 70 is numeric.
            If Carte > 70 Then

              Carte = Chr(Carte - 23) ' deplacement du 8eme bit

              If Carte.Equals("Q") Then

                sTmpCarte = strResult.Substring(1).Replace(";", "")
                Trame = Trame.Substring(1).Replace(";", "")
                strResult = Trame

              Else

                sTmpCarte = Carte & strResult.Substring(1)

              End If

              _Trans.OnTrans(New TransEventArgs(PIC, Trame, strResult, sTmpCarte))

              Exit Sub

            End If

          End If

        ElseIf strResult.Substring(0, 3) = "FFF" Then

          ' Télécommande

          DapCode = strResult.Substring(3, 5)

          LogTrans(String.Format("Télécommande / Trame_{0}", strResult))

          Select Case DapCode

            Case "00008"
              _Trans.OnTrans(New TransEventArgs(PIC, Trame, TransEventArgs.Telecommand.Down))

            Case "00010"
              _Trans.OnTrans(New TransEventArgs(PIC, Trame, TransEventArgs.Telecommand.Up))

            Case "99999"
              _Trans.OnTrans(New TransEventArgs(PIC, Trame, TransEventArgs.Telecommand.None))

            Case "00000"

            Case "00001"

            Case "00002"

            Case "00003"

            Case "00004"

            Case "00005"

            Case "00006"

            Case "00007"

            Case "00009"

            Case Else
              _Trans.OnTrans(New TransEventArgs(PIC, Trame, strResult, strResult, TransEventArgs.Telecommand.Down))

          End Select

          Exit Sub

        End If

        ' "-2" from the decoder means a non-numeric card. Any other result goes on to
        ' normalisation.
        sTmpCarte = dc.DecodeCarte(strResult, _Codage)

        If sTmpCarte = "-2" Then
          LogTrans(String.Format("Carte lue non numérique / Trame_{0} Carte_{1}", Trame, sTmpCarte))
          _Trans.OnErreurTrans(New ErreurTransEventArgs(sTmpCarte, "Carte lue non numérique (" & strResult & " " & _Codage & ")"))
          Exit Sub
        End If

        Try
          ' Keeps the first 8 digits as a 3-digit and a 5-digit group, and folds the second group
          ' down by 65525 when it is larger. Example: "12365530" gives 123 and 65530 − 65525 = 5,
          ' so "12300005".
          If sTmpCarte.Length >= 8 Then

            Dim SecondGroup As Integer = sTmpCarte.Substring(3, 5)
            Dim FirstGroup As Integer = sTmpCarte.Substring(0, 3)

            If SecondGroup > 65525 Then SecondGroup = SecondGroup - 65525

            sTmpCarte = FirstGroup.ToString().PadLeft(3, "0") & SecondGroup.ToString().PadLeft(5, "0")

          End If

        Catch ex As Exception
          LogTrans(String.Format("DecodeCarteException {0} (-1) / Carte_{1}", ex.Message, sTmpCarte))
          _Trans.OnErreurTrans(New ErreurTransEventArgs("-1", ex.Message))
          Exit Sub
        End Try

      End If

      If sTmpCarte <> "" Then
        LogTrans(String.Format("Adr_{0} Trame_{1} Carte_{2} {3}", PIC.Adresse, Trame, sTmpCarte, _Codage))
        _Trans.OnTrans(New TransEventArgs(PIC, Trame, strResult, sTmpCarte))
      End If

    Catch ex As Exception
      LogTrans(String.Format("DecodeCarteException {0} / Trame_{1}", ex.Message, Trame))
      _Trans.OnErreurTrans(New ErreurTransEventArgs("DecodeCarte " & Trame, ex.Message))
    End Try

  End Sub

  ''' <summary>
  ''' Address 255 makes GetTrans collect replies for the whole _DureeAttenteFF window. Boards are
  ''' registered only if the Autoconfig code string is "Z", because GetTrans calls AddCartePIC only
  ''' when CF = "Z".
  ''' </summary>
  Private Function AutoConf() As String

    Return GetTrans(255, CFtoString(CF.Autoconfig))

  End Function

  ''' <summary>
  ''' Keys are reader addresses and values are the automate that owns them. A nonzero associated
  ''' address counts as True. When two automates claim the same reader, the later one in enumeration
  ''' wins. An automate with no associated reader maps to itself.
  ''' </summary>
  Private Function GetAdrLecteurs() As Hashtable

    Dim LectAssoc As Boolean
    Dim hsAdr As New Hashtable

    Dim PIC As CartePIC
    For Each PIC In _CartesPIC.Values

      If PIC.Type = TypePIC.PICAutomate AndAlso PIC.Etat = EtatPIC.Valide Then

        If PIC.LecteurAssocie2 Then

          If hsAdr.ContainsKey(PIC.LecteurAssocie2) Then
            ' Si le PIC existe deja, on le supprime
            hsAdr.Remove(PIC.LecteurAssocie2)
          End If
          hsAdr.Add(PIC.LecteurAssocie2, PIC.Adresse)
          LectAssoc = True

        End If

        If PIC.LecteurAssocie3 Then

          If hsAdr.ContainsKey(PIC.LecteurAssocie3) Then
            ' Si le PIC existe deja, on le supprime
            hsAdr.Remove(PIC.LecteurAssocie3)
          End If
          hsAdr.Add(PIC.LecteurAssocie3, PIC.Adresse)
          LectAssoc = True

        End If

        If Not LectAssoc Then

          If Not hsAdr.ContainsKey(PIC.Adresse) Then
            hsAdr.Add(PIC.Adresse, PIC.Adresse)
          End If

        End If

        LectAssoc = False

      End If

    Next

    Return hsAdr

  End Function

  ''' <summary>
  ''' Ignores Etat, so an out-of-service automate can be returned.
  ''' </summary>
  Public Function GetFirstLecteurPic() As CartePIC

    Dim PIC As CartePIC
    For Each PIC In _CartesPIC.Values

      If PIC.Type = TypePIC.PICAutomate Then
        Return PIC
      End If

    Next

    Return Nothing

  End Function

  ''' <summary>
  ''' Three bits that complete the five-bit light code into the eight-bit pattern Afficher sends.
  ''' </summary>
  Private Function GetBrillance(ByVal adr As Integer) As String

    ' ici sur la version PIC, la prise en compte de la brillance est integrée
    Return "001"

  End Function

  Private Function GetCodeVoyant(ByVal indicator As Voyant) As String

    ' positionnement du code voyant en fonction du cycle de fonctionnement

    Select Case indicator

      Case Voyant.Rouge
        Return "01011"

      Case Voyant.Vert
        Return "01101"

      Case Voyant.Aucun
        Return "01001"

      Case Else
        Return ""

    End Select

  End Function

  Private Function GetDureeAffichage(ByVal adr As Integer) As Integer

    Return 1

  End Function

  Private Function GetDureeBIP(ByVal adr As Integer) As Integer

    Return 500

  End Function

  ''' <summary>
  ''' Nothing for an Integer is 0, so address 0 gives "0" and any other address gives "2" when
  ''' appended to a function code.
  ''' </summary>
  Private Function GetDureeOuverture(ByVal adr As Integer) As Integer

    Select Case adr

      Case 0
        Return Nothing

      Case Else
        Return 2

    End Select

  End Function

  Private Function GetTrans(ByVal adr As Integer, ByVal CF As String) As String

    Return GetTrans(adr, CF, "")

  End Function

  ''' <summary>
  ''' Returns the payload text or a status: "0" for no data, busy or address 0; "-1" exception; "-2"
  ''' no reply; "-3" 80 or more characters; "-4" STX or ETX missing; "-6" NAK; "-7" more STX than
  ''' ETX; "-9" write failure. A "0" can mean any of these no-data cases, and the caller cannot tell
  ''' them apart.
  ''' </summary>
  Private Function GetTrans(ByVal adr As Integer, ByVal CF As String, ByVal msg As String) As String

    Dim cntSurvey As Long
    Dim End_FifoSurvey As Boolean

    If adr = 0 OrElse _transEnCours Then Return "0"

    Dim strTX As String
    Dim intETX As Integer, intRX As Integer
    Dim strPIC As String = ""
    Dim strSurvey As String
    Dim strRX As String
    Dim strReadCart As String = ""

    _transEnCours = True

    Try

      strPIC = ConvertBase10To16(adr, 2)

      ' Si l' adresse est 255(=FF),on lance le cycle FIFO
      g_bCycleFF = False
      ' In FIFO mode the loop gathers every frame until the deadline instead of stopping at the
      ' first one.
      If adr = 255 Then
        g_bCycleFF = True
        cntSurvey = System.Environment.TickCount + _DureeAttenteFF
      End If

      ' transmission trame TX
      Try
        ' The 30 ms pause gives the board time to start answering before the first read.
        strTX = STX & strPIC & CF & msg & ETX
        _ComPIC.Write(strTX)

        _fTrans.TraceDataTX(adr & "," & strTX)
        Threading.Thread.Sleep(30)
      Catch exp As Exception
        LogTrans(String.Format("-9 Port COM non valide / {0}", exp.Message))
        _Trans.OnErreurTrans(New ErreurTransEventArgs("-9", "Port COM non valide"))
        _transEnCours = False
        Return "-9"
      End Try

      ' reception trame RX, uniquement si la commande n'est pas "S"
      If CF = "S" Then
        _transEnCours = False
        Return "0"
      End If

      ' Repeats the read when the reply came from another address, until a frame from the polled
      ' address arrives or FIFO mode accepts any frame.
      Do

        ' raz compteurs
        g_iNbCar = 0
        g_iNbETX = 0
        g_iNbSTX = 0
        g_iNbNACK = 0
        _PasDeReponse = False

        g_sMessRx = ""

        ' Outside FIFO, the wait ends on a complete frame, a NAK or an empty read. In FIFO only
        ' the deadline ends it, since frames go to g_sMessRxTmp. End_FifoSurvey is not reset
        ' between Do iterations, so once set, later iterations skip the wait.
        While g_sMessRx = "" And Not End_FifoSurvey And g_iNbNACK = 0

          Try

            If _ComPIC.Read(1) <> -1 Then
              ReceiveCOM(_ComPIC.InputStreamString)

            Else

              ' on arrete l'attente si l'on est pas dans le cycle FIFO
              If Not g_bCycleFF Then
                End_FifoSurvey = True
              End If

            End If

          Catch exp As Exception
            LogTrans(String.Format("GetTrans1 / {0}", exp.Message))
            Console.WriteLine("GetTrans1 : " & exp.Message)
            ' A failed read ends the wait like a missing reply, outside the FIFO cycle.
            If Not g_bCycleFF Then End_FifoSurvey = True

          End Try

          ' Durée maximal d'une survey
          If g_bCycleFF AndAlso (System.Environment.TickCount > cntSurvey) Then

            g_sMessRx = g_sMessRxTmp
            g_sMessRxTmp = ""
            If g_sMessRx = "" Then
              LogTrans(String.Format("Buffer vide Adr_{0}", adr.ToString))
              _transEnCours = False
              Return "0"
            End If

          End If

        End While

        _fTrans.TraceDataRX(g_sMessRx)

        Try
          If _fTrans.Visible Then _fTrans.ChangeEtatPIC(adr)
        Catch exp As Exception
          LogTrans(String.Format("GetTrans2 / {0}", exp.Message))
        End Try

        ' Outside FIFO, the checks run in a fixed order. Example: bytes arrived with one STX and
        ' no ETX, so the count test for -2 fails and -4 "ETX manquant" is returned.
        If End_FifoSurvey OrElse g_iNbNACK Then

          ' Cas ou il n'y a aucune réponse, ou quelle est tronquée, ou qu'un NACK
          ' a été recu

          If g_bCycleFF = False Then

            If g_iNbCar = 0 OrElse (g_iNbETX = 0 And g_iNbSTX = 0) Then
              LogTrans(String.Format("-2 Pas de réponse Adr_{0}", adr.ToString))
              _PasDeReponse = True
              _Trans.OnErreurTrans(New ErreurTransEventArgs("-2", "Pas de réponse PIC " & adr.ToString))
              _transEnCours = False
              Return "-2"
            End If

            If (g_iNbNACK AndAlso g_bCycleFF = False) Then
              LogTrans(String.Format("-6 Reçu NACK Adr_{0}", adr.ToString))
              _Trans.OnErreurTrans(New ErreurTransEventArgs("-6", "Reçu NACK PIC " & adr))
              _transEnCours = False
              Return "-6"
            End If

            ' The bus reset runs with _transEnCours still set; see RazCIB.
            If g_iNbCar >= 80 Then
              LogTrans(String.Format("-3 Buffer plein Adr_{0}", adr.ToString))
              RazCIB()
              _Trans.OnErreurTrans(New ErreurTransEventArgs("-3", "Buffer plein" & adr))
              _transEnCours = False
              Return "-3"
            End If

            If g_iNbETX > 0 And g_iNbSTX = 0 Then
              LogTrans(String.Format("-4 STX manquant Adr_{0}", adr.ToString))
              _Trans.OnErreurTrans(New ErreurTransEventArgs("-4", "STX manquant PIC " & adr))
              _transEnCours = False
              Return "-4"

            ElseIf g_iNbETX = 0 And g_iNbSTX > 0 Then
              LogTrans(String.Format("-4 ETX manquant Adr_{0}", adr.ToString))
              _Trans.OnErreurTrans(New ErreurTransEventArgs("-4", "ETX manquant PIC " & adr))
              _transEnCours = False
              Return "-4"

            ElseIf g_iNbSTX > g_iNbETX Then
              LogTrans(String.Format("-7 Trop de STX Adr_{0}", adr.ToString))
              _Trans.OnErreurTrans(New ErreurTransEventArgs("-7", "Trop de STX PIC " & adr))
              _transEnCours = False
              Return "-7"
            End If

          End If

        End If

        ' InStr is 1-based, so Substring(intRX) starts just after STX. Example: STX + "0AY1234" +
        ' ETX gives intRX 1 and intETX 9, so the letter is "Y" and the body is Substring(1, 7) =
        ' "0AY1234". Each pass drops text up to and including ETX, so with several frames the last
        ' one handled decides strReadCart.
        If g_sMessRx = "" Then
          _transEnCours = False
          Return "0"

        Else
          ' Gestion de plusieurs reponses d'un pic
          ' on commence par lire le dernier message envoye, puis...
          strRX = g_sMessRx

          intRX = -1
          While intRX <> 0

            intRX = InStr(strRX, STX)
            intETX = InStr(strRX, ETX)
            If intRX <> 0 Then

              ' On cherche ou est positionne STX
              strSurvey = strRX.Substring(intRX + 2, 1)

              Select Case strSurvey

                Case "Y", "S"

                  strReadCart = strRX.Substring(intRX, intETX - intRX - 1)

                  ' When the first frame has another address, the next frame in the buffer is used
                  ' instead.
                  If strReadCart.Substring(0, 2) <> strPIC Then
                    strRX = strRX.Substring(intRX)
                    intRX = InStr(strRX, STX)
                    intETX = InStr(strRX, ETX)
                  End If

                  strReadCart = strRX.Substring(intRX, intETX - intRX - 1) & ";"

                Case "Z"

                  ' On verifie que types des PICs connectes
                  If CF = "Z" Then

                    ' Le type des PICs vient d'etre recu.
                    strReadCart = Mid(strRX, intRX + 1, 6)
                    AddCartePIC(strReadCart)
                  End If

                Case "W"

                  strReadCart = strRX.Substring(intRX, intETX - intRX - 1)

                Case Else

                  ' Sinon on prend la derniere ligne reçue
                  Dim iPos As Integer = 0
                  ' iPos > 0 needs the address to appear after the first character. Three
                  ' characters plus ";" are kept, and the frame loop ends there.
                  iPos = InStr(strRX, strPIC) - 1

                  If iPos > 0 Then
                    strReadCart = strRX.Substring(iPos, 3) & ";"
                    Exit While

                  Else
                    ' on arrete la boucle pour ne pas avoir sur la sortie standart
                    _transEnCours = False
                    Return "0"
                  End If

              End Select

            End If

            strRX = strRX.Substring(intETX)

          End While

        End If

        If strReadCart = "" Then
          _transEnCours = False
          Return "0"

        End If

        If g_bCycleFF Then Exit Do

        ' Compares the first two body characters with the address text that was sent.
        If strReadCart.Substring(0, 2) = strPIC Then Exit Do

        LogTrans(String.Format("Désordre Adr_{0} / {1}", adr.ToString, strReadCart))
        _fTrans.TraceDataTX(" désordre, " & adr & "/" & strReadCart)
        _Trans.OnErreurTrans(New ErreurTransEventArgs("", "Adresse de la réponse différente de l'adresse interrogée"))

      Loop

      If g_bCycleFF Then
        _transEnCours = False
        Return AlphaNumericOnly(strReadCart, ";?")
      End If

      'lecture adresse carte et test avec l'adresse interrogee
      ' ATTENTION !!! Des lecteurs renvoient une adresse 255 sur la
      ' confirmation lecteur
      If ConvertBase16To10(strPIC) >= 70 AndAlso ConvertBase16To10(strPIC) <= 77 Then

        LogTrans(String.Format("DAP Adr_{0} / {1}", adr.ToString, strReadCart))
        _transEnCours = False
        Return strReadCart

      ElseIf strReadCart.Substring(2, 1) = "S" Then
        _transEnCours = False
        Return AlphaNumericOnly(strReadCart.Substring(2), ";?")
      Else
        _transEnCours = False
        Return AlphaNumericOnly(strReadCart.Substring(3), ";")
      End If

    Catch exp As Exception
      LogTrans(String.Format("-1 GetTransException Adr_{0} / {1}", adr.ToString, exp.Message))
      _Trans.OnErreurTrans(New ErreurTransEventArgs("-1", exp.Message & vbNewLine & " PIC " & adr))
      _transEnCours = False
      Return "-1"

    End Try

  End Function

  Private Function Interroger(ByVal adr As Integer) As String

    If adr = 0 Then Return ""

    Return GetTrans(adr, CFtoString(CF.Interroger), "")

  End Function

  Private Sub LogTrans(ByVal txt As String)

    If _Log Then Convertion.LogTrans(txt)

  End Sub

  ''' <summary>
  ''' Six polls per valid automate, with replies thrown away, to drain answers still queued on the
  ''' bus.
  ''' </summary>
  Private Sub Purger()

    Dim PIC As CartePIC
    For Each PIC In _CartesPIC.Values

      If PIC.Etat = EtatPIC.Valide AndAlso PIC.Type = TypePIC.PICAutomate AndAlso PIC.Adresse > 0 Then

        For i As Integer = 1 To 6

          GetTrans(PIC.Adresse, CFtoString(CF.Interroger))

        Next

      End If

    Next

  End Sub

  ''' <summary>
  ''' Takes each byte read by GetTrans. Bytes before an STX stay in sBuffRx and end up in front of
  ''' the frame, and GetTrans finds the frame start with InStr. An ETX completes a frame only if an
  ''' STX was counted in this attempt. Every byte received, of any kind, is answered with one ACK
  ''' write.
  ''' </summary>
  Private Sub ReceiveCOM(ByVal sCarRx As String)

    If sCarRx = "" Then Exit Sub

    ' On incrémente le compteur de caractère lu
    Select Case sCarRx

      Case STX ' Debut de trame
        g_iNbCar = g_iNbCar + 1

      Case ETX ' Fin de trame
        g_iNbCar = g_iNbCar + 1

      Case Else
        g_iNbCar = g_iNbCar + 1

    End Select

    Select Case sCarRx

      Case STX ' Debut de trame

        g_iNbSTX = g_iNbSTX + 1
        sBuffRx = sBuffRx & sCarRx

      Case ETX ' Fin de trame

        g_iNbETX = g_iNbETX + 1

        If g_iNbSTX Then
          If g_bCycleFF Then
            g_sMessRxTmp = g_sMessRxTmp & sBuffRx & sCarRx
            sBuffRx = ""
          Else
            g_sMessRx = sBuffRx & sCarRx
            sBuffRx = ""
          End If
        End If

      Case ACK

        sBuffRx = sBuffRx & sCarRx

      Case NAK

        ' PIC Carte en Erreur
        sBuffRx = sBuffRx & sCarRx
        ' NAKs are not counted in FIFO mode, so they do not end the collection window.
        If Not g_bCycleFF Then
          g_iNbNACK = g_iNbNACK + 1
        End If

      Case Else

        'si le premier caractère reçu n' est pas STX, la trame est traitée
        'comme un déclencheur local et est transmise telle quelle à la GTB

        sBuffRx = sBuffRx & sCarRx

    End Select

    ' gestion du cyclage de l'entree lecteur
    _ComPIC.Write(ACK)

  End Sub

#End Region

#Region " GetCartes "

  ''' <summary>
  ''' One polling pass. For an out-of-service board, ScutOutPeriode counts passes; on the 100th it
  ''' becomes Valide again and is polled in that same pass. Each missed reply adds to
  ''' CompteurErreur, and the third one marks the board out of service and restarts the count. A
  ''' card frame from an automate board is decoded and returned at once, so later boards wait for
  ''' the next pass.
  ''' </summary>
  Friend Function GetCarte() As String

    Dim sResult As String = ""

    If _Occupe Then
      _LiaisonOk = True
      Return ""
    Else
      _ListePicHS = ""
      _LiaisonOk = False
      _LastAdresseRecu = 0
    End If

    Dim PIC As CartePIC
    For Each PIC In _CartesPIC.Values

      sResult = ""
      If PIC.Etat = EtatPIC.HorsService Then

        PIC.ScutOutPeriode += 1

        _ListePicHS &= "" & PIC.Adresse & ". "
        If PIC.ScutOutPeriode = 100 Then
          PIC.ScutOutPeriode = 0
          PIC.Etat = EtatPIC.Valide
        End If

      End If

      If PIC.Etat = EtatPIC.Valide Then

        If PIC.Type = TypePIC.PICAutomate OrElse PIC.Type = TypePIC.PICOlitec OrElse PIC.Type = TypePIC.PICDaktil Then

          sResult = Interroger(PIC.Adresse)

          ' A COM write failure ends the pass at once and is reported as a transaction.
          If sResult = "-9" Then
            _LiaisonOk = False
            _Trans.OnTrans(New TransEventArgs(PIC, sResult))
            Return sResult
          End If

          If _PasDeReponse = True Then
            PIC.CompteurErreur += 1

            If PIC.CompteurErreur = 3 Then
              PIC.CompteurErreur = 0
              PIC.Etat = EtatPIC.HorsService
            End If

          Else

            ' Error strings such as "-6" are three characters or fewer, so they land in the Else
            ' branch below.
            If Len(sResult) > 3 Then

              _LastAdresseRecu = PIC.Adresse
              _LiaisonOk = True

              If PIC.Adresse >= 70 AndAlso PIC.Adresse <= 77 Then

                ' Il s'agit d'une trame DAP
                _Trans.OnEtatDAP(New EtatDAPEventArgs(PIC.Adresse, sResult))

              Else

                DecodeCarte(sResult, PIC)
                Return sResult

              End If

            Else

              _LiaisonOk = True

            End If

          End If

        ElseIf PIC.Type = TypePIC.PICAfficheur Then

          ' The counter runs 1, 2 … 101, then goes back to 1. A display board is therefore polled
          ' once every 101 passes.
          If PIC.CycleInterrogation > 100 Then PIC.CycleInterrogation = 0

          PIC.CycleInterrogation += 1

          If PIC.CycleInterrogation = 1 Then

            sResult = Interroger(PIC.Adresse)

            If _PasDeReponse = True Then

              PIC.CompteurErreur += 1
              If PIC.CompteurErreur = 3 Then
                PIC.CompteurErreur = 0
                PIC.Etat = EtatPIC.HorsService
              End If

            Else
              _LiaisonOk = True
            End If

          End If

        End If

      End If

      ' Reached only by replies that were not returned above, such as address 70–77 frames and
      ' display-board replies; they are raised raw when at least 8 characters long.
      If sResult.Length >= 8 Then
        LogTrans(String.Format("Adr_{0} Trame_{1}", PIC.Adresse, sResult))
        _Trans.OnTrans(New TransEventArgs(PIC, sResult))
      End If

    Next

    Return ""

  End Function

  Friend Sub GetCartesAutoConf()

    If _IsOpen Then

      ' The dictionary is emptied before the poll, so boards that do not answer during the window
      ' are dropped.
      _CartesPIC.Clear()

      AutoConf()

    Else
      _Trans.OnErreurTrans(New ErreurTransEventArgs("", "Port COM fermé"))
    End If

  End Sub

  Friend Sub ShowTrans()

    ' Gives the window the current dictionary so it can list the boards.
    _fTrans.Init(_CartesPIC)

    _fTrans.Show()

  End Sub

#End Region

End Class
