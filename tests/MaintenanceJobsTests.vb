Imports System.IO
Imports VELRELIA.Config
Imports VELRELIA.Database
Imports VELRELIA.Global
Imports Infragistics.Win.UltraWinToolbars
Imports R = VELRELIA.Global.VerifConfig.Result

''' <summary>
''' Maintenance jobs of Global: schema upgrade (with the backup tool stubs/SauveTS), configuration
''' check, synchronisation of a local terminal with the central server, user rights, TeamBox
''' appliance (stubs/TeamBoxBox), biometric readers (stubs/Biometrie).
''' </summary>
<Collection("BDD")>
Public Class MaintenanceJobsTests

    Shared Sub New()
        ' The backup tool runs pg_dump, which takes the password from here.
        Environment.SetEnvironmentVariable("PGPASSWORD", "postgres")
    End Sub

    Private Shared Function Valeur(ByVal bdd As BddNpgsql, ByVal sql As String) As String
        Return BaseTest.Valeur(bdd, sql).ToString
    End Function

    Private Shared Function Version(ByVal bdd As BddNpgsql) As String
        Return Valeur(bdd, "SELECT Parametre_Valeur FROM ZZZ_Parametre WHERE Parametre_Nom = 'VersionBDD'")
    End Function

    ''' <summary>A database from the base script, brought to version 57 by the upgrade, as an installed site has it.</summary>
    Private Shared Function Base57(ByVal nom As String) As BddNpgsql
        Dim bdd = InitGlobal(nom)
        MettreA57()
        Return bdd
    End Function

#Region "J15 schema upgrade"

    <Fact>
    Public Sub UpgradeDataBase_sauvegarde_puis_passe_de_53_a_57()
        Dim bdd = InitGlobal("velrelia_j09_maj", "CREATE INDEX ix_etab_nom1 ON TSF_Etab (Etab_Nom); CREATE INDEX ix_etab_nom2 ON TSF_Etab (Etab_Nom)")
        MettreA57()
        Assert.Equal("57", Version(bdd))
        Dim sauvegarde As New FileInfo(Path.Combine(Variables.AppDir, "Temp", "velrelia_j09_maj_V53.backup"))
        Assert.True(sauvegarde.Length > 0 AndAlso sauvegarde.LastWriteTime > Now.AddMinutes(-1))
        ' V54 moved the school-year month to the parameters; the synchronisation functions exist.
        Assert.Equal("8", Valeur(bdd, "SELECT Parametre_Valeur FROM ZZZ_Parametre WHERE Parametre_Nom = 'MoisDebutAnneeSco'"))
        Assert.Equal("7", Valeur(bdd, "SELECT COUNT(*) FROM pg_proc WHERE proname LIKE 'importtable%'"))
        ' Of two identical indexes one stays; the index V54 adds beside the primary key of COL_IdfBaremeTarif goes.
        Assert.Equal("ix_etab_nom1", Valeur(bdd, "SELECT string_agg(indexname, ',') FROM pg_indexes WHERE indexname IN ('ix_etab_nom1', 'ix_etab_nom2', 'fki_col_idfbaremetarif__tsc_bareme')"))
    End Sub

    <Fact>
    Public Sub UpgradeDataBase_s_arrete_a_l_etape_en_echec()
        ' The rights counter lags behind TSF_DroitGroupe: the id V55 draws is taken.
        Dim bdd = InitGlobal("velrelia_j09_majko", "INSERT INTO TSF_DroitGroupe VALUES (1, 1, 180, 2, NULL)")
        Outil("SauveTS.exe")
        ' The backup tool fails (pg_dump refused): no step runs.
        Environment.SetEnvironmentVariable("PGPASSWORD", "faux")
        Assert.False(Global.VELRELIA.Global.DataBase.UpgradeDataBase(53))
        Environment.SetEnvironmentVariable("PGPASSWORD", "postgres")
        Assert.Equal("53", Version(bdd))
        Assert.False(Global.VELRELIA.Global.DataBase.UpgradeDataBase(53))
        Assert.False(Variables.BDD.IsOpen()) ' the failed step's transaction is rolled back and closed
        ' V54 stays applied; nothing of V55 (its notify function) nor of the final repairs (importtable) is there.
        Assert.Equal("54", Version(bdd))
        Assert.Equal("0", Valeur(bdd, "SELECT COUNT(*) FROM pg_proc WHERE proname IN ('notify_trigger', 'importtable')"))
    End Sub

#End Region

#Region "J16 configuration check"

    Private Delegate Function Controle(ByRef sMessage As String) As R

    Private Shared ReadOnly Controles As Controle() = {AddressOf VerifConfig.VerifCompte, AddressOf VerifConfig.VerifLiaisonCompte, AddressOf VerifConfig.VerifPlageHoraire,
        AddressOf VerifConfig.VerifTarif, AddressOf VerifConfig.VerifCodeEtab, AddressOf VerifConfig.VerifRepas, AddressOf VerifConfig.VerifReservations, AddressOf VerifConfig.VerifJourOuvre,
        AddressOf VerifConfig.VerifDRCCompte, AddressOf VerifConfig.VerifDRCTypeAvance, AddressOf VerifConfig.VerifDRCSource, AddressOf VerifConfig.VerifDRCEtab,
        AddressOf VerifConfig.VerifDRCNiveau, AddressOf VerifConfig.VerifDRCPeriode, AddressOf VerifConfig.VerifDRCBourse, AddressOf VerifConfig.VerifDRCAide, AddressOf VerifConfig.VerifDRCForfait}

    ''' <summary>Result of every check followed by its message.</summary>
    Private Shared Function Verifier() As String()
        Return Controles.Select(Function(c)
                                    Dim m As String = ""
                                    Return (c(m).ToString & " " & m).Trim
                                End Function).ToArray
    End Function

    ''' <summary>"Result Key [rest]" with the message VerifConfig.Key of Message_Global in place of Key.</summary>
    Private Shared Function Attendus(ByVal ParamArray s() As String) As String()
        Dim rm As New Resources.ResourceManager("VELRELIA.Ressources.Message_Global", GetType(VELRELIA.Ressources.Ressources).Assembly)
        Return s.Select(Function(x) String.Join(" ", x.Split({" "c}, 3).Select(Function(p, i) If(i = 1, rm.GetString("VerifConfig." & p), p)))).ToArray
    End Function

    <Fact>
    Public Sub VerifConfig_chaque_controle_selon_la_base()
        Variables.User_Id = -99
        ' An establishment with a bad code and no open day, a Self (not activated, so its account links are not checked) without tariff,
        ' no meal, a pupil allowed to book online with no booking terminal row, no debts configuration.
        Dim bdd = InitGlobal("velrelia_j09_verif", "INSERT INTO TSF_EtabInfos (EtabInfos_Id, EtabInfos_Code_2p5) VALUES (1, '12A'); INSERT INTO TSF_Etab VALUES (7, 'Lycée', 1);" _
            & "INSERT INTO TSF_EtabConfig (Etab_Id, EtabConfig_J_Ouvres) VALUES (7, 0); INSERT INTO TSF_ExploitSelf (Etab_Id) VALUES (7); INSERT INTO TSF_Division (Division_Id, Etab_Id, Niveau_Id) VALUES (1, 7, 10);" _
            & "INSERT INTO TSF_HoteInfos (HoteInfos_Id) VALUES (1); INSERT INTO TSF_Hote (Hote_Id, Division_Id, Etab_Id, HoteInfos_Id, Hote_Elecom, Hote_Mode) VALUES (1, 1, 7, 1, 0, 0);" _
            & "INSERT INTO TSF_HoteProfil (HoteProfil_Id, Hote_Id) VALUES (1, 1); INSERT INTO INT_HoteEspaceNum (HoteEspaceNum_Id, Hote_Id, HoteEspaceNum_Login, HoteEspaceNum_Pwd, HoteEspaceNum_AutoriseReserv) VALUES (1, 1, 'h', 'p', true);" _
            & "INSERT INTO INT_EtabEspaceNum (Etab_Id, EtabEspaceNum_Login, EtabEspaceNum_Pwd, EtabEspaceNum_AutoriseReserv, EtabEspaceNum_BorneReserv) VALUES (7, 'e', 'p', true, 2);" _
            & "UPDATE TSF_Appli SET Appli_Nb_Bornes_Used = 2 WHERE Appli_Id = 1; UPDATE ZZZ_Config SET Config_Dej_Use = false;")
        Variables.ListAppliTarif = New Infragistics.Win.ValueList
        Variables.ListAppliTarif.ValueListItems.Add(1, "Self")
        Dim self As String = New Resources.ResourceManager("VELRELIA.Ressources.Appli", GetType(VELRELIA.Ressources.Ressources).Assembly).GetString("1")
        Assert.Equal(Attendus("Erreur Compte4", "OK", "Erreur", "Erreur TarifIncomplet : " & self, "Erreur", "Erreur", "Erreur", "Erreur", "Erreur Compte4DRC", "Erreur", "Erreur", "Erreur",
                      "Erreur Niveau", "Erreur Periode", "Erreur Bourse", "Erreur Aide", "Erreur Forfait"), Verifier())

        ' The same site configured: accounts and links, a time slot, a tariff for terminal 1 only, a booking row,
        ' the debts module with a past period and a period of this year without flat fee.
        Assert.True(bdd.ExecuteCommand("UPDATE TSF_EtabInfos SET EtabInfos_Code_2p5 = '0042'; UPDATE TSF_EtabConfig SET EtabConfig_J_Ouvres = 62; UPDATE ZZZ_Config SET Config_Dej_Use = true;" _
            & "INSERT INTO TSC_Compte (Compte_Id, Compte_Cpt_Affect, Appli_Id) VALUES (1, '411', NULL), (2, '531', NULL), (3, '706', NULL), (4, '4111', 11), (5, '4112', 11), (6, '4113', 11), (7, '4114', 11), (8, '7061', 11), (9, '7062', 11);" _
            & "INSERT INTO TSC_CptAffect SELECT n, 7, 1, (ARRAY[10, 10, 12, 12, 13, 13])[n] FROM generate_series(1, 6) n; INSERT INTO TSF_DroitResto (DroitResto_Id, Appli_Id, DroitResto_En_Service) VALUES (1, 1, true);" _
            & "INSERT INTO TSC_Tarif (Tarif_Id, Appli_Id) VALUES (1, 1); INSERT INTO TSC_Prix (Prix_Id, Tarif_Id, Prix_Usage, Prix_Montant, Prix_Borne) VALUES (1, 1, 3, 350, 1);" _
            & "INSERT INTO RSV_Reserv (Reserv_Id, Reserv_Borne_Reserv, Reserv_Elecom) VALUES (1, 2, 0); INSERT INTO DRC_TypeAvance (TypeAvance_Id) VALUES (1); INSERT INTO DRC_Source (Source_Id) VALUES (1);" _
            & "INSERT INTO DRC_EtabConfig (EtabConfig_Id, Etab_Id) VALUES (1, 7); INSERT INTO TSF_Division (Division_Id, Etab_Id, Niveau_Id) VALUES (2, 7, 2); INSERT INTO TSC_AnneeCivile VALUES (1, to_char(now(), 'YYYY'));" _
            & "INSERT INTO TSC_Periode (Periode_Id, Appli_Id, Periode_Debut, Periode_Fin, AnneeCivile_Id) VALUES (1, 11, '2000-01-01', '2000-03-31', NULL), (2, NULL, now(), now(), 1);" _
            & "INSERT INTO DRC_Bourse (Bourse_Id) VALUES (1); INSERT INTO DRC_Subvention (Subvention_Id) VALUES (1); INSERT INTO DRC_Forfait (Forfait_Id, Periode_Id, Etab_Id) VALUES (1, 1, 7);"), bdd.ErrorMessage)
        Assert.Equal(R.OK, VerifConfig.VerifBDD()) ' reloads the configuration
        Assert.Equal(Attendus("OK", "OK", "OK", "Avertissement BorneSansTarif", "OK", "OK", "OK", "OK", "OK", "OK", "OK", "OK",
                      "Avertissement NiveauIncomplet", "Avertissement PeriodeCourante", "OK", "OK", "Avertissement ForfaitAnneeCivileCourante"), Verifier())
        ' Without a booking row again, a pupil whose online login is empty cannot book and is not counted.
        Assert.True(bdd.ExecuteCommand("DELETE FROM RSV_Reserv; UPDATE INT_HoteEspaceNum SET HoteEspaceNum_Login = '';"), bdd.ErrorMessage)
        Assert.Equal(R.OK, VerifConfig.VerifReservations())
    End Sub

#End Region

#Region "J14 synchronisation"

    ''' <summary>
    ''' Sets ConfigIPK as a local terminal has it (central server at sIpReseau:iPortIpReseau) and runs GlobalInit.
    ''' Both sides share one database name on two servers; here the central one is another database of
    ''' this server, so BDDServeur and the name the dblink functions get point at it.
    ''' </summary>
    Private Shared Sub Terminal(ByVal local As String, ByVal central As String)
        Variables.BDDServeur = New BddNpgsql
        Variables.ConfigIPK = New XMLConfig(Path.Combine(Variables.ConfigDir, "IPK.CFG"))
        Variables.ConfigIPK.SetValue("sIpReseau", "127.0.0.1")
        Variables.ConfigIPK.SetValue("iPortIpReseau", 5432)
        Assert.True(GlobalInit.InitConnexionBDD(), Variables.BDD.ErrorMessage)
        Variables.ConfigTS.SetValue("sNomBDD", central)
        Variables.BDDServeur.ConnectionString = Variables.BDDServeur.ConnectionString.Replace(local, central)
    End Sub

    Private Shared Sub FinTerminal()
        Variables.ConfigIPK = Nothing
        Variables.BDDServeur = New BddNpgsql
    End Sub

    ''' <summary>Passages recorded on the terminal while it was cut off: a self meal, a booking, a late arrival, an access.</summary>
    Private Const Passages As String = "INSERT INTO TSF_Etab VALUES (1, 'Lycée', NULL);" _
        & "INSERT INTO TSC_Journal (Journal_Id, Hote_Id, Journal_Piece, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) VALUES (1, 10, 1, 300, now(), now(), true, 123, true);" _
        & "INSERT INTO TSC_JournalResto (JournalResto_Id, Journal_Id, JournalResto_Borne) VALUES (1, 1, 2);" _
        & "INSERT INTO RSV_Passage (Passage_Id, Hote_Id, Passage_Usage, Passage_Reserv_Le, Passage_Reserv_Pour, Appli_Id, Passage_Local, Passage_Num_Serie) VALUES (1, 10, 3, now(), now(), 19, true, 124);" _
        & "INSERT INTO RTD_Retard (Retard_Id, Hote_Id, Retard_Date_Heure, Retard_Local, Retard_Num_Serie) VALUES (1, 10, now(), true, 125);" _
        & "INSERT INTO ACC_Passage (Passage_Id, Hote_Id, Lecteur_Id, Passage_Date_Heure, Passage_Local, Passage_Num_Serie) VALUES (1, 10, 1, now(), true, 126);"

    Private Const Locaux As String = "SELECT (SELECT COUNT(*) FROM TSC_Journal WHERE Journal_Local) + (SELECT COUNT(*) FROM RSV_Passage WHERE Passage_Local) + (SELECT COUNT(*) FROM RTD_Retard WHERE Retard_Local) + (SELECT COUNT(*) FROM ACC_Passage WHERE Passage_Local)"
    Private Const Recus As String = "SELECT (SELECT string_agg(Journal_Id || '/' || Journal_Piece, ',') FROM TSC_Journal WHERE Journal_Num_Serie = 123) || ' ' || (SELECT string_agg(Journal_Id::text, ',') FROM TSC_JournalResto) || ' ' ||" _
        & " (SELECT COUNT(*) FROM RSV_Passage WHERE Passage_Num_Serie = 124 AND NOT Passage_Local) || (SELECT COUNT(*) FROM RTD_Retard WHERE Retard_Num_Serie = 125) || (SELECT COUNT(*) FROM ACC_Passage WHERE Passage_Num_Serie = 126)"

    <Fact>
    Public Sub Synchronisation_export_des_passages_puis_import_du_serveur_central()
        Dim central = Base57("velrelia_j09_cen")
        ' The server already holds journal line 1 (piece 1) and a host the terminal does not know yet.
        Assert.True(central.ExecuteCommand("INSERT INTO TSF_Etab VALUES (1, 'Lycée', NULL);" _
            & "INSERT INTO TSF_Hote (Hote_Id, Etab_Id, Hote_Elenom) VALUES (10, 1, 'CENTRAL'), (11, 1, 'NOUVEAU'); INSERT INTO TSC_Journal (Journal_Id, Hote_Id, Journal_Piece) VALUES (1, 10, 1);" _
            & "SELECT NextId('TSC_Journal'), NextValeur('Journal_Piece');"), central.ErrorMessage)
        Dim local = Base57("velrelia_j09_loc")
        Assert.True(local.ExecuteCommand(Passages & "INSERT INTO TSF_Hote (Hote_Id, Etab_Id, Hote_Elenom) VALUES (10, 1, 'CENTRAL');"), local.ErrorMessage)
        Terminal("velrelia_j09_loc", "velrelia_j09_cen")
        Try
            ' The journal line gets the server's next id and piece (2/2), its meal detail follows it; the booking, late arrival
            ' and access stay local: their applications (19, 2, 6) are not activated, so their exports are skipped.
            Assert.True(ImportExportData.ExportData())
            Assert.Equal("2/2 2 000", Valeur(central, Recus))
            Assert.Equal("3", Valeur(local, Locaux))

            ' The terminal gets the server's hosts and today's passages (server line 1 is no passage).
            Assert.True(ImportExportData.ImportData("1"))
            Assert.Equal("CENTRAL,NOUVEAU", Valeur(local, "SELECT string_agg(Hote_Elenom, ',' ORDER BY Hote_Id) FROM TSF_Hote"))
            Assert.Equal("2", Valeur(local, "SELECT string_agg(Journal_Id::text, ',' ORDER BY Journal_Id) FROM TSC_Journal"))
        Finally
            FinTerminal()
        End Try
    End Sub

    <Fact>
    Public Sub Export_refuse_quand_le_serveur_n_est_pas_en_version_57()
        Dim central = GlobalBddTests.CreerBase("velrelia_j09_cen53")
        Dim local = InitGlobal("velrelia_j09_loc53", Passages)
        Terminal("velrelia_j09_loc53", "velrelia_j09_cen53")
        Try
            Assert.False(ImportExportData.ExportData())
            Assert.Equal("4", Valeur(local, Locaux))
            Assert.Equal("0", Valeur(central, "SELECT COUNT(*) FROM TSC_Journal"))
        Finally
            FinTerminal()
        End Try
    End Sub

    <Fact>
    Public Sub Export_attend_une_synchronisation_en_cours_et_reprend_un_verrou_perime()
        Dim central = GlobalBddTests.CreerBase("velrelia_j09_cenv")
        Dim verrou = "UPDATE ZZZ_Parametre SET Parametre_Valeur = CASE Parametre_Nom WHEN 'VersionBDD' THEN '57' ELSE '{0:yyyy-MM-dd HH:mm:ss}' END WHERE Parametre_Nom IN ('VersionBDD', 'SynchroEnCoursDebut')"
        Assert.True(central.ExecuteCommand(String.Format(verrou, Now.AddMinutes(-10))), central.ErrorMessage)
        Dim local = InitGlobal("velrelia_j09_locv", Passages)
        Terminal("velrelia_j09_locv", "velrelia_j09_cenv")
        Try
            ' Another terminal started 10 minutes ago: nothing is sent.
            Assert.False(ImportExportData.ExportData())
            Assert.Equal("4", Valeur(local, Locaux))
            ' Started 45 minutes ago: left over from an interrupted run, taken over and released.
            Assert.True(central.ExecuteCommand(String.Format(verrou, Now.AddMinutes(-45))), central.ErrorMessage)
            Assert.True(ImportExportData.ExportData())
            Assert.Equal("0", Valeur(local, "SELECT COUNT(*) FROM TSC_Journal WHERE Journal_Local"))
            Assert.Equal("", Valeur(central, "SELECT Parametre_Valeur FROM ZZZ_Parametre WHERE Parametre_Nom = 'SynchroEnCoursDebut'"))
        Finally
            FinTerminal()
        End Try
    End Sub

#End Region

#Region "C user rights"

    <Fact>
    Public Sub Autorisation_selon_les_droits_du_groupe_de_l_utilisateur()
        ' User 5 is in group 2: cafeteria and its edition, self edition without self, no pupil records, establishments 7 and 12;
        ' and in group 3, without the cafeteria: the larger access wins.
        Variables.User_Id = 5
        InitGlobal("velrelia_j09_droits", "INSERT INTO TSF_Etab (Etab_Id, Etab_Nom) VALUES (7, 'A'), (12, 'B'), (15, 'C'), (20, 'D'); INSERT INTO TSF_EtabConfig (Etab_Id) VALUES (7), (12), (15);" _
            & "INSERT INTO TSF_UsersInGroupe VALUES (5, 2), (5, 3); INSERT INTO TSF_DroitGroupe VALUES (1, 2, 5, 2, NULL), (2, 2, 7, 2, NULL), (3, 2, 3, 2, NULL), (4, 2, 39, 0, NULL), (5, 2, 41, 2, '7,12'), (6, 3, 5, 0, NULL);")
        Try
            Assert.Equal({TypeAcces.AccesTotal, TypeAcces.AucunAcces, TypeAcces.AucunAcces}, {Autorisation.TypeAcces(Droit.Cafeteria), Autorisation.TypeAcces(Droit.Fiches_Eleves), Autorisation.TypeAcces(Droit.Reservation)})
            Assert.Equal({True, True, False, False}, {Autorisation.IsEtabAutorised(7), Autorisation.IsEtabAutorised(12), Autorisation.IsEtabAutorised(15), Autorisation.IsEtabAutorised(2)})
            Assert.False(Autorisation.HasAccessAllEtab()) ' 4 establishments, 3 configured

            Dim bouton As Object = New Button, fiches As Object = New Button
            Assert.True(Autorisation.AccesControl(Droit.Cafeteria, bouton))
            Assert.False(Autorisation.AccesControl(Droit.Fiches_Eleves, fiches))
            Assert.Equal({True, False}, {CBool(bouton.Enabled), CBool(fiches.Enabled)})
            Dim edition As New ToolBase("mnuEdition"), selfEdition As New ToolBase("mnuSelf")
            Assert.True(Autorisation.AccesMenu(Droit.Cafeteria_Edition, edition, False))
            Assert.False(Autorisation.AccesMenu(Droit.Self_Edition, selfEdition, False))
            Assert.Equal({Color.Empty, Color.Gray}, {edition.SharedProps.AppearancesSmall.Appearance.ForeColor, selfEdition.SharedProps.AppearancesSmall.Appearance.ForeColor})
            Assert.NotNull(selfEdition.SharedProps.AppearancesLarge.AppearanceOnToolbar.Image)
            Dim onglet As New Infragistics.Win.UltraWinTabControl.UltraTab
            Assert.False(Autorisation.AccesTab(Droit.Reservation, onglet))
            Assert.True(onglet.TabPage.Controls("lblInterdit").Visible)

            ' An administrator sees every configured establishment.
            Variables.User_Id = -99
            Assert.Equal("7,12,15", Autorisation.GetListEtab())
            Assert.True(Autorisation.AccesTab(Droit.Reservation, onglet))
            Assert.False(onglet.TabPage.Controls("lblInterdit").Visible)
        Finally
            Variables.User_Id = 0
            Variables.ListDroits.Clear()
        End Try
    End Sub

#End Region

#Region "J18 TeamBox"

    <Fact>
    Public Sub TeamBox_port_de_commande_partage_et_versions()
        InitGlobal("velrelia_j09_box", "INSERT INTO ZZZ_Pc (Pc_Nom, Pc_Box, Pc_IpAddress, Pc_MacAddress) VALUES ('BOX', true, '127.0.0.1', '00:11:22:33:44:55')")
        Dim etat = Path.Combine(Variables.AppDir, "box.state"), journal = Path.Combine(Variables.AppDir, "box.log"), icone = Path.Combine(Variables.AppDir, "Frites.PNG")
        File.WriteAllLines(etat, {"VersionTSAvailable=5.3.0", "VersionTS=5.2.1", "NumUpdateTS=4", "StatutPostgres=1"})
        File.WriteAllBytes(icone, {137, 80, 78, 71})
        File.Delete(journal)
        ' The share \\127.0.0.1\download is /127.0.0.1/download under Mono.
        Using box = Process.Start(New ProcessStartInfo(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TeamBoxBox.exe"), "--state " & etat & " --log " & journal & " --share /127.0.0.1/download") With {
                .UseShellExecute = False, .RedirectStandardOutput = True})
            Try
                Assert.NotNull(box.StandardOutput.ReadLine())
                Assert.True(TeamBox.IsTeamBoxPresente())
                Assert.Equal("127.0.0.1", TeamBox.GetIpTeamBox())
                TeamBox.CopierIconArticleTeamBox(icone, 12)
                Assert.True(File.Exists("/127.0.0.1/download/media/cafeteria/images/articles/12.png"))
                Dim sVersion As String = "", iPatch As Integer, sSetup As String = ""
                Assert.True(TeamBox.GetInfosNouvelleVersionDispo(sVersion))
                Assert.Equal("5.3.0", sVersion)
                Assert.True(TeamBox.GetInfosPatchDispo(sVersion, iPatch))
                Assert.Equal(("5.2.1", 4), (sVersion, iPatch))
                Assert.True(TeamBox.GetRepertoireSetup(sSetup))
                Assert.True(Directory.Exists(sSetup))

                TeamBox.UpdateTeamBox()
                TeamBox.EnvoyerOrdreMaintenance("REDEMARRER")
                Assert.Equal(1, TeamBox.DemanderStatusService("StatutPostgres"))
                Assert.Equal({"VersionTSAvailable", "VersionTS", "NumUpdateTS", "1;1", "REDEMARRER", "StatutPostgres"}, File.ReadAllLines(journal).Select(Function(l) l.Split(ControlChars.Tab)(1)))
            Finally
                box.Kill()
                Directory.Delete("/127.0.0.1", True)
            End Try
        End Using
    End Sub

#End Region

#Region "E biometric readers"

    ''' <summary>Hands held by reader PIC p on COM3, as the reader tool keeps them.</summary>
    Private Shared Function Mains(ByVal pic As Integer) As String
        Dim ds As New DataSet
        ds.ReadXml(Path.Combine(Variables.AppDir, "BIN", "lecteurs", "COM3_PIC" & pic & ".xml"), XmlReadMode.ReadSchema)
        Return String.Join(",", ds.Tables("TSBiometrie").Rows.Cast(Of DataRow).Select(Function(r) r("Main_Id")).OrderBy(Function(n) n))
    End Function

    <Fact>
    Public Sub Biometrie_enrolement_propagation_restauration_et_sauvegarde()
        Dim bdd = InitGlobal("velrelia_j09_bio", "INSERT INTO TSF_Hote (Hote_Id, Hote_Carte) VALUES (1, 1001), (2, 1002)")
        Outil("TSBiometrie.exe")
        Dim lecteurs = Path.Combine(Variables.AppDir, "BIN", "lecteurs")
        If Directory.Exists(lecteurs) Then Directory.Delete(lecteurs, True)
        Directory.CreateDirectory(lecteurs)
        Dim bio As New Biometrie(3)

        ' Card 1001 enrols on reader 10 (terminal 1), card 1002 on reader 11 (terminal 2).
        File.WriteAllText(Path.Combine(lecteurs, "COM3_PIC10.main"), "100,110,120,130,140,150,160,170,180")
        Assert.True(bio.Biometrie_EnrollerMain("10", 1, 1001), bio.ErrorMessage)
        File.WriteAllText(Path.Combine(lecteurs, "COM3_PIC11.main"), "101,111,121,131,141,151,161,171,181")
        Assert.True(bio.Biometrie_EnrollerMain("11", 2, 1002), bio.ErrorMessage)
        ' Reader 10 receives the hand it lacks; reader 12 (terminal 3) is restored with every hand.
        Assert.True(bio.Biometrie_Propager("10", 1, False), bio.ErrorMessage)
        Dim nb As Integer
        Assert.True(bio.Biometrie_Restaurer("12", 3, bio.Biometrie_Bdd_PreparerFichierTousLesGabarits(False, nb)), bio.ErrorMessage)
        Assert.Equal({"1001,1002", "1002", "1001,1002", "2"}, {Mains(10), Mains(11), Mains(12), nb.ToString})

        ' The database loses card 1002: the backup of reader 10 brings it back from the reader.
        Assert.True(bdd.ExecuteCommand("DELETE FROM BIO_Gabarit WHERE Gabarit_Num = 1002"))
        Assert.True(bio.Biometrie_Sauvegarder("10", 1, Variables.AppDir), bio.ErrorMessage)
        Assert.Equal("1001=100,110,120,130,140,150,160,170,180/10 1002=101,111,121,131,141,151,161,171,181/10",
                     Valeur(bdd, "SELECT string_agg(Gabarit_Num || '=' || Gabarit_Valeurs || '/' || Lecteur_Pic, ' ' ORDER BY Gabarit_Num) FROM BIO_Gabarit JOIN BIO_Lecteur ON Lecteur_Id = Lecteur_LastSvg"))
        Assert.Equal("10:svg,restau 11: 12:restau", Valeur(bdd, "SELECT string_agg(Lecteur_Pic || ':' || concat_ws(',', CASE WHEN Lecteur_Date_Heure_Svg IS NOT NULL THEN 'svg' END, CASE WHEN Lecteur_Date_Heure_Restau IS NOT NULL THEN 'restau' END), ' ' ORDER BY Lecteur_Pic) FROM BIO_Lecteur"))
        Assert.Equal("True", Valeur(bdd, "SELECT Parametre_Valeur FROM ZZZ_Parametre WHERE Parametre_Nom = 'UseBiometrie'"))
    End Sub

#End Region

End Class
