' Builds receipt text for the printer registered under [Global].Appli.ServeurDepileur and sends
' it, and also triggers test prints. Each ticket method first checks that this printer exists,
' then starts from the printer's Init() output. It then appends lines formatted by PreparerLigne
' and ends with a full paper cut from PreparerCoupure. The finished string goes to the
' ImprimerTicket overload that takes only text when this application is the ServeurDepileur
' container and iKSKImpPortCom is above 0. In every other case it goes to the overload that takes
' the address and the Printer. ImprimerTest uses the same config key to choose between one test at
' address 1 and one test per reader board.
Imports VELRELIA.Ressources.Constantes
Imports VELRELIA.Conversion
Imports VELRELIA.IO.Fichier
Imports VELRELIA.IO.Fichier.Fichier
Imports VELRELIA.IO.Fichier.Fichier.Tableau
Imports VELRELIA.Port

Partial Public Class frmTransPIC
    Inherits Form

    ''' <summary>
    ''' Prints a card-payment customer receipt from the values in champs. Each line is stored in its
    ''' own slot of a fixed array, and the slots are then joined in order into one string.
    ''' </summary>
    Public Sub ImprimerTicketCB(ByVal adr As Integer, ByVal champs As Hashtable)

        ' Both checks return silently, so nothing is printed and no error is raised when no
        ' printers exist or none is registered under the ServeurDepileur key.
        If Printers.Count = 0 Then Exit Sub

        If Printers.Item([Global].Appli.ServeurDepileur) Is Nothing Then Exit Sub

        Dim i As Integer
        ' The array has 21 slots (0 to 20). The lines below fill slots 0 to 17, so adding more
        ' than three lines without enlarging the array raises an index-out-of-range error.
        Dim tabligneprint(20) As String
        Dim texteticket As String
        Dim texteligneok As String
        Dim texte As String = Nothing
        texteligneok = ""
        'lignes statiques
        With Printers.Item([Global].Appli.ServeurDepileur)

            i = 0
            ' Slot 0 holds the printer's Init() sequence followed by an empty formatted line.
            ' Every later slot assumes this initialisation has already been sent.
            tabligneprint(i) = CType(Printers([Global].Appli.ServeurDepileur), Printer).Init() & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = champs(ChampsUtilsTicketCB.Titre)
            ' The title is the only content line without the two-space prefix, and the only one
            ' printed with the Espace size.
            tabligneprint(i) = .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Espace, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = champs(ChampsUtilsTicketCB.DateHeure)
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = ""
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = CType(champs(ChampsUtilsTicketCB.EnseigneL1), String)
            ' Both sign lines use double size. The NumContrat line further down is the only line
            ' printed in red.
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Double, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = champs(ChampsUtilsTicketCB.EnseigneL2)
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Double, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = "Transaction CB sur Kiosk Turbo-Self"
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = champs(ChampsUtilsTicketCB.NumContrat)
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge)
            i += 1
            texteligneok = CType(champs(ChampsUtilsTicketCB.NumCarteCB), String)
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = CType(champs(ChampsUtilsTicketCB.Cryptogramme), String)
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = CType(champs(ChampsUtilsTicketCB.NumTransaction), String)
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = ""
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            ' Concatenation turns a missing Montant key, which the Hashtable returns as Nothing,
            ' into plain "MONTANT : " rather than an error.
            texteligneok = "MONTANT : " & champs(ChampsUtilsTicketCB.Montant)
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Double, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = "DEBIT"
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = ""
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = "TICKET CLIENT A CONSERVER   " & champs(ChampsUtilsTicketCB.CarteTS)
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1
            texteligneok = "Merci et à bientôt"
            tabligneprint(i) = "  " & .PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            i += 1

            ' The cut goes into slot 17, right after the last text line, so the paper is cut only
            ' after everything above has been printed.
            tabligneprint(i) = .PreparerCoupure(Printer.CoupurePapier.Total)
            i = 0
            ' The loop always reads all 21 slots whatever number was filled. Slots 18 to 20 are
            ' still Nothing, and &= treats them as empty text, so they add nothing.
            Do
                texte &= tabligneprint(i)
                i += 1
            Loop Until i = 21
            ' Sends the ticket through the text-only overload only when this container is the
            ' ServeurDepileur and iKSKImpPortCom is positive. Otherwise it sends it with the
            ' caller's address adr and the Printer.
            If _AppliConteneur = [Global].Appli.ServeurDepileur AndAlso [Global].Variables.ConfigIPK.Value("iKSKImpPortCom", 0) > 0 Then
                ImprimerTicket(texte)
            Else
                ImprimerTicket(adr, CType(Printers([Global].Appli.ServeurDepileur), Printer), texte)
            End If
        End With

    End Sub

    ''' <summary>
    ''' Prints a ticket with the custom header and footer, an optional cardholder block and a
    ''' timestamp. It appends straight into a StringBuilder, so unlike ImprimerTicketCB it has no
    ''' fixed line limit.
    ''' </summary>
    Public Sub ImprimeTicketCJNonDelivre(ByVal adr As Integer, ByVal champs As Hashtable)

        If Printers.Count = 0 Then Exit Sub

        If Printers.Item([Global].Appli.ServeurDepileur) Is Nothing Then Exit Sub

        Dim _Printer As Printer
        Dim sb As New Text.StringBuilder
        _Printer = CType(Printers([Global].Appli.ServeurDepileur), Printer)

        Dim texteligneok As String

        ' Init() must be appended first so that the printer is initialised before any formatted
        ' line reaches it.
        sb.Append(_Printer.Init())

        texteligneok = ""
        sb.Append(texteligneok)

        texteligneok = champs(ChampsUtilsTicket.EntetePerso)
        ' The custom header is the only bold line, and it is centred. The following lines are
        ' left-aligned.
        sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))

        texteligneok = ""
        sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        texteligneok = CType(champs(ChampsUtilsTicket.PiedPerso), String)
        sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        texteligneok = ""
        sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        ' The cardholder block is printed only when champs holds a non-Nothing Nom. A missing key
        ' also yields Nothing from the Hashtable and skips the whole block.
        If champs(ChampsUtilsTicket.Nom) IsNot Nothing Then
            'Texte pour card
            texteligneok = StrDup(30, "-")
            ' A centred line of 30 dashes separates the footer from the cardholder details.
            sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))

            texteligneok = ""
            sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

            texteligneok = CType(champs(ChampsUtilsTicket.Etablissement), String)
            sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge, Printer.Alignement.Gauche))

            ' A missing Prenom gives the name followed by one trailing space, because & treats
            ' Nothing as empty text.
            texteligneok = champs(ChampsUtilsTicket.Nom) & " " & champs(ChampsUtilsTicket.Prenom)
            sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge, Printer.Alignement.Gauche))

            texteligneok = "Carte N°" & champs(ChampsUtilsTicket.Carte1)
            sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge, Printer.Alignement.Gauche))

            texteligneok = champs(ChampsUtilsTicket.Regime) & "  " & champs(ChampsUtilsTicket.Division)
            sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge, Printer.Alignement.Gauche))

            texteligneok = ""
            sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge, Printer.Alignement.Gauche))
        End If

        ' The timestamp is taken at print time, not from champs. The format gives the day-name
        ' abbreviation of the current culture, day/month/two-digit year and 24-hour time with
        ' seconds.
        texteligneok = "Le " + Date.Now.ToString("ddd dd/MM/yy HH:mm:ss")
        sb.Append(_Printer.PreparerLigne(texteligneok, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        ' The full cut closes the ticket, so it has to stay the last thing appended.
        sb.Append(_Printer.PreparerCoupure(Printer.CoupurePapier.Total))

        ' Same routing rule as in ImprimerTicketCB: the text-only overload for the ServeurDepileur
        ' container with a positive iKSKImpPortCom, otherwise the addressed overload.
        If _AppliConteneur = [Global].Appli.ServeurDepileur AndAlso [Global].Variables.ConfigIPK.Value("iKSKImpPortCom", 0) > 0 Then
            ImprimerTicket(sb.ToString)
        Else
            ImprimerTicket(adr, _Printer, sb.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Triggers test prints through the ImprimerTest overload that takes an address.
    ''' </summary>
    Public Sub ImprimerTest()
        ' When iKSKImpPortCom is positive, exactly one test is sent, to address 1, and the boards
        ' are not enumerated.
        If [Global].Variables.ConfigIPK.Value("iKSKImpPortCom", 0) > 0 Then
            ImprimerTest(1)
        Else
            ' Otherwise one test is sent for each board whose Type is Lecteur, using that board's
            ' Adresse. If there are no such boards, nothing is printed.
            For Each PIC In CartesPIC.Values
                If PIC.Type = CartePIC.TypePIC.Lecteur Then
                    ImprimerTest(PIC.Adresse)
                End If
            Next
        End If
    End Sub


End Class
