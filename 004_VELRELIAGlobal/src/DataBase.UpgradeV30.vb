' Upgrades the PostgreSQL schema reached through BDD to version 30, and returns True only when
' every step reports success. It first drops and rebuilds seven jet_* views in dependency order,
' then adds one group-rights row if it is not already there. Next it redefines the get_importwhere
' SQL builder and its five-argument wrapper. It then replaces importtables3 to importtables6 with
' wider signatures; these copy remote rows into local tables through dblink and filter them with
' get_importwhere text. Last, it stamps VersionBDD to '30', commits and closes. All steps run
' between BeginTransaction and CommitTransaction, and the first step that fails makes the function
' return False.
Imports System.Data.OleDb
Imports System.Data.Odbc

Partial Public Class DataBase
    ''' <summary>
    ''' maj de la structure de la base vers la version 30
    ''' </summary>
    ''' <returns>succes ou echec</returns>
    ''' <remarks>ajout du droit groupe pour la cb</remarks>
    Private Shared Function UpgradeV30() As Boolean

        ' Each BDD call reports success as a Boolean, and the function returns False at the first
        ' failure. Later steps therefore run only when every earlier one succeeded, and True means
        ' the version stamp, the commit and the close all went through.
        If Not BDD.Open Then
            Return False
        End If

        ' The transaction begins before any DDL, so the view rebuild, the rights row, the function
        ' replacements and the VersionBDD stamp are all issued between BeginTransaction and
        ' CommitTransaction. PostgreSQL allows DROP and CREATE of views and functions inside a
        ' transaction.
        If Not BDD.BeginTransaction() Then
            BDD.Close()
            Return False
        End If

        ' strSQL is reused for every step. Each step starts with a plain assignment and then
        ' extends the text with +=; dropping that first assignment would prepend the previous
        ' step's SQL and run it a second time.
        Dim strSQL As String
        ' Used only to read back the result of the rights lookup before the conditional insert.
        Dim dtsDroit As DataSet

        ' The drops run in this order because jet_tous reads jet_vendu in its last UNION branch,
        ' and PostgreSQL refuses to drop a view that another view depends on unless CASCADE is
        ' given. With no IF EXISTS, all seven views must already exist. Dropping first lets the
        ' new definitions change the column list, which CREATE OR REPLACE VIEW alone does not
        ' allow for existing columns.
        strSQL = "  DROP VIEW jet_tous;"
        strSQL += " DROP VIEW jet_consomme;"
        strSQL += " DROP VIEW jet_vendu_consomme;"
        strSQL += " DROP VIEW jet_consomme_vendu;"
        strSQL += " DROP VIEW jet_vendu;"
        strSQL += " DROP VIEW jet_brule;"
        strSQL += " DROP VIEW jet_active;"
        ' The seven DROP statements are joined with semicolons and sent as one batch, so a failure
        ' in any of them fails this step.
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' jet_active lists jets that have no journal row at all and are neither burned nor purged.
        ' The LEFT JOIN followed by the IS NULL test on the joined side acts as an anti-join: a
        ' jet with even one tsc_journal row drops out.
        strSQL = " CREATE OR REPLACE VIEW jet_active AS "
        ' All seven views return the same twelve columns in the same order. Columns with no value
        ' in a view are typed NULL casts (timestamp or numeric), so the UNION branches of jet_tous
        ' line up by position and type.
        strSQL += " SELECT tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_cj, tsf_jet.jet_active, NULL::timestamp without time zone AS jet_brule, NULL::timestamp without time zone AS jet_purge, NULL::timestamp without time zone AS jet_consomme, NULL::timestamp without time zone AS jet_vendu, tsf_jet.jet_utilisateur, NULL::numeric AS JournalResto_Id, NULL::numeric AS JournalEncaiss_Id"
        strSQL += " FROM tsf_jet"
        strSQL += "	JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        strSQL += "	JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        strSQL += "	LEFT JOIN tsc_journal ON tsf_jet.jet_id = tsc_journal.jet_id"
        strSQL += " WHERE tsc_journal.jet_id Is NULL And tsf_jet.jet_brule Is NULL And tsf_jet.jet_purge Is NULL"
        ' Here the ordinals 6, 7, 8 and 9 are output positions: jet_brule, jet_purge, jet_consomme
        ' and jet_vendu. All four are NULL constants in this view, so sorting on them does not
        ' change the order. They are written as positions because they have no source column.
        strSQL += " ORDER BY tsf_jet.jet_cj, tsf_jet.jet_active, 6, 7, 8, 9, tsf_jet.jet_utilisateur, tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom;"
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' jet_brule lists every jet whose jet_brule is set, whatever its journal rows, so a burned
        ' jet can also appear in jet_vendu or jet_consomme. jet_purge is always reported as NULL
        ' here, even when the table has a value.
        strSQL = " CREATE OR REPLACE VIEW jet_brule AS "
        strSQL += " SELECT tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, NULL::timestamp without time zone AS jet_purge, NULL::timestamp without time zone AS jet_consomme, NULL::timestamp without time zone AS jet_vendu, tsf_jet.jet_utilisateur, NULL::numeric AS JournalResto_Id, NULL::numeric AS JournalEncaiss_Id"
        strSQL += " FROM tsf_jet"
        strSQL += "	JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        strSQL += "	JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        strSQL += " WHERE Not tsf_jet.jet_brule Is NULL"
        ' Ordinals 7, 8 and 9 are jet_purge, jet_consomme and jet_vendu, all NULL constants in
        ' this view.
        strSQL += " ORDER BY tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, 7, 8, 9, tsf_jet.jet_utilisateur, tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom;"
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' jet_vendu yields one row per journal row of a jet that has a tsc_journalencaiss row,
        ' with that row's action time as jet_vendu. Jets that have any journal row linked to
        ' tsc_journalresto are excluded. Example: a jet with two encaiss journal rows and no resto
        ' row gives two rows here.
        strSQL = " CREATE OR REPLACE VIEW jet_vendu AS "
        strSQL += " SELECT tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, NULL::timestamp without time zone AS jet_consomme, tsc_journal.journal_date_heure_action AS jet_vendu, tsf_jet.jet_utilisateur, NULL::numeric AS JournalResto_Id, JournalEncaiss_Id"
        strSQL += " FROM tsf_jet"
        strSQL += "	JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        strSQL += "	JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        ' Unlike jet_active and jet_brule, this view fills jet_purge from the table, so purged
        ' jets keep their purge time.
        strSQL += "	JOIN tsc_journal ON tsf_jet.jet_id = tsc_journal.jet_id"
        strSQL += "	JOIN tsc_journalencaiss ON tsc_journal.journal_id = tsc_journalencaiss.journal_id"
        ' The subquery names its tsf_jet as jet, so the test jet.jet_id = tsf_jet.jet_id compares
        ' it with the outer row. Without the alias, both names would refer to the inner table and
        ' the correlation would be lost.
        strSQL += " WHERE NOT (EXISTS ( SELECT 1"
        strSQL += " FROM tsf_jet jet"
        strSQL += "	JOIN tsc_journal ON jet.jet_id = tsc_journal.jet_id"
        strSQL += "	JOIN tsc_journalresto ON tsc_journalresto.journal_id = tsc_journal.journal_id"
        strSQL += "		WHERE jet.jet_id = tsf_jet.jet_id))"
        ' Ordinal 8 is the NULL jet_consomme column, because this view has no source column for
        ' it.
        strSQL += " ORDER BY tsf_jet.jet_cj, tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, 8, tsc_journal.journal_date_heure_action, tsf_jet.jet_utilisateur;"
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' jet_consomme mirrors jet_vendu. It yields one row per journal row that has a
        ' tsc_journalresto row, with that action time as jet_consomme, and it excludes any jet
        ' that also has an encaiss journal row.
        strSQL = " CREATE OR REPLACE VIEW jet_consomme AS "
        strSQL += " SELECT tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, tsc_journal.journal_date_heure_action AS jet_consomme, NULL::timestamp without time zone AS jet_vendu, tsf_jet.jet_utilisateur, JournalResto_Id, NULL::numeric AS JournalEncaiss_Id"
        strSQL += " FROM tsf_jet"
        strSQL += "	JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        strSQL += "	JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        strSQL += "	JOIN tsc_journal ON tsf_jet.jet_id = tsc_journal.jet_id"
        strSQL += "	JOIN tsc_journalresto ON tsc_journalresto.journal_id = tsc_journal.journal_id"
        strSQL += " WHERE NOT (EXISTS ( SELECT 1"
        strSQL += " FROM tsf_jet jet"
        strSQL += "	JOIN tsc_journal ON jet.jet_id = tsc_journal.jet_id"
        strSQL += "	JOIN tsc_journalencaiss ON tsc_journalencaiss.journal_id = tsc_journal.journal_id"
        strSQL += "		WHERE jet.jet_id = tsf_jet.jet_id))"
        ' Ordinal 9 is the NULL jet_vendu column.
        strSQL += " ORDER BY tsf_jet.jet_cj, tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, tsc_journal.journal_date_heure_action, 9, tsf_jet.jet_utilisateur;"
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' jet_consomme_vendu covers jets that have both kinds of journal rows and returns their
        ' resto rows. Example: a jet with one resto row and one encaiss row gives one row here and
        ' one in jet_vendu_consomme, and none in jet_vendu or jet_consomme.
        strSQL = " CREATE OR REPLACE VIEW jet_consomme_vendu AS "
        strSQL += " SELECT tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, tsc_journal.journal_date_heure_action AS jet_consomme, NULL::timestamp without time zone AS jet_vendu, tsf_jet.jet_utilisateur, JournalResto_Id, NULL::numeric AS JournalEncaiss_Id"
        strSQL += " FROM tsf_jet"
        strSQL += "	JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        strSQL += "	JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        strSQL += "	JOIN tsc_journal ON tsf_jet.jet_id = tsc_journal.jet_id"
        strSQL += "	JOIN tsc_journalresto ON tsc_journal.journal_id = tsc_journalresto.journal_id"
        ' EXISTS without NOT keeps only jets that also have an encaiss journal row. This is the
        ' exact complement of the filter in jet_consomme.
        strSQL += " WHERE (EXISTS ( SELECT 1"
        strSQL += " FROM tsf_jet jet"
        strSQL += "	JOIN tsc_journal ON jet.jet_id = tsc_journal.jet_id"
        strSQL += "	JOIN tsc_journalencaiss ON tsc_journal.journal_id = tsc_journalencaiss.journal_id"
        strSQL += " WHERE jet.jet_id = tsf_jet.jet_id))"
        strSQL += " ORDER BY tsf_jet.jet_cj, tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, tsc_journal.journal_date_heure_action, tsf_jet.jet_utilisateur;"
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' jet_vendu_consomme is the other half for jets with both kinds of rows: it returns their
        ' encaiss journal rows with the action time as jet_vendu.
        strSQL = " CREATE OR REPLACE VIEW jet_vendu_consomme AS "
        strSQL += " SELECT tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, NULL::timestamp without time zone AS jet_consomme, tsc_journal.journal_date_heure_action AS jet_vendu, tsf_jet.jet_utilisateur, NULL::numeric AS JournalResto_Id, JournalEncaiss_Id"
        strSQL += " FROM tsf_jet"
        strSQL += "	JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        strSQL += "	JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        strSQL += "	JOIN tsc_journal ON tsf_jet.jet_id = tsc_journal.jet_id"
        strSQL += "	JOIN tsc_journalencaiss ON tsc_journal.journal_id = tsc_journalencaiss.journal_id"
        strSQL += " WHERE (EXISTS ( SELECT 1"
        strSQL += "	FROM tsf_jet jet"
        strSQL += "		JOIN tsc_journal ON jet.jet_id = tsc_journal.jet_id"
        strSQL += "		JOIN tsc_journalresto ON tsc_journal.journal_id = tsc_journalresto.journal_id"
        strSQL += "			WHERE jet.jet_id = tsf_jet.jet_id))"
        ' vbCrLf separates the view definition from the following ALTER statement in the same
        ' batch.
        strSQL += " ORDER BY tsf_jet.jet_cj, tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, tsc_journal.journal_date_heure_action, tsf_jet.jet_utilisateur;" & vbCrLf
        ' Gives ownership of the view to the postgres role. No other view in this step has an
        ' ownership statement.
        strSQL += " ALTER TABLE jet_vendu_consomme OWNER TO postgres;" & vbCrLf
        ' This batch goes through ExecuteUpdate rather than ExecuteCommand, and only its Boolean
        ' result is checked.
        If Not BDD.ExecuteUpdate(strSQL) Then
            Return False
        End If

        ' jet_tous is created last because its final branch reads jet_vendu, which must already
        ' exist. It combines three sets: jets with no journal row in any burn or purge state
        ' (unlike jet_active), resto journal rows whose journal_piece is NULL, and every row of
        ' jet_vendu. UNION removes rows that are identical across branches.
        strSQL = " CREATE OR REPLACE VIEW jet_tous AS "
        strSQL += " ( SELECT tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, NULL::timestamp without time zone AS jet_consomme, NULL::timestamp without time zone AS jet_vendu, tsf_jet.jet_utilisateur, NULL::numeric AS JournalResto_Id, NULL::numeric AS JournalEncaiss_Id"
        strSQL += " FROM tsf_jet"
        strSQL += "	JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        strSQL += "	JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        ' This tests journal_id where jet_active tests jet_id. For a jet with no journal row, both
        ' are NULL after the LEFT JOIN, so the filter has the same effect.
        strSQL += "	LEFT JOIN tsc_journal ON tsf_jet.jet_id = tsc_journal.jet_id"
        strSQL += " WHERE tsc_journal.journal_id Is NULL"
        ' The parentheses around the first two branches group them before the third UNION. With
        ' UNION on both sides, the grouping does not change which rows come out.
        strSQL += " UNION "
        strSQL += " SELECT tsf_jet.jet_id, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, tsc_journal.journal_date_heure_action AS jet_consomme, NULL::timestamp without time zone AS jet_vendu, tsf_jet.jet_utilisateur, JournalResto_Id, NULL::numeric AS JournalEncaiss_Id"
        strSQL += " FROM tsf_jet"
        strSQL += "	JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id"
        strSQL += "	JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id"
        strSQL += "	JOIN tsc_journal ON tsf_jet.jet_id = tsc_journal.jet_id"
        strSQL += "	JOIN tsc_journalresto ON tsc_journal.journal_id = tsc_journalresto.journal_id"
        ' Only resto journal rows with no journal_piece take part. Resto rows that have a piece
        ' number are not in jet_tous unless they come through jet_vendu.
        strSQL += " WHERE tsc_journal.journal_piece IS NULL)"
        strSQL += " UNION "
        ' The third branch reads the view's columns by name, in the same twelve-column order as
        ' the other branches.
        strSQL += " SELECT jet_vendu.jet_id, jet_vendu.etab_id, jet_vendu.etab_nom, jet_vendu.jet_cj, jet_vendu.jet_active, jet_vendu.jet_brule, jet_vendu.jet_purge, jet_vendu.jet_consomme, jet_vendu.jet_vendu, jet_vendu.jet_utilisateur, jet_vendu.JournalResto_Id, jet_vendu.JournalEncaiss_Id"
        strSQL += "	FROM jet_vendu"
        ' An ORDER BY after a UNION sorts the whole combined result. Positions 5 and 9 are
        ' jet_active and jet_vendu, the output columns of the union.
        strSQL += " ORDER BY 5, 9;"
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' Looks up the existing row for GroupeUser_Id 1 and DroitGroupe_Droit_Soft 135 before
        ' inserting, so a second run of this upgrade does not add a duplicate. The result is
        ' loaded into the DataSet under the table name Droit.
        dtsDroit = New DataSet
        If Not BDD.ExecuteSelect("SELECT DroitGroupe_Id FROM TSF_DroitGroupe WHERE GroupeUser_Id = 1 AND DroitGroupe_Droit_Soft = 135", "Droit", dtsDroit) Then
            Return False
        End If
        ' The row is inserted only when the lookup returned zero rows; with one or more rows,
        ' nothing is added. The new id comes from the database function NextId, called with the
        ' table name inside the SQL.
        If dtsDroit.Tables("Droit").Rows.Count = 0 Then
            strSQL = "  INSERT INTO TSF_DroitGroupe (DroitGroupe_Id, GroupeUser_Id, DroitGroupe_Droit_Soft, DroitGroupe_Type_Acces, DroitGroupe_Particularite) "
            strSQL += "    VALUES (NextId('TSF_DroitGroupe'), 1, 135, 2, Null ); " & vbCrLf
            If Not BDD.ExecuteInsert(strSQL) Then
                Return False
            End If
        End If

        ' get_importwhere returns the text of a WHERE condition and reads no table. Its result
        ' therefore depends only on its arguments, which is what its IMMUTABLE declaration states.
        ' The import functions splice this text into queries that run on the remote server. In VB,
        ' the doubled quotes produce the quoted type name "varchar" in the SQL.
        strSQL = "  CREATE OR REPLACE FUNCTION get_importwhere(""varchar"", ""varchar"", ""varchar"", ""varchar"", ""varchar"", bool) " & vbCrLf
        strSQL += "   RETURNS ""varchar"" AS " & vbCrLf
        ' The body is dollar-quoted with $BODY$, so single quotes appear once at body level.
        ' Inside the plpgsql string literals, a quote meant for the generated SQL is doubled. As a
        ' result, ''' || DateJour || ''' wraps the DateJour text in single quotes in the output.
        strSQL += " $BODY$DECLARE " & vbCrLf & vbCrLf
        strSQL += " DateJour ALIAS FOR $1; " & vbCrLf
        strSQL += " TableLiee ALIAS FOR $2; " & vbCrLf
        strSQL += " AppliUsed ALIAS FOR $3; " & vbCrLf
        strSQL += " CptAffectUsed ALIAS FOR $4; " & vbCrLf
        strSQL += " AvecAide ALIAS FOR $5; " & vbCrLf & vbCrLf
        ' InclureQuota chooses which journal filter is produced. The other arguments are pasted
        ' into the text unchanged, so they must already be valid SQL fragments.
        strSQL += " InclureQuota ALIAS FOR $6; " & vbCrLf & vbCrLf
        strSQL += " WhereCondition VarChar; " & vbCrLf
        strSQL += " Liaison VarChar; " & vbCrLf
        strSQL += " Journal VarChar; " & vbCrLf & vbCrLf
        strSQL += " BEGIN " & vbCrLf & vbCrLf
        ' Journal starts out empty, and for tables other than the three journal tables the
        ' function returns only the host condition built below.
        strSQL += " WhereCondition :=''; " & vbCrLf
        strSQL += " Journal := ''; " & vbCrLf & vbCrLf
        strSQL += " --La table HoteInfos est lié avec HoteInfos_Id - les autres, avec Hote_Id " & vbCrLf
        ' Both sides go through UPPER, so the table name matches in any case. Example:
        ' 'TSF_Message' gives 'H.Hote_Id = TSF_Message.Hote_Id'. Because the caller's name becomes
        ' the column prefix, the calling query must expose the table under exactly that name.
        strSQL += " IF UPPER(TableLiee) = UPPER('TSF_HoteInfos') THEN  " & vbCrLf
        strSQL += "    Liaison := 'H.HoteInfos_Id = ' || TableLiee || '.HoteInfos_Id'; " & vbCrLf & vbCrLf
        strSQL += " ELSE " & vbCrLf
        strSQL += "    Liaison := 'H.Hote_Id = ' || TableLiee || '.Hote_Id'; " & vbCrLf & vbCrLf
        strSQL += " END IF; " & vbCrLf & vbCrLf
        strSQL += " -- Requete de sélection utilisée dans ImportTables... " & vbCrLf
        ' The host condition keeps rows whose host exists, is not deleted, has no exit date or one
        ' strictly after DateJour, and has no division or a non-outgoing one. Example: a host
        ' whose exit date equals DateJour fails this condition.
        strSQL += " WhereCondition :=  'Exists (SELECT 1 FROM TSF_Hote AS H WHERE H.Hote_Supprime = False AND ' || Liaison || ' AND (H.Hote_Date_Sortie IS Null OR H.Hote_Date_Sortie > ''' || DateJour || ''') AND (H.Division_Id Is Null OR Exists (SELECT 1 FROM TSF_Division WHERE TSF_Division.Division_Sortante = False AND H.Division_Id = TSF_Division.Division_Id)))'; " & vbCrLf & vbCrLf
        strSQL += " -- Requete du Journal " & vbCrLf
        ' Only TSC_Journal, TSC_JournalResto and TSC_JournalPhotocopie get the journal condition.
        ' Every other table name, including ACC_Passage and TSC_HoteCompte, gets only the host
        ' condition.
        strSQL += " IF UPPER(TableLiee) = UPPER('TSC_Journal') OR UPPER(TableLiee) = UPPER('TSC_JournalResto') OR UPPER(TableLiee) = UPPER('TSC_JournalPhotocopie')  THEN " & vbCrLf & vbCrLf
        strSQL += "    Journal := '             ( '; " & vbCrLf & vbCrLf
        ' In quota mode, a journal row must have Journal_Passage_Ok true and must be dated on
        ' DateJour or covered by a quota. The quota is matched first through the host and then
        ' through the jet.
        strSQL += "    IF InclureQuota THEN " & vbCrLf
        strSQL += "      Journal := Journal || '  ( '; " & vbCrLf
        strSQL += "      Journal := Journal || '    TSC_Journal.Journal_Passage_Ok '; " & vbCrLf
        strSQL += "      Journal := Journal || '    AND '; " & vbCrLf
        strSQL += "      Journal := Journal || '    ( '; " & vbCrLf
        ' Compares only the date part of the action time with DateJour cast to date, so any time
        ' of day on DateJour matches.
        strSQL += "      Journal := Journal || '      TSC_Journal.Journal_Date_Heure_Action::date = ''' || DateJour || '''::date '; " & vbCrLf
        strSQL += "      Journal := Journal || '      OR '; " & vbCrLf
        strSQL += "      Journal := Journal || '      Exists ( SELECT 1 '; " & vbCrLf
        strSQL += "      Journal := Journal || '               FROM TSF_Quota  '; " & vbCrLf
        strSQL += "      Journal := Journal || '               WHERE TSC_Journal.Hote_Id = TSF_Quota.Hote_Id '; " & vbCrLf
        ' AppliUsed is pasted inside IN (...), so it must be a non-empty, comma-separated list of
        ' Appli_Id values. An empty string would produce IN (), which PostgreSQL rejects as a
        ' syntax error.
        strSQL += "      Journal := Journal || '                 AND TSF_Quota.Appli_Id IN (' || AppliUsed || ') '; " & vbCrLf
        strSQL += "      Journal := Journal || '                 AND '; " & vbCrLf
        strSQL += "      Journal := Journal || '                 ( '; " & vbCrLf
        strSQL += "      Journal := Journal || '                   ( '; " & vbCrLf
        strSQL += "                                                  --Quotas de type Periode " & vbCrLf
        ' A period quota (null frequency) keeps a row only if the quota range covers both DateJour
        ' and the row's action date, and a null bound is treated as open. Example: a quota that
        ' starts after DateJour matches no row.
        strSQL += "      Journal := Journal || '                     Quota_Frequence IS Null '; " & vbCrLf
        strSQL += "      Journal := Journal || '                     AND (Quota_Debut IS Null OR (Quota_Debut <= ''' || DateJour || '''::date AND Quota_Debut <= Journal_Date_Heure_Action::date)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                     AND (Quota_Fin   IS Null OR (Quota_Fin   >= ''' || DateJour || '''::date AND Quota_Fin   >= Journal_Date_Heure_Action::date)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                   ) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                   OR '; " & vbCrLf
        strSQL += "      Journal := Journal || '                   ( '; " & vbCrLf
        strSQL += "                                                  --Quotas de type Frequence " & vbCrLf
        strSQL += "      Journal := Journal || '                     Quota_Frequence IS NOT Null '; " & vbCrLf
        strSQL += "      Journal := Journal || '                     AND '; " & vbCrLf
        strSQL += "      Journal := Journal || '                     ( '; " & vbCrLf
        ' The frequency windows count back from CURRENT_DATE on the server that runs the generated
        ' query, not from DateJour. CURRENT_DATE is only text here, so the IMMUTABLE declaration
        ' does not fix the date. Example: frequency 12 keeps rows dated on or after CURRENT_DATE
        ' minus 32, 17 and above keep every row, and 0 or a negative value matches no branch.
        strSQL += "      Journal := Journal || '                          (Quota_Frequence IN (1,2,3)             AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 1)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence IN (4,5,6,7,8,9,10,11) AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 8)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence = 12                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 32)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence = 13                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 100)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence = 14                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 190)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence IN (15,16)             AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 370)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence >= 17) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                     ) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                   ) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                 ) '; " & vbCrLf
        strSQL += "      Journal := Journal || '             )  '; " & vbCrLf
        strSQL += "      Journal := Journal || '      OR  '; " & vbCrLf
        strSQL += "      Journal := Journal || '      Exists ( SELECT 1 '; " & vbCrLf
        strSQL += "      Journal := Journal || '               FROM TSF_Quota  '; " & vbCrLf
        ' The second EXISTS repeats the same period and frequency tests on quotas bound to the
        ' journal row's jet, so a jet quota can keep a row whose host has no quota.
        strSQL += "      Journal := Journal || '               WHERE TSC_Journal.Jet_Id = TSF_Quota.Jet_Id '; " & vbCrLf
        strSQL += "      Journal := Journal || '                 AND TSF_Quota.Appli_Id IN (' || AppliUsed || ') '; " & vbCrLf
        strSQL += "      Journal := Journal || '                 AND '; " & vbCrLf
        strSQL += "      Journal := Journal || '                 ( '; " & vbCrLf
        strSQL += "      Journal := Journal || '                   ( '; " & vbCrLf
        strSQL += "                                                  --Quotas de type Periode " & vbCrLf
        strSQL += "      Journal := Journal || '                     Quota_Frequence IS Null '; " & vbCrLf
        strSQL += "      Journal := Journal || '                     AND (Quota_Debut IS Null OR (Quota_Debut <= ''' || DateJour || '''::date AND Quota_Debut <= Journal_Date_Heure_Action::date)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                     AND (Quota_Fin   IS Null OR (Quota_Fin   >= ''' || DateJour || '''::date AND Quota_Fin   >= Journal_Date_Heure_Action::date)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                   ) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                   OR '; " & vbCrLf
        strSQL += "      Journal := Journal || '                   ( '; " & vbCrLf
        strSQL += "                                                  --Quotas de type Frequence " & vbCrLf
        strSQL += "      Journal := Journal || '                     Quota_Frequence IS NOT Null '; " & vbCrLf
        strSQL += "      Journal := Journal || '                     AND '; " & vbCrLf
        strSQL += "      Journal := Journal || '                     ( '; " & vbCrLf
        strSQL += "      Journal := Journal || '                          (Quota_Frequence IN (1,2,3)             AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 1)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence IN (4,5,6,7,8,9,10,11) AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 8)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence = 12                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 32)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence = 13                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 100)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence = 14                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 190)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence IN (15,16)             AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 370)) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                       OR (Quota_Frequence >= 17) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                     ) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                   ) '; " & vbCrLf
        strSQL += "      Journal := Journal || '                 ) '; " & vbCrLf
        strSQL += "      Journal := Journal || '             )  '; " & vbCrLf
        ' These two closers end the group opened after Passage_Ok and the group opened at the
        ' start of quota mode. Each mode opens and closes its own groups, so the shared
        ' parentheses outside stay balanced.
        strSQL += "      Journal := Journal || '    ) '; " & vbCrLf
        strSQL += "      Journal := Journal || '  ) '; " & vbCrLf
        ' In account mode there is no Passage_Ok or date test. A row qualifies when it has no
        ' Bfm_Id and its account is assigned in TSC_CptAffect to one of the listed applications.
        ' The TSC_HoteCompte balance query uses this mode.
        strSQL += "    ELSE " & vbCrLf
        strSQL += "      Journal := Journal || '  ( '; " & vbCrLf
        strSQL += "      Journal := Journal || '    TSC_Journal.Bfm_Id IS Null  '; " & vbCrLf
        strSQL += "      Journal := Journal || '    AND '; " & vbCrLf
        strSQL += "      Journal := Journal || '    ( Exists ( SELECT 1 '; " & vbCrLf
        strSQL += "      Journal := Journal || '               FROM TSC_CptAffect '; " & vbCrLf
        ' CptAffectUsed follows the same rule as AppliUsed: a non-empty, comma-separated list
        ' placed inside IN (...).
        strSQL += "      Journal := Journal || '               WHERE TSC_CptAffect.CptAffect_Application IN (' || CptAffectUsed || ') '; " & vbCrLf
        strSQL += "      Journal := Journal || '                 AND TSC_Journal.Compte_Id = TSC_CptAffect.Compte_Id '; " & vbCrLf
        strSQL += "      Journal := Journal || '              )  '; " & vbCrLf
        strSQL += "      Journal := Journal || '    ) '; " & vbCrLf
        strSQL += "      Journal := Journal || '  ) '; " & vbCrLf
        strSQL += "    END IF; " & vbCrLf & vbCrLf
        ' In both modes, the aid branch is joined with OR. It accepts a row that has an Aide_Id
        ' when the host holds that aid and the aid's date range covers the action timestamp.
        strSQL += "    Journal := Journal || '    OR '; " & vbCrLf
        ' AvecAide is inserted as a bare boolean term, so it must be SQL boolean text such as True
        ' or False. With False, the aid branch never matches.
        strSQL += "    Journal := Journal || '    ( ' || AvecAide || ' '; " & vbCrLf
        strSQL += "    Journal := Journal || '      AND '; " & vbCrLf
        strSQL += "    Journal := Journal || '      TSC_Journal.Aide_Id IS NOT Null '; " & vbCrLf
        strSQL += "    Journal := Journal || '      AND '; " & vbCrLf
        strSQL += "    Journal := Journal || '      Exists ( SELECT 1 '; " & vbCrLf
        strSQL += "    Journal := Journal || '               FROM AID_HoteAide AS HA '; " & vbCrLf
        strSQL += "    Journal := Journal || '               WHERE HA.Hote_Id = TSC_Journal.Hote_Id '; " & vbCrLf
        strSQL += "    Journal := Journal || '                 AND HA.Aide_Id = TSC_Journal.Aide_Id '; " & vbCrLf
        strSQL += "    Journal := Journal || '                 AND ( HA.HoteAide_Date_Debut IS Null OR HA.HoteAide_Date_Debut <= TSC_Journal.Journal_Date_Heure_Action ) '; " & vbCrLf
        strSQL += "    Journal := Journal || '                 AND ( HA.HoteAide_Date_Fin   IS Null OR HA.HoteAide_Date_Fin   >= TSC_Journal.Journal_Date_Heure_Action ) '; " & vbCrLf
        strSQL += "    Journal := Journal || '              )  '; " & vbCrLf
        strSQL += "    Journal := Journal || '    ) '; " & vbCrLf
        strSQL += "    Journal := Journal || '  ) '; " & vbCrLf
        ' Whichever branch matched, the row must also belong to a jet that is neither burned nor
        ' purged, or pass the host condition. Example: a journal row of a deleted host still
        ' passes when its jet is live, and a row with no jet depends on the host condition alone.
        strSQL += "    Journal := Journal || '  AND '; " & vbCrLf
        strSQL += "    Journal := Journal || '  ( '; " & vbCrLf
        strSQL += "    Journal := Journal || '    ( Exists (SELECT 1 FROM TSF_Jet WHERE TSF_Jet.Jet_Brule IS Null AND TSF_Jet.Jet_Purge IS Null AND TSF_Jet.Jet_Id = TSC_Journal.Jet_Id) ) '; " & vbCrLf
        strSQL += "    Journal := Journal || '    OR '; " & vbCrLf
        strSQL += "    Journal := Journal || '    ( '  || WhereCondition || ') '; " & vbCrLf
        strSQL += "    Journal := Journal || '  ) '; " & vbCrLf & vbCrLf
        ' For journal tables, the returned text is replaced by the journal condition, which
        ' already contains the host condition in its last OR branch.
        strSQL += " WhereCondition := Journal; " & vbCrLf & vbCrLf
        strSQL += " END IF; " & vbCrLf & vbCrLf
        strSQL += " RETURN WhereCondition; " & vbCrLf & vbCrLf
        strSQL += " END; " & vbCrLf
        strSQL += " $BODY$ " & vbCrLf
        ' IMMUTABLE lets PostgreSQL fold calls that have constant arguments. That matches this
        ' function, since its output depends only on its arguments.
        strSQL += "   LANGUAGE 'plpgsql' IMMUTABLE; " & vbCrLf
        ' The ownership change runs in the same batch as the CREATE, so the function is owned by
        ' the postgres role.
        strSQL += " ALTER FUNCTION get_importwhere(""varchar"", ""varchar"", ""varchar"", ""varchar"", ""varchar"", bool) OWNER TO postgres; " & vbCrLf
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' The five-argument overload keeps the older call form and delegates with InclureQuota set
        ' to True. Every five-argument call in the import functions therefore gets quota mode;
        ' only the journal branch of the TSC_HoteCompte import passes False explicitly.
        strSQL = "  CREATE OR REPLACE FUNCTION get_importwhere(""varchar"", ""varchar"", ""varchar"", ""varchar"", ""varchar"") " & vbCrLf
        strSQL += "   RETURNS ""varchar"" AS " & vbCrLf
        strSQL += " $BODY$DECLARE " & vbCrLf & vbCrLf
        strSQL += " DateJour ALIAS FOR $1; " & vbCrLf
        strSQL += " TableLiee ALIAS FOR $2; " & vbCrLf
        strSQL += " AppliUsed ALIAS FOR $3; " & vbCrLf
        strSQL += " CptAffectUsed ALIAS FOR $4; " & vbCrLf
        strSQL += " AvecAide ALIAS FOR $5; " & vbCrLf & vbCrLf
        strSQL += " BEGIN " & vbCrLf & vbCrLf
        strSQL += " RETURN get_importwhere(DateJour, TableLiee, AppliUsed, CptAffectUsed, AvecAide, True); " & vbCrLf & vbCrLf
        strSQL += " END; " & vbCrLf
        strSQL += " $BODY$ " & vbCrLf
        strSQL += "   LANGUAGE 'plpgsql' IMMUTABLE; " & vbCrLf
        strSQL += " ALTER FUNCTION get_importwhere(""varchar"", ""varchar"", ""varchar"", ""varchar"", ""varchar"") OWNER TO postgres; " & vbCrLf
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' PostgreSQL treats a function with a different argument list as a separate overload, so
        ' CREATE OR REPLACE with the new signatures would leave the old ones in place. Dropping
        ' them removes the old forms. With no IF EXISTS, all four must exist with exactly these
        ' argument types.
        strSQL = "  DROP FUNCTION importtables3(character varying, character varying, character varying, character varying); " & vbCrLf
        strSQL += " DROP FUNCTION importtables4(""varchar"", ""varchar""); " & vbCrLf
        strSQL += " DROP FUNCTION importtables5(""varchar"", ""varchar""); " & vbCrLf
        strSQL += " DROP FUNCTION importtables6(""varchar"", ""varchar""); " & vbCrLf
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' importtables3 takes Connect (the dblink connection string), DateJour, DateDebut and
        ' DateFin (used only for planning presence), and AppliUsed, CptAffectUsed and AvecAide
        ' (passed to get_importwhere). It appends remote rows into the local tables and deletes
        ' nothing locally.
        strSQL = "CREATE OR REPLACE FUNCTION importtables3(character varying, character varying, character varying, character varying, character varying, character varying, character varying)" & vbCrLf
        strSQL += " RETURNS void AS" & vbCrLf
        strSQL += " $BODY$DECLARE" & vbCrLf
        strSQL += "   Connect ALIAS FOR $1;" & vbCrLf
        strSQL += "   DateJour ALIAS FOR $2;" & vbCrLf
        strSQL += "   DateDebut ALIAS FOR $3;" & vbCrLf
        strSQL += "   DateFin ALIAS FOR $4;" & vbCrLf
        strSQL += "   AppliUsed ALIAS FOR $5;" & vbCrLf
        strSQL += "   CptAffectUsed ALIAS FOR $6;" & vbCrLf
        strSQL += "   AvecAide ALIAS FOR $7;" & vbCrLf
        strSQL += "  BEGIN" & vbCrLf
        ' The comment inside the string is sent with the function body and stays in the stored
        ' function source.
        strSQL += " -- Récupération des données de configuration hote + carte jetable" & vbCrLf
        strSQL += " INSERT INTO RTD_Config" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        ' dblink returns a set of records, so the AS Table1(...) list supplies the column names
        ' and types. Because the query uses SELECT * or Table.*, the list must follow the remote
        ' column order. INSERT INTO ... SELECT * then maps the columns by position into the local
        ' table. Adding a column on either side means updating the matching list.
        strSQL += " FROM dblink(Connect, 'SELECT * FROM RTD_Config')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " config_id numeric," & vbCrLf
        strSQL += " config_message_prof varchar(100)," & vbCrLf
        strSQL += " config_message_tut varchar(100)," & vbCrLf
        strSQL += " config_message_sms varchar(120)" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO RTD_Grille" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM RTD_Grille')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " grille_id numeric," & vbCrLf
        strSQL += " grille_lun char(168)," & vbCrLf
        strSQL += " grille_mar char(168)," & vbCrLf
        strSQL += " grille_mer char(168)," & vbCrLf
        strSQL += " grille_jeu char(168)," & vbCrLf
        strSQL += " grille_ven char(168)," & vbCrLf
        strSQL += " grille_sam char(168)," & vbCrLf
        strSQL += " grille_dim char(168)," & vbCrLf
        strSQL += " grille_lib varchar(20)" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_JetDistrib" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM TSF_JetDistrib')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " jetdistrib_id numeric," & vbCrLf
        strSQL += " jetdistrib_lib varchar(20)," & vbCrLf
        strSQL += " etab_id numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        ' Only jets that are neither burned nor purged are copied. This matches the live-jet test
        ' that get_importwhere applies to journal rows.
        strSQL += " INSERT INTO TSF_Jet" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * " & vbCrLf
        strSQL += "   FROM TSF_Jet" & vbCrLf
        strSQL += "  WHERE (TSF_Jet.Jet_Brule IS Null" & vbCrLf
        strSQL += "     AND TSF_Jet.Jet_Purge IS Null)')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " jet_id numeric," & vbCrLf
        strSQL += " jetdistrib_id numeric," & vbCrLf
        strSQL += " jet_cj int8," & vbCrLf
        strSQL += " tarif_id numeric," & vbCrLf
        strSQL += " jet_active timestamp," & vbCrLf
        strSQL += " jet_brule timestamp," & vbCrLf
        strSQL += " jet_purge timestamp," & vbCrLf
        strSQL += " jet_utilisateur varchar(80)," & vbCrLf
        strSQL += " jet_memo varchar(250)" & vbCrLf
        strSQL += " );" & vbCrLf
        ' Only non-outgoing divisions are copied, the same rule the host condition applies to the
        ' host's division.
        strSQL += " INSERT INTO TSF_Division" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * " & vbCrLf
        strSQL += "   FROM TSF_Division" & vbCrLf
        strSQL += "       WHERE TSF_Division.Division_Sortante = False')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " division_id numeric," & vbCrLf
        strSQL += " etab_id numeric," & vbCrLf
        strSQL += " niveau_id numeric," & vbCrLf
        strSQL += " grille_id numeric," & vbCrLf
        strSQL += " division_divcod varchar(50)," & vbCrLf
        strSQL += " division_lib varchar(20)," & vbCrLf
        strSQL += " division_sortante bool" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_HoteInfos" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_HoteInfos.*" & vbCrLf
        strSQL += "   FROM TSF_HoteInfos" & vbCrLf
        ' The closing quote and || end the remote query's string literal, the locally computed
        ' get_importwhere text is inserted, and || ' reopens the literal. The condition's
        ' references to TSF_Hote, TSF_Division and TSF_Quota are therefore evaluated on the remote
        ' server.
        strSQL += "   WHERE ' || get_importwhere(DateJour, 'TSF_HoteInfos', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " hoteinfos_id numeric," & vbCrLf
        strSQL += " hoteinfos_tel_dom varchar(20)," & vbCrLf
        strSQL += " hoteinfos_tel_bur varchar(20)," & vbCrLf
        strSQL += " hoteinfos_erenom varchar(30)," & vbCrLf
        strSQL += " hoteinfos_erepre varchar(30)," & vbCrLf
        strSQL += " hoteinfos_ereadr1 varchar(30)," & vbCrLf
        strSQL += " hoteinfos_ereadr2 varchar(30)," & vbCrLf
        strSQL += " hoteinfos_erelcom varchar(30)," & vbCrLf
        strSQL += " hoteinfos_erecld char(6)," & vbCrLf
        strSQL += " hoteinfos_elenoet char(5)," & vbCrLf
        strSQL += " hoteinfos_ereno char(5)," & vbCrLf
        strSQL += " hoteinfos_mail1 varchar(50)," & vbCrLf
        strSQL += " hoteinfos_mail2 varchar(50)," & vbCrLf
        strSQL += " hoteinfos_web varchar(50)," & vbCrLf
        strSQL += " hoteinfos_identifiant varchar(15)," & vbCrLf
        strSQL += " hoteinfos_annexe varchar(20)," & vbCrLf
        strSQL += " hoteinfos_gsm varchar(14)," & vbCrLf
        strSQL += " hoteinfos_gsm_tuteur varchar(15)," & vbCrLf
        strSQL += " hoteinfos_corres_debut date," & vbCrLf
        strSQL += " hoteinfos_corres_fin date," & vbCrLf
        strSQL += " hoteinfos_redoublant bool," & vbCrLf
        strSQL += " hoteinfos_tag1 varchar(50)," & vbCrLf
        strSQL += " hoteinfos_tag2 varchar(50)," & vbCrLf
        strSQL += " hoteinfos_lastmodif date," & vbCrLf
        strSQL += " hoteinfos_bookmark1 bool," & vbCrLf
        strSQL += " hoteinfos_bookmark2 bool," & vbCrLf
        strSQL += " hoteinfos_bookmark3 bool," & vbCrLf
        strSQL += " hoteinfos_creation date," & vbCrLf
        strSQL += " hoteinfos_immatriculation varchar(25)," & vbCrLf
        strSQL += " hoteinfos_tel_dom_bis varchar(20)," & vbCrLf
        strSQL += " hoteinfos_tel_bur_bis varchar(20)," & vbCrLf
        strSQL += " hoteinfos_erenom_bis varchar(30)," & vbCrLf
        strSQL += " hoteinfos_erepre_bis varchar(30)," & vbCrLf
        strSQL += " hoteinfos_ereadr1_bis varchar(30)," & vbCrLf
        strSQL += " hoteinfos_ereadr2_bis varchar(30)," & vbCrLf
        strSQL += " hoteinfos_erecld_bis char(6)," & vbCrLf
        strSQL += " hoteinfos_erelcom_bis varchar(30)," & vbCrLf
        strSQL += " hoteinfos_mail2_bis varchar(50)," & vbCrLf
        strSQL += " hoteinfos_gsm_tuteur_bis varchar(15)," & vbCrLf
        strSQL += " hoteinfos_ine char(11)" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_Hote" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_Hote.*" & vbCrLf
        strSQL += "   FROM TSF_Hote" & vbCrLf
        strSQL += "   WHERE ' || get_importwhere(DateJour, 'TSF_Hote', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " regime_id numeric," & vbCrLf
        strSQL += " division_id numeric," & vbCrLf
        strSQL += " etab_id numeric," & vbCrLf
        strSQL += " hoteinfos_id numeric," & vbCrLf
        strSQL += " hote_elecom int2," & vbCrLf
        strSQL += " hote_elenom varchar(25)," & vbCrLf
        strSQL += " hote_elepre varchar(25)," & vbCrLf
        strSQL += " hote_carte int4," & vbCrLf
        strSQL += " hote_carte2 varchar(20)," & vbCrLf
        strSQL += " hote_mode int2," & vbCrLf
        strSQL += " hote_carte_pass bool," & vbCrLf
        strSQL += " hote_elesexe char(1)," & vbCrLf
        strSQL += " hote_photo varchar(100)," & vbCrLf
        strSQL += " hote_cas_particulier bool," & vbCrLf
        strSQL += " hote_naissance date," & vbCrLf
        strSQL += " hote_fiche_bloque bool," & vbCrLf
        strSQL += " hote_supprime bool," & vbCrLf
        strSQL += " hote_cache bool," & vbCrLf
        strSQL += " hote_carte_codee int4," & vbCrLf
        strSQL += " hote_date_sortie date," & vbCrLf
        strSQL += " hote_carte_expiration date," & vbCrLf
        strSQL += " hote_pwd varchar(10)," & vbCrLf
        strSQL += " hote_carte3 varchar(20)" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_HoteMemo" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_HoteMemo.*" & vbCrLf
        strSQL += "   FROM TSF_HoteMemo" & vbCrLf
        strSQL += "   WHERE ' || get_importwhere(DateJour, 'TSF_HoteMemo', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " hotememo_id numeric," & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " hotememo_memo1 text," & vbCrLf
        strSQL += " hotememo_memo2 text," & vbCrLf
        strSQL += " hotememo_memo3 text" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_Message" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_Message.*" & vbCrLf
        strSQL += "   FROM TSF_Message" & vbCrLf
        ' Messages are kept when their display end is on or after DateJour or has no end, and when
        ' they also pass the host condition.
        strSQL += "   WHERE (TSF_Message.Message_Aff_Fin >= ''' || DateJour || '''" & vbCrLf
        strSQL += "    OR TSF_Message.Message_Aff_Fin IS Null)" & vbCrLf
        strSQL += "   AND ' || get_importwhere(DateJour, 'TSF_Message', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " message_id numeric," & vbCrLf
        strSQL += " message_lib varchar(60)," & vbCrLf
        strSQL += " message_aff_debut date," & vbCrLf
        strSQL += " message_aff_fin date," & vbCrLf
        strSQL += " hote_id numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_PlanningPresence" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_PlanningPresence.* " & vbCrLf
        strSQL += "   FROM TSF_PlanningPresence" & vbCrLf
        ' Planning days between DateDebut and DateFin, both included, are copied, while DateJour
        ' still drives the host condition.
        strSQL += "   WHERE (TSF_PlanningPresence.PlanningPresence_Date >= ''' || DateDebut || '''" & vbCrLf
        strSQL += "          AND TSF_PlanningPresence.PlanningPresence_Date <= ''' || DateFin || ''')" & vbCrLf
        strSQL += "    AND ' || get_importwhere(DateJour, 'TSF_PlanningPresence', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " planningpresence_id numeric," & vbCrLf
        strSQL += " planningpresence_date date," & vbCrLf
        strSQL += " hote_id numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_Groupe" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM TSF_Groupe')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " groupe_id numeric," & vbCrLf
        strSQL += " groupe_lib varchar(20)," & vbCrLf
        strSQL += " groupe_note varchar(50)" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_GroupeHote" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_GroupeHote.* " & vbCrLf
        strSQL += "   FROM TSF_GroupeHote" & vbCrLf
        strSQL += "   WHERE ' || get_importwhere(DateJour, 'TSF_GroupeHote', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " groupe_id numeric," & vbCrLf
        strSQL += " hote_id numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_HoteProfil" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_HoteProfil.*" & vbCrLf
        strSQL += "   FROM TSF_HoteProfil" & vbCrLf
        ' The join makes TSF_Hote available in the remote query. The condition built for
        ' 'TSF_HoteProfil' is linked through TSF_HoteProfil.Hote_Id.
        strSQL += "    INNER JOIN TSF_Hote ON TSF_HoteProfil.Hote_Id = TSF_Hote.Hote_Id" & vbCrLf
        strSQL += "   WHERE ' || get_importwhere(DateJour, 'TSF_HoteProfil', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " hoteprofil_id numeric," & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " groupe_id numeric," & vbCrLf
        strSQL += " hoteprofil_pass_max_passages int2," & vbCrLf
        strSQL += " hoteprofil_pass_self_valid date," & vbCrLf
        strSQL += " hoteprofil_pass_self_repas int2," & vbCrLf
        strSQL += " hoteprofil_pass_acces_valid date," & vbCrLf
        strSQL += " hoteprofil_reserve int2," & vbCrLf
        strSQL += " hoteprofil_self int2," & vbCrLf
        strSQL += " hoteprofil_general int2," & vbCrLf
        strSQL += " hoteprofil_acces int2," & vbCrLf
        strSQL += " hoteprofil_cafeteria int2," & vbCrLf
        strSQL += " hoteprofil_forfait_module int2," & vbCrLf
        strSQL += " config_id numeric," & vbCrLf
        strSQL += " hoteprofil_photocopie int2," & vbCrLf
        strSQL += " hoteprofil_photocopie_mntnegatif integer," & vbCrLf
        strSQL += " hoteprofil_photocopie_debut date," & vbCrLf
        strSQL += " hoteprofil_photocopie_fin date" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_Opposition" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_Opposition.* " & vbCrLf
        strSQL += "  FROM TSF_Opposition" & vbCrLf
        strSQL += "  WHERE (TSF_Opposition.Opposition_Fin >= ''' || DateJour || ''' OR TSF_Opposition.Opposition_Fin IS Null)" & vbCrLf
        strSQL += "   AND ' || get_importwhere(DateJour, 'TSF_Opposition', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " opposition_id numeric," & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " appli_id numeric," & vbCrLf
        strSQL += " groupe_id numeric," & vbCrLf
        strSQL += " opposition_debut date," & vbCrLf
        strSQL += " opposition_raison varchar(50)," & vbCrLf
        strSQL += " opposition_usage int2," & vbCrLf
        strSQL += " opposition_borne int2," & vbCrLf
        strSQL += " opposition_fin date," & vbCrLf
        strSQL += " opposition_generer_par int2" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_Quota" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_Quota.*" & vbCrLf
        strSQL += "   FROM TSF_Quota" & vbCrLf
        ' The LEFT JOIN keeps quotas that have no jet; these pass only through the host condition.
        ' A quota bound to a live jet passes whatever its host. Both kinds also need Quota_Fin on
        ' or after DateJour, or no end.
        strSQL += "    LEFT JOIN TSF_Jet ON TSF_Quota.Jet_Id = TSF_Jet.Jet_Id" & vbCrLf
        strSQL += "   WHERE (TSF_Quota.Quota_Fin >= ''' || DateJour || ''' OR TSF_Quota.Quota_Fin IS Null)" & vbCrLf
        strSQL += "    AND (   (TSF_Quota.Jet_Id IS NOT Null AND TSF_Jet.Jet_Brule IS Null AND TSF_Jet.Jet_Purge IS Null)" & vbCrLf
        strSQL += "         OR (' || get_importwhere(DateJour, 'TSF_Quota', AppliUsed, CptAffectUsed, AvecAide) || ') " & vbCrLf
        strSQL += "        ) ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " quota_id numeric," & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " appli_id numeric," & vbCrLf
        strSQL += " groupe_id numeric," & vbCrLf
        strSQL += " quota_qte int4," & vbCrLf
        strSQL += " quota_mnt int4," & vbCrLf
        strSQL += " quota_borne int2," & vbCrLf
        strSQL += " quota_usage int2," & vbCrLf
        strSQL += " quota_debut date," & vbCrLf
        strSQL += " quota_fin date," & vbCrLf
        strSQL += " jet_id numeric," & vbCrLf
        strSQL += " quota_frequence int2" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_Automatic" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_Automatic.*" & vbCrLf
        strSQL += "   FROM TSF_Automatic" & vbCrLf
        strSQL += "   WHERE ' || get_importwhere(DateJour, 'TSF_Automatic', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " automatic_id numeric," & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " automatic_debut date," & vbCrLf
        strSQL += " automatic_raison varchar(50)," & vbCrLf
        strSQL += " automatic_action int2," & vbCrLf
        strSQL += " automatic_borne int2" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_HotePrioritaireOccas" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_HotePrioritaireOccas.*" & vbCrLf
        strSQL += "   FROM TSF_HotePrioritaireOccas" & vbCrLf
        strSQL += "   WHERE ' || get_importwhere(DateJour, 'TSF_HotePrioritaireOccas', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " hoteprioritaireoccas_id numeric," & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " hoteprioritaireoccas_usage int2," & vbCrLf
        strSQL += " hoteprioritaireoccas_date date" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSC_HoteCompte" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        ' Builds one row per host and account. The balance is the latest stored period-less
        ' balance plus the net journal movement, stamped with DateJour and a null Periode_Id.
        ' Example: a stored 500 plus journal credits of 120 and debits of 20 gives 600. A host
        ' with only one of the two parts gets that part alone.
        strSQL += " FROM dblink(Connect, 'SELECT Compte_Id, Hote_Id, SUM(HoteCompte_Solde)::int8 AS HoteCompte_Solde, ''' || DateJour || '''::date AS HoteCompte_Date, Null::numeric AS Periode_Id " & vbCrLf
        strSQL += "   FROM ( " & vbCrLf & vbCrLf
        strSQL += "   SELECT TSC_HoteCompte.Compte_Id, TSC_HoteCompte.Hote_Id, TSC_HoteCompte.HoteCompte_Solde, TSC_HoteCompte.HoteCompte_Date " & vbCrLf
        strSQL += "   FROM TSC_HoteCompte " & vbCrLf
        strSQL += "   WHERE TSC_HoteCompte.Periode_Id Is Null  " & vbCrLf
        ' The correlated MAX picks the latest balance date for each host and account. If two rows
        ' share that date, both are kept and summed.
        strSQL += "     AND TSC_HoteCompte.HoteCompte_Date = (SELECT MAX(HC.HoteCompte_Date) FROM TSC_HoteCompte AS HC WHERE TSC_HoteCompte.Hote_Id = HC.Hote_Id AND TSC_HoteCompte.Compte_Id = HC.Compte_Id) " & vbCrLf
        strSQL += "     AND ' || get_importwhere(DateJour, 'TSC_HoteCompte', AppliUsed, CptAffectUsed, AvecAide) || ' " & vbCrLf & vbCrLf
        strSQL += "   UNION " & vbCrLf & vbCrLf
        strSQL += "   SELECT TSC_Journal.Compte_Id, TSC_Journal.Hote_Id, SUM(COALESCE(Journal_Mnt_Credit,0) - COALESCE(Journal_Mnt_Debit,0))::int8 as HoteCompte_Solde, Null::date AS HoteCompte_Date " & vbCrLf
        strSQL += "   FROM TSC_Journal " & vbCrLf
        ' The LEFT JOIN with the test that JournalCreance_Id is NULL drops journal rows that have
        ' a creance row. Rows with a Bfm_Id or no host are also left out.
        strSQL += "     LEFT JOIN TSC_JournalCreance ON TSC_JournalCreance.Journal_Id = TSC_Journal.Journal_Id " & vbCrLf
        strSQL += "   WHERE Bfm_Id IS Null " & vbCrLf
        strSQL += "     AND JournalCreance_Id IS Null " & vbCrLf
        strSQL += "     AND Hote_Id IS NOT Null " & vbCrLf
        ' Appends 23:59:59 to DateJour and casts the result to a timestamp, so actions at any time
        ' on DateJour are counted and rows from the next day onward are not.
        strSQL += "     AND Journal_Date_Heure_Action <= (''' || DateJour || '''::date || '' 23:59:59'')::timestamp " & vbCrLf
        ' The explicit six-argument call with False uses account mode. The movement therefore
        ' covers every row without a Bfm on the assigned accounts, not just rows within the quota
        ' windows.
        strSQL += "     AND ' || get_importwhere(DateJour, 'TSC_Journal', AppliUsed, CptAffectUsed, AvecAide, False) || '   " & vbCrLf
        strSQL += "   GROUP BY TSC_Journal.Hote_Id, TSC_Journal.Compte_Id " & vbCrLf & vbCrLf
        strSQL += "   ORDER BY Hote_Id, Compte_Id, HoteCompte_Date " & vbCrLf & vbCrLf
        strSQL += "   ) AS HoteCompteEpure " & vbCrLf & vbCrLf
        ' The outer GROUP BY adds the stored balance and the net movement for each host and
        ' account. The inner ORDER BY does not affect the sums.
        strSQL += "   GROUP BY HoteCompteEpure.Hote_Id, HoteCompteEpure.Compte_Id ')" & vbCrLf & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " compte_id numeric," & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " hotecompte_solde int8," & vbCrLf
        strSQL += " hotecompte_date date," & vbCrLf
        strSQL += " periode_id numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSC_HoteTarif" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSC_HoteTarif.*" & vbCrLf
        strSQL += "   FROM TSC_HoteTarif" & vbCrLf
        strSQL += "   WHERE ' || get_importwhere(DateJour, 'TSC_HoteTarif', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " tarif_id numeric," & vbCrLf
        strSQL += " hote_id numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSC_HoteMajoration" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSC_HoteMajoration.*" & vbCrLf
        strSQL += "   FROM TSC_HoteMajoration" & vbCrLf
        strSQL += "   WHERE ' || get_importwhere(DateJour, 'TSC_HoteMajoration', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " majoration_id numeric," & vbCrLf
        strSQL += " hote_id numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_CarteRemplace" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_CarteRemplace.*" & vbCrLf
        strSQL += "   FROM TSF_CarteRemplace" & vbCrLf
        strSQL += "   WHERE ' || get_importwhere(DateJour, 'TSF_CarteRemplace', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " carteremplace_id numeric, " & vbCrLf
        strSQL += " hote_id numeric, " & vbCrLf
        strSQL += " carteremplace_carte int4, " & vbCrLf
        strSQL += " carteremplace_datedistrib timestamp, " & vbCrLf
        strSQL += " carteremplace_datedebut date, " & vbCrLf
        strSQL += " carteremplace_datefin date, " & vbCrLf
        strSQL += " carteremplace_emploi int2, " & vbCrLf
        strSQL += " carteremplace_anomalie int4, " & vbCrLf
        strSQL += " carteremplace_remarque varchar(50)," & vbCrLf
        strSQL += " carteremplace_utiliseappli smallint " & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " RETURN;" & vbCrLf
        strSQL += " END;$BODY$" & vbCrLf
        strSQL += " LANGUAGE 'plpgsql' VOLATILE;" & vbCrLf
        strSQL += " ALTER FUNCTION importtables3(character varying, character varying, character varying, character varying, character varying, character varying, character varying) OWNER TO postgres;" & vbCrLf
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' importtables4 takes the same arguments except the planning date range. It copies aid
        ' configuration, Bfm and Fqe headers, and the filtered journal rows.
        strSQL = "CREATE OR REPLACE FUNCTION importtables4( ""varchar"",  ""varchar"", ""varchar"",  ""varchar"",  ""varchar"") RETURNS void AS" & vbCrLf
        strSQL += "$BODY$DECLARE" & vbCrLf
        strSQL += "Connect ALIAS FOR $1;" & vbCrLf
        strSQL += "DateJour ALIAS FOR $2;" & vbCrLf
        strSQL += "AppliUsed ALIAS FOR $3;" & vbCrLf
        strSQL += "CptAffectUsed ALIAS FOR $4;" & vbCrLf
        strSQL += "AvecAide ALIAS FOR $5;" & vbCrLf
        strSQL += "BEGIN" & vbCrLf
        strSQL += "-- Récupération des données de la compta + configuration aide" & vbCrLf
        strSQL += "INSERT INTO AID_Source" & vbCrLf
        strSQL += "SELECT *" & vbCrLf
        strSQL += "FROM dblink(Connect, 'SELECT * FROM AID_Source')" & vbCrLf
        strSQL += "AS Table1(" & vbCrLf
        strSQL += "  source_id numeric," & vbCrLf
        strSQL += "  source_lib varchar(50)," & vbCrLf
        strSQL += "  compte_id numeric" & vbCrLf
        strSQL += ");" & vbCrLf
        strSQL += "INSERT INTO AID_Aide" & vbCrLf
        strSQL += "SELECT *" & vbCrLf
        strSQL += "FROM dblink(Connect, 'SELECT * FROM AID_Aide')" & vbCrLf
        strSQL += "AS Table1(" & vbCrLf
        strSQL += "  aide_id numeric," & vbCrLf
        strSQL += "  source_id numeric," & vbCrLf
        strSQL += "  aide_usage int2," & vbCrLf
        strSQL += "  aide_mnt_aide int2" & vbCrLf
        strSQL += ");" & vbCrLf
        strSQL += "INSERT INTO AID_HoteAide" & vbCrLf
        strSQL += "SELECT *" & vbCrLf
        strSQL += "FROM dblink(Connect, 'SELECT AID_HoteAide.* " & vbCrLf
        strSQL += "	FROM AID_HoteAide" & vbCrLf
        strSQL += "	WHERE (AID_HoteAide.HoteAide_Date_Fin >= ''' || DateJour || ''' OR AID_HoteAide.HoteAide_Date_Fin IS Null)" & vbCrLf
        strSQL += "   AND ' || get_importwhere(DateJour, 'AID_HoteAide', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += "AS Table1(" & vbCrLf
        strSQL += "  hote_id numeric," & vbCrLf
        strSQL += "  aide_id numeric," & vbCrLf
        strSQL += "  hoteaide_montant_max int2," & vbCrLf
        strSQL += "  hoteaide_date_debut date," & vbCrLf
        strSQL += "  hoteaide_date_fin date," & vbCrLf
        strSQL += "  hoteaide_nb_repas_seuil int2" & vbCrLf
        strSQL += ");" & vbCrLf
        strSQL += "INSERT INTO TSC_Bfm" & vbCrLf
        strSQL += "SELECT *" & vbCrLf
        ' Each copied Bfm keeps its remote fields except bfm_date, which is replaced by DateJour
        ' cast to date.
        strSQL += "FROM dblink(Connect, 'SELECT bfm_id, etab_id, bfm_num, bfm_titre, ''' || DateJour || '''::date AS bfm_date, bfm_user FROM TSC_Bfm')" & vbCrLf
        strSQL += "AS Table1(" & vbCrLf
        strSQL += "  bfm_id numeric," & vbCrLf
        strSQL += "  etab_id numeric," & vbCrLf
        strSQL += "  bfm_num numeric," & vbCrLf
        strSQL += "  bfm_titre varchar(50)," & vbCrLf
        strSQL += "  bfm_date date," & vbCrLf
        strSQL += "  bfm_user varchar(20)" & vbCrLf
        strSQL += ");" & vbCrLf
        strSQL += "INSERT INTO TSC_Fqe" & vbCrLf
        strSQL += "SELECT *" & vbCrLf
        strSQL += "FROM dblink(Connect, 'SELECT * FROM TSC_Fqe')" & vbCrLf
        strSQL += "AS Table1(" & vbCrLf
        strSQL += "  fqe_id numeric," & vbCrLf
        strSQL += "  etab_id numeric," & vbCrLf
        strSQL += "  fqe_num numeric," & vbCrLf
        strSQL += "  fqe_titre varchar(50)," & vbCrLf
        strSQL += "  fqe_date date," & vbCrLf
        strSQL += "  fqe_user varchar(20)" & vbCrLf
        strSQL += ");" & vbCrLf
        strSQL += "INSERT INTO TSC_Journal" & vbCrLf
        strSQL += "SELECT *" & vbCrLf
        strSQL += "FROM dblink(Connect, 'SELECT TSC_Journal.*" & vbCrLf
        strSQL += "  FROM TSC_Journal " & vbCrLf
        ' The five-argument call selects journal rows in quota mode.
        strSQL += "  WHERE ' || get_importwhere(DateJour, 'TSC_Journal', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += "AS Table1(" & vbCrLf
        strSQL += "  journal_id numeric," & vbCrLf
        strSQL += "  hote_id numeric," & vbCrLf
        strSQL += "  journal_piece numeric," & vbCrLf
        strSQL += "  journal_num_tarif int4," & vbCrLf
        strSQL += "  journal_lib_tarif varchar(50)," & vbCrLf
        strSQL += "  journal_usage int2," & vbCrLf
        strSQL += "  journal_mnt_credit int4," & vbCrLf
        strSQL += "  journal_taux_tva int4," & vbCrLf
        strSQL += "  journal_solde_avant int4," & vbCrLf
        strSQL += "  journal_mode int2," & vbCrLf
        strSQL += "  journal_anomalie int8," & vbCrLf
        strSQL += "  journal_acte int4," & vbCrLf
        strSQL += "  journal_detail varchar(50)," & vbCrLf
        strSQL += "  journal_mnt_debit int4," & vbCrLf
        strSQL += "  journal_date_heure timestamp," & vbCrLf
        strSQL += "  journal_date_heure_action timestamp," & vbCrLf
        strSQL += "  compte_id numeric," & vbCrLf
        strSQL += "  journal_local bool," & vbCrLf
        strSQL += "  journal_num_serie numeric," & vbCrLf
        strSQL += "  aide_id numeric," & vbCrLf
        strSQL += "  jet_id numeric," & vbCrLf
        strSQL += "  fqe_id numeric," & vbCrLf
        strSQL += "  bfm_id numeric," & vbCrLf
        strSQL += "  regime_id numeric," & vbCrLf
        strSQL += "  journal_passage_ok bool," & vbCrLf
        strSQL += "  journal_user varchar(20)," & vbCrLf
        strSQL += "  journal_majoration int2," & vbCrLf
        strSQL += "  caution_id numeric" & vbCrLf
        strSQL += ");" & vbCrLf
        strSQL += "RETURN;" & vbCrLf
        strSQL += "END;$BODY$" & vbCrLf
        strSQL += "LANGUAGE 'plpgsql' VOLATILE;" & vbCrLf
        strSQL += "ALTER FUNCTION importtables4(""varchar"",  ""varchar"", ""varchar"",  ""varchar"",  ""varchar"") OWNER TO postgres;" & vbCrLf
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' Mise a jour du Fichier importtable5

        strSQL = " CREATE OR REPLACE FUNCTION importtables5(character varying, character varying, character varying, character varying, character varying) RETURNS void AS " & vbCrLf
        ' importtables5 takes the same five arguments as importtables4 and copies rights,
        ' reservation data and resto journal details.
        strSQL += " $BODY$DECLARE" & vbCrLf
        strSQL += " Connect ALIAS FOR $1;" & vbCrLf
        strSQL += " DateJour ALIAS FOR $2;" & vbCrLf
        strSQL += " AppliUsed ALIAS FOR $3;" & vbCrLf
        strSQL += " CptAffectUsed ALIAS FOR $4;" & vbCrLf
        strSQL += " AvecAide ALIAS FOR $5;" & vbCrLf
        strSQL += " BEGIN " & vbCrLf
        strSQL += " -- Récupération des données Resto + Reserv" & vbCrLf
        strSQL += " INSERT INTO TSF_DroitResto" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM TSF_DroitResto')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " droitresto_id numeric," & vbCrLf
        strSQL += " appli_id numeric," & vbCrLf
        strSQL += " droitresto_elecom int2," & vbCrLf
        strSQL += " droitresto_en_service bool," & vbCrLf
        strSQL += " droitresto_borne int2," & vbCrLf
        strSQL += " droitresto_note varchar(50)," & vbCrLf
        strSQL += " droitresto_lib varchar(50)" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_DroitRestoGrille" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM TSF_DroitRestoGrille')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " droitrestogrille_id numeric," & vbCrLf
        strSQL += " droitresto_id numeric," & vbCrLf
        strSQL += " droitrestogrille_semaine int2," & vbCrLf
        strSQL += " droitrestogrille_usage int2," & vbCrLf
        strSQL += " droitrestogrille_lun char(168)," & vbCrLf
        strSQL += " droitrestogrille_mar char(168)," & vbCrLf
        strSQL += " droitrestogrille_mer char(168)," & vbCrLf
        strSQL += " droitrestogrille_jeu char(168)," & vbCrLf
        strSQL += " droitrestogrille_ven char(168)," & vbCrLf
        strSQL += " droitrestogrille_sam char(168)," & vbCrLf
        strSQL += " droitrestogrille_dim char(168)" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_HoteDroitResto" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSF_HoteDroitResto.*" & vbCrLf
        strSQL += "  FROM TSF_HoteDroitResto" & vbCrLf
        strSQL += "  WHERE ' || get_importwhere(DateJour, 'TSF_HoteDroitResto', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " droitresto_id numeric," & vbCrLf
        strSQL += " hote_id numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_RegimeDroitResto" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM TSF_RegimeDroitResto')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " regime_id numeric," & vbCrLf
        strSQL += " droitresto_id numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSC_JournalResto" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSC_JournalResto.* " & vbCrLf
        strSQL += "   FROM TSC_JournalResto" & vbCrLf
        strSQL += "     INNER JOIN TSC_Journal ON TSC_JournalResto.Journal_Id = TSC_Journal.Journal_Id" & vbCrLf
        ' Resto details are joined to TSC_Journal and filtered with the name 'TSC_Journal', so the
        ' condition's TSC_Journal references resolve. This is the same condition importtables4
        ' applies to journal rows.
        strSQL += "  WHERE ' || get_importwhere(DateJour, 'TSC_Journal', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " journalresto_id numeric," & vbCrLf
        strSQL += " journal_id numeric," & vbCrLf
        strSQL += " journalresto_borne int2," & vbCrLf
        strSQL += " journalresto_tag varchar(50)," & vbCrLf
        strSQL += " journalresto_cft_service int2," & vbCrLf
        strSQL += " journalresto_cft_ticket int2," & vbCrLf
        strSQL += " journalresto_cft_plateau bool" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO RSV_Reserv" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM RSV_Reserv')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " reserv_id numeric," & vbCrLf
        strSQL += " reserv_borne_reserv int2," & vbCrLf
        strSQL += " reserv_elecom int2," & vbCrLf
        strSQL += " reserv_borne_self int2," & vbCrLf
        strSQL += " reserv_debut time," & vbCrLf
        strSQL += " reserv_fin time," & vbCrLf
        strSQL += " reserv_usage int2," & vbCrLf
        strSQL += " reserv_pour int2," & vbCrLf
        strSQL += " reserv_lib varchar(50)," & vbCrLf
        strSQL += " appli_id numeric," & vbCrLf
        strSQL += " reserv_jour_reserv int2" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO RSV_Passage" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT RSV_Passage.* " & vbCrLf
        strSQL += " FROM RSV_Passage" & vbCrLf
        ' A remote passage is copied only when Passage_Ok is true, its reservation date is
        ' DateJour or later, and it passes the host condition.
        strSQL += " WHERE RSV_Passage.Passage_Ok" & vbCrLf
        strSQL += " AND RSV_Passage.Passage_Reserv_Pour >= ''' || DateJour || '''" & vbCrLf
        strSQL += " AND ' || get_importwhere(DateJour, 'RSV_Passage', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " passage_id numeric," & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " passage_usage int2," & vbCrLf
        strSQL += " passage_reserv_manuel bool," & vbCrLf
        strSQL += " passage_reserv_le timestamp," & vbCrLf
        strSQL += " passage_reserv_pour date," & vbCrLf
        strSQL += " passage_borne_self int2," & vbCrLf
        strSQL += " passage_borne_reserv int2," & vbCrLf
        strSQL += " appli_id numeric," & vbCrLf
        strSQL += " passage_local bool," & vbCrLf
        strSQL += " passage_num_serie numeric," & vbCrLf
        strSQL += " passage_ok bool, " & vbCrLf
        strSQL += " passage_anomalie int8" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSF_Preparation" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM TSF_Preparation')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " preparation_id numeric," & vbCrLf
        strSQL += " preparation_date timestamp," & vbCrLf
        strSQL += " preparation_reception timestamp" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " RETURN;" & vbCrLf
        strSQL += " END;$BODY$" & vbCrLf
        strSQL += " LANGUAGE 'plpgsql' VOLATILE;" & vbCrLf
        strSQL += " ALTER FUNCTION importtables5(character varying, character varying, character varying, character varying, character varying) OWNER TO postgres;" & vbCrLf
        If Not BDD.ExecuteCommand(strSQL) Then
            Return False
        End If

        ' -- Mise a jour de ImportTables6

        strSQL = " CREATE OR REPLACE FUNCTION importtables6(character varying, character varying, character varying, character varying, character varying)" & vbCrLf
        ' importtables6 takes the same five arguments and copies access readers, groupings, host
        ' reader rights, passages and photocopy journal details.
        strSQL += " RETURNS void AS" & vbCrLf
        strSQL += " $BODY$DECLARE" & vbCrLf
        strSQL += " Connect ALIAS FOR $1;" & vbCrLf
        strSQL += " DateJour ALIAS FOR $2;" & vbCrLf
        strSQL += " AppliUsed ALIAS FOR $3;" & vbCrLf
        strSQL += " CptAffectUsed ALIAS FOR $4;" & vbCrLf
        strSQL += " AvecAide ALIAS FOR $5;" & vbCrLf
        strSQL += " BEGIN " & vbCrLf
        strSQL += " -- Récupération des données Acces + Retard + Photocopie" & vbCrLf
        strSQL += " INSERT INTO ACC_Lecteur" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM ACC_Lecteur')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " lecteur_id numeric," & vbCrLf
        strSQL += " lecteur_lib varchar(20)," & vbCrLf
        strSQL += " lecteur_note varchar(50)," & vbCrLf
        strSQL += " lecteur_actif bool," & vbCrLf
        strSQL += " lecteur_libre bool," & vbCrLf
        strSQL += " lecteur_photo varchar(100)," & vbCrLf
        strSQL += " lecteur_adr_pic int2," & vbCrLf
        strSQL += " lecteur_type int2," & vbCrLf
        strSQL += " lecteur_timer_lun varchar(96)," & vbCrLf
        strSQL += " lecteur_timer_mar varchar(96)," & vbCrLf
        strSQL += " lecteur_timer_mer varchar(96)," & vbCrLf
        strSQL += " lecteur_timer_jeu varchar(96)," & vbCrLf
        strSQL += " lecteur_timer_ven varchar(96)," & vbCrLf
        strSQL += " lecteur_timer_sam varchar(96)," & vbCrLf
        strSQL += " lecteur_timer_dim varchar(96)," & vbCrLf
        strSQL += " lecteur_grille_lun varchar(96)," & vbCrLf
        strSQL += " lecteur_grille_mar varchar(96)," & vbCrLf
        strSQL += " lecteur_grille_mer varchar(96)," & vbCrLf
        strSQL += " lecteur_grille_jeu varchar(96)," & vbCrLf
        strSQL += " lecteur_grille_ven varchar(96)," & vbCrLf
        strSQL += " lecteur_grille_sam varchar(96)," & vbCrLf
        strSQL += " lecteur_grille_dim varchar(96)," & vbCrLf
        strSQL += " lecteur_pouss_lun varchar(96)," & vbCrLf
        strSQL += " lecteur_pouss_mar varchar(96)," & vbCrLf
        strSQL += " lecteur_pouss_mer varchar(96)," & vbCrLf
        strSQL += " lecteur_pouss_jeu varchar(96)," & vbCrLf
        strSQL += " lecteur_pouss_ven varchar(96)," & vbCrLf
        strSQL += " lecteur_pouss_sam varchar(96)," & vbCrLf
        strSQL += " lecteur_pouss_dim varchar(96)," & vbCrLf
        strSQL += " lecteur_telecommandable bool," & vbCrLf
        strSQL += " lecteur_timer_ignorevacances boolean" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO ACC_GroupeLecteur" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM ACC_GroupeLecteur')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " lecteur_id numeric," & vbCrLf
        strSQL += " groupe_id numeric," & vbCrLf
        strSQL += " groupelecteur_modifie bool," & vbCrLf
        strSQL += " groupelecteur_grille_lun char(96)," & vbCrLf
        strSQL += " groupelecteur_grille_mar char(96)," & vbCrLf
        strSQL += " groupelecteur_grille_mer char(96)," & vbCrLf
        strSQL += " groupelecteur_grille_jeu char(96)," & vbCrLf
        strSQL += " groupelecteur_grille_ven char(96)," & vbCrLf
        strSQL += " groupelecteur_grille_sam char(96)," & vbCrLf
        strSQL += " groupelecteur_grille_dim char(96)," & vbCrLf
        strSQL += " tarif_id numeric," & vbCrLf
        strSQL += " groupelecteur_debut date," & vbCrLf
        strSQL += " groupelecteur_fin date" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO ACC_HoteLecteur" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT ACC_HoteLecteur.* " & vbCrLf
        strSQL += "  FROM ACC_HoteLecteur" & vbCrLf
        strSQL += "  WHERE ' || get_importwhere(DateJour, 'ACC_HoteLecteur', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += "   AS Table1(" & vbCrLf
        strSQL += " lecteur_id numeric," & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " hotelecteur_modifie bool," & vbCrLf
        strSQL += " hotelecteur_grille_lun varchar(96)," & vbCrLf
        strSQL += " hotelecteur_grille_mar varchar(96)," & vbCrLf
        strSQL += " hotelecteur_grille_mer varchar(96)," & vbCrLf
        strSQL += " hotelecteur_grille_jeu varchar(96)," & vbCrLf
        strSQL += " hotelecteur_grille_ven varchar(96)," & vbCrLf
        strSQL += " hotelecteur_grille_sam varchar(96)," & vbCrLf
        strSQL += " hotelecteur_grille_dim varchar(96)," & vbCrLf
        strSQL += " tarif_id numeric," & vbCrLf
        strSQL += " hotelecteur_debut date," & vbCrLf
        strSQL += " hotelecteur_fin date" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO ACC_Regroupement" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM ACC_Regroupement')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " regroupement_id numeric," & vbCrLf
        strSQL += " regroupement_lib varchar(30)," & vbCrLf
        strSQL += " regroupement_presentmax integer," & vbCrLf
        strSQL += " regroupement_actionpresentmax smallint," & vbCrLf
        strSQL += " regroupement_nbpresent integer," & vbCrLf
        strSQL += " regroupement_adr_pic smallint" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO ACC_RegroupementLecteur" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT * FROM ACC_RegroupementLecteur')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " regroupement_id numeric," & vbCrLf
        strSQL += " lecteur_id numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO ACC_Passage" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT ACC_Passage.* " & vbCrLf
        strSQL += "  FROM ACC_Passage" & vbCrLf
        ' A passage is copied only if it was not refused, its host holds a quota for a listed
        ' application covering the passage, and it passes the host condition. These are the
        ' quota-mode tests, applied to Passage_Date_Heure and to host-bound quotas only.
        strSQL += "  WHERE (NOT ACC_Passage.Passage_Refus" & vbCrLf
        strSQL += "         AND " & vbCrLf
        strSQL += "         Exists ( SELECT 1 " & vbCrLf
        strSQL += "                  FROM TSF_Quota " & vbCrLf
        strSQL += "                  WHERE ACC_Passage.Hote_Id = TSF_Quota.Hote_Id " & vbCrLf
        strSQL += "                    AND TSF_Quota.Appli_Id IN (' || AppliUsed || ') " & vbCrLf
        strSQL += "                    AND " & vbCrLf
        strSQL += "                    ( " & vbCrLf
        strSQL += "                      ( " & vbCrLf
        strSQL += "                        --Quotas de type Periode " & vbCrLf
        strSQL += "                        Quota_Frequence IS Null " & vbCrLf
        strSQL += "                        AND (Quota_Debut IS Null OR (Quota_Debut <= ''' || DateJour || '''::date AND Quota_Debut <= Passage_Date_Heure::date)) " & vbCrLf
        strSQL += "                        AND (Quota_Fin   IS Null OR (Quota_Fin   >= ''' || DateJour || '''::date AND Quota_Fin   >= Passage_Date_Heure::date)) " & vbCrLf
        strSQL += "                      ) " & vbCrLf
        strSQL += "                      OR " & vbCrLf
        strSQL += "                      ( " & vbCrLf
        strSQL += "                        --Quotas de type Frequence " & vbCrLf
        strSQL += "                        Quota_Frequence IS NOT Null " & vbCrLf
        strSQL += "                        AND " & vbCrLf
        strSQL += "                        ( " & vbCrLf
        ' Example: frequencies 4 to 11 keep passages dated within the last 8 days, counted from
        ' CURRENT_DATE when the remote server runs the query.
        strSQL += "                             (Quota_Frequence IN (1,2,3)             AND Passage_Date_Heure::date >= (CURRENT_DATE - 1)) " & vbCrLf
        strSQL += "                          OR (Quota_Frequence IN (4,5,6,7,8,9,10,11) AND Passage_Date_Heure::date >= (CURRENT_DATE - 8)) " & vbCrLf
        strSQL += "                          OR (Quota_Frequence = 12                   AND Passage_Date_Heure::date >= (CURRENT_DATE - 32)) " & vbCrLf
        strSQL += "                          OR (Quota_Frequence = 13                   AND Passage_Date_Heure::date >= (CURRENT_DATE - 100)) " & vbCrLf
        strSQL += "                          OR (Quota_Frequence = 14                   AND Passage_Date_Heure::date >= (CURRENT_DATE - 190)) " & vbCrLf
        strSQL += "                          OR (Quota_Frequence IN (15,16)             AND Passage_Date_Heure::date >= (CURRENT_DATE - 370)) " & vbCrLf
        strSQL += "                          OR (Quota_Frequence >= 17) " & vbCrLf
        strSQL += "                        ) " & vbCrLf
        strSQL += "                      ) " & vbCrLf
        strSQL += "                    ) " & vbCrLf
        strSQL += "                ) " & vbCrLf
        strSQL += "        )" & vbCrLf
        ' 'ACC_Passage' is not one of the three journal names, so get_importwhere adds only the
        ' host condition here.
        strSQL += "        AND ( ' || get_importwhere(DateJour, 'ACC_Passage', AppliUsed, CptAffectUsed, AvecAide) || ' ) ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " passage_id numeric," & vbCrLf
        strSQL += " hote_id numeric," & vbCrLf
        strSQL += " lecteur_id numeric," & vbCrLf
        strSQL += " passage_remote bool," & vbCrLf
        strSQL += " passage_refus bool," & vbCrLf
        strSQL += " passage_date_heure timestamp," & vbCrLf
        strSQL += " passage_local bool," & vbCrLf
        strSQL += " passage_num_serie numeric" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " INSERT INTO TSC_JournalPhotocopie" & vbCrLf
        strSQL += " SELECT *" & vbCrLf
        strSQL += " FROM dblink(Connect, 'SELECT TSC_JournalPhotocopie.* " & vbCrLf
        strSQL += "  FROM TSC_JournalPhotocopie" & vbCrLf
        strSQL += "   INNER JOIN TSC_Journal ON TSC_JournalPhotocopie.Journal_Id = TSC_Journal.Journal_Id" & vbCrLf
        ' Photocopy details use the same join and journal condition as the resto details in
        ' importtables5.
        strSQL += "  WHERE ' || get_importwhere(DateJour, 'TSC_Journal', AppliUsed, CptAffectUsed, AvecAide) || ' ')" & vbCrLf
        strSQL += " AS Table1(" & vbCrLf
        strSQL += " journalphotocopie_id numeric," & vbCrLf
        strSQL += " journal_id numeric," & vbCrLf
        strSQL += " journalphotocopie_qte int4," & vbCrLf
        strSQL += " journalphotocopie_borne int2" & vbCrLf
        strSQL += " );" & vbCrLf
        strSQL += " RETURN;" & vbCrLf
        strSQL += " END;$BODY$" & vbCrLf
        strSQL += "   LANGUAGE 'plpgsql' VOLATILE;" & vbCrLf
        strSQL += " ALTER FUNCTION importtables6(character varying, character varying, character varying, character varying, character varying) OWNER TO postgres;" & vbCrLf
        ' This batch is sent through ExecuteUpdate, and only its Boolean result is checked.
        If Not BDD.ExecuteUpdate(strSQL) Then
            Return False
        End If

        ' VersionBDD is written last, just before the commit, so the stamp is sent only after
        ' every schema step above has reported success.
        strSQL = "UPDATE ZZZ_Parametre "
        strSQL += " SET "
        strSQL += "	Parametre_Valeur = '30' "
        strSQL += "WHERE Parametre_Nom = 'VersionBDD' "
        If Not BDD.ExecuteUpdate(strSQL) Then
            Return False
        End If

        ' The commit comes before the close, and the function returns True only when both report
        ' success.
        If Not BDD.CommitTransaction() Then
            Return False
        End If

        If Not BDD.Close() Then
            Return False
        End If

        Return True
    End Function

End Class
