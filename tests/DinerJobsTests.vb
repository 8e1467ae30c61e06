Imports VELRELIA.Conversion
Imports VELRELIA.Database
Imports VELRELIA.Global

''' <summary>
''' The diner's jobs of Global on a database made from base.sql: may a diner eat now
''' (Data.IsAccesPermis), price and meals left, self-service passage in the ledger, reservations.
''' Establishment 1 serves lunch (usage 3) on terminals 1 and 2 at tariff 400; diner 10 (money
''' mode) holds 1000 and an aid of 100 a lunch; 11 holds 100; 12 is under opposition; 13 has no
''' planned meal; 14 is on forfait. Self (1) and aids (4) hold no activation code: no aid is given.
''' </summary>
<Collection("BDD")>
Public Class DinerJobsTests

    ''' <summary>
    ''' Setup shared by all tests: 2 terminals for applications 1 and 4; a rights grid filled with a
    ''' string of 168 '1' characters in each column; rights for every diner but 13; tariff 1 at 400
    ''' for all; opening credits of 1000 (diner 10) and 100 (diner 11) on account 1; and an
    ''' opposition on diner 12.
    ''' </summary>
    Private Const Donnees As String =
        "UPDATE TSF_Appli SET Appli_Nb_Bornes_Used = 2 WHERE Appli_Id IN (1, 4);" &
        "INSERT INTO TSF_Etab VALUES (1, 'Lycée', NULL); INSERT INTO TSF_EtabConfig (Etab_Id) VALUES (1); INSERT INTO TSF_ExploitSelf (Etab_Id) VALUES (1);" &
        "INSERT INTO RSV_Config VALUES (1, 0, 2, 0, 0);" &
        "INSERT INTO TSF_Hote (Hote_Id, Etab_Id, Hote_Elecom, Hote_Elenom, Hote_Mode) VALUES (10, 1, 0, 'ARGENT', 0), (11, 1, 0, 'PAUVRE', 0), (12, 1, 0, 'OPPOSE', 0), (13, 1, 0, 'SANSDROIT', 0), (14, 1, 0, 'FORFAIT', 1);" &
        "INSERT INTO TSF_HoteProfil (HoteProfil_Id, Hote_Id) SELECT Hote_Id, Hote_Id FROM TSF_Hote;" &
        "INSERT INTO TSF_DroitResto VALUES (1, 1, 0, true, 3, NULL, 'Midi');" &
        "INSERT INTO TSF_DroitRestoGrille SELECT 1, 1, 1, 3, g, g, g, g, g, g, g FROM repeat('1', 168) g;" &
        "INSERT INTO TSF_HoteDroitResto SELECT 1, Hote_Id FROM TSF_Hote WHERE Hote_Id <> 13;" &
        "INSERT INTO TSC_Tarif VALUES (1, NULL, 1, 5, 'Tarif A', NULL); INSERT INTO TSC_Prix VALUES (1, 1, 3, 400, 3); INSERT INTO TSC_HoteTarif SELECT 1, Hote_Id FROM TSF_Hote;" &
        "INSERT INTO TSC_Compte VALUES (1, 'Self élèves', '4111', 1, false), (2, 'Repas', '7061', 1, false), (3, 'Aide région', '4412', 4, false);" &
        "INSERT INTO TSC_CptAffect VALUES (1, 1, 1, 10), (2, 1, 2, 10);" &
        "INSERT INTO AID_Source VALUES (1, 'Région', 3); INSERT INTO AID_Aide VALUES (1, 1, 3, 100, NULL); INSERT INTO AID_HoteAide VALUES (10, 1, NULL, '2020-01-01', NULL, NULL);" &
        "INSERT INTO TSC_Journal (Journal_Id, Hote_Id, Compte_Id, Journal_Mnt_Credit, Journal_Acte, Journal_Date_Heure_Action, Journal_Passage_Ok)" &
        " VALUES (NextId('TSC_Journal'), 10, 1, 1000, 1001, '2025-01-02', true), (NextId('TSC_Journal'), 11, 1, 100, 1001, '2025-01-02', true);" &
        "INSERT INTO TSF_Opposition VALUES (1, 12, 1, NULL, '2025-01-01', 'Impayé', 0, 0, NULL, NULL);"

    ''' <summary>The cafeteria account of the pupils (20), where diner 10 holds 500.</summary>
    Private Const Cafeteria As String =
        "INSERT INTO TSC_Compte VALUES (4, 'Cafétéria élèves', '4112', 2, false); INSERT INTO TSC_CptAffect VALUES (3, 1, 4, 20);" &
        "INSERT INTO TSC_Journal (Journal_Id, Hote_Id, Compte_Id, Journal_Mnt_Credit, Journal_Acte, Journal_Date_Heure_Action, Journal_Passage_Ok)" &
        " VALUES (NextId('TSC_Journal'), 10, 4, 500, 1001, '2025-01-02', true);"

    ''' <summary>Quotas on: none allowed this week at the cafeteria for diner 10 (card enabled there, lunch at 3.00) nor at the self for 14, who both ate on Monday.</summary>
    Private Const Quotas As String =
        "UPDATE ZZZ_Parametre SET Parametre_Valeur = 'True' WHERE Parametre_Nom = 'UseQuota'; UPDATE TSF_HoteProfil SET HoteProfil_Cafeteria = 1 WHERE Hote_Id = 10;" &
        "INSERT INTO TSC_Tarif VALUES (2, NULL, 3, 6, 'Cafet', NULL); INSERT INTO TSC_Prix VALUES (2, 2, 3, 300, 3); INSERT INTO TSC_HoteTarif VALUES (2, 10);" &
        "INSERT INTO TSF_DroitResto VALUES (2, 3, 0, true, 3, NULL, 'Cafet'); INSERT INTO TSF_DroitRestoGrille SELECT 2, 2, 3, 3, g, g, g, g, g, g, g FROM repeat('1', 168) g; INSERT INTO TSF_HoteDroitResto VALUES (2, 10);" &
        "INSERT INTO TSF_Quota (Quota_Id, Hote_Id, Appli_Id, Quota_Qte, Quota_Usage, Quota_Frequence) VALUES (1, 10, 3, 0, 3, 4), (2, 14, 1, 0, 3, 4);" &
        "INSERT INTO TSC_Journal (Journal_Id, Hote_Id, Journal_Acte, Journal_Usage, Journal_Date_Heure_Action, Journal_Num_Serie, Journal_Passage_Ok)" &
        " VALUES (NextId('TSC_Journal'), 10, 1008, 3, '2025-01-13 12:00', 501, true), (NextId('TSC_Journal'), 14, 1006, 3, '2025-01-13 12:00', 502, true);" &
        "INSERT INTO TSC_JournalResto (JournalResto_Id, Journal_Id, JournalResto_Borne) SELECT NextId('TSC_JournalResto'), Journal_Id, 1 FROM TSC_Journal WHERE Journal_Acte IN (1006, 1008);"

    ''' <summary>Wednesday 15 January 2025 at noon, lunch time.</summary>
    Private Shared ReadOnly Midi As New Date(2025, 1, 15, 12, 0, 0)

    ''' <summary>
    ''' Balance of account 1 only; COALESCE gives 0 when the diner has no balance row.
    ''' </summary>
    Private Shared Function Solde(ByVal bdd As BddNpgsql, ByVal hote As Integer) As Integer
        Return CInt(Lire(bdd, "SELECT COALESCE(SUM(HoteCompteSolde_Solde), 0) FROM TSC_HoteCompteSolde WHERE Compte_Id = 1 AND Hote_Id = " & hote).Rows(0)(0))
    End Function

    <Fact>
    Public Sub IsAccesPermis_self_et_cafeteria_acceptent_le_convive_avec_et_sans_rapport()
        ' Variables.Rapport is a shared list that IsAccesPermis adds to, so each check clears it
        ' first and reads its last entry.
        InitGlobal("velrelia_j05_acces", Donnees & Cafeteria)
        Variables.Rapport.Clear()
        ' Without the last argument no report lines are written; with True the verdict is added as
        ' the last line.
        Assert.True(Data.IsAccesPermis(10, TypeHote.Eleve, 1, Midi, Appli.Self, Usage.Dejeuner, 1))
        Assert.Empty(Variables.Rapport)
        Assert.True(Data.IsAccesPermis(10, TypeHote.Eleve, 1, Midi, Appli.Self, Usage.Dejeuner, 1, True))
        Assert.Equal("Passage au self autorisé", Variables.Rapport(Variables.Rapport.Count - 1))
        Variables.Rapport.Clear()
        ' At the cafeteria the usage is Usage.Tous, and diner 10's 500 on the cafeteria account
        ' covers it.
        Assert.True(Data.IsAccesPermis(10, TypeHote.Eleve, 1, Midi, Appli.Cafeteria, Usage.Tous, 1))
        Assert.Empty(Variables.Rapport)
        Assert.True(Data.IsAccesPermis(10, TypeHote.Eleve, 1, Midi, Appli.Cafeteria, Usage.Tous, 1, True))
        Assert.Equal("Passage à la cafétéria autorisé", Variables.Rapport(Variables.Rapport.Count - 1))
    End Sub

    <Fact>
    Public Sub IsAccesPermis_self_refuse_solde_insuffisant_opposition_repas_non_prevu()
        InitGlobal("velrelia_j05_refus", Donnees & Cafeteria & Quotas)
        ' Diner 11 holds 100 against a price of 400, diner 12 is under opposition, and diner 13
        ' has no meal right. Each refusal line starts with its reason, and the balance is
        ' formatted by AmountToDecimal.
        For Each cas In {New With {.Hote = 11, .Ligne = "Solde insuffisant (" & Convert.AmountToDecimal(100)},
                         New With {.Hote = 12, .Ligne = "Opposition (opposition à partir du"},
                         New With {.Hote = 13, .Ligne = "Usage non autorisé"}}
            Variables.Rapport.Clear()
            Assert.False(Data.IsAccesPermis(cas.Hote, TypeHote.Eleve, 1, Midi, Appli.Self, Usage.Dejeuner, 1))
            Assert.StartsWith(cas.Ligne, CStr(Variables.Rapport(Variables.Rapport.Count - 1)))
        Next
        ' With the report every failed check is listed, then the refusal.
        Variables.Rapport.Clear()
        ' Diner 12 has no credit at all, so with the report the balance failure (0) is listed with
        ' the opposition before the refusal line.
        Assert.False(Data.IsAccesPermis(12, TypeHote.Eleve, 1, Midi, Appli.Self, Usage.Dejeuner, 1, True))
        Assert.Contains(Variables.Rapport.Cast(Of String), Function(l) l.StartsWith("Solde insuffisant (" & Convert.AmountToDecimal(0)))
        Assert.Equal("Passage au self refusé", Variables.Rapport(Variables.Rapport.Count - 1))
        ' At the cafeteria diner 11 has nothing on its cafeteria account.
        Variables.Rapport.Clear()
        ' Only diner 10 was credited on cafeteria account 4, so diner 11 fails with a balance of 0
        ' there.
        Assert.False(Data.IsAccesPermis(11, TypeHote.Eleve, 1, Midi, Appli.Cafeteria, Usage.Tous, 1, True))
        Assert.Equal({"Solde insuffisant (" & Convert.AmountToDecimal(0) & ")", "Passage à la cafétéria refusé"}, Variables.Rapport.Cast(Of String))
        ' Over the quota, without the report too: diner 10 at the cafeteria, 14 (forfait, no balance check) at the self.
        For Each cas In {New With {.Hote = 10, .Appli = Appli.Cafeteria}, New With {.Hote = 14, .Appli = Appli.Self}}
            Variables.Rapport.Clear()
            ' Both ate on Monday the 13th and their weekly quota is 0, so the count reads 1/0.
            ' Diner 14 is on forfait, so the quota is the only check left to fail.
            Assert.False(Data.IsAccesPermis(cas.Hote, TypeHote.Eleve, 1, Midi, cas.Appli, Usage.Dejeuner, 1))
            Assert.StartsWith("Quota atteint (1/0)", CStr(Variables.Rapport(Variables.Rapport.Count - 1)))
        Next
    End Sub

    <Fact>
    Public Sub Prix_du_repas_sans_aide_hors_module_aides_et_nombre_de_repas_restants()
        ' Without Cafeteria or Quotas, only tariff 1 and the lunch rights apply.
        InitGlobal("velrelia_j05_prix", Donnees)
        Dim num As Integer, libelle As String = "", montant As Integer = -1
        ' Number, label and amount come back through ByRef arguments for terminal 2.
        Data.GetTarif(10, Appli.Self, Usage.Dejeuner, 2, num, libelle, montant)
        Assert.Equal({5, 400}, {num, montant})
        Assert.Equal("Tarif A", libelle)
        ' The aids module (4) is not activated: diner 10's aid is not deducted.
        Assert.Equal(0, Data.GetTotalAide(10, Usage.Dejeuner, Midi))
        ' With no aid deducted, the meal costs the full 400.
        Assert.Equal(400, Resto.GetPrixRepas(10, Appli.Self, Usage.Dejeuner, 1, Midi))
        Dim reste As Integer
        ' 1000 / 400 = 2 whole meals, and the remainder 1000 − 800 = 200 comes back in reste.
        Assert.Equal(2, Resto.GetNbRepas(10, TypeHote.Eleve, 1, Appli.Self, Usage.Dejeuner, 1, reste))
        Assert.Equal(200, reste)
        ' No price on terminal 3.
        montant = -1
        ' This overload fills only the amount, and leaves it as it was when no price is found, so
        ' the −1 set before acts as the not-found marker.
        Data.GetTarif(10, Appli.Self, Usage.Dejeuner, 3, montant)
        Assert.Equal(-1, montant)
    End Sub

    <Fact>
    Public Sub SavePassageSelf_debite_le_compte_SaveAnomalie_et_DeletePassage_le_rendent()
        Dim bdd = InitGlobal("velrelia_j05_passage", Donnees)
        Dim cpt4, cpt7, journalId As Integer
        ' Fills the pupil's accounts for establishment 1 (1 and 2 from TSC_CptAffect) through
        ' ByRef arguments.
        Resto.GetCompteSelf(TypeHote.Eleve, 1, cpt4, cpt7)
        ' A fresh serial number ties together every row of this passage, for the queries and for
        ' DeletePassage.
        Dim numSerie As String = Utils.GetNumSerie().ToString
        Assert.True(Variables.BDD.BeginTransaction())
        ' Runs inside a transaction; the price of 400 comes from GetPrixRepas, 1000 is the balance
        ' before, and journalId receives the id of the line that the restaurant row is attached
        ' to.
        Assert.True(Resto.SavePassageSelf(Variables.BDD, False, 10, Acte.Self, Usage.Dejeuner, Resto.GetPrixRepas(10, Appli.Self, Usage.Dejeuner, 1, Midi), Midi, Mode.Argent, 0, 1,
                                          cpt4, cpt7, 1000, "5", "Tarif A", 0, "", False, numSerie, True, 0, True, journalId))
        Assert.True(Variables.BDD.CommitTransaction())

        ' One piece: 400 to revenue, 400 from the diner's account (no aid line: aids module not activated).
        Dim lignes = Lire(bdd, "SELECT Compte_Id, Journal_Mnt_Debit, Journal_Mnt_Credit, Journal_Solde_Avant, Aide_Id, COUNT(*) OVER (PARTITION BY Journal_Piece)" &
                               " FROM TSC_Journal WHERE Journal_Num_Serie = " & numSerie & " AND Journal_Acte = 1006 ORDER BY 1")
        ' DBNull joins as an empty string, so the doubled spaces mark empty columns: account 1 is
        ' debited 400 from a balance of 1000, account 2 is credited 400, and both are in one piece
        ' of 2 lines.
        Assert.Equal({"1 400  1000  2", "2  400   2"}, lignes.Rows.Cast(Of DataRow).Select(Function(r) String.Join(" ", r.ItemArray)))
        Dim ligneResto = Lire(bdd, "SELECT JournalResto_Borne, JournalResto_Mnt_Tarif, Compte_Id FROM TSC_JournalResto JOIN TSC_Journal USING (Journal_Id) WHERE Journal_Id = " & journalId)
        ' The restaurant row is on terminal 1 with tariff 400, joined to the diner's account 1
        ' line.
        Assert.Equal("1 400 1", String.Join(" ", ligneResto.Rows(0).ItemArray))
        ' 1000 − 400 = 600 left on account 1.
        Assert.Equal(600, Solde(bdd, 10))
        ' 600 / 400 leaves one whole meal.
        Assert.Equal(1, Resto.GetNbRepas(10, TypeHote.Eleve, 1, Appli.Self, Usage.Dejeuner, 1, Nothing))

        ' A refused passage is traced without money.
        Assert.True(Resto.SaveAnomalie(10, Acte.Self, Usage.Dejeuner, Midi, Mode.Argent, 0, 1, Convert.EncodeToBit(Anomalie.SoldeInsuffisant), False, Utils.GetNumSerie().ToString))
        ' The anomaly row has no account, so Compte_Id joins as an empty string after the trailing
        ' space.
        Assert.Equal("False 1 ", String.Join(" ", Lire(bdd, "SELECT Journal_Passage_Ok, Journal_Anomalie, Compte_Id FROM TSC_Journal JOIN TSC_JournalResto USING (Journal_Id) WHERE NOT Journal_Passage_Ok").Rows(0).ItemArray))

        ' Undoing the passage gives the money back and notes it on the diner's record.
        Journal.DeletePassage(numSerie, 10, Acte.Self)
        ' The 400 is given back, and every row of the serial number is removed, not just the money
        ' lines.
        Assert.Equal(1000, Solde(bdd, 10))
        Assert.Equal(0, Lire(bdd, "SELECT * FROM TSC_Journal WHERE Journal_Num_Serie = " & numSerie).Rows.Count)
        Assert.StartsWith("Suppression d'un passage", CStr(Lire(bdd, "SELECT EventFiche_Detail FROM TSF_EventFiche WHERE Hote_Id = 10").Rows(0)(0)))
    End Sub

    <Fact>
    Public Sub SavePassageSelf_au_forfait_ne_passe_aucune_ecriture()
        ' Diner 14 is on forfait and holds no balance at all.
        Dim bdd = InitGlobal("velrelia_j05_forfait", Donnees)
        Dim journalId As Integer
        Assert.True(Variables.BDD.BeginTransaction())
        ' Forfait mode with accounts 1 and 2 and serial "77"; no money moves.
        Assert.True(Resto.SavePassageSelf(Variables.BDD, False, 14, Acte.Self, Usage.Dejeuner, 400, Midi, Mode.Forfait, 0, 1, 1, 2, 0, "5", "Tarif A", 0, "", False, "77", True, 0, True, journalId))
        Assert.True(Variables.BDD.CommitTransaction())
        ' Only one journal row is written: the one whose id comes back through journalId.
        Dim lignes = Lire(bdd, "SELECT Journal_Id, Journal_Piece, Compte_Id, Journal_Mnt_Debit FROM TSC_Journal WHERE Hote_Id = 14")
        Assert.Equal(1, lignes.Rows.Count)
        Assert.Equal(journalId, CInt(lignes.Rows(0)(0)))
        ' On that row the piece, account and debit are all DBNull.
        Assert.True(lignes.Rows(0).ItemArray.Skip(1).All(Function(v) IsDBNull(v)))
        Assert.Equal(0, Lire(bdd, "SELECT * FROM TSC_HoteCompteSolde WHERE Hote_Id = 14").Rows.Count)
        ' The passage still counts, for today's date between midnight and the next midnight.
        Assert.Equal(1, Resto.GetNbPassages(14, Acte.Self, Usage.Dejeuner, Midi.Date, Midi.Date.AddDays(1)))
    End Sub

    <Fact>
    Public Sub Reservation_decider_reserver_compter_refuser_annuler()
        ' Adds a booking rule for establishment 1 (open 07:00 to 20:00), so diner 10 may book
        ' Thursday's lunch on Wednesday at noon.
        Dim bdd = InitGlobal("velrelia_j05_reserv", Donnees &
            "INSERT INTO RSV_Reserv VALUES (1, 1, 0, 3, '07:00', '20:00', 3, 1, 'Midi de demain', 1, 3, 1);")
        Dim jeudi As New Date(2025, 1, 16)
        Assert.True(Reserv.IsAccesPermisReserv(10, TypeHote.Eleve, 1, Midi, 1))

        Assert.True(Variables.BDD.BeginTransaction())
        ' Books Thursday's lunch for diner 10 inside a transaction.
        Assert.True(Reserv.SavePassage(10, 1, jeudi, Appli.Self, Usage.Dejeuner, 3, 1, False, False, "", False))
        Assert.True(Variables.BDD.CommitTransaction())
        Assert.Equal(1, Reserv.GetTotalReserv(10, 1, jeudi, Appli.Self, Usage.Dejeuner))
        Assert.Equal(1, Reserv.GetNbReservFutur(10, jeudi, Appli.Self, Usage.Dejeuner, 1))
        ' The booking is found for Thursday's lunch.
        Assert.True(Reserv.IsRepasReserv(10, jeudi, Appli.Self, Usage.Dejeuner, 2))

        ' A refused booking is kept apart and not counted.
        Assert.True(Reserv.SaveAnomalie(11, Appli.Self, 1, Convert.EncodeToBit(Anomalie.SoldeInsuffisant), False, Utils.GetNumSerie().ToString))
        ' The refused booking is stored with Passage_Ok false and anomaly bit 1, which keeps it
        ' out of GetTotalReserv.
        Assert.Equal("False 1", String.Join(" ", Lire(bdd, "SELECT Passage_Ok, Passage_Anomalie FROM RSV_Passage WHERE Hote_Id = 11").Rows(0).ItemArray))

        Assert.True(Reserv.DeletePassage(10, jeudi, Appli.Self, Usage.Dejeuner))
        ' Deleting the booking brings the total for Thursday back to 0.
        Assert.Equal(0, Reserv.GetTotalReserv(10, 1, jeudi, Appli.Self, Usage.Dejeuner))
    End Sub

    <Fact>
    Public Sub Reservation_deja_faite_refusee()
        ' Diner 10 already has a booking for 2025-01-16, so a second one is refused; the report
        ' gives the reason and then the refusal line.
        InitGlobal("velrelia_j05_dejareserve", Donnees &
            "INSERT INTO RSV_Reserv VALUES (1, 1, 0, 3, '07:00', '20:00', 3, 1, 'Midi de demain', 1, 3, 1);" &
            "INSERT INTO RSV_Passage (Passage_Id, Hote_Id, Passage_Usage, Passage_Reserv_Pour, Passage_Borne_Self, Appli_Id, Passage_Ok) VALUES (1, 10, 3, '2025-01-16', 3, 1, true);")
        Variables.Rapport.Clear()
        Assert.False(Reserv.IsAccesPermisReserv(10, TypeHote.Eleve, 1, Midi, 1, True))
        Assert.Equal({"Repas déjà réservé", "Réservation refusée"}, Variables.Rapport.Cast(Of String))
    End Sub

End Class
