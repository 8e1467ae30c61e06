Imports System.Globalization

Namespace Global.VELRELIA.Conversion

    ''' <summary>
    ''' Conversions shared by Global and the drivers: SQL literals for PostgreSQL, DBNull
    ''' substitution, amounts (integer cents in the database, decimal units on screen), bit tests,
    ''' hexadecimal and text clean-up for the board frames. A Module, so that files importing
    ''' VELRELIA.Conversion call the members bare.
    ''' </summary>
    Public Module Convert

        ''' <summary>What SiDbNull returns for DBNull (synonyms share one value).</summary>
        Public Enum RetourDbNull
            ''' <summary>The SQL literal NULL (the value to concatenate into a statement).</summary>
            Defaut = 0
            ''' <summary>An empty string.</summary>
            Chaine = 1
            ChaineVide = 1
            Chaine_vide = 1
            EmptyString = 1
            [STRING] = 1
            RetourChaineVide = 1
            ''' <summary>The Integer 0.</summary>
            Zero = 2
            ZeroInteger = 2
            Zero_permis = 2
            RetourVide_0 = 2
            Int32 = 2
            ''' <summary>The Decimal 0.</summary>
            NUMERIC = 3
            Numerique = 3
            ''' <summary>Date.MinValue (Nothing for a Date).</summary>
            DateMin = 4
            Dateminimun = 4
            ZeroDateMin = 4
            Vide = 4            ' an empty date (Data.IsCarteValide: no expiry)
            ''' <summary>Date.MaxValue (an open end date).</summary>
            MaxValue = 5
            SysMaxDate = 5
            ''' <summary>False.</summary>
            [Boolean] = 6
            SqlFalse = 6
            ''' <summary>True.</summary>
            vrai = 7
            ''' <summary>Nothing.</summary>
            VbNullString = 8
            ''' <summary>Integer.MinValue.</summary>
            MinValeur = 9
            ''' <summary>The Integer 1.</summary>
            One = 10
        End Enum

        Private ReadOnly _Hasard As New System.Random

        ''' <summary>The value itself, or the substitute chosen by Retour when it is DBNull or Nothing.</summary>
        Public Function SiDbNull(ByVal Valeur As Object, Optional ByVal Retour As RetourDbNull = RetourDbNull.Defaut) As Object
            If Valeur IsNot Nothing AndAlso Not IsDBNull(Valeur) Then Return Valeur
            Select Case Retour
                Case RetourDbNull.Chaine : Return ""
                Case RetourDbNull.Zero : Return 0
                Case RetourDbNull.NUMERIC : Return 0D
                Case RetourDbNull.DateMin : Return Date.MinValue
                Case RetourDbNull.MaxValue : Return Date.MaxValue
                Case RetourDbNull.Boolean : Return False
                Case RetourDbNull.vrai : Return True
                Case RetourDbNull.VbNullString : Return Nothing
                Case RetourDbNull.MinValeur : Return Integer.MinValue
                Case RetourDbNull.One : Return 1
                Case Else : Return "NULL"
            End Select
        End Function

        ''' <summary>Text literal: 'value' with quotes doubled (True/False for a Boolean); '' for Nothing; NULL for DBNull.</summary>
        Public Function ToTxtBDD(ByVal Valeur As Object) As String
            If IsDBNull(Valeur) Then Return "NULL"
            Return "'" & CStr(Valeur)?.Replace("'", "''") & "'"
        End Function

        ''' <summary>Timestamp literal 'yyyy-MM-dd HH:mm:ss' of a Date or of a date text in the current culture; NULL when empty.</summary>
        Public Function ToDateBDD(ByVal Valeur As Object) As String
            If Valeur Is Nothing OrElse IsDBNull(Valeur) OrElse (TypeOf Valeur Is String AndAlso CStr(Valeur).Trim = "") Then Return "NULL"
            Return "'" & CDate(Valeur).ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture) & "'"
        End Function

        ''' <summary>Number literal with a decimal point; NULL for DBNull.</summary>
        Public Function ToRealBDD(ByVal Valeur As Object) As String
            If IsDBNull(Valeur) Then Return "NULL"
            Return CDbl(Valeur).ToString(CultureInfo.InvariantCulture)
        End Function

        ''' <summary>Integer value; 0 for DBNull or Nothing.</summary>
        Public Function ToInt(ByVal Valeur As Object) As Integer
            If Valeur Is Nothing OrElse IsDBNull(Valeur) Then Return 0
            Return CInt(Valeur)
        End Function

        ''' <summary>
        ''' True when bit number Bit (1 = lowest) of a mask is set. A text made only of 0 and 1 is a
        ''' grid: Bit is then the position of the character, from 1 on the left.
        ''' </summary>
        Public Function IsBitTrue(ByVal Valeur As Object, ByVal Bit As Integer) As Boolean
            If Bit < 1 Then Return False
            If TypeOf Valeur Is String Then
                Dim s As String = CStr(Valeur).TrimEnd()
                If s.Trim("0"c, "1"c) = "" Then Return Bit <= s.Length AndAlso s(Bit - 1) = "1"c
            End If
            If Bit > 63 Then Return False
            Return ((CLng(Valeur) >> (Bit - 1)) And 1L) = 1L
        End Function

        ''' <summary>The mask value of a bit number: 1 for bit 1, 2 for bit 2, 4 for bit 3...</summary>
        Public Function EncodeToBit(ByVal Bit As Integer) As Long
            Return 1L << (Bit - 1)
        End Function

        ''' <summary>Amount in cents to decimal units, two decimals in the current culture (1250 gives 12,50 in French).</summary>
        Public Function AmountToDecimal(ByVal Valeur As Object) As String
            Return (CDec(Valeur) / 100D).ToString("0.00")
        End Function

        ''' <summary>Amount in decimal units to cents, rounded half away from zero (12.345 gives 1235).</summary>
        Public Function AmountToInteger(ByVal Valeur As Object) As Integer
            Return CInt(Math.Round(CDec(Valeur) * 100D, MidpointRounding.AwayFromZero))
        End Function

        ''' <summary>Name of this computer, or of the host at the given address.</summary>
        Public Function GetComputerName(Optional ByVal Adresse As String = "") As String
            If String.IsNullOrEmpty(Adresse) Then Return Environment.MachineName
            Return System.Net.Dns.GetHostEntry(Adresse).HostName
        End Function

        ''' <summary>A random integer from Min to Max, both included.</summary>
        Public Function Random(ByVal Min As Integer, ByVal Max As Integer) As Integer
            SyncLock _Hasard
                Return _Hasard.Next(Min, Max + 1)
            End SyncLock
        End Function

        ''' <summary>SEPA text: accents removed, only the SEPA character set kept, at most 35 characters.</summary>
        Public Function Format_SEPA(ByVal Chaine As String) As String
            Const AUTORISES As String = "ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789/-?:().,'+ "
            Dim s As String = String.Concat(SansAccent(Chaine).Where(Function(c) AUTORISES.IndexOf(c) >= 0))
            Return If(s.Length > 35, s.Substring(0, 35), s)
        End Function

        ''' <summary>
        ''' Keeps the characters of Chaine that are not in the removal set (some punctuation, space,
        ''' à and the control characters 2 to 15), less the characters given in Exceptions.
        ''' </summary>
        Public Function AlphaNumericOnly(ByVal Chaine As String, Optional ByVal Exceptions As String = Nothing) As String
            Dim aSupprimer As String = "&~#()_à=[]!:;.,?$%/\+-<>* "
            For c As Integer = 2 To 15
                aSupprimer &= Chr(c)
            Next
            Try
                If Exceptions IsNot Nothing Then
                    For Each c As Char In Exceptions
                        aSupprimer = aSupprimer.Replace(c, "")
                    Next
                End If
                Return String.Concat(Chaine.Where(Function(c) aSupprimer.IndexOf(c) = -1))
            Catch ex As Exception
                Return ""
            End Try
        End Function

        ''' <summary>Replaces the accented letters by their plain letter.</summary>
        Public Function SansAccent(ByVal Chaine As String) As String
            Const ACCENTS As String = "ÀÁÂÃÄÅàáâãäåÒÓÔÕÖØòóôõöøÈÉÊËèéêëÇçÌÍÎÏìíîïÙÚÛÜùúûüÿÑñ"
            Const LETTRES As String = "AAAAAAaaaaaaOOOOOOooooooEEEEeeeeCcIIIIiiiiUUUUuuuuyNn"
            For i As Integer = 0 To ACCENTS.Length - 1
                Chaine = Chaine.Replace(ACCENTS(i), LETTRES(i))
            Next
            Return Chaine
        End Function

        ''' <summary>Binary text to its value; -1 when it is not binary.</summary>
        Public Function Base2To10(ByVal Valeur As String) As Integer
            Try
                Return CInt(System.Convert.ToInt64(Valeur, 2))
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>Hexadecimal text to its value; -1 when it is not hexadecimal.</summary>
        Public Function Base16To10(ByVal Valeur As String) As Integer
            Try
                Return CInt(System.Convert.ToInt64(Valeur, 16))
            Catch ex As Exception
                Return -1
            End Try
        End Function

        ''' <summary>Upper-case hexadecimal of a value, padded to 2 digits when NbCar is 2; "-1" on failure.</summary>
        Public Function Base10To16(ByVal Valeur As Integer, Optional ByVal NbCar As Integer = 2) As String
            Try
                Dim hexa As String = System.Convert.ToString(CLng(Valeur), 16).ToUpper()
                If hexa.Length < 2 AndAlso NbCar = 2 Then hexa = "0" & hexa
                Return hexa
            Catch ex As Exception
                Return "-1"
            End Try
        End Function

        ''' <summary>Two-digit upper-case hexadecimal of a value (10 gives 0A).</summary>
        Public Function ToHex(ByVal Valeur As Integer) As String
            Return Base10To16(Valeur, 2)
        End Function

    End Module

    ''' <summary>ISO week of a date (weeks start on Monday; week 1 holds the first Thursday of the year).</summary>
    Public NotInheritable Class Semaine
        Public Shared Function ToInt(ByVal Jour As Date) As Integer
            Return (Jeudi(Jour).DayOfYear - 1) \ 7 + 1
        End Function

        ''' <summary>Year and week as one number, yyyyww (202501 for Monday 30 December 2024).</summary>
        Public Shared Function ToLong(ByVal Jour As Date) As Long
            Return Jeudi(Jour).Year * 100L + ToInt(Jour)
        End Function

        Private Shared Function Jeudi(ByVal Jour As Date) As Date
            Return Jour.Date.AddDays(3 - (CInt(Jour.DayOfWeek) + 6) Mod 7)
        End Function
    End Class

End Namespace
