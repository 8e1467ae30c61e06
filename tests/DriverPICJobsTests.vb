Imports System.IO
Imports System.Windows.Forms
Imports VELRELIA.DriverPIC
Imports VELRELIA.Global
Imports C = VELRELIA.DriverPIC.frmTransPIC.ChampsUtilsTicket
Imports P = VELRELIA.DriverPIC.Printer

''' <summary>Part 003: the jobs of frmTransPIC on the BoardBus stand-in (COM30 to COM39), then the line errors.</summary>
<Collection("ConfigIPK")>
Public Class DriverPICJobsTests

    ''' <summary>GridPic keys of boards written "address:type code:application[:key=value...]", then the other pairs.</summary>
    Private Shared Function Cartes(liste() As String, ParamArray kv() As Object) As Object()
        ' Builds the flat key/value list that DriverPICTests.Config receives: the board count
        ' first, then each board's keys prefixed with its list index, not its address. For
        ' example, "10:1:19:Afficheur=11:Lecteur2=12" at index 0 gives GridPic0_AdressePic=10,
        ' GridPic0_Type=1, GridPic0_Application=19, GridPic0_Afficheur=11 and
        ' GridPic0_Lecteur2=12.
        Dim l As New List(Of Object) From {"GridPic_NbCarte", liste.Length}
        For i = 0 To liste.Length - 1
            ' Each entry needs at least three colon-separated parts, or a(2) throws.
            Dim a = liste(i).Split(":"c), k = "GridPic" & i & "_"
            l.AddRange({k & "AdressePic", a(0), k & "Type", a(1), k & "Application", a(2)})
            ' Extra parts must contain "="; the part before it is the key suffix and the part
            ' after it is kept as a string value.
            For Each x In a.Skip(3) : l.AddRange({k & x.Split("="c)(0), x.Split("="c)(1)}) : Next
        Next
        ' The caller's other pairs go after all the board keys, so the alternating key, value
        ' order is kept.
        Return l.Concat(kv).ToArray()
    End Function

    ''' <summary>The form on the board line COMn, opened.</summary>
    Private Shared Function Brancher(f As frmTransPIC, com As Integer) As frmTransPIC
        ' The form is built on port 0, so its boards come from the configuration; setting PortCom
        ' afterwards attaches it to the bus line before the port is opened.
        f.PortCom = com
        Assert.Equal("0", f.OuvrirPort())
        Return f
    End Function

    ''' <summary>The frames the bus received since the previous call (the stand-in logs one line per frame).</summary>
    Private Shared Function Trames(bus As BoardBus, ByRef lues As Integer) As String()
        ' The form does not wait for a reply to some frames, so the log can lag behind the calls;
        ' the pause lets it catch up before reading.
        Threading.Thread.Sleep(150) ' frames sent without awaiting a reply
        Dim l = bus.Lire(".out").Split({vbLf}, StringSplitOptions.RemoveEmptyEntries)
        Dim r = l.Skip(lues).ToArray()
        lues = l.Length
        Return r
    End Function

    ''' <summary>The trace window's control of type T (with this text).</summary>
    Private Shared Function Ctl(Of T As Control)(f As Form, Optional texte As String = Nothing) As T
        ' Searches only two levels: each top-level control plus its direct children. Last takes
        ' the final match in that order and throws if nothing matches.
        Return f.Controls.Cast(Of Control).SelectMany(Function(c) c.Controls.Cast(Of Control).Concat({c})).OfType(Of T).Last(Function(c) texte Is Nothing OrElse c.Text = texte)
    End Function

    ''' <summary>A table whose columns take the type of their first non-null value.</summary>
    Private Shared Function Table(nom As String, colonnes As String, ParamArray lignes As Object()()) As DataTable
        Dim t As New DataTable(nom), c = colonnes.Split(","c)
        For i = 0 To c.Length - 1
            ' A column's type comes from its first non-DBNull value across the rows; if every row
            ' holds DBNull, FirstOrDefault gives Nothing and the column becomes String. Formule_Id
            ' in the repas ticket is such a column.
            Dim v = lignes.Select(Function(l) l(i)).FirstOrDefault(Function(o) Not IsDBNull(o))
            t.Columns.Add(c(i), If(v Is Nothing, GetType(String), v.GetType()))
        Next
        ' Each row's values are added in column order, so every row array must line up with the
        ' column list.
        For Each l In lignes : t.Rows.Add(l) : Next
        Return t
    End Function

    ''' <summary>
    ''' Groups the tables into one DataSet, for the tickets that read several named tables.
    ''' </summary>
    Private Shared Function Jeu(ParamArray t() As DataTable) As DataSet
        Dim ds As New DataSet
        ds.Tables.AddRange(t)
        Return ds
    End Function

    ''' <summary>
    ''' Formats amounts with the same converter the production code uses, so the expected lines
    ''' match its output exactly.
    ''' </summary>
    Private Shared Function D(montant As Integer) As String
        Return VELRELIA.Conversion.Convert.AmountToDecimal(montant)
    End Function

    <Fact>
    Public Sub L_autoconfiguration_trouve_les_cartes_et_le_mode_test_remonte_l_etat_du_DAP()
        ' Describes each board as address, numeric type, type letter (plus H when hybrid), program
        ' and version, and application, sorted by address so the dictionary's order does not
        ' matter.
        Dim decrire = Function(f As frmTransPIC) f.CartesPIC.Values.Cast(Of CartePIC).OrderBy(Function(c) c.Adresse).Select(
            Function(c) $"{c.Adresse} {CInt(c.Type)} {c.TypeLetter}{If(c.Hybride, "H", "")} {c.Programme}{c.Version} {c.Application}").ToArray()
        ' Type codes 0 to 7 from the configuration: codes 0, 1, 4 and 7 all become type 1 (letters
        ' T, R, H, B), which gives the four readers counted by NbLecteurs. Configured boards show
        ' program and version "00".
        DriverPICTests.Config(Cartes({"1:0:1", "2:1:1", "3:2:1", "4:3:1", "5:4:1", "6:5:1", "7:6:1", "8:7:1"}))
        Using f As New frmTransPIC(0, Appli.GestionRepas)
            Assert.Equal({"1 1 T 00 1", "2 1 R 00 1", "3 2 A 00 1", "4 3 O 00 1", "5 1 H 00 1", "6 4 P 00 1", "7 5 D 00 1", "8 1 B 00 1"}, decrire(f))
            Assert.Equal(4, f.NbLecteurs)
        End Using
        ' With no configured boards and a real port, the form finds the boards on the bus. Board
        ' 12 reports program and version 34; the others report 11.
        DriverPICTests.Config()
        Using bus As New BoardBus("COM30", "bus 10:R 11:A 12:B34 13:O 70:D 80:P"), f As New frmTransPIC(30, Appli.GestionRepas)
            Assert.Equal({"10 1 R 11 1", "11 2 A 11 1", "12 1 B 34 1", "13 3 O 11 1", "70 5 D 11 1", "80 4 P 11 1"}, decrire(f))
            Assert.Null(f.LastErrorAutoConf)
            ' Autoconfiguration leaves exactly these two frames in the log.
            Assert.Equal({"FEC", "FFZ"}, Trames(bus, 0))
            Dim daps As New List(Of EtatDAPEventArgs), trans As New List(Of String)
            AddHandler f.EtatDAP, Sub(s, e) daps.Add(e)
            AddHandler f.Trans, Sub(s, e) trans.Add(e.PIC.Adresse & "=" & e.Trame)
            ' The reply for board 70 is queued before test mode is switched on, so the next poll
            ' of the DAP board decodes it into the one EtatDAP event checked below.
            bus.Envoyer("70 1,2,3,4")
            f.TestMateriel = True
            ' In test mode GetCarte returns no badge. It polls every board and raises Trans for
            ' each one with the frame it sent.
            Assert.Equal("", f.GetCarte())
            Dim dap = daps.Single()
            Assert.Equal(70, dap.Adresse)
            ' These asserts fix how the queued reply "1,2,3,4" maps onto the input and output
            ' flags.
            Assert.Equal({True, False, False, True, False}, {dap.EntreeDAP.AscenseurEnBas, dap.EntreeDAP.PoussoirArret, dap.SortieDAP.Buzzer,
                                                            dap.EntreeDAP.ElectroAimantDeverouille, dap.EntreeDAP.GaletSortiePlateau})
            Assert.Equal({True, True}, {dap.SortieDAP.Montee, dap.SortieDAP.Descente})
            ' Sorted because the event order need not follow addresses. Readers are polled with an
            ' empty frame, the DAP with 46YABCD and the dispenser with S0.
            Assert.Equal({"10=;", "11=;", "12=;", "13=;", "70=46YABCD;", "80=S0;"}, trans.OrderBy(Function(t) t))
            f.TestMateriel = False
            ' Once test mode is off, a reader reply comes back as the badge with a ";" terminator.
            bus.Envoyer("12 12345678")
            Assert.Equal("12345678;", f.GetCarte())
            ' No second DAP event: outside test mode the DAP state is not raised.
            Assert.Single(daps)
        End Using
    End Sub

    ''' <summary>
    ''' Board 10 names display 11 and Bluetooth reader 12; display board 13 names itself as its
    ''' display.
    ''' </summary>
    Private Shared ReadOnly Afficheurs() As String = {"10:1:19:Afficheur=11:Lecteur2=12", "11:2:19", "12:7:19", "13:4:19:Afficheur=13"}

    <Fact>
    Public Sub Les_messages_des_afficheurs_et_des_lecteurs_Bluetooth_arrivent_sur_le_bus()
        DriverPICTests.Config(Cartes(Afficheurs))
        ' Boards come from the configuration, not from autoconfiguration. n carries the log
        ' position from one Trames call to the next.
        Using bus As New BoardBus("COM31", "bus 10:R 11:A 12:B 13:R"), f = Brancher(New frmTransPIC(0, Appli.GestionRepas), 31)
            ' Twenty copies of the log's "<14>" token, as the test-pattern frames below print
            ' them.
            Dim n = 0, ctl14 = String.Concat(Enumerable.Repeat("<14>", 20))
            f.AfficherPartout("Bonjour", "Passez la carte")
            ' Each display line is padded to 20 characters: "Bonjour" plus 13 spaces, "Passez la
            ' carte" plus 5. Display 11 gets one frame per line (H and L), display 13 one combined
            ' frame. The frames are sorted because the two boards are written in no fixed order.
            Assert.Equal({"0BXH01I0Bonjour" & Space(13), "0BXL01I0Passez la carte" & Space(5), "0DX02Bonjour" & Space(9) & "Passez la main  "},
                         Trames(bus, n).OrderBy(Function(t) t))
            f.TesterAfficheur()
            f.SetMessageVeille___Obsolete___Utiliser___Trans_SetMessageVeille(11)
            f.SetMessageStop___Obsolete___Utiliser___Trans_SetMessageStop(11)
            f.SetMessageBloque___Obsolete___Utiliser___Trans_SetMessageBloque(11)
            f.AfficherGraphique(New AfficheurGraphique(11, frmTransPIC.Voyant.Vert), New List(Of String) From {"Menu", "", "Frites"})
            ' In call order: the test pattern, then the standby, stop and blocked messages, then
            ' the graphic frames. The empty middle line of the graphic list sends no frame.
            Assert.Equal({"0BXH01Y0" & Space(20), "0BXL01Y0" & Space(20), "0BXH01i1" & ctl14, "0BXL01i0" & ctl14,
                          "0BXH01IARESERVATION EN COURS" & Space(20), "0BXL01IA" & Space(22) & "PASSEZ VOTRE CARTE",
                          "0BXH01Y0STOP" & Space(16), "0BXL01Y0VEUILLEZ PATIENTER  ",
                          "0BXH00YA      BORNE BLOQUEE" & Space(21), "0BXL00YA" & Space(27) & "BORNE BLOQUEE",
                          "0BXG1000", "0BXG0001Menu", "0BXG0041Frites"}, Trames(bus, n))
            ' The time is captured before the call. For 14 December 2024 the expected prefix is
            ' 0BQ, 0E (day 14), B (month 11, zero-based), 7C (2024 − 1900 = 124), followed by six
            ' hex digits and 0001.
            Dim h = Now
            f.SynchroDateTime()
            Assert.Matches("^0BQ" & h.Day.ToString("X2") & (h.Month - 1).ToString("X") & (h.Year - 1900).ToString("X2") & "[0-9A-F]{6}0001$", Trames(bus, n).Single())
            ' Bluetooth frames carry a number (0 unless one is given), the text between "<0B>"
            ' separators, and a light digit: Vert gives 1, Rouge 2, Aucun 0.
            f.Bluetooth(12, "Bonjour", frmTransPIC.Voyant.Vert)
            ' The 35-character text comes out cut to 25 characters.
            f.Bluetooth(12, 42, StrDup(35, "x"), frmTransPIC.Voyant.Rouge)
            ' Addressing board 10 still produces a frame starting "0C": the message goes to the
            ' Bluetooth reader 12 that board 10 names.
            f.Bluetooth(CType(f.CartesPIC(10), CartePIC), "Solde 3,20", frmTransPIC.Voyant.Aucun)
            f.BluetoothDirect(CType(f.CartesPIC(10), CartePIC), "Salut")
            ' Direct messages have no separators and no light digit, and are cut to 30 characters
            ' here.
            f.BluetoothDirect(12, StrDup(40, "y"))
            f.TesterBluetooth(12)
            ' TesterBluetooth sends a blank message with light 2, then the test pattern with light
            ' 1.
            Assert.Equal({"0CX0<0B>Bonjour<0B>1", "0CX42<0B>" & StrDup(25, "x") & "<0B>2", "0CX0<0B>Solde 3,20<0B>0", "0CXSalut", "0CX" & StrDup(30, "y"),
                          "0CX0<0B> <0B>2", "0CX0<0B>" & ctl14 & "<0B>1"}, Trames(bus, n))
        End Using
    End Sub

    <Fact>
    Public Sub Les_bips_suivent_leur_motif_et_se_taisent_sans_duree()
        DriverPICTests.Config(Cartes({"10:1:1", "12:1:1"}))
        Using bus As New BoardBus("COM32", "bus 10:R 12:R"), f = Brancher(New frmTransPIC(0, Appli.GestionRepas), 32)
            Dim n = 0
            ' Each frame starts with the board address in two hex digits (10 as 0A, 12 as 0C).
            ' BeepBis gives two W/V pairs and a trailing V; BeepTer gives three pairs and a
            ' trailing V.
            f.BeepBis(10)
            f.BeepTer(12)
            Assert.Equal(Split("0AW 0AV 0AW 0AV 0AV 0CW 0CV 0CW 0CV 0CW 0CV 0CV"), Trames(bus, n))
            f.Alarme()
            ' With no address, each of the two readers gets six W V V triplets: 2 × 6 × 3 = 36
            ' frames.
            Assert.Equal(36, Trames(bus, n).Length)
            f.Alarme(10)
            Assert.Equal(Split(Trim(String.Concat(Enumerable.Repeat("0AW 0AV 0AV ", 6)))), Trames(bus, n))
            ' The configuration is reloaded while the form is open, and the form picks it up. A
            ' buzzer duration of 0 silences both the beeps and the alarm.
            DriverPICTests.Config(Cartes({"10:1:1"}, "iSelfBuzDuree", 0))
            f.BeepBis(10)
            f.Alarme(10)
            Assert.Empty(Trames(bus, n))
        End Using
    End Sub

    <Fact>
    Public Sub Les_portiques_relais_et_totalisateurs_recoivent_leurs_commandes()
        ' The open duration of 3 shows up as the 3 in the S3 passage frames.
        DriverPICTests.Config(Cartes({"10:1:1", "13:3:1", "14:3:1"}, "iSelfDureeOuverture", 3))
        Using bus As New BoardBus("COM32", "bus 10:R 13:O 14:O"), f = Brancher(New frmTransPIC(0, Appli.GestionRepas), 32)
            Dim n = 0
            ' With an address, LaisserPasser returns the reply "S;". Without an address it sends
            ' the same S3 frame to reader 10, the only reader.
            Assert.Equal("S;", f.LaisserPasser(10))
            f.LaisserPasser()
            f.NotLaisserPasser(10)
            f.Distribution(10)
            ' Per command, Relais sends T (Travail), R (Repos) or T then R (Impulsion). RelaisRC3
            ' sends P+, P- or P+ then P-.
            For Each r In {frmTransPIC.CommandeRelais.Travail, frmTransPIC.CommandeRelais.Repos, frmTransPIC.CommandeRelais.Impulsion}
                f.Relais(10, r)
                f.RelaisRC3(10, r)
            Next
            ' Board 13 appears as 0D. The count goes after S.
            f.Totaliser(13, 42)
            Assert.Equal(Split("0AS3 0AS3 0AS0 0AS1 0AT 0AP+ 0AR 0AP- 0AT 0AR 0AP+ 0AP- 0DS42"), Trames(bus, n))
            ' With only a count, every totalizer gets it: 13 (0D) and 14 (0E). The frames are
            ' sorted because the two boards are written in no fixed order.
            f.Totaliser(7)
            Assert.Equal({"0DS7", "0ES7"}, Trames(bus, n).OrderBy(Function(t) t))
        End Using
    End Sub

    <Fact>
    Public Sub Le_depileur_de_la_carte_distribue_donne_son_etat_et_se_remet_a_zero()
        ' Type code 5 makes a card dispenser (letter P, as in the autoconfiguration test).
        DriverPICTests.Config(Cartes({"80:5:1"}))
        Using bus As New BoardBus("COM33", "bus 80:P"), f = Brancher(New frmTransPIC(0, Appli.GestionRepas), 33)
            Dim n = 0, etats As New List(Of String)
            AddHandler f.EtatDepileur, Sub(s, e) etats.Add(e.EtatCBDepil)
            ' Without an address the dispenser at 80 (50 in hex) is used. The reply is returned
            ' with a ";" terminator.
            Assert.Equal("S1;", f.DepilerCarte())
            Assert.Equal("S1", f.GetEtatDepileur(80))
            ' The queued SD reply makes this read return empty; the following read returns S0.
            bus.Envoyer("80 SD")
            Assert.Equal("", f.GetEtatDepileur(80))
            Assert.Equal("S0", f.GetEtatDepileur(80))
            bus.Envoyer("80 S0 0")
            ' The queued "S0 0" reply makes the next dispense report SB.
            Assert.Equal("SB;", f.DepilerCarte(80))
            Assert.Equal("Magasin cartes vide", f.CodeErrDepileurToString("SB"))
            ' The event fires once for each GetEtatDepileur call, carrying the value that call
            ' returned; the DepilerCarte calls add none.
            Assert.Equal({"S1", "", "S0"}, etats)
            Assert.Equal(Split("50S1 50Y 50Y 50X 50Y 50S1"), Trames(bus, n))
        End Using
    End Sub

    <Fact>
    Public Sub Les_parametres_du_DAP_l_alimentation_des_lecteurs_et_le_mode_transparent_passent_sur_le_bus()
        DriverPICTests.Config(Cartes({"70:6:1", "10:1:1"}))
        Using bus As New BoardBus("COM33", "bus 70:D 10:R"), f = Brancher(New frmTransPIC(0, Appli.GestionRepas), 33)
            Dim n = 0
            ' The parameters go to the DAP at 70 (46 in hex) as an M frame. GetParametres returns
            ' the stored string and sends a bare M frame.
            f.SetParametres(70, "0A12")
            Assert.Equal("0A12", f.GetParametres())
            f.Allumer()
            f.Eteindre()
            ' RazCIB sends the same FEC frame that autoconfiguration sends. Allumer and Eteindre
            ' send FEL1 and FEL0.
            f.RazCIB()
            f.RazLecteur(10)
            f.ActiverModeTransparent(10)
            f.DesactiverModeTransparent()
            ' Interroger returns the reader's reply; with nothing queued, that is just the ";"
            ' terminator.
            Assert.Equal(";", f.Interroger(10))
            Assert.Equal(Split("46M0A12 46M FEL1 FEL0 FEC 0AY 0AY 0AY 0AY 0AY 0AY 0AO 0AY"), Trames(bus, n))
        End Using
    End Sub

    <Fact>
    Public Sub Les_huit_tickets_cafet_passent_par_la_carte_ou_par_le_port_imprimante()
        ' This printer encoder only builds the expected byte sequences, so the asserts compare
        ' encoded text with encoded text.
        Dim cbm As New CBM750
        ' These fields are shared by every ticket in the loop. ArticleCafet is replaced on each
        ' pass, and PassagesCafetParService stays set once assigned.
        Dim champs As New Hashtable From {{C.Etablissement, "Lycée Hugo"}, {C.BornePassage, 2}, {C.NumeroTicket, 7}, {C.NumeroReleve, 3},
            {C.Date, "14/12/2024"}, {C.Usage, "Déjeuner"}, {C.Monnaie, "Euro"}, {C.NumeroPrecommande, -1}, {C.EntetePerso, "Bienvenue"},
            {C.MontantTotal, "3,00"}, {C.ImprimeTva, True}, {C.Nom, "DUPONT"}, {C.Prenom, "Jean"}, {C.Mode, Mode.Solde}, {C.PiedPerso, ""},
            {C.NbPrecommande, 4}, {C.SyntheseGlobale, False}}
        ' Item 0 of each entry goes into ArticleCafet; the other items are lines the print must
        ' contain. Amounts are in hundredths and VAT rates in hundredths of a percent: 2 × 1,50 =
        ' 3,00 at 5.5% gives 300 × 5.5 / 105.5 ≈ 15.64, printed as 16. Likewise 450 gives 23 and
        ' 250 gives 13.
        Dim tickets As New Dictionary(Of frmTransPIC.TypeTicketCafet, Object()) From {
            {frmTransPIC.TypeTicketCafet.TicketRepas, {Table("", "Tva_Taux,Formule_Id,Formule,ArticleOffert,Article_Id,Remise,Article_Lib,Prix_Montant,Nb_Article,Article_Plateau,Article_Detache,Article_Nb_Points",
                {550, DBNull.Value, False, False, 5, False, "Café", 1.5D, 2, False, False, 0}),
                cbm.PreparerLigne("Total TTC : 3,00", P.FontStyle.Gras, P.FontTaille.Double, , P.Alignement.Droite),
                cbm.PreparerLigne("Dont TVA " & D(550) & " % = " & D(16), , , , P.Alignement.Droite), cbm.PreparerLigne("DUPONT Jean", , , P.FontCouleur.Rouge)}},
            {frmTransPIC.TypeTicketCafet.ListArticle, {Table("", "Article_Clavier,Formule_Id,Formule_Lib,Article_Nb_Points,Famille_Id,Famille_Lib,Article_Lib",
                {"65", DBNull.Value, DBNull.Value, 2, 1, "Boissons", "Coca"}), cbm.PreparerLigne("Coca" & Space(19) & " A" & Space(7) & "2"), cbm.PreparerLigne("Boissons", P.FontStyle.Gras)}},
            {frmTransPIC.TypeTicketCafet.Passage, {Nothing, cbm.PreparerLigne(" Tarif 3..........12"), cbm.PreparerLigne("Total général.....12", P.FontStyle.Gras)}},
            {frmTransPIC.TypeTicketCafet.Synthese, {Jeu(Table("Article", "isFormule,inFormule,Montant,Tva_Taux,Nb_Article,Article_Id,Article_Lib", {False, False, 450, 550, 3, 5, "Café"}),
                Table("Tarif", "Article_Id,Montant,Journal_Num_Tarif,Nb_Article", {5, 450, 1, 3})),
                cbm.PreparerLigne("Total TTC : " & D(450), P.FontStyle.Gras, P.FontTaille.Double, , P.Alignement.Droite),
                cbm.PreparerLigne("Dont TVA " & D(550) & " % = " & D(23), , , , P.Alignement.Droite)}},
            {frmTransPIC.TypeTicketCafet.CoutRevient, {Table("", "Article_Lib,Nb_Article,Montant,Prix_Revient", {"Café", 3, 450, 120}),
                cbm.PreparerLigne("Total vendu (Euros) = " & D(450), P.FontStyle.Gras, , , P.Alignement.Droite)}},
            {frmTransPIC.TypeTicketCafet.SyntheseEncaiss, {Jeu(Table("", "Mnt,DateEncaiss", {1200, #12/14/2024 12:30#})),
                cbm.PreparerLigne("encaissé : " & D(1200) & " Euros", P.FontStyle.Gras, P.FontTaille.Double, , P.Alignement.Droite)}},
            {frmTransPIC.TypeTicketCafet.Precommande, {Jeu(Table("Hote", "Etab_Nom,EtabInfos_Adr1,EtabInfos_Adr2,EtabInfos_Cp,EtabInfos_Ville,Precommande_Num,usage,Passage_Reserv_Pour,Hote_Id,Hote_Elenom,Hote_Elepre,Regime_Lib,Division_Divcod",
                    {"Lycée Hugo", "1 rue Haute", DBNull.Value, "75000", "Paris", 2109, "déjeuner", #12/16/2024#, 8, "DURAND", "Léa", "DP", "2A"}),
                Table("Precommande", "Hote_Id,Tva_Taux,Remise,Formule_Id,Formule_Length,Formule_Nb_Points,Article_Nb_Points,Nb_Article,Article_Nb_Points_Fidelite,Article_Offert,Formule_Lib,Article_Lib",
                    {8, 550, False, DBNull.Value, 0, DBNull.Value, 250, 1, DBNull.Value, False, DBNull.Value, "Sandwich"})),
                cbm.PreparerLigne("PRECOMMANDE 2109", P.FontStyle.Gras, P.FontTaille.Espace, , P.Alignement.Centrer), cbm.PreparerLigne("75000 Paris", , , , P.Alignement.Centrer),
                cbm.PreparerLigne("Total TTC : " & D(250), P.FontStyle.Gras, P.FontTaille.Double, , P.Alignement.Droite), cbm.PreparerLigne("DURAND Léa", , , P.FontCouleur.Rouge),
                cbm.PreparerLigne("Dont TVA " & D(550) & " % = " & D(13), , , , P.Alignement.Droite)}},
            {frmTransPIC.TypeTicketCafet.SynthesePrecommande, {Table("", "Article_Lib,total", {"Sandwich", 4}),
                cbm.PreparerLigne("Nombre de précommandes : 4|40|0|", , , , P.Alignement.Justifier), cbm.PreparerLigne("SYNTHESE DES PRECOMMANDES", , , , P.Alignement.Centrer)}}}
        ' Only the Passage ticket reads this data set. The tariff line shows 12 passages under
        ' tariff 3.
        Dim passages = Jeu(Table("Service", "JournalResto_Cft_Service", {1}), Table("Tarif", "JournalResto_Cft_Service,Journal_Num_Tarif,Nb_Tarif", {1, 3, 12}),
                           Table("Elecom", "JournalResto_Cft_Service,Hote_Elecom,Nb_Elecom", {1, "Eleve", 12}))
        Using bus As New BoardBus("COM34", "bus 10:R"), imp As New BoardBus("COM35", "printer")
            ' A printer model with no printer port sends tickets through board 10. The bus writes
            ' them to COM34.10.prn, which bus.Lire(".10.prn") reads.
            DriverPICTests.Config(Cartes({"10:1:3"}, "iCFTImpModel", 1))
            Using f = Brancher(New frmTransPIC(0, Appli.Cafet), 34)
                For Each t In tickets
                    champs(C.ArticleCafet) = t.Value(0)
                    If t.Key = frmTransPIC.TypeTicketCafet.Passage Then champs(C.PassagesCafetParService) = passages
                    f.ImprimerTicketCafet(10, champs, t.Key)
                    Dim prn = bus.Lire(".10.prn")
                    ' Only the precommande ticket ends with a partial paper cut; the others end
                    ' with a full cut.
                    Assert.EndsWith(If(t.Key = frmTransPIC.TypeTicketCafet.Precommande, cbm.PreparerCoupure(P.CoupurePapier.Partiel), cbm.PreparerCoupure(P.CoupurePapier.Total)), prn)
                    For Each l In t.Value.Skip(1) : Assert.Contains(CStr(l), prn) : Next
                    ' The file is deleted so the next pass reads only its own ticket.
                    File.Delete("COM34.10.prn")
                Next
                ' VAT is summed per rate. Menu and Café at 5.5% total 2110, and 2110 × 5.5 / 105.5
                ' = 110. Vin at 20% gives 1200 × 20 / 120 = 200.
                champs(C.ArticleCafet) = Jeu(Table("Article", "isFormule,inFormule,Montant,Tva_Taux,Nb_Article,Article_Id,Article_Lib",
                    {True, False, 1055, 550, 1, 5, "Menu"}, {False, False, 1200, 2000, 1, 6, "Vin"}, {False, False, 1055, 550, 1, 7, "Café"}),
                    Table("Tarif", "Article_Id,Montant,Journal_Num_Tarif,Nb_Article", {5, 1055, 1, 1}))
                f.ImprimerTicketCafet(10, champs, frmTransPIC.TypeTicketCafet.Synthese)
                Dim tva = bus.Lire(".10.prn")
                Assert.Contains(cbm.PreparerLigne("Dont TVA " & D(550) & " % = " & D(110), , , , P.Alignement.Droite), tva)
                Assert.Contains(cbm.PreparerLigne("Dont TVA " & D(2000) & " % = " & D(200), , , , P.Alignement.Droite), tva)
                File.Delete("COM34.10.prn")
            End Using
            ' With a printer port set, the ticket goes to COM35 instead, and the board's file
            ' stays empty.
            DriverPICTests.Config(Cartes({"10:1:3"}, "iCFTImpModel", 1, "iCFTImpPortCom", 35))
            Using f = Brancher(New frmTransPIC(0, Appli.Cafet), 34)
                champs(C.ArticleCafet) = tickets(frmTransPIC.TypeTicketCafet.CoutRevient)(0)
                f.ImprimerTicketCafet(10, champs, frmTransPIC.TypeTicketCafet.CoutRevient)
            End Using
            ' The write to the printer port does not complete before the call returns, so the test
            ' pauses before reading.
            Threading.Thread.Sleep(200)
            Assert.Contains(CStr(tickets(frmTransPIC.TypeTicketCafet.CoutRevient)(1)), imp.Lire(".out"))
            Assert.Equal("", bus.Lire(".10.prn"))
        End Using
    End Sub

    <Fact>
    Public Sub Les_tickets_de_la_borne_passent_par_la_carte_ou_par_le_port_imprimante_qui_remonte_son_etat()
        Dim tg As New TG2460, cbm As New CBM750
        Dim champs As New Hashtable From {{C.NumeroSerie, "S1"}, {C.BornePassage, 2}, {C.Etablissement, "Lycée Hugo"}, {C.Nom, "DUPONT"}, {C.Prenom, "Jean"},
            {C.Carte1, "12345678"}, {C.Carte2, "Valable ce jour"}, {C.Regime, "DP"}, {C.Division, "2A"}, {C.SoldeArgent, "7,00"}, {C.SoldeRepas, 2},
            {C.UsageAbrev, "DEJ"}, {C.Usage, "Déjeuner"}, {C.DateRepasReserve, "16/12/2024"}, {C.BorneAutoriseSelf, 1}, {C.NbReservationsSelf, 2},
            {C.Date, New DataTable}, {C.Mode, Mode.Solde}, {C.EntetePerso, "Carte non délivrée"}, {C.PiedPerso, "Voir l'accueil"}, {C.Titre, "Carte jetable"},
            {C.Tarif, "3,50"}, {C.Monnaie, "Euro"}, {C.EleCom, 1}}
        ' Each CB field holds its own enum name, so every field prints as recognizable text; only
        ' the amount is a real value.
        Dim cb As New Hashtable
        For Each k In [Enum].GetValues(GetType(frmTransPIC.ChampsUtilsTicketCB)) : cb(k) = k.ToString : Next
        cb(frmTransPIC.ChampsUtilsTicketCB.Montant) = "12,00"
        Using bus As New BoardBus("COM36", "bus 10:R"), imp As New BoardBus("COM37", "printer")
            ' Port 0 sends the kiosk and self tickets through board 10; port 37 sends them to the
            ' printer line.
            For Each com In {0, 37}
                DriverPICTests.Config(Cartes({"10:1:1"}, "iKSKImpModel", 5, "iKSKImpPortCom", com, "iSelfImpModel", 1, "iSelfImpPortCom", com, "bSelfTicketCom", True))
                Dim etats As New List(Of String)
                Using f = Brancher(New frmTransPIC(0, Appli.Kiosk), 36)
                    ' Each printer state is logged as "no paper, paper jam, message".
                    AddHandler f.EtatPrinter, Sub(s, e) etats.Add($"{e.PasDePapier} {e.BourragePapier} {e.ErreurMsg.Trim}")
                    f.ImprimerTicketReserv(10, champs)
                    f.ImprimerTicketReservRecap(10, champs)
                    f.ImprimerTicketCB(10, cb)
                    f.ImprimeTicketCJNonDelivre(10, champs)
                    ' The disposable card is printed with an empty surname, and the surname is
                    ' restored afterwards because the later tickets share the same fields.
                    champs(C.Nom) = ""
                    f.ImprimerCarteJetable(10, champs)
                    champs(C.Nom) = "DUPONT"
                    f.ImprimerTest()
                    ' Only on the printer line does printing already raise one state event.
                    If com > 0 Then
                        Assert.Equal({"False False "}, etats)
                        ' The queued status reply is decoded into the second state, checked below.
                        imp.Envoyer("0,0,1,2,0,1")
                        f.StartEtatPrinter()
                        Dim fin = Now.AddSeconds(6)
                        ' Waits up to six seconds for the second event, pumping messages so the
                        ' form's handlers can run on this thread.
                        While etats.Count < 2 AndAlso Now < fin : Application.DoEvents() : Threading.Thread.Sleep(20) : End While
                        f.StopEtatPrinter()
                        Assert.Equal({"False False ", "True True Erreur sur coupe papier"}, etats)
                    End If
                End Using
                Using f = Brancher(New frmTransPIC(0, Appli.ParkingLocal), 36)
                    f.ImprimerTicketSelf(10, champs)
                    f.ImprimerTicketCarteInconnue(10, champs)
                End Using
                Threading.Thread.Sleep(200)
                ' Tickets from both forms end up in one place: the board file for port 0, the
                ' printer line's output for port 37.
                Dim prn = If(com = 0, bus.Lire(".10.prn"), imp.Lire(".out"))
                ' The self and unknown-card tickets use the CBM750 encoding; the kiosk tickets use
                ' TG2460. The test page shows address 10 through the board and 1 on the printer
                ' line.
                For Each l In {tg.PreparerLigne("BON POUR LE DÉJEUNER", , P.FontTaille.Double, P.FontCouleur.Rouge), tg.PreparerLigne("Aucune réservation pour ces dates"),
                        tg.PreparerLigne("MONTANT : 12,00", , P.FontTaille.Double), tg.PreparerLigne("Carte N°12345678", , , P.FontCouleur.Rouge), tg.CodeBarre("12345678"),
                        tg.PreparerLigne("TEST IMPRIMANTE", P.FontStyle.Gras, , , P.Alignement.Centrer), tg.PreparerLigne("Adresse " & If(com = 0, 10, 1)),
                        cbm.PreparerLigne("DUPONT Jean", , , P.FontCouleur.Rouge), cbm.PreparerLigne("CARTE INCONNUE : 12345678", , , P.FontCouleur.Rouge)}
                    Assert.Contains(l, prn)
                Next
                ' Through the board, nothing may reach the printer line.
                If com = 0 Then Assert.Equal("", imp.Lire(".out"))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub Le_lecteur_RS232_direct_rend_les_badges_et_recoit_les_trames()
        DriverPICTests.Config("bSelfLecteurRS232", True)
        Using rd As New BoardBus("COM38", "reader"), f As New frmTransPIC(38, Appli.Self)
            ' Pauses so the reader's bytes arrive before the buffer is read.
            Dim lire = Function()
                           Threading.Thread.Sleep(200)
                           Return f.GetCarteRS232()
                       End Function
            ' A badge ends at the carriage return, which is not returned.
            rd.Envoyer("12345678" & vbCr)
            Assert.Equal("12345678", lire())
            f.SetTrameDirectRS232("BIP")
            ' "1234" arrives before the reset and is discarded. "5678" arrives after it, has no
            ' terminator, and stays buffered, so the read returns nothing.
            rd.Envoyer("1234")
            Threading.Thread.Sleep(200)
            f.RazLecteurRS232()
            rd.Envoyer("5678")
            Assert.Equal("", lire())
            ' Reloading the configuration switches the open reader to the kiosk hybrid mode, where
            ' CR LF ends a badge.
            DriverPICTests.Config("bSelfLecteurRS232", True, "bKSKModeAPLON", True, "bKSKLecteurRS232", True, "bKSKRS232Hybride", True)
            rd.Envoyer("AB1234567" & vbCrLf)
            ' The bytes buffered after the reset are prepended to the next complete badge.
            Assert.Equal("5678AB1234567", lire())
            ' A badge without its terminator is held back until the rest arrives.
            rd.Envoyer("AB123456")
            Assert.Equal("", lire())
            rd.Envoyer("7" & vbCrLf)
            Assert.Equal("AB1234567", lire())
            ' The frame set earlier with SetTrameDirectRS232 is what was written to the reader.
            Assert.Equal("BIP", rd.Lire(".out"))
            Assert.Equal("0", f.FermerPortRS232())
        End Using
    End Sub

    <Fact>
    Public Sub Les_boutons_de_la_fenetre_de_trace_interrogent_effacent_et_changent_le_format()
        DriverPICTests.Config(Cartes({"10:1:1", "12:1:1"}))
        Using bus As New BoardBus("COM39", "bus 10:R"), f = Brancher(New frmTransPIC(0, Appli.GestionRepas), 39)
            f.ShowTrans()
            ' Produces traffic for the trace window: reader 10 answers, and reader 12 is not on
            ' the bus, so it logs an error.
            f.GetCarte()
            Dim trames = Ctl(Of RichTextBox)(f), erreurs = Ctl(Of ListBox)(f)
            Ctl(Of Button)(f, "Effacer trames").PerformClick()
            Ctl(Of Button)(f, "Interroger tout").PerformClick()
            Dim fr = ChrW(2) & "0AY" & ChrW(3) ' in ASCII: the address and frame sent, an ACK per byte received, the reply
            Assert.Contains("10" & fr & StrDup(5, ChrW(6)) & fr, trames.Text)
            ' The missing reader 12 gives error code -2.
            Assert.Contains(erreurs.Items.Cast(Of String), Function(e) e.EndsWith("Erreur u=-2 : pas de réponse PIC 12"))
            Ctl(Of Button)(f, "Effacer erreurs").PerformClick()
            Assert.Empty(erreurs.Items)
            Ctl(Of Button)(f, "Effacer trames").PerformClick()
            Assert.Equal("", trames.Text)
            ' Hexa switches the trace to space-separated byte values of the same traffic.
            Ctl(Of RadioButton)(f, "Hexa").Checked = True
            f.Interroger(10)
            Assert.StartsWith("02 30 41 59 03 02 06 30 06 41 06 59 06 03 06 ", trames.Text)
            Ctl(Of Button)(f, "Effacer trames").PerformClick()
            ' While paused, new traffic is not added to the trace.
            Ctl(Of CheckBox)(f, "Pause").Checked = True
            f.Interroger(10)
            Assert.Equal("", trames.Text)
        End Using
    End Sub

    <Fact>
    Public Sub Les_erreurs_de_ligne_donnent_leur_code_et_une_carte_muette_passe_hors_service()
        ' Board 12 is configured but absent from the bus.
        DriverPICTests.Config(Cartes({"10:1:1", "12:1:1"}))
        Using bus As New BoardBus("COM39", "bus 10:R"), f = Brancher(New frmTransPIC(0, Appli.GestionRepas), 39)
            Dim trans As New List(Of String)
            AddHandler f.Trans, Sub(s, e) trans.Add(e.Trame)
            ' Each of the three polls returns no badge, and board 12 is not yet listed as out of
            ' service.
            For i = 1 To 3
                Assert.Equal("", f.GetCarte())
                Assert.Equal("", f.ListePicHS)
            Next
            Assert.Equal(CartePIC.EtatPIC.HS, CType(f.CartesPIC(12), CartePIC).Etat)
            Assert.Equal(CartePIC.EtatPIC.Actif, CType(f.CartesPIC(10), CartePIC).Etat)
            ' The list of out-of-service boards fills only on the poll after 12 went HS.
            f.GetCarte()
            Assert.Equal("12. ", f.ListePicHS)
            ' Polling the out-of-service board directly still returns -2 and sets PasDeReponse.
            Assert.Equal("-2", f.GetTrans(12, "Y"))
            Assert.True(f.PasDeReponse)
            f.ShowTrans()
            ' The trace shows an out-of-order reply followed by the queued badge as "désordre";
            ' the call still returns -2.
            bus.Envoyer("10 !11" & vbLf & "10 12345678")
            Assert.Equal("-2", f.GetTrans(10, "Y"))
            Assert.Contains("désordre 10/0BY12345678;", Ctl(Of RichTextBox)(f).Text)
            ' A NAK from the board gives -6, and a full answer gives -3.
            bus.Envoyer("10 !NAK")
            Assert.Equal("-6", f.GetTrans(10, "Y"))
            bus.Envoyer("10 !FULL")
            Assert.Equal("-3", f.GetTrans(10, "Y"))
            ' After the first eight logged frames, only the three direct polls of board 10 and one
            ' FEC remain.
            Assert.Equal(Split("0AY 0AY 0AY FEC"), Trames(bus, 0).Skip(8))
            f.FermerPort()
            trans.Clear()
            ' Once the port is closed, GetCarte returns -9, and the Trans event carries the same
            ' code.
            Assert.Equal("-9", f.GetCarte())
            Assert.Equal("-9", trans.Last())
        End Using
    End Sub

End Class
