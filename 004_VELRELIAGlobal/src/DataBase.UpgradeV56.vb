' Upgrades the PostgreSQL schema to version 56 inside one transaction opened on the shared BDD
' connection. Batches of SQL are built in one reused StringBuilder and run through ExecuteCommand,
' ExecuteInsert or ExecuteUpdate. Each batch adds or backfills columns, reworks foreign keys and
' views, seeds reference rows and replaces a journal trigger function. The VersionBDD parameter is
' set to '56' as the last statement before the commit. The first step that reports failure makes
' the function return False, and it returns True only after both the commit and the close succeed.
Imports System.Drawing.Printing
Imports System.Security.Cryptography
Imports System.Xml.Serialization
Imports System.Text
Imports System.Threading
Imports System.Configuration
Imports System.Collections.Generic
Imports System.Xml
Imports System.ServiceProcess
Imports VELRELIA.Ressources
Imports Microsoft.VisualBasic
Imports System
Imports VELRELIA.Ressources.DateTime
Imports VELRELIA.Ressources.Protocole
Imports VELRELIA.Ressources.Validation
Imports VELRELIA.Ressources.Conversion
Imports VELRELIA.Ressources.Environnement

Partial Public Class DataBase

    ''' <summary>
    ''' Runs every schema change in a fixed order, because later steps depend on earlier ones, such
    ''' as the payment method that references the account inserted in the same batch.
    ''' </summary>
    Private Shared Function UpgradeV56() As Boolean

        ' A single builder holds each batch, and it is emptied with Remove(0, Length) before the
        ' next batch is appended, so no statement is sent twice.
        Dim sSql As New System.Text.StringBuilder

        ' Nothing has been started yet, so a failed open just reports False.
        If BDD.Open = False Then
            Return False
        End If

        ' If the transaction cannot be started, the connection opened above is closed before
        ' returning.
        If BDD.BeginTransaction(False) = False Then
            BDD.Close()
            Return False
        End If

        ' Backfills nulls so existing establishments read as order number 1 and an empty visa, the
        ' same as values written from now on.
        sSql.AppendLine("UPDATE tsc_etabcompta set etabcompta_num_or  = 1  where etabcompta_num_or  is null;")
        sSql.AppendLine("UPDATE tsc_etabcompta set etabcompta_visa_or = '' where etabcompta_visa_or is null;")
        If BDD.ExecuteCommand(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' Because the column is NOT NULL with a DEFAULT, PostgreSQL fills every existing row with
        ' false, so the constraint holds on tables that already have data.
        sSql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_heure_passage_souhaitee boolean NOT NULL DEFAULT false;")
        sSql.AppendLine("COMMENT ON COLUMN cft_config.config_heure_passage_souhaitee IS 'Doit on gérer les heures de passage souhaitées?';")
        If BDD.ExecuteCommand(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' Existing configurations get a window of 2 and 1 week. config_tag has neither a default
        ' nor NOT NULL, so existing rows hold NULL there.
        sSql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_fenetre_precommande integer NOT NULL DEFAULT 2;")
        sSql.AppendLine("COMMENT ON COLUMN cft_config.config_fenetre_precommande IS 'Fenêtre de précommande';")
        sSql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_article_du_jour boolean NOT NULL DEFAULT false;")
        sSql.AppendLine("COMMENT ON COLUMN cft_config.config_article_du_jour IS 'Gérer les articles du jour';")
        ' This is the only column in the batch added to cft_article, and every existing article
        ' receives 127.
        sSql.AppendLine("ALTER TABLE cft_article ADD COLUMN article_article_du_jour integer NOT NULL DEFAULT 127;")
        sSql.AppendLine("COMMENT ON COLUMN cft_article.article_article_du_jour IS 'Jours ouverts à la vente du lundi au dimanche';")
        sSql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_nb_semaines integer NOT NULL DEFAULT 1;")
        sSql.AppendLine("COMMENT ON COLUMN cft_config.config_nb_semaines IS 'Nombre de semaine de précommandes';")
        sSql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_synchro_sol boolean NOT NULL DEFAULT false;")
        sSql.AppendLine("COMMENT ON COLUMN cft_config.config_synchro_sol IS 'Doit on synchroniser les articles et formules depuis SOL';")
        sSql.AppendLine("ALTER TABLE cft_config ADD COLUMN config_tag varchar(255);")
        sSql.AppendLine("COMMENT ON COLUMN cft_config.config_tag IS 'Champs xml pour les paramètres de connexion au service web SOL';")
        If BDD.ExecuteCommand(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)

        ' Registers application 35 through ExecuteInsert rather than ExecuteCommand.
        sSql.AppendLine(" INSERT INTO TSF_Appli (Appli_Id, Appli_Lib) ")
        sSql.AppendLine(" VALUES (35, 'PrécommandeCaféteria');")

        If BDD.ExecuteInsert(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' The column removal goes through a helper rather than SQL in the builder, and a False
        ' result aborts the migration like any failed batch. The builder stays empty until the
        ' next append.
        If SupprimerColonneSiExistante("CFT_Article", "Article_Plateau") = False Then
            Return False
        End If

        ' The two amounts are nullable int4 without a default, so existing forfaits hold NULL
        ' until they are set.
        sSql.AppendLine("ALTER TABLE drc_forfait ADD COLUMN forfait_mnt_nuitee int4;")
        sSql.AppendLine("ALTER TABLE drc_forfait ADD COLUMN forfait_mnt_pdej int4;")
        sSql.AppendLine("COMMENT ON COLUMN drc_forfait.forfait_mnt_nuitee IS 'Montant de la nuitee RENMEMEX';")
        sSql.AppendLine("COMMENT ON COLUMN drc_forfait.forfait_mnt_pdej IS 'Montant du petit dejeuner RENMEMEX';")
        If BDD.ExecuteCommand(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)

        ' Each foreign key is dropped and then re-added under the same name, because a constraint
        ' name must be unique on the table. Only its referential actions change: a changed
        ' article_id or formule_id now cascades into precommande rows, and deleting a referenced
        ' article or formule is refused.
        sSql.AppendLine("ALTER TABLE cft_precommandearticle DROP CONSTRAINT fk_cft_passagearticle_cft_article_id;")
        sSql.AppendLine("ALTER TABLE cft_precommandearticle")
        sSql.AppendLine("  ADD CONSTRAINT fk_cft_passagearticle_cft_article_id FOREIGN KEY (article_id)")
        sSql.AppendLine("      REFERENCES cft_article (article_id) MATCH SIMPLE")
        sSql.AppendLine("      ON UPDATE CASCADE ON DELETE RESTRICT;")
        sSql.AppendLine("ALTER TABLE cft_precommandearticle DROP CONSTRAINT fk_cft_passagearticle_formule_id;")
        sSql.AppendLine("ALTER TABLE cft_precommandearticle")
        sSql.AppendLine("  ADD CONSTRAINT fk_cft_passagearticle_formule_id FOREIGN KEY (formule_id)")
        sSql.AppendLine("      REFERENCES cft_formule (formule_id) MATCH SIMPLE")
        sSql.AppendLine("      ON UPDATE CASCADE ON DELETE RESTRICT;")
        If BDD.ExecuteCommand(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' The view is dropped before it is recreated, because CREATE OR REPLACE VIEW cannot drop
        ' or reorder existing columns. The new definition adds config_stocks.
        sSql.AppendLine("DROP VIEW cjself;")
        sSql.AppendLine("CREATE OR REPLACE VIEW cjself AS ")
        sSql.AppendLine("SELECT tsf_jet.jet_id, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule,")
        sSql.AppendLine("tsf_jet.jet_purge, tsf_jet.jet_utilisateur, tsf_etab.etab_id,")
        sSql.AppendLine("tsf_etab.etab_nom, tsf_quota.quota_qte, tsc_tarif.tarif_num_tarif, ")
        sSql.AppendLine("tsc_tarif.tarif_lib, tsf_jet.tarif_mnt, tsf_quota.quota_usage,")
        sSql.AppendLine("cft_config.config_stocks")
        sSql.AppendLine("FROM tsf_jet")
        sSql.AppendLine("JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id")
        sSql.AppendLine("JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id")
        sSql.AppendLine("JOIN tsc_tarif ON tsf_jet.tarif_id = tsc_tarif.tarif_id")
        sSql.AppendLine("JOIN tsf_quota ON tsf_jet.jet_id = tsf_quota.jet_id")
        ' The LEFT JOIN keeps jets whose establishment has no cft_config row, and config_stocks is
        ' NULL for them.
        sSql.AppendLine("LEFT JOIN cft_config ON tsf_jetdistrib.etab_id = cft_config.etab_id;")
        sSql.AppendLine("ALTER TABLE cjself OWNER TO postgres;")
        If BDD.ExecuteCommand(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' Same drop-then-create pattern as cjself, adding config_stocks through a LEFT JOIN on the
        ' host's establishment.
        sSql.AppendLine("DROP VIEW hoteself;")
        sSql.AppendLine("CREATE OR REPLACE VIEW hoteself AS ")
        sSql.AppendLine("SELECT tsf_hote.hote_carte, tsf_hote.hote_carte2, tsf_hote.hote_carte_codee,")
        sSql.AppendLine("tsf_hote.hote_id, tsf_hote.hote_elecom, tsf_hote.hote_elenom,")
        sSql.AppendLine("tsf_hote.hote_elepre, tsf_hote.hote_elesexe, tsf_hote.hote_mode,")
        sSql.AppendLine("tsf_hote.hote_carte_pass, tsf_hote.hote_cas_particulier,")
        sSql.AppendLine("tsf_hote.hote_photo, tsf_hote.hote_naissance, tsf_hote.hote_fiche_bloque,")
        sSql.AppendLine("tsf_hote.hote_supprime, tsf_hote.hote_cache, tsf_hote.hote_date_sortie,")
        sSql.AppendLine("tsf_regime.regime_id, tsf_regime.regime_lib, tsf_division.division_divcod,")
        sSql.AppendLine("tsf_etab.etab_id, tsf_etab.etab_nom,")
        sSql.AppendLine("tsf_hoteinfos.hoteinfos_nb_points_fidelite, tsf_hoteprofil.hoteprofil_self,")
        sSql.AppendLine("tsf_hoteprofil.hoteprofil_cafeteria, ")
        sSql.AppendLine("tsf_hoteprofil.hoteprofil_forfait_module, tsf_hoteprofil.hoteprofil_reserve,")
        sSql.AppendLine("tsf_hote.hote_carte_expiration, cft_config.config_stocks")
        sSql.AppendLine("FROM tsf_hote")
        sSql.AppendLine("JOIN tsf_hoteinfos ON tsf_hote.hoteinfos_id = tsf_hoteinfos.hoteinfos_id")
        sSql.AppendLine("LEFT JOIN tsf_regime ON tsf_hote.regime_id = tsf_regime.regime_id")
        sSql.AppendLine("LEFT JOIN tsf_division ON tsf_hote.division_id = tsf_division.division_id")
        sSql.AppendLine("JOIN tsf_etab ON tsf_hote.etab_id = tsf_etab.etab_id")
        sSql.AppendLine("LEFT JOIN tsf_hoteprofil ON tsf_hote.hote_id = tsf_hoteprofil.hote_id")
        sSql.AppendLine("LEFT JOIN cft_config ON tsf_hote.etab_id = cft_config.etab_id")
        ' A host with no division is kept. A host whose division has division_sortante true is
        ' filtered out, and so is any host whose division_sortante comes back NULL while
        ' division_id is set.
        sSql.AppendLine("WHERE tsf_division.division_sortante = false OR tsf_hote.division_id IS NULL;")
        sSql.AppendLine("ALTER TABLE hoteself OWNER TO postgres;")
        If BDD.ExecuteCommand(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' Account -4 is inserted first, because the TSC_CompteEtab rows and the payment method in
        ' this batch both use that id. CStr(-4) puts the literal -4 into the SQL text.
        sSql.AppendLine("INSERT INTO TSC_Compte")
        sSql.AppendLine(" (Compte_Id, Compte_Cpt_Affect, Compte_Lib, Compte_Bloque, Appli_id) ")
        sSql.AppendLine(" VALUES ")
        sSql.AppendLine(" (" & CStr(-4) & ", '511', 'Prestataire Restauration', True, null);")
        ' Links account -4 to each establishment present at migration time, one row per TSF_Etab
        ' row.
        sSql.AppendLine(" INSERT INTO TSC_CompteEtab (SELECT " & CStr(-4) & ", Etab_Id FROM TSF_Etab);")
        sSql.AppendLine("INSERT INTO TSC_MoyPaiement ")
        sSql.AppendLine(" (MoyPaiement_Id, MoyPaiement_Lib, MoyPaiement_Abreviation, Compte_Id ) ")
        sSql.AppendLine(" VALUES ")
        sSql.AppendLine(" (" & CStr(-4) & ", 'Prestataire Restauration', 'Prest', " & CStr(-4) & ");")
        If BDD.ExecuteInsert(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' The order matters. The column is added nullable, given a default (which only affects
        ' future inserts), backfilled to 12 for existing rows, and only then made NOT NULL.
        ' Setting NOT NULL earlier would fail on any existing row.
        sSql.AppendLine("ALTER TABLE col_npdcconfig ADD COLUMN npdcconfig_idforfait smallint;")
        sSql.AppendLine("ALTER TABLE col_npdcconfig ALTER COLUMN npdcconfig_idforfait SET DEFAULT 12;")
        sSql.AppendLine("COMMENT ON COLUMN col_npdcconfig.npdcconfig_idforfait IS 'Identifiant des forfaits en correspondance avec la configuration Fenraren';")
        sSql.AppendLine("UPDATE col_npdcconfig SET npdcconfig_idforfait = 12;")
        sSql.AppendLine("ALTER TABLE col_npdcconfig ALTER COLUMN npdcconfig_idforfait SET NOT NULL;")
        If BDD.ExecuteInsert(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' The sample value in the column comment is 17 characters, within the varchar(30) limit.
        sSql.AppendLine("ALTER TABLE zzz_pc ADD COLUMN pc_version varchar(30);")
        sSql.AppendLine("COMMENT ON COLUMN zzz_pc.pc_version IS 'Version installee sur ce poste. Exemple : 4.0.1|1606081739';")
        If BDD.ExecuteCommand(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' The table has no key, and all four columns are plain settings. config_sshport defaults
        ' to 443 when an insert omits it.
        sSql.AppendLine("CREATE TABLE box_config")
        sSql.AppendLine("(")
        sSql.AppendLine("config_sshport int4 NOT NULL DEFAULT 443,")
        sSql.AppendLine("config_wsip character varying(30),")
        sSql.AppendLine("config_wsport int4,")
        sSql.AppendLine("config_tag character varying(255)")
        sSql.AppendLine(")")
        sSql.AppendLine("WITHOUT OIDS;")
        sSql.AppendLine("ALTER TABLE box_config OWNER TO postgres;")
        sSql.AppendLine("COMMENT ON COLUMN box_config.config_sshport IS 'Port SSH de connexion aux serveurs VELRELIA';")
        sSql.AppendLine("COMMENT ON COLUMN box_config.config_wsip IS 'IP specifique a attaquer pour acceder au webservice de la box';")
        sSql.AppendLine("COMMENT ON COLUMN box_config.config_wsport IS 'Port specifique a attaquer pour acceder au webservice de la box';")
        sSql.AppendLine("COMMENT ON COLUMN box_config.config_tag IS 'Fourre-tout au cas ou';")
        If BDD.ExecuteCommand(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' Seeds the settings row with port 443 and NULL web service address, port and tag. Nothing
        ' in the table's definition stops more rows from being inserted later.
        sSql.AppendLine("INSERT INTO BOX_Config (Config_SshPort, Config_WsIp, Config_WsPort, Config_Tag) VALUES (443, Null, Null, Null); ")
        If BDD.ExecuteInsert(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        'On met a jour la fonction mettre_et_historiser_bareme_journal
        sSql.AppendLine("CREATE OR REPLACE FUNCTION mettre_et_historiser_bareme_journal()")
        sSql.AppendLine("  RETURNS trigger AS")
        sSql.AppendLine("$BODY$")
        sSql.AppendLine("DECLARE")
        sSql.AppendLine("bHistoriserBareme boolean;")
        sSql.AppendLine("HistoBareme RECORD;")
        sSql.AppendLine("sBaremeLib varchar;")
        sSql.AppendLine("BEGIN")
        sSql.AppendLine("")
        sSql.AppendLine("     -- NEW correspond à la ligne qui vient d'être créé/modifiée")
        ' Rows without a host are returned unchanged, before any act or tranche lookup.
        sSql.AppendLine("     IF NEW.Hote_Id IS Null THEN")
        sSql.AppendLine("          RETURN NEW ;")
        sSql.AppendLine("     END IF;")
        sSql.AppendLine("")
        ' Only acts 1006 and 1008 start as candidates; any other act leaves the row as it was.
        sSql.AppendLine("     bHistoriserBareme := CASE NEW.Journal_Acte")
        sSql.AppendLine("          WHEN 1006 THEN True")
        sSql.AppendLine("          WHEN 1008 THEN True")
        sSql.AppendLine("          ELSE False")
        sSql.AppendLine("          END;")
        sSql.AppendLine("")
        sSql.AppendLine("     IF bHistoriserBareme THEN")
        sSql.AppendLine("")
        ' On UPDATE, history is kept only if BFM_Id and Or_Id have each kept their null state. For
        ' example, OLD.BFM_Id NULL with NEW.BFM_Id 5 gives false, and the journal row is left
        ' untouched. On INSERT, TG_OP skips these checks.
        sSql.AppendLine("          IF TG_OP = 'UPDATE' THEN")
        sSql.AppendLine("")
        sSql.AppendLine("               -- Dans le cas d'une cloture ou decloture, on ne doit pas modifier les tranches des passages")
        sSql.AppendLine("               IF NEW.BFM_Id IS NULL THEN")
        sSql.AppendLine("                    bHistoriserBareme := (OLD.BFM_Id IS NULL);")
        sSql.AppendLine("               ELSE")
        sSql.AppendLine("                    bHistoriserBareme := (OLD.BFM_Id IS NOT NULL);")
        sSql.AppendLine("               END IF; ")
        sSql.AppendLine("")
        sSql.AppendLine("               IF bHistoriserBareme THEN")
        sSql.AppendLine("")
        sSql.AppendLine("                    IF NEW.Or_Id IS NULL THEN")
        sSql.AppendLine("                         bHistoriserBareme := (OLD.Or_Id IS NULL);")
        sSql.AppendLine("                    ELSE")
        sSql.AppendLine("                         bHistoriserBareme := (OLD.Or_Id IS NOT NULL);")
        sSql.AppendLine("                    END IF;")
        sSql.AppendLine("")
        sSql.AppendLine("               END IF;")
        sSql.AppendLine("")
        sSql.AppendLine("          END IF;")
        sSql.AppendLine("")
        sSql.AppendLine("     END IF;")
        sSql.AppendLine("")
        sSql.AppendLine("     IF bHistoriserBareme THEN")
        sSql.AppendLine("")
        ' If no tranche label is found for the host, the row is returned unchanged and
        ' TSF_HistoBareme is not touched.
        sSql.AppendLine("          sBaremeLib := getlibtranchebaremelaplusbasse(NEW.Hote_Id);")
        sSql.AppendLine("")
        sSql.AppendLine("          IF sBaremeLib IS Null THEN")
        sSql.AppendLine("               RETURN NEW;")
        sSql.AppendLine("          END IF;")
        sSql.AppendLine("")
        sSql.AppendLine("          -- Mettre cette valeur dans la nouvelle ligne du journal")
        sSql.AppendLine("          NEW.Bareme_Lib = sBaremeLib;")
        sSql.AppendLine("")
        sSql.AppendLine("          -- Ajouter ou modifier la table TSF_HistoBareme qui stocke les premiere et derniere utilisation de ce bareme")
        ' Looks up the label's history row into the record so its dates can be compared with the
        ' action date.
        sSql.AppendLine("          SELECT HistoBareme_Id, HistoBareme_Lib, HistoBareme_Debut, HistoBareme_Fin INTO HistoBareme")
        sSql.AppendLine("          FROM TSF_HistoBareme")
        sSql.AppendLine("          WHERE HistoBareme_Lib = sBaremeLib;")
        sSql.AppendLine("")
        ' FOUND is false when no row matched, so a label seen for the first time gets a row whose
        ' start and end are both the action's date.
        sSql.AppendLine("          IF NOT FOUND THEN")
        sSql.AppendLine("              -- Ce bareme n'est pas dans la table TSF_HistoBareme donc on le rajoute")
        sSql.AppendLine("              INSERT INTO TSF_HistoBareme (HistoBareme_Id, HistoBareme_Lib, HistoBareme_Debut, HistoBareme_Fin)")
        sSql.AppendLine("                  VALUES (NextId('TSF_HistoBareme'), sBaremeLib, DATE(NEW.Journal_Date_Heure_Action), DATE(NEW.Journal_Date_Heure_Action));")
        sSql.AppendLine("")
        sSql.AppendLine("          ELSE")
        sSql.AppendLine("              -- Si la date action est inferieure a la date debut alors on la met a jour")
        ' The range only ever widens. With a history from day 10 to day 20, an action on day 5
        ' moves the start to day 5, and an action on day 15 changes nothing.
        sSql.AppendLine("              IF DATE(NEW.Journal_Date_Heure_Action) < HistoBareme.HistoBareme_Debut THEN")
        sSql.AppendLine("                  UPDATE TSF_HistoBareme SET HistoBareme_Debut = DATE(NEW.Journal_Date_Heure_Action) WHERE HistoBareme_Id = HistoBareme.HistoBareme_Id;")
        sSql.AppendLine("              END IF;")
        sSql.AppendLine("")
        sSql.AppendLine("              -- Si la date action est superieure a la date fin alors on la met a jour")
        sSql.AppendLine("              IF DATE(NEW.Journal_Date_Heure_Action) > HistoBareme.HistoBareme_Fin THEN")
        sSql.AppendLine("                  UPDATE TSF_HistoBareme SET HistoBareme_Fin = DATE(NEW.Journal_Date_Heure_Action) WHERE HistoBareme_Id = HistoBareme.HistoBareme_Id;")
        sSql.AppendLine("              END IF;")
        sSql.AppendLine("")
        sSql.AppendLine("          END IF;")
        sSql.AppendLine("")
        sSql.AppendLine("     END IF;")
        sSql.AppendLine("     RETURN NEW ;")
        sSql.AppendLine("END ;")
        sSql.AppendLine(" $BODY$")
        sSql.AppendLine("  LANGUAGE plpgsql VOLATILE;")
        ' Sets the function's owner to postgres, like the views and the table above.
        sSql.AppendLine("ALTER FUNCTION mettre_et_historiser_bareme_journal()")
        sSql.AppendLine("  OWNER TO postgres;")
        If BDD.ExecuteCommand(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)
        ' The version stamp is written inside the same transaction as the schema changes, just
        ' before the commit.
        sSql.AppendLine("UPDATE ZZZ_Parametre")
        sSql.AppendLine(" SET Parametre_Valeur = '56'")
        sSql.AppendLine(" WHERE Parametre_Nom = 'VersionBDD';")
        If BDD.ExecuteUpdate(sSql.ToString, False) = False Then
            Return False
        End If

        sSql.Remove(0, sSql.Length)

        ' True is returned only after the commit and the close have both succeeded.
        If BDD.CommitTransaction = False Then
            Return False
        End If

        If BDD.Close = False Then
            Return False
        End If

        Return True

    End Function

End Class
