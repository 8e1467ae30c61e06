' Reads and writes the monetary movements of a creance through BDD: it creates, updates and
' deletes subsidy attribution rows in DRC_SubventionAttrib, and totals rappels from DRC_Rappel and
' journal lines from TSC_Journal and TSC_DiskTG. Every method builds its SQL by concatenation,
' runs one or more BDD calls, and on the first failure shows BDD.ErrorMessage in an error box and
' stops. The totals are returned through ByRef parameters with a Boolean success flag. A NULL
' aggregate, which SUM gives when no row matches, is turned into 0. The methods share no state, so
' they can be called in any order.
Imports VELRELIA.Message
Imports System.Data.SqlTypes
Imports VELRELIA.Ressources
Imports VELRELIA.Environnement.EnvDossier
Imports VELRELIA.Graphisme
Imports System.Windows.Forms
Imports VELRELIA.Validation
Imports VELRELIA.Conversion.Num

Partial Public Class DRC

#Region "Variables"
#End Region

#Region "Utilitaire"
    ''' <summary>
    ''' Takes a new key from NextId and inserts a row under it. Returns that key, or -1 if the key
    ''' lookup or the insert fails, so callers must test for -1 before using the result.
    ''' </summary>
    Public Shared Function CreationSubventionAttrib(ByVal Creance_Id As Integer, ByVal Subvention_Id As Integer, ByVal SubventionMotif_Id As Integer, ByVal Montant As Integer, ByVal Taux As Integer, ByVal Paiement_Separe As Boolean, ByVal Avant_RP As Boolean, ByVal SubventionAttrib_Num As Integer) As Integer
        Dim TableResultat As DataSet
        Dim NewId As Integer = -1
        Dim SelectCmd As String

        ' The key is fetched in its own query before the insert, so it is known in advance and can
        ' be returned without reading the row back.
        SelectCmd = "SELECT NextId('DRC_SubventionAttrib') "
        TableResultat = New DataSet()

        If BDD.ExecuteSelect(SelectCmd, "SA_Id", TableResultat) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            ' The key is the single value in the first row of the first table of the result.
            NewId = CType(TableResultat.Tables(0).Rows(0)(0), Integer)

            SelectCmd = "INSERT INTO DRC_SubventionAttrib ("
            SelectCmd &= "SubventionAttrib_id, "
            SelectCmd &= "Creance_Id, "
            SelectCmd &= "Subvention_Id, "
            SelectCmd &= "SubventionMotif_Id, "
            SelectCmd &= "SubventionAttrib_Mnt, "
            SelectCmd &= "SubventionAttrib_Taux, "
            SelectCmd &= "SubventionAttrib_Constat, "
            SelectCmd &= "SubventionAttrib_Num, "
            SelectCmd &= "SubventionAttrib_Paiement_Separe, "
            SelectCmd &= "SubventionAttrib_Avant_RP "
            SelectCmd &= ") "
            SelectCmd &= "VALUES ("
            SelectCmd &= NewId & ", "
            SelectCmd &= Creance_Id & ", "
            SelectCmd &= Subvention_Id & ", "
            SelectCmd &= SubventionMotif_Id & ", "
            ' Zero means "not given" here: a Montant of 0 is stored as Null, and likewise a Taux
            ' of 0. For example, Montant 0 and Taux 15 store a Null amount and a rate of 15.
            ' Montant 0 and Taux 0 store Null in both columns.
            SelectCmd &= IIf(Montant = 0, "Null", Montant) & ", "
            SelectCmd &= IIf(Taux = 0, "Null", Taux) & ", "
            ' SubventionAttrib_Constat is never set on creation and always starts as Null.
            SelectCmd &= "Null, "
            SelectCmd &= SubventionAttrib_Num & ", "
            ' Boolean values are joined as the text True or False, which the SQL takes as
            ' literals.
            SelectCmd &= Paiement_Separe & ", "
            SelectCmd &= Avant_RP & ")"

            If BDD.ExecuteInsert(SelectCmd) = False Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' A failed insert resets the result to -1 even though a key was already obtained,
                ' so the caller never gets a key for a row that was not written.
                NewId = -1
            End If
        End If

        Return NewId
    End Function
    ''' <summary>
    ''' Rewrites every editable column of the attribution SubventionAttrib_Id = SA_Id and returns
    ''' False after showing the error if the update fails. Creance_Id and SubventionAttrib_Constat
    ''' are not touched.
    ''' </summary>
    Public Shared Function ModificationSubvention(ByVal SA_Id As Integer, ByVal Subvention_Id As Integer, ByVal SubventionMotif_Id As Integer, ByVal Montant As Integer, ByVal Taux As Integer, ByVal Paiement_Separe As Boolean, ByVal Avant_RP As Boolean, ByVal SubventionAttrib_Num As Integer) As Boolean
        Dim UpdateCmd As String

        UpdateCmd = "  UPDATE DRC_SubventionAttrib "
        UpdateCmd &= " SET "
        UpdateCmd &= "   Subvention_Id = " & Subvention_Id & ", "
        UpdateCmd &= "   SubventionMotif_Id = " & SubventionMotif_Id & ", "
        ' Null is written only when the other value is given, which differs from creation. Montant
        ' 0 with Taux 20 stores a Null amount and a rate of 20. Montant 0 with Taux 0 stores 0 in
        ' both columns, not Null.
        UpdateCmd &= "   SubventionAttrib_Mnt = " & IIf(Montant = 0 AndAlso Taux <> 0, "Null", Montant) & ", "
        UpdateCmd &= "   SubventionAttrib_Taux = " & IIf(Taux = 0 AndAlso Montant <> 0, "Null", Taux) & ", "
        UpdateCmd &= "   SubventionAttrib_Paiement_Separe = " & Paiement_Separe & ", "
        UpdateCmd &= "   SubventionAttrib_Avant_RP = " & Avant_RP & ", "
        UpdateCmd &= "   SubventionAttrib_Num = " & SubventionAttrib_Num & " "
        UpdateCmd &= " WHERE SubventionAttrib_Id = " & SA_Id

        If BDD.ExecuteUpdate(UpdateCmd, False) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Deletes the single attribution row whose key is SA_Id. Returns True when the delete runs,
    ''' whether or not a row matched, and False after showing the error.
    ''' </summary>
    Public Shared Function SuppressionSubvention(ByVal SA_Id As Integer) As Boolean
        Dim DeleteCmd As String

        DeleteCmd = "  DELETE FROM DRC_SubventionAttrib "
        DeleteCmd &= " WHERE SubventionAttrib_Id = " & SA_Id

        If BDD.ExecuteDelete(DeleteCmd, False) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Cumule par totaux avant RP, après RP et séparé les rappels de la créance
    ''' </summary>
    Public Shared Function GetTotauxRappel(ByVal Creance_Id As Integer, _
                                           ByRef AvRP As Integer, _
                                           ByRef ApRP As Integer, _
                                           ByRef Separe As Integer) As Boolean

        Dim request As String
        Dim SelectDt As New DataSet

        ' Each SUM uses a CASE without ELSE, so rows outside its bucket give NULL and SUM skips
        ' them. The buckets are: not separate and before RP, not separate and after RP, and
        ' separate whatever the RP flag.
        request = "  SELECT SUM(CASE WHEN Rappel_Paiement_Separe = False AND Rappel_Avant_RP = True  THEN "
        ' Reaffectation rappels are subtracted and all other families added. For example, before
        ' RP an encaissement of 100 and a reaffectation of 30 give TotalRappelAvantRP = 70.
        request &= "               CASE Rappel_Famille = " & FamilleRappel.Reaffectation & " WHEN True THEN -Rappel_Mnt_Rappel WHEN False THEN Rappel_Mnt_Rappel END "
        request &= "            End) As TotalRappelAvantRP,"
        request &= "        SUM(CASE WHEN Rappel_Paiement_Separe = False AND Rappel_Avant_RP = False THEN "
        request &= "               CASE Rappel_Famille = " & FamilleRappel.Reaffectation & " WHEN True THEN -Rappel_Mnt_Rappel WHEN False THEN Rappel_Mnt_Rappel END "
        request &= "            End) As TotalRappelApresRP,"
        ' The Avant_RP flag is not tested here, so a separate-payment rappel counts in
        ' TotalRappelSepare only and never in the before or after totals.
        request &= "        SUM(CASE WHEN Rappel_Paiement_Separe = True THEN "
        request &= "               CASE Rappel_Famille = " & FamilleRappel.Reaffectation & " WHEN True THEN -Rappel_Mnt_Rappel WHEN False THEN Rappel_Mnt_Rappel END "
        request &= "            End) As TotalRappelSepare"
        request &= " FROM  DRC_Rappel"
        request &= " WHERE Creance_Id = " & Creance_Id

        If BDD.ExecuteSelect(request, "TotauxRappel", SelectDt) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            ' An empty bucket gives NULL, which becomes 0. On failure the ByRef totals keep
            ' whatever the caller passed in.
            AvRP = IIf(IsDBNull(SelectDt.Tables(0).Rows(0)("TotalRappelAvantRP")), 0, SelectDt.Tables(0).Rows(0)("TotalRappelAvantRP"))
            ApRP = IIf(IsDBNull(SelectDt.Tables(0).Rows(0)("TotalRappelApresRP")), 0, SelectDt.Tables(0).Rows(0)("TotalRappelApresRP"))
            Separe = IIf(IsDBNull(SelectDt.Tables(0).Rows(0)("TotalRappelSepare")), 0, SelectDt.Tables(0).Rows(0)("TotalRappelSepare"))
        End If

        Return True
    End Function

    ''' <summary>
    ''' Récupère le détail de la répartition de rappel, par type d'avance
    ''' </summary>
    Public Shared Function GetTotauxRappelParTypeAvance(ByVal Creance_Id As Integer, _
                                           ByRef dtRappel As DataSet) As Boolean

        Dim request As String

        ' The caller's DataSet is replaced with a new one before the query runs, so after a
        ' failure it is empty rather than holding earlier data.
        dtRappel = New DataSet

        'Récupération du montant de rappel de reaffectation sur produit
        request &= "  SELECT DRC_Source.TypeAvance_Id, TypeAvance_Num,"
        ' Unlike GetTotauxRappel, amounts are not negated by family here. Each family maps to its
        ' TypeAvance through a different join, so the three branches cannot be merged into one.
        request &= "   SUM(CASE WHEN Rappel_Paiement_Separe = False AND Rappel_Avant_RP = True  THEN Rappel_Mnt_Rappel ELSE 0 END) As MntRappelParTypeAvanceAvRP,"
        request &= "   SUM(CASE WHEN Rappel_Paiement_Separe = False AND Rappel_Avant_RP = False THEN Rappel_Mnt_Rappel ELSE 0 END) As MntRappelParTypeAvanceApRP,"
        request &= "   SUM(CASE WHEN Rappel_Paiement_Separe = True  THEN Rappel_Mnt_Rappel ELSE 0 END) As MntRappelParTypeAvanceSepare"
        request &= " FROM DRC_Rappel"
        request &= "   INNER JOIN DRC_Creance ON DRC_Creance.Creance_Id = DRC_Rappel.Creance_Id"
        request &= "   INNER JOIN DRC_EtabConfig ON DRC_EtabConfig.Etab_Id = DRC_Creance.Etab_Id"
        request &= "   INNER JOIN DRC_Source ON DRC_Source.Source_Id = DRC_EtabConfig.EtabConfig_SourceBourse"
        request &= "   INNER JOIN DRC_TypeAvance ON DRC_TypeAvance.TypeAvance_Id = DRC_Source.TypeAvance_Id"
        request &= " WHERE DRC_Creance.Creance_Id = " & Creance_Id
        request &= "   AND Rappel_Famille = " & FamilleRappel.ReaffectationPrelev
        request &= " GROUP BY DRC_Source.TypeAvance_Id, DRC_TypeAvance.TypeAvance_Num"
        ' HAVING tests the overall sum, not each bucket. A group with +50 before RP and -50 after
        ' RP sums to 0 and is dropped, even though its bucket columns are not zero.
        request &= "   HAVING SUM(Rappel_Mnt_Rappel) <> 0"
        request &= " UNION ALL "

        'Récupération du montant de rappel d'encaissement
        request &= " SELECT EtabConfig_TypeAvanceRappelEncaiss, TypeAvance_Num,"
        request &= "   SUM(CASE WHEN Rappel_Paiement_Separe = False AND Rappel_Avant_RP = True  THEN Rappel_Mnt_Rappel ELSE 0 END) As MntRappelParTypeAvanceAvRP,"
        request &= "   SUM(CASE WHEN Rappel_Paiement_Separe = False AND Rappel_Avant_RP = False THEN Rappel_Mnt_Rappel ELSE 0 END) As MntRappelParTypeAvanceApRP,"
        request &= "   SUM(CASE WHEN Rappel_Paiement_Separe = True  THEN Rappel_Mnt_Rappel ELSE 0 END) As MntRappelParTypeAvanceSepare"
        request &= " FROM DRC_Rappel"
        request &= "   INNER JOIN DRC_Creance ON DRC_Creance.Creance_Id = DRC_Rappel.Creance_Id"
        request &= "   INNER JOIN DRC_EtabConfig ON DRC_EtabConfig.Etab_Id = DRC_Creance.Etab_Id"
        ' UNION ALL keeps the column names of the first SELECT, so this TypeAvance appears in the
        ' TypeAvance_Id column. The same TypeAvance can also come back on several rows, one for
        ' each branch that produced it.
        request &= "   INNER JOIN DRC_TypeAvance ON DRC_TypeAvance.TypeAvance_Id = DRC_EtabConfig.EtabConfig_TypeAvanceRappelEncaiss"
        request &= " WHERE DRC_Creance.Creance_Id = " & Creance_Id
        request &= "   AND Rappel_Famille IN (" & FamilleRappel.Encaissement & ", " & FamilleRappel.Prelevement & ")"
        request &= " GROUP BY EtabConfig_TypeAvanceRappelEncaiss, DRC_TypeAvance.TypeAvance_Num"
        request &= "   HAVING SUM(Rappel_Mnt_Rappel) <> 0"
        request &= " UNION ALL "

        'Récupération du montant de rappel de reaffectation sur subvention
        request &= " SELECT DRC_Source.TypeAvance_Id, TypeAvance_Num,"
        ' This branch takes the TypeAvance from the source of the subsidy that the rappel
        ' references, so rappels without a matching subsidy are left out.
        request &= "   SUM(CASE WHEN Rappel_Paiement_Separe = False AND Rappel_Avant_RP = True  THEN Rappel_Mnt_Rappel ELSE 0 END) As MntRappelParTypeAvanceAvRP,"
        request &= "   SUM(CASE WHEN Rappel_Paiement_Separe = False AND Rappel_Avant_RP = False THEN Rappel_Mnt_Rappel ELSE 0 END) As MntRappelParTypeAvanceApRP,"
        request &= "   SUM(CASE WHEN Rappel_Paiement_Separe = True  THEN Rappel_Mnt_Rappel ELSE 0 END) As MntRappelParTypeAvanceSepare"
        request &= " FROM DRC_Rappel"
        request &= "   INNER JOIN DRC_Creance ON DRC_Creance.Creance_Id = DRC_Rappel.Creance_Id"
        request &= "   INNER JOIN DRC_Subvention ON DRC_Subvention.Subvention_Id = DRC_Rappel.Subvention_Id"
        request &= "   INNER JOIN DRC_Source ON DRC_Subvention.Source_Id = DRC_Source.Source_Id"
        request &= "   INNER JOIN DRC_TypeAvance ON DRC_TypeAvance.TypeAvance_Id = DRC_Source.TypeAvance_Id"
        request &= " WHERE DRC_Creance.Creance_Id = " & Creance_Id
        request &= "   AND Rappel_Famille = " & FamilleRappel.ReaffectationSubv
        request &= " GROUP BY DRC_Source.TypeAvance_Id, DRC_TypeAvance.TypeAvance_Num"
        request &= "   HAVING SUM(Rappel_Mnt_Rappel) <> 0"
        ' The ORDER BY applies to the whole union, so rows from all three branches are sorted
        ' together by TypeAvance_Num.
        request &= " ORDER BY TypeAvance_Num"

        If BDD.ExecuteSelect(request, "TotauxMntRappelParTypeAvance", dtRappel) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Récupère le montant total de réaffectation (peut être spécialisé sur un TyoeAvance)
    ''' </summary>
    Public Shared Function GetTotauxReaffect(ByVal Creance_Id As Integer, ByRef Mnt As Integer, Optional ByVal TypeAvance_Id As Integer = 0) As Boolean
        ' Mnt is set to TotalReaffectRecues - TotalReaffectDonnees. For example, 500 received and
        ' 200 given leave Mnt = 300. A TypeAvance_Id of 0 means no TypeAvance filter.
        Dim TotalReaffectDonnees As Integer = 0
        Dim TotalReaffectRecues As Integer = 0

        Dim request As String
        Dim SelectDt As New DataSet

        '1) dépense en produit
        request = "  SELECT SUM(	COALESCE(J.Journal_Mnt_Debit, 0) ) As TotalReaffectRecues"
        request &= " FROM TSC_Journal AS J"
        request &= "   INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id"
        request &= " WHERE J.Journal_Acte = " & TypeActe.ModifUtilisationAvance
        request &= "   AND J.Compte_Id <> " & 0
        request &= "   AND J.Journal_Mnt_Debit IS NOT NULL "
        request &= "   AND J.Journal_Piece IN ("
        ' The subquery chooses the pieces by their credit side for this creance, while the outer
        ' query totals their debit side.
        request &= "          SELECT DISTINCT J2.Journal_Piece"
        request &= "          FROM TSC_Journal AS J2"
        request &= "            INNER JOIN TSC_JournalCreance AS JC2 ON JC2.Journal_Id = J2.Journal_Id "
        request &= "          WHERE J2.Journal_Acte = " & TypeActe.ModifUtilisationAvance
        request &= "            AND J2.Compte_Id <> " & 0
        request &= "            AND J2.Journal_Mnt_Credit IS NOT NULL "
        request &= "            AND JC2.Creance_Id = " & Creance_Id
        request &= "          ) "
        ' This filter is joined after the subquery's closing parenthesis, so it narrows only the
        ' outer debit lines, by the TypeAvance recorded on their own JournalCreance link.
        If TypeAvance_Id <> 0 Then request &= " AND JC.TypeAvance_Id = " & TypeAvance_Id

        If BDD.ExecuteSelect(request, "TotauxReaffectRecues", SelectDt) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        '2) produit de réaffectation
        request = "  SELECT SUM(	COALESCE(J.Journal_Mnt_Debit, 0) ) As TotalReaffectDonnees"
        request &= " FROM TSC_Journal AS J"
        request &= "   INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id"
        request &= " WHERE J.Journal_Acte = " & TypeActe.ModifUtilisationAvance
        request &= "   AND J.Compte_Id <> " & 0
        request &= "   AND J.Journal_Mnt_Debit IS NOT NULL "
        ' Here the debit lines must be linked directly to this creance.
        request &= "   AND JC.Creance_Id = " & Creance_Id
        If TypeAvance_Id <> 0 Then request &= " AND JC.TypeAvance_Id = " & TypeAvance_Id

        If BDD.ExecuteSelect(request, "TotauxReaffectDonnees", SelectDt) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        'calcul
        TotalReaffectRecues = 0
        TotalReaffectDonnees = 0
        If IsDBNull(SelectDt.Tables("TotauxReaffectRecues").Rows(0)("TotalReaffectRecues")) = False Then
            TotalReaffectRecues = CInt(SelectDt.Tables("TotauxReaffectRecues").Rows(0)("TotalReaffectRecues"))
        End If
        If IsDBNull(SelectDt.Tables("TotauxReaffectDonnees").Rows(0)("TotalReaffectDonnees")) = False Then
            TotalReaffectDonnees = CInt(SelectDt.Tables("TotauxReaffectDonnees").Rows(0)("TotalReaffectDonnees"))
        End If

        ' Both totals are reset to 0 first, and each is overwritten only when its SUM is not NULL,
        ' so a piece type with no lines counts as 0.
        Mnt = TotalReaffectRecues - TotalReaffectDonnees

        Return True
    End Function
    ''' <summary>
    ''' Récupère le montant total de transfert
    ''' </summary>
    Public Shared Function GetTotauxTransfert(ByVal Creance_Id As Integer, _
                                              ByRef Mnt As Integer) As Boolean

        Dim TotalTransfert As Integer
        Dim request As String
        Dim SelectDt As New DataSet

        ' Sums the credit side of Transfert journal lines linked to the creance. If none exist the
        ' result is NULL, which is read back as 0.
        request = "  SELECT SUM(	COALESCE(J.Journal_Mnt_Credit, 0) ) As TotalTransfert"
        request &= " FROM TSC_Journal AS J"
        request &= "   INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id"
        request &= " WHERE J.Journal_Acte = " & TypeActe.Transfert
        request &= "   AND JC.Creance_Id = " & Creance_Id

        If BDD.ExecuteSelect(request, "TotauxTransfert", SelectDt) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        TotalTransfert = IIf(IsDBNull(SelectDt.Tables(0).Rows(0)("TotalTransfert")), 0, SelectDt.Tables(0).Rows(0)("TotalTransfert"))

        Mnt = TotalTransfert

        Return True
    End Function
    ''' <summary>
    ''' Récupère le montant total d'encaissement
    ''' </summary>
    Public Shared Function GetTotauxEncaissement(ByVal Creance_Id As Integer, _
                                              ByRef Mnt As Integer) As Boolean

        Dim TotalEncaiss As Integer
        Dim request As String
        Dim SelectDt As New DataSet

        ' Same pattern as the transfer total, but for Encaissement journal lines.
        request = "  SELECT SUM(	COALESCE(J.Journal_Mnt_Credit, 0) ) As TotalEncaiss"
        request &= " FROM TSC_Journal AS J"
        request &= "   INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id"
        request &= " WHERE J.Journal_Acte = " & TypeActe.Encaissement
        request &= "   AND JC.Creance_Id = " & Creance_Id

        If BDD.ExecuteSelect(request, "TotauxEncaiss", SelectDt) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        TotalEncaiss = IIf(IsDBNull(SelectDt.Tables(0).Rows(0)("TotalEncaiss")), 0, SelectDt.Tables(0).Rows(0)("TotalEncaiss"))

        Mnt = TotalEncaiss

        Return True
    End Function
    ''' <summary>
    ''' Récupère le montant total de prélèvement
    ''' </summary>
    Public Shared Function GetTotauxPrelevement(ByVal Creance_Id As Integer, _
                                                ByRef Mnt As Integer, _
                                                ByRef MntAttenteValidation As Integer) As Boolean

        Dim TotalPrelev As Integer
        Dim request As String
        Dim SelectDt As New DataSet

        ' Sums the credit side of Prelevement journal lines already booked for the creance.
        request = "  SELECT SUM(	COALESCE(J.Journal_Mnt_Credit, 0) ) As TotalPrelev"
        request &= " FROM TSC_Journal AS J"
        request &= "   INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id"
        request &= " WHERE J.Journal_Acte = " & TypeActe.Prelevement
        request &= "   AND JC.Creance_Id = " & Creance_Id

        If BDD.ExecuteSelect(request, "TotauxPrelev", SelectDt) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        TotalPrelev = IIf(IsDBNull(SelectDt.Tables("TotauxPrelev").Rows(0)("TotalPrelev")), 0, SelectDt.Tables("TotauxPrelev").Rows(0)("TotalPrelev"))
        ' Mnt is assigned before the second query, so if that query fails the method returns False
        ' with Mnt already updated and MntAttenteValidation unchanged.
        Mnt = TotalPrelev

        'récupération du montant en attente de validation
        request = "  SELECT SUM(	COALESCE(DiskTG_Mnt, 0)) As TotalPrelevAttenteValidation"
        request &= " FROM TSC_DiskTG "
        request &= " WHERE Creance_Id = " & Creance_Id
        request &= "   AND DiskTG_Prelevement = True "

        If BDD.ExecuteSelect(request, "TotauxPrelevAttenteValidation", SelectDt) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        MntAttenteValidation = IIf(IsDBNull(SelectDt.Tables("TotauxPrelevAttenteValidation").Rows(0)("TotalPrelevAttenteValidation")), 0, SelectDt.Tables("TotauxPrelevAttenteValidation").Rows(0)("TotalPrelevAttenteValidation"))

        Return True
    End Function
    ''' <summary>
    ''' Récupère le montant total de remboursement
    ''' </summary>
    Public Shared Function GetTotauxRemboursement(ByVal Creance_Id As Integer, _
                                                  ByRef Mnt As Integer, _
                                                  ByRef MntAttenteValidation As Integer, _
                                                  Optional ByVal TypeAvance_Id As Integer = 0) As Boolean

        Dim Total As Integer

        '1) les remboursements effectués
        Dim request As String
        Dim SelectDt As New DataSet

        ' Remboursements are read from the debit side, unlike transfers, encaissements and
        ' prelevements, which are read from the credit side. A nonzero TypeAvance_Id restricts the
        ' total to that TypeAvance.
        request = "  SELECT SUM(	COALESCE(J.Journal_Mnt_Debit, 0)) As TotalRmb"
        request &= " FROM TSC_Journal AS J"
        request &= "   INNER JOIN TSC_JournalCreance AS JC ON J.Journal_Id = JC.Journal_Id"
        request &= " WHERE J.Journal_Acte = " & TypeActe.Remboursement
        request &= "   AND JC.Creance_Id = " & Creance_Id
        If TypeAvance_Id <> 0 Then request &= " AND JC.TypeAvance_Id = " & TypeAvance_Id

        If BDD.ExecuteSelect(request, "TotauxRmb", SelectDt) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Total = IIf(IsDBNull(SelectDt.Tables("TotauxRmb").Rows(0)("TotalRmb")), 0, SelectDt.Tables("TotauxRmb").Rows(0)("TotalRmb"))
        ' As in GetTotauxPrelevement, Mnt is set before the second query and stays set even if
        ' that query fails.
        Mnt = Total

        '2) Les prélèvements constatés (tous les TG sur le journal DT)
        request = "  SELECT SUM(	COALESCE(DiskTG_Mnt, 0)) As TotalRmbAttenteValidation"
        request &= " FROM TSC_DiskTG "
        request &= " WHERE Creance_Id = " & Creance_Id
        request &= "   AND DiskTG_Prelevement = False "
        request &= "   AND Compte_Id <> -1 "
        ' With no TypeAvance given, rows without a TypeAvance are still left out, so the
        ' unfiltered total only counts rows attached to some TypeAvance.
        If TypeAvance_Id <> 0 Then
            request &= " AND TypeAvance_Id = " & TypeAvance_Id
        Else
            request &= " AND TypeAvance_Id IS NOT Null "
        End If

        If BDD.ExecuteSelect(request, "TotauxRmbAttenteValidation", SelectDt) = False Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' An empty selection gives NULL, which becomes 0 before it is assigned through the ByRef
        ' parameter.
        MntAttenteValidation = IIf(IsDBNull(SelectDt.Tables("TotauxRmbAttenteValidation").Rows(0)("TotalRmbAttenteValidation")), 0, SelectDt.Tables("TotauxRmbAttenteValidation").Rows(0)("TotalRmbAttenteValidation"))

        Return True
    End Function

#End Region

End Class
