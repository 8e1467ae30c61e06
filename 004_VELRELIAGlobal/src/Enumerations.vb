' Enumerations of VELRELIA.Global (namespace VELRELIA.Global, the root namespace). Numbers shown
' by the SQL and comments of the code are kept; names that the code stores under one name and
' reads under another share one value. Values the code does not show are marked "chosen".

''' <summary>Application (TSF_Appli.Appli_Id). Values 1, 3, 4, 6, 8, 11, 15 come from the SQL.</summary>
Public Enum Appli
    Indefini = -1       ' no application (also "no account application", Data.GetCompteAffectAppli)
    Toutes = 0
    Self = 1
    Retard = 2          ' 2, 5, 16 chosen to fit the board applications 003 polls (frmTransPIC.GetCarte)
    Cafeteria = 3
    Gestion_Aide = 4
    GestClef = 5
    Acces = 6
    Bail = 7            ' chosen
    Photocopie = 8
    DRC = 11
    ArticleAVendre = 15
    Gestion_Couchage = 16
    Reservation = 19    ' 19 and 22: the other boards of the meal container (frmTransPIC.GetCarte)
    AccesSelf = 20      ' chosen
    AccesCafet = 21     ' chosen
    Kiosk = 22
    Noemys = 36         ' chosen
    PassBus_GarbeDor = 37 ' chosen
    ' CptAffect_Application codes of the disposable-card accounts (Journal.AjouterLiaisonCpt4CJ)
    AGDE = 13
    JTA = 23
    VigieTalon = 33
    JEM = 53
    ' One application under several names (stored under one, read under another)
    TurboSelf = Self : eCantine = Self : GestionRepas = Self : Selfcare = Self : ParkingLocal = Self
    ePeriscolaire = Retard : RTD = Retard
    Cafet = Cafeteria : eAnimation = Cafeteria : CheckIn = Cafeteria : RencontreDistribPIC = Cafeteria : DeliveryConnect = Cafeteria : CIBEUL = Cafeteria
    Restauration = Gestion_Aide
    Gestion_Clef = GestClef : JumpCoupon = GestClef
    eAccesContactSec = Acces : CheckOut = Acces : Landerix = Acces
    eLaverie = Photocopie : CopyRight = Photocopie
    Creance = DRC
    eRestauration = Reservation : Reserva = Reservation : Repas = Reservation
    ECS = Kiosk : KioskParking = Kiosk : ServeurDepileur = Kiosk : PlateformeAppliquee = Kiosk
End Enum

''' <summary>Meal slot (Journal_Usage, Prix_Usage, Quota_Usage...); 1 to 5 in the order of the day.</summary>
Public Enum Usage
    Tous = 0
    Petit_Dejeuner = 1
    Collation = 2
    Dejeuner = 3
    Gouter = 4
    Diner = 5
    Extra = 6
    Autre = 7   ' chosen
    Acces = 8   ' chosen
End Enum

''' <summary>Diner type (Hote_Elecom).</summary>
Public Enum TypeHote
    Eleve = 0
    Commensal = 1
    Stagiaire = 2
    Jetable = 3
    TiersPayant = 4 ' chosen
End Enum

''' <summary>Billing mode (Hote_Mode); the other names label the same three values.</summary>
Public Enum Mode
    Argent = 0
    Forfait = 1
    ForfaitModule = 2
    Inactif = 0 : Permanent = 1 : Resident = 2
    Solde = Argent : Prépayé = Forfait
End Enum

''' <summary>Journal act (TSC_Journal.Journal_Acte, EventFiche_Acte). 10xx shown by the SQL; 11xx chosen.</summary>
Public Enum Acte
    Encaissement = 1001
    Remboursement = 1003
    Transfert = 1004
    Self = 1006
    Cafeteria = 1008
    Photocopie = 1009
    Acces = 1011
    Majoration = 1014
    Reservation = 1101
    Retard = 1102
    ArticleAVendre = 1103
    DroitsConstates = 1104
    EquilibrageCreance = 1105
    TropPercuAvance = DroitsConstates ' the DRC lines a funding source gave: DRC.RecalculerCreance deducts them from what it still owes
    Synchro_NpdcFenraren = 1107
    Synchro_IdfRenmemex = 1108
    Synchro_IdfRenmemex_AppliquerInscription = 1109
    Synchro_IdfRenmemex_RazTranche = 1110
    Validation_BFM = 1111
    Suppression_BFM = 1112
    Modif_Regime = 1113
    Modif_Mode = 1114
    Modif_Infos_Foyer = 1115
    Modif_Division = 1116
    Clôture_OR = 1117
    Restaurant = Cafeteria : Venda = Cafeteria
    Restauration = Self : ACCONTRCHARGE = Self
    ACVENTECMPT = ArticleAVendre : ACVENTEART = ArticleAVendre
End Enum

''' <summary>Journal acts of the debt (DRC) module, same numbers as Acte.</summary>
Public Enum TypeActe
    Encaissement = 1001
    Prelevement = 1002
    Remboursement = 1003
    Transfert = 1004
    ModifUtilisationAvance = 1005
    GrandMenage = 1006
End Enum

''' <summary>Record events of the pupil import (EventFiche_Acte); chosen.</summary>
Public Enum EventFicheActe
    RecuperationSieclePleine = 1120
    RecuperationSiecleVide = 1121
End Enum

''' <summary>Account assignment (TSC_CptAffect.CptAffect_Application): application x diner type.</summary>
Public Enum CompteAffecte
    SelfEleves = 10 : SelfStagiaires = 11 : SelfCommensaux = 12 : SelfJetables = 13
    CafetEleves = 20 : CafetStagiaires = 21 : CafetCommensaux = 22 : CafetJetables = 23
    PhotocopEleves = 30 : PhotocopStagiaires = 31 : PhotocopCommensaux = 32 : PhotocopJetables = 33
    AccueilEleves = 40 : AccueilStagiaires = 41 : AccueilCommensaux = 42 : AccueilJetables = 43
    AccesEleves = 50 : AccesStagiaires = 51 : AccesCommensaux = 52 : AccesJetables = 53
    Bail = 60
    CautionCle = 70
    ArticleAVendreEleves = 80 : ArticleAVendreStagiaires = 81 : ArticleAVendreCommensaux = 82 : ArticleAVendreJetables = 83
End Enum

''' <summary>User right (TSF_DroitGroupe.DroitGroupe_Droit_Soft); the name suffix picks the menu.</summary>
Public Enum Droit
    Self = 1 : Self_Historique = 2 : Self_Edition = 3 : Self_Configuration = 4
    Cafeteria = 5 : Cafeteria_Historique = 6 : Cafeteria_Edition = 7 : Cafeteria_Configuration = 8
    Reservation = 9 : Reservation_Historique = 10 : Reservation_Edition = 11 : Reservation_Configuration = 12
    Retard = 13 : Retard_Historique = 14 : Retard_Edition = 15 : Retard_Configuration = 16
    Acces = 17 : Acces_Historique = 18 : Acces_Edition = 19 : Acces_Configuration = 20
    Photocopie = 21 : Photocopie_Historique = 22 : Photocopie_Edition = 23 : Photocopie_Configuration = 24
    GestClef = 25 : GestClef_Historique = 26 : GestClef_Edition = 27 : GestClef_Configuration = 28
    Aide = 29 : Aide_Historique = 30 : Aide_Edition = 31 : Aide_Configuration = 32
    Sondage = 33 : Sondage_Historique = 34 : Sondage_Edition = 35 : Sondage_Configuration = 36
    ArticleAVendre_Configuration = 37
    Comptabilite_Configuration = 38
    Fiches_Eleves = 39
    Fiches_Commensaux = 40
    Etablissements_Autorises_Affichage = 41
End Enum

''' <summary>Right of the archive step V31 (DroitGroupe_Droit_Soft); chosen.</summary>
Public Enum GroupeDroit
    ConsulterArchive = 136
End Enum

''' <summary>Access level of a right (DroitGroupe_Type_Acces); 2 = full, as the upgrade SQL writes it.</summary>
Public Enum TypeAcces
    AucunAcces = 0
    AccesTotal = 2
End Enum

Public Enum GroupeType
    Tout = TypeAcces.AccesTotal
End Enum

''' <summary>Exchanges with the Npdc/Fenraren platform (EventSynchro_SousActe).</summary>
Public Enum SousActe
    NpdcFenrarenHote = 1
    NpdcFenrarenConso = 0   ' GetSousActeASynchroniser writes its decision under key 0
    NpdcFenrarenReserv = 3
    NpdcFenrarenPaiement = 4
End Enum

''' <summary>
''' Anomaly: bit number in Journal_Anomalie and key of the Anomalie resources. 4 opposition,
''' 5 presence, 6 meal not planned, 7 terminal, 8 time slot, 10 quota, 18 closed, 22 left, 23
''' late are the numbers the code shows; the others are chosen.
''' </summary>
Public Enum Anomalie
    SoldeInsuffisant = 1
    Passage_multiple = 2
    Carte_oubliee = 3
    Repas_non_prevu = 6
    UsageKO = 9
    Quota_atteint = 10
    Repas_non_reserve = 11
    Repas_reserve_non_consomme = 12
    CarteRemplaceMalUtiliseeParStagiaire = 13
    CarteRemplaceMalUtiliseeParResident = 14
    Theorique = 15
    SoldeSelfInsuffisant = SoldeInsuffisant
    PassageSelfMultiple = Passage_multiple
    UsageNonReserve = Repas_non_reserve
End Enum

''' <summary>Anomaly resource keys of the photocopy checks.</summary>
Public Enum AnomalieClass
    PresencePhotocopInvalide = 5
    SoldeNegatifAtteint = Anomalie.SoldeInsuffisant
End Enum

''' <summary>Surcharge reason (TSC_Majoration.Majoration_Objet, Journal_Majoration); 0 = none.</summary>
Public Enum Majoration
    Repas_non_prevu = 1
    Repas_non_reserve = 2
    Passage_multiple_non_autorise = 3
    Carte_oubliee = 4
    Repas_reserve_non_consomme = 5
    Quota_atteint = 6
    Carte_Distribuee_Kiosk = 7
End Enum

''' <summary>Surcharge type (Majoration_Type): 1 = rate, otherwise an amount.</summary>
Public Enum MajorationType
    Pourcentage = 1
End Enum

''' <summary>Regional authority (EtabConfig_Collectivite; bit value-1 of parameter Collectivite).</summary>
Public Enum CollectiviteSpecificite
    IdfRenmemex = 1
    NpdcFenraren = 2
    Alsace = 3
End Enum

''' <summary>Day a booking is for (Reserv_Pour), as a number of school days from today.</summary>
Public Enum AujourdhuiDemain
    Aujourdhui = 0
    Demain = 1
    ApresDemain = 2
End Enum

' --- Smaller enumerations: other names for the codes above, bit numbers, sentinels ---

Public Enum ElementCommunType
    Eleve = TypeHote.Eleve
    Commensal = TypeHote.Commensal
    Stagiaire = TypeHote.Stagiaire
End Enum

Public Enum EleCom
    Stagiaire = TypeHote.Stagiaire
End Enum

Public Enum HoteCommensaux
    Eleve = TypeHote.Eleve
    Personnel = TypeHote.Commensal
    Aucun = TypeHote.Stagiaire
End Enum

Public Enum EnumEleveMode
    Externe = TypeHote.Eleve
    Collectif = TypeHote.Stagiaire
End Enum

Public Enum ProfilHote
    Actif = TypeHote.Eleve
End Enum

Public Enum Exclure
    Oui = TypeHote.Eleve
End Enum

Public Enum HoteMode
    Externe = Mode.Argent
    Interne = Mode.Forfait
    Demi_Pensionnaire = Mode.ForfaitModule
End Enum

Public Enum THoteMode
    Acces = 0
    NonAutorise = 1
    Autorise = 2
End Enum

Public Enum EnumHoteMode
    Externe = Mode.Argent
    Collectif = Mode.ForfaitModule  ' as EnumEleveMode.Collectif; CollectiviteIdfRenmemex.AttribuerTarifSelf spells these modes 0 and 2
    Famille = Mode.Forfait
End Enum

Public Enum EnumApli
    CantineScolaire = Appli.Self
End Enum

''' <summary>Rappel_Famille of DRC_Rappel (same codes as DRC.Rappel.Famille).</summary>
Public Enum FamilleRappel
    Encaissement = 1
    Prelevement = 2
    Reaffectation = 3
    ReaffectationPrelev = 4
    ReaffectationSubv = 5
End Enum

Partial Public Class DRC
    Public Class Rappel
        Public Enum Famille
            CIEncaiss = FamilleRappel.Encaissement
            HebergementRappel = FamilleRappel.Prelevement
            CIRappel = FamilleRappel.Reaffectation
            RO = FamilleRappel.ReaffectationPrelev
            SubvRO = FamilleRappel.ReaffectationSubv
        End Enum
    End Class
End Class

''' <summary>Use of a replacement card (CarteRemplace_Emploi).</summary>
Public Enum CarteRemplaceEmploi
    carteDistribue = 1
    carteJournee = 2
End Enum

''' <summary>State of a disposable card (CarteJetable.GetSituation).</summary>
Public Enum EtatCarteJet
    Valide = 0
    Inactive = 1
    Brulee = 2
    Perimee = 3
    Purgee = 4
End Enum

''' <summary>Bits of TSF_ExploitSelf.ExploitSelf_Autorisations (checks switched off).</summary>
Public Enum ExploitSelf_Self
    Pas_Verif_Repas_Prevu = 1
    Pas_Verif_Opposition = 2
    Pas_Verif_PH = 3
    Pas_Verif_Tous_Usages = 4
    Pas_Verif_Res_Flexible = 5
End Enum

''' <summary>Bits of TSF_HoteProfil.HoteProfil_Self.</summary>
Public Enum ExploitSelf_Profil
    PasseMultiple = 1
End Enum

''' <summary>Bits of TSF_HoteProfil.HoteProfil_Acces.</summary>
Public Enum HOTEPROFIL_ACCES
    IGNORE_P_H = 1
    IND_PMQ = 2
    IND_PMTQ = 3
    CARTE_PASS = 4
End Enum

''' <summary>Direction of an access reader (ACC_Lecteur.Lecteur_Type).</summary>
Public Enum LecteurType
    LECTEUR_ENTRANT = 0
    LECTEUR_SORTANT = 1
End Enum

''' <summary>Action when a grouping is full (ACC_Regroupement.Regroupement_ActionPresentMax).</summary>
Public Enum ActionPresentMax As Short
    Aucune = 0
End Enum

Public Enum Bit
    Un = 1
    Deux = 2
End Enum

''' <summary>Function of a special card (ZZZ_CarteSpecial.CarteSpecial_Fonction).</summary>
Public Enum CarteSpeciale
    AucuneFonction = 0
End Enum

''' <summary>Account class asked of Data.GetDefaultCompte.</summary>
Public Enum RessourceCompte
    GestionRepas = 4
    MajorationTicketRepas = 7
End Enum

Public Enum DroitDAccesAuCompte
    Utilisation = RessourceCompte.GestionRepas
End Enum

''' <summary>Replacement ticket handed out at the kiosk: anomaly bit of the surcharge it triggers.</summary>
Public Enum ActeLogistique
    Ticket_Repas_Remplace = Anomalie.Carte_oubliee
End Enum

Public Enum TypeDroit
    TicketRepas = Majoration.Carte_Distribuee_Kiosk
End Enum

''' <summary>Terminal whose tariff the kiosk applies.</summary>
Public Enum Table
    Tarif = 1
End Enum

Public Enum Tri
    Division = 1
End Enum

''' <summary>DRC_RMVar.RMVar_Num of the current discount.</summary>
Public Enum RemiseSelonTranche
    ActuellementAvecTrancheActuelle = 1
End Enum

Public Enum Etablissement
    Tous = -1
End Enum

Public Enum Carte
    AucuneCarte = -1
End Enum

''' <summary>Process names of the applications a person may be in front of (Data.Verifications).</summary>
Public Enum ApplisAvecPeutEtrePersonneDevantEcran
    Kiosk = 0
End Enum
