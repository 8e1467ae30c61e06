' Produces and consumes the data of an external meal-booking exchange for establishments
' configured with the NpdcFenraren specificity. GetHistoHote and GetConsos read the database and
' shape host accounts and daily dinner totals into the exchange's message classes. SetReserv
' applies incoming bookings and cancellations inside one database transaction. GetOptionActives,
' IsOptionActive and GetSousActeASynchroniser read per-establishment flags and the last successful
' synchronisation events to decide which exchange is due. The dot-separated host internal code
' built in GetHistoHote is parsed back by UpdateDateDataEnvoye and IsCodeInterneOk.
Imports VELRELIA.Global.Config
Imports VELRELIA.Global.Effet
Imports VELRELIA.Message
Imports VELRELIA.Validation
Imports VELRELIA.Protocole
Imports VELRELIA.DataClass

''' <summary>
''' Builds the data exchanged with the Fenraren platform: diner accounts with their tariffs and
''' balances, meal-count totals, and the import of bookings and cancellations. It also decides
''' which exchanges are due.
''' </summary>
Public Class CollectiviteNpdcFenraren
    Inherits Collectivite
    Public Const IDENTIFICATION_KEY As String = "IDENTIFICATION-KEY-PLACEHOLDER"
    Public Const CONSO_KEY As String = "CONSO-KEY-PLACEHOLDER"

    ''' <summary>
    ''' Etab_Id defaults to -1 when omitted, and the base class receives it together with the
    ''' NpdcFenraren specificity.
    ''' </summary>
    Public Sub New(Optional ByVal Etab_Id As Integer = -1)
        MyBase.New(Etab_Id, CollectiviteSpecificite.NpdcFenraren)
    End Sub


#Region "HOTES"
    ''' <summary>
    ''' Returns a three-level tree: establishment entries at the root, one group entry per division
    ''' (or per Commensal/Inconnue placeholder), and one entry per host carrying credit, tariffs,
    ''' expiry date and login account. Errors are caught: sError receives the message, a message box
    ''' is shown when bAfficherMessage is set, and the postMessage is still returned with its data
    ''' left unset.
    ''' </summary>
    Public Shared Function GetHistoHote(ByVal Etab_Id As Integer, _
ByRef sError As String, ByVal bAfficherMessage As Boolean) As BravoNia.Hote.postMessage
        Dim oRes As New DataSet
        Dim oRetour As New BravoNia.Hote.postMessage
        Try
            ' Vérification des droits d'accès
            If Not Autorisation.IsEtabAutorised(Etab_Id) Then
                Throw New Exception("Vos droits d'utilisateur ne vous permettent pas d'exécuter cette action.")
            End If

            Dim sSQL As String = ""

            sSQL = "SELECT TSF_Hote.Etab_Id, TSF_Hote.Division_Id, TSF_Hote.Hote_Id, Hote_Elenom, Hote_Elepre, Hote_Date_Sortie, HoteInfos_Mail2, "
            sSQL &= " HoteInfos_Tel_Dom, Hote_Elecom, Hote_Carte, Division_Divcod, Etab_Nom, EtabInfos_Code_2p5, NpdcHote_Login, NpdcHote_Pwd"
            sSQL &= " FROM TSF_Hote "
            sSQL &= "   INNER JOIN COL_NpdcHote ON TSF_Hote.Hote_Id = COL_NpdcHote.Hote_Id"
            sSQL &= "   INNER JOIN COL_EtabConfig ON TSF_Hote.Etab_Id = COL_EtabConfig.Etab_Id"
            sSQL &= "   INNER JOIN COL_NpdcConfig ON COL_EtabConfig.EtabConfig_Id = COL_NpdcConfig.EtabConfig_Id"
            sSQL &= "   INNER JOIN TSF_Etab ON TSF_Hote.Etab_Id = TSF_Etab.Etab_Id"
            sSQL &= "   INNER JOIN TSF_EtabInfos ON TSF_Etab.EtabInfos_Id = TSF_EtabInfos.Etabinfos_Id"
            sSQL &= "   INNER JOIN TSF_HoteInfos ON TSF_Hote.HoteInfos_Id = TSF_HoteInfos.HoteInfos_Id"
            sSQL &= "   LEFT JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id "
            ' Only hosts whose own reservation flag and whose establishment configuration's
            ' reservation flag are both set are exported.
            sSQL &= " WHERE NpdcHote_Reserv AND NpdcConfig_Reserv"

            ' sRest is kept separate because the account query below appends the same filters, so
            ' balances are read only for the hosts exported here.
            Dim sRest As String = " AND Hote_Supprime = False AND Hote_Cache = False AND Hote_Fiche_Bloque = False "
            sRest &= " AND Hote_Carte <> 0 "


            If Etab_Id <> -1 Then
                ' -1 exports the hosts of every establishment; any other value restricts the
                ' export to that establishment.
                sRest &= " AND TSF_Hote.Etab_Id = " & Etab_Id
            End If

            ' When the UseStagiaire parameter is false, hosts whose Hote_Elecom equals the
            ' Stagiaire value are left out.
            If Not CType(ListParametre("UseStagiaire").Parametre_Valeur, Boolean) _
            Then
                sRest &= " AND Hote_Elecom <> " & CInt(BravoNia.Hote.elecom.Stagiaire)
            End If

            ' Hosts in a division flagged Division_Sortante are excluded, while hosts without any
            ' division are kept.
            sRest &= "	AND ((TSF_Hote.Division_Id IS NOT Null "
            sRest &= "			AND TSF_Division.Division_Sortante = False) "
            sRest &= "		OR TSF_Hote.Division_Id IS Null)"

            sSQL &= sRest
            ' The grouping loop below opens a new establishment entry only for an id it has not
            ' seen yet. It therefore relies on this ordering to keep all hosts of one
            ' establishment, and of one division, consecutive.
            sSQL &= " ORDER BY TSF_Hote.Etab_Id, TSF_Hote.Division_Id, Hote_Elenom, Hote_Elepre;"

            ' Each query loads a named table into the same DataSet, and the loop below reads these
            ' tables by name.
            If Not BDD.ExecuteSelect(sSQL, "Hotes", oRes) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            'Selection du tarif appli = 1 pour chaque hote de la table des hotes
            sSQL = " SELECT Hote_Id, Tarif_Lib, MAX(Prix_Montant) AS Prix_Repas, Prix_Usage "
            ' Yields one row per host, tariff label and usage, limited to this application and to
            ' dinner usage. MAX keeps the highest price among the tariff's price rows.
            sSQL &= " FROM TSC_HoteTarif"
            sSQL &= "   INNER JOIN TSC_Tarif ON TSC_HoteTarif.Tarif_Id = TSC_Tarif.Tarif_Id "
            sSQL &= "   INNER JOIN TSC_Prix ON TSC_Tarif.Tarif_Id = TSC_Prix.Tarif_Id"
            sSQL &= " WHERE Appli_Id = " & Appli.Self
            sSQL &= " AND Prix_Usage = " & Usage.Diner
            sSQL &= " GROUP BY TSC_HoteTarif.Hote_Id, Tarif_Lib, Prix_Usage"

            If Not BDD.ExecuteSelect(sSQL, "Tarif", oRes) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            'Comptes de type hote (10)
            sSQL = " SELECT DISTINCT HoteCompteSolde_Solde As Solde, TSC_HoteCompteSolde.Hote_Id, TSC_HoteCompteSolde.Compte_Id"
            sSQL &= " FROM TSC_HoteCompteSolde"
            sSQL &= "   INNER JOIN TSF_Hote ON TSC_HoteCompteSolde.Hote_Id = TSF_Hote.Hote_Id"
            sSQL &= "   LEFT JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id "
            sSQL &= "   LEFT JOIN TSC_CptAffect ON TSC_HoteCompteSolde.Compte_Id = TSC_CptAffect.Compte_Id "
            ' The CASE picks the account-assignment application from Hote_Elecom, so each host's
            ' balance comes from the account assigned to its category. Any other Hote_Elecom value
            ' makes the CASE NULL, so that host matches no row.
            sSQL &= " WHERE (CptAffect_Application = CASE Hote_Elecom WHEN 0 THEN 10 WHEN 1 THEN 12 WHEN 2 THEN 11 WHEN 3 THEN 13 END)"
            sSQL &= sRest

            If Not BDD.ExecuteSelect(sSQL, "Compte", oRes) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            'debut des données proprement dite

            Dim listRacine As New List(Of BravoNia.Hote.level)
            ' listRacine collects the root entries. listEtabId and listDivId record which
            ' establishment ids and division keys already have an entry in the current chunk.
            ' listDivs holds the group entries in the same order as listDivId, so an index found
            ' in one list is valid in the other.
            Dim listEtab As New List(Of BravoNia.Hote.level)
            Dim listGrp As New List(Of BravoNia.Hote.level)

            Dim listHotes As List(Of BravoNia.Hote.level) = Nothing
            Dim listDivs As New List(Of BravoNia.Hote.level)

            Dim lvlDiv As BravoNia.Hote.level = Nothing
            Dim listEtabId As New List(Of Integer)
            Dim lvlEtab As BravoNia.Hote.level = Nothing
            Dim listDivId As New List(Of String)
            Dim lvlGrp As BravoNia.Hote.level = Nothing

            Dim iCptHote As Integer
            Dim sGrpKey As String
            For Each rowHote As DataRow In oRes.Tables("Hotes").Rows
                ' The host internal code joins the establishment code, the card number padded to
                ' five digits and the host id with dots. For example, code 123, card 42 and host
                ' 17 give 123.00042.17, which IsCodeInterneOk and UpdateDateDataEnvoye later split
                ' on the dots.
                Dim sCodeInterne As String = _
                            ListEtabConfig(CInt(rowHote("Etab_Id"))).EtabInfos_Code_2p5 & "." & _
                            rowHote("Hote_Carte").ToString.PadLeft(5, "0"c) & "." & _
                            rowHote("Hote_Id").ToString
                ' A new establishment id starts a new root entry and resets the division tracking.
                ' The previous entry is added to the root unless the five-host flush below has
                ' already added it.
                If Not listEtabId.Contains(CInt(rowHote("Etab_Id"))) Then
                    If lvlEtab IsNot Nothing AndAlso Not listRacine.Contains(lvlEtab) Then
                        listRacine.Add(lvlEtab)
                    End If
                    listEtabId.Add(CInt(rowHote("Etab_Id")))
                    listDivId.Clear()
                    listDivs.Clear()
                    lvlEtab = New BravoNia.Hote.level
                    lvlEtab.name = rowHote("Etab_Nom")
                    lvlEtab.internalCode1 = GetCodeInterneEtab(CInt(rowHote("Etab_Id")))
                End If

                ' Hosts without a division get a placeholder group name, written into the
                ' in-memory row: Commensal for commensal hosts and Inconnue otherwise. The -1
                ' prefix keeps these keys apart from real divisions; for example, division 8 with
                ' code 3A gives 8_3A, while a commensal without a division gives -1_Commensal.
                If IsDBNull(rowHote("Division_Id")) OrElse IsDBNull(rowHote("Division_Divcod")) Then
                    If CInt(rowHote("Hote_Elecom")) = BravoNia.Hote.elecom.Commensal Then
                        rowHote("Division_Divcod") = "Commensal"
                    Else
                        rowHote("Division_Divcod") = "Inconnue"
                    End If

                    sGrpKey = "-1_" & rowHote("Division_Divcod")
                Else
                    sGrpKey = rowHote("Division_Id").ToString & "_" & rowHote("Division_Divcod")
                End If

                ' The first host of a group creates its entry. Later hosts copy the group's
                ' current children into a fresh list, so the host can be appended and the array
                ' reassigned further down.
                If Not listDivId.Contains(sGrpKey) Then
                    listDivId.Add(sGrpKey)
                    lvlGrp = New BravoNia.Hote.level
                    lvlGrp.name = rowHote("Division_Divcod").ToString
                    lvlGrp.internalCode1 = rowHote("Division_Divcod").ToString
                    listDivs.Add(lvlGrp)
                    listHotes = New List(Of BravoNia.Hote.level)
                Else
                    lvlGrp = listDivs(listDivId.IndexOf(sGrpKey))
                    listHotes = New List(Of BravoNia.Hote.level)(lvlGrp.childsLevel)
                End If

                'les informations de l'hote
                Dim lvlHote As New BravoNia.Hote.level
                ' Only the first matching account row is used, and its balance in cents is divided
                ' by 100, e.g. 1250 becomes 12.5. Without an account the credit stays 0 and iCptId
                ' stays -1, which skips the transaction history.
                Dim rowsCpt As DataRow() = oRes.Tables("Compte").Select("Hote_Id = " & rowHote("Hote_Id"))
                Dim iCptId As Integer = -1
                If rowsCpt.Length > 0 Then
                    lvlHote.credit = (Conversion.Convert.SiDbNull(rowsCpt(0)("Solde"), Conversion.Convert.RetourDbNull.Zero) / 100)
                    If Not IsDBNull(rowsCpt(0)("Compte_Id")) Then
                        iCptId = CInt(rowsCpt(0)("Compte_Id"))
                    End If
                Else
                    lvlHote.credit = 0
                End If
                ' creditSpecified is set in both branches, so the credit is always emitted, even
                ' when it is zero.
                lvlHote.creditSpecified = True

                ' An expiry date is sent only when the host has an exit date.
                If Not IsDBNull(rowHote("hote_date_sortie")) Then
                    lvlHote.expirationDate = CDate(rowHote("hote_date_sortie"))
                    lvlHote.expirationDateSpecified = True
                End If

                lvlHote.internalCode1 = sCodeInterne 'CODE + num carte + Ident hote
                lvlHote.name = rowHote("Hote_Elenom").ToString & " " & rowHote("Hote_Elepre").ToString

                'si pas de tarif pour l'hote actuel: copier tarif adulte de l'hote 0 : pas de notion d'usage sur adulte: mais du prix maxi
                Dim rowsTarif As DataRow() = oRes.Tables("Tarif").Select("Hote_Id = " & rowHote("Hote_Id"))
                ' GetTarifResources returns zero-priced resources for every usage when the host
                ' has no dinner tariff row.
                lvlHote.resources = GetTarifResources(rowsTarif)

                Dim acct As New BravoNia.Hote.account
                acct.credit = lvlHote.credit
                acct.creditSpecified = True
                acct.firstName = rowHote("Hote_Elepre").ToString
                acct.mail = rowHote("hoteinfos_mail2").ToString
                acct.name = rowHote("Hote_Elenom").ToString
                ' Both columns are read with CStr, so a null value in either raises an exception
                ' and the whole export ends in the catch block.
                acct.internalCode = CStr(rowHote("NpdcHote_Login"))
                acct.passwordInit = CStr(rowHote("NpdcHote_Pwd"))

                ' The transaction history is attached only when an account id was found.
                If iCptId > 0 Then
                    acct.transactionLogs = GetComptesTransactions(CInt(rowHote("Hote_Id")), iCptId)
                End If


                lvlHote.userAccount = acct

                listHotes.Add(lvlHote)

                ' The arrays are rebuilt after each host, so the group and establishment entries
                ' are already current if the chunk is closed on this iteration.
                lvlGrp.childsLevel = listHotes.ToArray
                lvlEtab.childsLevel = listDivs.ToArray
                iCptHote += 1

                ' Every fifth host closes the current root entry and clears the tracking lists, so
                ' the next host opens a new entry even for the same establishment. With seven
                ' hosts of one establishment, the root holds two entries of five and two hosts.
                ' The arrays already assigned are copies, so clearing the lists leaves them
                ' intact.
                If iCptHote Mod 5 = 0 Then
                    listRacine.Add(lvlEtab)
                    listEtabId.Clear()
                    listDivId.Clear()
                    listDivs.Clear()
                    listHotes.Clear()
                End If
            Next

            ' Adds the last open entry, unless the final host fell on a multiple of five and the
            ' entry is already in the root.
            If lvlEtab IsNot Nothing AndAlso Not listRacine.Contains(lvlEtab) Then
                listRacine.Add(lvlEtab)
            End If

            oRetour.data = listRacine.ToArray

        Catch ex As Exception
            ' sError is replaced rather than appended, so only this failure's details are
            ' reported.
            sError = "Erreur lors de la préparation des informations des comptes pour la Région Nord Pas de Calais (Fenraren)." & ControlChars.NewLine & ControlChars.NewLine & "Détails :" & ControlChars.NewLine & ex.Message

            If bAfficherMessage Then
                MessageBox.Show(sError, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

        End Try

        Return oRetour
    End Function

#End Region


#Region "Consommations"
    ''' <summary>
    ''' Builds one cash register holding one cash collection per day and regime, with the count of
    ''' dinner passages and their total amount for the establishment between dateDebut and dateFin
    ''' inclusive. Errors are handled as in GetHistoHote, and the message is then returned without
    ''' its register list.
    ''' </summary>
    Public Shared Function GetConsos(ByVal Etab_Id As Integer, _
   ByVal dateDebut As Date, ByVal dateFin As Date, _
ByRef sError As String, ByVal bAfficherMessage As Boolean) As BravoNia.Conso.SalesMessage
        Dim iTotalEnvoye As Integer = 0
        Dim oRes As New DataSet
        Dim oRetour As New BravoNia.Conso.SalesMessage
        Dim oCashR As BravoNia.Conso.CashRegister
        Try
            ' Vérification des droits d'accès
            If Not Autorisation.IsEtabAutorised(Etab_Id) Then
                Throw New Exception("Vos droits d'utilisateur ne vous permettent pas d'exécuter cette action.")
            End If

            Dim sSQL As String

            sSQL = "SELECT Date(TSC_Journal.Journal_Date_Heure_Action) AS DateConso,"
            sSQL &= " Journal_Usage,"
            ' The CASE chooses the destination label from the usage number; a usage outside the
            ' listed values yields NULL.
            sSQL &= " Case Journal_Usage"
            sSQL &= "   WHEN 1 THEN 'PDJL'"
            sSQL &= "   WHEN 3 THEN 'DEJL'"
            sSQL &= "   WHEN 5 THEN 'DINL'"
            sSQL &= "  END As Usage_Lib,"
            ' Passages are counted by distinct journal serial number, so several journal lines
            ' sharing one serial count once. Amounts are summed in cents.
            sSQL &= " COALESCE(COUNT(DISTINCT TSC_Journal.Journal_Num_Serie), 0) AS NbPassages, "
            sSQL &= " COALESCE(Sum(Journal_Mnt_Debit), 0) As MntTotalConso,"
            sSQL &= " Regime_Lib, Regime_Num"
            sSQL &= " FROM TSC_Journal "
            sSQL &= "   LEFT JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSC_Journal.Hote_Id "
            sSQL &= "   LEFT JOIN TSF_Jet ON TSC_Journal.Jet_Id = TSF_Jet.Jet_Id"
            sSQL &= "   LEFT JOIN TSF_JetDistrib ON TSF_Jet.JetDistrib_Id = TSF_JetDistrib.JetDistrib_Id "
            sSQL &= "   LEFT JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id"
            sSQL &= "   LEFT JOIN TSF_Regime ON TSC_Journal.Regime_Id = TSF_Regime.Regime_Id"
            sSQL &= " WHERE Journal_Passage_Ok = True "
            ' A passage belongs to the establishment either through its host or through the
            ' distributor it was recorded on. This keeps passages that have no host.
            sSQL &= "   AND (TSF_Hote.Etab_Id = " & Etab_Id & _
                " OR TSF_JetDistrib.Etab_Id = " & Etab_Id & ")"
            sSQL &= "   AND Journal_Acte = " & Acte.Restauration
            sSQL &= "   AND Journal_Usage = " & Usage.Diner
            ' The upper bound is the day after dateFin with a strict comparison, so the whole of
            ' dateFin is included; for example, the 1st to the 7th of a month covers seven full
            ' days.
            sSQL &= "   AND Journal_Date_Heure_Action::date >= " & Conversion.Convert.ToDateBDD(CType(dateDebut, String))
            sSQL &= "   AND Journal_Date_Heure_Action::date < " & Conversion.Convert.ToDateBDD(CType(dateFin.AddDays(1), String))
            ' Passages without a regime are excluded, because each collection is keyed by its
            ' regime number.
            sSQL &= "   AND Regime_Num IS NOT NULL"

            sSQL &= " GROUP BY Journal_Usage, Date(journal_date_heure_action), Regime_Lib, Regime_Num"
            sSQL &= " ORDER BY Date(journal_date_heure_action)"
            If Not BDD.ExecuteSelect(sSQL, "Passages", oRes) Then
                Throw New Exception(BDD.ErrorMessage)
            End If

            ' The identification code from the establishment's NpdcFenraren configuration fills
            ' the register's Identity.
            sSQL = " SELECT NpdcConfig_CodeIdentification"
            sSQL &= " FROM COL_EtabConfig"
            sSQL &= "   INNER JOIN COL_NpdcConfig ON COL_EtabConfig.EtabConfig_Id = COL_NpdcConfig.EtabConfig_Id "
            sSQL &= " WHERE Etab_Id = " & Etab_Id
            sSQL &= "   AND EtabConfig_Collectivite = " & CollectiviteSpecificite.NpdcFenraren
            If Not BDD.ExecuteSelect(sSQL, "CodeIdentification", oRes) Then
                Throw New Exception(BDD.ErrorMessage)
            End If


            'debut generation
            Dim listCashCollection As New List(Of BravoNia.Conso.CashCollection)
            Dim listSalesDetil As New List(Of BravoNia.Conso.SaleDetail)
            Dim listSales As New List(Of BravoNia.Conso.Sale)
            Dim dtCurrent As New Date

            Dim oCashcol As BravoNia.Conso.CashCollection
            For Each rowIn As DataRow In oRes.Tables("Passages").Rows
                If dtCurrent = Nothing OrElse dtCurrent <> rowIn("DateConso") Then
                    dtCurrent = CDate(rowIn("DateConso"))
                End If

                oCashcol = New BravoNia.Conso.CashCollection
                oCashcol.SaleDate = CDate(rowIn("DateConso"))
                oCashcol.SaleDateSpecified = True
                ' The lock time is the configured end of that usage's service on the passage day.
                oCashcol.LockDateTime = GetDateUsage(CType(rowIn("Journal_Usage"), Integer), CDate(rowIn("DateConso")), False)
                oCashcol.LockDateTimeSpecified = True
                oCashcol.DestinationCode = rowIn("Usage_Lib").ToString
                ' Regime numbers are padded to two digits, e.g. 3 becomes 03.
                oCashcol.CategoryCode = CInt(rowIn("Regime_Num")).ToString("00")
                oCashcol.GuestNumber = CInt(rowIn("NbPassages"))
                oCashcol.GuestNumberSpecified = True
                ' The amount goes from cents to currency units, and a null sum becomes 0.
                oCashcol.TtcAmount = Conversion.Convert.SiDbNull(rowIn("MntTotalConso"), Conversion.Convert.RetourDbNull.Zero) / 100
                oCashcol.TtcAmountSpecified = True

                listCashCollection.Add(oCashcol)
            Next

            oCashR = New BravoNia.Conso.CashRegister
            ' An empty period still yields one default collection, so the register never carries
            ' an empty list.
            If listCashCollection.Count = 0 Then
                listCashCollection.Add(New BravoNia.Conso.CashCollection)
            End If

            ' Identity is read from the first configuration row only when passages exist;
            ' otherwise it stays unset.
            If oRes.Tables("Passages").Rows.Count > 0 Then
                oCashR.Identity = CStr(oRes.Tables("CodeIdentification").Rows(0)("NpdcConfig_CodeIdentification"))
            End If

            ' The document number is fixed at 1. NumberDayCashCollection counts the calendar days
            ' of the period: dateDebut on the 1st and dateFin on the 7th give DateDiff up to the
            ' 8th, that is 7.
            oCashR.DocumentNumber = "1"
            oCashR.NumberDayCashCollection = CInt(DateDiff(DateInterval.Day, dateDebut, dateFin.AddDays(1)))
            oCashR.NumberDayCashCollectionSpecified = True
            oCashR.CashCollectionList = listCashCollection.ToArray

            Dim listCash As New List(Of BravoNia.Conso.CashRegister)
            listCash.Add(oCashR)
            oRetour.CashRegisterList = listCash.ToArray

        Catch ex As Exception
            oRes = Nothing
            sError = "Erreur lors de la préparation des informations des repas pris pour la Région Nord Pas de Calais (Fenraren)." & ControlChars.NewLine & ControlChars.NewLine & "Détails :" & ControlChars.NewLine & ex.Message

            If bAfficherMessage Then
                MessageBox.Show(sError, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End Try

        Return oRetour
    End Function
#End Region

    ''' <summary>
    ''' Shortcut covering every establishment the user is authorised on.
    ''' </summary>
    Public Shared Function GetOptionActives() As Dictionary(Of SousActe, Boolean)
        Return GetOptionActives(-1)
    End Function
    ''' <summary>
    ''' Every SousActe starts at False, and each flag is then ORed over the matching configuration
    ''' rows, so one establishment with a flag set is enough to activate it. NpdcFenrarenHote
    ''' becomes True when reservation or payment is on. When the specificity is unused or the query
    ''' fails, all options stay False.
    ''' </summary>
    Public Shared Function GetOptionActives(ByVal etabId As Integer) As Dictionary(Of SousActe, Boolean)
        Dim oRes As New DataSet
        Dim oRetour As New Dictionary(Of SousActe, Boolean)

        Dim bIsOk As Boolean = False

        ' Pre-filling every enum key lets callers index any SousActe without a missing-key
        ' exception.
        For Each s As SousActe In [Enum].GetValues(GetType(SousActe))
            oRetour.Add(s, False)
        Next

        If Collectivite.IsSpecificiteUtilisee(CollectiviteSpecificite.NpdcFenraren) Then

            ' The LEFT JOIN and COALESCE turn an establishment with no NpdcConfig row into
            ' all-false flags.
            Dim sSql As String = "  SELECT COALESCE(NpdcConfig_Conso, False) As NpdcConfig_Conso, "
            sSql &= "   COALESCE(NpdcConfig_Reserv, False) As NpdcConfig_Reserv, COALESCE(NpdcConfig_Paiement, False) As NpdcConfig_Paiement"
            sSql &= " FROM COL_EtabConfig "
            sSql &= "   LEFT JOIN COL_NpdcConfig ON COL_EtabConfig.EtabConfig_Id = COL_NpdcConfig.EtabConfig_Id"
            sSql &= " WHERE  EtabConfig_Collectivite = " & CollectiviteSpecificite.NpdcFenraren
            ' -1 selects every establishment from Autorisation.GetListEtab; any other value
            ' selects only etabId.
            If etabId = -1 Then
                sSql &= " AND COL_EtabConfig.Etab_Id IN (" & Autorisation.GetListEtab() & ") "
            Else
                sSql &= " AND COL_EtabConfig.Etab_Id  = " & etabId
            End If
            If BDD.ExecuteSelect(sSql, "Config", oRes) Then
                For Each rowE As DataRow In oRes.Tables(0).Rows
                    If CBool(rowE("NpdcConfig_Conso")) Then
                        oRetour(SousActe.NpdcFenrarenConso) = True
                    End If
                    If CBool(rowE("NpdcConfig_Paiement")) Then
                        oRetour(SousActe.NpdcFenrarenPaiement) = True
                    End If
                    If CBool(rowE("NpdcConfig_Reserv")) Then
                        oRetour(SousActe.NpdcFenrarenReserv) = True
                    End If
                    If CBool(CBool(rowE("NpdcConfig_Reserv")) OrElse CBool(rowE("NpdcConfig_Paiement"))) Then
                        oRetour(SousActe.NpdcFenrarenHote) = True
                    End If
                Next
            Else
                Return oRetour
            End If
        Else
            Return oRetour
        End If

        Return oRetour
    End Function


    ''' <summary>
    ''' Returns True as soon as one authorised establishment has the flag for opt. Only the conso,
    ''' payment and reservation options are tested. Any other value, a query failure or an unused
    ''' specificity returns False, which is also the function's default result when the loop ends.
    ''' </summary>
    Public Shared Function IsOptionActive(ByVal opt As SousActe) As Boolean
        Dim oRes As New DataSet

        Dim bIsOk As Boolean = False

        If Collectivite.IsSpecificiteUtilisee(CollectiviteSpecificite.NpdcFenraren) Then

            Dim sSql As String = "  SELECT COALESCE(NpdcConfig_Conso, False) As NpdcConfig_Conso, "
            sSql &= "   COALESCE(NpdcConfig_Reserv, False) As NpdcConfig_Reserv, COALESCE(NpdcConfig_Paiement, False) As NpdcConfig_Paiement"
            sSql &= " FROM COL_EtabConfig "
            sSql &= "   LEFT JOIN COL_NpdcConfig ON COL_EtabConfig.EtabConfig_Id = COL_NpdcConfig.EtabConfig_Id"
            sSql &= " WHERE COL_EtabConfig.Etab_Id IN (" & Autorisation.GetListEtab() & ") "
            sSql &= " AND EtabConfig_Collectivite = " & CollectiviteSpecificite.NpdcFenraren
            If BDD.ExecuteSelect(sSql, "Config", oRes) Then
                For Each rowE As DataRow In oRes.Tables(0).Rows
                    Select Case opt
                        Case SousActe.NpdcFenrarenConso
                            If CBool(rowE("NpdcConfig_Conso")) Then Return True
                        Case SousActe.NpdcFenrarenPaiement
                            If CBool(rowE("NpdcConfig_Paiement")) Then Return True
                        Case SousActe.NpdcFenrarenReserv
                            If CBool(rowE("NpdcConfig_Reserv")) Then Return True
                    End Select
                Next
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Decides which exchanges should run at dtCurentDate, with every entry defaulting to False.
    ''' Any exception is swallowed, and the dictionary built so far is returned.
    ''' </summary>
    Public Shared Function GetSousActeASynchroniser(ByVal dtCurentDate As Date) As Dictionary(Of SousActe, Boolean)
        Dim oRetour As New Dictionary(Of SousActe, Boolean)
        For Each s As SousActe In [Enum].GetValues(GetType(SousActe))
            oRetour.Add(s, False)
        Next

        Try
            ' An option that is inactive for all authorised establishments is never scheduled.
            Dim oDicoOptionActive As Dictionary(Of SousActe, Boolean) = CollectiviteNpdcFenraren.GetOptionActives()
            ' sHeure is the default processing time, read below as an hour and a minute split on a
            ' colon.
            Dim sHeure As String = GetHeureTraitementParDefaut()

            If oDicoOptionActive(SousActe.NpdcFenrarenConso) Then
                Dim dtLastDateSynchro As Date = _
                       Evenement.GetLastEventSynchroReussie(Acte.Synchro_NpdcFenraren, SousActe.NpdcFenrarenConso)

                ' A consumption run is skipped when the last successful one is less than 15
                ' minutes old, e.g. last run at 12:00 and now 12:10. The GoTo then jumps straight
                ' to the reservation check.
                If dtLastDateSynchro <> Nothing Then
                    If dtCurentDate < dtLastDateSynchro.AddMinutes(15) Then GoTo fin
                End If

                'récuperation du type d'usage ouvert
                Dim Usage As Usage = Resto.GetUsage()

                ' When a single usage is open, the entry at key 0 is True only while dtCurentDate
                ' lies within that usage's service window for the day, bounds included. With
                ' Usage.Tous it stays False.
                If Usage <> Usage.Tous Then
                    'on récupére la date de début et de fin du service
                    Dim dtServiceDebut As Date = GetDateUsage(Usage, dtCurentDate, True)
                    Dim dtServiceFin As Date = GetDateUsage(Usage, dtCurentDate, False)

                    oRetour(0) = If(dtCurentDate < dtServiceDebut OrElse _
                        dtCurentDate > dtServiceFin, False, True)
                End If
            End If
fin:
            ' The reservation exchange can become due in two ways: once a day after the default
            ' time, or after the booking end time of the dinner terminal.
            If oDicoOptionActive(SousActe.NpdcFenrarenReserv) Then
                Dim dtLastDateSynchro As Date = Evenement.GetLastEventSynchroReussie(Acte.Synchro_NpdcFenraren, SousActe.NpdcFenrarenReserv)
                Dim iHeureReserv As Integer = sHeure.Split(":"c)(0)
                Dim iMinuteReserv As Integer = sHeure.Split(":"c)(1)
                Dim dtHeureReserv As New Date(Now.Year, Now.Month, Now.Day, iHeureReserv, iMinuteReserv, 0)
                ' bPasSynch is True when the last successful reservation run happened on the same
                ' calendar day. It is False when there has been no run at all.
                Dim bPasSynch = If(dtLastDateSynchro = Nothing OrElse dtLastDateSynchro.Date.CompareTo(dtCurentDate.Date) <> 0, False, True)

                ' A run becomes due when none has happened today and the default time is reached.
                ' With 06:30, both 06:45 (same hour, minutes reached) and 07:10 (later hour)
                ' qualify. The GoTo then skips the terminal check.
                If Not bPasSynch Then
                    If dtCurentDate.Hour > iHeureReserv OrElse _
                    dtCurentDate.Hour >= iHeureReserv AndAlso _
                             dtCurentDate.Minute >= iMinuteReserv Then
                        oRetour(SousActe.NpdcFenrarenReserv) = True
                        GoTo fin2
                    End If
                End If

                Dim oRes As New DataSet
                ' Takes the terminal number of the first configuration that has reservation
                ' enabled.
                Dim sSQL As String = "SELECT NpdcConfig_BorneReserv"
                sSQL &= " FROM COL_NpdcConfig "
                sSQL &= " WHERE NpdcConfig_Reserv"
                sSQL &= " AND NpdcConfig_BorneReserv IS NOT NULL Limit 1;"

                If BDD.ExecuteSelect(sSQL, "Borne", oRes) Then
                    If oRes.Tables("Borne").Rows.Count > 0 Then
                        ' Reads the booking end times of dinner bookings on that terminal; only
                        ' the first returned row is used.
                        sSQL = "SELECT DISTINCT Reserv_Fin "
                        sSQL &= "   FROM RSV_Reserv "
                        sSQL &= " WHERE Appli_Id = " & Appli.Self
                        sSQL &= "   AND Reserv_Usage = " & Usage.Diner
                        sSQL &= "   AND Reserv_Borne_Reserv = " & oRes.Tables("Borne").Rows(0)("NpdcConfig_BorneReserv")

                        If BDD.ExecuteSelect(sSQL, "Reserv", oRes) Then
                            If oRes.Tables("Reserv").Rows.Count > 0 Then
                                ' The hour and minute are taken from the short time string of that
                                ' end time, split on a colon.
                                iHeureReserv = CDate(oRes.Tables("Reserv").Rows(0)("Reserv_Fin")).ToShortTimeString.Split(":"c)(0)
                                iMinuteReserv = CDate(oRes.Tables("Reserv").Rows(0)("Reserv_Fin")).ToShortTimeString.Split(":"c)(1)

                                ' The run is due once the current time is strictly past the
                                ' booking end time and the last successful run's clock time is
                                ' before it, e.g. end 10:00, now 10:05 and last run 09:40. Only
                                ' the hour and minute of the last run are compared, not its date.
                                If dtCurentDate.Hour > iHeureReserv OrElse _
                                    dtCurentDate.Hour >= iHeureReserv AndAlso _
                                             dtCurentDate.Minute > iMinuteReserv Then
                                    If dtLastDateSynchro.Hour <= iHeureReserv Then
                                        If dtLastDateSynchro.Hour < iHeureReserv OrElse dtLastDateSynchro.Minute < iMinuteReserv Then
                                            oRetour(SousActe.NpdcFenrarenReserv) = True
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If

fin2:
            ' The host export is due only when no successful run happened today and the current
            ' time is strictly past the default hour and minute, e.g. 06:31 with a default of
            ' 06:30.
            If oDicoOptionActive(SousActe.NpdcFenrarenHote) Then
                Dim dtLastDateSynchro As Date = Evenement.GetLastEventSynchroReussie(Acte.Synchro_NpdcFenraren, SousActe.NpdcFenrarenHote)
                Dim iHeure As Integer = sHeure.Split(":"c)(0)
                Dim iMinute As Integer = sHeure.Split(":"c)(1)
                Dim dtHeure As New Date(Now.Year, Now.Month, Now.Day, iHeure, iMinute, 0)

                Dim bPasSynch = If(dtLastDateSynchro = Nothing OrElse dtLastDateSynchro.Date.CompareTo(dtCurentDate.Date) <> 0, False, True)
                If Not bPasSynch Then
                    If dtCurentDate.Hour > iHeure OrElse dtCurentDate.Hour >= iHeure AndAlso dtCurentDate.Minute > iMinute Then
                        oRetour(SousActe.NpdcFenrarenHote) = True
                    End If
                End If
            End If

        Catch
        End Try

        Return oRetour
    End Function

    ''' <summary>
    ''' Applies the booking and cancellation details of each transaction within one database
    ''' transaction, counting outcomes in result and appending a readable line to result.message for
    ''' each rejection. Database errors are collected in sError. If any occurred, or an exception is
    ''' thrown, AnnulerTransaction is called and False is returned; otherwise the result is True.
    ''' </summary>
    Public Shared Function SetReserv(ByVal datas As BravoNia.Reserv.transaction(), _
ByRef sError As String, ByRef result As ReservResult) As Boolean

        Dim bIsOk As Boolean = False
        Dim bIsFicheTraite As Boolean = False
        Dim sMvtPage As String = ""

        Dim rows() As DataRow
        Dim dtHotes As New DataTable

        If IsNothing(result) Then result = New ReservResult

        Try
            CommencerTransaction(True)
            ' The host table is loaded once and then searched in memory for each booking.
            dtHotes = GetHotes()

            Dim bErreurInternal As Boolean = False
            ' Comma-separated establishment ids that each internal code is checked against.
            Dim listEtabId As String = Collectivite.GetListeEtabConcernes(CollectiviteSpecificite.NpdcFenraren)
            Dim nbBorne As Integer = ListAppli(Appli.Self).Appli_Nb_Bornes_Used
            ' The stored number of terminals used becomes a power of two passed to SavePassage,
            ' e.g. 3 gives 2^2 = 4 and 1 gives 1.
            nbBorne = CInt(Math.Pow(2, nbBorne - 1))
            For Each tran As BravoNia.Reserv.transaction In datas
                If tran.booking IsNot Nothing AndAlso tran.booking.detail IsNot Nothing Then
                    ' The booking date falls back to the current time when the message leaves it
                    ' unspecified.
                    Dim dateCommande As Date = If(tran.booking.dateSpecified, tran.booking.date, Date.Now)
                    For Each resa As BravoNia.Reserv.stageDetail In tran.booking.detail
                        ' Only internal codes 1 to 5 are accepted and cast to Usage. Any other
                        ' code is counted as an error and skipped.
                        Select Case resa.internalCode
                            Case "1", "2", "3", "4", "5" 'petit dej (reput), collation, gouter, dejeuner, diner
                            Case Else
                                result.message &= String.Format("Usage inconnu ({0})", resa.internalCode) & ControlChars.NewLine
                                result.erreurReserv += 1
                                Continue For
                        End Select

                        Dim usageRepas As Usage = CType(resa.internalCode, Usage)
                        Dim dateRepas As Date

                        ' The meal date travels in extraInformation and must parse as a date.
                        If IsDate(resa.extraInformation) Then
                            dateRepas = CType(resa.extraInformation, Date)
                        Else
                            result.message &= String.Format("extraInformation n'est pas au format date ({0})", resa.extraInformation) & ControlChars.NewLine
                            result.erreurReserv += 1
                            Continue For
                        End If

                        Dim infos As New infosHote
                        ' The code must have three numeric dot-separated parts, and its
                        ' establishment code must match one of the listed establishments. infos
                        ' receives the parsed parts.
                        If Not IsCodeInterneOk(resa.recipient.internalCode1, listEtabId, infos) Then
                            result.message &= String.Format("Code interne inconnu ({0})", resa.recipient.internalCode1) & ControlChars.NewLine
                            result.erreurReserv += 1
                            Continue For
                        Else
                            rows = dtHotes.Select("Hote_Id = " & infos.hoteId)
                            ' An unknown host is counted in both hoteInconnu and erreurReserv.
                            If rows.Length = 0 Then
                                result.message &= String.Format("Hote inconnu (hoteId={0})", infos.hoteId) & ControlChars.NewLine
                                result.hoteInconnu += 1
                                result.erreurReserv += 1
                            Else
                                infos.hoteNom = CStr(rows(0)("Hote_Elenom"))
                                infos.hotePrenom = CStr(rows(0)("Hote_Elepre"))
                                infos.etabId = CInt(rows(0)("Etab_Id"))

                                If Not CBool(rows(0)("NpdcHote_Reserv")) Then
                                    result.message &= String.Format("{0} {1} : n'est pas autorisé à la réservation", infos.hoteNom, infos.hotePrenom) & ControlChars.NewLine
                                    result.erreurReserv += 1
                                    Continue For
                                End If

                                ' Past days and days the establishment does not work are rejected,
                                ' using the same repasNonPrevu counter as unplanned meals.
                                If dateRepas < Date.Today OrElse Not IsJourOuvre(infos.etabId, dateRepas) Then
                                    result.message &= String.Format("{0} {1} : Réservation du {2} sur un jour dépassé ou non ouvré.", infos.hoteNom, infos.hotePrenom, dateRepas) & ControlChars.NewLine
                                    result.repasNonPrevu += 1
                                    result.erreurReserv += 1
                                    Continue For
                                End If

                                ' The meal must be planned for this host at its establishment on
                                ' that day.
                                If Not Resto.IsRepasPrevu(CInt(infos.hoteId), infos.etabId, dateRepas, Appli.Self) Then
                                    result.message &= String.Format("{0} {1} : Repas du {2} non prévu.", infos.hoteNom, infos.hotePrenom, dateRepas) & ControlChars.NewLine
                                    result.repasNonPrevu += 1
                                    result.erreurReserv += 1
                                    Continue For
                                End If

                                ' A booking that already exists for the same host, date and usage
                                ' is refused rather than saved twice.
                                If Reserv.IsRepasReserv(CInt(infos.hoteId), dateRepas, Appli.Self, usageRepas) Then
                                    result.message &= String.Format("{0} {1} : Repas du {2} déjà réservé.", infos.hoteNom, infos.hotePrenom, dateRepas) & ControlChars.NewLine
                                    result.dejaReserv += 1
                                    result.erreurReserv += 1
                                    Continue For
                                End If

                                ' A failed insert adds to sError, which later makes the whole call
                                ' fail. A successful insert logs an event on the host's record.
                                bIsOk = Reserv.SavePassage(CInt(infos.hoteId), dateCommande, dateRepas, Appli.Self, usageRepas, nbBorne)

                                If Not bIsOk Then
                                    sError &= String.Format("{0} {1} : Erreur lors de l'insertion d'une réservation :", infos.hoteNom, infos.hotePrenom) & ControlChars.NewLine
                                    sError &= BDD.ErrorMessage & ControlChars.NewLine
                                    result.erreurReserv += 1
                                    Continue For
                                Else
                                    Evenement.SetEvenFiche(CLng(infos.hoteId), Acte.Reservation, "Réservation par Internet pour le " & dateRepas.ToShortDateString)
                                    result.totalReserv += 1
                                End If
                            End If
                        End If
                    Next
                End If

                ' This summary is appended after every transaction with the running total, so a
                ' message with several transactions repeats it.
                If result.totalReserv = 0 Then
                    result.message &= "Aucune réservation ajoutée." & ControlChars.NewLine
                Else
                    result.message &= result.totalReserv & " réservation(s) ajoutée(s)." & ControlChars.NewLine
                End If

                ' Cancellations skip invalid entries silently, without a host-table lookup and
                ' without comparing the date with today.
                If tran.undo IsNot Nothing AndAlso tran.undo.detail IsNot Nothing Then
                    For Each resa As BravoNia.Reserv.stageDetail In tran.undo.detail
                        Select Case resa.internalCode
                            Case "1", "2", "3", "4", "5" 'petit dej (reput), collation, gouter, dejeuner, diner
                            Case Else
                                Continue For
                        End Select

                        Dim usageRepas As Usage = CType(resa.internalCode, Usage)
                        Dim dateRepas As String
                        If IsDate(resa.extraInformation) Then
                            ' dateRepas is a String, so the date is converted to text here and
                            ' converted back with CDate for the delete.
                            dateRepas = CDate(resa.extraInformation)
                            Dim infos As New infosHote
                            If Not IsCodeInterneOk(resa.recipient.internalCode1, listEtabId, infos) Then
                                Continue For
                            Else
                                bIsOk = Reserv.DeletePassage(CInt(infos.hoteId), CDate(dateRepas), Appli.Self, usageRepas)

                                If Not bIsOk Then
                                    sError &= String.Format("Erreur lors de la suppression d'une réservation sur les hôtes: hoteId={0}", infos.hoteId) & ControlChars.NewLine
                                    sError &= BDD.ErrorMessage & ControlChars.NewLine
                                Else
                                    Evenement.SetEvenFiche(CLng(infos.hoteId), Acte.Reservation, "Suppression de la réservation par Internet du " & dateRepas)
                                    result.supprimeReserv += 1
                                End If
                            End If
                        End If
                    Next
                End If
            Next

            ' The deletion count is reported once, after all transactions.
            If result.supprimeReserv > 0 Then
                result.message &= result.supprimeReserv & " réservation(s) supprimée(s)."
            End If

            ' The transaction is ended before sError is examined. A non-empty sError is then
            ' raised, so the catch calls AnnulerTransaction and returns False with sError holding
            ' the collected messages.
            FinirTransaction(True)
            If sError.Length > 0 Then
                Throw New Exception(sError)
            End If

            bIsFicheTraite = True

        Catch ex As Exception
            sError = ex.Message
            AnnulerTransaction(True)
            GoTo fin
        End Try


fin:

        Return bIsFicheTraite
    End Function


    ''' <summary>
    ''' Walks the establishment, group and host levels of a message built by GetHistoHote and takes
    ''' the third dot-separated part of each host's internal code as its id, e.g. 123.00042.17 gives
    ''' 17. Codes that are too short, or not numeric in that part, are ignored.
    ''' </summary>
    Public Shared Sub UpdateDateDataEnvoye(ByVal data As BravoNia.Hote.postMessage)
        Dim listHoteId As String = ""
        For Each lvlA As BravoNia.Hote.level In data.data
            For Each lvlB As BravoNia.Hote.level In lvlA.childsLevel
                For Each lvlC As BravoNia.Hote.level In lvlB.childsLevel
                    Dim arrCode() As String = lvlC.internalCode1.Split("."c)
                    Dim iHoteId As Integer
                    If arrCode.Length >= 3 AndAlso Integer.TryParse(arrCode(2), iHoteId) Then
                        If listHoteId.Length > 0 Then listHoteId &= ","
                        listHoteId &= iHoteId.ToString
                    End If
                Next
            Next
        Next

        If listHoteId.Length > 0 Then
            ' The send date is stamped only on rows that never had one, so each row keeps the date
            ' of its first send. A database failure throws.
            Dim sSql As String = " UPDATE COL_NpdcHote SET NpdcHote_DateDataEnvoye = Now()"
            sSql &= " WHERE NpdcHote_DateDataEnvoye IS NULL"
            sSql &= " AND Hote_Id IN (" & listHoteId & ");"
            If Not BDD.ExecuteUpdate(sSql) Then
                Throw New Exception(BDD.ErrorMessage)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Raises NpdcConfig_NumDocument by one; a failed update throws with the database error
    ''' message.
    ''' </summary>
    Public Shared Sub UpdateNumDocument(ByVal etabId As Integer)
        Dim sSql As String = ""
        sSql = " UPDATE COL_NpdcConfig SET NpdcConfig_NumDocument = (NpdcConfig_NumDocument + 1)"
        ' With -1 the counter of every NpdcFenraren configuration row is incremented. Otherwise
        ' the UPDATE ... FROM join limits it to the given establishment.
        If etabId <> -1 Then
            sSql &= " FROM COL_EtabConfig"
            sSql &= "   WHERE COL_NpdcConfig.EtabConfig_Id = COL_EtabConfig.EtabConfig_Id"
            sSql &= " AND Etab_Id = " & etabId
        End If
        sSql &= ";"
        If Not BDD.ExecuteUpdate(sSql) Then
            Throw New Exception(BDD.ErrorMessage)
        End If
    End Sub

#Region "Fonctions Privées"

    ''' <summary>
    ''' Outcome counters of SetReserv. erreurReserv counts every rejected or failed booking, the
    ''' other counters classify some of those rejections, and message accumulates the readable
    ''' lines.
    ''' </summary>
    Public Structure ReservResult
        Dim totalReserv As Integer
        Dim dejaReserv As Integer
        Dim supprimeReserv As Integer
        Dim repasNonPrevu As Integer
        Dim hoteInconnu As Integer
        Dim erreurReserv As Integer
        Dim message As String
    End Structure
    ''' <summary>
    ''' Holds the parts parsed from a host internal code by IsCodeInterneOk, completed in SetReserv
    ''' with the name and establishment from the host table. hoteId stays a string and is converted
    ''' with CInt where it is used.
    ''' </summary>
    Public Structure infosHote
        Dim code2p5 As String
        Dim hoteId As String
        Dim numCarte As String
        Dim hoteNom As String
        Dim hotePrenom As String
        Dim etabId As Integer
    End Structure

    ''' <summary>
    ''' Builds the root-level code from the establishment code and id joined by a dot, e.g. 123.4.
    ''' </summary>
    Private Shared Function GetCodeInterneEtab(ByVal etabId As Integer) As Object
        Return ListEtabConfig(etabId).EtabInfos_Code_2p5 & "." & etabId.ToString
    End Function

    ''' <summary>
    ''' Builds the transaction logs of one host account from journal lines dated from 00:00:01 today
    ''' onward, filtered on the account id.
    ''' </summary>
    Private Shared Function GetComptesTransactions(ByVal hoteId As Integer, ByVal compteId As Integer) As BravoNia.Hote.TransactionLog()
        Dim ListTransactions As New List(Of BravoNia.Hote.TransactionLog)
        Dim oRes As New DataSet
        Dim sSQL As String
        Dim rowValue As DataRow

        Dim dateMinHisto As New Date(Date.Today.Year, Date.Today.Month, Date.Today.Day, 0, 0, 1)

        sSQL = " SELECT Journal_Piece, Journal_Mnt_Debit, Journal_Mnt_Credit, Journal_Detail, Journal_Date_Heure_Action "
        sSQL &= " FROM TSC_Journal"
        sSQL &= " WHERE Hote_Id = " & hoteId
        sSQL &= " AND Journal_Date_Heure_Action >=  " & Conversion.Convert.ToDateBDD(CType(dateMinHisto, String))

        If Not IsDBNull(compteId) Then
            sSQL &= " AND Compte_Id = " & compteId
        End If

        If Not BDD.ExecuteSelect(sSQL, "Histo", oRes) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        For Each rowValue In oRes.Tables(0).Rows
            Dim infoTrans As New BravoNia.Hote.TransactionLog
            ' A debit is negated and a credit kept positive, both in currency units, e.g. a debit
            ' of 350 becomes -3.5. When a line has both, the credit, written second, wins.
            If Not IsDBNull(rowValue("Journal_Mnt_Debit")) Then
                infoTrans.Amount = CInt(rowValue("Journal_Mnt_Debit")) * -1 / 100
                infoTrans.AmountSpecified = True
            End If
            If Not IsDBNull(rowValue("Journal_Mnt_Credit")) Then
                infoTrans.Amount = CInt(rowValue("Journal_Mnt_Credit")) / 100
                infoTrans.AmountSpecified = True
            End If
            If Not IsDBNull(rowValue("Journal_Piece")) Then
                infoTrans.BillNumber = rowValue("Journal_Piece").ToString
            End If
            If Not IsDBNull(rowValue("Journal_Date_Heure_Action")) Then
                Dim jhAction As Date = CDate(rowValue("Journal_Date_Heure_Action"))
                infoTrans.TransactionDate = jhAction
                infoTrans.TransactionDateSpecified = True
            End If
            ' A null detail is replaced by the Chaine fallback of SiDbNull.
            infoTrans.Comment = Conversion.Convert.SiDbNull(rowValue("Journal_Detail"), Conversion.Convert.RetourDbNull.Chaine)
            ListTransactions.Add(infoTrans)
        Next

        Return ListTransactions.ToArray
    End Function

    ''' <summary>
    ''' With no tariff row, the host gets one zero-priced resource per usage listed for the
    ''' application. Otherwise it gets one resource per tariff row, with the price converted from
    ''' cents, e.g. 420 gives 4.2.
    ''' </summary>
    Private Shared Function GetTarifResources(ByVal rowTarifs() As DataRow) As BravoNia.Hote.resource()
        Dim listRes As New List(Of BravoNia.Hote.resource)
        If rowTarifs.Length = 0 Then
            For Each item As Infragistics.Win.ValueListItem In Liste.ListeUsage(Appli.Self).ValueListItems
                Dim res As New BravoNia.Hote.resource
                res.internalCode = item.DataValue.ToString
                res.price = 0
                res.priceSpecified = True
                listRes.Add(res)
            Next
        Else
            For Each rowUsage As DataRow In rowTarifs
                Dim res As New BravoNia.Hote.resource
                res.internalCode = CStr(rowUsage("Prix_Usage"))
                res.price = Conversion.Convert.SiDbNull(rowUsage("Prix_Repas"), Conversion.Convert.RetourDbNull.Zero) / 100
                res.priceSpecified = True
                listRes.Add(res)
            Next
        End If

        Return listRes.ToArray
    End Function


    ''' <summary>
    ''' Combines the date of dateJour with the configured start time (debut True) or end time of the
    ''' usage, with seconds at 0. Any usage not listed falls back to the Config_Dej times.
    ''' </summary>
    Private Shared Function GetDateUsage(ByVal usageRepas As Usage, ByVal dateJour As Date, ByVal debut As Boolean) As Date
        Dim dateUsage As Date

        Select Case usageRepas
            Case Usage.Petit_Dejeuner
                If debut Then
                    dateUsage = New Date(dateJour.Year, dateJour.Month, dateJour.Day, ConfigGeneral.Config_Pdj_Debut.Hour, ConfigGeneral.Config_Pdj_Debut.Minute, 0)
                Else
                    dateUsage = New Date(dateJour.Year, dateJour.Month, dateJour.Day, ConfigGeneral.Config_Pdj_Fin.Hour, ConfigGeneral.Config_Pdj_Fin.Minute, 0)
                End If
            Case Usage.Collation
                If debut Then
                    dateUsage = New Date(dateJour.Year, dateJour.Month, dateJour.Day, ConfigGeneral.Config_Coll_Debut.Hour, ConfigGeneral.Config_Coll_Debut.Minute, 0)
                Else
                    dateUsage = New Date(dateJour.Year, dateJour.Month, dateJour.Day, ConfigGeneral.Config_Coll_Fin.Hour, ConfigGeneral.Config_Coll_Fin.Minute, 0)
                End If
            Case Usage.Gouter
                If debut Then
                    dateUsage = New Date(dateJour.Year, dateJour.Month, dateJour.Day, ConfigGeneral.Config_Gout_Debut.Hour, ConfigGeneral.Config_Gout_Debut.Minute, 0)
                Else
                    dateUsage = New Date(dateJour.Year, dateJour.Month, dateJour.Day, ConfigGeneral.Config_Gout_Fin.Hour, ConfigGeneral.Config_Gout_Fin.Minute, 0)
                End If
            Case Usage.Diner
                If debut Then
                    dateUsage = New Date(dateJour.Year, dateJour.Month, dateJour.Day, ConfigGeneral.Config_Din_Debut.Hour, ConfigGeneral.Config_Din_Debut.Minute, 0)
                Else
                    dateUsage = New Date(dateJour.Year, dateJour.Month, dateJour.Day, ConfigGeneral.Config_Din_Fin.Hour, ConfigGeneral.Config_Din_Fin.Minute, 0)
                End If
            Case Else
                If debut Then
                    dateUsage = New Date(dateJour.Year, dateJour.Month, dateJour.Day, ConfigGeneral.Config_Dej_Debut.Hour, ConfigGeneral.Config_Dej_Debut.Minute, 0)
                Else
                    dateUsage = New Date(dateJour.Year, dateJour.Month, dateJour.Day, ConfigGeneral.Config_Dej_Fin.Hour, ConfigGeneral.Config_Dej_Fin.Minute, 0)
                End If
        End Select

        Return dateUsage
    End Function

    ''' <summary>
    ''' Selects hosts with a card, an NpdcHote row and no outgoing division, together with the
    ''' NpdcHote_Reserv flag that SetReserv checks for each booking. A query failure throws.
    ''' </summary>
    Private Shared Function GetHotes() As DataTable
        Dim oRes As New DataSet

        Dim sSQL As String = " SELECT TSF_Hote.Etab_Id, TSF_Hote.Hote_Id, Hote_Carte, Hote_Elenom, Hote_Elepre, NpdcHote_Reserv"
        sSQL &= " FROM TSF_Hote"
        sSQL &= "   LEFT JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id"
        sSQL &= "   INNER JOIN COL_NpdcHote ON TSF_Hote.Hote_Id = COL_NpdcHote.Hote_Id"
        sSQL &= " WHERE Hote_Carte <> 0 "
        sSQL &= "	AND ((TSF_Hote.Division_Id IS NOT Null "
        sSQL &= "			AND TSF_Division.Division_Sortante = False) "
        sSQL &= "		OR TSF_Hote.Division_Id IS Null)"

        If Not BDD.ExecuteSelect(sSQL, "Hotes", oRes) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        Return oRes.Tables(0)
    End Function

    ''' <summary>
    ''' return true if code ok
    ''' </summary>
    ''' <param name="lstEtabId">chaine sql comma separated values</param>
    Private Shared Function IsCodeInterneOk(ByVal sCodeInterne As String, ByVal lstEtabId As String, ByRef infos As infosHote) As Boolean
        If IsNothing(infos) Then infos = New infosHote

        ' Returns True only if the code has at least three dot-separated parts, the first three
        ' parse as integers, and the first part equals the EtabInfos_Code_2p5 of an establishment
        ' in lstEtabId. For example, 123.00042.17 passes when an establishment's code is 123. The
        ' parts are stored in infos even when validation then fails.
        Dim arr() As String = sCodeInterne.Split("."c)
        If arr.Length >= 3 Then
            infos.code2p5 = arr(0)
            infos.numCarte = arr(1)
            infos.hoteId = arr(2)

            If Not Integer.TryParse(infos.code2p5, 0) OrElse _
            Not Integer.TryParse(infos.numCarte, 0) OrElse _
            Not Integer.TryParse(infos.hoteId, 0) Then
                Return False
            End If
        Else
            Return False
        End If

        ' If the loop ends without a match, the function returns its default value of False.
        For Each eta As String In lstEtabId.Split(","c)
            If ListEtabConfig(CInt(eta)).EtabInfos_Code_2p5 = infos.code2p5 Then
                Return True
            End If
        Next
    End Function


#End Region


End Class
