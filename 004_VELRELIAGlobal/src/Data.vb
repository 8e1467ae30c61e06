' Shared helpers of the partial Data class that drive the shared BDD connection: transaction
' control, SQL built by string concatenation for host restaurant rights, host RIB/CMC7 rows,
' account and journal queries, and mappings between the Appli, Acte, Majoration, Anomalie and
' CompteAffecte enumerations. Transactions follow a fixed order: CommencerTransaction opens the
' connection and begins a transaction, then either FinirTransaction commits and closes or
' AnnulerTransaction rolls back and closes. All three report failures through GererRetourErreur,
' which either throws or shows a message box. Most other data methods show BDD.ErrorMessage in a
' message box themselves and return False, Nothing, -1 or an empty string. Several lookups read
' cached configuration from Variables (ListEtabConfig, ListParametre, ListAppli, ListLibBorne)
' instead of querying the database.
Option Strict Off
Option Explicit On

Imports VELRELIA.Conversion.Convert
Imports VELRELIA.Ressources
Imports VELRELIA.Config
Imports VELRELIA.DataClass
Imports System.Collections.Generic


Partial Public Class Data


#Region "Constantes et Variables"

    ''' <summary>
    ''' Resource managers over the Rapport and Anomalie resource sets, both resolved from the
    ''' assembly that contains Ressources.Ressources and shared by every member of the class.
    ''' </summary>
    Private Shared rmErreur As New System.Resources.ResourceManager("VELRELIA.Ressources.Rapport", GetType(Ressources.Ressources).Assembly)
    Private Shared rmAnomalie As New System.Resources.ResourceManager("VELRELIA.Ressources.Anomalie", GetType(Ressources.Ressources).Assembly)
#End Region

    ''' <summary>
    ''' Returns True only when both Open and BeginTransaction succeed. With the default flag a
    ''' failure throws; with False it shows a message box and returns False.
    ''' </summary>
    Public Shared Function CommencerTransaction(Optional bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Boolean

        If Not BDD.Open() Then
            Return GererRetourErreur(BDD.ErrorMessage, False, bThrowExceptionAuLieuDeMessageBox)
        End If

        If Not BDD.BeginTransaction Then
            ' The message is copied before Close is called, so the error reported is the one from
            ' BeginTransaction; closing here means a failed start does not leave the connection
            ' open.
            Dim sErreur As String = BDD.ErrorMessage
            BDD.Close()
            Return GererRetourErreur(sErreur, False, bThrowExceptionAuLieuDeMessageBox)
        End If

        Return True

    End Function

    ''' <summary>
    ''' Must follow a successful CommencerTransaction. A failed commit returns before Close is
    ''' reached, so the caller can still call AnnulerTransaction on the open connection.
    ''' </summary>
    Public Shared Function FinirTransaction(Optional bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Boolean

        If Not BDD.CommitTransaction Then
            Return GererRetourErreur(BDD.ErrorMessage, False, bThrowExceptionAuLieuDeMessageBox)
        End If

        If Not BDD.Close Then
            Return GererRetourErreur(BDD.ErrorMessage, False, bThrowExceptionAuLieuDeMessageBox)
        End If

        Return True

    End Function

    Public Shared Function AnnulerTransaction(Optional bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Boolean


        ' The argument passed is True exactly when BDD reports the connection as not open, so this
        ' call is also reached after the connection has already been closed.
        If Not BDD.RollbackTransaction(Not BDD.IsOpen()) Then
            Return GererRetourErreur(BDD.ErrorMessage, False, bThrowExceptionAuLieuDeMessageBox)
        End If

        If Not BDD.Close Then
            Return GererRetourErreur(BDD.ErrorMessage, False, bThrowExceptionAuLieuDeMessageBox)
        End If

        Return True

    End Function

#Region "TSF_HoteDroitResto"

    ''' <summary>
    ''' Inserts the host/right pair only if it is absent, so repeated calls are idempotent: calling
    ''' twice with the same two ids inserts one row and both calls return True. A failed query
    ''' returns False without a message box, unlike the delete methods below.
    ''' </summary>
    Public Shared Function InsertHoteDroitResto(ByVal Hote_Id As Integer, ByVal DroitResto_Id As Integer) As Boolean

        Dim DsDroitResto As New DataSet
        Dim sSQL As String

        sSQL = " SELECT * FROM TSF_HoteDroitResto"
        sSQL &= " WHERE Hote_Id = " & Hote_Id
        sSQL &= " AND DroitResto_Id = " & DroitResto_Id
        If Not BDD.ExecuteSelect(sSQL, "DroitResto", DsDroitResto) Then
            Return False
        End If

        ' An empty result means the pair does not exist yet; when a row is found the method skips
        ' the insert and still reports success.
        If DsDroitResto.Tables(0).Rows.Count = 0 Then
            sSQL = " INSERT INTO TSF_HoteDroitResto"
            sSQL &= " (DroitResto_Id, Hote_Id"
            sSQL &= " ) VALUES ( "
            sSQL &= DroitResto_Id & ","
            sSQL &= Hote_Id
            sSQL &= ")"

            If Not BDD.ExecuteInsert(sSQL) Then
                Return False
            End If
        End If

        Return True

    End Function

    ''' <summary>
    ''' Appli.Toutes makes the two-argument overload remove every restaurant right of the host,
    ''' whatever application it belongs to.
    ''' </summary>
    Public Shared Function DeleteHoteDroitResto(ByVal _Hote_Id As Integer) As Boolean

        Return DeleteHoteDroitResto(_Hote_Id, Appli.Toutes)

    End Function

    Public Shared Function DeleteHoteDroitResto(ByVal _Hote_Id As Integer, ByVal _Appli_Id As Appli) As Boolean

        Dim sSql As String = ""

        sSql = "  DELETE FROM TSF_HoteDroitResto "
        sSql &= " WHERE Hote_Id = " & _Hote_Id
        ' When an application is given, the subquery limits the delete to rights whose
        ' TSF_DroitResto row carries that application's integer value.
        If _Appli_Id <> Appli.Toutes Then
            sSql &= " AND DroitResto_Id IN (SELECT DroitResto_Id FROM TSF_DroitResto WHERE Appli_Id = " & CInt(_Appli_Id) & ")"
        End If

        If Not BDD.ExecuteDelete(sSql) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True

    End Function

#End Region

#Region "TSC_HoteRib"

    ''' <summary>
    ''' Adds the CMC7 line to the host's bank records unless it is already there, either as the same
    ''' CMC7 string or as a RIB carrying the same 8-character account part. The new row takes its id
    ''' from NextId('TSC_HoteRib'), is not principal and has HoteRib_Cmc7 True. Returns False after
    ''' a message box when either statement fails.
    ''' </summary>
    Public Shared Function AssocierCMC7SiBesoin(ByVal HoteId As Integer, ByVal sPisteCMC7 As String) As Boolean

        Dim sSQL As String
        Dim ds As New DataSet

        ' Vérification que le CMC7 est déjà associé
        sSQL = "SELECT HoteRib_Rib FROM TSC_HoteRib "
        sSQL &= " WHERE Hote_Id = " & HoteId
        sSQL &= "   AND (" & vbNewLine
        sSQL &= "         (HoteRib_Rib = " & ToTxtBDD(sPisteCMC7) & " AND HoteRib_Cmc7 = True)" & vbNewLine
        sSQL &= "         OR" & vbNewLine
        ' SQL Substring is 1-based, so From 14 For 8 takes RIB characters 14 to 21, while .NET
        ' Substring(23, 8) is zero-based and takes CMC7 characters 24 to 31. A CMC7 shorter than
        ' 31 characters throws ArgumentOutOfRangeException before any query runs.
        sSQL &= "         (Substring(HoteRib_Rib From 14 For 8) = " & ToTxtBDD(sPisteCMC7.Substring(23, 8)) & " AND HoteRib_Cmc7 = False)" & vbNewLine
        sSQL &= "       )"
        If Not BDD.ExecuteSelect(sSQL, "HoteRib", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Insert only when neither form of the line already exists for this host.
        If ds.Tables(0).Rows.Count = 0 Then
            sSQL = "INSERT INTO TSC_HoteRib "
            sSQL &= "(HoteRib_Id, Hote_Id, HoteRib_Rib, HoteRib_Rib_Principal, HoteRib_Cmc7) "
            sSQL &= "VALUES ("
            sSQL &= "NextId('TSC_HoteRib'), "
            sSQL &= HoteId & ", "
            sSQL &= ToTxtBDD(sPisteCMC7) & ", "
            sSQL &= "False, True)"
            If Not BDD.ExecuteInsert(sSQL) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If

        Return True

    End Function

#End Region

#Region "Consultations"

    ''' <summary>
    ''' Finds hosts whose stored bank line contains the given account number: characters 14 to 21 of
    ''' a plain RIB or characters 24 to 31 of a CMC7, matching the positions used by
    ''' AssocierCMC7SiBesoin. Only non-deleted hosts in the establishments listed by
    ''' Autorisation.GetListEtab are returned. Nothing is returned both after a query error, which
    ''' also shows a message box, and when no row matches.
    ''' </summary>
    Public Shared Function FindCMC7(ByVal NumCompte As String) As DataTable

        Dim DsRib As DataSet = Nothing
        Dim sSQL As String

        ' Recherche du numéro de compte
        sSQL = "SELECT DISTINCT TSC_HoteRib.Hote_Id, TSF_Hote.Etab_Id, Hote_Elenom, Hote_Elepre, Hote_Carte, Hote_Elecom, TSF_Division.Division_Divcod, TSF_Regime.Regime_Lib "
        sSQL &= " FROM  TSC_HoteRib "
        sSQL &= "   INNER JOIN TSF_Hote ON TSC_HoteRib.Hote_Id = TSF_Hote.Hote_Id"
        sSQL &= "	LEFT JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id"
        sSQL &= "	LEFT JOIN TSF_Regime ON TSF_Hote.Regime_Id = TSF_Regime.Regime_Id "
        ' Concatenating the Boolean False inserts its text "False" into the SQL, giving
        ' Hote_Supprime = False.
        sSQL &= " WHERE TSF_Hote.Hote_Supprime = " & False & " "
        sSQL &= " AND TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
        sSQL &= "   AND " & vbNewLine
        sSQL &= "   (" & vbNewLine
        sSQL &= "      (Substring(HoteRib_Rib From 14 For 8) = " & ToTxtBDD(NumCompte) & " AND HoteRib_Cmc7 = False)" & vbNewLine
        sSQL &= "      OR" & vbNewLine
        sSQL &= "      (Substring(HoteRib_Rib From 24 For 8) = " & ToTxtBDD(NumCompte) & " AND HoteRib_Cmc7 = True)" & vbNewLine
        sSQL &= "   )"
        If Not BDD.ExecuteSelect(sSQL, "Rib", DsRib) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        ' Callers receive Nothing instead of an empty table, so they must test for Nothing before
        ' reading rows.
        If DsRib.Tables("Rib").Rows.Count = 0 Then
            Return Nothing
        End If

        Return DsRib.Tables("Rib")

    End Function

    ''' <summary>
    ''' Builds ALTER TABLE TSC_Journal ENABLE or DISABLE TRIGGER followed by the given name; passing
    ''' False with trigger name T produces "ALTER TABLE TSC_Journal DISABLE TRIGGER T;". No message
    ''' box is shown, so the caller must handle a False result.
    ''' </summary>
    Public Shared Function EnableTrigger(ByVal TriggerName As String, ByVal Enable As Boolean) As Boolean

        Dim sSql As String

        If Enable Then
            sSql = "ALTER TABLE TSC_Journal ENABLE TRIGGER " & TriggerName & ";"
        Else
            sSql = "ALTER TABLE TSC_Journal DISABLE TRIGGER " & TriggerName & ";"
        End If

        If Not BDD.ExecuteCommand(sSql) Then
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Central error policy: when the flag is True a plain Exception carrying the message is thrown
    ''' and the function never returns; otherwise the message is shown and returnValue is handed
    ''' back unchanged, so the transaction methods return False.
    ''' </summary>
    Public Shared Function GererRetourErreur(ByVal sMessageErreur As String, ByVal returnValue As Object, Optional bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Object

        If bThrowExceptionAuLieuDeMessageBox Then
            Throw New Exception(sMessageErreur)
        Else
            MessageBox.Show(sMessageErreur, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return returnValue
        End If

    End Function

    ''' <summary>
    ''' Turns a comma-separated list of Appli values into a comma-separated list of the matching
    ''' Acte integer values, with commas only between items. Each item is converted to Appli through
    ''' its numeric value, so a non-numeric item throws InvalidCastException. An empty input returns
    ''' an empty string.
    ''' </summary>
    Public Shared Function GetActe(ByVal _ListAppli As String) As String

        Dim sRetour As String = ""

        If _ListAppli.Equals(String.Empty) Then
            Return ""
        End If

        Dim Applis() As String
        Dim sAppli As String = ""
        Applis = _ListAppli.Split(CChar(","))
        For Each sAppli In Applis
            If Not sRetour.Equals(String.Empty) Then
                sRetour &= ","
            End If
            sRetour &= CInt(GetActe(CType(sAppli, Appli)))
        Next

        Return sRetour

    End Function

    ''' <summary>
    ''' Only Self, Cafeteria, Acces and Photocopie are mapped; any other Appli leaves the Select
    ''' without a Return, and the function yields the default Acte value 0.
    ''' </summary>
    Public Shared Function GetActe(ByVal _Appli As Appli) As Acte

        Select Case _Appli

            Case Appli.Self
                Return Acte.Self
            Case Appli.Cafeteria
                Return Acte.Cafeteria
            Case Appli.Acces
                Return Acte.Acces
            Case Appli.Photocopie
                Return Acte.Photocopie

        End Select

    End Function

    ''' <summary>
    ''' Both Carte_oubliee and Carte_Distribuee_Kiosk map to Anomalie.Carte_oubliee, and
    ''' Passage_multiple_non_autorise maps to Passage_multiple. Any unlisted Majoration returns the
    ''' default Anomalie value 0.
    ''' </summary>
    Public Shared Function GetAnomalie(ByVal _Majoration As Majoration) As Anomalie

        Select Case _Majoration
            Case Majoration.Repas_non_prevu
                Return Anomalie.Repas_non_prevu
            Case Majoration.Repas_non_reserve
                Return Anomalie.Repas_non_reserve
            Case Majoration.Passage_multiple_non_autorise
                Return Anomalie.Passage_multiple
            Case Majoration.Carte_oubliee
                Return Anomalie.Carte_oubliee
            Case Majoration.Carte_Distribuee_Kiosk
                Return Anomalie.Carte_oubliee
            Case Majoration.Repas_reserve_non_consomme
                Return Anomalie.Repas_reserve_non_consomme
            Case Majoration.Quota_atteint
                Return Anomalie.Quota_atteint
        End Select

    End Function

    ''' <summary>
    ''' Takes the latest journal date strictly before one second before the date returned by
    ''' GetDateArchive, counting only rows with no Jet_Id. It returns that date's school year, an
    ''' empty string when no such row exists (Max returns NULL), or Nothing after a query error.
    ''' </summary>
    Public Shared Function GetAnneeArchivable() As String

        Dim sSql As String
        Dim DsJournal As New DataSet

        sSql = " SELECT Date(Max(Journal_Date_Heure_Action))"
        sSql &= " FROM TSC_Journal"
        sSql &= " WHERE Journal_Date_Heure_Action < " & ToDateBDD(GetDateArchive.AddSeconds(-1))
        sSql &= "   AND Jet_Id IS NULL "

        If Not BDD.ExecuteSelect(sSql, "Annee", DsJournal) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        If DsJournal.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(DsJournal.Tables(0).Rows(0)(0)) Then
            Return GetAnneeScolaire(CDate(DsJournal.Tables(0).Rows(0)(0)))
        Else
            Return ""
        End If

    End Function

    ''' <summary>
    ''' A Date equal to Nothing, which is its default value, is replaced by the current time. The
    ''' year string from GetAnneeScolaire is then looked up in TSC_AnneeSco. Returns -1 on query
    ''' failure or when no row matches.
    ''' </summary>
    Public Shared Function GetAnneeScoId(ByVal TheDate As Date) As Integer

        Dim sSql As String
        Dim ds As New DataSet

        If TheDate = Nothing Then
            TheDate = Now()
        End If

        sSql = "  SELECT AnneeSco_Id "
        sSql &= " FROM TSC_AnneeSco "
        sSql &= " WHERE AnneeSco_Annee_Sco = " & VELRELIA.Conversion.Convert.ToTxtBDD(GetAnneeScolaire(TheDate))

        If Not Variables.BDD.ExecuteSelect(sSql, "AnneeScoId", ds) Then
            Return -1
        End If

        If ds.Tables("AnneeScoId").Rows.Count > 0 Then
            Return CType(ds.Tables("AnneeScoId").Rows(0).Item("AnneeSco_Id"), Integer)
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' The school year starts in the month stored in the MoisDebutAnneeSco parameter. With a start
    ''' month of 9, a date in month 10 of year Y gives "Y/Y+1", and a date in month 3 of year Y
    ''' gives "Y-1/Y".
    ''' </summary>
    Public Shared Function GetAnneeScolaire(ByVal TheDate As Date) As String

        If TheDate.Month >= Variables.ListParametre("MoisDebutAnneeSco").Parametre_Valeur Then
            Return TheDate.Year & "/" & TheDate.Year + 1
        Else
            ' Arithmetic binds tighter than &, so the year is decremented before the
            ' concatenation.
            Return TheDate.Year - 1 & "/" & TheDate.Year
        End If

    End Function

    ''' <summary>
    ''' Collects the distinct non-empty card codages over all establishments. For a multi-codage
    ''' establishment, each joined ZZZ_CodageCarte row supplies its own codage; otherwise
    ''' EtabConfig_Codage is used. After a query error a message box is shown and Exit Function
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetAllCodageEtab() As ArrayList

        Dim dr As DataRow
        Dim ds As New DataSet
        Dim alCodage As New ArrayList
        Dim sSql As String = "SELECT EtabConfig_Codage, EtabConfig_Codage_Multi, CodageCarte_Codage, CodageCarte_Debut, CodageCarte_Fin "
        sSql &= "FROM TSF_EtabConfig "
        sSql &= "LEFT JOIN ZZZ_CodageCarte ON TSF_EtabConfig.Etab_Id = ZZZ_CodageCarte.Etab_Id "
        Dim Codage As String

        If Not BDD.ExecuteSelect(sSql, "CodageCarte", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
        End If

        Codage = String.Empty
        For Each dr In ds.Tables("CodageCarte").Rows
            If dr("EtabConfig_Codage_Multi") = True Then
                Codage = SiDbNull(dr("CodageCarte_Codage"), RetourDbNull.ChaineVide)
            Else
                Codage = SiDbNull(dr("EtabConfig_Codage"), RetourDbNull.ChaineVide)
            End If
            ' The IndexOf test keeps each codage only once, in first-seen order.
            If Codage IsNot String.Empty And alCodage.IndexOf(Codage) = -1 Then
                alCodage.Add(Codage)
            End If
        Next

        Return alCodage

    End Function

    ''' <summary>
    ''' Writes into _Etabs the comma-separated Etab_Id values that may have issued this 8-character
    ''' card number under the given codage, or "" when none match or the input is rejected. Range
    ''' rows of multi-codage establishments are tried first; single-codage establishments are tried
    ''' only when no range matches.
    ''' </summary>
    Public Shared Sub GetEtabCanHasCarte(ByVal _Codage As String, ByVal _NumCarte As String, ByRef _Etabs As String)

        If _NumCarte.Length <> 8 Then
            _Etabs = ""
            Exit Sub
        End If

        ' An 8-character card number that is not numeric makes CInt throw here before any query
        ' runs.
        Dim _Carte As Integer = CInt(_NumCarte)
        Dim ds As New DataSet
        Dim alEtab As New ArrayList
        Dim sSql As String = "SELECT TSF_EtabConfig.Etab_Id, EtabConfig_Codage, EtabConfig_Codage_Multi, CodageCarte_Codage, CAST(CodageCarte_Debut AS Integer) As CodageCarte_Debut, CAST(CodageCarte_Fin AS Integer) As CodageCarte_Fin, EtabInfos_Code_2p5 "
        sSql &= "FROM TSF_EtabConfig "
        sSql &= "LEFT JOIN ZZZ_CodageCarte ON TSF_EtabConfig.Etab_Id = ZZZ_CodageCarte.Etab_Id "
        sSql &= "INNER JOIN TSF_Etab ON TSF_EtabConfig.Etab_Id = TSF_Etab.Etab_Id "
        sSql &= "INNER JOIN TSF_EtabInfos ON TSF_Etab.EtabInfos_Id = TSF_EtabInfos.EtabInfos_Id "

        If Not BDD.ExecuteSelect(sSql, "CodageCarte", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            _Etabs = ""
            Exit Sub
        End If

        If ds.Tables("CodageCarte").Rows.Count = 0 Then
            _Etabs = ""
            Exit Sub
        End If

        Dim rows As DataRow() = Nothing
        Dim sFilter As String = String.Empty

        ' This is DataTable.Select filter syntax evaluated in memory; the card number must lie
        ' inside an inclusive Debut–Fin range that the query casts to integers.
        sFilter = "CodageCarte_Debut <= " & _Carte & " "
        sFilter &= "AND CodageCarte_Fin >= " & _Carte & " "
        sFilter &= "AND EtabConfig_Codage_Multi "
        sFilter &= "AND CodageCarte_Codage = '" & _Codage & "' "
        rows = ds.Tables("CodageCarte").Select(sFilter)

        If rows.Length = 0 Then
            sFilter = "NOT EtabConfig_Codage_Multi "
            sFilter &= "AND EtabConfig_Codage = '" & _Codage & "' "
            ' LIKE '%xyz' keeps establishments whose EtabInfos_Code_2p5 ends with the card's first
            ' three characters.
            sFilter &= "AND EtabInfos_Code_2p5 LIKE '%" & _NumCarte.Substring(0, 3) & "'"
            rows = ds.Tables("CodageCarte").Select(sFilter)

            If rows.Length = 0 Then
                _Etabs = ""
                Exit Sub
            End If
        End If

        Dim drEtabsPotentiels As DataRow

        For Each drEtabsPotentiels In rows
            ' Wrapping both sides in commas stops partial matches: with _Etabs "12", id 1 is
            ' tested as ",1," against ",12,", finds nothing and is appended. Ids are added to
            ' whatever _Etabs already holds, so rows for ids 4, 4 and 7 with an empty start give
            ' "4,7".
            If ("," & _Etabs & ",").IndexOf("," & drEtabsPotentiels("Etab_Id").ToString & ",") = -1 Then
                If _Etabs.Length > 0 Then
                    _Etabs &= ","
                End If
                _Etabs &= drEtabsPotentiels("Etab_Id").ToString
            End If
        Next

    End Sub

    ''' <summary>
    ''' Uses the smallest key of Variables.ListEtabConfig as the main establishment and requires its
    ''' EtabInfos_Code_2p5 to parse as a positive integer. The ByRef outputs are written only on
    ''' success, when _sRapport is set to "". Each failure, including a caught exception, puts a
    ''' message in _sRapport and returns False.
    ''' </summary>
    Public Shared Function GetEtabPrincipalInfos(ByRef _EtabId As Integer, ByRef _EtabNom As String, ByRef _Code2p5 As Integer, ByRef _EtabRNE As String, ByRef _sRapport As String) As Boolean

        ' Par convention codeClientVELRELIA = plus petit EtabId
        Dim sCode2p5 As String = "0000"
        Dim sRne As String = ""

        Try
            Dim DictEtabConfig As Dictionary(Of Long, TSF_EtabConfig) = Variables.ListEtabConfig
            Dim EtabConfigMoinsId As Integer = -1
            ' The Long keys are converted to Integer while iterating; a key outside Integer range
            ' throws OverflowException, which the Catch turns into a report.
            For Each etabConfId As Integer In DictEtabConfig.Keys
                If EtabConfigMoinsId = -1 OrElse EtabConfigMoinsId > etabConfId Then
                    EtabConfigMoinsId = etabConfId
                End If
            Next
            If EtabConfigMoinsId = -1 Then
                _sRapport = "Votre base de données ne contient aucun établissement."
                Return False
            End If

            sCode2p5 = DictEtabConfig(EtabConfigMoinsId).EtabInfos_Code_2p5
            Dim iCode2p5Client As Integer = 0
            ' For example "0042" is accepted as 42, while "0000", "-3" or a non-numeric code is
            ' rejected.
            If Not Integer.TryParse(sCode2p5, iCode2p5Client) OrElse iCode2p5Client < 1 Then
                _sRapport = "Le code client VELRELIA configuré est incorrect."
                Return False
            End If
            Dim EtabNom As String = DictEtabConfig(EtabConfigMoinsId).Etab_Nom
            Dim EtabRne As String = DictEtabConfig(EtabConfigMoinsId).EtabInfos_Num_Etab
            _EtabId = EtabConfigMoinsId
            _EtabNom = EtabNom
            _Code2p5 = iCode2p5Client
            _EtabRNE = EtabRne
            _sRapport = ""
            Return True
        Catch ex As Exception
            _sRapport = ex.Message
        End Try
        Return False

    End Function

    ''' <summary>
    ''' Reads the postal code from the cached establishment configuration. A missing establishment
    ''' id or any other exception, such as a null EtabInfos_Cp, yields "".
    ''' </summary>
    Public Shared Function GetEtabCodePostal(ByVal _EtabId As Integer) As String

        Dim sCodePostal As String = ""

        Try

            sCodePostal = Variables.ListEtabConfig(_EtabId).EtabInfos_Cp.Trim

        Catch ex As Exception

            sCodePostal = ""
            Exit Try

        End Try

        Return sCodePostal

    End Function

    ''' <summary>
    ''' The inverse of GetActe, plus Retard; any unlisted Acte returns the default Appli value 0.
    ''' </summary>
    Public Overloads Shared Function GetAppli(ByVal _Acte As Acte) As Appli

        Select Case _Acte
            Case Acte.Acces
                Return Appli.Acces
            Case Acte.Self
                Return Appli.Self
            Case Acte.Cafeteria
                Return Appli.Cafeteria
            Case Acte.Retard
                Return Appli.Retard
            Case Acte.Photocopie
                Return Appli.Photocopie

        End Select

    End Function

    ''' <summary>
    ''' Value is a bit mask over the self terminals 1 to Appli_Nb_Bornes_Used, tested with
    ''' IsBitTrue. The selected numbers are joined with "-" (e.g. "1-3"), and their labels are
    ''' appended to libelleBorne after whatever it already holds. When Value is 0 or every used
    ''' terminal is selected, both the result and libelleBorne become "Toutes".
    ''' </summary>
    Public Shared Function GetBorneSelf(ByVal Value As Integer, Optional ByRef libelleBorne As String = "") As String

        Dim sRetour As String = String.Empty
        Dim i As Integer
        Dim j As Integer
        Dim nbBornes As Integer
        Dim LibBorne As String

        nbBornes = Variables.ListAppli(Appli.Self).Appli_Nb_Bornes_Used
        For i = 1 To nbBornes
            If IsBitTrue(Value, i) Then
                If Not sRetour.Equals(String.Empty) Then
                    sRetour &= "-"
                End If
                If Not libelleBorne.Equals(String.Empty) Then
                    libelleBorne &= "-"
                End If
                ' j counts the selected terminals so the all-selected case can be detected after
                ' the loop.
                j += 1
                sRetour &= i
                LibBorne = Variables.ListLibBorne.GetLibBorne(Appli.Self, i, DataClass.LibBorne.TypeAffichage.LibSeul)
                libelleBorne &= IIf(LibBorne.Length = 0, "", LibBorne)
            End If
        Next

        If Value = 0 OrElse j = nbBornes Then
            sRetour = "Toutes"
            libelleBorne = sRetour
        End If

        Return sRetour

    End Function

    Public Shared Function GetCompteAffect(ByVal _Compte_Id As Integer) As Appli

        Return GetCompteAffectAppli(_Compte_Id, -1)

    End Function

    ''' <summary>
    ''' Covers five applications times four host types. Any other application, or a host type
    ''' outside the four listed under a matched application, falls through to the final -1.
    ''' </summary>
    Public Shared Function GetCompteAffect(ByVal Appli_Id As Appli, ByVal Hote_Elecom As TypeHote) As CompteAffecte

        Select Case Appli_Id

            Case Appli.Self
                Select Case Hote_Elecom
                    Case TypeHote.Eleve
                        Return CompteAffecte.SelfEleves
                    Case TypeHote.Commensal
                        Return CompteAffecte.SelfCommensaux
                    Case TypeHote.Stagiaire
                        Return CompteAffecte.SelfStagiaires
                    Case TypeHote.Jetable
                        Return CompteAffecte.SelfJetables
                End Select

            Case Appli.Cafeteria
                Select Case Hote_Elecom
                    Case TypeHote.Eleve
                        Return CompteAffecte.CafetEleves
                    Case TypeHote.Commensal
                        Return CompteAffecte.CafetCommensaux
                    Case TypeHote.Stagiaire
                        Return CompteAffecte.CafetStagiaires
                    Case TypeHote.Jetable
                        Return CompteAffecte.CafetJetables
                End Select

            Case Appli.Photocopie
                Select Case Hote_Elecom
                    Case TypeHote.Eleve
                        Return CompteAffecte.PhotocopEleves
                    Case TypeHote.Commensal
                        Return CompteAffecte.PhotocopCommensaux
                    Case TypeHote.Stagiaire
                        Return CompteAffecte.PhotocopStagiaires
                    Case TypeHote.Jetable
                        Return CompteAffecte.PhotocopJetables
                End Select

            Case Appli.Acces
                Select Case Hote_Elecom
                    Case TypeHote.Eleve
                        Return CompteAffecte.AccesEleves
                    Case TypeHote.Commensal
                        Return CompteAffecte.AccesCommensaux
                    Case TypeHote.Stagiaire
                        Return CompteAffecte.AccesStagiaires
                    Case TypeHote.Jetable
                        Return CompteAffecte.AccesJetables
                End Select

            Case Appli.ArticleAVendre
                Select Case Hote_Elecom
                    Case TypeHote.Eleve
                        Return CompteAffecte.ArticleAVendreEleves
                    Case TypeHote.Commensal
                        Return CompteAffecte.ArticleAVendreCommensaux
                    Case TypeHote.Stagiaire
                        Return CompteAffecte.ArticleAVendreStagiaires
                    Case TypeHote.Jetable
                        Return CompteAffecte.ArticleAVendreJetables
                End Select

        End Select

        Return CType(-1, CompteAffecte)

    End Function

    ''' <summary>
    ''' Returns the Appli_Id of the first row for an account whose Compte_Cpt_Affect starts with
    ''' '4'. An _Etab_Id of 0 or less drops the establishment filter. The result is -1 after a query
    ''' error (shown in a message box), when no row matches, or when Appli_Id is NULL.
    ''' </summary>
    Public Shared Function GetCompteAppli(ByVal _Compte_Id As Integer, ByVal _Etab_Id As Integer) As Appli

        Dim Appli_Id As Appli = CType(-1, Appli)
        Dim sSql As String
        Dim ds As New DataSet

        sSql = " SELECT Appli_Id"
        sSql &= " FROM Tsc_Compte"
        sSql &= " INNER JOIN Tsc_CompteEtab ON Tsc_CompteEtab.Compte_Id = TSC_Compte.Compte_Id"
        sSql &= " WHERE Tsc_Compte.Compte_Id = " & _Compte_Id
        If _Etab_Id > 0 Then
            sSql &= " AND Tsc_CompteEtab.Etab_Id = " & _Etab_Id
        End If
        sSql &= " AND TSC_Compte.Compte_Cpt_Affect LIKE '4%' "

        If Not BDD.ExecuteSelect(sSql, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            If ds.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(ds.Tables(0).Rows(0)("Appli_Id")) Then
                Appli_Id = CType(ds.Tables(0).Rows(0)("Appli_Id"), Appli)
            End If
        End If

        Return Appli_Id

    End Function

    ''' <summary>
    ''' The inverse of the two-argument GetCompteAffect: for example CafetStagiaires maps back to
    ''' Cafeteria. Bail maps to Appli.Bail and CautionCle to Appli.GestClef, and any other value
    ''' gives -1.
    ''' </summary>
    Public Shared Function GetCompteAffectAppli(ByVal CptAffect As CompteAffecte) As Appli

        Dim Appli_Id As Appli = CType(-1, Appli)

        Select Case CptAffect
            Case CompteAffecte.SelfEleves, CompteAffecte.SelfStagiaires, CompteAffecte.SelfCommensaux, CompteAffecte.SelfJetables
                Appli_Id = Appli.Self
            Case CompteAffecte.CafetEleves, CompteAffecte.CafetStagiaires, CompteAffecte.CafetCommensaux, CompteAffecte.CafetJetables
                Appli_Id = Appli.Cafeteria
            Case CompteAffecte.PhotocopEleves, CompteAffecte.PhotocopStagiaires, CompteAffecte.PhotocopCommensaux, CompteAffecte.PhotocopJetables
                Appli_Id = Appli.Photocopie
            Case CompteAffecte.ArticleAVendreEleves, CompteAffecte.ArticleAVendreStagiaires, CompteAffecte.ArticleAVendreCommensaux, CompteAffecte.ArticleAVendreJetables
                Appli_Id = Appli.ArticleAVendre
            Case CompteAffecte.AccesEleves, CompteAffecte.AccesStagiaires, CompteAffecte.AccesCommensaux, CompteAffecte.AccesJetables
                Appli_Id = Appli.Acces
            Case CompteAffecte.Bail
                Appli_Id = Appli.Bail
            Case CompteAffecte.CautionCle
                Appli_Id = Appli.GestClef
            Case Else
                Appli_Id = CType(-1, Appli)
        End Select

        Return Appli_Id

    End Function

#End Region

End Class
