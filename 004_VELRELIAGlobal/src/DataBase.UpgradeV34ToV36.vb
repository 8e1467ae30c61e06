' Upgrades the database schema and reference data to versions 34, 35 and 36 through three shared
' functions of the partial DataBase class. Each function opens BDD, begins a transaction, and runs
' its SQL batches in a fixed order. It returns False as soon as one batch reports failure.
' Otherwise it writes its own number into the VersionBDD row of ZZZ_Parametre, commits, closes and
' returns True. The functions share only the BDD connection and that version row, so the stored
' version is the number of whichever function last completed.
Option Strict Off
Option Explicit On

Imports Microsoft.VisualBasic
Imports System
Imports VELRELIA.Data
Imports System.Data
Imports VELRELIA.Data.DataBase
Imports System.Windows.Forms
Imports VELRELIA.Conversion.Convert
Imports VELRELIA.Config
Imports VELRELIA.Global.Constantes
Imports Microsoft.VisualBasic.ControlChars
Imports VELRELIA.Formatage.Format
Imports VELRELIA.Div.Echange


Partial Public Class DataBase

#Region "Fonctions Privees"

#Region "Evolution BdD"
    ''' <summary>
    ''' Deduplicates host account rows, rebuilds the day-availability view, creates the pre-control
    ''' journal table, relaxes etab_id on tsc_be and tsc_fqe, adds the shared numbering parameter
    ''' and the jet_tous view, then stamps version 34.
    ''' </summary>
    Private Shared Function UpgradeV34() As Boolean

        ' Every step below depends on this open connection. When a later step fails the function
        ' returns False straight away, and VersionBDD keeps its previous value.
        If Not BDD.Open Then
            Return False
        End If

        'Transaction
        If Not BDD.BeginTransaction() Then
            ' If no transaction can be started, the connection just opened is closed before
            ' reporting failure.
            BDD.Close()
            Return False
        End If

        Dim SQL As String

        ' For each group with more than one row, only the row with the lowest oid is removed. With
        ' three identical rows, one run leaves two of them.
        SQL = "  DELETE FROM TSC_HoteCompte WHERE oid IN "
        SQL &= "   ( "
        SQL &= "     SELECT MIN(HC.oid) "
        SQL &= "     FROM TSC_HoteCompte AS HC "
        SQL &= "     GROUP BY HC.Hote_Id, HC.Hote_Id, HC.Compte_Id, HC.Periode_Id, HC.HoteCompte_Date "
        ' COUNT on HoteCompte_Solde counts only non-null balances. Rows whose balance is NULL do
        ' not make a group qualify as duplicated.
        SQL &= "     HAVING COUNT(HC.HoteCompte_Solde) > 1 "
        SQL &= "   ) "
        If Not BDD.ExecuteDelete(SQL) Then
            Return False
        End If

        'TIP 12 - Modifier la vue HotePlageHoraireUsage
        SQL = "  DROP VIEW hoteplagehoraireusage;"
        ' The view is dropped first because PostgreSQL's CREATE OR REPLACE VIEW cannot change an
        ' existing view's column list. Without IF EXISTS, this step fails when the view is absent.
        If Not BDD.ExecuteCommand(SQL) Then
            Return False
        End If
        ' The outer GROUP BY merges the two inner branches with bool_or. A day is true for a host,
        ' application, usage and week if either branch grants it.
        SQL = "  CREATE OR REPLACE VIEW hoteplagehoraireusage AS "
        SQL &= " SELECT Hote_Id, Appli_Id, Usage, Semaine,"
        SQL &= "   bool_or(Lundi) AS Lundi,"
        SQL &= "   bool_or(Mardi) AS Mardi,"
        SQL &= "   bool_or(Mercredi) AS Mercredi,"
        SQL &= "   bool_or(Jeudi) AS Jeudi,"
        SQL &= "   bool_or(Vendredi) AS Vendredi,"
        SQL &= "   bool_or(Samedi) AS Samedi,"
        SQL &= "   bool_or(Dimanche) AS Dimanche"
        SQL &= " FROM"
        SQL &= " ("
        ' This branch covers hosts whose rights come from their regime. The LEFT JOIN on
        ' TSF_HoteDroitResto, together with its IS NULL filter, drops hosts that have a personal
        ' right for the same Appli_Id.
        SQL &= "   SELECT TSF_Hote.Hote_Id, TSF_DroitResto.Appli_Id, "
        SQL &= "     TSF_DroitRestoGrille.DroitRestoGrille_Usage AS Usage, "
        SQL &= "     TSF_DroitRestoGrille.DroitRestoGrille_Semaine AS Semaine, "
        ' EtabConfig_j_Ouvres is a day bitmask: 1 is Sunday, 2 Monday, 4 Tuesday, up to 64
        ' Saturday. A day is granted only when its bit is set and the grid's day column contains a
        ' '1'. A NULL day column is read as '0'.
        SQL &= "     bool_or((TSF_EtabConfig.EtabConfig_j_Ouvres::integer & 2)  = 2  AND ""position""(COALESCE(TSF_DroitRestoGrille.DroitRestoGrille_Lun, '0'::bpchar)::text, '1'::text) > 0) AS Lundi, "
        SQL &= "     bool_or((TSF_EtabConfig.EtabConfig_j_Ouvres::integer & 4)  = 4  AND ""position""(COALESCE(TSF_DroitRestoGrille.DroitRestoGrille_Mar, '0'::bpchar)::text, '1'::text) > 0) AS Mardi, "
        SQL &= "     bool_or((TSF_EtabConfig.EtabConfig_j_Ouvres::integer & 8)  = 8  AND ""position""(COALESCE(TSF_DroitRestoGrille.DroitRestoGrille_Mer, '0'::bpchar)::text, '1'::text) > 0) AS Mercredi, "
        SQL &= "     bool_or((TSF_EtabConfig.EtabConfig_j_Ouvres::integer & 16) = 16 AND ""position""(COALESCE(TSF_DroitRestoGrille.DroitRestoGrille_Jeu, '0'::bpchar)::text, '1'::text) > 0) AS Jeudi, "
        SQL &= "     bool_or((TSF_EtabConfig.EtabConfig_j_Ouvres::integer & 32) = 32 AND ""position""(COALESCE(TSF_DroitRestoGrille.DroitRestoGrille_Ven, '0'::bpchar)::text, '1'::text) > 0) AS Vendredi, "
        SQL &= "     bool_or((TSF_EtabConfig.EtabConfig_j_Ouvres::integer & 64) = 64 AND ""position""(COALESCE(TSF_DroitRestoGrille.DroitRestoGrille_Sam, '0'::bpchar)::text, '1'::text) > 0) AS Samedi, "
        ' If an establishment has no config row, the mask is NULL. Each day then comes out NULL or
        ' false, never true.
        SQL &= "     bool_or((TSF_EtabConfig.EtabConfig_j_Ouvres::integer & 1)  = 1  AND ""position""(COALESCE(TSF_DroitRestoGrille.DroitRestoGrille_Dim, '0'::bpchar)::text, '1'::text) > 0) AS Dimanche"
        SQL &= "   FROM TSF_Hote"
        SQL &= "     INNER JOIN TSF_Etab ON TSF_Hote.Etab_Id = TSF_Etab.Etab_Id"
        SQL &= "     LEFT  JOIN TSF_EtabConfig ON TSF_Etab.Etab_Id = TSF_EtabConfig.Etab_Id"
        SQL &= "     INNER JOIN TSF_Regime ON TSF_Hote.Regime_Id = TSF_Regime.Regime_Id"
        SQL &= "     INNER JOIN TSF_RegimeDroitResto ON TSF_Regime.Regime_Id = TSF_RegimeDroitResto.Regime_Id"
        SQL &= "     LEFT  JOIN TSF_DroitResto ON TSF_RegimeDroitResto.DroitResto_Id = TSF_DroitResto.DroitResto_Id "
        SQL &= "     LEFT  JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id"
        SQL &= "     LEFT  JOIN (TSF_HoteDroitResto INNER JOIN TSF_DroitResto AS DRH ON DRH.DroitResto_Id = TSF_HoteDroitResto.DroitResto_Id) ON (TSF_Hote.Hote_Id = TSF_HoteDroitResto.Hote_Id AND DRH.Appli_id = TSF_DroitResto.Appli_id)"
        ' Grid rows without a usage are skipped. This also removes regime rights whose LEFT JOINs
        ' found no grid.
        SQL &= "   WHERE TSF_DroitRestoGrille.DroitRestoGrille_Usage IS NOT NULL"
        SQL &= "     AND TSF_HoteDroitResto.Hote_Id IS Null "
        SQL &= "   GROUP BY TSF_Hote.Hote_Id, TSF_DroitResto.Appli_Id, TSF_DroitRestoGrille.DroitRestoGrille_Usage, TSF_DroitRestoGrille.DroitRestoGrille_Semaine"
        SQL &= "   UNION"
        ' This branch takes rights assigned directly to the host through tsf_hotedroitresto. Its
        ' INNER JOIN keeps only hosts with at least one such row.
        SQL &= "   SELECT tsf_hote.hote_id, tsf_droitresto.appli_id, "
        SQL &= "     tsf_droitrestogrille.droitrestogrille_usage AS usage, "
        SQL &= "     tsf_droitrestogrille.droitrestogrille_semaine AS semaine, "
        SQL &= "     bool_or((tsf_etabconfig.etabconfig_j_ouvres::integer & 2)  = 2  AND ""position""(COALESCE(tsf_droitrestogrille.droitrestogrille_lun, '0'::bpchar)::text, '1'::text) > 0) AS lundi, "
        SQL &= "     bool_or((tsf_etabconfig.etabconfig_j_ouvres::integer & 4)  = 4  AND ""position""(COALESCE(tsf_droitrestogrille.droitrestogrille_mar, '0'::bpchar)::text, '1'::text) > 0) AS mardi, "
        SQL &= "     bool_or((tsf_etabconfig.etabconfig_j_ouvres::integer & 8)  = 8  AND ""position""(COALESCE(tsf_droitrestogrille.droitrestogrille_mer, '0'::bpchar)::text, '1'::text) > 0) AS mercredi, "
        SQL &= "     bool_or((tsf_etabconfig.etabconfig_j_ouvres::integer & 16) = 16 AND ""position""(COALESCE(tsf_droitrestogrille.droitrestogrille_jeu, '0'::bpchar)::text, '1'::text) > 0) AS jeudi, "
        SQL &= "     bool_or((tsf_etabconfig.etabconfig_j_ouvres::integer & 32) = 32 AND ""position""(COALESCE(tsf_droitrestogrille.droitrestogrille_ven, '0'::bpchar)::text, '1'::text) > 0) AS vendredi, "
        SQL &= "     bool_or((tsf_etabconfig.etabconfig_j_ouvres::integer & 64) = 64 AND ""position""(COALESCE(tsf_droitrestogrille.droitrestogrille_sam, '0'::bpchar)::text, '1'::text) > 0) AS samedi, "
        SQL &= "     bool_or((tsf_etabconfig.etabconfig_j_ouvres::integer & 1)  = 1  AND ""position""(COALESCE(tsf_droitrestogrille.droitrestogrille_dim, '0'::bpchar)::text, '1'::text) > 0) AS dimanche"
        SQL &= "   FROM tsf_hote"
        SQL &= "     INNER JOIN tsf_etab ON tsf_hote.etab_id = tsf_etab.etab_id"
        SQL &= "     LEFT  JOIN tsf_etabconfig ON tsf_etab.etab_id = tsf_etabconfig.etab_id"
        SQL &= "     LEFT  JOIN tsf_regime ON tsf_hote.regime_id = tsf_regime.regime_id"
        SQL &= "     INNER JOIN tsf_hotedroitresto ON tsf_hote.hote_id = tsf_hotedroitresto.hote_id "
        SQL &= "     LEFT  JOIN tsf_droitresto ON tsf_hotedroitresto.droitresto_id = tsf_droitresto.droitresto_id "
        SQL &= "     LEFT  JOIN tsf_droitrestogrille ON tsf_droitresto.droitresto_id = tsf_droitrestogrille.droitresto_id"
        SQL &= "   WHERE tsf_droitrestogrille.droitrestogrille_usage IS NOT NULL"
        SQL &= "   GROUP BY tsf_hote.hote_id, tsf_droitresto.appli_id,tsf_droitrestogrille.droitrestogrille_usage,tsf_droitrestogrille.droitrestogrille_semaine"
        SQL &= " ) AS MaTable"
        ' Because of UNION, identical rows from both branches are already removed before this
        ' final grouping.
        SQL &= " GROUP BY Hote_Id, Appli_Id, Usage, Semaine;"
        SQL &= " ALTER TABLE hoteplagehoraireusage OWNER TO postgres;"

        If Not BDD.ExecuteCommand(SQL) Then
            Return False
        End If

        ' The table, its comment and three indexes are sent as one multi-statement command,
        ' separated by semicolons. One failure makes the whole step report False.
        SQL = "CREATE TABLE tsc_journalprecontrol"
        SQL &= " ("
        SQL &= "   journalprecontrol_id numeric NOT NULL,"
        SQL &= "   journalprecontrol_usage smallint NOT NULL,"
        SQL &= "   journalprecontrol_borne smallint NOT NULL,"
        ' The host, jet and amount columns accept NULL, so a pre-control entry can exist without a
        ' host or a jet.
        SQL &= "   hote_id numeric,"            '?Contrainte Null
        SQL &= "   jet_id numeric,"       '?Contrainte Null
        SQL &= "   journalprecontrol_mnt integer,"    '?Contrainte Null
        SQL &= "   journalprecontrol_date_heure timestamp with time zone NOT NULL,"
        SQL &= " CONSTRAINT pk_tsc_journalprecontrol PRIMARY KEY (journalprecontrol_id),"
        ' With ON DELETE CASCADE, deleting a host or a jet also deletes its pre-control entries,
        ' and key updates propagate.
        SQL &= " CONSTRAINT fk_journalprecontrol_hoteid FOREIGN KEY (hote_id)"
        SQL &= "   REFERENCES tsf_hote (hote_id) MATCH SIMPLE"
        SQL &= "       ON UPDATE CASCADE ON DELETE CASCADE,"
        SQL &= "       CONSTRAINT fk_journalprecontrol_jetid FOREIGN KEY (jet_id)"
        SQL &= "   REFERENCES tsf_jet (jet_id) MATCH SIMPLE"
        SQL &= "       ON UPDATE CASCADE ON DELETE CASCADE"
        SQL &= " )"
        SQL &= " WITHOUT OIDS;" & vbNewLine
        SQL &= "   ALTER TABLE tsc_journalprecontrol OWNER TO postgres;" & vbNewLine
        SQL &= "   COMMENT ON TABLE tsc_journalprecontrol IS 'Enregistre temporairement les passages lors du pré-control d''accès ';" & vbNewLine

        SQL &= " CREATE INDEX tsc_journalprecontrol_hoteid"
        SQL &= "   ON tsc_journalprecontrol"
        SQL &= "  Using btree (hote_id);" & vbNewLine

        SQL &= " CREATE INDEX tsc_journalprecontrol_jetid"
        SQL &= "   ON tsc_journalprecontrol"
        SQL &= " Using btree (jet_id);" & vbNewLine

        SQL &= " CREATE UNIQUE INDEX tsc_journalprecontrol_pk"
        SQL &= "   ON tsc_journalprecontrol"
        SQL &= " Using btree (journalprecontrol_id);" & vbNewLine
        If Not BDD.ExecuteCommand(SQL) Then
            Return False
        End If

        ' Both columns must lose NOT NULL before rows can use NULL for the meaning given in the
        ' column comments.
        SQL = "  ALTER TABLE tsc_be  ALTER COLUMN etab_id DROP NOT NULL;" & vbNewLine
        SQL &= " ALTER TABLE tsc_fqe ALTER COLUMN etab_id DROP NOT NULL;" & vbNewLine
        SQL &= " COMMENT ON COLUMN tsc_be.etab_id IS 'Null pour Tous les etab';" & vbNewLine
        SQL &= " COMMENT ON COLUMN tsc_fqe.etab_id IS 'Null pour Tous les etab';" & vbNewLine

        If Not BDD.ExecuteCommand(SQL) Then
            Return False
        End If

        ' The parameter starts as the text 'False'. Like every other statement here, this insert
        ' fails if a row with that name cannot be added.
        SQL = "  INSERT INTO ZZZ_Parametre (Parametre_Nom, Parametre_Valeur) "
        SQL &= "    VALUES ('ConfigNumBeFqeCommun', 'False'); " & vbNewLine        'REM Les numéros de BE et de FQE sont continus pour TOUS les etab du commun
        If Not BDD.ExecuteInsert(SQL) Then
            Return False
        End If

        'Creation de la view 'jet_tous' (pour listbox-->Edition/gestion des jets) 

        SQL = " CREATE OR REPLACE VIEW jet_tous AS "
        ' First branch: jets with no journal row at all. Their consumption date, sale date and
        ' journal ids are NULL casts, so the column types match the other branches.
        SQL &= " ( SELECT tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, NULL::timestamp without time zone AS jet_consomme, NULL::timestamp without time zone AS jet_vendu, tsf_jet.jet_utilisateur, NULL::numeric AS JournalResto_Id, NULL::numeric AS JournalEncaiss_Id"
        SQL &= " FROM tsf_jet"
        SQL &= "	JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        SQL &= "	JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        SQL &= "	LEFT JOIN tsc_journal ON tsf_jet.jet_id = tsc_journal.jet_id"
        SQL &= " WHERE tsc_journal.journal_id Is NULL"
        SQL &= " UNION "
        ' Second branch: jets with a restaurant journal entry and a NULL journal_piece. The
        ' consumption date is the journal action date. The sale date and JournalEncaiss_Id both
        ' come from that jet's encaissement journal with the highest JournalEncaiss_Id.
        SQL &= " SELECT tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, tsc_journal.journal_date_heure_action AS jet_consomme, (SELECT J.Journal_Date_Heure_Action FROM TSC_Journal AS J INNER JOIN TSC_JournalEncaiss ON TSC_JournalEncaiss.Journal_Id = J.Journal_Id WHERE J.Jet_Id = TSC_Journal.Jet_Id ORDER BY JournalEncaiss_Id DESC LIMIT 1)::timestamp without time zone AS jet_vendu, tsf_jet.jet_utilisateur, JournalResto_Id, (SELECT TSC_JournalEncaiss.JournalEncaiss_Id FROM TSC_Journal AS J INNER JOIN TSC_JournalEncaiss ON TSC_JournalEncaiss.Journal_Id = J.Journal_Id WHERE J.Jet_Id = TSC_Journal.Jet_Id ORDER BY JournalEncaiss_Id DESC LIMIT 1)::numeric AS JournalEncaiss_Id"
        SQL &= " FROM tsf_jet"
        SQL &= "	JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        SQL &= "	JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        SQL &= "	JOIN tsc_journal ON tsf_jet.jet_id = tsc_journal.jet_id"
        SQL &= "	JOIN tsc_journalresto ON tsc_journal.journal_id = tsc_journalresto.journal_id"
        SQL &= " WHERE tsc_journal.journal_piece IS NULL)"
        SQL &= " UNION "
        ' Third branch: rows read from jet_vendu, which must supply the same twelve columns in the
        ' same order for the UNION to succeed.
        SQL &= " SELECT jet_vendu.jet_id, jet_vendu.etab_id, jet_vendu.etab_nom, jet_vendu.jet_cj, jet_vendu.jet_active, jet_vendu.jet_brule, jet_vendu.jet_purge, jet_vendu.jet_consomme, jet_vendu.jet_vendu, jet_vendu.jet_utilisateur, jet_vendu.JournalResto_Id, jet_vendu.JournalEncaiss_Id"
        SQL &= "	FROM jet_vendu"
        ' Positional ordering: column 5 is jet_active and column 9 is jet_vendu.
        SQL &= " ORDER BY 5, 9;"
        If Not BDD.ExecuteCommand(SQL) Then
            Return False
        End If

        '----------------------------------------------------------------------------------------------
        'Ré-actualisation de la Version de la BDD et de la SrvDB
        SQL = "UPDATE ZZZ_Parametre "
        SQL &= " SET "
        ' The version is written inside the transaction begun above. The new number is committed
        ' together with the schema changes of this function.
        SQL &= "	Parametre_Valeur = '34' "
        SQL &= "WHERE Parametre_Nom = 'VersionBDD' "

        If Not BDD.ExecuteUpdate(SQL) Then
            Return False
        End If

        ' Success is reported only if both the commit and the close succeed.
        If Not BDD.CommitTransaction Then
            Return False
        End If

        If Not BDD.Close Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Relaxes the key on drc_statdrcforfait, grants three rights to user group 1, then stamps
    ''' version 35.
    ''' </summary>
    Private Shared Function UpgradeV35() As Boolean

        If Not BDD.Open Then
            Return False
        End If

        'Transaction
        If Not BDD.BeginTransaction() Then
            BDD.Close()
            Return False
        End If

        Dim SQL As String

        '----------------------------------------------------------------------------------------------
        SQL = "  ALTER TABLE drc_statdrcforfait DROP CONSTRAINT pk_drc_statdrcforfait;"
        ' The primary key is dropped first because PostgreSQL refuses to drop NOT NULL on a column
        ' that is part of a primary key.
        SQL &= " ALTER TABLE drc_statdrcforfait ALTER COLUMN forfait_id DROP NOT NULL;" & vbNewLine

        If Not BDD.ExecuteCommand(SQL) Then
            Return False
        End If

        '----------------------------------------------------------------------------------------------
        'Application des droits vers le PDA
        SQL = "  INSERT INTO TSF_DroitGroupe (DroitGroupe_Id, GroupeUser_Id, DroitGroupe_Droit_Soft, DroitGroupe_Type_Acces, DroitGroupe_Particularite) "
        ' Each row takes its id from NextId and is inserted unconditionally. If group 1 already
        ' holds one of these rights, a duplicate row results.
        SQL &= "    VALUES (NextId('TSF_DroitGroupe'), 1," & 56 & ", " & 2 & ", Null ); " & vbNewLine
        SQL &= "  INSERT INTO TSF_DroitGroupe (DroitGroupe_Id, GroupeUser_Id, DroitGroupe_Droit_Soft, DroitGroupe_Type_Acces, DroitGroupe_Particularite) "
        SQL &= "    VALUES (NextId('TSF_DroitGroupe'), 1," & 75 & ", " & 2 & ", Null ); " & vbNewLine

        'Gestion formules
        SQL &= "  INSERT INTO TSF_DroitGroupe (DroitGroupe_Id, GroupeUser_Id, DroitGroupe_Droit_Soft, DroitGroupe_Type_Acces, DroitGroupe_Particularite) "
        SQL &= "    VALUES (NextId('TSF_DroitGroupe'), 1," & 73 & ", " & 2 & ", Null ); " & vbNewLine

        If Not BDD.ExecuteCommand(SQL) Then
            Return False
        End If

        '----------------------------------------------------------------------------------------------
        'Ré-actualisation de la Version de la BDD et de la SrvDB
        SQL = "UPDATE ZZZ_Parametre "
        SQL &= " SET "
        SQL &= "	Parametre_Valeur = '35' "
        SQL &= "WHERE Parametre_Nom = 'VersionBDD' "

        If Not BDD.ExecuteUpdate(SQL) Then
            Return False
        End If

        If Not BDD.CommitTransaction Then
            Return False
        End If

        If Not BDD.Close Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Removes duplicate group rights, registers application 24, sets the default working-day mask,
    ''' adds any missing opposition reasons, then stamps version 36.
    ''' </summary>
    Private Shared Function UpgradeV36() As Boolean

        If Not BDD.Open Then
            Return False
        End If

        'Transaction
        If Not BDD.BeginTransaction() Then
            BDD.Close()
            Return False
        End If

        Dim SQL As String

        '----------------------------------------------------------------------------------------------
        SQL = "  DELETE FROM TSF_DroitGroupe "
        ' A row is deleted when another row of the same group and right has a smaller
        ' DroitGroupe_Id. With ids 10, 14 and 20 for one pair, 14 and 20 go and 10 stays,
        ' including duplicates left by UpgradeV35.
        SQL &= " WHERE ( SELECT COUNT(DG.DroitGroupe_Id) "
        SQL &= "         FROM TSF_DroitGroupe AS DG "
        SQL &= "         WHERE DG.GroupeUser_Id = TSF_DroitGroupe.GroupeUser_Id "
        SQL &= "           AND DG.DroitGroupe_Droit_Soft = TSF_DroitGroupe.DroitGroupe_Droit_Soft "
        SQL &= "           AND DG.DroitGroupe_Id < TSF_DroitGroupe.DroitGroupe_Id "
        SQL &= "       ) > 0 ;" & vbNewLine
        If Not BDD.ExecuteCommand(SQL) Then
            Return False
        End If

        SQL = "INSERT INTO TSF_Appli "
        SQL &= "	(Appli_Id, Appli_Lib) "
        SQL &= "VALUES ("
        ' The id is fixed at 24, so the insert fails, and the upgrade returns False, if that
        ' Appli_Id already exists.
        SQL &= " 24, "
        SQL &= "	'Version PDA' "
        SQL &= ")"
        If Not BDD.ExecuteCommand(SQL) Then
            Return False
        End If

        'Checkout4 
        SQL = " ALTER TABLE tsf_etabconfig ALTER COLUMN etabconfig_j_ouvres SET DEFAULT 126;"
        ' 126 is 2+4+8+16+32+64: by the bitmask in hoteplagehoraireusage, Monday through Saturday
        ' are open and Sunday is closed. Only new tsf_etabconfig rows get this default.
        If Not BDD.ExecuteCommand(SQL) Then
            Return False
        End If

        ' The five names are distinct. This matters because the label list below is loaded once
        ' and is not refreshed after each insert.
        Dim RaisonBasseArray() = New String() {"Carte Perdue", "Maladie", "Stage", "Vacances", "Voyage"}

        Dim Raison As String
        Dim DSRaisonOpposition As DataSet
        ' -----------------------
        ' CHARGEMENT DES RAISONS
        ' -----------------------
        ' L'idée est d'ajouter de nouvelles raisons SANS faire de doublon SUR LA CASSE EXACTE
        '(convention majuscule)

        DSRaisonOpposition = New DataSet
        ' Existing labels are read uppercased into the OppositionRaison table of the DataSet.
        ' Later comparisons are made against these uppercased values.
        If Not BDD.ExecuteSelect("SELECT DISTINCT UPPER(OppositionRaison_Libelle) AS Raison_En_Majuscule FROM TSF_OppositionRaison", _
                                 "OppositionRaison", DSRaisonOpposition) Then
            Return False
        End If

        For Each Raison In RaisonBasseArray
            ' The candidate is uppercased before the filter. A stored 'CARTE PERDUE' or 'carte
            ' perdue' therefore matches 'Carte Perdue' and blocks the insert.
            If DSRaisonOpposition.Tables("OppositionRaison").Select("Raison_En_Majuscule = " & ToTxtBDD(Raison.ToUpper)).Length = 0 Then
                'Raison n'existe pas, on la rajoute
                SQL = "  INSERT INTO TSF_OppositionRaison (OppositionRaison_Id, OppositionRaison_Libelle) "
                ' The reason is inserted with its original casing and an id from NextId. Each
                ' missing reason costs one separate insert.
                SQL &= "    VALUES (NextId('TSF_OppositionRaison'), " & ToTxtBDD(Raison) & "); " & vbNewLine
                If Not BDD.ExecuteInsert(SQL) Then
                    Return False
                End If
            End If
        Next
        '----------------------------------------------------------------------------------------------
        'Ré-actualisation de la Version de la BDD et de la SrvDB
        SQL = "UPDATE ZZZ_Parametre "
        SQL &= " SET "
        ' Written last, after the reference data, so version 36 is committed only together with
        ' all the preceding changes.
        SQL &= "	Parametre_Valeur = '36' "
        SQL &= "WHERE Parametre_Nom = 'VersionBDD' "

        If Not BDD.ExecuteUpdate(SQL) Then
            Return False
        End If

        If Not BDD.CommitTransaction Then
            Return False
        End If

        If Not BDD.Close Then
            Return False
        End If

        Return True

    End Function

#End Region    'Evolution BdD

#End Region '/Fonctions Privees

End Class
