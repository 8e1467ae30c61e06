' The Resto class looks up restaurant default accounts, meal time windows, allowed passage counts,
' meal limits and passage counts. Account lookups map a host type to a cafeteria or self-service
' account kind and pass it to Data.GetDefaultCompte. Time lookups read start and end times per
' usage from ConfigGeneral. The query methods build SQL text over TSC_Journal joined to
' TSC_JournalResto, run it with BDD.ExecuteSelect, and turn a failure into a message box, a zero
' or Nothing. Every GetNbPassages overload ends in the ten-argument version, where -1 means no
' filter for host, terminal and host type, and 0 means no single establishment.
Option Strict Off
Option Explicit On

Imports VELRELIA.Data
Imports VELRELIA.DataClass

Partial Public Class Resto

    ''' <summary>
    ''' Fills both ByRef account ids with the establishment's default cafeteria account for the host
    ''' type. For a host type outside these four cases no call is made, so the ByRef arguments keep
    ''' the values the caller passed in.
    ''' </summary>
    Public Shared Sub GetCompteCafet(ByVal _Hote_EleCom As TypeHote, ByVal _Etab_Id As Integer, ByRef _Compte_Id4 As Integer, ByRef _Compte_Id7 As Integer)
        Select Case _Hote_EleCom
            Case TypeHote.Eleve
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.CafetEleves, _Compte_Id4, _Compte_Id7)
            Case TypeHote.Commensal
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.CafetCommensaux, _Compte_Id4, _Compte_Id7)
            Case TypeHote.Stagiaire
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.CafetStagiaires, _Compte_Id4, _Compte_Id7)
            Case TypeHote.Jetable
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.CafetJetables, _Compte_Id4, _Compte_Id7)
        End Select
    End Sub

    ''' <summary>
    ''' Self-service counterpart of GetCompteCafet. The branches are the same, but each host type
    ''' maps to its Self account kind; an unmatched host type leaves the ByRef ids unchanged.
    ''' </summary>
    Public Shared Sub GetCompteSelf(ByVal _Hote_EleCom As TypeHote, ByVal _Etab_Id As Integer, ByRef _Compte_Id4 As Integer, ByRef _Compte_Id7 As Integer)
        Select Case _Hote_EleCom
            Case TypeHote.Eleve
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.SelfEleves, _Compte_Id4, _Compte_Id7)
            Case TypeHote.Commensal
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.SelfCommensaux, _Compte_Id4, _Compte_Id7)
            Case TypeHote.Stagiaire
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.SelfStagiaires, _Compte_Id4, _Compte_Id7)
            Case TypeHote.Jetable
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.SelfJetables, _Compte_Id4, _Compte_Id7)
        End Select
    End Sub

    ''' <summary>
    ''' Returns the configured start time of the meal. Any other usage, such as Tous, falls back to
    ''' the current time of day, rebuilt from the long-time text of Date.Now so sub-second precision
    ''' is dropped.
    ''' </summary>
    Public Shared Function GetHeureDebutRepas(ByVal _Usage As Usage) As Date

        Select Case _Usage
            Case Usage.Petit_Dejeuner
                GetHeureDebutRepas = ConfigGeneral.Config_Pdj_Debut
            Case Usage.Collation
                GetHeureDebutRepas = ConfigGeneral.Config_Coll_Debut
            Case Usage.Dejeuner
                GetHeureDebutRepas = ConfigGeneral.Config_Dej_Debut
            Case Usage.Gouter
                GetHeureDebutRepas = ConfigGeneral.Config_Gout_Debut
            Case Usage.Diner
                GetHeureDebutRepas = ConfigGeneral.Config_Din_Debut
            Case Else
                GetHeureDebutRepas = CDate(Date.Now.ToLongTimeString)
        End Select

    End Function

    ''' <summary>
    ''' Same mapping as GetHeureDebutRepas, but returns the configured end time, with the same
    ''' current-time fallback for usages not listed.
    ''' </summary>
    Public Shared Function GetHeureFinRepas(ByVal _Usage As Usage) As Date

        Select Case _Usage
            Case Usage.Petit_Dejeuner
                GetHeureFinRepas = ConfigGeneral.Config_Pdj_Fin
            Case Usage.Collation
                GetHeureFinRepas = ConfigGeneral.Config_Coll_Fin
            Case Usage.Dejeuner
                GetHeureFinRepas = ConfigGeneral.Config_Dej_Fin
            Case Usage.Gouter
                GetHeureFinRepas = ConfigGeneral.Config_Gout_Fin
            Case Usage.Diner
                GetHeureFinRepas = ConfigGeneral.Config_Din_Fin
            Case Else
                GetHeureFinRepas = CDate(Date.Now.ToLongTimeString)
        End Select

    End Function

    ''' <summary>
    ''' Either loads the configured window for the usage or widens the caller's window so it covers
    ''' the configured one. With a caller window of 11:30–13:00 and a configured one of 11:00–14:00,
    ''' the result is 11:00–14:00; a caller window of 10:00–15:00 is kept as is.
    ''' </summary>
    Public Shared Sub GetHeuresRepas(ByVal _Usage As Usage, ByRef _Debut As Date, ByRef _Fin As Date)

        ' Only _Debut is tested for the default Date. A caller who sets _Debut but leaves _Fin at
        ' its default goes to the widening branch, where that default end is earlier than any
        ' configured end and is replaced. Usages not listed leave both bounds untouched in either
        ' branch.
        If _Debut = Nothing Then
            Select Case _Usage
                Case Usage.Petit_Dejeuner
                    _Debut = ConfigGeneral.Config_Pdj_Debut
                    _Fin = ConfigGeneral.Config_Pdj_Fin
                Case Usage.Collation
                    _Debut = ConfigGeneral.Config_Coll_Debut
                    _Fin = ConfigGeneral.Config_Coll_Fin
                Case Usage.Dejeuner
                    _Debut = ConfigGeneral.Config_Dej_Debut
                    _Fin = ConfigGeneral.Config_Dej_Fin
                Case Usage.Gouter
                    _Debut = ConfigGeneral.Config_Gout_Debut
                    _Fin = ConfigGeneral.Config_Gout_Fin
                Case Usage.Diner
                    _Debut = ConfigGeneral.Config_Din_Debut
                    _Fin = ConfigGeneral.Config_Din_Fin

            End Select
        Else
            ' Each bound moves only outward: the earlier start and the later end win, so the
            ' result is the span covering both windows.
            Select Case _Usage
                Case Usage.Petit_Dejeuner
                    If _Debut > ConfigGeneral.Config_Pdj_Debut Then _Debut = ConfigGeneral.Config_Pdj_Debut
                    If _Fin < ConfigGeneral.Config_Pdj_Fin Then _Fin = ConfigGeneral.Config_Pdj_Fin
                Case Usage.Collation
                    If _Debut > ConfigGeneral.Config_Coll_Debut Then _Debut = ConfigGeneral.Config_Coll_Debut
                    If _Fin < ConfigGeneral.Config_Coll_Fin Then _Fin = ConfigGeneral.Config_Coll_Fin
                Case Usage.Dejeuner
                    If _Debut > ConfigGeneral.Config_Dej_Debut Then _Debut = ConfigGeneral.Config_Dej_Debut
                    If _Fin < ConfigGeneral.Config_Dej_Fin Then _Fin = ConfigGeneral.Config_Dej_Fin
                Case Usage.Gouter
                    If _Debut > ConfigGeneral.Config_Gout_Debut Then _Debut = ConfigGeneral.Config_Gout_Debut
                    If _Fin < ConfigGeneral.Config_Gout_Fin Then _Fin = ConfigGeneral.Config_Gout_Fin
                Case Usage.Diner
                    If _Debut > ConfigGeneral.Config_Din_Debut Then _Debut = ConfigGeneral.Config_Din_Debut
                    If _Fin < ConfigGeneral.Config_Din_Fin Then _Fin = ConfigGeneral.Config_Din_Fin
            End Select
        End If

    End Sub

#Region "GetJoursRepas"
    ''' <summary>
    ''' Returns the subset of the given days on which the host has a valid restaurant passage, as
    ''' 'DD/MM/YY' strings. _Jours is put into the SQL IN list verbatim, so it must already be a
    ''' comma-separated list of quoted day strings in that same format. On a query failure it shows
    ''' the database error and returns Nothing.
    ''' </summary>
    Public Shared Function GetJoursRepas(ByVal _Hote_Id As Integer, ByVal _Jours As String, ByVal _Acte As Acte, ByVal _Usage As Usage, Optional ByVal _OnlyPlateauStd As Boolean = True) As String()

        Dim _Sql As String = "SELECT DISTINCT TO_CHAR(Journal_Date_Heure_Action, 'DD/MM/YY') As Jour "
        _Sql &= "FROM TSC_Journal "
        _Sql &= "	INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id "
        _Sql &= "	LEFT JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id "

        _Sql &= "WHERE TSC_Journal.Journal_Passage_Ok "

        _Sql &= "	AND TSC_Journal.Hote_Id = " & _Hote_Id & " "
        ' With _OnlyPlateauStd, cafeteria passages count only when flagged as a plateau, and any
        ' other act counts self passages plus Venda passages flagged as a plateau. Without it, the
        ' act filter is applied only when _Acte is not the enum's zero value, which is what
        ' comparing to Nothing tests under these options.
        If _OnlyPlateauStd Then
            If _Acte = Acte.Cafeteria Then
                _Sql &= "	AND TSC_Journal.Journal_Acte = " & CInt(_Acte) & " "
                _Sql &= "	AND TSC_JournalResto.JournalResto_Cft_Plateau "
            Else
                _Sql &= "	AND (TSC_Journal.Journal_Acte = " & Acte.Self
                _Sql &= "        OR "
                _Sql &= "	     (TSC_Journal.Journal_Acte = " & Acte.Venda & " AND TSC_JournalResto.JournalResto_Cft_Plateau) "
                _Sql &= "       )"
            End If
        ElseIf _Acte <> Nothing Then
            _Sql &= "	AND TSC_Journal.Journal_Acte = " & CInt(_Acte) & " "
        End If

        ' Usage.Tous disables the usage filter so every meal type is counted.
        If _Usage <> Usage.Tous Then
            _Sql &= "	AND TSC_Journal.Journal_Usage = " & CInt(_Usage) & " "
        End If

        ' Days are matched as formatted text, not as date ranges, so the format here must match
        ' both the Jour column above and the caller's list.
        _Sql &= "	AND TO_CHAR(Journal_Date_Heure_Action, 'DD/MM/YY') IN (" & _Jours & ") "

        Dim ds As New DataSet()
        If Not BDD.ExecuteSelect(_Sql, "JourRepas", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        Dim dr As DataRow
        Dim Result As String = ""
        ' Joins the distinct day strings with commas so that Split can turn them back into an
        ' array.
        For Each dr In ds.Tables("JourRepas").Rows
            If Result <> "" Then Result &= ","
            Result &= dr("Jour")
        Next

        ' When no row matches, Result is empty and Split returns a one-element array holding an
        ' empty string, not an empty array.
        Return Result.Split(",")

    End Function
#End Region


#Region "GetNbPassageAutorise"

    ''' <summary>
    ''' Looks up the establishment's self-service settings in ListExploitSelf by _Etab_Id and uses
    ''' the settings-based overload.
    ''' </summary>
    Public Shared Function GetExploitSelf_NbPassageAutorise(ByVal _Hote_Elecom As TypeHote, ByVal _Hote_Mode As Mode, ByVal _Etab_Id As Integer) As Integer
        Dim _ExploitSelf As TSF_ExploitSelf = ListExploitSelf.Item(_Etab_Id)
        Return GetExploitSelf_NbPassageAutorise(_Hote_Elecom, _Hote_Mode, _ExploitSelf)
    End Function

    ''' <summary>
    ''' Picks the allowed-passage count for the host type and payment mode from the self-service
    ''' settings. ForfaitModule returns 1 only when both the money and the package counts are 1, and
    ''' 2 otherwise; with Arg = 1 and For = 3 it gives 2. Host type Jetable, or a mode not listed,
    ''' leaves the result at 0.
    ''' </summary>
    Public Shared Function GetExploitSelf_NbPassageAutorise(ByVal _Hote_Elecom As TypeHote, ByVal _Hote_Mode As Mode, ByVal _ExploitSelf As TSF_ExploitSelf) As Integer
        Dim _Result As Integer = 0
        Select Case _Hote_Elecom
            Case TypeHote.Eleve
                Select Case _Hote_Mode
                    Case Mode.Argent
                        _Result = _ExploitSelf.ExploitSelf_NbMulti_Elv_Arg
                    Case Mode.Forfait
                        _Result = _ExploitSelf.ExploitSelf_NbMulti_Elv_For
                    Case Mode.ForfaitModule
                        If _ExploitSelf.ExploitSelf_NbMulti_Elv_Arg = 1 AndAlso _ExploitSelf.ExploitSelf_NbMulti_Elv_For = 1 Then
                            _Result = 1
                        Else
                            _Result = 2
                        End If
                End Select
            Case TypeHote.Commensal
                Select Case _Hote_Mode
                    Case Mode.Argent
                        _Result = _ExploitSelf.ExploitSelf_NbMulti_Com_Arg
                    Case Mode.Forfait
                        _Result = _ExploitSelf.ExploitSelf_NbMulti_Com_For
                    Case Mode.ForfaitModule
                        If _ExploitSelf.ExploitSelf_NbMulti_Com_Arg = 1 AndAlso _ExploitSelf.ExploitSelf_NbMulti_Com_For = 1 Then
                            _Result = 1
                        Else
                            _Result = 2
                        End If
                End Select
            Case TypeHote.Stagiaire
                Select Case _Hote_Mode
                    Case Mode.Argent
                        _Result = _ExploitSelf.ExploitSelf_NbMulti_Stg_Arg
                    Case Mode.Forfait
                        _Result = _ExploitSelf.ExploitSelf_NbMulti_Stg_For
                    Case Mode.ForfaitModule
                        If _ExploitSelf.ExploitSelf_NbMulti_Stg_Arg = 1 AndAlso _ExploitSelf.ExploitSelf_NbMulti_Stg_For = 1 Then
                            _Result = 1
                        Else
                            _Result = 2
                        End If
                End Select
        End Select
        Return _Result
    End Function

    Public Shared Function GetLimiteCouvert(ByVal _Appli As Appli, ByVal _Usage As Usage, ByVal _Borne As Integer, ByVal JourDeLaSemaine As DayOfWeek) As Integer
        'retourne le nombre de couvert dans la table des limites pour le jour encours

        Dim strBorneUsed As String = ""
        ' Builds an OR list of bit tests, one for each terminal whose bit is set in _Borne, over
        ' the number of terminals the application uses. For Ctr = 3 the mask is 2^2 = 4, so the
        ' test is LimiteCouvert_Borne & 4 = 4. If no bit matches, the list stays empty and no
        ' terminal filter is added.
        Dim dsLimiteCouvert As New DataSet
        For Ctr = 1 To ListAppli(_Appli).Appli_Nb_Bornes_Used
            If Conversion.Convert.IsBitTrue(_Borne, Ctr) Then
                Dim BorneBit As Integer = CInt(2 ^ (Ctr - 1))
                If strBorneUsed <> "" Then strBorneUsed &= vbTab & "OR "
                strBorneUsed &= "LimiteCouvert_Borne & " & BorneBit & " = " & BorneBit
            End If
        Next


        Dim Sql As String = ""
        Sql = "SELECT "
        Sql &= " CASE "
        ' Each WHEN compares two constants, so the database picks the single day column for the
        ' given weekday; the tabs only separate the clauses.
        Sql &= vbTab & "WHEN " & CInt(JourDeLaSemaine) & " = " & CInt(DayOfWeek.Monday) & " THEN LimiteCouvert_Lun"
        Sql &= vbTab & "WHEN " & CInt(JourDeLaSemaine) & " = " & CInt(DayOfWeek.Tuesday) & " THEN LimiteCouvert_Mar"
        Sql &= vbTab & "WHEN " & CInt(JourDeLaSemaine) & " = " & CInt(DayOfWeek.Wednesday) & " THEN LimiteCouvert_Mer"
        Sql &= vbTab & "WHEN " & CInt(JourDeLaSemaine) & " = " & CInt(DayOfWeek.Thursday) & " THEN LimiteCouvert_Jeu"
        Sql &= vbTab & "WHEN " & CInt(JourDeLaSemaine) & " = " & CInt(DayOfWeek.Friday) & " THEN LimiteCouvert_Ven"
        Sql &= vbTab & "WHEN " & CInt(JourDeLaSemaine) & " = " & CInt(DayOfWeek.Saturday) & " THEN LimiteCouvert_Sam"
        Sql &= vbTab & "WHEN " & CInt(JourDeLaSemaine) & " = " & CInt(DayOfWeek.Sunday) & " THEN LimiteCouvert_Dim"
        Sql &= " END As NbCouvert "
        Sql &= vbTab & "FROM TSF_LimiteCouvert"
        Sql &= " WHERE Appli_Id = " & _Appli
        Sql &= vbTab & "AND LimiteCouvert_Usage = " & _Usage
        ' The terminal filter is wrapped in parentheses so that its ORs do not escape the AND
        ' conditions on application and usage.
        If strBorneUsed <> "" Then Sql &= "   AND (" & strBorneUsed & ")"

        Dim ds As New DataSet
        ' A failed query or no matching row both give 0. When several rows match, only the first
        ' one returned is used.
        If Not BDD.ExecuteSelect(Sql, "LimiteCouvert", ds) Then Return 0
        If ds.Tables(0).Rows.Count > 0 Then Return CInt(ds.Tables(0).Rows(0)("NbCouvert"))
        Return 0
    End Function
#End Region

#Region "GetNbPassages"

    ''' <summary>
    ''' Counts a host's passages over all terminals and host types, with the plateau filter off and
    ''' the authorised establishments as scope, since the host id takes precedence.
    ''' </summary>
    Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, _
                                ByVal _DateDebut As DateTime, ByVal _DateFin As Date) As Integer
        Return GetNbPassages(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin, -1, -1)
    End Function

    Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, _
                             ByVal _DateDebut As DateTime, ByVal _DateFin As Date, ByVal _bAfficheMessageBox As Boolean) As Integer
        ' Same as the plain host overload, but the caller decides whether a query error shows a
        ' message box.
        Return GetNbPassages(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin, -1, -1, False, 0, _bAfficheMessageBox)
    End Function

    Public Shared Function GetNbPassages(ByVal _Acte As Acte, ByVal _Usage As Usage, _
                              ByVal _DateDebut As DateTime, ByVal _DateFin As Date) As Integer
        ' Host -1 counts every host and token passage in the authorised establishments, with no
        ' terminal or host type filter.
        Return GetNbPassages(-1, _Acte, _Usage, _DateDebut, _DateFin, -1, -1)
    End Function

    Public Shared Function GetNbPassages(ByVal _Acte As Acte, ByVal _Usage As Usage, _
                         ByVal _DateDebut As DateTime, ByVal _DateFin As Date, ByVal _Elecom As TypeHote) As Integer
        ' Counts all passages of one host type across the authorised establishments.
        Return GetNbPassages(-1, _Acte, _Usage, _DateDebut, _DateFin, -1, _Elecom)
    End Function

    Public Shared Function GetNbPassages(ByVal _Acte As Acte, ByVal _Usage As Usage, _
                         ByVal _DateDebut As DateTime, ByVal _DateFin As Date, ByVal _Elecom As TypeHote, ByVal _Etab_Id As Integer) As Integer
        ' Counts all passages of one host type within a single establishment.
        Return GetNbPassages(-1, _Acte, _Usage, _DateDebut, _DateFin, -1, _Elecom, False, _Etab_Id)
    End Function

    Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, _
                                ByVal _DateDebut As DateTime, ByVal _DateFin As Date, ByVal _Borne As Integer) As Integer
        ' Restricts a host's passage count to one terminal value.
        Return GetNbPassages(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin, _Borne, -1)
    End Function

    Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, _
                                ByVal _DateDebut As DateTime, ByVal _DateFin As Date, ByVal _Borne As Integer, ByVal _Elecom As TypeHote) As Integer
        Return GetNbPassages(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin, _Borne, _Elecom, False)
    End Function

    Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, _
                                ByVal _DateDebut As DateTime, ByVal _DateFin As Date, ByVal _Borne As Integer, ByVal _Elecom As TypeHote, ByVal _OnlyPlateauStd As Boolean) As Integer
        ' Establishment 0 makes the scope the authorised establishment list whenever no host id is
        ' given.
        Return GetNbPassages(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin, _Borne, _Elecom, _OnlyPlateauStd, 0)
    End Function

    Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, _
                            ByVal _DateDebut As DateTime, ByVal _DateFin As Date, ByVal _Borne As Integer, ByVal _Elecom As TypeHote, ByVal _OnlyPlateauStd As Boolean, ByVal _Etab_Id As Integer) As Integer
        ' Error messages are shown by default on this path.
        Return GetNbPassages(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin, _Borne, _Elecom, _OnlyPlateauStd, _Etab_Id, True)
    End Function

    ''' <summary>
    ''' Builds and runs one COUNT query from the given filters. Host, terminal and host type are
    ''' skipped at -1, usage at -1 or Tous, and the end date when it is the default Date. A failed
    ''' query returns 0, with a message only if _bAfficheMessageBox is set.
    ''' </summary>
    Public Shared Function GetNbPassages(ByVal _Hote_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, _
                        ByVal _DateDebut As DateTime, ByVal _DateFin As Date, ByVal _Borne As Integer, ByVal _Elecom As TypeHote, ByVal _OnlyPlateauStd As Boolean, ByVal _Etab_Id As Integer, ByVal _bAfficheMessageBox As Boolean) As Integer

        Dim _Sql As String = "SELECT COUNT(TSC_Journal.Journal_Num_Serie) AS NbPassage "
        _Sql &= "FROM TSC_Journal "
        _Sql &= "	INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id "
        _Sql &= "	LEFT JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id "
        _Sql &= "	LEFT JOIN TSF_Jet ON TSC_Journal.Jet_Id = TSF_Jet.Jet_Id "
        _Sql &= "	LEFT JOIN TSF_JetDistrib ON TSF_Jet.JetDistrib_Id = TSF_JetDistrib.JetDistrib_Id "
        _Sql &= " WHERE TSC_Journal.Journal_Passage_Ok "

        ' The scope is taken in this order: a host id, then one establishment, then the authorised
        ' establishment list from Autorisation.GetListEtab. The establishment tests check either
        ' the host's establishment or the establishment of the token's distributor; the left joins
        ' let token passages with no host still be counted.
        If _Hote_Id <> -1 Then
            _Sql &= "	AND TSC_Journal.Hote_Id = " & _Hote_Id & " "
        ElseIf _Etab_Id <> 0 Then
            _Sql &= " AND (TSF_Hote.Etab_Id = " & _Etab_Id
            _Sql &= "   OR TSF_JetDistrib.Etab_Id = " & _Etab_Id & ")"
        Else
            _Sql &= " AND (TSF_Hote.Etab_Id IN " & "(" & Autorisation.GetListEtab & ")"
            _Sql &= "   OR TSF_JetDistrib.Etab_Id IN " & "(" & Autorisation.GetListEtab & "))"
        End If
        ' The plateau restriction applies only to cafeteria acts; for other acts _OnlyPlateauStd
        ' has no effect.
        If _Acte = Acte.Cafeteria Then
            If _OnlyPlateauStd Then
                _Sql &= "	AND TSC_JournalResto.JournalResto_Cft_Plateau "
            End If
        End If

        _Sql &= "	AND TSC_Journal.Journal_Acte = " & CInt(_Acte) & " "

        If _Usage <> -1 AndAlso _Usage <> Usage.Tous Then
            _Sql &= "	AND TSC_Journal.Journal_Usage = " & CInt(_Usage) & " "
        End If

        ' The date range is half-open, [debut, fin): a passage exactly at _DateFin is excluded, so
        ' consecutive periods do not count it twice.
        _Sql &= "	AND TSC_Journal.Journal_Date_Heure_Action >= " & Conversion.Convert.ToDateBDD(_DateDebut.ToString) & " "

        If _DateFin <> Nothing Then
            _Sql &= "	AND TSC_Journal.Journal_Date_Heure_Action < " & Conversion.Convert.ToDateBDD(_DateFin.ToString) & " "
        End If

        If _Borne <> -1 Then
            _Sql &= "	AND TSC_JournalResto.JournalResto_Borne = " & _Borne & " "
        End If

        ' Filtering on TSF_Hote.Hote_Elecom also drops token-only passages, because their
        ' left-joined host columns are null and the comparison fails.
        If _Elecom <> -1 Then
            _Sql &= "	AND TSF_Hote.Hote_Elecom = " & CInt(_Elecom) & " "
        End If

        Dim ds As New DataSet()
        If Not BDD.ExecuteSelect(_Sql, "NbPassage", ds) Then
            If _bAfficheMessageBox Then MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        ' COUNT with no GROUP BY always returns exactly one row, so Rows(0) exists even when
        ' nothing matches.
        Return CInt(ds.Tables(0).Rows(0)("NbPassage"))

    End Function

    ''' <summary>
    ''' Same filters and scope rules as the main GetNbPassages, but counts only passages that have
    ''' an invoice (Facture_Id set). A query error always shows a message box before returning 0.
    ''' </summary>
    Public Shared Function GetNbPassagesFactures(ByVal _Hote_Id As Integer, ByVal _Acte As Acte, ByVal _Usage As Usage, _
                        ByVal _DateDebut As DateTime, ByVal _DateFin As Date, ByVal _Borne As Integer, ByVal _Elecom As TypeHote, ByVal _OnlyPlateauStd As Boolean, ByVal _Etab_Id As Integer) As Integer

        Dim _Sql As String = "SELECT COUNT(TSC_Journal.Journal_Num_Serie) AS NbPassage "
        _Sql &= "FROM TSC_Journal "
        _Sql &= "	INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id "
        _Sql &= "	LEFT JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id "
        _Sql &= "	LEFT JOIN TSF_Jet ON TSC_Journal.Jet_Id = TSF_Jet.Jet_Id "
        _Sql &= "	LEFT JOIN TSF_JetDistrib ON TSF_Jet.JetDistrib_Id = TSF_JetDistrib.JetDistrib_Id "
        _Sql &= " WHERE TSC_Journal.Journal_Passage_Ok "
        _Sql &= "   AND TSC_JournalResto.Facture_Id IS NOT Null "

        If _Hote_Id <> -1 Then
            _Sql &= "	AND TSC_Journal.Hote_Id = " & _Hote_Id & " "
        ElseIf _Etab_Id <> 0 Then
            _Sql &= " AND (TSF_Hote.Etab_Id = " & _Etab_Id
            _Sql &= "   OR TSF_JetDistrib.Etab_Id = " & _Etab_Id & ")"
        Else
            _Sql &= " AND (TSF_Hote.Etab_Id IN " & "(" & Autorisation.GetListEtab & ")"
            _Sql &= "   OR TSF_JetDistrib.Etab_Id IN " & "(" & Autorisation.GetListEtab & "))"
        End If
        If _Acte = Acte.Cafeteria Then
            If _OnlyPlateauStd Then
                _Sql &= "	AND TSC_JournalResto.JournalResto_Cft_Plateau "
            End If
        End If

        _Sql &= "	AND TSC_Journal.Journal_Acte = " & CInt(_Acte) & " "

        If _Usage <> -1 AndAlso _Usage <> Usage.Tous Then
            _Sql &= "	AND TSC_Journal.Journal_Usage = " & CInt(_Usage) & " "
        End If

        _Sql &= "	AND TSC_Journal.Journal_Date_Heure_Action >= " & Conversion.Convert.ToDateBDD(_DateDebut.ToString) & " "

        If _DateFin <> Nothing Then
            _Sql &= "	AND TSC_Journal.Journal_Date_Heure_Action < " & Conversion.Convert.ToDateBDD(_DateFin.ToString) & " "
        End If

        If _Borne <> -1 Then
            _Sql &= "	AND TSC_JournalResto.JournalResto_Borne = " & _Borne & " "
        End If

        If _Elecom <> -1 Then
            _Sql &= "	AND TSF_Hote.Hote_Elecom = " & CInt(_Elecom) & " "
        End If

        Dim ds As New DataSet()
        If Not BDD.ExecuteSelect(_Sql, "NbPassage", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        Return CInt(ds.Tables(0).Rows(0)("NbPassage"))

    End Function

#End Region

#Region "GetNbPoints"

    ''' <summary>
    ''' Works out how many meals the balance pays for at the host's tariff and returns the leftover
    ''' through _ResteSolde. The balance is converted to centimes (x100) because the tariff from
    ''' Data.GetTarif is used in those units here.
    ''' </summary>
    Public Shared Function GetNbPoints(ByVal _Hote_Id As Integer, ByVal _Hote_EleCom As TypeHote, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByRef _ResteSolde As Integer, ByVal _SoldeCompte As Integer) As Integer

        Dim _NbPoints As Integer

        Dim _SoldeCompteCentimes As Integer
        _SoldeCompteCentimes = _SoldeCompte * 100

        Dim _Tarif As Integer
        Data.GetTarif(_Hote_Id, _Appli_Id, _Usage, _Num_Borne, _Tarif)

        ' A zero tariff, which equals Nothing for an Integer, skips the division, avoiding a
        ' division by zero, and reports the whole balance as leftover.
        If _Tarif <> Nothing Then
            ' Integer division drops any fraction of a meal. A balance of 10 is 1000 centimes: a
            ' price of 300 gives 3, 400 gives 2, and 600 gives 1.
            _NbPoints = _SoldeCompteCentimes \ _Tarif
            ' The remainder goes back to whole units with integer division. With 1000 centimes at
            ' 300, 1000 - 900 = 100 gives 1; at 400, 1000 - 800 = 200 gives 2.
            _ResteSolde = (_SoldeCompteCentimes - _NbPoints * _Tarif) \ 100
        Else
            _NbPoints = 0
            ' Floating division converted back to Integer; since the centime value is a multiple
            ' of 100, the result is exactly the original balance.
            _ResteSolde = _SoldeCompteCentimes / 100
        End If

        Return _NbPoints

    End Function

#End Region

#Region "GetNbRepas"

    ''' <summary>
    ''' Passes every argument on to the eight-argument GetNbRepas, with False as its final argument.
    ''' </summary>
    Public Shared Function GetNbRepas(ByVal _Hote_Id As Integer, ByVal _Hote_EleCom As TypeHote, ByVal _Etab_Id As Integer, ByVal _Appli_Id As Appli, ByVal _Usage As Usage, ByVal _Num_Borne As Integer, ByRef _ResteSolde As Integer) As Integer
        Return GetNbRepas(_Hote_Id, _Hote_EleCom, _Etab_Id, _Appli_Id, _Usage, _Num_Borne, _ResteSolde, False)
    End Function

#End Region

End Class
