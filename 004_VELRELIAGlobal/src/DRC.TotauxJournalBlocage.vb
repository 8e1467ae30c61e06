' Computes money totals for a claim by summing journal entries and pending TSC_DiskTG rows through
' SQL built as strings, totals a host's pending kiosk amounts, and locks DRC_Creance rows through
' DRC_BlocageCreance records. Each query runs through BDD. On failure most functions show
' BDD.ErrorMessage in a message box and return False, -1 or Nothing, so callers must check the
' result before reading ByRef outputs. BloquerCreance first waits until no targeted claim is
' already locked. It then optionally opens its own connection and transaction, creates a lock
' record through CreationBlocageCreance and stamps that id on the matching claims.
' CalculVraieAvance spreads a balance over a list of advances, and CorrigerAidesVariablesCreance
' adds missing variable aids and recalculates a claim, reporting errors by throwing.
Imports VELRELIA.Conversion.Convert

Partial Public Class DRC

#Region "Variables"

#End Region

#Region "Créances"

#Region "Informations de fonctionnement des créances"

#Region "Gets pour les TSC - V3"
    ''' <summary>
    ''' Retourne les informations concernant les totaux de paiements séparés d'une créance
    ''' </summary>
    ''' <param name="Creance_Id"></param>
    ''' <param name="Mnt">Montant des paiements séparés (Valeurs : <c>0</c> if NULL)</param>
    ''' <param name="MntAttenteValidation">Montant des paiements séparés en attente de validation des remboursements (Valeurs : <c>0</c> if NULL)</param>
    ''' <param name="Source_Id">Identifiant de la source (ne sélectionner que les paiements de cette source)</param>
    ''' <returns>Boolean : False si erreur</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTotauxPaiementSepare(ByVal Creance_Id As Integer, ByRef Mnt As Integer, ByRef MntAttenteValidation As Integer, Optional ByVal Source_Id As Integer = 0) As Boolean
        Dim myDs As New DataSet
        Dim strSQL As String = ""

        '------------ Décaissés -------------
        strSQL = "  SELECT SUM(	COALESCE(J.Journal_Mnt_Debit, 0)) As TotalPaiementSepare"
        strSQL &= " FROM TSC_Journal AS J"
        strSQL &= "   INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id"
        strSQL &= " WHERE J.Journal_Acte = " & 1018
        strSQL &= "   AND JC.Creance_Id = " & Creance_Id
        ' A Source_Id of 0 means no source filter, so entries of every source are summed.
        If Source_Id <> 0 Then
            strSQL &= " AND JC.Source_Id = " & Source_Id
        End If
        If Not BDD.ExecuteSelect(strSQL, "TotauxPaiementSepare", myDs) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' The aggregate query yields one row, and a NULL sum becomes 0 before the implicit
        ' conversion to Integer.
        Mnt = IIf(IsDBNull(myDs.Tables!TotauxPaiementSepare.Rows(0)!TotalPaiementSepare), 0, myDs.Tables!TotauxPaiementSepare.Rows(0)!TotalPaiementSepare)

        '------------ Affectés, pas encore décaissés -------------
        strSQL = "  SELECT SUM(	COALESCE(DiskTG_Mnt, 0)) As TotalPaiementSepareAttenteValidation"
        strSQL &= " FROM TSC_DiskTG "
        strSQL &= " WHERE Creance_Id = " & Creance_Id
        strSQL &= "   AND DiskTG_Prelevement = False "
        strSQL &= "   AND Compte_Id <> -1 "
        ' With no source filter, rows must still carry a Source_Id, which matches the
        ' PaiementSepareAttente column computed in GetTotauxJournal.
        If Source_Id <> 0 Then
            strSQL &= " AND Source_Id = " & Source_Id
        Else
            strSQL &= " AND Source_Id IS NOT Null "
        End If
        If Not BDD.ExecuteSelect(strSQL, "TotauxPaiementSepareAttenteValidation", myDs) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' Same NULL-to-0 handling as for Mnt. On any earlier failure both ByRef outputs keep the
        ' values the caller passed in.
        MntAttenteValidation = IIf(IsDBNull(myDs.Tables!TotauxPaiementSepareAttenteValidation.Rows(0)!TotalPaiementSepareAttenteValidation), 0, myDs.Tables!TotauxPaiementSepareAttenteValidation.Rows(0)!TotalPaiementSepareAttenteValidation)

        Return True
    End Function
#End Region

#Region "GetTotauxJournal - Version calculée"
    ''' <summary>
    ''' Retourne les informations sur les actions possibles sur la créance
    ''' </summary>
    ''' <param name="Creance_Id"></param>
    ''' <param name="mntPrelevements">Montant issu de votes de subventions</param>
    ''' <param name="mntEncaissements">Montant issu des paiements encaissés</param>
    ''' <param name="mntReaffectations">Montant issu des réaffectations</param>
    ''' <param name="mntTransferts">Montant issu des transferts de paiement</param>
    ''' <param name="mntRemboursements">Montant issu des remboursements effectués</param>
    ''' <returns>Boolean : False si erreur</returns>
    ''' <remarks></remarks>
    Public Shared Function GetTotauxJournal(ByVal Creance_Id As Integer, ByRef mntPrelevements As Integer, ByRef mntEncaissements As Integer, ByRef mntReaffectations As Integer, ByRef mntTransferts As Integer, ByRef mntRemboursements As Integer, ByRef mntPaiementsSepares As Integer, ByRef mntPrelevementsAttenteValidation As Integer, ByRef mntRemboursementsAttenteValidation As Integer, ByRef mntPaiementsSeparesAttenteValidation As Integer) As Boolean
        ' Reads all journal totals of the claim in one query and the three pending TSC_DiskTG
        ' totals in a second, instead of one query per total. The ByRef outputs are only assigned
        ' once both queries succeed.
        Dim strSQL As String = ""
        Dim dst As New DataSet

        strSQL = "  SELECT "
        ' Each column is a conditional sum: the CASE returns the amount only for one act code and
        ' NULL otherwise, SUM skips the NULLs, and COALESCE turns an empty sum into 0. For
        ' example, credits of 500 and 300 on act 1001 plus a credit of 200 on act 1002 give
        ' Encaissement 800 and Prelevement 200.
        strSQL &= " COALESCE(SUM(" &
                        "CASE J.Journal_Acte " &
                        "WHEN " & 1001 & " THEN J.Journal_Mnt_Credit " &
                        "END), 0) AS Encaissement,"
        strSQL &= " COALESCE(SUM(" &
                        "CASE J.Journal_Acte " &
                        "WHEN " & 1002 & " THEN J.Journal_Mnt_Credit " &
                        "END), 0) AS Prelevement,"
        ' Reaffect nets credit minus debit for act 1005 rows with a non-zero Compte_Id. A row pair
        ' with a credit of 1000 and a debit of 400 contributes 600.
        strSQL &= " COALESCE(SUM(" &
                        "CASE J.Compte_Id <> 0 AND J.Journal_Acte = " & 1005 & " " &
                        "WHEN True THEN COALESCE(J.Journal_Mnt_Credit,0) - COALESCE(J.Journal_Mnt_Debit,0) " &
                        "END) , 0) AS Reaffect,"
        ' Transfert, for act 1004 rows with a non-zero Compte_Id, counts the credit only when the
        ' joined Compte_Cpt_Affect exists and does not start with '5', but always subtracts the
        ' debit. A credit of 300 counts 300 on such an account and 0 otherwise, and a debit of 100
        ' counts -100 either way.
        strSQL &= " COALESCE(SUM(" &
                        "CASE J.Compte_Id <> 0 AND J.Journal_Acte = " & 1004 & " "
        strSQL &= "                  WHEN True THEN CASE Compte_Cpt_Affect IS NOT Null AND Compte_Cpt_Affect not like '5%'"
        strSQL &= " 			                              WHEN True THEN COALESCE(J.Journal_Mnt_Credit,0) "
        strSQL &= " 			                              WHEN False THEN 0"
        strSQL &= "                                 END"
        strSQL &= " 		                            - COALESCE(J.Journal_Mnt_Debit,0) "
        strSQL &= "              END) , 0) AS Transfert, "
        strSQL &= " COALESCE(SUM(" &
                        "CASE J.Journal_Acte " &
                        "WHEN " & 1003 & " THEN J.Journal_Mnt_Debit " &
                        "END), 0) AS Remboursement,"
        strSQL &= " COALESCE(SUM(" &
                        "CASE J.Journal_Acte " &
                        "WHEN " & 1018 & " THEN J.Journal_Mnt_Debit " &
                        "END), 0) AS PaiementSepare"
        strSQL &= " FROM TSC_Journal AS J"
        strSQL &= "   INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id"
        ' LEFT JOIN keeps journal rows with no matching TSC_Compte row, so the other totals are
        ' not reduced; for Transfert their Compte_Cpt_Affect is NULL, so their credit counts as 0.
        strSQL &= "   LEFT JOIN TSC_Compte ON TSC_Compte.Compte_Id = J.Compte_Id "
        ' Only the claim is filtered here; the CASE expressions above, not the WHERE clause, pick
        ' the act for each total.
        strSQL &= " WHERE JC.Creance_Id = " & Creance_Id

        If Not BDD.ExecuteSelect(strSQL, "CreanceJournal", dst) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' All three pending totals require Compte_Id <> -1. The RemboursementAttente and
        ' PaiementSepareAttente conditions are not exclusive, so a row with both TypeAvance_Id and
        ' Source_Id is added to both.
        strSQL = "  SELECT "
        strSQL &= "   COALESCE(SUM(CASE TG.DiskTG_Prelevement = True  AND TG.Compte_Id <> -1                                  WHEN True THEN TG.DiskTG_Mnt END), 0) AS PrelevementAttente,"
        strSQL &= "   COALESCE(SUM(CASE TG.DiskTG_Prelevement = False AND TG.Compte_Id <> -1 AND TG.TypeAvance_Id IS NOT Null WHEN True THEN TG.DiskTG_Mnt END), 0) AS RemboursementAttente,"
        strSQL &= "   COALESCE(SUM(CASE TG.DiskTG_Prelevement = False AND TG.Compte_Id <> -1 AND TG.Source_Id IS NOT Null     WHEN True THEN TG.DiskTG_Mnt END), 0) AS PaiementSepareAttente"
        strSQL &= " FROM TSC_DiskTG AS TG"
        strSQL &= " WHERE TG.Creance_Id = " & Creance_Id

        If Not BDD.ExecuteSelect(strSQL, "CreanceAttenteTG", dst) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' An aggregate query without GROUP BY returns one row, and COALESCE in every column means
        ' CInt never receives DBNull here. The else branches only cover an empty result table.
        If dst.Tables("CreanceJournal").Rows.Count > 0 Then
            With dst.Tables("CreanceJournal").Rows(0)
                mntPrelevements = CInt(.Item("Prelevement"))
                mntEncaissements = CInt(.Item("Encaissement"))
                mntReaffectations = CInt(.Item("Reaffect"))
                mntTransferts = CInt(.Item("Transfert"))
                mntRemboursements = CInt(.Item("Remboursement"))
                mntPaiementsSepares = CInt(.Item("PaiementSepare"))
            End With
        Else
            mntPrelevements = 0
            mntEncaissements = 0
            mntReaffectations = 0
            mntTransferts = 0
            mntRemboursements = 0
            mntPaiementsSepares = 0
        End If
        If dst.Tables("CreanceAttenteTG").Rows.Count > 0 Then
            With dst.Tables("CreanceAttenteTG").Rows(0)
                mntPrelevementsAttenteValidation = CInt(.Item("PrelevementAttente"))
                mntRemboursementsAttenteValidation = CInt(.Item("RemboursementAttente"))
                mntPaiementsSeparesAttenteValidation = CInt(.Item("PaiementSepareAttente"))
            End With
        Else
            mntPrelevementsAttenteValidation = 0
            mntRemboursementsAttenteValidation = 0
            mntPaiementsSeparesAttenteValidation = 0
        End If

        Return True
    End Function

    ''' <summary>
    ''' Totals the KSK_Encaiss and KSK_Prelev amounts of one host whose Compte_Id is -1 into two
    ''' ByRef outputs. The SQL here has no COALESCE, so NULL sums are handled in the VB code below.
    ''' </summary>
    Public Shared Function GetTotauxKiosk(ByVal Hote_Id As Integer, ByRef mntEncaissementsAttenteKiosk As Integer, ByRef mntPrelevementsAttenteKiosk As Integer) As Boolean
        Dim strSQL As String = ""
        Dim dst As New DataSet

        strSQL = "  SELECT SUM(Encaiss_Mnt) AS TotalEncaiss"
        strSQL &= " FROM KSK_Encaiss "
        strSQL &= " WHERE Hote_Id = " & Hote_Id
        strSQL &= "   AND Compte_Id = -1 "
        If Not BDD.ExecuteSelect(strSQL, "KioskEncaiss", dst) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        strSQL = "  SELECT SUM(Prelev_Mnt) AS TotalPrelev"
        strSQL &= " FROM KSK_Prelev "
        strSQL &= " WHERE Hote_Id = " & Hote_Id
        strSQL &= "   AND Compte_Id = -1 "
        If Not BDD.ExecuteSelect(strSQL, "KioskPrelev", dst) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' A host with no matching row gives a NULL sum, which this test turns into 0.
        If dst.Tables("KioskEncaiss").Rows.Count > 0 AndAlso Not IsDBNull(dst.Tables("KioskEncaiss").Rows(0).Item("TotalEncaiss")) Then
            mntEncaissementsAttenteKiosk = CInt(dst.Tables("KioskEncaiss").Rows(0).Item("TotalEncaiss"))
        Else
            mntEncaissementsAttenteKiosk = 0
        End If
        If dst.Tables("KioskPrelev").Rows.Count > 0 AndAlso Not IsDBNull(dst.Tables("KioskPrelev").Rows(0).Item("TotalPrelev")) Then
            mntPrelevementsAttenteKiosk = CInt(dst.Tables("KioskPrelev").Rows(0).Item("TotalPrelev"))
        Else
            mntPrelevementsAttenteKiosk = 0
        End If

        Return True
    End Function
#End Region



    ''' <summary>
    ''' Retourne les informations sur les réaffectations/remboursements classées par type d'avance
    ''' </summary>
    ''' <param name="_Creance_Id"></param>
    ''' <returns>DataSet : Nothing si erreur</returns>
    ''' <remarks>Les informations transmises contiennent les éléments suivants : TypeAvance_Id=Solde</remarks>
    Public Shared Function GetTotauxReaffectRemboursementParTypeAvance(_Creance_Id As Integer) As DataSet
        ' Produces one row per TypeAvance_Id with a net TotalSorti, built from three UNION ALL
        ' branches that the outer GROUP BY adds together.
        Dim myDs As New DataSet
        Dim strSQL As String = ""
        strSQL = "  SELECT MesReafRmb.TypeAvance_Id, SUM(MesReafRmb.TotalSorti) AS TotalSorti "
        strSQL &= " FROM "
        strSQL &= " ( "
        ' Cette partie de la requète détermine les montants des réaffectations simples (décaissement)
        strSQL &= "  SELECT JC.TypeAvance_Id, -SUM(J.Journal_Mnt_Debit) As TotalSorti "
        strSQL &= "  FROM TSC_Journal AS J "
        strSQL &= "    INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id "
        strSQL &= "  WHERE J.Journal_Acte = " & 1005
        strSQL &= "    AND J.Compte_Id <> " & 0
        strSQL &= "    AND J.Journal_Mnt_Debit IS NOT NULL "
        strSQL &= "    AND J.Journal_Piece IN ( "
        strSQL &= "           SELECT DISTINCT J2.Journal_Piece "
        strSQL &= "           FROM TSC_Journal AS J2 "
        strSQL &= "             INNER JOIN TSC_JournalCreance AS JC2 ON JC2.Journal_Id = J2.Journal_Id "
        strSQL &= "           WHERE J2.Journal_Acte = " & 1005
        strSQL &= "             AND J2.Compte_Id <> " & 0
        strSQL &= "             AND J2.Journal_Mnt_Credit IS NOT NULL "
        strSQL &= "             AND JC2.Creance_Id = " & _Creance_Id
        strSQL &= "           ) "
        strSQL &= "  GROUP BY JC.TypeAvance_Id "
        ' Cette partie de la requète détermine les montants des réaffectations sur remboursements (décaissement)
        strSQL &= " UNION ALL "
        ' Second branch: act 1005 debits recorded on this claim with a TypeAvance_Id count
        ' positively. For example, 200 from act 1003, 50 here and 30 from the first branch for one
        ' type give 200 + 50 - 30 = 220.
        strSQL &= "  SELECT JC.TypeAvance_Id, SUM(J.Journal_Mnt_Debit) As TotalSorti "
        strSQL &= "  FROM TSC_Journal AS J "
        strSQL &= "    INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id "
        strSQL &= "  WHERE J.Journal_Acte = " & 1005
        strSQL &= "    AND J.Compte_Id <> " & 0
        strSQL &= "    AND J.Journal_Mnt_Debit IS NOT NULL "
        strSQL &= "    AND JC.TypeAvance_Id IS NOT Null "
        strSQL &= "    AND JC.Creance_Id = " & _Creance_Id
        strSQL &= "  GROUP BY JC.TypeAvance_Id "
        ' Cette partie de la requète détermine les montants des remboursements
        strSQL &= " UNION ALL "
        ' Third branch: act 1003 debits recorded on this claim with a TypeAvance_Id.
        strSQL &= "  SELECT JC.TypeAvance_Id, SUM(J.Journal_Mnt_Debit) As TotalSorti "
        strSQL &= "  FROM TSC_Journal AS J "
        strSQL &= "    INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id "
        strSQL &= "  WHERE J.Journal_Acte = " & 1003
        strSQL &= "    AND J.Journal_Mnt_Debit IS NOT NULL "
        strSQL &= "    AND JC.TypeAvance_Id IS NOT Null "
        strSQL &= "    AND JC.Creance_Id = " & _Creance_Id
        strSQL &= "  GROUP BY JC.TypeAvance_Id "
        strSQL &= " ) AS MesReafRmb "
        strSQL &= " GROUP BY MesReafRmb.TypeAvance_Id "

        ' Returns Nothing on error, so callers must test for Nothing before reading the table.
        If Not BDD.ExecuteSelect(strSQL, "TotauxReaffectRemboursementParTypeAvance", myDs) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        Else
            Return myDs
        End If
    End Function

#Region "BlocageCreance"


    ''' <summary>
    ''' Creates one DRC_BlocageCreance row and returns its id, or -1 on failure. The id is taken
    ''' from the database function NextId before the insert, and both statements pass False as their
    ''' last argument, like the transaction calls in BloquerCreance.
    ''' </summary>
    Private Shared Function CreationBlocageCreance(Detail As String) As Integer
        Dim strSQL As String = "SELECT NextId('DRC_BlocageCreance') "
        Dim dst As New DataSet
        ' Obtenir un Id sur la table DRC_BlocageCreance
        If Not BDD.ExecuteSelect(strSQL, "BlocageCreanceId", dst, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If
        Dim iBlocageCreanceId As Integer = CInt(dst.Tables(0).Rows(0)(0))

        strSQL = "INSERT INTO DRC_BlocageCreance (BlocageCreance_Id, BlocageCreance_User, BlocageCreance_Date, BlocageCreance_PC, BlocageCreance_Detail)"
        strSQL &= "VALUES ("
        strSQL &= iBlocageCreanceId & ", "
        ' Stores the user, time and machine name; BloquerCreance shows these to other users who
        ' run into the lock.
        strSQL &= ToTxtBDD(User_Nom) & ", "
        strSQL &= ToDateBDD(Now) & ", "
        strSQL &= ToTxtBDD(My.Computer.Name) & ", "
        ' The detail is cut to at most 49 characters: a 60-character reason keeps its first 49,
        ' and a shorter one is kept whole, since Math.Min keeps Substring within the string.
        strSQL &= ToTxtBDD(Detail.Substring(0, Math.Min(Detail.Length, 49))) & ") "

        If Not BDD.ExecuteInsert(strSQL, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        Else
            Return iBlocageCreanceId
        End If
    End Function

    ''' <summary>
    ''' Locks every DRC_Creance row matching filtreCreance, a raw SQL condition placed in both the
    ''' check query and the update, and returns the new lock id or -1. The filter may only use
    ''' columns of TSF_Hote, DRC_Creance and DRC_BlocageCreance, because the check query joins those
    ''' three tables. With bConnect False the caller owns the connection and transaction, and
    ''' nothing is committed or rolled back here.
    ''' </summary>
    Private Shared Function BloquerCreance(filtreCreance As String, detail As String, Optional bConnect As Boolean = True) As Integer
        Dim iBlocageCreanceId As Integer = -1
        Dim strSQL As String = ""
        Dim dst As New DataSet
        Dim bOuvert As Boolean = False

        ' Repeats until none of the targeted claims carries a lock. Each pass reads the locks
        ' again, and if the user cancels, -1 is returned with nothing changed.
        Do

            ' On consulte si la créance à bloquer n'est pas déjà bloquée
            dst = New DataSet
            strSQL = "  SELECT (Hote_EleNom || ' ' || Hote_ElePre) AS Hote_Deja_Bloque, DRC_BlocageCreance.* "
            strSQL &= " FROM TSF_Hote "
            strSQL &= "   INNER JOIN DRC_Creance ON DRC_Creance.Hote_Id = TSF_Hote.Hote_Id "
            ' The INNER JOIN on BlocageCreance_Id lists only claims that currently point to a lock
            ' record.
            strSQL &= "   INNER JOIN DRC_BlocageCreance ON DRC_Creance.BlocageCreance_Id = DRC_BlocageCreance.BlocageCreance_Id "
            strSQL &= " WHERE " & filtreCreance
            strSQL &= " ORDER BY Hote_Deja_Bloque "
            If Not BDD.ExecuteSelect(strSQL, "CreanceDejaBloque", dst) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If
            If dst.Tables("CreanceDejaBloque").Rows.Count > 0 Then
                Dim strMsg As String = "Certaines créances à modifier sont actuellement en cours de modification par un autre utilisateur."
                strMsg &= vbCrLf & "Vous pouvez tenter de réessayer l'opération dans quelques instants."
                strMsg &= vbCrLf & vbCrLf & "Liste des créances concernées :"
                ' The list stops after 21 claims: i reaches 21 on the 21st row, which appends
                ' '...' and leaves the loop.
                Dim i As Integer = 0
                For Each dr As DataRow In dst.Tables("CreanceDejaBloque").Rows
                    strMsg &= vbCrLf
                    strMsg &= dr.Item("Hote_Deja_Bloque")
                    strMsg &= " (" & dr.Item("BlocageCreance_User")
                    strMsg &= " sur le PC '" & dr.Item("BlocageCreance_PC") & "'"
                    strMsg &= " pour la raison '" & dr.Item("BlocageCreance_Detail") & "')"
                    i += 1
                    If i > 20 Then
                        strMsg &= vbCrLf & "..."
                        Exit For
                    End If
                Next
                If msgBox.Show(strMsg, Application.ProductName, MessageBoxButtons.RetryCancel, MessageBoxIcon.Warning) <> DialogResult.Retry Then
                    Return -1
                End If
            Else
                Exit Do
            End If
        Loop


        ' The check above runs before the transaction starts, so the lock is only created after
        ' the wait has ended.
        If bConnect Then
            If Not BDD.Open Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If
            If Not BDD.BeginTransaction(False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                BDD.Close()
                Return -1
            End If
            ' bOuvert marks a transaction opened here that must still be rolled back and closed if
            ' a later step fails.
            bOuvert = True
        End If

        ' If creating the lock record, the update or the commit fails, iBlocageCreanceId becomes
        ' -1. When the transaction was opened here, the rollback below then runs.
        iBlocageCreanceId = CreationBlocageCreance(detail)
        If iBlocageCreanceId <> -1 Then
            ' Bloquer la créance
            strSQL = "  UPDATE DRC_Creance "
            strSQL &= " SET "
            strSQL &= "   BlocageCreance_Id = " & iBlocageCreanceId
            strSQL &= " WHERE " & filtreCreance
            If Not BDD.ExecuteUpdate(strSQL) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                iBlocageCreanceId = -1
            Else
                If bConnect Then
                    If Not BDD.CommitTransaction(False) Then
                        msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        iBlocageCreanceId = -1
                    Else
                        ' bOuvert is cleared before Close, so a failed Close after a successful
                        ' commit is reported but does not trigger a rollback.
                        bOuvert = False
                        If Not BDD.Close Then
                            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            iBlocageCreanceId = -1
                        End If

                    End If
                End If
            End If
        End If

        ' Reached with bOuvert True only when a step failed after BeginTransaction succeeded in
        ' this function.
        If bOuvert Then
            If Not BDD.RollbackTransaction(False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If
            If Not BDD.Close Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
            End If
        End If
        Return iBlocageCreanceId
    End Function

    ''' <summary>
    ''' Adds every advance's Solde to SoldeVraiCompteCreance and resets each SoldeAprèsEquilibrage
    ''' to 0. If the total is positive, it hands the total out from the last advance backwards, each
    ''' taking at most its SoldeMax. The caller sees both the changed list items and the remaining
    ''' balance. For example, soldes of 100 and 50 with SoldeMax values of 80 and 60 give a total of
    ''' 150: the last advance takes 60 and the first takes 80, which leaves 10 and fails.
    ''' </summary>
    Private Shared Function CalculVraieAvance(ByRef SoldeVraiCompteCreance As Integer, ByRef lstAvance As ArrayList) As Object
        Dim oSubvention As Avance

        For Each oSubvention In lstAvance
            SoldeVraiCompteCreance += oSubvention.Solde
            oSubvention.SoldeAprèsEquilibrage = 0
        Next

        ' A total of zero or less leaves every SoldeAprèsEquilibrage at 0 and succeeds.
        If SoldeVraiCompteCreance <= 0 Then
            Return True
        End If

        ' Walks the list from the end, so the last advances are filled first.
        For i As Integer = lstAvance.Count - 1 To 0 Step -1
            oSubvention = CType(lstAvance(i), Avance)
            oSubvention.SoldeAprèsEquilibrage = Math.Min(oSubvention.SoldeMax, SoldeVraiCompteCreance)
            SoldeVraiCompteCreance -= oSubvention.SoldeAprèsEquilibrage
            If SoldeVraiCompteCreance <= 0 Then
                Return True
            End If
        Next

        ' A balance still left after every advance means the SoldeMax values cannot absorb it, so
        ' the user is told and False is returned.
        If SoldeVraiCompteCreance > 0 Then
            msgBox.Show("Erreur de répartition des excédents." & vbCrLf & vbCrLf & _
                        "Si vous êtes en train de vous intéresser à une année archivée, cela est normal. Une créance d'une année archivée ne peut pas être recalculée.", _
                        "Erreur de recalcul d'une créance")
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Adds a variable aid to the claim for each DRC_Subvention row with a SubventionVar_Id that
    ''' HasSubventionVariable reports as missing, then recalculates the claim for its host and
    ''' period. Errors are thrown as exceptions rather than shown, so the caller must catch them.
    ''' </summary>
    Private Shared Sub CorrigerAidesVariablesCreance(Creance_Id As Integer)
        Dim strSQL As String
        Dim dst As New DataSet
        Dim drCreance As DataRow = GetCreanceDataRow(Creance_Id)

        strSQL = "  SELECT Subvention_Id, SubventionVar_Id "
        strSQL &= " FROM DRC_Subvention "
        strSQL &= " WHERE SubventionVar_Id IS NOT NULL "
        If Not BDD.ExecuteSelect(strSQL, "AidesVariablesDRC", dst, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' Host, period and name values are read once from the claim row and reused for every aid
        ' applied.
        Dim Hote_Id As Integer = CType(drCreance.Item("Hote_Id"), Integer)
        Dim Periode_Id As Integer = CType(drCreance.Item("Periode_Id"), Integer)
        Dim Hote_Elenom As String = CType(drCreance.Item("Hote_Elenom"), String)
        Dim Hote_Elepre As String = CType(drCreance.Item("Hote_Elepre"), String)

        For Each drSub As DataRow In dst.Tables("AidesVariablesDRC").Rows
            Dim iSubvention_Id As Integer = CType(drSub.Item("Subvention_Id"), Integer)
            Dim iSubventionVar_Id As Integer = CType(drSub.Item("SubventionVar_Id"), Integer)

            If Not HasSubventionVariable(Creance_Id, iSubventionVar_Id) Then
                Dim iSubventionMotif_Id As Integer = GetIdSubventionMotif("")
                Dim iMntSubvention As Integer = CalculerMntSubventionVar(Creance_Id, iSubvention_Id, Nothing)
                ' A negative amount is an error, zero means nothing to apply, and only a positive
                ' amount is written through AppliquerSubventionMontant.
                If iMntSubvention < 0 Then
                    Throw New Exception("Erreur lors du recalcul du montant de l'aide variable")
                ElseIf iMntSubvention > 0 Then
                    If Not AppliquerSubventionMontant(Creance_Id, Hote_Id, Periode_Id, iSubvention_Id, iSubventionMotif_Id, iMntSubvention, Hote_Elenom, Hote_Elepre) Then
                        Throw New Exception("Erreur lors du recalcul du montant de l'aide variable")
                    End If
                End If
            End If
        Next ' drSub

        ' RecalculerCreance runs even when no aid was added in the loop.
        If Not RecalculerCreance(Hote_Id, Periode_Id) Then
            Throw New Exception("Erreur dans RecalculerCreance de CorrigerAidesVariablesCreance.")
        End If
    End Sub

#End Region

#End Region

#End Region

End Class
