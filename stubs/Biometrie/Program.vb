' Stand-in for the hand-geometry reader tool TSBiometrie.exe that VELRELIA.Global runs (004_VELRELIAGlobal/src/Biometrie.vb,
' as AppDir\BIN\TSBiometrie.exe). Each reader (serial port N, PIC address P) is a file lecteurs/COM<N>_PIC<P>.xml beside
' this program (Mono keeps the caller's backslashes in its path): its hand templates (table TSBiometrie: Main_Id, Main_Detail, Main_Rejet, Main_Authorite, Main_TimeZone,
' the columns of the files Global writes and reads) and its settings (table Reglage: Seuil, Calibrage, Deblocage).
'   TSBiometrie.exe -com N -pic P -svg "file"         writes the reader's templates to file (DataSet XML with schema)
'   TSBiometrie.exe -com N -pic P -restauMpm "file"   adds or replaces the templates of file (by Main_Id)
'   TSBiometrie.exe -com N -pic P -restauBloc "file"  replaces all the reader's templates by those of file
'   TSBiometrie.exe -com N -pic P -enroll M           enrols hand M from the hand presented to the reader, i.e. the
'        template values in lecteurs/COM<N>_PIC<P>.main (read, then removed), stores it and writes it as the only row
'        of %TEMP%\LastEnroll_<P>.xml; with no hand presented it fails
'   TSBiometrie.exe -com N -pic P -cal | -seuil S | -dblc   calibrates, sets the rejection threshold, unblocks
' Exit code 0 on success, 1 on failure, 2 for bad arguments.
Imports System.IO

Module Program
    Function Main(args As String()) As Integer
        If args.Length < 5 OrElse args(0) <> "-com" OrElse args(2) <> "-pic" Then Return 2
        Dim nom As String = Path.Combine(Path.GetDirectoryName(Reflection.Assembly.GetEntryAssembly().Location.Replace("\"c, Path.DirectorySeparatorChar)), "lecteurs", "COM" & args(1) & "_PIC" & args(3))
        Directory.CreateDirectory(Path.GetDirectoryName(nom))
        Dim lecteur As DataSet = Charger(nom & ".xml")
        Dim mains As DataTable = lecteur.Tables("TSBiometrie"), reglage As DataRow = lecteur.Tables("Reglage").Rows(0)
        Dim param As String = If(args.Length > 5, args(5), Nothing)
        Console.WriteLine("TSBiometrie COM" & args(1) & " PIC" & args(3) & " " & args(4) & " " & param)
        Try
            Select Case args(4)
                Case "-svg"
                    Dim copie As New DataSet("NewDataSet")
                    copie.Tables.Add(mains.Copy())
                    copie.WriteXml(param, XmlWriteMode.WriteSchema)
                    Return 0
                Case "-restauBloc", "-restauMpm"
                    Dim recu As New DataSet
                    recu.ReadXml(param)
                    If args(4) = "-restauBloc" Then mains.Clear()
                    For Each r As DataRow In recu.Tables(0).Rows
                        Dim m As DataRow = If(mains.Rows.Find(CInt(r("Main_Id"))), mains.Rows.Add(CInt(r("Main_Id"))))
                        For Each c As String In {"Main_Detail", "Main_Rejet", "Main_Authorite", "Main_TimeZone"}
                            If recu.Tables(0).Columns.Contains(c) Then m(c) = r(c)
                        Next
                    Next
                Case "-enroll"
                    If Not File.Exists(nom & ".main") Then Console.Error.WriteLine("aucune main présentée") : Return 1
                    Dim m As DataRow = If(mains.Rows.Find(CInt(param)), mains.Rows.Add(CInt(param), Nothing, 0, 0, 0))
                    m("Main_Detail") = File.ReadAllText(nom & ".main").Trim()
                    File.Delete(nom & ".main")
                    Dim resultat As New DataSet("NewDataSet")
                    resultat.Tables.Add(mains.Clone())
                    resultat.Tables(0).ImportRow(m)
                    resultat.WriteXml(Path.Combine(Path.GetTempPath(), "LastEnroll_" & args(3) & ".xml"), XmlWriteMode.WriteSchema)
                Case "-cal" : reglage("Calibrage") = Now
                Case "-seuil" : reglage("Seuil") = CInt(param)
                Case "-dblc" : reglage("Deblocage") = Now
                Case Else : Return 2
            End Select
            lecteur.WriteXml(nom & ".xml", XmlWriteMode.WriteSchema)
            Return 0
        Catch ex As Exception
            Console.Error.WriteLine(ex.Message)
            Return 1
        End Try
    End Function

    Function Charger(fichier As String) As DataSet
        Dim ds As New DataSet("Lecteur")
        If File.Exists(fichier) Then ds.ReadXml(fichier, XmlReadMode.ReadSchema) : Return ds
        Dim t As DataTable = ds.Tables.Add("TSBiometrie")
        t.PrimaryKey = {t.Columns.Add("Main_Id", GetType(Integer))}
        t.Columns.Add("Main_Detail", GetType(String))
        For Each c As String In {"Main_Rejet", "Main_Authorite", "Main_TimeZone"}
            t.Columns.Add(c, GetType(Integer))
        Next
        Dim r As DataTable = ds.Tables.Add("Reglage")
        r.Columns.Add("Seuil", GetType(Integer))
        r.Columns.Add("Calibrage", GetType(Date))
        r.Columns.Add("Deblocage", GetType(Date))
        r.Rows.Add(0, Nothing, Nothing)
        Return ds
    End Function
End Module
