''' <summary>
''' Settings of the Ile-de-France (RENMEMEX) regional scheme: the single row of COL_IdfConfig and
''' the regime mapping COL_IdfRegimeEleveRegime. Declared on the base class so that they are
''' reached as Collectivite.X, CollectiviteIdfRenmemex.X and unqualified in its partial files.
''' </summary>
Partial Public Class Collectivite

    ''' <summary>Aid source (AID_Source) of the regional self aid, -1 when not set.</summary>
    Public Shared Function GetConfigSourceAide() As Integer
        Return LireConfigIdf("Source_Id")
    End Function

    ''' <summary>Variable DRC grant (DRC_SubventionVar) of the region, -1 when not set.</summary>
    Public Shared Function GetConfigSubventionVar() As Integer
        Return LireConfigIdf("SubventionVar_Id")
    End Function

    ''' <summary>Default self tariff of the region, -1 when not set.</summary>
    Public Shared Function GetConfigTarif() As Integer
        Return LireConfigIdf("Tarif_Id")
    End Function

    Private Shared Function LireConfigIdf(ByVal sColonne As String) As Integer
        Dim ds As New DataSet
        If Not BDD.ExecuteSelect("SELECT " & sColonne & " FROM COL_IdfConfig", "IdfConfig", ds) Then Throw New Exception(BDD.ErrorMessage)
        If ds.Tables("IdfConfig").Rows.Count = 0 OrElse IsDBNull(ds.Tables("IdfConfig").Rows(0)(0)) Then Return -1
        Return CInt(ds.Tables("IdfConfig").Rows(0)(0))
    End Function

    ''' <summary>Regimes mapped to a boarding (INT...) regional quality, each written *id*.</summary>
    Public Shared Function GetQualitesAvecInternat() As String
        Dim ds As New DataSet
        If Not BDD.ExecuteSelect("SELECT DISTINCT Regime_Id FROM COL_IdfRegimeEleveRegime WHERE Code ILIKE 'INT%'", "Internat", ds) Then Throw New Exception(BDD.ErrorMessage)
        Return String.Concat(ds.Tables("Internat").Rows.Cast(Of DataRow).Select(Function(r) "*" & CInt(r(0)) & "*"))
    End Function

    ''' <summary>
    ''' Usages the regional aid covers for this diner, as a list for IN (...): lunch, then dinner
    ''' from two meals a day and breakfast from three (NbRepasParJour of the diner's regime), as
    ''' the aids are created. Empty when the regime is not mapped.
    ''' </summary>
    Public Shared Function GetListeUsagesAides(ByVal Hote_Id As Integer) As String
        Dim ds As New DataSet
        If Not BDD.ExecuteSelect("SELECT COALESCE(MAX(NbRepasParJour), 0) FROM COL_IdfRegimeEleveRegime INNER JOIN TSF_Hote USING (Regime_Id) WHERE Hote_Id = @p0", "NbRepas", ds, True, Hote_Id) Then Throw New Exception(BDD.ErrorMessage)
        Dim n As Integer = CInt(ds.Tables("NbRepas").Rows(0)(0))
        Dim lst As New List(Of Integer)
        If n >= 1 Then lst.Add(CInt(Usage.Dejeuner))
        If n >= 2 Then lst.Add(CInt(Usage.Diner))
        If n >= 3 Then lst.Add(CInt(Usage.Petit_Dejeuner))
        Return String.Join(",", lst)
    End Function

    ''' <summary>
    ''' Regional amount of a tranche for a boarder: Crb of the regional tranche coded like the
    ''' scale, for the school year of the flat rate's period, times the meals a day of its boarding
    ''' regime. MntAide when the flat rate is not a boarding one or the tranche is unknown.
    ''' </summary>
    Public Shared Function GetMntTrancheAvecInternat(ByVal Bareme_Lib As Object, ByVal Forfait_Id As Integer, ByVal MntAide As Integer) As Integer
        Dim ds As New DataSet
        Dim sSql As String = "SELECT T.Crb * R.NbRepasParJour FROM DRC_Forfait F" _
            & " INNER JOIN TSC_Periode P ON P.Periode_Id = F.Periode_Id" _
            & " INNER JOIN COL_IdfRegimeEleveRegime R ON R.Regime_Id = F.Regime_Id AND R.Code ILIKE 'INT%'" _
            & " INNER JOIN COL_IdfTrancheTarif T ON T.Code ILIKE @p1 AND T.Annee = EXTRACT(YEAR FROM P.Periode_Debut - INTERVAL '7 months')" _
            & " WHERE F.Forfait_Id = @p0"
        If Not BDD.ExecuteSelect(sSql, "TrancheInternat", ds, True, Forfait_Id, CStr(Bareme_Lib)) Then Throw New Exception(BDD.ErrorMessage)
        If ds.Tables("TrancheInternat").Rows.Count = 0 Then Return MntAide
        Return CInt(ds.Tables("TrancheInternat").Rows(0)(0))
    End Function

End Class
