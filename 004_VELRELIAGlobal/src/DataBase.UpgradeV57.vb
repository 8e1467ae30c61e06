' Upgrades the database schema and reference data to version 57 inside one transaction. UpgradeV57
' opens the connection through BDD and starts a transaction. It then builds SQL batches in a
' single StringBuilder, sends each batch with BDD.ExecuteCommand and empties the buffer before the
' next one. Between batches it calls helper routines on BaguetteMagique, Data and Journal. The
' order of steps matters: columns are created before they are filled or constrained, tables exist
' before foreign keys point at them, and a function exists before a CHECK constraint calls it. The
' method returns False at the first step that fails, and it reaches the commit and writes
' 'VersionBDD' = '57' only when every step before has succeeded.
Imports System.Text

Partial Public Class DataBase

#Region "UpgradeV57"

    ' ***********************************************
    ' Base de données actualisée vers la v57          '
    ' ***********************************************

    Private Shared Function UpgradeV57() As Boolean
        ' One buffer is shared by every step. Each batch may hold several semicolon-separated
        ' statements and is sent as one command string, then cleared with Remove(0, Length) so
        ' that statements are never sent twice.
        Dim Sql As New StringBuilder

        ' Ouvrir la BDD
        If Not BDD.Open() Then
            ' No transaction exists yet at this point, so nothing has been changed when opening
            ' fails.
            Return False
        End If

        ' Demarrer une transaction
        If Not BDD.BeginTransaction() Then
            ' The connection is closed here because no statement has run yet, so there is nothing
            ' to undo.
            BDD.Close()
            Return False
        End If

        ' ****************************************************************************************************************************************************************************************'
        ' Suppression de la disquette des moyens de paiement et remplacement par le fichier pour les lignes créées par défaut TSC_MoyPaiement  '
        ' ****************************************************************************************************************************************************************************************'

        ' compte - les comptes de recette c'est la copie du -1 on change le Moyen de paiement en 'Fichier' au lieu de 'Disquette' et 
        ' les libelles des moyens de paiement dans les journx et tout ça (update sur TSC_MoyPaiement et TSC_Compte qui contiennent la table de libellés)

        Sql.AppendLine("UPDATE TSC_MoyPaiement SET MoyPaiement_Lib = REPLACE(MoyPaiement_Lib, 'Disquette', 'Fichier') WHERE MoyPaiement_Lib ILIKE 'Disquette%' AND Compte_Id = -1;")
        ' Both updates touch only the rows with Compte_Id = -1 whose label starts with 'Disquette'
        ' (ILIKE ignores case). REPLACE swaps the word inside the label, so 'Disquette CB' becomes
        ' 'Fichier CB'.
        Sql.AppendLine("UPDATE TSC_Compte      SET Compte_Lib      = REPLACE(Compte_Lib     , 'Disquette', 'Fichier') WHERE Compte_Lib      ILIKE 'Disquette%' AND Compte_Id = -1;")

        ' Every batch follows the same pattern: a failed execution returns False at once, so the
        ' commit further down is never reached.
        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        ' The buffer is emptied so that the next batch does not resend the label updates.
        Sql.Remove(0, Sql.Length)

        '1 Modifier la table ZZZ_PC, on retrouve les modifications nécessaires pour la gestion du KioskMode (ajouter la colonne PC_MiniKiosk)
        Sql.AppendLine("ALTER TABLE zzz_pc ADD COLUMN pc_minikiosk boolean;")
        ' The column is first added as nullable and every existing row is set to false. Adding it
        ' as NOT NULL with no default would fail on a table that already has rows.
        Sql.AppendLine("UPDATE zzz_pc set pc_minikiosk = false;")
        Sql.AppendLine("ALTER TABLE zzz_pc ALTER COLUMN pc_minikiosk SET NOT NULL;")
        ' With this default, later inserts that omit pc_minikiosk still satisfy the NOT NULL rule.
        Sql.AppendLine("ALTER TABLE zzz_pc ALTER COLUMN pc_minikiosk SET DEFAULT false;")
        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        '2 Création d’une nouvelle table : WEB_KIOSKCONFIG (portant la configuration du KioskMode par borne kiosk)
        Sql.AppendLine("CREATE TABLE web_kioskconfig")
        Sql.AppendLine("(")
        ' The primary key is kioskconfig_id, not borne_id, so one borne may have several
        ' configuration rows. Deleting a borne deletes its rows through CASCADE, while deleting a
        ' user only sets user_id to null.
        Sql.AppendLine("kioskconfig_id numeric NOT NULL, -- Identifiant configuration kiosk")
        Sql.AppendLine("kioskconfig_reservborne smallint,")
        Sql.AppendLine("kioskconfig_reservflash boolean NOT NULL DEFAULT false,")
        Sql.AppendLine("kioskconfig_reservflashdebut time without time zone,")
        Sql.AppendLine("kioskconfig_reservflashfin time without time zone,")
        Sql.AppendLine("borne_id numeric NOT NULL, -- Configuration pour la borne kiosk")
        Sql.AppendLine("user_id numeric, -- Utilisateur associé")
        Sql.AppendLine("kioskconfig_ip character varying(40), -- Ip associée")
        Sql.AppendLine("CONSTRAINT web_kioskconfig_pkey PRIMARY KEY (kioskconfig_id),")
        Sql.AppendLine("CONSTRAINT kioskconfig_borne_fk FOREIGN KEY (borne_id)")
        Sql.AppendLine("REFERENCES tsf_borne (borne_id) MATCH SIMPLE")
        Sql.AppendLine("ON UPDATE CASCADE ON DELETE CASCADE,")
        Sql.AppendLine("CONSTRAINT kioskconfig_user_fk FOREIGN KEY (user_id)")
        Sql.AppendLine("REFERENCES tsf_user (user_id) MATCH SIMPLE")
        Sql.AppendLine("ON UPDATE CASCADE ON DELETE SET NULL")
        Sql.AppendLine(")")
        ' WITHOUT OIDS creates the table without hidden row object identifiers, in the same way as
        ' the other tables created by this upgrade.
        Sql.AppendLine("WITHOUT OIDS;")
        Sql.AppendLine("ALTER TABLE web_kioskconfig")
        Sql.AppendLine("OWNER TO postgres;")
        Sql.AppendLine("COMMENT ON TABLE web_kioskconfig")
        Sql.AppendLine("IS 'Configuration du kiosk';")
        Sql.AppendLine("COMMENT ON COLUMN web_kioskconfig.kioskconfig_id IS 'Identifiant configuration kiosk';")
        Sql.AppendLine("COMMENT ON COLUMN web_kioskconfig.borne_id IS 'Configuration pour la borne kiosk';")
        Sql.AppendLine("COMMENT ON COLUMN web_kioskconfig.user_id IS 'Utilisateur associé';")
        Sql.AppendLine("COMMENT ON COLUMN web_kioskconfig.kioskconfig_ip IS 'Ip associée';")
        ' The referencing columns are indexed because the database does not index them
        ' automatically. Without these indexes, cascades from tsf_borne and tsf_user would scan
        ' the whole table.
        Sql.AppendLine("CREATE INDEX fki_kioskconfig_borne_fk")
        Sql.AppendLine("ON web_kioskconfig")
        Sql.AppendLine("Using btree (borne_id);")
        Sql.AppendLine("CREATE INDEX fki_kioskconfig_user_fk")
        Sql.AppendLine("ON web_kioskconfig")
        Sql.AppendLine("Using btree (user_id);")

        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        '3 Création d’une nouvelle table : KSK_MONNAYEURCONFIG (portant la configuration du monnayeur pour le kiosk)
        Sql.AppendLine("CREATE TABLE ksk_monnayeurconfig")
        Sql.AppendLine("(")
        ' The primary key of this table is borne_id, not monnayeurconfig_id, so each borne has at
        ' most one coin-changer configuration. A second row for the same borne is rejected, even
        ' with a different monnayeurconfig_id.
        Sql.AppendLine("monnayeurconfig_id numeric NOT NULL, -- Identifiant")
        Sql.AppendLine("borne_id numeric NOT NULL,")
        Sql.AppendLine("monnayeurconfig_fondcaisse integer NOT NULL DEFAULT 0, -- Montant du fond de caisse")
        ' retourmnt is read according to retourtype. For example, retourtype 0 with retourmnt 500
        ' gives a fixed amount of 500, and retourtype 1 with retourmnt 20 gives 20 percent of the
        ' changer total.
        Sql.AppendLine("monnayeurconfig_retourtype smallint NOT NULL DEFAULT 0, -- Montant (0) ou pourcentage (1) du monnayeur du retour max. de monnaie")
        Sql.AppendLine("monnayeurconfig_retourmnt integer NOT NULL DEFAULT 0, -- Montant fixe ou pourcentage du total monnayeur du retour de monnaie possible")
        Sql.AppendLine("CONSTRAINT ksk_monnayeurconfig_pkey PRIMARY KEY (borne_id),")
        Sql.AppendLine("CONSTRAINT ksk_monnayeurconfig_borne_id_fkey FOREIGN KEY (borne_id)")
        Sql.AppendLine("REFERENCES tsf_borne (borne_id) MATCH SIMPLE")
        Sql.AppendLine("ON UPDATE CASCADE ON DELETE CASCADE")
        Sql.AppendLine(")")
        Sql.AppendLine("WITHOUT OIDS;")
        Sql.AppendLine("ALTER TABLE ksk_monnayeurconfig")
        Sql.AppendLine("OWNER TO postgres;")
        Sql.AppendLine("COMMENT ON COLUMN ksk_monnayeurconfig.monnayeurconfig_id IS 'Identifiant';")
        Sql.AppendLine("COMMENT ON COLUMN ksk_monnayeurconfig.monnayeurconfig_fondcaisse IS 'Montant du fond de caisse';")
        Sql.AppendLine("COMMENT ON COLUMN ksk_monnayeurconfig.monnayeurconfig_retourtype IS 'Montant (0) ou pourcentage (1) du monnayeur du retour max. de monnaie';")
        Sql.AppendLine("COMMENT ON COLUMN ksk_monnayeurconfig.monnayeurconfig_retourmnt IS 'Montant fixe ou pourcentage du total monnayeur du retour de monnaie possible';")

        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        '4 Modifier la table TSF_BORNE (on y retrouve simplement l’ip associée)
        Sql.AppendLine("ALTER TABLE tsf_borne ADD COLUMN borne_ipaddress character varying(40);")
        ' The new column stays nullable, so existing bornes keep a null address until it is set.
        Sql.AppendLine("COMMENT ON COLUMN tsf_borne.borne_ipaddress IS 'Ip associée à la borne';")

        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        '5 Mise à jour de ACC_Lecteur avec Appli_Id=6 et copie des données de Acc_Lecteur dans TSF_Borne
        '5.1 Ajout de la colonne Borne_Id à la table ACC_Lecteur
        Sql.AppendLine("ALTER TABLE acc_lecteur ADD COLUMN borne_id numeric;")
        ' borne_id is added as nullable because existing readers have no borne yet. It becomes NOT
        ' NULL only after step 5.4 has linked every reader.
        Sql.AppendLine("COMMENT ON COLUMN acc_lecteur.borne_id IS 'Identifiant de borne';")

        '5.2 Création de la clé étrangère sur la colonne Borne_Id avec la clé primaire de la table TSF_Borne
        Sql.AppendLine("ALTER TABLE acc_lecteur")
        ' With ON DELETE CASCADE, deleting a borne also deletes the reader rows linked to it.
        Sql.AppendLine("ADD CONSTRAINT fk_borne FOREIGN KEY (borne_id)")
        Sql.AppendLine("REFERENCES tsf_borne (borne_id) MATCH SIMPLE")
        Sql.AppendLine("ON UPDATE CASCADE ON DELETE CASCADE;")

        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        '5.3 Création d'une ligne dans la table TSF_Borne pour chaque ligne de la table ACC_Lecteur
        Sql.AppendLine("INSERT INTO TSF_Borne")
        Sql.AppendLine("(Borne_Id, Borne_Lib, Borne_Num, Appli_id)")
        ' The INSERT creates one TSF_Borne row per ACC_Lecteur row and calls NextId('TSF_Borne')
        ' once for each of them. The label is taken from Lecteur_Lib, the number from
        ' Lecteur_Adr_Pic, and Appli_id is set to the literal 6. For example, 3 readers give 3 new
        ' bornes with 3 new ids.
        Sql.AppendLine("SELECT NextId('TSF_Borne'), Lecteur_Lib, Lecteur_Adr_Pic, " & 6 & " FROM ACC_Lecteur")

        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        '5.4 Affecter à l'identifiant de chaque ligne de la table TSF_Borne à la colonne Borne_Id de la table ACC_Lecteur
        Sql.AppendLine("UPDATE ACC_Lecteur SET Borne_Id = borne.Borne_Id")
        Sql.AppendLine("FROM TSF_Borne borne")
        ' Readers are matched to bornes by number, and only bornes with Appli_Id 6 are considered,
        ' so a borne of another application with the same number is never linked. When several
        ' such bornes share a number, UPDATE ... FROM picks a single one of them for each reader.
        Sql.AppendLine("WHERE Acc_Lecteur.lecteur_adr_pic = borne.Borne_Num AND Appli_Id = " & 6 & ";")
        ' This line requires every reader to have found a borne. If any borne_id is still null,
        ' the statement fails, the batch returns False and the upgrade stops.
        Sql.AppendLine("ALTER TABLE acc_lecteur ALTER COLUMN borne_id SET NOT NULL;")

        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        '6 Ajout ligne ZZZ_PARAMETRE (Clé : AfficheSolde Valeur : argent)
        Sql.AppendLine("INSERT INTO ZZZ_Parametre")
        ' A single parameter row is added with the name 'AfficheSolde' and the value 'argent'.
        Sql.AppendLine(" (Parametre_Nom, Parametre_Valeur) ")
        Sql.AppendLine(" VALUES ( ")
        Sql.AppendLine(" 'AfficheSolde', ")
        Sql.AppendLine(" 'argent') ")

        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        '7 Ajout des colonnes pour gérer la ressource caisse dans la table TSF_Borne
        If Not BaguetteMagique.Corriger__TSF_Borne() Then
            Return False
        End If

        '8 Ajout de la colonne pour la borne de réservation MySodexo dans la table cft_config
        Sql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_clientid_sol integer;")
        ' The three columns are nullable and have no default, so existing configuration rows hold
        ' null until they are written.
        Sql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_clientkey_sol character varying(50);")
        Sql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_borne_mysodexo smallint;")

        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)
        ' This call has to come after the batch above has been executed and cleared, because it
        ' works on the columns that batch has just created.
        If Not Data.V57_RemplirClientIdClientKeyBorneMySodexoSol() Then
            Return False
        End If

        '9 Ajout de la colonne config_limite_precommande dans la table cft_config
        Sql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_limite_precommande boolean NOT NULL DEFAULT false;")
        ' This batch is not sent right away. Steps 9 to 17 and the web_usershortcut table are all
        ' accumulated and sent as one command further down. Columns declared NOT NULL DEFAULT
        ' false can be added in a single statement because the default fills the existing rows.
        Sql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_bouton_auto boolean NOT NULL DEFAULT false;")
        Sql.AppendLine("ALTER TABLE cft_config")
        Sql.AppendLine("OWNER TO postgres;")
        Sql.AppendLine("COMMENT ON TABLE cft_config")
        Sql.AppendLine("IS 'Configuration de la cafétéria';")
        Sql.AppendLine("COMMENT ON COLUMN cft_config.config_clientid_sol IS 'Identifiant client SOL';")
        Sql.AppendLine("COMMENT ON COLUMN cft_config.config_clientkey_sol IS 'Clé client SOL';")
        Sql.AppendLine("COMMENT ON COLUMN cft_config.config_borne_mysodexo IS 'Borne de réservation MySodexo';")
        Sql.AppendLine("COMMENT ON COLUMN cft_config.config_limite_precommande IS 'Doit-on stopper les précommandes sur une article lorsque sa quantité maximum précommandable est atteinte sur une journée ?';")
        ' The doubled quote in l''import is how an apostrophe is written inside an SQL string
        ' literal.
        Sql.AppendLine("COMMENT ON COLUMN cft_config.config_bouton_auto IS 'Les boutons des caisses doivent-ils être disposés automatiquement suite à l''import SOL?';")

        '10 Création d’une nouvelle table : cft_articledisponibilite
        Sql.AppendLine("CREATE TABLE cft_articledisponibilite")
        Sql.AppendLine("(")
        ' Each row gives the maximum quantity of one article that can be ordered ahead at one till
        ' on one day.
        Sql.AppendLine("articledisponibilite_id numeric NOT NULL,")
        Sql.AppendLine("article_id numeric NOT NULL,")
        Sql.AppendLine("caisse_id numeric NOT NULL,")
        Sql.AppendLine("articledisponibilite_jour date NOT NULL,")
        Sql.AppendLine("articledisponibilite_qte_maxi smallint NOT NULL,")
        Sql.AppendLine("CONSTRAINT cft_articledisponibilite_pkey PRIMARY KEY (articledisponibilite_id),")
        Sql.AppendLine("CONSTRAINT cft_articledisponibilite_article_id_fkey FOREIGN KEY (article_id)")
        Sql.AppendLine("REFERENCES cft_article (article_id) MATCH SIMPLE")
        Sql.AppendLine("ON UPDATE CASCADE ON DELETE CASCADE,")
        Sql.AppendLine("CONSTRAINT cft_articledisponibilite_caisse_id_fkey FOREIGN KEY (caisse_id)")
        Sql.AppendLine("REFERENCES cft_caisse (caisse_id) MATCH SIMPLE")
        Sql.AppendLine("ON UPDATE CASCADE ON DELETE CASCADE")
        Sql.AppendLine(")")
        Sql.AppendLine("WITHOUT OIDS;")
        Sql.AppendLine("ALTER TABLE cft_articledisponibilite")
        Sql.AppendLine("OWNER TO postgres;")
        Sql.AppendLine("COMMENT ON COLUMN cft_articledisponibilite.articledisponibilite_id IS 'Identifiant';")
        Sql.AppendLine("COMMENT ON COLUMN cft_articledisponibilite.article_id IS 'Identifiant article';")
        Sql.AppendLine("COMMENT ON COLUMN cft_articledisponibilite.caisse_id IS 'Identifiant de la caisse';")
        Sql.AppendLine("COMMENT ON COLUMN cft_articledisponibilite.articledisponibilite_jour IS 'Jour où définir le nombre max précommandable';")
        Sql.AppendLine("COMMENT ON COLUMN cft_articledisponibilite.articledisponibilite_qte_maxi IS 'Quantité de produit maximum commandable pour cette journée';")

        '11 Création d’un index unique : 
        Sql.AppendLine(" CREATE UNIQUE INDEX cft_articledisponibilite_pk")
        Sql.AppendLine("  ON cft_articledisponibilite")
        Sql.AppendLine(" Using btree")
        Sql.AppendLine(" (article_id, caisse_id, articledisponibilite_jour);")
        '12 Création d’un index non unique :
        Sql.AppendLine(" CREATE INDEX cft_articledisponibilite_article_id_fk")
        Sql.AppendLine(" ON cft_articledisponibilite")
        Sql.AppendLine(" Using btree")
        Sql.AppendLine(" (article_id);")
        '13 Création d’un index non unique :
        Sql.AppendLine(" CREATE INDEX cft_articledisponibilite_caisse_id_fk")
        Sql.AppendLine(" ON cft_articledisponibilite")
        Sql.AppendLine(" Using btree")
        Sql.AppendLine(" (caisse_id);")
        '14 Création d’un index non unique :
        Sql.AppendLine(" CREATE INDEX cft_articledisponibilite_jour_fk")
        Sql.AppendLine(" ON cft_articledisponibilite")
        Sql.AppendLine(" Using btree")
        Sql.AppendLine(" (articledisponibilite_jour);")

        '15 Suppression de la colonne : config_tag dans la table cft_config
        Sql.AppendLine("ALTER TABLE cft_config DROP COLUMN config_tag;")

        '16 Création d’une nouvelle table : SOL_ZONERESTAURATION
        Sql.AppendLine("CREATE TABLE sol_zonerestauration")
        Sql.AppendLine("(")
        ' zonerestauration_id carries an identifier supplied from outside, as its column comment
        ' states, so it is not generated with NextId. caisse_id may be null, and deleting a till
        ' deletes the zones linked to it.
        Sql.AppendLine("zonerestauration_id numeric NOT NULL,")
        Sql.AppendLine("zonerestauration_lib character varying(20) NOT NULL,")
        Sql.AppendLine("caisse_id numeric,")
        Sql.AppendLine("CONSTRAINT sol_zonerestauration_pkey PRIMARY KEY (zonerestauration_id),")
        Sql.AppendLine("CONSTRAINT sol_zonerestauration_caisse_id_fkey FOREIGN KEY (caisse_id)")
        Sql.AppendLine("REFERENCES cft_caisse (caisse_id) MATCH SIMPLE")
        Sql.AppendLine("ON UPDATE CASCADE ON DELETE CASCADE")

        Sql.AppendLine(")")
        Sql.AppendLine("WITHOUT OIDS;")
        Sql.AppendLine("ALTER TABLE sol_zonerestauration")
        Sql.AppendLine("OWNER TO postgres;")
        Sql.AppendLine("COMMENT ON COLUMN sol_zonerestauration.zonerestauration_id IS 'Identifiant interne provenant de SOL (zrid)';")
        Sql.AppendLine("COMMENT ON COLUMN sol_zonerestauration.caisse_id IS 'Identifiant caisse TurboSelf';")

        '16 Création d’un index sur la colonne Caisse_Id de sol_zonerestauration
        Sql.AppendLine(" CREATE INDEX sol_zonerestauration_caisse_id_fk")
        Sql.AppendLine(" ON sol_zonerestauration")
        Sql.AppendLine(" Using btree")
        Sql.AppendLine(" (caisse_id);")


        '17 Création d’une fonction qui retournera true ou false selon la présence de la borne à Appli_Id = 3 
        Sql.AppendLine(" CREATE OR REPLACE FUNCTION isbornecafeteria( int ) RETURNS boolean AS " & vbNewLine)
        ' The function is dollar-quoted with $BODY$, so its body needs no escaped quotes. The
        ' extra vbNewLine appended to each line only adds blank lines inside the function text.
        Sql.AppendLine(" $BODY$DECLARE " & vbNewLine)
        Sql.AppendLine(" " & vbTab & "bBorneCafeteria boolean; " & vbNewLine)
        Sql.AppendLine(" " & vbTab & "BEGIN " & vbNewLine)
        ' EXISTS always gives true or false, so the function returns true exactly when a Tsf_Borne
        ' row has Borne_Num equal to the argument and Appli_Id 3, and false otherwise. It never
        ' returns null.
        Sql.AppendLine(" " & vbTab & "SELECT exists ( " & vbNewLine)
        Sql.AppendLine(" " & vbTab & "   Select 1 " & vbNewLine)
        Sql.AppendLine(" " & vbTab & "FROM Tsf_Borne " & vbNewLine)
        Sql.AppendLine(" " & vbTab & "  WHERE Borne_Num   = $1 " & vbNewLine)
        Sql.AppendLine(" " & vbTab & "  AND Appli_Id = 3 " & vbNewLine)
        Sql.AppendLine(" " & vbTab & ") INTO bBorneCafeteria; " & vbNewLine)
        Sql.AppendLine(" " & vbTab & "RETURN bBorneCafeteria; " & vbNewLine)
        Sql.AppendLine(" " & vbTab & "END; " & vbNewLine)
        Sql.AppendLine(" " & vbTab & "$BODY$ " & vbNewLine)
        ' VOLATILE makes the database evaluate the function again on every call, because the
        ' result depends on the current contents of Tsf_Borne.
        Sql.AppendLine(" " & vbTab & "LANGUAGE 'plpgsql' VOLATILE; ")

        ' user_id is nullable, and its foreign key uses NO ACTION. As a result, deleting a user
        ' who still has shortcuts is refused until those shortcuts are removed.
        Sql.AppendLine("CREATE TABLE web_usershortcut" & vbNewLine)
        Sql.AppendLine("(" & vbNewLine)
        Sql.AppendLine("user_id numeric," & vbNewLine)
        Sql.AppendLine("usershortcut_id numeric NOT NULL," & vbNewLine)
        Sql.AppendLine("usershortcut_name text," & vbNewLine)
        Sql.AppendLine("usershortcut_url text," & vbNewLine)
        Sql.AppendLine("CONSTRAINT pk_web_usershortcut PRIMARY KEY (usershortcut_id)," & vbNewLine)
        Sql.AppendLine("CONSTRAINT fk_web_usershortcut FOREIGN KEY (user_id)" & vbNewLine)
        Sql.AppendLine("    REFERENCES tsf_user (user_id) MATCH SIMPLE" & vbNewLine)
        Sql.AppendLine("    ON UPDATE NO ACTION ON DELETE NO ACTION" & vbNewLine)
        Sql.AppendLine(")" & vbNewLine)
        Sql.AppendLine("WITHOUT OIDS;")
        Sql.AppendLine("ALTER TABLE web_usershortcut" & vbNewLine)
        Sql.AppendLine("  OWNER TO postgres;" & vbNewLine)
        Sql.AppendLine("COMMENT ON COLUMN web_usershortcut.usershortcut_name IS 'Nom du raccourci';")
        Sql.AppendLine("COMMENT ON COLUMN web_usershortcut.usershortcut_url IS 'URL';")
        Sql.AppendLine("CREATE INDEX fki_web_usershortcut" & vbNewLine)
        Sql.AppendLine("  ON web_usershortcut" & vbNewLine)
        Sql.AppendLine("        Using btree" & vbNewLine)
        Sql.AppendLine("  (user_id);" & vbNewLine)

        ' This single execution sends the whole accumulated batch: the cft_config columns and
        ' comments, cft_articledisponibilite with its indexes, the drop of config_tag,
        ' sol_zonerestauration, isbornecafeteria and web_usershortcut.
        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)
        ' This call runs after isbornecafeteria exists and before the CHECK constraint is added.
        ' Adding the constraint checks every existing cft_caisse row, so a till whose caisse_num
        ' has no borne with Appli_Id 3 makes the next batch fail.
        BaguetteMagique.Synchronize__TSF_Borne_CFT_Caisse()
        '17 Ajout d’une contrainte sur la table cft_caisse : CHK_BORNE_CAFETERIA  
        Sql.AppendLine("ALTER TABLE cft_caisse ADD CONSTRAINT chk_borne_cafeteria CHECK (isbornecafeteria(caisse_num));")

        '18 Ajout d'une colonne à la table cft_precommande : Precommande_Num
        Sql.AppendLine("ALTER TABLE cft_precommande ADD COLUMN precommande_num numeric NOT NULL default 0;")

        ' precommande_num is NOT NULL with a default of 0, so every existing pre-order gets 0
        ' while the column is being added.
        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)
        ''2 Ajout des tables web_selection et web_selectionhote sur la 0077_V57
        Sql.AppendLine("CREATE TABLE web_selection" & vbNewLine)
        Sql.AppendLine("(" & vbNewLine)
        Sql.AppendLine("selection_id numeric NOT NULL, -- Identifiant de la sélection" & vbNewLine)
        Sql.AppendLine("user_id numeric NOT NULL, -- Identifiant du user" & vbNewLine)
        Sql.AppendLine("selection_lib character varying(50), -- Libellé de la sélection" & vbNewLine)
        Sql.AppendLine("selection_type smallint, -- Type de sélection" & vbNewLine)
        Sql.AppendLine("CONSTRAINT pk_web_selection PRIMARY KEY (selection_id)," & vbNewLine)
        Sql.AppendLine("  CONSTRAINT fk_web_selection__tsf_user FOREIGN KEY (user_id)" & vbNewLine)
        Sql.AppendLine("      REFERENCES tsf_user (user_id) MATCH SIMPLE" & vbNewLine)
        Sql.AppendLine("      ON UPDATE CASCADE ON DELETE CASCADE" & vbNewLine)
        Sql.AppendLine(")")
        Sql.AppendLine("WITHOUT OIDS;")
        Sql.AppendLine("ALTER TABLE web_selection" & vbNewLine)
        Sql.AppendLine("  OWNER TO postgres;" & vbNewLine)
        Sql.AppendLine("COMMENT ON COLUMN web_selection.selection_id IS 'Identifiant de la sélection';" & vbNewLine)
        Sql.AppendLine("COMMENT ON COLUMN web_selection.user_id IS 'Identifiant du user';" & vbNewLine)
        Sql.AppendLine("COMMENT ON COLUMN web_selection.selection_lib IS 'Libellé de la sélection';" & vbNewLine)
        Sql.AppendLine("COMMENT ON COLUMN web_selection.selection_type IS 'Type de sélection';" & vbNewLine)

        ' web_selectionhote must follow web_selection in the same batch because its foreign key
        ' references that table. The composite key lets a host appear only once in each selection.
        Sql.AppendLine("CREATE TABLE web_selectionhote" & vbNewLine)
        Sql.AppendLine("(" & vbNewLine)
        Sql.AppendLine("selection_id numeric NOT NULL, -- Identifiant de la sélection" & vbNewLine)
        Sql.AppendLine("hote_id numeric NOT NULL, -- Identifiant de hôte" & vbNewLine)
        Sql.AppendLine("CONSTRAINT pk_web_selectionhote PRIMARY KEY (selection_id, hote_id)," & vbNewLine)
        Sql.AppendLine("CONSTRAINT fk_tsf_hote_web_selecth_tsf_hote FOREIGN KEY (hote_id)" & vbNewLine)
        Sql.AppendLine("    REFERENCES tsf_hote (hote_id) MATCH SIMPLE" & vbNewLine)
        Sql.AppendLine("    ON UPDATE CASCADE ON DELETE CASCADE," & vbNewLine)
        Sql.AppendLine("CONSTRAINT fk_tsf_hote_web_selecth_web_select FOREIGN KEY (selection_id)" & vbNewLine)
        Sql.AppendLine("    REFERENCES web_selection (selection_id) MATCH SIMPLE" & vbNewLine)
        Sql.AppendLine("    ON UPDATE CASCADE ON DELETE CASCADE" & vbNewLine)
        Sql.AppendLine(")" & vbNewLine)
        Sql.AppendLine("WITHOUT OIDS;")
        Sql.AppendLine("ALTER TABLE web_selectionhote" & vbNewLine)
        Sql.AppendLine("  OWNER TO postgres;" & vbNewLine)
        Sql.AppendLine("COMMENT ON COLUMN web_selectionhote.selection_id IS 'Identifiant de la sélection';" & vbNewLine)
        Sql.AppendLine("COMMENT ON COLUMN web_selectionhote.hote_id IS 'Identifiant de hôte';" & vbNewLine)
        Sql.AppendLine("CREATE INDEX web_selectionhote_fk" & vbNewLine)
        Sql.AppendLine("  ON web_selectionhote" & vbNewLine)
        Sql.AppendLine("        Using btree" & vbNewLine)
        Sql.AppendLine(" (selection_id);" & vbNewLine)

        ' The index on hote_id supports finding the selections that contain a given host, and the
        ' cascade when a host is deleted.
        Sql.AppendLine("CREATE INDEX web_selectionhote_fk2" & vbNewLine)
        Sql.AppendLine("  ON web_selectionhote" & vbNewLine)
        Sql.AppendLine("        Using btree" & vbNewLine)
        Sql.AppendLine("  (hote_id);" & vbNewLine)

        ' This batch creates the two selection tables and their indexes.
        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)
        ' # C4010753 : Migration de V57_ajout_table_web_selection.sql : copie des 2 tables
        ' *********************************************************************************

        '5 - Dupliquer la fonction 0104_mettre_et_historiser_bareme_journal.pre.43 en y modifiant la correction introduite dans BUG C4016437
        Sql.AppendLine("CREATE OR REPLACE FUNCTION mettre_et_historiser_bareme_journal()")
        ' The trigger function copies the label of the lowest scale for the journal's host into
        ' the journal row. It also records, in TSF_HistoBareme, the first and last day on which
        ' each label was used.
        Sql.AppendLine("  RETURNS trigger AS")
        Sql.AppendLine("$BODY$")
        Sql.AppendLine("DECLARE")
        Sql.AppendLine("bHistoriserBareme boolean;")
        Sql.AppendLine("HistoBareme RECORD;")
        Sql.AppendLine("sBaremeLib varchar;")
        Sql.AppendLine("BEGIN")
        Sql.AppendLine("")
        Sql.AppendLine("     -- NEW correspond à la ligne qui vient d'être créé/modifiée")
        ' Rows without a host are returned unchanged, and no history is written for them.
        Sql.AppendLine("     IF NEW.Hote_Id IS Null THEN")
        Sql.AppendLine("          RETURN NEW ;")
        Sql.AppendLine("     END IF;")
        Sql.AppendLine("")
        ' Only journal actions 1006 and 1008 are handled. Every other action code leaves the row
        ' as it is.
        Sql.AppendLine("     bHistoriserBareme := CASE NEW.Journal_Acte")
        Sql.AppendLine("          WHEN 1006 THEN True")
        Sql.AppendLine("          WHEN 1008 THEN True")
        Sql.AppendLine("          ELSE False")
        Sql.AppendLine("          END;")
        Sql.AppendLine("")
        Sql.AppendLine("     IF bHistoriserBareme THEN")
        Sql.AppendLine("")
        ' On an UPDATE, the history step continues only when BFM_Id and Or_Id each keep the same
        ' nullness. For example, if OLD.BFM_Id is null and NEW.BFM_Id is 12, the flag becomes
        ' false and Bareme_Lib keeps its previous value.
        Sql.AppendLine("          IF TG_OP = 'UPDATE' THEN")
        Sql.AppendLine("")
        Sql.AppendLine("               -- Dans le cas d'une cloture ou decloture, on ne doit pas modifier les tranches des passages")
        Sql.AppendLine("               IF NEW.BFM_Id IS NULL THEN")
        Sql.AppendLine("                    bHistoriserBareme := (OLD.BFM_Id IS NULL);")
        Sql.AppendLine("               ELSE")
        Sql.AppendLine("                    bHistoriserBareme := (OLD.BFM_Id IS NOT NULL);")
        Sql.AppendLine("               END IF; ")
        Sql.AppendLine("")
        Sql.AppendLine("               IF bHistoriserBareme THEN")
        Sql.AppendLine("")
        Sql.AppendLine("                    IF NEW.Or_Id IS NULL THEN")
        Sql.AppendLine("                         bHistoriserBareme := (OLD.Or_Id IS NULL);")
        Sql.AppendLine("                    ELSE")
        Sql.AppendLine("                         bHistoriserBareme := (OLD.Or_Id IS NOT NULL);")
        Sql.AppendLine("                    END IF;")
        Sql.AppendLine("")
        Sql.AppendLine("               END IF;")
        Sql.AppendLine("")
        Sql.AppendLine("          END IF;")
        Sql.AppendLine("")
        Sql.AppendLine("     END IF;")
        Sql.AppendLine("")
        Sql.AppendLine("     IF bHistoriserBareme THEN")
        Sql.AppendLine("")
        ' If the lookup finds no label for the host, the row is returned unchanged and
        ' TSF_HistoBareme is left untouched.
        Sql.AppendLine("          sBaremeLib := getlibtranchebaremelaplusbasse(NEW.Hote_Id);")
        Sql.AppendLine("")
        Sql.AppendLine("          IF sBaremeLib IS Null THEN")
        Sql.AppendLine("               RETURN NEW;")
        Sql.AppendLine("          END IF;")
        Sql.AppendLine("")
        Sql.AppendLine("          -- Mettre cette valeur dans la nouvelle ligne du journal")
        ' Assigning to NEW only takes effect because the trigger fires BEFORE the write and the
        ' function returns NEW.
        Sql.AppendLine("          NEW.Bareme_Lib = sBaremeLib;")
        Sql.AppendLine("")
        Sql.AppendLine("          -- Ajouter ou modifier la table TSF_HistoBareme qui stocke les premiere et derniere utilisation de ce bareme")
        ' SELECT INTO keeps only the first matching row, and it sets FOUND, which the next test
        ' reads.
        Sql.AppendLine("          SELECT HistoBareme_Id, HistoBareme_Lib, HistoBareme_Debut, HistoBareme_Fin INTO HistoBareme")
        Sql.AppendLine("          FROM TSF_HistoBareme")
        Sql.AppendLine("          WHERE HistoBareme_Lib = sBaremeLib;")
        Sql.AppendLine("")
        Sql.AppendLine("          IF NOT FOUND THEN")
        Sql.AppendLine("              -- Ce bareme n'est pas dans la table TSF_HistoBareme donc on le rajoute")
        Sql.AppendLine("              INSERT INTO TSF_HistoBareme (HistoBareme_Id, HistoBareme_Lib, HistoBareme_Debut, HistoBareme_Fin)")
        ' A new label starts with a range of a single day: both Debut and Fin are set to the date
        ' of the action.
        Sql.AppendLine("                  VALUES (NextId('TSF_HistoBareme'), sBaremeLib, DATE(NEW.Journal_Date_Heure_Action), DATE(NEW.Journal_Date_Heure_Action));")
        Sql.AppendLine("")
        Sql.AppendLine("          ELSE")
        Sql.AppendLine("              -- Si la date action est inferieure a la date debut alors on la met a jour")
        ' An existing range only ever grows. If the row spans days D1 to D2, an action dated
        ' before D1 moves Debut back to that day, an action dated after D2 moves Fin forward, and
        ' an action dated inside the range changes nothing.
        Sql.AppendLine("              IF DATE(NEW.Journal_Date_Heure_Action) < HistoBareme.HistoBareme_Debut THEN")
        Sql.AppendLine("                  UPDATE TSF_HistoBareme SET HistoBareme_Debut = DATE(NEW.Journal_Date_Heure_Action) WHERE HistoBareme_Id = HistoBareme.HistoBareme_Id;")
        Sql.AppendLine("              END IF;")
        Sql.AppendLine("")
        Sql.AppendLine("              -- Si la date action est superieure a la date fin alors on la met a jour")
        Sql.AppendLine("              IF DATE(NEW.Journal_Date_Heure_Action) > HistoBareme.HistoBareme_Fin THEN")
        Sql.AppendLine("                  UPDATE TSF_HistoBareme SET HistoBareme_Fin = DATE(NEW.Journal_Date_Heure_Action) WHERE HistoBareme_Id = HistoBareme.HistoBareme_Id;")
        Sql.AppendLine("              END IF;")
        Sql.AppendLine("")
        Sql.AppendLine("          END IF;")
        Sql.AppendLine("")
        Sql.AppendLine("     END IF;")
        Sql.AppendLine("     RETURN NEW ;")
        Sql.AppendLine("END ;")
        Sql.AppendLine(" $BODY$")
        Sql.AppendLine("  LANGUAGE plpgsql VOLATILE;")
        Sql.AppendLine("ALTER FUNCTION mettre_et_historiser_bareme_journal()")
        Sql.AppendLine("  OWNER TO postgres;")

        '6 - Créer le trigger TRIGGER_MET_HISTO_BAREME
        Sql.AppendLine("DROP TRIGGER mettre_et_historiser_bareme_journal ON tsc_journal;")
        Sql.AppendLine("CREATE TRIGGER mettre_et_historiser_bareme_journal")
        ' The trigger has to be BEFORE and FOR EACH ROW so that the function can change the
        ' journal row before it is stored.
        Sql.AppendLine("  BEFORE INSERT OR UPDATE")
        Sql.AppendLine("  ON tsc_journal")
        Sql.AppendLine("  FOR EACH ROW")
        Sql.AppendLine("  EXECUTE PROCEDURE mettre_et_historiser_bareme_journal();")

        ' This batch replaces the trigger function and then recreates the trigger that uses it.
        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        'Insertion du compte pour la déchéance quadriennale
        If Journal.InsertCompte("Déchéance Quadriennale", "500", True, "DQuad") <= 0 Then
            Return False
        End If

        '-- EVO GLO20155 -- Nouvelle colonne isBoursier dans la table Creance
        Sql.AppendLine("DROP VIEW creanceisboursier; ")
        Sql.AppendLine("CREATE OR REPLACE VIEW creanceisboursier AS ")
        Sql.AppendLine(" SELECT DRC_Creance.Creance_Id, ")
        ' The view holds one row for each debt. The LEFT JOIN keeps debts that have no
        ' attribution, for which SUM is null, and COALESCE turns that null into false. For
        ' example, parts of 0 and 0 give false, no rows give false, and a single part of 1 gives
        ' true.
        Sql.AppendLine("        COALESCE(SUM(DRC_BourseAttrib.BourseAttrib_Nb_Part) > 0, false) AS isboursier")
        Sql.AppendLine(" FROM DRC_Creance")
        Sql.AppendLine("   LEFT JOIN DRC_BourseAttrib ON DRC_Creance.Creance_Id = DRC_BourseAttrib.Creance_Id")
        Sql.AppendLine(" GROUP BY DRC_Creance.Creance_Id;")
        ' ALTER TABLE also accepts a view when changing its owner.
        Sql.AppendLine("ALTER TABLE creanceisboursier OWNER TO postgres;")
        If Not BDD.ExecuteCommand(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        ' Modifier la version
        Sql.AppendLine("UPDATE ZZZ_Parametre")
        ' The version number is written last, inside the same transaction, so it is committed
        ' together with every schema change above.
        Sql.AppendLine(" SET Parametre_Valeur = '57'")
        Sql.AppendLine(" WHERE Parametre_Nom = 'VersionBDD';")

        ' This step uses BDD.ExecuteUpdate, unlike the earlier batches, which use ExecuteCommand.
        If Not BDD.ExecuteUpdate(Sql.ToString()) Then
            Return False
        End If
        Sql.Remove(0, Sql.Length)

        ' Terminer la transaction
        If Not BDD.CommitTransaction() Then
            Return False
        End If

        ' Fermer la BDD
        If Not BDD.Close() Then
            Return False
        End If

        ' True is reached only after every batch and helper call, the commit and the close have
        ' all succeeded.
        Return True
    End Function

#End Region

End Class
