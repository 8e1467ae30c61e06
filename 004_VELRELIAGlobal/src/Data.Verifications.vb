' Shared yes/no checks on people (hotes), cards, oppositions, days and settings, mostly answered
' by reading the database through BDD.ExecuteSelect with SQL built by string concatenation. On a
' query error, most checks show BDD.ErrorMessage in a MessageBox and return False, or
' AucuneFonction for the card-type check. Several checks come in pairs: the id overload reads one
' row and passes its columns to a value overload that holds the rule, so the rule can also be used
' on values already loaded. IsAccesPermis chains these checks: record validity, then card
' validity, then a per-application check, writing the first failure in red to Variables.Rapport.
' Day checks read ListEtabConfig by establishment id, and an id of 0 means the lowest key from 1
' to 99.
Imports System.Data
Imports VELRELIA.DataClass
Imports VELRELIA.Conversion
Imports System.Windows.Forms
Imports System.Drawing
Imports VELRELIA.Ressources
Imports System.Text
Imports Infragistics.Win.UltraWinEditors
Imports Infragistics.Win.UltraWinGrid
Imports System.Drawing.Printing
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports Infragistics.Win.UltraWinToolbars
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports VELRELIA.Mail
Imports VELRELIA.SMS
Imports LitJson
Imports VELRELIA.Printing
Imports VELRELIA.Environnement
Imports VELRELIA.Ressources.Textes
Imports VELRELIA.Ressources.Memoires
Imports Infragistics.Win.UltraWinTabControl
Imports VELRELIA.Validation
Imports System.Runtime.CompilerServices


Partial Public Class Data

    ''' <summary>Vérifie s'il existe des enregistrements antérieurs à la date d'archivage.</summary>
    Public Shared Function IsArchivageRequis() As Boolean
        Dim ds As New DataSet
        Dim sSQL As String

        sSQL = " SELECT Journal_Id "
        sSQL &= "   FROM TSC_Journal "
        ' The cutoff is one second before the archive date, and the comparison is strict. With an
        ' archive date at midnight, a row stamped 23:59:58 the day before counts, but a row
        ' stamped 23:59:59 does not. Only rows with no Jet_Id are considered.
        sSQL &= " WHERE Journal_Date_Heure_Action < " & Convert.ToDateBDD(GetDateArchive().AddSeconds(-1))
        sSQL &= "   AND Jet_Id IS NULL "
        ' Only existence matters, so the query stops at the first row and the result has 0 or 1
        ' rows.
        sSQL &= "   LIMIT 1"

        ' A query error is shown to the user and reported as "no archiving needed".
        If Not BDD.ExecuteSelect(sSQL, "Archive", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return ds.Tables(0).Rows.Count > 0
    End Function

    Public Shared Function IsEleveAide(ByVal _Hote_Id As Integer, ByVal _Jour As Date) As Boolean
        ' Aid counts only when the total over every usage is strictly above zero. A total of zero
        ' or less gives False.
        Return GetTotalAide(_Hote_Id, Usage.Tous, _Jour) > 0
    End Function

    Public Shared Function IsEleveAide(ByVal _Hote_Id As Integer, ByVal _Usage As Usage, ByVal _Jour As Date) As Boolean
        Return GetTotalAide(_Hote_Id, _Usage, _Jour) > 0
    End Function

    ''' <summary>Vérifi si le jour de la carte peux être accepter</summary>
    ''' <param name="_Hote_Id">Identifiant de l'hote.</param>
    ''' <param name="_TypeHote">Hote de la personne.</param>
    ''' <param name="_Etab_Id">Identifiant de l'établissement.</param>
    ''' <param name="_Jour">Jour de la somme à vérifier.</param>
    ''' <param name="_Appli_Id">Identifiant de l'application.</param>
    ''' <param name="_Usage">Repas demandé (Matin,midi.soir....).</param>
    ''' <param name="_NumBorne">Numéro de la borne.</param>
    Public Shared Function IsAccesPermis(ByVal _Hote_Id As Integer, ByVal _TypeHote As TypeHote, ByVal _Etab_Id As Integer, _
            ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _NumBorne As Integer, ByVal _AfficheRapport As Boolean) As Boolean
        ' The record check runs before the card check, and each failure returns at once. Only the
        ' first failing reason reaches Variables.Rapport, and it is added even when
        ' _AfficheRapport is False.
        If Not IsFicheValide(_Hote_Id) Then
            Variables.Rapport.Add(rmErreur.GetString("FicheValideKo"), Drawing.Color.Red)
            Return False
        End If

        If Not IsCarteValide(_Hote_Id, _Jour) Then
            Variables.Rapport.Add(rmErreur.GetString("CarteValideKo"), Drawing.Color.Red)
            Return False
        End If

        ' Reservation and Acces checks get no _Usage. An Appli value not listed here leaves the
        ' Select without a Return, so the function yields the default False.
        Select Case _Appli_Id
            Case Appli.Self
                Return Resto.IsAccesPermisSelf(_Hote_Id, _TypeHote, _Etab_Id, _Jour, _Usage, _NumBorne, _AfficheRapport)

            Case Appli.Cafeteria
                Return Resto.IsAccesPermisCafet(_Hote_Id, _TypeHote, _Etab_Id, _Jour, _Usage, _NumBorne, _AfficheRapport)

            Case Appli.Reservation
                Return Reserv.IsAccesPermisReserv(_Hote_Id, _TypeHote, _Etab_Id, _Jour, _NumBorne, _AfficheRapport)

            Case Appli.Acces
                Return Acces.IsAccesPermisAcces(_Hote_Id, _Etab_Id, _Jour, _NumBorne, _AfficheRapport)

            Case Appli.Photocopie
                Return Photocop.IsAccesPermisPhotocop(_Hote_Id, _TypeHote, _Etab_Id, _Jour, _Usage, _NumBorne, _AfficheRapport)
        End Select

    End Function

    Public Shared Function IsAccesPermis(ByVal _Hote_Id As Integer, ByVal _TypeHote As TypeHote, ByVal _Etab_Id As Integer, _
      ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _NumBorne As Integer) As Boolean
        ' Same check, with the per-application report turned off.
        Return IsAccesPermis(_Hote_Id, _TypeHote, _Etab_Id, _Jour, _Appli_Id, _Usage, _NumBorne, False)
    End Function

    ''' <summary>Controle si au moins une des Applis est lancée pour savoir si au moins une Appli sans controle par carte
    ''' pour permettre de lancer les Applis protegées par mot de passe AVEC controle par carte et pas sans carte (ticket)</summary>
    Public Shared Function IsAppliAvecPeutEtrePersonneDevantEcranOuverte() As Boolean
        Dim sAppliEnCours As String = ""
        ' Each enum value is turned back into its member name, and that name is used as a process
        ' name. A member is detected only if its name matches a running process's name without
        ' extension.
        For Each item As Integer In [Enum].GetValues(GetType(ApplisAvecPeutEtrePersonneDevantEcran))
            sAppliEnCours = [Enum].GetName(GetType(ApplisAvecPeutEtrePersonneDevantEcran), item)

            If System.Diagnostics.Process.GetProcessesByName(sAppliEnCours).Length > 0 Then Return True
        Next

        Return False
    End Function

    Public Shared Function IsAnniversaire(ByVal _Hote_Id As Integer) As Boolean
        Dim date_naissance As Date
        Dim ds As New DataSet
        Dim sSQL As String

        ' The hote must exist, because Rows(0) is read below without checking the row count.
        sSQL = "SELECT Hote_Naissance "
        sSQL &= "FROM TSF_Hote "
        sSQL &= "WHERE Hote_Id = " & _Hote_Id & " "

        If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            ' After a query error the function falls off its end without a Return and yields
            ' False.
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            date_naissance = ds.Tables(0).Rows(0)("Hote_Naissance")
            Return IsAnniversaire(date_naissance)
        End If


    End Function

    Public Shared Function IsAnniversaire(ByVal _DateNaissance As Date) As Boolean
        ' Only day and month are compared with the current clock, so the year is ignored. A birth
        ' on day 15 of month 3 matches every year on that day, and a birth on the 29th of the
        ' second month matches only in leap years.
        If _DateNaissance.Day = Now.Day And _DateNaissance.Month = Now.Month Then
            Return True
        Else
            Return False
        End If
    End Function


    ''' <summary>[Presentation]Vérifie si le rib principal est autorisé a payer par prélevement</summary>
    ''' <param name="Hote_Id">Identifiant de la fiche à récupèrer.</param>
    Public Shared Function IsAutorisePrelevement(ByVal Hote_Id As Integer) As Boolean
        Dim dsResult As New DataSet
        Dim sRequete As String

        ' COALESCE turns a NULL authorisation into False. Only the principal RIB rows are read,
        ' and if several exist, the first returned row decides.
        sRequete = "  SELECT COALESCE(HoteRib_AutorisePrelev, False) AS HoteRib_AutorisePrelev "
        sRequete &= " FROM TSC_HoteRib "
        sRequete &= " WHERE Hote_Id = " & Hote_Id
        sRequete &= "   AND HoteRib_Rib_Principal = True "

        If Not BDD.ExecuteSelect(sRequete, "PrelevAutorise", dsResult) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' A hote without a principal RIB is not authorised.
        If dsResult.Tables(0).Rows.Count = 0 Then Return False

        Return dsResult.Tables(0).Rows(0)("HoteRib_AutorisePrelev")
    End Function

    Public Shared Function IsBoxParVPN() As Boolean

        Try
            'par VPN et sans SAV BOX
            Return IIf(Variables.ConfigTS.Value("sIpServerBDD", "127.0.0.1").StartsWith("10.176.") OrElse Variables.ConfigTS.Value("sIpServerBDD", "127.0.0.1").StartsWith("10.172."), 1, 0)
        Catch
            ' Any error while reading the configuration counts as "not through VPN".
            Return False
        End Try

    End Function

    ''' <summary>[Presentation]Verifie si l'eleve possede une carte passe repas.</summary>
    ''' <param name="_Hote_Id">Identifiant de l'eleve </param>
    Public Shared Function IsCartePass(ByVal _Hote_Id As Integer) As Boolean
        Dim ds As New DataSet
        Dim sSQL As String

        sSQL = "SELECT Hote_Carte_Pass  "
        sSQL &= " FROM TSF_Hote"
        sSQL &= " WHERE Hote_Id = " & _Hote_Id
        ' Unlike its neighbours, this check returns False on a query error without showing a
        ' message.
        If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            Return False
        End If
        ' An unknown hote has no pass card.
        If ds.Tables(0).Rows.Count = 0 Then Return False

        Return ds.Tables(0).Rows(0)("Hote_Carte_Pass")

    End Function
    ''' <summary>[Presentation]Indique si la carte a été remplacé et non déclaré.</summary>
    ''' <param name="_Carte">N° de carte de l'eleve.</param>
    Public Shared Function IsCarteRemplace(ByVal _Carte As Integer, Optional ByVal bTicketRemplaceImprime As Boolean = False) As Boolean
        Dim ds As New DataSet
        Dim sSQL As String

        sSQL = "SELECT CarteRemplace_Id "
        sSQL &= "FROM TSF_CarteRemplace "
        sSQL &= "WHERE CarteRemplace_Carte = " & _Carte

        ' The Boolean's ToString gives "True" or "False", inserted as a literal. With the default
        ' False, the check looks for tickets that are not yet printed.
        sSQL &= " AND CarteRemplace_Imprimee = " & bTicketRemplaceImprime.ToString

        If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' True as soon as one matching replacement row exists for the card.
        Return ds.Tables(0).Rows.Count() > 0
    End Function


    ''' <summary>[Presentation]Vérifie si le ticket de remplacement de carte est utilisable aujourdhui.</summary>
    ''' <param name="_CarteRemplace_Carte">N° de carte de </param>
    Public Shared Function IsCarteRemplaceValide(ByVal _CarteRemplace_Carte As Integer, Optional ByVal bTicketRemplaceImprime As Boolean = False) As Boolean
        Dim ds As New DataSet
        Dim sSQL As String

        sSQL = "  SELECT * "
        sSQL &= " FROM TSF_CarteRemplace "
        sSQL &= " WHERE CarteRemplace_Carte = " & _CarteRemplace_Carte
        ' Both bounds are inclusive, so a ticket is usable on its first and its last day.
        sSQL &= "   AND CarteRemplace_DateDebut <= " & Convert.ToDateBDD(Date.Today)
        sSQL &= "   AND CarteRemplace_DateFin >= " & Convert.ToDateBDD(Date.Today)
        sSQL &= "   AND CarteRemplace_Imprimee = " & bTicketRemplaceImprime.ToString()

        'on sélectionne le dernier ticket de cette carte ( utilise pour s'assurer que le dernier soit le bon, cas des change de carte multiple par erreur)
        sSQL &= "   AND ( CarteRemplace_UtiliseAppli IS NULL"
        ' A row qualifies if it is unused (UtiliseAppli NULL). Otherwise it qualifies only when
        ' the same hote has no unused ticket in the window and this row has the latest DateDistrib
        ' among the hote's tickets in the window. So with two used tickets, only the most recently
        ' distributed one counts. With one unused ticket, the used ones never count.
        sSQL &= "         OR"
        sSQL &= "         ("
        sSQL &= "            NOT EXISTS (SELECT *"
        sSQL &= "                        FROM TSF_CarteRemplace CR2"
        sSQL &= "                        WHERE CR2.CarteRemplace_UtiliseAppli IS NULL"
        ' The subqueries match on Hote_Id, not on the card number. Tickets of the same hote for
        ' other cards therefore take part in the "unused exists" and "latest" tests.
        sSQL &= "                          AND CR2.Hote_Id = TSF_CarteRemplace.Hote_Id"
        sSQL &= "                          AND CR2.CarteRemplace_DateDebut <= " & Convert.ToDateBDD(Date.Today)
        sSQL &= "                          AND CR2.CarteRemplace_DateFin >= " & Convert.ToDateBDD(Date.Today)
        sSQL &= "                          AND CR2.CarteRemplace_Imprimee = " & bTicketRemplaceImprime.ToString()
        sSQL &= "                       )"
        sSQL &= "            AND"
        sSQL &= "            CarteRemplace_DateDistrib = (SELECT MAX(CR2.CarteRemplace_DateDistrib)"
        sSQL &= "                                         FROM TSF_CarteRemplace CR2"
        sSQL &= "                                         WHERE CR2.Hote_Id = TSF_CarteRemplace.Hote_Id"
        sSQL &= "                                           AND CR2.CarteRemplace_DateDebut <= " & Convert.ToDateBDD(Date.Today)
        sSQL &= "                                           AND CR2.CarteRemplace_DateFin >= " & Convert.ToDateBDD(Date.Today)
        sSQL &= "                                           AND CR2.CarteRemplace_Imprimee = " & bTicketRemplaceImprime.ToString()
        sSQL &= "                                        )"
        sSQL &= "         )"
        sSQL &= "       )"

        If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return ds.Tables(0).Rows.Count() > 0
    End Function

    ''' <summary>Vérifi si la carte passé en parrametre est une carte spéciale</summary>
    ''' <param name="_Carte">Numéro de la carte</param>
    ''' <returns>Type de carte (spéciale ou pas)</returns>
    Public Shared Function IsCarteSpeciale(ByVal _Carte As Integer) As CarteSpeciale
        Dim ds As New DataSet
        Dim sSQL As String

        'Vérifi si la carte est spéciale
        sSQL = "SELECT CarteSpecial_Fonction "
        sSQL &= "FROM ZZZ_CarteSpecial "
        sSQL &= "WHERE CarteSpecial_Carte = " & _Carte & " "

        If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return CarteSpeciale.AucuneFonction
        Else
            ' A card absent from the table, like a query error, is an ordinary card.
            If ds.Tables(0).Rows.Count = 0 Then Return CarteSpeciale.AucuneFonction
            ' The stored function value is converted to the CarteSpeciale enum, and the first row
            ' decides.
            Return ds.Tables(0).Rows(0)("CarteSpecial_Fonction")
        End If
    End Function

    ''' <summary>Vérifi si la carte donnée est valide</summary>
    ''' <param name="_Hote_Id">Identifiant de l'hote.</param>
    ''' <param name="_Jour">Jour de la somme à vérifier.</param>
    Public Shared Function IsCarteValide(ByVal _Hote_Id As Integer, ByVal _Jour As Date) As Boolean
        Dim ds As New DataSet
        Dim sSQL As String


        sSQL = "SELECT Hote_Carte_Expiration "
        sSQL &= "FROM TSF_Hote "
        ' The hote must exist, because Rows(0) is read without checking the count.
        sSQL &= "WHERE Hote_Id = " & _Hote_Id & " "

        If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            ' A NULL expiration is replaced by what SiDbNull returns for RetourDbNull.Vide before
            ' the date rule is applied. The date overload treats the default Date (Nothing) as
            ' "never expires".
            Return IsCarteValide(Convert.SiDbNull(ds.Tables(0).Rows(0)("Hote_Carte_Expiration"), Convert.RetourDbNull.Vide), _Jour)
        End If
    End Function

    ''' <summary>Vérifi si la carte donnée est valide</summary>
    ''' <param name="_Carte_Expiration">Date d'expiratrion de la carte.</param>
    ''' <param name="_Jour">Jour de la somme à vérifier.</param>
    Public Shared Function IsCarteValide(ByVal _Carte_Expiration As Date, ByVal _Jour As Date) As Boolean
        'Test validite de la carte
        If _Carte_Expiration <> Nothing AndAlso _Carte_Expiration < _Jour.Date Then Return False
        ' The expiry is compared with the day without its time, so a card stays valid through its
        ' expiration day. With expiry on day D, a check on D at 18:00 passes, and a check on D+1
        ' fails.
        Return True
    End Function

    ''' <summary>Vérifie si le fiche est valide</summary>
    ''' <param name="_Hote_Id">Identifiant de l'hote.</param>
    Public Shared Function IsFicheValide(ByVal _Hote_Id As Integer) As Boolean
        Dim ds As New DataSet
        Dim sSQL As String

        sSQL = "SELECT Hote_Fiche_Bloque, Hote_Supprime, Hote_Cache "
        sSQL &= "FROM TSF_Hote "
        ' The hote must exist, because Rows(0) is read without checking the count. The three flags
        ' are passed on as Booleans.
        sSQL &= "WHERE Hote_Id = " & _Hote_Id & " "

        If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            Return IsFicheValide(ds.Tables(0).Rows(0)("Hote_Fiche_Bloque"), ds.Tables(0).Rows(0)("Hote_Supprime"), ds.Tables(0).Rows(0)("Hote_Cache"))
        End If
    End Function

    ''' <summary>Vérifie si le fiche est valide</summary>
    ''' <param name="_Fiche_Bloque">Vrai si la fiche est bloquée.</param>
    ''' <param name="_Supprime">Vrai si la fiche a été supprimé.</param>
    ''' <param name="_Cache">Vrai si la fiche est désactivé.</param>
    Public Shared Function IsFicheValide(ByVal _Fiche_Bloque As Boolean, ByVal _Supprime As Boolean, ByVal _Cache As Boolean) As Boolean
        ' Any one of the three flags set makes the record invalid. Only all three False gives a
        ' valid record.
        If _Fiche_Bloque Or _Supprime Or _Cache Then Return False
        Return True
    End Function

    Public Shared Function IsFonctionnementPreparationReception() As Boolean
        Dim ds As New DataSet
        Dim sSQL As String

        sSQL = "  SELECT Preparation_Id "
        sSQL &= " FROM TSF_Preparation "
        ' The ::date cast drops the time of day, so the whole day seven days back counts. If today
        ' is day 10, preparations dated day 3 onwards, including future ones, make this True.
        sSQL &= " WHERE Preparation_Date::date >= " & Convert.ToDateBDD(Now.Date.AddDays(-7))

        If Not BDD.ExecuteSelect(sSQL, "Ligne", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            Return ds.Tables(0).Rows.Count > 0
        End If
    End Function

    ''' <summary>Vérifie si l'utilisateur est en opposition</summary>
    ''' <param name="_Hote_Id">Identifiant de l'hote.</param>
    ''' <param name="_Jour">Jour de la somme à vérifier.</param>
    Public Shared Function IsInOpposition(ByVal _Hote_Id As Integer, ByVal _Jour As Date, Optional ByRef _bFutur As Boolean = False) As Boolean
        ' _bFutur is both input and output: pass True to also ask about a future opposition. The
        ' return value only reports an opposition covering _Jour, where a NULL end means
        ' open-ended.
        Dim ds As New DataSet
        Dim sSQL As String

        sSQL = "SELECT Opposition_Id "
        sSQL &= "FROM TSF_Opposition "
        sSQL &= "WHERE Hote_Id = " & _Hote_Id & " "
        sSQL &= "AND Opposition_Debut <= " & Convert.ToDateBDD(_Jour) & " "
        sSQL &= "AND (Opposition_Fin >= " & Convert.ToDateBDD(_Jour) & " "
        sSQL &= "OR Opposition_Fin IS Null) "

        If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On a query error the future flag is cleared, so the caller never reads a stale True.
            _bFutur = False
            Return False

        Else
            'Test si une ligne existe
            If ds.Tables(0).Rows.Count > 0 Then Return True

            ' When a current opposition exists, the function has already returned True and _bFutur
            ' is left as passed. From here the return is always False, and _bFutur alone says
            ' whether one starts on or after _Jour.
            If _bFutur Then
                'Test futur opposition
                sSQL = "SELECT Opposition_Id "
                sSQL &= "FROM TSF_Opposition "
                sSQL &= "WHERE Hote_Id = " & _Hote_Id & " "
                sSQL &= "AND Opposition_Debut >= " & Convert.ToDateBDD(_Jour) & " "
                ' The second result is loaded into the same DataSet under its own table name. It
                ' is read by that name, because Tables(0) still holds the first, empty result.
                If Not BDD.ExecuteSelect(sSQL, "ListeFutur", ds) Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    _bFutur = False
                    Return False
                Else
                    If ds.Tables("ListeFutur").Rows.Count = 0 Then _bFutur = False
                End If
            End If
        End If

        Return False
    End Function

    Public Shared Function IsInOpposition(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Raison As String) As Boolean
        Dim ds As New DataSet
        Dim sSQL As String

        sSQL = "  SELECT Opposition_Id "
        sSQL &= " FROM TSF_Opposition "
        sSQL &= " WHERE Hote_Id = " & _Hote_Id & " "
        sSQL &= "   AND Opposition_Debut <= " & Convert.ToDateBDD(_Jour) & " "
        sSQL &= "   AND (Opposition_Fin >= " & Convert.ToDateBDD(_Jour) & " "
        sSQL &= "     OR Opposition_Fin IS Null) "
        ' Same period test as above, limited to oppositions whose reason exactly matches _Raison.
        ' ToTxtBDD formats that text for SQL.
        sSQL &= "  AND Opposition_Raison = " & Convert.ToTxtBDD(_Raison)

        If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            If ds.Tables(0).Rows.Count > 0 Then Return True
        End If

        Return False
    End Function

    ''' <summary>Vérifie si l'utilisateur est en opposition</summary>
    ''' <param name="_Hote_Id">Identifiant de l'hote.</param>
    ''' <param name="_Jour">Jour de la somme à vérifier.</param>
    Public Shared Function IsInOpposition(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _NumBorne As Integer, ByRef _Raison As String) As Boolean
        Dim ds As New DataSet
        Dim sSQL As String
        Dim sPlageOpposition As String

        sSQL = "SELECT Opposition_Borne, Opposition_Debut, Opposition_Fin, Opposition_Raison "
        sSQL &= "FROM TSF_Opposition "
        sSQL &= "WHERE Hote_Id = " & _Hote_Id & " "
        sSQL &= "	AND Appli_Id = " & _Appli_Id & " "
        sSQL &= "	AND (Opposition_Usage = " & _Usage & " "
        ' Rows stored with Usage.Tous apply to every usage, so they match whatever usage is
        ' requested.
        sSQL &= "		OR Opposition_Usage = " & Usage.Tous & ") "
        sSQL &= "	AND Opposition_Debut <= " & Convert.ToDateBDD(_Jour) & " "
        sSQL &= "	AND (Opposition_Fin >= " & Convert.ToDateBDD(_Jour) & " "
        sSQL &= "		OR Opposition_Fin IS Null) "

        If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            'Test si une ligne existe
            If ds.Tables(0).Rows.Count > 0 Then
                ' Rows are scanned in query order, and the first row that matches the terminal
                ' decides. It sets _Raison to the stored reason plus the period text. If no row
                ' matches, _Raison is left unchanged and False is returned.
                For Each Ligne As DataRow In ds.Tables(0).Rows
                    'Test la raison.
                    If IsDBNull(Ligne("Opposition_Fin")) Then
                        sPlageOpposition = " (" & rmErreur.GetString("OppositionKo_Apartir") & " " & Ligne("Opposition_Debut") & " )"
                    Else
                        sPlageOpposition = " (" & rmErreur.GetString("OppositionKo_du") & " " & Ligne("Opposition_Debut") & " " & rmErreur.GetString("OppositionKo_au") & " " & Ligne("Opposition_Fin") & " )"
                    End If

                    'En cas d'application Acces verifie si la borne connecte
                    If _Appli_Id = Appli.Acces Then
                        ' For the Acces application, Opposition_Borne holds a single terminal
                        ' number, or the Usage.Tous value for every terminal.
                        If Ligne("Opposition_Borne") = _NumBorne OrElse Ligne("Opposition_Borne") = Usage.Tous Then
                            Variables.Rapport.Add(rmAnomalie.GetString(4) & sPlageOpposition, Drawing.Color.Red)
                            _Raison = Ligne("Opposition_Raison") & sPlageOpposition
                            Return True
                        End If
                    End If


                    ' For every other application, Opposition_Borne is treated as a bit set,
                    ' tested with Convert.IsBitTrue at position _NumBorne. The Usage.Tous value
                    ' still means every terminal.
                    If _Appli_Id <> Appli.Acces AndAlso (Convert.IsBitTrue(Ligne("Opposition_Borne"), _NumBorne) Or Ligne("Opposition_Borne") = Usage.Tous) Then
                        Variables.Rapport.Add(rmAnomalie.GetString(4) & sPlageOpposition, Drawing.Color.Red)
                        _Raison = Ligne("Opposition_Raison") & sPlageOpposition
                        Return True
                    End If
                Next
            End If
        End If

        Return False
    End Function

    Public Shared Function IsInOpposition(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _NumBorne As Integer) As Boolean
        Dim Raison As String = String.Empty
        ' Same check, with the reason text discarded.
        Return IsInOpposition(_Hote_Id, _Jour, _Appli_Id, _Usage, _NumBorne, Raison)
    End Function

    Public Shared Function IsJourEcole(ByVal _Etab_Id As Integer, ByVal _Jour As Date) As Boolean
        ' And does not short-circuit, so the holiday lookup, which may query the database, runs
        ' even on a non-working day.
        Return IsJourOuvre(_Etab_Id, _Jour) And Not IsJourVacances(_Etab_Id, _Jour)
    End Function

    ''' <summary>Vérifie si le Jour est un Jour ouvré</summary>
    ''' <param name="_Etab_Id">Identifiant de l'établissement.</param>
    ''' <param name="_Jour">Jour testé.</param>
    ''' <returns>Boolean</returns>
    Public Shared Function IsJourOuvre(ByVal _Etab_Id As Integer, ByVal _Jour As Date) As Boolean
        ' An id of 0 is replaced by the smallest configured id from 1 to 99. If none is
        ' configured, 0 is kept and looked up as such.
        If _Etab_Id = 0 Then
            For i As Integer = 1 To 99
                If ListEtabConfig.ContainsKey(i) Then
                    _Etab_Id = i
                    Exit For
                End If
            Next
        End If

        ' DayOfWeek runs from Sunday = 0 to Saturday = 6, so +1 gives 1 to 7. For a Monday,
        ' position 2 of EtabConfig_J_Ouvres decides.
        Return Convert.IsBitTrue(ListEtabConfig.Item(_Etab_Id).EtabConfig_J_Ouvres, CInt(_Jour.DayOfWeek + 1))
    End Function

    Public Shared Function IsJourVacances(ByVal _Etab_Id As Integer, ByVal _Jour As Date) As Boolean
        Dim ds As New DataSet
        Dim sSQL As String

        ' Same fallback to the first configured establishment as in IsJourOuvre.
        If _Etab_Id = 0 Then
            For i As Integer = 1 To 99
                If ListEtabConfig.ContainsKey(i) Then
                    _Etab_Id = i
                    Exit For
                End If
            Next
        End If

        ' Holidays are looked up only when the establishment's configuration asks for it. The
        ' query itself is not filtered by establishment.
        If ListEtabConfig.Item(_Etab_Id).EtabConfig_Look_Vacances Then
            sSQL = "SELECT * "
            sSQL &= "FROM TSF_Vacances "
            ' Only a day equal to a period's Vacances_Debut matches, so the start day of a period
            ' gives True and its later days do not.
            sSQL &= "WHERE Vacances_Debut = " & Convert.ToDateBDD(_Jour) & " "

            If Not BDD.ExecuteSelect(sSQL, "Liste", ds) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Else
                ' With no matching row, the If falls through and the function ends without a
                ' Return, yielding False.
                If ds.Tables(0).Rows.Count > 0 Then Return True
            End If
        Else
            Return False
        End If
    End Function

    ''' <summary>Vérifie si le client a un espace clients permettant le paiement en ligne et si le login et le mot de passe connus</summary>
    Public Shared Function IsPaiementInternetActif() As Boolean
        'test si au moins un établissement est concerné

        If ListEtabConfig IsNot Nothing Then
            ' True as soon as one establishment has both credentials filled in and allows payment,
            ' reservation or cafeteria. In VB a Nothing string equals "", so a missing login or
            ' password counts as empty. When ListEtabConfig is Nothing, the function ends without
            ' a Return and yields False.
            For Each EtabConfig As TSF_EtabConfig In ListEtabConfig.Values
                If EtabConfig.EtabEspaceNum_Login <> "" AndAlso EtabConfig.EtabEspaceNum_Pwd <> "" Then
                    If EtabConfig.EtabEspaceNum_AutorisePaiement OrElse
                        (EtabConfig.EtabEspaceNum_AuroriseReserv OrElse EtabConfig.EtabEspaceNum_AuroriseCafeteria) Then
                        Return True
                    End If
                End If
            Next

            Return False
        End If

    End Function

    ''' <summary>Vérifie que l'application s'exécute sur la machine de développement.</summary>
    Public Shared Function IsPcDeveloppement() As Boolean
        ' Passes the local machine name to the string overload, which makes the decision.
        Return IsPcDeveloppement(My.Computer.Name)
    End Function

End Class
