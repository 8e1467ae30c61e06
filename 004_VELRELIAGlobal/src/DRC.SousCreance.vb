' Shared functions of the DRC class that read and change sub-claims (DRC_SousCreance), their
' obtained refunds (DRC_RO), variable discount rates and bursary totals, using SQL strings built
' by concatenation and run through BDD. Every failed BDD call in this code shows BDD.ErrorMessage
' in a message box and returns a failure value: Nothing, -1 or False. Rows with the same
' SousCreance_Num and Creance_Id form a group whose SousCreance_Nb_Jour values add up, and the
' list and refund-total queries skip a group whose sum is zero. AnnulationSousCreance brings a
' group's sum to zero by deleting an unconfirmed row with SuppressionSousCreance or by adding a
' negative row with CreationSousCreance. RecopieAnciennesRO moves refunds onto a new sub-claim as
' offsetting negative and positive pairs.
Imports System.Windows.Forms
Imports Database
Imports VELRELIA.Conversion

' Regroupe les fonctions de gestion des "Droits Constates"
Partial Public Class DRC


#Region "Sous-Créance"


#Region "Insert"


#Region "Fonctions de Selection dans la BDD"


#Region "Structure de Données"


#Region "TSC_Forfait"

    ''' <summary>
    ''' Selects the flat rates matching the period, category, establishment and regime, joined to
    ''' their regime and period rows, and passes them with Bareme_Id to
    ''' GarderPremierForfaitSelonBareme; the SQL itself never filters on Bareme_Id. Returns Nothing
    ''' if the query fails.
    ''' </summary>
    Public Shared Function SelectForfaitSelonInfosFoyer(ByVal Periode_Id As Integer, ByVal Categorie_Id As String, ByVal Etab_Id As Integer, ByVal Regime_Id As Integer, ByVal Bareme_Id As Integer) As DataSet
        Dim sSQL As String = ""
        Dim ds As New DataSet

        sSQL = "  SELECT * "
        sSQL += " FROM DRC_Forfait "
        sSQL += "   INNER JOIN TSF_Regime ON DRC_Forfait.Regime_Id = TSF_Regime.Regime_Id "
        sSQL += "   INNER JOIN TSC_Periode ON DRC_Forfait.Periode_Id = TSC_Periode.Periode_Id "
        sSQL += " WHERE DRC_Forfait.Periode_Id = " & Periode_Id & " "
        ' Categorie_Id is the only string key, so it goes through ToTxtBDD; the integer keys are
        ' concatenated as they are.
        sSQL += "   AND DRC_Forfait.Categorie_Id = " & ToTxtBDD(Categorie_Id) & " "
        sSQL += "   AND DRC_Forfait.Etab_Id = " & Etab_Id & " "
        sSQL += "   AND DRC_Forfait.Regime_Id = " & Regime_Id & " "
        ' The rows reach GarderPremierForfaitSelonBareme ordered from the smallest
        ' Forfait_Mnt_Forfait to the largest.
        sSQL += " ORDER BY Forfait_Mnt_Forfait ASC "

        If Not BDD.ExecuteSelect(sSQL, "Forfait", ds) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        Return GarderPremierForfaitSelonBareme(ds, Bareme_Id)
    End Function


    ''' <summary>
    ''' Same result as the overload above, but the four keys come from the existing flat rate
    ''' Forfait_Id: every flat rate sharing its period, category, establishment and regime is
    ''' returned, including that one.
    ''' </summary>
    Public Shared Function SelectForfaitSelonInfosFoyer(ByVal Forfait_Id As Integer, ByVal Bareme_Id As Integer) As DataSet
        Dim sSQL As String = ""
        Dim ds As New DataSet

        ' Récupérer tous les forfaits de la période / catégorie / établissement /régime
        ' puis trier les résultats ascendant sur le montant du forfait
        sSQL = "  SELECT * "
        sSQL += " FROM DRC_Forfait "
        sSQL += "   INNER JOIN TSF_Regime ON DRC_Forfait.Regime_Id = TSF_Regime.Regime_Id "
        sSQL += "   INNER JOIN TSC_Periode ON DRC_Forfait.Periode_Id = TSC_Periode.Periode_Id "
        ' Row-value comparison: all four columns must match one tuple from the subquery at once,
        ' so the database must support tuple IN.
        sSQL += " WHERE (DRC_Forfait.Periode_Id, DRC_Forfait.Categorie_Id, DRC_Forfait.Etab_Id, DRC_Forfait.Regime_Id) "
        sSQL += "    IN (SELECT Periode_Id, Categorie_Id, Etab_Id, Regime_Id FROM DRC_Forfait WHERE Forfait_Id = " & Forfait_Id & ") "
        sSQL += " ORDER BY Forfait_Mnt_Forfait ASC "

        If Not BDD.ExecuteSelect(sSQL, "Forfait", ds) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        Return GarderPremierForfaitSelonBareme(ds, Bareme_Id)
    End Function

#End Region


#Region "DRC_SousCreance"

    ''' <summary>
    ''' Lists the sub-claims of a claim with their flat rate, keeping one row per SousCreance_Num
    ''' whose group has not been cancelled to zero days. For example, a group with +10 confirmed and
    ''' -10 unconfirmed sums to 0 and disappears, while a group with +10 confirmed, -10 and +10
    ''' unconfirmed sums to 10 and keeps one of its two rows of 10 days.
    ''' </summary>
    Public Shared Function SelectListeSousCreance(ByVal Creance_Id As Integer, ByVal bInclureSousCreancePrincipale As Boolean) As DataSet
        Dim sSQL As String = ""
        Dim ds As New DataSet
        Dim SSC_Num_Precedent As Integer
        Dim i As Integer

        sSQL = "SELECT * "
        sSQL += "FROM DRC_SousCreance "
        sSQL += "	INNER JOIN DRC_Forfait ON DRC_Forfait.Forfait_Id = DRC_SousCreance.Forfait_Id "
        sSQL += "WHERE DRC_SousCreance.Creance_Id = " & Creance_Id & " "
        ' SousCreance_Num 1 is the principal sub-claim, so excluding it means keeping numbers
        ' above 1.
        If Not bInclureSousCreancePrincipale Then
            sSQL += "	AND DRC_SousCreance.SousCreance_Num > 1 "
        End If
        ' Correlated subquery: a row is kept only when its own day count equals the sum of its
        ' group. When the sum is zero, HAVING removes the group, the subquery returns nothing and
        ' the comparison fails, so the group is dropped.
        sSQL += "	AND DRC_SousCreance.SousCreance_Nb_Jour = ( "
        sSQL += "		SELECT SUM(SSC.SousCreance_Nb_Jour) As NbJourFinal "
        sSQL += "		FROM DRC_SousCreance AS SSC "
        sSQL += "		WHERE SSC.SousCreance_Num = DRC_SousCreance.SousCreance_Num "
        sSQL += "         AND SSC.Creance_Id = DRC_SousCreance.Creance_Id "
        sSQL += "		GROUP BY SSC.SousCreance_Num, SSC.Creance_Id "
        sSQL += "		HAVING SUM(SSC.SousCreance_Nb_Jour) <> 0 "
        sSQL += "		) "
        ' Sorting on SousCreance_Num first makes the rows of one number adjacent, which the
        ' duplicate-removal loop below relies on.
        sSQL += "ORDER BY SousCreance_Num, SousCreance_Constat DESC, SousCreance_Nb_Jour DESC "

        If Not BDD.ExecuteSelect(sSQL, "SousCreance", ds) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        ' -1 is a starting value, so the last row always begins a new number.
        SSC_Num_Precedent = -1
        ' Walks backwards and, when row i has the same number as row i+1, removes row i+1.
        ' Removing only above the current index keeps the indices still to visit valid, and the
        ' first row of each number in sort order survives. Trace with three rows of number 3: i=2
        ' records 3, i=1 removes row 2, i=0 removes row 1, leaving row 0.
        For i = ds.Tables(0).Rows.Count - 1 To 0 Step -1
            If SSC_Num_Precedent <> ds.Tables(0).Rows(i).Item("SousCreance_Num") Then
                SSC_Num_Precedent = ds.Tables(0).Rows(i).Item("SousCreance_Num")
            Else
                ds.Tables(0).Rows.RemoveAt(i + 1)
            End If
        Next i

        Return ds
    End Function

#End Region

#End Region


#End Region


#Region "Fonctions Métier"


    ''' <summary>
    ''' Cette fonction renvoie le nombre de sous-créances dont le forfait est basé sur le barème externe
    ''' </summary>
    Public Shared Function GetNbSousCreanceAvecForfaitBaseSurBareme(ByVal Creance_Id As Integer) As Integer
        ' Counts use the deduplicated list including the principal, so each group that has not
        ' been cancelled counts at most once.
        Dim ds As DataSet
        Dim dr As DataRow
        Dim Nb As Integer

        ' When the setting is off, returns 0 without querying the database.
        If Config_bUseForfaitBareme = False Then
            Return 0
        End If

        ds = SelectListeSousCreance(Creance_Id, True)
        If ds Is Nothing Then
            ' -1 tells the caller that the list query failed, which is not the same as a count of
            ' zero.
            Return -1
        End If

        Nb = 0
        For Each dr In ds.Tables(0).Rows
            ' Forfait_Avec_Bareme is read as a Boolean from the flat-rate columns joined in
            ' SelectListeSousCreance.
            If dr.Item("Forfait_Avec_Bareme") Then
                Nb += 1
            End If
        Next

        Return Nb
    End Function


#End Region


#Region "Update"

#End Region


#End Region


#End Region


#Region "Remboursement Obtenus"


#Region "Totaux"

    ''' <summary>
    ''' Total of RO_Mnt_Ro over all refunds of the claim's sub-claims, leaving out refunds whose
    ''' SousCreance_Num group has a day total of zero. Returns -1 if the query fails.
    ''' </summary>
    Public Shared Function GetTotalRO(ByVal Creance_Id As Integer) As Integer
        Dim sSQL As String = ""
        Dim ds As New DataSet

        sSQL = "  SELECT SUM(RO_Mnt_Ro) AS TotalRO "
        sSQL += " FROM DRC_RO "
        sSQL += "   INNER JOIN DRC_SousCreance ON DRC_SousCreance.SousCreance_Id = DRC_RO.SousCreance_Id "
        sSQL += " WHERE DRC_SousCreance.Creance_Id = " & Creance_Id
        ' This subquery applies the same zero-sum rule as SelectListeSousCreance, so refunds
        ' attached to a cancelled group are not counted.
        sSQL += "   AND ( SELECT SUM(SSC.SousCreance_Nb_Jour) "
        sSQL += "         FROM DRC_SousCreance AS SSC "
        sSQL += "         WHERE SSC.Creance_Id = " & Creance_Id
        sSQL += "           AND SSC.SousCreance_Num = DRC_SousCreance.SousCreance_Num "
        sSQL += "       ) <> 0 "

        If Not BDD.ExecuteSelect(sSQL, "TotalRO", ds) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        ' SUM over no rows gives NULL, which is returned as 0.
        Return IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalRO")), 0, ds.Tables(0).Rows(0).Item("TotalRO"))
    End Function

#End Region


#Region "Insert"


#Region "Créations"


    ''' <summary>
    ''' CréationDRC_RO --- Créer une ligne dans la table DRC_RO
    ''' </summary>
    ''' <param name="SSC_Id">Id de la sous-créance</param>
    ''' <param name="Nb_Jour">Nombre de jours du remboursement obtenu</param>
    ''' <param name="Montant">Montant du remboursement obtenu</param>
    ''' <param name="Motif">Motif du remboursement obtenu</param>
    ''' <returns>Variable Integer ... 
    ''' Valeur de retour :
    ''' - Id de l'enregistrement créé ... Création réussie
    ''' - -1 ... Erreur ou pas de création</returns>
    Public Shared Function CreationRO(ByVal SSC_Id As Integer, ByVal Nb_Jour As Double, ByVal Montant As Integer, ByVal Motif As String, ByVal RO_Num As Integer) As Integer
        ' Creates one refund row and returns its id, or -1. The id is reserved with NextId before
        ' the insert, so if the insert fails the reserved id is lost and -1 is returned.
        Dim sSQL As String
        Dim ds As DataSet
        Dim RO_Id As Integer

        sSQL = "SELECT NextId('DRC_RO') "
        ds = New DataSet
        RO_Id = -1
        If Not BDD.ExecuteSelect(sSQL, "ROId", ds, False) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return RO_Id
        End If
        ' The first column of the single row returned by NextId is taken as the new RO_Id.
        RO_Id = ds.Tables("ROId").Rows(0).Item(0)

        ' S'il n'y a pas RO_Num fournie, c'est qu'il faut explorer les RO existant et 
        ' rajouter le suivant à la dernière créance
        If RO_Num = 0 Then
            sSQL = "  SELECT MAX(RO_Num) AS RO_Num "
            sSQL += " FROM DRC_RO "
            sSQL += "   INNER JOIN DRC_SousCreance ON DRC_SousCreance.SousCreance_Id = DRC_RO.SousCreance_Id "
            ' The subquery finds the Creance_Id of the given sub-claim, so refunds from every
            ' sub-claim of that claim are counted.
            sSQL += " WHERE Creance_Id = (SELECT SSC.Creance_Id FROM DRC_SousCreance AS SSC WHERE SSC.SousCreance_Id = " & SSC_Id & ")"
            If Not BDD.ExecuteSelect(sSQL, "RoNum", ds, False) Then
                msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return RO_Id
            End If
            ' MAX over no rows returns one row holding NULL, hence the IsDBNull test in addition
            ' to the row count.
            If ds.Tables("RoNum").Rows.Count > 0 AndAlso Not IsDBNull(ds.Tables("RoNum").Rows(0).Item("RO_Num")) Then
                RO_Num = ds.Tables("RoNum").Rows(0).Item("RO_Num") + 1
            Else
                RO_Num = 1
            End If
        End If

        sSQL = "INSERT INTO DRC_RO ("
        sSQL += "RO_Id, "
        sSQL += "SousCreance_Id, "
        sSQL += "RO_Mnt_Ro, "
        sSQL += "RO_Motif_Ro, "
        sSQL += "RO_Jour, "
        sSQL += "RO_Constat, "
        sSQL += "RO_Num "
        sSQL += ") "
        sSQL += "VALUES ("
        sSQL += RO_Id & ", "
        sSQL += SSC_Id & ", "
        sSQL += Montant & ", "
        sSQL += ToTxtBDD(Motif) & ", "
        ' Nb_Jour is a Double, so it is written with ToRealBDD rather than plain concatenation.
        sSQL += ToRealBDD(Nb_Jour) & ", "
        ' RO_Constat is always inserted as Null.
        sSQL += "Null, "
        sSQL += RO_Num & ")"

        If Not BDD.ExecuteInsert(sSQL, False) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            RO_Id = -1
        End If

        Return RO_Id

    End Function


#End Region


#End Region

#End Region


#Region "Suppressions"


#Region "DRC_SousCreance"

    ''' <summary>
    ''' AnnulationSousCreance --- Annule la sous-créance en créant une annulation (ou suppression de créance) si besoin est
    ''' </summary>
    ''' <param name="SSC_Id">L'Id de la sous-créance</param>
    ''' <returns>Variable Boolean ... 
    ''' Valeur de retour :
    ''' - True ... Annulation réussie
    ''' - False ... Erreur ou pas d'annulation</returns>
    Public Shared Function AnnulationSousCreance(ByVal SSC_Id As Integer) As Boolean
        ' Cancels one sub-claim. A row with no constat is simply deleted. A row with a constat is
        ' kept and offset: one unconfirmed positive row of its group is deleted if present, then a
        ' negative row is added unless one already exists. Example: a confirmed +10-day row gets a
        ' -10-day row with the same number, so the group sums to 0 and the list and refund totals
        ' skip it.
        Dim sSQL As String
        Dim ds As DataSet
        Dim dr As DataRow

        ds = New DataSet
        sSQL = "  SELECT * "
        sSQL += " FROM DRC_SousCreance "
        sSQL += " WHERE SousCreance_Id = " & SSC_Id
        If Not BDD.ExecuteSelect(sSQL, "SSC", ds, False) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        ' If no sub-claim has this id, nothing is done and True is returned.
        If ds.Tables("SSC").Rows.Count > 0 Then
            dr = ds.Tables("SSC").Rows(0)

            ' Only sub-claims with a positive day count can be cancelled. A zero or negative row
            ' shows an error and returns False.
            If dr("souscreance_nb_jour") <= 0 Then
                msgBox.Show("Erreur dans AnnulationSousCreance pour le ssc_id " & SSC_Id, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            If IsDBNull(dr("SousCreance_Constat")) Then
                ' SuppressionSousCreance also deletes the row's refunds.
                If Not SuppressionSousCreance(SSC_Id) Then
                    Return False
                End If
            Else
                ' La première est celle avec le même numéro de sous-créance, sans constat, et de durée positive (limite à 1)
                sSQL = "  SELECT * "
                sSQL += " FROM DRC_SousCreance"
                sSQL += " WHERE SousCreance_Num = " & dr("SousCreance_Num")
                sSQL += " AND Creance_Id = " & dr("Creance_Id")
                sSQL += " AND SousCreance_Constat Is Null"
                sSQL += " AND SousCreance_Nb_Jour > 0"
                ' The same DataSet is reused; each query adds its own named table, so earlier
                ' results stay readable.
                If Not BDD.ExecuteSelect(sSQL, "SSC_positif", ds, False) Then
                    msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                If ds.Tables("SSC_positif").Rows.Count > 0 Then
                    ' On supprime la sous-créance, ainsi que les RO qui lui sont rataché
                    If Not SuppressionSousCreance(ds.Tables("SSC_positif").Rows(0)("SousCreance_Id")) Then
                        Return False
                    End If
                End If

                ' Dans tous les cas, il faut créer une sous-créance négative pour annuler l'actuelle
                ' Chercher une première sous-créance NEGATIVE pour faire le total éventuellement
                ' La première est celle avec le même numéro de sous-créance, sans constat, et de durée négative (limite à 1)
                sSQL = "  SELECT * "
                sSQL += " FROM DRC_SousCreance"
                sSQL += " WHERE SousCreance_Num = " & dr("SousCreance_Num")
                sSQL += " AND Creance_Id = " & dr("Creance_Id")
                sSQL += " AND SousCreance_Constat Is Null"
                sSQL += " AND SousCreance_Nb_Jour < 0"
                If Not BDD.ExecuteSelect(sSQL, "SSC_negatif", ds, False) Then
                    msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                ' If an unconfirmed negative row already exists for this number, no second one is
                ' created, so calling this again does not add another offset.
                If ds.Tables("SSC_negatif").Rows.Count = 0 Then
                    ' The negative row copies the original's claim, flat rate, hosting mode,
                    ' category, division, regime label and number, and negates its day count.
                    If CreationSousCreance(dr("Creance_Id"), dr("Forfait_Id"), dr("Hote_Mode"),
                    dr("Categorie_Id"), dr("Division_Divcod"), dr("Regime_Lib"), -dr("SousCreance_Nb_Jour"), dr("SousCreance_Num")) = -1 Then
                        Return False
                    End If
                End If
            End If
        End If
        Return True

    End Function

    ''' <summary>
    ''' Deletes a sub-claim and its refunds. Refunds go first because they reference the sub-claim
    ''' by SousCreance_Id. Returns False as soon as a delete fails.
    ''' </summary>
    Public Shared Function SuppressionSousCreance(ByVal SSC_Id As Integer) As Boolean
        Dim sSQL As String

        sSQL = "  DELETE FROM DRC_RO"
        sSQL += " WHERE SousCreance_Id = " & SSC_Id
        If Not BDD.ExecuteDelete(sSQL, False) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        sSQL = "  DELETE FROM DRC_SousCreance"
        sSQL += " WHERE SousCreance_Id = " & SSC_Id
        If Not BDD.ExecuteDelete(sSQL, False) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

#End Region

#End Region


#Region "Remboursement Obtenus"


#Region "Delete"


#Region "DRC_RO"
    ''' <summary>
    ''' Deletes a single refund by id. Returns False if the delete fails.
    ''' </summary>
    Public Shared Function SuppressionRO(ByVal RO_Id As Integer) As Boolean
        Dim sSQL As String

        sSQL = "  DELETE FROM DRC_RO "
        sSQL += " WHERE RO_Id = " & RO_Id
        If Not BDD.ExecuteDelete(sSQL, False) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Fonction appelée lors d'une nouvelle sous-créance en cas de départ ou changement de composante pour re-créer les RO
    ''' </summary>
    Public Shared Function RecopieAnciennesRO(ByVal old_SSC_Id As Integer, ByVal new_SSC_Id As Integer) As Boolean
        ' For each positive refund of the old sub-claim, inserts two refunds on the new sub-claim:
        ' one with the amount and days negated, and one identical to the original. Each pair
        ' therefore nets to zero, for example -50/-3 days and +50/+3 days. The motif and RO_Num
        ' are kept, and RO_Constat is Null. Stops and returns False at the first failed insert.
        Dim sSQL As String
        Dim ds As DataSet
        Dim drRO As DataRow

        sSQL = "SELECT * "
        sSQL += "FROM DRC_RO "
        sSQL += "WHERE SousCreance_Id = " & old_SSC_Id & " "
        ' Only positive amounts are read, so negative copies made by an earlier call are not
        ' copied again.
        sSQL += "AND RO_Mnt_Ro > 0 "
        ds = New DataSet
        If Not BDD.ExecuteSelect(sSQL, "RO", ds, False) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        For Each drRO In ds.Tables("RO").Rows
            ' Créer le RO de montant négatif et de jour négatif
            sSQL = "INSERT INTO DRC_RO ("
            sSQL += "RO_Id, "
            sSQL += "SousCreance_Id, "
            sSQL += "RO_Mnt_Ro, "
            sSQL += "RO_motif_Ro, "
            sSQL += "RO_Jour, "
            sSQL += "RO_Constat, "
            sSQL += "RO_Num "
            sSQL += ") "
            sSQL += "VALUES ("
            ' The id is taken with NextId inside the INSERT itself, so no separate select is
            ' needed, unlike in CreationRO.
            sSQL += "NextId('DRC_RO'), "
            sSQL += new_SSC_Id & ", "
            sSQL += -drRO.Item("RO_Mnt_Ro") & ", "
            sSQL += ToTxtBDD(drRO.Item("RO_Motif_Ro")) & ", "
            sSQL += ToRealBDD(-drRO.Item("RO_Jour")) & ", "
            sSQL += "Null, "
            sSQL += drRO.Item("RO_Num") & ")"
            If Not BDD.ExecuteInsert(sSQL, False) Then
                msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            ' Et le RO positif
            sSQL = "INSERT INTO DRC_RO ("
            sSQL += "RO_Id, "
            sSQL += "SousCreance_Id, "
            sSQL += "RO_Mnt_Ro, "
            sSQL += "RO_motif_Ro, "
            sSQL += "RO_Jour, "
            sSQL += "RO_Constat, "
            sSQL += "RO_Num "
            sSQL += ") "
            sSQL += "VALUES ("
            sSQL += "NextId('DRC_RO'), "
            sSQL += new_SSC_Id & ", "
            sSQL += drRO.Item("RO_Mnt_Ro") & ", "
            sSQL += ToTxtBDD(drRO.Item("RO_Motif_Ro")) & ", "
            sSQL += ToRealBDD(drRO.Item("RO_Jour")) & ", "
            sSQL += "Null, "
            sSQL += drRO.Item("RO_Num") & ")"
            If Not BDD.ExecuteInsert(sSQL, False) Then
                msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        Next
        Return True
    End Function
#End Region

#End Region

#End Region


#Region "Remises variables et bourses"

    ''' <summary>
    ''' Sum of RMVar_Taux for one claim and one variable discount number. Returns 0 when no row
    ''' matches (SUM gives NULL) and -1 if the query fails.
    ''' </summary>
    Public Shared Function GetTotalTauxRemiseVariable(ByVal Creance_Id As Integer, ByVal RMVar_Num As Integer) As Integer
        Dim sSQL As String = ""
        Dim ds As New DataSet

        sSQL = " SELECT SUM(RMVar_Taux) As TotalTauxRemiseVariable"
        sSQL += " FROM DRC_RMVar"
        sSQL += " WHERE Creance_Id = " & Creance_Id
        sSQL += "   AND RMVar_Num = " & RMVar_Num

        If Not BDD.ExecuteSelect(sSQL, "TotalTauxRemiseVariable", ds) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
        End If

        Return IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalTauxRemiseVariable")), 0, ds.Tables(0).Rows(0).Item("TotalTauxRemiseVariable"))
    End Function


    ''' <summary>
    ''' Fills three bursary totals for a claim from a single query and returns True, or returns
    ''' False if the query fails, leaving the ByRef values unchanged. Separe includes every
    ''' separately paid bursary, whatever its BourseAttrib_Avant_RP value.
    ''' </summary>
    Public Shared Function GetTotauxBourse(ByVal Creance_Id As Integer, ByRef AvRP As Integer, ByRef ApRP As Integer, ByRef Separe As Integer) As Boolean
        Dim sSQL As String = ""
        Dim ds As New DataSet

        ' Each CASE has no ELSE, so rows that do not match yield NULL, which SUM ignores. A
        ' category with no matching row gives NULL, which becomes 0 below.
        sSQL = "  SELECT SUM(CASE WHEN BourseAttrib_Paiement_Separe = False AND BourseAttrib_Avant_RP = True  THEN BourseAttrib_Mnt_Bourse_Eleve End) As TotalBourseAvantRP,"
        sSQL += "        SUM(CASE WHEN BourseAttrib_Paiement_Separe = False AND BourseAttrib_Avant_RP = False THEN BourseAttrib_Mnt_Bourse_Eleve End) As TotalBourseApresRP,"
        sSQL += "        SUM(CASE WHEN BourseAttrib_Paiement_Separe = True THEN BourseAttrib_Mnt_Bourse_Eleve End) As TotalBourseSepare"
        sSQL += " FROM  DRC_BourseAttrib"
        sSQL += " WHERE Creance_Id = " & Creance_Id

        If Not BDD.ExecuteSelect(sSQL, "TotauxBourse", ds) Then
            msgBox.Show(BDD.ErrorMessage, Windows.Forms.Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        AvRP = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalBourseAvantRP")), 0, ds.Tables(0).Rows(0).Item("TotalBourseAvantRP"))
        ApRP = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalBourseApresRP")), 0, ds.Tables(0).Rows(0).Item("TotalBourseApresRP"))
        Separe = IIf(IsDBNull(ds.Tables(0).Rows(0).Item("TotalBourseSepare")), 0, ds.Tables(0).Rows(0).Item("TotalBourseSepare"))
        Return True
    End Function

#End Region

End Class
