' Builds display, Bluetooth and ticket-printer commands for boards identified by an integer
' address, and sends each one through GetTrans with the Afficher command code. The main display
' routine does four things: it turns the indicator plus brightness, or the standby flag, into one
' status character; it picks a counter field; it strips accents and pads the text; and it sends
' one frame per non-empty line, or a single combined frame for biometric displays. The shorter
' overloads only fill in defaults, and the broadcast and test routines walk CartesPIC and call
' them. The Bluetooth routines join host id, message and indicator with vertical tabs within 30
' characters. The printing routines assemble printer control strings from a Hashtable of fields.
#Region "Imports"

Imports System.IO.Ports
Imports System.Text
Imports VELRELIA.Conversion
Imports VELRELIA.[Global]
Imports VELRELIA.[Global].Variables
Imports Microsoft.Win32
Imports VELRELIA.Ressources

#End Region

#Region "Namespace PIC"
#Region "Class frmTransPic"
Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

#Region "Variables"

#End Region

#Region "Afficheur : Méthodes"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Affiche un message sur une ligne, à une adresse donnée
    ''' </summary>
    ''' <param name="adr"></param>
    ''' <param name="ligne1"></param>
    ''' <param name="ligne2"></param>
    ''' <param name="indicator">Couleur du voyant </param>
    ''' <param name="Compteur"></param>
    ''' <param name="defiler"></param>
    ''' <param name="Duree"></param>
    ''' <param name="ModeVeille"></param>
    ''' <remarks></remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub Afficher___Obsolete___Utiliser___Trans_Afficher(ByVal adr As Integer, ByVal ligne1 As String, ByVal ligne2 As String, ByVal indicator As Voyant, ByVal Compteur As Integer, ByVal defiler As Defilement, ByVal Duree As Integer, ByVal ModeVeille As Boolean)

        ' Address zero is treated as no board, so nothing is sent.
        If adr = 0 Then Exit Sub

        Dim Veille As String
        ' The duration travels as hexadecimal text; the biometric branch recomputes it from the
        ' doubled value.
        Dim DureeHexa As String = Convert.ToHex(Duree)

        If Not ModeVeille Then
            ' In normal mode the status bits are the indicator code followed by the board's
            ' brightness bits, joined as one binary string.
            Veille = GetCodeVoyant(indicator) & _
                     GetBrillance(adr)
        Else
            ' Standby replaces indicator and brightness with a fixed bit pattern.
            Veille = "01001001"
        End If

        ' The binary string becomes a decimal number and then a single character, so the status
        ' always takes exactly one character of the frame.
        Veille = Convert.Base2To10(Veille)

        Veille = ChrW(Veille)

        Dim strCompteur As String = "0"

        'Si todo est en effect, on ne comptera jamais le teps d'affichage (on pourrait mais on n'utilise pas cette fonctionnalité dans nos applications)
        'Alors on parametre le compteur qui ne sera jamais atteint pour eviter la réécriture d'une nouvelle commande
        If defiler = Defilement.Defiler Then
            strCompteur = "A"
        End If

        ' A positive Compteur overrides both "0" and "A" and is written as its decimal text, so
        ' Compteur 1 with scrolling still sends "1".
        If Compteur > 0 Then
            strCompteur = Compteur
        End If

        ' Biometric displays get one frame holding both lines, with no status or counter field.
        If IsAfficheurBiometrie(adr) Then

            ' Only the three listed casings are swapped; any other casing of the word is left
            ' unchanged.
            ligne1 = ligne1.Replace("carte", "main").Replace("CARTE", "MAIN").Replace("Carte", "Main")
            ligne2 = ligne2.Replace("carte", "main").Replace("CARTE", "MAIN").Replace("Carte", "Main")

            ' With Duree 5 this sends the hex form of 10 instead of 5.
            DureeHexa = Convert.ToHex(Duree * 2)
            ligne1 = Convert.SansAccent(ligne1)
            ' Each line is padded or cut to exactly 16 characters, so the second line always
            ' starts at a fixed offset after the duration.
            ligne1 = LSet(ligne1, 16)
            ligne2 = Convert.SansAccent(ligne2)
            ligne2 = LSet(ligne2, 16)

            GetTrans(adr, CFtoString(CF.Afficher), DureeHexa & ligne1 & ligne2, False)
        Else
            ' An empty line is skipped entirely, so a caller can update only the bottom row by
            ' passing "" as ligne1.
            If ligne1 <> "" Then
                ligne1 = Convert.SansAccent(ligne1)
                ' Only static text is padded or cut to 20 characters; scrolling text is sent at
                ' full length.
                If defiler = Defilement.Statique Then
                    ligne1 = LSet(ligne1, 20)
                End If
                ' Top-line frame: "H", hex duration, status character, counter, then the text.
                GetTrans(adr, CFtoString(CF.Afficher), "H" & DureeHexa & Veille & strCompteur & ligne1, False)
            End If

            If ligne2 <> "" Then
                ligne2 = Convert.SansAccent(ligne2)
                If defiler = Defilement.Statique Then
                    ligne2 = LSet(ligne2, 20)
                End If

                'Si une carte est insérée sur l'afficheur, un compteur existe désormais sur la ligne L
                'Donc on la force à 0 pour eviter la reécriture. Voir plus haut pour ligne H
                If strCompteur = "1" Then strCompteur = "0"

                ' Bottom-line frame uses the same layout with "L", after the counter reset above.
                GetTrans(adr, CFtoString(CF.Afficher), "L" & DureeHexa & Veille & strCompteur & ligne2, False)
            End If
        End If
    End Sub

    Public Sub Afficher___Obsolete___Utiliser___Trans_Afficher(ByVal adr As Integer, ByVal ligne1 As String, ByVal ligne2 As String)

        If adr = 0 Then Exit Sub

        ' Defaults are no indicator, no counter, static text, the board's own display duration and
        ' no standby.
        Afficher___Obsolete___Utiliser___Trans_Afficher(adr, ligne1, ligne2, Voyant.Aucun, 0, Defilement.Statique, GetDureeAffichage(adr), False)

    End Sub

    Public Sub Afficher___Obsolete___Utiliser___Trans_Afficher(ByVal adr As Integer, ByVal ligne1 As String, ByVal ligne2 As String, ByVal indicator As Voyant)

        If adr = 0 Then Exit Sub

        Dim Compteur As Integer

        ' A green indicator sets the counter to 1; the main routine keeps it on the H frame and
        ' resets it to "0" on the L frame.
        If indicator = Voyant.Vert Then
            Compteur = 1
        End If

        Afficher___Obsolete___Utiliser___Trans_Afficher(adr, ligne1, ligne2, indicator, Compteur, Defilement.Statique, GetDureeAffichage(adr), False)
    End Sub

    Public Sub Afficher___Obsolete___Utiliser___Trans_Afficher(ByVal adr As Integer, ByVal ligne1 As String, ByVal ligne2 As String, ByVal defiler As Defilement, ByVal veille As Boolean)
        If adr = 0 Then Exit Sub
        ' The Boolean is forwarded as the standby flag, which replaces the indicator and
        ' brightness status.
        Afficher___Obsolete___Utiliser___Trans_Afficher(adr, ligne1, ligne2, Voyant.Aucun, 0, defiler, GetDureeAffichage(adr), veille)
    End Sub

    Public Sub Afficher___Obsolete___Utiliser___Trans_Afficher(ByVal adr As Integer, ByVal ligne1 As String, ByVal ligne2 As String, ByVal Duree As Integer)
        If adr = 0 Then Exit Sub
        ' Same defaults as the three-argument overload except that the duration is given by the
        ' caller.
        Afficher___Obsolete___Utiliser___Trans_Afficher(adr, ligne1, ligne2, Voyant.Aucun, 0, Defilement.Statique, Duree, False)
    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Affiche un message sur toutes les cartes de l'application
    ''' </summary>
    ''' <param name="ligne1">Ligne du haut de l'afficheur</param>
    ''' <param name="ligne2">Ligne du bas de l'afficheur</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub AfficherPartout(ByVal ligne1 As String, ByVal ligne2 As String)

        ' Targets boards of display type, plus hybrid boards whose own address equals their
        ' Afficheur field; there is no zero check here, but the main routine drops address 0.
        For Each PIC In CartesPIC.Values
            If PIC.Type = CartePIC.TypePIC.Afficheur OrElse (PIC.Hybride AndAlso PIC.Adresse = PIC.Afficheur) Then
                Afficher___Obsolete___Utiliser___Trans_Afficher(PIC.Adresse, ligne1, ligne2)
            End If
        Next

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Affiche un message sur toutes les cartes de l'application
    ''' </summary>
    ''' <param name="ligne1">Ligne du haut de l'afficheur</param>
    ''' <param name="ligne2">Ligne du bas de l'afficheur</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub AfficherPartout(ByVal ligne1 As String, ByVal ligne2 As String, ByVal duree As Integer)

        For Each PIC In CartesPIC.Values
            If PIC.Type = CartePIC.TypePIC.Afficheur OrElse (PIC.Hybride AndAlso PIC.Adresse = PIC.Afficheur) Then
                ' Same selection as the overload above, with the duration passed straight through.
                Afficher___Obsolete___Utiliser___Trans_Afficher(PIC.Adresse, ligne1, ligne2, Voyant.Aucun, 0, Defilement.Statique, duree, False)
            End If
        Next

    End Sub

#End Region

#Region "Afficheur : Tests"

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Créer une animation de test de l'afficheur (scrollbar),
    ''' à toutes les adresses identifiées dans le programme
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub TesterAfficheur()

        For Each PIC In CartesPIC.Values
            ' Unlike AfficherPartout, hybrid boards are not included in the test.
            If PIC.Type = CartePIC.TypePIC.Afficheur Then TesterAfficheur(PIC.Adresse)
        Next

    End Sub

    ''' -----------------------------------------------------------------------------
    ''' <summary>
    ''' Créer une animation de test de l'afficheur (scrollbar)
    ''' </summary>
    ''' <param name="adr">Adresse de la carte à interroger</param>
    ''' <remarks>
    ''' </remarks>
    ''' -----------------------------------------------------------------------------
    Public Sub TesterAfficheur(ByVal adr As Integer)
        If adr = 0 Then Exit Sub

        ' A blank frame with the red indicator comes first, then twenty copies of the character
        ' with code 20 on each line with green, which also sets the counter to 1.
        Afficher___Obsolete___Utiliser___Trans_Afficher(adr, " ", " ", Voyant.Rouge)
        Afficher___Obsolete___Utiliser___Trans_Afficher(adr, StrDup(20, ChrW(20)), StrDup(20, ChrW(20)), Voyant.Vert)

    End Sub

#End Region

#Region "Bluetooth : Methods"

    Public Sub BluetoothDirect(ByVal adr As Integer, ByVal sMessage As String)
        If adr = 0 Then Exit Sub

        ' The raw message is sent with no field layout, cut to its first 30 characters.
        If sMessage.Length > 30 Then sMessage = sMessage.Substring(0, 30)

        GetTrans(adr, CFtoString(CF.Afficher), sMessage, False)
    End Sub

    Public Sub BluetoothDirect(ByVal LecteurPic As CartePIC, ByVal sMessage As String)

        ' A reader with type letter "B" receives the message itself; otherwise it goes to every
        ' "B" reader whose address matches LecteurAssocie2 or LecteurAssocie3. This overload has
        ' no zero-address check.
        If LecteurPic.TypeLetter = "B" Then
            GetTrans(LecteurPic.Adresse, CFtoString(CF.Afficher), sMessage, False)
        Else
            For Each PIC In _CartesPIC.Values
                If PIC.Type = CartePIC.TypePIC.Lecteur AndAlso PIC.TypeLetter = "B" Then
                    If PIC.Adresse = LecteurPic.LecteurAssocie2 OrElse PIC.Adresse = LecteurPic.LecteurAssocie3 Then
                        GetTrans(PIC.Adresse, CFtoString(CF.Afficher), sMessage, False)
                    End If
                End If
            Next
        End If

    End Sub

    Public Sub Bluetooth(ByVal adr As Integer, ByVal sMessage As String, ByVal indicator As Voyant)
        ' Host id 0 is used when the caller gives none.
        Bluetooth(adr, 0, sMessage, indicator)
    End Sub

    Public Sub Bluetooth(ByVal adr As Integer, ByVal HoteId As Integer, ByVal sMessage As String, ByVal indicator As Voyant)

        If adr = 0 Then Exit Sub

        ' Concatenating the Voyant enum writes its numeric value, not its name.
        Dim str As String = HoteId & vbVerticalTab & sMessage & vbVerticalTab & indicator

        ' An over-long frame is trimmed only in the message, by the excess. Host 0, a 30-character
        ' message and indicator 1 give 34 characters, so the message is cut to 26 and the frame is
        ' exactly 30.
        If str.Length > 30 Then str = HoteId & vbVerticalTab & sMessage.Substring(0, sMessage.Length - (str.Length - 30)) & vbVerticalTab & indicator
        GetTrans(adr, CFtoString(CF.Afficher), str, False)
    End Sub

    Public Sub Bluetooth(ByVal LecteurPic As CartePIC, ByVal sMessage As String, ByVal indicator As Voyant)
        Bluetooth(LecteurPic, 0, sMessage, indicator)
    End Sub

    Public Sub Bluetooth(ByVal LecteurPic As CartePIC, ByVal HoteId As Integer, ByVal sMessage As String, ByVal indicator As Voyant)

        ' The frame is built and trimmed once, before routing, so every target receives the same
        ' text.
        Dim str As String = HoteId & vbVerticalTab & sMessage & vbVerticalTab & indicator

        If str.Length > 30 Then str = HoteId & vbVerticalTab & sMessage.Substring(0, sMessage.Length - (str.Length - 30)) & vbVerticalTab & indicator

        If LecteurPic.TypeLetter = "B" Then
            GetTrans(LecteurPic.Adresse, CFtoString(CF.Afficher), str, False)
        Else
            For Each PIC In _CartesPIC.Values
                If PIC.Type = CartePIC.TypePIC.Lecteur AndAlso PIC.TypeLetter = "B" Then
                    If PIC.Adresse = LecteurPic.LecteurAssocie2 OrElse PIC.Adresse = LecteurPic.LecteurAssocie3 Then
                        GetTrans(PIC.Adresse, CFtoString(CF.Afficher), str, False)
                    End If
                End If
            Next
        End If

    End Sub

#End Region

#Region "Bluetooth : Tests"
    Public Sub TesterBluetooth(ByVal adr As Integer)
        If adr = 0 Then Exit Sub

        ' Mirrors the display test, but through the Bluetooth frame format.
        Bluetooth(adr, " ", Voyant.Rouge)
        Bluetooth(adr, StrDup(20, ChrW(20)), Voyant.Vert)
    End Sub
#End Region

#Region "Imprimante IPR : Méthodes"

    Public Sub ImprimerTicketCarteInconnue(ByVal adr As Integer, ByVal champs As Hashtable)

        ' The ticket always goes to the printer registered for ParkingLocal, whatever the calling
        ' application.
        If Printers.Count = 0 Then Exit Sub
        If Printers(Appli.ParkingLocal) Is Nothing Then Exit Sub

        Dim Prt(20) As String
        Dim txt As String
        Dim str As String

        txt = (DateTime.Now.ToShortDateString & " " & DateTime.Now.ToShortTimeString)
        ' The first segment starts with the printer's Init sequence, followed by the date and time
        ' in double size and red.
        Prt(0) = CType(Printers(Appli.ParkingLocal), Printer).Init & Printers(Appli.ParkingLocal).PreparerLigne(txt, Printer.FontStyle.Normal, Printer.FontTaille.Double, Printer.FontCouleur.Rouge)

        txt = champs(ChampsUtilsTicket.Usage) & "  " & DateTime.Now.ToLongTimeString & "        BORNE " & champs(ChampsUtilsTicket.BornePassage)
        Prt(1) = Printers(Appli.ParkingLocal).PreparerLigne(txt, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)

        txt = ""
        ' An empty line is still prepared, giving a blank row on the ticket.
        Prt(2) = Printers(Appli.ParkingLocal).PreparerLigne(txt, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)

        txt = "CARTE INCONNUE : " & champs(ChampsUtilsTicket.Carte1)
        Prt(3) = Printers(Appli.ParkingLocal).PreparerLigne(txt, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge)

        ' The full paper cut must come last so the whole ticket is printed before cutting.
        Prt(4) = Printers(Appli.ParkingLocal).PreparerCoupure(Printer.CoupurePapier.Total)

        str = Prt(0) & Prt(1) & Prt(2) & Prt(3) & Prt(4)

        ' When the container is ParkingLocal and iSelfImpPortCom is positive, the single-argument
        ' ImprimerTicket is used; otherwise the text goes to the printer through board adr.
        If _AppliConteneur = Appli.ParkingLocal AndAlso ConfigIPK.Value("iSelfImpPortCom", 0) > 0 Then
            ImprimerTicket(str)
        Else
            ImprimerTicket(adr, CType(Printers(Appli.ParkingLocal), Printer), str)
        End If

    End Sub

    Public Sub ImprimerCarteJetable(ByVal adr As Integer, ByVal champs As Hashtable)
        If Printers.Count = 0 Then Exit Sub
        ' Unlike the unknown-card ticket, this uses the printer of the container application.
        If Printers(_AppliConteneur) Is Nothing Then Exit Sub

        Dim txt As String
        Dim str As New Text.StringBuilder

        Dim n As String = ""
        Dim p As Printer = CType(Printers(_AppliConteneur), Printer)

        str.Append(p.Init)
        str.Append(p.SetAlignement(Printer.Alignement.Centrer))

        ' A TG2460 whose Extension is not "H" gets two leading line feeds before the date.
        If TypeOf p Is TG2460 AndAlso CType(p, TG2460).Extension <> "H" Then n = vbLf & vbLf

        txt = n & DateTime.Now.ToShortDateString & " " & DateTime.Now.ToShortTimeString & vbLf
        str.Append(p.PreparerLigne(txt, Printer.FontStyle.Normal, Printer.FontTaille.Double, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        txt = champs(ChampsUtilsTicket.Titre) & vbLf
        txt = txt & StrDup(30, "-")
        str.Append(p.PreparerLigne(txt, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))
        ' The name, division and regime block is printed only when Nom is not empty.
        If champs(ChampsUtilsTicket.Nom) <> "" Then
            txt = champs(ChampsUtilsTicket.Nom) & " " & _
                champs(ChampsUtilsTicket.Prenom)
            str.Append(p.PreparerLigne(txt, Printer.FontStyle.Gras, Printer.FontTaille.Double, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

            txt = champs(ChampsUtilsTicket.Division) & " - " & champs(ChampsUtilsTicket.Regime) & vbLf
            txt = txt & StrDup(30, "-") & vbLf
            str.Append(p.PreparerLigne(txt, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))
        End If

        ' An empty Tarif still appends a prepared empty line, keeping the layout the same.
        txt = IIf(champs(ChampsUtilsTicket.Tarif) = "", "", "Valeur: " & champs(ChampsUtilsTicket.Tarif) & " " & champs(ChampsUtilsTicket.Monnaie))
        str.Append(p.PreparerLigne(txt, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        ' The barcode encodes Carte1, and Carte2 is printed as text beneath it.
        str.Append(p.CodeBarre(champs(ChampsUtilsTicket.Carte1).ToString))

        txt = vbLf & champs(ChampsUtilsTicket.Carte2)
        str.Append(p.PreparerLigne(txt, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        ' Left alignment is restored after the centered body, just before the cut.
        str.Append(p.SetAlignement(Printer.Alignement.Gauche))
        str.Append(p.PreparerCoupure(Printer.CoupurePapier.Total))

        ' Same routing rule as the unknown-card ticket, but keyed on PlateformeAppliquee and
        ' iKSKImpPortCom.
        If _AppliConteneur = Appli.PlateformeAppliquee AndAlso ConfigIPK.Value("iKSKImpPortCom", 0) > 0 Then
            ImprimerTicket(str.ToString)
        Else
            ImprimerTicket(adr, p, str.ToString)
        End If

    End Sub

#End Region

End Class
#End Region
#End Region
