' Builds the cafeteria printer tickets as text strings and sends text to the ticket printer port,
' and it also sends fixed commands to addressed cards through GetTrans. Each ticket is built in
' three parts: a header function starts the text with Printer.Init and the establishment and title
' block, the body appends rows formatted by Printer.PreparerLigne, and FinTicketCafet adds the
' timestamp and a full paper cut. The finished string is only returned; ImprimerTicket is what
' opens ComImprimante, writes the text and closes it again. The text last sent is kept in
' _DataEmis, and EtatTG2460 is the status object that GetEtatPrinter refreshes and ImprimerTicket
' passes to OnEtatPrinter.
Imports System.Text
Imports System.Linq

Imports VELRELIA.Conversion
Imports VELRELIA.Global
Imports VELRELIA.Global.Variables

Imports VELRELIA.Ressources

Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

#Region "Attributs"
    'Gestion des cartes PIC

    Private EtatTG2460 As EtatPrinterEventArgs

    ''' <summary>
    ''' Holds the exact text of the last print request; it is set before the port is opened, so it
    ''' still holds that text when the open or the write fails.
    ''' </summary>
    Private _DataEmis As String

#End Region

    ''' <summary>
    ''' Builds the pre-order summary ticket: a header, the pre-order count, then one row per article
    ''' with its total, and finally the footer with the cut. Champs must hold the ArticleCafet
    ''' DataTable with Article_Lib and total columns.
    ''' </summary>
    Private Function ImprimerTicketCafetSynthesePrecommande(ByVal Champs As Hashtable) As String
        Dim lig As String
        Dim CafeteriaTableLig As DataRow
        Dim Table As DataTable
        Dim AchatTxt As New StringBuilder
        Dim TitreLine As String
        Dim sTitre As String = "SYNTHESE DES PRECOMMANDES"
        Dim TitreLign4 As Object = "Caisse " & Champs(ChampsUtilsTicket.BornePassage)
        Dim Printer As Printer = DirectCast(Printers(Appli.Cafeteria), Printer)

        ' When the global summary is requested, the title changes and the register line is
        ' blanked, so EnteteTicketCafetSynthesePrecommande skips that fourth title line
        ' completely.
        If Champs(ChampsUtilsTicket.SyntheseGlobale) = True Then
            sTitre = "SYNTHESE GLOBALE DES PRECOMMANDES"
            TitreLign4 = ""
        End If

        TitreLine = EnteteTicketCafetSynthesePrecommande(Champs, sTitre, Champs(ChampsUtilsTicket.Date), Champs(ChampsUtilsTicket.Usage), TitreLign4)
        AchatTxt.Append(TitreLine)

        ' Each column segment has the form text|width|alignment|, so this is a single 40-wide
        ' left-aligned column holding the count.
        lig = "Nombre de précommandes : " & Champs(ChampsUtilsTicket.NbPrecommande) & "|40|" & Printer.Alignement.Gauche & "|"
        AchatTxt.Append(Printer.PreparerLigne(lig, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))

        AchatTxt.Append(Printer.PreparerLigne("", Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))

        ' The header row has two bold columns, 22 and 20 wide; the data rows below use widths 23
        ' and 20.
        lig = "Articles|22||"
        lig &= "       Qté.|20||"
        AchatTxt.Append(Printer.PreparerLigne(lig, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))

        Table = DirectCast(Champs(ChampsUtilsTicket.ArticleCafet), DataTable)
        For Each CafeteriaTableLig In Table.Rows
            ' The article name is trimmed before it is placed in its 23-wide column. The alignment
            ' slot holds the literal code 0 here, not a Printer.Alignement member.
            lig = CafeteriaTableLig("Article_Lib").ToString.Trim & "|23|" & 0 & "|"
            lig &= CafeteriaTableLig("total") & "|20|" & Printer.Alignement.Centrer & "|"
            AchatTxt.Append(Printer.PreparerLigne(lig, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
        Next

        ' The footer ends with the paper cut, so it must be the last thing appended to AchatTxt.
        FinTicketCafet(AchatTxt, Printer)

        Return AchatTxt.ToString
    End Function


    ''' <summary>
    ''' Builds the cost price ticket from the ArticleCafet table. It prints a row per article with
    ''' its count, sold amount and cost price, then the two grand totals and a notice.
    ''' </summary>
    Private Function ImprimerTicketCafetCoutDeRevient(ByVal Champs As Hashtable) As String
        Dim lig As String
        Dim CafeteriaTable As DataTable
        Dim CafeteriaTableLig As DataRow
        Dim i As Integer
        Dim Printer As Printer = DirectCast(Printers(Appli.Cafeteria), Printer)

        Dim AchatTxt As New StringBuilder
        Dim TitreLine As String

        ' Printer.Init is appended here, and EnteteTicketCafet appends it again at the start of
        ' its own header text.
        AchatTxt.Append(Printer.Init)
        TitreLine = EnteteTicketCafet(Champs, "COUT DE REVIENT", Champs(ChampsUtilsTicket.Date), Champs(ChampsUtilsTicket.Usage), "Caisse " & Champs(ChampsUtilsTicket.BornePassage) & " - Relevé " & Champs(ChampsUtilsTicket.NumeroReleve))
        AchatTxt.Append(TitreLine)

        lig = "Article|14||"
        lig &= "Nombre|8||"
        lig &= "Montant|12||"
        lig &= "Coût|4||"
        AchatTxt.Append(Printer.PreparerLigne(lig, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))

        ' The totals stay in raw integer amount units from Convert.ToInt and are turned into
        ' display form only when printed. For example, rows with Prix_Revient 120 and 80 give 200
        ' before AmountToDecimal is applied.
        Dim TotalCoutDeRevient As Integer = 0
        Dim TotalMontant As Integer = 0
        CafeteriaTable = DirectCast(Champs(ChampsUtilsTicket.ArticleCafet), DataTable)
        For i = 0 To CafeteriaTable.Rows.Count - 1
            CafeteriaTableLig = CafeteriaTable.Rows(i)
            TotalCoutDeRevient += Convert.ToInt(CafeteriaTableLig("Prix_Revient"))
            TotalMontant += Convert.ToInt(CafeteriaTableLig("Montant"))

            ' The row widths are 14, 5, 10 and 9, with the two amounts right-aligned. The name and
            ' the count use the literal alignment codes 0 and 1.
            lig = CafeteriaTableLig("Article_Lib").ToString.Trim & "|14|" & 0 & "|"
            lig &= CafeteriaTableLig("Nb_Article").ToString.Trim & "|5|" & 1 & "|"
            lig &= Convert.AmountToDecimal(CafeteriaTableLig("Montant")) & "|10|" & Printer.Alignement.Droite & "|"
            lig &= Convert.AmountToDecimal(CafeteriaTableLig("Prix_Revient")) & "|9|" & Printer.Alignement.Droite & "|"
            AchatTxt.Append(Printer.PreparerLigne(lig, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Justifier))
        Next
        lig = ""
        AchatTxt.Append(Printer.PreparerLigne(lig, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))
        ' The currency label is pluralised by adding "s" to the value of Monnaie.
        lig = "Coût de revient total (" & Champs(ChampsUtilsTicket.Monnaie) & "s) = " & Convert.AmountToDecimal(TotalCoutDeRevient)
        AchatTxt.Append(Printer.PreparerLigne(lig, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Droite))
        lig = "Total vendu (" & Champs(ChampsUtilsTicket.Monnaie) & "s) = " & Convert.AmountToDecimal(TotalMontant)
        AchatTxt.Append(Printer.PreparerLigne(lig, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Droite))

        lig = ""
        AchatTxt.Append(Printer.PreparerLigne(lig, Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        ' The loop prints every row it receives, so any limit to positive amounts has to be
        ' applied when the table is built. The vbCrLf splits this notice over two printed lines.
        lig = "Seul les articles avec un montant" & vbCrLf
        lig &= "supérieur à zéro sont représentés ici."
        AchatTxt.Append(Printer.PreparerLigne(lig, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        FinTicketCafet(AchatTxt, Printer)

        Return AchatTxt.ToString
    End Function

    ''' <summary>
    ''' Builds the standard cafeteria header: the printer Init sequence, a blank line, the
    ''' establishment block, up to four centred title lines and a closing separator. Champs must
    ''' contain Etablissement; a missing key yields Nothing, and Line.Equals would then throw.
    ''' </summary>
    Private Function EnteteTicketCafet(ByVal Champs As Hashtable, ByVal TitreLine1 As String, Optional ByVal TitreLine2 As String = "", Optional ByVal TitreLine3 As String = "", Optional ByVal TitreLine4 As String = "") As String
        Dim i As Integer
        Dim TextLines As String()
        Dim Printer As Printer = DirectCast(Printers(Appli.Cafeteria), Printer)

        Dim AchatTxt As New StringBuilder
        Dim Line As String

        'En tete de l'etablissement
        AchatTxt.Append(Printer.Init)
        Line = ""
        AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        Line = Champs(ChampsUtilsTicket.Etablissement)
        If Line.Equals(String.Empty) = False Then
            ' Splitting on both CR and LF with RemoveEmptyEntries means "Name" & vbCrLf & "Street"
            ' gives two entries, not three, because the empty piece between CR and LF is dropped.
            TextLines = Line.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            For i = 0 To TextLines.Length - 1
                'Le nom de l'etablissement est le seul element en gras
                If i = 0 Then
                    AchatTxt.Append(Printer.PreparerLigne(TextLines(i), Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
                Else
                    AchatTxt.Append(Printer.PreparerLigne(TextLines(i), Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
                End If
            Next
            ' The 30-dash separator under the establishment is printed only when an establishment
            ' text exists.
            Line = StrDup(30, "-")
            AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If

        'En tete de caisse
        If TitreLine1.Equals(String.Empty) = False Then
            ' Each title line is printed only when it is not empty, so callers can leave optional
            ' lines at their "" default. A Nothing argument would throw here, not be skipped.
            AchatTxt.Append(Printer.PreparerLigne(TitreLine1, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If
        If TitreLine2.Equals(String.Empty) = False Then
            AchatTxt.Append(Printer.PreparerLigne(TitreLine2, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If
        If TitreLine3.Equals(String.Empty) = False Then
            AchatTxt.Append(Printer.PreparerLigne(TitreLine3, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If
        If TitreLine4.Equals(String.Empty) = False Then
            AchatTxt.Append(Printer.PreparerLigne(TitreLine4, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If

        ' This closing separator and blank line are always added, even when no establishment or
        ' title was printed.
        Line = StrDup(30, "-")
        AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        Line = ""
        AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        Return AchatTxt.ToString
    End Function


    ''' <summary>
    ''' Same layout as EnteteTicketCafet. The one difference is that the first title,
    ''' InfoPrecommande, is printed bold at FontTaille.Espace so that it stands out from the
    ''' register line below it.
    ''' </summary>
    Private Function EnteteTicketCafetPrecommande(ByVal Champs As Hashtable, ByVal InfoPrecommande As String, Optional ByVal InfoCaisse As String = "", Optional ByVal TitreLine3 As String = "", Optional ByVal TitreLine4 As String = "") As String
        Dim i As Integer
        Dim TextLines As String()
        Dim Printer As Printer = DirectCast(Printers(Appli.Cafeteria), Printer)

        Dim AchatTxt As New StringBuilder
        Dim Line As String

        'En tete de l'etablissement
        AchatTxt.Append(Printer.Init)
        Line = ""
        AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        Line = Champs(ChampsUtilsTicket.Etablissement)
        If Line.Equals(String.Empty) = False Then
            TextLines = Line.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            For i = 0 To TextLines.Length - 1
                'Le nom de l'etablissement est le seul element en gras
                If i = 0 Then
                    AchatTxt.Append(Printer.PreparerLigne(TextLines(i), Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
                Else
                    AchatTxt.Append(Printer.PreparerLigne(TextLines(i), Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
                End If
            Next
            Line = StrDup(30, "-")
            AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If

        'En tete de caisse
        If InfoPrecommande.Equals(String.Empty) = False Then
            ' This is the only line in this header set in bold at the Espace size. The remaining
            ' title lines use the normal style.
            AchatTxt.Append(Printer.PreparerLigne(InfoPrecommande, Printer.FontStyle.Gras, Printer.FontTaille.Espace, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If

        If InfoCaisse.Equals(String.Empty) = False Then
            AchatTxt.Append(Printer.PreparerLigne(InfoCaisse, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If


        If TitreLine3.Equals(String.Empty) = False Then
            AchatTxt.Append(Printer.PreparerLigne(TitreLine3, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If
        If TitreLine4.Equals(String.Empty) = False Then
            AchatTxt.Append(Printer.PreparerLigne(TitreLine4, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If

        Line = StrDup(30, "-")
        AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        Line = ""
        AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        Return AchatTxt.ToString
    End Function


    ''' <summary>
    ''' Same layout as EnteteTicketCafet. The one difference is that the fourth title line is
    ''' printed bold at FontTaille.Espace; ImprimerTicketCafetSynthesePrecommande passes the
    ''' register text in that slot.
    ''' </summary>
    Private Function EnteteTicketCafetSynthesePrecommande(ByVal Champs As Hashtable, ByVal TitreLine1 As String, Optional ByVal TitreLine2 As String = "", Optional ByVal TitreLine3 As String = "", Optional ByVal TitreLine4 As String = "") As String
        Dim i As Integer
        Dim TextLines As String()
        Dim Printer As Printer = DirectCast(Printers(Appli.Cafeteria), Printer)

        Dim AchatTxt As New StringBuilder
        Dim Line As String

        'En tete de l'etablissement
        AchatTxt.Append(Printer.Init)
        Line = ""
        AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        Line = Champs(ChampsUtilsTicket.Etablissement)
        If Line.Equals(String.Empty) = False Then
            TextLines = Line.Split(New Char() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)
            For i = 0 To TextLines.Length - 1
                'Le nom de l'etablissement est le seul element en gras
                If i = 0 Then
                    AchatTxt.Append(Printer.PreparerLigne(TextLines(i), Printer.FontStyle.Gras, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
                Else
                    AchatTxt.Append(Printer.PreparerLigne(TextLines(i), Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
                End If
            Next
            Line = StrDup(30, "-")
            AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If

        'En tete de caisse
        If TitreLine1.Equals(String.Empty) = False Then
            AchatTxt.Append(Printer.PreparerLigne(TitreLine1, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If
        If TitreLine2.Equals(String.Empty) = False Then
            AchatTxt.Append(Printer.PreparerLigne(TitreLine2, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If
        If TitreLine3.Equals(String.Empty) = False Then
            AchatTxt.Append(Printer.PreparerLigne(TitreLine3, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If
        If TitreLine4.Equals(String.Empty) = False Then
            ' When the global summary blanks TitreLine4, this emphasised line is left out
            ' altogether.
            AchatTxt.Append(Printer.PreparerLigne(TitreLine4, Printer.FontStyle.Gras, Printer.FontTaille.Espace, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        End If

        Line = StrDup(30, "-")
        AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Centrer))
        Line = ""
        AchatTxt.Append(Printer.PreparerLigne(Line, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        Return AchatTxt.ToString
    End Function

    ''' <summary>
    ''' Appends the common ticket ending to the caller's builder: a blank line, "Le " followed by
    ''' the current local time, and a full paper cut. Since it ends with the cut, callers invoke it
    ''' last.
    ''' </summary>
    Private Sub FinTicketCafet(ByRef Line As StringBuilder, ByVal CurrentPrinter As Printer)
        Dim s As String

        s = ""
        Line.Append(CurrentPrinter.PreparerLigne(s, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))
        ' The format gives the abbreviated day name from the current culture, then a two-digit
        ' day, month and year and a 24-hour time.
        s = "Le " & DateTime.Now.ToString("ddd dd/MM/yy HH:mm:ss")
        Line.Append(CurrentPrinter.PreparerLigne(s, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir, Printer.Alignement.Gauche))

        Line.Append(CurrentPrinter.PreparerCoupure(Printer.CoupurePapier.Total))

    End Sub


    ''' <summary>
    ''' Returns without printing when no printer is configured or when ComImprimante is missing or
    ''' closed. Otherwise it appends the full-cut sequence of the DeliveryConnect printer before
    ''' handing the text to the other overload.
    ''' </summary>
    Public Sub ImprimerTicket(ByVal TextToPrint As String, ByVal CoupePapier As Boolean)
        If Printers.Count = 0 Then Exit Sub
        If ComImprimante Is Nothing Then Exit Sub
        If ComImprimante.IsOpen = False Then Exit Sub
        If CoupePapier = True Then TextToPrint &= Printers(VELRELIA.Global.Appli.DeliveryConnect).PreparerCoupure(Printer.CoupurePapier.Total)

        ImprimerTicket(TextToPrint)
    End Sub

    ''' <summary>
    ''' Sends the text to the printer port, opening it first and closing it in Finally, so the port
    ''' ends up closed whether the write succeeded or failed. Errors are not raised to the caller;
    ''' they are only written to the log file, prefixed with the container application name.
    ''' </summary>
    Public Sub ImprimerTicket(ByVal TextToPrint As String)
        If Printers.Count = 0 Then Exit Sub
        If ComImprimante Is Nothing Then Exit Sub
        Try
            _DataEmis = TextToPrint
            ComImprimante.Open()
            ComImprimante.Write(_DataEmis)
            TraceDataTX(_DataEmis)
            ' Waits briefly after the write; for printer models 5 and 6 in the iKSKImpModel
            ' setting, OnEtatPrinter is then raised with the current EtatTG2460 object.
            xWait(20)
            If ConfigIPK("iKSKImpModel", 0) = 5 OrElse ConfigIPK("iKSKImpModel", 0) = 6 Then
                OnEtatPrinter(EtatTG2460)
            End If

        Catch ex As Exception
            Memoire.AddToLogFile("[" & _AppliConteneur.ToString & "] " & ex.Message)
        Finally
            ComImprimante.Close()
        End Try
    End Sub


    ''' <summary>
    ''' Writes ten copies of Chr(5) to ComPIC, then sends the Lecteurs_OnOff command with value "1"
    ''' to fixed address 254. Eteindre does the same with Chr(7) and value "0".
    ''' </summary>
    Public Sub Allumer()
        ComPIC.Write(StrDup(10, Chr(5)))
        GetTrans(254, CFtoString(CF.Lecteurs_OnOff), "1", False)
    End Sub

    Public Sub Eteindre()
        ComPIC.Write(StrDup(10, Chr(7)))
        GetTrans(254, CFtoString(CF.Lecteurs_OnOff), "0", False)
    End Sub

    ''' <summary>
    ''' Returns the response of GetTrans for the Autoconfig command sent to fixed address 255.
    ''' </summary>
    Public Function AutoConf() As String
        Return GetTrans(255, CFtoString(CF.Autoconfig))
    End Function

    ''' <summary>
    ''' Address 0 is treated as having no card, so no Declencher command is sent for it.
    ''' </summary>
    Public Sub Distribution(ByVal adr As Integer)
        If adr = 0 Then Exit Sub
        GetTrans(adr, CFtoString(CF.Declencher), "1", False)
    End Sub

    ''' <summary>
    ''' Returns the refreshed EtatTG2460 only while ComImprimante exists and is open and a status
    ''' object has been assigned; in every other case it returns Nothing.
    ''' </summary>
    Public Function GetEtatPrinter() As EtatPrinterEventArgs
        If ComImprimante IsNot Nothing Then
            If ComImprimante.IsOpen Then
                If EtatTG2460 Is Nothing = False Then
                    EtatTG2460.Refresh()
                    Return EtatTG2460
                End If
            End If
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns an empty string for address 0 without contacting anything; for any other address it
    ''' returns the GetTrans response to the Interroger command.
    ''' </summary>
    Public Function Interroger(ByVal adr As Integer) As String
        If adr = 0 Then Return ""
        Interroger = GetTrans(adr, CFtoString(CF.Interroger), True)
    End Function


    ''' <summary>
    ''' Builds the time frame from hex fields in the order day, month, year, hour, minute, second,
    ''' then a literal 0 and the GetBrillance value for the address. Address 0 is skipped.
    ''' </summary>
    Public Sub SynchroDateTime___Obsolete___Utiliser___Trans_SynchroDateTime(ByVal adr As Integer)
        If adr = 0 Then Exit Sub
        Dim annee As String
        Dim maintenant = Date.Now
        Dim heureLocaleMajorante As String
        Dim jour As String = Convert.ToHex(maintenant.Day)
        Dim minute As String
        ' The month is made zero-based before conversion, so month 12 becomes 11. This keeps it
        ' under 16, so it fits the single digit requested.
        Dim mois As String = Convert.Base10To16(maintenant.Month - 1, 1)
        ' The year is sent as an offset from 1900, not as four digits.
        annee = Convert.ToHex(maintenant.Year - 1900)
        heureLocaleMajorante = Convert.ToHex(maintenant.Hour)
        minute = Convert.ToHex(maintenant.Minute)
        Dim seconde As String = Convert.ToHex(maintenant.Second)

        GetTrans(adr, CFtoString(CF.Synchro_Heure), jour & mois & annee & heureLocaleMajorante & minute & seconde & 0 & GetBrillance(adr), False)
    End Sub

    ''' <summary>
    ''' Only cards whose type is Afficheur receive the time frame; every other entry in CartesPIC is
    ''' skipped.
    ''' </summary>
    Public Sub SynchroDateTime()
        For Each PIC In CartesPIC.Values
            If PIC.Type = CartePIC.TypePIC.Afficheur Then
                SynchroDateTime___Obsolete___Utiliser___Trans_SynchroDateTime(PIC.Adresse)
            End If
        Next
    End Sub

    ''' <summary>
    ''' Clears the display with an Effacer frame and then writes each non-blank entry of lignes.
    ''' Address 0 is skipped. The ag object passed in is changed: its Ligne ends at twice the number
    ''' of entries.
    ''' </summary>
    Public Sub AfficherGraphique(ByVal ag As AfficheurGraphique, ByVal lignes As List(Of String))
        If ag.Adr = 0 Then Exit Sub

        ' The clear frame goes through a separate object created with Voyant.Aucun, so the
        ' caller's ag keeps its own settings for the writes that follow.
        Dim a As New AfficheurGraphique(ag.Adr, Voyant.Aucun)
        a.SousFonction = AfficheurGraphique.SousFct.Effacer
        GetTrans(a.Adr, CFtoString(CF.Afficher), a.GetTrame, False)

        ag.Ligne = 0       ' Premiere ligne

        Dim ligne As String
        For Each ligne In lignes
            If ligne.Trim.Length > 0 Then
                GetTrans(ag.Adr, CFtoString(CF.Afficher), ag.GetTrame(ligne), False)
            End If
            ' Ligne advances by 2 even for blank entries, so each entry keeps its position. For
            ' example, the third entry always goes to Ligne 4, and a blank second entry leaves
            ' that row untouched.
            ag.Ligne += 2
        Next
    End Sub

    ''' <summary>
    ''' Overwrites rows 0, 2, and so on up to 14 (eight rows) with 20 spaces each, keeping the
    ''' voyant setting of ag, rather than sending an Effacer frame.
    ''' </summary>
    Private Sub ClearAfficheurGraphique(ByVal ag As AfficheurGraphique)
        Dim blanc As New AfficheurGraphique(ag.Adr, New String(" "c, 20), ag.Voyant)
        For i = 0 To 14 Step 2
            blanc.Ligne = i
            GetTrans(blanc.Adr, CFtoString(CF.Afficher), blanc.GetTrame, False)
        Next
    End Sub

End Class
