''' <summary>
''' Records application events and user notes in database tables by building SQL text and running it
''' through Variables.BDD. One read method returns the latest successful synchro time for an act,
''' optionally narrowed to a sub-act; those times come from rows written by SetEvenSynchro. The
''' write methods stamp event rows with Variables.User_Nom, and every one except SetEvenSynchro also
''' stamps the current time. SetEvenService inserts or updates a payment row keyed on Paiement_Id,
''' and SetNote inserts or refreshes a note. The single-host SetEvenFiche overloads all end in the
''' five-argument version, where -1 means "store Null". Fiche, soft and synchro inserts throw with
''' the BDD error message on failure, while the service, note and delete methods return False.
''' </summary>
Public Class Evenement

#Region "Lecture"

    ''' <summary>
    ''' A sub-act of -1 means "any sub-act", so no sub-act filter is added. Only rows with
    ''' EventSynchro_Ok = True are considered.
    ''' </summary>
    Public Shared Function GetLastEventSynchroReussie(ByVal _Acte As Acte, Optional ByVal _SousActe As SousActe = CType(-1, SousActe)) As DateTime

        Dim ds As New DataSet
        Dim sSql As String

        sSql = "  SELECT MAX(EventSynchro_Date_Heure)"
        sSql += " FROM TSF_EventSynchro "
        sSql += " WHERE EventSynchro_Ok = True "
        sSql += "   AND EventSynchro_Acte = " & _Acte
        If _SousActe <> CType(-1, SousActe) Then
            sSql += " AND EventSynchro_SousActe = " & _SousActe
        End If

        ' A failed query throws with the BDD error message instead of returning a default date.
        If Variables.BDD.ExecuteSelect(sSql, "LastEventSynchroReussie", ds) = False Then Throw New Exception(Variables.BDD.ErrorMessage)

        ' The default Date (year 1, midnight) is what callers get when no successful synchro
        ' exists.
        GetLastEventSynchroReussie = CType(Nothing, Date)
        ' MAX over zero matching rows still yields one row holding NULL. The IsDBNull test is
        ' therefore what detects "never synchronised".
        If ds.Tables("LastEventSynchroReussie").Rows.Count > 0 AndAlso IsDBNull(ds.Tables("LastEventSynchroReussie").Rows(0)(0)) = False Then
            GetLastEventSynchroReussie = CType(ds.Tables("LastEventSynchroReussie").Rows(0)(0), Date)
        End If

    End Function

#End Region


#Region "Ecriture"

    Public Shared Function RemoveNote(ByVal _IdNote As Integer) As Boolean

        Dim sSql As String

        sSql = " DELETE FROM TSF_Note "
        sSql += " WHERE Note_Id = " & _IdNote

        ' Success or failure is whatever ExecuteDelete reports. Nothing checks whether a note with
        ' that id existed.
        If Variables.BDD.ExecuteDelete(sSql) = False Then Return False

        Return True

    End Function

    ''' <summary>
    ''' Uses INSERT ... SELECT, so one row is written for each TSF_Hote row whose id appears in
    ''' listHoteId, a comma-separated id list placed verbatim inside IN (...). Ids with no host row
    ''' produce no event. The CJ and period columns are always Null here.
    ''' </summary>
    Public Shared Function SetEvenFiche(ByVal listHoteId As String, ByVal _Acte As Acte, ByVal _Detail As String, ByVal detailAvecConversion As Boolean) As Boolean
        ' Long details are cut to 95 characters plus "...", e.g. a 120-character text becomes 98
        ' characters.
        If _Detail.Length > 100 Then
            _Detail = _Detail.Substring(0, 95) & "..."
        End If

        Dim sSql As String = ""
        sSql += "INSERT INTO TSF_EventFiche "
        sSql += vbTab & "(EventFiche_Id, Hote_Id, EventFiche_User, EventFiche_Acte, EventFiche_Detail, EventFiche_Date_Heure, EventFiche_CJ, Periode_Id) "
        sSql += " SELECT NextId('TSF_EventFiche'),"
        sSql += " Hote_Id,"
        sSql += Conversion.Convert.ToTxtBDD(Variables.User_Nom) & ", "
        sSql += CType(_Acte, Integer) & ", "
        ' When detailAvecConversion is False, _Detail is pasted as raw SQL, so the caller must
        ' pass an already-formed literal or expression.
        If detailAvecConversion Then
            sSql += Conversion.Convert.ToTxtBDD(_Detail) & ", "
        Else
            sSql += _Detail & ", "
        End If
        sSql += Conversion.Convert.ToDateBDD(Now) & ", "
        sSql += " Null,"
        sSql += " Null"
        sSql += " FROM TSF_Hote WHERE Hote_Id IN (" + listHoteId + ")"
        If Variables.BDD.ExecuteInsert(sSql) = False Then Throw New Exception(Variables.BDD.ErrorMessage)

        Return True
    End Function

    Public Shared Function SetEvenFiche(ByVal _Hote_Id As Long, ByVal _Acte As Acte, _
                                        ByVal _Detail As String) As Boolean
        ' -1 for both CJ and period makes the main overload store Null in both columns.
        Return SetEvenFiche(_Hote_Id, _Acte, _Detail, -1, -1)
    End Function

    Public Shared Function SetEvenFiche(ByVal _Hote_Id As Long, ByVal _Acte As Acte, ByVal _Detail As String, ByVal _NumCJ As Integer) As Boolean
        Return SetEvenFiche(_Hote_Id, _Acte, _Detail, _NumCJ, CType(-1, Integer))
    End Function

    ''' <summary>
    ''' The main single-host writer. Callers passing a Long id go through an implicit conversion to
    ''' Integer here.
    ''' </summary>
    Public Shared Function SetEvenFiche(ByVal _Hote_Id As Integer, ByVal _Acte As Acte, _
                                        ByVal _Detail As String, _
                                        ByVal _NumCJ As Integer, ByVal _Periode_Id As Integer) As Boolean

        If _Detail.Length > 100 Then _Detail = _Detail.Substring(0, 95) & "..."

        Dim sSql As String = ""
        sSql += "INSERT INTO TSF_EventFiche "
        sSql += vbTab & "(EventFiche_Id, Hote_Id, EventFiche_User, EventFiche_Acte, EventFiche_Detail, EventFiche_Date_Heure, EventFiche_CJ, Periode_Id) "
        sSql += "VALUES ("
        sSql += " NextId('TSF_EventFiche'),"
        sSql += _Hote_Id & ", "
        sSql += Conversion.Convert.ToTxtBDD(Variables.User_Nom) & ", "
        sSql += CType(_Acte, Integer) & ", "
        sSql += Conversion.Convert.ToTxtBDD(_Detail) & ", "
        sSql += Conversion.Convert.ToDateBDD(Now) & ", "
        ' IIf evaluates both branches and yields either the text Null or the number, e.g. _NumCJ =
        ' 3 appends "3," and _NumCJ = -1 appends "Null,".
        sSql += IIf(_NumCJ = -1, "Null", _NumCJ) & ","
        sSql += IIf(_Periode_Id = -1, "Null", _Periode_Id) & ")"
        If Variables.BDD.ExecuteInsert(sSql) = False Then Throw New Exception(Variables.BDD.ErrorMessage)

        Return True
    End Function

    Public Shared Function SetEvenFicheDRC(ByVal _Hote_Id As Long, ByVal _Detail As String, ByVal _Periode_Id As Integer) As Boolean

        ' Droits constatés events carry a period but never a CJ number.
        Return SetEvenFiche(_Hote_Id, Acte.DroitsConstates, _Detail, -1, _Periode_Id)

    End Function

    ''' <summary>
    ''' Upserts the TSF_EventService row for a payment. The select finds existing rows by
    ''' Paiement_Id. If none exist, or _AlwaysInsert is set, a new row is inserted; otherwise all
    ''' rows with that Paiement_Id are overwritten. The synchro time is always Now, while the
    ''' payment time comes from the caller.
    ''' </summary>
    Public Shared Function SetEvenService(ByVal _Paiement_Id As Integer, ByVal _Hote_Id As Integer, ByVal _Detail As String, ByVal _Montant As Integer, ByVal _Appli_Id As Appli, ByVal _Transaction_Id As String, ByVal _DateHeure_Paiement As DateTime, ByVal _Paiement_Ok As Boolean, Optional ByVal _AlwaysInsert As Boolean = False) As Boolean
        Dim ds As New DataSet
        Dim sSql As String

        sSql = " SELECT Paiement_Id "
        sSql += " FROM TSF_EventService"
        sSql += "   WHERE Paiement_Id = " & _Paiement_Id

        ' Unlike the fiche, soft and synchro writers, this method reports database failures by
        ' returning False rather than throwing.
        If Variables.BDD.ExecuteSelect(sSql, "Event", ds) = False Then Return False

        ' Here the detail is cut to exactly 100 characters with no "..." marker.
        If _Detail.Length > 100 Then
            _Detail = _Detail.Substring(0, 100)
        End If

        ' With _AlwaysInsert set, a payment that already has a row gets another one carrying the
        ' same Paiement_Id.
        If ds.Tables(0).Rows.Count = 0 OrElse _AlwaysInsert Then
            sSql = "INSERT INTO TSF_EventService "
            sSql += vbTab & "(EventService_Id, EventService_DateHeure_Synchro, EventService_DateHeure_Paiement, "
            sSql += " Hote_Id, EventService_Montant, Appli_Id, EventService_Detail, Transaction_Id, Paiement_Id, EventService_PaiementOk) "
            sSql += "VALUES ("
            sSql += vbTab & "NextId('TSF_EventService'), "
            sSql += Conversion.Convert.ToDateBDD(Date.Now) & ", "
            sSql += Conversion.Convert.ToDateBDD(_DateHeure_Paiement) & ", "
            sSql += _Hote_Id & ", "
            sSql += _Montant & ", "
            sSql += _Appli_Id & ","
            sSql += Conversion.Convert.ToTxtBDD(_Detail) & ", "
            ' Apostrophes are doubled before quoting, so O'B becomes 'O''B'.
            sSql += "'" & Replace(_Transaction_Id, "'", "''") & "',"
            sSql += _Paiement_Id & ","
            ' Concatenating a Boolean writes its text form, True or False, into the statement.
            sSql += _Paiement_Ok & ")"
            If Variables.BDD.ExecuteInsert(sSql) = False Then Return False
        Else
            sSql = "UPDATE TSF_EventService SET "
            sSql += " EventService_DateHeure_Synchro=" & Conversion.Convert.ToDateBDD(Date.Now) & ","
            sSql += " EventService_DateHeure_Paiement=" & Conversion.Convert.ToDateBDD(_DateHeure_Paiement) & ","
            sSql += " Hote_Id=" & _Hote_Id & ","
            sSql += " EventService_Montant=" & _Montant & ","
            sSql += " Appli_Id=" & _Appli_Id & ","
            sSql += " EventService_Detail=" & Conversion.Convert.ToTxtBDD(_Detail) & ","
            sSql += " Transaction_Id='" & Replace(_Transaction_Id, "'", "''") & "',"
            sSql += " EventService_PaiementOk=" & _Paiement_Ok
            sSql += " WHERE Paiement_Id = " & _Paiement_Id
            If Variables.BDD.ExecuteUpdate(sSql) = False Then Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes a software-level event with no host, using the same 95 + "..." truncation as the
    ''' fiche events.
    ''' </summary>
    Public Shared Function SetEvenSoft(ByVal _Acte As Acte, ByVal _Detail As String) As Boolean
        If _Detail.Length > 100 Then
            _Detail = _Detail.Substring(0, 95) & "..."
        End If

        Dim sSql As String = ""
        sSql += "INSERT INTO TSF_EventSoft "
        sSql += vbTab & "(EventSoft_Id, EventSoft_User, EventSoft_Acte, EventSoft_Detail, EventSoft_Date_Heure) "
        sSql += "VALUES ("
        sSql += vbTab & "NextId('TSF_EventSoft'), "
        sSql += Conversion.Convert.ToTxtBDD(Variables.User_Nom) & ", "
        sSql += CType(_Acte, Integer) & ", "
        sSql += Conversion.Convert.ToTxtBDD(_Detail) & ", "
        sSql += Conversion.Convert.ToDateBDD(Now) & ")"
        If Variables.BDD.ExecuteInsert(sSql) = False Then Throw New Exception(Variables.BDD.ErrorMessage)

        Return True
    End Function

    ''' <summary>
    ''' The timestamp is supplied by the caller rather than taken from Now. Rows with _Ok True are
    ''' the ones GetLastEventSynchroReussie later reads.
    ''' </summary>
    Public Shared Function SetEvenSynchro(ByVal _Acte As Acte, _
                                          ByVal _Ok As Boolean, _
                                          ByVal _Detail As String, _
                                          ByVal _DateHeure As DateTime, _
                                          Optional ByVal _SousActe As SousActe = CType(-1, SousActe)) As Boolean

        Dim sSql As String

        sSql = "INSERT INTO TSF_EventSynchro "
        sSql += vbTab & "(EventSynchro_Id, EventSynchro_User, EventSynchro_Acte, EventSynchro_Date_Heure, EventSynchro_Ok, EventSynchro_Detail "
        ' The column name and its value are each appended only when the sub-act is not -1. Both
        ' tests must stay identical or the column and value counts stop matching.
        If _SousActe <> CType(-1, SousActe) Then sSql += ", EventSynchro_SousActe"
        sSql += ") VALUES ("
        sSql += vbTab & "NextId('TSF_EventSynchro'), "
        sSql += Conversion.Convert.ToTxtBDD(Variables.User_Nom) & ", "
        sSql += CType(_Acte, Integer) & ", "
        sSql += Conversion.Convert.ToDateBDD(_DateHeure) & ", "
        sSql += Conversion.Convert.ToTxtBDD(_Ok) & ", "
        sSql += Conversion.Convert.ToTxtBDD(_Detail)
        If _SousActe <> CType(-1, SousActe) Then sSql += "," & _SousActe
        sSql += ")"
        If Variables.BDD.ExecuteInsert(sSql) = False Then Throw New Exception(Variables.BDD.ErrorMessage)

        Return True

    End Function

    ''' <summary>
    ''' Id 0 makes the two-argument overload take its insert path with an id from NextId, unless a
    ''' note with id 0 already exists.
    ''' </summary>
    Public Shared Function SetNote(ByVal _sNote As String) As Boolean
        Return SetNote(0, _sNote)
    End Function

    ''' <summary>
    ''' Looks the note up by id. A missing note is inserted; an existing note is refreshed only when
    ''' it was dated on an earlier day. A same-day note is left as it is, and the call still returns
    ''' True.
    ''' </summary>
    Public Shared Function SetNote(ByVal _IdNote As Integer, ByVal _sNote As String) As Boolean

        Dim ds As DataSet
        Dim sSql As String

        sSql = "  SELECT Note_Id, Note_Date_Heure, Note_Acquitte, Note_Rappel "
        sSql += " FROM TSF_Note "
        sSql += " WHERE Note_Id = " & _IdNote

        ds = New DataSet
        If Variables.BDD.ExecuteSelect(sSql, "Note", ds) = False Then Return False
        Dim row As DataRow
        Dim bNew As Boolean

        If ds.Tables(0).Rows.Count = 0 Then

            sSql = "INSERT INTO TSF_Note "
            sSql += " (Note_Id, User_Id_Cree, User_Id_Destine, Note_Date_Heure, Note_Texte, Note_Rappel, Note_Acquitte "
            sSql += " ) VALUES ("
            ' Only id 0 draws a fresh id; any other missing id, including -1, is inserted under
            ' that exact value.
            sSql += IIf(_IdNote = 0, "NextId('TSF_Note')", _IdNote) & ", "
            ' Creator and recipient user ids are both fixed at 1.
            sSql += 1 & ", "
            sSql += 1 & ", "
            sSql += Conversion.Convert.ToDateBDD(System.DateTime.Now.ToString()) & ", "
            sSql += Conversion.Convert.ToTxtBDD(_sNote) & ", "
            sSql += "Null, "
            sSql += "False "
            sSql += ")"

            If Variables.BDD.ExecuteInsert(sSql) = False Then Return False

        Else

            row = ds.Tables(0).Rows(0)

            ' The refresh below does not change Note_Date_Heure, so a note dated on an earlier day
            ' stays eligible on every later call.
            If CType(row("Note_Date_Heure"), DateTime).Date <> System.DateTime.Now.Date Then

                bNew = True

                ' Only note -1 keeps its text while a reminder is pending: it is left unchanged
                ' when it is not acknowledged and its Note_Rappel is a non-null time later than
                ' now.
                If _IdNote = -1 Then
                    If Not row("Note_Acquitte") AndAlso Not IsDBNull(row("Note_Rappel")) AndAlso _
                       row("Note_Rappel") <> Nothing AndAlso row("Note_Rappel") > Now Then
                        bNew = False
                    End If
                End If

                If bNew Then

                    ' The update replaces the text and clears both the reminder and the
                    ' acknowledgement, so the note shows as new again.
                    sSql = "UPDATE TSF_Note SET "
                    sSql += "   Note_Rappel = Null, Note_Acquitte = False, "
                    sSql += "   Note_Texte = " & Conversion.Convert.ToTxtBDD(_sNote) & " "
                    sSql += " WHERE Note_Id = " & _IdNote

                    If Variables.BDD.ExecuteUpdate(sSql) = False Then Return False

                End If

            End If

        End If

        Return True

    End Function

#End Region

End Class
