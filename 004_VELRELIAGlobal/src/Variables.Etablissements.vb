Partial Public Class Variables

    ''' <summary>User group whose members are administrators (the group the upgrades grant every right).</summary>
    Public Const GROUPEUSER_LOGS_ADMIN As Integer = 1

    ''' <summary>Establishments (TSF_Etab) by Etab_Id, filled by GlobalInit.InitConnexionBDD.</summary>
    Public Shared ListEtablissement As Dictionary(Of Integer, clsEtablissement)

End Class

''' <summary>An establishment of Variables.ListEtablissement.</summary>
Public Class clsEtablissement
    Public Etab_Id As Integer
    Public Etab_Nom As String = ""

    ''' <summary>Start (Monday 00:00) of the ISO week yyyyww given by Semaine.ToLong.</summary>
    Public Function GetDateTimeSemaine(ByVal Semaine As Long) As Date
        Dim jan4 As New Date(CInt(Semaine \ 100), 1, 4)
        Return jan4.AddDays(-((CInt(jan4.DayOfWeek) + 6) Mod 7) + 7 * (CInt(Semaine Mod 100) - 1))
    End Function
End Class
