' Builds a self-service meal ticket as one string of printer commands and sends it to the printer
' registered for the Self application. ImprimerTicketSelf reads the person's category and payment
' mode from the champs table. It checks configuration flags to decide whether to print the main
' ticket, a detachable stub, or both. It fills numbered slots of a line array with prepared text
' and paper-cut commands, which are joined in index order, so a slot's position fixes its place on
' paper. The result goes to one of two ImprimerTicket overloads, chosen by the hosting application
' and a port setting.
Imports VELRELIA.Config
Imports VELRELIA.Global

Partial Public Class frmTransPIC
    Inherits System.Windows.Forms.Form

    'retenir l'appli qui lance le ticket

#Region "Imprimer ticket"
    ''' <summary>
    ''' permet d'imprimer un ticket
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub ImprimerTicketSelf(ByVal adr As Integer, ByVal champs As Hashtable)
        ' Nothing is printed when there are no printers or none is keyed to the Self application;
        ' every later Printers.Item lookup relies on this check.
        If Printers.Count = 0 Then Exit Sub
        'trier sur le num appli
        If Printers.Item([Global].Appli.Self) Is Nothing Then Exit Sub
        Dim Ligne(20) As String
        Dim i As Integer
        Dim OldBof As Boolean
        Dim Imprimer As Boolean
        Dim Souche As Boolean
        ' A missing bSelfSuppPassageBorne setting counts as False, so OldBof is True and balance
        ' lines are printed unless the setting is switched on.
        OldBof = Not ConfigIPK.Value("bSelfSuppPassageBorne", False)

        ' Category 0 picks prepaid or money flags by payment mode, and categories 1 to 3 each have
        ' their own pair. Any other value leaves Imprimer and Souche False, so every slot stays
        ' Nothing and the joined string is empty.
        Select Case CInt(champs(ChampsUtilsTicket.EleCom))
            Case 0
                If champs(ChampsUtilsTicket.Mode) = [Global].Mode.Prépayé Then
                    Imprimer = ConfigIPK.Value("bSelfTicketElvFor", False)
                    Souche = ConfigIPK.Value("bSelfSoucheElvFor", False)
                Else
                    Imprimer = ConfigIPK.Value("bSelfTicketElvArg", False)
                    Souche = ConfigIPK.Value("bSelfSoucheElvArg", False)
                End If
            Case 1
                Imprimer = ConfigIPK.Value("bSelfTicketCom", False)
                Souche = ConfigIPK.Value("bSelfSoucheCom", False)
            Case 2
                Imprimer = ConfigIPK.Value("bSelfTicketStag", False)
                Souche = ConfigIPK.Value("bSelfSoucheStg", False)
            Case 3
                Imprimer = ConfigIPK.Value("bSelfTicketCJ", False)
                Souche = ConfigIPK.Value("bSelfSoucheCJ", False)
        End Select

        Dim Phrase As String
        If Imprimer Then
            Phrase = ""
            ' Slot 0 puts the printer's Init() output ahead of a blank line, so initialisation is
            ' sent before any text.
            Ligne(0) = "" & CType(Printers.Item([Global].Appli.Self), Printer).Init() & Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            Phrase = Date.Now.ToShortDateString & " " & Date.Now.ToShortTimeString() & "  " & champs(ChampsUtilsTicket.NumeroSerie)
            Ligne(1) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Double, Printer.FontCouleur.Rouge)
            Phrase = champs(ChampsUtilsTicket.Etablissement)
            Ligne(2) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)

            Phrase = champs(ChampsUtilsTicket.Usage) & "  " & Date.Now.ToLongTimeString & "        " + "BORNE " & champs(ChampsUtilsTicket.BornePassage)
            Ligne(3) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            Phrase = ""
            Ligne(4) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            Phrase = champs(ChampsUtilsTicket.Nom) & " " & champs(ChampsUtilsTicket.Prenom)
            Ligne(5) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge)

            Phrase = champs(ChampsUtilsTicket.Regime) & "  " & champs(ChampsUtilsTicket.Division)
            Ligne(6) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            ' In non-prepaid mode, slots 7 and 8 stay Nothing when OldBof is False and add nothing
            ' to the output. Prepaid mode always prints an extra line break and then FORFAIT.
            If champs(ChampsUtilsTicket.Mode) <> [Global].Mode.Prépayé Then
                If OldBof Then
                    Phrase = "Ancien Solde : " & champs(ChampsUtilsTicket.SoldeArgent)
                    Ligne(7) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
                    Phrase = "Nouveau Solde : " & champs(ChampsUtilsTicket.NewSoldeArgent) & "     " & champs(ChampsUtilsTicket.NewSoldeRepas)
                    Ligne(8) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
                End If
            Else
                Phrase = vbCrLf
                Ligne(7) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
                Phrase = "FORFAIT"
                Ligne(8) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            End If

        End If
        ' The stub fills slots 10 to 12. A partial cut in slot 9 separates it from the main ticket
        ' only when both are printed.
        If Souche Then

            If Imprimer Then
                Ligne(9) = Printers.Item([Global].Appli.Self).PreparerCoupure(Printer.CoupurePapier.Partiel)
            End If

            ' Date.Now is turned into text with the default date-time format here, unlike the
            ' explicit short and long formats used on the main ticket.
            Phrase = champs(ChampsUtilsTicket.Usage) & "  " & Date.Now & "    " + "B" & champs(ChampsUtilsTicket.BornePassage)
            Ligne(10) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Espace, Printer.FontCouleur.Noir)
            Phrase = champs(ChampsUtilsTicket.Nom) & " " & champs(ChampsUtilsTicket.Prenom)
            Ligne(11) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            If champs(ChampsUtilsTicket.Mode) <> [Global].Mode.Prépayé Then
                If OldBof Then
                    Phrase = "Nouveau Solde : " & champs(ChampsUtilsTicket.NewSoldeArgent) & "     " & champs(ChampsUtilsTicket.NewSoldeRepas)
                    Ligne(12) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Rouge)
                End If
            Else
                Phrase = "FORFAIT"
                Ligne(12) = Printers.Item([Global].Appli.Self).PreparerLigne(Phrase, Printer.FontStyle.Normal, Printer.FontTaille.Normal, Printer.FontCouleur.Noir)
            End If

        End If
        ' A single full cut in slot 13 ends the output whenever either part was prepared.
        If Imprimer = True OrElse Souche = True Then
            Ligne(13) = Printers.Item([Global].Appli.Self).PreparerCoupure(Printer.CoupurePapier.Total)
        End If

        ' Concatenating Nothing gives an empty string, so unfilled slots drop out, including slots
        ' 14 to 20, which are never set. For example, stub only with OldBof False in money mode
        ' sends just slots 10, 11 and 13.
        Dim x As String = Nothing
        For i = 0 To 20
            x = x & Ligne(i)
        Next

        ' The one-argument overload is used when the hosting application is Self and
        ' iSelfImpPortCom is positive. Otherwise the address and the Self printer are passed along
        ' with the text.
        If _AppliConteneur = [Global].Appli.Self AndAlso
            ConfigIPK.Value("iSelfImpPortCom", 0) > 0 Then
            ImprimerTicket(x)
        Else
            Me.ImprimerTicket(adr, CType(Printers.Item([Global].Appli.Self), Printer), x)
        End If

    End Sub

#End Region
End Class
