' Builds receipt-printer text for meal reservation tickets, reservation recaps and cafeteria
' tickets, then sends it to a printer. Each method takes its Printer from the shared Printers
' collection, keyed by an Appli value. It starts with the printer's Init sequence, formats each
' line through PreparerLigne with optional style, size and colour, and ends with a full paper cut.
' The result goes to one of two ImprimerTicket overloads, chosen from _AppliConteneur and a port
' setting in Variables.ConfigIPK. ImprimerTicketCafet can also register the kiosk printer as the
' cafeteria printer before building the ticket.
Imports System.Data.SqlClient
Imports VELRELIA.Global

Partial Public Class frmTransPIC
    Inherits Form

#Region "Propriétés"

#End Region

#Region "Méthodes"

    ''' <summary>
    ''' Prints one reservation ticket from the values in champs on the Repas printer, and returns
    ''' silently when that printer is not registered.
    ''' </summary>
    Public Sub ImprimerTicketReserv(ByVal adr As Integer, ByVal champs As Hashtable)

        If Printers.Count = 0 Then Exit Sub

        If Printers(Appli.Repas) Is Nothing Then Exit Sub

        Dim i As Integer
        ' Has 21 slots (0 to 20), but only slots 0 to 12 are filled and slot 11 only
        ' conditionally. Slots left as Nothing add nothing when they are joined below.
        Dim tabTicket(20) As String
        Dim LigneTemp As String = ""

        ' Slot 0 puts the printer's init sequence in front of a blank line, so every ticket begins
        ' from the printer's reset state.
        tabTicket(0) = DirectCast(Printers(Appli.Repas), Printer).Init & DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp)
        LigneTemp = Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString & "  " & champs(frmTransPIC.ChampsUtilsTicket.NumeroSerie) & "  Borne réserv : " & champs(frmTransPIC.ChampsUtilsTicket.BornePassage)
        tabTicket(1) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp)
        LigneTemp = champs(frmTransPIC.ChampsUtilsTicket.Etablissement)
        tabTicket(2) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp)
        LigneTemp = ""
        tabTicket(3) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp)
        LigneTemp = champs(frmTransPIC.ChampsUtilsTicket.Nom) & " " & champs(frmTransPIC.ChampsUtilsTicket.Prenom)
        tabTicket(4) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp, , , Printer.FontCouleur.Rouge)
        LigneTemp = "Carte N° : " & champs(frmTransPIC.ChampsUtilsTicket.Carte1) & "      " & champs(frmTransPIC.ChampsUtilsTicket.Carte2)
        tabTicket(5) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp, Printer.FontStyle.Gras)
        LigneTemp = champs(frmTransPIC.ChampsUtilsTicket.Regime) & " " & champs(frmTransPIC.ChampsUtilsTicket.Division)
        tabTicket(6) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp)
        LigneTemp = "Solde : " & champs(frmTransPIC.ChampsUtilsTicket.SoldeArgent) & "   soit " & champs(ChampsUtilsTicket.SoldeRepas) & " " & champs(ChampsUtilsTicket.UsageAbrev)
        tabTicket(7) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp)
        LigneTemp = "BON POUR LE " & champs(frmTransPIC.ChampsUtilsTicket.Usage).ToString.ToUpper
        tabTicket(8) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp, Printer.FontStyle.Normal, Printer.FontTaille.Double, Printer.FontCouleur.Rouge)
        LigneTemp = "du " & champs(frmTransPIC.ChampsUtilsTicket.DateRepasReserve)
        tabTicket(9) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp, Printer.FontStyle.Normal, Printer.FontTaille.Double, Printer.FontCouleur.Rouge)
        LigneTemp = "Borne Self : " & champs(frmTransPIC.ChampsUtilsTicket.BorneAutoriseSelf)
        tabTicket(10) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp, Printer.FontStyle.Gras, , Printer.FontCouleur.Rouge)
        ' IsNumeric runs first and AndAlso short-circuits, so the comparison only sees numeric
        ' values. A count of 3 prints " *** Quantité : 3 ***", while a count of 1 or a non-numeric
        ' value leaves slot 11 empty.
        If IsNumeric(champs(ChampsUtilsTicket.NbReservationsSelf)) AndAlso champs(ChampsUtilsTicket.NbReservationsSelf) > 1 Then
            LigneTemp = " *** Quantité : " & champs(ChampsUtilsTicket.NbReservationsSelf) & " ***"
            tabTicket(11) = DirectCast(Printers(Appli.Repas), Printer).PreparerLigne(LigneTemp, Printer.FontStyle.Gras, Printer.FontTaille.Double, Printer.FontCouleur.Rouge)
        End If
        ' The cut command sits after every text slot, so the paper is cut only once all lines are
        ' out.
        tabTicket(12) = DirectCast(Printers(Appli.Repas), Printer).PreparerCoupure(Printer.CoupurePapier.Total)

        ' The variable is reused as the accumulator, and starting from Nothing makes the first
        ' concatenation yield just slot 0.
        LigneTemp = Nothing

        For i = 0 To 20
            LigneTemp = LigneTemp + tabTicket(i)
        Next

        'Impression 

        If _AppliConteneur = Appli.Kiosk AndAlso Variables.ConfigIPK.Value("iKSKImpPortCom") > 0 Then
            ' A kiosk container with a positive port setting uses the single-argument overload,
            ' with no address and no printer passed.
            ImprimerTicket(LigneTemp)
        Else
            ' Any other case sends the terminal address and the Repas printer along with the data.
            ImprimerTicket(adr, DirectCast(Printers(Appli.Repas), Printer), LigneTemp)
        End If

    End Sub

    ''' <summary>
    ''' Prints a recap with the header lines followed by one line per reserved day, read from the
    ''' DataTable stored in champs under the Date key.
    ''' </summary>
    Public Sub ImprimerTicketReservRecap(ByVal adr As Integer, ByVal champs As Hashtable)

        If Printers.Count = 0 Then Exit Sub

        If Printers(Appli.Repas) Is Nothing Then Exit Sub

        Dim ListeRecap As New System.Text.StringBuilder
        Dim LigneTemp As String
        Dim Printer As Printer = Printers(Appli.Repas)
        ListeRecap.Append(Printer.Init)
        LigneTemp = ""
        ListeRecap.Append(Printer.PreparerLigne(LigneTemp))
        LigneTemp = Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString & "  " & champs(frmTransPIC.ChampsUtilsTicket.NumeroSerie) & "  Borne réserv : " & champs(frmTransPIC.ChampsUtilsTicket.BornePassage)
        ListeRecap.Append(Printer.PreparerLigne(LigneTemp))
        LigneTemp = champs(frmTransPIC.ChampsUtilsTicket.Etablissement)
        ListeRecap.Append(Printer.PreparerLigne(LigneTemp))
        LigneTemp = ""
        ListeRecap.Append(Printer.PreparerLigne(LigneTemp))
        LigneTemp = champs(frmTransPIC.ChampsUtilsTicket.Nom) & " " & champs(frmTransPIC.ChampsUtilsTicket.Prenom)
        ListeRecap.Append(Printer.PreparerLigne(LigneTemp, , , Printer.FontCouleur.Rouge))
        LigneTemp = champs(frmTransPIC.ChampsUtilsTicket.Regime) & " " & champs(frmTransPIC.ChampsUtilsTicket.Division)
        ListeRecap.Append(Printer.PreparerLigne(LigneTemp))
        ' The balance line is left out when Mode equals 1.
        If champs(ChampsUtilsTicket.Mode) <> 1 Then
            LigneTemp = "Solde : " & champs(frmTransPIC.ChampsUtilsTicket.SoldeArgent) & "   soit " & champs(ChampsUtilsTicket.SoldeRepas) & " " & champs(ChampsUtilsTicket.UsageAbrev)
            ListeRecap.Append(Printer.PreparerLigne(LigneTemp))
        End If

        LigneTemp = champs(frmTransPIC.ChampsUtilsTicket.Usage).ToString.ToUpper & "S RÉSERVÉS"
        ListeRecap.Append(Printer.PreparerLigne(LigneTemp, Printer.FontStyle.Normal, Printer.FontTaille.Double, Printer.FontCouleur.Rouge))
        LigneTemp = champs(frmTransPIC.ChampsUtilsTicket.DateRepasReserve)
        ListeRecap.Append(Printer.PreparerLigne(LigneTemp, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge))
        LigneTemp = ""
        ListeRecap.Append(Printer.PreparerLigne(LigneTemp))

        ' The table must contain the columns Passage_Borne_Self, Passage_Reserv_Pour and
        ' NombreParJour, which the loop reads.
        Dim ds As DataTable = champs(frmTransPIC.ChampsUtilsTicket.Date)

        ' An empty table prints a single message line instead of the column header and the rows.
        If ds.Rows.Count = 0 Then
            LigneTemp = "Aucune réservation pour ces dates"
            ListeRecap.Append(Printer.PreparerLigne(LigneTemp))
        Else
            ' The Space counts in the rows below pad each value so that it lines up under these
            ' three headings.
            LigneTemp = "Date" & Space(11) & "Borne Self" & Space(4) & "Repas Réservé"
            ListeRecap.Append(Printer.PreparerLigne(LigneTemp))

            Dim NomBorne As String
            Dim NumBorne As String
            Dim dr As DataRow
            For Each dr In ds.Rows
                Dim BorneSuperieure As String = ""
                ' The result may be a terminal number or other text, and the branches below choose
                ' the row layout according to IsNumeric.
                NumBorne = Data.GetBorneSelf(CInt(dr("Passage_Borne_Self")), BorneSuperieure)
                If IsNumeric(NumBorne) Then
                    NomBorne = Variables.ListLibBorne.GetLibBorne(Appli.Self, NumBorne)
                    ' When a label exists, a label starting with "Borne" is replaced by the number
                    ' alone, and any other label becomes "number-label".
                    If NomBorne.Trim.Length > 0 Then
                        If NomBorne.StartsWith("Borne") Then
                            NomBorne = NumBorne
                        Else
                            NomBorne = NumBorne & "-" & NomBorne
                        End If
                        ' Names of up to 14 characters are kept, so "12-Salle Haute" (14) gets 19
                        ' - 14 = 5 padding spaces. Longer names are cut to 13 characters, leaving
                        ' 6 spaces.
                        If NomBorne.Length > 14 Then NomBorne = NomBorne.Substring(0, 13)
                        LigneTemp = CDate(dr("Passage_Reserv_Pour")).ToString("ddd dd/MM/yy") & Space(3) & NomBorne & Space(19 - NomBorne.Length) & dr("NombreParJour")
                    Else
                        ' When no label exists, the number is placed after 6 spaces and followed
                        ' by 15 spaces.
                        LigneTemp = CDate(dr("Passage_Reserv_Pour")).ToString("ddd dd/MM/yy") & Space(6) & NumBorne & Space(15) & dr("NombreParJour")
                    End If

                Else
                    ' Non-numeric text is roughly centred: Length / 2 is a Double, which VB rounds
                    ' to even when converting for Space. A 3-character value gives 6 - 1.5 = 4.5 →
                    ' 4 spaces before it and 16 - 1.5 = 14.5 → 14 spaces after it.
                    LigneTemp = CDate(dr("Passage_Reserv_Pour")).ToString("ddd dd/MM/yy") & Space((6) - (NumBorne.Length / 2)) & NumBorne & Space((16) - (NumBorne.Length / 2)) & dr("NombreParJour")
                End If
                ListeRecap.Append(Printer.PreparerLigne(LigneTemp))
            Next
        End If

        ListeRecap.Append(Printer.PreparerCoupure(Printer.CoupurePapier.Total))

        If _AppliConteneur = Appli.Kiosk AndAlso Variables.ConfigIPK.Value("iKSKImpPortCom") > 0 Then
            ImprimerTicket(ListeRecap.ToString)
        Else
            ImprimerTicket(adr, Printer, ListeRecap.ToString)
        End If

    End Sub

    ''' <summary>
    ''' Builds a cafeteria ticket of the requested type and prints it on the Cafet printer.
    ''' </summary>
    Public Sub ImprimerTicketCafet(ByVal adr As Integer, ByVal Champs As Hashtable, ByVal Type As TypeTicketCafet)

        ' Outside a kiosk container, the routing value comes from the cafeteria port setting.
        Dim NumID As Integer = Variables.ConfigIPK.Value("iCFTImpPortCom")
        ' In a kiosk container the kiosk printer also serves as the Cafet printer, replacing or
        ' adding that entry, and the kiosk port setting is used instead. Without a kiosk printer,
        ' nothing is printed.
        If _AppliConteneur = Appli.Kiosk Then
            If Printers.ContainsKey(Appli.Kiosk) Then
                If Printers.ContainsKey(Appli.Cafet) Then
                    Printers(Appli.Cafet) = Printers(Appli.Kiosk)
                Else
                    Printers.Add(Appli.Cafet, Printers(Appli.Kiosk))
                End If
                NumID = Variables.ConfigIPK.Value("iKSKImpPortCom", 1)
            Else
                Exit Sub
            End If

        End If

        If Printers.Count = 0 Then Exit Sub

        If Printers(Appli.Cafet) Is Nothing Then Exit Sub

        Dim Ticket As String = ""
        ' Each type delegates the ticket body to its own builder. A type not listed here leaves
        ' Ticket empty, and the empty string is still sent to print.
        Select Case Type
            Case TypeTicketCafet.TicketRepas
                Ticket = ImprimerTicketCafetRepas(Champs)
            Case TypeTicketCafet.ListArticle
                Ticket = ImprimerTicketCafetListArticle(Champs)
            Case TypeTicketCafet.Passage
                Ticket = ImprimerTicketCafetPassages(Champs)
            Case TypeTicketCafet.Synthese
                Ticket = ImprimerTicketCafetSynthese(Champs)
            Case TypeTicketCafet.CoutRevient
                Ticket = ImprimerTicketCafetCoutDeRevient(Champs)
            Case TypeTicketCafet.SyntheseEncaiss
                Ticket = ImprimerTicketCafetSyntheseEncaiss(Champs)
            Case TypeTicketCafet.Precommande
                Ticket = ImprimerTicketCafetPrecommande(Champs)
            Case TypeTicketCafet.SynthesePrecommande
                Ticket = ImprimerTicketCafetSynthesePrecommande(Champs)
        End Select

        ' A value of 0 sends the ticket with the address and the Cafet printer, while -1 and every
        ' other value use the single-argument overload.
        Select Case NumID
            Case -1
                ImprimerTicket(Ticket)
            Case 0
                ImprimerTicket(adr, CType(Printers(Appli.Cafet), Printer), Ticket)
            Case Else
                ImprimerTicket(Ticket)
        End Select
    End Sub

#End Region

End Class
