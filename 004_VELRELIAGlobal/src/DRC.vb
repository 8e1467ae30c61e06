' Holds shared database helpers for creances and their constats, blocking and period closure, all
' run as SQL through the shared BDD object. Errors are shown in the shared message box, and
' callers get a False, True, Nothing or error result. Four configuration flags are read lazily
' from DRC_Config: the first getter to find bConfigLoaded unset calls ChargerConfigGlobale.
' DebloquerCreance can either own its connection and transaction or join the caller's, depending
' on its flag. ReequilibrerCreance chains account lookup, balance fetch, transfers and avance
' recalculation, and stops at the first step that fails.
Imports System.IO
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinEditors
Imports Infragistics.Win.UltraWinTabControl
Imports Infragistics.Win.UltraWinToolbars
Imports VELRELIA.Global.DateTime
Imports VELRELIA.Global.DateTime.Backup
Imports VELRELIA.Global.Graphisme.ColorExtensions
Imports VELRELIA.Global.Ressources
Imports Infragistics.Win.UltraWinMaskedEdit
Imports VELRELIA.Message
Imports VELRELIA.Global.Protocole
Imports VELRELIA.Global.Graphisme
Imports VELRELIA.Global.Config
Imports VELRELIA.Conversion.Convert
Imports VELRELIA.Conversion.Convert.RetourDbNull

Partial Public Class DRC
    ''' <summary>
    ''' Set only by ChargerConfigGlobale, after a successful read or after falling back to defaults,
    ''' so the table is queried at most once per process unless ChargerConfigGlobale is called
    ''' again.
    ''' </summary>
    Private Shared bConfigLoaded As Boolean = False
    Private Shared _bBourseAvantRP As Boolean
    Private Shared _bUseSubventionTaux As Boolean
    Private Shared _bUseSubventionVar As Boolean
    Private Shared _bUseForfaitBareme As Boolean
    ''' <summary>
    ''' A single shared instance used for every error report in this class.
    ''' </summary>
    Private Shared msgBox As New Message.MessageBox

#Region "Properties"

    Public Shared Property Config_bBourseAvantRP() As Boolean
        Get
            ' Each getter triggers the same one-time load, so whichever configuration property is
            ' read first fills all four backing fields.
            If Not bConfigLoaded Then ChargerConfigGlobale()
            Return _bBourseAvantRP
        End Get
        Set(ByVal Value As Boolean)
            _bBourseAvantRP = Value
        End Set
    End Property
    Public Shared Property Config_bUseSubventionTaux() As Boolean
        Get
            If Not bConfigLoaded Then ChargerConfigGlobale()
            Return _bUseSubventionTaux
        End Get
        Set(ByVal Value As Boolean)
            _bUseSubventionTaux = Value
        End Set
    End Property
    Public Shared Property Config_bUseSubventionVar() As Boolean
        Get
            If Not bConfigLoaded Then ChargerConfigGlobale()
            Return _bUseSubventionVar
        End Get
        Set(ByVal Value As Boolean)
            _bUseSubventionVar = Value
        End Set
    End Property
    Public Shared Property Config_bUseForfaitBareme() As Boolean
        Get
            If Not bConfigLoaded Then ChargerConfigGlobale()
            Return _bUseForfaitBareme
        End Get
        Set(ByVal Value As Boolean)
            _bUseForfaitBareme = Value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Reads the single row with Config_Id = 1 into the four shared flags. If that row is missing
    ''' or the select fails, it uses fixed defaults: BourseAvantRP and UseSubventionTaux True,
    ''' UseSubventionVar and UseForfaitBareme False.
    ''' </summary>
    Public Shared Sub ChargerConfigGlobale()
        'Chargement de la table
        Dim DtsConfig As New DataSet
        Dim strSQL As String
        'Construction de la requete
        strSQL = "  SELECT Config_Id, Config_BourseAvantRP, Config_UseSubventionTaux, Config_UseSubventionVar, Config_UseForfaitBareme "
        strSQL &= " FROM DRC_Config "
        strSQL &= " WHERE Config_Id = 1 "

        ' On a failed select the error is shown and the DataSet is dropped, so the check below
        ' goes straight to the defaults instead of reading a table that was never filled.
        If Not BDD.ExecuteSelect(strSQL, "Config", DtsConfig) Then
            msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            DtsConfig = Nothing
        End If

        If Not DtsConfig Is Nothing AndAlso DtsConfig.Tables("Config").Rows.Count > 0 Then
            ' The DataRow values are assigned to Boolean fields through implicit conversion, so
            ' these columns must hold values convertible to Boolean.
            _bBourseAvantRP = DtsConfig.Tables(0).Rows(0).Item("Config_BourseAvantRP")
            _bUseSubventionTaux = DtsConfig.Tables(0).Rows(0).Item("Config_UseSubventionTaux")
            _bUseSubventionVar = DtsConfig.Tables(0).Rows(0).Item("Config_UseSubventionVar")
            _bUseForfaitBareme = DtsConfig.Tables(0).Rows(0).Item("Config_UseForfaitBareme")
        Else
            _bBourseAvantRP = True
            _bUseSubventionTaux = True
            _bUseSubventionVar = False
            _bUseForfaitBareme = False
        End If

        ' Marked as loaded even when the defaults were used, so a failed read is not retried by
        ' later getters.
        bConfigLoaded = True
    End Sub

    ''' <summary>
    ''' Adds the missing (Constat_Id, Creance_Id) links to DRC_ConstatCreance and returns False
    ''' after showing the error if the insert fails. Each source table names a constat by number,
    ''' and that number is resolved to a Constat_Id by also matching the creance's Periode_Id and
    ''' Etab_Id, so equal numbers in other periods or establishments do not link.
    ''' </summary>
    Public Shared Function CorrigerDRCConstatCreance() As Boolean
        Dim strSQL As String

        strSQL = "  INSERT INTO DRC_ConstatCreance "
        strSQL &= " SELECT DISTINCT Constat_Id, Creance_Id"
        strSQL &= " FROM"
        strSQL &= " ("
        ' First source: the constat number stored on the creance itself.
        strSQL &= "   SELECT DISTINCT DRC_Constat.Constat_Id, DRC_Creance.Creance_Id"
        strSQL &= "   FROM DRC_Creance "
        strSQL &= "     INNER JOIN DRC_Constat ON (DRC_Constat.Constat_Num = DRC_Creance.Creance_Constat                   AND DRC_Constat.Periode_Id = DRC_Creance.Periode_Id AND DRC_Constat.Etab_Id = DRC_Creance.Etab_Id)"

        strSQL &= "   UNION"

        ' The remaining sources reach the creance through its rappels, subvention and bourse
        ' attributions, RMVar rows and sous-creances, each carrying its own constat number column.
        strSQL &= "   SELECT DISTINCT DRC_Constat.Constat_Id, DRC_Creance.Creance_Id"
        strSQL &= "   FROM DRC_Rappel"
        strSQL &= "     INNER JOIN DRC_Creance ON  DRC_Creance.Creance_Id  = DRC_Rappel.Creance_Id"
        strSQL &= "     INNER JOIN DRC_Constat ON (DRC_Constat.Constat_Num = DRC_Rappel.Rappel_Constat                     AND DRC_Constat.Periode_Id = DRC_Creance.Periode_Id AND DRC_Constat.Etab_Id = DRC_Creance.Etab_Id)"

        strSQL &= "   UNION"

        strSQL &= "   SELECT DISTINCT DRC_Constat.Constat_Id, DRC_Creance.Creance_Id"
        strSQL &= "   FROM DRC_SubventionAttrib"
        strSQL &= "     INNER JOIN DRC_Creance ON  DRC_Creance.Creance_Id  = DRC_SubventionAttrib.Creance_Id"
        strSQL &= "     INNER JOIN DRC_Constat ON (DRC_Constat.Constat_Num = DRC_SubventionAttrib.SubventionAttrib_Constat AND DRC_Constat.Periode_Id = DRC_Creance.Periode_Id AND DRC_Constat.Etab_Id = DRC_Creance.Etab_Id)"

        strSQL &= "   UNION"

        strSQL &= "   SELECT DISTINCT DRC_Constat.Constat_Id, DRC_Creance.Creance_Id"
        strSQL &= "   FROM DRC_BourseAttrib"
        strSQL &= "     INNER JOIN DRC_Creance ON  DRC_Creance.Creance_Id  = DRC_BourseAttrib.Creance_Id"
        strSQL &= "     INNER JOIN DRC_Constat ON (DRC_Constat.Constat_Num = DRC_BourseAttrib.BourseAttrib_Constat         AND DRC_Constat.Periode_Id = DRC_Creance.Periode_Id AND DRC_Constat.Etab_Id = DRC_Creance.Etab_Id)"

        strSQL &= "   UNION"

        strSQL &= "   SELECT DISTINCT DRC_Constat.Constat_Id, DRC_Creance.Creance_Id"
        strSQL &= "   FROM DRC_RMVar"
        strSQL &= "     INNER JOIN DRC_Creance ON  DRC_Creance.Creance_Id  = DRC_RMVar.Creance_Id"
        strSQL &= "     INNER JOIN DRC_Constat ON (DRC_Constat.Constat_Num = DRC_RMVar.RMVar_Constat                       AND DRC_Constat.Periode_Id = DRC_Creance.Periode_Id AND DRC_Constat.Etab_Id = DRC_Creance.Etab_Id)"

        strSQL &= "   UNION"

        strSQL &= "   SELECT DISTINCT DRC_Constat.Constat_Id, DRC_Creance.Creance_Id"
        strSQL &= "   FROM DRC_SousCreance"
        strSQL &= "     INNER JOIN DRC_Creance ON  DRC_Creance.Creance_Id  = DRC_SousCreance.Creance_Id"
        strSQL &= "     INNER JOIN DRC_Constat ON (DRC_Constat.Constat_Num = DRC_SousCreance.SousCreance_Constat           AND DRC_Constat.Periode_Id = DRC_Creance.Periode_Id AND DRC_Constat.Etab_Id = DRC_Creance.Etab_Id)"

        strSQL &= "   UNION"

        ' RO rows have no direct Creance_Id, so they go through DRC_SousCreance to find the
        ' creance and its period and establishment.
        strSQL &= "   SELECT DISTINCT DRC_Constat.Constat_Id, DRC_Creance.Creance_Id"
        strSQL &= "   FROM DRC_RO"
        strSQL &= "     INNER JOIN DRC_SousCreance ON  DRC_SousCreance.SousCreance_Id  = DRC_RO.SousCreance_Id"
        strSQL &= "     INNER JOIN DRC_Creance ON  DRC_Creance.Creance_Id  = DRC_SousCreance.Creance_Id"
        strSQL &= "     INNER JOIN DRC_Constat ON (DRC_Constat.Constat_Num = DRC_RO.RO_Constat                             AND DRC_Constat.Periode_Id = DRC_Creance.Periode_Id AND DRC_Constat.Etab_Id = DRC_Creance.Etab_Id)"
        strSQL &= "   ORDER BY Constat_Id, Creance_Id"
        strSQL &= " ) MaTable"
        ' UNION already removes duplicate pairs across sources, and this row-value NOT IN skips
        ' pairs already stored, so running the method again inserts nothing new.
        strSQL &= " WHERE (MaTable.Constat_Id, MaTable.Creance_Id) NOT IN (SELECT CC.Constat_Id, CC.Creance_Id FROM DRC_ConstatCreance AS CC) "

        If Not BDD.ExecuteInsert(strSQL, False) Then
            msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Recomputes the stored totals of every constat from the XML snapshot kept in its
    ''' Constat_Duplicata column. It returns False at the first failed select or update, leaving
    ''' later constats untouched.
    ''' </summary>
    Public Shared Function ActualiserTotauxDRCConstat() As Boolean
        Dim strSQL As String = ""
        Dim dtsConstat As New DataSet

        'Récupérer les constats
        strSQL = "  SELECT Constat_Id, Constat_Duplicata "
        strSQL &= " FROM DRC_Constat "
        If Not BDD.ExecuteSelect(strSQL, "Constatations", dtsConstat, False) Then
            msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Dim DtsTraitement As New DataSet

        ' Each duplicata must hold XML with a TotauxBordereauConstat table that has at least one
        ' row, because only Rows(0) is read.
        For Each row As DataRow In dtsConstat.Tables.Item("Constatations").Rows
            ' A fresh DataSet per constat keeps ReadXml from merging tables and rows left over
            ' from the previous constat's snapshot.
            DtsTraitement = New DataSet

            'Instanciation du StringReader
            Dim srdDataSet As New StringReader(CType(row.Item("Constat_duplicata"), String))
            'Lecture du StringReader et remplissage du DataSet
            DtsTraitement.ReadXml(srdDataSet, XmlReadMode.Auto)

            strSQL = "  UPDATE DRC_Constat "
            strSQL &= " SET "
            ' Each snapshot amount goes through AmountToInteger before it is concatenated into the
            ' UPDATE.
            strSQL &= "   Constat_Total_Forfait        = " & AmountToInteger(DtsTraitement.Tables.Item("TotauxBordereauConstat").Rows(0).Item("Total_Mnt_Forfait"))
            strSQL &= " , Constat_Total_RO             = " & AmountToInteger(DtsTraitement.Tables.Item("TotauxBordereauConstat").Rows(0).Item("Total_Mnt_RO"))
            strSQL &= " , Constat_Total_Bourse         = " & AmountToInteger(DtsTraitement.Tables.Item("TotauxBordereauConstat").Rows(0).Item("Total_Mnt_Bourse_Eleve"))
            strSQL &= " , Constat_Total_Aide_Avant_RP  = " & AmountToInteger(DtsTraitement.Tables.Item("TotauxBordereauConstat").Rows(0).Item("Total_SubventionAttrib_Mnt_Avant"))
            strSQL &= " , Constat_Total_RP             = " & AmountToInteger(DtsTraitement.Tables.Item("TotauxBordereauConstat").Rows(0).Item("Total_Mnt_RP"))
            strSQL &= " , Constat_Total_Aide_Apres_RP  = " & AmountToInteger(DtsTraitement.Tables.Item("TotauxBordereauConstat").Rows(0).Item("Total_SubventionAttrib_Mnt_Apres"))
            strSQL &= " , Constat_Total_A_Verser       = " & AmountToInteger(DtsTraitement.Tables.Item("TotauxBordereauConstat").Rows(0).Item("Total_A_Verser"))
            strSQL &= " , Constat_Total_Du_Par         = " & AmountToInteger(DtsTraitement.Tables.Item("TotauxBordereauConstat").Rows(0).Item("Total_Du_Par"))
            ' The non-deductible total has no source in the snapshot and is always reset to 0.
            strSQL &= " , Constat_Total_Non_Deductible = 0 "
            strSQL &= " WHERE Constat_Id = " & row.Item("Constat_Id")

            If Not BDD.ExecuteUpdate(strSQL, False) Then
                msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Next

        Return True
    End Function

    ''' <summary>
    ''' Blocks the creances whose ids appear in lstCreance_Id. The list must be a comma-separated id
    ''' list, ready to go inside the IN clause. Returns whatever BloquerCreance returns.
    ''' </summary>
    Public Shared Function GererBlocageCreances(ByVal lstCreance_Id As String, ByVal Detail As String, Optional ByVal Connect As Boolean = True) As Integer
        Return BloquerCreance(" DRC_Creance.Creance_Id IN (" & lstCreance_Id & ") ", Detail, Connect)
    End Function

    ''' <summary>
    ''' Blocks every creance of a period and/or establishment. Passing 0 or a negative value for
    ''' either argument drops that filter.
    ''' </summary>
    Public Shared Function GererBlocageCreances(ByVal Periode_Id As Integer, ByVal Etab_Id As Integer, ByVal Detail As String, Optional ByVal Connect As Boolean = True) As Integer
        ' Starting from " True " lets each optional filter be appended with AND. For example,
        ' Periode_Id = 5 and Etab_Id = 0 give " True  AND DRC_Creance.Periode_Id = 5 ". With both
        ' at 0 or below, the condition matches every creance.
        Dim strWhere As String = " True "

        If Periode_Id > 0 Then
            strWhere &= " AND DRC_Creance.Periode_Id = " & Periode_Id & " "
        End If
        If Etab_Id > 0 Then
            strWhere &= " AND DRC_Creance.Etab_Id = " & Etab_Id & " "
        End If
        Return BloquerCreance(strWhere, Detail, Connect)

    End Function

    ''' <summary>
    ''' Blocks one creance chosen by id.
    ''' </summary>
    Public Shared Function GererBlocage1Creance(ByVal Creance_Id As Integer, ByVal Detail As String, Optional ByVal bConnect As Boolean = True) As Integer
        Return BloquerCreance(" DRC_Creance.Creance_Id = " & Creance_Id & " ", Detail, bConnect)

    End Function
    ''' <summary>
    ''' Blocks the creances of one host in one period, which may be more than one row.
    ''' </summary>
    Public Shared Function GererBlocage1Creance(ByVal Hote_Id As Integer, ByVal Periode_Id As Integer, ByVal Detail As String, Optional ByVal bConnect As Boolean = True) As Integer
        Return BloquerCreance(" DRC_Creance.Hote_Id = " & Hote_Id & " AND DRC_Creance.Periode_Id = " & Periode_Id & " ", Detail, bConnect)
    End Function

    ''' <summary>
    ''' Removes a blocage: it clears BlocageCreance_Id on every creance that uses it, then deletes
    ''' the DRC_BlocageCreance row. With bConnect True, the method opens the connection and wraps
    ''' both statements in its own transaction. With bConnect False, it runs them on the caller's
    ''' connection and leaves commit and close to the caller.
    ''' </summary>
    Public Shared Function DebloquerCreance(ByVal BlocageCreance_Id As Integer, Optional ByVal bConnect As Boolean = True) As Boolean
        Dim bRetVal As Boolean = False
        ' True only while this method has a transaction open and not yet committed. This is what
        ' makes the ErrorControl block roll back only on a failure path.
        Dim bTransaction As Boolean = False
        Dim strSQL As String = ""

        If bConnect Then
            If Not BDD.Open() Then
                msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            ' If the transaction cannot start, the connection just opened is closed before
            ' returning, because ErrorControl would skip it with bTransaction still False.
            If Not BDD.BeginTransaction(False) Then
                msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                BDD.Close()
                Return False
            End If
            bTransaction = True
        End If

        'Mettre à jour les créances
        strSQL = "  UPDATE DRC_Creance "
        strSQL &= " SET "
        strSQL &= "   BlocageCreance_Id = Null "
        strSQL &= " WHERE BlocageCreance_Id = " & BlocageCreance_Id
        If Not BDD.ExecuteUpdate(strSQL, False) Then
            msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo ErrorControl
        End If

        'Supprimer le blocage
        strSQL = "  DELETE FROM DRC_BlocageCreance "
        strSQL &= " WHERE BlocageCreance_Id = " & BlocageCreance_Id
        If Not BDD.ExecuteDelete(strSQL, False) Then
            msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            GoTo ErrorControl
        End If

        If bConnect Then
            If Not BDD.CommitTransaction(False) Then
                msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                GoTo ErrorControl
            Else
                ' Cleared right after a successful commit, so a later Close failure jumps to
                ' ErrorControl without attempting a rollback.
                bTransaction = False
            End If
            If Not BDD.Close() Then
                msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                GoTo ErrorControl
            End If
        End If

        bRetVal = True
' Reached both by falling through on success and by GoTo on failure. With bConnect False,
' bTransaction is never set, so only bRetVal decides the result.
ErrorControl:
        If bTransaction Then
            If Not BDD.RollbackTransaction(False) Then
                msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            If Not BDD.Close() Then
                msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If
        Return bRetVal
    End Function

    ''' <summary>
    ''' Tells whether the period is closed for the establishment. With Etab_Id 0, any establishment
    ''' in Autorisation.GetListEtab counts. A failed query is reported and answered True, so callers
    ''' treat the period as closed.
    ''' </summary>
    Public Shared Function IsPeriodeCloturee(ByVal Etab_Id As Integer, ByVal Periode_Id As Integer) As Boolean
        Dim strSQL As String = String.Empty
        Dim DtsPeriode As New DataSet

        'Construction de la requete
        strSQL = "  SELECT * "
        strSQL &= " FROM DRC_Cloture"
        strSQL &= " WHERE Periode_Id = " & Periode_Id
        If Etab_Id <> 0 Then
            strSQL &= "   AND Etab_Id = " & Etab_Id
        Else
            strSQL &= "   AND Etab_Id IN (" & Autorisation.GetListEtab & ") "
        End If

        If Not BDD.ExecuteSelect(strSQL, "PeriodeCloturee", DtsPeriode) Then
            msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return True
        End If

        If Not DtsPeriode Is Nothing AndAlso DtsPeriode.Tables("PeriodeCloturee").Rows.Count > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Tells whether any creance in the comma-separated list belongs to a closed period, matching
    ''' closures on both period and establishment. An empty or whitespace list returns False without
    ''' querying. A failed query returns True.
    ''' </summary>
    Public Shared Function IsPeriodeCloturee(ByVal lstCreanceId As String) As Boolean
        If lstCreanceId.Trim.Length = 0 Then Return False

        Dim strSQL As String = String.Empty
        Dim DtsPeriode As New DataSet

        'Construction de la requete
        strSQL = "  SELECT DRC_Cloture.* "
        strSQL &= " FROM DRC_Cloture "
        strSQL &= "   INNER JOIN DRC_Creance ON (DRC_Creance.Periode_Id = DRC_Cloture.Periode_Id AND DRC_Creance.Etab_Id = DRC_Cloture.Etab_Id) "
        strSQL &= " WHERE Creance_Id IN (" & lstCreanceId & ") "

        If Not BDD.ExecuteSelect(strSQL, "PeriodeCloturee", DtsPeriode) Then
            msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return True
        End If

        If Not DtsPeriode Is Nothing AndAlso DtsPeriode.Tables("PeriodeCloturee").Rows.Count > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Single-creance form of the same check: True if the creance's period and establishment have a
    ''' DRC_Cloture row or if the query fails, False if the creance is not found.
    ''' </summary>
    Public Shared Function IsPeriodeCloturee(ByVal Creance_Id As Integer) As Boolean
        Dim strSQL As String = String.Empty
        Dim DtsPeriode As New DataSet

        'Construction de la requete
        strSQL = "  SELECT DRC_Cloture.* "
        strSQL &= " FROM DRC_Cloture "
        strSQL &= "   INNER JOIN DRC_Creance ON (DRC_Creance.Periode_Id = DRC_Cloture.Periode_Id AND DRC_Creance.Etab_Id = DRC_Cloture.Etab_Id) "
        strSQL &= " WHERE Creance_Id = " & Creance_Id

        If Not BDD.ExecuteSelect(strSQL, "PeriodeCloturee", DtsPeriode) Then
            msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return True
        End If

        If Not DtsPeriode Is Nothing AndAlso DtsPeriode.Tables("PeriodeCloturee").Rows.Count > 0 Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Returns the ids of the host's non-contentious creances in the periods still to come,
    ''' concatenated by GROUP_CONCAT, or an empty string when there are none. With PeriodePrecedente
    ''' left at -1, these are the periods of the current school year whose end date is today or
    ''' later. Otherwise they are the periods of the same school year as PeriodePrecedente that end
    ''' strictly after it.
    ''' </summary>
    Public Shared Function GetCreancesSuivantesDansAnneeScolaire(ByVal Hote_Id As Integer, Optional ByVal PeriodePrecedente As Integer = -1, Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As String
        Dim DtsTmp As New DataSet
        Dim strSQL As String = ""

        ' An aggregate with no GROUP BY returns one row even when nothing matches, with NULL in
        ' ListeCreances. SiDbNull turns that NULL into an empty string.
        strSQL = "  SELECT GROUP_CONCAT(Creance_Id::text) AS ListeCreances"
        strSQL &= " FROM DRC_Creance"
        strSQL &= " WHERE Creance_Contentieux = False"
        strSQL &= "   AND Hote_Id = " & Hote_Id
        strSQL &= "   AND Periode_Id IN (SELECT TSC_Periode.Periode_Id"
        strSQL &= "                      FROM TSC_Periode "
        If PeriodePrecedente = -1 Then
            strSQL &= "                    INNER JOIN TSC_AnneeSco USING (AnneeSco_Id)"
            strSQL &= "                  WHERE TRIM(AnneeSco_Annee_Sco) = " & ToTxtBDD(GetAnneeScolaire(Now))
            strSQL &= "                    AND Periode_Fin >= " & ToDateBDD(Now.Date)
        Else
            ' TSC_Periode is joined to itself on AnneeSco_Id, so only periods of the reference
            ' period's school year are compared.
            strSQL &= "                    INNER JOIN TSC_Periode AS PeriodePrecedente USING (AnneeSco_Id)"
            strSQL &= "                  WHERE TSC_Periode.Periode_Fin > PeriodePrecedente.Periode_Fin "
            strSQL &= "                    AND PeriodePrecedente.Periode_Id = " & PeriodePrecedente
        End If
        strSQL &= "                      ) "

        If Not BDD.ExecuteSelect(strSQL, "Creances", DtsTmp, False) Then
            ' Select failures go to GererRetourErreur along with the flag, instead of to the
            ' shared message box used elsewhere in this class.
            Return GererRetourErreur(BDD.ErrorMessage, BDD, bThrowExceptionAuLieuDeMessageBox)
        End If

        If DtsTmp.Tables("Creances").Rows.Count > 0 Then
            Return SiDbNull(DtsTmp.Tables("Creances").Rows(0).Item("ListeCreances"), RetourDbNull.RetourChaineVide)
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Returns the distinct creance ids linked through TSC_JournalCreance to journal entries whose
    ''' Journal_Piece is in lstJournalPiece. The list must already be written as SQL list literals.
    ''' Returns Nothing after showing the error if the query fails.
    ''' </summary>
    Public Shared Function GetCreancesToucheesParJournalPiece(ByVal lstJournalPiece As String) As String
        Dim strSQL As String = ""
        Dim DtsTmp As New DataSet

        ' COALESCE turns the NULL that the aggregate yields for no matching entry into an empty
        ' string. Because the aggregate always returns one row, Rows(0) below exists.
        strSQL = "  SELECT COALESCE(group_concat(DISTINCT TSC_JournalCreance.Creance_Id::text), '') "
        strSQL &= " FROM TSC_Journal "
        strSQL &= "   INNER JOIN TSC_JournalCreance ON TSC_JournalCreance.Journal_Id = TSC_Journal.Journal_Id "
        strSQL &= " WHERE Journal_Piece IN (" & lstJournalPiece & ") "

        If Not BDD.ExecuteSelect(strSQL, "Creances", DtsTmp) Then
            msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        Return DtsTmp.Tables("Creances").Rows(0).Item(0)
    End Function

    ''' <summary>
    ''' Moves money so that the creance's own account holds the combined balance of the host's three
    ''' DRC accounts, then redistributes to each avance the amount CalculVraieAvance assigns it.
    ''' Returns False at the first failed step. Transfers already made are not undone here, because
    ''' the method opens no transaction of its own.
    ''' </summary>
    Public Shared Function ReequilibrerCreance(ByVal Creance_Id As Integer) As Boolean
        Dim CreanceCompte_Id As Integer = 0
        Dim SoldeCompte1 As Integer, SoldeCompte2 As Integer, SoldeCompte3 As Integer, SoldeGlobal As Integer
        Dim dtsCreance As New DataSet
        Dim Creance_Hote_Id As Integer = -1
        Dim Creance_Hote_Mode As Integer = -1
        Dim Periode_Id As Integer = -1
        Dim Compte1_Id As Integer, Compte2_Id As Integer, Compte3_Id As Integer
        Dim bRetVal As Boolean = False
        Dim Ind As Integer = 0

        Dim strSQL As String

        'Récupérer le type de créance
        strSQL = "  SELECT DRC_Creance.Hote_Id, DRC_Creance.Hote_Mode, DRC_Creance.Periode_Id "
        strSQL &= " FROM DRC_Creance "
        strSQL &= " WHERE Creance_Id = " & Creance_Id
        If Not BDD.ExecuteSelect(strSQL, "Hote", dtsCreance, False) Then
            msgBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' An unknown Creance_Id yields no row. It is reported as a creance not attached to a
        ' pupil, and nothing is transferred.
        If dtsCreance.Tables.Item("Hote").Rows.Count = 0 Then
            msgBox.Show("Problème d'attribution de créance à un élève", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            Creance_Hote_Id = dtsCreance.Tables.Item("Hote").Rows(0).Item("Hote_Id")
            Creance_Hote_Mode = dtsCreance.Tables.Item("Hote").Rows(0).Item("Hote_Mode")
            Periode_Id = dtsCreance.Tables.Item("Hote").Rows(0).Item("Periode_Id")
        End If

        'Récupération du compte associé à la créance
        CreanceCompte_Id = GetCompteCreance(Creance_Id)

        ' Any account id below 1 from GetCompteCreance counts as failure. No message is shown
        ' here.
        If CreanceCompte_Id < 1 Then
            Return False
        End If

        'Récupération du solde des 3 comptes bancaires
        SoldeCompte1 = 0 : Compte1_Id = 0 : Compte2_Id = 0 : Compte3_Id = 0
        SoldeCompte2 = 0
        SoldeCompte3 = 0
        SoldeGlobal = 0
        Dim lstAvances As New ArrayList

        ' Fills the three account ids and balances and the list of avances for this creance, host
        ' and period.
        If Not GetSoldeCompteDRCPourEquilibrage(Creance_Id, Creance_Hote_Id, Periode_Id, Compte1_Id, SoldeCompte1, Compte2_Id, SoldeCompte2, Compte3_Id, SoldeCompte3, lstAvances) Then Return False

        ' The creance account's own balance is the starting total. Select Case takes the first
        ' matching id, and an account that matches none of the three is reported as an error.
        Select Case CreanceCompte_Id
            Case Compte1_Id
                SoldeGlobal = SoldeCompte1
            Case Compte2_Id
                SoldeGlobal = SoldeCompte2
            Case Compte3_Id
                SoldeGlobal = SoldeCompte3
            Case Else
                msgBox.Show("Erreur lors de la récupération du solde du compte de créance", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
        End Select

        'Ramener les comptes bancaires à 0
        If Compte1_Id <> CreanceCompte_Id AndAlso SoldeCompte1 <> 0 Then
            If SoldeCompte1 > 0 Then
                If Not TransfertEntreComptesDRC(Ind, Creance_Id, Creance_Hote_Id, Creance_Hote_Mode, Compte1_Id, SoldeCompte1, CreanceCompte_Id, Acte.EquilibrageCreance, True) Then Return False
            Else
                If Not TransfertEntreComptesDRC(Ind, Creance_Id, Creance_Hote_Id, Creance_Hote_Mode, CreanceCompte_Id, -SoldeCompte1, Compte1_Id, Acte.EquilibrageCreance, True) Then Return False
            End If
            ' The total is the signed sum of all three balances. For example, a creance account at
            ' 100, a second account at -30 and a third at 50 gives SoldeGlobal 120, with 30 and 50
            ' passed as the transfer amounts.
            SoldeGlobal += SoldeCompte1
        End If
        If Compte2_Id <> CreanceCompte_Id AndAlso SoldeCompte2 <> 0 Then
            If SoldeCompte2 > 0 Then
                If Not TransfertEntreComptesDRC(Ind, Creance_Id, Creance_Hote_Id, Creance_Hote_Mode, Compte2_Id, SoldeCompte2, CreanceCompte_Id, Acte.EquilibrageCreance, True) Then Return False
            Else
                If Not TransfertEntreComptesDRC(Ind, Creance_Id, Creance_Hote_Id, Creance_Hote_Mode, CreanceCompte_Id, -SoldeCompte2, Compte2_Id, Acte.EquilibrageCreance, True) Then Return False
            End If
            SoldeGlobal += SoldeCompte2
        End If
        If Compte3_Id <> CreanceCompte_Id AndAlso SoldeCompte3 <> 0 Then
            If SoldeCompte3 > 0 Then
                If Not TransfertEntreComptesDRC(Ind, Creance_Id, Creance_Hote_Id, Creance_Hote_Mode, Compte3_Id, SoldeCompte3, CreanceCompte_Id, Acte.EquilibrageCreance, True) Then Return False
            Else
                If Not TransfertEntreComptesDRC(Ind, Creance_Id, Creance_Hote_Id, Creance_Hote_Mode, CreanceCompte_Id, -SoldeCompte3, Compte3_Id, Acte.EquilibrageCreance, True) Then Return False
            End If
            SoldeGlobal += SoldeCompte3
        End If

        'S'assurer que toutes les avances ont un SoldeMax positif
        For Each objAvance As Avance In lstAvances
            ' Negative ceilings are clamped to 0 before CalculVraieAvance works from them.
            If objAvance.SoldeMax < 0 Then objAvance.SoldeMax = 0
        Next

        'Déterminer les vraies avances
        If Not CalculVraieAvance(SoldeGlobal, lstAvances) Then Return False

        'Débalance
        For Each objAvance As Avance In lstAvances
            ' The gap between the target and the current balance decides the direction. For
            ' example, Solde 20 and SoldeAprèsEquilibrage 50 give 30, which is passed with the
            ' creance account first. A gap of 0 makes no transfer.
            Dim iADebalancer As Integer = objAvance.SoldeAprèsEquilibrage - objAvance.Solde
            If iADebalancer > 0 Then
                ' The avance type goes in a different optional position depending on direction:
                ' later in the argument list here, one slot earlier in the reverse transfer below.
                If Not TransfertEntreComptesDRC(Ind, Creance_Id, Creance_Hote_Id, Creance_Hote_Mode, CreanceCompte_Id, iADebalancer, objAvance.Compte, Acte.EquilibrageCreance, True, , , , objAvance.TypeAvance) Then Return False
            ElseIf iADebalancer < 0 Then
                If Not TransfertEntreComptesDRC(Ind, Creance_Id, Creance_Hote_Id, Creance_Hote_Mode, objAvance.Compte, -iADebalancer, CreanceCompte_Id, Acte.EquilibrageCreance, True, , , objAvance.TypeAvance) Then Return False
            End If
        Next

        bRetVal = True
        Return bRetVal
    End Function
End Class
