Imports System.Globalization
Imports System.IO
Imports VELRELIA.Database
Imports VELRELIA.Global
Imports D = VELRELIA.Global.Data

''' <summary>
''' Ledger, unpaid payments, monthly closing, diner records, SEPA mandates and the event journal of
''' Global (jobs J6, J7, J8, J10, J11, J17) on databases made from base.sql.
''' </summary>
<Collection("BDD")>
Public Class LedgerJobsTests

    ' One establishment, pupil accounts 4111 / 7061 for the self, a cheque account, two diners.
    Private Const Base As String =
        "INSERT INTO TSF_Etab VALUES (1, 'Lycée Test', NULL); INSERT INTO TSF_EtabConfig (Etab_Id) VALUES (1);" &
        "INSERT INTO TSF_Regime VALUES (1, 'EXTERNE', 1, 1, NULL), (2, 'DEMI-PENSIONNAIRE', 2, 0, 7);" &
        "INSERT INTO TSF_Division (Division_Id, Etab_Id, Division_Divcod, Division_Lib) VALUES (10, 1, '2NDE A', '2NDE A');" &
        "INSERT INTO TSC_Tarif (Tarif_Id, Appli_Id, Tarif_Num_Tarif, Tarif_Lib) VALUES (7, 1, 1, 'Tarif DP');" &
        "INSERT INTO TSC_Compte (Compte_Id, Compte_Lib, Compte_Cpt_Affect) VALUES (41, 'Élèves', '4111'), (51, 'Chèques', '5112'), (71, 'Repas', '7061');" &
        "INSERT INTO TSC_CptAffect VALUES (1, 1, 41, 10), (2, 1, 71, 10);" &
        "INSERT INTO TSF_Hote (Hote_Id, Regime_Id, Etab_Id, Hote_Elecom, Hote_Elenom, Hote_Elepre, Hote_Mode) VALUES (100, 1, 1, 0, 'MARTIN', 'Léa', 0), (101, 1, 1, 0, 'MARTIN', 'Hugo', 0);" &
        "INSERT INTO TSF_HoteProfil (HoteProfil_Id, Hote_Id) VALUES (901, 100), (902, 101);"

    ' March 2024: a cheque payment (piece 1) and a meal (piece 2); April: a meal (piece 3).
    Private Const Mars As String =
        "INSERT INTO TSC_EtabCompta (Etab_Id, EtabCompta_Num_Bfm) VALUES (1, 5);" &
        "INSERT INTO TSC_Journal (Journal_Id, Hote_Id, Journal_Piece, Journal_Mnt_Debit, Journal_Mnt_Credit, Journal_Acte, Journal_Date_Heure_Action, Compte_Id) VALUES " &
        "(901, 100, 1, 2000, NULL, 1001, '2024-03-05 10:00', 51), (902, 100, 1, NULL, 2000, 1001, '2024-03-05 10:00', 41)," &
        "(903, 100, 2, 350, NULL, 1006, '2024-03-06 12:00', 41), (904, 100, 2, NULL, 350, 1006, '2024-03-06 12:00', 71)," &
        "(905, 100, 3, 400, NULL, 1006, '2024-04-02 12:00', 41), (906, 100, 3, NULL, 400, 1006, '2024-04-02 12:00', 71);"

    ''' <summary>
    ''' Connection to this test's own database, created by Init. Raw setup and check queries use it,
    ''' while the Journal, Hote and Sepa code goes through Variables.BDD.
    ''' </summary>
    Private _Bdd As BddNpgsql

    ''' <summary>
    ''' Every test must call this first. It builds a fresh database named from the prefix and nom,
    ''' seeds it with Base plus any extra SQL, and sets the current user. Journal and event rows
    ''' then record 'test' as their user.
    ''' </summary>
    Private Sub Init(ByVal nom As String, Optional ByVal sql As String = "")
        _Bdd = InitGlobal("velrelia_j06_" & nom, Base & sql)
        Variables.User_Id = 1
        Variables.User_Nom = "test"
    End Sub

    ''' <summary>
    ''' Runs a check query against the test database through the shared BaseTest helper.
    ''' </summary>
    Private Function Lire(ByVal sql As String) As DataTable
        Return BaseTest.Lire(_Bdd, sql)
    End Function

    ''' <summary>
    ''' Returns the first cell of the first row. A query that returns no row fails here instead of
    ''' yielding a value.
    ''' </summary>
    Private Function Valeur(ByVal sql As String) As Object
        Return Lire(sql).Rows(0)(0)
    End Function

    ''' <summary>Cheque payment of montant for diner 100 on account 41; returns its piece.</summary>
    Private Function Encaisser(ByVal montant As Integer) As Integer
        ' The credit side: diner 100 is credited montant on pupil account 41. Amounts are in
        ' cents, so 2500 later reads as 25.00.
        Dim credit As New Journal.DetailCredit With {.Hote_Id = 100, .Compte_Credit_Id = 41, .Mnt_Credit = montant}
        Dim encaiss As New Journal.DetailEncaiss With {.Date_Heure = Now, .Detail_Vente = "Chèque", .Etab_Payeur = "LA BANQUE POSTALE", .Lieu_Compens = "PARIS", .Num_Cheque = "1234567", .Nom_Tireur = "MARTIN"}
        ' Account 51 is the debited cheque account. InsertEncaiss writes both journal lines and
        ' the cheque details in one call.
        Assert.True(Journal.InsertEncaiss(credit, encaiss, 51, montant, Journal.TypeEncaiss.Encaissement, 100))
        ' Takes the highest piece number as this payment's piece, so it holds only while the
        ' payment is the latest piece written.
        Return CInt(Valeur("SELECT MAX(Journal_Piece) FROM TSC_Journal"))
    End Function

    ''' <summary>
    ''' Checks the default class 4 and class 7 accounts. The seed links accounts 41 and 71 to self
    ''' 10, so the ByRef overload fills both. The overload that takes 4 returns only the class 4
    ''' account.
    ''' </summary>
    <Fact>
    Public Sub Comptes_par_defaut_ecritures_et_soldes()
        Init("grandlivre")
        Dim c4, c7 As Integer
        Assert.True(D.GetDefaultCompte(1, CompteAffecte.SelfEleves, c4, c7))
        Assert.Equal({41, 71}, {c4, c7})
        Assert.Equal(41, D.GetDefaultCompte(1, CompteAffecte.SelfEleves, 4))
        ' Only a class 4 account for the adults' self: not both accounts.
        Assert.True(_Bdd.ExecuteCommand("INSERT INTO TSC_CptAffect VALUES (3, 1, 41, 12)"))
        ' Self 12 is linked only to class 4 account 41. With no class 7 account, the ByRef
        ' overload returns False.
        Assert.False(D.GetDefaultCompte(1, CompteAffecte.SelfCommensaux, c4, c7))

        ' The caller owns the connection: a new cash account, a payment into it and a meal.
        Assert.True(Variables.BDD.BeginTransaction())
        ' InsertCompte returns the new account's id. The check below shows code '531' stored as
        ' '5311', with payment abbreviation ESP and a link to establishment 1.
        Dim cpt5 As Integer = Journal.InsertCompte("Espèces", "531", False, "ESP")
        ' Debit and credit halves share piece 1: 2000 debited on the cash account and credited on
        ' pupil account 41, dated 5 March.
        Assert.True(Journal.InsertDebitJournal(100, 1, 2000, 0, Acte.Encaissement, "Versement", New Date(2024, 3, 5), cpt5) > 0)
        Assert.True(Journal.InsertCreditJournal(100, 1, 2000, 0, Acte.Encaissement, "Versement", New Date(2024, 3, 5), 41) > 0)
        ' The trailing 2000 is the balance before the meal. The check below reads it back as
        ' Journal_Solde_Avant on the 1006 line.
        Assert.True(Journal.InsertDebitJournal(100, 2, 350, 0, Acte.Self, "Repas", New Date(2024, 3, 6), 41, 2000) > 0)
        Assert.True(Journal.InsertCreditJournal(100, 2, 350, 0, Acte.Self, "Repas", New Date(2024, 3, 6), 71) > 0)
        Assert.True(Variables.BDD.CommitTransaction())

        ' One row proves three links at once: the account code, the payment-method row and the
        ' establishment row.
        Assert.Equal("5311|ESP|1", Valeur("SELECT Compte_Cpt_Affect || '|' || MoyPaiement_Abreviation || '|' || Etab_Id FROM TSC_Compte JOIN TSC_MoyPaiement USING (Compte_Id) JOIN TSC_CompteEtab USING (Compte_Id) WHERE Compte_Id = " & cpt5))
        Assert.Equal("2000|test", Valeur("SELECT Journal_Solde_Avant || '|' || Journal_User FROM TSC_Journal WHERE Journal_Acte = 1006 AND Compte_Id = 41"))
        ' 2000 credited minus the 350 meal debit gives 1650. Balances are credits minus debits.
        Assert.Equal(1650, Journal.GetSoldeCompte(41, 100))
        ' With 6 March as the bound, the meal dated that same day is left out, so only the 2000
        ' payment counts.
        Assert.Equal(2000, Journal.GetSoldeCompte(41, 100, New Date(2024, 3, 6)))
        ' The cash account was only debited, so its balance for diner 100 is -2000.
        Assert.Equal(-2000, Journal.GetSoldeCompte(cpt5, 100))
        ' The total equals account 41 alone, so the cash account's -2000 is not part of it.
        Assert.Equal(1650, Journal.GetSolde(100, Nothing))

        ' Each account's movements count from its own last snapshot: 41 from 5 March, 42 from 1 March.
        Assert.True(_Bdd.ExecuteInsert("INSERT INTO TSC_Compte (Compte_Id, Compte_Lib, Compte_Cpt_Affect) VALUES (42, 'Aides', '4112');" &
            "INSERT INTO TSC_HoteCompte (Compte_Id, Hote_Id, HoteCompte_Solde, HoteCompte_Date) VALUES (41, 100, 2000, '2024-03-05'), (42, 100, 0, '2024-03-01');" &
            "INSERT INTO TSC_Journal (Journal_Id, Hote_Id, Journal_Piece, Journal_Mnt_Credit, Journal_Acte, Journal_Date_Heure_Action, Compte_Id) VALUES (990, 100, 90, 500, 1001, '2024-03-03 10:00', 42);"), _Bdd.ErrorMessage)
        ' Total 2150: account 41 starts at its 5 March snapshot of 2000 and loses the 6 March meal
        ' of 350, giving 1650. Account 42 starts at 0 on 1 March and gains the 3 March credit of
        ' 500. 1650 + 500 = 2150.
        Assert.Equal(2150, Journal.GetSolde(100, Nothing))

        ' A refund on a past day: both halves of the piece carry that day.
        Assert.True(Variables.BDD.BeginTransaction())
        ' Returns the refund's piece number. The refund is dated 7 March, not today, and written
        ' inside the caller's transaction.
        Dim pieceRemb As Integer = Journal.InsertRemboursementSimple(100, 500, 0, "Remboursement", New Date(2024, 3, 7), 41, cpt5)
        Assert.True(Variables.BDD.CommitTransaction())
        ' Counts the piece's lines whose timestamp is exactly midnight on 7 March. A count of 2
        ' means both the debit and the credit took the given day.
        Assert.Equal("2024-03-07 00:00:00|2", Valeur("SELECT MIN(Journal_Date_Heure_Action)::text || '|' || COUNT(*) FROM TSC_Journal WHERE Journal_Piece = " & pieceRemb & " AND Journal_Date_Heure_Action = '2024-03-07'"))
    End Sub

    <Fact>
    Public Sub Encaissement_simple_et_partage()
        Init("encaiss")
        ' Piece of a 2500 cheque for diner 100, used below to check the journal and event text.
        Dim piece As Integer = Encaisser(2500)
        ' Lines in Journal_Id order: 2500 debited on cheque account 51, then 2500 credited on
        ' pupil account 41.
        Assert.Equal("51:2500:|41::2500", Valeur("SELECT string_agg(Compte_Id || ':' || COALESCE(Journal_Mnt_Debit::text, '') || ':' || COALESCE(Journal_Mnt_Credit::text, ''), '|' ORDER BY Journal_Id) FROM TSC_Journal WHERE Journal_Piece = " & piece))
        ' The cheque details hang off the account 51 line. The last field is stored as 0 for this
        ' payment.
        Assert.Equal("1234567|LA BANQUE POSTALE|0", Valeur("SELECT JournalEncaiss_Num_Chq || '|' || JournalEncaiss_Etab_Payeur || '|' || JournalEncaiss_Borne FROM TSC_JournalEncaiss JOIN TSC_Journal USING (Journal_Id) WHERE Compte_Id = 51"))

        ' One cheque for two diners: a debit line and a payment row per diner, credits on each account.
        Dim credits As New ArrayList From {New Journal.DetailCredit With {.Hote_Id = 100, .Compte_Credit_Id = 41, .Mnt_Credit = 1000},
                                           New Journal.DetailCredit With {.Hote_Id = 101, .Compte_Credit_Id = 41, .Mnt_Credit = 500}}
        ' Each debit entry carries the diner id in Code and that diner's share, as text, in
        ' Libelle.
        Dim debits As New ArrayList From {New Item With {.Code = "100", .Libelle = "1000"}, New Item With {.Code = "101", .Libelle = "500"}}
        Dim encaiss As New Journal.DetailEncaiss With {.Date_Heure = Now, .Detail_Vente = "Chèque partagé", .Num_Cheque = "7654321"}
        ' One piece covers both diners, and each diner gets a cheque row with the same number.
        Assert.True(Journal.InsertEncaissPartage(credits, encaiss, 51, debits, Journal.TypeEncaiss.Encaissement, 100, -1, -1))

        Assert.Equal(2L, Valeur("SELECT COUNT(*) FROM TSC_JournalEncaiss WHERE JournalEncaiss_Num_Chq = '7654321'"))
        ' Diner 100 now has 2500 from the first cheque plus the 1000 share, giving 3500 on account
        ' 41.
        Assert.Equal(3500, Journal.GetSoldeCompte(41, 100))
        Assert.Equal(500, Journal.GetSoldeCompte(41, 101))
        ' The debit side of account 51 is split per diner: -2500 - 1000 = -3500 for diner 100,
        ' -500 for diner 101.
        Assert.Equal({-3500, -500}, {Journal.GetSoldeCompte(51, 100), Journal.GetSoldeCompte(51, 101)})
        ' Three 1001 events in order. The single payment shows 2500 as 25.00 under its piece. The
        ' shared cheque writes one event per diner, each with its own share, under the next piece.
        Assert.Matches("^Encaissement de 25.00 .+ \(Pièce : " & piece & "\)\|Encaissement partagé dont 10.00 .+ \(Pièce : " & (piece + 1) & "\)\|Encaissement partagé dont 5.00 .+ \(Pièce : " & (piece + 1) & "\)$",
                       CStr(Valeur("SELECT string_agg(EventFiche_Detail, '|' ORDER BY EventFiche_Id) FROM TSF_EventFiche WHERE EventFiche_Acte = 1001")))
    End Sub

    <Fact>
    Public Sub Impaye_represente_recredite_le_compte()
        Init("impaye")
        Dim piece As Integer = Encaisser(2500)
        ' Marking the cheque unpaid takes the 2500 back off account 41, leaving the diner at 0.
        Dim idImpaye As Integer = Impaye.AjouterImpaye(piece, Journal.TypeEncaiss.Encaissement)
        Assert.Equal(0, Journal.GetSoldeCompte(41, 100))

        ' Re-presenting re-credits the full 2500 and marks the unpaid record as settled.
        Assert.True(Impaye.RepresenterImpaye(idImpaye, piece, Journal.TypeEncaiss.Encaissement))
        Assert.Equal(2500, Journal.GetSoldeCompte(41, 100))
        Assert.False(IsDBNull(Valeur("SELECT Impaye_Acquitte FROM TSC_Impaye WHERE Impaye_Id = " & idImpaye)))
        ' The new piece takes the cheque of the bounced one.
        Assert.Equal("Représentation d'impayé (pièce n°" & piece & ")|1234567|2500", Valeur("SELECT Journal_Detail || '|' || JournalEncaiss_Num_Chq || '|' || Journal_Mnt_Debit FROM TSC_Journal JOIN TSC_JournalEncaiss USING (Journal_Id) WHERE Journal_Piece > " & piece))
    End Sub

    <Fact>
    Public Sub Passage_en_impaye_ecrit_les_lignes_de_contrepassation()
        Init("contrepasse")
        Dim piece As Integer = Encaisser(1800)
        Dim idImpaye As Integer = Impaye.AjouterImpaye(piece, Journal.TypeEncaiss.Encaissement)

        ' A debit on the credited account and a credit on account -3, both "remboursement", under a new piece.
        Dim lignes = Lire("SELECT Hote_Id, Compte_Id, Journal_Mnt_Debit, Journal_Mnt_Credit, Journal_Acte, Journal_Piece, Journal_Detail FROM TSC_Journal WHERE Journal_Piece <> " & piece & " ORDER BY Journal_Id")
        Assert.Equal(2, lignes.Rows.Count)
        ' Journal_Mnt_Credit is NULL on a debit line, so ToString gives an empty string. This lets
        ' debit and credit be compared as text.
        Assert.Equal({"100", "41", "1800", "", "1003"}, {lignes.Rows(0)(0), lignes.Rows(0)(1), lignes.Rows(0)(2), lignes.Rows(0)(3), lignes.Rows(0)(4)}.Select(Function(o) o.ToString))
        Assert.Equal({"100", "-3", "", "1800", "1003"}, {lignes.Rows(1)(0), lignes.Rows(1)(1), lignes.Rows(1)(2), lignes.Rows(1)(3), lignes.Rows(1)(4)}.Select(Function(o) o.ToString))
        ' Both contra lines share one new piece.
        Assert.Equal(lignes.Rows(0)(5), lignes.Rows(1)(5))
        Assert.Equal("Passage en impayé de la pièce n°" & piece, lignes.Rows(0)(6))
        ' A single 1003 event is written for the whole marking.
        Assert.Equal(1L, Valeur("SELECT COUNT(*) FROM TSF_EventFiche WHERE EventFiche_Acte = 1003"))

        ' Cancelling only removes the unpaid record; the journal keeps its lines.
        Assert.True(Impaye.AnnulerImpaye(idImpaye))
        Assert.Equal(0L, Valeur("SELECT COUNT(*) FROM TSC_Impaye"))
        ' Two lines from the payment plus two contra lines stay after cancelling.
        Assert.Equal(4L, Valeur("SELECT COUNT(*) FROM TSC_Journal"))
    End Sub

    ''' <summary>Stand-in for the application's main window (Variables.fMain), late-bound by the closing.</summary>
    Public Class FenetreTest
        ''' <summary>
        ''' Public field, because the closing reaches the bar through the window by name at run
        ''' time.
        ''' </summary>
        Public ProgressBar As New BarreTest
    End Class

    ''' <summary>
    ''' Field and method names must match what the closing uses through late binding. Renaming any
    ''' of them breaks that lookup at run time, not at build time.
    ''' </summary>
    Public Class BarreTest
        Public Visible As Boolean
        Public Position As Decimal
        Public LabelMessage As String
        Public Messages As New List(Of String)
        Public Sub AffichProgressBar(ByVal texte As String)
            ' Each progress text is kept so the test can count the messages shown.
            Messages.Add(texte)
        End Sub
    End Class

    <Fact>
    Public Sub Cloture_mensuelle_BFM_OR_et_suppression()
        ' Mars seeds the BFM counter at 5 and three pieces: two in March, one in April.
        Init("cloture", Mars)
        MettreA57() ' the closing writes TSC_Or, TSC_Journal.Or_Id and the OR numbers of V55
        Dim fenetre As New FenetreTest
        ' Closes March only for establishment 1. Each date in the list is the first day of a month
        ' to close.
        Dim detail As New Journal.DetailCloture(New List(Of Date) From {New Date(2024, 3, 1)}, 1, New fCloture, "")
        ' Set before the closing runs. The Finally block clears it, so later tests in the BDD
        ' collection do not see this window.
        Variables.fMain = fenetre
        Try
            Assert.True(Journal.IsCloturePossible(detail), detail.Error)
            Assert.True(Journal.Cloture(detail), detail.Error)
        Finally
            Variables.fMain = Nothing
        End Try
        ' The closing hides the bar again when done and shows exactly one message.
        Assert.False(fenetre.ProgressBar.Visible)
        Assert.Single(fenetre.ProgressBar.Messages)

        Dim bfm = Lire("SELECT Bfm_Id, Bfm_Num, Bfm_Date FROM TSC_Bfm").Rows(0)
        ' The BFM takes the counter's value 5 and is dated the last day of the closed month.
        Assert.Equal({5D, New Date(2024, 3, 31)}, {bfm("Bfm_Num"), bfm("Bfm_Date")})
        ' Both March pieces go to the BFM; only the meal piece (class 7) to the OR; April stays open.
        Assert.Equal("1:true:false|2:true:true|3:false:false", Valeur("SELECT string_agg(p, '|' ORDER BY p) FROM (SELECT DISTINCT Journal_Piece || ':' || (Bfm_Id IS NOT NULL) || ':' || (Or_Id IS NOT NULL) AS p FROM TSC_Journal) t"))
        ' The first OR is numbered 1. Each counter then moves to its next value: BFM 5 to 6, OR to
        ' 2.
        Assert.Equal("1|6|2", Valeur("SELECT Or_Num || '|' || EtabCompta_Num_Bfm || '|' || EtabCompta_Num_Or FROM TSC_Or, TSC_EtabCompta"))
        ' Snapshots at 31 March are the month's balances. Account 41 is 2000 - 350 = 1650, cheque
        ' account 51 is -2000, meal account 71 is +350.
        Assert.Equal("41:1650|51:-2000|71:350", Valeur("SELECT string_agg(Compte_Id || ':' || HoteCompte_Solde, '|' ORDER BY Compte_Id) FROM TSC_HoteCompte WHERE HoteCompte_Date = '2024-03-31'"))
        ' Two software events in order. 1111 matches Acte.Validation_BFM, as the event test shows.
        Assert.Equal("1111|1117", Valeur("SELECT string_agg(EventSoft_Acte::text, '|' ORDER BY EventSoft_Id) FROM TSF_EventSoft"))
        ' The snapshot now carries the balance: movements after it are added to it.
        Assert.Equal(1250, Journal.GetSoldeCompte(41, 100, New Date(2024, 5, 1)))

        ' Takes the last second of the closed month and the establishment id.
        Journal.DeleteCloture(New Date(2024, 3, 31, 23, 59, 59), 1)
        ' Deleting the closing removes the BFM, the OR and every snapshot, and unlinks all journal
        ' lines.
        Assert.Equal("0|0|0|0", Valeur("SELECT (SELECT COUNT(*) FROM TSC_Bfm) || '|' || (SELECT COUNT(*) FROM TSC_Or) || '|' || (SELECT COUNT(*) FROM TSC_HoteCompte) || '|' || (SELECT COUNT(*) FROM TSC_Journal WHERE Bfm_Id IS NOT NULL OR Or_Id IS NOT NULL)"))
        ' The last software event after the deletion is 1112.
        Assert.Equal(1112, CInt(Valeur("SELECT EventSoft_Acte FROM TSF_EventSoft ORDER BY EventSoft_Id DESC LIMIT 1")))
    End Sub

    <Fact>
    Public Sub Cloture_refusee_si_un_prelevement_TG_est_en_attente()
        ' One TG direct debit for diner 100 is flagged pending, dated within March.
        Init("cloture_tg", Mars & "INSERT INTO TSC_DiskTG (DiskTG_Id, Hote_Id, Compte_Id, DiskTG_Mnt, DiskTG_Prelevement, DiskTG_Date) VALUES (1, 100, 41, 2000, true, '2024-03-20');")
        Dim detail As New Journal.DetailCloture(New List(Of Date) From {New Date(2024, 2, 1), New Date(2024, 3, 1)}, 1, New fCloture, "")
        ' Any closing period containing that debit is refused, and the reason is left in
        ' detail.Error.
        Assert.False(Journal.IsCloturePossible(detail))
        Assert.Equal("Un prélèvement par fichier TG est en attente de validation dans TURBO-Self." & vbCrLf & "Cloture impossible.", detail.Error)
    End Sub

    <Fact>
    Public Sub Fiche_hote_creation_lecture_et_modifications()
        ' One credit piece dated 5 March that is never closed, used for the deletion check below.
        Init("hote", "INSERT INTO TSC_Journal (Journal_Id, Hote_Id, Journal_Piece, Journal_Mnt_Credit, Journal_Acte, Journal_Date_Heure_Action, Compte_Id) VALUES (901, 100, 1, 2000, 1001, '2024-03-05 10:00', 41);")
        ' All the creation steps share one transaction, so a failure in any of them leaves no
        ' part-made diner.
        Assert.True(Variables.BDD.BeginTransaction())
        Assert.True(Hote.InsertTsfHoteInfos(500, False))
        ' The 500 passed here is the info row id created just above.
        Assert.True(Hote.InsertTsfHote(200, 1, 10, 1, 500, TypeHote.Eleve, "DURAND", "Paul", Mode.Forfait, False))
        Assert.True(Hote.InsertTsfHoteMemo(200, False))
        Assert.True(Hote.InsertTsfHoteProfil(200, False))
        Assert.True(Hote.InsertIntHoteEspaceNum(200, False))
        Assert.True(Sepa.InsertTscHoteSepa(200, False))
        Assert.True(Variables.BDD.CommitTransaction())

        ' Loading by id fills the fields from the diner and its division, regime, profile and self
        ' account.
        Dim h As New Hote(200)
        Assert.True(h.Exists)
        Assert.Equal({"DURAND", "Paul", "2NDE A", "EXTERNE"}, {h.Hote_Elenom, h.Hote_Elepre, h.Division_Divcod, h.Regime_Lib})
        ' CompteSelf_Id4 41 comes from the class 4 account linked to self 10 in the seed.
        Assert.Equal({Mode.Forfait, 41, 1, 127}, {h.Hote_Mode, h.CompteSelf_Id4, h.Etab_Id, h.HoteProfil_Forfait_Module})
        ' An id with no row gives an object whose Exists is False, not an exception.
        Assert.False(New Hote(999).Exists)

        ' A new division is created; the regime brings its default mode (money) and self tariff.
        Assert.True(Variables.BDD.Open())
        ' '2NDE B' does not exist yet, so it is created and the diner moved into it.
        Assert.True(Hote.ModifierDivision(200, "2NDE B", False))
        Assert.True(Hote.ModifierRegime(200, 2, D.RemplirTableQualite(1, 0), False))
        Assert.True(Variables.BDD.Close())

        Dim nouveau As New Hote(200)
        Assert.Equal({"2NDE B", "DEMI-PENSIONNAIRE"}, {nouveau.Division_Divcod, nouveau.Regime_Lib})
        Assert.Equal(Mode.Argent, nouveau.Hote_Mode)
        ' Tariff 7 is the one given in regime 2's seed row, so changing the regime also writes the
        ' diner's self tariff.
        Assert.Equal(7, CInt(Valeur("SELECT Tarif_Id FROM TSC_HoteTarif WHERE Hote_Id = 200")))
        ' Three events in order: division (1116), regime (1113), then the mode change (1114) that
        ' the regime triggered. Each gives old and new values joined by 'vers'.
        Assert.Equal("1116:2NDE A vers 2NDE B|1113:EXTERNE vers DEMI-PENSIONNAIRE|1114:" & D.GetModeLib(Mode.Forfait) & " vers " & D.GetModeLib(Mode.Argent),
                     Valeur("SELECT string_agg(EventFiche_Acte || ':' || EventFiche_Detail, '|' ORDER BY EventFiche_Id) FROM TSF_EventFiche WHERE Hote_Id = 200"))

        ' Deletion policy: a blank record can go; one with an unclosed piece cannot.
        Dim sErreur As String = ""
        ' Diner 200 has no journal lines, so it can be fully deleted.
        Assert.Equal(D.TypeSuppression.Suppression, D.GetTypeSuppression(200, sErreur))
        Assert.Equal(D.TypeSuppression.NonSupprimable, D.GetTypeSuppression(100, sErreur))
        ' The reason is appended to sErreur with a leading line break. It counts unclosed pieces
        ' and gives each number and date.
        Assert.Equal(vbCrLf & "1 pièce non cloturée (n°1 datant du " & New Date(2024, 3, 5).ToShortDateString & ")", sErreur)
    End Sub

    ' Diner 100's mandate is at etab 1 (ICS FR12ZZZ123456); its principal account is at La Banque Postale.
    Private Const Mandat As String =
        "INSERT INTO TSC_EtabRib (EtabRib_Id, Etab_Id, EtabRib_Ics, EtabRib_Num_Nne) VALUES (1, 1, 'FR12ZZZ123456', '123456');" &
        "INSERT INTO TSC_HoteSepa (HoteSepa_Id, Hote_Id) VALUES (901, 100);" &
        "INSERT INTO TSC_HoteRib (HoteRib_Id, Hote_Id, HoteRib_Rib, HoteRib_Iban, HoteRib_Bic, HoteRib_Titulaire, HoteRib_Rib_Principal) VALUES (901, 100, '20041010050500013M02606', 'FR1420041010050500013M02606', 'PSSTFRPPPAR', 'MARTIN', true);"

    <Fact>
    Public Sub Mandat_SEPA_RUM_et_numeros_de_fichier()
        ' Mandat gives diner 100 a mandate row 901 and a principal account, and establishment 1 an
        ' ICS and a national issuer number.
        Init("sepa", Mandat)
        Assert.True(Variables.BDD.Open())
        ' The RUM is generated and assigned with the connection held open by the test.
        Dim rum As String = Sepa.GenerateRUM(100)
        Assert.True(Sepa.AttribuerNouvelleRUM(901, rum, New Date(2024, 9, 2)))
        Assert.True(Variables.BDD.Close())
        Assert.True(Sepa.HasRum(100))
        ' Only the new RUM was written, so it differs from the still-empty previous RUM.
        Assert.True(Sepa.IsRumDifferenteDePreviousRum(100))
        Dim sRum As String = Nothing, dSignature As Date
        Assert.True(Sepa.GetInfosMandat(100, sRum, dSignature))
        Assert.Equal({rum, "2024-09-02"}, {sRum, dSignature.ToString("yyyy-MM-dd")})

        ' Once a debit file used the mandate it is recurrent (RCUR): RUM and previous RUM agree.
        Dim disk As New DataTable
        ' The row carries only the columns that UpdatePrevious reads: diner, IBAN and BIC.
        disk.Columns.Add("Hote_Id") : disk.Columns.Add("HoteRib_Iban") : disk.Columns.Add("HoteRib_Bic")
        disk.Rows.Add(100, "FR1420041010050500013M02606", "PSSTFRPPPAR")
        Assert.True(Variables.BDD.Open())
        Assert.True(Sepa.UpdatePrevious(disk.Rows(0)))
        Assert.True(Variables.BDD.Close())
        Assert.False(Sepa.IsRumDifferenteDePreviousRum(100))

        ' Settlement number shared by debits and transfers; the day's counter restarts on another day.
        Dim numReglement, numDuJour As Integer
        Dim obtenus As New List(Of String)
        ' Each call is a pair (flag, second value). Traced: 0/1 and 1/2 for the first two, 2/1
        ' when the flag flips, 3/1 when 12 becomes 13. The first number grows on every call; the
        ' second restarts when either value changes.
        For Each appel In {(True, 12), (True, 12), (False, 12), (True, 13)}
            Assert.True(Sepa.GetSepaNumPourXml(appel.Item1, appel.Item2, numReglement, numDuJour))
            obtenus.Add(numReglement & "/" & numDuJour)
        Next
        Assert.Equal({"0/1", "1/2", "2/1", "3/1"}, obtenus)
    End Sub

    <Fact>
    Public Sub RUM_identifiant_creancier_hote_et_horodatage()
        ' Clearing the ICS makes GenerateRUM fall back to the national issuer number.
        Init("rum", Mandat & "UPDATE TSC_EtabRib SET EtabRib_Ics = NULL;")
        Assert.True(Variables.BDD.Open())
        ' One second is taken off because the RUM timestamp has only whole seconds.
        Dim avant As Date = Now.AddSeconds(-1)
        Dim rumNne As String = Sepa.GenerateRUM(100)
        ' The ICS is stored in lower case with spaces, to show the RUM normalises it.
        Assert.True(_Bdd.ExecuteUpdate("UPDATE TSC_EtabRib SET EtabRib_Ics = 'fr12 zzz 123456'"))
        Dim rumIcs As String = Sepa.GenerateRUM(100)
        Assert.True(Variables.BDD.Close())

        ' <ICS, or FRXXZZZ + national issuer number>-<Hote_Id>-<yyMMddHHmmss>, upper case, no spaces.
        Assert.Matches("^FRXXZZZ123456-100-\d{12}$", rumNne)
        Assert.Matches("^FR12ZZZ123456-100-\d{12}$", rumIcs)
        ' The last twelve characters parse as a yyMMddHHmmss time taken during this test.
        Assert.InRange(Date.ParseExact(rumIcs.Substring(rumIcs.Length - 12), "yyMMddHHmmss", CultureInfo.InvariantCulture), avant, Now)
    End Sub

    <Fact>
    Public Sub Nouveau_compte_bancaire_principal_supprime_la_RUM()
        ' RUM and previous RUM are equal, as after a first debit file.
        Init("rib", Mandat & "UPDATE TSC_HoteSepa SET HoteSepa_Rum = 'FR12ZZZ123456-100-240902120000', HoteSepa_PreviousRum = 'FR12ZZZ123456-100-240902120000';")
        Assert.True(Variables.BDD.Open())
        ' A refused BIC leaves the principal account and the mandate as they were.
        Assert.False(Hote.ModifierCoordonneesBancairesPrincipales(100, "30004000010001234567830", "FR7630004000010001234567830", "BNPA", "MARTIN Léa", -1, "BNP PARIBAS", False))
        Assert.True(Sepa.HasRum(100))
        Assert.Equal(True, Valeur("SELECT HoteRib_Rib_Principal FROM TSC_HoteRib WHERE HoteRib_Id = 901"))
        ' An 11-character BIC is accepted. The new account becomes principal and the mandate is
        ' dropped, because its RUM was tied to the old account.
        Assert.True(Hote.ModifierCoordonneesBancairesPrincipales(100, "30004000010001234567830", "FR7630004000010001234567830", "BNPAFRPPXXX", "MARTIN Léa", -1, "BNP PARIBAS", False))
        Assert.True(Variables.BDD.Close())

        Assert.False(Sepa.HasRum(100))
        ' The previous RUM is cleared too, not just the RUM.
        Assert.Equal(DBNull.Value, Valeur("SELECT HoteSepa_PreviousRum FROM TSC_HoteSepa WHERE Hote_Id = 100"))
        ' New row 1 is principal, with clearing place FRANCE and a bank record coded 30004 from
        ' this RIB. Old row 901 stays but is no longer principal.
        Assert.Equal("1:true:FRANCE:BNP PARIBAS:30004|901:false", Valeur("SELECT string_agg(HoteRib_Id || ':' || HoteRib_Rib_Principal || COALESCE(':' || LieuCompens_Lib || ':' || EtabPayeur_Lib || ':' || EtabPayeur_Code_Banque, ''), '|' ORDER BY HoteRib_Id) FROM TSC_HoteRib LEFT JOIN TSC_LieuCompens USING (LieuCompens_Id) LEFT JOIN TSC_EtabPayeur USING (EtabPayeur_Id)"))
        ' A foreign account has no RIB: it becomes the principal one, its bank without a code.
        Assert.True(Variables.BDD.Open())
        ' An empty RIB with a non-French IBAN is still accepted as principal.
        Assert.True(Hote.ModifierCoordonneesBancairesPrincipales(100, "", "DE89370400440532013000", "COBADEFFXXX", "MARTIN Léa", -1, "COMMERZBANK", False))
        Assert.True(Variables.BDD.Close())
        ' The bank record for this account has no code.
        Assert.Equal("DE89370400440532013000:", Valeur("SELECT HoteRib_Iban || ':' || COALESCE(EtabPayeur_Code_Banque::text, '') FROM TSC_HoteRib LEFT JOIN TSC_EtabPayeur USING (EtabPayeur_Id) WHERE HoteRib_Rib_Principal"))
    End Sub

    <Fact>
    Public Sub Journal_des_evenements()
        Init("evenement")
        ' A 120-character detail is stored cut to 98 characters.
        Assert.True(Evenement.SetEvenFiche(100, Acte.Encaissement, New String("x"c, 120)))
        ' A comma-separated id list writes one event row per diner.
        Assert.True(Evenement.SetEvenFiche("100,101", Acte.Modif_Mode, "Forfait vers Argent", True))
        Assert.True(Evenement.SetEvenSoft(Acte.Validation_BFM, "Clôture BFM"))
        ' 'Forfait vers Argent' is 19 characters, stored whole for both diners.
        Assert.Equal("100:1001:test:98|100:1114:test:19|101:1114:test:19", Valeur("SELECT string_agg(Hote_Id || ':' || EventFiche_Acte || ':' || EventFiche_User || ':' || length(EventFiche_Detail), '|' ORDER BY EventFiche_Id) FROM TSF_EventFiche"))
        Assert.Equal("test:1111:Clôture BFM", Valeur("SELECT EventSoft_User || ':' || EventSoft_Acte || ':' || EventSoft_Detail FROM TSF_EventSoft"))

        ' The last synchronisation reader skips failed runs.
        Assert.Equal(Nothing, Evenement.GetLastEventSynchroReussie(Acte.Synchro_NpdcFenraren))
        Assert.True(Evenement.SetEvenSynchro(Acte.Synchro_NpdcFenraren, True, "ok", New Date(2024, 3, 1, 8, 0, 0)))
        Assert.True(Evenement.SetEvenSynchro(Acte.Synchro_NpdcFenraren, False, "échec", New Date(2024, 3, 2, 8, 0, 0)))
        ' The 2 March run failed, so the reader returns the 1 March success.
        Assert.Equal(New Date(2024, 3, 1, 8, 0, 0), Evenement.GetLastEventSynchroReussie(Acte.Synchro_NpdcFenraren))

        Evenement.SetNote("Rappeler la famille")
        ' A new note is stored as not acquitted.
        Dim note As Integer = CInt(Valeur("SELECT Note_Id FROM TSF_Note WHERE Note_Texte = 'Rappeler la famille' AND NOT Note_Acquitte"))
        Assert.True(Evenement.RemoveNote(note))
        ' RemoveNote deletes the row rather than marking it acquitted.
        Assert.Equal(0L, Valeur("SELECT COUNT(*) FROM TSF_Note"))
    End Sub

End Class
