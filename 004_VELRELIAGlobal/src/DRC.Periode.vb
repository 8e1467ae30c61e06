Partial Public Class DRC

    ''' <summary>A period is open once debts (DRC_Creance) have been set up in it.</summary>
    Public Shared Function IsPeriodeOuverte(ByVal Periode_Id As Integer) As Boolean
        Dim ds As New DataSet
        If Not BDD.ExecuteSelect("SELECT 1 FROM DRC_Creance WHERE Periode_Id = @p0 LIMIT 1", "PeriodeOuverte", ds, True, Periode_Id) Then Throw New Exception(BDD.ErrorMessage)
        Return ds.Tables("PeriodeOuverte").Rows.Count > 0
    End Function

End Class
