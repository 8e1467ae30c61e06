-- Base schema of VELRELIA.Global at VersionBDD 53 (PostgreSQL). DataBase.UpgradeDataBase(53) adds V54 to V57.
-- Run on an empty database: psql -v ON_ERROR_STOP=1 -f base.sql
-- Ids are numeric and drawn by NextId('<table>'); amounts are integer cents; bornes are bit masks.
SET client_min_messages = warning;
CREATE EXTENSION IF NOT EXISTS dblink;

-- Counters and aggregates
CREATE TABLE zzz_serveurid (serveurid_nom_table varchar(50) NOT NULL, serveurid_prochain_id numeric NOT NULL DEFAULT 1);
CREATE UNIQUE INDEX zzz_serveurid_nom ON zzz_serveurid (lower(serveurid_nom_table));
CREATE TABLE zzz_serveurvaleur (serveurvaleur_nom varchar(50) NOT NULL, serveurvaleur_prochaine_valeur numeric NOT NULL DEFAULT 1);
CREATE UNIQUE INDEX zzz_serveurvaleur_nom ON zzz_serveurvaleur (lower(serveurvaleur_nom));
CREATE FUNCTION nextid(text) RETURNS integer LANGUAGE plpgsql AS $$
DECLARE n numeric;
BEGIN
  UPDATE zzz_serveurid SET serveurid_prochain_id = serveurid_prochain_id + 1 WHERE lower(serveurid_nom_table) = lower($1) RETURNING serveurid_prochain_id - 1 INTO n;
  IF n IS NULL THEN INSERT INTO zzz_serveurid VALUES ($1, 2); n := 1; END IF;
  RETURN n;
END $$;
CREATE FUNCTION nextvaleur(text) RETURNS integer LANGUAGE plpgsql AS $$
DECLARE n numeric;
BEGIN
  UPDATE zzz_serveurvaleur SET serveurvaleur_prochaine_valeur = serveurvaleur_prochaine_valeur + 1 WHERE lower(serveurvaleur_nom) = lower($1) RETURNING serveurvaleur_prochaine_valeur - 1 INTO n;
  IF n IS NULL THEN INSERT INTO zzz_serveurvaleur VALUES ($1, 2); n := 1; END IF;
  RETURN n;
END $$;
CREATE FUNCTION group_concat_sfunc(text, text) RETURNS text LANGUAGE sql IMMUTABLE AS $$ SELECT CASE WHEN $1 IS NULL THEN $2 WHEN $2 IS NULL THEN $1 ELSE $1 || ',' || $2 END $$;
CREATE AGGREGATE group_concat(text) (SFUNC = group_concat_sfunc, STYPE = text);
CREATE FUNCTION nospecialchar(text) RETURNS text LANGUAGE sql IMMUTABLE AS $$
  SELECT regexp_replace(upper(translate($1, 'àâäáãçéèêëíìîïñóòôöõúùûüýÿÀÂÄÁÃÇÉÈÊËÍÌÎÏÑÓÒÔÖÕÚÙÛÜÝ', 'aaaaaceeeeiiiinooooouuuuyyAAAAACEEEEIIIINOOOOOUUUUY')), '[^A-Z0-9]', '', 'g') $$;

-- Configuration
CREATE TABLE zzz_parametre (parametre_nom varchar(50) PRIMARY KEY, parametre_valeur text);
CREATE TABLE zzz_config (config_id numeric PRIMARY KEY, config_pdj_use boolean DEFAULT false, config_pdj_debut time, config_pdj_fin time, config_coll_use boolean DEFAULT false, config_coll_debut time, config_coll_fin time, config_dej_use boolean DEFAULT false, config_dej_debut time, config_dej_fin time, config_gout_use boolean DEFAULT false, config_gout_debut time, config_gout_fin time, config_din_use boolean DEFAULT false, config_din_debut time, config_din_fin time, config_extra_use boolean DEFAULT false, config_semaine_actuel integer DEFAULT 1, config_semaine_changement integer DEFAULT 1, config_nb_semaine integer DEFAULT 1);
CREATE TABLE zzz_pc (pc_nom varchar(50) PRIMARY KEY, pc_serveur boolean DEFAULT false, pc_self boolean, pc_centrale boolean, pc_kiosk boolean, pc_box boolean DEFAULT false, pc_ipaddress varchar(40), pc_macaddress varchar(40));
CREATE TABLE zzz_cartespecial (cartespecial_id numeric PRIMARY KEY, cartespecial_carte integer, cartespecial_fonction smallint);
CREATE TABLE zzz_sepa (sepa_numreglement integer DEFAULT 0, sepa_sdd_jour integer DEFAULT 0, sepa_sdd_numdujour integer DEFAULT 0, sepa_sct_jour integer DEFAULT 0, sepa_sct_numdujour integer DEFAULT 0);
CREATE TABLE tsf_appli (appli_id numeric PRIMARY KEY, appli_lib varchar(50), appli_nb_bornes_used integer DEFAULT 0, appli_azip varchar(255));
CREATE TABLE tsf_borne (borne_id numeric PRIMARY KEY, appli_id numeric, borne_num integer, borne_lib varchar(50));
CREATE TABLE tsf_user (user_id numeric PRIMARY KEY, user_nom varchar(50), user_pwd varchar(50));
CREATE TABLE tsf_usersingroupe (user_id numeric, groupeuser_id numeric);
CREATE TABLE tsf_droitgroupe (droitgroupe_id numeric PRIMARY KEY, groupeuser_id numeric, droitgroupe_droit_soft integer, droitgroupe_type_acces integer, droitgroupe_particularite text);
CREATE TABLE tsf_note (note_id numeric PRIMARY KEY, user_id_cree numeric, user_id_destine numeric, note_date_heure timestamp, note_texte text, note_rappel timestamp, note_acquitte boolean DEFAULT false);

-- Establishments
CREATE TABLE tsf_etabinfos (etabinfos_id numeric PRIMARY KEY, etabinfos_code_2p5 varchar(20), etabinfos_num_etab varchar(20), etabinfos_adr1 varchar(50), etabinfos_adr2 varchar(50), etabinfos_cp varchar(10), etabinfos_ville varchar(50));
CREATE TABLE tsf_etab (etab_id numeric PRIMARY KEY, etab_nom varchar(100), etabinfos_id numeric);
CREATE TABLE tsf_etabconfig (etab_id numeric PRIMARY KEY, etabconfig_j_ouvres integer DEFAULT 126, etabconfig_look_vacances boolean DEFAULT false, etabconfig_codage varchar(10), etabconfig_codage_multi boolean DEFAULT false);
CREATE TABLE zzz_codagecarte (codagecarte_id numeric PRIMARY KEY, etab_id numeric, codagecarte_codage varchar(10), codagecarte_debut varchar(20), codagecarte_fin varchar(20));
CREATE TABLE tsf_exploitself (etab_id numeric PRIMARY KEY, exploitself_autorisations integer DEFAULT 0, exploitself_nbrepasneg_elv integer DEFAULT 0, exploitself_nbrepasneg_com integer DEFAULT 0, exploitself_nbrepasneg_stg integer DEFAULT 0, exploitself_nbmulti_elv_arg integer DEFAULT 1, exploitself_nbmulti_elv_for integer DEFAULT 1, exploitself_nbmulti_com_arg integer DEFAULT 1, exploitself_nbmulti_com_for integer DEFAULT 1, exploitself_nbmulti_stg_arg integer DEFAULT 1, exploitself_nbmulti_stg_for integer DEFAULT 1);
CREATE TABLE rsv_config (etab_id numeric PRIMARY KEY, config_active integer DEFAULT 0, config_conf_elv integer DEFAULT 0, config_conf_com integer DEFAULT 0, config_conf_stg integer DEFAULT 0);
CREATE TABLE cft_config (config_id numeric PRIMARY KEY, etab_id numeric);
CREATE TABLE int_etabespacenum (etab_id numeric PRIMARY KEY, etabespacenum_login varchar(50), etabespacenum_pwd varchar(50), etabespacenum_autorisereserv boolean DEFAULT false, etabespacenum_autorisepaiement boolean DEFAULT false, etabespacenum_bornereserv integer, etabespacenum_encaissdrccreanceplusancienne boolean DEFAULT false);
CREATE TABLE tsf_vacances (vacances_id numeric PRIMARY KEY, vacances_debut date);
CREATE TABLE tsf_niveau (niveau_id numeric PRIMARY KEY, categorie_id varchar(10));
CREATE TABLE tsf_division (division_id numeric PRIMARY KEY, etab_id numeric, niveau_id numeric, grille_id numeric, division_divcod varchar(50), division_lib varchar(20), division_sortante boolean DEFAULT false);
CREATE TABLE tsf_regime (regime_id numeric PRIMARY KEY, regime_lib varchar(30), regime_num integer, regime_defaut_mode smallint, regime_defaut_tarif_self integer);
CREATE TABLE tsf_preparation (preparation_id numeric PRIMARY KEY, preparation_date timestamp, preparation_reception timestamp);

-- Hosts (diners)
CREATE TABLE tsf_hoteinfos (hoteinfos_id numeric PRIMARY KEY, hoteinfos_tel_dom varchar(20), hoteinfos_tel_bur varchar(20), hoteinfos_erenom varchar(30), hoteinfos_erepre varchar(30), hoteinfos_ereadr1 varchar(30), hoteinfos_ereadr2 varchar(30), hoteinfos_erelcom varchar(30), hoteinfos_erecld char(6), hoteinfos_elenoet char(5), hoteinfos_ereno char(5), hoteinfos_mail1 varchar(50), hoteinfos_mail2 varchar(50), hoteinfos_web varchar(50), hoteinfos_identifiant varchar(15), hoteinfos_annexe varchar(20), hoteinfos_gsm varchar(14), hoteinfos_gsm_tuteur varchar(15), hoteinfos_corres_debut date, hoteinfos_corres_fin date, hoteinfos_redoublant boolean DEFAULT false, hoteinfos_tag1 varchar(50), hoteinfos_tag2 varchar(50), hoteinfos_lastmodif date, hoteinfos_bookmark1 boolean DEFAULT false, hoteinfos_bookmark2 boolean DEFAULT false, hoteinfos_bookmark3 boolean DEFAULT false, hoteinfos_creation date, hoteinfos_immatriculation varchar(25), hoteinfos_tel_dom_bis varchar(20), hoteinfos_tel_bur_bis varchar(20), hoteinfos_erenom_bis varchar(30), hoteinfos_erepre_bis varchar(30), hoteinfos_ereadr1_bis varchar(30), hoteinfos_ereadr2_bis varchar(30), hoteinfos_erecld_bis char(6), hoteinfos_erelcom_bis varchar(30), hoteinfos_mail2_bis varchar(50), hoteinfos_gsm_tuteur_bis varchar(15), hoteinfos_ine char(11), hoteinfos_numelv numeric, hoteinfos_revenu_fiscal integer, hoteinfos_nb_enfants_charge smallint, hoteinfos_infos_foyer_forcees boolean NOT NULL DEFAULT false, hoteinfos_idcollectivite varchar(15));
CREATE TABLE tsf_hote (hote_id numeric PRIMARY KEY, regime_id numeric, division_id numeric, etab_id numeric, hoteinfos_id numeric, hote_elecom smallint, hote_elenom varchar(25), hote_elepre varchar(25), hote_carte integer, hote_carte2 varchar(20), hote_mode smallint, hote_carte_pass boolean DEFAULT false, hote_elesexe char(1), hote_photo varchar(255), hote_cas_particulier boolean DEFAULT false, hote_naissance date, hote_fiche_bloque boolean DEFAULT false, hote_supprime boolean DEFAULT false, hote_cache boolean DEFAULT false, hote_carte_codee integer, hote_date_sortie date, hote_carte_expiration date, hote_pwd varchar(10), hote_carte3 varchar(20));
CREATE TABLE tsf_hoteprofil (hoteprofil_id numeric PRIMARY KEY, hote_id numeric, groupe_id numeric, hoteprofil_pass_max_passages smallint, hoteprofil_pass_self_valid date, hoteprofil_pass_self_repas smallint, hoteprofil_pass_acces_valid date, hoteprofil_reserve smallint DEFAULT 0, hoteprofil_self smallint DEFAULT 0, hoteprofil_general smallint DEFAULT 0, hoteprofil_acces smallint DEFAULT 0, hoteprofil_cafeteria smallint DEFAULT 0, hoteprofil_forfait_module smallint DEFAULT 127, config_id numeric, hoteprofil_photocopie smallint DEFAULT 0, hoteprofil_photocopie_mntnegatif integer, hoteprofil_photocopie_debut date, hoteprofil_photocopie_fin date);
CREATE TABLE tsf_hotememo (hotememo_id numeric PRIMARY KEY, hote_id numeric, hotememo_memo1 text, hotememo_memo2 text, hotememo_memo3 text);
CREATE TABLE tsf_groupe (groupe_id numeric PRIMARY KEY, groupe_lib varchar(20), groupe_note varchar(50));
CREATE TABLE tsf_groupehote (groupe_id numeric, hote_id numeric);
CREATE TABLE tsf_document (document_id numeric PRIMARY KEY, hote_id numeric);
CREATE TABLE tsf_eventfiche (eventfiche_id numeric PRIMARY KEY, hote_id numeric, eventfiche_user varchar(20), eventfiche_acte integer, eventfiche_detail varchar(100), eventfiche_date_heure timestamp, eventfiche_cj bigint, periode_id numeric);
CREATE TABLE tsf_eventsoft (eventsoft_id numeric PRIMARY KEY, eventsoft_user varchar(20), eventsoft_acte integer, eventsoft_detail varchar(255), eventsoft_date_heure timestamp);
CREATE TABLE tsf_eventsynchro (eventsynchro_id numeric PRIMARY KEY, eventsynchro_user varchar(20), eventsynchro_acte integer, eventsynchro_date_heure timestamp, eventsynchro_ok boolean DEFAULT false, eventsynchro_detail text);
CREATE TABLE tsf_eventservice (eventservice_id numeric PRIMARY KEY, eventservice_dateheure_synchro timestamp, eventservice_dateheure_paiement timestamp, hote_id numeric, eventservice_montant integer, appli_id numeric, eventservice_detail text, transaction_id varchar(50), paiement_id numeric, eventservice_paiementok boolean DEFAULT false);
CREATE TABLE tsf_planningpresence (planningpresence_id numeric PRIMARY KEY, planningpresence_date date, hote_id numeric);
CREATE TABLE tsf_carteremplace (carteremplace_id numeric PRIMARY KEY, hote_id numeric, carteremplace_carte integer, carteremplace_datedistrib timestamp, carteremplace_datedebut date, carteremplace_datefin date, carteremplace_emploi smallint, carteremplace_anomalie integer, carteremplace_remarque varchar(50), carteremplace_utiliseappli smallint, carteremplace_imprimee boolean DEFAULT false);
CREATE TABLE tsf_opposition (opposition_id numeric PRIMARY KEY, hote_id numeric, appli_id numeric, groupe_id numeric, opposition_debut date, opposition_raison varchar(50), opposition_usage smallint, opposition_borne smallint, opposition_fin date, opposition_generer_par smallint);
CREATE TABLE tsf_oppositionraison (oppositionraison_id numeric PRIMARY KEY, oppositionraison_libelle varchar(50));
CREATE TABLE tsf_quota (quota_id numeric PRIMARY KEY, hote_id numeric, appli_id numeric, groupe_id numeric, quota_qte integer, quota_mnt integer, quota_borne smallint, quota_usage smallint, quota_debut date, quota_fin date, jet_id numeric, quota_frequence smallint);
CREATE TABLE int_hoteespacenum (hoteespacenum_id numeric PRIMARY KEY, hote_id numeric, hoteespacenum_login varchar(50), hoteespacenum_pwd varchar(50), hoteespacenum_autorisereserv boolean DEFAULT false);

-- Meal rights and planning
CREATE TABLE tsf_droitresto (droitresto_id numeric PRIMARY KEY, appli_id numeric, droitresto_elecom smallint, droitresto_en_service boolean DEFAULT false, droitresto_borne smallint, droitresto_note varchar(50), droitresto_lib varchar(50));
CREATE TABLE tsf_droitrestogrille (droitrestogrille_id numeric PRIMARY KEY, droitresto_id numeric, droitrestogrille_semaine smallint, droitrestogrille_usage smallint, droitrestogrille_lun char(168), droitrestogrille_mar char(168), droitrestogrille_mer char(168), droitrestogrille_jeu char(168), droitrestogrille_ven char(168), droitrestogrille_sam char(168), droitrestogrille_dim char(168));
CREATE TABLE tsf_hotedroitresto (droitresto_id numeric, hote_id numeric);
CREATE TABLE tsf_regimedroitresto (regime_id numeric, droitresto_id numeric);
CREATE TABLE tsf_limitecouvert (limitecouvert_id numeric PRIMARY KEY, appli_id numeric, limitecouvert_usage smallint, limitecouvert_borne smallint, limitecouvert_lun integer, limitecouvert_mar integer, limitecouvert_mer integer, limitecouvert_jeu integer, limitecouvert_ven integer, limitecouvert_sam integer, limitecouvert_dim integer);

-- Tariffs and aids
CREATE TABLE tsc_tva (tva_id numeric PRIMARY KEY, tva_taux integer);
CREATE TABLE tsc_tarif (tarif_id numeric PRIMARY KEY, tva_id numeric, appli_id numeric, tarif_num_tarif integer, tarif_lib varchar(50), tarif_couleur integer);
CREATE TABLE tsc_prix (prix_id numeric PRIMARY KEY, tarif_id numeric, prix_usage smallint, prix_montant integer, prix_borne integer);
CREATE TABLE tsc_hotetarif (tarif_id numeric, hote_id numeric);
CREATE TABLE tsc_bareme (bareme_id numeric PRIMARY KEY, bareme_lib varchar(50), bareme_plafond_1_enfant integer, bareme_plafond_2_enfants integer, bareme_plafond_3_enfants integer, bareme_plafond_4_enfants integer, bareme_plafond_5_enfants integer, bareme_plafond_enfant_supplementaire integer);
CREATE TABLE aid_source (source_id numeric PRIMARY KEY, source_lib varchar(50), compte_id numeric);
CREATE TABLE aid_aide (aide_id numeric PRIMARY KEY, source_id numeric, aide_usage smallint, aide_mnt_aide integer, bareme_id numeric);
CREATE TABLE aid_hoteaide (hote_id numeric, aide_id numeric, hoteaide_montant_max integer, hoteaide_date_debut date, hoteaide_date_fin date, hoteaide_nb_repas_seuil smallint);
CREATE TABLE tsc_majoration (majoration_id numeric PRIMARY KEY, majoration_objet integer, majoration_montant integer, majoration_type integer);
CREATE TABLE tsc_hotemajoration (majoration_id numeric, hote_id numeric);

-- Accounts and ledger
CREATE TABLE tsc_compte (compte_id numeric PRIMARY KEY, compte_lib varchar(50), compte_cpt_affect varchar(20), appli_id numeric, compte_bloque boolean DEFAULT false);
CREATE TABLE tsc_cptaffect (cptaffect_id numeric PRIMARY KEY, etab_id numeric, compte_id numeric, cptaffect_application integer);
CREATE TABLE tsc_compteetab (compte_id numeric, etab_id numeric);
CREATE TABLE tsc_moypaiement (moypaiement_id numeric PRIMARY KEY, moypaiement_lib varchar(50), moypaiement_abreviation varchar(10), compte_id numeric);
CREATE TABLE tsc_anneecivile (anneecivile_id numeric PRIMARY KEY, anneecivile_lib varchar(20));
CREATE TABLE tsc_anneesco (anneesco_id numeric PRIMARY KEY, anneesco_annee_sco varchar(20));
CREATE TABLE tsc_periode (periode_id numeric PRIMARY KEY, appli_id numeric, periode_debut date, periode_fin date, periode_lib varchar(50), periode_nbr_jours integer, periode_num_trim integer, anneecivile_id numeric, anneesco_id numeric);
CREATE TABLE tsc_hotecompte (compte_id numeric, hote_id numeric, hotecompte_solde bigint, hotecompte_date date, periode_id numeric);
CREATE TABLE tsc_hotecomptesolde (hote_id numeric, compte_id numeric, hotecomptesolde_solde integer NOT NULL DEFAULT 0, PRIMARY KEY (hote_id, compte_id));
CREATE TABLE tsc_bfm (bfm_id numeric PRIMARY KEY, etab_id numeric, bfm_num numeric, bfm_titre varchar(50), bfm_date date, bfm_user varchar(20));
CREATE TABLE tsc_fqe (fqe_id numeric PRIMARY KEY, etab_id numeric, fqe_num numeric, fqe_titre varchar(50), fqe_date date, fqe_user varchar(20));
CREATE TABLE tsc_be (be_id numeric PRIMARY KEY, etab_id numeric, be_num numeric, be_titre varchar(50), be_date date, be_user varchar(20));
CREATE TABLE tsc_etabcompta (etab_id numeric PRIMARY KEY, etabcompta_num_bfm integer DEFAULT 1);
CREATE TABLE tsc_caution (caution_id numeric PRIMARY KEY, hote_id numeric, caution_date_enreg timestamp, caution_encaisse boolean DEFAULT false);
CREATE TABLE tsc_facture (facture_id numeric PRIMARY KEY, hote_id numeric, facture_num_fact varchar(10), facture_mnt_fact integer, facture_date_heure timestamp, facture_date_limite date, facture_mnt_regle integer, facture_facture boolean, facture_creance boolean, facture_date_debut date, facture_date_fin date, facture_tva integer, facture_titre varchar(50), facture_coderolmre varchar(20));
CREATE TABLE tsc_journal (journal_id numeric PRIMARY KEY, hote_id numeric, journal_piece numeric, journal_num_tarif integer, journal_lib_tarif varchar(50), journal_usage smallint, journal_mnt_credit integer, journal_taux_tva integer, journal_solde_avant integer, journal_mode smallint, journal_anomalie bigint, journal_acte integer, journal_detail varchar(50), journal_mnt_debit integer, journal_date_heure timestamp, journal_date_heure_action timestamp, compte_id numeric, journal_local boolean DEFAULT false, journal_num_serie numeric, aide_id numeric, jet_id numeric, fqe_id numeric, bfm_id numeric, regime_id numeric, journal_passage_ok boolean, journal_user varchar(20), journal_majoration smallint, caution_id numeric, division_divcod varchar(50), bareme_lib varchar(50));
CREATE TABLE tsc_journalresto (journalresto_id numeric PRIMARY KEY, journal_id numeric REFERENCES tsc_journal ON DELETE CASCADE, journalresto_borne smallint, journalresto_tag varchar(50), journalresto_cft_service smallint, journalresto_cft_ticket smallint, journalresto_cft_plateau boolean DEFAULT false, journalresto_lib_tarif varchar(50), journalresto_mnt_tarif integer, facture_id numeric);
CREATE TABLE tsc_journalencaiss (journalencaiss_id numeric PRIMARY KEY, voyage_id numeric, journal_id numeric REFERENCES tsc_journal ON DELETE CASCADE, journalencaiss_etab_payeur varchar(50), journalencaiss_lieu_compens varchar(50), journalencaiss_num_chq varchar(50), journalencaiss_tireur varchar(50), be_id numeric, journalencaiss_num_fact varchar(20), journalencaiss_num_remb varchar(20), journalencaiss_paiementservice_id numeric, appli_id numeric, journalencaiss_borne smallint, journalencaiss_sepa_sdd_frst boolean, journalencaiss_sepa_rum varchar(35));
CREATE TABLE tsc_journalphotocopie (journalphotocopie_id numeric PRIMARY KEY, journal_id numeric REFERENCES tsc_journal ON DELETE CASCADE, journalphotocopie_qte integer, journalphotocopie_borne smallint);
CREATE TABLE tsc_journalreservation (journalreservation_id numeric PRIMARY KEY, journal_id numeric REFERENCES tsc_journal ON DELETE CASCADE, journalreservation_borne smallint, journalreservation_tag varchar(50), journalreservation_rsv_penalite boolean DEFAULT false, passage_id numeric);
CREATE TABLE tsc_journalcreance (journalcreance_id numeric PRIMARY KEY, journal_id numeric REFERENCES tsc_journal ON DELETE CASCADE, journalcreance_tag varchar(50), creance_id numeric, journalcreance_constat numeric, source_id numeric, typeavance_id numeric);
CREATE TABLE tsc_impaye (impaye_id numeric PRIMARY KEY, journal_piece numeric, impaye_date_heure timestamp, impaye_acquitte timestamp);
CREATE TABLE tsc_disktg (disktg_id numeric PRIMARY KEY, hote_id numeric, compte_id numeric, creance_id numeric, source_id numeric, typeavance_id numeric, disktg_mnt integer, disktg_prelevement boolean DEFAULT false, disktg_date date, hoterib_rib varchar(30), hoterib_iban varchar(34), hoterib_bic varchar(11));
CREATE TABLE tsc_journalprecontrol (journalprecontrol_id numeric PRIMARY KEY, journalprecontrol_usage smallint NOT NULL, journalprecontrol_borne smallint NOT NULL, hote_id numeric, jet_id numeric, journalprecontrol_mnt integer, journalprecontrol_date_heure timestamp with time zone NOT NULL);
CREATE TABLE tsf_histobareme (histobareme_id numeric PRIMARY KEY, histobareme_lib varchar(50), histobareme_debut date, histobareme_fin date);
CREATE TABLE tsf_histotarif (histotarif_id numeric PRIMARY KEY, histotarif_lib varchar(50), histotarif_debut date, histotarif_fin date);

-- Bank details and SEPA
CREATE TABLE tsc_etabpayeur (etabpayeur_id numeric PRIMARY KEY, etabpayeur_lib varchar(50), etabpayeur_code_banque integer, etabpayeur_logo varchar(255), etabpayeur_bic varchar(11), etabpayeur_actif boolean DEFAULT true);
CREATE TABLE tsc_lieucompens (lieucompens_id numeric PRIMARY KEY, lieucompens_lib varchar(50), lieucompens_cp varchar(10));
CREATE TABLE tsc_hoterib (hoterib_id numeric PRIMARY KEY, hote_id numeric, lieucompens_id numeric, etabpayeur_id numeric, hoterib_rib varchar(30), hoterib_iban varchar(34), hoterib_bic varchar(11), hoterib_titulaire varchar(50), hoterib_code_paiement smallint, hoterib_rib_principal boolean DEFAULT false, hoterib_cmc7 boolean DEFAULT false, hoterib_autoriseprelev boolean DEFAULT false);
CREATE TABLE tsc_hotesepa (hotesepa_id numeric PRIMARY KEY, hote_id numeric, hotesepa_rum varchar(35), hotesepa_datesignaturemandat date, hotesepa_previousrum varchar(35), hotesepa_previousintitulecreancier varchar(70), hotesepa_previousics varchar(35), hotesepa_previousibandebiteur varchar(34), hotesepa_previousbicdebiteur varchar(11));
CREATE TABLE tsc_etabrib (etabrib_id numeric PRIMARY KEY, etab_id numeric, etabrib_ics varchar(35), etabrib_num_nne varchar(20), etabrib_num_tresor varchar(20), etabrib_iban varchar(34), etabrib_bic varchar(11));
CREATE TABLE tsc_etabteneurcompte (etabteneurcompte_id numeric PRIMARY KEY, etabteneurcompte_codique varchar(20), etabteneurcompte_intitule varchar(100), etabteneurcompte_iban varchar(34), etabteneurcompte_bic varchar(11));

-- Reservations
CREATE TABLE rsv_reserv (reserv_id numeric PRIMARY KEY, reserv_borne_reserv smallint, reserv_elecom smallint, reserv_borne_self smallint, reserv_debut time, reserv_fin time, reserv_usage smallint, reserv_pour smallint, reserv_lib varchar(50), appli_id numeric, reserv_jour_reserv smallint, etab_id numeric);
CREATE TABLE rsv_passage (passage_id numeric PRIMARY KEY, hote_id numeric, passage_usage smallint, passage_reserv_manuel boolean DEFAULT false, passage_reserv_le timestamp, passage_reserv_pour date, passage_borne_self smallint, passage_borne_reserv smallint, appli_id numeric, passage_local boolean DEFAULT false, passage_num_serie numeric, passage_ok boolean DEFAULT false, passage_anomalie bigint);

-- Disposable cards, kiosk, cafeteria, shop
CREATE TABLE tsf_jetdistrib (jetdistrib_id numeric PRIMARY KEY, jetdistrib_lib varchar(20), etab_id numeric);
CREATE TABLE tsf_jet (jet_id numeric PRIMARY KEY, jetdistrib_id numeric, jet_cj bigint, tarif_id numeric, jet_active timestamp, jet_brule timestamp, jet_purge timestamp, jet_utilisateur varchar(80), jet_memo varchar(250), tarif_mnt integer, jet_limite_validite date);
CREATE TABLE ksk_transaction (transaction_id numeric PRIMARY KEY, hote_nomprenom varchar(60), jet_cj bigint, transaction_borne smallint, transaction_ip_kiosk varchar(40), transaction_date_heure timestamp, transaction_moypaiement smallint, transaction_type smallint, transaction_montant integer, transaction_ok boolean DEFAULT false, transaction_montantarendre integer, transaction_detail varchar(100), transaction_cbnumtransaction bigint, transaction_cbnumremise bigint, transaction_cbnumautorisation bigint, transaction_monnayeurmntinsere integer, transaction_monnayeurmntrendu integer);
CREATE TABLE ksk_encaiss (encaiss_id numeric PRIMARY KEY, hote_id numeric, compte_id numeric, encaiss_mnt integer);
CREATE TABLE ksk_prelev (prelev_id numeric PRIMARY KEY, hote_id numeric, compte_id numeric NOT NULL, prelev_mnt integer);
CREATE TABLE cft_famille (famille_id numeric PRIMARY KEY, famille_famille_id numeric, famille_lib varchar(50));
CREATE TABLE cft_article (article_id numeric PRIMARY KEY, famille_id numeric, tva_id numeric, article_lib varchar(50), article_nom varchar(50), article_prix_revient integer, article_nb_points integer);
CREATE TABLE cft_caisse (caisse_id numeric PRIMARY KEY, caisse_num smallint);
CREATE TABLE cft_conso (conso_id numeric PRIMARY KEY, journal_id numeric REFERENCES tsc_journal ON DELETE CASCADE, article_id numeric, conso_article varchar(50), conso_mnt integer, conso_prix_revient integer, conso_nb_point integer, tva_taux integer);
CREATE TABLE art_article (article_id numeric PRIMARY KEY, tva_id numeric, article_code varchar(20), article_nom varchar(50), article_prix_vente integer, article_prix_revient integer);
CREATE TABLE art_conso (conso_id numeric PRIMARY KEY, journal_id numeric REFERENCES tsc_journal ON DELETE CASCADE, article_id numeric, conso_prix_vente integer, conso_prix_revient integer, tva_taux integer);

-- Access control, biometrics, late arrivals, keys
CREATE TABLE acc_lecteur (lecteur_id numeric PRIMARY KEY, lecteur_lib varchar(20), lecteur_note varchar(50), lecteur_actif boolean DEFAULT false, lecteur_libre boolean DEFAULT false, lecteur_photo varchar(100), lecteur_adr_pic smallint, lecteur_type smallint, lecteur_timer_lun varchar(96), lecteur_timer_mar varchar(96), lecteur_timer_mer varchar(96), lecteur_timer_jeu varchar(96), lecteur_timer_ven varchar(96), lecteur_timer_sam varchar(96), lecteur_timer_dim varchar(96), lecteur_grille_lun varchar(96), lecteur_grille_mar varchar(96), lecteur_grille_mer varchar(96), lecteur_grille_jeu varchar(96), lecteur_grille_ven varchar(96), lecteur_grille_sam varchar(96), lecteur_grille_dim varchar(96), lecteur_pouss_lun varchar(96), lecteur_pouss_mar varchar(96), lecteur_pouss_mer varchar(96), lecteur_pouss_jeu varchar(96), lecteur_pouss_ven varchar(96), lecteur_pouss_sam varchar(96), lecteur_pouss_dim varchar(96), lecteur_telecommandable boolean DEFAULT false, lecteur_timer_ignorevacances boolean DEFAULT false);
CREATE TABLE acc_groupelecteur (lecteur_id numeric, groupe_id numeric, groupelecteur_modifie boolean DEFAULT false, groupelecteur_grille_lun char(96), groupelecteur_grille_mar char(96), groupelecteur_grille_mer char(96), groupelecteur_grille_jeu char(96), groupelecteur_grille_ven char(96), groupelecteur_grille_sam char(96), groupelecteur_grille_dim char(96), tarif_id numeric, groupelecteur_debut date, groupelecteur_fin date);
CREATE TABLE acc_hotelecteur (lecteur_id numeric, hote_id numeric, hotelecteur_modifie boolean DEFAULT false, hotelecteur_grille_lun varchar(96), hotelecteur_grille_mar varchar(96), hotelecteur_grille_mer varchar(96), hotelecteur_grille_jeu varchar(96), hotelecteur_grille_ven varchar(96), hotelecteur_grille_sam varchar(96), hotelecteur_grille_dim varchar(96), tarif_id numeric, hotelecteur_debut date, hotelecteur_fin date);
CREATE TABLE acc_regroupement (regroupement_id numeric PRIMARY KEY, regroupement_lib varchar(30), regroupement_presentmax integer, regroupement_actionpresentmax smallint, regroupement_nbpresent integer DEFAULT 0, regroupement_adr_pic smallint);
CREATE TABLE acc_regroupementlecteur (regroupement_id numeric, lecteur_id numeric);
CREATE TABLE acc_passage (passage_id numeric PRIMARY KEY, hote_id numeric, lecteur_id numeric, passage_remote boolean DEFAULT false, passage_refus boolean DEFAULT false, passage_date_heure timestamp, passage_local boolean DEFAULT false, passage_num_serie numeric);
CREATE TABLE bio_lecteur (lecteur_id numeric PRIMARY KEY, lecteur_ip varchar(40), lecteur_pic smallint, lecteur_borne smallint, lecteur_lib varchar(50), lecteur_date_heure_svg timestamp, lecteur_date_heure_restau timestamp);
CREATE TABLE bio_gabarit (gabarit_num integer PRIMARY KEY, gabarit_valeurs text, gabarit_valeurs_origine text, gabarit_seuilrejet integer, gabarit_droits integer, gabarit_timezone integer, gabarit_date_heure_svg timestamp, lecteur_lastsvg numeric);
CREATE TABLE rtd_config (config_id numeric PRIMARY KEY, config_message_prof varchar(100), config_message_tut varchar(100), config_message_sms varchar(120));
CREATE TABLE rtd_grille (grille_id numeric PRIMARY KEY, grille_lun char(168), grille_mar char(168), grille_mer char(168), grille_jeu char(168), grille_ven char(168), grille_sam char(168), grille_dim char(168), grille_lib varchar(20));
CREATE TABLE rtd_retardmotif (retardmotif_id numeric PRIMARY KEY, retardmotif_code varchar(20), retardmotif_lib varchar(50));
CREATE TABLE rtd_retard (retard_id numeric PRIMARY KEY, hote_id numeric, retard_manuel boolean DEFAULT false, retard_sms boolean DEFAULT false, retard_date_heure timestamp, retard_acquitte timestamp, retard_lettre timestamp, retard_local boolean DEFAULT false, retard_num_serie numeric, retardmotif_code varchar(20), retardmotif_lib varchar(50));
CREATE TABLE gcl_pret (pret_id numeric PRIMARY KEY, clef_id numeric, hote_id numeric, pret_fin timestamp);

-- Debts (droits constates)
CREATE TABLE drc_config (config_id numeric PRIMARY KEY, config_bourseavantrp boolean DEFAULT true, config_usesubventiontaux boolean DEFAULT false, config_usesubventionvar boolean DEFAULT false, config_useforfaitbareme boolean DEFAULT false, config_moisdebutanneesco integer DEFAULT 8);
CREATE TABLE drc_etabconfig (etabconfig_id numeric PRIMARY KEY, etab_id numeric, etabconfig_comptehebergement numeric, etabconfig_comptecreance numeric, etabconfig_comptecreancepassee numeric, etabconfig_comptecontentieux numeric, etabconfig_sourcebourse numeric, etabconfig_typeavancerappelencaiss numeric);
CREATE TABLE drc_typeavance (typeavance_id numeric PRIMARY KEY, typeavance_num integer, typeavance_lib varchar(50), compte_id numeric);
CREATE TABLE drc_source (source_id numeric PRIMARY KEY, source_lib varchar(50), compte_id numeric, typeavance_id numeric);
CREATE TABLE drc_statdrc (statdrc_id numeric PRIMARY KEY, statdrc_lib varchar(50));
CREATE TABLE drc_cloture (etab_id numeric, periode_id numeric, cloture_user varchar(20), cloture_date timestamp, PRIMARY KEY (etab_id, periode_id));
CREATE TABLE drc_blocagecreance (blocagecreance_id numeric PRIMARY KEY, blocagecreance_user varchar(20), blocagecreance_date timestamp, blocagecreance_pc varchar(50), blocagecreance_detail varchar(50));
CREATE TABLE drc_creance (creance_id numeric PRIMARY KEY, hote_id numeric, periode_id numeric, etab_id numeric, hote_mode smallint, compte_id numeric, creance_lib varchar(100), creance_constat numeric, creance_contentieux boolean DEFAULT false, creance_avis_detail text, creance_modif timestamp, blocagecreance_id numeric, division_divcod varchar(50), regime_lib varchar(30), forfait_id numeric, creance_revenu_fiscal integer, creance_nb_enfants_charge smallint, creance_infos_foyer_forcees boolean NOT NULL DEFAULT false);
CREATE TABLE drc_constat (constat_id numeric PRIMARY KEY, constat_num integer, periode_id numeric, etab_id numeric, constat_duplicata text, constat_total_forfait integer, constat_total_ro integer, constat_total_bourse integer, constat_total_aide_avant_rp integer, constat_total_rp integer, constat_total_aide_apres_rp integer, constat_total_a_verser integer, constat_total_du_par integer, constat_total_non_deductible integer);
CREATE TABLE drc_constatcreance (constat_id numeric, creance_id numeric);
CREATE TABLE drc_forfait (forfait_id numeric PRIMARY KEY, periode_id numeric, categorie_id varchar(10), etab_id numeric, regime_id numeric, forfait_mnt_forfait integer, forfait_nb_jour integer, forfait_constat numeric, forfait_mnt_1jro integer, forfait_avec_bareme boolean DEFAULT false, bareme_id numeric, forfait_mnt_1j_reversement_solidaire integer);
CREATE TABLE drc_souscreance (souscreance_id numeric PRIMARY KEY, creance_id numeric, forfait_id numeric, hote_mode smallint, categorie_id varchar(10), division_divcod varchar(50), regime_lib varchar(30), souscreance_nb_jour integer, souscreance_num integer, souscreance_constat numeric);
CREATE TABLE drc_ro (ro_id numeric PRIMARY KEY, souscreance_id numeric, ro_mnt_ro integer, ro_motif_ro varchar(50), ro_jour real, ro_constat numeric, ro_num integer);
CREATE TABLE drc_rappel (rappel_id numeric PRIMARY KEY, creance_id numeric, rappel_famille smallint, rappel_mnt_rappel integer, rappel_paiement_separe boolean DEFAULT false, rappel_avant_rp boolean DEFAULT false, rappel_constat numeric, subvention_id numeric);
CREATE TABLE drc_rmvar (rmvar_id numeric PRIMARY KEY, creance_id numeric, rmvar_num integer, rmvar_taux integer, rmvar_constat numeric);
CREATE TABLE drc_bourse (bourse_id numeric PRIMARY KEY, bourse_code_gep integer, bourse_lib varchar(50), bourse_lib_court varchar(10), bourse_part boolean DEFAULT false, bourse_nb_parttaux integer, bourse_paiement_separe boolean DEFAULT false, bourse_avant_rp boolean DEFAULT true);
CREATE TABLE drc_bourseperiode (bourse_id numeric, periode_id numeric, bourseperiode_nb_jours integer, bourseperiode_mnt_defo integer, bourseperiode_paiement_separe boolean DEFAULT false, bourseperiode_avant_rp boolean DEFAULT true);
CREATE TABLE drc_bourseattrib (bourseattrib_id numeric PRIMARY KEY, bourse_id numeric, creance_id numeric, bourseattrib_nb_part integer, bourseattrib_nb_jour integer, bourseattrib_mnt_bourse_eleve integer, bourseattrib_paiement_separe boolean DEFAULT false, bourseattrib_avant_rp boolean DEFAULT true, bourseattrib_constat numeric);
CREATE TABLE drc_baremeperiode (bareme_id numeric, periode_id numeric, bareme_plafond_1_enfant integer, bareme_plafond_2_enfants integer, bareme_plafond_3_enfants integer, bareme_plafond_4_enfants integer, bareme_plafond_5_enfants integer, bareme_plafond_enfant_supplementaire integer);
CREATE TABLE drc_subventionvar (subventionvar_id numeric PRIMARY KEY, subventionvar_lib varchar(50), subventionvar_departements varchar(255), subventionvar_sansexcedent boolean DEFAULT false);
CREATE TABLE drc_subvention (subvention_id numeric PRIMARY KEY, subvention_lib varchar(50), subvention_lib_court varchar(10), subvention_paiement_separe boolean DEFAULT false, subvention_avant_rp boolean DEFAULT true, source_id numeric, subventionvar_id numeric);
CREATE TABLE drc_subventionperiode (periode_id numeric, subvention_id numeric, subventionperiode_mnt_defo integer, subventionperiode_taux_defo integer, subventionperiode_paiement_separe boolean DEFAULT false, subventionperiode_avant_rp boolean DEFAULT true);
CREATE TABLE drc_subventionmotif (subventionmotif_id numeric PRIMARY KEY, subventionmotif_lib varchar(50), subventionmotif_supprime boolean DEFAULT false);
CREATE TABLE drc_subventionattrib (subventionattrib_id numeric PRIMARY KEY, creance_id numeric, subvention_id numeric, subventionmotif_id numeric, subventionattrib_mnt integer, subventionattrib_taux integer, subventionattrib_constat numeric, subventionattrib_num integer, subventionattrib_paiement_separe boolean DEFAULT false, subventionattrib_avant_rp boolean DEFAULT true);
CREATE TABLE drc_subventionvartranche (subventionvartranche_id numeric PRIMARY KEY, subventionvartranche_lib varchar(50), subventionvar_id numeric, subventionvartranche_base_sur_jour boolean DEFAULT false, periode_id numeric, bareme_id numeric, subventionvartranche_mnt integer, subventionvartranche_mnt_rp20 integer, subventionvartranche_mnt_rp30 integer, subventionvartranche_mnt_rp40 integer, subventionvartranche_mnt_rp100 integer);
CREATE TABLE drc_subventionvartranche_regime (subventionvartranche_id numeric, regime_id numeric);
CREATE TABLE drc_edition (edition_num integer PRIMARY KEY, edition_titre varchar(100));
CREATE TABLE drc_editiontexte (editiontexte_id numeric PRIMARY KEY, editiontexte_contenurtf text);

-- Functions and triggers kept by the ledger
CREATE FUNCTION getidtranchebaremelaplusbasse(integer, integer, boolean, numeric) RETURNS numeric LANGUAGE sql STABLE AS $$
  SELECT bareme_id FROM (SELECT bareme_id, CASE $2 WHEN 0 THEN -10 WHEN 1 THEN bareme_plafond_1_enfant WHEN 2 THEN bareme_plafond_2_enfants WHEN 3 THEN bareme_plafond_3_enfants WHEN 4 THEN bareme_plafond_4_enfants WHEN 5 THEN bareme_plafond_5_enfants
      ELSE bareme_plafond_5_enfants + bareme_plafond_enfant_supplementaire * ($2 - 5) END AS plafond
    FROM (SELECT bareme_id, NULL::numeric AS periode_id, bareme_plafond_1_enfant, bareme_plafond_2_enfants, bareme_plafond_3_enfants, bareme_plafond_4_enfants, bareme_plafond_5_enfants, bareme_plafond_enfant_supplementaire FROM tsc_bareme WHERE NOT $3
      UNION ALL SELECT bareme_id, periode_id, bareme_plafond_1_enfant, bareme_plafond_2_enfants, bareme_plafond_3_enfants, bareme_plafond_4_enfants, bareme_plafond_5_enfants, bareme_plafond_enfant_supplementaire FROM drc_baremeperiode WHERE $3 AND ($4 = -1 OR periode_id = $4)) t) b
  WHERE $1 <= plafond ORDER BY plafond LIMIT 1 $$;
CREATE FUNCTION getlibtranchebaremelaplusbasse(numeric) RETURNS varchar LANGUAGE sql STABLE AS $$
  SELECT bareme_lib FROM tsc_bareme WHERE bareme_id = (SELECT getidtranchebaremelaplusbasse(hoteinfos_revenu_fiscal, hoteinfos_nb_enfants_charge, false, -1) FROM tsf_hote JOIN tsf_hoteinfos USING (hoteinfos_id) WHERE hote_id = $1 AND (hoteinfos_revenu_fiscal IS NOT NULL OR hoteinfos_nb_enfants_charge IS NOT NULL)) $$;
CREATE FUNCTION mettre_et_historiser_bareme_journal() RETURNS trigger LANGUAGE plpgsql AS $$
DECLARE sLib varchar;
BEGIN
  IF NEW.hote_id IS NULL OR NEW.journal_acte NOT IN (1006, 1008) OR (TG_OP = 'UPDATE' AND (NEW.bfm_id IS NULL) <> (OLD.bfm_id IS NULL)) THEN RETURN NEW; END IF;
  sLib := getlibtranchebaremelaplusbasse(NEW.hote_id);
  IF sLib IS NULL THEN RETURN NEW; END IF;
  NEW.bareme_lib := sLib;
  UPDATE tsf_histobareme SET histobareme_debut = LEAST(histobareme_debut, DATE(NEW.journal_date_heure_action)), histobareme_fin = GREATEST(histobareme_fin, DATE(NEW.journal_date_heure_action)) WHERE histobareme_lib = sLib;
  IF NOT FOUND THEN INSERT INTO tsf_histobareme VALUES (nextid('TSF_HistoBareme'), sLib, DATE(NEW.journal_date_heure_action), DATE(NEW.journal_date_heure_action)); END IF;
  RETURN NEW;
END $$;
CREATE FUNCTION historiser_tarif_journal() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
  IF NEW.journal_lib_tarif IS NULL OR NEW.journal_lib_tarif = '' OR NEW.journal_date_heure_action IS NULL THEN RETURN NULL; END IF;
  UPDATE tsf_histotarif SET histotarif_debut = LEAST(histotarif_debut, DATE(NEW.journal_date_heure_action)), histotarif_fin = GREATEST(histotarif_fin, DATE(NEW.journal_date_heure_action)) WHERE histotarif_lib = NEW.journal_lib_tarif;
  IF NOT FOUND THEN INSERT INTO tsf_histotarif VALUES (nextid('TSF_HistoTarif'), NEW.journal_lib_tarif, DATE(NEW.journal_date_heure_action), DATE(NEW.journal_date_heure_action)); END IF;
  RETURN NULL;
END $$;
-- Running balance per host and account: credit - debit of every TSC_Journal line.
CREATE FUNCTION maj_solde() RETURNS trigger LANGUAGE plpgsql AS $$
BEGIN
  IF TG_OP <> 'INSERT' AND OLD.hote_id IS NOT NULL AND OLD.compte_id IS NOT NULL THEN
    UPDATE tsc_hotecomptesolde SET hotecomptesolde_solde = hotecomptesolde_solde - COALESCE(OLD.journal_mnt_credit, 0) + COALESCE(OLD.journal_mnt_debit, 0) WHERE hote_id = OLD.hote_id AND compte_id = OLD.compte_id;
  END IF;
  IF TG_OP <> 'DELETE' AND NEW.hote_id IS NOT NULL AND NEW.compte_id IS NOT NULL THEN
    INSERT INTO tsc_hotecomptesolde VALUES (NEW.hote_id, NEW.compte_id, COALESCE(NEW.journal_mnt_credit, 0) - COALESCE(NEW.journal_mnt_debit, 0))
    ON CONFLICT (hote_id, compte_id) DO UPDATE SET hotecomptesolde_solde = tsc_hotecomptesolde.hotecomptesolde_solde + EXCLUDED.hotecomptesolde_solde;
  END IF;
  RETURN NULL;
END $$;
CREATE TRIGGER maj_solde_trigger AFTER INSERT OR UPDATE OR DELETE ON tsc_journal FOR EACH ROW EXECUTE PROCEDURE maj_solde();
CREATE TRIGGER mettre_et_historiser_bareme_journal BEFORE INSERT OR UPDATE ON tsc_journal FOR EACH ROW EXECUTE PROCEDURE mettre_et_historiser_bareme_journal();
CREATE TRIGGER historiser_tarif_journal AFTER INSERT OR UPDATE ON tsc_journal FOR EACH ROW EXECUTE PROCEDURE historiser_tarif_journal();

-- Views
CREATE VIEW hotetarifprix AS SELECT tsc_hotetarif.hote_id, tsc_tarif.appli_id, tsc_tarif.tarif_id, tsc_tarif.tva_id, tsc_tarif.tarif_num_tarif, tsc_tarif.tarif_lib, tsc_tarif.tarif_couleur, tsc_prix.prix_id, tsc_prix.prix_usage, tsc_prix.prix_montant, tsc_prix.prix_borne
  FROM tsc_hotetarif JOIN tsc_tarif ON tsc_tarif.tarif_id = tsc_hotetarif.tarif_id JOIN tsc_prix ON tsc_prix.tarif_id = tsc_tarif.tarif_id;
CREATE VIEW hoteaide AS SELECT aid_hoteaide.hote_id, aid_hoteaide.aide_id, aid_hoteaide.hoteaide_montant_max, aid_hoteaide.hoteaide_date_debut, aid_hoteaide.hoteaide_date_fin, aid_hoteaide.hoteaide_nb_repas_seuil, aid_aide.source_id, aid_aide.aide_usage, aid_aide.aide_mnt_aide, aid_aide.bareme_id, aid_source.source_lib, aid_source.compte_id, tsf_hote.etab_id
  FROM aid_hoteaide JOIN aid_aide ON aid_aide.aide_id = aid_hoteaide.aide_id JOIN aid_source ON aid_source.source_id = aid_aide.source_id JOIN tsf_hote ON tsf_hote.hote_id = aid_hoteaide.hote_id;
CREATE VIEW hotedroitresto AS SELECT hote_id, droitresto_id, NULL::numeric AS droitresto_id_1 FROM tsf_hotedroitresto
  UNION ALL SELECT h.hote_id, NULL, r.droitresto_id FROM tsf_hote h JOIN tsf_regimedroitresto r ON r.regime_id = h.regime_id JOIN tsf_droitresto d ON d.droitresto_id = r.droitresto_id
  WHERE NOT EXISTS (SELECT 1 FROM tsf_hotedroitresto hd JOIN tsf_droitresto dh ON dh.droitresto_id = hd.droitresto_id WHERE hd.hote_id = h.hote_id AND dh.appli_id = d.appli_id);
CREATE VIEW hotecentrale AS SELECT tsf_hote.hote_carte, tsf_hote.hote_carte2, tsf_hote.hote_carte_codee, tsf_hote.hote_id, tsf_hote.hote_elecom, tsf_hote.hote_elenom, tsf_hote.hote_elepre, tsf_hote.hote_mode, tsf_hote.hote_carte_pass, tsf_hote.hote_cas_particulier, tsf_hote.hote_naissance, tsf_hote.hote_fiche_bloque, tsf_hote.hote_supprime, tsf_hote.hote_cache, tsf_regime.regime_id, tsf_regime.regime_lib, tsf_division.division_lib, tsf_etab.etab_id, tsf_etab.etab_nom,
  tsf_hoteprofil.hoteprofil_reserve, tsf_hoteprofil.hoteprofil_general, tsf_hoteprofil.hoteprofil_acces, tsf_hoteprofil.hoteprofil_self, tsf_hoteprofil.hoteprofil_forfait_module, tsf_hoteprofil.hoteprofil_cafeteria, tsf_hoteprofil.config_id
  FROM tsf_hote LEFT JOIN tsf_regime ON tsf_hote.regime_id = tsf_regime.regime_id LEFT JOIN tsf_division ON tsf_hote.division_id = tsf_division.division_id JOIN tsf_etab ON tsf_hote.etab_id = tsf_etab.etab_id LEFT JOIN tsf_hoteprofil ON tsf_hote.hote_id = tsf_hoteprofil.hote_id;
CREATE VIEW hoteself AS SELECT tsf_hote.hote_carte, tsf_hote.hote_carte2, tsf_hote.hote_carte_codee, tsf_hote.hote_id, tsf_hote.hote_elecom, tsf_hote.hote_elenom, tsf_hote.hote_elepre, tsf_hote.hote_elesexe, tsf_hote.hote_mode, tsf_hote.hote_carte_pass, tsf_hote.hote_cas_particulier, tsf_hote.hote_photo, tsf_hote.hote_naissance, tsf_hote.hote_fiche_bloque, tsf_hote.hote_supprime, tsf_hote.hote_cache, tsf_hote.hote_date_sortie, tsf_regime.regime_id, tsf_regime.regime_lib, tsf_division.division_divcod, tsf_etab.etab_id, tsf_etab.etab_nom,
  tsf_hoteprofil.hoteprofil_self, tsf_hoteprofil.hoteprofil_cafeteria, tsf_hoteprofil.hoteprofil_forfait_module, tsf_hoteprofil.hoteprofil_reserve, tsf_hote.hote_carte_expiration
  FROM tsf_hote LEFT JOIN tsf_regime ON tsf_hote.regime_id = tsf_regime.regime_id LEFT JOIN tsf_division ON tsf_hote.division_id = tsf_division.division_id JOIN tsf_etab ON tsf_hote.etab_id = tsf_etab.etab_id LEFT JOIN tsf_hoteprofil ON tsf_hote.hote_id = tsf_hoteprofil.hote_id
  WHERE tsf_division.division_sortante = false OR tsf_hote.division_id IS NULL;
CREATE VIEW hoteplagehoraireusage AS SELECT hote_id, appli_id, usage, semaine, bool_or(lundi) AS lundi, bool_or(mardi) AS mardi, bool_or(mercredi) AS mercredi, bool_or(jeudi) AS jeudi, bool_or(vendredi) AS vendredi, bool_or(samedi) AS samedi, bool_or(dimanche) AS dimanche
  FROM (SELECT hd.hote_id, d.appli_id, g.droitrestogrille_usage AS usage, g.droitrestogrille_semaine AS semaine,
    (c.etabconfig_j_ouvres & 2) = 2 AND position('1' in COALESCE(g.droitrestogrille_lun, '0')) > 0 AS lundi,
    (c.etabconfig_j_ouvres & 4) = 4 AND position('1' in COALESCE(g.droitrestogrille_mar, '0')) > 0 AS mardi,
    (c.etabconfig_j_ouvres & 8) = 8 AND position('1' in COALESCE(g.droitrestogrille_mer, '0')) > 0 AS mercredi,
    (c.etabconfig_j_ouvres & 16) = 16 AND position('1' in COALESCE(g.droitrestogrille_jeu, '0')) > 0 AS jeudi,
    (c.etabconfig_j_ouvres & 32) = 32 AND position('1' in COALESCE(g.droitrestogrille_ven, '0')) > 0 AS vendredi,
    (c.etabconfig_j_ouvres & 64) = 64 AND position('1' in COALESCE(g.droitrestogrille_sam, '0')) > 0 AS samedi,
    (c.etabconfig_j_ouvres & 1) = 1 AND position('1' in COALESCE(g.droitrestogrille_dim, '0')) > 0 AS dimanche
    FROM hotedroitresto hd JOIN tsf_hote h ON h.hote_id = hd.hote_id LEFT JOIN tsf_etabconfig c ON c.etab_id = h.etab_id
    JOIN tsf_droitresto d ON d.droitresto_id = COALESCE(hd.droitresto_id, hd.droitresto_id_1) JOIN tsf_droitrestogrille g ON g.droitresto_id = d.droitresto_id) t
  GROUP BY hote_id, appli_id, usage, semaine;
CREATE VIEW hotelecteur AS SELECT hote_id, lecteur_id, hotelecteur_debut AS debut, hotelecteur_fin AS fin, tarif_id, hotelecteur_grille_lun AS grille_lun, hotelecteur_grille_mar AS grille_mar, hotelecteur_grille_mer AS grille_mer, hotelecteur_grille_jeu AS grille_jeu, hotelecteur_grille_ven AS grille_ven, hotelecteur_grille_sam AS grille_sam, hotelecteur_grille_dim AS grille_dim FROM acc_hotelecteur
  UNION ALL SELECT tsf_groupehote.hote_id, lecteur_id, groupelecteur_debut, groupelecteur_fin, tarif_id, groupelecteur_grille_lun, groupelecteur_grille_mar, groupelecteur_grille_mer, groupelecteur_grille_jeu, groupelecteur_grille_ven, groupelecteur_grille_sam, groupelecteur_grille_dim
  FROM acc_groupelecteur JOIN tsf_groupehote ON tsf_groupehote.groupe_id = acc_groupelecteur.groupe_id
  WHERE NOT EXISTS (SELECT 1 FROM acc_hotelecteur hl WHERE hl.hote_id = tsf_groupehote.hote_id AND hl.lecteur_id = acc_groupelecteur.lecteur_id);
CREATE VIEW creancesolde AS SELECT drc_creance.creance_id, COALESCE(SUM(COALESCE(tsc_journal.journal_mnt_credit, 0) - COALESCE(tsc_journal.journal_mnt_debit, 0)), 0)::integer AS soldecreance
  FROM drc_creance LEFT JOIN tsc_journalcreance ON tsc_journalcreance.creance_id = drc_creance.creance_id LEFT JOIN tsc_journal ON tsc_journal.journal_id = tsc_journalcreance.journal_id AND tsc_journal.compte_id = drc_creance.compte_id
  GROUP BY drc_creance.creance_id;
CREATE VIEW creanceisboursier AS SELECT drc_creance.creance_id, COALESCE(SUM(drc_bourseattrib.bourseattrib_nb_part) > 0, false) AS isboursier
  FROM drc_creance LEFT JOIN drc_bourseattrib ON drc_creance.creance_id = drc_bourseattrib.creance_id GROUP BY drc_creance.creance_id;
CREATE VIEW cjself AS SELECT tsf_jet.jet_id, tsf_jet.jet_cj, tsf_jet.jet_active, tsf_jet.jet_brule, tsf_jet.jet_purge, tsf_jet.jet_utilisateur, tsf_etab.etab_id, tsf_etab.etab_nom, tsf_quota.quota_qte, tsc_tarif.tarif_num_tarif, tsc_tarif.tarif_lib, tsc_prix.prix_montant, tsf_quota.quota_usage
  FROM tsf_jet JOIN tsf_jetdistrib ON tsf_jet.jetdistrib_id = tsf_jetdistrib.jetdistrib_id JOIN tsf_etab ON tsf_jetdistrib.etab_id = tsf_etab.etab_id JOIN tsc_tarif ON tsf_jet.tarif_id = tsc_tarif.tarif_id JOIN tsf_quota ON tsf_jet.jet_id = tsf_quota.jet_id
  JOIN tsc_prix ON tsc_tarif.tarif_id = tsc_prix.tarif_id AND tsf_quota.quota_usage = tsc_prix.prix_usage AND tsf_quota.quota_borne = tsc_prix.prix_borne;

-- Synchronisation filter (as created by upgrade V30; used by the importtables functions)
CREATE FUNCTION get_importwhere("varchar", "varchar", "varchar", "varchar", "varchar", bool)
RETURNS "varchar" AS
$BODY$DECLARE
DateJour ALIAS FOR $1;
TableLiee ALIAS FOR $2;
AppliUsed ALIAS FOR $3;
CptAffectUsed ALIAS FOR $4;
AvecAide ALIAS FOR $5;
InclureQuota ALIAS FOR $6;
WhereCondition VarChar;
Liaison VarChar;
Journal VarChar;
BEGIN
WhereCondition :='';
Journal := '';
IF UPPER(TableLiee) = UPPER('TSF_HoteInfos') THEN
Liaison := 'H.HoteInfos_Id = ' || TableLiee || '.HoteInfos_Id';
ELSE
Liaison := 'H.Hote_Id = ' || TableLiee || '.Hote_Id';
END IF;
WhereCondition :=  'Exists (SELECT 1 FROM TSF_Hote AS H WHERE H.Hote_Supprime = False AND ' || Liaison || ' AND (H.Hote_Date_Sortie IS Null OR H.Hote_Date_Sortie > ''' || DateJour || ''') AND (H.Division_Id Is Null OR Exists (SELECT 1 FROM TSF_Division WHERE TSF_Division.Division_Sortante = False AND H.Division_Id = TSF_Division.Division_Id)))';
IF UPPER(TableLiee) = UPPER('TSC_Journal') OR UPPER(TableLiee) = UPPER('TSC_JournalResto') OR UPPER(TableLiee) = UPPER('TSC_JournalPhotocopie')  THEN
Journal := '             ( ';
IF InclureQuota THEN
Journal := Journal || '  ( ';
Journal := Journal || '    TSC_Journal.Journal_Passage_Ok ';
Journal := Journal || '    AND ';
Journal := Journal || '    ( ';
Journal := Journal || '      TSC_Journal.Journal_Date_Heure_Action::date = ''' || DateJour || '''::date ';
Journal := Journal || '      OR ';
Journal := Journal || '      Exists ( SELECT 1 ';
Journal := Journal || '               FROM TSF_Quota  ';
Journal := Journal || '               WHERE TSC_Journal.Hote_Id = TSF_Quota.Hote_Id ';
Journal := Journal || '                 AND TSF_Quota.Appli_Id IN (' || AppliUsed || ') ';
Journal := Journal || '                 AND ';
Journal := Journal || '                 ( ';
Journal := Journal || '                   ( ';
Journal := Journal || '                     Quota_Frequence IS Null ';
Journal := Journal || '                     AND (Quota_Debut IS Null OR (Quota_Debut <= ''' || DateJour || '''::date AND Quota_Debut <= Journal_Date_Heure_Action::date)) ';
Journal := Journal || '                     AND (Quota_Fin   IS Null OR (Quota_Fin   >= ''' || DateJour || '''::date AND Quota_Fin   >= Journal_Date_Heure_Action::date)) ';
Journal := Journal || '                   ) ';
Journal := Journal || '                   OR ';
Journal := Journal || '                   ( ';
Journal := Journal || '                     Quota_Frequence IS NOT Null ';
Journal := Journal || '                     AND ';
Journal := Journal || '                     ( ';
Journal := Journal || '                          (Quota_Frequence IN (1,2,3)             AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 1)) ';
Journal := Journal || '                       OR (Quota_Frequence IN (4,5,6,7,8,9,10,11) AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 8)) ';
Journal := Journal || '                       OR (Quota_Frequence = 12                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 32)) ';
Journal := Journal || '                       OR (Quota_Frequence = 13                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 100)) ';
Journal := Journal || '                       OR (Quota_Frequence = 14                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 190)) ';
Journal := Journal || '                       OR (Quota_Frequence IN (15,16)             AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 370)) ';
Journal := Journal || '                       OR (Quota_Frequence >= 17) ';
Journal := Journal || '                     ) ';
Journal := Journal || '                   ) ';
Journal := Journal || '                 ) ';
Journal := Journal || '             )  ';
Journal := Journal || '      OR  ';
Journal := Journal || '      Exists ( SELECT 1 ';
Journal := Journal || '               FROM TSF_Quota  ';
Journal := Journal || '               WHERE TSC_Journal.Jet_Id = TSF_Quota.Jet_Id ';
Journal := Journal || '                 AND TSF_Quota.Appli_Id IN (' || AppliUsed || ') ';
Journal := Journal || '                 AND ';
Journal := Journal || '                 ( ';
Journal := Journal || '                   ( ';
Journal := Journal || '                     Quota_Frequence IS Null ';
Journal := Journal || '                     AND (Quota_Debut IS Null OR (Quota_Debut <= ''' || DateJour || '''::date AND Quota_Debut <= Journal_Date_Heure_Action::date)) ';
Journal := Journal || '                     AND (Quota_Fin   IS Null OR (Quota_Fin   >= ''' || DateJour || '''::date AND Quota_Fin   >= Journal_Date_Heure_Action::date)) ';
Journal := Journal || '                   ) ';
Journal := Journal || '                   OR ';
Journal := Journal || '                   ( ';
Journal := Journal || '                     Quota_Frequence IS NOT Null ';
Journal := Journal || '                     AND ';
Journal := Journal || '                     ( ';
Journal := Journal || '                          (Quota_Frequence IN (1,2,3)             AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 1)) ';
Journal := Journal || '                       OR (Quota_Frequence IN (4,5,6,7,8,9,10,11) AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 8)) ';
Journal := Journal || '                       OR (Quota_Frequence = 12                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 32)) ';
Journal := Journal || '                       OR (Quota_Frequence = 13                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 100)) ';
Journal := Journal || '                       OR (Quota_Frequence = 14                   AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 190)) ';
Journal := Journal || '                       OR (Quota_Frequence IN (15,16)             AND Journal_Date_Heure_Action::date >= (CURRENT_DATE - 370)) ';
Journal := Journal || '                       OR (Quota_Frequence >= 17) ';
Journal := Journal || '                     ) ';
Journal := Journal || '                   ) ';
Journal := Journal || '                 ) ';
Journal := Journal || '             )  ';
Journal := Journal || '    ) ';
Journal := Journal || '  ) ';
ELSE
Journal := Journal || '  ( ';
Journal := Journal || '    TSC_Journal.Bfm_Id IS Null  ';
Journal := Journal || '    AND ';
Journal := Journal || '    ( Exists ( SELECT 1 ';
Journal := Journal || '               FROM TSC_CptAffect ';
Journal := Journal || '               WHERE TSC_CptAffect.CptAffect_Application IN (' || CptAffectUsed || ') ';
Journal := Journal || '                 AND TSC_Journal.Compte_Id = TSC_CptAffect.Compte_Id ';
Journal := Journal || '              )  ';
Journal := Journal || '    ) ';
Journal := Journal || '  ) ';
END IF;
Journal := Journal || '    OR ';
Journal := Journal || '    ( ' || AvecAide || ' ';
Journal := Journal || '      AND ';
Journal := Journal || '      TSC_Journal.Aide_Id IS NOT Null ';
Journal := Journal || '      AND ';
Journal := Journal || '      Exists ( SELECT 1 ';
Journal := Journal || '               FROM AID_HoteAide AS HA ';
Journal := Journal || '               WHERE HA.Hote_Id = TSC_Journal.Hote_Id ';
Journal := Journal || '                 AND HA.Aide_Id = TSC_Journal.Aide_Id ';
Journal := Journal || '                 AND ( HA.HoteAide_Date_Debut IS Null OR HA.HoteAide_Date_Debut <= TSC_Journal.Journal_Date_Heure_Action ) ';
Journal := Journal || '                 AND ( HA.HoteAide_Date_Fin   IS Null OR HA.HoteAide_Date_Fin   >= TSC_Journal.Journal_Date_Heure_Action ) ';
Journal := Journal || '              )  ';
Journal := Journal || '    ) ';
Journal := Journal || '  ) ';
Journal := Journal || '  AND ';
Journal := Journal || '  ( ';
Journal := Journal || '    ( Exists (SELECT 1 FROM TSF_Jet WHERE TSF_Jet.Jet_Brule IS Null AND TSF_Jet.Jet_Purge IS Null AND TSF_Jet.Jet_Id = TSC_Journal.Jet_Id) ) ';
Journal := Journal || '    OR ';
Journal := Journal || '    ( '  || WhereCondition || ') ';
Journal := Journal || '  ) ';
WhereCondition := Journal;
END IF;
RETURN WhereCondition;
END;
$BODY$
LANGUAGE 'plpgsql' IMMUTABLE;
CREATE FUNCTION get_importwhere("varchar", "varchar", "varchar", "varchar", "varchar")
RETURNS "varchar" AS
$BODY$DECLARE
DateJour ALIAS FOR $1;
TableLiee ALIAS FOR $2;
AppliUsed ALIAS FOR $3;
CptAffectUsed ALIAS FOR $4;
AvecAide ALIAS FOR $5;
BEGIN
RETURN get_importwhere(DateJour, TableLiee, AppliUsed, CptAffectUsed, AvecAide, True);
END;
$BODY$
LANGUAGE 'plpgsql' IMMUTABLE;

CREATE FUNCTION updateserveurid() RETURNS void LANGUAGE plpgsql AS $$
DECLARE r record; m numeric;
BEGIN
  -- After an import, every counter is moved past the highest id its table now holds.
  FOR r IN SELECT serveurid_nom_table AS t, lower(split_part(serveurid_nom_table, '_', 2)) || '_id' AS c FROM zzz_serveurid LOOP
    IF EXISTS (SELECT 1 FROM information_schema.columns WHERE table_name = lower(r.t) AND column_name = r.c) THEN
      EXECUTE format('SELECT max(%I) FROM %I', r.c, lower(r.t)) INTO m;
      UPDATE zzz_serveurid SET serveurid_prochain_id = GREATEST(serveurid_prochain_id, COALESCE(m, 0) + 1) WHERE serveurid_nom_table = r.t;
    END IF;
  END LOOP;
END $$;

-- Configuration rows (no data)
INSERT INTO zzz_parametre VALUES ('VersionBDD', '53'), ('ConfigNumBeFqeCommun', 'False'), ('UseStagiaire', 'False'), ('UsePlanning', 'False'), ('UseQuota', 'False'), ('UseAccesPeage', 'False'), ('UseBiometrie', 'False'), ('UseRevenuFiscalAuLieuDeQF', 'False'), ('SynchroEnCoursDebut', ''),
  ('SmtpServeur', ''), ('SmtpPort', '25'), ('SmtpLoginRequis', 'False'), ('SmtpLogin', ''), ('SmtpPwd', ''), ('SmtpPwdSecure', 'False'), ('MailSortant', '0');
INSERT INTO zzz_config (config_id, config_pdj_use, config_pdj_debut, config_pdj_fin, config_coll_use, config_coll_debut, config_coll_fin, config_dej_use, config_dej_debut, config_dej_fin, config_gout_use, config_gout_debut, config_gout_fin, config_din_use, config_din_debut, config_din_fin)
  VALUES (1, false, '07:00', '08:59', false, '09:00', '10:59', true, '11:00', '14:29', false, '14:30', '17:59', false, '18:00', '21:00');
INSERT INTO drc_config (config_id) VALUES (1);
INSERT INTO zzz_sepa DEFAULT VALUES;
-- One row per value of the Appli enumeration (34 and 35 are added by V54 and V56); active once Appli_Azip holds an activation code.
INSERT INTO tsf_appli (appli_id, appli_lib) VALUES (1, 'Self'), (2, 'Retard'), (3, 'Cafétéria'), (4, 'Gestion des aides'), (5, 'Gestion des clés'), (6, 'Accès'), (7, 'Bail'), (8, 'Photocopie'), (11, 'Droits constatés'),
  (13, 'AGDE'), (15, 'Article à vendre'), (16, 'Gestion couchage'), (19, 'Réservation'), (20, 'Accès self'), (21, 'Accès cafétéria'), (22, 'Kiosk'), (23, 'JTA'), (24, 'Version PDA'), (33, 'VigieTalon'), (36, 'Noemys'), (37, 'PassBus'), (53, 'JEM');
