Imports VELRELIA.Environnement

Partial Public Class Resto
    '*********************************************************************************
    '* Nom: IsBorneAutorisee
    '* Date: 30-04-2011
    '* Précondition:
    '* Exemple:
    '* Entrée: _Hote_Id As Int32, _Jour As Date, _Appli_Id As Appli, 
    '*           _Usage As Usage, _NumBorne As Int32, _NumSemaine As Int32
    '*', 
    '* Sortie: Boolean
    '* Descriptif:Verifie si la borne passée en parametre est dans l'évantail des borne paramétrée dans la table TSF_DroitResto borne.
    '*********************************************************************************
    Public Shared Function IsBorneAutorisee(ByVal _Hote_Id As Int32, ByVal _Jour As Date,
                                            ByVal _Appli_Id As Appli, ByVal _Usage As Usage,
                                            ByVal _NumBorne As Int32, ByVal _NumSemaine As Int32) As Boolean
        Dim dr_Droit As DataRow
        Dim ds_Droit As DataSet
        Dim sSQL As String
        Dim IstOk As Boolean
        Dim sDroitResto As String
        Dim dr As DataRow
        Dim ds As DataSet

        ' Looks up the restaurant rights attached directly to the host for this application. Only
        ' their ids are needed here, to build the IN list used further down.
        sSQL = "SELECT TSF_DroitResto.DroitResto_Id "
        sSQL &= "FROM TSF_HoteDroitResto "
        sSQL &= "	INNER JOIN TSF_DroitResto ON TSF_HoteDroitResto.DroitResto_Id = TSF_DroitResto.DroitResto_Id "
        sSQL &= "WHERE TSF_HoteDroitResto.Hote_Id = " & _Hote_Id & " "
        sSQL &= "	AND TSF_DroitResto.Appli_Id = " & _Appli_Id & " "
        ds = New DataSet
        ' When a query fails, the error is shown and the borne is refused. The same pattern recurs
        ' in every method below that shows a message box.
        If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' The regime's rights are read only when the host has no direct rights for this
        ' application. Direct rights, when any exist, replace the regime's rights entirely rather
        ' than adding to them.
        If ds.Tables(0).Rows.Count = 0 Then
            sSQL = "SELECT TSF_DroitResto.DroitResto_Id "
            sSQL &= "FROM TSF_RegimeDroitResto "
            sSQL &= "	INNER JOIN TSF_Regime ON TSF_RegimeDroitResto.Regime_Id = TSF_Regime.Regime_Id "
            sSQL &= "	INNER JOIN TSF_Hote ON TSF_Regime.Regime_Id = TSF_Hote.Regime_Id "
            sSQL &= "	INNER JOIN TSF_DroitResto ON TSF_RegimeDroitResto.DroitResto_Id = TSF_DroitResto.DroitResto_Id "
            sSQL &= "WHERE TSF_Hote.Hote_Id = " & _Hote_Id & " "
            sSQL &= "	AND TSF_DroitResto.Appli_Id = " & _Appli_Id & " "
            ds = New DataSet
            If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds) Then
                MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If
        ' Finding no rights from either the host or its regime means the borne is not authorised.
        If ds.Tables(0).Rows.Count = 0 Then Return False
        ' Joins the right ids into a comma-separated list for the IN clause. For example, rows 3,
        ' 7 and 12 give "3, 7, 12". The list is never empty here, because of the early return
        ' above.
        sDroitResto = ""
        For Each dr In ds.Tables(0).Rows
            If sDroitResto <> "" Then sDroitResto &= ", "
            sDroitResto &= dr.Item("DroitResto_Id")
        Next
        ' Keeps only rights that are in service and have a grid row for the requested usage and
        ' week. Their DroitResto_Borne value is then read as a bit mask of bornes.
        sSQL = "SELECT TSF_DroitResto.DroitResto_Borne "
        sSQL &= "FROM TSF_DroitResto "
        sSQL &= "	INNER JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id "
        sSQL &= "WHERE TSF_DroitResto.DroitResto_En_Service "
        sSQL &= "	AND TSF_DroitRestoGrille.DroitRestoGrille_Usage = " & _Usage & " "
        sSQL &= "	AND TSF_DroitRestoGrille.DroitRestoGrille_Semaine = " & _NumSemaine & " "
        sSQL &= "	AND TSF_DroitResto.DroitResto_Id IN(" & sDroitResto & ") "
        ds_Droit = New DataSet
        If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds_Droit) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' The borne is authorised as soon as one right's mask has the bit for _NumBorne set. If no
        ' grid row matched, the loop does not run, IstOk stays False, and the result is False.
        For Each dr_Droit In ds_Droit.Tables(0).Rows
            If Conversion.Convert.IsBitTrue(CInt(dr_Droit.Item("DroitResto_Borne")), _NumBorne) Then
                IstOk = True
                Exit For
            End If
        Next
        If Not IstOk Then Return False

        Return True
    End Function

    '*********************************************************************************
    '* Nom: IsInPlageHoraire
    '* Date: 30-04-2011
    '* Précondition:
    '* Exemple:
    '* Entrée: _Hote_Id As Int32, _Jour As Date, _Appli_Id As Appli, 
    '*           _Usage As Usage, _NumBorne As Int32, _NumSemaine As Int32
    '* Entrée: Int32, Date, Appli, Int32, 
    '* Sortie: 
    '* Descriptif: Vérifie si l'heure de passage est compris la plage de l'Usage.
    '*********************************************************************************
    Public Shared Function IsInPlageHoraire(ByVal _Hote_Id As Int32, ByVal _Jour As Date,
                                            ByVal _Appli_Id As Appli, ByVal _Usage As Usage,
                                            ByVal _NumBorne As Int32, Optional ByVal _NumSemaine As Int32 = -1) As Boolean
        Dim ds As New DataSet
        Dim sSQL As String
        Dim sGrille As String
        Dim Heure_Min As Date
        Dim bRetour As Boolean

        ' A week of -1 is replaced by the current week from the general configuration. This lets
        ' callers omit the week.
        If _NumSemaine = -1 Then _NumSemaine = Variables.ConfigGeneral.Config_Semaine_Actuel
        ' A single query returns every grid column, for all days, together with the borne mask. It
        ' covers the host's direct rights that are in service and match the application, usage and
        ' week.
        sSQL = "SELECT TSF_DroitRestoGrille.*, TSF_DroitResto.DroitResto_Borne "
        sSQL &= "FROM TSF_HoteDroitResto "
        sSQL &= "	INNER JOIN TSF_DroitResto ON TSF_HoteDroitResto.DroitResto_Id = TSF_DroitResto.DroitResto_Id "
        sSQL &= "	INNER JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id "
        sSQL &= "WHERE TSF_DroitResto.DroitResto_En_Service "
        sSQL &= "	AND TSF_HoteDroitResto.Hote_Id = " & _Hote_Id & " "
        sSQL &= "	AND TSF_DroitResto.Appli_Id = " & _Appli_Id & " "
        sSQL &= "	AND TSF_DroitRestoGrille.DroitRestoGrille_Usage = " & _Usage & " "
        sSQL &= "	AND TSF_DroitRestoGrille.DroitRestoGrille_Semaine = " & _NumSemaine & " "
        If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' With no direct grid rows, the same filters are applied to the rights of the host's
        ' regime. The regime is reached through TSF_Hote.Regime_Id.
        If ds.Tables(0).Rows.Count = 0 Then
            ds = New DataSet
            sSQL = "SELECT TSF_DroitRestoGrille.*, TSF_DroitResto.DroitResto_Borne  "
            sSQL &= "FROM TSF_Hote "
            sSQL &= "	INNER JOIN TSF_Regime ON TSF_Hote.Regime_Id = TSF_Regime.Regime_Id "
            sSQL &= "	INNER JOIN TSF_RegimeDroitResto ON TSF_Regime.Regime_Id = TSF_RegimeDroitResto.Regime_Id "
            sSQL &= "	INNER JOIN TSF_DroitResto ON TSF_RegimeDroitResto.DroitResto_Id = TSF_DroitResto.DroitResto_Id "
            sSQL &= "	INNER JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id "
            sSQL &= "WHERE TSF_DroitResto.DroitResto_En_Service "
            sSQL &= "	AND TSF_Hote.Hote_Id = " & _Hote_Id & " "
            sSQL &= "	AND TSF_DroitResto.Appli_Id = " & _Appli_Id & " "
            sSQL &= "	AND TSF_DroitRestoGrille.DroitRestoGrille_Usage = " & _Usage & " "
            sSQL &= "	AND TSF_DroitRestoGrille.DroitRestoGrille_Semaine = " & _NumSemaine & " "
            If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds) Then
                MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If
        ' When neither source yields any grid row, the method returns True and the passage is
        ' accepted without checking the time.
        If ds.Tables(0).Rows.Count > 0 Then
            For Each dr As DataRow In ds.Tables(0).Rows
                ' A row applies to this borne when its mask has the borne's bit set or the mask is
                ' 0. A row with mask 0 therefore applies to every borne. Rows for other bornes are
                ' skipped without being checked.
                If Conversion.Convert.IsBitTrue(dr.Item("DroitResto_Borne"), _NumBorne) Or dr.Item("DroitResto_Borne") = 0 Then
                    sGrille = ""
                    ' Picks the row's grid string for the weekday of the passage. Each weekday has
                    ' its own column, from DroitRestoGrille_Lun to DroitRestoGrille_Dim.
                    Select Case _Jour.DayOfWeek
                        Case DayOfWeek.Monday : sGrille = dr.Item("DroitRestoGrille_Lun")
                        Case DayOfWeek.Tuesday : sGrille = dr.Item("DroitRestoGrille_Mar")
                        Case DayOfWeek.Wednesday : sGrille = dr.Item("DroitRestoGrille_Mer")
                        Case DayOfWeek.Thursday : sGrille = dr.Item("DroitRestoGrille_Jeu")
                        Case DayOfWeek.Friday : sGrille = dr.Item("DroitRestoGrille_Ven")
                        Case DayOfWeek.Saturday : sGrille = dr.Item("DroitRestoGrille_Sam")
                        Case DayOfWeek.Sunday : sGrille = dr.Item("DroitRestoGrille_Dim")
                    End Select
                    ' The two applications read the day grid differently. For Self, the grid is a
                    ' bit string tested at a position computed from the time. For Cafeteria, only
                    ' its first character counts. For any other application, bRetour is never set,
                    ' so no row accepts the passage.
                    Select Case _Appli_Id
                        Case Appli.Self
                            Select Case _Usage
                                ' The start of the usage's period comes from Constantes. It serves
                                ' as the reference point for the position within the grid.
                                Case Usage.Petit_Dejeuner : Heure_Min = Constantes.PDJ_DEBUT
                                Case Usage.Collation : Heure_Min = Constantes.COLL_DEBUT
                                Case Usage.Dejeuner : Heure_Min = Constantes.DEJ_DEBUT
                                Case Usage.Gouter : Heure_Min = Constantes.GOUT_DEBUT
                                Case Usage.Diner : Heure_Min = Constantes.DIN_DEBUT
                            End Select
                            ' The position tested in the grid string is the value
                            ' DateHeure.GetNumMinute returns. That call is given the passage time,
                            ' the constant 5 and the start of the usage period.
                            bRetour = Conversion.Convert.IsBitTrue(sGrille, DateHeure.DateHeure.GetNumMinute(_Jour, 5, Heure_Min))
                        Case Appli.Cafeteria
                            ' For Cafeteria, the day is open when the grid begins with "1". The
                            ' time of the passage plays no part.
                            bRetour = sGrille.StartsWith("1")
                    End Select
                    ' The first row that accepts the passage ends the search with True. The
                    ' remaining rows are not examined.
                    If bRetour Then Return True
                End If
            Next
            ' Rows existed but none matched the borne and the time. An anomaly line is then
            ' written in red to the shared report before refusing the passage.
            Variables.Rapport.Add(rmAnomalie.GetString(8), Color.Red)
            Return False
        Else
            Return True
        End If
    End Function

    '*********************************************************************************
    '* Nom: IsJourForfait
    '* Date: 30-04-2011
    '* Précondition:
    '* Exemple:
    '* Entrée: _Hote_Mode As Mode, _HoteProfil_Forfait_Module As Int32, _Date_Passage As DateTime
    '* Entrée: Mode, Int32, Date, 
    '* Sortie: Boolean
    '* Descriptif: Vérifie si la date est jour forfaitaire
    '*********************************************************************************
    Public Shared Function IsJourForfait(ByVal _Hote_Mode As Mode, ByVal _HoteProfil_Forfait_Module As Int32, ByVal _Date_Passage As Date) As Boolean
        ' In Forfait mode every day is a flat-rate day. Any mode other than Forfait and
        ' ForfaitModule falls through to False.
        Select Case _Hote_Mode
            Case Mode.Forfait
                Return True
            Case Mode.ForfaitModule
                ' In ForfaitModule mode, the day is tested at bit DayOfWeek + 1, so Sunday is 1,
                ' Monday is 2 and Saturday is 7. The day is flat-rate when that bit is NOT set in
                ' the module mask.
                If Not Conversion.Convert.IsBitTrue(_HoteProfil_Forfait_Module, _Date_Passage.DayOfWeek + 1) Then Return True
        End Select
        Return False
    End Function

    '*********************************************************************************
    '* Nom: IsLimiteCouvertAtteind
    '* Date: 11-05-2011
    '* Précondition:
    '* Exemple:
    '* Entrée: _Appli As Appli, _Usage As Usage, _Borne As Int32, _DateRepas As DateTime
    '* Entrée: Appli, Usage, Int32, DateTime, 
    '* Sortie: Int32
    '* Descriptif: 
    '*********************************************************************************
    Public Shared Function IsLimiteCouvertAtteind(ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _Borne As Int32, ByVal _DateRepas As Date) As Int32
        Dim Date_Debut As Date
        Dim Date_Fin As Date
        Dim Nb_Repas As Int32
        Dim Limite_Couvert As Int32

        ' Builds a one-day window from midnight of the meal date to midnight of the next day. The
        ' time of _DateRepas is dropped.
        Date_Debut = New Date(Year(_DateRepas), Month(_DateRepas), _DateRepas.Day)
        Date_Fin = Date_Debut.AddDays(1)
        Limite_Couvert = GetLimiteCouvert(_Appli, _Usage, _Borne, _DateRepas.DayOfWeek)
        ' A limit of 0 from GetLimiteCouvert is read as "no limit", and 0 is returned without
        ' counting any passages.
        If Limite_Couvert = 0 Then Return 0
        ' Counts the passages in the day window for this usage and borne. The host argument is -1,
        ' and the acte is derived from the application by Data.GetActe.
        Nb_Repas = GetNbPassages(-1, Data.GetActe(_Appli), _Usage, Date_Debut, Date_Fin, _Borne)
        ' CInt of a Boolean gives -1 for True and 0 for False. For example, a limit of 50 with 50
        ' meals already served returns -1, while 49 meals returns 0. Callers must therefore
        ' compare with 0, not with 1.
        Return CInt(Nb_Repas >= Limite_Couvert)
    End Function

    ''' <summary>
    ''' Looks in the journal for a restaurant passage by this host at exactly this date and time,
    ''' with the given acte and usage. A borne of -1, the default, skips the borne filter.
    ''' </summary>
    Public Shared Function IsPassageExist(ByVal _Hote_Id As Integer, ByVal Date_Action As Date, ByVal _Usage As Usage, Optional ByVal _Borne As Integer = -1, Optional ByVal _Acte As Acte = Acte.Self) As Boolean
        Dim ds As New DataSet
        Dim sSQL As String

        sSQL = " SELECT Hote_Id "
        sSQL &= " FROM TSC_Journal"
        sSQL &= "   INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id"
        sSQL &= " WHERE Hote_Id = " & _Hote_Id.ToString
        ' The match is on the exact timestamp, converted to the database format by ToDateBDD. A
        ' passage a second earlier or later is not found.
        sSQL &= "   AND Journal_Date_Heure_Action = " & Conversion.Convert.ToDateBDD(Date_Action.ToString)
        sSQL &= "   AND Journal_Acte = " & _Acte
        sSQL &= "   AND Journal_Usage = " & _Usage
        If _Borne <> -1 Then
            sSQL &= " AND JournalResto_Borne = " & _Borne.ToString
        End If
        ' If the query fails, no message is shown and True is returned. Callers then behave as if
        ' the passage already existed.
        If Not Variables.BDD.ExecuteSelect(sSQL, "Journal", ds, False) Then Return True
        ' The row count is used directly as a Boolean: any non-zero count gives True.
        If ds.Tables(0).Rows.Count Then
            Return True
        Else
            Return False
        End If
    End Function

    '*********************************************************************************
    '* Nom: IsRepasFacture
    '* Date: 28-06-2011
    '* Précondition:
    '* Exemple:
    '* Entrée: _NumSerie As String
    '* Entrée: String, 
    '* Sortie: Boolean
    '* Descriptif: Indique si au moins un repas a dèjà été facturé 
    '*********************************************************************************
    Public Shared Function IsRepasFacture(ByVal _NumSerie As String) As Boolean
        Dim sSQL As String
        Dim ds As DataSet

        ' _NumSerie is inserted verbatim between the parentheses of the IN clause. The caller must
        ' therefore pass one or more comma-separated serial numbers, written exactly as they must
        ' appear in SQL.
        sSQL = "  SELECT TSC_JournalResto.Facture_Id "
        sSQL &= " FROM TSC_Journal "
        sSQL &= "   INNER JOIN TSC_JournalResto ON TSC_JournalResto.Journal_Id = TSC_Journal.Journal_Id "
        sSQL &= " WHERE TSC_Journal.Journal_Num_Serie IN (" & _NumSerie & ") "
        ' Only journal lines already linked to an invoice (Facture_Id not null) are returned. A
        ' single such line is enough to answer True.
        sSQL &= "   AND TSC_JournalResto.Facture_Id IS NOT Null "
        ds = New DataSet
        ' A read error is reported to the user and then answered as "already invoiced", returning
        ' True rather than False.
        If Not Variables.BDD.ExecuteSelect(sSQL, "RepasFacture", ds) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return True
        End If
        If ds.Tables(0).Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    '*********************************************************************************
    '* Nom: IsRepasFacturePiece
    '* Date: 28-06-2011
    '* Précondition:
    '* Exemple:
    '* Entrée: _Piece As String 
    '* Entrée: String, 
    '* Sortie: Boolean
    '* Descriptif:  S'il sagit de facture For Profile il peut ây avoir plusieur pièce de facturations pour une meme facture,
    '*              il faut donc indéxer la facture via le numéro de piece dans la reconduction et des remboursements dans la classe repas.
    '*********************************************************************************
    Public Shared Function IsRepasFacturePiece(ByVal _Piece As String) As Boolean
        Dim sSQL As String
        Dim ds As DataSet

        ' Works like IsRepasFacture but matches on Journal_Piece. This way, each of the several
        ' billing pieces of one invoice can be checked. _Piece is inserted verbatim into the IN
        ' clause.
        sSQL = "  SELECT TSC_JournalResto.Facture_Id "
        sSQL &= " FROM TSC_Journal "
        sSQL &= "   INNER JOIN TSC_JournalResto ON TSC_JournalResto.Journal_Id = TSC_Journal.Journal_Id "
        sSQL &= " WHERE TSC_Journal.Journal_Piece IN (" & _Piece & ") "
        sSQL &= "   AND TSC_JournalResto.Facture_Id IS NOT Null "
        ds = New DataSet
        ' As in IsRepasFacture, a failed query shows the error and counts as invoiced.
        If Not Variables.BDD.ExecuteSelect(sSQL, "RepasFacturePiece", ds) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return True
        End If
        If ds.Tables(0).Rows.Count > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    '*********************************************************************************
    '* Nom: IsRepasPrevu
    '* Date: 31-08-2011
    '* Précondition:
    '* Exemple:
    '* Entrée: _Hote_Id As Int32, _Etab_Id As Int32, _Jour As Date, _Appli As Appli
    '* Entrée: Int32, Int32, Date, Appli, 
    '* Sortie: Boolean
    '* Descriptif: Indique si un repas est prévu
    '*********************************************************************************
    Public Shared Function IsRepasPrevu(_Hote_Id As Int32, _Etab_Id As Int32, _Jour As Date, _Appli As Appli) As Boolean
        Dim sSQL As String
        Dim ds_Droit As DataSet
        Dim sDroitResto As String
        Dim drDroitResto As DataRow
        Dim ds As DataSet
        Dim sJour As String
        Dim drGrille As DataRow

        ' Reads the host's direct rights for this application. This overload takes no usage or
        ' borne, so it answers whether any meal at all is planned on the day.
        sSQL = "SELECT TSF_HoteDroitResto.DroitResto_Id "
        sSQL &= " FROM TSF_HoteDroitResto "
        sSQL &= "   INNER JOIN TSF_DroitResto ON TSF_HoteDroitResto.DroitResto_Id = TSF_DroitResto.DroitResto_Id"
        sSQL &= " WHERE Hote_Id = " & _Hote_Id
        sSQL &= "   AND Appli_Id = " & _Appli
        ds = New DataSet
        If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' The regime fallback selects all of the regime's rights without any application filter.
        ' The application is applied later, in the grid query, through TSF_DroitResto.Appli_Id.
        If ds.Tables(0).Rows.Count = 0 Then
            sSQL = "SELECT DroitResto_Id "
            sSQL &= "FROM TSF_RegimeDroitResto "
            sSQL &= "INNER JOIN TSF_Regime ON TSF_RegimeDroitResto.Regime_Id = TSF_Regime.Regime_Id "
            sSQL &= "INNER JOIN TSF_Hote ON TSF_Regime.Regime_Id = TSF_Hote.Regime_Id "
            sSQL &= "WHERE TSF_Hote.Hote_Id = " & _Hote_Id & " "
            ds = New DataSet
            If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds) Then
                MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If
        ' A host with neither direct nor regime rights has no meal planned.
        If ds.Tables(0).Rows.Count = 0 Then Return False

        ' Builds the comma-separated id list for the IN clause, as in IsBorneAutorisee.
        sDroitResto = ""
        For Each drDroitResto In ds.Tables(0).Rows
            If sDroitResto <> "" Then sDroitResto &= ", "
            sDroitResto &= drDroitResto.Item("DroitResto_Id")
        Next

        ' Chooses the grid column for the weekday. Its name is concatenated into the SELECT and
        ' aliased Grille, so that the loop below reads one column whatever the day.
        sJour = ""
        Select Case _Jour.DayOfWeek
            Case DayOfWeek.Sunday : sJour = "DroitRestoGrille_Dim"
            Case DayOfWeek.Monday : sJour = "DroitRestoGrille_Lun"
            Case DayOfWeek.Tuesday : sJour = "DroitRestoGrille_Mar"
            Case DayOfWeek.Wednesday : sJour = "DroitRestoGrille_Mer"
            Case DayOfWeek.Thursday : sJour = "DroitRestoGrille_Jeu"
            Case DayOfWeek.Friday : sJour = "DroitRestoGrille_Ven"
            Case DayOfWeek.Saturday : sJour = "DroitRestoGrille_Sam"
        End Select
        ' The week used is always the current configured week, and no usage filter is applied.
        ' Grid rows of any usage can therefore make a meal count as planned.
        sSQL = "SELECT TSF_DroitResto.DroitResto_Borne, TSF_DroitRestoGrille." & sJour & " AS Grille "
        sSQL &= " FROM TSF_DroitResto "
        sSQL &= "   INNER JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id "
        sSQL &= " WHERE TSF_DroitResto.DroitResto_En_Service "
        sSQL &= "   AND TSF_DroitResto.Appli_Id = " & _Appli & " "
        sSQL &= "   AND TSF_DroitRestoGrille.DroitRestoGrille_Semaine = " & Variables.ConfigGeneral.Config_Semaine_Actuel & " "
        sSQL &= "   AND TSF_DroitResto.DroitResto_Id IN (" & sDroitResto & ") "
        ds_Droit = New DataSet
        If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds_Droit) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' A meal is planned when the day's grid string contains at least one "1". The borne mask
        ' is read by the query but not used in this overload.
        For Each drGrille In ds_Droit.Tables(0).Rows
            If drGrille.Item("Grille").ToString.IndexOf("1") > -1 Then Return True
        Next
        Return False
    End Function

    '*********************************************************************************
    '* Nom: IsRepasPrevu
    '* Date: 25-08-2011
    '* Précondition:
    '* Exemple:
    '* Entrée: _Hote_Id As Int32, _Jour As Date, _Usage As Usage, _NumSemaine As Int32
    '* Entrée: Int32, Date, Usage, Int32, 
    '* Sortie: Boolean
    '* Descriptif:
    '*********************************************************************************
    Public Shared Function IsRepasPrevu(ByVal _Hote_Id As Int32, ByVal _Jour As Date, ByVal _Usage As Usage, ByVal _NumSemaine As Int32) As Boolean
        ' Delegates to the full overload with a borne of -1, which disables the borne check, and
        ' with the Self application.
        Return IsRepasPrevu(_Hote_Id, _Jour, _Usage, -1, _NumSemaine, Appli.Self)
    End Function

    '*********************************************************************************
    '* Nom: IsRepasPrevu
    '* Date: 25-08-2011
    '* Précondition:
    '* Exemple:
    '* Entrée: _Hote_Id As Int32, _Jour As Date, _Usage As Usage, _NumBorne As Int32, _NumSemaine As Int32, 
    '* Entrée: Int32, Date, Usage, Int32, Int32, Appli
    '* Sortie: Boolean
    '* Descriptif: Indique si un repas est prévu et passe la validation des bornes filtrante.
    '*********************************************************************************
    Public Shared Function IsRepasPrevu(ByVal _Hote_Id As Int32, ByVal _Jour As Date, ByVal _Usage As Usage, ByVal _NumBorne As Int32, ByVal _NumSemaine As Int32, Optional ByVal _Appli As Appli = Appli.Self) As Boolean
        Dim sSQL As String
        Dim ds_Droit As DataSet
        Dim sDroitResto As String
        Dim drDroitResto As DataRow
        Dim ds As DataSet
        Dim sJour As String
        Dim drGrille As DataRow

        ' Same direct-then-regime lookup of rights as the overload above. The grid query below
        ' additionally filters by usage and by the week passed in.
        sSQL = "SELECT TSF_HoteDroitResto.DroitResto_Id "
        sSQL &= " FROM TSF_HoteDroitResto "
        sSQL &= "   INNER JOIN TSF_DroitResto ON TSF_HoteDroitResto.DroitResto_Id = TSF_DroitResto.DroitResto_Id"
        sSQL &= " WHERE Hote_Id = " & _Hote_Id
        sSQL &= "   AND Appli_Id =" & _Appli
        ds = New DataSet
        If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        If ds.Tables(0).Rows.Count = 0 Then
            sSQL = "SELECT DroitResto_Id "
            sSQL &= " FROM TSF_RegimeDroitResto "
            sSQL &= "   INNER JOIN TSF_Regime ON TSF_RegimeDroitResto.Regime_Id = TSF_Regime.Regime_Id "
            sSQL &= "   INNER JOIN TSF_Hote ON TSF_Regime.Regime_Id = TSF_Hote.Regime_Id "
            sSQL &= " WHERE TSF_Hote.Hote_Id = " & _Hote_Id & " "
            ds = New DataSet
            If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds) Then
                MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If
        ' Returns False when the host has rights neither directly nor through its regime.
        If ds.Tables(0).Rows.Count = 0 Then Return False

        sDroitResto = ""
        For Each drDroitResto In ds.Tables(0).Rows
            If sDroitResto <> "" Then sDroitResto &= ", "
            sDroitResto &= drDroitResto.Item("DroitResto_Id")
        Next

        ' Maps the weekday of _Jour to its grid column. The column is then selected under the
        ' alias Grille.
        sJour = ""
        Select Case _Jour.DayOfWeek
            Case DayOfWeek.Sunday : sJour = "DroitRestoGrille_Dim"
            Case DayOfWeek.Monday : sJour = "DroitRestoGrille_Lun"
            Case DayOfWeek.Tuesday : sJour = "DroitRestoGrille_Mar"
            Case DayOfWeek.Wednesday : sJour = "DroitRestoGrille_Mer"
            Case DayOfWeek.Thursday : sJour = "DroitRestoGrille_Jeu"
            Case DayOfWeek.Friday : sJour = "DroitRestoGrille_Ven"
            Case DayOfWeek.Saturday : sJour = "DroitRestoGrille_Sam"
        End Select
        ' Selects the borne mask and the day's grid for rights that are in service and match the
        ' application, usage and requested week.
        sSQL = "SELECT TSF_DroitResto.DroitResto_Borne, TSF_DroitRestoGrille." & sJour & " AS Grille "
        sSQL &= " FROM TSF_DroitResto "
        sSQL &= "   INNER JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id "
        sSQL &= " WHERE TSF_DroitResto.DroitResto_En_Service "
        sSQL &= "   AND TSF_DroitResto.Appli_Id = " & _Appli
        sSQL &= "   AND TSF_DroitRestoGrille.DroitRestoGrille_Usage = " & _Usage & " "
        sSQL &= "   AND TSF_DroitRestoGrille.DroitRestoGrille_Semaine = " & _NumSemaine & " "
        sSQL &= "   AND TSF_DroitResto.DroitResto_Id IN (" & sDroitResto & ") "
        ds_Droit = New DataSet
        If Not Variables.BDD.ExecuteSelect(sSQL, "Liste", ds_Droit) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' A grid row counts only if its day string contains a "1". With a real borne number, the
        ' row must also have that borne's bit set in its mask. Here a mask of 0 does not pass the
        ' borne test, whereas IsInPlageHoraire accepts 0 for any borne.
        For Each drGrille In ds_Droit.Tables(0).Rows
            If drGrille.Item("Grille").ToString.IndexOf("1") > -1 Then
                ' A borne of -1, as sent by the shorter overload, accepts the first planned row
                ' whatever its borne mask.
                If _NumBorne <> -1 Then
                    If Conversion.Convert.IsBitTrue(CInt(drGrille.Item("DroitResto_Borne")), _NumBorne) Then
                        Return True
                    End If
                Else
                    Return True
                End If
            End If
        Next
        ' Returns False when no grid row is both planned for the day and valid for the requested
        ' borne.
        Return False
    End Function

End Class
