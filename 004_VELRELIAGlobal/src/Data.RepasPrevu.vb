Partial Public Class Data

    ''' <summary>
    ''' Adds to lst the meals the diner is expected to take for this usage on _NbJours days from
    ''' _Jour: one per restaurant right in service whose grid (week of Resto.GetSemaine) marks the
    ''' day, the diner's own rights replacing those of his regime for the same application, as in
    ''' Resto.IsRepasPrevuSQL. Appli_Code is the right's application, RepasPrevu_Borne its
    ''' terminal mask.
    ''' </summary>
    Public Shared Sub GetRepasPrevu(ByVal _Hote_Id As Integer, ByVal _Jour As Date, ByVal _Usage As Usage, ByVal _Etab_Id As Integer, ByVal _NbJours As Integer, ByVal lst As RepasPrevuCollection)
        Dim colonnes() As String = {"Dim", "Lun", "Mar", "Mer", "Jeu", "Ven", "Sam"}
        For i As Integer = 0 To _NbJours - 1
            Dim d As Date = _Jour.Date.AddDays(i)
            Dim iSemaine As Integer = Resto.GetSemaine(d)
            Dim ds As New DataSet
            Dim sSql As String = "SELECT DR.Appli_Id, DR.DroitResto_Borne FROM TSF_DroitResto DR" _
                & " INNER JOIN TSF_DroitRestoGrille G ON G.DroitResto_Id = DR.DroitResto_Id" _
                & " WHERE DR.DroitResto_En_Service AND G.DroitRestoGrille_Usage = @p1 AND G.DroitRestoGrille_Semaine = @p2" _
                & "   AND StrPos(G.DroitRestoGrille_" & colonnes(CInt(d.DayOfWeek)) & ", '1') > 0" _
                & "   AND (DR.DroitResto_Id IN (SELECT DroitResto_Id FROM TSF_HoteDroitResto WHERE Hote_Id = @p0)" _
                & "     OR (DR.DroitResto_Id IN (SELECT DroitResto_Id FROM TSF_RegimeDroitResto INNER JOIN TSF_Hote USING (Regime_Id) WHERE Hote_Id = @p0)" _
                & "         AND NOT EXISTS (SELECT 1 FROM TSF_HoteDroitResto H INNER JOIN TSF_DroitResto D2 USING (DroitResto_Id) WHERE H.Hote_Id = @p0 AND D2.Appli_Id = DR.Appli_Id)))"
            If Not BDD.ExecuteSelect(sSql, "RepasPrevu", ds, True, _Hote_Id, CInt(_Usage), iSemaine) Then Throw New Exception(BDD.ErrorMessage)
            For Each dr As DataRow In ds.Tables("RepasPrevu").Rows
                lst.Add(New RepasPrevu With {.Hote_Id = _Hote_Id, .Etab_Id = _Etab_Id, .Date_Jour = d, .RepasPrevu_Semaine = iSemaine, .RepasPrevu_Usage = _Usage,
                                             .Appli_Code = CType(CInt(dr("Appli_Id")), Appli), .RepasPrevu_Borne = CInt(Conversion.Convert.SiDbNull(dr("DroitResto_Borne"), Conversion.Convert.RetourDbNull.Zero))})
            Next
        Next
    End Sub

End Class
