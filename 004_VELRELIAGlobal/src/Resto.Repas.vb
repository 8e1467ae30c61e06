' Computes cafeteria and self-service meal figures: how many meals a balance covers, the net meal
' price after aid, which meal window a time falls in, the current rotation week, and the pre-order
' print data. GetNbRepas resolves an account balance, then calls GetPrixRepas, whose overloads
' fill in the current date, the tariff from Data.GetTarif and the total aid from
' Data.GetTotalAide. GetRepas, GetUsage and GetNextRepas test a time against meal windows in a
' fixed order, so the first matching window wins when windows overlap. GetPrecommandeCafetToPrint
' runs three queries into one DataSet and zeroes points on forfait days before returning it.
Option Explicit On 

Imports VELRELIA.Config
Imports VELRELIA.Protocole
Imports VELRELIA.Ressources
Imports VELRELIA.Message
Imports VELRELIA.Environnement
Imports System.ServiceProcess
Imports VELRELIA.Database
Imports Infragistics.Win.UltraWinGrid
Imports VELRELIA.DateTime
Imports VELRELIA.Conversion
Imports VELRELIA.Validation
Imports System.Data.SqlClient

Imports VELRELIA.DataClass
Imports VELRELIA.Ressources.Ressources
Imports VELRELIA.Variables

Partial Public Class Resto

    ''' <summary>
    ''' Picks the allocated account from the application and host type (for example Cafeteria with
    ''' Stagiaire gives CafetStagiaires), reads the host's balance on the establishment's default
    ''' account for that allocation, and hands the balance to the overload that does the arithmetic.
    ''' </summary>
    Public Shared Function GetNbRepas(ByVal _Hote_Id As Integer, ByVal _Hote_EleCom As TypeHote, ByVal _Etab_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByRef _ResteSolde As Integer, ByVal _bRefusDejaAide As Boolean) As Integer
    Dim Cpt_Affect As CompteAffecte
    Select Case _Appli_Id
      Case Appli.Cafeteria
        Select Case _Hote_EleCom
          Case TypeHote.Eleve
            Cpt_Affect = CompteAffecte.CafetEleves
          Case TypeHote.Commensal
            Cpt_Affect = CompteAffecte.CafetCommensaux
          Case TypeHote.Stagiaire
            Cpt_Affect = CompteAffecte.CafetStagiaires
        End Select
      Case Appli.Self
        Select Case _Hote_EleCom
          Case TypeHote.Eleve
            Cpt_Affect = CompteAffecte.SelfEleves
          Case TypeHote.Commensal
            Cpt_Affect = CompteAffecte.SelfCommensaux
          Case TypeHote.Stagiaire
            Cpt_Affect = CompteAffecte.SelfStagiaires
        End Select
    End Select

    ' The default account is requested with usage rights (DroitDAccesAuCompte.Utilisation), and
    ' its balance for this host becomes _SoldeCompte in the computing overload.
    Dim Compte_Id As Integer = Data.GetDefaultCompte(_Etab_Id, Cpt_Affect, DroitDAccesAuCompte.Utilisation)
    Dim SoldeCompte As Integer = Journal.GetSoldeCompte(Compte_Id, _Hote_Id)
    Return Resto.GetNbRepas(_Hote_Id, _Hote_EleCom, _Appli_Id, _Usage, _Num_Borne, _ResteSolde, SoldeCompte, _bRefusDejaAide)
  End Function

    ''' <summary>
    ''' Same computation as the next overload with _bRefusDejaAide forced to False, for callers that
    ''' already hold the balance.
    ''' </summary>
    Public Shared Function GetNbRepas(ByVal _Hote_Id As Integer, ByVal _Hote_EleCom As TypeHote, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByRef _ResteSolde As Integer, ByVal _SoldeCompte As Integer) As Integer
    Return Resto.GetNbRepas(_Hote_Id, _Hote_EleCom, _Appli_Id, _Usage, _Num_Borne, _ResteSolde, _SoldeCompte, False)
  End Function

    ''' <summary>
    ''' Returns how many whole meals the balance pays for at the net price and puts the leftover in
    ''' _ResteSolde.
    ''' </summary>
    Public Shared Function GetNbRepas(ByVal _Hote_Id As Integer, ByVal _Hote_EleCom As TypeHote, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByRef _ResteSolde As Integer, ByVal _SoldeCompte As Integer, ByVal _bRefusDejaAide As Boolean) As Integer
    Dim Solde As Integer
    Dim PrixRepas As Integer
    Dim NbRepas As Integer

    Solde = _SoldeCompte
    ' The price here is already net of aid and never negative, because GetPrixRepas clamps it at
    ' zero.
    PrixRepas = Resto.GetPrixRepas(_Hote_Id, _Appli_Id, _Usage, _Num_Borne, _bRefusDejaAide)
    If PrixRepas <> 0 Then
      ' Integer division truncates: a balance of 1000 at a price of 350 gives 2 meals and a
      ' remainder of 1000 - 700 = 300. A negative balance gives zero or a negative count, with a
      ' remainder of the same sign.
      NbRepas = Solde \ PrixRepas
      _ResteSolde = Solde - NbRepas * PrixRepas
    Else
            ' A zero net price cannot be divided by, so a fixed count of 9999 is returned and the
            ' whole balance is reported as left over.
            NbRepas = 9999
            _ResteSolde = Solde
        End If
        Return NbRepas
    End Function

    ''' <summary>
    ''' This overload and the next two default the date to Date.Now. The last two overloads also
    ''' default _bRefusDejaAide to False, and every one ends in the seven-argument overload.
    ''' </summary>
    Public Shared Function GetPrixRepas(ByVal _Hote_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer) As Integer
        Return GetPrixRepas(_Hote_Id, _Appli_Id, _Usage, _Num_Borne, Date.Now, False)
    End Function

    Public Shared Function GetPrixRepas(ByVal _Hote_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByVal _bRefusDejaAide As Boolean) As Integer
        Return GetPrixRepas(_Hote_Id, _Appli_Id, _Usage, _Num_Borne, Date.Now, _bRefusDejaAide)
    End Function

    Public Shared Function GetPrixRepas(ByVal _Hote_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByVal _bRefusDejaAide As Boolean, ByVal _TarifRepas As Integer) As Integer
        Return GetPrixRepas(_Hote_Id, _Appli_Id, _Usage, _Num_Borne, Date.Now, _bRefusDejaAide, _TarifRepas)
    End Function

    Public Shared Function GetPrixRepas(ByVal _Hote_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByVal _Jour As Date) As Integer
    Return Resto.GetPrixRepas(_Hote_Id, _Appli_Id, _Usage, _Num_Borne, _Jour, False)
  End Function

  ''' <summary>
  ''' Looks up the full tariff for this host, application, usage and terminal, then subtracts the
  ''' aid. Whatever TarifRepas holds after Data.GetTarif is used as the full tariff.
  ''' </summary>
  Public Shared Function GetPrixRepas(ByVal _Hote_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByVal _Jour As Date, ByVal _bRefusDejaAide As Boolean) As Integer
        Dim TarifRepas As Integer
        Data.GetTarif(_Hote_Id, _Appli_Id, _Usage, _Num_Borne, TarifRepas)
        Return GetPrixRepas(_Hote_Id, _Appli_Id, _Usage, _Num_Borne, _Jour, _bRefusDejaAide, TarifRepas)
    End Function

    ''' <summary>
    ''' Net price = tariff minus the total aid for this host, usage and day. The aid is read again
    ''' on every call, even when the caller supplies the tariff.
    ''' </summary>
    Public Shared Function GetPrixRepas(ByVal _Hote_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByVal _Jour As Date, ByVal _bRefusDejaAide As Boolean, ByVal _TarifRepas As Integer) As Integer
        Dim TotalAide As Integer = Data.GetTotalAide(_Hote_Id, _Usage, _Jour, _bRefusDejaAide)
        Dim PrixRepas As Integer
        PrixRepas = _TarifRepas - TotalAide
        ' Aid larger than the tariff gives a free meal, not a credit: a tariff of 400 with 450 of
        ' aid gives 0.
        If PrixRepas < 0 Then PrixRepas = 0
        Return PrixRepas
    End Function

    ''' <summary>
    ''' Tests the time of day, ignoring the date, against each enabled configured window in this
    ''' order: breakfast, snack, lunch, afternoon snack, dinner. Both bounds are inclusive, and the
    ''' first match is returned, so an overlap between two windows goes to the earlier one in this
    ''' list.
    ''' </summary>
    Public Shared Function GetRepas(ByVal _Appli As Appli, ByVal _Heure As Date) As Usage

        'PETIT-DEJEUNER
        If ConfigGeneral.Config_Pdj_Use And _
            _Heure.TimeOfDay.TotalSeconds >= ConfigGeneral.Config_Pdj_Debut.TimeOfDay.TotalSeconds And _
            _Heure.TimeOfDay.TotalSeconds <= ConfigGeneral.Config_Pdj_Fin.TimeOfDay.TotalSeconds Then
            Return Usage.Petit_Dejeuner
        End If

        'COLLATION
        If ConfigGeneral.Config_Coll_Use And _
            _Heure.TimeOfDay.TotalSeconds >= ConfigGeneral.Config_Coll_Debut.TimeOfDay.TotalSeconds And _
            _Heure.TimeOfDay.TotalSeconds <= ConfigGeneral.Config_Coll_Fin.TimeOfDay.TotalSeconds Then
            Return Usage.Collation
        End If

        'DEJEUNER
        If ConfigGeneral.Config_Dej_Use And _
            _Heure.TimeOfDay.TotalSeconds >= ConfigGeneral.Config_Dej_Debut.TimeOfDay.TotalSeconds And _
            _Heure.TimeOfDay.TotalSeconds <= ConfigGeneral.Config_Dej_Fin.TimeOfDay.TotalSeconds Then
            Return Usage.Dejeuner
        End If

        'GOUTER
        If ConfigGeneral.Config_Gout_Use And _
            _Heure.TimeOfDay.TotalSeconds >= ConfigGeneral.Config_Gout_Debut.TimeOfDay.TotalSeconds And _
            _Heure.TimeOfDay.TotalSeconds <= ConfigGeneral.Config_Gout_Fin.TimeOfDay.TotalSeconds Then
            Return Usage.Gouter
        End If

        'DINER
        If ConfigGeneral.Config_Din_Use And _
            _Heure.TimeOfDay.TotalSeconds >= ConfigGeneral.Config_Din_Debut.TimeOfDay.TotalSeconds And _
            _Heure.TimeOfDay.TotalSeconds <= ConfigGeneral.Config_Din_Fin.TimeOfDay.TotalSeconds Then
            Return Usage.Diner
        End If

        'EXTRA
        Select Case _Appli
            ' No window matched. Self always falls back to Tous, while Cafeteria returns Extra
            ' only when extras are enabled in the configuration.
            Case Appli.Self
                Return Usage.Tous
            Case Appli.Cafeteria
                If ConfigGeneral.Config_Extra_Use Then Return Usage.Extra Else Return Usage.Tous
        End Select
    End Function

    Public Shared Function GetRepas() As Usage
        ' Unlike the configured overload, the windows here are fixed, built from constant tick
        ' counts passed to the Date constructor. Only their time-of-day part is compared, and the
        ' first match in the same order wins.
        Dim Heure As Date = Date.Now
        'PETIT DEJEUNER
        If Heure.TimeOfDay.TotalSeconds >= (New Date(180000000000)).TimeOfDay.TotalSeconds And Heure.TimeOfDay.TotalSeconds <= (New Date(359400000000)).TimeOfDay.TotalSeconds Then
            Return Usage.Petit_Dejeuner
        End If
        'COLLATION
        If Heure.TimeOfDay.TotalSeconds >= (New Date(324000000000)).TimeOfDay.TotalSeconds And Heure.TimeOfDay.TotalSeconds <= (New Date(395400000000)).TimeOfDay.TotalSeconds Then
            Return Usage.Collation
        End If
        'DEJEUNER
        If Heure.TimeOfDay.TotalSeconds >= (New Date(360000000000)).TimeOfDay.TotalSeconds And Heure.TimeOfDay.TotalSeconds <= (New Date(575400000000)).TimeOfDay.TotalSeconds Then
            Return Usage.Dejeuner
        End If
        'GOUTER
        If Heure.TimeOfDay.TotalSeconds >= (New Date(540000000000)).TimeOfDay.TotalSeconds And Heure.TimeOfDay.TotalSeconds <= (New Date(647400000000)).TimeOfDay.TotalSeconds Then
            Return Usage.Gouter
        End If
        'DINER
        If Heure.TimeOfDay.TotalSeconds >= (New Date(612000000000)).TimeOfDay.TotalSeconds And Heure.TimeOfDay.TotalSeconds <= (New Date(827400000000)).TimeOfDay.TotalSeconds Then
            Return Usage.Diner
        End If

        ' Outside every fixed window the result is Tous. There is no Extra case in this overload.
        Return Usage.Tous
    End Function

    ''' <summary>
    ''' Same window tests as GetRepas on the current time, but with no application argument and so
    ''' no Extra fallback.
    ''' </summary>
    Public Shared Function GetUsage() As Usage
        Dim _Date As Date = Date.Now
        ' When no general configuration is loaded, every window test is skipped and Tous is
        ' returned.
        If ConfigGeneral Is Nothing = False Then
            'PETIT DEJEUNER
            If ConfigGeneral.Config_Pdj_Use Then
                If _Date.TimeOfDay.TotalSeconds >= ConfigGeneral.Config_Pdj_Debut.TimeOfDay.TotalSeconds Then
                    If _Date.TimeOfDay.TotalSeconds <= ConfigGeneral.Config_Pdj_Fin.TimeOfDay.TotalSeconds Then
                        Return Usage.Petit_Dejeuner
                    End If
                End If
            End If
            'COLLATION
            If ConfigGeneral.Config_Coll_Use Then
                If _Date.TimeOfDay.TotalSeconds >= ConfigGeneral.Config_Coll_Debut.TimeOfDay.TotalSeconds Then
                    If _Date.TimeOfDay.TotalSeconds <= ConfigGeneral.Config_Coll_Fin.TimeOfDay.TotalSeconds Then
                        Return Usage.Collation
                    End If
                End If
            End If
            'DEJEUNER
            If ConfigGeneral.Config_Dej_Use Then
                If _Date.TimeOfDay.TotalSeconds >= ConfigGeneral.Config_Dej_Debut.TimeOfDay.TotalSeconds Then
                    If _Date.TimeOfDay.TotalSeconds <= ConfigGeneral.Config_Dej_Fin.TimeOfDay.TotalSeconds Then
                        Return Usage.Dejeuner
                    End If
                End If
            End If
            'GOUTER
            If ConfigGeneral.Config_Gout_Use Then
                If _Date.TimeOfDay.TotalSeconds >= ConfigGeneral.Config_Gout_Debut.TimeOfDay.TotalSeconds Then
                    If _Date.TimeOfDay.TotalSeconds <= ConfigGeneral.Config_Gout_Fin.TimeOfDay.TotalSeconds Then
                        Return Usage.Gouter
                    End If
                End If
            End If
            'DINER
            If ConfigGeneral.Config_Din_Use Then
                If _Date.TimeOfDay.TotalSeconds >= ConfigGeneral.Config_Din_Debut.TimeOfDay.TotalSeconds Then
                    If _Date.TimeOfDay.TotalSeconds <= ConfigGeneral.Config_Din_Fin.TimeOfDay.TotalSeconds Then
                        Return Usage.Diner
                    End If
                End If
            End If
        End If
        ' Reached when the configuration is missing or no enabled window contains the current
        ' time.
        Return Usage.Tous
    End Function

    ''' <summary>
    ''' Finds the meal at _DateHeure or, failing that, the first one found within the next 24 hours.
    ''' _DateHeure is updated by reference to the time at which it was found.
    ''' </summary>
    Public Shared Function GetNextRepas(ByVal _Appli As Appli, ByRef _DateHeure As Date) As Usage
        Dim Repas As Usage

        ' The time already lies inside a window, so that meal is returned and _DateHeure is left
        ' unchanged.
        Repas = GetRepas(_Appli, _DateHeure)
        Dim _Date As Date = _DateHeure

        If Repas = Usage.Tous Then
            ' Probes only whole-hour offsets from the start time. Starting at 10:30, it tries
            ' 11:30, 12:30 and so on, so the time returned is the first probe inside a window
            ' rather than the window's start, and a window lying wholly between two probes is not
            ' seen.
            For i As Integer = 1 To 24
                _Date = _DateHeure.AddHours(i)
                Repas = GetRepas(_Appli, _Date)
                If Repas <> Usage.Tous Then
                    ' Only a successful probe overwrites the caller's date.
                    _DateHeure = _Date
                    Return Repas
                End If
            Next
            ' No window was met within 24 hours, so Tous is returned and _DateHeure keeps its
            ' original value.
            Return Usage.Tous
        Else
            _DateHeure = _Date
            Return Repas
        End If
    End Function

    ''' <summary>
    ''' Retooure les précommandes sur un numéro de borne pendant une plage horaire
    ''' </summary>
    ''' <param name="precommandeId">si renseigné-1 : on ne recherche pas sur la borne et les dates</param>
    ''' <remarks></remarks>
    Public Shared Function GetPrecommandeCafetToPrint(ByVal precommandeId As Integer) As DataSet
        ' Looks up a single pre-order by id. The dates and terminal passed here feed the filter
        ' conditions, which the private overload uses only when the id is -1.
        Return GetPrecommandeCafetToPrint(Date.MinValue, Date.MinValue, 0, "", precommandeId)
    End Function
    ''' <summary>
    ''' Retooure les précommandes sur un numéro de borne pendant une plage horaire
    ''' </summary>
    ''' <param name="numBorneCafet"></param>
    ''' <param name="dateDebut"></param>
    ''' <param name="dateFin"></param>
    ''' <remarks></remarks>
    Public Shared Function GetPrecommandeCafetToPrint(ByVal dateDebut As Date, ByVal dateFin As Date, ByVal numBorneCafet As Integer, ByVal listUsage As String) As DataSet
        ' An id of -1 switches the private overload to filtering by date range, cafeteria terminal
        ' and usage list.
        Return GetPrecommandeCafetToPrint(dateDebut, dateFin, numBorneCafet, listUsage, -1)
    End Function
    ''' <summary>
    ''' Fills the DataSet with three tables. "Hote" holds host, establishment and header data per
    ''' pre-order, "Precommande" holds one row per ordered article, and "Tarif" holds the highest
    ''' price per host. Point values in "Precommande" are zeroed in memory on forfait days, and
    ''' nothing here writes them back to the database.
    ''' </summary>
    Private Shared Function GetPrecommandeCafetToPrint(ByVal dateDebut As Date, ByVal dateFin As Date, ByVal numBorneCafet As Integer, ByVal listUsage As String, ByVal precommandeId As Integer) As DataSet
        Dim dicoIsJourFose As New Hashtable
        Dim date_ As Date
        Dim precommande As DataRow
        Dim ds As New DataSet
        Dim hoteId As Integer
        Dim hoteMode As Mode
        Dim hoteprofilFose As Integer
        Dim isJourFose As Object


        'requete pour les infos hôte et les conditions
        Dim resMgr As New Resources.ResourceManager("VELRELIA.Ressources.Usage", GetType(VELRELIA.Ressources.Ressources).Assembly)
        ' The same conditions string is reused in all three queries, so they select the same set
        ' of passages.
        Dim strSQL As String

        'la liste des usages ne contient que des numéros séparés par des virgules
        If Not String.IsNullOrEmpty(listUsage) Then listUsage = System.Text.RegularExpressions.Regex.Replace(listUsage, "[^0-9,]", "")

        ' Passage_Ok is used directly as a boolean condition, so only passages flagged as valid
        ' are kept.
        Dim conditions As String = " Passage_Ok"
        ' The end bound is the day after dateFin, compared with a strict less-than, which takes in
        ' all of dateFin. With dateDebut = dateFin = one day, exactly that day is covered.
        conditions &= " AND Passage_Reserv_Pour >= " & VELRELIA.Conversion.Convert.ToDateBDD(dateDebut.ToShortDateString)
        conditions &= " AND Passage_Reserv_Pour < " & VELRELIA.Conversion.Convert.ToDateBDD(dateFin.AddDays(1).ToShortDateString)
        ' Each terminal is one bit of Passage_Borne_Self. Terminal 3 gives 2^(3-1) = 4, so the
        ' test keeps passages whose mask has bit value 4 set, whatever the other bits are.
        conditions &= " AND (Passage_Borne_Self & " & 2 ^ (numBorneCafet - 1) & " = " & 2 ^ (numBorneCafet - 1) & ")"
        conditions &= " AND Rsv_Passage.Appli_Id = " & Appli.Cafeteria

        ' With an empty usage list there is no usage filter at all, so every usage is included.
        If Not String.IsNullOrEmpty(listUsage) Then conditions &= " AND Passage_Usage IN (" & listUsage & ")"

        'pour ne pas imprimer 2 tickets
        conditions &= " AND jResto.precommande_id IS NULL"

        ' The usage label is built in SQL by a CASE that maps each usage code to the localized
        ' text read from the Usage resource set. A code not listed there yields NULL.
        strSQL = "SELECT HoteSelf.Hote_Id, Hote_Elenom, Hote_Elepre, Division_Divcod, Regime_Lib,"
        strSQL &= " Hote_Elecom, HoteInfos_Nb_Points_Fidelite, COALESCE(Config_Points_Fidelite, False) AS Config_Points_Fidelite, "
        strSQL &= " TSF_Etab.Etab_Id, TSF_Etab.Etab_Nom, EtabInfos_Adr1, EtabInfos_Adr2, EtabInfos_Cp, EtabInfos_Ville,"
        strSQL &= " CFT_Precommande.Precommande_Id, Passage_Reserv_Pour, CFT_Precommande.Precommande_Num, "
        strSQL &= " CASE Passage_Usage "
        strSQL &= "   WHEN " & Usage.Tous & " THEN  " & VELRELIA.Conversion.Convert.ToTxtBDD(resMgr.GetString(Usage.Tous))
        strSQL &= "   WHEN " & Usage.Petit_Dejeuner & " THEN " & VELRELIA.Conversion.Convert.ToTxtBDD(resMgr.GetString(Usage.Petit_Dejeuner))
        strSQL &= "   WHEN " & Usage.Collation & " THEN " & VELRELIA.Conversion.Convert.ToTxtBDD(resMgr.GetString(Usage.Collation))
        strSQL &= "   WHEN " & Usage.Dejeuner & " THEN " & VELRELIA.Conversion.Convert.ToTxtBDD(resMgr.GetString(Usage.Dejeuner))
        strSQL &= "   WHEN " & Usage.Gouter & " THEN " & VELRELIA.Conversion.Convert.ToTxtBDD(resMgr.GetString(Usage.Gouter))
        strSQL &= "   WHEN " & Usage.Diner & " THEN " & VELRELIA.Conversion.Convert.ToTxtBDD(resMgr.GetString(Usage.Diner))
        strSQL &= " END AS usage"
        strSQL &= " FROM HoteSelf "
        strSQL &= "   INNER JOIN TSF_Etab ON HoteSelf.Etab_Id = TSF_Etab.Etab_Id "
        strSQL &= "   INNER JOIN TSF_EtabInfos ON TSF_Etab.EtabInfos_Id = TSF_EtabInfos.EtabInfos_Id "
        strSQL &= "   INNER JOIN RSV_Passage ON HoteSelf.Hote_Id = RSV_Passage.Hote_Id"
        strSQL &= "   INNER JOIN CFT_Precommande ON RSV_Passage.Passage_Id = CFT_Precommande.Passage_Id"
        strSQL &= "   LEFT JOIN CFT_Config ON TSF_Etab.Etab_Id = CFT_Config.Etab_Id "
        strSQL &= "   LEFT JOIN Tsc_JournalResto jResto ON jResto.precommande_id = CFT_Precommande.precommande_id"

        ' A date-range search is restricted to the establishments the current authorisation allows
        ' and sorted for printing. A lookup by id carries no such restriction and also skips the
        ' already-in-journal filter, so an existing ticket can be printed again.
        If precommandeId = -1 Then
            strSQL &= " WHERE " & conditions
            strSQL &= " AND HoteSelf.Etab_Id IN (" & Autorisation.GetListEtab & ") "
            strSQL &= " ORDER BY Passage_Reserv_Pour, CFT_Precommande.Precommande_Id, Hote_Elenom, Hote_Elepre"
        Else
            strSQL &= " WHERE CFT_Precommande.Precommande_Id = " & precommandeId
        End If

        ' A failed select throws with the database layer's message, leaving a partly filled
        ' DataSet unused.
        If BDD.ExecuteSelect(strSQL, "Hote", ds) = False Then Throw New Exception(BDD.ErrorMessage)

        'requete pour les infos pécommande et prestation
        strSQL = " SELECT p.Precommande_Id, RSV_Passage.hote_id, a.Article_Nb_Points_Fidelite, "
        ' Family -1 marks a standard tray, both for the article itself (Plateau_standard) and for
        ' the article representing its formula (Formule_Plateau_standard). The forfait loop below
        ' relies on these flags.
        strSQL &= " pa.Formule_Id, aFormule.Article_Nom As Formule_Lib, aFormule.Article_Nb_Points As Formule_Nb_Points,"
        strSQL &= " f2.Famille_Id, f.Famille_Id As SousFamille_Id, Passage_Reserv_Pour, f.Famille_Lib, Passage_Usage, "
        strSQL &= " CASE WHEN f.Famille_Id = -1 THEN True ELSE False END As Plateau_standard,"
        strSQL &= " CASE WHEN aFormule.Famille_Id = -1 THEN True ELSE False END As Formule_Plateau_standard,"
        strSQL &= " CASE WHEN a.Article_Nb_Points < 0 THEN True ELSE False END As Remise, RSV_Passage.Passage_Borne_Self, "
        strSQL &= " CASE WHEN formule.Formule_Id IS NOT NULL THEN True ELSE False END As Formule, pa.Article_Offert, "
        strSQL &= " f2.Famille_Lib As Famille_Parent, quantite As Nb_Article, "
        strSQL &= " CASE WHEN formule.Formule_Id IS NOT NULL THEN tvaF.Tva_Taux ELSE  tva.Tva_Taux END As Tva_Taux, "
        strSQL &= " a.article_lib, a.Article_Nb_Points"

        strSQL &= " , formulesLength.Formule_Length, hote.Hote_Mode, profil.Hoteprofil_Forfait_Module "
        strSQL &= "   FROM RSV_Passage "
        strSQL &= "   INNER JOIN TSF_Hote hote ON hote.hote_id = RSV_Passage.hote_id "
        strSQL &= "   INNER JOIN TSF_Hoteprofil profil ON profil.hote_id = RSV_Passage.hote_id "
        strSQL &= "   INNER JOIN Cft_Precommande p ON p.Passage_Id = RSV_Passage.Passage_Id "
        strSQL &= "   INNER JOIN Cft_PrecommandeArticle pa ON pa.Precommande_Id = p.Precommande_Id "
        strSQL &= "   INNER JOIN Cft_Article a ON a.Article_Id = pa.Article_Id "
        strSQL &= "   LEFT JOIN Tsc_Tva tva ON tva.Tva_Id = a.Tva_Id "
        strSQL &= "   LEFT JOIN Cft_Famille f ON f.Famille_Id = a.Famille_Id "
        strSQL &= "   LEFT JOIN Cft_Famille f2 ON f.Famille_Famille_Id = f2.Famille_Id "
        strSQL &= "   LEFT  JOIN Cft_Formule formule ON formule.Formule_Id = pa.Formule_Id "
        strSQL &= "   LEFT  JOIN Cft_Article aFormule ON aFormule.Article_Id = formule.Article_Id "
        strSQL &= "   LEFT JOIN Tsc_Tva tvaF ON tvaF.Tva_Id = aFormule.Tva_Id "

        'sous requete qui permet de compter le nombre de sous-familles dans une formule
        strSQL &= "   LEFT JOIN ("
        ' Formule_Length counts the distinct parent-family labels among a formula's articles. The
        ' loop uses it as the number of article rows that make up one standard-tray formula.
        strSQL &= "      SELECT formule_id, COUNT(DISTINCT(parentFamille.famille_lib)) AS Formule_Length"
        strSQL &= "      FROM CFT_Article"
        strSQL &= "      INNER JOIN CFT_FormuleArticle ON CFT_FormuleArticle.article_id = CFT_Article.article_id"
        strSQL &= "      INNER JOIN CFT_Famille sousFamille ON sousFamille.Famille_Id = CFT_Article.Famille_Id"
        strSQL &= "      INNER JOIN CFT_Famille parentFamille ON parentFamille.Famille_Id = sousFamille.Famille_Famille_Id"
        strSQL &= "      GROUP BY formule_id"
        strSQL &= "   ) AS formulesLength ON formulesLength.Formule_Id = formule.Formule_Id"

        ' This left join on the journal serves the "precommande_id IS NULL" part of the shared
        ' conditions.
        strSQL &= "   LEFT JOIN Tsc_JournalResto jResto ON jResto.precommande_id = p.precommande_id"

        If precommandeId = -1 Then
            strSQL &= " WHERE " & conditions
        Else
            strSQL &= " WHERE p.Precommande_Id = " & precommandeId
        End If
        ' Rows must be grouped by Precommande_Id for the loop below, which resets its state each
        ' time the id changes.
        strSQL &= " ORDER BY Passage_Reserv_Pour, p.Precommande_Id, RSV_Passage.hote_id, PrecommandeArticle_Id, formule_lib, article_lib"
        If BDD.ExecuteSelect(strSQL, "Precommande", ds) = False Then Throw New Exception(BDD.ErrorMessage)

        ' True once the free item of the current pre-order has been granted on a forfait day, so
        ' later rows of that pre-order keep their points.
        Dim isNotFirstRow As Object = False
        Dim previosPrecommandeId As Integer = -1
        isJourFose = False

        Dim nbFormuleNotStandard As Integer = 0

        For Each precommande In ds.Tables("Precommande").Rows

            ' Starting a new pre-order resets the formula counter and the grant flag.
            If precommande("Precommande_Id") <> previosPrecommandeId Then
                nbFormuleNotStandard = 0
                isNotFirstRow = False
                previosPrecommandeId = precommande("Precommande_Id")
            End If

            hoteId = precommande("Hote_Id")
            ' IIf evaluates both branches. A DBNull mode or profile becomes Nothing, that is the
            ' default value passed on to IsJourForfait.
            hoteMode = IIf(IsDBNull(precommande("Hote_Mode")), Nothing, precommande("Hote_Mode"))
            hoteprofilFose = IIf(IsDBNull(precommande("Hoteprofil_Forfait_Module")), Nothing, precommande("Hoteprofil_Forfait_Module"))
            date_ = CDate(precommande("Passage_Reserv_Pour"))
            ' Checked for every row, because each row carries its own host and reservation date.
            isJourFose = IsJourForfait(hoteMode, hoteprofilFose, date_)

            ' Only the first standard item of a pre-order on a forfait day is made free. A
            ' standard-tray article zeroes its own points and closes the grant at once.
            If isJourFose AndAlso Not isNotFirstRow Then

                If precommande("Plateau_Standard") = True Then
                    precommande("Article_Nb_Points") = 0
                    isNotFirstRow = True
                ElseIf precommande("Formule_Plateau_Standard") = True Then
                    ' A standard-tray formula is spread over several rows, so each of its rows has
                    ' the formula's points zeroed until Formule_Length rows have been seen. For
                    ' example, with a length of 3, the third row closes the grant.
                    precommande("Formule_Nb_Points") = 0
                    nbFormuleNotStandard += 1
                    If nbFormuleNotStandard = precommande("Formule_Length") Then
                        isNotFirstRow = True
                        nbFormuleNotStandard = 0
                    End If
                End If
    End If
        Next

        'requete pour le tarif
        strSQL = " SELECT MAX(Prix_Montant) As Prix_Montant, RSV_Passage.Hote_Id  "
        ' Computes the highest applicable cafeteria price per host among the matching passages,
        ' limited to the selected usages and to prices enabled for the terminal.
        strSQL &= " FROM RSV_Passage "
        strSQL &= "   INNER JOIN CFT_Precommande ON RSV_Passage.Passage_Id = CFT_Precommande.Passage_Id "
        strSQL &= "   INNER JOIN HoteTarifPrix ON RSV_Passage.Hote_Id = HoteTarifPrix.Hote_Id "
        strSQL &= "   LEFT JOIN Tsc_JournalResto jResto ON jResto.precommande_id = CFT_Precommande.precommande_id "
        If precommandeId = -1 Then
            strSQL &= " WHERE " & conditions
            If Not String.IsNullOrEmpty(listUsage) Then strSQL &= " AND Prix_Usage IN (" & listUsage & ")"
            strSQL &= " AND HoteTarifPrix.Appli_Id = " & Appli.Cafeteria
            ' Same terminal bitmask test as the passage filter, applied here to the price's own
            ' terminal mask.
            strSQL &= " AND (Prix_Borne & " & 2 ^ (numBorneCafet - 1) & " = " & 2 ^ (numBorneCafet - 1) & ")"
        Else
            strSQL &= " WHERE CFT_Precommande.Precommande_Id = " & precommandeId
        End If
        ' One Tarif row per host, so a host with several pre-orders in the range still gets a
        ' single price.
        strSQL &= " GROUP BY RSV_Passage.Hote_Id"

        If BDD.ExecuteSelect(strSQL, "Tarif", ds) = False Then Throw New Exception(BDD.ErrorMessage)

        ' The caller receives the three related tables and joins them itself on Hote_Id and
        ' Precommande_Id.
        Return ds
    End Function

    'retourne le numéro de semaine courante
  Public Shared Function GetSemaine(ByVal _Jour As Date) As Integer

    ' Weeks are counted with Monday as the first day and mapped onto a rotating cycle of
    ' Config_Nb_Semaine weeks.
    Dim WeekNumber As Integer = DateHeure.DateHeure.GetWeekOfYear(_Jour, DayOfWeek.Monday)
    Dim Semaine As Integer = ConfigGeneral.Config_Semaine_Actuel

    ' Offsets the configured current week by the weeks elapsed since the changeover week. With
    ' current week 2, changeover week 10, week 13 of the year and a cycle of 4: 2 + 3 = 5, which
    ' wraps to 1.
    Semaine = Semaine + (WeekNumber - ConfigGeneral.Config_Semaine_Changement)
    ' The two loops bring the value back into 1..Config_Nb_Semaine from either side, for example
    ' when the date falls before the changeover week.
    While Semaine < 1
      Semaine = Semaine + ConfigGeneral.Config_Nb_Semaine
    End While
    While Semaine > ConfigGeneral.Config_Nb_Semaine
      Semaine = Semaine - ConfigGeneral.Config_Nb_Semaine
    End While

    Return Semaine
  End Function

#Region " GetTotalRepas "

    ''' <summary>
    ''' These overloads fill in the arguments they omit with -1 for the host type and the terminal,
    ''' and False for the service flag, then call the six-argument overload.
    ''' </summary>
    Public Shared Function GetTotalRepas(ByVal _DateRepas As Date, ByVal _Acte As Acte, ByVal _Usage As Usage) As Integer
        Return GetTotalRepas(_DateRepas, _Acte, _Usage, -1, -1, False)
    End Function

  Public Shared Function GetTotalRepas(ByVal _DateRepas As Date, ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _TypeHote As TypeHote) As Integer
    Return GetTotalRepas(_DateRepas, _Acte, _Usage, _TypeHote, -1, False)
  End Function

    Public Shared Function GetTotalRepas(ByVal _DateRepas As Date, ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _Borne As Integer) As Integer
        Return GetTotalRepas(_DateRepas, _Acte, _Usage, -1, _Borne, False)
    End Function

  Public Shared Function GetTotalRepas(ByVal _DateRepas As Date, ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _TypeHote As TypeHote, ByVal _Borne As Integer) As Integer
    Return GetTotalRepas(_DateRepas, _Acte, _Usage, _TypeHote, _Borne, False)
  End Function

  Public Shared Function GetTotalRepas(ByVal _DateRepas As Date, ByVal _Acte As Acte, ByVal _Usage As Usage, ByVal _Borne As Integer, ByVal _UseService As Boolean) As Integer
    Return GetTotalRepas(_DateRepas, _Acte, _Usage, -1, _Borne, _UseService)
  End Function

#End Region

End Class
