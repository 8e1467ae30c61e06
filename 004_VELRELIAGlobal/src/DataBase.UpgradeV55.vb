' Upgrades the PostgreSQL schema by one step, to version 55, through a single shared method that
' runs a fixed sequence of SQL batches on the shared BDD connection. A StringBuilder is filled
' with one or more statements, handed to BDD.ExecuteInsert, ExecuteCommand or ExecuteUpdate, then
' emptied before the next batch. The batches add rights rows and triggers, create tables,
' functions, indexes and a view, and alter existing columns and constraints. Many later statements
' depend on objects created earlier, so the order of the batches matters. Open, BeginTransaction,
' every batch, the version stamp, CommitTransaction and Close all run in that order, and any False
' result stops the sequence.
Imports System.Text
Imports System.Collections.Generic
Imports System.Data
Imports System.Threading
Imports Infragistics.Win.UltraWinGrid
Imports VELRELIADataClass.Bdd
Imports Infragistics.Win.UltraWinTabControl
Imports Infragistics.Win.UltraWinDataSource
Imports Infragistics.Win
Imports VELRELIA.Data
Imports VELRELIA.Validation
Imports VELRELIA.Graphisme
Imports VELRELIA.Message
Imports VELRELIA.Protocole
Imports VELRELIA.DateTime
Imports VELRELIA.Conversion
Imports VELRELIA.Ressources
Imports VELRELIA.IO
Imports VELRELIA.Environnement
Imports VELRELIA.Config
Imports VELRELIA.Data.Clause
Imports VELRELIA.Data.Critere
Imports VELRELIA.Data.DataTable

Partial Public Class DataBase


    ''' <summary>
    ''' Returns True only when every batch, the commit and the close all report success. Each step
    ''' checks the Boolean result of its BDD call and returns False at the first failure, so no
    ''' later statement runs once one batch fails. The statements are not written to be run twice:
    ''' CREATE TABLE, CREATE TRIGGER and ADD COLUMN would fail on objects that already exist.
    ''' </summary>
    Private Shared Function UpgradeV55() As Boolean

        ' One builder is reused for every batch. Each Remove(0, Length) below empties it so a
        ' batch never resends the statements of the one before.
        Dim sSQL As New System.Text.StringBuilder()

        ' Without an open connection nothing can run, so the method gives up before starting a
        ' transaction.
        If Not BDD.Open() Then
            Return False
        End If


        ' If no transaction can be started, the connection opened just above is closed before
        ' returning False.
        If Not BDD.BeginTransaction(False) Then
            BDD.Close()
            Return False
        End If



        ' Ajout des droits de modification pour le groupe 1.
        sSQL.AppendLine("  INSERT INTO TSF_DroitGroupe (DroitGroupe_Id, GroupeUser_Id, DroitGroupe_Droit_Soft, DroitGroupe_Type_Acces, DroitGroupe_Particularite) ")
        ' Each of the four INSERTs gives group 1 one right number, 180 to 183, with access type 2
        ' and no particularity. NextId('TSF_DroitGroupe') is evaluated once per row, so every row
        ' gets its own id call.
        sSQL.AppendLine("    VALUES (NextId('TSF_DroitGroupe'), 1," & 180 & "              , " & 2 & ", Null ); ")

        sSQL.AppendLine(" INSERT INTO TSF_DroitGroupe (DroitGroupe_Id, GroupeUser_Id, DroitGroupe_Droit_Soft, DroitGroupe_Type_Acces, DroitGroupe_Particularite) ")
        sSQL.AppendLine("    VALUES (NextId('TSF_DroitGroupe'), 1," & 181 & "   , " & 2 & ", Null ); ")

        sSQL.AppendLine(" INSERT INTO TSF_DroitGroupe (DroitGroupe_Id, GroupeUser_Id, DroitGroupe_Droit_Soft, DroitGroupe_Type_Acces, DroitGroupe_Particularite) ")
        sSQL.AppendLine("    VALUES (NextId('TSF_DroitGroupe'), 1," & 182 & "      , " & 2 & ", Null ); ")

        sSQL.AppendLine(" INSERT INTO TSF_DroitGroupe (DroitGroupe_Id, GroupeUser_Id, DroitGroupe_Droit_Soft, DroitGroupe_Type_Acces, DroitGroupe_Particularite) ")
        sSQL.AppendLine("    VALUES (NextId('TSF_DroitGroupe'), 1," & 183 & ", " & 2 & ", Null ); ")

        ' All four INSERT statements travel in one string, so a single call runs them and a single
        ' Boolean covers them all.
        If Not BDD.ExecuteInsert(sSQL.ToString(), False) Then
            Return False
        End If

        ' Empties the builder so the next batch starts from nothing.
        sSQL.Remove(0, sSQL.Length)


        'Trigger notify tsc_journal et rsv_passage pour Vision

        ' Création de la fonction notify_trigger
        sSQL.AppendLine("CREATE OR REPLACE FUNCTION notify_trigger()")
        ' The function is shared by two row-level triggers and learns which table fired it from
        ' TG_TABLE_NAME, and what happened from TG_OP.
        sSQL.AppendLine("RETURNS trigger AS")
        sSQL.AppendLine("$BODY$")
        sSQL.AppendLine("DECLARE")
        sSQL.AppendLine("bNotify boolean;")
        sSQL.AppendLine("recordPassage RECORD;")
        sSQL.AppendLine("BEGIN")
        sSQL.AppendLine("-- Trigger appelé par tsc_journal et rsv_passage pour envoi d'une notification pour Vision Raspberry")
        sSQL.AppendLine("IF (TG_OP = 'INSERT' OR TG_OP = 'UPDATE') THEN")
        ' On INSERT or UPDATE the new row is checked, on DELETE the old one. Returning OLD from a
        ' BEFORE DELETE row trigger lets the delete go ahead, and returning NEW keeps an insert
        ' unchanged.
        sSQL.AppendLine("   recordPassage = NEW;")
        sSQL.AppendLine("Else")
        sSQL.AppendLine("   recordPassage = OLD; --DELETE TRUNCATE")
        sSQL.AppendLine("END IF;")
        ' bNotify is set only for the two named tables. For any other table it stays NULL, and IF
        ' treats NULL as false, so no notification is sent.
        sSQL.AppendLine("IF (TG_TABLE_NAME = 'tsc_journal') THEN")
        sSQL.AppendLine("   -- Acte passage self et passage ok")
        ' Both conditions must hold. A tsc_journal row with acte 1006 but journal_passage_ok false
        ' or NULL sends nothing.
        sSQL.AppendLine("   bNotify = (recordPassage.Journal_Acte = 1006 AND recordPassage.journal_passage_ok);")
        sSQL.AppendLine("END IF;")
        sSQL.AppendLine("IF (TG_TABLE_NAME = 'rsv_passage') THEN")
        sSQL.AppendLine("   -- Appli Self et passage ok")
        ' For rsv_passage the test uses appli_id = 1 and passage_ok instead of the journal
        ' columns.
        sSQL.AppendLine("   bNotify = (recordPassage.appli_id = 1 AND recordPassage.passage_ok);")
        sSQL.AppendLine("END IF;")
        sSQL.AppendLine("IF bNotify THEN")
        ' The channel name is the table name itself, so listeners subscribe with LISTEN
        ' tsc_journal or LISTEN rsv_passage. EXECUTE is needed because NOTIFY cannot take a
        ' variable channel name. PostgreSQL delivers the notification only when the firing
        ' transaction commits.
        sSQL.AppendLine("   EXECUTE 'NOTIFY ' || TG_TABLE_NAME;")
        ' Writes a server notice such as "NOTIFY rsv_passage_INSERT", joining the table name and
        ' the operation with an underscore.
        sSQL.AppendLine("   raise notice 'NOTIFY %_%',TG_TABLE_NAME,TG_OP;")
        sSQL.AppendLine("END IF; ")
        ' The returned row is the one the trigger was fired with, so the trigger changes no data
        ' in the row.
        sSQL.AppendLine("RETURN recordPassage;")
        sSQL.AppendLine("END;")
        sSQL.AppendLine("$BODY$")
        sSQL.AppendLine("LANGUAGE plpgsql VOLATILE;")
        sSQL.AppendLine("ALTER FUNCTION notify_trigger() OWNER TO postgres;")
        ' Création du trigger notify_tscjournal
        sSQL.AppendLine("CREATE TRIGGER notify_tscjournal")
        ' The trigger fires only before INSERT and DELETE, so an UPDATE on tsc_journal sends no
        ' notification.
        sSQL.AppendLine("BEFORE INSERT Or DELETE")
        sSQL.AppendLine("ON tsc_journal")
        sSQL.AppendLine("FOR EACH ROW")
        sSQL.AppendLine("EXECUTE PROCEDURE notify_trigger();")
        ' Création du trigger notify_rsvpassage
        sSQL.AppendLine("CREATE TRIGGER notify_rsvpassage")
        ' Same timing and function on rsv_passage, so both tables share one notification rule set.
        sSQL.AppendLine("BEFORE INSERT Or DELETE")
        sSQL.AppendLine("ON rsv_passage")
        sSQL.AppendLine("FOR EACH ROW")
        sSQL.AppendLine("EXECUTE PROCEDURE notify_trigger();")

        ' The function must be created in this same batch before the two CREATE TRIGGER
        ' statements, which name it.
        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' The foreign key is dropped and then added again under the same name with ON UPDATE and
        ' ON DELETE CASCADE. The drop has to come first because the name must be free before ADD
        ' CONSTRAINT. From then on, deleting an establishment also deletes its col_etabconfig
        ' rows.
        sSQL.AppendLine("ALTER TABLE col_etabconfig DROP CONSTRAINT fk_col_etabconfig__tsf_etab;")
        sSQL.AppendLine("ALTER TABLE col_etabconfig ADD CONSTRAINT fk_col_etabconfig__tsf_etab FOREIGN KEY (etab_id)")
        sSQL.AppendLine("REFERENCES tsf_etab (etab_id) MATCH SIMPLE ON UPDATE CASCADE ON DELETE CASCADE;")

        ' The two parameters have quoted, descriptive names, so the body reaches them through the
        ' _nbChar and _fieldName aliases for $1 and $2. Given a length and a column name, the
        ' function returns a random string that is not yet stored in that column.
        sSQL.AppendLine("CREATE OR REPLACE FUNCTION getvalidepwd(""Longueur du mot de passe renvoyé"" integer, ""Champ à comparer pour vérifier si existant""  text)")
        sSQL.AppendLine("RETURNS character varying AS")
        sSQL.AppendLine("$BODY$DECLARE")
        sSQL.AppendLine("iNumAleatoire integer;")
        sSQL.AppendLine("sPassWord varchar := '';")
        sSQL.AppendLine("Result varchar;")
        sSQL.AppendLine("i integer;")
        sSQL.AppendLine("sChar char;")
        ' The character pool holds 55 characters (23 lowercase letters, 8 digits and 24 uppercase
        ' letters), and each character is drawn from it.
        sSQL.AppendLine("sChaine varchar := 'abcdefghjkmnpqrstuvwxyz23456789ABCDEFGHJKLMNPQRSTUVWXYZ';")
        sSQL.AppendLine("_nbChar ALIAS FOR $1;")
        sSQL.AppendLine("_fieldName ALIAS FOR $2;")
        sSQL.AppendLine("BEGIN")
        sSQL.AppendLine("-- Fonction qui renvoi un mot de passe non répertorié dans la base sur n caractères sur le champ demandé")
        ' The outer loop retries until a generated value is found unused. Each pass builds a full
        ' candidate of _nbChar characters.
        sSQL.AppendLine("LOOP")
        sSQL.AppendLine("FOR i IN 1.._nbChar LOOP")
        sSQL.AppendLine("-- Nombre aléatoire sur la position du caractère")
        ' random() returns a value in [0, 1), so the position is always between 1 and
        ' length(sChaine), which is 55. For example, random() = 0.5 gives trunc(27.5) = 27, and
        ' adding 1 gives position 28.
        sSQL.AppendLine("SELECT 1 + trunc(random() * length(sChaine)) into iNumAleatoire;")
        sSQL.AppendLine("SELECT Substring(sChaine, iNumAleatoire, 1) into sChar;")
        sSQL.AppendLine("sPassWord := sPassWord || sChar;")
        sSQL.AppendLine("END LOOP;")
        ' Field names are compared in upper case, so 'hote_pwd' and 'Hote_Pwd' both choose the
        ' TSF_Hote branch.
        sSQL.AppendLine("   IF UPPER(_fieldName) = UPPER('Hote_Pwd') THEN ")
        sSQL.AppendLine("--Test si le mot de passe n'est pas déjà attribué")
        sSQL.AppendLine("SELECT Hote_Pwd INTO Result FROM TSF_Hote WHERE Hote_Pwd = sPassWord; ")
        sSQL.AppendLine("   ELSIF UPPER(_fieldName) = UPPER('HoteEspaceNum_Pwd') OR UPPER(_fieldName) = UPPER('HoteEspaceNum_Login') THEN ")
        sSQL.AppendLine("--Test si le mot de passe n'est pas déjà attribué")
        ' The column name is built into the query text through quote_ident(lower(...)), while the
        ' candidate value is passed as $1 through USING. The value is therefore never joined into
        ' the SQL text.
        sSQL.AppendLine("EXECUTE 'SELECT ' || quote_ident(lower(_fieldName)) || ' FROM INT_HoteEspaceNum WHERE ' || quote_ident(lower(_fieldName)) || ' = $1' INTO Result USING sPassWord; ")
        sSQL.AppendLine("ELSIF UPPER(_fieldName) = UPPER('NpdcHote_Pwd') OR UPPER(_fieldName) = UPPER('NpdcHote_Login') THEN ")
        sSQL.AppendLine("--Test si le mot de passe n'est pas déjà attribué")
        sSQL.AppendLine("EXECUTE 'SELECT ' || quote_ident(lower(_fieldName)) || ' FROM COL_NpdcHote WHERE ' || quote_ident(lower(_fieldName)) || ' = $1' INTO Result USING sPassWord;")
        ' For any field name outside the listed ones, the function clears the candidate and leaves
        ' the loop, so the caller gets an empty string instead of a password.
        sSQL.AppendLine("   ELSE ")
        sSQL.AppendLine("sPassWord := '';")
        sSQL.AppendLine("EXIT;")
        sSQL.AppendLine("  END IF;")
        sSQL.AppendLine("--Sortie si mot de passe non attribué  ")
        ' SELECT INTO and EXECUTE INTO set Result to NULL when no row matches, so a NULL Result
        ' means the candidate is unused and the loop ends.
        sSQL.AppendLine("EXIT WHEN Result IS NULL;")
        ' The candidate is cleared before the retry. Without this, the next pass would append
        ' _nbChar more characters to the rejected string.
        sSQL.AppendLine("sPassWord := '';")
        sSQL.AppendLine("END LOOP;")
        ' Returns a string of exactly _nbChar characters for a known field, or an empty string for
        ' an unknown one. If _nbChar is 0 or less, the inner loop does not run and the empty
        ' candidate is tested against the column.
        sSQL.AppendLine("RETURN sPassWord;")
        sSQL.AppendLine("END;$BODY$")
        sSQL.AppendLine("LANGUAGE 'plpgsql' VOLATILE;")
        sSQL.AppendLine("ALTER FUNCTION getvalidepwd(integer, text) OWNER TO postgres;")
        sSQL.AppendLine("COMMENT ON FUNCTION getvalidepwd(integer, text) IS 'Renvoi un mot de passe de n caractères';")

        ' The foreign key change and the password function go out together in one command.
        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' col_npdcconfig has no primary key of its own. Each row hangs off a col_etabconfig row
        ' through etabconfig_id.
        sSQL.AppendLine("CREATE TABLE col_npdcconfig")
        sSQL.AppendLine("(")
        sSQL.AppendLine("npdcconfig_conso boolean NOT NULL DEFAULT false, -- Exportation des consommations")
        sSQL.AppendLine("npdcconfig_reserv boolean NOT NULL DEFAULT false, -- Importation des réservations")
        sSQL.AppendLine("npdcconfig_paiement boolean NOT NULL DEFAULT false, -- Importation des paiements")
        ' etabconfig_id is NOT NULL and cascades on update and delete, so removing an
        ' establishment configuration removes its rows here too.
        sSQL.AppendLine("etabconfig_id numeric NOT NULL, -- Extension de la configuration global des collectivités")
        sSQL.AppendLine("npdcconfig_bornereserv smallint NOT NULL DEFAULT 1, -- Borne de réservation")
        sSQL.AppendLine("npdcconfig_codeidentification character varying(50), -- Code identification de l'établissement (identity)")
        ' npdcconfig_numdocument starts at 1 when an insert leaves it out. Unlike the flag
        ' columns, it is nullable.
        sSQL.AppendLine("npdcconfig_numdocument integer DEFAULT 1, -- Numéro de l'envoi des consommations (documentNumber)")
        sSQL.AppendLine("CONSTRAINT fk_col_npdcconfig__col_etabconfig FOREIGN KEY (etabconfig_id)")
        sSQL.AppendLine("REFERENCES col_etabconfig (etabconfig_id) MATCH SIMPLE")
        sSQL.AppendLine("ON UPDATE CASCADE ON DELETE CASCADE")
        sSQL.AppendLine(")")
        sSQL.AppendLine("WITHOUT OIDS;")
        sSQL.AppendLine("ALTER TABLE col_npdcconfig")
        sSQL.AppendLine("OWNER TO postgres;")
        sSQL.AppendLine("COMMENT ON TABLE col_npdcconfig")
        sSQL.AppendLine("IS 'Configuration pour la région Nord Pas de Calais (Fenraren)';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdcconfig.npdcconfig_conso IS 'Exportation des consommations';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdcconfig.npdcconfig_reserv IS 'Importation des réservations';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdcconfig.npdcconfig_paiement IS 'Importation des paiements';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdcconfig.etabconfig_id IS 'Extension de la configuration global des collectivités';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdcconfig.npdcconfig_bornereserv IS 'Borne de réservation';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdcconfig.npdcconfig_codeidentification IS 'Code identification de l''établissement (identity)';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdcconfig.npdcconfig_numdocument IS 'Numéro de l''envoi des consommations';")
        ' B-tree index on the foreign key column, so lookups and cascades from col_etabconfig do
        ' not have to scan the whole table.
        sSQL.AppendLine("CREATE INDEX fki_col_npdcconfig__col_etabconfig")
        sSQL.AppendLine("ON col_npdcconfig")
        sSQL.AppendLine("Using btree")
        sSQL.AppendLine("(etabconfig_id);")

        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' col_npdchote holds one extension row per host. The foreign key ties the row to tsf_hote,
        ' and rows are removed when the host is deleted.
        sSQL.AppendLine("CREATE TABLE col_npdchote")
        sSQL.AppendLine("(")
        sSQL.AppendLine("npdchote_id numeric NOT NULL,")
        sSQL.AppendLine("hote_id numeric NOT NULL, -- Identifiant tsf_hote")
        sSQL.AppendLine("npdchote_paiement boolean NOT NULL DEFAULT false, -- Autorisé au paiement")
        ' The login and password columns default to empty strings. Their names are the ones
        ' getvalidepwd accepts as NpdcHote_Login and NpdcHote_Pwd.
        sSQL.AppendLine("npdchote_login character varying(50) DEFAULT ''::character varying, -- Identifiant de première connexion")
        sSQL.AppendLine("npdchote_pwd character varying(20) DEFAULT ''::character varying, -- Mote de passe de première connexion")
        sSQL.AppendLine("npdchote_reserv boolean NOT NULL DEFAULT false, -- Autorisé à la réservation")
        sSQL.AppendLine("npdchote_datemailenvoye timestamp without time zone, -- Date d'envoie de l'email")
        sSQL.AppendLine("npdchote_datedataenvoye timestamp without time zone, -- Date d'envoie des données")
        sSQL.AppendLine("CONSTRAINT col_npdchote_pkey PRIMARY KEY (npdchote_id),")
        ' This constraint is named npdchote_id even though it applies to hote_id. Any later DROP
        ' CONSTRAINT has to use that name.
        sSQL.AppendLine("CONSTRAINT npdchote_id FOREIGN KEY (hote_id)")
        sSQL.AppendLine("REFERENCES tsf_hote (hote_id) MATCH SIMPLE")
        sSQL.AppendLine("ON UPDATE CASCADE ON DELETE CASCADE")
        sSQL.AppendLine(")")
        sSQL.AppendLine("WITHOUT OIDS;")
        sSQL.AppendLine("ALTER TABLE col_npdchote")
        sSQL.AppendLine("OWNER TO postgres;")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdchote.hote_id IS 'Identifiant tsf_hote';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdchote.npdchote_paiement IS 'Autorisé au paiement';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdchote.npdchote_login IS 'Identifiant de première connexion';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdchote.npdchote_pwd IS 'Mote de passe de première connexion';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdchote.npdchote_reserv IS 'Autorisé à la réservation';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdchote.npdchote_datemailenvoye IS 'Date d''envoie de l''email';")
        sSQL.AppendLine("COMMENT ON COLUMN col_npdchote.npdchote_datedataenvoye IS 'Date d''envoie des données';")
        sSQL.AppendLine("CREATE INDEX fki_col_npdchote")
        sSQL.AppendLine("ON col_npdchote")
        sSQL.AppendLine("Using btree")
        sSQL.AppendLine("(hote_id);")

        ' The table must exist before the backfill batch below inserts into it.
        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' Backfills one col_npdchote row for every existing host, giving it a fresh NextId value.
        ' All other columns take their defaults: flags false, login and password empty.
        sSQL.AppendLine("INSERT INTO COL_NpdcHote (NpdcHote_Id, Hote_Id) ")
        sSQL.AppendLine("SELECT NextId('COL_NpdcHote'), TSF_Hote.Hote_Id")
        sSQL.AppendLine("FROM TSF_Hote")
        ' The LEFT JOIN with the IS NULL filter keeps only hosts that have no col_npdchote row
        ' yet, so a host never gets a second row from this statement.
        sSQL.AppendLine("LEFT JOIN COL_NpdcHote ON TSF_Hote.Hote_Id = COL_NpdcHote.Hote_Id")
        sSQL.AppendLine("WHERE COL_NpdcHote.Hote_Id IS NULL;")

        If Not BDD.ExecuteInsert(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' The new column is nullable without a default, so rows already in tsf_eventsynchro keep
        ' NULL as their sub-act.
        sSQL.AppendLine("ALTER TABLE tsf_eventsynchro ADD COLUMN eventsynchro_sousacte smallint;")
        sSQL.AppendLine("COMMENT ON COLUMN tsf_eventsynchro.eventsynchro_sousacte IS 'Enum sous acte 0=consommations 1=histoHote 2=reservation 3=paiement  (ex: Acte NpcdFenraren avec sous acte consommations)';")

        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' Each NOT NULL column is added with a default, and PostgreSQL fills existing cft_article
        ' rows with that default. Without the default, the ADD COLUMN would fail on a table that
        ' already has rows.
        sSQL.AppendLine("ALTER TABLE cft_article ADD COLUMN article_nb_points_fidelite integer NOT NULL default 0;")
        sSQL.AppendLine("ALTER TABLE cft_article ADD COLUMN article_precommandable boolean NOT NULL default TRUE;")
        sSQL.AppendLine("ALTER TABLE cft_article ADD COLUMN article_detect_formule boolean NOT NULL default FALSE;")
        sSQL.AppendLine("ALTER TABLE cft_article ADD COLUMN article_offrable boolean NOT NULL default FALSE;")
        sSQL.AppendLine("ALTER TABLE cft_article ADD COLUMN article_stock integer NOT NULL default 0;")
        ' article_usages is the only new article column with no default and no NOT NULL, so
        ' existing articles get NULL.
        sSQL.AppendLine("ALTER TABLE cft_article ADD COLUMN article_usages integer;")

        sSQL.AppendLine("COMMENT ON COLUMN cft_article.article_nb_points_fidelite IS 'Nombre de points de fidélité auquel donne droit cet article';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_article.article_precommandable IS 'L''article est-t-il disponible en précommande ?';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_article.article_detect_formule IS 'Propose-t-on la formule rattachée à cet article (si il se trouve dans une formule) ?';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_article.article_offrable IS 'Propose-t-on cet article gratuitement lorsque l''hôte possède plus de cft_config.config_points_fidelite_seuil_offre ?';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_article.article_stock IS 'Stock disponible pour cet article';")

        sSQL.AppendLine("ALTER TABLE cft_famille ADD COLUMN famille_icon character varying(100);")
        sSQL.AppendLine("COMMENT ON COLUMN cft_famille.famille_icon IS 'Chemin de l''icone de la famille';")

        sSQL.AppendLine("ALTER TABLE cft_famille ADD COLUMN famille_css_class character varying(100);")

        ' famille_rang is NOT NULL DEFAULT 0, so every existing family starts at rank 0.
        sSQL.AppendLine("ALTER TABLE cft_famille ADD COLUMN famille_rang numeric NOT NULL DEFAULT 0;")

        ' A formule belongs to one article through article_id. Deleting that article deletes the
        ' formule, and the cascade then reaches the formule's member rows.
        sSQL.AppendLine("CREATE TABLE cft_formule")
        sSQL.AppendLine("(")
        sSQL.AppendLine("  formule_id numeric NOT NULL,")
        sSQL.AppendLine("  article_id numeric NOT NULL,")
        sSQL.AppendLine("  formule_css_class character varying(100),")
        sSQL.AppendLine("  formule_rang numeric NOT NULL DEFAULT 0,")
        sSQL.AppendLine("  CONSTRAINT pk_cft_formule PRIMARY KEY (formule_id),")
        sSQL.AppendLine("  CONSTRAINT fk_formule_article FOREIGN KEY (article_id)")
        sSQL.AppendLine("      REFERENCES cft_article (article_id)")
        sSQL.AppendLine("      ON UPDATE CASCADE ON DELETE CASCADE")
        sSQL.AppendLine(")")
        sSQL.AppendLine("WITHOUT OIDS;")
        sSQL.AppendLine("ALTER TABLE cft_formule OWNER TO postgres;")
        sSQL.AppendLine("COMMENT ON COLUMN cft_formule.formule_id IS 'Identifiant formule';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_formule.formule_rang IS 'Ordre d''affichage des formules';")
        sSQL.AppendLine("CREATE INDEX cft_formule_article_fk")
        sSQL.AppendLine("ON cft_formule")
        sSQL.AppendLine("        Using btree")
        sSQL.AppendLine(" (article_id);")

        ' Junction table between formules and articles. The composite primary key stops the same
        ' article from being listed twice in one formule.
        sSQL.AppendLine("CREATE TABLE cft_formulearticle")
        sSQL.AppendLine("(")
        sSQL.AppendLine("  formule_id numeric NOT NULL,")
        sSQL.AppendLine("  article_id numeric NOT NULL,")
        sSQL.AppendLine("  CONSTRAINT pk_cft_formulearticle PRIMARY KEY (formule_id, article_id),")
        sSQL.AppendLine("  CONSTRAINT fk_cft_formulearticle_cft_formule_id FOREIGN KEY (formule_id)")
        sSQL.AppendLine("      REFERENCES cft_formule (formule_id) MATCH SIMPLE")
        sSQL.AppendLine("      ON UPDATE CASCADE ON DELETE CASCADE,")
        sSQL.AppendLine("  CONSTRAINT fk_cft_formulearticle_cft_article_id FOREIGN KEY (article_id)")
        sSQL.AppendLine("      REFERENCES cft_article (article_id) MATCH SIMPLE")
        sSQL.AppendLine("      ON UPDATE CASCADE ON DELETE CASCADE")
        sSQL.AppendLine(")")
        sSQL.AppendLine("WITHOUT OIDS;")
        sSQL.AppendLine("ALTER TABLE cft_formulearticle OWNER TO postgres;")
        sSQL.AppendLine("CREATE INDEX cft_formulearticle_formule_fk")
        sSQL.AppendLine("ON cft_formulearticle")
        sSQL.AppendLine("        Using btree")
        sSQL.AppendLine(" (formule_id);")
        sSQL.AppendLine("CREATE INDEX cft_formulearticle_article_fk")
        sSQL.AppendLine("ON cft_formulearticle")
        sSQL.AppendLine("        Using btree")
        sSQL.AppendLine(" (article_id);")

        ' The loyalty and stock switches are NOT NULL with default false, so existing
        ' configurations keep these features off. The numeric limits and the date stay NULL until
        ' they are set.
        sSQL.AppendLine("ALTER TABLE cft_config ADD COLUMN config_points_fidelite boolean NOT NULL default FALSE;")
        sSQL.AppendLine("ALTER TABLE cft_config ADD COLUMN config_points_fidelite_max integer;")
        sSQL.AppendLine("ALTER TABLE cft_config ADD COLUMN config_points_fidelite_seuil_offre integer;")
        sSQL.AppendLine("ALTER TABLE cft_config ADD COLUMN config_points_fidelite_fin_date_validite date;")
        sSQL.AppendLine("ALTER TABLE cft_config ADD COLUMN config_stocks boolean NOT NULL default FALSE;")
        sSQL.AppendLine("ALTER TABLE cft_config ADD COLUMN config_anniversaire boolean NOT NULL default FALSE;")
        sSQL.AppendLine("ALTER TABLE cft_config ADD COLUMN config_acces_restreint_article boolean NOT NULL default FALSE;")
        sSQL.AppendLine("ALTER TABLE cft_config ADD COLUMN config_lieu_livraison boolean NOT NULL default FALSE;")
        sSQL.AppendLine("ALTER TABLE cft_config ADD COLUMN config_pour smallint;")

        sSQL.AppendLine("COMMENT ON COLUMN cft_config.config_points_fidelite IS 'Doit on gérer les points de fidélité ?';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_config.config_points_fidelite_max IS 'Nombre de points de fidélité maximum accumulé par un hôte ?';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_config.config_points_fidelite_seuil_offre IS 'Nombre de points de fidélité donnant accès à un article gratuit';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_config.config_points_fidelite_fin_date_validite IS 'Fin de validité des points de fidélité, ensuite RAZ';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_config.config_stocks IS 'Doit on gérer les points le stock d''articles ?';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_config.config_anniversaire IS 'Doit on gérer l''offre d''un article lors de la date d''anniversaire des hôtes ?';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_config.config_acces_restreint_article IS 'Restreint t-on l''accès à l''écran article (uniquement modification du prix, stock et précommandable) ?';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_config.config_lieu_livraison IS 'Doit on gérer les lieux de livraison ? (par défaut non car ce n''est pas un service qui existe encore aujourd''hui';")
        sSQL.AppendLine("COMMENT ON COLUMN cft_config.config_pour IS 'Réservation pour le ... 0=Aujourd''hui 1=Demain 2=Après demain';")
        ' The new host-info column is read by the rebuilt hoteself view further down, so it has to
        ' exist before that view is created.
        sSQL.AppendLine("ALTER TABLE tsf_hoteinfos ADD COLUMN hoteinfos_nb_points_fidelite integer;")

        ' Delivery places have no NextId default of their own. Their ids come from the value
        ' seeded in ZZZ_ServeurId below or from an explicit value.
        sSQL.AppendLine("CREATE TABLE cft_lieulivraison")
        sSQL.AppendLine("(")
        sSQL.AppendLine("lieulivraison_id numeric NOT NULL,")
        sSQL.AppendLine("lieulivraison_nom character varying(50),")
        sSQL.AppendLine("CONSTRAINT pk_cft_lieulivraison PRIMARY KEY (lieulivraison_id)")
        sSQL.AppendLine(")")
        sSQL.AppendLine("WITHOUT OIDS;")
        sSQL.AppendLine("ALTER TABLE cft_lieulivraison OWNER TO postgres;")
        ' The first delivery place is inserted with the fixed id 1.
        sSQL.AppendLine("INSERT INTO cft_lieulivraison values(1, 'Cafétéria');")

        ' One pre-order per rsv_passage row. Deleting the passage deletes the pre-order, and
        ' deleting a delivery place deletes the pre-orders that point to it.
        sSQL.AppendLine("CREATE TABLE cft_precommande")
        sSQL.AppendLine("(")
        sSQL.AppendLine("  precommande_id numeric NOT NULL,")
        sSQL.AppendLine("  passage_id numeric NOT NULL,")
        sSQL.AppendLine("  lieulivraison_id numeric NULL,")
        ' Both the delivery place and the pickup time are nullable, so a pre-order can have
        ' neither.
        sSQL.AppendLine("  passagearticle_heureretrait time NULL,")
        sSQL.AppendLine("  CONSTRAINT pk_cft_precommande PRIMARY KEY (precommande_id),")
        sSQL.AppendLine("  CONSTRAINT fk_cft_precommande_rsv_passage_id FOREIGN KEY (passage_id)")
        sSQL.AppendLine("      REFERENCES rsv_passage (passage_id) MATCH SIMPLE")
        sSQL.AppendLine("      ON UPDATE CASCADE ON DELETE CASCADE,")
        sSQL.AppendLine("  CONSTRAINT fk_cft_precommande_lieulivraison_id FOREIGN KEY (lieulivraison_id)")
        sSQL.AppendLine("      REFERENCES cft_lieulivraison (lieulivraison_id) MATCH SIMPLE")
        sSQL.AppendLine("      ON UPDATE CASCADE ON DELETE CASCADE")
        sSQL.AppendLine(")")
        sSQL.AppendLine("WITHOUT OIDS;")
        sSQL.AppendLine("ALTER TABLE cft_precommande OWNER TO postgres;")
        sSQL.AppendLine("CREATE INDEX cft_precommande_passage_fk")
        sSQL.AppendLine("ON cft_precommande")
        sSQL.AppendLine("        Using btree")
        sSQL.AppendLine(" (passage_id);")
        sSQL.AppendLine("CREATE INDEX cft_precommande_lieulivraison_fk")
        sSQL.AppendLine("ON cft_precommande")
        sSQL.AppendLine("        Using btree")
        sSQL.AppendLine(" (lieulivraison_id);")

        ' Each line of a pre-order names an article with a quantity, which defaults to 1. The line
        ' may also name the formule it was ordered through and whether it was free.
        sSQL.AppendLine("CREATE TABLE cft_precommandearticle")
        sSQL.AppendLine("(")
        sSQL.AppendLine("  precommandearticle_id numeric NOT NULL,")
        sSQL.AppendLine("  precommande_id numeric NOT NULL,")
        sSQL.AppendLine("  article_id numeric NOT NULL,")
        ' formule_id is nullable, so an article can be pre-ordered outside any formule. MATCH
        ' SIMPLE skips the foreign key check when it is NULL.
        sSQL.AppendLine("  formule_id numeric NULL,")
        sSQL.AppendLine("  quantite numeric NOT NULL DEFAULT 1,")
        sSQL.AppendLine("  article_offert boolean NOT NULL DEFAULT FALSE,")
        sSQL.AppendLine("  CONSTRAINT pk_cft_precommandearticle PRIMARY KEY (precommandearticle_id),")
        sSQL.AppendLine("  CONSTRAINT fk_cft_precommandearticle_cft_precommande_id FOREIGN KEY (precommande_id)")
        sSQL.AppendLine("      REFERENCES cft_precommande (precommande_id) MATCH SIMPLE")
        sSQL.AppendLine("      ON UPDATE CASCADE ON DELETE CASCADE,")
        sSQL.AppendLine("  CONSTRAINT fk_cft_passagearticle_cft_article_id FOREIGN KEY (article_id)")
        sSQL.AppendLine("      REFERENCES cft_article (article_id) MATCH SIMPLE")
        sSQL.AppendLine("      ON UPDATE CASCADE ON DELETE CASCADE,")
        sSQL.AppendLine("  CONSTRAINT fk_cft_passagearticle_formule_id FOREIGN KEY (formule_id)")
        sSQL.AppendLine("      REFERENCES cft_formule (formule_id) MATCH SIMPLE")
        sSQL.AppendLine("      ON UPDATE CASCADE ON DELETE CASCADE")
        sSQL.AppendLine(")")
        sSQL.AppendLine("WITHOUT OIDS;")
        sSQL.AppendLine("ALTER TABLE cft_precommandearticle OWNER TO postgres;")
        sSQL.AppendLine("CREATE INDEX cft_precommandearticle_precommande_fk")
        sSQL.AppendLine("ON cft_precommandearticle")
        sSQL.AppendLine("        Using btree")
        sSQL.AppendLine(" (precommande_id);")
        sSQL.AppendLine("CREATE INDEX cft_precommandearticle_article_fk")
        sSQL.AppendLine("ON cft_precommandearticle")
        sSQL.AppendLine("        Using btree")
        sSQL.AppendLine(" (article_id);")
        sSQL.AppendLine("CREATE INDEX cft_precommandearticle_formule_fk")
        sSQL.AppendLine("ON cft_precommandearticle")
        sSQL.AppendLine("        Using btree")
        sSQL.AppendLine(" (formule_id);")


        ' The flags are NOT NULL DEFAULT false, so existing establishments and hosts are not
        ' allowed into the cafeteria until they are switched on. etabespacenum_borneprecommande
        ' stays NULL.
        sSQL.AppendLine("ALTER TABLE int_etabespacenum ADD COLUMN etabespacenum_autorisecafeteria boolean NOT NULL DEFAULT false;")
        sSQL.AppendLine("ALTER TABLE int_hoteespacenum ADD COLUMN hoteespacenum_autorisecafeteria boolean NOT NULL default FALSE;")
        sSQL.AppendLine("ALTER TABLE int_etabespacenum ADD COLUMN etabespacenum_borneprecommande int2;")

        ' conso_conso_id lets one consumption row point to another row in the same table.
        sSQL.AppendLine("ALTER TABLE cft_conso ADD COLUMN conso_conso_id numeric;")

        ' With ON DELETE NO ACTION, deleting a cft_conso row that another row still points to
        ' fails.
        sSQL.AppendLine("ALTER TABLE Cft_conso ADD CONSTRAINT fk_conso_conso FOREIGN KEY (conso_conso_id)")
        sSQL.AppendLine(" REFERENCES Cft_conso (conso_id) MATCH SIMPLE")
        sSQL.AppendLine(" ON UPDATE CASCADE ON DELETE NO ACTION;")

        ' Each row seeds ZZZ_ServeurId with a table name and its ServeurId_Prochain_Id starting
        ' value.
        sSQL.AppendLine("INSERT INTO ZZZ_ServeurId ")
        sSQL.AppendLine(" (ServeurId_Nom_Table, ServeurId_Prochain_Id ) ")
        sSQL.AppendLine(" VALUES ")
        sSQL.AppendLine(" ('CFT_Formule', 1);")

        sSQL.AppendLine("INSERT INTO ZZZ_ServeurId ")
        sSQL.AppendLine(" (ServeurId_Nom_Table, ServeurId_Prochain_Id ) ")
        sSQL.AppendLine(" VALUES ")
        sSQL.AppendLine(" ('CFT_Precommande', 1);")

        sSQL.AppendLine("INSERT INTO ZZZ_ServeurId ")
        sSQL.AppendLine(" (ServeurId_Nom_Table, ServeurId_Prochain_Id ) ")
        sSQL.AppendLine(" VALUES ")
        ' The delivery place seed starts at 2, one past the id 1 inserted explicitly above.
        sSQL.AppendLine(" ('CFT_LieuLivraison', 2);")

        sSQL.AppendLine("INSERT INTO ZZZ_ServeurId ")
        sSQL.AppendLine(" (ServeurId_Nom_Table, ServeurId_Prochain_Id ) ")
        sSQL.AppendLine(" VALUES ")
        sSQL.AppendLine(" ('CFT_PrecommandeArticle', 1);")

        sSQL.AppendLine("INSERT INTO ZZZ_ServeurId ")
        sSQL.AppendLine(" (ServeurId_Nom_Table, ServeurId_Prochain_Id ) ")
        sSQL.AppendLine(" VALUES ")
        sSQL.AppendLine(" ('WEB_UserPreferences', 1);")

        ' Everything from the cft_article changes through the ZZZ_ServeurId seeds is sent as one
        ' command. The tables have to be created in the order shown because of their foreign keys:
        ' cft_formule before cft_formulearticle, and cft_lieulivraison and cft_precommande before
        ' cft_precommandearticle.
        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' Ajout et commentaire de tsc_journalresto.precommande_id
        sSQL.AppendLine(" ALTER TABLE tsc_journalresto ADD COLUMN precommande_id numeric;")

        sSQL.AppendLine(" COMMENT ON COLUMN tsc_journalresto.precommande_id IS 'Identifiant de la précommande Cafet si il y en a une';")

        ' ON DELETE RESTRICT blocks deleting a pre-order while a tsc_journalresto row refers to
        ' it. Because cft_precommande also cascades from rsv_passage, deleting a passage whose
        ' pre-order is referenced here fails too.
        sSQL.AppendLine(" ALTER TABLE tsc_journalresto")
        sSQL.AppendLine("   ADD CONSTRAINT fk_tsc_journalresto__cft_precommande FOREIGN KEY (precommande_id)")
        sSQL.AppendLine("       REFERENCES cft_precommande (precommande_id) MATCH SIMPLE")
        sSQL.AppendLine("       ON UPDATE CASCADE ON DELETE RESTRICT;")

        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)


        ' The view is dropped first because CREATE OR REPLACE VIEW cannot insert a new column in
        ' the middle of an existing column list, and hoteinfos_nb_points_fidelite is placed among
        ' the existing columns.
        sSQL.AppendLine("DROP VIEW hoteself;")

        sSQL.AppendLine("CREATE OR REPLACE VIEW hoteself AS")
        sSQL.AppendLine("SELECT tsf_hote.hote_carte, tsf_hote.hote_carte2, tsf_hote.hote_carte_codee, tsf_hote.hote_id, tsf_hote.hote_elecom,")
        sSQL.AppendLine("tsf_hote.hote_elenom, tsf_hote.hote_elepre, tsf_hote.hote_elesexe, tsf_hote.hote_mode, tsf_hote.hote_carte_pass,")
        sSQL.AppendLine("tsf_hote.hote_cas_particulier, tsf_hote.hote_photo, tsf_hote.hote_naissance, tsf_hote.hote_fiche_bloque, tsf_hote.hote_supprime,")
        sSQL.AppendLine("tsf_hote.hote_cache, tsf_hote.hote_date_sortie, tsf_regime.regime_id, tsf_regime.regime_lib, tsf_division.division_divcod, ")
        sSQL.AppendLine("tsf_etab.etab_id, tsf_etab.etab_nom, hoteinfos_nb_points_fidelite, ")
        sSQL.AppendLine("tsf_hoteprofil.hoteprofil_self, tsf_hoteprofil.hoteprofil_cafeteria, tsf_hoteprofil.hoteprofil_forfait_module, tsf_hoteprofil.hoteprofil_reserve, tsf_hote.hote_carte_expiration")
        sSQL.AppendLine("FROM tsf_hote")
        ' The INNER JOIN on tsf_hoteinfos leaves out any host without an infos row. The other
        ' joins are LEFT joins, except tsf_etab, which is also required.
        sSQL.AppendLine("INNER JOIN tsf_hoteinfos ON tsf_hote.hoteinfos_id = tsf_hoteinfos.hoteinfos_id")
        sSQL.AppendLine("LEFT JOIN tsf_regime ON tsf_hote.regime_id = tsf_regime.regime_id")
        sSQL.AppendLine("LEFT JOIN tsf_division ON tsf_hote.division_id = tsf_division.division_id")
        sSQL.AppendLine("JOIN tsf_etab ON tsf_hote.etab_id = tsf_etab.etab_id")
        sSQL.AppendLine("LEFT JOIN tsf_hoteprofil ON tsf_hote.hote_id = tsf_hoteprofil.hote_id")
        ' A host with no division is always kept. A host with a division is kept only when
        ' division_sortante is false; true or NULL leaves the host out.
        sSQL.AppendLine("WHERE tsf_division.division_sortante = false OR tsf_hote.division_id IS NULL;")
        sSQL.AppendLine("ALTER TABLE hoteself OWNER TO postgres;")

        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' For each of the three columns, the NULLs are replaced with false before SET NOT NULL,
        ' because PostgreSQL refuses to add NOT NULL while any row still holds NULL.
        sSQL.AppendLine("UPDATE ZZZ_Pc SET Pc_Self = false WHERE Pc_Self IS NULL;")
        sSQL.AppendLine("ALTER TABLE ZZZ_Pc ALTER COLUMN Pc_Self SET NOT NULL;")
        sSQL.AppendLine("ALTER TABLE ZZZ_Pc ALTER COLUMN Pc_Self SET DEFAULT false;")

        sSQL.AppendLine("UPDATE ZZZ_Pc SET Pc_Centrale = false WHERE Pc_Centrale IS NULL;")
        sSQL.AppendLine("ALTER TABLE ZZZ_Pc ALTER COLUMN Pc_Centrale SET NOT NULL;")
        sSQL.AppendLine("ALTER TABLE ZZZ_Pc ALTER COLUMN Pc_Centrale SET DEFAULT false;")

        sSQL.AppendLine("UPDATE ZZZ_Pc SET Pc_Kiosk = false WHERE Pc_Kiosk IS NULL;")
        sSQL.AppendLine("ALTER TABLE ZZZ_Pc ALTER COLUMN Pc_Kiosk SET NOT NULL;")
        sSQL.AppendLine("ALTER TABLE ZZZ_Pc ALTER COLUMN Pc_Kiosk SET DEFAULT false;")

        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' Only non-NULL establishment numbers are uppercased, so NULL values stay NULL.
        sSQL.AppendLine("UPDATE TSF_EtabInfos SET EtabInfos_Num_Etab = UPPER(EtabInfos_Num_Etab) WHERE EtabInfos_Num_Etab IS NOT NULL;")
        If Not BDD.ExecuteUpdate(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' Les colonnes pourraient contenir des null donc on les fixes à la valeur par défaut
        sSQL.AppendLine("ALTER TABLE tsc_etabcompta ADD COLUMN etabcompta_num_or integer;")
        ' The column is added first and the default is set afterwards. That default applies only
        ' to future inserts, so existing rows still hold NULL until the UPDATE statements below.
        sSQL.AppendLine("ALTER TABLE tsc_etabcompta ALTER COLUMN etabcompta_num_or SET DEFAULT 1;")
        sSQL.AppendLine("COMMENT ON COLUMN tsc_etabcompta.etabcompta_num_or IS 'Numéro OR (Ordre de Recette)';")

        sSQL.AppendLine("ALTER TABLE tsc_etabcompta ADD COLUMN etabcompta_visa_or text;")
        sSQL.AppendLine("ALTER TABLE tsc_etabcompta ALTER COLUMN etabcompta_visa_or SET DEFAULT ''::text;")
        sSQL.AppendLine("COMMENT ON COLUMN tsc_etabcompta.etabcompta_visa_or IS 'Visa pied de page OR';")

        ' These updates give existing rows the same values as the new defaults, 1 and an empty
        ' string, so every row ends up with a value.
        sSQL.AppendLine("UPDATE tsc_etabcompta set etabcompta_num_or  = 1  where etabcompta_num_or  is null;")
        sSQL.AppendLine("UPDATE tsc_etabcompta set etabcompta_visa_or = '' where etabcompta_visa_or is null;")


        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)


        ' Each tsc_or row belongs to one establishment and one tsc_bfm row, and it is deleted when
        ' either of them is.
        sSQL.AppendLine("CREATE TABLE tsc_or")
        sSQL.AppendLine("(")
        sSQL.AppendLine("or_id numeric NOT NULL,")
        sSQL.AppendLine("etab_id numeric NOT NULL,")
        ' or_num, or_date and or_user are nullable, so a row can be stored before they are known.
        sSQL.AppendLine("or_num numeric,")
        sSQL.AppendLine("or_date date,")
        sSQL.AppendLine("or_user character varying(20),")
        sSQL.AppendLine("bfm_id numeric NOT NULL,")
        sSQL.AppendLine("or_visa text DEFAULT ''::text, -- Visa sauvegardé")
        sSQL.AppendLine("CONSTRAINT pk_or PRIMARY KEY (or_id),")
        sSQL.AppendLine("CONSTRAINT fk_or_bfm FOREIGN KEY (bfm_id)")
        sSQL.AppendLine("REFERENCES tsc_bfm (bfm_id) MATCH SIMPLE")
        sSQL.AppendLine("ON UPDATE CASCADE ON DELETE CASCADE,")
        sSQL.AppendLine("CONSTRAINT fk_or_etab FOREIGN KEY (etab_id)")
        sSQL.AppendLine("REFERENCES tsf_etab (etab_id) MATCH SIMPLE")
        sSQL.AppendLine("ON UPDATE CASCADE ON DELETE CASCADE")
        sSQL.AppendLine(")")
        sSQL.AppendLine("WITHOUT OIDS;")
        sSQL.AppendLine("ALTER TABLE tsc_or")
        sSQL.AppendLine("OWNER TO postgres;")
        sSQL.AppendLine("COMMENT ON COLUMN tsc_or.or_visa IS 'Visa sauvegardé';")
        sSQL.AppendLine("CREATE INDEX fki_or_be")
        sSQL.AppendLine("ON tsc_or")
        sSQL.AppendLine("Using btree")
        sSQL.AppendLine("(bfm_id);")
        sSQL.AppendLine("CREATE INDEX tsc_or_fk")
        sSQL.AppendLine("ON tsc_or")
        sSQL.AppendLine("Using btree")
        sSQL.AppendLine("(etab_id);")


        ' tsc_journal.or_id is nullable, so journal rows stay unattached to an OR until one is
        ' set. The bareme trigger function below reads this column.
        sSQL.AppendLine("ALTER TABLE tsc_journal ADD COLUMN or_id numeric;")
        sSQL.AppendLine("COMMENT ON COLUMN tsc_journal.or_id IS 'Identifiant Ordre de Recette';")
        sSQL.AppendLine("ALTER TABLE tsc_journal")
        sSQL.AppendLine("ADD CONSTRAINT fk_journal_or FOREIGN KEY (or_id)")
        sSQL.AppendLine("REFERENCES tsc_or (or_id) MATCH SIMPLE")
        ' ON DELETE SET NULL keeps the journal rows when an OR is deleted and clears their or_id.
        sSQL.AppendLine("ON UPDATE CASCADE ON DELETE SET NULL;")

        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' One row per priority entry for a division, with one flag for each weekday. The rows are
        ' deleted when the division is.
        sSQL.AppendLine("CREATE TABLE tsf_prioritedivision")
        sSQL.AppendLine("(")
        sSQL.AppendLine("prioritedivision_id numeric NOT NULL, -- Identifiant")
        sSQL.AppendLine("division_id numeric NOT NULL, -- Identifiant division")
        ' The seven day flags are NOT NULL with no default, so every insert has to give all seven.
        sSQL.AppendLine("priorite_lundi boolean NOT NULL, -- Priorité active / inactive le lundi")
        sSQL.AppendLine("priorite_mardi boolean NOT NULL, -- Priorité active / inactive le mardi")
        sSQL.AppendLine("priorite_mercredi boolean NOT NULL, -- Priorité active / inactive le mercredi")
        sSQL.AppendLine("priorite_jeudi boolean NOT NULL, -- Priorité active / inactive le jeudi")
        sSQL.AppendLine("priorite_vendredi boolean NOT NULL, -- Priorité active / inactive le vendredi")
        sSQL.AppendLine("priorite_samedi boolean NOT NULL, -- Priorité active / inactive le samedi")
        sSQL.AppendLine("priorite_dimanche boolean NOT NULL, -- Priorité active / inactive le dimanche")
        sSQL.AppendLine("CONSTRAINT pk_tsf_prioritedivision PRIMARY KEY (prioritedivision_id),")
        sSQL.AppendLine("CONSTRAINT fk_tsf_prio_a_pour_div_tsf_div FOREIGN KEY (division_id)")
        sSQL.AppendLine("    REFERENCES tsf_division (division_id) MATCH SIMPLE")
        sSQL.AppendLine("    ON UPDATE CASCADE ON DELETE CASCADE")
        sSQL.AppendLine(")")
        sSQL.AppendLine("WITHOUT OIDS;")
        sSQL.AppendLine("ALTER TABLE tsf_prioritedivision")
        sSQL.AppendLine("  OWNER TO postgres;")
        sSQL.AppendLine("COMMENT ON TABLE tsf_prioritedivision")
        sSQL.AppendLine("  IS 'Analyse OK';")
        sSQL.AppendLine("COMMENT ON COLUMN tsf_prioritedivision.prioritedivision_id IS 'Identifiant';")
        sSQL.AppendLine("COMMENT ON COLUMN tsf_prioritedivision.division_id IS 'Identifiant division';")
        sSQL.AppendLine("COMMENT ON COLUMN tsf_prioritedivision.priorite_lundi IS 'Priorité active / inactive le lundi';")
        sSQL.AppendLine("COMMENT ON COLUMN tsf_prioritedivision.priorite_mardi IS 'Priorité active / inactive le mardi';")
        sSQL.AppendLine("COMMENT ON COLUMN tsf_prioritedivision.priorite_mercredi IS 'Priorité active / inactive le mercredi';")
        sSQL.AppendLine("COMMENT ON COLUMN tsf_prioritedivision.priorite_jeudi IS 'Priorité active / inactive le jeudi';")
        sSQL.AppendLine("COMMENT ON COLUMN tsf_prioritedivision.priorite_vendredi IS 'Priorité active / inactive le vendredi';")
        sSQL.AppendLine("COMMENT ON COLUMN tsf_prioritedivision.priorite_samedi IS 'Priorité active / inactive le samedi';")
        sSQL.AppendLine("COMMENT ON COLUMN tsf_prioritedivision.priorite_dimanche IS 'Priorité active / inactive le dimanche';")
        sSQL.AppendLine("CREATE INDEX tsf_prioritedivision_fk")
        sSQL.AppendLine("  ON tsf_prioritedivision")
        sSQL.AppendLine("        Using btree")
        sSQL.AppendLine("  (division_id);")

        ' The table definition is sent through ExecuteUpdate rather than ExecuteCommand. Its
        ' Boolean result is checked in the same way.
        If Not BDD.ExecuteUpdate(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' Row trigger function that stamps a journal row with its bareme label and widens the date
        ' range kept for that label in TSF_HistoBareme.
        sSQL.AppendLine("CREATE OR REPLACE FUNCTION mettre_et_historiser_bareme_journal()")
        sSQL.AppendLine("  RETURNS trigger AS")
        sSQL.AppendLine("$BODY$")
        sSQL.AppendLine("DECLARE")
        sSQL.AppendLine("bHistoriserBareme boolean;")
        sSQL.AppendLine("HistoBareme RECORD;")
        sSQL.AppendLine("sBaremeLib varchar;")
        sSQL.AppendLine("BEGIN")
        sSQL.AppendLine("")
        sSQL.AppendLine("     -- NEW correspond à la ligne qui vient d'être créé/modifiée")
        ' Rows without a host are returned unchanged: no label is set and no history is touched.
        sSQL.AppendLine("     IF NEW.Hote_Id IS Null THEN")
        sSQL.AppendLine("          RETURN NEW ;")
        sSQL.AppendLine("     END IF;")
        sSQL.AppendLine("")
        ' Only acte codes 1006 and 1008 are candidates for labelling. Any other code goes straight
        ' to RETURN NEW.
        sSQL.AppendLine("     bHistoriserBareme := CASE NEW.Journal_Acte")
        sSQL.AppendLine("          WHEN 1006 THEN True")
        sSQL.AppendLine("          WHEN 1008 THEN True")
        sSQL.AppendLine("          ELSE False")
        sSQL.AppendLine("          END;")
        sSQL.AppendLine("")
        sSQL.AppendLine("     IF bHistoriserBareme THEN")
        sSQL.AppendLine("")
        ' On UPDATE, the label is recomputed only when BFM_Id and Or_Id keep the same NULL or
        ' non-NULL state. An INSERT skips these checks.
        sSQL.AppendLine("          IF TG_OP = 'UPDATE' THEN")
        sSQL.AppendLine("")
        sSQL.AppendLine("               -- Dans le cas d'une cloture ou decloture, on ne doit pas modifier les tranches des passages")
        sSQL.AppendLine("               IF NEW.BFM_Id IS NULL THEN")
        ' For example, an UPDATE that sets BFM_Id from NULL to a value sees NEW not null and OLD
        ' null, so the flag becomes false and the row keeps its old label.
        sSQL.AppendLine("                    bHistoriserBareme := (OLD.BFM_Id IS NULL);")
        sSQL.AppendLine("               ELSE")
        sSQL.AppendLine("                    bHistoriserBareme := (OLD.BFM_Id IS NOT NULL);")
        sSQL.AppendLine("               END IF; ")
        sSQL.AppendLine("")
        sSQL.AppendLine("               IF bHistoriserBareme THEN")
        sSQL.AppendLine("")
        ' The same rule applies to Or_Id. An update that attaches or detaches an OR, including the
        ' SET NULL cascade when an OR is deleted, does not relabel the row.
        sSQL.AppendLine("                    IF NEW.Or_Id IS NULL THEN")
        sSQL.AppendLine("                         bHistoriserBareme := (OLD.Or_Id IS NULL);")
        sSQL.AppendLine("                    ELSE")
        sSQL.AppendLine("                         bHistoriserBareme := (OLD.Or_Id IS NOT NULL);")
        sSQL.AppendLine("                    END IF;")
        sSQL.AppendLine("")
        sSQL.AppendLine("               END IF;")
        sSQL.AppendLine("")
        sSQL.AppendLine("          END IF;")
        sSQL.AppendLine("")
        sSQL.AppendLine("     END IF;")
        sSQL.AppendLine("")
        sSQL.AppendLine("     IF bHistoriserBareme THEN")
        sSQL.AppendLine("")
        ' The label comes from getlibtranchebaremelaplusbasse for the row's host.
        sSQL.AppendLine("          sBaremeLib := getlibtranchebaremelaplusbasse(NEW.Hote_Id);")
        sSQL.AppendLine("")
        ' When no label is found, the row is returned untouched and TSF_HistoBareme is left as it
        ' is.
        sSQL.AppendLine("          IF sBaremeLib IS Null THEN")
        sSQL.AppendLine("               RETURN NEW;")
        sSQL.AppendLine("          END IF;")
        sSQL.AppendLine("")
        sSQL.AppendLine("          -- Mettre cette valeur dans la nouvelle ligne du journal")
        ' Assigning to NEW changes the stored row only when the trigger is a BEFORE row trigger.
        sSQL.AppendLine("          NEW.Bareme_Lib = sBaremeLib;")
        sSQL.AppendLine("")
        sSQL.AppendLine("          -- Ajouter ou modifier la table TSF_HistoBareme qui stocke les premiere et derniere utilisation de ce bareme")
        ' The history row is looked up by label. FOUND tells the next IF whether a row came back.
        sSQL.AppendLine("          SELECT HistoBareme_Id, HistoBareme_Lib, HistoBareme_Debut, HistoBareme_Fin INTO HistoBareme")
        sSQL.AppendLine("          FROM TSF_HistoBareme")
        sSQL.AppendLine("          WHERE HistoBareme_Lib = sBaremeLib;")
        sSQL.AppendLine("")
        sSQL.AppendLine("          IF NOT FOUND THEN")
        sSQL.AppendLine("              -- Ce bareme n'est pas dans la table TSF_HistoBareme donc on le rajoute")
        ' The first use of a label creates a history row whose start and end are both the day of
        ' the action.
        sSQL.AppendLine("              INSERT INTO TSF_HistoBareme (HistoBareme_Id, HistoBareme_Lib, HistoBareme_Debut, HistoBareme_Fin)")
        sSQL.AppendLine("                  VALUES (NextId('TSF_HistoBareme'), sBaremeLib, DATE(NEW.Journal_Date_Heure_Action), DATE(NEW.Journal_Date_Heure_Action));")
        sSQL.AppendLine("")
        sSQL.AppendLine("          ELSE")
        sSQL.AppendLine("              -- Si la date action est inferieure a la date debut alors on la met a jour")
        ' The range only ever widens. For example, a stored range of day 10 to day 20 with an
        ' action on day 5 becomes day 5 to day 20.
        sSQL.AppendLine("              IF DATE(NEW.Journal_Date_Heure_Action) < HistoBareme.HistoBareme_Debut THEN")
        sSQL.AppendLine("                  UPDATE TSF_HistoBareme SET HistoBareme_Debut = DATE(NEW.Journal_Date_Heure_Action) WHERE HistoBareme_Id = HistoBareme.HistoBareme_Id;")
        sSQL.AppendLine("              END IF;")
        sSQL.AppendLine("")
        sSQL.AppendLine("              -- Si la date action est superieure a la date fin alors on la met a jour")
        ' Likewise, an action on day 25 moves the end to day 25. An action inside the range
        ' changes nothing.
        sSQL.AppendLine("              IF DATE(NEW.Journal_Date_Heure_Action) > HistoBareme.HistoBareme_Fin THEN")
        sSQL.AppendLine("                  UPDATE TSF_HistoBareme SET HistoBareme_Fin = DATE(NEW.Journal_Date_Heure_Action) WHERE HistoBareme_Id = HistoBareme.HistoBareme_Id;")
        sSQL.AppendLine("              END IF;")
        sSQL.AppendLine("")
        sSQL.AppendLine("          END IF;")
        sSQL.AppendLine("")
        sSQL.AppendLine("     END IF;")
        sSQL.AppendLine("     RETURN NEW ;")
        sSQL.AppendLine("END ;")
        sSQL.AppendLine(" $BODY$")
        sSQL.AppendLine("  LANGUAGE plpgsql VOLATILE;")
        sSQL.AppendLine("ALTER FUNCTION mettre_et_historiser_bareme_journal()")
        sSQL.AppendLine("  OWNER TO postgres;")


        ' The function body is only parsed when the function is created. Its references to Or_Id
        ' and Bareme_Lib are resolved when the trigger runs.
        If Not BDD.ExecuteCommand(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' Mise à jour du paramètre dans la table ZZZ_Parametre
        sSQL.AppendLine("UPDATE ZZZ_Parametre")
        ' The stored version becomes '55' inside the same transaction as the schema changes, so it
        ' is only recorded if the commit below succeeds.
        sSQL.AppendLine(" SET Parametre_Valeur = '55'")
        sSQL.AppendLine(" WHERE Parametre_Nom = 'VersionBDD';")

        If Not BDD.ExecuteUpdate(sSQL.ToString(), False) Then
            Return False
        End If

        sSQL.Remove(0, sSQL.Length)

        ' The commit happens only after every batch and the version stamp have succeeded. All the
        ' changes become visible together.
        If Not BDD.CommitTransaction() Then
            Return False
        End If

        ' Closing is also checked, so a close failure makes the method return False even though
        ' the commit already went through.
        If Not BDD.Close() Then
            Return False
        End If


        ' True is reached only after the open, the transaction start, every batch, the commit and
        ' the close have each reported success.
        Return True

    End Function


End Class
