Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports VELRELIA.Global

''' <summary>
''' Cafeteria sales and pre-orders (through the TeamBox REST stand-in stubs/TeamBoxRest), kiosk payments
''' and replacement day-tickets, shop articles sold from a host account.
''' Host 1 (DUPONT Jean, card 4242, pupil, money mode) of establishment 1 is known to the database and the TeamBox.
''' </summary>
<Collection("BDD")>
Public Class CafetJobsTests
    Implements IClassFixture(Of CafetJobsTests.TeamBoxRest)

    ''' <summary>Runs stubs/TeamBoxRest (copied beside the tests) on a free port of 127.0.0.1, login caisse / secret.</summary>
    Public Class TeamBoxRest
        Implements IDisposable
        ''' <summary>
        ''' A free loopback port found at construction; Commun writes it into the database so calls
        ''' made through the configured box reach this process.
        ''' </summary>
        Public ReadOnly Port As Integer
        ''' <summary>
        ''' A temporary file that holds the JSON host list passed to the process with --hotes;
        ''' Dispose deletes it.
        ''' </summary>
        Private ReadOnly Hotes As String = Path.GetTempFileName()
        Private ReadOnly Proc As Process

        ''' <summary>
        ''' Finds a free port, writes host 1 (id 1, card 4242) to match the host that Commun
        ''' inserts, then starts the service with the caisse / secret login.
        ''' </summary>
        Public Sub New()
            Dim l As New TcpListener(IPAddress.Loopback, 0)
            ' The listener only reserves a port number; it is stopped before the process starts so
            ' that the process can bind the port.
            l.Start() : Port = CType(l.LocalEndpoint, IPEndPoint).Port : l.Stop()
            File.WriteAllText(Hotes, "[{""hoteId"":1,""hoteCarte"":4242,""hoteElenom"":""DUPONT"",""hoteElepre"":""Jean"",""configStocks"":true}]")
            Proc = Process.Start(New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TeamBoxRest.exe"),
                Port & " --user caisse --pwd secret --hotes """ & Hotes & """") With {.UseShellExecute = False, .RedirectStandardOutput = True})
            ' The first line on standard output means the service is ready; Nothing means the
            ' process ended before it wrote a line.
            If Proc.StandardOutput.ReadLine() Is Nothing Then Throw New InvalidOperationException("TeamBoxRest did not start")
        End Sub

        ''' <summary>Every token given so far is refused from now on.</summary>
        Public Sub Expirer()
            ' A GET on expire.rest makes the service refuse the tokens it has already given, which
            ' is how the token-renewal test gets a 401.
            Using c As New WebClient
                c.DownloadString("http://127.0.0.1:" & Port & "/TurboSelf/ws/expire.rest")
            End Using
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The process is killed and awaited before the host file is deleted, so the file is no
            ' longer in use.
            Proc.Kill()
            Proc.WaitForExit()
            File.Delete(Hotes)
        End Sub
    End Class

    ''' <summary>
    ''' The shared service process; its Port goes into the ZZZ_Pc row and Expirer is called by the
    ''' token test.
    ''' </summary>
    Private ReadOnly Box As TeamBoxRest

    Public Sub New(box As TeamBoxRest)
        Me.Box = box
    End Sub

    ' Establishment 1, host 1 and its accounts: 4 (class 4) and 7 (class 7) for the self, the cafeteria and the shop; the TeamBox.
    Private Function Commun() As String
        Return "INSERT INTO TSF_EtabInfos (EtabInfos_Id, EtabInfos_Adr1, EtabInfos_Cp, EtabInfos_Ville) VALUES (1, '1 rue Haute', '75001', 'Paris');" _
            & "INSERT INTO TSF_Etab VALUES (1, 'Lycée Test', 1); INSERT INTO TSF_EtabConfig (Etab_Id) VALUES (1);" _
            & "INSERT INTO TSF_HoteInfos (HoteInfos_Id) VALUES (1);" _
            & "INSERT INTO TSF_Hote (Hote_Id, Etab_Id, HoteInfos_Id, Hote_Elecom, Hote_Elenom, Hote_Elepre, Hote_Carte, Hote_Mode) VALUES (1, 1, 1, 0, 'DUPONT', 'Jean', 4242, 0);" _
            & "INSERT INTO TSF_HoteProfil (HoteProfil_Id, Hote_Id) VALUES (1, 1);" _
            & "INSERT INTO TSC_Compte (Compte_Id, Compte_Lib, Compte_Cpt_Affect) VALUES (4, 'Familles', '4111'), (7, 'Ventes', '7061');" _
            & "INSERT INTO TSC_CptAffect VALUES (1, 1, 4, 10), (2, 1, 7, 10), (3, 1, 4, 80), (4, 1, 7, 80);" _
            & "INSERT INTO ZZZ_Pc (Pc_Nom, Pc_Box, Pc_IpAddress) VALUES ('BOX', true, '127.0.0.1:" & Box.Port & "');"
    End Function

    ''' <summary>
    ''' A database at version 57 (the upgrade runs as in an application), then the cafeteria: tray family -1 and family 2
    ''' under family 1; articles 10 'Menu' (formula 1 made of 11), 11 'Sandwich', 12 'Jus'; pre-order 5 of host 1 for today.
    ''' </summary>
    Private Function BaseCafet(nom As String) As VELRELIA.Database.BddNpgsql
        ' Commun's rows go in before the upgrade, and the cafeteria rows are inserted only after
        ' MettreA57, into the schema as version 57 has it.
        Dim bdd = InitGlobal(nom, Commun())
        ' These must match the --user and --pwd given to the fixture process, or the service
        ' refuses the token requests.
        TeamBoxClientWS.User_Nom = "caisse" : TeamBoxClientWS.User_Pwd = "secret"
        MettreA57()
        ' VAT 1 at 550, trays in family -1, articles with points 400 (Menu), 0 (Sandwich) and 100
        ' (Jus), formula 1 made of Menu and Sandwich, pre-order 5 (number 17) with 2 Jus and 1
        ' Sandwich of formula 1, and tariff 1 priced 450.
        Assert.True(bdd.ExecuteCommand("INSERT INTO TSC_Tva VALUES (1, 550);" _
            & "INSERT INTO CFT_Famille (Famille_Id, Famille_Famille_Id, Famille_Lib) VALUES (1, NULL, 'Boissons'), (2, 1, 'Jus'), (-1, 1, 'Plateau');" _
            & "INSERT INTO CFT_Article (Article_Id, Famille_Id, Tva_Id, Article_Lib, Article_Nom, Article_Nb_Points) VALUES (10, -1, 1, 'Menu', 'Menu', 400), (11, 2, 1, 'Sandwich', 'Sandwich', 0), (12, 2, 1, 'Jus', 'Jus', 100);" _
            & "INSERT INTO CFT_Formule (Formule_Id, Article_Id) VALUES (1, 10); INSERT INTO CFT_FormuleArticle VALUES (1, 11);" _
            & "INSERT INTO RSV_Passage (Passage_Id, Hote_Id, Passage_Usage, Passage_Reserv_Pour, Passage_Borne_Self, Appli_Id, Passage_Ok) VALUES (1, 1, 3, CURRENT_DATE, 1, 3, true);" _
            & "INSERT INTO CFT_Precommande (Precommande_Id, Passage_Id, Precommande_Num) VALUES (5, 1, 17);" _
            & "INSERT INTO CFT_PrecommandeArticle (PrecommandeArticle_Id, Precommande_Id, Article_Id, Formule_Id, Quantite) VALUES (1, 5, 12, NULL, 2), (2, 5, 11, 1, 1);" _
            & "INSERT INTO TSC_Tarif VALUES (1, 1, 3, 1, 'Cafet élève', 0); INSERT INTO TSC_Prix VALUES (1, 1, 3, 450, 1); INSERT INTO TSC_HoteTarif VALUES (1, 1);"), bdd.ErrorMessage)
        Return bdd
    End Function

    ' A till's list (prices as text): formula 'Menu' 4.00 and its 'Sandwich', 3 'Jus' at 1.00 of which 1 cancelled (negative price line).
    Private Shared Function Panier() As DataTable
        ' Each column spec is "Name:Type", and the type is found with Type.GetType("System." &
        ' type), so only System type names work.
        Dim t As New DataTable
        For Each c In {"Article_Id:Int32", "Article_Lib:String", "Prix_Montant:String", "Article_Nb_Points:Int32", "Remise:Boolean", "Nb_Article:Int32",
                       "Article_Prix_Revient:Int32", "Tva_Taux:Int32", "Article_Plateau:Boolean", "Formule:Boolean", "Formule_Id:Int32"}
            ' Prix_Montant is a String column, and ToString("0.00") formats with the current
            ' culture, so the decimal separator follows the machine's settings.
            t.Columns.Add(c.Split(":"c)(0), Type.GetType("System." & c.Split(":"c)(1)))
        Next
        ' The basket totals 4.00 + 0.00 + 3 × 1.00 − 1.00 = 6.00, which is the 600 the tests pass
        ' as the amount. Formule_Id 1 ties Menu and Sandwich together.
        t.Rows.Add(10, "Menu", 4D.ToString("0.00"), 400, False, 1, 250, 550, True, True, 1)
        t.Rows.Add(11, "Sandwich", 0D.ToString("0.00"), 0, False, 1, DBNull.Value, 550, False, False, 1)
        t.Rows.Add(12, "Jus", 1D.ToString("0.00"), 100, False, 3, 40, 550, False, False, DBNull.Value)
        ' The cancelled juice is a separate row with a negative price and a quantity of 1, so the
        ' net juice count is 3 − 1 = 2.
        t.Rows.Add(12, "Jus", (-1D).ToString("0.00"), 0, False, 1, 40, 550, False, False, DBNull.Value)
        Return t
    End Function

    ''' <summary>
    ''' Shortcut for Lire's rows; Lire has already asserted that the select succeeded.
    ''' </summary>
    Private Shared Function Lignes(bdd As VELRELIA.Database.BddNpgsql, sql As String) As DataRowCollection
        Return Lire(bdd, sql).Rows
    End Function

    <Fact>
    Public Sub SavePassageCafet_ecrit_la_piece_les_consos_et_le_lien_de_formule()
        Dim bdd = BaseCafet("velrelia_j07a_cafet")
        Assert.True(Variables.BDD.BeginTransaction())
        ' Runs inside an explicit transaction on Variables.BDD. The arguments include host 1, a
        ' total of 600, accounts 4 and 7, serial 987654, ticket 12 and pre-order 5, which are the
        ' values the queries below look for.
        Assert.True(Resto.SavePassageCafet(1, Panier(), Usage.Dejeuner, 600, Now, Mode.Argent, 0, 1, 4, 7, 1000, "1", "Cafet élève", 0, "Cafétéria", False, "987654", False, 0, 12, 0, False, 5))
        Assert.True(Variables.BDD.CommitTransaction())

        ' One piece: 6.00 credited on 7, debited on 4; the ticket, the tray and the pre-order on the restaurant line.
        Dim j = Lignes(bdd, "SELECT Compte_Id, Journal_Mnt_Credit, Journal_Mnt_Debit, Journal_Acte, Journal_Piece, JournalResto_Cft_Ticket, JournalResto_Cft_Plateau, Precommande_Id" _
            & " FROM TSC_Journal LEFT JOIN TSC_JournalResto USING (Journal_Id) WHERE Journal_Num_Serie = 987654 ORDER BY Compte_Id")
        ' Rows are ordered by Compte_Id, so row 0 is the debited account 4 and row 1 the credited
        ' account 7.
        Assert.Equal({4, 7}, j.Cast(Of DataRow).Select(Function(r) CInt(r("Compte_Id"))))
        Assert.Equal(600, CInt(j(0)("Journal_Mnt_Debit")))
        Assert.Equal(600, CInt(j(1)("Journal_Mnt_Credit")))
        Assert.Equal(CInt(Acte.Cafeteria), CInt(j(0)("Journal_Acte")))
        Assert.Equal(j(0)("Journal_Piece"), j(1)("Journal_Piece"))
        ' Only the account 4 line is checked for the restaurant columns, as the LEFT JOIN returns
        ' them on that line.
        Assert.Equal("12 True 5", j(0)("JournalResto_Cft_Ticket") & " " & j(0)("JournalResto_Cft_Plateau") & " " & j(0)("Precommande_Id"))

        ' One conso per unit, 3 juices less the cancelled one; the sandwich points at the conso of its formula.
        Dim c = Lignes(bdd, "SELECT c.Article_Id, c.Conso_Mnt, p.Article_Id AS Parent FROM CFT_Conso c LEFT JOIN CFT_Conso p ON p.Conso_Id = c.Conso_Conso_Id ORDER BY c.Conso_Id")
        ' One conso per unit: Menu at 400 with no parent, Sandwich at 0 whose parent conso is the
        ' Menu's, and the juices 3 − 1 = 2 at 100 each. ToString on a DBNull parent gives "".
        Assert.Equal({"10:400:", "11:0:10", "12:100:", "12:100:"}, c.Cast(Of DataRow).Select(Function(r) r("Article_Id") & ":" & r("Conso_Mnt") & ":" & r("Parent").ToString))
        ' The balance starts from nothing, so a debit of 600 on account 4 leaves −600.
        Assert.Equal(-600, CInt(Lignes(bdd, "SELECT HoteCompteSolde_Solde FROM TSC_HoteCompteSolde WHERE Compte_Id = 4")(0)(0)))
    End Sub

    <Fact>
    Public Sub GetPrecommandeCafetToPrint_rend_l_hote_les_articles_et_le_tarif()
        BaseCafet("velrelia_j07a_print")
        ' Pre-order 5 from BaseCafet; the result is a DataSet with the tables Hote, Precommande
        ' and Tarif.
        Dim ds = Resto.GetPrecommandeCafetToPrint(5)
        Dim h = ds.Tables("Hote").Rows(0)
        Assert.Equal("DUPONT Lycée Test Paris 17", h("Hote_Elenom") & " " & h("Etab_Nom") & " " & h("EtabInfos_Ville") & " " & h("Precommande_Num"))
        Dim a = ds.Tables("Precommande").Rows
        ' Juice with no formula, and Sandwich shown with its formula's label, which comes from
        ' article 10 through CFT_Formule.
        Assert.Equal({"Jus:2:False:", "Sandwich:1:True:Menu"}, a.Cast(Of DataRow).Select(Function(r) r("Article_Lib") & ":" & r("Nb_Article") & ":" & r("Formule") & ":" & r("Formule_Lib").ToString))
        Assert.Equal(550, CInt(a(1)("Tva_Taux")))
        ' 450 is the TSC_Prix amount of tariff 1, linked to host 1 by TSC_HoteTarif.
        Assert.Equal(450, CInt(ds.Tables("Tarif").Rows(0)("Prix_Montant")))
    End Sub

    <Fact>
    Public Sub InsertOrUpdatePrecommande_cree_par_POST_puis_modifie_par_PUT()
        ' No upgrade here: the pre-order goes only to the REST service, so Commun's rows are
        ' enough.
        InitGlobal("velrelia_j07a_precommande", Commun())
        TeamBoxClientWS.User_Nom = "caisse" : TeamBoxClientWS.User_Pwd = "secret"
        ' An id of 0 asks for a new pre-order (POST); the id the service gives back is returned.
        Dim id = Resto.InsertOrUpdatePrecommande(1, Panier(), Usage.Dejeuner, 600, New Date(2030, 1, 10), 0)
        Assert.True(id > 0)
        Dim pc = TeamBoxClientWS.RestCall("/cafeteria/precommande/" & id)
        ' The service stores the amount in whole units, so 600 comes back as "6", and
        ' Usage.Dejeuner comes back as "3".
        Assert.Equal({"4242", "DUPONT", "6", "3"}, {pc("badge").ToString, pc("nom").ToString, pc("montant").ToString, pc("usage").ToString})
        ' The formula header is not sent; its component carries the formula; 3 juices less 1.
        Assert.Equal({"11:1:1", "12:0:2"}, Enumerable.Range(0, pc("articles").Count).Select(Function(i) pc("articles")(i)("id").ToString & ":" & pc("articles")(i)("formuleId").ToString & ":" & pc("articles")(i)("quantite").ToString))

        Dim panier2 = Panier()
        ' Removing rows 0 and 1 twice drops Menu and then Sandwich, which leaves 3 juices and the
        ' cancelled one, so 2 juices and 200.
        panier2.Rows.RemoveAt(0) : panier2.Rows.RemoveAt(0)
        ' A non-zero id asks for an update (PUT) and gives the same id back.
        Assert.Equal(id, Resto.InsertOrUpdatePrecommande(1, panier2, Usage.Dejeuner, 200, New Date(2030, 1, 10), id))
        pc = TeamBoxClientWS.RestCall("/cafeteria/precommande/" & id)
        Assert.Equal({"2", "12:2"}, {pc("montant").ToString, pc("articles")(0)("id").ToString & ":" & pc("articles")(0)("quantite").ToString})
        Assert.Equal(1, pc("articles").Count)
        ' An update of a pre-order the TeamBox does not know gives -1.
        Assert.Equal(-1, Resto.InsertOrUpdatePrecommande(1, Panier(), Usage.Dejeuner, 600, Today, id + 50))
    End Sub

    ''' <summary>
    ''' Asks for a token, makes the service refuse it, and then checks that RestCall gets a new
    ''' token and replays the call instead of failing.
    ''' </summary>
    <Fact>
    Public Sub Un_jeton_refuse_401_est_redemande_et_l_appel_rejoue()
        InitGlobal("velrelia_j07a_jeton", Commun())
        TeamBoxClientWS.User_Nom = "caisse" : TeamBoxClientWS.User_Pwd = "secret"
        Dim avant = TeamBoxClientWS.GetToken()
        Box.Expirer()
        Dim hote = TeamBoxClientWS.RestCall("/hote/1?isHoteId=true")
        Assert.Equal("DUPONT", hote("hoteElenom").ToString)
        ' A new token was stored by RestCall after the 401, so GetToken now returns a different
        ' value.
        Assert.NotEqual(avant, TeamBoxClientWS.GetToken())
    End Sub

    <Fact>
    Public Sub Kiosk_enregistre_les_paiements_monnayeur_et_CB_et_complete_le_dernier()
        Dim bdd = InitGlobal("velrelia_j07a_kiosk", Commun())
        ' Kiosk 2, payment type 0, 500 due and 700 inserted; the id returned is that of the new
        ' row.
        Dim id = Kiosk.SauverTransactionMonnayeur(2, Now, False, 500, 0, 1, 0, Journal.TypeEncaiss.Encaissement, "Crédit self", 700, 0)
        Assert.True(id > 0)
        ' The coin changer gave back 2.00: the latest row of this kiosk is completed.
        Assert.True(Kiosk.MajTransaction("True", _MontantARendre:=200, _Detail:="Rendu 2,00", _MonnayeurMontantRendu:=200))
        ' A card payment of 1000 on the same kiosk, with remittance numbers 123, 45 and 678; it
        ' gets a higher id than the coin row.
        Assert.True(Kiosk.SauverTransactionCB(2, Now, True, 1000, 0, 1, 0, Journal.TypeEncaiss.Encaissement, "CB", 123, 45, 678) > id)

        ' Rows ordered by id: row 0 is the completed coin payment and row 1 the card payment.
        Dim t = Lignes(bdd, "SELECT * FROM KSK_Transaction ORDER BY Transaction_Id")
        ' The host label combines name, first name and card number; the card field stays empty on
        ' a coin payment.
        Assert.Equal({"DUPONT Jean (Carte 4242)", "2", "0", "500", "True", "200", "Rendu 2,00", "700", "200", ""},
                     {"hote_nomprenom", "transaction_borne", "transaction_moypaiement", "transaction_montant", "transaction_ok", "transaction_montantarendre",
                      "transaction_detail", "transaction_monnayeurmntinsere", "transaction_monnayeurmntrendu", "transaction_cbnumtransaction"}.Select(Function(k) t(0)(k).ToString))
        Assert.Equal({"1", "1000", "123", "45", "678", ""}, {"transaction_moypaiement", "transaction_montant", "transaction_cbnumtransaction", "transaction_cbnumremise",
                     "transaction_cbnumautorisation", "transaction_monnayeurmntinsere"}.Select(Function(k) t(1)(k).ToString))
        ' Both rows carry the same kiosk IP, since the same process recorded both.
        Assert.Equal(t(0)("transaction_ip_kiosk"), t(1)("transaction_ip_kiosk"))
    End Sub

    ''' <summary>
    ''' GetDataToPrint gets this enum's type, and its result is indexed by member value, so the
    ''' order of the members decides which field is at which index.
    ''' </summary>
    Public Enum ChampTicket
        Titre
        Nom
        Prenom
        Division
        Regime
        Carte1
        Carte2
        Tarif
        Monnaie
    End Enum

    <Fact>
    Public Sub TicketRemplace_donne_un_ticket_du_jour_et_debite_la_majoration()
        ' Adds surcharge 1 (values 7 and 150) and links it to host 1, so printing a replacement
        ' ticket debits a surcharge.
        Dim bdd = InitGlobal("velrelia_j07a_ticket", Commun() _
            & "INSERT INTO TSC_Majoration VALUES (1, 7, 150, 0); INSERT INTO TSC_HoteMajoration VALUES (1, 1);")
        Dim ticket As New Kiosk.TicketRemplace(1)
        Assert.Equal(65536, ticket.NumTicket)
        Assert.False(ticket.IsTicketExists())
        ' 4242-CODE is the code to print and 150 the surcharge; the result is Nothing on failure,
        ' with the reason in ErrorMessage.
        Dim champs = ticket.GetDataToPrint("4242-CODE", GetType(ChampTicket), 150)
        Assert.True(champs IsNot Nothing, ticket.ErrorMessage)
        Assert.Equal("DUPONT 4242-CODE 11", champs(ChampTicket.Nom) & " " & champs(ChampTicket.Carte1) & " " & champs(ChampTicket.Carte2))
        Assert.Contains("Une majoration de ", CStr(champs(ChampTicket.Regime)))

        ' Today's ticket is found again (to reprint it), the next one takes the following number.
        Dim encore As New Kiosk.TicketRemplace(1)
        ' A second instance for the same host finds today's ticket, keeps its number in
        ' NumTicketExist, and takes the next one for a new ticket.
        Assert.True(encore.IsTicketExists())
        Assert.Equal(65536, encore.NumTicketExist)
        Assert.Equal(65537, encore.NumTicket)
        ' The list holds one replacement card for host 1, with the same Carte2 value as the
        ' printed ticket.
        Assert.Equal({"11"}, encore.GetTicketsRemplace("", 1, Nothing, Nothing).Tables(0).Rows.Cast(Of DataRow).Select(Function(r) r("CarteRemplace_Carte_CJ").ToString))
        ' The surcharge: 1.50 credited on 7 and debited on 4 for the kiosk card reason.
        Dim j = Lignes(bdd, "SELECT Compte_Id, COALESCE(Journal_Mnt_Credit, -Journal_Mnt_Debit) AS Mnt FROM TSC_Journal WHERE Journal_Acte = 1014 AND Journal_Majoration = 7 ORDER BY Compte_Id")
        ' COALESCE signs the amounts: a credit stays positive and a debit becomes negative.
        Assert.Equal({"4:-150", "7:150"}, j.Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1)))
        ' Withdrawn at the desk: today's ticket is gone.
        Assert.True(Kiosk.TicketRemplace.DeleteTicketRemplace(1))
        ' The shared overload checks by host id without an instance, and so sees the deletion at
        ' once.
        Assert.False(Kiosk.TicketRemplace.IsTicketExists(1))
    End Sub

    <Fact>
    Public Sub ArticleAVendre_vend_enleve_un_article_puis_supprime_la_vente()
        ' Two shop articles; prices, costs and VAT come from the basket table, not from
        ' ART_Article.
        Dim bdd = InitGlobal("velrelia_j07a_boutique", Commun() & "INSERT INTO ART_Article (Article_Id, Article_Nom) VALUES (20, 'Cahier'), (21, 'Stylo');")
        Dim c4, c7 As Integer
        ' Fills both accounts through ByRef arguments for a pupil of establishment 1.
        ArticleAVendre.GetCompteArticleAVendre(TypeHote.Eleve, 1, c4, c7)
        Assert.Equal({4, 7}, {c4, c7})
        Dim articles As New DataTable
        For Each c In {"Article_Id", "Nb_Article", "Article_Prix_Vente", "Article_Prix_Revient", "Tva_Taux"}
            ' Article_Prix_Vente is Decimal and all other columns Integer.
            articles.Columns.Add(c, If(c = "Article_Prix_Vente", GetType(Decimal), GetType(Integer)))
        Next
        ' 2 notebooks at 2.50 plus 1 pen at 1.00 is 6.00, the 600 passed below.
        articles.Rows.Add(20, 2, 2.5D, 100, 550)
        ' The pen has no cost price and no VAT rate; DBNull is accepted there.
        articles.Rows.Add(21, 1, 1D, DBNull.Value, DBNull.Value)

        Assert.True(Variables.BDD.BeginTransaction())
        Assert.True(ArticleAVendre.SaveConsoArticleAVendre(1, articles, 600, Today, Mode.Argent, c4, c7, "Boutique", "123456"))
        Assert.True(Variables.BDD.CommitTransaction())
        ' N counts the ART_Conso rows of each journal line: one per unit, all on the account 4
        ' line.
        Const Piece As String = "SELECT Compte_Id, COALESCE(Journal_Mnt_Credit, -Journal_Mnt_Debit) AS Mnt, (SELECT COUNT(*) FROM ART_Conso a WHERE a.Journal_Id = j.Journal_Id) AS N FROM TSC_Journal j WHERE Journal_Num_Serie = 123456 AND Journal_Acte = 1103 ORDER BY Compte_Id"
        Assert.Equal({"4:-600:3", "7:600:0"}, Lignes(bdd, Piece).Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2)))

        ' The pen is taken out of the day's sale: its conso goes and both lines lose 1.00.
        Assert.True(Variables.BDD.BeginTransaction())
        ' Removes one unit of article 21 from host 1's sale of today, inside its own transaction.
        Assert.True(ArticleAVendre.EnleverUnArticleConsoArticleAVendre(1, 21, Today))
        Assert.True(Variables.BDD.CommitTransaction())
        Assert.Equal({"4:-500:2", "7:500:0"}, Lignes(bdd, Piece).Cast(Of DataRow).Select(Function(r) r(0) & ":" & r(1) & ":" & r(2)))

        ' Runs without an explicit transaction and removes every line and conso of serial 123456
        ' for host 1.
        ArticleAVendre.DeleteConsoArticleAVendre("123456", 1)
        Assert.Equal(0, Lignes(bdd, Piece).Count)
        Assert.Equal(0L, CLng(Lignes(bdd, "SELECT COUNT(*) FROM ART_Conso")(0)(0)))
        ' The balance of account 4 goes back to 0 once the whole sale is removed.
        Assert.Equal(0, CInt(Lignes(bdd, "SELECT HoteCompteSolde_Solde FROM TSC_HoteCompteSolde WHERE Compte_Id = 4")(0)(0)))
        ' The removal is recorded on the host's record under acte 1103.
        Assert.StartsWith("Suppression d'une consommation du ", CStr(Lignes(bdd, "SELECT EventFiche_Detail FROM TSF_EventFiche WHERE EventFiche_Acte = 1103")(0)(0)))
    End Sub
End Class
