Imports VELRELIA.Database
Imports VELRELIA.Global

''' <summary>
''' Jobs of Acces, CarteJetable, Photocop and Retard through their entry points, on a database
''' made from base.sql with one establishment (open every day) and one pupil (Hote 10).
''' </summary>
<Collection("BDD")>
Public Class AccesJobsTests

    ''' <summary>
    ''' Establishment 1 with the seven low bits of EtabConfig_J_Ouvres set (127), one division 2NDE1
    ''' on grid 1, and pupil 10 in it; every test below starts from this SQL and appends its own
    ''' rows.
    ''' </summary>
    Private Const Base As String = "INSERT INTO TSF_Etab VALUES (1, 'Lycée', NULL); INSERT INTO TSF_EtabConfig (Etab_Id, EtabConfig_J_Ouvres) VALUES (1, 127);" _
        & "INSERT INTO TSF_Division (Division_Id, Etab_Id, Grille_Id, Division_Divcod) VALUES (1, 1, 1, '2NDE1');" _
        & "INSERT INTO TSF_Hote (Hote_Id, Etab_Id, Division_Id, Hote_Elecom, Hote_Mode, Hote_Elenom) VALUES (10, 1, 1, 0, 0, 'DUPONT');"

    ''' <summary>
    ''' Builds a SET list covering the seven day columns, e.g. Grilles("Grille_", "x") gives
    ''' "Grille_lun = x, Grille_mar = x, … Grille_dim = x", so one schedule string applies to every
    ''' day.
    ''' </summary>
    Private Shared Function Grilles(ByVal prefixe As String, ByVal grille As String) As String
        Return String.Join(", ", {"lun", "mar", "mer", "jeu", "ven", "sam", "dim"}.Select(Function(j) prefixe & j & " = " & grille))
    End Function

    <Fact>
    Public Sub Carte_jetable_activee_passe_au_self_et_a_la_cafeteria_puis_supprimee()
        ' Each test passes its own database name to InitGlobal along with its seed SQL.
        Dim bdd = InitGlobal("velrelia_j07b_cj", Base _
            & "INSERT INTO TSF_JetDistrib VALUES (1, 'Borne', 1); INSERT INTO TSC_Tarif (Tarif_Id, Appli_Id, Tarif_Num_Tarif, Tarif_Lib) VALUES (1, 1, 5, 'Passager');" _
            & "INSERT INTO TSC_Prix VALUES (1, 1, 3, 400, 2);")
        ' The test expects the next card number to be 11 before activation and 12 once card 11 is
        ' activated.
        Assert.Equal(11, CarteJetable.GetNextNumCJ())
        Dim jet As Integer = CarteJetable.ActiveCarte(11, 1, 400, 1, "caisse", Appli.Self, 2, Usage.Dejeuner, 0, "vente")
        Assert.Equal(EtatCarteJet.Valide, CarteJetable.GetSituation(jet))
        Assert.True(CarteJetable.IsCarteValide(jet))
        Assert.Equal(12, CarteJetable.GetNextNumCJ())
        Assert.False(CarteJetable.IsCarteActive(11))
        Assert.True(CarteJetable.IsBorneAutorisee(jet, Usage.Dejeuner, 2))
        Dim reste As Integer
        ' The seventh argument of ActiveCarte set a quota of 2 lunches; before any passage, all 2
        ' remain.
        Assert.True(CarteJetable.IsQuotaOK(jet, Now, Appli.Self, Usage.Dejeuner, 2, 0, reste))
        Assert.Equal(2, reste)

        ' A meal, then a cafeteria sale: 2 coffees bought, 1 returned, and a tray.
        Dim articles As New DataTable
        ' Article_Lib is typed String and Article_Plateau Boolean; every other column, ids and
        ' quantities included, is Decimal.
        For Each c In {"Article_Id", "Article_Lib", "Prix_Montant", "Article_Prix_Revient", "Article_Nb_Points", "Tva_Taux", "Nb_Article", "Article_Plateau"}
            articles.Columns.Add(c, If(c = "Article_Lib", GetType(String), If(c = "Article_Plateau", GetType(Boolean), GetType(Decimal))))
        Next
        articles.Rows.Add(1, "Café", 1.2D, 50, 1, DBNull.Value, 2, False)
        ' The same coffee again with Article_Nb_Points -1 and quantity 1 is the returned coffee.
        articles.Rows.Add(1, "Café", 1.2D, 50, -1, DBNull.Value, 1, False)
        articles.Rows.Add(2, "Plateau", 3D, 100, 0, 550, 1, True)
        Assert.True(Variables.BDD.BeginTransaction())
        ' Both passages run inside one transaction. This first call has no article table and
        ' counts as the Self meal.
        Assert.True(CarteJetable.SavePassage(jet, Acte.Self, Usage.Dejeuner, 400, Now, 2, 4, 7, "", "5", "Passager", 0, False, Utils.GetNumSerie.ToString))
        Assert.True(CarteJetable.SavePassage(jet, Acte.Self, Usage.Dejeuner, 450, Now, 3, 4, 7, "", "5", "Passager", 0, False, Utils.GetNumSerie.ToString, articles))
        Assert.True(Variables.BDD.CommitTransaction())
        Assert.Equal(1, CarteJetable.GetNbPassages(jet, Acte.Self))
        Assert.Equal(1, CarteJetable.GetNbPassages(jet, Acte.Cafeteria, 3))
        ' The expected Conso rows are one net coffee (1.2 → 120, cost 50) and the tray (3 → 300,
        ' cost 100), both read with the tray flag true.
        Assert.Equal("120|50|true,300|100|true", Valeur(bdd, "SELECT string_agg(Conso_Mnt || '|' || Conso_Prix_Revient || '|' || JournalResto_Cft_Plateau, ',' ORDER BY Conso_Mnt) FROM CFT_Conso JOIN TSC_JournalResto USING (Journal_Id)"))
        ' The two passages debit 400 + 450 = 850 on account 4 for this card.
        Assert.Equal(850L, Valeur(bdd, "SELECT SUM(Journal_Mnt_Debit) FROM TSC_Journal WHERE Jet_Id = " & jet & " AND Compte_Id = 4"))
        ' Only the Self meal uses up the lunch quota, so one of the 2 remains after the cafeteria
        ' sale.
        Assert.True(CarteJetable.IsQuotaOK(jet, Now, Appli.Self, Usage.Dejeuner, 2, 0, reste))
        Assert.Equal(1, reste)
        ' The card is reported NonSupprimable once it has passages, yet DeleteCJ called with True
        ' is still expected to succeed below.
        Assert.Equal(Data.TypeSuppression.NonSupprimable, CarteJetable.GetTypeSuppression(jet))

        ' Deleting the card also takes its number off this kiosk's latest transaction.
        Assert.True(bdd.ExecuteInsert("INSERT INTO KSK_Transaction (Transaction_Id, Jet_Cj, Transaction_IP_Kiosk, Transaction_Date_Heure) VALUES (1, 11, '" _
            & VELRELIA.Environnement.Environnement.GetIpAdresse() & "', " & VELRELIA.Conversion.Convert.ToDateBDD(Now) & ")"), bdd.ErrorMessage)
        ' The expected result of deletion is an inactive card, an empty TSC_Journal and a null
        ' Jet_Cj on the kiosk row inserted above.
        Assert.True(CarteJetable.DeleteCJ(jet, True))
        Assert.Equal(EtatCarteJet.Inactive, CarteJetable.GetSituation(jet))
        Assert.Equal(0L, Valeur(bdd, "SELECT COUNT(*) FROM TSC_Journal"))
        Assert.True(IsDBNull(Valeur(bdd, "SELECT Jet_Cj FROM KSK_Transaction")))
    End Sub

    <Fact>
    Public Sub Carte_jetable_au_dela_de_son_quota_est_refusee()
        ' A quota test only needs the kiosk row, with no tariff or price.
        InitGlobal("velrelia_j07b_quota", Base & "INSERT INTO TSF_JetDistrib VALUES (1, 'Borne', 1);")
        ' This card's quota is 1 lunch, so the single passage below uses it up.
        Dim jet As Integer = CarteJetable.ActiveCarte(CarteJetable.GetNextNumCJ(), 1, 400, 1, "caisse", Appli.Self, 1, Usage.Dejeuner, 0, "")
        Assert.True(Variables.BDD.BeginTransaction())
        Assert.True(CarteJetable.SavePassage(jet, Acte.Self, Usage.Dejeuner, 400, Now, 1, 4, 7, "", "5", "Passager", 0, False, Utils.GetNumSerie.ToString))
        Assert.True(Variables.BDD.CommitTransaction())
        ' Clearing the report first means the Contains check sees only the text written by this
        ' IsQuotaOK call.
        Variables.Rapport.Clear()
        Assert.False(CarteJetable.IsQuotaOK(jet, Now, Appli.Self, Usage.Dejeuner, 1))
        ' "(1/1)" reads as one passage used out of a quota of one.
        Assert.Contains("Quota atteint (1/1)", Variables.Rapport.Text)
    End Sub

    <Fact>
    Public Sub Photocopies_autorisees_enregistrees_et_decomptees_sur_le_solde()
        ' The pupil may photocopy, tariff 2 costs 10 per copy, and class-4 account 14 holds a
        ' balance of 105.
        Dim bdd = InitGlobal("velrelia_j07b_photo", Base _
            & "INSERT INTO TSF_HoteProfil (HoteProfil_Id, Hote_Id, HoteProfil_Photocopie) VALUES (1, 10, 1);" _
            & "INSERT INTO TSC_Tarif (Tarif_Id, Appli_Id, Tarif_Num_Tarif, Tarif_Lib) VALUES (2, 8, 3, 'Copie'); INSERT INTO TSC_Prix VALUES (2, 2, 0, 10, 1); INSERT INTO TSC_HoteTarif VALUES (2, 10);" _
            & "INSERT INTO TSC_Compte (Compte_Id, Compte_Lib, Compte_Cpt_Affect) VALUES (14, 'Photocopies', '4112'), (17, 'Ventes copies', '7062');" _
            & "INSERT INTO TSC_CptAffect VALUES (1, 1, 14, 30), (2, 1, 17, 30); INSERT INTO TSC_HoteCompteSolde VALUES (10, 14, 105);")
        Assert.True(Photocop.IsAccesPermisPhotocop(10, TypeHote.Eleve, 1, Now, Usage.Tous, 1))
        Dim c4, c7, reste As Integer
        Photocop.GetComptePhotocop(TypeHote.Eleve, 1, c4, c7)
        ' The class-4 and class-7 accounts come from the TSC_CptAffect rows, 14 (4112) and 17
        ' (7062).
        Assert.Equal({14, 17}, {c4, c7})
        ' With 105 at 10 per copy, 10 copies are affordable and 5 is left over (105 = 10 × 10 +
        ' 5).
        Assert.Equal(10, Photocop.GetNbPhotocop(10, TypeHote.Eleve, 1, Usage.Tous, 1, reste))
        Assert.Equal(5, reste)

        Assert.True(Variables.BDD.BeginTransaction())
        ' Three copies at 10 each make the amount 30, and 105 is passed as the balance before the
        ' sale.
        Assert.True(Photocop.SavePassage(10, Acte.Photocopie, Usage.Tous, 30, Now, Mode.Argent, 0, 3, 1, c4, c7, 105, "3", "Copie", 0, "", False, Utils.GetNumSerie.ToString))
        Assert.True(Variables.BDD.CommitTransaction())
        Assert.Equal(3, Photocop.GetQuantitePhotocop(10, Acte.Photocopie, Usage.Tous, Today, Today.AddDays(1)))
        ' After the 30 is taken, 75 remains, which matches 7 copies and a leftover of 5.
        Assert.Equal(7, Photocop.GetNbPhotocop(10, TypeHote.Eleve, 1, Usage.Tous, 1, reste))
        Assert.Equal(5, reste)

        ' A refused attempt is kept as a ledger line without amount, not counted as a passage.
        Assert.True(Photocop.SaveAnomalie(10, Acte.Photocopie, Usage.Tous, Now, Mode.Argent, 0, 4, False, Utils.GetNumSerie.ToString))
        ' The anomaly line is the one without an account, holding code 4 and Journal_Passage_Ok
        ' false.
        Assert.Equal("4|false", Valeur(bdd, "SELECT Journal_Anomalie || '|' || Journal_Passage_Ok FROM TSC_Journal WHERE Compte_Id IS NULL"))
        Assert.Equal(3, Photocop.GetQuantitePhotocop(10, Acte.Photocopie, Usage.Tous, Today, Today.AddDays(1)))
    End Sub

    <Fact>
    Public Sub Retards_selon_la_grille_de_la_division()
        ' Every day's late grid is 168 characters, 24 '0' followed by 144 '1'.
        Dim bdd = InitGlobal("velrelia_j07b_retard", Base _
            & "INSERT INTO RTD_Grille (Grille_Id, Grille_Lib) VALUES (1, 'Matin'); UPDATE RTD_Grille SET " & Grilles("Grille_", "repeat('0', 24) || repeat('1', 144)") & ";")
        Dim arrivee As New Date(2025, 1, 15, 8, 10, 0)
        ' With this grid, 8:10 is expected to be late and 7:55 not.
        Assert.True(Retard.IsInRetard(10, arrivee))
        Assert.False(Retard.IsInRetard(10, arrivee.AddMinutes(-15)))
        Assert.False(Retard.IsRetardExiste(10, arrivee))

        ' Unlike the ledger tests, this save sits between Open and Close rather than in a
        ' transaction.
        Assert.True(Variables.BDD.Open())
        Assert.True(Retard.SavePassage(10, arrivee.ToString, False, "", "", False, "TRANSP", "Transport", False, Utils.GetNumSerie.ToString))
        Assert.True(Variables.BDD.Close())
        ' A lookup 3 minutes after the recorded arrival still finds the late arrival; one 5
        ' minutes after does not.
        Assert.True(Retard.IsRetardExiste(10, arrivee.AddMinutes(3)))
        Assert.False(Retard.IsRetardExiste(10, arrivee.AddMinutes(5)))
        Assert.Equal(1, Retard.GetNbPassages(10, arrivee.Date, arrivee.Date.AddDays(1)))
        ' The same passage is counted by pupil and again by host type and division.
        Assert.Equal(1, Retard.GetNbPassages(arrivee.Date, arrivee.Date.AddDays(1), TypeHote.Eleve, 1))
        Assert.Equal("Transport", Valeur(bdd, "SELECT RetardMotif_Lib FROM RTD_Retard"))
    End Sub

    ''' <summary>
    ''' Entry reader 1 at PIC address 5 and exit reader 2 at PIC 6 both belong to group 1, which
    ''' allows at most 2 present and starts at 0.
    ''' </summary>
    Private Const Lecteurs As String = "INSERT INTO ACC_Lecteur (Lecteur_Id, Lecteur_Lib, Lecteur_Actif, Lecteur_Adr_Pic, Lecteur_Type) VALUES (1, 'Entrée', true, 5, 0), (2, 'Sortie', true, 6, 1);" _
        & "INSERT INTO ACC_Regroupement (Regroupement_Id, Regroupement_Lib, Regroupement_PresentMax, Regroupement_ActionPresentMax, Regroupement_NbPresent) VALUES (1, 'Internat', 2, 0, 0);" _
        & "INSERT INTO ACC_RegroupementLecteur VALUES (1, 1), (1, 2);"

    <Fact>
    Public Sub Acces_decide_enregistre_compte_et_annule_un_passage()
        ' Readers, push-buttons and the pupil's reader rights all get 96 '1' on every day. The
        ' access tariff is 150 and goes to accounts 4 and 7.
        Dim bdd = InitGlobal("velrelia_j07b_acces", Base & Lecteurs _
            & "UPDATE ACC_Lecteur SET " & Grilles("Lecteur_Grille_", "repeat('1', 96)") & ", " & Grilles("Lecteur_Pouss_", "repeat('1', 96)") & ";" _
            & "INSERT INTO TSF_HoteProfil (HoteProfil_Id, Hote_Id, HoteProfil_Acces) VALUES (1, 10, 0);" _
            & "INSERT INTO ACC_HoteLecteur (Lecteur_Id, Hote_Id, Tarif_Id) VALUES (1, 10, 1), (2, 10, 1); UPDATE ACC_HoteLecteur SET " & Grilles("HoteLecteur_Grille_", "repeat('1', 96)") & ";" _
            & "INSERT INTO TSC_Tarif (Tarif_Id, Appli_Id, Tarif_Num_Tarif, Tarif_Lib) VALUES (1, 6, 2, 'Accès'); INSERT INTO TSC_Prix VALUES (1, 1, 8, 150, 0);" _
            & "INSERT INTO TSC_Compte (Compte_Id, Compte_Lib, Compte_Cpt_Affect) VALUES (4, 'Accès', '4111'), (7, 'Ventes accès', '7063');" _
            & "INSERT INTO TSC_CptAffect VALUES (1, 1, 4, 50), (2, 1, 7, 50);")
        ' Reader ids are looked up by PIC address, so address 5 maps to reader 1.
        Dim lecteur As Integer = Acces.GetLecteurId(5)
        Assert.Equal(1, lecteur)
        Assert.False(Acces.IsLecteurLibre(5))
        Assert.True(Acces.IsBoutonPoussoirActif(Now, 5))
        Assert.True(Acces.IsAccesPermisAcces(10, 1, Now, lecteur))
        ' No reader 3 exists, so access through it is refused.
        Assert.False(Acces.IsAccesPermisAcces(10, 1, Now, 3))
        ' MustExit is false before the entry and is expected to become true once the passage is
        ' saved.
        Assert.False(Acces.MustExit(10, lecteur))

        Dim num, prix, c4, c7 As Integer, libelle As String = ""
        Acces.GetTarif(10, lecteur, num, libelle, prix)
        ' Comparing as strings lets a single Assert.Equal check the tariff number, label and price
        ' together.
        Assert.Equal({"2", "Accès", "150"}, {num.ToString, libelle, prix.ToString})
        Acces.GetCompteAcces(TypeHote.Eleve, 1, c4, c7)
        Dim serie As String = Utils.GetNumSerie.ToString
        Assert.True(Variables.BDD.Open())
        Assert.True(Acces.SavePassage(10, Acte.Acces, Usage.Acces, prix, Now, Mode.Argent, 0, lecteur, False, c4, c7, 0, num, libelle, 0, "", False, serie))
        Assert.True(Variables.BDD.Close())
        Assert.Equal(-150, Valeur(bdd, "SELECT HoteCompteSolde_Solde FROM TSC_HoteCompteSolde WHERE Compte_Id = 4")) ' debited on class 4
        ' The entry through a reader of group 1 raises its present count from 0 to 1.
        Assert.Equal(1, Valeur(bdd, "SELECT Regroupement_NbPresent FROM ACC_Regroupement"))
        Assert.True(Acces.MustExit(10, lecteur))
        Assert.Equal(1, Acces.GetNbPassages(5))
        Assert.Equal(1, Acces.GetNbPassages(10, Today, Today.AddDays(1)))

        ' A refused attempt is stored but not counted; cancelling the passage undoes it all.
        Assert.True(Acces.SaveAnomalie(10, lecteur, 4, False, Utils.GetNumSerie.ToString))
        Assert.Equal(1, Acces.GetNbPassages(10, Today, Today.AddDays(1)))
        Assert.True(Variables.BDD.Open())
        ' The cancellation is matched by the serial number the passage was saved with.
        Assert.True(Acces.DeletePassage(serie, 10, lecteur, Now, 1))
        Assert.True(Variables.BDD.Close())
        Assert.Equal(0, Acces.GetNbPassages(10, Today, Today.AddDays(1)))
        Assert.Equal(0L, Valeur(bdd, "SELECT COUNT(*) FROM TSC_Journal"))
        ' After cancellation the group count is back to 0, the one refused row is the anomaly, and
        ' the event row holds the expected act value.
        Assert.Equal("0|1|1011", Valeur(bdd, "SELECT (SELECT Regroupement_NbPresent FROM ACC_Regroupement) || '|' || (SELECT COUNT(*) FROM ACC_Passage WHERE Passage_Refus) || '|' || (SELECT EventFiche_Acte FROM TSF_EventFiche)"))
        ' Present but under opposition: refused, also without a report.
        Assert.True(bdd.ExecuteCommand("INSERT INTO TSF_Opposition VALUES (1, 10, 6, NULL, '2025-01-01', 'Impayé', 0, 0, NULL, NULL)"))
        Assert.False(Acces.IsAccesPermisAcces(10, 1, Now, lecteur))
    End Sub

    <Fact>
    Public Sub Zone_a_son_maximum_refuse_jusqu_a_une_sortie()
        ' The group starts with 1 present against its maximum of 2, and its action and PIC address
        ' are set to 3 and 7.
        InitGlobal("velrelia_j07b_zone", Base & Lecteurs & "UPDATE ACC_Regroupement SET Regroupement_NbPresent = 1, Regroupement_ActionPresentMax = 3, Regroupement_Adr_Pic = 7;")
        Dim action As ActionPresentMax = ActionPresentMax.Aucune, adr As Integer
        Assert.False(Acces.IsPresentMaxAtteint(1, action, adr))
        ' One entry takes the count from 1 to 2, so the maximum is reached, and the call returns
        ' action 3 and address 7.
        Acces.AjoutSuppressionPresence(1, 1) ' an entry
        Assert.True(Acces.IsPresentMaxAtteint(1, action, adr))
        Assert.Equal({3, 7}, {CInt(action), adr})
        ' The exit brings the count back to 1, under the maximum.
        Acces.AjoutSuppressionPresence(2) ' an exit
        Assert.False(Acces.IsPresentMaxAtteint(1, action, adr))
        ' An entry through PIC 5 (reader 1) brings the count to 2 again.
        Acces.AjoutPresence(5) ' an entry again, known by the reader's PIC address
        Assert.True(Acces.IsPresentMaxAtteint(1, action, adr))
    End Sub

End Class
