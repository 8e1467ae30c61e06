' Reservation rules and storage for meal passages, built as SQL text and run through the shared
' BDD connection or a connection passed in. RSV_Reserv windows map a weekday and time of day to an
' app, a usage, a borne mask and a day offset, and Data.GetNextJourEcole turns that offset into
' the meal date. Each reservation is an RSV_Passage row; counting, listing and next-date queries
' consider only rows with Passage_Ok true and filter by a bitmask of bornes. IsAccesPermisReserv
' runs the eligibility checks in sequence, using the date, app, usage and borne returned by
' GetDateReservPour. Flags come from per-establishment RSV_Config bits and per-host
' HoteProfil_Reserve bits, read through the small IsReserv* helpers.
Imports VELRELIA.Database
Imports VELRELIA.DataClass
Imports VELRELIA.Conversion
Imports System.Resources
Imports System.Reflection
Imports VELRELIA.Configuration
Imports System.Text
Imports System.Collections.Generic
Imports System.Linq

''' <summary>
''' Every member is Shared, so the only state kept between calls is rmErreur; everything else is
''' read from the database or from Variables on each call.
''' </summary>
Public Class Reserv

    ''' <summary>
    ''' Resource table of the report messages that IsAccesPermisReserv writes to Variables.Rapport,
    ''' looked up by key with GetObject or GetString; it is built once, when the class is first
    ''' used.
    ''' </summary>
    Private Shared rmErreur As ResourceManager = New ResourceManager("VELRELIA.Ressources.Rapport", GetType(VELRELIA.Ressources.Ressources).Assembly)

#Region "Fonctions Publiques"

    ''' <summary>
    ''' Removes every passage row of the host for this app and usage on the given meal date,
    ''' whatever its Passage_Ok or borne values, and returns what BDD.ExecuteDelete reports.
    ''' </summary>
    Public Shared Function DeletePassage(ByVal _Hote_Id As Integer, ByVal _Date_Repas As Date, ByVal _Appli As Appli, ByVal _Usage As Usage) As Boolean

        Dim strRequete As String = " DELETE FROM RSV_Passage"
        strRequete += " WHERE Hote_Id = " & _Hote_Id
        strRequete += " AND Appli_Id = " & _Appli
        strRequete += " AND Passage_Usage = " & _Usage
        ' The converted date is wrapped in the SQL Date() function so that only the day part is
        ' compared against passage_reserv_pour.
        strRequete += " AND passage_reserv_pour = Date(" & Convert.ToDateBDD(_Date_Repas) & ");"

        Return BDD.ExecuteDelete(strRequete)

    End Function

    ''' <summary>
    ''' Narrows the requested borne mask in two steps: it ANDs it with the OR of all Prix_Borne
    ''' values of the host's tariffs, then with the OR of all DroitResto_Borne values of its
    ''' restaurant rights. For example, _BorneReserv 7 (bornes 1 to 3), tariffs giving 1 and 4 (OR
    ''' 5) leave 7 And 5 = 5; rights giving 4 then leave 5 And 4 = 4. A step that finds no rows
    ''' leaves the mask unchanged, and a failed query makes the whole result 0.
    ''' </summary>
    Public Shared Function GetBorne(ByVal _Hote_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _BorneReserv As Integer) As Integer

        Dim dsListe As New DataSet
        Dim Borne As Integer = _BorneReserv
        Dim BorneTarif As Integer = 0

        Dim strRequete As String = " SELECT Prix_Borne"
        strRequete += "   FROM TSC_HoteTarif"
        strRequete += " INNER JOIN TSC_Tarif ON TSC_HoteTarif.Tarif_Id = TSC_Tarif.Tarif_Id"
        strRequete += " INNER JOIN TSC_Prix ON TSC_Tarif.Tarif_Id = TSC_Prix.Tarif_Id"
        strRequete += "   WHERE Hote_Id = " & _Hote_Id
        strRequete += "    AND Appli_Id = " & CInt(_Appli_Id).ToString
        strRequete += "    AND Prix_Usage = " & CInt(_Usage).ToString

        ' A failed tariff query returns 0, meaning no borne, without showing any message.
        If Not BDD.ExecuteSelect(strRequete, "Tarif", dsListe) Then
            Return 0
        Else
            BorneTarif = 0
            ' When the host has no matching tariff rows, the mask is not restricted by tariffs at
            ' all.
            If dsListe.Tables("Tarif").Rows.Count > 0 Then
                For Each dr As DataRow In dsListe.Tables("Tarif").Rows
                    BorneTarif = BorneTarif Or dr("Prix_Borne")
                Next
                Borne = Borne And BorneTarif
            End If
        End If

        ' Second restriction: restaurant rights attached to the host for the same app and usage.
        Dim BorneDroitResto As Integer = 0

        strRequete = " SELECT DroitResto_Borne"
        ' COALESCE takes DroitResto_Id when it is set and otherwise DroitResto_Id_1, so each
        ' HoteDroitResto row contributes one right id.
        strRequete += " FROM (SELECT COALESCE(DroitResto_Id, DroitResto_Id_1) AS Resto_id"
        strRequete += "         FROM HoteDroitResto WHERE Hote_Id = " & _Hote_Id & ") AS DroitResto"
        strRequete += " INNER JOIN TSF_DroitResto ON DroitResto.Resto_id = TSF_DroitResto.DroitResto_Id"
        strRequete += " INNER JOIN TSF_DroitRestoGrille ON TSF_DroitResto.DroitResto_Id = TSF_DroitRestoGrille.DroitResto_Id"
        ' These two conditions extend the ON clause of the grid join rather than a WHERE clause;
        ' with an inner join the effect on the rows returned is the same.
        strRequete += "    AND Appli_Id = " & CInt(_Appli_Id).ToString
        strRequete += "    AND DroitRestoGrille_Usage = " & CInt(_Usage).ToString

        ' The same DataSet is reused, and the result lands in a separate "DroitResto" table next
        ' to "Tarif".
        If Not BDD.ExecuteSelect(strRequete, "DroitResto", dsListe) Then
            Return 0
        Else
            BorneDroitResto = 0
            If dsListe.Tables("DroitResto").Rows.Count > 0 Then
                For Each dr As DataRow In dsListe.Tables("DroitResto").Rows
                    BorneDroitResto = BorneDroitResto Or dr("DroitResto_Borne")
                Next
                Borne = Borne And BorneDroitResto
            End If
        End If

        Return Borne

    End Function

    ''' <summary>
    ''' Looks up the reservation window open for this borne number and host type at the given
    ''' weekday and time. It copies the window's app, usage and Reserv_Borne_Self mask into the
    ''' ByRef outputs and converts its Reserv_Pour choice into a school day offset of 0, 1 or 2.
    ''' Only the first matching row is used. On query failure (after a message box) or when no
    ''' window matches, it returns Nothing (Date.MinValue) and leaves the outputs untouched.
    ''' </summary>
    Public Shared Function GetDateReservPour(ByVal _NumBorne As Integer, ByVal _Etab_Id As Integer, ByVal _DateHeureReserv As Date, ByVal _TypeHote As TypeHote _
                                           , ByRef _Appli As Appli, ByRef _Usage As Usage, ByRef _Borne As Integer) As Date

        '-----------------------------------------------------------
        ' On récupère la 1ere reservation de la borne concernée
        '-----------------------------------------------------------
        Dim strRequete As String = "SELECT * "
        strRequete += "FROM RSV_Reserv "
        strRequete += "WHERE Reserv_Borne_Reserv = " & _NumBorne & " "
        strRequete += "AND Reserv_Elecom = " & _TypeHote & " "
        ' DayOfWeek is concatenated as its number, with Sunday 0 to Saturday 6, so
        ' Reserv_Jour_Reserv must use the same numbering.
        strRequete += "AND Reserv_Jour_Reserv = " & _DateHeureReserv.DayOfWeek & " "
        ' TimeSpan.ToString gives hh:mm:ss, plus a fractional part when the value has sub-second
        ' ticks, as Now-based values usually do. The window is inclusive at both ends:
        ' Reserv_Debut <= time <= Reserv_Fin.
        strRequete += "AND Reserv_Debut <= '" & _DateHeureReserv.TimeOfDay.ToString & "' "
        strRequete += "AND Reserv_Fin >= '" & _DateHeureReserv.TimeOfDay.ToString & "' "

        Dim dsVerif As New DataSet
        If Not BDD.ExecuteSelect(strRequete, "Liste", dsVerif) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If
        ' No open window means no reservation can be made at this moment; callers detect this by
        ' comparing the result with Nothing.
        If dsVerif.Tables(0).Rows.Count = 0 Then
            Return Nothing
        End If

        '----------------------------------------------------------------------------
        ' On récupère le 1er repas de la borne concernée
        '----------------------------------------------------------------------------

        '   On récupére l'Appli / Usage et la borne
        _Appli = dsVerif.Tables(0).Rows(0)("Appli_Id")
        _Usage = dsVerif.Tables(0).Rows(0)("Reserv_Usage")
        _Borne = dsVerif.Tables(0).Rows(0)("Reserv_Borne_Self")

        '   On verifie si la reservation est pour demain ou après demain
        Dim DateReservPour As Date
        ' For example, a Tuesday 10:30 request on a window with Reserv_Pour Demain gives
        ' GetNextJourEcole(etab, that moment, 1). A Reserv_Pour value outside the three cases
        ' leaves DateReservPour at its default, Nothing.
        Select Case dsVerif.Tables(0).Rows(0)("Reserv_Pour")
            Case AujourdhuiDemain.Aujourdhui
                DateReservPour = Data.GetNextJourEcole(_Etab_Id, _DateHeureReserv, 0)
            Case AujourdhuiDemain.Demain
                DateReservPour = Data.GetNextJourEcole(_Etab_Id, _DateHeureReserv, 1)
            Case AujourdhuiDemain.ApresDemain
                DateReservPour = Data.GetNextJourEcole(_Etab_Id, _DateHeureReserv, 2)
        End Select

        Return DateReservPour

    End Function

    ''' <summary>
    ''' Finds the earliest meal that any open window of this app can reserve. Windows are matched on
    ''' the weekday and time of _Heure. Each window is then evaluated against every establishment in
    ''' TSF_Etab, with the target date computed from Now. The earliest date wins, and a tie on the
    ''' date goes to the smaller usage value, which is written to _Repas.
    ''' </summary>
    Public Shared Function GetNextRepas(ByVal _Heure As Date, ByVal _Appli As Appli, ByRef _Repas As Usage) As Date

        Dim strRequete As String = "SELECT * "
        strRequete += "FROM RSV_Reserv "
        strRequete += "WHERE Appli_Id = " & _Appli & " "
        strRequete += "AND Reserv_Jour_Reserv = " & _Heure.DayOfWeek & " "
        strRequete += "AND Reserv_Debut <= '" & _Heure.TimeOfDay.ToString & "' "
        strRequete += "AND Reserv_Fin >= '" & _Heure.TimeOfDay.ToString & "' "

        Dim dsVerif As New DataSet
        If Not BDD.ExecuteSelect(strRequete, "Liste", dsVerif) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If
        ' No open window returns Nothing and leaves _Repas unchanged.
        If dsVerif.Tables(0).Rows.Count = 0 Then
            Return Nothing
        End If

        Dim TarifLieu_Id As Integer
        Dim DateReserv As Date
        Dim NextRepas As Date
        ' All establishments are read because the school day calendar used by GetNextJourEcole
        ' depends on the establishment.
        strRequete = "SELECT * "
        strRequete += "FROM TSF_Etab "
        Dim dsEtab As New DataSet
        If Not BDD.ExecuteSelect(strRequete, "Etab", dsEtab) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        For Each drReserv As DataRow In dsVerif.Tables(0).Rows
            For Each drEtab As DataRow In dsEtab.Tables(0).Rows
                ' TarifLieu_Id simply carries the establishment id passed to GetNextJourEcole.
                TarifLieu_Id = drEtab("Etab_Id")
                Select Case drReserv("Reserv_Pour")
                    Case AujourdhuiDemain.Aujourdhui
                        DateReserv = Data.GetNextJourEcole(TarifLieu_Id, Now, 0)
                    Case AujourdhuiDemain.Demain
                        DateReserv = Data.GetNextJourEcole(TarifLieu_Id, Now, 1)
                    Case AujourdhuiDemain.ApresDemain
                        DateReserv = Data.GetNextJourEcole(TarifLieu_Id, Now, 2)
                End Select
                ' NextRepas starts at Nothing, so the first computed date is always taken. For
                ' example, dates of Wednesday for Dejeuner and Tuesday for Diner leave Tuesday and
                ' Diner.
                If NextRepas = Nothing OrElse NextRepas > DateReserv Then
                    NextRepas = DateReserv
                    _Repas = drReserv("Reserv_Usage")
                ElseIf NextRepas = DateReserv AndAlso _Repas > drReserv("Reserv_Usage") Then
                    _Repas = drReserv("Reserv_Usage")
                End If
            Next
        Next

        ' If TSF_Etab returns no rows, this is still Nothing and _Repas keeps its incoming value.
        Return NextRepas

    End Function

    ''' <summary>
    ''' The GetTotalReserv overloads all delegate to the seven-argument version, passing -1 for
    ''' every filter they do not expose.
    ''' </summary>
    Public Shared Function GetTotalReserv(ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage) As Integer
        Return GetTotalReserv(-1, -1, _Jour, _Appli_Id, _Usage, -1, -1)
    End Function

    Public Shared Function GetTotalReserv(ByVal _Etab_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage) As Integer
        Return GetTotalReserv(-1, _Etab_Id, _Jour, _Appli_Id, _Usage, -1, -1)
    End Function

    Public Shared Function GetTotalReserv(ByVal _Hote_Id As Integer, ByVal _Etab_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage) As Integer
        Return GetTotalReserv(_Hote_Id, _Etab_Id, _Jour, _Appli_Id, _Usage, -1, -1)
    End Function

    ''' <summary>
    ''' This overload and the Borne overload below have the same shape; the compiler picks this one
    ''' only when the fourth argument is a TypeHote value.
    ''' </summary>
    Public Shared Function GetTotalReserv(ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _TypeHote As TypeHote) As Integer
        Return GetTotalReserv(-1, -1, _Jour, _Appli_Id, _Usage, _TypeHote, -1)
    End Function

    Public Shared Function GetTotalReserv(ByVal _Etab_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _TypeHote As TypeHote) As Integer
        Return GetTotalReserv(-1, _Etab_Id, _Jour, _Appli_Id, _Usage, _TypeHote, -1)
    End Function

    ''' <summary>
    ''' Fourth argument is a single borne number starting at 1, not a mask; it is turned into a mask
    ''' bit in the full version.
    ''' </summary>
    Public Shared Function GetTotalReserv(ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Borne As Integer) As Integer
        Return GetTotalReserv(-1, -1, _Jour, _Appli_Id, _Usage, -1, _Borne)
    End Function

    Public Shared Function GetTotalReserv(ByVal _Etab_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Borne As Integer) As Integer
        Return GetTotalReserv(-1, _Etab_Id, _Jour, _Appli_Id, _Usage, -1, _Borne)
    End Function

    ''' <summary>
    ''' Counts valid passages (Passage_Ok) of one app and usage whose meal date equals _Jour
    ''' exactly, joined to TSF_Hote so the host, establishment and host type filters can apply. Each
    ''' -1 disables its filter, except that without an establishment the rows are limited to
    ''' Autorisation.GetListEtab. If the query fails, a message is shown and the function ends
    ''' without Return, so the caller receives 0.
    ''' </summary>
    Public Shared Function GetTotalReserv(ByVal _Hote_Id As Integer, ByVal _Etab_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _TypeHote As TypeHote, ByVal _Borne As Integer) As Integer

        Dim dsCount As New DataSet

        Dim strRequete As String = "SELECT COUNT (RSV_Passage.Passage_Id) AS NbPassage "
        strRequete += "FROM RSV_Passage "
        strRequete += "	INNER JOIN TSF_Hote ON RSV_Passage.Hote_Id = TSF_Hote.Hote_Id "
        ' Passage_Ok is a boolean column, so anomaly rows written by SaveAnomalie (Passage_Ok
        ' False) are never counted.
        strRequete += "WHERE RSV_Passage.Passage_Ok "
        strRequete += "	AND RSV_Passage.Appli_Id = " & _Appli_Id & " "
        strRequete += "	AND RSV_Passage.Passage_Usage = " & _Usage & " "
        strRequete += "	AND RSV_Passage.Passage_Reserv_Pour = " & Convert.ToDateBDD(_Jour) & " "
        If _Hote_Id <> -1 Then
            strRequete += " AND TSF_Hote.Hote_Id = " & _Hote_Id & " "
        End If
        If _Etab_Id <> -1 Then
            strRequete += " AND TSF_Hote.Etab_Id = " & _Etab_Id & " "
        Else
            ' The IN list comes straight from Autorisation.GetListEtab, so counts are limited to
            ' the establishments that method returns.
            strRequete += " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
        End If
        If _TypeHote <> -1 Then
            strRequete += " AND TSF_Hote.Hote_Elecom = " & _TypeHote & " "
        End If
        If _Borne <> -1 Then
            ' Converts the borne number to its mask bit. For example, borne 3 gives 2^2 = 4; the ^
            ' operator yields a Double, which is then stored as an Integer.
            Dim BorneInverse As Integer = 2 ^ (_Borne - 1)
            ' In PostgreSQL & is a bitwise AND. A row counts when its mask contains the borne bit,
            ' or when its mask is 0 or NULL, which this query treats as every borne. With borne 3,
            ' masks 5, 0 and NULL match and mask 2 does not.
            strRequete += "	AND (RSV_Passage.Passage_Borne_Self & " & BorneInverse & " = " & BorneInverse & " "
            strRequete += "		OR RSV_Passage.Passage_Borne_Self = 0 "
            strRequete += "		OR RSV_Passage.Passage_Borne_Self IS Null) "
        End If

        If Not BDD.ExecuteSelect(strRequete, "Liste", dsCount) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            ' COUNT always returns exactly one row, so Rows(0) is present whenever the query
            ' succeeded.
            Return dsCount.Tables(0).Rows(0)("NbPassage")
        End If

    End Function

    ''' <summary>
    ''' Same count without a host filter, so all hosts of the authorised establishments are
    ''' included.
    ''' </summary>
    Public Shared Function GetTotalReservBornes(ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Bornes As Integer) As Integer
        Return GetTotalReservBornes(-1, _Jour, _Appli_Id, _Usage, _Bornes)
    End Function

    ''' <summary>
    ''' Like GetTotalReserv, but takes a mask of several bornes. It builds one OR test per selected
    ''' bit, and there is no establishment parameter: the host filter, or else the authorised
    ''' establishment list, applies. For example, mask 5 with 3 bornes in use produces "&amp; 1 = 1
    ''' OR &amp; 4 = 4", followed by the 0 and NULL cases.
    ''' </summary>
    Public Shared Function GetTotalReservBornes(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Bornes As Integer) As Integer

        Dim strBornes As String = ""
        Dim dsCount As New DataSet

        ' Only bit positions 1 to Appli_Nb_Bornes_Used of the Self app are examined, whatever
        ' _Appli_Id is; higher bits of _Bornes are ignored.
        For i As Integer = 1 To Variables.ListAppli(Appli.Self).Appli_Nb_Bornes_Used

            If IsBitTrue(_Bornes, i) Then

                ' Bit positions here start at 1, so position i corresponds to the value 2^(i-1)
                ' tested in SQL.
                Dim NumBorne As Integer = (2 ^ (i - 1))
                If strBornes <> "" Then
                    strBornes += "		OR "
                End If
                strBornes += "RSV_Passage.Passage_Borne_Self & " & NumBorne & " = " & NumBorne & " "


            End If
        Next

        Dim strRequete As String = "SELECT COUNT (RSV_Passage.Passage_Id) AS NbPassage "
        strRequete += "FROM RSV_Passage "
        strRequete += "	INNER JOIN TSF_Hote ON RSV_Passage.Hote_Id = TSF_Hote.Hote_Id "
        strRequete += "WHERE RSV_Passage.Passage_Ok "

        If _Hote_Id <> -1 Then
            strRequete += " AND TSF_Hote.Hote_Id = " & _Hote_Id & " "
        Else
            strRequete += " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
        End If

        strRequete += " AND RSV_Passage.Appli_Id = " & _Appli_Id & " "
        strRequete += " AND RSV_Passage.Passage_Usage = " & _Usage & " "
        strRequete += " AND RSV_Passage.Passage_Reserv_Pour = " & Convert.ToDateBDD(_Jour) & " "
        ' The borne tests, the 0 test and the NULL test sit inside one parenthesised OR group.
        ' When no bit was selected, the group only accepts rows with a 0 or NULL mask.
        strRequete += " AND (" & strBornes
        If strBornes <> "" Then
            strRequete += " OR "
        End If
        strRequete += "RSV_Passage.Passage_Borne_Self = 0 "
        strRequete += "		OR RSV_Passage.Passage_Borne_Self IS Null) "

        If Not BDD.ExecuteSelect(strRequete, "Liste", dsCount) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            ' On failure the function falls off the end and returns 0 after the message.
            Return dsCount.Tables(0).Rows(0)("NbPassage")
        End If

    End Function

    ''' <summary>
    ''' Counts the hosts whose HoteProfil_Reserve has value 1 set, the same bit IsReservDispense
    ''' reads. Only hosts of the authorised establishments count, and only those not deleted, hidden
    ''' or blocked, with either no division or a division not flagged Division_Sortante. Query
    ''' failure returns 0 after a message, and a NULL count is read as 0.
    ''' </summary>
    Public Shared Function GetNbDispense() As Integer

        Dim strRequete As String = "SELECT COUNT(TSF_HoteProfil.Hote_Id) AS NbDispense "
        strRequete += " FROM TSF_HoteProfil "
        strRequete += "   INNER JOIN TSF_Hote ON TSF_HoteProfil.Hote_Id = TSF_Hote.Hote_Id"
        ' The LEFT JOIN keeps hosts without a division, and the last condition accepts them
        ' explicitly.
        strRequete += "   LEFT JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id"
        strRequete += " WHERE HoteProfil_Reserve IS NOT Null "
        ' HoteProfil_Reserve & 1 = 1 tests the lowest bit, which the IsReservDispense helper
        ' numbers as bit 1.
        strRequete += "   AND (HoteProfil_Reserve & 1 = 1) "
        strRequete += "   AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ")"
        strRequete += " AND TSF_Hote.Hote_Supprime = False "
        strRequete += " AND TSF_Hote.Hote_Cache = False "
        strRequete += " AND TSF_Hote.Hote_Fiche_Bloque = False "
        strRequete += " AND ( (TSF_Hote.Division_Id IS NOT Null AND TSF_Division.Division_Sortante = False)"
        strRequete += "  OR TSF_Hote.Division_Id IS Null)"

        Dim dsDispense As New DataSet

        If Not BDD.ExecuteSelect(strRequete, "Dispense", dsDispense) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        Else
            If dsDispense.Tables("Dispense").Rows.Count > 0 Then
                Return SiDbNull(dsDispense.Tables("Dispense").Rows(0)("NbDispense"), RetourDbNull.Zero)
            End If
        End If

        Return 0

    End Function

    ''' <summary>
    ''' Single-day form: start and end are the same date, so the full version applies no upper bound
    ''' and counts from that day onwards.
    ''' </summary>
    Public Shared Function GetNbReservFutur(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Bornes As Integer) As Integer
        Return GetNbReservFutur(_Hote_Id, _Jour, _Jour, _Appli_Id, _Usage, _Bornes)
    End Function

    Public Shared Function GetNbReservFutur(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Bornes As Integer, ByVal _bAfficheMessageBox As Boolean) As Integer
        Return GetNbReservFutur(_Hote_Id, _Jour, _Jour, _Appli_Id, _Usage, _Bornes, _bAfficheMessageBox)
    End Function

    ''' <summary>
    ''' Message boxes are shown on database errors unless the last overload is called with False.
    ''' </summary>
    Public Shared Function GetNbReservFutur(ByVal _Hote_Id As Integer, ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Bornes As Integer) As Integer
        Return GetNbReservFutur(_Hote_Id, _DateDebut, _DateFin, _Appli_Id, _Usage, _Bornes, True)
    End Function

    ''' <summary>
    ''' Counts a host's valid reservations (or those of all authorised establishments when _Hote_Id
    ''' is -1) from an adjusted start date onwards, optionally up to _DateFin. The start date moves
    ''' to the next day once today's meal can no longer be reserved. The rule for that depends on
    ''' whether a TSF_Preparation row exists for today. When today's meal is in progress and
    ''' preparation is over, reserved but unconsumed passages are added to the result.
    ''' </summary>
    Public Shared Function GetNbReservFutur(ByVal _Hote_Id As Integer, ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Bornes As Integer, ByVal _bAfficheMessageBox As Boolean) As Integer

        Dim strBornes As String = ""
        Dim dsCount As New DataSet

        ' Same borne OR list as GetTotalReservBornes, limited to the bornes in use by the Self
        ' app.
        For i As Integer = 1 To Variables.ListAppli(Appli.Self).Appli_Nb_Bornes_Used

            If IsBitTrue(_Bornes, i) Then

                Dim NumBorne As Integer = (2 ^ (i - 1))
                If strBornes <> "" Then
                    strBornes += "		OR "
                End If
                strBornes += "RSV_Passage.Passage_Borne_Self & " & NumBorne & " = " & NumBorne & " "

            End If
        Next

        Dim strRequete As String = "SELECT COUNT (RSV_Passage.Passage_Id) AS NbPassage "
        strRequete += "FROM RSV_Passage "
        strRequete += "	INNER JOIN TSF_Hote ON RSV_Passage.Hote_Id = TSF_Hote.Hote_Id "
        strRequete += "WHERE RSV_Passage.Passage_Ok "

        If _Hote_Id <> -1 Then
            strRequete += " AND TSF_Hote.Hote_Id = " & _Hote_Id & " "
        Else
            strRequete += " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
        End If

        strRequete += " AND RSV_Passage.Appli_Id = " & _Appli_Id & " "
        strRequete += " AND RSV_Passage.Passage_Usage = " & _Usage & " "

        ' Reserved but not yet consumed passages of the meal in progress; this stays 0 except in
        ' the in-progress case below.
        Dim PerteNbRepas As Integer = 0
        Dim DateDeb As Date = _DateDebut
        Dim PreparationEnCours = False

        Dim dsPreparation As New DataSet
        ' A TSF_Preparation row dated today means a preparation exists for today. If this query
        ' fails, the method carries on as if there were none.
        If Not BDD.ExecuteSelect("SELECT Preparation_Id FROM TSF_Preparation WHERE Preparation_Date::date = " & Convert.ToDateBDD(Now.Date), "Preparation", dsPreparation) Then
            If _bAfficheMessageBox Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            PreparationEnCours = False
        Else
            PreparationEnCours = ((dsPreparation.Tables("Preparation").Rows.Count()) > 0)
        End If

        If PreparationEnCours Then
            '----------------------------------------------------------------------------
            ' La préparation pour date est en cours d'execution, 
            ' donc la limite des reservations se deplace soit apres dejeuner soit apres
            ' diner en fonction du repas demandé
            '----------------------------------------------------------------------------
            Dim HeureDeplacementReservation As Integer = 12
            ' Cutoff hours per usage while a preparation exists; Collation, Gouter and any other
            ' usage keep the default of 12. For example, Diner at 20:15 today moves the start to
            ' tomorrow, while at 19:59 today is still counted.
            Select Case _Usage
                Case Usage.Petit_Dejeuner
                    HeureDeplacementReservation = 9
                Case Usage.Dejeuner
                    HeureDeplacementReservation = 12
                Case Usage.Diner
                    HeureDeplacementReservation = 20
            End Select

            ' La preparation est en cours ...
            ' Donc, si la reserv est faite maintenant pour le même jour, la date des repas
            ' est deplacé au lendemain
            If _DateDebut.Date = Now.Date AndAlso Now.Hour >= HeureDeplacementReservation Then
                ' The cutoff compares whole hours only and applies only when the start date is
                ' today; other start dates are kept as given.
                DateDeb = _DateDebut.AddDays(1)
            Else
                '----------------------------------------------------------------------
                ' Le deplacement des reservations est fait pour des reservations faites
                ' pour le jour meme ou pour un repas qui est fait le jour meme
                '----------------------------------------------------------------------
                DateDeb = _DateDebut
            End If

        Else

            '----------------------------------------------------------------------
            ' La preparation est terminee, donc :
            ' Si la reservation est faite pour aujourd'hui (et pendant horaires repas),
            ' 1 - on prend le passages du jour même
            ' 2 - on compte la perte de passage pour le repas encore en cours
            '----------------------------------------------------------------------

            Dim debutPeriodeRepas, finPeriodeRepas As Date

            ' Reads the configured meal window. Today after its end moves the start to tomorrow,
            ' and today before its start keeps today. Inside the window, the start moves to
            ' tomorrow and PerteNbRepas becomes today's GetTotalReserv count minus the passages
            ' consumed today by Resto.GetNbPassages, floored at 0. For example, 1 reservation and
            ' 0 passages at 12:30 for a 12:00 to 13:30 Dejeuner adds 1. A usage not listed here
            ' leaves both bounds at midnight, so any later time today counts as after the meal.
            Select Case _Usage
                Case Usage.Petit_Dejeuner
                    debutPeriodeRepas = Variables.ConfigGeneral.Config_Pdj_Debut
                    finPeriodeRepas = Variables.ConfigGeneral.Config_Pdj_Fin
                Case Usage.Collation
                    debutPeriodeRepas = Variables.ConfigGeneral.Config_Coll_Debut
                    finPeriodeRepas = Variables.ConfigGeneral.Config_Coll_Fin
                Case Usage.Dejeuner
                    debutPeriodeRepas = Variables.ConfigGeneral.Config_Dej_Debut
                    finPeriodeRepas = Variables.ConfigGeneral.Config_Dej_Fin
                Case Usage.Gouter
                    debutPeriodeRepas = Variables.ConfigGeneral.Config_Gout_Debut
                    finPeriodeRepas = Variables.ConfigGeneral.Config_Gout_Fin
                Case Usage.Diner
                    debutPeriodeRepas = Variables.ConfigGeneral.Config_Din_Debut
                    finPeriodeRepas = Variables.ConfigGeneral.Config_Din_Fin
            End Select

            ' Est-ce que la reserv est pour aujourdhui ?
            If Now.Date = _DateDebut.Date Then
                ' Si oui, est-ce que l'heure courante est apres la periode du repas ?
                If Now.Hour > finPeriodeRepas.Hour OrElse (Now.Hour = finPeriodeRepas.Hour AndAlso Now.Minute > finPeriodeRepas.Minute) Then

                    ' Le repas est passé
                    ' On reserve un repas pour le lendemain
                    DateDeb = _DateDebut.AddDays(1)

                ElseIf Now.Hour < debutPeriodeRepas.Hour OrElse (Now.Hour = debutPeriodeRepas.Hour AndAlso Now.Minute < debutPeriodeRepas.Minute) Then

                    ' Le repas n'a pas encore commencé

                    DateDeb = _DateDebut

                Else

                    ' L'heure courante est dans l'intervalle de temps du repas
                    ' On reserve un repas pour le lendemain (parceque pendant un repas)
                    ' et nous allons compter le repas courant 

                    ' Jour de reservation
                    DateDeb = _DateDebut.AddDays(1)

                    ' 1 - le total des passages
                    Dim nbRepasTotal As Integer = Reserv.GetTotalReserv(_Hote_Id, -1, Now.Date, _Appli_Id, _Usage)

                    ' 2 - le total de consommation des passage
                    Dim nbRepasConsomme As Integer = Resto.GetNbPassages(_Hote_Id, Data.GetActe(_Appli_Id), _Usage, Now.Date, Now.Date.AddDays(1))

                    ' 3 - On ajoute au nb de reservations le nombre de passages non consommes
                    PerteNbRepas = Math.Max(0, nbRepasTotal - nbRepasConsomme)

                End If
            Else
                ' Start dates other than today are used unchanged.
                DateDeb = _DateDebut
            End If

        End If

        ' The upper bound is added only when _DateFin is later than _DateDebut, full times
        ' included. With equal dates, as the single-day overloads pass, every reservation from
        ' DateDeb onwards is counted.
        strRequete += " AND RSV_Passage.Passage_Reserv_Pour >= " & Convert.ToDateBDD(DateDeb.Date)
        If _DateFin > _DateDebut Then
            strRequete += " AND RSV_Passage.Passage_Reserv_Pour <= " & Convert.ToDateBDD(_DateFin)
        End If
        ' The borne group is closed the same way as in GetTotalReservBornes, so rows with a 0 or
        ' NULL mask match any borne selection.
        strRequete += " AND (" & strBornes
        If strBornes <> "" Then
            strRequete += " OR "
        End If
        strRequete += "        RSV_Passage.Passage_Borne_Self = 0 "
        strRequete += "     OR RSV_Passage.Passage_Borne_Self IS Null) "

        If Not BDD.ExecuteSelect(strRequete, "Liste", dsCount) Then
            If _bAfficheMessageBox Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            ' The SQL count plus the unconsumed passages of the meal in progress. On failure the
            ' function ends without Return and yields 0, with or without a message.
            Return dsCount.Tables(0).Rows(0)("NbPassage") + PerteNbRepas
        End If

    End Function

    ''' <summary>
    ''' Returns the earliest meal date of a valid reservation for the host (or the authorised
    ''' establishments) from _DateDebut, limited to the given app, usage and borne mask. The result
    ''' is Nothing when there is none or when the query fails.
    ''' </summary>
    Public Shared Function GetNextReserv(ByVal _Hote_Id As Integer, ByVal _DateDebut As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Bornes As Integer) As Date

        Dim strBornes As String = ""
        Dim dsNextReserv As New DataSet

        For i As Integer = 1 To Variables.ListAppli(Appli.Self).Appli_Nb_Bornes_Used

            If IsBitTrue(_Bornes, i) Then

                Dim NumBorne As Integer = (2 ^ (i - 1))
                If strBornes <> "" Then
                    strBornes += "		OR "
                End If
                strBornes += "RSV_Passage.Passage_Borne_Self & " & NumBorne & " = " & NumBorne & " "

            End If
        Next

        Dim strRequete As String = "SELECT Min(RSV_Passage.Passage_Reserv_Pour) AS nextRsv "
        strRequete += "FROM RSV_Passage "
        strRequete += "	INNER JOIN TSF_Hote ON RSV_Passage.Hote_Id = TSF_Hote.Hote_Id "
        strRequete += "WHERE RSV_Passage.Passage_Ok "

        If _Hote_Id <> -1 Then
            strRequete += " AND TSF_Hote.Hote_Id = " & _Hote_Id & " "
        Else
            strRequete += " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
        End If

        strRequete += " AND RSV_Passage.Appli_Id = " & _Appli_Id & " "
        strRequete += " AND RSV_Passage.Passage_Usage = " & _Usage & " "

        ' Only the end of the configured meal window matters here; it decides whether today is
        ' already over for this usage.
        Dim finPeriodeRepas As Date
        Select Case _Usage
            Case Usage.Petit_Dejeuner
                finPeriodeRepas = Variables.ConfigGeneral.Config_Pdj_Fin
            Case Usage.Collation
                finPeriodeRepas = Variables.ConfigGeneral.Config_Coll_Fin
            Case Usage.Dejeuner
                finPeriodeRepas = Variables.ConfigGeneral.Config_Dej_Fin
            Case Usage.Gouter
                finPeriodeRepas = Variables.ConfigGeneral.Config_Gout_Fin
            Case Usage.Diner
                finPeriodeRepas = Variables.ConfigGeneral.Config_Din_Fin
        End Select

        ' Only hours are compared. With a 13:30 end, 13:45 has Now.Hour 13, which is not greater,
        ' so today is still included until 14:00. Any other usage leaves the end at midnight, so
        ' today is skipped from 01:00.
        If _DateDebut.Date = Now.Date AndAlso Now.Hour > finPeriodeRepas.Hour Then
            ' C'est la date du jour
            strRequete += " AND RSV_Passage.Passage_Reserv_Pour >= " & Convert.ToDateBDD(_DateDebut.AddDays(1))
        Else
            strRequete += " AND RSV_Passage.Passage_Reserv_Pour >= " & Convert.ToDateBDD(_DateDebut)
        End If

        strRequete += " AND (" & strBornes
        If strBornes <> "" Then
            strRequete += "		OR "
        End If
        strRequete += "RSV_Passage.Passage_Borne_Self = 0 "
        strRequete += "		OR RSV_Passage.Passage_Borne_Self IS Null) "

        If Not BDD.ExecuteSelect(strRequete, "NextReserv", dsNextReserv) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            ' MIN over no rows still returns one row holding NULL, which is why the DBNull test is
            ' needed before converting.
            If dsNextReserv.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(dsNextReserv.Tables(0).Rows(0)("nextRsv")) Then
                Return dsNextReserv.Tables(0).Rows(0)("nextRsv")
            Else
                Return Nothing
            End If
        End If

    End Function

    ''' <summary>
    ''' Same filters and start date rule as GetNextReserv, but returns every matching meal date.
    ''' There is one entry per passage row, so a date reserved twice appears twice, and the list is
    ''' in the order the database returns, since the query has no ORDER BY. If the query fails, an
    ''' empty list comes back without a message.
    ''' </summary>
    Public Shared Function GetListDateReservFutur(ByVal _Hote_Id As Integer, ByVal _DateDebut As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Bornes As Integer) As List(Of Date)

        Dim strBornes As String = ""
        Dim dsResult As New DataSet

        Dim listDates As New List(Of Date)

        For i As Integer = 1 To Variables.ListAppli(Appli.Self).Appli_Nb_Bornes_Used

            If IsBitTrue(_Bornes, i) Then

                Dim NumBorne As Integer = (2 ^ (i - 1))
                If strBornes <> "" Then
                    strBornes += "		OR "
                End If
                strBornes += "RSV_Passage.Passage_Borne_Self & " & NumBorne & " = " & NumBorne & " "

            End If
        Next

        Dim strRequete As String = "SELECT Passage_Reserv_Pour "
        strRequete += "FROM RSV_Passage "
        strRequete += "	INNER JOIN TSF_Hote ON RSV_Passage.Hote_Id = TSF_Hote.Hote_Id "
        strRequete += "WHERE RSV_Passage.Passage_Ok "

        If _Hote_Id <> -1 Then
            strRequete += " AND TSF_Hote.Hote_Id = " & _Hote_Id & " "
        Else
            strRequete += " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
        End If

        strRequete += " AND RSV_Passage.Appli_Id = " & _Appli_Id & " "
        strRequete += " AND RSV_Passage.Passage_Usage = " & _Usage & " "

        Dim finPeriodeRepas As Date
        Select Case _Usage
            Case Usage.Petit_Dejeuner
                finPeriodeRepas = Variables.ConfigGeneral.Config_Pdj_Fin
            Case Usage.Collation
                finPeriodeRepas = Variables.ConfigGeneral.Config_Coll_Fin
            Case Usage.Dejeuner
                finPeriodeRepas = Variables.ConfigGeneral.Config_Dej_Fin
            Case Usage.Gouter
                finPeriodeRepas = Variables.ConfigGeneral.Config_Gout_Fin
            Case Usage.Diner
                finPeriodeRepas = Variables.ConfigGeneral.Config_Din_Fin
        End Select

        If _DateDebut.Date = Now.Date AndAlso Now.Hour > finPeriodeRepas.Hour Then
            ' C'est la date du jour
            strRequete += " AND RSV_Passage.Passage_Reserv_Pour >= " & Convert.ToDateBDD(_DateDebut.AddDays(1))
        Else
            strRequete += " AND RSV_Passage.Passage_Reserv_Pour >= " & Convert.ToDateBDD(_DateDebut)
        End If

        strRequete += " AND (" & strBornes
        If strBornes <> "" Then
            strRequete += "		OR "
        End If
        strRequete += "RSV_Passage.Passage_Borne_Self = 0 "
        strRequete += "		OR RSV_Passage.Passage_Borne_Self IS Null) "

        ' Errors are not shown here; the caller simply gets whatever was added, which on failure
        ' is nothing.
        If BDD.ExecuteSelect(strRequete, "ListeDatesReservFutur", dsResult) Then

            For Each drResult As DataRow In dsResult.Tables(0).Rows

                listDates.Add(drResult("Passage_Reserv_Pour"))

            Next

        End If

        Return listDates

    End Function

    ''' <summary>
    ''' Controle l'accessibilité du profil réservataire sur un établissement
    ''' </summary>
    ''' <param name="_Hote_Id">Identifiant de l'hôte réservataire (pris compte si > à 0)</param>
    ''' <param name="_TypeHote">Type de passager réservataire</param>
    ''' <param name="_Etab_Id">Etablissement demandé</param>
    ''' <returns>True si la lecture d'une borne est accessible, False sinon</returns>
    ''' <remarks></remarks>
    Public Shared Function IsAccesPermisReserv(ByVal _Hote_Id As Integer, ByVal _TypeHote As TypeHote, ByVal _Etab_Id As Integer, ByVal _Jour As Date, ByVal _NumBorne As Integer, ByVal _WithRapport As Boolean) As Boolean

        '---------------------------------------------------------------------------------------------------------------------------------------------
        ' TOUTES ces règles ne s'appliquent pas pour une réservation IP !
        '---------------------------------------------------------------------------------------------------------------------------------------------

        Dim _Appli As Appli
        ' _Appli, _Usage and _Borne are filled by GetDateReservPour below and then drive the
        ' opposition, planned meal, multiple, tariff, quota and balance checks.
        Dim _Usage As Usage
        Dim _Borne As Integer

        ' Pass cards bypass every check at once, and no report line is written for them.
        If Data.IsCartePass(_Hote_Id) Then
            ' C'est une reservation IP
            Return True
        End If

        ' Per-establishment settings come from the Variables caches. exploitSelf is used without a
        ' Nothing test, for authorisation bits 18 and 19 and for the allowed negative meal counts.
        Dim exploitSelf As TSF_ExploitSelf = Variables.ListExploitSelf(_Etab_Id)
        Dim configReserv As RSV_Config = Variables.ListConfigReserv(_Etab_Id)
        Dim dateReservPour As Date = Nothing
        ' The week number comes from _Jour, the moment of the request, not from the computed meal
        ' date.
        Dim numSemaine As Integer = Resto.GetSemaine(_Jour)
        ' Used only in report mode, where every failed check adds one; any anomaly makes the final
        ' result False.
        Dim nbAnomalies As Integer = 0

        '----------------------------------------------------------------------------------------------------------
        ' Controle la présence d'une configuration de reservation
        '----------------------------------------------------------------------------------------------------------
        If configReserv Is Nothing Then
            ' Erreur pas de config
            Variables.Rapport.Add(rmErreur.GetObject("ConfigReservKo"), Drawing.Color.Red)
            ' Pattern repeated by most checks: the red message is always written to the report.
            ' With _WithRapport the check counts an anomaly and continues; without it the method
            ' returns False at the first failure.
            If _WithRapport Then
                nbAnomalies += 1
            Else
                Return False
            End If
        End If


        '----------------------------------------------------------------------------------------------------------
        ' Réupere la prochaine date de reservation pour le poignet défini
        '----------------------------------------------------------------------------------------------------------
        dateReservPour = GetDateReservPour(_NumBorne, _Etab_Id, _Jour, _TypeHote, _Appli, _Usage, _Borne)

        ' When no window is open, dateReservPour stays Nothing. In report mode the following
        ' checks still run, using that empty date.
        If dateReservPour = Nothing Then
            ' Erreur pas d'horaires de reservation
            Variables.Rapport.Add(rmErreur.GetObject("DateReservKo"), Drawing.Color.Red)
            If _WithRapport Then
                nbAnomalies += 1
            Else
                Return False
            End If
        End If

        '------------------------------------------------------
        ' On récupére le profil réservataire
        '------------------------------------------------------
        Dim strRequete As String = "SELECT Hote_Mode, HoteProfil_Reserve, HoteProfil_Self, HoteProfil_Forfait_Module "
        strRequete += "FROM TSF_Hote "
        strRequete += "INNER JOIN TSF_HoteProfil ON TSF_Hote.Hote_Id = TSF_HoteProfil.Hote_Id "
        ' Host details needed for the profile bits, payment mode and forfait module day mask.
        strRequete += "WHERE TSF_Hote.Hote_Id = " & _Hote_Id & " "

        Dim dsHote As New DataSet
        If Not BDD.ExecuteSelect(strRequete, "Liste", dsHote) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' A failed host query returns False in both modes, without adding a report line or an
            ' anomaly.
            Return False
        End If

        ' Rows(0) requires the host to have a TSF_HoteProfil row; the inner join returns nothing
        ' otherwise.
        Dim profilReserv As Integer = Convert.ToInt(dsHote.Tables(0).Rows(0)("HoteProfil_Reserve"))
        Dim profilSelf As Integer = Convert.ToInt(dsHote.Tables(0).Rows(0)("HoteProfil_Self"))

        '----------------------------------------------------------------------------------------------------------
        ' Controle du profil réservataire
        '----------------------------------------------------------------------------------------------------------

        '-------------------------------------------------------------------------
        ' Controle la non dispense du réservationiste sur l'etablissement
        '-------------------------------------------------------------------------
        If IsReservDispense(profilReserv) Then
            Variables.Rapport.Add(rmErreur.GetString("DispenseReserv"), Drawing.Color.Red)
            If _WithRapport Then
                nbAnomalies += 1
            Else
                Return True
            End If
        End If

        '-------------------------------------------------------------------------
        ' Controle les droits de reservation de l'etablissement et du profil
        ' pour un réservationiste
        '-------------------------------------------------------------------------
        If Not IsReservActive(_Etab_Id, _TypeHote, Convert.ToInt(dsHote.Tables(0).Rows(0)("Hote_Mode")), SiDbNull(dsHote.Tables(0).Rows(0)("HoteProfil_Forfait_Module"), RetourDbNull.Zero), dateReservPour) Then
            Variables.Rapport.Add(rmErreur.GetString("ReservActive"), Drawing.Color.Red)
            If _WithRapport Then
                nbAnomalies += 1
            Else
                Return False
            End If
        End If

        '-------------------------------------------------------------------------
        ' Controle la non intendance (acces restauration) du réservationiste sur l'etablissement
        '-------------------------------------------------------------------------
        If IsReservIntendance(profilReserv) Then
            Variables.Rapport.Add(rmErreur.GetObject("ReservIntendance"), Drawing.Color.Red)
            If _WithRapport Then
                nbAnomalies += 1
            Else
                Return False
            End If
        End If

        '-------------------------------------------------------------------------
        ' Controle de la présence à la date de repas demandé
        '-------------------------------------------------------------------------

        If Not Data.IsPresent(_Hote_Id, dateReservPour) Then
            Variables.Rapport.Add(rmErreur.GetObject("HoteNonPresentRepasKo"), Drawing.Color.Red)
            If _WithRapport Then
                nbAnomalies += 1
            Else
                Return False
            End If
        End If

        '----------------------------------------------------------------
        ' Vérificaiton de la non-opposition
        '----------------------------------------------------------------
        If Not IsBitTrue(exploitSelf.ExploitSelf_Autorisations, 18) Then
            If Data.IsInOpposition(_Hote_Id, dateReservPour, _Appli, _Usage, _Borne) Then
                If _WithRapport Then
                    nbAnomalies += 1
                Else
                    Return False
                End If
            End If
        End If

        '-------------------------------------------------------------------------
        ' Controle si l'etablissement autorise les repas non prévus à faire
        ' une reservation si le repas est déjà prévu et si le profil du réservataire
        ' autorise des repas non prévus
        '-------------------------------------------------------------------------
        If Not IsBitTrue(exploitSelf.ExploitSelf_Autorisations, 19) Then
            '---------------------------------------------------------------------------------------------------------------------------
            ' reservations autorisée si repas non prevu 
            ' ET pas de nourriture prevue (ou que repas non prevu autorisé par nutritionniste)
            '---------------------------------------------------------------------------------------------------------------------------
            Dim RepasPresent As Boolean = False
            ' Skipped when bit 19 of ExploitSelf_Autorisations is set. A mask covering every borne
            ' in use, 2^N - 1 (7 for N = 3), gets one global planned meal check. Otherwise each
            ' selected borne is tried in turn (mask 5 tries bornes 1 then 3), and the first one
            ' with a planned meal is enough. A failure here adds no report line.
            If ((2 ^ Variables.ListAppli(Appli.Self).Appli_Nb_Bornes_Used) - 1) = _Borne Then
                RepasPresent = Resto.IsRepasPrevu(_Hote_Id, dateReservPour, _Usage, numSemaine)
            Else
                For index As Integer = 1 To Variables.ListAppli(Appli.Self).Appli_Nb_Bornes_Used
                    If IsBitTrue(_Borne, index) Then
                        RepasPresent = Resto.IsRepasPrevu(_Hote_Id, dateReservPour, _Usage, index, numSemaine, Appli.Self)
                        If RepasPresent Then
                            Exit For
                        End If
                    End If
                Next
            End If
            If Not RepasPresent Then
                If Not _WithRapport Then
                    Return False
                Else
                    nbAnomalies += 1
                End If
            End If
        End If

        '-------------------------------------------------------------------------
        ' Controle si l'établissement autorise la réservation de multiple réservation
        ' ou si le profil du réservationiste permet de multiple réservation
        '-------------------------------------------------------------------------
        If Not IsReservEtabMultiple(_Etab_Id, _TypeHote) AndAlso Not IsReservMultiple(profilReserv) Then
            ' Runs only when neither the establishment type bit 5 nor the profile bit 3 allows
            ' multiple reservations; one existing valid reservation for that host, establishment,
            ' app, usage and date is refused.
            If GetTotalReserv(_Hote_Id, _Etab_Id, dateReservPour, _Appli, _Usage) > 0 Then      ' Déjà reservé
                Variables.Rapport.Add(rmErreur.GetObject("DejaReserve"), Drawing.Color.Red)
                If _WithRapport Then
                    nbAnomalies += 1
                Else
                    Return False
                End If
            End If
        End If

        '-------------------------------------------------------------------------
        ' Controle un parametrage de tarif existant pour l'utilisateur
        '-------------------------------------------------------------------------
        If Not Resto.IsTarifDefini(_Hote_Id, dateReservPour, Appli.Self, _Usage, _Borne) Then
            ' The tariff lookup always uses Appli.Self, whatever app the window returned.
            Variables.Rapport.Add(rmErreur.GetString("TarifNonDefinit"), Drawing.Color.Red)
            If _WithRapport Then
                nbAnomalies += 1
            Else
                Return False
            End If
        End If

        '-------------------------------------------------------------------------
        ' Controle le quota Self de l'utilisateur 
        '-------------------------------------------------------------------------
        If Not IsQuotaOk(_Hote_Id, dateReservPour, Appli.Self, _Usage, _Borne) Then
            ' IsQuotaOk passes as soon as one of the selected bornes meets its quota.
            Variables.Rapport.Add(rmErreur.GetObject("QuotaKo"), Drawing.Color.Red)
            If _WithRapport Then
                nbAnomalies += 1
            Else
                Return False
            End If
        End If

        '-------------------------------------------------------------------------
        ' Controle si l'établissement autorise de réserver un Self pour un solde négatif
        ' Et si le compte du client est à un solde suffisant pour prendre son repas
        ' et tous ses repas réservés
        '-------------------------------------------------------------------------
        If Not IsReservEtabSoldeNegatif(_Etab_Id, _TypeHote) AndAlso Not IsReservSoldeInsuffisant(profilReserv) AndAlso Not IsBitTrue(profilSelf, 6) Then
            ' The balance check runs only when the establishment does not allow negative
            ' reservations for this host type, profile bit 6 is clear and HoteProfil_Self bit 6 is
            ' clear. Balances and prices are integers that the report shows divided by 100.
            Dim solde As Integer = 0
            Dim prix As Integer = 0
            ' nbRepasNeg starts at 1 and subtracts the configured negative meal allowance. For
            ' example, an allowance of 2 gives -1, which lets the balance fall below zero by up to
            ' one meal price.
            Dim nbRepasNeg As Integer = 1
            ' compte keeps its default value when the host type is none of the three handled
            ' cases.
            Dim compte As CompteAffecte
            Dim isSoldeNegatif As Boolean = False
            Select Case _TypeHote
                Case TypeHote.Eleve
                    compte = CompteAffecte.SelfEleves
                    nbRepasNeg -= exploitSelf.ExploitSelf_NbRepasNeg_Elv
                    isSoldeNegatif = exploitSelf.ExploitSelf_NbRepasNeg_Elv > 0
                Case TypeHote.Commensal
                    compte = CompteAffecte.SelfCommensaux
                    nbRepasNeg -= exploitSelf.ExploitSelf_NbRepasNeg_Com
                    isSoldeNegatif = exploitSelf.ExploitSelf_NbRepasNeg_Com > 0
                Case TypeHote.Stagiaire
                    compte = CompteAffecte.SelfStagiaires
                    nbRepasNeg -= exploitSelf.ExploitSelf_NbRepasNeg_Stg
                    isSoldeNegatif = exploitSelf.ExploitSelf_NbRepasNeg_Stg > 0
            End Select

            ' Balance is checked only when Hote_Mode equals 0 or when the meal day's bit
            ' (DayOfWeek + 1, so Sunday is 1) is set in the forfait module mask.
            If (dsHote.Tables(0).Rows(0)("Hote_Mode") = 0 OrElse IsBitTrue(dsHote.Tables(0).Rows(0)("HoteProfil_Forfait_Module"), dateReservPour.DayOfWeek + 1)) Then
                solde = Journal.GetSoldeCompte(Data.GetDefaultCompte(_Etab_Id, compte, 4), _Hote_Id)
                ' The price is taken on the first borne of the window's mask, and that single
                ' price is used for every reserved meal below.
                prix = Resto.GetPrixRepas(_Hote_Id, Appli.Self, _Usage, Data.GetFirstBorne(_Borne, Appli.Self))

                ' Test si le solde permet de réserver, le paramètre nbRepasNeg indique
                ' si la reservation peut avoir un solde inférieur à 0 pour un repas
                ' ou si le prix du repas est forcément selon un solde superieur ou egal
                ' au prix du repas reservé 
                isSoldeNegatif = solde < (prix)

                ' When the balance already covers one meal, the allowance is dropped and
                ' nbRepasNeg returns to 1; the negative allowance applies only when the balance is
                ' below the price.
                nbRepasNeg = IIf(isSoldeNegatif, nbRepasNeg, 1)

                Dim totalRepasReserv As Integer = 0
                ' Future reservations are listed from Now, so today's reservation still counts
                ' until the end hour of its meal has passed.
                Dim dtReserv As List(Of Date) = GetListDateReservFutur(_Hote_Id, Now, _Appli, _Usage, _Borne)

                For Each repas As Date In dtReserv
                    ' Only reservations on days whose bit is set in the forfait module mask are
                    ' counted. With a NULL or 0 mask none are, and the test uses the current
                    ' balance alone.
                    If IsBitTrue(SiDbNull(dsHote.Tables(0).Rows(0)("HoteProfil_Forfait_Module"), RetourDbNull.Zero), repas.DayOfWeek + 1) Then
                        totalRepasReserv += 1
                    End If
                Next

                ' The balance after every counted reservation must stay at or above prix times
                ' nbRepasNeg, and a price of 0 always passes. For example, balance 500, price 350,
                ' 1 reservation and nbRepasNeg 1 gives 150 < 350, so the request is refused.
                ' Balance 200 with an allowance of 2 (nbRepasNeg -1) gives -150, which is not
                ' below -350, so it passes.
                isSoldeNegatif = If(prix <> 0 AndAlso solde - (totalRepasReserv * prix) < (prix * nbRepasNeg), 1, 0)
                If isSoldeNegatif Then
                    ' The balance is shown in units divided by 100 with two decimals, alongside
                    ' the localized message.
                    Variables.Rapport.Add(rmErreur.GetObject("SoldeInsuffisant") & " (" & String.Format("{0:###0.00}", (solde / 100)) & ")", Drawing.Color.Red)
                    If _WithRapport Then
                        nbAnomalies += 1
                    Else
                        Return False
                    End If
                End If
            End If
        End If

        ' Mode rapport
        If Not _WithRapport Then
            ' Reaching this point without the report means no check returned False.
            Return True
        Else
            ' In report mode the result depends only on the anomaly count; a success adds a green
            ' summary and, when a date was found, a line describing the reserved meal.
            If nbAnomalies = 0 Then
                Variables.Rapport.Add(rmErreur.GetObject("AccesPermisReservOk"), Drawing.Color.Green, FontStyle.Bold)
                Try
                    If dateReservPour <> Nothing Then
                        Dim resourceAppli As ResourceManager = New ResourceManager("VELRELIA.Ressources.Appli", GetType(VELRELIA.Ressources.Ressources).Assembly)
                        Dim resourceUsage As ResourceManager = New ResourceManager("VELRELIA.Ressources.Usage", GetType(VELRELIA.Ressources.Ressources).Assembly)
                        ' Usage and app labels come from their own resource tables, looked up by
                        ' the enum value converted to text.
                        Dim strDate As String = resourceUsage.GetString(_Usage)
                        strDate += " (" & resourceAppli.GetString(_Appli) & ")"
                        strDate += " du " & dateReservPour.ToShortDateString
                        ' The borne list is built from the _NumBorne argument, not from the
                        ' window's _Borne mask, and only for apps using more than one borne.
                        If Variables.ListAppli(_Appli).Appli_Nb_Bornes_Used > 1 Then
                            Dim strBornes As String = ""
                            Dim index As Integer = 0
                            For index = 1 To Variables.ListAppli(_Appli).Appli_Nb_Bornes_Used
                                If IsBitTrue(_NumBorne, index) Then
                                    If strBornes.Length > 0 Then strBornes += ","
                                    strBornes += CStr(index)
                                End If
                            Next
                            strDate += " (Bornes : " & strBornes & ")"
                        End If
                        Variables.Rapport.Add(strDate, Drawing.Color.Green, FontStyle.Bold)
                    End If
                Catch ex As Exception
                End Try
                Return True
            Else
                ' At least one anomaly was recorded: the red summary closes the report and the
                ' result is False.
                Variables.Rapport.Add(rmErreur.GetObject("AccesPermisReservKo"), Drawing.Color.Red, FontStyle.Bold)
                Return False
            End If
        End If

    End Function

    ''' <summary>
    ''' Controle l'accessibilité du profil réservataire sur un établissement
    ''' </summary>
    ''' <param name="_Hote_Id">Identifiant de l'hôte réservataire (pris compte si > à 0)</param>
    ''' <param name="_TypeHote">Type de passager réservataire</param>
    ''' <param name="_Etab_Id">Etablissement demandé</param>
    ''' <returns>True si la lecture d'une borne est accessible, False sinon</returns>
    ''' <remarks></remarks>
    Public Shared Function IsAccesPermisReserv(ByVal _Hote_Id As Integer, ByVal _TypeHote As TypeHote, ByVal _Etab_Id As Integer, ByVal _Jour As Date, ByVal _NumBorne As Integer) As Boolean
        ' Non-report form: stops at the first failing check, though failing checks still add their
        ' message to Variables.Rapport.
        Return IsAccesPermisReserv(_Hote_Id, _TypeHote, _Etab_Id, _Jour, _NumBorne, False)
    End Function

    ''' <summary>
    ''' Walks the bornes selected in _BorneSelfReserv, within the app's Appli_Nb_Bornes_Used, and
    ''' prices the meal on each. It returns True at the first borne where Journal.IsQuotaOK accepts
    ''' it. For example, mask 6 tries borne 2 and then borne 3. A mask with no bit in range returns
    ''' False.
    ''' </summary>
    Public Shared Function IsQuotaOk(ByVal _Hote_Id As Integer, ByVal _DateReserv As Date, ByVal _AppliReserv As Appli, ByVal _UsageReserv As Usage, ByVal _BorneSelfReserv As Integer) As Boolean

        '----------------------------------------------------------------------
        ' Prix du repas sur la borne controlée
        '----------------------------------------------------------------------
        Dim PrixRepas As Integer = 0

        '----------------------------------------------------------------------
        ' On parcourt toutes les bornes reservées et on controle le quota
        ' de chacune d'elles
        '----------------------------------------------------------------------
        For n As Integer = 1 To Variables.ListAppli(_AppliReserv).Appli_Nb_Bornes_Used
            If IsBitTrue(_BorneSelfReserv, n) Then

                '----------------------------------------------------------------------
                ' On récupère le tarif du repas sur cette borne
                '----------------------------------------------------------------------
                PrixRepas = Resto.GetPrixRepas(_Hote_Id, _AppliReserv, _UsageReserv, n)

                '----------------------------------------------------------------------
                ' On applique les critères de quota à la borne pour la date du repas
                '----------------------------------------------------------------------
                If Journal.IsQuotaOK(_Hote_Id, _DateReserv, _AppliReserv, _UsageReserv, n, 0, PrixRepas, True, 0, 0, "") Then
                    '
                    ' Si le quota de cette borne est respecté, l'accès est accepté
                    '
                    Return True
                End If
            End If
        Next

        '----------------------------------------------------------------------
        ' Aucune borne ne respecte les critères de quota
        ' L'accès est donc refusé
        '----------------------------------------------------------------------

        Return False

    End Function

    ''' <summary>
    ''' -1 means any borne: one valid reservation row for that day is enough.
    ''' </summary>
    Public Shared Function IsRepasReserv(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage) As Boolean
        Return IsRepasReserv(_Hote_Id, _Jour, _Appli_Id, _Usage, -1)
    End Function

    ''' <summary>
    ''' Reads the host's valid reservations for the day, largest borne masks first. When a borne is
    ''' given, each reservation already used by a passage is discarded before looking for one that
    ''' covers _NumBorne. For example, masks 3 and 1 with one passage on borne 1 remove the mask 1
    ''' row (the last one), and mask 3 still covers borne 1, so the result is True. Query failure
    ''' returns False after a message.
    ''' </summary>
    Public Shared Function IsRepasReserv(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _NumBorne As Integer) As Boolean

        Dim dsRsv As New DataSet

        Dim strRequete As String = "SELECT Passage_Borne_Self "
        strRequete += "FROM RSV_Passage "
        strRequete += "WHERE Passage_Ok "
        strRequete += "	AND Hote_Id = " & _Hote_Id & " "
        strRequete += "	AND Appli_Id = " & _Appli_Id & " "
        strRequete += "	AND Passage_Usage = " & _Usage & " "
        strRequete += "	AND Passage_Reserv_Pour = " & Convert.ToDateBDD(_Jour) & " "
        strRequete += "	ORDER BY Passage_Borne_Self DESC "
        If Not BDD.ExecuteSelect(strRequete, "Liste", dsRsv) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        If dsRsv.Tables(0).Rows.Count > 0 Then
            ' With no borne to check, any row found means the meal is reserved.
            If _NumBorne = -1 Then
                ' Pas de borne à tester, et reserv trouvée
                Return True
            Else
                ' On doit verifier pour quelles bornes s'applique la rsv
                ' supprimer les rsv des autres bornes
                Dim NumBornes As Integer = 0
                For Each dr As DataRow In dsRsv.Tables(0).Rows
                    ' Union of all row masks, with NULL read as 0; it limits the borne loop to
                    ' bornes that appear in at least one reservation.
                    NumBornes = NumBornes Or SiDbNull(dr("Passage_Borne_Self"), RetourDbNull.Zero)
                Next

                Dim index As Integer
                Dim numJour As Integer
                ' Bit positions 1 to 20 are scanned, independent of the app's configured borne
                ' count.
                For index = 1 To 20
                    If (IsBitTrue(NumBornes, index)) Then
                        ' Passages consumed on this borne during the day, from midnight to the
                        ' next midnight.
                        numJour = Resto.GetNbPassages(_Hote_Id, Data.GetActe(_Appli_Id), _Usage, New Date(_Jour.Year, _Jour.Month, _Jour.Day, 0, 0, 0), New Date(_Jour.Year, _Jour.Month, _Jour.Day, 0, 0, 0).AddDays(1), index)
                        ' Walking backwards keeps RemoveAt from shifting rows not yet visited and,
                        ' given the DESC sort, consumes the smallest masks first.
                        For i = dsRsv.Tables(0).Rows.Count - 1 To 0 Step -1
                            If numJour <= 0 Then
                                Exit For
                            End If
                            Dim drTemp As DataRow = dsRsv.Tables(0).Rows(i)
                            ' Rows with a 0 or NULL mask are never removed and never satisfy a
                            ' borne-specific check.
                            If Not SiDbNull(drTemp("Passage_Borne_Self"), RetourDbNull.Zero) = 0 AndAlso IsBitTrue(drTemp("Passage_Borne_Self"), index) Then
                                dsRsv.Tables(0).Rows.RemoveAt(i)
                                numJour -= 1
                            End If
                        Next

                    End If
                Next
                ' True only if a remaining reservation row explicitly includes the requested
                ' borne.
                For Each drTemp As DataRow In dsRsv.Tables(0).Rows
                    If Not SiDbNull(drTemp("Passage_Borne_Self"), RetourDbNull.Zero) = 0 AndAlso IsBitTrue(drTemp("Passage_Borne_Self"), _NumBorne) Then
                        Return True
                    End If
                Next

            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Returns the establishment's forfait or money reservation flag for the host type. In
    ''' ForfaitModule mode, the day bit (DayOfWeek + 1, Sunday 1 to Saturday 7) of _Forfait_Module
    ''' chooses money when set and forfait otherwise. Any other mode ends without Return and yields
    ''' False.
    ''' </summary>
    Public Shared Function IsReservActive(ByVal _Etab_Id As Integer, ByVal _TypeHote As TypeHote, ByVal _Mode As Mode, ByVal _Forfait_Module As Integer, ByVal _Date As Date) As Boolean

        Select Case _Mode
            Case Mode.Forfait
                Return IsReservEtabForfait(_Etab_Id, _TypeHote)
            Case Mode.Argent
                Return IsReservEtabArgent(_Etab_Id, _TypeHote)
            Case Mode.ForfaitModule
                If IsBitTrue(_Forfait_Module, _Date.DayOfWeek + 1) Then
                    Return IsReservEtabArgent(_Etab_Id, _TypeHote)
                Else
                    Return IsReservEtabForfait(_Etab_Id, _TypeHote)
                End If
        End Select

    End Function

    ''' <summary>
    ''' HoteProfil_Reserve bits, numbered from 1: 1 dispense, 2 intendance, 3 multiple, 4 unplanned
    ''' meal, 5 debtor, 6 insufficient balance; the ById forms read the value with GetProfil.
    ''' </summary>
    Public Shared Function IsReservDebite(ByVal _HoteProfil_Reserve As Integer) As Boolean
        ' Réservationiste debiteur = BIT5
        Return IsBitTrue(_HoteProfil_Reserve, 5)
    End Function

    ''' <summary>
    ''' GetProfil returns 0 on a query error, so every ById helper then answers False.
    ''' </summary>
    Public Shared Function IsReservDebiteById(ByVal _Hote_Id As Integer) As Boolean
        ' Réservationiste debiteur = BIT5
        Return IsReservDebite(GetProfil(_Hote_Id))
    End Function

    Public Shared Function IsReservDispense(ByVal _HoteProfil_Reserve As Integer) As Boolean
        ' Réservationiste dispense = BIT1
        Return IsBitTrue(_HoteProfil_Reserve, 1)
    End Function

    Public Shared Function IsReservDispenseById(ByVal _Hote_Id As Integer) As Boolean
        ' Réservationiste dispense = BIT1
        Return IsReservDispense(GetProfil(_Hote_Id))
    End Function

    ''' <summary>
    ''' Reports whether the windows of app 1 open at _Heure all lead to the same meal date and
    ''' usage. It also returns, through the ByRef outputs, the earliest date and its usage, chosen
    ''' as in GetNextRepas. With no open window it returns True with Usage.Tous and Nothing. For
    ''' example, Dejeuner tomorrow and Diner tomorrow give False, Dejeuner and tomorrow's date.
    ''' </summary>
    Public Shared Function IsReservEnCoursUnique(ByVal _NumBorne As Integer, ByVal _Heure As Date, ByRef _Repas As Usage, ByRef _DateRepas As Date) As Boolean

        Dim strRequete As String = "SELECT * "
        strRequete += "FROM RSV_Reserv "
        strRequete += "WHERE Appli_Id = " & 1 & " "
        strRequete += "AND Reserv_Jour_Reserv = " & _Heure.DayOfWeek & " "
        strRequete += "AND Reserv_Debut <= '" & _Heure.TimeOfDay.ToString & "' "
        strRequete += "AND Reserv_Fin >= '" & _Heure.TimeOfDay.ToString & "' "

        Dim dsVerif As New DataSet

        If Not BDD.ExecuteSelect(strRequete, "Liste", dsVerif) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        If dsVerif.Tables(0).Rows.Count = 0 Then
            _Repas = Usage.Tous
            _DateRepas = Nothing
            Return True
        End If

        Dim DateReserv As Date
        Dim NextRepas As Date
        Dim isUnique As Boolean = True

        For Each drReserv As DataRow In dsVerif.Tables(0).Rows
            Select Case drReserv("Reserv_Pour")
                Case AujourdhuiDemain.Aujourdhui
                    ' Each window's target date uses its own Etab_Id and Now, not _Heure.
                    DateReserv = Data.GetNextJourEcole(drReserv("Etab_Id"), Now, 0)
                Case AujourdhuiDemain.Demain
                    DateReserv = Data.GetNextJourEcole(drReserv("Etab_Id"), Now, 1)
                Case AujourdhuiDemain.ApresDemain
                    DateReserv = Data.GetNextJourEcole(drReserv("Etab_Id"), Now, 2)
            End Select
            ' The first row only initialises the running choice; each later row is compared with
            ' the earliest date and usage chosen so far.
            If NextRepas <> Nothing Then
                If NextRepas <> DateReserv Then
                    ' Differents jours, pas unique
                    isUnique = False
                Else
                    ' Même jour, verifie que même repas
                    If _Repas <> CType(drReserv("Reserv_Usage"), Usage) Then
                        isUnique = False
                    End If
                End If
            End If

            ' Same earliest date rule as GetNextRepas: an earlier date replaces the choice, and on
            ' the same date the lower usage value wins.
            If NextRepas = Nothing OrElse NextRepas > DateReserv Then
                NextRepas = DateReserv
                _Repas = drReserv("Reserv_Usage")
            ElseIf NextRepas = DateReserv AndAlso _Repas > drReserv("Reserv_Usage") Then
                _Repas = drReserv("Reserv_Usage")
            End If
        Next

        _DateRepas = NextRepas
        Return isUnique

    End Function

    ''' <summary>
    ''' Config_Conf_Elv, Config_Conf_Com and Config_Conf_Stg share one bit layout, numbered from 1:
    ''' 1 forfait, 2 money, 3 debit, 4 unplanned meal, 5 multiple, 6 negative balance. Every
    ''' IsReservEtab* helper returns False when the establishment has no cached config, or for a
    ''' host type outside these three, since the Select then ends without Return.
    ''' </summary>
    Public Shared Function IsReservEtabArgent(ByVal _Etab_Id As Integer, ByVal _TypeHote As TypeHote) As Boolean

        Dim config As RSV_Config = Variables.ListConfigReserv(_Etab_Id)

        If config Is Nothing Then
            Return False
        Else
            Select Case _TypeHote
                Case TypeHote.Eleve
                    ' Eleve Argent = BIT2
                    Return IsBitTrue(config.Config_Conf_Elv, 2)
                Case TypeHote.Commensal
                    ' Commensal Argent = BIT2
                    Return IsBitTrue(config.Config_Conf_Com, 2)
                Case TypeHote.Stagiaire
                    ' Stagiaire Argent = BIT2
                    Return IsBitTrue(config.Config_Conf_Stg, 2)
            End Select
        End If

    End Function
    ''' <summary>
    ''' Bit 3 of the host type's configuration word.
    ''' </summary>
    Public Shared Function IsReservEtabDebite(ByVal _Etab_Id As Integer, ByVal _TypeHote As TypeHote) As Boolean

        Dim config As RSV_Config = Variables.ListConfigReserv(_Etab_Id)

        If config Is Nothing Then
            Return False
        Else
            Select Case _TypeHote
                Case TypeHote.Eleve
                    ' Eleve Debite = BIT3
                    Return IsBitTrue(config.Config_Conf_Elv, 3)
                Case TypeHote.Commensal
                    ' Commensal Debite = BIT3
                    Return IsBitTrue(config.Config_Conf_Com, 3)
                Case TypeHote.Stagiaire
                    ' Stagiaire Debite = BIT3
                    Return IsBitTrue(config.Config_Conf_Stg, 3)
            End Select
        End If

    End Function

    ''' <summary>
    ''' Bit 1; IsReservActive uses it for forfait hosts and for forfait module hosts on days not set
    ''' in their module mask.
    ''' </summary>
    Public Shared Function IsReservEtabForfait(ByVal _Etab_Id As Integer, ByVal _TypeHote As TypeHote) As Boolean

        Dim config As RSV_Config = Variables.ListConfigReserv(_Etab_Id)

        If config Is Nothing Then
            Return False
        Else
            Select Case _TypeHote
                Case TypeHote.Eleve
                    ' Eleve Forfait = BIT1
                    Return IsBitTrue(config.Config_Conf_Elv, 1)
                Case TypeHote.Commensal
                    ' Commensal Forfait = BIT1
                    Return IsBitTrue(config.Config_Conf_Com, 1)
                Case TypeHote.Stagiaire
                    ' Stagiaire Forfait = BIT1
                    Return IsBitTrue(config.Config_Conf_Stg, 1)
            End Select
        End If

    End Function

    ''' <summary>
    ''' Bit 5; combined with profile bit 3 in IsAccesPermisReserv, where either one allows several
    ''' reservations for the same meal.
    ''' </summary>
    Public Shared Function IsReservEtabMultiple(ByVal _Etab_Id As Integer, ByVal _TypeHote As TypeHote) As Boolean

        Dim config As RSV_Config = Variables.ListConfigReserv(_Etab_Id)

        If config Is Nothing Then
            Return False
        Else
            Select Case _TypeHote
                Case TypeHote.Eleve
                    ' Eleve Multiple = BIT5
                    Return IsBitTrue(config.Config_Conf_Elv, 5)
                Case TypeHote.Commensal
                    ' Commensal Multiple = BIT5
                    Return IsBitTrue(config.Config_Conf_Com, 5)
                Case TypeHote.Stagiaire
                    ' Stagiaire Multiple = BIT5
                    Return IsBitTrue(config.Config_Conf_Stg, 5)
            End Select
        End If

    End Function

    Public Shared Function IsReservEtabRepasNonPrevu(ByVal _Etab_Id As Integer, ByVal _TypeHote As TypeHote) As Boolean

        Dim config As RSV_Config = Variables.ListConfigReserv(_Etab_Id)

        If config Is Nothing Then
            Return False
        Else
            Select Case _TypeHote
                Case TypeHote.Eleve
                    ' Eleve RepasNonPrevu = BIT4
                    Return IsBitTrue(config.Config_Conf_Elv, 4)
                Case TypeHote.Commensal
                    ' Commensal RepasNonPrevu = BIT4
                    Return IsBitTrue(config.Config_Conf_Com, 4)
                Case TypeHote.Stagiaire
                    ' Stagiaire RepasNonPrevu = BIT4
                    Return IsBitTrue(config.Config_Conf_Stg, 4)
            End Select
        End If

    End Function

    ''' <summary>
    ''' Bit 6; when set, IsAccesPermisReserv skips the balance check for this host type.
    ''' </summary>
    Public Shared Function IsReservEtabSoldeNegatif(ByVal _Etab_Id As Integer, ByVal _TypeHote As TypeHote) As Boolean

        Dim config As RSV_Config = Variables.ListConfigReserv(_Etab_Id)

        If config Is Nothing Then
            Return False
        Else
            Select Case _TypeHote
                Case TypeHote.Eleve
                    ' Eleve SoldeNegatif = BIT6
                    Return IsBitTrue(config.Config_Conf_Elv, 6)
                Case TypeHote.Commensal
                    ' Commensal SoldeNegatif = BIT6
                    Return IsBitTrue(config.Config_Conf_Com, 6)
                Case TypeHote.Stagiaire
                    ' Stagiaire SoldeNegatif = BIT6
                    Return IsBitTrue(config.Config_Conf_Stg, 6)
            End Select
        End If

    End Function

    Public Shared Function IsReservIntendance(ByVal _HoteProfil_Reserve As Integer) As Boolean
        ' Réservationiste intendance = BIT2
        Return IsBitTrue(_HoteProfil_Reserve, 2)
    End Function

    Public Shared Function IsReservIntendanceById(ByVal _Hote_Id As Integer) As Boolean
        ' Réservationiste intendance = BIT2
        Return IsReservIntendance(GetProfil(_Hote_Id))
    End Function

    Public Shared Function IsReservMultiple(ByVal _HoteProfil_Reserve As Integer) As Boolean
        ' Réservationiste multiple = BIT3
        Return IsBitTrue(_HoteProfil_Reserve, 3)
    End Function

    Public Shared Function IsReservMultipleById(ByVal _Hote_Id As Integer) As Boolean
        ' Réservationiste multiple = BIT3
        Return IsReservMultiple(GetProfil(_Hote_Id))
    End Function

    Public Shared Function IsReservRepasNonPrevu(ByVal _HoteProfil_Reserve As Integer) As Boolean
        ' Réservationiste repas non prevu = BIT4
        Return IsBitTrue(_HoteProfil_Reserve, 4)
    End Function

    Public Shared Function IsReservRepasNonPrevuById(ByVal _Hote_Id As Integer) As Boolean
        ' Réservationiste repas non prevu = BIT4
        Return IsReservRepasNonPrevu(GetProfil(_Hote_Id))
    End Function

    Public Shared Function IsReservSoldeInsuffisant(ByVal _HoteProfil_Reserve As Integer) As Boolean
        ' Réservationiste solde insuffisant = BIT6
        Return IsBitTrue(_HoteProfil_Reserve, 6)
    End Function

    Public Shared Function IsReservSoldeInsuffisantById(ByVal _Hote_Id As Integer) As Boolean
        ' Réservationiste solde insuffisant = BIT6
        Return IsReservSoldeInsuffisant(GetProfil(_Hote_Id))
    End Function

    ''' <summary>
    ''' Reservation form: runs on Variables.BDD without message boxes, with no establishment, borne
    ''' reservation 1, not manual, not local, a generated serial and the given reservation
    ''' timestamp.
    ''' </summary>
    Public Shared Function SavePassage(ByVal _Hote_Id As Integer, ByVal _Date_Reserv As Date, ByVal _Date_Repas As Date, ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _BorneSelf As Integer) As Boolean
        Return SavePassage(Variables.BDD, False, _Hote_Id, -1, _Date_Repas, _Appli, _Usage, _BorneSelf, 1, False, False, "", False, _Date_Reserv)
    End Function

    ''' <summary>
    ''' Leaves both borne columns NULL by passing -1.
    ''' </summary>
    Public Shared Function SavePassage(ByVal _Hote_Id As Integer, ByVal _Etab_Id As Integer, ByVal _Date_Repas As Date, ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _Manuel As Boolean, ByVal _Local As Boolean, ByVal _NumSerie As String, ByVal _Debit As Boolean) As Boolean
        Return SavePassage(_Hote_Id, _Etab_Id, _Date_Repas, _Appli, _Usage, -1, -1, _Manuel, _Local, _NumSerie, _Debit)
    End Function

    Public Shared Function SavePassage(ByVal _Hote_Id As Integer, ByVal _Etab_Id As Integer, ByVal _Date_Repas As Date, ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _Manuel As Boolean, ByVal _BorneReserv As Integer, ByVal _Local As Boolean, ByVal _NumSerie As String, ByVal _Debit As Boolean) As Boolean
        Return SavePassage(_Hote_Id, _Etab_Id, _Date_Repas, _Appli, _Usage, -1, _BorneReserv, _Manuel, _Local, _NumSerie, _Debit)
    End Function

    Public Shared Function SavePassage(ByVal _Hote_Id As Integer, ByVal _Etab_Id As Integer, ByVal _Date_Repas As Date, ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _BorneSelf As Integer, ByVal _Manuel As Boolean, ByVal _Local As Boolean, ByVal _NumSerie As String, ByVal _Debit As Boolean) As Boolean
        Return SavePassage(_Hote_Id, _Etab_Id, _Date_Repas, _Appli, _Usage, _BorneSelf, -1, _Manuel, _Local, _NumSerie, _Debit)
    End Function

    Public Shared Function SavePassage(ByVal _Hote_Id As Integer, ByVal _Etab_Id As Integer, ByVal _Date_Repas As Date, ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _BorneSelf As Integer, ByVal _BorneReserv As Integer, ByVal _Manuel As Boolean, ByVal _Local As Boolean, ByVal _NumSerie As String, ByVal _Debit As Boolean) As Boolean
        ' Every non-BDD overload ends here: default connection, errors shown, and the reservation
        ' time taken from Now.
        Return SavePassage(Variables.BDD, True, _Hote_Id, _Etab_Id, _Date_Repas, _Appli, _Usage, _BorneSelf, _BorneReserv, _Manuel, _Local, _NumSerie, _Debit, Nothing)
    End Function

    Public Shared Function SavePassage(ByVal _BDD As BddNpgsql, ByVal _MessageErreur As Boolean, ByVal _Hote_Id As Integer, ByVal _Etab_Id As Integer, ByVal _Date_Repas As Date, ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _Manuel As Boolean, ByVal _BorneReserv As Integer, ByVal _Local As Boolean, ByVal _NumSerie As String, ByVal _Debit As Boolean) As Boolean
        Return SavePassage(_BDD, _MessageErreur, _Hote_Id, _Etab_Id, _Date_Repas, _Appli, _Usage, -1, _BorneReserv, _Manuel, _Local, _NumSerie, _Debit, Nothing)
    End Function

    ''' <summary>
    ''' Reserves an id with NextId in a separate query, then inserts a valid passage (Passage_Ok
    ''' True, no anomaly). It returns False, optionally after a message, if either statement fails.
    ''' Booleans are concatenated as True or False text, which PostgreSQL reads as boolean literals.
    ''' </summary>
    Public Shared Function SavePassage(ByVal _BDD As BddNpgsql, ByVal _MessageErreur As Boolean, ByVal _Hote_Id As Integer, ByVal _Etab_Id As Integer, ByVal _Date_Repas As Date, ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _BorneSelf As Integer, ByVal _BorneReserv As Integer, ByVal _Manuel As Boolean, ByVal _Local As Boolean, ByVal _NumSerie As String, ByVal _Debit As Boolean, Optional ByVal _Date_Reserv As Date = Nothing) As Boolean

        Dim dsNextId As New DataSet

        If Not _BDD.ExecuteStoredProcedure("SELECT NextId('RSV_Passage')", dsNextId, False) Then
            If _MessageErreur Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If

        ' First column of the single row returned by NextId; the INSERT below uses it as
        ' Passage_Id.
        Dim idPassage As Integer = dsNextId.Tables(0).Rows(0)(0)

        Dim strRequete As String = "INSERT INTO RSV_Passage "
        strRequete += "(Passage_Id, Hote_Id, Appli_Id, Passage_Usage, Passage_Reserv_Manuel, Passage_Reserv_Le, Passage_Reserv_Pour, Passage_Borne_Self, Passage_Borne_Reserv, Passage_Local, Passage_Num_Serie, Passage_Ok, Passage_Anomalie) "
        strRequete += "VALUES ("
        strRequete += idPassage & ", "
        strRequete += _Hote_Id & ", "
        strRequete += _Appli & ", "
        strRequete += _Usage & ", "
        strRequete += _Manuel & ", "
        ' Passage_Reserv_Le records when the reservation was made: Now, unless a date was passed
        ' in.
        If _Date_Reserv = Nothing Then
            strRequete += Convert.ToDateBDD(Now) & ", "
        Else
            strRequete += Convert.ToDateBDD(_Date_Reserv) & ", "
        End If

        strRequete += Convert.ToDateBDD(_Date_Repas) & ", "

        ' -1 for either borne argument stores NULL, which the counting queries treat as every
        ' borne.
        If _BorneSelf <> -1 Then
            strRequete += _BorneSelf & ", "
        Else
            strRequete += "Null, "
        End If

        If _BorneReserv <> -1 Then
            strRequete += _BorneReserv & ", "
        Else
            strRequete += "Null, "
        End If

        strRequete += _Local & ", "
        ' Without a serial, the value from Utils.GetNumSerie is stored instead.
        If _NumSerie = "" Then
            _NumSerie = Utils.GetNumSerie().ToString
        End If
        strRequete += ToNumSerieBDD(_NumSerie) & ", "
        strRequete += "True, "
        strRequete += "Null "
        strRequete += ")"

        If Not _BDD.ExecuteInsert(strRequete) Then
            If _MessageErreur Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Sauvegarde un passage self en anomalie
    ''' </summary>
    ''' <param name="_Hote_Id">Identifiant de l'hote</param>
    ''' <param name="_Appli">Appli de la reservation</param>
    ''' <param name="_BorneReserv">Borne de rsevation</param>
    ''' <param name="_Anomalie">Identifiant de l'anomalie</param>
    ''' <param name="_Local">La reservation est stockée sur le portable</param>
    ''' <param name="_NumSerie">Nom de la borne liée à la réservation</param>
    ''' <returns>Retourne si la reservation s'est bien passée</returns>
    ''' <remarks>Retourne vrai si la reservation s'est bien passée, faux si une erreur de sauvegarde est survenue</remarks>
    Public Shared Function SaveAnomalie(ByVal _Hote_Id As Integer, ByVal _Appli As Appli, ByVal _BorneReserv As Integer, ByVal _Anomalie As Long, ByVal _Local As Boolean, ByVal _NumSerie As String) As Boolean
        Return SaveAnomalie(Variables.BDD, True, _Hote_Id, _Appli, _BorneReserv, _Anomalie, _Local, _NumSerie)
    End Function

    ''' <summary>
    ''' Sauvegarde un passage self en anomalie
    ''' </summary>
    ''' <param name="_BDD">Objet connexion à base de donnée</param>
    ''' <param name="_MessageErreur">Indique si il faut afficher les messages d'erreur</param>
    ''' <param name="_Hote_Id">Identifiant de l'hote</param>
    ''' <param name="_Appli">Appli de la reservation</param>
    ''' <param name="_BorneReserv">Borne de rsevation</param>
    ''' <param name="_Anomalie">Identifiant de l'anomalie</param>
    ''' <param name="_Local">La reservation est stockée sur le portable</param>
    ''' <param name="_NumSerie">Nom de la borne liée à la réservation</param>
    ''' <returns>Retourne si la reservation s'est bien passée</returns>
    ''' <remarks>Retourne vrai si la reservation s'est bien passée, faux si une erreur de sauvegarde est survenue</remarks>
    Public Shared Function SaveAnomalie(ByVal _BDD As BddNpgsql, ByVal _MessageErreur As Boolean, ByVal _Hote_Id As Integer, ByVal _Appli As Appli, ByVal _BorneReserv As Integer, ByVal _Anomalie As Long, ByVal _Local As Boolean, ByVal _NumSerie As String) As Boolean

        ' Records a refused passage in its own transaction on the given connection. Usage, meal
        ' date and self borne are NULL and Passage_Ok is False, so none of the counting or listing
        ' queries in this class ever see the row. Each failure path closes the connection before
        ' returning False.
        If Not _BDD.Open() Then
            If _MessageErreur Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If

        If Not _BDD.BeginTransaction(False) Then
            If _MessageErreur Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            _BDD.Close()
            Return False
        End If

        Dim strRequete As String = "INSERT INTO RSV_Passage "
        strRequete += vbTab & "(Passage_Id, Hote_Id, Appli_Id, Passage_Usage, Passage_Reserv_Manuel, Passage_Reserv_Le, Passage_Reserv_Pour, Passage_Borne_Self, Passage_Borne_Reserv, Passage_Local, Passage_Num_Serie, Passage_Ok, Passage_Anomalie) "
        strRequete += "VALUES ("
        ' Here the id is generated inside the INSERT itself instead of by a separate NextId query
        ' as in SavePassage.
        strRequete += vbTab & "NextId('RSV_Passage'), "
        strRequete += _Hote_Id & ", "
        strRequete += _Appli & ", "
        strRequete += "Null, "
        strRequete += "False, "
        strRequete += Convert.ToDateBDD(Now) & ", "
        strRequete += vbTab & "Null, "
        strRequete += vbTab & "Null, "
        strRequete += _BorneReserv & ", "
        strRequete += _Local & ", "
        strRequete += ToNumSerieBDD(_NumSerie) & ", "
        strRequete += vbTab & "False, "
        ' The anomaly code is stored as the numeric Long value passed in.
        strRequete += _Anomalie & " "
        strRequete += ")"

        If Not _BDD.ExecuteInsert(strRequete, False) Then
            If _MessageErreur Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            _BDD.Close()
            Return False
        End If

        If Not _BDD.CommitTransaction(False) Then
            If _MessageErreur Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            _BDD.Close()
            Return False
        End If

        ' A close failure returns False even though the row has already been committed.
        If Not _BDD.Close() Then
            If _MessageErreur Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If

        Return True

    End Function


#End Region

#Region "Fonctions Privées"

    ''' <summary>
    ''' A serial that parses as a Long is written as a bare number. Otherwise it becomes a
    ''' PostgreSQL E'' string with backslashes and single quotes doubled, so "AB'1" gives E'AB''1';
    ''' Nothing is handled as no text.
    ''' </summary>
    Private Shared Function ToNumSerieBDD(ByVal _NumSerie As String) As String
        Dim numero As Long
        If Long.TryParse(_NumSerie, numero) Then
            Return numero.ToString()
        End If
        Dim texte As String = If(_NumSerie, "")
        Return "E'" & texte.Replace("\", "\\").Replace("'", "''") & "'"
    End Function

    ''' <summary>
    ''' Reads the reservation profile bits of one host. A failed query returns 0 after a message, a
    ''' NULL value becomes 0, and Rows(0) requires the host to have a profile row.
    ''' </summary>
    Private Shared Function GetProfil(ByVal _Hote_Id As Object) As Integer

        Dim strRequete As String = "SELECT HoteProfil_Reserve "
        strRequete += "FROM TSF_HoteProfil "
        strRequete += "WHERE Hote_Id = " & _Hote_Id & " "

        Dim dsResultat As New DataSet

        If Not BDD.ExecuteSelect(strRequete, "Liste", dsResultat) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        Else
            Return SiDbNull(dsResultat.Tables(0).Rows(0)("HoteProfil_Reserve"), RetourDbNull.Zero)
        End If

    End Function
#End Region

End Class
