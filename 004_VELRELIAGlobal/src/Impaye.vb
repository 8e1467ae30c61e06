''' <summary>
''' Records and settles unpaid receipts ("impayés") for accounting receipt pieces. AjouterImpaye
''' inserts a TSC_Impaye row and, for each host and account credited by the original piece, posts a
''' debit and a matching credit under a new piece number. RepresenterImpaye stamps that row as
''' acquitted and re-posts the original receipt through the Journal encashment routines, while
''' AcquitterImpaye and AnnulerImpaye each change a single row. Both posting methods read their host
''' and account lines from getHotesEtComptesCredites, whose query depends on whether the type is
''' DRC. Each posting method opens the connection, begins a transaction, commits and closes; on any
''' exception it rolls back only if the transaction was begun, closes and rethrows.
''' </summary>
Public Class Impaye

    '''<summary>Permet d'acquitter un impayé</summary>
    '''<param name="Impaye_Id">Identifiant de l'impayé à acquitter</param>
    '''<returns>Retourne True en cas de succès</returns>
    Public Shared Function AcquitterImpaye(ByVal Impaye_Id As Integer) As Boolean

        ' The acquittal is stored as the current time in Impaye_Acquitte, which AjouterImpaye
        ' leaves Null. No connection or transaction is opened here; RepresenterImpaye calls this
        ' only after opening both.
        If Not BDD.ExecuteDelete("UPDATE TSC_Impaye SET Impaye_Acquitte = " & Conversion.Convert.ToDateBDD(CStr(Now())) & " WHERE Impaye_Id = " & CStr(Impaye_Id)) Then
            ' A failure is raised as an exception, so callers never receive False.
            Throw New Exception("Erreur dans AcquitterImpaye : " & BDD.ErrorMessage)
        End If

        Return True

    End Function

    '''<summary>
    ''' Permet de passer en impayé une pièce d'encaissement
    '''</summary>
    ''' <param name="iJournal_Piece">Numéro de la pièce comptable à passer en impayé</param>
    ''' <param name="TypeEncaissement">Type d'encaissement (DRC, Caisse Or ou DE)</param>
    ''' <returns>Retourne l'identifiant de l'impayé, en cas de succès</returns>
    Public Shared Function AjouterImpaye(ByVal iJournal_Piece As Integer, ByVal TypeEncaissement As Journal.TypeEncaiss) As Integer

        ' True only between a successful BeginTransaction and a successful CommitTransaction, so
        ' the Catch rolls back exactly that window.
        Dim bTransactionOK As Boolean = False
        Dim sSQL As String

        Dim InfosCreances As DataSet
        Dim InfosCreancesRow As DataRow
        Dim DSResult, InfosJournal As DataSet

        Dim dateInsertion As DateTime
        Dim iIdJournalDeb, iIdJournalCre, iPieceCompta As Integer
        Dim iIdCompteTrp As Integer
        Dim iSolde As Integer

        ' Any exception is rethrown, so the Return at the end is reached only after commit and
        ' close, with a real id.
        Dim Impaye_Id As Integer = -1

        Try

            If Not BDD.Open Then Throw New Exception(BDD.ErrorMessage)
            If Not BDD.BeginTransaction Then Throw New Exception(BDD.ErrorMessage)

            bTransactionOK = True

            '-- Récupérer le nouvel identifiant de l'impayé
            DSResult = New DataSet
            ' The id is reserved inside the transaction and read from the first cell of the first
            ' row before the insert uses it.
            If Not BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Impaye')", DSResult, False) Then Throw New Exception(BDD.ErrorMessage)
            Impaye_Id = DSResult.Tables(0).Rows(0).Item(0)

            '-- Insertion de l'impayé
            dateInsertion = Now()
            sSQL = " INSERT INTO TSC_Impaye "
            sSQL &= " (Impaye_Id, Journal_Piece, Impaye_Date_Heure, Impaye_Acquitte)"
            sSQL &= " VALUES ("
            sSQL &= CStr(Impaye_Id) & ", "
            sSQL &= CStr(iJournal_Piece) & ", "
            ' The same dateInsertion is passed to every journal line below, so the unpaid row and
            ' all its postings share one timestamp.
            sSQL &= Conversion.Convert.ToDateBDD(dateInsertion.ToString) & ", "
            ' Null marks the unpaid row as not yet acquitted until AcquitterImpaye writes a date.
            sSQL &= "Null "
            sSQL &= ")"
            If Not BDD.ExecuteInsert(sSQL) Then
                Throw New Exception("Erreur dans AjouterImpaye : " & BDD.ErrorMessage)
            End If

            '-- Récupération des hôtes et comptes à créditer
            InfosCreances = getHotesEtComptesCredites(iJournal_Piece, TypeEncaissement)

            Dim sLibellePaiement As String = "Passage en impayé de la pièce n°" & CStr(iJournal_Piece)

            ' One pass per grouped row, each with its own piece number from NextValeur. Example: a
            ' receipt that credited 30 to host A and 70 to host B gives two rows, so two new
            ' pieces, each with a debit and a credit of its own amount.
            For Each InfosCreancesRow In InfosCreances.Tables("HotesEtComptesCredites").Rows
                InfosJournal = New DataSet
                If Not BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", InfosJournal, False) Then Throw New Exception(BDD.ErrorMessage)

                iPieceCompta = InfosJournal.Tables(0).Rows(0).Item(0)
                iIdJournalDeb = -1
                iIdCompteTrp = -1

                If TypeEncaissement = Journal.TypeEncaiss.DRC Then
                    iSolde = -99
                    ' For DRC, GetConfigTropPercu fills iIdCompteTrp and iSolde (which starts at
                    ' -99), and iSolde becomes the debit's last argument; other types pass the
                    ' row's Compte_Id there instead.
                    If Not DRC.GetConfigTropPercu(InfosCreancesRow("Creance_Id"), iIdCompteTrp, iSolde) Then Throw New Exception("Erreur dans GetConfigTropPercu")

                    iIdJournalDeb = Journal.InsertDebitJournal(CInt(InfosCreancesRow("Hote_Id")), iPieceCompta, CInt(InfosCreancesRow("Mnt_Credit")), InfosCreancesRow("Hote_Mode"), Acte.Remboursement, sLibellePaiement, dateInsertion, iSolde)
                Else
                    iIdJournalDeb = Journal.InsertDebitJournal(CInt(InfosCreancesRow("Hote_Id")), iPieceCompta, CInt(InfosCreancesRow("Mnt_Credit")), InfosCreancesRow("Hote_Mode"), Acte.Remboursement, sLibellePaiement, dateInsertion, CInt(InfosCreancesRow("Compte_Id")))
                End If
                ' The Journal insert functions return the new line id, and any value below 1 is
                ' treated as failure, which rolls back everything written so far.
                If iIdJournalDeb < 1 Then
                    Throw New Exception(BDD.ErrorMessage)
                End If
                If TypeEncaissement = Journal.TypeEncaiss.DRC Then
                    ' The DRC debit is linked to the créance with iIdCompteTrp, while the credit
                    ' link further down passes 0 in that position.
                    If DRC.InsertJournalCreance(iIdJournalDeb, InfosCreancesRow("Creance_Id"), 0, iIdCompteTrp) < 1 Then Throw New Exception(BDD.ErrorMessage)
                End If

                '-- Au crédit
                iIdJournalCre = Journal.InsertCreditJournal(CInt(InfosCreancesRow("Hote_Id")), iPieceCompta, CInt(InfosCreancesRow("Mnt_Credit")), InfosCreancesRow("Hote_Mode"), Acte.Remboursement, sLibellePaiement, dateInsertion, (-3))
                ' The credit mirrors the debit for the same host, piece, amount and mode, with -3
                ' as its last argument.
                If iIdJournalCre < 1 Then
                    Throw New Exception(BDD.ErrorMessage)
                End If

                ' For DRC, ReequilibrerCreance runs once per row, after both the debit and the
                ' credit have been linked to the créance.
                If TypeEncaissement = Journal.TypeEncaiss.DRC Then
                    '-- Insertion dans TSC_JournalCreance pour le crédit
                    If DRC.InsertJournalCreance(iIdJournalCre, InfosCreancesRow("Creance_Id"), 0, 0) < 1 Then
                        Throw New Exception(BDD.ErrorMessage)
                    End If
                    '-- Mise à jour du montant réglé sur la créance
                    If Not DRC.ReequilibrerCreance(InfosCreancesRow("Creance_Id")) Then Throw New Exception("Erreur dans la fonction ReequilibrerCreance")
                End If

                '-- Evènement fiche hôte
                Evenement.SetEvenFiche(InfosCreancesRow("Hote_Id"), Acte.Remboursement, sLibellePaiement)
            Next

            ' Commit comes before Close, and the flag is cleared right after, so a failing Close
            ' never triggers a rollback of committed work.
            If Not BDD.CommitTransaction Then Throw New Exception(BDD.ErrorMessage)

            bTransactionOK = False

            If Not BDD.Close Then Throw New Exception(BDD.ErrorMessage)
        Catch ex As Exception
            If bTransactionOK Then
                ' The rollback is skipped when the failure happened in Open or BeginTransaction,
                ' but Close is still attempted.
                BDD.RollbackTransaction()
            End If
            BDD.Close()
            Throw ex
        End Try

        Return Impaye_Id

    End Function

    '''<summary>Permet d'annuler la passation en impayé d'une pièce de règlement</summary>
    '''<param name="Impaye_Id">Identifiant de l'impayé à annuler</param>
    '''<returns>Retourne True en cas de succès</returns>
    Public Shared Function AnnulerImpaye(ByVal Impaye_Id As Integer) As Boolean

        ' Only the TSC_Impaye row is deleted; the journal lines posted by AjouterImpaye are left
        ' as they are. Like AcquitterImpaye, it opens no connection of its own.
        If Not BDD.ExecuteDelete("DELETE FROM TSC_Impaye WHERE Impaye_Id = " & CStr(Impaye_Id)) Then
            Throw New Exception("Erreur dans AnnulerImpaye : " & BDD.ErrorMessage)
        End If

        Return True

    End Function

    '''<summary>
    ''' Permet de représenter un impayé en caisse
    '''</summary>
    ''' <param name="Impaye_Id">Numéro de l'impayé à représenter</param>
    ''' <param name="iJournal_Piece">Numéro de la pièce comptable à passer en impayé</param>
    ''' <param name="TypeEncaissement">Type d'encaissement (DRC, Caisse Or ou DE)</param>
    ''' <returns>Retourne True en cas de succès</returns>
    Public Shared Function RepresenterImpaye(ByVal Impaye_Id As Integer, ByVal iJournal_Piece As Integer, ByVal TypeEncaissement As Journal.TypeEncaiss) As Boolean

        Dim bTransactionOK As Boolean = False
        Dim sSQL As String

        Dim InfosCreances As DataSet
        Dim dateInsertion As DateTime
        Dim InfosDebit As DataRow
        Dim InfosEncaissement As Journal.DetailEncaiss
        Dim InfosCreance As Journal.DetailCredit

        Dim i, IdHote As Integer
        Dim bPartagePresent As Boolean
        Dim tabDetailCredit As ArrayList
        Dim tabListeHotes As ArrayList
        Dim bHoteTrouve As Boolean
        Dim ItemDef As Item

        Try

            If Not BDD.Open Then Throw New Exception(BDD.ErrorMessage)
            If Not BDD.BeginTransaction Then Throw New Exception(BDD.ErrorMessage)

            bTransactionOK = True

            '-- Acquitter l'impayé
            AcquitterImpaye(Impaye_Id)

            dateInsertion = Now()

            '-- Récupération des infos de règlement
            Dim fromJournal As DataSet = New DataSet()
            ' Groups the original piece's encashment lines by account and cheque details, taking
            ' the lowest host id and the total debit of each group.
            sSQL = "  SELECT TSC_Journal.Compte_Id, JournalEncaiss_Etab_Payeur, JournalEncaiss_Lieu_Compens, JournalEncaiss_Num_Chq, JournalEncaiss_Tireur, Journal_Detail, MIN(TSC_Journal.Hote_Id) AS Hote_Id, SUM(Journal_Mnt_Debit) AS Mnt_Debit "
            sSQL &= " FROM TSC_JournalEncaiss "
            sSQL &= "   INNER JOIN TSC_Journal USING (Journal_Id) "
            sSQL &= " WHERE Journal_Piece = " & CStr(iJournal_Piece)
            sSQL &= " GROUP BY TSC_Journal.Compte_Id, JournalEncaiss_Etab_Payeur, JournalEncaiss_Lieu_Compens, JournalEncaiss_Num_Chq, JournalEncaiss_Tireur, Journal_Detail "
            If Not BDD.ExecuteSelect(sSQL, "InfosDebit", fromJournal, False) Then Throw New Exception("Erreur dans RepresenterImpaye : " & BDD.ErrorMessage)

            ' Only the first group is read. An empty result makes Rows(0) throw, which rolls back
            ' the acquittal already written.
            InfosDebit = fromJournal.Tables("InfosDebit").Rows(0)

            InfosEncaissement = New Journal.DetailEncaiss
            InfosEncaissement.Etab_Payeur = InfosDebit("JournalEncaiss_Etab_Payeur")
            InfosEncaissement.Lieu_Compens = InfosDebit("JournalEncaiss_Lieu_Compens")
            InfosEncaissement.Num_Cheque = InfosDebit("JournalEncaiss_Num_Chq")
            InfosEncaissement.Nom_Tireur = InfosDebit("JournalEncaiss_Tireur")
            InfosEncaissement.Detail_Vente = InfosDebit("Journal_Detail")
            InfosEncaissement.Date_Heure = dateInsertion

            ' Detail_Vente is overwritten here, so the original journal detail read just above is
            ' not carried into the new encashment.
            InfosEncaissement.Detail_Vente = "Représentation d'impayé (pièce n°" & CStr(iJournal_Piece) & ")"

            '-- Récupération des hôtes et comptes à créditer
            InfosCreances = getHotesEtComptesCredites(iJournal_Piece, TypeEncaissement)

            '-- Vérifier si c'est un encaissement partagé ou pas
            bPartagePresent = False
            ' The first row's host is the reference: any row with another host marks the receipt
            ' as shared. An empty table throws here and rolls back.
            IdHote = InfosCreances.Tables("HotesEtComptesCredites").Rows(0)("Hote_Id")
            For Each dr As DataRow In InfosCreances.Tables("HotesEtComptesCredites").Rows
                If dr("Hote_Id") <> IdHote Then
                    bPartagePresent = True
                End If
            Next dr

            tabDetailCredit = New ArrayList
            tabListeHotes = New ArrayList
            bHoteTrouve = False

            '-- Crédit chez les hôtes
            For Each dr As DataRow In InfosCreances.Tables("HotesEtComptesCredites").Rows

                '-- Préparation des informations sur l'encaissement
                InfosCreance = New Journal.DetailCredit
                InfosCreance.Compte_Credit_Id = dr("Compte_Id")
                InfosCreance.Mnt_Credit = dr("Mnt_Credit")
                InfosCreance.Hote_Id = dr("Hote_Id")

                If TypeEncaissement = Journal.TypeEncaiss.DRC Then
                    InfosCreance.Creance_Id = dr("Creance_Id")
                Else
                    ' Non-DRC lines record the account balance before posting, while DRC lines
                    ' carry the créance id instead.
                    InfosCreance.Solde_Avant = Journal.GetSoldeCompte(dr("Compte_Id"), dr("Hote_Id"))
                End If

                tabDetailCredit.Add(InfosCreance)

                '-- Pour chaque hôte en crédit
                If bPartagePresent Then
                    bHoteTrouve = False
                    ' Per-host totals are accumulated in tabListeHotes, with Code holding the host
                    ' and Libelle the running sum. Example: rows (A,30), (B,50), (A,20) give A=50
                    ' and B=50.
                    For i = 0 To tabListeHotes.Count - 1
                        ItemDef = tabListeHotes.Item(i)
                        If ItemDef.Code = dr("Hote_Id") Then
                            ItemDef.Libelle = CInt(ItemDef.Libelle) + InfosCreance.Mnt_Credit
                            bHoteTrouve = True
                            Exit For
                        End If
                    Next i

                    If Not bHoteTrouve Then
                        ItemDef = New Item

                        ItemDef.Code = dr("Hote_Id")
                        ItemDef.Libelle = InfosCreance.Mnt_Credit
                        tabListeHotes.Add(ItemDef)
                    End If
                End If
            Next dr

            '-- Créditer l'encaissement
            If bPartagePresent Then
                ' The shared path passes the per-host totals, while the single-host path passes
                ' the grouped total debit Mnt_Debit. Both reuse the original group's account and
                ' host.
                If Not Journal.InsertEncaissPartage(tabDetailCredit, InfosEncaissement, _
                                            InfosDebit("Compte_Id"), _
                                            tabListeHotes, _
                                            TypeEncaissement, InfosDebit("Hote_Id"), (-1), (-1), False) _
                Then
                    Throw New Exception("Erreur dans RepresenterImpaye : InsertEncaissPartage a renvoyé False")
                End If
            Else
                If Not Journal.InsertEncaiss(tabDetailCredit, InfosEncaissement, _
                                     InfosDebit("Compte_Id"), _
                                     InfosDebit("Mnt_Debit"), _
                                     TypeEncaissement, _
                                     InfosDebit("Hote_Id"), (-1), (-1), (-1), _
                                     False) _
                Then
                    Throw New Exception("Erreur dans RepresenterImpaye : InsertEncaiss a renvoyé False")
                End If
            End If

            ' Everything from the acquittal onward becomes durable only at this commit.
            If Not BDD.CommitTransaction Then Throw New Exception(BDD.ErrorMessage)

            bTransactionOK = False

            If Not BDD.Close Then Throw New Exception(BDD.ErrorMessage)
        Catch ex As Exception
            If bTransactionOK Then
                BDD.RollbackTransaction()
            End If
            BDD.Close()
            Throw ex
        End Try

        Return True

    End Function

    '''<summary>
    ''' Récupère les infos hôtes et comptes où seront crédités la pièce d'encaissement
    '''</summary>
    ''' <param name="iJournal_Piece">Numéro de la pièce comptable</param>
    ''' <param name="TypeEncaissement">Type d'encaissement (DRC, Caisse Or ou DE)</param>
    ''' <returns>Dataset</returns>
    Private Shared Function getHotesEtComptesCredites(ByVal iJournal_Piece As Integer, ByVal TypeEncaissement As Journal.TypeEncaiss) As DataSet

        Dim DSInfosCreances As New DataSet
        Dim sSQL As String

        If TypeEncaissement = Journal.TypeEncaiss.DRC Then
            ' DRC rows are grouped per host, mode and créance through TSC_JournalCreance, with
            ' Compte_Id fixed at -99. The other branch groups per journal account and returns Null
            ' for Creance_Id. Both keep only accounts whose Compte_Cpt_Affect starts with 4 and
            ' sum the credits.
            sSQL = " SELECT TSF_Hote.Etab_Id, TSC_Journal.Hote_Id, TSF_Hote.Hote_Mode, " & CStr(-99) & " AS Compte_Id, TSC_JournalCreance.Creance_Id, SUM(Journal_Mnt_Credit) AS Mnt_Credit "
            sSQL &= " FROM TSC_Journal "
            sSQL &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSC_Journal.Hote_Id "
            sSQL &= "   INNER JOIN TSC_Compte ON TSC_Compte.Compte_Id = TSC_Journal.Compte_Id "
            sSQL &= "   INNER JOIN TSC_JournalCreance ON TSC_JournalCreance.Journal_Id = TSC_Journal.Journal_Id "
            sSQL &= " WHERE Journal_Piece = " & CStr(iJournal_Piece)
            sSQL &= "   AND Compte_Cpt_Affect LIKE '4%' "
            sSQL &= " GROUP BY TSF_Hote.Etab_Id, TSC_Journal.Hote_Id, TSF_Hote.Hote_Mode, TSC_JournalCreance.Creance_Id "
        Else
            sSQL = " SELECT TSF_Hote.Etab_Id, TSC_Journal.Hote_Id, TSF_Hote.Hote_Mode, TSC_Journal.Compte_Id, Null AS Creance_Id, SUM(Journal_Mnt_Credit) AS Mnt_Credit "
            sSQL &= " FROM TSC_Journal "
            sSQL &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSC_Journal.Hote_Id "
            sSQL &= "   INNER JOIN TSC_Compte ON TSC_Compte.Compte_Id = TSC_Journal.Compte_Id "
            sSQL &= " WHERE Journal_Piece = " & CStr(iJournal_Piece)
            sSQL &= "   AND Compte_Cpt_Affect LIKE '4%' "
            sSQL &= " GROUP BY TSF_Hote.Etab_Id, TSC_Journal.Hote_Id, TSF_Hote.Hote_Mode, TSC_Journal.Compte_Id "
        End If
        ' The result table is named HotesEtComptesCredites, the name both posting methods read. A
        ' failed select raises an exception, which the calling method's Catch turns into a
        ' rollback.
        If Not BDD.ExecuteSelect(sSQL, "HotesEtComptesCredites", DSInfosCreances, False) Then Throw New Exception("Erreur dans RepresenterImpaye : " & BDD.ErrorMessage)

        Return DSInfosCreances

    End Function

End Class
