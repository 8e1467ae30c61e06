Imports System.Data.SqlClient
Imports VELRELIA.Data
Imports VELRELIA.Conversion.Convert

Partial Public Class CollectiviteIdfRenmemex
    Inherits Collectivite


#Region "Mise à jour des montants des forfaits de DRC"

    ''' <summary>
    ''' Brings DRC_Forfait in line with the tariff brackets of COL_IdfTrancheTarif for school year
    ''' iAnnee. For each period of that year and each regime/category/establishment combination, it
    ''' makes sure there is one forfait per bracket and one forfait with no bracket that carries the
    ''' highest bracket amounts. It then deletes every other forfait of that combination. It throws
    ''' if a forfait whose amounts must change was already used in a constatation, or if a forfait
    ''' to delete is linked to creances. lstEtab is a comma-separated id list placed verbatim inside
    ''' IN clauses. bForfaitsDRCModifies is only ever set to True here, so the caller must
    ''' initialise it.
    ''' </summary>
    Private Shared Sub ModifierMontantsForfaitsDRC(ByVal iAnnee As Integer, ByVal lstEtab As String, ByRef bForfaitsDRCModifies As Boolean)
        ' 0. Préparation des données nécessaires pour les mises à jour ultérieures
        Dim ds As New DataSet()
        ' Brackets come back sorted by Vqf, and that order matters. The maximum search below uses
        ' a strict comparison, so among brackets with equal amounts the first in Vqf order wins.
        ' Inserts also happen in this order.
        Dim sSQL As String = "  SELECT Code, Vqf, Trf, Cse "
        sSQL += " FROM COL_IdfTrancheTarif "
        sSQL += " WHERE Annee = " & iAnnee
        sSQL += " ORDER BY Vqf "
        ' Each ExecuteSelect fills a named table of ds. A False result aborts the whole update
        ' with the database error message.
        If Not BDD.ExecuteSelect(sSQL, "IdfTrancheTarif", ds, False) Then Throw New Exception(BDD.ErrorMessage)

        ' The UNION holds two sets, and UNION DISTINCT keeps each combination once. The first set
        ' is regimes actually hosted (modes 1 and 2) in non-outgoing B or S divisions. The second
        ' is every regime whose code starts with 'forfait', paired through the comma cross join
        ' with every non-outgoing division's category in the listed establishments. In the second
        ' set the category is not limited to B or S. ILIKE matches without regard to case.
        sSQL = "  SELECT DISTINCT COL_IdfRegimeEleveRegime.Regime_Id, TSF_Niveau.Categorie_Id, TSF_Hote.Etab_Id, NbRepasParJour "
        sSQL += " FROM COL_IdfRegimeEleveRegime "
        sSQL += "   INNER JOIN TSF_Hote ON TSF_Hote.Regime_Id = COL_IdfRegimeEleveRegime.Regime_Id "
        sSQL += "   INNER JOIN TSF_Division ON TSF_Division.Division_Id = TSF_Hote.Division_Id "
        sSQL += "   INNER JOIN TSF_Niveau ON TSF_Niveau.Niveau_Id = TSF_Division.Niveau_Id "
        sSQL += " WHERE TSF_Niveau.Categorie_Id IN ('B', 'S') "
        sSQL += "   AND TSF_Hote.Hote_Mode IN (" & 1 & ", " & 2 & ") "
        sSQL += "   AND TSF_Hote.Etab_Id IN (" & lstEtab & ") "
        ' Both branches keep only NbRepasParJour = 1, so the day amounts computed later are the
        ' bracket amounts times one.
        sSQL += "   AND NbRepasParJour = 1 "
        sSQL += "   AND COL_IdfRegimeEleveRegime.Code NOT ILIKE 'INT%' "
        sSQL += "   AND TSF_Division.Division_Sortante = False "
        sSQL += " UNION DISTINCT "
        sSQL += " SELECT DISTINCT COL_IdfRegimeEleveRegime.Regime_Id, TSF_Niveau.Categorie_Id, TSF_Etab.Etab_Id, NbRepasParJour "
        sSQL += " FROM COL_IdfRegimeEleveRegime, TSF_Etab "
        sSQL += "   INNER JOIN TSF_Division ON TSF_Division.Etab_Id = TSF_Etab.Etab_Id "
        sSQL += "   INNER JOIN TSF_Niveau ON TSF_Niveau.Niveau_Id = TSF_Division.Niveau_Id "
        sSQL += " WHERE COL_IdfRegimeEleveRegime.Code ILIKE 'forfait%' "
        sSQL += "   AND TSF_Etab.Etab_Id IN (" & lstEtab & ") "
        sSQL += "   AND NbRepasParJour = 1 "
        sSQL += "   AND COL_IdfRegimeEleveRegime.Code NOT ILIKE 'INT%' "
        sSQL += "   AND TSF_Division.Division_Sortante = False"
        If Not BDD.ExecuteSelect(sSQL, "QualiteCategorieEtab", ds, False) Then Throw New Exception(BDD.ErrorMessage)

        ' Only periods lying wholly inside the school year are processed: for iAnnee = N, from 1
        ' August N to 31 July N+1.
        sSQL = "  SELECT Periode_Id, Periode_Nbr_Jours "
        sSQL += " FROM TSC_Periode "
        sSQL += " WHERE Appli_Id = " & 11
        sSQL += "   AND Periode_Debut >= " & ToDateBDD(New Date(iAnnee, 8, 1))
        sSQL += "   AND Periode_Fin <= " & ToDateBDD(New Date(iAnnee + 1, 7, 31))
        If Not BDD.ExecuteSelect(sSQL, "Periode", ds, False) Then Throw New Exception(BDD.ErrorMessage)

        ' These working variables are shared across all loops. iMontantForfaitJour and
        ' iMontantForfaitSimpleReversee are overwritten with the maxima after each bracket loop,
        ' and then recomputed per bracket for the next combination.
        Dim sCodeBareme As String = ""
        Dim idBareme As Integer = 0
        Dim sAutreLibelleBareme As String = ""
        Dim bBaremeIsActif As Integer = 0
        Dim iNbrChildrenActifs As Integer = 0
        Dim iMontantForfaitJour As Integer = 0
        Dim iMontantForfaitSimpleReversee As Integer = 0

        Dim dr As DataRow
        Dim iPeriodeId As Integer
        For Each dr In ds.Tables("Periode").Rows
            iPeriodeId = dr("Periode_Id")

            Dim ds2 As New DataSet()
            ' Existing forfaits of the period are loaded once. Rows inserted or updated later in
            ' the loop are not reflected in this in-memory table, so lookups always see the state
            ' before the run.
            sSQL = "  SELECT Etab_Id, Forfait_Id, Categorie_Id, Regime_Id, Forfait_Mnt_Forfait, Forfait_Nb_Jour, Forfait_Mnt_1jRO, Forfait_Avec_Bareme, Bareme_Id, Forfait_Mnt_1j_Reversement_Solidaire "
            sSQL += " FROM DRC_Forfait "
            sSQL += " WHERE Periode_Id = " & iPeriodeId
            sSQL += " ORDER BY Bareme_Id "
            If Not BDD.ExecuteSelect(sSQL, "ForfaitPeriode", ds2, False) Then Throw New Exception(BDD.ErrorMessage)

            Dim dr2 As DataRow
            For Each dr2 In ds.Tables("QualiteCategorieEtab").Rows
                ' Despite its name, this list collects the Forfait_Ids to keep for the current
                ' combination. It is reset per combination and excludes those ids from the
                ' deletion step.
                Dim sInList_UsedBaremes As String = ""
                Dim sCategorie As String = dr2("Categorie_Id")
                ' The regime and establishment ids are held as strings. They are concatenated
                ' directly into DataTable.Select filters and SQL.
                Dim iRegimeId As String = dr2("Regime_Id")
                Dim iEtabId As String = dr2("Etab_Id")

                ' These hold the largest daily amount over all brackets, plus the reversement
                ' amount of the bracket that produced it. They feed the forfait with no bracket.
                Dim iMontantMaxForfaitJourPlein As Integer = 0
                Dim iMontantMaxForfaitRepasSimpleSolidaire As Integer = 0

                'récupération du montant du forfait 'standard' (pour l'année concernée), ainsi que le montant du forfait avec repas simple reversée
                For iTranche As Integer = 0 To ds.Tables("IdfTrancheTarif").Rows.Count - 1
                    Dim drQuotient As DataRow = ds.Tables("IdfTrancheTarif").Rows(iTranche)
                    ' The daily amount is meals times (Trf + Cse), and the reversement amount is
                    ' meals times Cse. For example, Trf 250 and Cse 30 with one meal give 280 and
                    ' 30.
                    iMontantForfaitJour = dr2("NbRepasParJour") * (drQuotient("Trf") + drQuotient("Cse"))
                    iMontantForfaitSimpleReversee = dr2("NbRepasParJour") * (drQuotient("Cse"))

                    ' The reversement amount follows the bracket holding the maximum daily amount;
                    ' it is not the maximum Cse. With brackets (280, 30) then (280, 50), the
                    ' strict comparison keeps 280 and 30.
                    If (iMontantMaxForfaitJourPlein < iMontantForfaitJour) Then
                        iMontantMaxForfaitJourPlein = iMontantForfaitJour
                        iMontantMaxForfaitRepasSimpleSolidaire = iMontantForfaitSimpleReversee
                    End If

                    ' Il recherche le code BDD du barème selon son libellé saisi ou son autre libellé 
                    sCodeBareme = drQuotient("Code")
                    ' Resolves the bracket code to a bareme id. The other ByRef outputs are not
                    ' used afterwards.
                    idBareme = GetBaremeIdFromBaremeLibOuEquivalent(sCodeBareme, sAutreLibelleBareme, bBaremeIsActif, iNbrChildrenActifs)

                    ' An unknown bracket code stops the whole run at this point.
                    If idBareme < 1 Then Throw New Exception("La tranche de barème " & sCodeBareme & " n'existe pas.")
                    ' Looks for the existing forfait of this exact combination and bracket.
                    Dim drs As DataRow() = ds2.Tables("ForfaitPeriode").Select("Regime_Id = " & iRegimeId & " AND Categorie_Id = " & ToTxtBDD(sCategorie) & " AND Bareme_Id = " & idBareme & " AND Etab_Id = " & iEtabId)
                    If drs.Length = 0 Then
                        ' A new forfait defaults to the period's day count. If any forfait of the
                        ' combination already exists, the first in Bareme_Id order, its
                        ' Forfait_Nb_Jour is reused so the combination keeps one day count. For
                        ' example, a 36-day period with an existing 30-day forfait at 280 gives a
                        ' total of 8400.
                        Dim iNbJours As Integer = dr("Periode_Nbr_Jours")
                        drs = ds2.Tables("ForfaitPeriode").Select("Regime_Id = " & iRegimeId & " AND Categorie_Id = " & ToTxtBDD(sCategorie) & " AND Etab_Id = " & iEtabId)
                        If (drs.Length > 0) Then
                            iNbJours = drs(0)("Forfait_Nb_Jour")
                        End If
                        ' Ajoute le Forfait(Intra murros) avec son barème (si le forfait du barème n'a pas été créé)
                        Dim idForfait As Integer = DRC.InsererForfait(iPeriodeId, sCategorie, iEtabId, iRegimeId, iNbJours * iMontantForfaitJour, iNbJours, iMontantForfaitJour, True, idBareme, iMontantForfaitSimpleReversee, True)
                        ' The newly inserted forfait is added to the keep list so the deletion
                        ' step leaves it alone.
                        If sInList_UsedBaremes.Length > 0 Then sInList_UsedBaremes += ","
                        sInList_UsedBaremes += CStr(idForfait)
                        bForfaitsDRCModifies = True
                    Else
                        ' An update is needed when the stored total, daily amount or reversement
                        ' amount differs from the recomputed values. The total is the stored day
                        ' count times the daily amount.
                        If drs(0)("Forfait_Mnt_Forfait") <> (drs(0)("Forfait_Nb_Jour") * iMontantForfaitJour) OrElse drs(0)("Forfait_Mnt_1jRO") <> iMontantForfaitJour OrElse drs(0)("Forfait_Mnt_1j_Reversement_Solidaire") <> iMontantForfaitSimpleReversee Then
                            ' Vérification si ce forfait avait été déjà utilisé ou non
                            If (drs(0)("Forfait_Mnt_Forfait") <> (drs(0)("Forfait_Nb_Jour") * iMontantForfaitJour)) OrElse (drs(0)("Forfait_Mnt_1jRO") <> iMontantForfaitJour) Then
                                If DRC.IsForfaitConstate(drs(0)("Forfait_Id")) Then Throw New Exception("Un forfait (id:" & drs(0)("Forfait_Id") & ") mal configuré a déjà été utilisé dans une constatation. Veuillez régulariser cette situation (en annulant la constatation).")
                            End If
                            ' Met à jour les montants pour chaque barème (pour le Forfait de jour plein)
                            sSQL = "  UPDATE DRC_Forfait SET "
                            ' The update keeps the stored Forfait_Nb_Jour and only rescales the
                            ' amounts.
                            sSQL += "   Forfait_Mnt_Forfait = " & (drs(0)("Forfait_Nb_Jour") * iMontantForfaitJour) & ", "
                            sSQL += "   Forfait_Mnt_1jRO = " & iMontantForfaitJour & ", "
                            sSQL += "   Forfait_Mnt_1j_Reversement_Solidaire = " & iMontantForfaitSimpleReversee
                            sSQL += " WHERE Forfait_Id = " & drs(0)("Forfait_Id")
                            If Not BDD.ExecuteUpdate(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
                            bForfaitsDRCModifies = True
                        End If
                        ' An existing bracket forfait is kept whether or not it needed an update.
                        If sInList_UsedBaremes.Length > 0 Then sInList_UsedBaremes += ","
                        sInList_UsedBaremes &= drs(0)("Forfait_Id")
                    End If
                Next

                ' From here on the working amounts are the maxima. With no brackets for the year,
                ' both stay 0.
                iMontantForfaitJour = iMontantMaxForfaitJourPlein
                iMontantForfaitSimpleReversee = iMontantMaxForfaitRepasSimpleSolidaire

                ' -- Test : 'Forfait Avec Bareme - REVERSEMENT Forfait simple'
                Dim drsSimpleReversee() As DataRow = ds2.Tables("ForfaitPeriode").Select("Regime_Id = " & iRegimeId & " AND Categorie_Id = " & ToTxtBDD(sCategorie) & " AND Bareme_Id IS NULL " & " AND Etab_Id = " & iEtabId)
                If drsSimpleReversee.Length = 0 Then
                    ' The day count is chosen as for bracket forfaits: the period's day count,
                    ' unless the combination already has a forfait in the preloaded table.
                    Dim iNbJours As Integer = dr("Periode_Nbr_Jours")
                    drsSimpleReversee = ds2.Tables("ForfaitPeriode").Select("Regime_Id = " & iRegimeId & " AND Categorie_Id = " & ToTxtBDD(sCategorie) & " AND Etab_Id = " & iEtabId)
                    If (drsSimpleReversee.Length > 0) Then
                        iNbJours = drsSimpleReversee(0)("Forfait_Nb_Jour")
                    End If
                    ' Ajout du Forfait 'Forfait Avec Bareme - REVERSEMENT Forfait simple' (si le forfait du barème n'a pas été créé)
                    Dim idForfait As Integer = DRC.InsererForfait(iPeriodeId, sCategorie, iEtabId, iRegimeId, iNbJours * iMontantForfaitJour, iNbJours, iMontantForfaitJour, True, 0, iMontantForfaitSimpleReversee, True)
                    If sInList_UsedBaremes.Length > 0 Then sInList_UsedBaremes += ","
                    sInList_UsedBaremes += CStr(idForfait)
                    bForfaitsDRCModifies = True
                Else
                    ' Besides the amounts, the Forfait_Avec_Bareme flag is compared against
                    ' whether the year has any bracket at all.
                    If drsSimpleReversee(0)("Forfait_Mnt_Forfait") <> (drsSimpleReversee(0)("Forfait_Nb_Jour") * iMontantForfaitJour) OrElse drsSimpleReversee(0)("Forfait_Mnt_1jRO") <> iMontantForfaitJour OrElse _
                        drsSimpleReversee(0)("Forfait_Mnt_1j_Reversement_Solidaire") <> iMontantForfaitSimpleReversee OrElse drsSimpleReversee(0)("Forfait_Avec_Bareme") <> (ds.Tables("IdfTrancheTarif").Rows.Count > 0) Then
                        ' Vérification si ce forfait avait été déjà utilisé ou non
                        If (drsSimpleReversee(0)("Forfait_Mnt_Forfait") <> (drsSimpleReversee(0)("Forfait_Nb_Jour") * iMontantForfaitJour)) OrElse (drsSimpleReversee(0)("Forfait_Mnt_1jRO") <> iMontantForfaitJour) Then
                            If DRC.IsForfaitConstate(drsSimpleReversee(0)("Forfait_Id")) Then Throw New Exception("Un forfait (id:" & drsSimpleReversee(0)("Forfait_Id") & ") mal configuré a déjà été utilisé dans une constatation. Veuillez régulariser cette situation (en annulant la constatation).")
                        End If
                        ' Met à jour les montants pour chaque barème (pour le Forfait 'Forfait Avec Bareme - REVERSEMENT Forfait simple')
                        sSQL = "  UPDATE DRC_Forfait SET "
                        sSQL += "   Forfait_Mnt_Forfait = " & (drsSimpleReversee(0)("Forfait_Nb_Jour") * iMontantForfaitJour) & ", "
                        sSQL += "   Forfait_Mnt_1jRO = " & iMontantForfaitJour & ", "
                        sSQL += "   Forfait_Mnt_1j_Reversement_Solidaire = " & iMontantForfaitSimpleReversee & ", "
                        ' The Boolean is concatenated as its text form, True or False, into the
                        ' SQL.
                        sSQL += "   Forfait_Avec_Bareme = " & (ds.Tables("IdfTrancheTarif").Rows.Count > 0)
                        sSQL += " WHERE Forfait_Id = " & drsSimpleReversee(0)("Forfait_Id")
                        If Not BDD.ExecuteUpdate(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
                        bForfaitsDRCModifies = True
                    End If
                    ' Whether inserted or matched, this step always adds an id. The keep list is
                    ' therefore never empty when the deletion query is built.
                    If sInList_UsedBaremes.Length > 0 Then sInList_UsedBaremes += ","
                    sInList_UsedBaremes &= drsSimpleReversee(0)("Forfait_Id")
                End If

                ' 3. suppression des forfaits inutiles (Intra Murros et Divers)
                '    Elimine le cas où le forfait de jour plein n'existait pas et qu'on supprime le barème
                '    Elimine le cas où le forfait de reversement simple existait mais qu'il y a maintenant un barème représentant le forfait de jour plein
                sSQL = "  SELECT DRC_Forfait.Forfait_Id, TSF_Regime.Regime_Lib, DRC_Forfait.Categorie_Id, TSF_Etab.Etab_Nom, (AnneeCivile_Lib || ' : ' || TSC_Periode.Periode_Lib) As Periode_Lib,"
                ' MAX with GROUP BY folds the LEFT JOIN rows of each forfait into one row.
                sSQL += "   COALESCE(MAX(COALESCE(DRC_Creance.Forfait_Id, DRC_SousCreance.Forfait_Id, 0)) > 0, False) AS ForfaitUtilise "
                sSQL += " FROM DRC_Forfait "
                sSQL += "   INNER JOIN TSF_Regime ON TSF_Regime.Regime_Id = DRC_Forfait.Regime_Id "
                sSQL += "   INNER JOIN TSF_Etab ON TSF_Etab.Etab_Id = DRC_Forfait.Etab_Id "
                sSQL += "   INNER JOIN TSC_Periode ON TSC_Periode.Periode_Id = DRC_Forfait.Periode_Id"
                sSQL += "   INNER JOIN TSC_AnneeCivile ON TSC_Periode.AnneeCivile_Id = TSC_AnneeCivile.AnneeCivile_Id"
                sSQL += "   LEFT JOIN DRC_Creance ON DRC_Creance.Forfait_Id = DRC_Forfait.Forfait_Id "
                sSQL += "   LEFT JOIN DRC_SousCreance ON DRC_SousCreance.Forfait_Id = DRC_Forfait.Forfait_Id "
                sSQL += " WHERE DRC_Forfait.Regime_Id = " & iRegimeId
                sSQL += "   AND DRC_Forfait.Categorie_Id = " & ToTxtBDD(sCategorie)
                sSQL += "   AND DRC_Forfait.Periode_Id = " & iPeriodeId
                sSQL += "   AND DRC_Forfait.Etab_Id = " & iEtabId
                If sInList_UsedBaremes.Length > 0 Then sSQL += " AND DRC_Forfait.Forfait_Id NOT IN (" & sInList_UsedBaremes & ")"
                sSQL += " GROUP BY DRC_Forfait.Forfait_Id, TSF_Regime.Regime_Lib, DRC_Forfait.Categorie_Id, TSF_Etab.Etab_Nom, (AnneeCivile_Lib || ' : ' || TSC_Periode.Periode_Lib) "
                If Not BDD.ExecuteSelect(sSQL, "ForfaitsDRCNePlusUtiliser", ds2, False) Then Throw New Exception(BDD.ErrorMessage)
                ' Every leftover forfait is checked first. If any is used, nothing is deleted for
                ' this combination and the exception lists all the used ones.
                If (ds2.Tables("ForfaitsDRCNePlusUtiliser").Rows.Count > 0) Then
                    Dim sListForfaitsDRCUsed As String = ""
                    Dim drForfaitsDRCNePlusUtiliser As DataRow
                    For Each drForfaitsDRCNePlusUtiliser In ds2.Tables("ForfaitsDRCNePlusUtiliser").Rows
                        If CBool(drForfaitsDRCNePlusUtiliser("ForfaitUtilise")) Then
                            ' Each line of the message reads regime / category / period /
                            ' establishment, matching the heading in the exception text.
                            sListForfaitsDRCUsed += vbCrLf & "    - " & drForfaitsDRCNePlusUtiliser("Regime_Lib") & "/" & drForfaitsDRCNePlusUtiliser("Categorie_Id") & "/" & drForfaitsDRCNePlusUtiliser("Periode_Lib") & "/" & drForfaitsDRCNePlusUtiliser("Etab_Nom")
                        End If
                    Next
                    If sListForfaitsDRCUsed.Length > 0 Then Throw New Exception("D'après les informations fournies par la Région, certains forfaits doivent être supprimés." & vbCrLf & "Or ils sont déjà associés à des créances. Veuillez régulariser ces créances avant de pouvoir débloquer cette situation." & vbCrLf & vbCrLf & "Liste des forfaits concernés (Qualité/Catégorie/Période/Etablissement) :" & vbCrLf & sListForfaitsDRCUsed)
                    ' The delete repeats the selection criteria, so it removes exactly the
                    ' leftover forfaits that were just checked.
                    sSQL = "  DELETE FROM DRC_Forfait "
                    sSQL += " WHERE Regime_Id = " & iRegimeId
                    sSQL += "   AND Categorie_Id = " & ToTxtBDD(sCategorie)
                    sSQL += "   AND Periode_Id = " & iPeriodeId
                    sSQL += "   AND Etab_Id = " & iEtabId
                    If sInList_UsedBaremes.Length > 0 Then sSQL += " AND Forfait_Id NOT IN (" & sInList_UsedBaremes & ")"
                    If Not BDD.ExecuteUpdate(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
                    bForfaitsDRCModifies = True
                End If
            Next
        Next

    End Sub

#End Region


End Class
