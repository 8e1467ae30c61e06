' Static data-access helpers shared through the Data class, most of which build SQL by string
' concatenation, run it with BDD.ExecuteSelect or BDD.ExecuteInsert, and reduce the resulting
' DataSet to a scalar, a dictionary or a comma-separated list. On a database failure most members
' show a message box and return a sentinel such as "", 0, -1, Date.MinValue or Nothing, while
' GetRegimeLib and GetNextIdTable can throw instead. GetLieuCompensId and GetRegimeId look a row
' up by its exact label and, when it is missing, reserve an id with the NextId database function
' and insert the row. GetRegimeId can also open a connection and transaction around these steps,
' and it commits or rolls them back before returning. The remaining members map enums to codes or
' labels, compute surcharges and step through school days.
Imports System.Data.Common

Imports VELRELIA.Data
Imports VELRELIA.Config
Imports VELRELIA.Objet
Imports VELRELIA.Conversion
Imports VELRELIA.Message
Imports Ressources
Imports VELRELIA.Environnement
Imports VELRELIA.Validation
Imports VELRELIA.Graphisme
Imports System.Security.Cryptography

Imports VELRELIA.DateTime

Imports System.Text

Partial Public Class Data

    ''' <summary>
    ''' Returns the TSF_Vacances start dates in the range as quoted, comma-separated DD/MM/YY text,
    ''' for example "'04/11/24','23/12/24'". The result is "" both when there are none and when the
    ''' query fails, so a caller cannot tell these two cases apart.
    ''' </summary>
    Public Shared Function GetJoursVacances(ByVal _DateDebut As Date, ByVal _DateFin As Date) As String

        Dim row As DataRow
        Dim ds As New DataSet
        Dim req As String
        Dim sJours As String

        req = "SELECT TO_CHAR(Vacances_Debut, 'DD/MM/YY') AS Vacances_Debut "
        req = req & "FROM TSF_Vacances "
        req = req & "WHERE Vacances_Debut >= " & Convert.ToDateBDD(_DateDebut.ToShortDateString) & " "
        ' The upper bound is the day after _DateFin with a strict "<", so a start falling at any
        ' time on the last day is still included. The vbTab only adds whitespace to the SQL.
        req = req & vbTab & "AND Vacances_Debut < " & Convert.ToDateBDD(_DateFin.AddDays(1).ToShortDateString) & " "

        If Not BDD.ExecuteSelect(req, "Vacances", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return ""
        End If

        sJours = ""
        For Each row In ds.Tables("Vacances").Rows
            If sJours <> "" Then
                sJours += ","
            End If
            ' The value is already text formatted by TO_CHAR, so it is only wrapped in quotes.
            sJours += "'" & row("Vacances_Debut") & "'"
        Next

        Return sJours

    End Function

    ''' <summary>
    ''' Clips each opposition period to [_DateDebut, _DateFin] and emits every overlapping day as
    ''' 'dd/MM/yy', comma-separated. A null Opposition_Fin means the period is open-ended, so it
    ''' stops at _DateFin. Example: range 01/03–10/03 with an opposition from 08/03 and no end gives
    ''' '08/03/yy','09/03/yy','10/03/yy'. Days covered by several rows are repeated. Nothing input
    ''' returns "".
    ''' </summary>
    Public Shared Function GetJoursOpposition(ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _rowOppo As DataRow()) As String
        If _rowOppo Is Nothing Then
            Return ""
        End If
        Dim DateDebut As Date
        Dim DateFin As Date
        Dim sJours As String = ""
        Dim row As DataRow
        For Each row In _rowOppo
            ' The bounds are reset for each row because the previous iteration narrowed them.
            DateDebut = _DateDebut
            DateFin = _DateFin
            If row("Opposition_Debut") > DateDebut Then DateDebut = row("Opposition_Debut")
            If Not IsDBNull(row("Opposition_Fin")) Then
                If row("Opposition_Fin") < DateFin Then DateFin = row("Opposition_Fin")
            End If
            ' When the period does not overlap the range, DateDebut is already past DateFin and
            ' nothing is added.
            While DateDebut <= DateFin
                If sJours <> "" Then
                    sJours += ","
                End If
                sJours += "'" + DateDebut.ToString("dd/MM/yy") + "'"
                DateDebut = DateDebut.AddDays(1)
            End While
        Next
        Return sJours
    End Function

    ''' <summary>
    ''' Retourne la date du dernier bilan mensuel de facturation d'un établissement
    ''' </summary>
    ''' <param name="_Etab_Id">Code de l'établissement</param>
    ''' <returns>Date du dernier bilan ou MinValue si inexistant</returns>
    Public Shared Function GetLastDateBFM(ByVal _Etab_Id As Integer) As Date

        Dim req As String = "SELECT MAX(Bfm_Date) AS Date "
        req += "FROM TSC_Bfm "
        ' A positive id filters on that establishment only. Zero or a negative id falls back to
        ' the list returned by Autorisation.GetListEtab.
        If _Etab_Id > 0 Then
            req += "WHERE Etab_Id = " & _Etab_Id & " "
        Else
            req += "WHERE Etab_Id IN (" & Autorisation.GetListEtab & ") "
        End If
        Dim ds As New DataSet
        If Not BDD.ExecuteSelect(req, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Date.MinValue
        Else
            ' MAX over no matching rows still yields one row holding null, so the null check, not
            ' a row count, is what detects "no bilan".
            If IsDBNull(ds.Tables(0).Rows(0).Item("Date")) Then
                Return Date.MinValue
            Else
                Return ds.Tables(0).Rows(0).Item("Date")
            End If
        End If

    End Function

    ''' <summary>
    ''' Retourne les dates des derniers bilans mensuels de facturation de tous les établissements
    ''' </summary>
    ''' <returns>Dictionnary de type Etablissement=>DateDubilan</returns>
    Public Shared Function GetLastDateBFM() As Dictionary(Of Integer, Date)

        ' Returns one entry per Etab_Id across the whole TSC_Bfm table, without the authorisation
        ' filter used by the other overload. Returns Nothing, not an empty dictionary, when the
        ' query fails.
        Dim req As String = "SELECT MAX(Bfm_Date) As Date, Etab_Id  "
        req += "FROM TSC_Bfm "
        req += " GROUP BY Etab_Id"
        Dim ds As New DataSet
        Dim dic As Dictionary(Of Integer, Date)
        If Not BDD.ExecuteSelect(req, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        Else
            dic = New Dictionary(Of Integer, Date)
            Dim row As DataRow
            For Each row In ds.Tables(0).Rows
                ' GROUP BY gives each Etab_Id only once, so Add does not meet a key it already
                ' holds.
                dic.Add(row("Etab_Id"), row("Date"))
            Next
        End If
        Return dic
    End Function

    Public Shared Function GetLibAppli(ByVal CptAffect As CompteAffecte) As String

        Dim Appli_Id As Appli
        ' Resolves the account to an application first. Appli.Indefini yields "" instead of
        ' indexing ListAppli.
        Appli_Id = GetCompteAffectAppli(CptAffect)
        If Appli_Id <> Appli.Indefini Then
            Return ListAppli(Appli_Id).Appli_Lib
        Else
            Return ""
        End If


    End Function

    ''' <summary>
    ''' Lookup-or-create by exact label. It returns the existing id, or, when bAjoutSiNonTrouve is
    ''' True, a newly reserved id inserted with a null LieuCompens_CP. Returns -1 on any database
    ''' failure, or when the label is absent and adding is disabled.
    ''' </summary>
    Public Shared Function GetLieuCompensId(ByVal LieuCompens_Lib As String, Optional ByVal bAjoutSiNonTrouve As Boolean = True) As Integer

        Dim ds As DataSet = Nothing
        Dim req As String = String.Empty

        req = " SELECT LieuCompens_Id "
        req += " FROM TSC_LieuCompens "
        req += " WHERE LieuCompens_Lib = " & Convert.ToTxtBDD(LieuCompens_Lib)
        If Not BDD.ExecuteSelect(req, "LieuCompens", ds, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return -1
        End If
        ' If several rows share the label, the first returned row's id is used.
        If ds.Tables(0).Rows.Count > 0 Then Return ds.Tables(0).Rows(0).Item("LieuCompens_Id")

        If bAjoutSiNonTrouve Then
            ' Lieu inexistant, on le créé
            If Not BDD.ExecuteSelect("SELECT NextId('TSC_LieuCompens')", "LieuCompens_Id", ds, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return -1
            End If
            Dim LieuCompens_Id As Integer = ds.Tables("LieuCompens_Id").Rows(0).Item(0)
            req = "  INSERT INTO TSC_LieuCompens (LieuCompens_Id, LieuCompens_Lib, LieuCompens_CP) "
            req += " VALUES ("
            ' The id is reserved through NextId before the insert, so the value returned is the
            ' one actually written.
            req += LieuCompens_Id & ", "
            req += Convert.ToTxtBDD(LieuCompens_Lib) & ", "
            req += "Null "
            req += " )"
            If Not BDD.ExecuteInsert(req, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Return -1
            End If
            Return LieuCompens_Id
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Retourne la liste des usages ayant une aide
    ''' </summary>
    ''' <param name="_Hote_Id">Code de l'hote</param>
    ''' <returns>Liste des usages</returns>
    Public Shared Function GetListeUsageAvecAide(ByVal _Hote_Id As Integer) As String

        ' Lists each distinct Aide_Usage of the host's aids, unquoted and comma-separated, for
        ' example "1,3". Returns "" when there are none or the query fails.
        Dim req As String
        Dim ds As DataSet
        Dim row As DataRow
        Dim sListe As String = String.Empty

        req = "SELECT Aide_Usage "
        req += "FROM AID_HoteAide "
        req += "INNER JOIN AID_Aide ON AID_HoteAide.Aide_Id = AID_Aide.Aide_Id "
        req += "WHERE Hote_Id = " & _Hote_Id & " "
        req += "GROUP BY Aide_Usage "

        ds = New DataSet
        If Not BDD.ExecuteSelect(req, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return String.Empty
        Else
            For Each row In ds.Tables(0).Rows
                If sListe <> "" Then
                    sListe += ","
                End If
                sListe += row("Aide_Usage")
            Next
        End If

        Return sListe

    End Function

    ''' <summary>
    ''' Maps an application to its hard-coded list of account codes as text, for example Appli.Self
    ''' gives "10,12,11,13". Bail and GestClef have a single code, and any other application gives
    ''' "0".
    ''' </summary>
    Public Shared Function GetListCompteAffect(ByVal Appli_Id As Appli) As String

        Select Case Appli_Id

            Case Appli.Self, Appli.AccesSelf
                ' The & operator converts each Integer to text, and the codes keep the written
                ' order 10,12,11,13 rather than a sorted one.
                Return 10 & "," & 12 & "," _
                         & 11 & "," & 13

            Case Appli.Cafeteria, Appli.AccesCafet ' Cafeteria
                Return 20 & "," & 22 & "," _
                         & 21 & "," & 23

            Case Appli.Photocopie ' Photocopie
                Return 30 & "," & 32 & "," _
                         & 31 & "," & 33

            Case Appli.Acces ' Acces
                Return 50 & "," & 52 & "," _
                         & 51 & "," & 53

            Case Appli.Bail
                Return CStr(60)

            Case Appli.GestClef
                Return CStr(70)

            Case Appli.ArticleAVendre
                Return 80 & "," & 82 & "," _
                          & 81 & "," & 83

            Case Else
                Return "0"

        End Select

    End Function

    ''' <summary>
    ''' Only four anomalies are mapped. Any other value leaves the Select without a Return, so the
    ''' function yields Majoration's zero value.
    ''' </summary>
    Public Shared Function GetMajoration(ByVal _Anomalie As Anomalie) As Majoration

        Select Case _Anomalie

            Case Anomalie.Repas_non_prevu
                Return Majoration.Repas_non_prevu

            Case Anomalie.Repas_non_reserve
                Return Majoration.Repas_non_reserve

            Case Anomalie.Passage_multiple
                Return Majoration.Passage_multiple_non_autorise

            Case Anomalie.Carte_oubliee
                Return Majoration.Carte_oubliee

        End Select

    End Function

    ''' <summary>
    ''' With Pourcentage, MntMajoration is a rate in hundredths of a percent applied to MntInitial.
    ''' Any other type returns MntMajoration as a fixed amount.
    ''' </summary>
    Public Shared Function CalculMajoration(ByVal MntInitial As Integer, ByVal MntMajoration As Integer, ByVal TypeMajoration As MajorationType) As Integer

        If TypeMajoration = MajorationType.Pourcentage Then
            ' "/" produces a Double, and assigning it to Integer rounds half to even. Example: 450
            ' * 1500 / 10000 = 67.5, which becomes 68. The product is computed in Integer first,
            ' so it must stay within Integer range.
            Dim Montant As Integer = MntInitial * MntMajoration / 10000 ' divison par 10000 = 10000 car 1/100 centime
            Return Montant
        Else
            Return MntMajoration
        End If

    End Function

    Public Shared Function GetModeLib(ByVal Hote_Mode As Mode) As String

        ' The resource keys "0", "1" and "2" are the only ones read. Any other mode returns the
        ' literal French text below instead of a resource.
        Dim rm As New Resources.ResourceManager("VELRELIA.Ressources.Mode", GetType(VELRELIA.Ressources.Ressources).Assembly)

        Select Case Hote_Mode
            Case Mode.Argent
                Return rm.GetString(CStr(0))
            Case Mode.Forfait
                Return rm.GetString(CStr(1))
            Case Mode.ForfaitModule
                Return rm.GetString(CStr(2))
            Case Else
                Return "Mode inconnu"
        End Select

    End Function

    ''' <summary>
    ''' Sums the surcharges linked to the host whose anomaly is flagged in the _Anomalie bit field
    ''' and which have not already been journaled for this usage, host and day. The price of the
    ''' meal is the base of each percentage. A failed first query returns 0.
    ''' </summary>
    Public Shared Function GetMontantMajorations(ByVal _Hote_Id As Integer, _
                                                 ByVal _Usage As Usage, _
                                                 ByVal _Prix_Repas As Integer, _
                                                 ByVal _Date_Passage As Date, _
                                                 ByVal _Anomalie As Long) As Integer

        Dim Montant As Integer = 0
        Dim req As String
        Dim ds As New DataSet, RowMajoration As DataRow
        Dim Appli_Id As Integer

        ' No anomaly bit set means no surcharge, so the database is not queried.
        If _Anomalie = 0 Then Return 0

        req = "SELECT TSC_Majoration.* "
        req += " FROM TSC_HoteMajoration "
        req += " LEFT JOIN TSC_Majoration ON TSC_HoteMajoration.Majoration_Id = TSC_Majoration.Majoration_Id"
        req += " WHERE Hote_Id = " & _Hote_Id
        If Not BDD.ExecuteSelect(req, "Majoration", ds) Then Return 0

        If ds.Tables(0).Rows.Count > 0 Then
            For Each RowMajoration In ds.Tables(0).Rows
                ' Majoration_Objet serves both to derive the anomaly tested below and as the
                ' Journal_Majoration value searched for.
                Appli_Id = RowMajoration("Majoration_Objet")
                Dim Anom As Anomalie = GetAnomalie(Appli_Id)
                ' The row counts only when Convert.IsBitTrue accepts _Anomalie against this row's
                ' anomaly.
                If Convert.IsBitTrue(_Anomalie, Anom) Then
                    req = "SELECT Journal_Id FROM TSC_Journal "
                    req += " WHERE Journal_Usage = " & _Usage
                    req += " AND Journal_Acte = " & 1014
                    req += " AND Hote_Id = " & _Hote_Id
                    req += " AND Journal_Majoration = " & Appli_Id
                    ' The ::Date casts compare calendar days only, so a journal entry at any time
                    ' on the passage day matches.
                    req += " AND Journal_Date_Heure_Action::Date = " & Convert.ToDateBDD(_Date_Passage.ToString) & "::Date"
                    Dim dsMajo As New DataSet
                    ' Returning Nothing from an Integer function yields 0, which discards any
                    ' amount already summed.
                    If Not BDD.ExecuteSelect(req, "ExisteMajo", dsMajo) Then Return Nothing
                    ' A surcharge already journaled with act 1014 on that day is not charged
                    ' again.
                    If dsMajo.Tables(0).Rows.Count = 0 Then
                        Montant += CalculMajoration(_Prix_Repas, RowMajoration("Majoration_Montant"), RowMajoration("Majoration_Type"))
                    End If
                End If
            Next
        End If

        Return Montant

    End Function

    ''' <summary>
    ''' Returns the largest Appli_Nb_Bornes_Used among the applications listed in the ValueList.
    ''' Items whose DataValue is 0 are skipped, and an empty list gives 0.
    ''' </summary>
    Public Shared Function GetNbBorneMax(ByVal _lstAppli As Infragistics.Win.ValueList) As Integer

        Dim Appli_Id As Integer
        Dim i As Integer
        Dim NbBorne As Integer
        Dim NbBorneMax As Integer = 0

        For i = 0 To _lstAppli.ValueListItems.Count - 1
            Appli_Id = _lstAppli.ValueListItems(i).DataValue
            If Appli_Id <> 0 Then
                NbBorne = ListAppli(Appli_Id).Appli_Nb_Bornes_Used
                If NbBorne > NbBorneMax Then NbBorneMax = NbBorne
            End If
        Next

        Return NbBorneMax

    End Function

    Public Shared Function GetNbDivision(ByVal _Etab_Id As Integer) As Integer

        Dim req As String
        Dim ds As DataSet

        'Récupération du nombre de division de l'établissement
        req = "SELECT COUNT(Division_Id) AS NbDiv "
        req += "FROM TSF_Division "
        ' Unlike GetLastDateBFM, the test here is "<> 0", so a negative id filters on that id
        ' instead of the authorised list.
        If _Etab_Id <> 0 Then
            req += "WHERE Etab_Id = " & _Etab_Id & " "
        Else
            req += "WHERE Etab_Id IN (" & Autorisation.GetListEtab & ") "
        End If
        ' The WHERE clause above is always present, so AND can be appended directly. Outgoing
        ' divisions are excluded unless the setting bVisuDivisionSortante is True, and it defaults
        ' to False.
        If Not ConfigTS.Value("bVisuDivisionSortante", False) Then
            req += "AND Division_Sortante = False "
        End If
        ds = New DataSet
        If Not BDD.ExecuteSelect(req, "NbDiv", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        Return ds.Tables(0).Rows(0).Item("NbDiv")

    End Function

    ''' <summary>
    ''' Reserves the next id of a table through the NextId database function. By default a failure
    ''' throws with BDD's message. When the flag is False, a message box is shown instead and -1 is
    ''' returned.
    ''' </summary>
    Public Shared Function GetNextIdTable(ByVal sTableName As String, Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Integer

        Dim req As String
        Dim ds As DataSet

        req = "SELECT NextId(" & Convert.ToTxtBDD(sTableName) & ") "
        ds = New DataSet
        If Not BDD.ExecuteSelect(req, "NextIdTable", ds, False) Then
            If bThrowExceptionAuLieuDeMessageBox Then
                Throw New Exception(BDD.ErrorMessage)
            Else
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return -1
        Else
            Return ds.Tables("NextIdTable").Rows(0).Item(0)
        End If

    End Function

    Public Shared Function GetNextJourEcole(ByVal _Etab_Id As Integer, _
                                            ByVal _DateJour As Date, _
                                            ByVal _Jour As AujourdhuiDemain) As Date

        Select Case _Jour

            Case AujourdhuiDemain.Aujourdhui
                ' An Integer literal selects the counting overload, because converting Integer to
                ' the enum is narrowing and so that overload is not a candidate. Values outside
                ' the three cases return Date's default value.
                Return GetNextJourEcole(_Etab_Id, _DateJour, 0)

            Case AujourdhuiDemain.Demain
                Return GetNextJourEcole(_Etab_Id, _DateJour, 1)

            Case AujourdhuiDemain.ApresDemain
                Return GetNextJourEcole(_Etab_Id, _DateJour, 2)

        End Select

    End Function

    ''' <summary>
    ''' Drops the time part, then advances one day at a time and counts only the days IsJourEcole
    ''' accepts, until _NbJours such days are reached. 0 returns the given date unchanged even if it
    ''' is not a school day. Example: Friday with 1, when IsJourEcole rejects the weekend, gives the
    ''' next Monday.
    ''' </summary>
    Public Shared Function GetNextJourEcole(ByVal _Etab_Id As Integer, _
                                            ByVal _DateJour As Date, _
                                            ByVal _NbJours As Integer) As Date

        Dim JourEcole As Integer = 0
        Dim Jour As New Date(_DateJour.Year, _DateJour.Month, _DateJour.Day)

        While JourEcole < _NbJours
            Jour = Jour.AddDays(1)
            If IsJourEcole(_Etab_Id, Jour) Then
                JourEcole += 1
            End If
        End While

        Return Jour

    End Function

    Public Shared Function GetNomPrenomDetenteurCarte(ByVal Hote_Carte As Integer) As String

        'retourne le detenteur de la carte
        Dim ds As DataSet = Nothing
        Dim req As String = String.Empty

        ' Returns "NAME Firstname" for the card holder. The first row is used if several hosts
        ' share the card, and "" is returned when none match or the query fails.
        req = " SELECT (Hote_Elenom || ' ' || Hote_Elepre) AS NomPrenom "
        req += " FROM TSF_Hote "
        req += " WHERE Hote_Carte = " & Hote_Carte
        If Not BDD.ExecuteSelect(req, "Detenteur", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return ""
        End If
        If ds.Tables(0).Rows.Count > 0 Then Return ds.Tables(0).Rows(0).Item("NomPrenom")
        Return ""

    End Function

    ''' <summary>
    ''' Fills the regime's default mode and self tariff through the ByRef arguments. Both are -1
    ''' when the regime is not found exactly once or its default mode is null. A null tariff with a
    ''' set mode becomes 0. Returns False only when the query fails, and in that case the ByRef
    ''' values are left untouched.
    ''' </summary>
    Public Shared Function GetModeTarifParDefautSelonRegime(ByVal Regime_Id As Integer, _
                                                            ByRef ModeDefault As Integer, _
                                                            ByRef TarifSelfDefault As Integer) As Boolean


        Dim req As String
        req = "SELECT Regime_Defaut_Mode, Regime_Defaut_Tarif_Self "
        req += "FROM TSF_Regime "
        req += "WHERE Regime_Id = " & Regime_Id

        Dim dsTemp As New DataSet
        If Not BDD.ExecuteSelect(req, "ModeTarifSelonRegime", dsTemp) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        If dsTemp.Tables("ModeTarifSelonRegime").Rows.Count = 1 Then
            Dim row As DataRow = dsTemp.Tables("ModeTarifSelonRegime").Rows(0)
            If IsDBNull(row("Regime_Defaut_Mode")) Then
                ModeDefault = -1
                TarifSelfDefault = -1
            Else
                ModeDefault = row("Regime_Defaut_Mode")
                TarifSelfDefault = Convert.SiDbNull(row("Regime_Defaut_Tarif_Self"), Convert.RetourDbNull.Zero)
            End If
        Else
            ModeDefault = -1
            TarifSelfDefault = -1
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the regime id for an exact label and creates the regime when it is missing. With
    ''' Connect, the connection and transaction are opened here, and they are committed and
    ''' closed before the function returns.
    ''' </summary>
    Public Shared Function GetRegimeId(ByVal Regime_Lib As String, Optional ByVal Connect As Boolean = False) As Integer

        Dim ds As DataSet = Nothing
        Dim req As String = String.Empty
        Dim Regime_Id As Integer

        ' With Connect, this call owns the connection and transaction. Every exit after this point
        ' commits, rolls back or returns -1.
        If Connect Then
            'open connexion
            If Not BDD.Open Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If
            'start transaction
            If Not BDD.BeginTransaction(False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' The connection is closed here because no transaction was started.
                BDD.Close()
                Return -1
            End If
        End If

        ' The label is cut to 30 characters before the lookup and the insert.
        If Regime_Lib.Length > 30 Then Regime_Lib = Regime_Lib.Substring(0, 30)
        req = " SELECT Regime_Id, Regime_Lib "
        req += " FROM TSF_Regime "
        req += " WHERE Regime_Lib = " & Convert.ToTxtBDD(Regime_Lib)
        ' A failed lookup is logged and falls through to the rollback at the end.
        If Not BDD.ExecuteSelect(req, "Regime", ds, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Variables.Trace.AddToLogFile("GetRegimeId1 - " & req)
        Else
            ' 3- on recupere le Regime_Id si trouvé
            If ds.Tables(0).Rows.Count > 0 Then
                Regime_Id = ds.Tables(0).Rows(0).Item("regime_Id")
                If Connect Then
                    'commit transaction
                    If Not BDD.CommitTransaction(False) Then
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return -1
                    End If
                    'close connexion
                    If Not BDD.Close Then
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return -1
                    End If
                End If
                Return Regime_Id
            End If
            ' 4- Regime inexistant, on le créé et on recupere son Regime_Id
            If Not BDD.ExecuteSelect("SELECT NextId('TSF_Regime')", "Regime_Id", ds, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                Variables.Trace.AddToLogFile("GetRegimeId2")
            Else
                Regime_Id = ds.Tables("Regime_Id").Rows(0).Item(0)
                req = " INSERT INTO TSF_Regime (Regime_Id, Regime_Lib "
                req += "  ) VALUES ("
                req += Regime_Id & ","
                req += Convert.ToTxtBDD(Regime_Lib) & ")"
                ' The insert uses the label already cut to 30 characters, so a later lookup with
                ' the same long label finds this row.
                If Not BDD.ExecuteInsert(req, False) Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Variables.Trace.AddToLogFile("InsertRegime - " & req)
                Else
                    If Connect Then
                        'commit transaction
                        If Not BDD.CommitTransaction(False) Then
                            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return -1
                        End If
                        'close connexion
                        If Not BDD.Close Then
                            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            Return -1
                        End If
                    End If
                    Return Regime_Id
                End If
            End If
        End If

        ' Reached after any failed select or insert. Failed commits or closes return -1 earlier
        ' without a rollback. Without Connect, the transaction state is left to the caller.
        If Connect Then
            BDD.RollbackTransaction(False)
            BDD.Close()
        End If
        Return -1

    End Function

    Public Shared Function GetRegimeLib(ByVal Regime_Id As Integer) As String

        Dim ds As New DataSet
        Dim Req As String

        Req = "  SELECT Regime_Lib "
        Req += " FROM TSF_Regime "
        Req += " WHERE Regime_Id = " & Regime_Id
        If Not BDD.ExecuteSelect(Req, "Regime_Lib", ds) Then
            ' A failed query throws with the regime id and BDD's message rather than returning a
            ' sentinel.
            Throw New Exception("Erreur dans GetRegimeLib pour le Regime_Id = " & Regime_Id & Chr(13) & Chr(10) & "Détail:" & BDD.ErrorMessage)
        End If

        ' An unknown id yields no row, so Rows(0) raises an exception.
        GetRegimeLib = ds.Tables("Regime_Lib").Rows(0).Item("Regime_Lib")

    End Function

    Public Shared Sub GetTarif(ByVal _Hote_Id As Integer, _
                               ByVal _Appli_Id As Appli, _
                               ByVal _Usage As Usage, _
                               ByVal _Num_Borne As Integer, _
                               ByRef _Prix_Montant As Integer)

        ' The tarif number and label are kept in locals, so this overload gives its caller only
        ' the price.
        Dim _Tarif_Num_Tarif As Integer = -1
        Dim _Tarif_Lib As String = ""

        GetTarif(_Hote_Id, _Appli_Id, _Usage, _Num_Borne, _Tarif_Num_Tarif, _Tarif_Lib, _Prix_Montant)

    End Sub

    Public Shared Sub GetTarif(ByVal _Hote_Id As Integer, _
                               ByVal _Appli_Id As Appli, _
                               ByVal _Usage As Usage, _
                               ByVal _Num_Borne As Integer, _
                               ByRef _Tarif_Num_Tarif As Integer, _
                               ByRef _Tarif_Lib As String, _
                               ByRef _Prix_Montant As Integer)

        ' The application number goes to a local initialised to -1, so the caller never sees what
        ' the longer overload writes there.
        Dim _Prix_Num_Appli As Integer = -1

        GetTarif(_Hote_Id, _Appli_Id, _Usage, _Num_Borne, _Tarif_Num_Tarif, _Tarif_Lib, _Prix_Montant, _Prix_Num_Appli)

    End Sub

End Class
