Option Strict Off
Option Explicit On

Imports VELRELIA.Conversion
Imports VELRELIA.Ressources
Imports VELRELIA.Data
Imports VELRELIA.Variables
Imports VELRELIA.Graphisme
Imports VELRELIA.BaseDeDonnees

Partial Public Class CollectiviteIdfRenmemex
    Inherits Collectivite
    
#Region "Tarifs et aides des Selfs"
    ''' <summary>
    ''' Aligns each bracket's price amount and label with the year's COL_IdfTrancheTarif rows, then
    ''' stores the highest-priced tariff in COL_IdfConfig. bTarifsSelfModifies is only ever set to
    ''' True, never reset.
    ''' </summary>
    Private Shared Sub ModifierMontantsTarifsSelf(ByVal iAnnee As Integer, ByRef bTarifsSelfModifies As Boolean)
        '---------------------------------------------------------------------------
        'Cette procedure a pour objet : 
        'D'initialiser les montants des tarifs et aides des selfs
        'que l'annee en cours.
        '---------------------------------------------------------------------------
        'Dans : iAnnee          : annee des tarifs modifies.
        'Out  : bTarifsModifies : a True, s'il y a eu modification des montants.
        '---------------------------------------------------------------------------
        Dim dsTrancheTarifs As New DataSet
        Dim sSql As String
        Dim ligneTrancheTarifs As DataRow
        Dim sCodeTrancheTarif As String
        Dim sLibTrancheTarif As String
        Dim iBaremeId As Integer
        Dim iJourFrequentationId As Integer
        Dim iTypeRepasId As Integer
        Dim iTarifId As Integer
        Dim iPrix As Integer
        Dim iIndexTrancheTarifs As Integer
        Dim iMontantTarifArgentMax As Integer
        Dim iTarifIdMax As Integer
        Dim sLibTarif As String

        '---------------------------------------------------------------------------
        ' Recherches des tranches de tarifs.
        '---------------------------------------------------------------------------
        sSql = "  SELECT Code, Vqf, (Trt+Cse) AS TarifTotalArgent, (Trf+Cse) AS TarifTotalForfait "
        sSql = sSql & " FROM COL_IdfTrancheTarif "
        sSql = sSql & " WHERE Annee = " & iAnnee
        sSql = sSql & " ORDER BY TarifTotalArgent, TarifTotalForfait, Vqf "
        If Not BDD.ExecuteSelect(sSql, "IdfTrancheTarif", dsTrancheTarifs, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' Init.
        sCodeTrancheTarif = ""
        iBaremeId = 0
        sLibTrancheTarif = ""
        iJourFrequentationId = 0
        iTarifId = 0
        iPrix = 0
        iMontantTarifArgentMax = 0
        iTarifIdMax = 0

        ' Origine : Tarifs des autres usages (dej,diner, petit déj).
        For iIndexTrancheTarifs = 0 To dsTrancheTarifs.Tables("IdfTrancheTarif").Rows.Count - 1

            ' Init.
            iPrix = -1

            ' Lecture de la ligne de la tranche tarif.
            ligneTrancheTarifs = dsTrancheTarifs.Tables("IdfTrancheTarif").Rows(iIndexTrancheTarifs)

            ' Recherche des info de la ligne baremeAide.
            sCodeTrancheTarif = CType(ligneTrancheTarifs.Item("Code"), String)

            ' Recherche de l'id du barème des tarifs spécifiés par le coef.
            iBaremeId = GetBaremeIdFromBaremeLibOuEquivalent(sCodeTrancheTarif,
                                                             sLibTrancheTarif,
                                                             iJourFrequentationId,
                                                             iTarifId)
            ' A bracket code without a matching scale aborts the run. Updates already issued for
            ' earlier brackets are not undone here.
            If (iBaremeId < 1) Then
                Throw New Exception("La tranche de barème " & sCodeTrancheTarif & " n'existe pas.")
            End If

            ' Recherche du tarif total du barème (montant argent/forfait).
            GetTarifInfos(iTarifId, Appli.Self, Usage.Dejeuner, 1, iPrix)
            ' iPrix is reset to -1 before each lookup, so a tariff that is not found is detected
            ' rather than reusing the previous bracket's price.
            If (iPrix = -1) Then
                Throw New Exception("Erreur lors de la recherche du tarif associé à la tranche '" & sLibTrancheTarif & "'.")
            End If

            ' Modification du tarif.
            If iPrix <> ligneTrancheTarifs.Item("TarifTotalArgent") Then
                sSql = "UPDATE TSC_Prix "
                sSql &= " SET Prix_Montant = " & ligneTrancheTarifs.Item("TarifTotalArgent")
                sSql = sSql & " WHERE Tarif_Id = " & iTarifId
                sSql = sSql & "   AND Prix_Usage = " & Usage.Dejeuner
                If Not BDD.ExecuteUpdate(sSql, False) Then
                    Throw New Exception(BDD.ErrorMessage)
                End If
                ' The label is rebuilt only when the amount changes, as "Tarif <cash>/<flat rate>
                ' <currency symbol>", using the decimal form of the stored integer amounts.
                sLibTarif = "Tarif "
                sLibTarif &= VELRELIA.Conversion.Convert.AmountToDecimal(ligneTrancheTarifs.Item("TarifTotalArgent")) & "/"
                sLibTarif &= VELRELIA.Conversion.Convert.AmountToDecimal(ligneTrancheTarifs.Item("TarifTotalForfait")) & " " & Environnement.Environnement.GetCurrencySymbol()
                sSql = "UPDATE TSC_Tarif "
                sSql = sSql & " SET Tarif_Lib = " & Convert.ToTxtBDD(sLibTarif)
                sSql = sSql & " WHERE Tarif_Id = " & iTarifId
                If Not BDD.ExecuteUpdate(sSql, False) Then
                    Throw New Exception(BDD.ErrorMessage)
                End If
                bTarifsSelfModifies = True
            End If
            ' The strict comparison keeps the first row on ties, so among equal cash amounts the
            ' one with the lowest flat rate, then the lowest Vqf, wins, following the ORDER BY.
            If iMontantTarifArgentMax < ligneTrancheTarifs.Item("TarifTotalArgent") Then
                iMontantTarifArgentMax = CType(ligneTrancheTarifs.Item("TarifTotalArgent"), Integer)
                iTarifIdMax = iTarifId
            End If
        Next

        ' Le tarif max doit venir de CollectiviteIdfRenmemexConfig.
        iTarifId = GetConfigTarif()
        ' The configuration is left untouched when no bracket has a positive cash amount, for
        ' example when the year has no brackets. Otherwise it gets the tariff of the highest
        ' bracket. With amounts 250, 310 and 310, it gets the tariff of the first 310 row.
        If iMontantTarifArgentMax > 0 AndAlso iTarifIdMax <> iTarifId Then
            ' The statement has no WHERE clause, so every row of COL_IdfConfig receives this
            ' tariff id.
            sSql = "  UPDATE COL_IdfConfig SET "
            sSql = sSql & "   Tarif_Id = " & iTarifIdMax
            If Not BDD.ExecuteUpdate(sSql, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If
            bTarifsSelfModifies = True
        End If

    End Sub
    ''' <summary>
    ''' Runs the aid update once per meal type actually used, based on the highest NbRepasParJour
    ''' across regimes.
    ''' </summary>
    Private Shared Sub ModifierMontantsAidesSelf(ByVal iAnnee As Integer, ByRef bAidesSelfModifiees As Boolean)
        '---------------------------------------------------------------------------
        'Cette procedure a pour objet : 
        'D'initialiser les montants des aides des selfs
        'que l'annee en cours.
        '---------------------------------------------------------------------------
        'Dans : iAnnee          : annee des aides modifiees.
        'Out  : bAidesSelfModifiees : a True, s'il y a eu modification des montants.
        '---------------------------------------------------------------------------
        Dim dsAidesSelf As New DataSet
        Dim sSql As String

        ' Recherche du nombre d'occurence des repas par jour par usage.
        sSql = "  SELECT MAX(COALESCE(NbRepasParJour,0)) "
        sSql &= " FROM COL_IdfRegimeEleveRegime "
        If Not BDD.ExecuteSelect(sSql, "NbUsagesAGerer", dsAidesSelf, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ModifierMontantsAidesSelfUsage(iAnnee, bAidesSelfModifiees, Usage.Dejeuner)

        ' Lunch is always handled. Dinner needs at least two meals a day in some regime, and
        ' breakfast needs three. With a maximum of 2, only lunch and dinner aids are updated.
        If (dsAidesSelf.Tables("NbUsagesAGerer").Rows.Count > 0 AndAlso dsAidesSelf.Tables("NbUsagesAGerer").Rows(0).Item(0) >= 2) Then
            ModifierMontantsAidesSelfUsage(iAnnee, bAidesSelfModifiees, Usage.Diner)
        End If

        If (dsAidesSelf.Tables("NbUsagesAGerer").Rows.Count > 0 AndAlso dsAidesSelf.Tables("NbUsagesAGerer").Rows(0).Item(0) >= 3) Then
            ModifierMontantsAidesSelfUsage(iAnnee, bAidesSelfModifiees, Usage.Petit_Dejeuner)
        End If

    End Sub
    ''' <summary>
    ''' For one meal type, creates or corrects one aid per bracket with a positive Crb, then removes
    ''' the bracket link from this source's aids that no longer match a bracket.
    ''' </summary>
    Private Shared Sub ModifierMontantsAidesSelfUsage(ByVal iAnnee As Integer, ByRef bAidesSelfModifiees As Boolean, ByVal iUsage As Usage)
        '---------------------------------------------------------------------------
        'Cette procedure a pour objet : 
        'D'initialiser les montants des aides des selfs
        'que l'annee en cours.
        '---------------------------------------------------------------------------
        'Dans : iAnnee          : annee des aides modifiees.
        'Out  : bAidesSelfModifiees : a True, s'il y a eu modification des montants.
        '---------------------------------------------------------------------------
        Dim dsTrancheTarifs As New DataSet
        Dim sSql As String
        Dim ligneTrancheTarifs As DataRow
        Dim sCodeTrancheTarif As String
        Dim sLibTrancheTarif As String
        Dim iBaremeId As Integer
        Dim iJourFrequentationId As Integer
        Dim iTarifId As Integer
        Dim iIndexTrancheTarifs As Integer
        Dim iSource_Id As Integer
        Dim iNextIdTable As Integer
        Dim sListeAideId As String
        Dim lignesAideSelf As DataRow()

        ' Recherches des tranches de tarifs.
        sSql = "  SELECT Code, Vqf, Crb "
        sSql &= " FROM COL_IdfTrancheTarif "
        sSql &= " WHERE Annee = " & iAnnee
        ' Brackets with a zero aid amount are skipped, so their aids are not listed in
        ' sListeAideId and are unlinked from their bracket at the end.
        sSql &= "   AND Crb > 0"
        sSql &= " ORDER BY Vqf "
        If Not BDD.ExecuteSelect(sSql, "IdfTrancheTarif", dsTrancheTarifs, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' The source id limits both the lookup of existing aids and the aids created below to this
        ' community's aid source.
        iSource_Id = GetConfigSourceAide()

        ' Recherches des tarifs de chaque type defini dans la collectivite.
        sSql = "  SELECT Aide_Id, Aide_Mnt_Aide, Bareme_Id "
        sSql = sSql & " FROM AID_Aide "
        sSql = sSql & " WHERE Aide_Usage = " & iUsage
        sSql = sSql & "   AND Source_Id = " & iSource_Id
        sSql = sSql & " ORDER BY Aide_Mnt_Aide "
        ' The aids are loaded into the same DataSet as the brackets so that each bracket can be
        ' matched in memory with Select.
        If Not BDD.ExecuteSelect(sSql, "AidesSelf", dsTrancheTarifs, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' Init.
        sCodeTrancheTarif = ""
        iBaremeId = 0
        sLibTrancheTarif = ""
        iJourFrequentationId = 0
        iTarifId = 0
        iNextIdTable = 0
        sListeAideId = ""

        For iIndexTrancheTarifs = 0 To dsTrancheTarifs.Tables("IdfTrancheTarif").Rows.Count - 1

            ' Init.
            iNextIdTable = -1

            ' Lecture de la ligne de la tranche tarif.
            ligneTrancheTarifs = dsTrancheTarifs.Tables("IdfTrancheTarif").Rows(iIndexTrancheTarifs)

            ' Recherche des info de la ligne baremeAide.
            sCodeTrancheTarif = CType(ligneTrancheTarifs.Item("Code"), String)

            ' Recherche de l'id du barème des tarifs spécifiés par le coef.
            iBaremeId = GetBaremeIdFromBaremeLibOuEquivalent(sCodeTrancheTarif,
                                                             sLibTrancheTarif,
                                                             iJourFrequentationId,
                                                             iTarifId)
            If (iBaremeId < 1) Then
                Throw New Exception("La tranche de barème " & sCodeTrancheTarif & " n'existe pas.")
            End If

            ' Recherche si le barème existe déjà dans la collectivité
            ' comme barème d'aide.
            lignesAideSelf = dsTrancheTarifs.Tables("AidesSelf").Select("Bareme_Id = " & iBaremeId)

            If lignesAideSelf.Length = 0 Then
                ' Le barème n'existe pas.
                ' Création de l'aide associée au baremeAide.
                iNextIdTable = GetNextIdTable("AID_Aide", True)
                sSql = " INSERT INTO AID_Aide (Aide_Id, Source_Id, Aide_Usage, Aide_Mnt_Aide, Bareme_Id) VALUES ("
                sSql = sSql & iNextIdTable & ", "
                sSql = sSql & iSource_Id & ", "
                sSql = sSql & CInt(iUsage) & ", "
                sSql = sSql & ligneTrancheTarifs.Item("Crb") & ", "
                sSql = sSql & iBaremeId & ")"
                If Not BDD.ExecuteInsert(sSql, False) Then
                    Throw New Exception(BDD.ErrorMessage)
                End If
                If sListeAideId.Length > 0 Then
                    sListeAideId = sListeAideId & ","
                End If
                ' Newly created aids are listed too, so the final step does not unlink the aids
                ' just inserted.
                sListeAideId = sListeAideId & iNextIdTable
                bAidesSelfModifiees = True
            Else
                ' Le barème existe
                ' Vérification de son montant.
                If lignesAideSelf(0).Item("Aide_Mnt_Aide") <> ligneTrancheTarifs.Item("Crb") Then
                    sSql = "UPDATE AID_Aide "
                    sSql = sSql & " SET Aide_Mnt_Aide = " & ligneTrancheTarifs.Item("Crb")
                    sSql = sSql & " WHERE Aide_Id = " & lignesAideSelf(0).Item("Aide_Id")
                    If Not BDD.ExecuteUpdate(sSql, False) Then
                        Throw New Exception(BDD.ErrorMessage)
                    End If
                    bAidesSelfModifiees = True
                End If
                If sListeAideId.Length > 0 Then
                    sListeAideId = sListeAideId & ","
                End If
                sListeAideId = sListeAideId & lignesAideSelf(0).Item("Aide_Id")
            End If

        Next

        ' Sécurité. 
        ' Le bareme n'est plus utilise donc 
        ' On enleve le bareme de l'aide associee.
        ' NB : Cela ne resoudra pas l'erreur de l'aide non geree normalement.
        sSql = "  SELECT Aide_Id "
        sSql = sSql & " FROM AID_Aide "
        sSql = sSql & " WHERE Aide_Usage = " & CInt(iUsage)
        sSql = sSql & "   AND Source_Id = " & iSource_Id
        sSql = sSql & "   AND Bareme_Id IS NOT NULL "
        ' With an empty list the NOT IN filter is dropped, so every aid of this meal type and
        ' source that still has a bracket is unlinked. It also avoids an empty NOT IN () clause.
        If sListeAideId.Length > 0 Then
            sSql = sSql & " AND Aide_Id NOT IN (" & sListeAideId & ")"
        End If
        If Not BDD.ExecuteSelect(sSql, "AidesSelfAvecBaremeNonUtilise", dsTrancheTarifs, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If
        ' The count is checked first so the flag is raised only when at least one aid is actually
        ' unlinked.
        If dsTrancheTarifs.Tables("AidesSelfAvecBaremeNonUtilise").Rows.Count > 0 Then
            sSql = "  UPDATE AID_Aide SET "
            sSql = sSql & "   Bareme_Id = Null "

            ' This filter must stay identical to the SELECT above, so that the rows updated are
            ' exactly those that were counted.
            sSql = sSql & " WHERE Aide_Usage = " & CInt(iUsage)
            sSql = sSql & "   AND Source_Id = " & iSource_Id
            sSql = sSql & "   AND Bareme_Id IS NOT NULL "
            If sListeAideId.Length > 0 Then
                sSql = sSql & " AND Aide_Id NOT IN (" & sListeAideId & ")"
            End If
            If Not BDD.ExecuteUpdate(sSql, False) Then
                Throw New Exception(BDD.ErrorMessage)
            End If
            bAidesSelfModifiees = True
        End If

    End Sub
    '----------------
    Private Shared Function GetMontantAide(ByVal Source_Id As Integer, ByVal Bareme_Id As Integer) As Integer
        ' Fonction renvoyant le montant d'aide pour le dîner pour  
        ' un bareme donné par la table AID_Aide
        Dim sSql As String
        Dim dsAidesSelf As New DataSet
        sSql = "  SELECT Aide_Mnt_Aide "
        sSql = sSql & " FROM AID_Aide "
        sSql = sSql & " WHERE Aide_Usage = " & Usage.Diner
        sSql = sSql & "   AND Source_Id = " & Source_Id
        sSql = sSql & "   AND Bareme_Id = " & Bareme_Id
        If Not BDD.ExecuteSelect(sSql, "MontantAide", dsAidesSelf, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If
        ' If no dinner aid matches this source and bracket, Rows(0) raises an exception instead of
        ' returning a value.
        Return dsAidesSelf.Tables("MontantAide").Rows(0).Item("Aide_Mnt_Aide")
    End Function
#End Region


End Class
