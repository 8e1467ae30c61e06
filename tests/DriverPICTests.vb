Imports System.IO
Imports System.Windows.Forms
Imports VELRELIA.DriverPIC
Imports VELRELIA.Global

''' <summary>Part 003: the board-bus driver inside its trace form (frmTransPIC), against the BoardBus stand-in.</summary>
<Collection("ConfigIPK")>
Public Class DriverPICTests

    ''' <summary>Loads Variables.ConfigIPK with these key/value pairs (and gives the driver its log).</summary>
    Friend Shared Sub Config(ParamArray kv() As Object)
        ' Each call writes to a new, uniquely named temp file, so settings from an earlier test
        ' never carry over. The arguments are read in pairs, with the key at an even index and its
        ' value at the next index, so an odd count throws on the last key.
        Dim x As New VELRELIA.Config.XMLConfig(Path.Combine(Path.GetTempPath(), "pic-" & Guid.NewGuid.ToString("N") & ".xml"))
        For i = 0 To kv.Length - 1 Step 2
            x.SetValue(CStr(kv(i)), kv(i + 1), True, False)
        Next
        ' The form built next reads its boards from this shared Variables.ConfigIPK, which is why
        ' each test calls Config before it creates frmTransPIC.
        Variables.ConfigIPK = x
        ' Unlike the settings file, the log path is fixed, so every test appends to the same file.
        Variables.Memoire = New VELRELIA.IO.FileRW(Path.Combine(Path.GetTempPath(), "velrelia-memoire.txt"))
    End Sub

    ''' <summary>A reader board at 10 (type code 1 = R) and a display at 11, both of application 1.</summary>
    Private Shared ReadOnly Cartes() As Object = {"GridPic_NbCarte", 2, "GridPic0_AdressePic", 10, "GridPic0_Type", 1, "GridPic0_Application", 1,
        "GridPic1_AdressePic", 11, "GridPic1_Type", 2, "GridPic1_Application", 1}

    <Fact>
    Public Sub La_fenetre_de_trace_montre_ses_controles_et_les_cartes_configurees()
        ' Cartes is passed as the whole ParamArray, so the form starts with the two boards at
        ' addresses 10 and 11.
        Config(Cartes)
        Using f As New frmTransPIC(0, Appli.GestionRepas)
            f.ShowTrans()
            Application.DoEvents()
            Assert.True(f.Visible)
            Dim c = f.Controls.Cast(Of Control).ToList()
            ' Controls lists only the top-level children, so the radio buttons inside the GroupBox
            ' are not among the 22 and are counted separately below.
            Assert.Equal(22, c.Count)
            ' Sorting the address strings makes the check independent of the order in which the
            ' form fills the list.
            Assert.Equal({"10", "11"}, c.OfType(Of ListBox).First.Items.Cast(Of Object).Select(Function(o) o.ToString).OrderBy(Function(s) s))
            Assert.Equal(3, c.OfType(Of GroupBox).Single.Controls.OfType(Of RadioButton).Count)
            ' Clicking Fermer has to leave the form hidden; the Using block still disposes it
            ' afterwards.
            c.OfType(Of Button).Single(Function(b) b.Text = "Fermer").PerformClick()
            Assert.False(f.Visible)
        End Using
    End Sub

    <Fact>
    Public Sub Un_badge_lu_sur_le_bus_puis_le_ticket_Self_imprime_par_la_carte()
        ' Concat appends a second GridPic_NbCarte, and Config applies the pairs in order, so 1
        ' overwrites 2 and only board 0 (address 10, type 1) stays configured.
        Config(Cartes.Concat({"GridPic_NbCarte", 1, "iSelfImpModel", 1, "bSelfTicketCom", True}).ToArray())
        ' The bus on COM21 declares board 10 as a reader, which matches GridPic0 in the
        ' configuration.
        Using bus As New BoardBus("COM21", "bus 10:R"), f As New frmTransPIC(0, Appli.GestionRepas)
            Dim trames As New List(Of String)
            ' Every frame raised through Trans is collected, so the test can check that one badge
            ' gives exactly one event.
            AddHandler f.Trans, Sub(s, e) trames.Add(e.Trame)
            f.PortCom = 21
            Assert.Equal("0", f.OuvrirPort())
            ' The frame holds the board address, then the badge number, and GetCarte returns that
            ' number followed by a semicolon.
            bus.Envoyer("10 12345678")
            Assert.Equal("12345678;", f.GetCarte())
            Assert.Equal({"12345678;"}, trames)
            f.ImprimerTicketSelf(10, New Hashtable From {{frmTransPIC.ChampsUtilsTicket.EleCom, 1}, {frmTransPIC.ChampsUtilsTicket.Mode, Mode.Solde},
                {frmTransPIC.ChampsUtilsTicket.Etablissement, "Lycée"}, {frmTransPIC.ChampsUtilsTicket.Nom, "DUPONT"}, {frmTransPIC.ChampsUtilsTicket.Prenom, "Jean"}})
            f.FermerPort()
            ' What the form sent to board 10 for printing is read back from the bus under the
            ' ".10.prn" suffix.
            Dim ticket = bus.Lire(".10.prn")
            ' These three checks cover the fixed opening of the ticket, the line with the name and
            ' first name joined by one space, and the feed and closing sequence at the end.
            Assert.StartsWith(ChrW(&H1B) & "@" & ChrW(&HF) & vbCrLf, ticket)
            Assert.Contains(ChrW(&HF) & ChrW(&H13) & "DUPONT Jean" & vbCrLf, ticket)
            Assert.EndsWith(StrDup(5, vbLf) & ChrW(&H1B) & "P" & ChrW(0), ticket)
        End Using
    End Sub

    <Fact>
    Public Sub Le_depileur_RS232_distribue_et_se_remet_a_zero_sur_carte_non_retiree()
        Config()
        Using d As New BoardBus("COM22", "depil"), f As New frmTransPIC(0, Appli.Indefini)
            Dim etats As New List(Of String)
            ' When e.Etat is Nothing, the handler records EtatCBDepil instead, so both kinds of
            ' state change land in one ordered list.
            AddHandler f.EtatDepileur, Sub(s, e) etats.Add(If(e.Etat Is Nothing, e.EtatCBDepil, e.Etat.Etat))
            ' Opening a port the bus does not serve returns "ComKO", while the successful open on
            ' COM22 returns an empty string.
            Assert.Equal("ComKO", f.OpenDepileurRSDepil("COM29"))
            Assert.Equal("", f.OpenDepileurRSDepil("COM22"))
            Assert.Equal("S1", f.DepilerCarte())
            d.Envoyer("SD")
            Assert.Equal("", f.GetEtatDepileur(0))
            f.CloseDepileurRSDepil()
            ' The five states must arrive in exactly this order: from the open and the dispense,
            ' the SD pushed by the bus, then the return to S0 and an empty state.
            Assert.Equal({"S0", "S1", "SD", "S0", ""}, etats)
            ' These are the commands the form wrote to the dispenser, one per line; each newline
            ' becomes a space, so the whole exchange compares as one string.
            Assert.Equal("E D E R ", d.Lire(".out").Replace(vbLf, " "))
        End Using
    End Sub

    <Fact>
    Public Sub Les_colonnes_justifiees_suivent_la_largeur_et_les_commandes_du_modele()
        ' The fields are separated by pipes. With Justifier, "Cafe" goes to the left and "1,50" to
        ' the right, and 4 + 9 + 4 gives a 17-character text line for both CBM750 and TSP700.
        Dim l = "Cafe|10|0|1,50|6|1|"
        ' Each model puts its own command bytes before the text, and every model ends the line
        ' with vbCrLf.
        Assert.Equal(ChrW(&HF) & "Cafe" & Space(9) & "1,50" & vbCrLf, New DriverPIC.CBM750().PreparerLigne(l, , , , DriverPIC.Printer.Alignement.Justifier))
        Dim esc = ChrW(&H1B)
        Assert.Equal(esc & "F" & esc & "i00" & esc & "5" & "Cafe" & Space(9) & "1,50" & vbCrLf, New DriverPIC.TSP700().PreparerLigne(l, , , , DriverPIC.Printer.Alignement.Justifier))
        ' TG2460 with double font size pads "Total" and "12,00" to 5 + 8 + 5 = 18 characters, a
        ' different width from the two models above.
        Assert.Equal(esc & "E0" & ChrW(&H1D) & "!" & ChrW(&H11) & "Total" & Space(8) & "12,00" & vbCrLf,
                     New DriverPIC.TG2460("H").PreparerLigne("Total|12,00", , DriverPIC.Printer.FontTaille.Double, , DriverPIC.Printer.Alignement.Justifier))

    End Sub

End Class
