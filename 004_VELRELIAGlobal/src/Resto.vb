Imports VELRELIA.Data
Imports VELRELIA.Variables
Imports VELRELIA.Integration
Imports VELRELIA.Validation
Imports VELRELIA.Conversion
Imports VELRELIA.Enumere
Imports Infragistics.Win
Imports System.Windows.Forms

Partial Public Class Resto

#Region "1. Membres Publics"

#Region "1.5 Statistiques de restaurations"

    ''' <summary>
    ''' Builds a DataSet of missed meals: each row is a day in the range on which a host was
    ''' entitled to a usage but no meal was recorded. For each usage code (taken from lstUsages, or
    ''' else from the usage lists of the chosen application), it queries hosts with their weekday
    ''' entitlements per week value, builds a calendar of days, drops holiday, opposition and
    ''' non-presence days, and asks GetJoursRepas which of the remaining days have a meal; the other
    ''' days become rows. Rows are then sorted, copied into a fresh DataSet and returned. Nothing is
    ''' returned when no row is found, on a query error, when fMain signals cancel, or on an
    ''' exception, with errors shown in a message box.
    ''' </summary>
    Public Shared Function GetAbsentsRepas(ByVal Date_Debut As Date, ByVal Date_Fin As Date, ByVal _Appli As Appli,
                                           ByVal lstUsages As String, ByVal FiltreHote As String, ByVal tri As Tri,
                                           Optional ByVal OrderTri As String = "ASC",
                                           Optional ByVal ExclureOpposition As Boolean = False,
                                           Optional ByVal _OnlyPlateauStd As Boolean = True,
                                           Optional ByVal ExclureForfaitModuleJourArgent As Boolean = False,
                                           Optional ByVal EtabId As Integer = 0,
                                           Optional ByVal bGarderChampsJourEtUsage As Boolean = False) As DataSet
        Try
            Dim myDS As DataSet
            Dim r As DataRow
            Dim i As Integer
            ' Progress percentage for fMain's progress bar, reset for each usage; Decimal keeps
            ' the fractional steps added per host.
            Dim iNbTour As Decimal

            ' Reassigned for each usage and again before sorting, so each stage works on its own
            ' DataSet.
            myDS = New DataSet

            ' These resource managers supply the localized labels for host type, mode and usage
            ' that are written into the SQL CASE expressions and into the output rows.
            Dim reshoteTyp As New System.Resources.ResourceManager("VELRELIA.Ressources.TypeHote",
                                                                   GetType(VELRELIA.Ressources.Ressources).Assembly)
            Dim resMode As New System.Resources.ResourceManager("VELRELIA.Ressources.Mode",
                                                                GetType(VELRELIA.Ressources.Ressources).Assembly)

            Dim resUsage As New System.Resources.ResourceManager("VELRELIA.Ressources.Usage",
                                                                 GetType(VELRELIA.Ressources.Ressources).Assembly)

            '
            ' description des données de sortie
            '
            Dim dt As New DataTable("AbsentsRepas")
            ' JourDate and UsageNum are typed columns used for sorting and are dropped at the end
            ' unless bGarderChampsJourEtUsage is set; Jour holds the same date as dd/MM/yy text
            ' for display.
            dt.Columns.Add("JourDate", GetType(Date))
            dt.Columns.Add("Jour", GetType(String))
            dt.Columns.Add("UsageNum", GetType(Integer))
            dt.Columns.Add("Usage", GetType(String))
            dt.Columns.Add("Hote_Id", GetType(Integer))
            dt.Columns.Add("Hote_EleNom", GetType(String))
            dt.Columns.Add("Hote_ElePre", GetType(String))
            dt.Columns.Add("Hote_Carte", GetType(Integer))
            dt.Columns.Add("Division_DivCod", GetType(String))
            dt.Columns.Add("Hote_EleCom", GetType(Integer))
            dt.Columns.Add("Hote_EleComLib", GetType(String))
            dt.Columns.Add("Regime_Lib", GetType(String))
            dt.Columns.Add("Hote_Mode", GetType(String))
            dt.Columns.Add("Regime_Num", GetType(Integer))
            dt.Columns.Add("HoteInfos_EreNom", GetType(String))
            dt.Columns.Add("HoteInfos_ErePre", GetType(String))
            dt.Columns.Add("HoteInfos_EreAdr1", GetType(String))
            dt.Columns.Add("HoteInfos_EreAdr2", GetType(String))
            dt.Columns.Add("HoteInfos_EreCld", GetType(String))
            dt.Columns.Add("HoteInfos_ErelCom", GetType(String))
            dt.Columns.Add("HoteInfos_EreNom_Bis", GetType(String))
            dt.Columns.Add("HoteInfos_ErePre_Bis", GetType(String))
            dt.Columns.Add("HoteInfos_EreAdr1_Bis", GetType(String))
            dt.Columns.Add("HoteInfos_EreAdr2_Bis", GetType(String))
            dt.Columns.Add("HoteInfos_EreCld_Bis", GetType(String))
            dt.Columns.Add("HoteInfos_ErelCom_Bis", GetType(String))
            dt.Columns.Add("HoteInfos_Elenoet", GetType(String))
            dt.Columns.Add("HoteInfos_Identifiant", GetType(String))
            dt.Columns.Add("HoteInfos_Ine", GetType(String))
            dt.Columns.Add("Etab_Nom", GetType(String))
            dt.Columns.Add("EtabInfos_Adr1", GetType(String))
            dt.Columns.Add("EtabInfos_Adr2", GetType(String))
            dt.Columns.Add("EtabInfos_Cp", GetType(String))
            dt.Columns.Add("EtabInfos_Ville", GetType(String))
            dt.Columns.Add("DroitPassage", GetType(String))

            Dim req As String
            Dim lstUsageArray As String()
            Dim lst As Infragistics.Win.ValueList
            ' lstUsages is a comma-separated list of usage codes; each piece is later passed
            ' through CInt, so every non-empty piece must be numeric.
            If lstUsages.Length > 0 Then
                lstUsageArray = lstUsages.Split(",")
            ElseIf _Appli = Appli.Toutes Then
                Dim lstSelf As Infragistics.Win.ValueList = Liste.ListeUsage(Appli.Self)
                Dim lstCaf As Infragistics.Win.ValueList = Liste.ListeUsage(Appli.Cafeteria)
                ' The array is sized for both lists. For example, with 3 Self usages and 2
                ' Cafeteria usages, one of which is shared, the size is 5, indices 3 and 4 hold
                ' the Cafeteria entries, and the shared one is left as an empty string.
                ReDim lstUsageArray(lstSelf.ValueListItems.Count + lstCaf.ValueListItems.Count - 1)
                For i = 0 To lstSelf.ValueListItems.Count - 1
                    lstUsageArray(i) = lstSelf.ValueListItems(i).DataValue
                Next i
                Dim iNbUsage = lstSelf.ValueListItems.Count
                Dim bExistant As Boolean = False
                For i = 0 To lstCaf.ValueListItems.Count - 1
                    bExistant = False
                    For j As Integer = 0 To lstUsageArray.Length - 1
                        If lstCaf.ValueListItems(i).DataValue = lstUsageArray(j) Then
                            bExistant = True
                            Exit For
                        End If
                    Next j

                    ' An empty entry keeps the array size fixed and is skipped by the Length test
                    ' in the main loop, so a shared usage is processed only once.
                    If bExistant = True Then
                        lstUsageArray(iNbUsage + i) = ""
                    Else
                        lstUsageArray(iNbUsage + i) = lstCaf.ValueListItems(i).DataValue
                    End If
                Next
            Else
                ' For a single application, its own usage list is used as is.
                lst = Liste.ListeUsage(_Appli)
                ReDim lstUsageArray(lst.ValueListItems.Count - 1)
                For i = 0 To lst.ValueListItems.Count - 1
                    lstUsageArray(i) = lst.ValueListItems(i).DataValue
                Next i
            End If

            ' Each usage code runs the whole pipeline separately: host query, optional opposition
            ' query, calendar, per-host filtering and meal lookup. Rows from all usages accumulate
            ' in dt.
            For i = 0 To lstUsageArray.Length - 1
                ' Skips blanked duplicates and empty pieces, such as the middle piece of "1,,2".
                If lstUsageArray(i).Length > 0 Then
                    iNbTour = 0
                    ' A new DataSet per usage means the "Hote" and "OppositionsSurLaPeriode"
                    ' tables hold only this usage's rows.
                    myDS = New DataSet
                    ' quel usage
                    req = "SELECT TSF_Hote.Hote_Id, "
                    req &= "	TSF_Hote.Etab_Id, "

                    req &= "	HotePlageHoraireUsage.Semaine, "
                    ' Hosts are grouped per week value, so each weekday flag is true when at least
                    ' one time-slot row of that host, week and usage allows that day. A host may
                    ' therefore come back as several rows, one per Semaine.
                    req &= "	(SUM(CASE HotePlageHoraireUsage.Lundi    WHEN True THEN 1 WHEN False THEN 0 END) > 0)::boolean As Lundi, "
                    req &= "	(SUM(CASE HotePlageHoraireUsage.Mardi    WHEN True THEN 1 WHEN False THEN 0 END) > 0)::boolean As Mardi, "
                    req &= "	(SUM(CASE HotePlageHoraireUsage.Mercredi WHEN True THEN 1 WHEN False THEN 0 END) > 0)::boolean As Mercredi, "
                    req &= "	(SUM(CASE HotePlageHoraireUsage.Jeudi    WHEN True THEN 1 WHEN False THEN 0 END) > 0)::boolean As Jeudi, "
                    req &= "	(SUM(CASE HotePlageHoraireUsage.Vendredi WHEN True THEN 1 WHEN False THEN 0 END) > 0)::boolean As Vendredi, "
                    req &= "	(SUM(CASE HotePlageHoraireUsage.Samedi   WHEN True THEN 1 WHEN False THEN 0 END) > 0)::boolean As Samedi, "
                    req &= "	(SUM(CASE HotePlageHoraireUsage.Dimanche WHEN True THEN 1 WHEN False THEN 0 END) > 0)::boolean As Dimanche, "
                    req &= "	TSF_Hote.Hote_EleNom, "
                    req &= "	TSF_Hote.Hote_ElePre, "
                    req &= "	TSF_Division.Division_DivCod, "
                    req &= "	TSF_Hote.Hote_Carte, "
                    req &= "	TSF_Hote.Hote_EleCom, "
                    req &= " TSF_HoteInfos.HoteInfos_EreNom, "
                    req &= " TSF_HoteInfos.HoteInfos_ErePre, "
                    req &= " TSF_HoteInfos.HoteInfos_EreAdr1, "
                    req &= " TSF_HoteInfos.HoteInfos_EreAdr2, "
                    req &= " TSF_HoteInfos.HoteInfos_EreCld, "
                    req &= " TSF_HoteInfos.HoteInfos_ErelCom, "
                    req &= " TSF_HoteInfos.HoteInfos_EreNom_Bis, "
                    req &= " TSF_HoteInfos.HoteInfos_ErePre_Bis, "
                    req &= " TSF_HoteInfos.HoteInfos_EreAdr1_Bis, "
                    req &= " TSF_HoteInfos.HoteInfos_EreAdr2_Bis, "
                    req &= " TSF_HoteInfos.HoteInfos_EreCld_Bis, "
                    req &= " TSF_HoteInfos.HoteInfos_ErelCom_Bis, "
                    req &= " TSF_HoteInfos.HoteInfos_Elenoet, "
                    req &= " TSF_HoteInfos.HoteInfos_Identifiant, "
                    req &= " TSF_HoteInfos.HoteInfos_Ine, "
                    req &= " TSF_Etab.Etab_Nom, "
                    req &= " TSF_EtabInfos.EtabInfos_Adr1, "
                    req &= " TSF_EtabInfos.EtabInfos_Adr2, "
                    req &= " TSF_EtabInfos.EtabInfos_Cp, "
                    req &= " TSF_EtabInfos.EtabInfos_Ville, "
                    req &= "	CASE TSF_Hote.Hote_EleCom "
                    ' Host type and mode codes are turned into localized labels inside SQL; the
                    ' labels are embedded as quoted literals from the resources.
                    req &= "		WHEN " & CStr(HoteCommensaux.Aucun) & " THEN '" &
                           reshoteTyp.GetString(CStr(CInt(HoteCommensaux.Aucun))) & "' "
                    req &= "		WHEN " & CStr(HoteCommensaux.Eleve) & " THEN '" &
                           reshoteTyp.GetString(CStr(CInt(HoteCommensaux.Eleve))) & "' "
                    req &= "		WHEN " & CStr(HoteCommensaux.Personnel) & " THEN '" &
                           reshoteTyp.GetString(CStr(CInt(HoteCommensaux.Personnel))) & "' "
                    req &= "	END AS Hote_EleComLib, "
                    req &= "	TSF_Regime.Regime_Lib, "
                    req &= "	TSF_Regime.Regime_Num, "
                    req &= "	CASE TSF_Hote.Hote_Mode "
                    req &= "		WHEN " & CStr(HoteMode.Externe) & " THEN '" &
                           resMode.GetString(CStr(CInt(HoteMode.Externe))) & "' "
                    req &= "		WHEN " & CStr(HoteMode.Interne) & " THEN '" &
                           resMode.GetString(CStr(CInt(HoteMode.Interne))) & "' "
                    req &= "		WHEN " & CStr(HoteMode.Demi_Pensionnaire) & " THEN '" &
                           resMode.GetString(CStr(CInt(HoteMode.Demi_Pensionnaire))) & "' "
                    req &= "	END AS Hote_Mode, "
                    ' Jour_Forfait_Module carries HoteProfil_Forfait_Module only for
                    ' demi-pensionnaire hosts and is Null for others. A Null value makes the
                    ' forfait exclusion below a no-op for that host.
                    req &= "   CASE Hote_Mode = " & CType(HoteMode.Demi_Pensionnaire, Integer) &
                           " WHEN True THEN HoteProfil_Forfait_Module WHEN False THEN Null END AS Jour_Forfait_Module "

                    req &= "FROM TSF_Hote "
                    req &= "   INNER JOIN TSF_HoteProfil ON TSF_Hote.Hote_Id = TSF_HoteProfil.Hote_Id "
                    req &= "	LEFT JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id "
                    req &= "	INNER JOIN HotePlageHoraireUsage ON TSF_Hote.Hote_Id = HotePlageHoraireUsage.Hote_Id "
                    req &= "   INNER JOIN TSF_HoteInfos ON TSF_Hote.HoteInfos_Id = TSF_HoteInfos.HoteInfos_Id"
                    req &= "   INNER JOIN TSF_Etab ON TSF_Hote.Etab_Id = TSF_Etab.Etab_Id"
                    req &= "   INNER JOIN TSF_EtabInfos ON TSF_Etab.EtabInfos_Id = TSF_EtabInfos.EtabInfos_Id"
                    req &= "	LEFT JOIN TSF_Regime ON TSF_Hote.Regime_Id = TSF_Regime.Regime_Id "
                    ' Deleted hosts are excluded. Hosts in a division are kept only if that
                    ' division is not marked outgoing; hosts without a division are always kept.
                    req &= " WHERE TSF_Hote.Hote_Supprime = False "
                    ' For Appli.Toutes, the literal ids 1 and 3 are placed in the IN list;
                    ' otherwise the single application value is used.
                    req &=
                        "	AND HotePlageHoraireUsage.Appli_Id IN ( " &
                        CStr(IIf(_Appli = Appli.Toutes, CStr(1) & " , " & CStr(3), _Appli)) &
                        " ) "
                    req &= "	AND HotePlageHoraireUsage.Usage = " & CInt(lstUsageArray(i)) & " "

                    req &= "	AND ((TSF_Hote.Division_Id IS NOT Null "

                    req &= "		AND TSF_Division.Division_Sortante = False) "

                    req &= "		OR TSF_Hote.Division_Id IS Null) "

                    ' FiltreHote is raw SQL text appended directly, so it must start with its own
                    ' AND. When it is given, it replaces the establishment restriction from
                    ' Autorisation.GetListEtab.
                    If EtabId <> 0 Then req &= " AND TSF_Hote.Etab_Id = " & EtabId & " "
                    If FiltreHote.Length <> 0 Then
                        req &= FiltreHote
                    Else
                        req &= " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab() & ") "
                    End If
                    req &=
                        " GROUP BY TSF_Hote.Hote_Id, TSF_Hote.Etab_Id, HotePlageHoraireUsage.Semaine, TSF_Hote.Hote_EleNom, TSF_Hote.Hote_ElePre, TSF_Hote.Hote_Carte, TSF_Hote.Hote_Mode, "
                    req &=
                        " TSF_Hote.Hote_EleCom, TSF_Division.Division_DivCod, TSF_Regime.Regime_Lib, TSF_Regime.Regime_Num, "
                    req &=
                        " TSF_HoteProfil.HoteProfil_Forfait_Module, "
                    req &=
                        " TSF_HoteInfos.HoteInfos_EreNom, TSF_HoteInfos.HoteInfos_ErePre, TSF_HoteInfos.HoteInfos_EreAdr1, "
                    req &=
                        " TSF_HoteInfos.HoteInfos_EreAdr2, TSF_HoteInfos.HoteInfos_EreCld, TSF_HoteInfos.HoteInfos_ErelCom, "
                    req &=
                        " TSF_HoteInfos.HoteInfos_EreNom_Bis, TSF_HoteInfos.HoteInfos_ErePre_Bis, TSF_HoteInfos.HoteInfos_EreAdr1_Bis, "
                    req &=
                        " TSF_HoteInfos.HoteInfos_EreAdr2_Bis, TSF_HoteInfos.HoteInfos_EreCld_Bis, TSF_HoteInfos.HoteInfos_ErelCom_Bis, "
                    req &=
                        " TSF_HoteInfos.HoteInfos_Elenoet, TSF_HoteInfos.HoteInfos_Identifiant, TSF_HoteInfos.HoteInfos_Ine, "
                    req &=
                        " TSF_Etab.Etab_Nom, TSF_EtabInfos.EtabInfos_Adr1, TSF_EtabInfos.EtabInfos_Adr2, "
                    req &=
                        " TSF_EtabInfos.EtabInfos_Cp, TSF_EtabInfos.EtabInfos_Ville "
                    ' ExecuteSelect fills the "Hote" table of myDS. On failure, the error is shown
                    ' and the whole method stops with Nothing, discarding rows from earlier
                    ' usages.
                    If Not BDD.ExecuteSelect(req, "Hote", myDS, False) Then
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK,
                                        MessageBoxIcon.Error)
                        Return Nothing
                    End If

                    '
                    ' Opposition
                    '
                    If ExclureOpposition Then
                        ' Fetches oppositions overlapping the period: they start on or before
                        ' Date_Fin and either have no end or end on or after Date_Debut.
                        ' Oppositions for the current usage and for Usage.Autre both count.
                        req = "  SELECT TSF_Hote.Hote_Id, Opposition_Debut, Opposition_Fin "
                        req &= " FROM TSF_Opposition "
                        req &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSF_Opposition.Hote_Id"
                        req &=
                            " WHERE Appli_Id IN ( " &
                            CStr(IIf(_Appli = Appli.Toutes, CStr(1) & " , " & CStr(3), _Appli)) &
                            " ) "
                        req &= "   AND Opposition_Usage IN (" & CInt(lstUsageArray(i)) & "," & CStr(Usage.Autre) & ") "

                        If EtabId <> 0 Then req &= " AND TSF_Hote.Etab_Id = " & EtabId & " "
                        If FiltreHote.Length <> 0 Then
                            req &= FiltreHote
                        Else
                            req &= " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab() & ") "
                        End If
                        req &= " AND TSF_Opposition.Opposition_Debut <= " & Conversion.Convert.ToDateBDD(Date_Fin)
                        req &= " AND (TSF_Opposition.Opposition_Fin IS Null " &
                               "OR TSF_Opposition.Opposition_Fin >= " & Conversion.Convert.ToDateBDD(Date_Debut) &
                               ") "
                        If Not BDD.ExecuteSelect(req, "OppositionsSurLaPeriode", myDS, False) Then
                            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK,
                                            MessageBoxIcon.Error)
                            Return Nothing
                        End If
                    End If

                    ' One row per calendar day from Date_Debut to Date_Fin inclusive, with its
                    ' weekday and week value from GetSemaine. If Date_Debut is after Date_Fin, the
                    ' table is empty and no row can be produced.
                    Dim TableJour As New DataTable("Jours")
                    TableJour.Columns.Add("Date", GetType(Date))
                    TableJour.Columns.Add("Jour")
                    TableJour.Columns.Add("Semaine")
                    Dim d As Date = Date_Debut
                    While d <= Date_Fin
                        r = TableJour.NewRow
                        r("Date") = d
                        ' The Jour column has no explicit type, so it stores the weekday as text,
                        ' which the filter later compares with DayOfWeek names such as 'Monday'.
                        r("Jour") = d.DayOfWeek
                        r("Semaine") = Resto.GetSemaine(d)
                        TableJour.Rows.Add(r)
                        d = d.AddDays(1)
                    End While

                    Dim FiltreJour As String
                    Dim FiltreDate As String
                    Dim FiltreDateAbsent As String
                    Dim FiltreOpposition As String
                    Dim FiltreDateHote As String
                    Dim SelectDateAbsent() As DataRow
                    Dim SelectDate() As DataRow
                    Dim RowDate As DataRow
                    Dim ListeJoursVacances As String
                    ' Each host row (host plus week value) is filtered independently against the
                    ' calendar; several rows for one host can each add absences for the dates of
                    ' their own week value.
                    For Each r In myDS.Tables("Hote").Rows
                        ' récupération de la liste des jours de vacances pour cet établissement
                        ListeJoursVacances = ""
                        FiltreOpposition = ""
                        FiltreDateHote = ""

                        ' The holiday list depends on the host's establishment, so it is fetched
                        ' for each host row.
                        ListeJoursVacances = Data.GetJoursVacances(Date_Debut, Date_Fin, CLng(r("Etab_Id")))

                        ' Only this host's oppositions are taken from the table loaded above;
                        ' Data.GetJoursOpposition turns them into a date list for the NOT IN
                        ' filter.
                        If ExclureOpposition Then
                            SelectDateAbsent =
                                myDS.Tables("OppositionsSurLaPeriode").Select("Hote_Id = " & r("Hote_Id"))
                            If Not (SelectDateAbsent Is Nothing) Then
                                If SelectDateAbsent.Length > 0 Then
                                    FiltreOpposition = Data.GetJoursOpposition(Date_Debut, Date_Fin,
                                                                               SelectDateAbsent)
                                End If
                            End If
                        End If

                        ' FiltreDateHote, empty at this point, is passed to HotePresence and is
                        ' read again below; when it is non-empty afterwards, dates are limited to
                        ' its list. Hosts for which HotePresence returns False produce no rows.
                        If Data.HotePresence(CInt(r("Hote_Id")), Date_Debut, Date_Fin, FiltreDateHote) Then

                            ' si présence on boucle
                            ' construction du filtre pour les jours
                            ' on tient en compte les jours de vacances
                            FiltreJour = ""
                            ' A weekday enters the filter when the host is entitled that day and,
                            ' if ExclureForfaitModuleJourArgent is set, the matching forfait bit
                            ' is not set. The bits tested are 2 to 7 for Monday to Saturday and 1
                            ' for Sunday.
                            If CBool(r("Lundi")) AndAlso
                               (Not ExclureForfaitModuleJourArgent OrElse IsDBNull(r("Jour_Forfait_Module")) OrElse
                                Not Conversion.Convert.IsBitTrue(r("Jour_Forfait_Module"), 2)) Then
                                FiltreJour = "Jour = '" & System.DayOfWeek.Monday.ToString & "' "
                            End If
                            If CBool(r("Mardi")) AndAlso
                               (Not ExclureForfaitModuleJourArgent OrElse IsDBNull(r("Jour_Forfait_Module")) OrElse
                                Not Conversion.Convert.IsBitTrue(r("Jour_Forfait_Module"), 3)) Then
                                If FiltreJour <> "" Then FiltreJour = FiltreJour & "OR "
                                FiltreJour = FiltreJour & "Jour = '" & System.DayOfWeek.Tuesday.ToString & "' "
                            End If
                            If CBool(r("Mercredi")) AndAlso
                               (Not ExclureForfaitModuleJourArgent OrElse IsDBNull(r("Jour_Forfait_Module")) OrElse
                                Not Conversion.Convert.IsBitTrue(r("Jour_Forfait_Module"), 4)) Then
                                If FiltreJour <> "" Then FiltreJour = FiltreJour & "OR "
                                FiltreJour = FiltreJour & "Jour = '" & System.DayOfWeek.Wednesday.ToString & "' "
                            End If
                            If CBool(r("Jeudi")) AndAlso
                               (Not ExclureForfaitModuleJourArgent OrElse IsDBNull(r("Jour_Forfait_Module")) OrElse
                                Not Conversion.Convert.IsBitTrue(r("Jour_Forfait_Module"), 5)) Then
                                If FiltreJour <> "" Then FiltreJour = FiltreJour & "OR "
                                FiltreJour = FiltreJour & "Jour = '" & System.DayOfWeek.Thursday.ToString & "' "
                            End If
                            If CBool(r("Vendredi")) AndAlso
                               (Not ExclureForfaitModuleJourArgent OrElse IsDBNull(r("Jour_Forfait_Module")) OrElse
                                Not Conversion.Convert.IsBitTrue(r("Jour_Forfait_Module"), 6)) Then
                                If FiltreJour <> "" Then FiltreJour = FiltreJour & "OR "
                                FiltreJour = FiltreJour & "Jour = '" & System.DayOfWeek.Friday.ToString & "' "
                            End If
                            If CBool(r("Samedi")) AndAlso
                               (Not ExclureForfaitModuleJourArgent OrElse IsDBNull(r("Jour_Forfait_Module")) OrElse
                                Not Conversion.Convert.IsBitTrue(r("Jour_Forfait_Module"), 7)) Then
                                If FiltreJour <> "" Then FiltreJour = FiltreJour & "OR "
                                FiltreJour = FiltreJour & "Jour = '" & System.DayOfWeek.Saturday.ToString & "' "
                            End If
                            If CBool(r("Dimanche")) AndAlso
                               (Not ExclureForfaitModuleJourArgent OrElse IsDBNull(r("Jour_Forfait_Module")) OrElse
                                Not Conversion.Convert.IsBitTrue(r("Jour_Forfait_Module"), 1)) Then
                                If FiltreJour <> "" Then FiltreJour = FiltreJour & "OR "
                                FiltreJour = FiltreJour & "Jour = '" & System.DayOfWeek.Sunday.ToString & "' "
                            End If

                            ' récup des dates pour le jours sélect et la semaine de l'Hote
                            FiltreDate = ""
                            ' The clauses are joined with AND. For example, with holidays, no
                            ' opposition, Monday and Thursday entitled and week value 1, the
                            ' result is " Date NOT IN (holidays) AND ( (Jour = 'Monday' OR Jour =
                            ' 'Thursday' ) AND Semaine = 1 ) ".
                            If ListeJoursVacances <> "" Then FiltreDate = " Date NOT IN (" & ListeJoursVacances & ") "
                            If FiltreOpposition <> "" Then
                                If FiltreDate.Length > 0 Then FiltreDate &= " AND "
                                FiltreDate &= " Date NOT IN (" & FiltreOpposition & ") "
                            End If
                            If FiltreDate.Length > 0 Then FiltreDate &= " AND "
                            ' permet de récupérer les dates ou les jours sélect
                            ' et la semaine de l'Hote coincide
                            FiltreDate &= " ( (" & IIf(FiltreJour <> "", FiltreJour, " False ") & ") " &
                                          "AND Semaine = " & r("Semaine") & " ) "

                            ' on limite aussi à la présence de l'hote
                            If FiltreDateHote <> "" Then
                                If FiltreDate.Length > 0 Then FiltreDate &= " AND "
                                FiltreDate &= " Date IN (" & FiltreDateHote & ") "
                            End If

                            If FiltreDate <> "" Then
                                FiltreDateAbsent = ""
                                ' Selects the calendar days matching the filter. They are then
                                ' joined as quoted dd/MM/yy strings, such as
                                ' 'dd/MM/yy','dd/MM/yy', which is the format GetJoursRepas
                                ' receives.
                                SelectDate = TableJour.Select(FiltreDate)
                                ' formatage pour envoie au PL02
                                For Each RowDate In SelectDate
                                    If FiltreDateAbsent <> "" Then FiltreDateAbsent = FiltreDateAbsent & ","
                                    FiltreDateAbsent = FiltreDateAbsent & "'" &
                                                       CDate(RowDate("Date")).ToString("dd/MM/yy") & "'"
                                Next

                                ' When no day matched, there is nothing to look up and the host
                                ' adds no row.
                                If FiltreDateAbsent <> "" Then
                                    Dim tempo() As String
                                    Dim CafeteriaRepasTrouve As String() = Nothing

                                    ' For Appli.Toutes, meals are looked up for both Self and
                                    ' Cafeteria, so a day counts as missed only when neither
                                    ' application has a meal for it.
                                    If _Appli = Appli.Toutes Then
                                        tempo = GetJoursRepas(CInt(r("Hote_Id")), FiltreDateAbsent, Data.GetActe(Appli.Self),
                                                              CType(lstUsageArray(i), Usage), _OnlyPlateauStd)

                                        CafeteriaRepasTrouve = GetJoursRepas(CInt(r("Hote_Id")), FiltreDateAbsent,
                                                              Data.GetActe(Appli.Cafeteria), CType(lstUsageArray(i), Usage),
                                                              _OnlyPlateauStd)
                                    Else
                                        tempo = GetJoursRepas(CInt(r("Hote_Id")), FiltreDateAbsent, Data.GetActe(_Appli),
                                                              CType(lstUsageArray(i), Usage), _OnlyPlateauStd)
                                    End If

                                    ' The dates returned by GetJoursRepas are matched as dd/MM/yy
                                    ' strings, so the same format must be used on both sides.
                                    For Each RowDate In SelectDate
                                        Dim strDate = CDate(RowDate("Date")).ToString("dd/MM/yy")
                                        ' A day with no meal in the main lookup becomes a row,
                                        ' unless for Appli.Toutes the Cafeteria lookup found a
                                        ' meal that day (the empty Then branch).
                                        If Array.IndexOf(tempo, strDate) = -1 Then

                                            'Si c'est une consultation multi Appli Toutes
                                            If _Appli = Appli.Toutes AndAlso Array.IndexOf(CafeteriaRepasTrouve, strDate) >= 0 _
                                                Then

                                            Else

                                                Dim objRow As DataRow = dt.NewRow()
                                                objRow("JourDate") = RowDate("Date")
                                                If IsDBNull(RowDate("Date")) Then
                                                    objRow("Jour") = RowDate("Date")
                                                Else
                                                    objRow("Jour") = CDate(RowDate("Date")).ToString("dd/MM/yy")
                                                End If
                                                ' UsageNum takes the numeric code from the string
                                                ' array; the usage label is looked up in the
                                                ' resources with that same code as key.
                                                objRow("UsageNum") = lstUsageArray(i)
                                                objRow("Usage") = resUsage.GetString(lstUsageArray(i))
                                                objRow("Hote_Id") = r("Hote_Id")
                                                objRow("Hote_EleNom") = r("Hote_EleNom")
                                                objRow("Hote_ElePre") = r("Hote_ElePre")
                                                objRow("Division_DivCod") = r("Division_DivCod")
                                                objRow("Hote_Carte") = r("Hote_Carte")
                                                objRow("Hote_EleCom") = r("Hote_EleCom")
                                                objRow("Hote_EleComLib") = r("Hote_EleComLib")
                                                objRow("Regime_Lib") = r("Regime_Lib")
                                                objRow("Hote_Mode") = r("Hote_Mode")
                                                objRow("Regime_Num") = r("Regime_Num")
                                                objRow("HoteInfos_EreNom") = r("HoteInfos_EreNom")
                                                objRow("HoteInfos_ErePre") = r("HoteInfos_ErePre")
                                                objRow("HoteInfos_EreAdr1") = r("HoteInfos_EreAdr1")
                                                objRow("HoteInfos_EreAdr2") = r("HoteInfos_EreAdr2")
                                                objRow("HoteInfos_EreCld") = r("HoteInfos_EreCld")
                                                objRow("HoteInfos_ErelCom") = r("HoteInfos_ErelCom")
                                                objRow("HoteInfos_EreNom_Bis") = r("HoteInfos_EreNom_Bis")
                                                objRow("HoteInfos_ErePre_Bis") = r("HoteInfos_ErePre_Bis")
                                                objRow("HoteInfos_EreAdr1_Bis") = r("HoteInfos_EreAdr1_Bis")
                                                objRow("HoteInfos_EreAdr2_Bis") = r("HoteInfos_EreAdr2_Bis")
                                                objRow("HoteInfos_EreCld_Bis") = r("HoteInfos_EreCld_Bis")
                                                objRow("HoteInfos_ErelCom_Bis") = r("HoteInfos_ErelCom_Bis")
                                                objRow("HoteInfos_Elenoet") = r("HoteInfos_Elenoet")
                                                objRow("HoteInfos_Identifiant") = r("HoteInfos_Identifiant")
                                                objRow("HoteInfos_Ine") = r("HoteInfos_Ine")
                                                objRow("Etab_Nom") = r("Etab_Nom")
                                                objRow("EtabInfos_Adr1") = r("EtabInfos_Adr1")
                                                objRow("EtabInfos_Adr2") = r("EtabInfos_Adr2")
                                                objRow("EtabInfos_Cp") = r("EtabInfos_Cp")
                                                objRow("EtabInfos_Ville") = r("EtabInfos_Ville")

                                                ' Seven tokens from Monday to Sunday, "0 " for an
                                                ' entitled day and "- " otherwise. For example, a
                                                ' Monday-to-Friday host gives "0 0 0 0 0 - - ". The
                                                ' raw day flags are used here, without the forfait
                                                ' exclusion.
                                                Dim srtDroitPassage As String =
                                                        IIf(CBool(r("Lundi")), "0 ", "- ")
                                                srtDroitPassage &= IIf(CBool(r("Mardi")), "0 ", "- ")
                                                srtDroitPassage &= IIf(CBool(r("Mercredi")), "0 ", "- ")
                                                srtDroitPassage &= IIf(CBool(r("Jeudi")), "0 ", "- ")
                                                srtDroitPassage &= IIf(CBool(r("Vendredi")), "0 ", "- ")
                                                srtDroitPassage &= IIf(CBool(r("Samedi")), "0 ", "- ")
                                                srtDroitPassage &= IIf(CBool(r("Dimanche")), "0 ", "- ")

                                                objRow("DroitPassage") = srtDroitPassage

                                                dt.Rows.Add(objRow)

                                            End If


                                        End If
                                    Next
                                End If
                            End If
                        End If

                        '
                        ' Progressbar
                        '
                        If Not (fMain Is Nothing) Then
                            ' The cancel flag is cleared before returning, so the next call is not
                            ' stopped at once; rows built so far are discarded.
                            If fMain.Cancel Then
                                fMain.Cancel = False
                                Return Nothing
                            Else
                                ' Each host row adds an equal share of 100. For example, with 4
                                ' host rows the bar goes 25, 50, 75, 100.
                                iNbTour = iNbTour + 100 / myDS.Tables("Hote").Rows.Count
                                fMain.ProgressBar.Position = iNbTour
                            End If
                        End If
                    Next

                    ' The progress bar is hidden after each usage's host loop, once per usage
                    ' processed.
                    If Not (fMain Is Nothing) Then
                        fMain.ProgressBar.Visible = False
                    End If
                End If
            Next

            ' tri
            myDS = New DataSet
            ' An empty result returns Nothing rather than an empty DataSet, so callers must test
            ' for Nothing.
            If dt.Rows.Count > 0 Then
                Dim drArray() As DataRow
                Select Case tri
                    ' Sorting by division applies OrderTri to the division code; the other case
                    ' sorts by host type first and applies OrderTri to the surname. OrderTri is
                    ' put straight into the sort expression, so it must be a valid direction such
                    ' as ASC or DESC.
                    Case Tri.Division
                        drArray =
                            dt.Select(
                                "", "Division_DivCod  " & OrderTri & ", Hote_EleNom, Hote_ElePre, JourDate")
                    Case Else
                        drArray =
                            dt.Select("", "Hote_Elecom, Hote_EleNom " & OrderTri & ", Hote_ElePre, JourDate")
                End Select
                ' Clone copies only the schema; importing the rows in drArray order makes the
                ' returned table hold the rows in sorted order.
                myDS.Tables.Add(dt.Clone)
                For Each resr As DataRow In drArray
                    myDS.Tables(0).ImportRow(resr)
                Next

                ' The helper columns are removed by default; set bGarderChampsJourEtUsage to keep
                ' the typed date and usage code for callers that need them.
                If Not bGarderChampsJourEtUsage Then
                    myDS.Tables(0).Columns.Remove("UsageNum")
                    myDS.Tables(0).Columns.Remove("JourDate")
                End If

                Return myDS
            Else
                Return Nothing
            End If

        Catch ex As Exception
            ' Any exception during queries, filtering or sorting is shown to the user and turned
            ' into a Nothing result.
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK,
                            MessageBoxIcon.Error)
            Return Nothing
        End Try

    End Function

#End Region

#End Region

End Class
