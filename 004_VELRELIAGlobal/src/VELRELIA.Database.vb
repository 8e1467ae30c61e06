Imports Npgsql

Namespace Global.VELRELIA.Database

    ''' <summary>
    ''' PostgreSQL access of Global over Npgsql. Every call returns True on success and leaves the
    ''' error text in ErrorMessage. The optional Boolean (bConnect, default True) lets a call open a
    ''' closed connection itself and close it again afterwards; with False the call works on the
    ''' connection (and transaction) the caller opened, and fails if it is closed. A connection
    ''' opened with Open or by BeginTransaction(True) stays open until Close, CommitTransaction(True)
    ''' or RollbackTransaction(True). Statements and errors are appended to FichierLog when it is set.
    ''' </summary>
    Public Class BddNpgsql
        Private _Cnx As NpgsqlConnection
        Private _OuverteParTransaction As Boolean

        Public Property ConnectionString As String
        Public Property FichierLog As String
        Public Property ErrorMessage As String = ""

        Public Function IsOpen() As Boolean
            Return _Cnx IsNot Nothing AndAlso _Cnx.State = ConnectionState.Open
        End Function

        Public Function Open() As Boolean
            ErrorMessage = ""
            If IsOpen() Then Return True
            Try
                _Cnx = New NpgsqlConnection(ConnectionString)
                _Cnx.Open()
                Return True
            Catch ex As Exception
                _Cnx = Nothing
                Return Erreur("OPEN", ex)
            End Try
        End Function

        Public Function Close() As Boolean
            ErrorMessage = ""
            Try
                If _Cnx IsNot Nothing Then _Cnx.Close()
                Return True
            Catch ex As Exception
                Return Erreur("CLOSE", ex)
            Finally
                _Cnx = Nothing
                _OuverteParTransaction = False
            End Try
        End Function

        Public Function BeginTransaction(Optional ByVal bConnect As Boolean = True) As Boolean
            Dim bOuvrir As Boolean = bConnect AndAlso Not IsOpen()
            If bOuvrir AndAlso Not Open() Then Return False
            If Not Executer("BEGIN", False, Nothing, Nothing, Nothing) Then Return False
            If bOuvrir Then _OuverteParTransaction = True
            Return True
        End Function

        Public Function CommitTransaction(Optional ByVal bConnect As Boolean = True) As Boolean
            Return FinTransaction("COMMIT", bConnect)
        End Function

        Public Function RollbackTransaction(Optional ByVal bConnect As Boolean = True) As Boolean
            ' Nothing to undo on a closed connection.
            If bConnect AndAlso Not IsOpen() Then ErrorMessage = "" : Return True
            Return FinTransaction("ROLLBACK", bConnect)
        End Function

        Private Function FinTransaction(ByVal sql As String, ByVal bConnect As Boolean) As Boolean
            If Not Executer(sql, False, Nothing, Nothing, Nothing) Then Return False
            If bConnect AndAlso _OuverteParTransaction Then Return Close()
            Return True
        End Function

        ''' <summary>Fills (appends to) table tableName of dataSet with the rows of sql; a dataSet of Nothing is created.</summary>
        Public Function ExecuteSelect(ByVal sql As String, ByVal tableName As String, ByRef dataSet As DataSet, Optional ByVal bConnect As Boolean = True) As Boolean
            If dataSet Is Nothing Then dataSet = New DataSet
            Return Executer(sql, bConnect, dataSet, tableName, Nothing)
        End Function

        ''' <summary>Same, with the values of @p0, @p1... given as parameters.</summary>
        Public Function ExecuteSelect(ByVal sql As String, ByVal tableName As String, ByRef dataSet As DataSet, ByVal bConnect As Boolean, ByVal ParamArray valeurs() As Object) As Boolean
            If dataSet Is Nothing Then dataSet = New DataSet
            Return Executer(sql, bConnect, dataSet, tableName, valeurs)
        End Function

        Public Function ExecuteInsert(ByVal sql As String, Optional ByVal bConnect As Boolean = True) As Boolean
            Return Executer(sql, bConnect, Nothing, Nothing, Nothing)
        End Function

        Public Function ExecuteUpdate(ByVal sql As String, Optional ByVal bConnect As Boolean = True) As Boolean
            Return Executer(sql, bConnect, Nothing, Nothing, Nothing)
        End Function

        Public Function ExecuteDelete(ByVal sql As String, Optional ByVal bConnect As Boolean = True) As Boolean
            Return Executer(sql, bConnect, Nothing, Nothing, Nothing)
        End Function

        Public Function ExecuteCommand(ByVal sql As String, Optional ByVal bConnect As Boolean = True) As Boolean
            Return Executer(sql, bConnect, Nothing, Nothing, Nothing)
        End Function

        ''' <summary>
        ''' Runs a database function: "Nom", "Nom(arguments)" or a whole "SELECT Nom(...)". Its
        ''' result goes to the first table of dataSet when one is given, replacing the previous result.
        ''' </summary>
        Public Function ExecuteStoredProcedure(ByVal name As String, Optional ByVal dataSet As DataSet = Nothing, Optional ByVal bConnect As Boolean = True) As Boolean
            Dim sql As String = name.Trim
            If dataSet IsNot Nothing AndAlso dataSet.Tables.Contains("Table") Then dataSet.Tables("Table").Reset()
            If Not sql.StartsWith("SELECT ", StringComparison.OrdinalIgnoreCase) Then
                sql = "SELECT " & sql & If(sql.Contains("("), "", "()")
            End If
            Return Executer(sql, bConnect, dataSet, If(dataSet Is Nothing, Nothing, "Table"), Nothing)
        End Function

        Private Function Executer(ByVal sql As String, ByVal bConnect As Boolean, ByVal ds As DataSet, ByVal table As String, ByVal valeurs() As Object) As Boolean
            ErrorMessage = ""
            Dim bOuvrir As Boolean = Not IsOpen()
            If bOuvrir AndAlso Not bConnect Then
                ErrorMessage = "La connexion à la base de données n'est pas ouverte."
                Journaliser(sql & vbCrLf & "ERREUR : " & ErrorMessage)
                Return False
            End If
            If bOuvrir AndAlso Not Open() Then Return False
            Try
                Journaliser(sql)
                ' PostgreSQL 12 and later have no table OIDs: the older steps' "WITH OIDS" is read as "WITHOUT OIDS".
                Using cmd As New NpgsqlCommand(System.Text.RegularExpressions.Regex.Replace(sql, "\bWITH\s+OIDS\b", "WITHOUT OIDS", System.Text.RegularExpressions.RegexOptions.IgnoreCase), _Cnx)
                    cmd.CommandTimeout = 0
                    If valeurs IsNot Nothing Then
                        For i As Integer = 0 To valeurs.Length - 1
                            cmd.Parameters.AddWithValue("p" & i, If(valeurs(i), DBNull.Value))
                        Next
                    End If
                    If ds Is Nothing Then
                        cmd.ExecuteNonQuery()
                    Else
                        Using da As New NpgsqlDataAdapter(cmd)
                            da.Fill(ds, table)
                        End Using
                    End If
                End Using
                Return True
            Catch ex As Exception
                Return Erreur(sql, ex)
            Finally
                If bOuvrir Then
                    Dim sErreur As String = ErrorMessage
                    Close()
                    ErrorMessage = sErreur
                End If
            End Try
        End Function

        Private Function Erreur(ByVal sql As String, ByVal ex As Exception) As Boolean
            ErrorMessage = ex.Message
            Journaliser(sql & vbCrLf & "ERREUR : " & ex.Message)
            Return False
        End Function

        Private Sub Journaliser(ByVal texte As String)
            If String.IsNullOrEmpty(FichierLog) Then Return
            Try
                System.IO.File.AppendAllText(FichierLog, System.DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & texte & vbCrLf)
            Catch
            End Try
        End Sub
    End Class

End Namespace
