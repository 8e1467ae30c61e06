-- Demo data of the README example (run after 004_VELRELIAGlobal/sql/base.sql): the Self (not activated) on terminal 1,
-- establishment 1, diner 10 (pupil, money mode, card 12345678 valid until 2099, 10.00 on his account) allowed every day at tariff A (4.00).
UPDATE TSF_Appli SET Appli_Nb_Bornes_Used = 1 WHERE Appli_Id = 1;
INSERT INTO TSF_Etab VALUES (1, 'Lycée', NULL); INSERT INTO TSF_EtabConfig (Etab_Id) VALUES (1); INSERT INTO TSF_ExploitSelf (Etab_Id) VALUES (1); INSERT INTO RSV_Config VALUES (1, 0, 2, 0, 0);
INSERT INTO TSF_Hote (Hote_Id, Etab_Id, Hote_Elecom, Hote_Elenom, Hote_Mode, Hote_Carte, Hote_Carte_Expiration) VALUES (10, 1, 0, 'DUPONT', 0, 12345678, '2099-12-31');
INSERT INTO TSF_HoteProfil (HoteProfil_Id, Hote_Id) VALUES (10, 10);
INSERT INTO TSF_DroitResto VALUES (1, 1, 0, true, 1, NULL, 'Midi');
INSERT INTO TSF_DroitRestoGrille SELECT 1, 1, 1, 3, g, g, g, g, g, g, g FROM repeat('1', 168) g;
INSERT INTO TSF_HoteDroitResto VALUES (1, 10);
INSERT INTO TSC_Tarif VALUES (1, NULL, 1, 5, 'Tarif A', NULL); INSERT INTO TSC_Prix VALUES (1, 1, 3, 400, 1); INSERT INTO TSC_HoteTarif VALUES (1, 10);
INSERT INTO TSC_Compte VALUES (1, 'Self élèves', '4111', 1, false), (2, 'Repas', '7061', 1, false);
INSERT INTO TSC_CptAffect VALUES (1, 1, 1, 10), (2, 1, 2, 10);
INSERT INTO TSC_Journal (Journal_Id, Hote_Id, Compte_Id, Journal_Mnt_Credit, Journal_Acte, Journal_Date_Heure_Action, Journal_Passage_Ok)
  VALUES (NextId('TSC_Journal'), 10, 1, 1000, 1001, current_date - 1, true);
