' Reads subvention attribution rows for one créance through BDD.ExecuteSelect and returns them as
' DataSets, flags, counts or ByRef totals. Each query is built by appending the Integer créance id
' to the SQL text. Rows with SubventionAttrib_Num from 0 to 4 carry rates (SubventionAttrib_Taux)
' reported in five slots Z, A, B, C and D, and rows above 4 carry amounts (SubventionAttrib_Mnt)
' split by the separate-payment and before-RP flags. SelectListeSubventionMnt feeds
' HasSubventionVariable and HasSubventionVariableSansExcedent, and the latter runs
' IsSubventionVariableSansExcedent once per candidate row. When a query fails, the method shows
' BDD.ErrorMessage in a message box and returns Nothing, False or -1.
Imports System.Data.SqlClient
Imports VELRELIA.Validation.Validation
Imports VELRELIA.Conversion.Convert
Imports VELRELIA.Message.MessageBox

Partial Public Class DRC



#Region "Subvention"

    ''' <summary>Construction et exécution d'une requete SQL pour charger les données des subventions.</summary>
    ''' <param name="_Creance_Id">Id de la créance.</param>
    Public Shared Function SelectListeSubventionMnt(ByVal _Creance_Id As Integer) As DataSet

        ' Holds the SubventionAttrib_Num of the last row kept by the deduplication loop below, not
        ' a créance number.
        Dim iCreanceNum As Integer

        Dim Ds_Subvention As New DataSet

        Dim SQL As String
        ' Selects amount rows whose own amount equals the nonzero sum over all rows with the same
        ' Num and créance. Rows 100 and 0 give a sum of 100, so only the 100 row stays; 100 and
        ' -100 sum to 0 and HAVING removes the whole number; 60 and 40 sum to 100, which neither
        ' row equals, so that number is absent.
        SQL = "  SELECT SubventionAttrib_Id, Creance_Id, DRC_SubventionAttrib.Subvention_Id, DRC_SubventionAttrib.SubventionMotif_Id, SubventionMotif_Lib, "
        SQL += "      SubventionAttrib_Mnt, "
        SQL += "      SubventionAttrib_Constat, SubventionAttrib_Num, "
        SQL += "      SubventionAttrib_Paiement_Separe, SubventionAttrib_Avant_RP, "
        SQL += "      DRC_Source.Source_Id, DRC_Source.Compte_Id, DRC_Source.TypeAvance_Id, "
        SQL += "      DRC_SubventionVar.SubventionVar_Id "
        SQL += " FROM DRC_SubventionAttrib "
        SQL += "   INNER JOIN DRC_SubventionMotif ON DRC_SubventionMotif.SubventionMotif_Id = DRC_SubventionAttrib.SubventionMotif_Id "
        SQL += "   INNER JOIN DRC_Subvention ON DRC_Subvention.Subvention_Id = DRC_SubventionAttrib.Subvention_Id "
        SQL += "   INNER JOIN DRC_Source ON DRC_Source.Source_Id = DRC_Subvention.Source_Id "
        ' LEFT JOIN keeps subventions that have no variable type, so their SubventionVar_Id comes
        ' back as DBNull; the callers below rely on that null.
        SQL += "   LEFT JOIN DRC_SubventionVar ON DRC_Subvention.SubventionVar_Id = DRC_SubventionVar.SubventionVar_Id "
        SQL += " WHERE DRC_SubventionAttrib.Creance_Id = " & _Creance_Id
        SQL += "   AND DRC_SubventionAttrib.SubventionAttrib_Mnt Is Not Null "
        ' Numbers 0 to 4 hold rates rather than amounts, so only numbers above 4 are read here.
        SQL += "   AND DRC_SubventionAttrib.SubventionAttrib_Num > 4 "
        SQL += "   AND DRC_SubventionAttrib.SubventionAttrib_Mnt = ( "
        SQL += vbTab & vbTab & "          SELECT SUM(SA.SubventionAttrib_Mnt) As MontantFinal "
        SQL += "             FROM DRC_SubventionAttrib AS SA "
        SQL += "             WHERE SA.SubventionAttrib_Num = DRC_SubventionAttrib.SubventionAttrib_Num "
        SQL += "               AND SA.Creance_Id = DRC_SubventionAttrib.Creance_Id "
        SQL += "             GROUP BY SA.SubventionAttrib_Num, SA.Creance_Id "
        SQL += "             HAVING SUM(SA.SubventionAttrib_Mnt) <> 0 "
        SQL += "             ) "
        ' The sort puts the preferred row first for each number (highest Constat, then highest
        ' amount), and the loop below keeps only that first row.
        SQL += " ORDER BY SubventionAttrib_Num, SubventionAttrib_Constat DESC, SubventionAttrib_Mnt DESC "

        ' Callers treat Nothing as failure and do not touch the DataSet in that case.
        If Not BDD.ExecuteSelect(SQL, "SubventionMnt", Ds_Subvention) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        ' Keeps the first row of each SubventionAttrib_Num and removes the rest in place. The For
        ' bound is evaluated once from the original row count, and mvt counts removals so that
        ' iRow - mvt points at the current row. Example with numbers 5, 5, 6: iRow 0 keeps the
        ' first 5; iRow 1 removes index 1 and sets mvt to 1; iRow 2 reads index 1, which is now
        ' the 6, and keeps it.
        iCreanceNum = -1
        Dim mvt As Integer = 0
        For iRow As Integer = 0 To Ds_Subvention.Tables(0).Rows.Count - 1
            ' The starting value -1 can never equal a selected number, because the query keeps
            ' only numbers above 4, so the first row is always kept.
            If iCreanceNum <> Ds_Subvention.Tables(0).Rows(iRow - mvt)("SubventionAttrib_Num") Then
                iCreanceNum = Ds_Subvention.Tables(0).Rows(iRow - mvt)("SubventionAttrib_Num")
            Else
                ' Removing the row shifts later rows down one place, which is why mvt is
                ' incremented right after.
                Ds_Subvention.Tables(0).Rows.RemoveAt(iRow - mvt)
                mvt += 1
            End If
        Next

        Return Ds_Subvention

    End Function

    ''' <summary>
    ''' Cette fonction renvoie vrai si l'un des titres de subvention est d'un type de subvention variable
    ''' </summary>
    ''' <param name="_Creance_Id">Id de la créance</param>
    Public Shared Function HasSubventionVariable(ByVal _Creance_Id As Integer, Optional _SubventionVar_Id As Integer = -1) As Boolean

        Dim Ds_Subvention As DataSet
        ' Works on the deduplicated list, so only the preferred row of each subvention number is
        ' tested.
        Ds_Subvention = SelectListeSubventionMnt(_Creance_Id)
        ' A failed query and a créance with no variable subvention both return False, and the
        ' caller cannot tell them apart.
        If Ds_Subvention Is Nothing Then Return False

        For Each row As System.Data.DataRow In Ds_Subvention.Tables("SubventionMnt").Rows
            If Not IsDBNull(row("SubventionVar_Id")) Then
                ' A filter of zero or less, such as the default -1, accepts any non-null
                ' SubventionVar_Id; a positive filter requires that exact id.
                If _SubventionVar_Id > 0 Then
                    If row("SubventionVar_Id") = _SubventionVar_Id Then
                        Return True
                    End If
                Else
                    Return True
                End If
            End If
        Next

        Return False

    End Function


    ''' <summary>
    ''' Cette fonction renvoie vrai si l'un des titres de subvention est d'un type de subvention variable sans excédent
    ''' </summary>
    ''' <param name="_Creance_Id">Id de la créance</param>
    Public Shared Function HasSubventionVariableSansExcedent(ByVal _Creance_Id As Integer, Optional _SubventionVar_Id As Integer = -1) As Boolean

        Dim Ds_Subvention As DataSet
        ' Uses the same row selection and id filter as HasSubventionVariable, and adds a per-row
        ' check of the variable type's SansExcedent flag.
        Ds_Subvention = SelectListeSubventionMnt(_Creance_Id)

        Dim Trouve As Boolean = False
        ' This check comes after the call because SelectListeSubventionMnt returns Nothing when
        ' its query fails.
        If Ds_Subvention Is Nothing Then Return False

        For Each row As System.Data.DataRow In Ds_Subvention.Tables("SubventionMnt").Rows
            If Not IsDBNull(row("SubventionVar_Id")) Then
                If _SubventionVar_Id > 0 Then
                    If row("SubventionVar_Id") = _SubventionVar_Id Then
                        ' Runs one extra query for each matching row until a row returns True, so
                        ' the cost grows with the number of subvention numbers.
                        If IsSubventionVariableSansExcedent(row("SubventionVar_Id")) Then
                            Return True
                        End If
                    End If
                Else
                    If IsSubventionVariableSansExcedent(row("SubventionVar_Id")) Then
                        Return True
                    End If
                End If
            End If
        Next

        Return False

    End Function

    ''' <summary>
    ''' Reads the SubventionVar_SansExcedent flag of one variable subvention type. A missing row
    ''' returns False, and a null flag goes through SiDbNull with RetourDbNull.SqlFalse before the
    ''' Boolean conversion.
    ''' </summary>
    Public Shared Function IsSubventionVariableSansExcedent(ByVal _SubventionVar_Id As Integer) As Boolean

        Dim Ds_Subvention_Sans_Excedent As New DataSet
        Dim SQL As String

        SQL = "  SELECT SubventionVar_SansExcedent "
        SQL += " FROM DRC_SubventionVar "
        SQL += " WHERE SubventionVar_Id = " & _SubventionVar_Id
        ' On a failed query this returns False, the same answer as for a type without the flag.
        If Not BDD.ExecuteSelect(SQL, "SubventionVariableSansExcedent", Ds_Subvention_Sans_Excedent) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Both the table and a row are checked, so an unknown SubventionVar_Id gives False instead
        ' of an index error.
        If (Ds_Subvention_Sans_Excedent.Tables.Count > 0 AndAlso Ds_Subvention_Sans_Excedent.Tables("SubventionVariableSansExcedent").Rows.Count > 0) Then
            Return CType(SiDbNull(Ds_Subvention_Sans_Excedent.Tables("SubventionVariableSansExcedent").Rows(0)("SubventionVar_SansExcedent"), RetourDbNull.SqlFalse), Boolean)
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Counts the subvention numbers of the créance whose variable type has at least one tranche
    ''' with a Bareme_Id and whose summed amount is positive. There is no Num &gt; 4 filter here, so
    ''' any number that meets these conditions counts.
    ''' </summary>
    Public Shared Function GetNbSubventionAttribAvecTranchesVariablesBaseesSurBareme(ByVal _Creance_Id As Integer) As Integer

        Dim Ds_Subvention_Sans_Excedent As New DataSet
        Dim SQL As String

        SQL = "  SELECT Creance_Id, SubventionAttrib_Num, SUM(SubventionAttrib_Mnt) "
        SQL += " FROM DRC_SubventionAttrib "
        SQL += "   INNER JOIN DRC_Subvention ON DRC_Subvention.Subvention_Id = DRC_SubventionAttrib.Subvention_Id "
        SQL += " WHERE Creance_Id = " & _Creance_Id
        SQL += "   AND SubventionVar_Id IS NOT NULL "
        ' A subvention qualifies when its SubventionVar_Id appears in any DRC_SubventionVarTranche
        ' row that has a non-null Bareme_Id.
        SQL += "   AND SubventionVar_Id IN (SELECT DISTINCT SubventionVar_Id FROM DRC_SubventionVarTranche WHERE Bareme_Id IS NOT NULL)"
        SQL += " GROUP BY Creance_Id, SubventionAttrib_Num "
        ' Each remaining group is one row. If number 5 sums to 100 and number 6 sums to 0, the
        ' count is 1.
        SQL += " HAVING SUM(SubventionAttrib_Mnt) > 0 "

        If Not BDD.ExecuteSelect(SQL, "NbSubventionAttribVarABareme", Ds_Subvention_Sans_Excedent) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        ' -1 marks a failed query, so callers can tell it apart from a real count of 0.
        Return Ds_Subvention_Sans_Excedent.Tables("NbSubventionAttribVarABareme").Rows.Count

    End Function


    ''' <summary>
    ''' Total des montants des subvention pour une créance 
    ''' (avant ou après PR, et séparée)
    ''' </summary>
    Public Shared Function GetTotauxMntSubventions(ByVal Creance_Id As Integer, ByRef MntAvRP As Integer, ByRef MntApRP As Integer, ByRef MntSepare As Integer) As Boolean
        ' Returns three amount totals over numbers above 4 through ByRef parameters. These are the
        ' same buckets as the amount part of GetTotauxSubvention.
        Dim ds As New DataSet
        Dim SQL As String

        ' A CASE without ELSE gives NULL for rows outside the bucket, and SUM ignores those NULLs;
        ' when no row matches at all the sum is NULL, which the IIf calls below turn into 0.
        SQL = "  SELECT SUM(CASE WHEN SubventionAttrib_Paiement_Separe = False AND SubventionAttrib_Avant_RP = True  THEN SubventionAttrib_Mnt End) As TotalMntSubventionAvantRP,"
        SQL += "        SUM(CASE WHEN SubventionAttrib_Paiement_Separe = False AND SubventionAttrib_Avant_RP = False THEN SubventionAttrib_Mnt End) As TotalMntSubventionApresRP,"
        ' Any separate-payment row lands here whatever its Avant_RP flag, so the three buckets do
        ' not overlap.
        SQL += "        SUM(CASE WHEN SubventionAttrib_Paiement_Separe = True THEN SubventionAttrib_Mnt End) As TotalMntSubventionSepare"
        SQL += " FROM  DRC_SubventionAttrib"
        SQL = SQL & " WHERE Creance_Id = " & Creance_Id
        SQL += "   AND SubventionAttrib_Num > 4 "

        If Not BDD.ExecuteSelect(SQL, "TotauxMntSubvention", ds) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' An aggregate with no GROUP BY always returns exactly one row, so Rows(0) exists even
        ' when the créance has no attributions.
        MntAvRP = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalMntSubventionAvantRP")), 0, ds.Tables(0).Rows(0).Item("TotalMntSubventionAvantRP"))
        MntApRP = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalMntSubventionApresRP")), 0, ds.Tables(0).Rows(0).Item("TotalMntSubventionApresRP"))
        MntSepare = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalMntSubventionSepare")), 0, ds.Tables(0).Rows(0).Item("TotalMntSubventionSepare"))

        Return True

    End Function

    ''' <summary>
    ''' Total des taux de subvention pour une créance
    ''' </summary>
    Public Shared Function GetTotauxTauxSubventions(ByVal Creance_Id As Integer, ByRef TauxSubvZ As Integer, ByRef TauxSubvA As Integer, ByRef TauxSubvB As Integer, ByRef TauxSubvC As Integer, ByRef TauxSubvD As Integer) As Boolean
        ' Returns the rate total of each number 0 to 4 (Z for 0, A for 1, B for 2, C for 3, D for
        ' 4), leaving out separate-payment rows.
        Dim ds As New DataSet
        Dim SQL As String

        ' Each column sums only its own number. Rows 1 with rates 10 and 5 give
        ' TotalTauxSubventionA = 15, and a number with no row gives NULL.
        SQL = "  SELECT SUM(CASE WHEN SubventionAttrib_Num = 0 AND SubventionAttrib_Paiement_Separe = False THEN SubventionAttrib_Taux End) As TotalTauxSubventionZ,"
        SQL = SQL & vbTab & "       SUM(CASE WHEN SubventionAttrib_Num = 1 AND SubventionAttrib_Paiement_Separe = False THEN SubventionAttrib_Taux End) As TotalTauxSubventionA,"
        SQL = SQL & vbTab & "       SUM(CASE WHEN SubventionAttrib_Num = 2 AND SubventionAttrib_Paiement_Separe = False THEN SubventionAttrib_Taux End) As TotalTauxSubventionB,"
        SQL = SQL & vbTab & "       SUM(CASE WHEN SubventionAttrib_Num = 3 AND SubventionAttrib_Paiement_Separe = False THEN SubventionAttrib_Taux End) As TotalTauxSubventionC,"
        SQL = SQL & vbTab & "       SUM(CASE WHEN SubventionAttrib_Num = 4 AND SubventionAttrib_Paiement_Separe = False THEN SubventionAttrib_Taux End) As TotalTauxSubventionD"
        SQL = SQL & " FROM DRC_SubventionAttrib"
        SQL = SQL & vbTab & "WHERE Creance_Id = " & Creance_Id
        ' Numbers above 4 are amount rows and are left out here.
        SQL += "   AND SubventionAttrib_Num <= 4"

        If Not BDD.ExecuteSelect(SQL, "TotauxTauxSubvention", ds) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' If the result has no row, all five outputs are set to 0.
        If ds.Tables(0).Rows.Count > 0 Then
            TauxSubvZ = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalTauxSubventionZ")), 0, ds.Tables(0).Rows(0).Item("TotalTauxSubventionZ"))
            TauxSubvA = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalTauxSubventionA")), 0, ds.Tables(0).Rows(0).Item("TotalTauxSubventionA"))
            TauxSubvB = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalTauxSubventionB")), 0, ds.Tables(0).Rows(0).Item("TotalTauxSubventionB"))
            TauxSubvC = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalTauxSubventionC")), 0, ds.Tables(0).Rows(0).Item("TotalTauxSubventionC"))
            TauxSubvD = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalTauxSubventionD")), 0, ds.Tables(0).Rows(0).Item("TotalTauxSubventionD"))
        Else
            TauxSubvZ = 0
            TauxSubvA = 0
            TauxSubvB = 0
            TauxSubvC = 0
            TauxSubvD = 0
        End If

        Return True

    End Function


    ''' <summary>
    ''' Computes in a single query the amount totals of GetTotauxMntSubventions and the rate totals
    ''' of GetTotauxTauxSubventions.
    ''' </summary>
    Public Shared Function GetTotauxSubvention(ByVal Creance_Id As Integer, ByRef mntSubvAvRP As Integer, ByRef mntSubvApRP As Integer, ByRef mntSubvSepare As Integer,
                                                                             ByRef txSubvZ As Integer, ByRef txSubvA As Integer, ByRef txSubvB As Integer, ByRef txSubvC As Integer, ByRef txSubvD As Integer) As Boolean
        Dim ds As New DataSet
        Dim SQL As String

        ' Each CASE has its own Num condition, so the WHERE clause needs only the créance.
        ' COALESCE turns empty sums into 0, which lets the values be assigned below without DBNull
        ' checks.
        SQL = "  SELECT COALESCE(SUM(CASE WHEN SubventionAttrib_Num > 4 AND SubventionAttrib_Paiement_Separe = False AND SubventionAttrib_Avant_RP = True  THEN SubventionAttrib_Mnt End), 0) As TotalMntSubventionAvantRP,"
        SQL += "        COALESCE(SUM(CASE WHEN SubventionAttrib_Num > 4 AND SubventionAttrib_Paiement_Separe = False AND SubventionAttrib_Avant_RP = False THEN SubventionAttrib_Mnt End), 0) As TotalMntSubventionApresRP,"
        SQL += "        COALESCE(SUM(CASE WHEN SubventionAttrib_Num > 4 AND SubventionAttrib_Paiement_Separe = True THEN SubventionAttrib_Mnt End), 0) As TotalMntSubventionSepare,"
        SQL += "        COALESCE(SUM(CASE WHEN SubventionAttrib_Num = 0 AND SubventionAttrib_Paiement_Separe = False THEN SubventionAttrib_Taux End), 0) As TotalTauxSubventionZ,"
        SQL += "        COALESCE(SUM(CASE WHEN SubventionAttrib_Num = 1 AND SubventionAttrib_Paiement_Separe = False THEN SubventionAttrib_Taux End), 0) As TotalTauxSubventionA,"
        SQL += "        COALESCE(SUM(CASE WHEN SubventionAttrib_Num = 2 AND SubventionAttrib_Paiement_Separe = False THEN SubventionAttrib_Taux End), 0) As TotalTauxSubventionB,"
        SQL += "        COALESCE(SUM(CASE WHEN SubventionAttrib_Num = 3 AND SubventionAttrib_Paiement_Separe = False THEN SubventionAttrib_Taux End), 0) As TotalTauxSubventionC,"
        SQL += "        COALESCE(SUM(CASE WHEN SubventionAttrib_Num = 4 AND SubventionAttrib_Paiement_Separe = False THEN SubventionAttrib_Taux End), 0) As TotalTauxSubventionD"
        SQL += " FROM  DRC_SubventionAttrib"
        SQL = SQL & " WHERE Creance_Id = " & Creance_Id

        If Not BDD.ExecuteSelect(SQL, "TotauxSubvention", ds) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' If the result has no row, all eight outputs are set to 0.
        If (ds.Tables("TotauxSubvention").Rows.Count > 0) Then
            Dim drTotauxSubvention As DataRow = ds.Tables("TotauxSubvention").Rows(0)

            mntSubvAvRP = drTotauxSubvention("TotalMntSubventionAvantRP")
            mntSubvApRP = drTotauxSubvention("TotalMntSubventionApresRP")
            mntSubvSepare = drTotauxSubvention("TotalMntSubventionSepare")
            txSubvZ = drTotauxSubvention("TotalTauxSubventionZ")
            txSubvA = drTotauxSubvention("TotalTauxSubventionA")
            txSubvB = drTotauxSubvention("TotalTauxSubventionB")
            txSubvC = drTotauxSubvention("TotalTauxSubventionC")
            txSubvD = drTotauxSubvention("TotalTauxSubventionD")
        Else
            mntSubvAvRP = 0
            mntSubvApRP = 0
            mntSubvSepare = 0
            txSubvZ = 0
            txSubvA = 0
            txSubvB = 0
            txSubvC = 0
            txSubvD = 0
        End If

        Return True
    End Function

    ''' <summary>
    ''' Total des montant des subventions pour une créance 
    ''' par type d'avance
    ''' (avant ou après PR, et séparée)
    ''' </summary>
    ''' <param name="dtMntSubv">Le dataset contenant ces totaux</param>
    Public Shared Function GetTotauxMntSubventionsParTypeAvance(ByVal Creance_Id As Integer, ByRef dtMntSubv As DataSet) As Boolean

        ' The ByRef DataSet is replaced before the query runs, so on a False return the caller
        ' holds a new DataSet and no longer has the one it passed in.
        dtMntSubv = New DataSet
        Dim SQL As String

        SQL = "  SELECT DRC_Source.TypeAvance_Id,"
        ' With ELSE 0 an empty bucket sums to 0 rather than NULL, so each returned row has numeric
        ' values in all three columns.
        SQL += "   SUM(CASE WHEN SubventionAttrib_Paiement_Separe = False AND SubventionAttrib_Avant_RP = True  THEN SubventionAttrib_Mnt ELSE 0 END) As MntSubvParTypeAvanceAvRP,"
        SQL += "   SUM(CASE WHEN SubventionAttrib_Paiement_Separe = False AND SubventionAttrib_Avant_RP = False THEN SubventionAttrib_Mnt ELSE 0 END) As MntSubvParTypeAvanceApRP,"
        SQL += "   SUM(CASE WHEN SubventionAttrib_Paiement_Separe = True  THEN SubventionAttrib_Mnt ELSE 0 END) As MntSubvParTypeAvanceSepare"
        SQL += " FROM DRC_SubventionAttrib"
        SQL += "   INNER JOIN DRC_Subvention ON DRC_Subvention.Subvention_Id = DRC_SubventionAttrib.Subvention_Id"
        SQL += "   INNER JOIN DRC_Source ON DRC_Source.Source_Id = DRC_Subvention.Source_Id"
        SQL += "   INNER JOIN DRC_TypeAvance ON DRC_TypeAvance.TypeAvance_Id = DRC_Source.TypeAvance_Id"
        SQL += " WHERE Creance_Id = " & Creance_Id
        SQL += "   AND SubventionAttrib_Num > 4"
        ' TypeAvance_Num is grouped so that the ORDER BY below may use it; the DRC_TypeAvance join
        ' exists only to supply that column.
        SQL += " GROUP BY DRC_Source.TypeAvance_Id, DRC_TypeAvance.TypeAvance_Num"
        'Exclusion des lignes de totaux vides
        SQL += "   HAVING SUM(SubventionAttrib_Mnt) <> 0"

        ' Rows come out in advance-type order. The HAVING above tests the sum of all amounts, so a
        ' type with +100 before RP and -100 after RP is dropped.
        SQL += " ORDER BY DRC_TypeAvance.TypeAvance_Num"

        If Not BDD.ExecuteSelect(SQL, "TotauxMntSubventionsParTypeAvance", dtMntSubv) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Type d'avance des taux de subvention pour une créance
    ''' </summary>
    Public Shared Function GetTypeAvanceTauxSubventions(ByVal Creance_Id As Integer, ByRef TA_SubvZ As Integer, ByRef TA_SubvA As Integer, ByRef TA_SubvB As Integer, ByRef TA_SubvC As Integer, ByRef TA_SubvD As Integer) As Boolean

        ' Gives, for each rate number 0 to 4, the TypeAvance_Id of a source that carries a nonzero
        ' rate sum for it. Unlike GetTotauxTauxSubventions, separate-payment rows are not
        ' excluded.
        Dim ds As New DataSet
        Dim SQL As String

        ' Grouping by number and advance type yields one row for each pair, and HAVING drops pairs
        ' whose rates sum to zero.
        SQL = "  SELECT SubventionAttrib_Num, TypeAvance_Id, SUM(SubventionAttrib_Taux) As TotalTauxSubvention "
        SQL += " FROM DRC_SubventionAttrib"
        SQL += "   INNER JOIN DRC_Subvention ON DRC_SubventionAttrib.Subvention_Id = DRC_Subvention.Subvention_Id "
        SQL += "   INNER JOIN DRC_Source ON DRC_Source.Source_Id = DRC_Subvention.Source_Id "
        SQL += vbTab & "WHERE Creance_Id = " & Creance_Id
        SQL += "   AND SubventionAttrib_Num <= 4"
        SQL += " GROUP BY SubventionAttrib_Num, TypeAvance_Id "
        SQL += "   HAVING SUM(SubventionAttrib_Taux) <> 0 "

        If Not BDD.ExecuteSelect(SQL, "TotauxTauxSubvention", ds) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' The slots are reset first, so a number with no nonzero rate returns 0.
        TA_SubvZ = 0 : TA_SubvA = 0 : TA_SubvB = 0 : TA_SubvC = 0 : TA_SubvD = 0
        ' If several advance types share a number, each row overwrites the slot and the last row
        ' read wins; the query has no ORDER BY, so which row comes last is not fixed.
        For Each line As DataRow In ds.Tables(0).Rows
            Select Case line.Item("SubventionAttrib_Num")
                Case 0 : TA_SubvZ = line.Item("TypeAvance_Id")
                Case 1 : TA_SubvA = line.Item("TypeAvance_Id")
                Case 2 : TA_SubvB = line.Item("TypeAvance_Id")
                Case 3 : TA_SubvC = line.Item("TypeAvance_Id")
                Case 4 : TA_SubvD = line.Item("TypeAvance_Id")
            End Select
        Next

        Return True

    End Function

    ''' <summary>
    ''' Source des taux de subvention pour une créance
    ''' </summary>
    Public Shared Function GetSourceTauxSubventions(ByVal Creance_Id As Integer, ByRef Src_SubvZ As Integer, ByRef Src_SubvA As Integer, ByRef Src_SubvB As Integer, ByRef Src_SubvC As Integer, ByRef Src_SubvD As Integer) As Boolean

        ' Works like GetTypeAvanceTauxSubventions, but returns the Source_Id of each rate number
        ' and needs no join to DRC_Source.
        Dim ds As New DataSet
        Dim SQL As String

        ' Each number and source pair with a nonzero rate sum gives one row, and separate-payment
        ' rows are included.
        SQL = "  SELECT SubventionAttrib_Num, Source_Id, SUM(SubventionAttrib_Taux) As TotalTauxSubvention "
        SQL += " FROM DRC_SubventionAttrib"
        SQL += "   INNER JOIN DRC_Subvention ON DRC_SubventionAttrib.Subvention_Id = DRC_Subvention.Subvention_Id "
        SQL += vbTab & "WHERE Creance_Id = " & Creance_Id
        SQL += "   AND SubventionAttrib_Num <= 4"
        SQL += " GROUP BY SubventionAttrib_Num, Source_Id "
        SQL += "   HAVING SUM(SubventionAttrib_Taux) <> 0 "

        If Not BDD.ExecuteSelect(SQL, "TotauxTauxSubvention", ds) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' Numbers without a row stay at 0. When several sources share a number, the last row read
        ' wins, in unspecified order.
        Src_SubvZ = 0 : Src_SubvA = 0 : Src_SubvB = 0 : Src_SubvC = 0 : Src_SubvD = 0
        For Each line As DataRow In ds.Tables(0).Rows
            Select Case line.Item("SubventionAttrib_Num")
                Case 0 : Src_SubvZ = line.Item("Source_Id")
                Case 1 : Src_SubvA = line.Item("Source_Id")
                Case 2 : Src_SubvB = line.Item("Source_Id")
                Case 3 : Src_SubvC = line.Item("Source_Id")
                Case 4 : Src_SubvD = line.Item("Source_Id")
            End Select
        Next

        Return True

    End Function

#End Region

End Class
