' Reorganises disposable-card data in the journal: it creates the "Cartes Jetables" account (code
' 4718) and its links, deletes card rows of act 1004, recomputes each card's Tarif_Mnt, and then
' books card sales and consumptions against that account. The steps share the new account id and
' must run in this order, because each statement reads what earlier ones wrote. Sale rows are
' moved to the account before prices are derived from them, and withdrawal debits are aligned to
' those prices before consumption rows are read. Each consumption row then gets a fresh piece
' number and a mirrored credit row on the application's default account for its establishment.
' Finally, every numbered card row without a BFM gets one that matches its establishment and
' month.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinToolbars

Imports VELRELIA.Data
Imports VELRELIA.Config
Imports VELRELIA.Login

''' -----------------------------------------------------------------------------
''' <summary>
''' Représente un objet Journal.
''' </summary>
''' -----------------------------------------------------------------------------
Partial Public Class Journal

#Region "Méthodes"

    ''' <summary>
    ''' Returns a Boolean boxed as Object, since no return type is declared. False comes back for a
    ''' failed account creation or link, a non-positive piece number, a missing default account, or
    ''' any failed SQL statement. Of these, only the SQL failures and the missing default account
    ''' show a message here.
    ''' </summary>
    Public Shared Function MajJournalClasse4CJ()

        Dim dsJournalConsos As DataSet
        Dim dsPiece As DataSet
        Dim drJournal As DataRow
        Dim CodePiece As Integer
        Dim CompteCj As Integer

        '----------------------------------------------------------------------------------------------------------------
        ' Création du compte "Cartes Jetables" dans la table TSC_Compte
        '----------------------------------------------------------------------------------------------------------------
        Dim CompteId As Integer = InsertCompte("Cartes Jetables", "4718", False, "")
        ' InsertCompte signals failure with -1. The id it returns is used by every later step,
        ' both as the sales account and as the account given to the original consumption rows.
        If CompteId = -1 Then Return False

        '----------------------------------------------------------------------------------------------------------------
        ' Création de la liaison avec les {Etablissement; Type d'hôte; Application} du compte "Cartes Jetables"
        '----------------------------------------------------------------------------------------------------------------
        If Not AjouterLiaisonCpt4CJ(CompteId) Then Return False

        '----------------------------------------------------------------------------------------------------------------
        ' Suppression des encaissements cartes jetables
        '----------------------------------------------------------------------------------------------------------------
        Dim Sql As String = ""
        ' Removes only card-linked rows of act 1004; act 1004 rows with no Jet_Id are kept.
        Sql = "  DELETE FROM TSC_Journal "
        Sql &= " WHERE Jet_Id IS NOT Null "
        Sql &= "   AND Journal_Acte = " & 1004
        ' Every SQL step follows this pattern: on failure the BDD error message is shown and the
        ' routine returns False without running the later steps.
        If Not Variables.BDD.ExecuteDelete(Sql, False) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        '----------------------------------------------------------------------------------------------------------------
        ' Mise à jour des prix des cartes jetables
        '----------------------------------------------------------------------------------------------------------------
        ' Dans la table TSF_JET
        '----------------------------------------------------------------------------------------------------------------
        Sql = "  UPDATE TSF_Jet "
        Sql &= " SET "
        Sql &= "   Tarif_Mnt = COALESCE((SELECT TSC_Prix.Prix_Montant "
        Sql &= "                FROM TSC_Prix "
        Sql &= "                WHERE TSC_Prix.Tarif_Id = TSF_Jet.Tarif_Id "
        ' The quota subquery must return at most one row per card, or the statement fails.
        ' With no matching price or quota the current price is kept.
        Sql &= "                  AND TSC_Prix.Prix_Usage = (SELECT TSF_Quota.Quota_Usage FROM TSF_Quota WHERE TSF_Quota.Jet_Id = TSF_Jet.Jet_Id) "
        ' When several prices share the tariff and usage, ORDER BY Prix_Id with LIMIT 1 takes the
        ' one with the lowest Prix_Id.
        Sql &= "                ORDER BY Prix_Id "
        Sql &= "                LIMIT 1), TSF_Jet.Tarif_Mnt) "
        If Not Variables.BDD.ExecuteUpdate(Sql, False) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' From here on Tarif_Mnt can never be NULL. The statement fails, and the routine
        ' stops, if any card still has no price after the price update above.
        ' Later updates keep the old value with COALESCE instead of writing NULL.
        Sql = " ALTER TABLE tsf_jet ALTER COLUMN tarif_mnt SET NOT NULL;" & vbCrLf
        If Not Variables.BDD.ExecuteCommand(Sql, False) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        '----------------------------------------------------------------------------------------------------------------
        ' Mise à jour des mouvements (ventes cartes jetables - Journal_Acte = 1001)
        '----------------------------------------------------------------------------------------------------------------
        Sql = "  UPDATE TSC_Journal "
        Sql &= " SET "
        ' Moves card sales (act 1001) that carry a credit amount onto the new account. The next
        ' price update finds exactly these rows through their Compte_Id, so it must run after this
        ' one.
        Sql &= "   Compte_Id = " & CompteId

        Sql &= " WHERE Journal_Acte = " & 1001
        Sql &= "   AND Jet_Id Is Not NULL "
        Sql &= "   AND Journal_Mnt_Credit Is Not NULL "

        If Not Variables.BDD.ExecuteUpdate(Sql, False) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        '----------------------------------------------------------------------------------------------------------------
        ' Mise à jours des tarifs des lignes de mouvement faisant référence à la carte jetable ID
        ' (Journal_Mnt_Credit / Quota_Qte)
        '----------------------------------------------------------------------------------------------------------------
        Sql = "  UPDATE TSF_Jet "
        Sql &= " SET "
        Sql &= "   Tarif_Mnt = COALESCE((SELECT "
        ' A quota quantity that is NULL or 1 keeps the whole credit as the unit price; otherwise
        ' the credit is divided by the quantity and converted to int4. For example, a credit of
        ' 1000 with a quota of 4 gives 250.
        Sql &= "                           CASE COALESCE(Quota_Qte, 1) = 1 "
        Sql &= "                             WHEN True  THEN Journal_Mnt_Credit "
        Sql &= "                             WHEN False THEN (Journal_Mnt_Credit/COALESCE(Quota_Qte, 1))::int4 "
        Sql &= "                           END AS New_Tarif_Mnt "
        Sql &= "                         FROM TSC_Journal "
        ' Each card must have at most one such sale row, joined to at most one quota row, or the
        ' subquery returns several rows and the statement fails.
        Sql &= "                           LEFT JOIN TSF_Quota ON TSF_Quota.Jet_Id = TSC_Journal.Jet_Id "
        Sql &= "                         WHERE TSC_Journal.Jet_Id = TSF_Jet.Jet_Id "
        Sql &= "                           AND TSC_Journal.Journal_Acte = " & 1001
        Sql &= "                           AND TSC_Journal.Compte_Id = " & CompteId
        Sql &= "                           AND TSC_Journal.Journal_Mnt_Credit Is Not NULL "
        Sql &= "                         )"
        ' Cards without a matching sale keep the price set by the earlier tariff lookup.
        Sql &= "                        , TSF_Jet.Tarif_Mnt)"

        If Not Variables.BDD.ExecuteUpdate(Sql, False) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        '----------------------------------------------------------------------------------------------------------------
        ' Mise à jour des autres mouvements des cartes jetables (hors ventes)
        '----------------------------------------------------------------------------------------------------------------
        ' Retrait de cartes jetables (mouvement de type 1006)
        '----------------------------------------------------------------------------------------------------------------
        Sql = "  UPDATE TSC_Journal "
        Sql &= " SET "
        ' Aligns each withdrawal's debit with the card price just recomputed. Rows whose debit is
        ' NULL or already equal are left alone, and so is a row whose card has no TSF_Jet entry,
        ' because the comparison with NULL is not true.
        Sql &= "   Journal_Mnt_Debit = (SELECT TSF_Jet.Tarif_Mnt FROM TSF_Jet WHERE TSF_Jet.Jet_Id = TSC_Journal.Jet_Id) "
        Sql &= " WHERE Journal_Acte = " & 1006
        Sql &= "   AND Journal_Mnt_Debit IS NOT NULL "
        Sql &= "   AND Journal_Mnt_Debit <> (SELECT TSF_Jet.Tarif_Mnt FROM TSF_Jet WHERE TSF_Jet.Jet_Id = TSC_Journal.Jet_Id) "
        If Not Variables.BDD.ExecuteUpdate(Sql, False) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        '----------------------------------------------------------------------------------------------------------------
        ' Mise à jour des codes d'écriture pour les consos
        '----------------------------------------------------------------------------------------------------------------
        ' Retrait de cartes jetables (mouvement de type 1006)
        ' Vente de boissons avec des cartes jetables (mouvement de type 1008)
        ' Utilisation de cartes jetables pour les accès Restaurant Collège (mouvement de type 1011)
        ' Utilisation de cartes jetables pour les photocopies (mouvement de type 1009)
        '----------------------------------------------------------------------------------------------------------------
        dsJournalConsos = New DataSet

        ' Reads the consumption rows after the price and debit updates, so withdrawals (1006)
        ' carry their aligned debit. The inner joins drop rows whose card or distributor is
        ' missing, and TSF_JetDistrib supplies the Etab_Id used to find the default account.
        Sql = "  SELECT J.*, TSF_Jet.Tarif_Mnt, TSF_JetDistrib.Etab_Id "
        Sql &= " FROM TSC_Journal AS J "
        Sql &= "   INNER JOIN TSF_Jet ON TSF_Jet.Jet_Id = J.Jet_Id "
        Sql &= "   INNER JOIN TSF_JetDistrib ON TSF_Jet.JetDistrib_Id = TSF_JetDistrib.JetDistrib_Id "
        Sql &= " WHERE J.Jet_Id IS NOT Null"
        Sql &= "   AND J.Journal_Acte IN (" & 1006 & "," & 1008 & "," & 1011 & "," & 1009 & " ) "
        ' Only passages flagged as successful are booked.
        Sql &= "   AND J.Journal_Passage_Ok = True "

        If Not Variables.BDD.ExecuteSelect(Sql, "ConsosParCj", dsJournalConsos, False) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        dsPiece = New DataSet
        CodePiece = 0
        CompteCj = 0

        ' Iterates a snapshot loaded before the loop, so the duplicate rows inserted below, which
        ' match the same filter, are not revisited in this run.
        For Each drJournal In dsJournalConsos.Tables("ConsosParCj").Rows

            dsPiece = New DataSet
            ' Each consumption row takes its own piece number from the Journal_Piece sequence,
            ' read from the first cell of the result. A value of zero or less ends the routine
            ' with False and no message.
            If Not Variables.BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", dsPiece, False) Then
                MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            Else
                CodePiece = dsPiece.Tables(0).Rows(0).Item(0)
                If CodePiece <= 0 Then Return False
            End If

            ' Reset for each row, so that an act matching no case below, or a failed lookup, stops
            ' at the check with the configuration message.
            CompteCj = -1

            ' The act selects the application whose account assignment for the disposable host
            ' type is passed, with the row's establishment and 7, to GetDefaultCompte.
            Select Case CInt(drJournal("Journal_Acte"))
                Case 1006   ' Retrait de cartes jetables (mouvement de type 1006)
                    CompteCj = GetDefaultCompte(drJournal("Etab_Id"), GetCompteAffect(Appli.Self, TypeHote.Jetable), 7)
                Case 1008   ' Vente de boissons avec des cartes jetables (mouvement de type 1008)
                    CompteCj = GetDefaultCompte(drJournal("Etab_Id"), GetCompteAffect(Appli.Cafeteria, TypeHote.Jetable), 7)
                Case 1011   ' Utilisation de cartes jetables pour les accès Restaurant Collège (mouvement de type 1011)
                    CompteCj = GetDefaultCompte(drJournal("Etab_Id"), GetCompteAffect(Appli.Acces, TypeHote.Jetable), 7)
                Case 1009   ' Utilisation de cartes jetables pour les photocopies (mouvement de type 1009)
                    CompteCj = GetDefaultCompte(drJournal("Etab_Id"), GetCompteAffect(Appli.Photocopie, TypeHote.Jetable), 7)
            End Select


            ' Any non-positive account, including the -1 reset, ends the whole routine here.
            If CompteCj <= 0 Then
                MessageBox.Show("Configuration de la liaison des comptes incomplète." & vbCrLf & vbCrLf & _
                                "Veuillez contacter la Hot-Line du service technique au 01.23.45.67.89", _
                        Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            ' Mise à jour avec le code écriture
            Sql = "  UPDATE TSC_Journal "
            Sql &= " SET "
            ' The original row keeps its amounts and gets the piece number and the Cartes Jetables
            ' account. The matching entry on the application's account is the duplicate inserted
            ' below.
            Sql &= "   Journal_Piece = " & CodePiece & ", "
            Sql &= "   Compte_Id = " & CompteId & " "
            Sql &= " WHERE Journal_Id = " & drJournal("Journal_Id")
            If Not Variables.BDD.ExecuteUpdate(Sql, False) Then
                MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            '----------------------------------------------------------------------------------------------------------------
            ' Génération du duplicata de la conso
            ' ==> Compte_Id = compte par défaut de l'application
            '
            ' Création d'une nouvelle ligne
            '----------------------------------------------------------------------------------------------------------------
            Sql = "  INSERT INTO TSC_Journal "
            Sql &= "(Journal_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, " & _
                   "Journal_Acte, Journal_Detail, Journal_Mnt_Credit, Compte_Id, Journal_Date_Heure, Journal_Date_Heure_Action, " & _
                   "Jet_Id, Hote_Id, Journal_Anomalie, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok, Bfm_Id) "
            Sql &= " VALUES ( "
            ' The copy gets a new key from NextId and shares CodePiece with the original, which
            ' pairs the two rows.
            Sql &= " NextId('TSC_Journal') , "

            Sql &= VELRELIA.Conversion.Convert.ToTxtBDD(drJournal("Journal_User")) & ", "
            Sql &= CodePiece & ", "
            Sql &= IIf(IsDBNull(drJournal("Journal_Num_Tarif")), "Null", drJournal("Journal_Num_Tarif")) & ", "
            Sql &= VELRELIA.Conversion.Convert.ToTxtBDD(drJournal("Journal_Lib_Tarif")) & ", "
            Sql &= drJournal("Journal_Usage") & ", "
            Sql &= drJournal("Journal_Acte") & ", "
            Sql &= VELRELIA.Conversion.Convert.ToTxtBDD(drJournal("Journal_Detail")) & ", "
            ' The original's debit is written into the copy's credit column, so the pair balances.
            ' For example, a debit of 250 on the card account becomes a credit of 250 on CompteCj.
            Sql &= IIf(IsDBNull(drJournal("Journal_Mnt_Debit")), "Null", drJournal("Journal_Mnt_Debit")) & ", "
            Sql &= CompteCj & ", "
            Sql &= VELRELIA.Conversion.Convert.ToDateBDD(CStr(drJournal("Journal_Date_Heure"))) & ", "
            Sql &= VELRELIA.Conversion.Convert.ToDateBDD(CStr(drJournal("Journal_Date_Heure_Action"))) & ", "
            Sql &= drJournal("Jet_Id") & ", "
            ' NULL values of Hote_Id and Bfm_Id stay NULL; the other columns go through SiDbNull.
            Sql &= IIf(IsDBNull(drJournal("Hote_Id")), "Null", drJournal("Hote_Id")) & ", "
            Sql &= VELRELIA.Conversion.Convert.SiDbNull(drJournal("Journal_Anomalie"), VELRELIA.Conversion.Convert.RetourDbNull.Zero) & ", "
            Sql &= VELRELIA.Conversion.Convert.SiDbNull(drJournal("Journal_Local"), VELRELIA.Conversion.Convert.RetourDbNull.Zero) & ", "
            Sql &= VELRELIA.Conversion.Convert.SiDbNull(drJournal("Journal_Num_Serie"), VELRELIA.Conversion.Convert.RetourDbNull.Zero) & ", "
            ' A Boolean concatenated to a string becomes the text True or False, which PostgreSQL
            ' reads as a boolean literal.
            Sql &= drJournal("Journal_Passage_Ok") & ", "
            Sql &= IIf(IsDBNull(drJournal("Bfm_Id")), "Null", drJournal("Bfm_Id")) & " "
            Sql &= " ) "
            If Not Variables.BDD.ExecuteInsert(Sql, False) Then
                MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

        Next

        '----------------------------------------------------------------------------------------------------------------
        ' Mise à jour du bfm pour les mouvements source cartes jetable 
        '----------------------------------------------------------------------------------------------------------------
        Sql = "  UPDATE TSC_Journal "
        Sql &= " SET "
        ' COALESCE keeps an existing Bfm_Id. Otherwise the BFM of the card's distributor
        ' establishment whose Bfm_Date gives the same TO_CHAR text as the action date is used. A
        ' row stays NULL when no BFM matches, and the statement fails when several do.
        Sql &= "   Bfm_Id = COALESCE(Bfm_Id, ( SELECT TSC_BFM.Bfm_Id "
        Sql &= "                               FROM TSC_BFM "
        Sql &= "                                 LEFT JOIN TSF_JetDistrib on TSC_BFM.Etab_Id = TSF_JetDistrib.Etab_Id "
        Sql &= "                                 LEFT JOIN TSF_Jet on TSF_Jet.JetDistrib_Id = TSF_JetDistrib.JetDistrib_Id "
        Sql &= "                               WHERE TSF_Jet.Jet_Id = TSC_Journal.Jet_Id "
        Sql &= "                                 AND TO_CHAR(Bfm_Date, 'YYYY-mm') = TO_CHAR(Journal_Date_Heure_Action, 'YYYY-mm') "
        Sql &= "                              ) "
        Sql &= "                     ) "
        ' Covers the rows numbered in the loop, both originals and copies, together with any other
        ' card row that already had a piece and an account.
        Sql &= " WHERE Journal_Piece IS NOT NULL "
        Sql &= "   AND Compte_Id IS NOT NULL "
        Sql &= "   AND Jet_Id Is Not NULL "
        If Not Variables.BDD.ExecuteUpdate(Sql, False) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        '----------------------------------------------------------------------------------------------------------------

        Return True

    End Function

#End Region

End Class
