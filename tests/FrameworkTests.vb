Imports VELRELIA.Conversion

''' <summary>The framework shared by Global and the drivers (VELRELIA.Conversion, Config, IO, DateHeure, Iban, Liste...).</summary>
Public Class FrameworkTests

    ''' <summary>
    ''' A GUID-based name with the requested extension keeps the files of parallel tests apart.
    ''' </summary>
    Private Shared Function Temp(ByVal ext As String) As String
        Return System.IO.Path.Combine(System.IO.Path.GetTempPath(), "fw-" & Guid.NewGuid.ToString("N") & ext)
    End Function

    <Fact>
    Public Sub Litteraux_SQL()
        ' ToTxtBDD wraps the text in single quotes and doubles any embedded quote, so l'eau
        ' becomes 'l''eau'.
        Assert.Equal("'l''eau'", ToTxtBDD("l'eau"))
        ' A Boolean goes through its string form and is quoted like text, not written as a SQL
        ' boolean.
        Assert.Equal("'True'", ToTxtBDD(True))
        Assert.Equal("NULL", ToTxtBDD(DBNull.Value))
        Assert.Equal("'2024-01-31 12:05:06'", ToDateBDD(New Date(2024, 1, 31, 12, 5, 6)))
        ' A short-date string is parsed and padded with midnight, giving the same 'yyyy-MM-dd
        ' HH:mm:ss' shape as a full Date.
        Assert.Equal("'2024-01-31 00:00:00'", ToDateBDD(New Date(2024, 1, 31).ToShortDateString))
        Assert.Equal("NULL", ToDateBDD(""))
        ' The real value is written with a dot as its decimal separator.
        Assert.Equal("-2.5", ToRealBDD(-2.5))
    End Sub

    <Fact>
    Public Sub SiDbNull_remplace_selon_RetourDbNull()
        ' With no mode, DBNull becomes the text NULL.
        Assert.Equal("NULL", SiDbNull(DBNull.Value))
        ' A value that is not DBNull passes through unchanged, whatever mode is given.
        Assert.Equal(7, SiDbNull(7, RetourDbNull.ChaineVide))
        Assert.Equal("", SiDbNull(DBNull.Value, RetourDbNull.STRING))
        Assert.Equal(0, SiDbNull(DBNull.Value, RetourDbNull.Zero_permis))
        Assert.Equal(Date.MinValue, SiDbNull(DBNull.Value, RetourDbNull.ZeroDateMin))
        Assert.Equal(Date.MaxValue, SiDbNull(DBNull.Value, RetourDbNull.SysMaxDate))
        Assert.Equal(False, SiDbNull(DBNull.Value, RetourDbNull.SqlFalse))
        ' Vide gives Date.MinValue, the same result as ZeroDateMin.
        Assert.Equal(Date.MinValue, SiDbNull(DBNull.Value, RetourDbNull.Vide))
        ' The numbers the code passes: 1 text, 3 numeric.
        Assert.Equal("", SiDbNull(DBNull.Value, 1))
        ' The numeric mode gives a Decimal zero, not an Integer one.
        Assert.Equal(0D, SiDbNull(DBNull.Value, 3))
    End Sub

    <Fact>
    Public Sub IsBitTrue_masque_et_grille()
        ' Mask: bit n is 2^(n-1); EncodeToBit gives that value.
        Assert.True(IsBitTrue(5, 1))
        ' 5 is binary 101: bit 1 (value 1) is set and bit 2 (value 2) is clear.
        Assert.False(IsBitTrue(5, 2))
        ' EncodeToBit(3) gives 4, the mask of bit 3.
        Assert.True(IsBitTrue(EncodeToBit(3), 3))
        ' "62" is read as a number here: 62 = 32 + 16 + 8 + 4 + 2, so bit 6 (value 32) is set.
        Assert.True(IsBitTrue("62", 6))
        ' Bit numbers start at 1, so bit 0 is never set.
        Assert.False(IsBitTrue(5, 0))
        ' Grid: the character at position n, from 1 on the left.
        Assert.True(IsBitTrue("0010", 3))
        Assert.False(IsBitTrue("0010", 4))
        ' A position past the end of the grid gives False rather than an error.
        Assert.False(IsBitTrue("0010", 9))
    End Sub

    <Fact>
    Public Sub Montants_en_centimes()
        ' 12.345 becomes 1235 cents, so the half cent is rounded up here; -2.5 gives -250.
        Assert.Equal(1235, AmountToInteger(12.345))
        Assert.Equal(-250, AmountToInteger(-2.5))
        ' AmountToDecimal returns text. Comparing it with ToString("0.00") keeps the check valid
        ' whatever the current culture's decimal separator.
        Assert.Equal((12.5D).ToString("0.00"), AmountToDecimal(1250))
        Assert.Equal(0, ToInt(DBNull.Value))
    End Sub

    <Fact>
    Public Sub Conversions_des_trames()
        Assert.Equal("0A", ToHex(10))
        ' A numeric string is parsed as decimal before conversion: 123 is 7B in hex. ToHex(10)
        ' shows the result is padded to two digits.
        Assert.Equal("7B", ToHex("123"))
        Assert.Equal(255, Base16To10("ff"))
        ' Lower-case hex digits are accepted, and a character that is not a hex digit gives -1.
        Assert.Equal(-1, Base16To10("G1"))
        ' 01001001 is 64 + 8 + 1 = 73.
        Assert.Equal(73, Base2To10("01001001"))
        ' Letters and digits are kept, along with any character listed in the second argument; the
        ' space is dropped.
        Assert.Equal("a-bc", AlphaNumericOnly("a-b c", "-"))
        ' The separators and the carriage return around the badge digits are all removed.
        Assert.Equal("12345678", AlphaNumericOnly(";1234?5678" & vbCr, ""))
        Assert.Equal("Eleve a l'ecole", SansAccent("Élève à l'école"))
        ' Accents are removed, the underscore is dropped and the hyphens are kept.
        Assert.Equal("FRXXZZZ000000-12-EAUE", Format_SEPA("FRXXZZZ000000-12-EAU_É"))
    End Sub

    <Fact>
    Public Sub XMLConfig_relit_ce_qui_est_sauve()
        Dim f = Temp(".cfg")
        Dim c As New VELRELIA.Config.XMLConfig(f)
        c.SetValue("iPort", 4, True, False)
        c.SetValue("bLog", True, True, False)
        c.SetValue("Etat", DayOfWeek.Tuesday, True, False)
        ' A key set with False as third argument is not found after reloading, so the Value call
        ' below falls back to its default.
        c.SetValue("Absente", "x", False, False)
        c.Save()
        Dim r As New VELRELIA.Config.XMLConfig(f)
        Assert.Equal(4, CInt(r("iPort", 0)))
        Assert.True(CBool(r.Value("bLog", False)))
        ' An enum value survives the round trip and casts back to DayOfWeek.
        Assert.Equal(DayOfWeek.Tuesday, CType(r.Value("Etat"), DayOfWeek))
        Assert.Equal("def", r.Value("Absente", "def"))
        r.Clear()
        r.Save()
        ' After Clear and Save, a fresh reader gets Nothing for a key read without a default.
        Assert.Null(New VELRELIA.Config.XMLConfig(f).Value("iPort"))
    End Sub

    <Fact>
    Public Sub FileRW_ajoute_puis_vide()
        Dim f = Temp(".txt")
        Dim log As New VELRELIA.IO.FileRW(f)
        log.AddToLogFile("un")
        ' The instance method and the shared overload append to the same file, one line per call,
        ' with the message at the end after a space.
        VELRELIA.IO.FileRW.AddToLogFile(f, "deux")
        Dim lignes = System.IO.File.ReadAllLines(f)
        Assert.Equal(2, lignes.Length)
        Assert.EndsWith(" deux", lignes(1))
        Assert.True(VELRELIA.IO.File.GetFileSize(f) > 0)
        ' False empties the file but keeps it; True deletes it.
        log.ClearLogFile(False)
        Assert.Equal(0, VELRELIA.IO.File.GetFileSize(f))
        log.ClearLogFile(True)
        Assert.False(VELRELIA.IO.File.IsFileExist(f))
    End Sub

    <Fact>
    Public Sub Iban_depuis_RIB_et_verification()
        ' The RIB is given as its space-separated parts. The IBAN is the country code, two check
        ' digits, then the RIB digits with the spaces removed.
        Dim iban = VELRELIA.Iban.GetIBANDepuisRIB("30006 00001 12345678901 89", "FR")
        Assert.Equal("FR7630006000011234567890189", iban)
        Assert.True(VELRELIA.Iban.VerifierIBAN("FR76 3000 6000 0112 3456 7890 189"))
        ' VerifierIBAN ignores the spaces, and changing only the last digit breaks the check.
        Assert.False(VELRELIA.Iban.VerifierIBAN("FR76 3000 6000 0112 3456 7890 188"))
        ' A RIB too short to split gives an empty string instead of an exception.
        Assert.Equal("", VELRELIA.Iban.GetIBANDepuisRIB("123", "FR"))
    End Sub

    <Fact>
    Public Sub Dates_des_grilles_et_semaines()
        ' 15-minute grid from midnight: 08:20 is slot 34; 5-minute grid from 05:00: 05:04 is slot 1.
        Assert.Equal(34, VELRELIA.DateHeure.DateHeure.GetNumMinute(#8:20:00 AM#, 15, Date.MinValue))
        Assert.Equal(1, VELRELIA.DateHeure.DateHeure.GetNumMinute(#5:04:00 AM#, 5, #5:00:00 AM#))
        ' A time before the grid's start gives a slot below 1.
        Assert.True(VELRELIA.DateHeure.DateHeure.GetNumMinute(#4:59:00 AM#, 5, #5:00:00 AM#) < 1)
        ' The result is the last Saturday on or before the given day, with the time dropped: from
        ' a Wednesday it goes back four days, and on a Saturday it returns the same day.
        Assert.Equal(New Date(2024, 2, 3), VELRELIA.DateHeure.DateHeure.GetDernierLMMJVSD(New Date(2024, 2, 7, 9, 0, 0), DayOfWeek.Saturday))
        Assert.Equal(New Date(2024, 2, 3), VELRELIA.DateHeure.DateHeure.GetDernierLMMJVSD(New Date(2024, 2, 3), DayOfWeek.Saturday))
        ' The date comes from the first argument and the time of day from the second.
        Assert.Equal(New Date(2024, 2, 7, 11, 30, 0), VELRELIA.DateHeure.DateHeure.GetDateTime(New Date(2024, 2, 7, 8, 0, 0), #11:30:00 AM#))
        ' The week is coded as year × 100 + week number. A late-December day can fall in week 1 of
        ' the next year, and an early-January day in week 53 of the previous year.
        Assert.Equal(202501L, Semaine.ToLong(New Date(2024, 12, 30)))
        Assert.Equal(202053L, Semaine.ToLong(New Date(2021, 1, 2)))
    End Sub

    <Fact>
    Public Sub ListeUsage_suit_les_services_ouverts()
        ' ConfigGeneral is shared by every test, so the original is saved here and put back in the
        ' Finally block.
        Dim avant = VELRELIA.Global.Variables.ConfigGeneral
        Try
            VELRELIA.Global.Variables.ConfigGeneral = New VELRELIA.DataClass.ZZZ_Config With {.Config_Pdj_Use = True, .Config_Dej_Use = True}
            Dim lst = VELRELIA.Liste.ListeUsage(VELRELIA.Global.Appli.Self)
            ' With only Config_Pdj_Use and Config_Dej_Use set, the Self list holds the values 1
            ' and 3, in that order.
            Assert.Equal({1, 3}, lst.ValueListItems.Select(Function(i) CInt(i.DataValue)).ToArray)
            Assert.All(lst.ValueListItems, Sub(i) Assert.False(String.IsNullOrEmpty(i.DisplayText)))
            ' The Acces list holds the single value 8, whatever services are open.
            Assert.Equal(8, CInt(VELRELIA.Liste.ListeUsage(VELRELIA.Global.Appli.Acces).ValueListItems.Single.DataValue))
        Finally
            VELRELIA.Global.Variables.ConfigGeneral = avant
        End Try
    End Sub

    <Fact>
    Public Sub AsynchronousClient_livre_action_et_message()
        ' Port 0 lets the system pick a free port, which is then read back from LocalEndpoint.
        Dim ecoute As New System.Net.Sockets.TcpListener(System.Net.IPAddress.Loopback, 0)
        ecoute.Start()
        Dim port = CType(ecoute.LocalEndpoint, System.Net.IPEndPoint).Port
        ' The listener reads until the client closes its side, so recu.Result blocks until Send
        ' has finished and disconnected.
        Dim recu = Threading.Tasks.Task.Run(Function()
                                                 Using c = ecoute.AcceptTcpClient(), r As New System.IO.StreamReader(c.GetStream())
                                                     Return r.ReadToEnd()
                                                 End Using
                                             End Function)
        Dim erreur As String = ""
        ' The data reaches the listener on the port argument, even though the address text ends in
        ' :8080.
        Assert.True(New VELRELIA.ClientWinSock.AsynchronousClient("127.0.0.1:8080", port).Send(VELRELIA.Protocole.Action.MAJTeamBox, "1", erreur))
        ' The listener receives two fields separated by a semicolon.
        Assert.Equal("1;1", recu.Result)
        ecoute.Stop()
        ' With the listener stopped, the connection fails: Send returns False and puts a message
        ' in erreur.
        Assert.False(New VELRELIA.ClientWinSock.AsynchronousClient("127.0.0.1", port).Send(VELRELIA.Protocole.Action.MAJTeamBox, "1", erreur))
        Assert.NotEqual("", erreur)
    End Sub

End Class
