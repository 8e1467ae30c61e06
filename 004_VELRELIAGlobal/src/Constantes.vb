''' <summary>
''' Cette classe définit des constantes DU PROJET.
''' </summary>
Public Class Constantes

    'Début et Fin du service du PdJ
    Public Const PDJ_DEBUT As DateTime = #5:00:00 AM#
    ''' <summary>
    ''' Every end time is at :59 and the next service starts an hour before it, so windows overlap.
    ''' For example, 9:30 falls in both the breakfast and the snack window. Time-only literals carry
    ''' the date 1 January of year 1, so any comparison must use the time of day only.
    ''' </summary>
    Public Const PDJ_FIN As DateTime = #9:59:00 AM#

    'Début et Fin du service de la Collation
    Public Const COLL_DEBUT As DateTime = #9:00:00 AM#
    Public Const COLL_FIN As DateTime = #10:59:00 AM#

    'Début et Fin du service du Déjeuner
    Public Const DEJ_DEBUT As DateTime = #10:00:00 AM#
    Public Const DEJ_FIN As DateTime = #3:59:00 PM#

    'Début et Fin du service du Goûter
    Public Const GOUT_DEBUT As DateTime = #3:00:00 PM#
    Public Const GOUT_FIN As DateTime = #5:59:00 PM#

    'Début et Fin du service de la Dinette
    Public Const DIN_DEBUT As DateTime = #5:00:00 PM#
    Public Const DIN_FIN As DateTime = #10:59:00 PM#

    'Identifications-----------------------------------------
    'declaration de la largeur par défaut des colonnes utilisees dans 
    ' les vues Infragistics. (uniqueidentifier, name, unite, vms, ...)
    Public Const GRD_WIDTH_BORNE As Integer = 30
    Public Const GRD_WIDTH_APPLI As Integer = 80
    Public Const GRD_WIDTH_ELECOM As Integer = 90
    Public Const GRD_WIDTH_DATE As Integer = 75
    Public Const GRD_WIDTH_DATE_HEURE As Integer = 110
    Public Const GRD_WIDTH_USAGE As Integer = 120
    Public Const GRD_WIDTH_SELECT As Integer = 30

    'Declaration des constantes pour la gestion de IDCH<->IdCompte
    Public Const COMPTE_INEXISTANT As Integer = -99
    ''' <summary>
    ''' Negative values mark special accounts, while 0 to 3 are payment modes.
    ''' </summary>
    Public Const COMPTE_PRESTATAIRE_RESTO As Integer = -4
    Public Const COMPTE_IMPAYE As Integer = -3
    Public Const COMPTE_PAIEMENT_EN_LIGNE As Integer = -2
    Public Const COMPTE_DISKTG As Integer = -1
    Public Const COMPTE_VIREMENT As Integer = 0
    Public Const COMPTE_ESPECE As Integer = 1
    Public Const COMPTE_CHEQUE_BANCAIRE As Integer = 2
    Public Const COMPTE_CARTE_BANCAIRE As Integer = 3


    'Déclaration constante pour la gestion du produit plateau de la cuisine :
    'la valeur dans la base est nullable ,ce qui ne nous permet pas d'utiliser la clé dans les relations.(donc on lui donne un id negatif)
    Public Const CAFET_FAMILLE_PLATEAU As Integer = -1

    'déclaration constante pour versionnage de la base de donnée
    Public Const VERSION_BDD As Integer = 57
    Public Const VERSION_POSTGRESQL As String = "9.2"

    'Declarations globales concernant la valeur de 65525, qu'on appellera CJ pour compte jeune, et définie par les ame
    'plus petite valeur pour un id de compte depuis libra.
    Public Const CJ As Integer = 65525

    ''' <summary>
    ''' Each list is a single string of application ids separated by ", ", so editing a list means
    ''' editing this text.
    ''' </summary>
    Public Const LIST_APPLI_TARIF As String = "1, 3, 6, 8, 15"
    Public Const LIST_APPLI_OPPOSITION As String = "1, 3, 6, 8"
    Public Const LIST_APPLI_QUOTA As String = "1, 3, 5, 6, 8"
    Public Const LIST_APPLI_RESERVATION As String = "1, 3"
    Public Const LIST_APPLI_AIDE As String = "1, 3"
    Public Const LIST_APPLI_ACCES_PERMIS As String = "1, 2, 3, 6, 8"
    Public Const LIST_APPLI_COMPTES_DEDIES As String = "4, 11"

    'declaration pour limiter le nombre d'éléments dans les menu deroullants (le dropdown d'ultrawingrid repartit sur plusieurs pages si EnableAutoSizing activé)
    Public Const MAX_DROPDOWN_ITEMS As Integer = 30

    'declaration de constantes chaines de caractéres
    Public Const MAIL_SAV As String = "sav@editeur.example"

    Public Const PAIEMENT_WEB_PASSE_PRIVE As String = "Mot de passe privé"

    'Déclaration de la taille maximale des messages
    Public Const MSG_TAILLE_MAX As Integer = 1000
    Public Const NOM_USER_HYPER As String = "HYPER"
    ''' <summary>
    ''' This is tied to COMPTE_INEXISTANT (-99), so changing that constant changes this user id too.
    ''' </summary>
    Public Const ID_USER_HYPER As Integer = COMPTE_INEXISTANT
    Public Const ID_USER_ADMIN As Integer = 1
    ''' <summary>
    ''' The value -1 is also used by COMPTE_DISKTG, CAFET_FAMILLE_PLATEAU and ID_NOTE_ARCHIVE, so
    ''' only context tells these apart.
    ''' </summary>
    Public Const ID_USER_ARCHIVE As Integer = -1
    Public Const START_ARCHIVE As Integer = 2

    'Déclaration pour identifier les id_borne de l'archive
    Public Const ID_NOTE_ARCHIVE As Integer = -1
    Public Const ID_NOTE_BACKUPONLINE_ECHEC As Integer = -2
    Public Const ID_NOTE_BACKUPONLINEBIO_ECHEC As Integer = -3
    Public Const ID_NOTE_SYNCHROCHARLEMAGNE_IMPORT_ECHEC As Integer = -4
    Public Const ID_NOTE_SYNCHROCARTEREGION_IMPORT_ECHEC As Integer = -5
    Public Const ID_NOTE_SYNCHROOMTLVS_OPPOSITION_ECHEC As Integer = -6
    ''' <summary>
    ''' The values run from -1 to -6 and then -8, and no constant here holds -7.
    ''' </summary>
    Public Const ID_NOTE_SYNCHROAUTOMATIQUE_ECHEC As Integer = -8

    'Declaration pour la compare des prenoms
    Public Const NB_CHAR_COMPARE_PRENOM As Integer = 7

    'Valeur du champ USR_CREATION_YYCOMPTE de la table COMPTE pour connaitre le numero de carte remplacé
    Public Const CARTE_REMPLACE_IMPRIMEE As Integer = 11

    'Publipostage
    Public Const DELAI_SYNCHRO_CENTRALE As Integer = 30

    Public Const KIOSK_COMPTE_DRC As String = "Forfait Cantine/Héberg."
    'déclaration de constante Borne réservation
    Public Const LIB_BORNE_RESERV_FENRAREN As String = "Internet Fenraren"

End Class 'Constantes
