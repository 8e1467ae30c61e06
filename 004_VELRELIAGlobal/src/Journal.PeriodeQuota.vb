Partial Public Class Journal

    ''' <summary>
    ''' Period of a quota (TSF_Quota) that contains _Jour. False when the quota is not in force that
    ''' day (before Quota_Debut or after Quota_Fin). Without frequency the period is the quota's own
    ''' validity; otherwise Quota_Frequence 1-3 is the day, 4-11 the week (Monday to Sunday), 12 the
    ''' month, 13 the quarter, 14 the half-year, 15 the calendar year, 16 the school year and 17 or
    ''' more the whole validity (the same spans the synchronisation keeps for each frequency); the
    ''' period never goes beyond the validity.
    ''' </summary>
    Public Shared Function GetPeriodeQuota(ByVal _Jour As Date, ByVal _Quota_Frequence As Object, ByVal _Quota_Debut As Object, ByVal _Quota_Fin As Object, ByRef _PeriodeDebut As Date, ByRef _PeriodeFin As Date) As Boolean
        Dim dDebut As Date = If(_Quota_Debut Is Nothing OrElse IsDBNull(_Quota_Debut), Date.MinValue, CDate(_Quota_Debut).Date)
        Dim dFin As Date = If(_Quota_Fin Is Nothing OrElse IsDBNull(_Quota_Fin), Date.MaxValue, CDate(_Quota_Fin).Date.AddDays(1).AddTicks(-1))
        If _Jour < dDebut OrElse _Jour > dFin Then Return False

        Dim j As Date = _Jour.Date
        Dim iFrequence As Integer = If(_Quota_Frequence Is Nothing OrElse IsDBNull(_Quota_Frequence), 17, CInt(_Quota_Frequence))
        Dim d As Date, f As Date
        Select Case iFrequence
            Case Is <= 3 : d = j : f = j.AddDays(1)
            Case Is <= 11 : d = j.AddDays(-((CInt(j.DayOfWeek) + 6) Mod 7)) : f = d.AddDays(7)
            Case 12 : d = New Date(j.Year, j.Month, 1) : f = d.AddMonths(1)
            Case 13 : d = New Date(j.Year, ((j.Month - 1) \ 3) * 3 + 1, 1) : f = d.AddMonths(3)
            Case 14 : d = New Date(j.Year, If(j.Month <= 6, 1, 7), 1) : f = d.AddMonths(6)
            Case 15 : d = New Date(j.Year, 1, 1) : f = d.AddYears(1)
            Case 16 : d = Data.GetDateDebutAnneeScolaire(j) : f = d.AddYears(1)
            Case Else : _PeriodeDebut = dDebut : _PeriodeFin = dFin : Return True
        End Select
        _PeriodeDebut = If(d < dDebut, dDebut, d)
        f = f.AddTicks(-1)
        _PeriodeFin = If(f > dFin, dFin, f)
        Return True
    End Function

End Class
