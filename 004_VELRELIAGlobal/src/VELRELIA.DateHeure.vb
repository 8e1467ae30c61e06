Namespace Global.VELRELIA.DateHeure

    ''' <summary>
    ''' Date and time helpers (the code first called them VELRELIA.DateTime.DateTime; that name
    ''' would hide System.DateTime in every file under VELRELIA).
    ''' </summary>
    Public NotInheritable Class DateHeure

        ''' <summary>
        ''' Number, from 1, of the Pas-minute slot holding the time of Jour in a time grid that
        ''' starts at the time of Debut: with Pas 15 and Debut 00:00, 00:00-00:14 is 1 and 08:20 is 34.
        ''' Before Debut the result is 0 or less.
        ''' </summary>
        Public Shared Function GetNumMinute(ByVal Jour As Date, ByVal Pas As Integer, ByVal Debut As Date) As Integer
            Return CInt(Math.Floor((Jour.TimeOfDay - Debut.TimeOfDay).TotalMinutes / Pas)) + 1
        End Function

        ''' <summary>The day of Jour at the time of Heure.</summary>
        Public Shared Function GetDateTime(ByVal Jour As Date, ByVal Heure As Date) As Date
            Return Jour.Date + Heure.TimeOfDay
        End Function

        ''' <summary>Week number of Jour, weeks starting on PremierJour and the first week having four days.</summary>
        Public Shared Function GetWeekOfYear(ByVal Jour As Date, ByVal PremierJour As DayOfWeek) As Integer
            Return Globalization.CultureInfo.InvariantCulture.Calendar.GetWeekOfYear(Jour, Globalization.CalendarWeekRule.FirstFourDayWeek, PremierJour)
        End Function

        ''' <summary>The last JourSemaine (Monday ... Sunday) on or before Jour, at 00:00.</summary>
        Public Shared Function GetDernierLMMJVSD(ByVal Jour As Date, ByVal JourSemaine As DayOfWeek) As Date
            Return Jour.Date.AddDays(-((Jour.DayOfWeek - JourSemaine + 7) Mod 7))
        End Function

    End Class

End Namespace
