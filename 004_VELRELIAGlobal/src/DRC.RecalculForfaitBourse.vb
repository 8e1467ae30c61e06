' Recalculates a claim's flat-rate (forfait) and grant (bourse) figures from the household
' information, and gathers the account balances used to balance a claim. RecalculerForfaitBareme
' walks the claim's sub-claims and picks the forfait for the household's barème. It then either
' edits each sub-claim in place or cancels and recreates it through
' ModifierForfaitBaremeSousCreance. RecalculerBourse recomputes one grant attribution from the
' period's daily rate and either updates it or writes an offsetting row plus a new one. Database
' failures are shown in a message box and become a False result rather than an exception.
Imports DataClass.Creance.DRC
Imports DataClass.Creance
Imports DataClass.Maj
Imports DataClass.ClientCourrier
Imports DataClass.Enumerations.DRC

Partial Public Class DRC

    '' PARTIE COMPLEMENT SOLDE BOURSE

#Region "Complément Solde Bourse"

    ''' <summary>
    ''' Recherche les compte à utiliser pour l'équilibrage
    ''' </summary>
    Private Shared Function GetSoldeCompteDRCPourEquilibrage(ByVal Creance_Id As Integer, ByVal Hote_Id As Integer, ByVal Periode_Id As Integer, _
                                    ByRef CompteCreance As Integer, ByRef SoldeCreance As Integer, ByRef CompteCreancePassee As Integer, ByRef SoldeCreancePassee As Integer, _
                                    ByRef CompteContentieux As Integer, ByRef SoldeContentieux As Integer, ByRef lstAvance As ArrayList) As Boolean

        ' Fills the ByRef account numbers from the claim's establishment configuration and appends
        ' one Avance per advance type to lstAvance, which must already exist and keeps its earlier
        ' items. It then reads every balance in a single Journal.GetSoldeCompteTable call. Each
        ' Return Nothing yields False because the return type is Boolean.
        Dim ds As New DataSet
        Dim dsAvance As New DataSet
        Dim strSQL As String
        Dim lstCompte As String

        strSQL = "  SELECT EtabConfig_CompteCreance, EtabConfig_CompteCreancePassee, EtabConfig_CompteContentieux "
        strSQL &= " FROM DRC_EtabConfig "
        strSQL &= "   INNER JOIN DRC_Creance ON DRC_EtabConfig.Etab_Id = DRC_Creance.Etab_Id "
        strSQL &= " WHERE Creance_Id = " & Creance_Id

        If Not BDD.ExecuteSelect(strSQL, "CompteEtab", ds, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return Nothing
        End If

        If ds.Tables("CompteEtab").Rows.Count = 0 Then
            msgBox.Show("Veuillez vérifier la configuration droits constatés de votre établissement", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return Nothing
        End If

        CompteCreance = ds.Tables("CompteEtab").Rows(0)("EtabConfig_CompteCreance")
        ' Balances start at 0, so an account with no journal row keeps a zero balance.
        SoldeCreance = 0
        CompteCreancePassee = ds.Tables("CompteEtab").Rows(0)("EtabConfig_CompteCreancePassee")
        SoldeCreancePassee = 0
        CompteContentieux = ds.Tables("CompteEtab").Rows(0)("EtabConfig_CompteContentieux")
        SoldeContentieux = 0

        strSQL = "  SELECT TypeAvance_Num, TypeAvance_Id, Compte_Id "
        strSQL &= " FROM DRC_TypeAvance "
        strSQL &= " ORDER BY TypeAvance_Num "

        If Not BDD.ExecuteSelect(strSQL, "CompteAvance", dsAvance, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return Nothing
        End If

        ' lstCompte is a comma-separated id list for the balance query; accounts 5, 6 and 7 plus
        ' advance accounts 20 and 21 give "5, 6, 7, 20, 21".
        lstCompte = CompteCreance & ", " & CompteCreancePassee & ", " & CompteContentieux

        If dsAvance.Tables("CompteAvance").Rows.Count = 0 Then
            msgBox.Show("Veuillez vérifier votre configuration des excédents droits constatés", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return Nothing
        End If

        Dim ava As Avance
        ' Rows come ordered by TypeAvance_Num, so the appended Avance items keep that order.
        For Each drAvance As DataRow In dsAvance.Tables("CompteAvance").Rows
            ava = New Avance
            ava.TypeAvance = drAvance("TypeAvance_Id")
            ava.Compte = drAvance("Compte_Id")
            ava.Solde = 0
            ava.SoldeMax = 0
            ava.SoldeAprèsEquilibrage = 0
            lstCompte &= ", " & ava.Compte
            lstAvance.Add(ava)
        Next

        ' One query returns the balances of all listed accounts; each account is then looked up
        ' with DataTable.Select on Compte_Id.
        Dim dsSolde As DataSet = Journal.GetSoldeCompteTable(lstCompte, Hote_Id, Nothing, Periode_Id, Nothing)
        Dim rows() As DataRow
        rows = dsSolde.Tables(0).Select("Compte_Id = " & CompteCreance)
        If rows.Length > 0 Then
            SoldeCreance = rows(0)("SoldeCompte")
        End If
        rows = dsSolde.Tables(0).Select("Compte_Id = " & CompteCreancePassee)
        If rows.Length > 0 Then
            SoldeCreancePassee = rows(0)("SoldeCompte")
        End If
        rows = dsSolde.Tables(0).Select("Compte_Id = " & CompteContentieux)
        If rows.Length > 0 Then
            SoldeContentieux = rows(0)("SoldeCompte")
        End If
        ' This loop covers every item in lstAvance, including any the caller added before the
        ' call.
        For Each ava In lstAvance
            rows = dsSolde.Tables(0).Select("Compte_Id = " & ava.Compte)
            If rows.Length > 0 Then
                ava.Solde = rows(0)("SoldeCompte")
            End If
        Next

        ' SoldeMax comes from the history of the same host and period. If several history entries
        ' share a type, the last one wins; a type absent from the history keeps 0.
        Dim histo As New CreanceHisto(Hote_Id, Periode_Id, True)
        For Each ava In lstAvance
            For Each ava2 As Avance In histo.lstAvance
                If ava.TypeAvance = ava2.TypeAvance Then
                    ava.SoldeMax = ava2.SoldeMax
                End If
            Next
        Next

        Return True

    End Function

#End Region

#Region "Sous Créance"

    ''' <summary>
    ''' Mutates and returns the same DataSet. Leading rows linked to another barème are dropped
    ''' until a row with the requested barème or with no barème is reached, then only that first row
    ''' is kept. Example: barèmes 3, 5, null with BaremeId 5 leave the single row of barème 5. If
    ''' every row has another barème, the table ends empty.
    ''' </summary>
    Private Shared Function GarderPremierForfaitSelonBareme(ByVal dsForfait As DataSet, ByVal BaremeId As Integer) As DataSet
        While dsForfait.Tables("Forfait").Rows.Count > 0

            If Not IsDBNull(dsForfait.Tables("Forfait").Rows(0).Item("Bareme_Id")) Then
                ' Le forfait est relié à un barème
                If dsForfait.Tables("Forfait").Rows(0).Item("Bareme_Id") = BaremeId Then
                    ' C'est le bon barème donc on sort
                    Exit While
                Else
                    ' C'est un autre barème donc on le supprime
                    dsForfait.Tables("Forfait").Rows.RemoveAt(0)
                End If
            Else
                ' Le forfait n'est pas relié à un barème donc on sort
                Exit While
            End If

        End While

        ' Permet de faire ressortir toujours le dernier forfait s'il y en a plusieurs avec un (ou aucun) barème
        While dsForfait.Tables("Forfait").Rows.Count > 1
            ' Removing index 1 repeatedly keeps row 0, the one the first loop stopped on.
            dsForfait.Tables("Forfait").Rows.RemoveAt(1)
        End While

        Return dsForfait
    End Function

    ''' <summary>
    ''' Modifier le forfait de la sous-créance si nécessaire
    ''' </summary>
    Private Shared Function ModifierForfaitBaremeSousCreance(ByVal drSousCreance As DataRow, ByVal newForfait_Id As Integer) As Boolean
        ' A constated sub-claim (SousCreance_Constat set) is not edited. Instead it is cancelled,
        ' recreated with the new forfait and the same number, and its RO lines are copied to the
        ' new id. An unconstated sub-claim is modified in place. Any failing step returns False at
        ' once.
        Dim SousCreance_Id As Integer = 0
        If Not IsDBNull(drSousCreance("SousCreance_Constat")) Then
            If AnnulationSousCreance(drSousCreance("SousCreance_Id")) = False Then
                Return False
            End If
            SousCreance_Id = CreationSousCreance(drSousCreance("Creance_Id"), newForfait_Id, drSousCreance("Hote_Mode"), _
                                        drSousCreance("Categorie_Id"), drSousCreance("Division_Divcod"), _
                                        drSousCreance("Regime_Lib"), drSousCreance("SousCreance_Nb_Jour"), _
                                        drSousCreance("SousCreance_Num"))
            ' -1 from CreationSousCreance signals a failed creation.
            If SousCreance_Id = -1 Then
                Return False
            End If
            If Not RecopieAnciennesRO(drSousCreance("SousCreance_Id"), SousCreance_Id) Then
                Return False
            End If
        Else
            SousCreance_Id = drSousCreance("SousCreance_Id")
            If Not ModificationSousCreance(drSousCreance("SousCreance_Id"), newForfait_Id, _
                    drSousCreance("Hote_Mode"), drSousCreance("Categorie_Id"), _
                    drSousCreance("Division_Divcod"), drSousCreance("Regime_Lib"), _
                    drSousCreance("SousCreance_Nb_Jour")) Then
                Return False
            End If
        End If
        Return True
    End Function
    ''' <summary>
    ''' Obtenir le montant de la subvention selon la tranche RP
    ''' </summary>
    Private Shared Function GetMntSubventionVarTrancheSelonRP(ByVal drTranche As DataRow, ByVal iTauxRP As Integer) As Integer
        ' Tiers cascade downward: an iTauxRP value uses its own column if set, else the next lower
        ' tier's column, ending on the base amount. Example: 4000 with RP40 null and RP30 set
        ' returns RP30. Any value other than 10000, 4000, 3000 or 2000 returns the base amount
        ' directly.
        If iTauxRP = 10000 AndAlso Not IsDBNull(drTranche("SubventionVarTranche_Mnt_RP100")) Then
            Return CInt(drTranche("SubventionVarTranche_Mnt_RP100"))
        ElseIf (iTauxRP = 10000 OrElse iTauxRP = 4000) AndAlso Not IsDBNull(drTranche("SubventionVarTranche_Mnt_RP40")) Then
            Return CInt(drTranche("SubventionVarTranche_Mnt_RP40"))
        ElseIf (iTauxRP = 10000 OrElse iTauxRP = 4000 OrElse iTauxRP = 3000) AndAlso Not IsDBNull(drTranche("SubventionVarTranche_Mnt_RP30")) Then
            Return CInt(drTranche("SubventionVarTranche_Mnt_RP30"))
        ElseIf (iTauxRP = 10000 OrElse iTauxRP = 4000 OrElse iTauxRP = 3000 OrElse iTauxRP = 2000) AndAlso Not IsDBNull(drTranche("SubventionVarTranche_Mnt_RP20")) Then
            Return CInt(drTranche("SubventionVarTranche_Mnt_RP20"))
        Else
            Return CInt(drTranche("SubventionVarTranche_Mnt"))
        End If
    End Function
    ''' <summary>
    ''' Recalcule le forfait et le barème en fonction des informations sur le foyer
    ''' </summary>
    Private Shared Function RecalculerForfaitBareme(ByVal Creance_Id As Integer, ByVal Periode_Id As Integer) As Boolean

        Dim dsForfait As DataSet   ' Forfaits attachés à la créance
        Dim dsSousCreance As DataSet   ' Sous-créances attachées à la créance
        Dim strSQL As String
        Dim infosFoyer As New Bareme.InfosFoyer

        dsSousCreance = SelectListeSousCreance(Creance_Id, True)

        Try
            ' Errors from GetInfosFoyerCreance arrive as exceptions; they are shown and turned
            ' into False.
            infosFoyer = GetInfosFoyerCreance(Creance_Id)
        Catch ex As Exception
            msgBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return False
        End Try

        ' Only sub-claims flagged Forfait_Avec_Bareme are recalculated, each against the barème id
        ' of the household read once above.
        For Each drSousCreance As DataRow In dsSousCreance.Tables("SousCreance").Rows
            If drSousCreance("Forfait_Avec_Bareme") Then

                dsForfait = SelectForfaitSelonInfosFoyer(drSousCreance("Forfait_Id"), infosFoyer.iBaremeId)

                ' Nothing means the select failed. An empty table means no forfait matches the
                ' barème, which is also a failure.
                If dsForfait Is Nothing Then Return False

                If dsForfait.Tables(0).Rows.Count = 0 Then
                    msgBox.Show("La créance id n°" & Creance_Id & " n'a pas de forfait pour sa sous-créance n°" & drSousCreance("SousCreance_Id"), Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Return False
                End If

                Dim drForfait As DataRow
                drForfait = dsForfait.Tables(0).Rows(0)

                ' Only the first returned forfait is used. If it is already the sub-claim's
                ' forfait, nothing is written for this sub-claim.
                If drForfait("Forfait_Id") = drSousCreance("Forfait_Id") Then
                    Continue For
                End If

                '' Modification
                UpdateDateModifCreance(Creance_Id, Now)

                ' Sub-claim number 1 also sets the claim's own Forfait_Id, so the claim row is
                ' updated before the sub-claim.
                If drSousCreance("SousCreance_Num") = 1 Then

                    strSQL = " UPDATE DRC_Creance "
                    strSQL &= " SET Forfait_Id = " & drForfait("Forfait_Id")
                    strSQL &= " WHERE Creance_Id = " & Creance_Id

                    If Not BDD.ExecuteUpdate(strSQL, False) Then
                        msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                        Return False
                    End If

                End If


                ' A failure here returns False, while sub-claims changed in earlier iterations
                ' keep their changes.
                If Not ModifierForfaitBaremeSousCreance(drSousCreance, drForfait("Forfait_Id")) Then
                    Return False
                End If

            End If
        Next

        Return True

    End Function


    ''' <summary>
    ''' Recalcul des bourses à partir des informations foyer
    ''' </summary>
    Private Shared Function RecalculerBourse(ByVal Creance_Id As Integer, ByVal Periode_Id As Integer) As Boolean

        ' Recomputes the amount of the selected attribution from the period's daily rate. Nothing
        ' is written when the new amount equals the stored one. Otherwise the claim is marked
        ' modified and the attribution is rewritten according to its state.
        Dim ds As New DataSet
        Dim dr As DataRow

        Dim cMntJournalier As Double
        Dim iNbJour As Integer = 0
        Dim iNbPart As Integer = 0
        Dim iMntEleve As Integer = 0
        Dim iMntEleveNew As Integer = 0
        Dim str As String

        str = "  SELECT DRC_BourseAttrib.*, Bourse_Part "
        str &= " FROM DRC_BourseAttrib "
        str &= "   INNER JOIN DRC_Bourse ON DRC_Bourse.Bourse_Id = DRC_BourseAttrib.Bourse_Id "
        str &= " WHERE Creance_Id = " & Creance_Id
        ' Only one attribution is recalculated. Among the rows, the order prefers the validation
        ' date, then the most recent row.
        str &= " ORDER BY BourseAttrib_Constat DESC, BourseAttrib_Id DESC "
        str &= " LIMIT 1 "

        If Not BDD.ExecuteSelect(str, "BourseAttrib", ds, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
            Return False
        End If

        ' No attribution means there is nothing to recalculate, which counts as success.
        If ds.Tables("BourseAttrib").Rows.Count = 0 Then
            ' Si aucune bourse n'a été constatée (plus de constat de bourse ou changement de la bourse par un constat n'ayant aucune bourse)
            Return True
        End If

        dr = ds.Tables("BourseAttrib").Rows(0)

        iNbJour = dr("BourseAttrib_Nb_Jour")
        iNbPart = dr("BourseAttrib_Nb_Part")
        iMntEleve = dr("BourseAttrib_Mnt_Bourse_Eleve")

        cMntJournalier = GetMontantBoursePeriode1Jour(CInt(dr("Bourse_Id")), Periode_Id)

        ' New amount = daily rate × days × parts (or × 1 when the grant is not per part), with
        ' negatives clamped to 0, then passed to AmountToInteger. Example: rate 1.5, 10 days and a
        ' per-part grant with 2 parts give 30 before conversion.
        iMntEleveNew = VELRELIA.Conversion.Convert.AmountToInteger(cMntJournalier * Math.Max(iNbJour, 0) * Math.Max(IIf(dr("Bourse_Part"), iNbPart, 1), 0))

        ' The stored amount is clamped the same way. With a per-part grant, a negative part count
        ' gives a new amount of 0, so a row whose stored amount is zero or negative returns here
        ' unchanged.
        If iMntEleveNew = Math.Max(iMntEleve, 0) Then
            Return True
        End If

        '' Modification
        UpdateDateModifCreance(Creance_Id, Now)

        ' For a negative part count, a new attribution is created with the absolute days and parts
        ' and an amount of 0.
        If iNbPart < 0 Then
            If CreationBourse(Creance_Id, dr("Bourse_Id"), Math.Abs(iNbJour), Math.Abs(iNbPart), 0, dr("BourseAttrib_Paiement_Separe"), dr("BourseAttrib_Avant_RP")) < 1 Then
                Return False
            End If

        Else
            ' An attribution not yet constated is updated in place. A constated one is offset
            ' instead: a row with negated days, parts and amount cancels it, then a new row
            ' carries the new amount. A CreationBourse result below 1 counts as failure.
            If IsDBNull(dr("BourseAttrib_Constat")) Then
                str = "  UPDATE DRC_BourseAttrib "
                str &= " SET "
                str &= "   BourseAttrib_Mnt_Bourse_Eleve = " & iMntEleveNew
                str &= " WHERE BourseAttrib_Id = " & dr("BourseAttrib_Id")

                If Not BDD.ExecuteUpdate(str, False) Then
                    msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Stop)
                    Return False
                End If
            Else
                ' Modification de la ligne de bourses
                If CreationBourse(Creance_Id, dr("Bourse_Id"), -Math.Abs(iNbJour), -iNbPart, -Math.Abs(iMntEleve), dr("BourseAttrib_Paiement_Separe"), dr("BourseAttrib_Avant_RP")) < 1 Then
                    Return False
                End If

                ' Création de la nouvelle ligne de bourses
                If CreationBourse(Creance_Id, dr("Bourse_Id"), Math.Abs(iNbJour), iNbPart, iMntEleveNew, dr("BourseAttrib_Paiement_Separe"), dr("BourseAttrib_Avant_RP")) < 1 Then
                    Return False
                End If
            End If
        End If

        Return True
    End Function
#End Region

End Class
