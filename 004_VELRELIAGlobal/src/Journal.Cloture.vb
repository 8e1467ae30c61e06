' Closes accounting months for an establishment and can undo those closings. Cloture handles each
' listed month in its own transaction: it creates a BFM row and stamps the month's qualifying
' journal pieces with it. It then creates an OR row, stamps the pieces selected by
' GetRequetePieceToCloture with that OR, advances the establishment counters, and checks balances
' through ValideCompte before committing. IsCloturePossible refuses a closing while TG file
' entries dated up to a month's end are still pending. DeleteCloture unlinks and deletes BFM rows
' and their HoteCompte entries in one transaction. Every method opens and closes the shared BDD
' connection itself.
Imports System.Collections.Generic

Imports Infragistics.Win.UltraWinGrid

Imports VELRELIA.Data
Imports VELRELIA.Data.Donnee
Imports VELRELIA.Conversion
Imports VELRELIA.Validation

Partial Public Class Journal

#Region "Clotures"

    ''' <summary>
    ''' The argument must hold a DetailCloture, or the CType below throws. Failures are reported
    ''' through detailClo.Error and a False result, not through exceptions. True is returned only
    ''' when every month has committed and the connection has closed.
    ''' </summary>
    Public Shared Function Cloture(ByVal detailCloture As Object) As Boolean

        ' Stays False until the last step, so the label at the end can tell a completed run from
        ' an abandoned one.
        Dim resultatOK As Boolean = False
        Dim numBfm As Integer
        Dim dateDeb As Date
        Dim dateFin As Date
        Dim strSQL As String

        Dim detailClo As DetailCloture = CType(detailCloture, DetailCloture)
        ' When it is -1, the OR number is read from TSC_EtabCompta for the first month. After that
        ' it is advanced locally, so consecutive months get consecutive numbers. For example, with
        ' a stored counter of 12 and two months, the first month gets OR 12 and the second gets OR
        ' 13, and the counter ends at 14.
        Dim numOr As Integer = detailClo.NumOr

        ' Typed as Object, so Visible and AffichProgressBar are resolved late bound at run time.
        Dim barreProgression As Object = Variables.fMain.ProgressBar

        barreProgression.Visible = True

        If BDD.Open() = False Then
            detailClo.Error = BDD.ErrorMessage
            GoTo FinCloture
        End If

        ' Months run in list order, each committed on its own. A failure in a later month leaves
        ' the earlier months closed.
        For numMois As Integer = 0 To detailClo.ListMois.Count - 1

            Dim dateMois As Date = detailClo.ListMois(numMois)

            Dim nbJoursDuMois As Integer = System.DateTime.DaysInMonth(dateMois.Year, dateMois.Month)

            ' The range covers the whole month to the second. For a leap-year February,
            ' DaysInMonth returns 29, so the range runs from the 1st at 00:00:00 to the 29th at
            ' 23:59:59.
            dateDeb = New Date(dateMois.Year, dateMois.Month, 1, 0, 0, 0)
            dateFin = New Date(dateMois.Year, dateMois.Month, nbJoursDuMois, 23, 59, 59)

            ' A new DataSet per month, so the NextId lookups read their single value from
            ' Tables(0), row 0.
            Dim myDbSet As New DataSet

            barreProgression.AffichProgressBar("Clôture BFM " & dateMois.ToString("MMMM yyyy") & " en cours...")

            ' Ouverture d'une transaction avec la base de données 
            If BDD.BeginTransaction(False) = False Then
                detailClo.Error = BDD.ErrorMessage
                ' On this path the connection is closed before the jump to the shared exit.
                BDD.Close()
                GoTo FinCloture
            End If

            '-----------------------------------------------------------------------------------
            ' Numéro BFM
            '-----------------------------------------------------------------------------------

            If BDD.ExecuteStoredProcedure("SELECT NextId('TSC_BFM')", myDbSet, False) = False Then
                detailClo.Error = BDD.ErrorMessage
                GoTo FinCloture
            End If
            ' NextId returns the next key for the BFM table. The same value becomes Bfm_Id of the
            ' new row and the Bfm_Id written to the journal lines below.
            numBfm = CInt(myDbSet.Tables(0).Rows(0).Item(0))

            ' Insertion de la ligne du BFM

            strSQL = "INSERT INTO TSC_Bfm "
            ' Bfm_Num is copied in the same statement from the establishment's current
            ' EtabCompta_Num_Bfm, which is incremented just after. The title is left empty.
            strSQL &= "	(Bfm_Id, Etab_Id, Bfm_Num, Bfm_Titre, Bfm_Date, Bfm_User) "
            strSQL &= "VALUES ("
            strSQL &= numBfm & ", "
            strSQL &= detailClo.EtabId & ", "
            strSQL &= "	(SELECT EtabCompta_Num_Bfm "
            strSQL &= "		FROM TSC_EtabCompta "
            strSQL &= "		WHERE Etab_Id = " & detailClo.EtabId & "), "
            strSQL &= "	'', "
            ' Bfm_Date is the month's last second. DeleteCloture(date, etab) finds BFMs by an
            ' exact match on this value, so it must be given the same timestamp.
            strSQL &= Convert.ToDateBDD(dateFin) & ", "
            strSQL &= Convert.ToTxtBDD(Variables.User_Nom) & " "
            strSQL &= ")"

            If BDD.ExecuteInsert(strSQL, False) = False Then
                detailClo.Error = BDD.ErrorMessage
                GoTo FinCloture
            End If

            ' Suffix for event texts only. It is filled when a specific establishment (not -1) is
            ' being closed and more than one establishment is configured.
            Dim strEtab As String = ""
            If detailClo.EtabId <> -1 Then
                If Variables.ListEtabConfig.Count > 1 Then
                    strEtab = " (" & Variables.ListEtabConfig(detailClo.EtabId).Etab_Nom & ")"
                End If
            End If

            'la procédure a été interrompue par l'utilisateur
            If CType(System.Convert.ChangeType(detailClo.Frm, detailClo.Frm.GetType), Object).resetTraitement Then
                ' The form's resetTraitement flag is polled between steps. When it is set, the
                ' month is abandoned with this message and the exit path runs.
                detailClo.Error = "Annulation du traitement en cours"
                AnnulationCloture()
                GoTo FinCloture
            End If
            '-----------------------------------------------------------------------------------
            ' Mise à jour du numéro du BFM dans TSC_EtabCompta
            '-----------------------------------------------------------------------------------
            strSQL = "UPDATE TSC_EtabCompta "
            strSQL &= " SET "
            strSQL &= "	EtabCompta_Num_Bfm = EtabCompta_Num_Bfm + 1"

            ' Per-establishment numbering applies when the establishment id is nonzero and
            ' ConfigNumBeFqeCommun is false. Otherwise every establishment from
            ' Autorisation.GetListEtab gets +1, so shared counters move in step.
            If detailClo.EtabId <> 0 _
            AndAlso Not CBool(Variables.ListParametre.Item("ConfigNumBeFqeCommun").Parametre_Valeur) Then
                strSQL += " WHERE Etab_Id = " & detailClo.EtabId
            Else
                strSQL += " WHERE Etab_Id IN (" & Autorisation.GetListEtab & ") "
            End If

            If BDD.ExecuteUpdate(strSQL, False) = False Then
                detailClo.Error = BDD.ErrorMessage
                GoTo FinCloture
            End If

            'la procédure a été interrompue par l'utilisateur
            If CType(System.Convert.ChangeType(detailClo.Frm, detailClo.Frm.GetType), Object).resetTraitement Then
                detailClo.Error = "Annulation du traitement en cours"
                AnnulationCloture()
                GoTo FinCloture
            End If


            '-----------------------------------------------------------------------------------
            ' Affectation du Bfm_Id au écritures du BFM dans TSC_Journal
            '-----------------------------------------------------------------------------------
            strSQL = "UPDATE TSC_Journal "
            strSQL &= "SET "
            strSQL &= "	Bfm_Id = " & numBfm & " "
            ' Self-join on Journal_Piece: a piece qualifies when one line is on a 4-prefixed
            ' account and another on a 5 or 7, or a 5 with a 4 or 7, or a 7 with a 4. For example,
            ' a piece with lines on 411 and 512 is stamped, while a piece with only 6xx and 7xx
            ' lines is not. Every line of a qualifying piece gets the Bfm_Id.
            strSQL &= "WHERE Journal_Piece IN "
            strSQL &= "	(SELECT DISTINCT J1.Journal_Piece "
            strSQL &= "		FROM (TSC_Journal AS J1 "
            strSQL &= "			INNER JOIN TSC_Compte AS C1 ON J1.Compte_Id = C1.Compte_Id "
            strSQL &= "			LEFT JOIN TSF_Hote AS H1 ON J1.Hote_Id = H1.Hote_Id "
            strSQL &= "			LEFT JOIN TSF_Jet AS Jet1 ON J1.Jet_Id = Jet1.Jet_Id "
            strSQL &= "			LEFT JOIN TSF_JetDistrib AS JD1 ON Jet1.JetDistrib_Id = JD1.JetDistrib_Id) "
            strSQL &= "			INNER JOIN "
            strSQL &= "				(TSC_Journal AS J2 "
            strSQL &= "					INNER JOIN TSC_Compte AS C2 ON J2.Compte_Id = C2.Compte_Id "
            strSQL &= "       ) "
            strSQL &= "				ON J1.Journal_Piece = J2.Journal_Piece "
            strSQL &= "		WHERE ((C1.Compte_Cpt_Affect LIKE '4%' "
            strSQL &= "				AND (C2.Compte_Cpt_Affect LIKE '5%' "
            strSQL &= "					OR C2.Compte_Cpt_Affect LIKE '7%')) "
            strSQL &= "				OR (C1.Compte_Cpt_Affect LIKE '5%' "
            strSQL &= "					AND (C2.Compte_Cpt_Affect LIKE '4%' "
            strSQL &= "						OR C2.Compte_Cpt_Affect LIKE '7%')) "
            strSQL &= "				OR (C1.Compte_Cpt_Affect LIKE '7%' "
            strSQL &= "					AND C2.Compte_Cpt_Affect LIKE '4%')) "
            ' J1 is tied to the establishment either through its host or through its jet's
            ' distribution. It must also have an action time inside the month.
            strSQL &= "			AND (H1.Etab_Id = " & detailClo.EtabId & " "
            strSQL &= "				OR JD1.Etab_Id = " & detailClo.EtabId & ") "
            strSQL &= "			AND J1.Journal_Date_Heure_Action >= " & Convert.ToDateBDD(dateDeb.ToString) & " "
            strSQL &= "			AND J1.Journal_Date_Heure_Action <= " & Convert.ToDateBDD(dateFin.ToString) & ") "

            ' Execution de la mise à jour
            If BDD.ExecuteUpdate(strSQL, False) = False Then
                detailClo.Error = BDD.ErrorMessage
                GoTo FinCloture

            End If

            'la procédure a été interrompue par l'utilisateur
            If CType(System.Convert.ChangeType(detailClo.Frm, detailClo.Frm.GetType), Object).resetTraitement Then
                detailClo.Error = "Annulation du traitement en cours"
                AnnulationCloture()
                GoTo FinCloture
            End If

            ' Enregistrement de l'événement de clôture dans Evènement.
            Evenement.SetEvenSoft(Acte.Validation_BFM, "Clôture BFM de " & dateFin.ToString("MMMM yyyy") & strEtab)


            '-----------------------------------------------------------------------------------
            ' NUMERO OR
            '-----------------------------------------------------------------------------------
            'Calcul les OR par Compte Affect (différent de 0, JO, JX)
            strSQL = "SELECT ListCompteId, CompteAffect FROM"
            strSQL &= " (SELECT  GROUP_CONCAT(DISTINCT CAST(J1.Compte_Id As Text)) As ListCompteId,"
            strSQL &= "          GROUP_CONCAT(DISTINCT CAST(Compte_Cpt_Affect As Text)) As CompteAffect"
            strSQL &= "   FROM TSC_Journal AS J1"
            strSQL &= "       INNER JOIN TSC_Compte ON J1.Compte_Id = TSC_Compte.Compte_Id"
            strSQL &= "       INNER JOIN TSF_Hote AS H1 ON J1.Hote_Id = H1.Hote_Id"
            strSQL &= "   WHERE Journal_Piece IN "
            'Recherche les pièces comptables d'un F par date d'action et Etab_Id
            strSQL &= " (SELECT Journal_Piece "
            strSQL &= "   FROM TSC_Journal "
            strSQL &= "       INNER JOIN TSC_Compte ON TSC_Journal.Compte_Id = TSC_Compte.Compte_Id"
            strSQL += "   WHERE Compte_Cpt_Affect like '7%' AND Hote_Id Is Not null "
            strSQL += "       AND Journal_Date_Heure_Action >= " & Convert.ToDateBDD(dateDeb)
            strSQL += "       AND Journal_Date_Heure_Action <= " & Convert.ToDateBDD(dateFin)
            strSQL += " )"

            'Etablissement
            If detailClo.EtabId <> -1 Then
                strSQL += " AND H1.Etab_Id = " & detailClo.EtabId
            End If
            strSQL += " GROUP BY Journal_Piece) As maTable "
            strSQL += " GROUP BY ListCompteId, CompteAffect"

            If BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Or')", myDbSet, False) = False Then
                detailClo.Error = BDD.ErrorMessage
                GoTo FinCloture
            End If

            ' numPiece becomes the OR row key (Or_Id) and the Or_Id written to journal lines.
            ' numOr is the separate sequential number stored as Or_Num.
            Dim numPiece As Integer = CInt(myDbSet.Tables(0).Rows(0).Item(0))

            '-----------------------------------------------------------------------------------
            ' Numéro de l'OR
            '-----------------------------------------------------------------------------------
            If numOr = -1 Then
                ' The number is read with the same establishment filter the counter updates use.
                ' With shared numbering, the ORDER BY makes the lowest Etab_Id's counter the one
                ' taken.
                strSQL = "SELECT EtabCompta_Num_Or "
                strSQL &= " FROM TSC_EtabCompta "

                If detailClo.EtabId <> 0 _
                AndAlso Not CBool(Variables.ListParametre.Item("ConfigNumBeFqeCommun").Parametre_Valeur) Then
                    strSQL += " WHERE Etab_Id = " & detailClo.EtabId
                Else
                    strSQL += " WHERE Etab_Id IN (" & Autorisation.GetListEtab & ") "
                End If


                strSQL += " ORDER BY Etab_Id "

                If Not BDD.ExecuteSelect(strSQL, "VisaOR", myDbSet) Then
                    ' Unlike the other failures, this one is shown in a message box and
                    ' detailClo.Error is left unchanged.
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    GoTo FinCloture
                End If

                ' Falls back to 1 when no TSC_EtabCompta row matches.
                numOr = 1
                If myDbSet.Tables("VisaOR").Rows.Count > 0 Then
                    numOr = CInt(myDbSet.Tables("VisaOR").Rows(0).Item(0))
                End If

            End If
            '-----------------------------------------------------------------------------------
            ' INSERTION de la ligne correspondante à l'OR dans TSC_OR
            '-----------------------------------------------------------------------------------
            strSQL = "INSERT INTO TSC_OR "
            ' The OR is linked to this month's BFM through Bfm_Id. Or_Visa is copied from the
            ' establishment's EtabCompta_Visa_Or at insert time.
            strSQL &= "	(Or_Id, Etab_Id, Or_Num, Or_Date, Or_User, Bfm_Id, Or_Visa) "
            strSQL &= " VALUES ("
            strSQL &= CStr(numPiece) & ", "
            strSQL &= CStr(detailClo.EtabId) & ", "
            strSQL &= CStr(numOr) & ", "
            strSQL &= Convert.ToDateBDD(dateFin) & ", "
            strSQL &= Convert.ToTxtBDD(Variables.User_Nom) & ", "
            strSQL &= numBfm & ","
            strSQL += " (SELECT EtabCompta_Visa_Or FROM TSC_EtabCompta WHERE Etab_Id = " & detailClo.EtabId & ")"
            strSQL &= ")"

            If BDD.ExecuteInsert(strSQL, False) = False Then
                detailClo.Error = BDD.ErrorMessage
                GoTo FinCloture

            End If


            '-----------------------------------------------------------------------------------
            ' Mise à jour du numéro de l'OR dans TSC_Journal pour les pièces générées
            '-----------------------------------------------------------------------------------
            strSQL = " UPDATE TSC_Journal"
            strSQL += " SET Or_Id = " & numPiece
            strSQL += "   WHERE Journal_Piece IN "
            strSQL += " ("
            ' The subquery only returns pieces whose Or_Id is still null. Pieces already attached
            ' to an earlier OR keep their value.
            strSQL += GetRequetePieceToCloture(dateDeb, dateFin, detailClo.EtabId)
            strSQL += " )"


            If BDD.ExecuteUpdate(strSQL, False) = False Then
                detailClo.Error = BDD.ErrorMessage
                GoTo FinCloture

            End If

            'mise à jour du numéro de l'OR
            strSQL = "UPDATE TSC_EtabCompta "
            strSQL &= " SET "
            ' The counter is set to numOr + 1 rather than incremented, so a number passed in by
            ' the caller also moves the stored counter. For example, numOr 12 stores 13.
            strSQL &= "	EtabCompta_Num_Or = " & CStr(numOr + 1)

            If detailClo.EtabId <> 0 _
            AndAlso Not CBool(Variables.ListParametre.Item("ConfigNumBeFqeCommun").Parametre_Valeur) Then
                strSQL += " WHERE Etab_Id = " & detailClo.EtabId
            Else
                strSQL += " WHERE Etab_Id IN (" & Autorisation.GetListEtab & ") "
            End If

            If BDD.ExecuteUpdate(strSQL, False) = False Then
                detailClo.Error = BDD.ErrorMessage
                GoTo FinCloture

            End If

            Evenement.SetEvenSoft(Acte.Clôture_OR, "Clôture OR " & CStr(numOr) & " de " & dateFin.ToString("MMMM yyyy") & strEtab)

            'la procédure a été interrompue par l'utilisateur
            If CType(System.Convert.ChangeType(detailClo.Frm, detailClo.Frm.GetType), Object).resetTraitement Then
                detailClo.Error = "Annulation du traitement en cours"
                AnnulationCloture()
                GoTo FinCloture
            End If

            '-----------------------------------------------------------------------------------
            ' Controle des soldes de compte
            '-----------------------------------------------------------------------------------
            If Not ValideCompte(dateDeb, dateFin, detailClo) Then
                ' A failed balance check leaves the month uncommitted, so none of its BFM, OR or
                ' journal changes are kept.
                GoTo FinCloture
            End If

            'la procédure a été interrompue par l'utilisateur
            If CType(System.Convert.ChangeType(detailClo.Frm, detailClo.Frm.GetType), Object).resetTraitement Then
                detailClo.Error = "Annulation du traitement en cours"
                AnnulationCloture()
                GoTo FinCloture
            End If

            ' Commits the month. Only from here on are this month's BFM, OR and counter changes
            ' permanent.
            If Not BDD.CommitTransaction(False) Then
                detailClo.Error = BDD.ErrorMessage
                GoTo FinCloture
            End If

            ' Keeps the local number equal to the counter just written, for the next month.
            numOr += 1

        Next

        ' Déconnexion de la base de donnée
        If BDD.Close() = False Then
            ' Reached only after every month has committed. A close failure still makes the method
            ' return False.
            detailClo.Error = BDD.ErrorMessage
            GoTo FinCloture
        End If

        resultatOK = True

' Every exit path, success or failure, hides the progress bar and calls StopTraitement on the
' form. A failure rolls back the month in progress and closes the connection.
FinCloture:
        If Not resultatOK Then AnnulationCloture()
        barreProgression.Visible = False
        CType(System.Convert.ChangeType(detailClo.Frm, detailClo.Frm.GetType), Object).StopTraitement()

        Return resultatOK

    End Function

    ''' <summary>
    ''' Looks up the BFM with exactly this date and establishment and deletes it through the list
    ''' overload. If no row matches, Rows(0) raises an exception. If several match, only the first
    ''' is passed on.
    ''' </summary>
    Public Shared Sub DeleteCloture(ByVal dateCloture As DateTime, ByVal etabId As Integer)
        Dim strSQL As String = "SELECT Bfm_Id "
        strSQL &= " FROM TSC_Bfm "
        strSQL &= " WHERE Etab_Id = " & etabId
        strSQL &= " AND Bfm_Date = " & Convert.ToDateBDD(dateCloture)

        Dim myDbSet As New DataSet
        If Not BDD.ExecuteSelect(strSQL, "BFM", myDbSet) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        Dim listBfmId As New List(Of String)
        listBfmId.Add(myDbSet.Tables(0).Rows(0).Item("Bfm_Id").ToString())
        DeleteCloture(listBfmId)
    End Sub

    ''' <summary>
    ''' The ids are joined with commas into IN lists, so each entry must be a numeric id. Every
    ''' failure rolls back, closes the connection and rethrows the database message as an exception.
    ''' </summary>
    Public Shared Sub DeleteCloture(ByVal listBfmId As List(Of String))
        Dim myDbSet As New DataSet

        ' Ouverture d'une connexion avec la base de données 
        If BDD.Open() = False Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        If BDD.BeginTransaction(False) = False Then
            Dim sErreur As String = BDD.ErrorMessage
            BDD.Close()
            Throw New Exception(sErreur)
        End If

        '-----------------------------------------------------------------------------------
        ' Suppression du BFM dans la table TSC_Bfm
        '-----------------------------------------------------------------------------------
        Dim strSQL As String = "SELECT Bfm_Id, Etab_Id, Bfm_Date"
        ' The BFM rows are read before deletion, because their Etab_Id and Bfm_Date are still
        ' needed for the event texts and the HoteCompte cleanup in the loop.
        strSQL += " FROM TSC_Bfm "
        strSQL += " WHERE Bfm_Id IN (" & String.Join(",", listBfmId.ToArray) & ")"

        If Not BDD.ExecuteSelect(strSQL, "BFM", myDbSet, False) Then
            Dim sErreur As String = BDD.ErrorMessage
            BDD.RollbackTransaction(False) : BDD.Close()
            Throw New Exception(sErreur)
        End If

        ' Journal lines are unlinked before the BFM rows are deleted, so no line keeps a Bfm_Id
        ' whose row is gone.
        strSQL = "UPDATE TSC_Journal"
        strSQL += " SET"
        strSQL += " Bfm_Id = Null"
        strSQL += " WHERE Bfm_Id IN (" & String.Join(",", listBfmId.ToArray) & ")"

        If Not BDD.ExecuteUpdate(strSQL, False) Then
            Dim sErreur As String = BDD.ErrorMessage
            BDD.RollbackTransaction(False) : BDD.Close()
            Throw New Exception(sErreur)
        End If

        strSQL = "DELETE "
        strSQL += " FROM TSC_Bfm "
        strSQL += " WHERE Bfm_Id IN (" & String.Join(",", listBfmId.ToArray) & ")"

        If Not BDD.ExecuteDelete(strSQL, False) Then
            Dim sErreur As String = BDD.ErrorMessage
            BDD.RollbackTransaction(False) : BDD.Close()
            Throw New Exception(sErreur)
        End If

        ' One pass per deleted BFM: log an event, then remove the HoteCompte entries of that
        ' establishment's hosts recorded at the BFM date.
        For Each dr As DataRow In myDbSet.Tables("BFM").Rows
            Dim strEtab As String = ""
            ' A BFM without an establishment gets no name suffix in its event text.
            If Not IsDBNull(dr.Item("Etab_Id")) Then
                strEtab = " (" & Variables.ListEtabConfig.Item(CLng(dr.Item("Etab_Id"))).Etab_Nom & ")"
            End If

            ' Enregistrement de l'événement de suppression dans Evènement.
            Evenement.SetEvenSoft(Acte.Suppression_BFM, "Suppression BFM et OR de " & CDate(dr.Item("Bfm_Date")).ToString("MMMM yyyy") & strEtab)

            '---------------------------------
            ' DELETE Remboursement HoteCompte
            '---------------------------------
            strSQL = "DELETE "
            strSQL += "   FROM TSC_HoteCompte "
            ' Exact match on the BFM's month-end timestamp. Only entries stored with that very
            ' value are removed.
            strSQL += " WHERE HoteCompte_Date = " & Convert.ToDateBDD(dr.Item("Bfm_Date")) & " "
            strSQL += "   AND Exists ("
            strSQL += " SELECT 1"
            strSQL += "   FROM TSF_Hote AS H "
            strSQL += " WHERE H.Etab_Id = " & dr.Item("Etab_Id")
            strSQL += "   AND H.Hote_Id = TSC_HoteCompte.Hote_Id"
            strSQL += ")"

            If Not BDD.ExecuteDelete(strSQL, False) Then
                Dim sErreur As String = BDD.ErrorMessage
                BDD.RollbackTransaction(False) : BDD.Close()
                Throw New Exception(sErreur)
            End If
        Next

        ' The event records and all deletions for every listed BFM commit together.
        If Not BDD.CommitTransaction(False) Then
            Dim sErreur As String = BDD.ErrorMessage
            BDD.RollbackTransaction(False) : BDD.Close()
            Throw New Exception(sErreur)
        End If

        ' Déconnexion de la base de donnée
        If BDD.Close() = False Then
            Throw New Exception(BDD.ErrorMessage)
        End If


    End Sub

    ''' <summary>
    ''' Returns SQL for a subquery, meant to be embedded in an IN clause, that lists journal pieces
    ''' ready for an OR. A line qualifies when it is on a 7-prefixed account, has a host, has no
    ''' Or_Id yet, has an action time within the range, belongs to etabId through its host, and has
    ''' an allowed CptAffect_Application.
    ''' </summary>
    Public Shared Function GetRequetePieceToCloture(ByVal dateDebut As Date, ByVal dateFin As Date, ByVal etabId As Integer) As String
        Dim strSQL As String

        strSQL = " SELECT Journal_Piece "
        strSQL += "   FROM TSC_Journal "
        strSQL += "       INNER JOIN TSC_Compte ON TSC_Journal.Compte_Id = TSC_Compte.Compte_Id"
        strSQL += "       INNER JOIN TSC_CptAffect ON TSC_Compte.Compte_Id = TSC_CptAffect.Compte_Id"
        strSQL += "       INNER JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id"
        strSQL += "   WHERE Compte_Cpt_Affect like '7%'"
        strSQL += "       AND TSC_Journal.Hote_Id Is Not Null"
        strSQL += "       AND TSC_Journal.Or_Id Is Null"
        strSQL += "       AND Journal_Date_Heure_Action >= " & Convert.ToDateBDD(dateDebut)
        strSQL += "       AND Journal_Date_Heure_Action <= " & Convert.ToDateBDD(dateFin)
        strSQL += "       AND TSF_Hote.Etab_Id = " & etabId

        ' Comma-separated list built from GetCompteAffect results.
        Dim strListCptApp = ""
        Dim listComptesApp As Integer


        ' Fixed set of application ids. Each entry is converted to Appli through CType, so the
        ' spaces after the commas do not matter.
        For Each id As String In "1, 3, 6, 8, 15".Split(","c)

            For Each type As Integer In [Enum].GetValues(GetType(TypeHote))

                ' Trainee hosts are included only when the UseStagiaire parameter is true.
                ' TiersPayant hosts are always skipped.
                If type = TypeHote.Stagiaire AndAlso CBool(Variables.ListParametre.Item("UseStagiaire").Parametre_Valeur) Then
                    'c'est ok, on vérifie ensuite
                ElseIf type = TypeHote.Stagiaire Then
                    Continue For
                ElseIf type = TypeHote.TiersPayant Then
                    'les tiers payants sont traiter par la facturation en générale et n'ont rien a voir ici
                    Continue For
                End If

                listComptesApp = Data.GetCompteAffect(CType(id, Appli), CType(type, TypeHote))

                ' -1 means no value exists for this application and host type, so the pair adds
                ' nothing. For example, two other results, 4 and 9, produce IN (4,9).
                If listComptesApp <> -1 Then

                    If strListCptApp <> "" Then strListCptApp += ","

                    strListCptApp = strListCptApp & listComptesApp

                End If
            Next
        Next

        strSQL += " AND CptAffect_Application IN (" & strListCptApp & ")"

        Return strSQL

    End Function

    ''' <summary>
    ''' Checks each month from the last to the first and stops at the first month that has a pending
    ''' TG entry. Because the filter is DiskTG_Date at or before the month end, the latest month's
    ''' query already covers the rows of every earlier month.
    ''' </summary>
    Public Shared Function IsCloturePossible(ByVal dCloture As DetailCloture) As Boolean

        If BDD.Open() = False Then
            dCloture.Error = BDD.ErrorMessage
            Return False
        End If

        ' Effectue les contrôles mois par mois (du dernier au premier)
        For numMois As Integer = dCloture.ListMois.Count - 1 To 0 Step -1

            Dim dateMois As Date = dCloture.ListMois(numMois)

            Dim nbJoursDuMois As Integer = System.DateTime.DaysInMonth(dateMois.Year, dateMois.Month)
            Dim dateFin As New Date(dateMois.Year, dateMois.Month, nbJoursDuMois, 23, 59, 59)

            Dim myDbSet As New DataSet

            ' Contrôle que la clôture ne doit pas survenir avant les
            ' prélèvements et remboursements fichier TG
            Dim strSql As String = "SELECT * "
            strSql += "FROM TSC_DiskTG "
            strSql += "	INNER JOIN TSF_Hote ON TSC_DiskTG.Hote_Id = TSF_Hote.Hote_Id "
            strSql += "	LEFT JOIN DRC_Creance ON TSC_DiskTG.Creance_Id = DRC_Creance.Creance_Id "
            strSql += "WHERE TSC_DiskTG.DiskTG_Date <= " & Convert.ToDateBDD(dateFin) & " "
            strSql += "	AND ("
            ' An entry without a creance belongs to the establishment of its host. An entry with a
            ' creance belongs to the creance's establishment.
            strSql += "      (TSC_DiskTG.Creance_Id Is     NULL AND TSF_Hote.Etab_Id    = " & dCloture.EtabId & " )"
            strSql += "	    OR "
            strSql += "      (TSC_DiskTG.Creance_Id Is NOT NULL AND DRC_Creance.Etab_Id = " & dCloture.EtabId & " )"
            strSql += "     )"

            If BDD.ExecuteSelect(strSql, "DiskTG", myDbSet) = False Then
                dCloture.Error = BDD.ErrorMessage
                BDD.Close()
                Return False
            End If

            If myDbSet.Tables(0).Rows.Count > 0 Then
                Dim Message As String = ""

                ' Only the first pending row picks the message. Creance_Id tells a temporary entry
                ' from a final one, Disktg_Prelevement tells a prélèvement apart, and for final
                ' entries TypeAvance_Id null means a separate payment, otherwise a refund.
                With myDbSet.Tables(0).Rows(0)
                    ' Enregistrement temporaire
                    If IsDBNull(.Item("Creance_Id")) Then
                        If CBool(.Item("Disktg_Prelevement")) Then
                            Message = "Un prélèvement par fichier TG est en attente de validation dans TURBO-Self."
                        Else
                            Message = "Un remboursement par fichier TG est en attente de validation dans TURBO-Self."
                        End If

                        ' Enregistrement définifif
                    Else
                        If CBool(.Item("Disktg_Prelevement")) Then
                            Message = "Un prélèvement par fichier TG est en attente de validation dans les Droits Constatés."
                        Else
                            ' Paiement séparé
                            If IsDBNull(.Item("TypeAvance_Id")) _
                            Then
                                Message = "Un paiement séparé par fichier TG est en attente de validation dans les Droits Constatés."
                            Else
                                ' Remboursement
                                Message = "Un remboursement par fichier TG est en attente de validation dans les Droits Constatés."
                            End If
                        End If
                    End If

                End With

                ' The connection is closed here because this return skips the close at the end.
                dCloture.Error = Message & vbCrLf & "Cloture impossible."
                BDD.Close()
                Return False
            End If

        Next

        ' Déconnexion de la base de donnée
        If BDD.Close() = False Then
            dCloture.Error = BDD.ErrorMessage
            Return False
        End If

        ' Reached only when no month has a pending TG entry and the connection has closed.
        Return True

    End Function

#End Region

End Class
