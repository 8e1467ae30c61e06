''' <summary>
''' Repairs run by the schema upgrade (DataBase.UpgradeDataBase, UpgradeV57) on the connection and
''' transaction the caller opened: the two terminal-table fixes, and the database functions of
''' the synchronisation job (ImportExportData.ImportData), recreated after every upgrade so that
''' they follow the current columns: deletetablesdistantes() empties the tables that come from
''' the central server, importtables1 to 6 fill them again through dblink.
''' </summary>
Public Class BaguetteMagique

    ' Tables filled by importtables3 to 6 (the same groups as the synchronisation has always
    ' used), then those that later upgrades added and that point at them.
    Private Const Tables3 As String = "TSC_Bareme,COL_IdfTypeJustQf,RTD_Config,RTD_RetardMotif,RTD_Grille,TSF_JetDistrib,TSF_Jet,TSF_Division,TSF_HoteInfos,TSF_Hote,TSF_HoteMemo,TSF_Message,TSF_PlanningPresence,TSF_Groupe,TSF_GroupeHote,TSF_HoteProfil,TSF_Opposition,RTD_Retard,TSF_Quota,TSF_Automatic,TSF_HotePrioritaireOccas,TSC_HoteCompte,TSC_HoteTarif,TSC_HoteMajoration,TSF_CarteRemplace,COL_NpdcHote,WEB_SelectionHote"
    Private Const Tables4 As String = "AID_Source,AID_Aide,AID_HoteAide,TSC_Bfm,TSC_Fqe,TSC_Facture,TSC_Journal"
    Private Const Tables5 As String = "TSF_DroitResto,TSF_DroitRestoGrille,TSF_HoteDroitResto,TSF_RegimeDroitResto,TSC_JournalResto,RSV_Reserv,RSV_Passage,TSF_Preparation,CFT_Precommande,CFT_PrecommandeArticle"
    Private Const Tables6 As String = "ACC_Lecteur,ACC_GroupeLecteur,ACC_HoteLecteur,ACC_Regroupement,ACC_RegroupementLecteur,ACC_Passage,TSC_JournalPhotocopie"
    Private Const Tables2 As String = "COL_NpdcConfig,CFT_Formule,CFT_FormuleArticle,TSC_Or,TSF_PrioriteDivision,WEB_KioskConfig,KSK_MonnayeurConfig,CFT_ArticleDisponibilite,WEB_UserShortcut,WEB_Selection"
    Private Const Autres As String = Tables2 & "," & Tables3 & "," & Tables4 & "," & Tables5 & "," & Tables6
    ' Every table that comes from the server; those not listed above are filled by importtables1.
    Private Const Distantes As String = "TSF_HoteInscription,COL_IdfConfig,COL_IdfBaremeTarif,COL_AlsaceTarifRegionTarif,COL_EtabConfig,COL_IdfRegimeEleveRegime,ACC_Regroupement,ACC_RegroupementLecteur,ACC_Lecteur,ACC_GroupeLecteur,ACC_HoteLecteur,ACC_Passage,TSF_Preparation,TSF_DroitResto,TSF_DroitRestoGrille,TSF_HoteDroitResto,TSF_RegimeDroitResto,TSF_Groupe,TSF_GroupeHote,TSF_HoteProfil,TSF_Opposition,TSF_Quota,TSC_HoteCompteSolde,INT_CreationCompte,WEB_SelfPassage,WEB_VisionConfig,WEB_SelfConfig,WEB_UserFiltres,TSC_HoteSepa,INT_HoteEspaceNum,TSF_HoteMail,TSF_Hote,AID_HoteAide,BAI_FraisRetenus,BAI_HoteBail,TSF_CarteRemplace,CFT_Interdit,DRC_Creance,DRC_SousCreance,DRC_Ro,DRC_BourseAttrib,DRC_ConstatCreance,DRC_Rappel,DRC_RmFixe,DRC_RmVar,GCL_HoteTypeHote,GCL_Pret,TSF_Document,TSF_Message,TSF_PlanningPresence,TSC_Impaye,TSC_Journal,CFT_Conso,ART_Conso,TSC_JournalEncaiss,TSC_JournalCreance,TSC_JournalPhotocopie,TSC_JournalPrecontrol,TSC_JournalReservation,RSV_Passage,RTD_Presence,RTD_RetardMotif,RTD_Retard,SND_SondageHote,DRC_SubventionAttrib,TSC_Caution,TSC_DiskTG,TSC_Facture,TSC_DetailFacture,TSC_HoteRib,TSC_HoteCompte,TSC_HoteMajoration,TSC_HoteTarif,TSC_JournalResto,TSF_Automatic,TSF_EventFiche,TSF_HotePrioritaireOccas,TSF_HoteMemo,VOY_HoteVoyage,KSK_Encaiss,KSK_JetVendu,KSK_Prelev,TSF_HoteInfos,RTD_Grille,TSF_Division,RTD_Config,TSC_Tva,BAI_ArticleFacture,TSC_Tarif,TSF_Jet,TSC_Prix,CFT_Article,CFT_ArticleEcran,CAN_Config,ART_Article,TSF_HistoDivision,TSF_HistoTarif,TSF_EtabInfos,INT_EtabEspaceNum,INT_CompteSynchro,TSF_Etab,TSF_JetDistrib,TSC_Be,TSC_BFM,CFT_Config,DRC_Cloture,DRC_Constat,DRC_ConstatEnCours,DRC_Forfait,TSC_CptAffect,TSC_Fqe,GCL_Batiment,GCL_Porte,BAI_Bail,GCL_Open,RSV_Config,DRC_StatDrcForfait,TSC_CompteEtab,TSC_EtabCompta,TSC_EtabRib,TSC_EtabTeneurCompte,TSF_EtabConfig,ZZZ_CodageCarte,TSF_ExploitSelf,TSC_AnneeCivile,DRC_SubventionVarTranche_Regime,DRC_SubventionVarTranche,DRC_BaremePeriode,TSC_Periode,DRC_BoursePeriode,DRC_SaisieMultipleHisto,DRC_SubventionPeriode,TSC_AnneeSco,TSF_Vacances,WEB_UserPreferences,TSF_User,TSF_Note,TSF_UsersInGroupe,TSF_GroupeUser,TSF_DroitGroupe,TSF_Regime,TSF_Niveau,TSF_Appli,TSF_LimiteCouvert,RSV_Reserv,TSC_Compte,TSC_Bareme,AID_Source,AID_Aide,TSC_MoyPaiement,TSC_CompteValidation,DRC_EtabConfig,DRC_Source,DRC_Subvention,DRC_TypeAvance,TSC_Majoration,KSK_Monnayeur,KSK_MonnayeurCaisse,TSF_Borne,KSK_Fonction,COL_IdfTypeJustQf,ZZZ_ServeurValeur,ZZZ_ServeurId,ZZZ_Passerelle,ZZZ_Parametre,ZZZ_Config,ZZZ_ConfigOmtLvs,ZZZ_ConfigCharlemagne,ZZZ_Sepa,ZZZ_CarteSpecial"

    ''' <summary>Adds to TSF_Borne, when missing, the terminal number and application that tie a cash register to its terminal.</summary>
    Public Shared Function Corriger__TSF_Borne() As Boolean
        Return BDD.ExecuteCommand("ALTER TABLE TSF_Borne ADD COLUMN IF NOT EXISTS Borne_Num int2, ADD COLUMN IF NOT EXISTS Appli_Id numeric;", False)
    End Function

    ''' <summary>Creates the missing cafeteria terminal (Appli_Id 3) of every cash register number of CFT_Caisse.</summary>
    Public Shared Sub Synchronize__TSF_Borne_CFT_Caisse()
        BDD.ExecuteCommand("INSERT INTO TSF_Borne (Borne_Id, Borne_Lib, Borne_Num, Appli_Id) SELECT NextId('TSF_Borne'), 'Caisse ' || n, n, 3 FROM (SELECT DISTINCT Caisse_Num AS n FROM CFT_Caisse c WHERE Caisse_Num IS NOT NULL AND NOT EXISTS (SELECT 1 FROM TSF_Borne b WHERE b.Borne_Num = c.Caisse_Num AND b.Appli_Id = 3)) x;", False)
    End Sub

    Public Shared Function Maj_Function_DeleteTablesDistantes() As Boolean
        Return BDD.ExecuteCommand("CREATE OR REPLACE FUNCTION deletetablesdistantes() RETURNS void AS $BODY$ BEGIN" _
            & " EXECUTE (SELECT 'TRUNCATE ' || string_agg(t, ', ') FROM unnest(" & Tableau(Liste(Distantes & "," & Autres)) & ") t WHERE to_regclass(t) IS NOT NULL);" _
            & " END;$BODY$ LANGUAGE plpgsql VOLATILE;", False)
    End Function

    ''' <summary>
    ''' Also (re)creates importtable(connexion, table, DateJour, AppliUsed, CptAffectUsed, AvecAide):
    ''' copies one remote table with the columns of the local one; with a DateJour, the rows of a
    ''' table tied to a diner are those get_importwhere keeps, the journal and its detail tables
    ''' are filtered by the journal condition of get_importwhere.
    ''' </summary>
    Public Shared Function Maj_Function_ImportTables1() As Boolean
        Dim sql As String = "CREATE OR REPLACE FUNCTION importtable(varchar, varchar, varchar, varchar, varchar, varchar) RETURNS void AS $BODY$" _
            & " DECLARE cols text; defs text; cond text := ''; BEGIN" _
            & " IF to_regclass($2) IS NULL THEN RETURN; END IF;" _
            & " SELECT string_agg(quote_ident(attname), ', ' ORDER BY attnum), string_agg(quote_ident(attname) || ' ' || format_type(atttypid, atttypmod), ', ' ORDER BY attnum) INTO cols, defs" _
            & "  FROM pg_attribute WHERE attrelid = to_regclass($2) AND attnum > 0 AND NOT attisdropped;" _
            & " IF $3 IS NOT NULL THEN" _
            & "  IF lower($2) = 'tsc_journal' THEN cond := ' WHERE ' || get_importwhere($3, 'TSC_Journal', $4, $5, $6);" _
            & "  ELSIF EXISTS (SELECT 1 FROM pg_attribute WHERE attrelid = to_regclass($2) AND attname = 'hote_id') OR lower($2) = 'tsf_hoteinfos' THEN cond := ' WHERE ' || get_importwhere($3, $2, $4, $5, $6);" _
            & "  ELSIF EXISTS (SELECT 1 FROM pg_attribute WHERE attrelid = to_regclass($2) AND attname = 'journal_id') THEN cond := ' WHERE EXISTS (SELECT 1 FROM TSC_Journal WHERE TSC_Journal.Journal_Id = ' || $2 || '.Journal_Id AND ' || get_importwhere($3, 'TSC_Journal', $4, $5, $6) || ')';" _
            & "  END IF; END IF;" _
            & " EXECUTE 'INSERT INTO ' || $2 || ' (' || cols || ') SELECT * FROM dblink(' || quote_literal($1) || ', ' || quote_literal('SELECT ' || cols || ' FROM ' || $2 || cond) || ') AS t(' || defs || ')';" _
            & " END;$BODY$ LANGUAGE plpgsql VOLATILE;"
        If Not BDD.ExecuteCommand(sql, False) Then Return False
        Dim sAutres As New HashSet(Of String)(Liste(Autres), StringComparer.OrdinalIgnoreCase)
        Return CreerImport(1, 2, "NULL, NULL, NULL, NULL", True, Liste(Distantes).Where(Function(t) Not sAutres.Contains(t)))
    End Function

    Public Shared Function Maj_Function_ImportTables2() As Boolean
        Return CreerImport(2, 1, "NULL, NULL, NULL, NULL", True, Liste(Tables2))
    End Function

    Public Shared Function Maj_Function_ImportTables3() As Boolean
        Return CreerImport(3, 7, "$2, $5, $6, $7", True, Liste(Tables3))
    End Function

    Public Shared Function Maj_Function_ImportTables4() As Boolean
        Return CreerImport(4, 5, "$2, $3, $4, $5", True, Liste(Tables4))
    End Function

    Public Shared Function Maj_Function_ImportTables5() As Boolean
        Return CreerImport(5, 5, "$2, $3, $4, $5", False, Liste(Tables5))
    End Function

    Public Shared Function Maj_Function_ImportTables6() As Boolean
        Return CreerImport(6, 5, "$2, $3, $4, $5", False, Liste(Tables6))
    End Function

    ''' <summary>
    ''' importtablesN(connexion, ...) copies its tables in order. Steps 1 to 4 run as a replica
    ''' (no trigger, no foreign key check, as the synchronisation reloads parents and children in
    ''' separate steps); steps 5 and 6 run with the triggers the synchronisation switched back on.
    ''' </summary>
    Private Shared Function CreerImport(ByVal n As Integer, ByVal nbArgs As Integer, ByVal sArgs As String, ByVal bReplica As Boolean, ByVal tables As IEnumerable(Of String)) As Boolean
        Dim sSignature As String = "importtables" & n & "(" & String.Join(", ", Enumerable.Repeat("varchar", nbArgs)) & ")"
        Dim sql As String = "CREATE OR REPLACE FUNCTION " & sSignature & " RETURNS void AS $BODY$ DECLARE t text; BEGIN" _
            & If(bReplica, " PERFORM set_config('session_replication_role', 'replica', true);", "") _
            & " FOREACH t IN ARRAY " & Tableau(tables) & " LOOP PERFORM importtable($1, t, " & sArgs & "); END LOOP;" _
            & If(bReplica, " PERFORM set_config('session_replication_role', 'origin', true);", "") _
            & " END;$BODY$ LANGUAGE plpgsql VOLATILE;"
        Return BDD.ExecuteCommand(sql, False)
    End Function

    Private Shared Function Liste(ByVal s As String) As IEnumerable(Of String)
        Return s.Split(","c).Distinct(StringComparer.OrdinalIgnoreCase)
    End Function

    Private Shared Function Tableau(ByVal tables As IEnumerable(Of String)) As String
        Return "ARRAY['" & String.Join("','", tables) & "']::text[]"
    End Function

End Class
