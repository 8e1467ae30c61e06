Imports System.IO
Imports System.Windows.Forms
Imports VELRELIA.DriverPIC

''' <summary>Part 005: the board-bus driver without UI (Trans, CommandesPIC), alone or against the BoardBus stand-in.</summary>
Public Class V005Tests

    ''' <summary>
    ''' ESC and GS are kept as one-character strings so they can be concatenated straight into the
    ''' expected printer stream of TicketTSP700.
    ''' </summary>
    Private Shared ReadOnly ESC As String = ChrW(&H1B), GS As String = ChrW(&H1D)

    ''' <summary>Mono starts a Forms timer only on a thread that has a message queue, which DoEvents makes.</summary>
    Public Sub New()
        ' xUnit builds a new instance for each test, so every test gets the message queue before
        ' it creates a Trans and its timers.
        Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Attendre polls until the condition holds or ms milliseconds pass. It pumps messages between
    ''' polls so Forms timers inside Trans can tick and raise their events on this thread.
    ''' </summary>
    Private Shared Function Attendre(condition As Func(Of Boolean), Optional ms As Integer = 5000) As Boolean
        Dim fin = Environment.TickCount + ms
        While Not condition() AndAlso Environment.TickCount < fin
            Application.DoEvents() : Threading.Thread.Sleep(5)
        End While
        ' The condition is evaluated once more so the result reflects the condition itself. A
        ' condition that turns true right at the deadline still passes.
        Return condition()
    End Function

    ''' <summary>
    ''' The board carries only an address and a type. The type defaults to PICAutomate, which these
    ''' tests use for readers.
    ''' </summary>
    Private Shared Function Carte(adr As Integer, Optional type As CartePIC.TypePIC = CartePIC.TypePIC.PICAutomate) As CartePIC
        Return New CartePIC With {.Adresse = adr, .Type = type}
    End Function

    ''' <summary>The frames the bus stand-in received, without the polls.</summary>
    Private Shared Function Trames(bus As BoardBus) As String()
        Return bus.Lire(".out").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries).Where(Function(l) Not l.EndsWith("Y")).ToArray()
    End Function

    Private Shared Function Fichier() As String
        ' A GUID in "N" format, 32 hex digits, gives each test its own config file, so tests that
        ' save and load never read each other's file.
        Return Path.Combine(Path.GetTempPath(), "v005-" & Guid.NewGuid.ToString("N") & ".xml")
    End Function

    ''' <summary>
    ''' Every field gets a distinct value so the SaveConfig/ChargeConfig round trip can be checked
    ''' field by field. Board 10 is a valid reader pointing at 11 as its display; board 11 is out of
    ''' service.
    ''' </summary>
    Private Shared Function DeuxCartes() As Trans
        Dim t As New Trans With {.PortCOM = 4, .Log = True, .Codage = "E"}
        t.CartesPIC.Add(10, New CartePIC With {.Adresse = 10, .Afficheur = 11, .Application = 1, .Borne = 2,
            .Etat = CartePIC.EtatPIC.Valide, .Hybride = True, .Imprimante = 12, .LecteurAssocie2 = 13, .LecteurAssocie3 = 14,
            .Programme = "1", .Version = "2", .Type = CartePIC.TypePIC.PICAutomate, .TypeLetter = "R", .Libelle = "Entrée"})
        t.CartesPIC.Add(11, New CartePIC With {.Adresse = 11, .Etat = CartePIC.EtatPIC.HorsService, .Programme = "1",
            .Version = "#", .Type = CartePIC.TypePIC.PICAfficheur, .TypeLetter = "A", .Libelle = "Afficheur"})
        Return t
    End Function

    ''' <summary>
    ''' The ticket is one centred, bold, double-height line followed by a full cut. TicketTSP700 is
    ''' the stream the TSP700 model must receive for it.
    ''' </summary>
    Private Shared Function Ticket() As TextToPrint
        Dim txt As New TextToPrint
        txt.NewLine("BONJOUR", Printer.Alignement.Centre, Printer.FontStyle.Gras, Printer.FontSize.HauteurDouble)
        txt.CouperPapier(Printer.CoupePapier.Total)
        Return txt
    End Function
    Private Shared ReadOnly TicketTSP700 As String = ESC & "@" & ESC & GS & "t " & ESC & GS & "a1" & ESC & "E" & ESC & "i10" & "BONJOUR" & vbCrLf & vbCrLf & ESC & "d2"

    <Fact>
    Public Sub ChargeConfig_relit_ce_que_SaveConfig_ecrit()
        ' annoncees records the address of each NewPIC event, which shows that loading announces
        ' the boards in the saved order.
        Dim f = Fichier(), annoncees As New List(Of Integer)
        DeuxCartes().SaveConfig(f)
        Dim t As New Trans
        AddHandler t.NewPIC, Sub(s, e) annoncees.Add(e.PIC.Adresse)
        t.ChargeConfig(f)
        Assert.Equal({10, 11}, annoncees)
        Dim c = t.CartesPIC(10)
        ' Application is converted with CInt so the whole array has one element type for the
        ' comparison.
        Assert.Equal({11, 1, 2, 12, 13, 14}, {c.Afficheur, CInt(c.Application), c.Borne, c.Imprimante, c.LecteurAssocie2, c.LecteurAssocie3})
        Assert.Equal({"1", "2", "R", "Entrée"}, {c.Programme, c.Version, c.TypeLetter, c.Libelle})
        Assert.True(c.Hybride)
        Assert.Equal(CartePIC.EtatPIC.Valide, c.Etat)
        Assert.Equal(CartePIC.EtatPIC.HorsService, t.CartesPIC(11).Etat)
        Assert.Equal(CartePIC.TypePIC.PICAfficheur, t.CartesPIC(11).Type)
        Assert.Equal("E", t.Codage)
        Assert.Equal(4, t.PortCOM)
        Assert.True(t.Log)
        Assert.True(t.ConnectPIC)
    End Sub

    <Fact>
    Public Sub ChargeConfig_s_arrete_sur_une_adresse_en_double()
        Dim f = Fichier(), annoncees As Integer
        DeuxCartes().SaveConfig(f)
        Dim x As New VELRELIA.Config.XMLConfig(f)
        ' The PIC1_Adresse entry is rewritten to 10, the address the other board already has, so
        ' two entries in the file share one address.
        x.SetValue("PIC1_Adresse", 10, True, False)
        x.Save()
        Dim t As New Trans
        AddHandler t.NewPIC, Sub(s, e) annoncees += 1
        ' The exception leaves the load half done: the board read before the duplicate stays
        ' announced and stays in CartesPIC.
        Assert.Throws(Of ArgumentException)(Sub() t.ChargeConfig(f))
        Assert.Equal(1, annoncees)
        Assert.Equal({10}, t.CartesPIC.Keys)
    End Sub

    <Fact>
    Public Sub StartTrans_sans_carte_signale_Aucune_carte_configuree()
        Dim t As New Trans, erreurs As New List(Of String)
        AddHandler t.ErreurTrans, Sub(s, e) erreurs.Add(e.Description)
        ' With no board configured, StartTrans reports through ErreurTrans instead of throwing.
        ' StopTrans is still called so nothing keeps running after the test.
        t.StartTrans()
        t.StopTrans()
        Assert.Equal({"Aucune carte configurée"}, erreurs)
    End Sub

    <Fact>
    Public Sub Le_journal_LogVELRELIA_note_les_commandes_et_les_erreurs_de_ligne()
        Dim t As New Trans With {.Log = True}, erreurs As New List(Of String)
        AddHandler t.ErreurTrans, Sub(s, e) erreurs.Add(e.CodeErreur)
        ' No line is open, so the command fails with code -9. Because Log is True, the log file
        ' beside the driver assembly records both the command and the error.
        t.CommandePIC.RazCompteurAfficheur(11) ' the line is not open
        Assert.Equal({"-9"}, erreurs)
        Dim journal = File.ReadAllText(Path.Combine(Path.GetDirectoryName(GetType(Trans).Assembly.Location), "LogVELRELIA.txt"))
        ' The trailing vbCrLf checks that the command name and the board address end the log line.
        Assert.Contains(" RazCompteurAfficheur Adr_11" & vbCrLf, journal)
        Assert.Contains(" -9 Port COM non valide / ", journal)
    End Sub

    <Fact>
    Public Sub OpenCom_ouvre_la_ligne_refuse_une_seconde_ouverture_et_CloseCom_la_ferme()
        Using bus As New BoardBus("COM51", "bus 10:R")
            Dim t As New Trans, erreurs As New List(Of String)
            AddHandler t.ErreurTrans, Sub(s, e) erreurs.Add(e.CodeErreur & " " & e.Description)
            Assert.False(t.OpenCom(69))
            Assert.True(t.OpenCom(51))
            Assert.True(t.IsOpen)
            Assert.False(t.OpenCom(51))
            Assert.True(t.CloseCom())
            Assert.False(t.IsOpen)
            Assert.Equal(2, erreurs.Count)
            Assert.StartsWith("-9 ", erreurs(0))
            Assert.Equal("-9 Port COM51 déjà ouvert", erreurs(1))
        End Using
    End Sub

    <Fact>
    Public Sub GetCartesAutoConf_annonce_chaque_carte_qui_repond_au_Z()
        Using bus As New BoardBus("COM52", "bus 10:R 11:A 70:D12")
            Dim t As New Trans, cartes As New List(Of CartePIC), erreurs As New List(Of String)
            AddHandler t.NewPIC, Sub(s, e) cartes.Add(e.PIC)
            AddHandler t.ErreurTrans, Sub(s, e) erreurs.Add(e.Description)
            t.GetCartesAutoConf()
            ' Before OpenCom, auto-configuration only reports "Port COM fermé" and announces no
            ' board.
            Assert.Equal({"Port COM fermé"}, erreurs)
            t.OpenCom(52)
            t.GetCartesAutoConf()
            t.CloseCom()
            ' Address, type letter, program and version are joined into one string, so a single
            ' comparison covers all four fields.
            Assert.Equal({"10R11", "11A11", "70D12"}, cartes.Select(Function(c) c.Adresse & c.TypeLetter & c.Programme & c.Version))
            Assert.True(cartes.Select(Function(c) c.Type).SequenceEqual({CartePIC.TypePIC.PICAutomate, CartePIC.TypePIC.PICAfficheur, CartePIC.TypePIC.PICDaktil}))
        End Using
    End Sub

    <Fact>
    Public Sub StartTrans_interroge_les_cartes_et_leve_Trans_pour_chaque_badge()
        Using bus As New BoardBus("COM53", "bus 10:R 70:D")
            Dim t As New Trans, lus As New List(Of TransEventArgs), erreurs As New List(Of String), dap As New List(Of EtatDAPEventArgs)
            ' Only board 10's reads are kept, because the Daktil board reports through EtatDAP
            ' instead.
            AddHandler t.Trans, Sub(s, e) If e.PIC.Adresse = 10 Then lus.Add(e)
            AddHandler t.ErreurTrans, Sub(s, e) erreurs.Add(e.CodeErreur)
            AddHandler t.EtatDAP, Sub(s, e) dap.Add(e)
            t.CartesPIC.Add(10, Carte(10))
            t.CartesPIC.Add(70, Carte(70, CartePIC.TypePIC.PICDaktil))
            t.OpenCom(53)
            t.StartTrans()
            ' Four frames come from board 10 and one DAP state from 70. The asserts below expect
            ' three Trans events and one frame refused with code -2.
            bus.Envoyer("10 12365530" & vbLf & "10 FFF00010" & vbLf & "10 12A45678" & vbLf & "10 Q1234567" & vbLf & "70 0,2,3,0")
            ' Replies arrive on the polling timer, so the test waits for three reads and a rising
            ' DAP output before stopping.
            Assert.True(Attendre(Function() lus.Count = 3 AndAlso dap.Any(Function(d) d.SortieDAP.Montee)))
            t.StopTrans()
            t.CloseCom()
            Assert.Equal({"12300005", "", "1234567"}, lus.Select(Function(e) e.CarteDecodee))
            Assert.Equal(TransEventArgs.Telecommand.Up, lus(1).Telecommande)
            Assert.Equal({"-2"}, erreurs)
            Assert.True(dap.All(Function(d) d.Adresse = 70))
            Assert.True(dap.Last.EntreeDAP.ElectroAimantDeverouille)
        End Using
    End Sub

    <Fact>
    Public Sub Une_carte_muette_trois_fois_passe_hors_service()
        Using bus As New BoardBus("COM58", "bus 10:R")
            Dim t As New Trans
            t.CartesPIC.Add(10, Carte(10))
            t.CartesPIC.Add(15, Carte(15))
            t.OpenCom(58)
            t.StartTrans()
            Assert.True(Attendre(Function() t.CartesPIC(15).Etat = CartePIC.EtatPIC.HorsService))
            t.StopTrans()
            t.CloseCom()
            Assert.Equal(CartePIC.EtatPIC.Valide, t.CartesPIC(10).Etat)
        End Using
    End Sub

    <Fact>
    Public Sub Afficher_ecrit_les_deux_lignes_puis_eteint_et_remet_a_zero_l_afficheur()
        Using bus As New BoardBus("COM54", "bus 11:A")
            Dim t As New Trans
            t.OpenCom(54)
            t.CommandePIC.Afficher(11, "Bonjour", "Élève", CommandesPIC.Voyant.Vert)
            t.CommandePIC.EteindreAfficheur(11)
            t.CommandePIC.RazCompteurAfficheur(11)
            ' Each text line is padded to 20 characters and the accent is dropped. For example,
            ' "Bonjour" plus 13 spaces and "Eleve" plus 15 spaces. Across these tests, frames to
            ' board 10 start 0A, to 11 start 0B and to 12 start 0C.
            Assert.True(Attendre(Function() Trames(bus).Length = 4))
            t.CloseCom()
            Assert.Equal({"0BXH01i1Bonjour" & Space(13), "0BXL01i0Eleve" & Space(15), "0BXH00010011110", "0BS"}, Trames(bus))
        End Using
    End Sub

    <Fact>
    Public Sub Buzzer_sonne_puis_arrete_le_lecteur()
        Using bus As New BoardBus("COM55", "bus 10:R")
            Dim t As New Trans
            t.OpenCom(55)
            t.CommandePIC.Buzzer(10)
            t.Buzzer() ' only the plain serial reader sounds this way
            t.CloseCom()
            ' The board echoes V, which is not "0", so V is sent again.
            Assert.Equal({"0AW", "0AV", "0AV"}, Trames(bus))
        End Using
    End Sub

    <Fact>
    Public Sub LaisserPasser_declenche_la_carte_et_son_lecteur_associe_et_RelaisRC3_pilote_le_relais()
        Using bus As New BoardBus("COM56", "bus 10:R 12:R")
            Dim t As New Trans
            t.CartesPIC.Add(10, New CartePIC With {.Adresse = 10, .Type = CartePIC.TypePIC.PICAutomate, .LecteurAssocie2 = 12})
            t.OpenCom(56)
            t.StartTrans() ' hands the boards to CommandesPIC
            t.StopTrans()
            ' Passing sends S2 to board 10 and to its associated reader 12, which gives the frames
            ' 0AS2 and 0CS2.
            Assert.Equal("S;", t.CommandePIC.LaisserPasser())
            ' An impulse gives P+ then P-, and rest gives only P-, so three relay frames follow
            ' the two S2 frames.
            t.CommandePIC.RelaisRC3(10, CommandesPIC.CommandeRelais.Impulsion)
            t.CommandePIC.RelaisRC3(12, CommandesPIC.CommandeRelais.Repos)
            t.CloseCom()
            Assert.Equal({"0AS2", "0CS2", "0AP+", "0AP-", "0CP-"}, Trames(bus))
        End Using
    End Sub

    <Fact>
    Public Sub SynchroDateTime_envoie_la_date_a_l_afficheur_de_chaque_lecteur()
        Using bus As New BoardBus("COM57", "bus 10:R")
            Dim t As New Trans, d = Now
            t.CartesPIC.Add(10, New CartePIC With {.Adresse = 10, .Type = CartePIC.TypePIC.PICAutomate, .Afficheur = 11})
            t.OpenCom(57)
            ' Together with the explicit SynchroDateTime call, this gives the two frames awaited
            ' below, both sent to display 11.
            t.StartTrans() ' synchronises once
            t.StopTrans()
            t.CommandePIC.SynchroDateTime()
            Assert.True(Attendre(Function() Trames(bus).Length = 2))
            t.CloseCom()
            ' The display address, day, month - 1, year - 1900, h, min, s in hex, then counter and brightness.
            Dim jour = "^0BQ" & d.Day.ToString("X2") & (d.Month - 1).ToString("X") & (d.Year - 1900).ToString("X2") & "[0-9A-F]{6}0001$"
            Assert.All(Trames(bus), Sub(l) Assert.Matches(jour, l))
        End Using
    End Sub

    <Fact>
    Public Sub Imprimer_envoie_le_ticket_TSP700_a_l_imprimante_derriere_une_carte()
        Using bus As New BoardBus("COM58", "bus 12:T")
            Dim t As New Trans
            t.OpenCom(58)
            t.CommandePIC.Imprimer(12, Printer.Model.TSP700, Ticket())
            t.CloseCom()
            Assert.True(Attendre(Function() bus.Lire(".12.prn") = TicketTSP700))
        End Using
    End Sub

    <Fact>
    Public Sub Imprimer_sur_un_port_a_part_ouvre_ecrit_et_ferme_ce_port()
        Using imprimante As New BoardBus("COM60", "printer")
            Dim t As New Trans, erreurs As New List(Of String)
            AddHandler t.ErreurTrans, Sub(s, e) erreurs.Add(e.Description)
            ' No OpenCom is called: given a port number, Imprimer opens COM60 itself, writes the
            ' ticket and closes the port.
            t.Imprimer(60, Printer.Model.TSP700, Ticket())
            Assert.True(Attendre(Function() imprimante.Lire(".out") = TicketTSP700))
            Assert.Empty(erreurs)
        End Using
    End Sub

    <Fact>
    Public Sub Les_lecteurs_s_allument_s_eteignent_et_le_bus_se_remet_a_zero_par_salves()
        Using ligne As New BoardBus("COM61", "reader") ' keeps the raw bytes
            Dim t As New Trans
            t.OpenCom(61)
            t.CommandePIC.AllumerLecteur()
            t.CommandePIC.EteindreLecteur()
            t.CommandePIC.RazCIB()
            t.CloseCom()
            ' Five runs of a repeated byte, 90 bytes in all, are compared exactly and in the order
            ' of the three calls.
            Dim attendu = StrDup(10, ChrW(5)) & StrDup(10, ChrW(7)) & StrDup(5, ChrW(4)) & StrDup(5, ChrW(3)) & StrDup(60, ChrW(6))
            Assert.True(Attendre(Function() ligne.Lire(".out") = attendu))
        End Using
    End Sub

    <Fact>
    Public Sub ShowTrans_montre_les_cartes_et_trace_les_trames()
        Using bus As New BoardBus("COM62", "bus 11:A")
            Dim t As New Trans
            t.CartesPIC.Add(11, Carte(11, CartePIC.TypePIC.PICAfficheur))
            t.OpenCom(62)
            t.StartTrans()
            t.StopTrans()
            t.ShowTrans()
            Dim f = Application.OpenForms.Cast(Of Form).Single(Function(x) x.Text = "Trans PIC")
            t.CommandePIC.Afficher(11, "Salut", "")
            t.CloseCom()
            Assert.Equal(11, f.Controls.OfType(Of ListBox).Single.SelectedItem)
            ' The trace holds the board address, a ChrW(2) separator and then the frame text.
            Assert.Contains("11" & ChrW(2) & "0BXH01I0Salut", f.Controls.OfType(Of RichTextBox).Single.Text)
            f.Close()
            ' After Close, the same form instance becomes visible again through ShowTrans, so
            ' closing only hides it.
            Assert.False(f.Visible)
            t.ShowTrans()
            Assert.True(f.Visible)
            ' The form is hidden so it does not stay shown after the test.
            f.Hide()
        End Using
    End Sub

    <Fact>
    Public Sub Un_lecteur_serie_simple_leve_Trans_et_sonne()
        Using lecteur As New BoardBus("COM63", "reader")
            ' With ConnectPIC False, the line carries a plain serial reader: its frames end with
            ' CR and carry no board address.
            Dim t As New Trans With {.ConnectPIC = False}, lus As New List(Of TransEventArgs)
            AddHandler t.Trans, Sub(s, e) lus.Add(e)
            Assert.True(t.OpenCom(63))
            t.StartTrans()
            lecteur.Envoyer("12365530" & vbCr)
            Assert.True(Attendre(Function() lus.Count = 1))
            t.StopTrans()
            ' Trame keeps the raw frame, and CarteDecodee gives the same decoded value as the bus
            ' frame 12365530 in the earlier test.
            Assert.Equal({"12365530", "12300005"}, {lus(0).Trame, lus(0).CarteDecodee})
            t.Buzzer()
            t.CloseCom()
            ' On a plain reader, Buzzer sends five bytes followed by "SR", and the test waits for
            ' that exact output.
            Assert.True(Attendre(Function() lecteur.Lire(".out") = StrDup(5, ChrW(7)) & "SR"))
        End Using
    End Sub

End Class
