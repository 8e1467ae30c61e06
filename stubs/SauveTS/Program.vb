' Stand-in for the backup tool SauveTS.exe that VELRELIA.Global runs before a schema upgrade
' (DataBase.SaveBDDDansTemp, 004_VELRELIAGlobal/src/DataBase.vb): AppDir\BIN\SauveTS.exe, waited for.
'   SauveTS.exe -save -h <host> -p <port> -u <user> -f "<file>" -d <database>
' It dumps the database with pg_dump (custom format, what a .backup file is) into <file>; the backslashes the code
' puts in the path are read as directory separators, as Mono's MONO_IOMAP=all does for the caller. The password is
' PGPASSWORD when set, else sPwdBDD of the settings file the code reads (C:\VELRELIA\Config\TS.CFG, same mapping,
' relative to the working directory under Mono), else whatever pg_dump finds itself (~/.pgpass).
' Exit code 0 when the dump is written; otherwise pg_dump's code, or 2 for bad arguments.
Imports System.IO
Imports System.Xml

Module Program
    Function Main(args As String()) As Integer
        Dim opt As New Dictionary(Of String, String)
        For i As Integer = 1 To args.Length - 2 Step 2
            opt(args(i)) = args(i + 1)
        Next
        If args.Length = 0 OrElse args(0) <> "-save" OrElse Not {"-h", "-p", "-u", "-f", "-d"}.All(AddressOf opt.ContainsKey) Then
            Console.Error.WriteLine("usage: SauveTS.exe -save -h host -p port -u user -f file -d database")
            Return 2
        End If
        Dim fichier As String = Local(opt("-f"))
        Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(fichier)))
        Dim psi As New ProcessStartInfo("pg_dump", String.Format("-h {0} -p {1} -U {2} -F c -f ""{3}"" ""{4}""", opt("-h"), opt("-p"), opt("-u"), fichier, opt("-d"))) With {.UseShellExecute = False}
        Dim pwd As String = Environment.GetEnvironmentVariable("PGPASSWORD")
        Dim cfg As String = Local("C:\VELRELIA\Config\TS.CFG")
        If String.IsNullOrEmpty(pwd) AndAlso File.Exists(cfg) Then
            Dim doc As New XmlDocument
            doc.Load(cfg)
            For Each p As XmlElement In doc.GetElementsByTagName("Param")
                If p.GetAttribute("Cle").Equals("sPwdBDD", StringComparison.OrdinalIgnoreCase) Then pwd = p.GetAttribute("Valeur")
            Next
        End If
        If Not String.IsNullOrEmpty(pwd) Then psi.EnvironmentVariables("PGPASSWORD") = pwd
        Using p As Process = Process.Start(psi)
            p.WaitForExit()
            Console.WriteLine("SauveTS: " & opt("-d") & " -> " & fichier & " (pg_dump exit " & p.ExitCode & ")")
            Return p.ExitCode
        End Using
    End Function

    Function Local(chemin As String) As String
        Return chemin.Replace("\"c, Path.DirectorySeparatorChar)
    End Function
End Module
