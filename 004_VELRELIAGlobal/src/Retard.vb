' Records and queries lateness passages for hosts in the database, and loads the details of one
' recorded lateness. Each shared method builds an SQL string, runs it through the shared BDD
' connection (or one passed in), and on failure shows the connection's error in a message box
' unless told not to. SavePassage overloads fill in defaults and funnel into one INSERT, and
' IsRetardExiste can be called beforehand to detect a passage already stored near the same time.
' The nested InfosRetard class loads everything in its constructor and reports problems through
' Error_Message instead of throwing, so callers must check that property after construction.
Option Explicit On
Imports VELRELIA.Database
Imports System.Resources
Imports VELRELIA.Ressources
Imports VELRELIA.Conversion.Convert
Imports VELRELIA.DateHeure.DateHeure

Public Class Retard
    ''' <summary>
    ''' Shared by every call; supplies the localized anomaly text that IsInRetard adds to Rapport
    ''' when a passage falls outside the allowed grid.
    ''' </summary>
    Private Shared rmAnomalie As New ResourceManager("VELRELIA.Ressources.Anomalie", GetType(Ressources.Ressources).Assembly)

    ''' <summary>
    ''' Counts passages for a single host: the establishment argument is 0 and the host-type
    ''' argument is -1, so only the host and date filters apply.
    ''' </summary>
    Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _DateDebut As Date, ByVal _DateFin As Date) As Integer
        Return GetNbPassages(_Hote_Id, _DateDebut, _DateFin, -1, 0)
    End Function

    ''' <summary>
    ''' Counts passages across hosts: the host argument is -1, so filtering goes by establishment
    ''' and, unless it is -1, by host type.
    ''' </summary>
    Public Shared Function GetNbPassages(ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Elecom As TypeHote, ByVal _Etab_Id As Integer) As Integer
        Return GetNbPassages(-1, _DateDebut, _DateFin, _Elecom, _Etab_Id)
    End Function

    ''' <summary>
    ''' Counts distinct Retard_Num_Serie values, so several rows sharing one serial number count
    ''' once. The date range is half-open: a row exactly at _DateFin is excluded.
    ''' </summary>
    Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Elecom As TypeHote, ByVal _Etab_Id As Integer) As Integer
        Dim sql As String
        Dim ds As DataSet

        sql = "SELECT COUNT(DISTINCT RTD_Retard.Retard_Num_Serie) AS NbPassage "
        sql &= "FROM RTD_Retard "
        sql &= "  INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = RTD_Retard.Hote_Id "
        ' "WHERE True" lets every following filter start with AND, whichever branches run.
        sql &= "WHERE True "

        If _Hote_Id <> -1 Then
            sql &= vbTab & "AND RTD_Retard.Hote_Id = " & _Hote_Id & " "
        Else
            ' For an Integer, Nothing is 0, so this tests for a non-zero establishment; with 0 the
            ' query is limited to the establishments listed by Autorisation.GetListEtab.
            If _Etab_Id <> Nothing Then
                sql &= " AND TSF_Hote.Etab_Id = " & _Etab_Id
            Else
                sql &= " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab() & ") "
            End If
        End If
        sql &= vbTab & "AND RTD_Retard.Retard_Date_Heure >= " & ToDateBDD(_DateDebut.ToString) & " "
        sql &= vbTab & "AND RTD_Retard.Retard_Date_Heure < " & ToDateBDD(_DateFin.ToString) & " "

        ' The host-type filter applies in either branch above, even when a specific host is given.
        If _Elecom <> -1 Then sql &= vbTab & "AND TSF_Hote.Hote_Elecom = " & _Elecom & " "

        ds = New DataSet
        If Not BDD.ExecuteSelect(sql, "NbPassage", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' Nothing in an Integer function returns 0, so a failed query and a count of zero give
            ' the same result to the caller.
            Return Nothing
        End If

        ' COUNT with no GROUP BY always yields exactly one row, so reading row 0 is safe even when
        ' no passage matches.
        Return ds.Tables(0).Rows(0).Item("NbPassage")
    End Function


    ''' <summary>
    ''' Decides whether a passage at _Jour is allowed by the grid of the host's division. The grid
    ''' row holds one value per weekday; the one for _Jour's day is checked with IsBitTrue at the
    ''' position GetNumMinute computes from _Jour, 5 and 06:00. A host whose division has no grid
    ''' returns True, and a failed query returns False through Nothing.
    ''' </summary>
    Public Shared Function IsInRetard(ByVal _Hote_Id As Integer, ByVal _Jour As Date) As Boolean
        Dim sql As String
        Dim ds As New DataSet
        sql = "SELECT RTD_Grille.* "
        sql &= "FROM RTD_Grille "
        sql &= vbTab & "INNER JOIN TSF_Division ON RTD_Grille.Grille_Id = TSF_Division.Grille_Id "
        sql &= vbTab & "INNER JOIN TSF_Hote ON TSF_Division.Division_Id = TSF_Hote.Division_Id "
        sql &= "WHERE TSF_Hote.Hote_Id = " & _Hote_Id & " "

        If Not BDD.ExecuteSelect(sql, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        ' If the joins match several grid rows, only the first is used.
        If ds.Tables(0).Rows.Count > 0 Then
            Dim dr As DataRow = ds.Tables(0).Rows(0)
            Dim myFormat As String = ""
            Select Case _Jour.DayOfWeek
                Case DayOfWeek.Monday : myFormat = dr.Item("Grille_Lun")
                Case DayOfWeek.Tuesday : myFormat = dr.Item("Grille_Mar")
                Case DayOfWeek.Wednesday : myFormat = dr.Item("Grille_Mer")
                Case DayOfWeek.Thursday : myFormat = dr.Item("Grille_Jeu")
                Case DayOfWeek.Friday : myFormat = dr.Item("Grille_Ven")
                Case DayOfWeek.Saturday : myFormat = dr.Item("Grille_Sam")
                Case DayOfWeek.Sunday : myFormat = dr.Item("Grille_Dim")
            End Select
            IsInRetard = IsBitTrue(myFormat, GetNumMinute(_Jour, 5, #06:00#))
            ' A rejected passage also adds a red anomaly line to Rapport, so this method has a
            ' visible side effect besides its result.
            If IsInRetard = False Then
                Rapport.Add(rmAnomalie.GetString(23), Color.Red)
            End If
        Else
            IsInRetard = True
        End If
    End Function

    ''' <summary>
    ''' Reports whether the host already has a passage strictly within five minutes either side of
    ''' the given time. Example: for 08:10 it looks for rows after 08:05 and before 08:15, so a row
    ''' at exactly 08:05 or 08:15 is not found. A failed query returns False.
    ''' </summary>
    Public Shared Function IsRetardExiste(ByVal _Hote_Id As Integer, ByVal _Retard_Date_Heure As Date) As Boolean
        Dim sql As String

        Dim ds As New DataSet()
        sql = "SELECT Hote_Id "
        sql &= "FROM RTD_Retard "
        sql &= "WHERE Hote_Id = " & _Hote_Id & " "
        sql &= vbTab & "AND Retard_Date_Heure > " & ToDateBDD(_Retard_Date_Heure.AddMinutes(-5)) & " "
        sql &= vbTab & "AND Retard_Date_Heure < " & ToDateBDD(_Retard_Date_Heure.AddMinutes(5)) & " "
        If Not BDD.ExecuteSelect(sql, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        Return ds.Tables(0).Rows.Count > 0
    End Function

    '***************************************************************************************
    Public Shared Function SavePassage(ByVal _Hote_Id As Integer, ByVal _Retard_Date_Heure As String, ByVal _Retard_Manuel As Boolean, ByVal _Retard_Acquitte As String, ByVal _Retard_Lettre As String, ByVal _Retard_Sms As Boolean, ByVal _RetardMotif_Code As String, ByVal _RetardMotif_Lib As String, ByVal _Local As Boolean, ByVal _NumSerie As String) As Boolean
        SavePassage = SavePassage(BDD, True, -1, _Hote_Id, _Retard_Date_Heure, _Retard_Manuel, _Retard_Acquitte, _Retard_Lettre, _Retard_Sms, _RetardMotif_Code, _RetardMotif_Lib, _Local, _NumSerie)
    End Function

    ''' <summary>
    ''' Same as above but with an explicit identifier; passing -1 still lets the database generate
    ''' one.
    ''' </summary>
    Public Shared Function SavePassage(ByVal _Retard_Id As Integer, ByVal _Hote_Id As Integer, ByVal _Retard_Date_Heure As String, ByVal _Retard_Manuel As Boolean, ByVal _Retard_Acquitte As String, ByVal _Retard_Lettre As String, ByVal _Retard_Sms As Boolean, ByVal _RetardMotif_Code As String, ByVal _RetardMotif_Lib As String, ByVal _Local As Boolean, ByVal _NumSerie As String) As Boolean
        SavePassage = SavePassage(BDD, True, _Retard_Id, _Hote_Id, _Retard_Date_Heure, _Retard_Manuel, _Retard_Acquitte, _Retard_Lettre, _Retard_Sms, _RetardMotif_Code, _RetardMotif_Lib, _Local, _NumSerie)
    End Function

    ''' <summary>
    ''' Allows another connection and a silent mode; -1 asks for a generated identifier.
    ''' </summary>
    Public Shared Function SavePassage(ByVal _BDD As BddNpgsql, ByVal _MessageErreur As Boolean, ByVal _Hote_Id As Integer, ByVal _Retard_Date_Heure As String, ByVal _Retard_Manuel As Boolean, ByVal _Retard_Acquitte As String, ByVal _Retard_Lettre As String, ByVal _Retard_Sms As Boolean, ByVal _RetardMotif_Code As String, ByVal _RetardMotif_Lib As String, ByVal _Local As Boolean, ByVal _NumSerie As String) As Boolean
        SavePassage = SavePassage(_BDD, _MessageErreur, -1, _Hote_Id, _Retard_Date_Heure, _Retard_Manuel, _Retard_Acquitte, _Retard_Lettre, _Retard_Sms, _RetardMotif_Code, _RetardMotif_Lib, _Local, _NumSerie)
    End Function

    ''' <summary>
    ''' Builds one INSERT whose value order must match the column list exactly. Empty date strings
    ''' and empty or missing reason code and label become SQL Null, while the serial number is
    ''' always quoted. Booleans are concatenated as their True/False text. Returns False after an
    ''' insert failure, showing the error only when _MessageErreur is True.
    ''' </summary>
    Public Shared Function SavePassage(ByVal _BDD As BddNpgsql, ByVal _MessageErreur As Boolean, ByVal _Retard_Id As Integer, ByVal _Hote_Id As Integer, ByVal _Retard_Date_Heure As String, ByVal _Retard_Manuel As Boolean, ByVal _Retard_Acquitte As String, ByVal _Retard_Lettre As String, ByVal _Retard_Sms As Boolean, ByVal _RetardMotif_Code As String, ByVal _RetardMotif_Lib As String, ByVal _Local As Boolean, ByVal _NumSerie As String) As Boolean
        Dim sql As String

        sql = "INSERT INTO RTD_Retard "
        sql &= "(Retard_Id, Hote_Id, Retard_Date_Heure, Retard_Manuel, Retard_Acquitte, Retard_Lettre, Retard_Sms, RetardMotif_Code, RetardMotif_Lib, Retard_Local, Retard_Num_Serie) "
        sql &= "VALUES ("
        If _Retard_Id <> -1 Then
            sql &= _Retard_Id & ", "
        Else
            ' NextId is evaluated by the database, so the new identifier is not known to this
            ' method.
            sql &= "NextId('RTD_Retard'), "
        End If
        sql &= _Hote_Id & ", "
        sql &= ToDateBDD(_Retard_Date_Heure) & ", "
        sql &= _Retard_Manuel & ", "
        ' Only an empty string gives Null here; unlike the reason fields, a Nothing value is not
        ' checked separately.
        If _Retard_Acquitte <> "" Then
            sql &= ToDateBDD(_Retard_Acquitte) & ", "
        Else
            sql &= "Null, "
        End If

        If _Retard_Lettre <> "" Then
            sql &= ToDateBDD(_Retard_Lettre) & ", "
        Else
            sql &= "Null, "
        End If

        sql &= _Retard_Sms & ", "
        If _RetardMotif_Code IsNot Nothing AndAlso _RetardMotif_Code <> "" Then
            sql &= ToTxtBDD(_RetardMotif_Code) & ", "
        Else
            sql &= "Null, "
        End If

        If _RetardMotif_Lib IsNot Nothing AndAlso _RetardMotif_Lib <> "" Then
            sql &= ToTxtBDD(_RetardMotif_Lib) & ", "
        Else
            sql &= "Null, "
        End If
        sql &= _Local & ", "
        ' No Null branch: an empty serial number is stored as whatever ToTxtBDD produces for it,
        ' which also affects the distinct count in GetNbPassages.
        sql &= ToTxtBDD(_NumSerie) & " "
        sql &= ")"

        If Not _BDD.ExecuteInsert(sql, False) Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If

        Return True
    End Function

    '******************************************************************************************
    '* Classe InfosRetard
    '******************************************************************************************
    Public Class InfosRetard
        '...membre
        Private _Hote_Id As Integer = 0
        ''' <summary>
        ''' Defaults such as 0, Eleve and Forfait stay in place when loading fails or no row
        ''' matches, so check Error_Message before trusting them.
        ''' </summary>
        Private _Etab_Id As Integer = 0
        Private _Hote_TypeHote As TypeHote = TypeHote.Eleve
        Private _Hote_EleNom As String = ""
        Private _Hote_ElePre As String = ""
        Private _Hote_Carte As String = ""
        Private _Hote_Carte2 As String = ""
        Private _Hote_Mode As Mode = Mode.Forfait
        Private _Hote_Carte_Pass As Boolean = False
        Private _Hote_Cas_Particulier As Boolean = False
        Private _Mode_Lib As String = ""
        Private _Regime_Lib As String = ""
        Private _Division_Divcod As String = ""
        Private _Etab_Nom As String = ""
        ''' <summary>
        ''' Empty after a successful load; otherwise holds the database error, the exception text,
        ''' or the not-found message.
        ''' </summary>
        Private _Error_Message As String = ""
        Private _Message_Eleve As String = ""
        Private _Message_Prof As String = ""

        '...propriété
        Public ReadOnly Property Hote_Id() As Integer
            Get
                Return Me._Hote_Id
            End Get
        End Property
        Public ReadOnly Property Etab_Id() As Integer
            Get
                Return Me._Etab_Id
            End Get
        End Property
        Public ReadOnly Property Hote_TypeHote() As TypeHote
            Get
                Return Me._Hote_TypeHote
            End Get
        End Property
        Public ReadOnly Property Hote_EleNom() As String
            Get
                Return Me._Hote_EleNom
            End Get
        End Property
        Public ReadOnly Property Hote_ElePre() As String
            Get
                Return Me._Hote_ElePre
            End Get
        End Property
        Public ReadOnly Property Hote_Carte() As String
            Get
                Return Me._Hote_Carte
            End Get
        End Property
        Public ReadOnly Property Hote_Carte2() As String
            Get
                Return Me._Hote_Carte2
            End Get
        End Property
        Public ReadOnly Property Hote_Mode() As Mode
            Get
                Return Me._Hote_Mode
            End Get
        End Property
        Public ReadOnly Property Hote_Carte_Pass() As Boolean
            Get
                Return Me._Hote_Carte_Pass
            End Get
        End Property
        Public ReadOnly Property Hote_Cas_Particulier() As Boolean
            Get
                Return Me._Hote_Cas_Particulier
            End Get
        End Property
        Public ReadOnly Property Mode_Lib() As String
            Get
                Return Me._Mode_Lib
            End Get
        End Property
        Public ReadOnly Property Regime_Lib() As String
            Get
                Return Me._Regime_Lib
            End Get
        End Property
        Public ReadOnly Property Division_Divcod() As String
            Get
                Return Me._Division_Divcod
            End Get
        End Property
        Public ReadOnly Property Etab_Nom() As String
            Get
                Return Me._Etab_Nom
            End Get
        End Property
        Public ReadOnly Property Error_Message() As String
            Get
                Return Me._Error_Message
            End Get
        End Property
        Public ReadOnly Property Message_Eleve() As String
            Get
                Return Me._Message_Eleve
            End Get
        End Property
        Public ReadOnly Property Message_Prof() As String
            Get
                Return Me._Message_Prof
            End Get
        End Property

        ''' <summary>
        ''' All the work happens here; nothing reloads the object afterwards.
        ''' </summary>
        Public Sub New(ByVal retardId As Integer)
            Call InitRetard(retardId)
        End Sub

        '...méthode
        Private Sub InitRetard(ByVal retardId As Integer)
            Try
                Dim sql As String = "SELECT * "
                sql &= "FROM HoteCentrale "
                sql &= vbTab & "INNER JOIN RTD_Retard ON HoteCentrale.Hote_Id = RTD_Retard.Hote_Id "
                ' LEFT JOIN keeps the record when the host has no configuration; both message
                ' fields then stay empty.
                sql &= vbTab & "LEFT JOIN RTD_Config ON HoteCentrale.Config_Id = RTD_Config.Config_Id "
                sql &= " WHERE RTD_Retard.Retard_Id = " & retardId

                Dim ds As New DataSet
                If Not BDD.ExecuteSelect(sql, "Liste", ds) Then
                    Me._Error_Message = BDD.ErrorMessage
                    Exit Sub
                End If

                If ds.Tables(0).Rows.Count > 0 Then
                    Dim dr As DataRow = ds.Tables(0).Rows(0)
                    ' IIf evaluates both branches and returns Object; Nothing converted to Integer
                    ' gives 0, so a null identifier reads as 0.
                    Me._Hote_Id = IIf(IsDBNull(dr.Item("Hote_Id")), Nothing, dr.Item("Hote_Id"))
                    Me._Hote_TypeHote = CType(IIf(IsDBNull(dr.Item("Hote_EleCom")), Nothing, dr.Item("Hote_EleCom")), TypeHote)
                    Me._Hote_Mode = CType(IIf(IsDBNull(dr.Item("Hote_Mode")), Nothing, dr.Item("Hote_Mode")), Mode)
                    ' Uses the numeric Hote_Mode value as an index into the list items, so this
                    ' relies on the list's order matching the enumeration values; an out-of-range
                    ' value throws and ends up in Error_Message.
                    Me._Mode_Lib = Liste.ListeMode.ValueListItems(Me._Hote_Mode).DisplayText
                    Me._Hote_EleNom = IIf(IsDBNull(dr.Item("Hote_EleNom")), "", dr.Item("Hote_EleNom"))
                    Me._Hote_ElePre = IIf(IsDBNull(dr.Item("Hote_ElePre")), "", dr.Item("Hote_ElePre"))
                    Me._Hote_Carte = IIf(IsDBNull(dr.Item("Hote_Carte")), "", dr.Item("Hote_Carte"))
                    Me._Hote_Carte2 = IIf(IsDBNull(dr.Item("Hote_Carte2")), "", dr.Item("Hote_Carte2"))
                    Me._Hote_Carte_Pass = IIf(IsDBNull(dr.Item("Hote_Carte_Pass")), False, dr.Item("Hote_Carte_Pass"))
                    Me._Hote_Cas_Particulier = IIf(IsDBNull(dr.Item("Hote_Cas_Particulier")), False, dr.Item("Hote_Cas_Particulier"))
                    Me._Regime_Lib = IIf(IsDBNull(dr.Item("Regime_Lib")), "", dr.Item("Regime_Lib"))
                    Me._Division_Divcod = IIf(IsDBNull(dr.Item("Division_Divcod")), "", dr.Item("Division_Divcod"))
                    Me._Etab_Id = IIf(IsDBNull(dr.Item("Etab_Id")), Nothing, dr.Item("Etab_Id"))
                    Me._Etab_Nom = IIf(IsDBNull(dr.Item("Etab_Nom")), "", dr.Item("Etab_Nom"))
                    Me._Message_Prof = IIf(IsDBNull(dr.Item("Config_Message_Prof")), "", dr.Item("Config_Message_Prof"))
                    ' Message_Eleve is filled from the Config_Message_Tut column.
                    Me._Message_Eleve = IIf(IsDBNull(dr.Item("Config_Message_Tut")), "", dr.Item("Config_Message_Tut"))
                Else
                    ' Fields set before this point keep their defaults, since no row was read.
                    Me._Error_Message = "Auncune données ne correspond à ce retard."
                    Exit Sub
                End If

            Catch ex As Exception
                ' Any exception, including a missing column or a failed conversion, is stored
                ' instead of thrown, so fields assigned before the failure keep their new values.
                Me._Error_Message = ex.Message
                Exit Sub
            End Try
        End Sub
    End Class

End Class
