''' <summary>
''' Shared helpers that shorten messages, issue serial and journal piece numbers, search, reorder
''' and sort DataTable rows, store resized JPEG bytes of image files in DataSet rows, and build a
''' window title. Most methods stand alone. LoadImageDataInDataSet makes sure the byte column exists
''' and then hands each row to LoadImageDataInDataRow. The DataSet overloads of TrierDataTable pick
''' a table and pass it to the DataTable overload. GetNumSerie keeps its last result in a shared
''' field between calls, while GetNextPiece and TitleVersion read shared state from Variables.
''' </summary>
Public Class Utils
    ''' <summary>
    ''' Last value returned by GetNumSerie, shared by all callers; it is zero until the first call.
    ''' </summary>
    Private Shared NumSerieOld As Long

    Public Shared Function GetNPremieresLignes(ByVal sMsg As String, Optional ByVal nbLignesAGarder As Integer = 20) As String
        Dim sMsgFinal As String = sMsg

        ' Carriage returns are removed so that both CRLF and LF line endings split into the same
        ' lines. The input is returned unchanged, with its original endings, when it has no more
        ' lines than the limit.
        Dim tMsg() As String = sMsg.Replace(vbCr, "").Split(vbLf)

        If tMsg.Length > nbLignesAGarder Then

            sMsgFinal = ""
            For i As Integer = 0 To nbLignesAGarder - 1
                sMsgFinal += tMsg(i) & vbCrLf
            Next
            sMsgFinal += "..."

        End If

        Return sMsgFinal
    End Function

    Public Shared Function GetNumSerie() As Long
        Dim NumSerie As Long

        Do
            ' The tick count is turned into a string and one random digit is appended, so ticks
            ' 123 and digit 7 give 1237. The concatenated string is then converted implicitly to
            ' Long.
            NumSerie = (Now.Ticks.ToString() & VELRELIA.Conversion.Convert.Random(0, 9).ToString())
        Loop Until NumSerie <> NumSerieOld

        NumSerieOld = NumSerie

        Return NumSerie

    End Function

    Public Shared Function GetNextPiece() As Integer
        Dim ds As New DataSet

        ' Returns -1 when ExecuteStoredProcedure reports failure. Otherwise the first cell of the
        ' first row holds the next value of the 'Journal_Piece' sequence.
        If Not Variables.BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", ds) Then Return -1

        Return ds.Tables(0).Rows(0).Item(0)
    End Function

    Public Shared Function GetValeurFiltreeDansTable( _
        ByVal dt As DataTable, _
        ByVal sColonneId As String, _
        ByVal sValeurId As String, _
        ByVal sChampVoulu As String _
        ) As String

        ' A linear scan that returns the wanted field of the first matching row. Later duplicates
        ' are ignored.
        For Each row As DataRow In dt.Rows
            If row(sColonneId) = sValeurId Then
                Return row(sChampVoulu)
            End If
        Next

        ' No match is an exception here. SelectRowsFromDatatable returns an empty array in that
        ' case instead.
        Throw New Exception("L'identifiant ('" & sColonneId & "') de valeur " & sValeurId & " n'existe pas dans la table '" & dt.TableName & "'.")
    End Function

    ' Etant donnée une colonne de la première table d'un dataset contenant des paths d'image, 
    ' cette fonction crée une deuxième colonne avec les données binaires des images pointées ds la 1ere colonne.
    Public Shared Sub LoadImageDataInDataSet(ByRef oDataSet As DataSet,
        ByVal sNomChampCheminImage As String,
        ByVal sNomChampDonneesImage As String,
        ByVal ratioWidthByHeight As Double)

        Dim columnImg As DataColumn = oDataSet.Tables(0).Columns.Item(sNomChampDonneesImage)

        ' Columns.Item returns Nothing for an unknown name, so the Byte() column is added only the
        ' first time.
        If columnImg Is Nothing Then
            oDataSet.Tables(0).Columns.Add(New DataColumn(sNomChampDonneesImage, GetType(Byte()), Nothing, MappingType.Element))
        End If

        For Each row As DataRow In oDataSet.Tables(0).Rows
            LoadImageDataInDataRow(row, sNomChampCheminImage, sNomChampDonneesImage, ratioWidthByHeight)
        Next
    End Sub

    Public Shared Sub LoadImageDataInDataRow(ByRef oDataRow As DataRow,
        ByVal sNomChampCheminImage As String,
        ByVal sNomChampDonneesImage As String,
        ByVal ratioWidthByHeight As Double)

        ' A DBNull path becomes an empty string. An empty or missing file leaves the row's byte
        ' field unchanged.
        Dim columnCheminImage As String = CType(IIf(IsDBNull(oDataRow(sNomChampCheminImage)), "", oDataRow(sNomChampCheminImage)), String)
        columnCheminImage = columnCheminImage.Trim()

        If columnCheminImage.Length > 0 AndAlso IO.File.IsFileExist(columnCheminImage) Then
            Dim ImageStream As Image = Image.FromFile(columnCheminImage)
            Dim stream As System.IO.MemoryStream
            Dim ratioImage As Double = ImageStream.Width / ImageStream.Height

            Dim ImageOriginale As Image = ImageStream
            ' The width is kept, and the new height works out to Width / ratioWidthByHeight. For
            ' example, 800x600 with a ratio of 2 becomes 800x400.
            ImageStream = Graphisme.Image.Resize(ImageStream, ImageStream.Width, ImageStream.Height * ratioImage / ratioWidthByHeight, True, False)

            stream = New System.IO.MemoryStream()
            Try
                ImageStream.Save(stream, Drawing.Imaging.ImageFormat.Jpeg)
            Finally
                ImageStream.Dispose()
                ImageOriginale.Dispose()
            End Try

            oDataRow(sNomChampDonneesImage) = stream.ToArray()
        End If
    End Sub

    ' Description : déplacer une ligne d'un datatable
    Public Shared Sub MoveRowInsideDataTable(ByRef dt As DataTable, ByVal oldIndex As Integer, ByVal newIndex As Integer)
        Dim old_row As DataRow = dt.Rows(oldIndex)
        Dim new_row As DataRow = dt.NewRow

        ' The row's values are copied into a new row, because a DataRow cannot be inserted into
        ' its own table a second time.
        new_row.ItemArray = old_row.ItemArray
        ' The insert happens before the removal, so when newIndex is greater than oldIndex the row
        ' ends one place earlier. Moving A from 0 to 2 in A,B,C gives B,A,C.
        dt.Rows.InsertAt(new_row, newIndex)
        dt.Rows.Remove(old_row)
    End Sub

    Public Shared Function SelectRowsFromDatatable(ByVal dtTable As DataTable, ByVal sColonneRecherche As String, ByVal sValeurRecherche As String) As DataRow()
        Dim selectedDatarows As New List(Of DataRow)

        For Each dtRow As DataRow In dtTable.Rows
            ' Collects every matching row in table order and returns an empty array when none
            ' match.
            If dtRow.Item(sColonneRecherche) = sValeurRecherche Then
                selectedDatarows.Add(dtRow)
            End If
        Next

        Return selectedDatarows.ToArray
    End Function

    Public Shared Function TrierDataTable(ByVal dsSource As DataSet, ByVal tableIndex As Integer, ByVal sOrder As String) As DataTable
        Return TrierDataTable(dsSource.Tables.Item(tableIndex), sOrder)
    End Function

    Public Shared Function TrierDataTable(ByVal dsSource As DataSet, ByVal tableName As String, ByVal sOrder As String) As DataTable
        Return TrierDataTable(dsSource.Tables.Item(tableName), sOrder)
    End Function

    Public Shared Function TrierDataTable(ByVal dtSource As DataTable, ByVal sOrder As String) As DataTable
        ' clone de la structure uniquement
        Dim cloneDataTable As DataTable = dtSource.Clone()
        Dim orderedRows() As DataRow

        ' tri
        orderedRows = dtSource.Select("", sOrder)

        ' copie des données
        For Each sourceRow As DataRow In orderedRows
            Dim newRow As DataRow = cloneDataTable.NewRow()
            For Each column As DataColumn In cloneDataTable.Columns
                ' Values are copied by column name, so each clone column must exist in the source
                ' row.
                newRow.Item(column.ColumnName) = sourceRow.Item(column.ColumnName)
            Next
            cloneDataTable.Rows.Add(newRow)
        Next

        Return cloneDataTable
    End Function

    Public Shared Function TitleVersion(ByVal _Soft As String, ByVal _IpBDD As String, ByVal _PortBDD As String) As String
        Dim AppVersion As String = "V " & IO.File.GetVersion(Variables.AppDir & "\BIN\TS.exe")
        Dim AppIP As String
        Dim AppDB As String
        Dim DbLib As String
        Dim Patch As String = ""

        Dim path As String = Variables.AppDir & "\BIN\VersionTS.txt"
        Dim lecteur As System.IO.StreamReader
        If System.IO.File.Exists(path) = True Then
            Try
                lecteur = New System.IO.StreamReader(path)
                ' The first line of the version file is skipped, and the second line carries the
                ' patch stamp.
                lecteur.ReadLine()
                Dim versionAvecMinutes As String = lecteur.ReadLine
                lecteur.Close()

                Dim lastVersionMajeurCorrigee As String = 0
                Dim lastVersionMoisCorrigee As String = 0
                Dim lastVersionJourCorrigee As String = 0
                Dim lastVersionHeuresCorrigee As String = 0
                Dim lastVersionMinutesCorrigee As String = 0
                ' For "2405141030", the first two characters give "24", then month "05" and day
                ' "14" are read from the end, so Patch is " (14/05/24)". If the file has no second
                ' line, or the line is too short, the exception is caught and the text reads
                ' "patch non reconnu".
                If versionAvecMinutes.Length > 0 Then
                    lastVersionMajeurCorrigee = CInt(versionAvecMinutes.Substring(0, 2))
                    lastVersionMoisCorrigee = versionAvecMinutes.Substring(versionAvecMinutes.Length - 8, 2)
                    lastVersionJourCorrigee = versionAvecMinutes.Substring(versionAvecMinutes.Length - 6, 2)
                    lastVersionHeuresCorrigee = versionAvecMinutes.Substring(versionAvecMinutes.Length - 4, 2)
                    lastVersionMinutesCorrigee = versionAvecMinutes.Substring(versionAvecMinutes.Length - 2, 2)

                    Patch = " (" & lastVersionJourCorrigee & "/" & lastVersionMoisCorrigee & "/" & lastVersionMajeurCorrigee & ")"
                End If

            Catch ex As Exception
                Patch = " (patch non reconnu)"
            End Try
        End If

        AppDB = GlobalInit.GetDBName()
        DbLib = ""
        ' The database name is shown only when it is non-empty and differs from "TurboSelf".
        If (AppDB.Length <> 0) AndAlso Not AppDB = "TurboSelf" Then
            DbLib = " Base=" & "'" & AppDB & "'"
        End If

        If Not _IpBDD = "" Then
            Try
                ' Shows the DNS host name for the address. If the lookup throws, the raw address
                ' and port are shown instead.
                AppIP = "Serveur : " & System.Net.Dns.GetHostEntry(_IpBDD).HostName & " (" & _IpBDD & ":" & _PortBDD & DbLib & ")"
            Catch ex As Exception
                AppIP = "Serveur : " & _IpBDD & ":" & _PortBDD & DbLib
            End Try
        Else
            AppIP = "Ce PC est le serveur (" & VELRELIA.Environnement.Environnement.GetMachineName & " : " & VELRELIA.Environnement.Environnement.GetIpAdresse & ":" & _PortBDD & DbLib & ")"
        End If

        Dim AppName As String
        Dim AppUser As String
        Select Case _Soft.ToUpper
            Case "TS"
                AppName = "TURBO-Self OPTIMUM"
                AppUser = "Utilisateur : " & Variables.User_Nom
            Case "DRC"
                AppName = "DROITS CONSTATES"
                AppUser = "Utilisateur : " & Variables.User_Nom
            Case "SELF"
                AppName = "SELF"
                ' The SELF title shows "Non identifié" when the current user is
                ' Constantes.ID_USER_HYPER.
                AppUser = "Utilisateur : " & IIf(Variables.User_Id = Constantes.ID_USER_HYPER, "Non identifié", Variables.User_Nom)
            Case "CENTRALE"
                AppName = "CENTRALE"
                AppUser = ""
            Case Else
                AppName = _Soft.ToUpper
                AppUser = ""
        End Select
        TitleVersion = AppName & "  " & AppVersion & Patch & "    " & AppIP & "    " & AppUser
    End Function


End Class
