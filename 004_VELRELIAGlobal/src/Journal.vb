' Shared helpers over the TSC_Journal table that delete restaurant passages, gather the data for a
' payment receipt, describe how much of a quota is left, and read back the latest charged passage
' at a terminal. Every method builds its SQL as concatenated text and runs it through
' BDD.ExecuteSelect or BDD.ExecuteDelete. On failure it shows BDD.ErrorMessage in a message box
' instead of throwing. DeleteLastPassage finds the row to remove and hands its serial and host to
' DeletePassage. DeletePassage reads the passage's date and usage before deleting, so it can write
' a record event naming them. GetEtatQuota relies on GetPeriodeQuota, GetNbPassages and GetTotal
' for the period and the consumption figures.
Imports VELRELIA.Variables
Imports VELRELIA.Conversion
Imports VELRELIA.Erreur
Imports VELRELIA.Config
Imports VELRELIA.Ressources

Partial Public Class Journal

#Region "Propriétés"
#End Region

#Region "Méthodes Privées"
#End Region

#Region "Méthodes Partagées"

    ''' <summary>
    ''' Shared ResourceManager over the Anomalie resources in the assembly holding
    ''' Ressources.Ressources; it is created once with the class and shared by all callers.
    ''' </summary>
    Private Shared rmAnomalie As New System.Resources.ResourceManager("VELRELIA.Ressources.Anomalie", GetType(Ressources.Ressources).Assembly)

    ' GESTION DU PASSAGE ******************************************************

    ' METHODE DELETEPASSAGE
    ' Cette méthode permet de supprimer un passage du journal.
    ' Fonctionne avec le Num_Serie remonté par le lecteur ou par recherche sur carte 2
    Public Shared Sub DeletePassage(ByVal _NumSerie As String)

        ' Passing -1 as the host makes both the read and the DELETE filter on the serial number
        ' alone, so every journal row with that serial is removed. It also means no record event
        ' is written, so the act value passed here is never used.
        DeletePassage(_NumSerie, -1, -1)    ' Numéro de compte invalide (<0)

    End Sub

    ' METHODE DELETEPASSAGE
    ' Cette méthode permet de supprimer un passage du journal en spécifiant un numéro de compte
    ' Fonctionne avec le Num_Serie remonté par le lecteur ou par recherche sur carte 2
    Public Shared Sub DeletePassage(ByVal _NumSerie As String, ByVal Hote_Id As Integer, _
                                    ByVal _Acte As Acte)

        ' Receives the passage's date and usage before the DELETE runs, because those values are
        ' gone once the row is removed and the event text needs them.
        Dim dtsData As DataSet

        'Le numéro de série doit être numérique avant d'être placé dans la requête
        Dim lNumSerie As Long
        ' A serial that is not a whole number, such as "12A4" or an empty string, ends the call
        ' silently with nothing deleted and no message. A parsed value also keeps only digits in
        ' the SQL text.
        If Not Long.TryParse(_NumSerie, lNumSerie) Then
            Exit Sub
        End If

        'Récupérer l'information sur le passage à supprimer
        'Si Hote_Id est défini
        dtsData = New DataSet
        Dim strSQL As String
        ' If several rows share the serial (and host), only the first returned row is used later
        ' for the event text.
        strSQL = "  SELECT Journal_Date_Heure_Action, Journal_Usage " & _
                 " FROM TSC_Journal " & _
                 " WHERE Journal_Num_Serie = " & lNumSerie
        ' Uses the same host filter as the DELETE, so the row described in the event belongs to
        ' the set actually removed.
        If Hote_Id <> -1 Then
            strSQL = strSQL & " AND Hote_Id = " & Hote_Id
        End If
        ' A failed read only shows the error; the delete still runs, and the event then falls back
        ' to the generic text because the Passage table is missing or empty.
        If Not BDD.ExecuteSelect(strSQL, "Passage", dtsData) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If

        ' Removes every TSC_Journal row carrying this serial, optionally narrowed to one host
        ' below.
        strSQL = "DELETE " & _
                 "FROM TSC_Journal " & _
                 "WHERE Journal_Num_Serie = " & lNumSerie & " "

        'Si Hote_Id n'est pas à -1 (compte externe)
        If Hote_Id <> -1 Then
            strSQL = strSQL & " AND Hote_Id = " & Hote_Id
        End If

        ' No record event is written when the delete fails; the user only sees the database error.
        If Not BDD.ExecuteDelete(strSQL) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            'Suppression OK, événement de fiche
            If Hote_Id <> -1 Then   'Si compte externe (hote_id = -1) on n'ajoute pas d'événement
                ' The detailed event text needs a Passage row with a non-null action date; any
                ' other outcome uses the plain message in the Else branch.
                If dtsData IsNot Nothing AndAlso _
                    dtsData.Tables.Contains("Passage") AndAlso _
                    dtsData.Tables("Passage").Rows.Count > 0 AndAlso _
                    Not IsDBNull(dtsData.Tables("Passage").Rows(0)("Journal_Date_Heure_Action")) Then
                    'Récupération de la date du repas supprimée
                    Dim _DateRepas As DateTime = CDate(dtsData.Tables("Passage").Rows(0)("Journal_Date_Heure_Action"))
                    'Récupération de l'usage supprimé
                    Dim strUsage As String = ""
                    ' The stored usage value is used as the resource key. Any exception from the
                    ' lookup is swallowed, leaving strUsage empty, so the event still reads
                    ' "Suppression d'un passage du" followed by the short date.
                    Try
                        Dim rmUsage As New System.Resources.ResourceManager("VELRELIA.Ressources.Usage", GetType(Ressources.Ressources).Assembly)
                        strUsage = rmUsage.GetString(dtsData.Tables("Passage").Rows(0)("Journal_Usage")) & " "
                    Catch
                    End Try
                    'Ajout de l'evenement
                    Evenement.SetEvenFiche(Hote_Id, _Acte, "Suppression d'un passage " & strUsage & "du " & _DateRepas.ToShortDateString)
                Else
                    ' Reached when the pre-delete read found nothing usable; the event is still
                    ' recorded, just without usage or date.
                    Evenement.SetEvenFiche(Hote_Id, _Acte, "Suppression d'un passage")
                End If
            End If
        End If

    End Sub

    ' METHODE DELETELASTPASSAGE
    ' Cette méthode permet de supprimer le dernier passage au restaurant effectue
    ' pour un usager et un type de repas donnés.
    Public Shared Function DeleteLastPassage(ByVal Num_Borne As Integer, ByVal _Usage As Usage, ByVal _Acte As Acte, _
                                             ByRef _NumSerie As Long, ByRef _bCJ As Boolean) As Boolean

        ' Receives the single row selected below, which identifies the passage to delete.
        Dim dtsData As New DataSet

        'On récupère le dernier passage passé pour cet hôte et cet usage
        Dim _BitAnomalie As Integer = Anomalie.Theorique
        ' The subquery takes the highest Journal_Id among today's passages for this usage,
        ' terminal and act. Only rows that have a TSC_JournalResto entry qualify because of the
        ' inner join. A row is skipped when its anomaly value shares a bit with the Theorique
        ' mask; with a mask of 4, for instance, a value of 6 is skipped while 3 or NULL is kept.
        ' The outer query then returns that row's serial and host.
        Dim strSQL As String =
                    "SELECT Journal_Num_Serie, Hote_Id " & _
                    "   FROM TSC_Journal WHERE Journal_Id = (" & _
                    "       SELECT Max(TSC_Journal.Journal_Id) " & _
                    "           FROM TSC_Journal " & _
                    "       INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id" & _
                    "           WHERE ((Journal_Anomalie & " & _BitAnomalie.ToString() & ") = 0 " & _
                    " or Journal_Anomalie  is null)" & _
                    "               AND Date(Journal_Date_Heure_Action) = Date(" & _
                    Convert.ToDateBDD(DateTime.Now.ToShortDateString()) & ")" & _
                    "               AND Journal_Usage = " & _Usage & _
                    "               AND JournalResto_Borne = " & Num_Borne & _
                    "               AND Journal_Acte = " & _Acte & _
                    " )"
        'La requete intégre la valeur associée au masque _BitAnomalie permettant d'isoler 
        'les passages non bloquants vis-a-vis des anomalies théoriques.

        If Not BDD.ExecuteSelect(strSQL, "Passage", dtsData) Then
            ' A failed query returns False without touching the ByRef outputs, so callers must not
            ' read _NumSerie or _bCJ in that case.
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            ' When no row qualifies, Max returns NULL, the outer query matches nothing and the
            ' function returns False. A NULL Hote_Id is passed on as -1, so DeletePassage deletes
            ' by serial only and writes no event.
            If (dtsData.Tables(0).Rows.Count > 0) Then
                'Supprimer l'Enreg
                Journal.DeletePassage(dtsData.Tables(0).Rows(0)("Journal_Num_Serie").ToString(), _
                                      IIf(IsDBNull(dtsData.Tables(0).Rows(0)("Hote_Id")), -1, dtsData.Tables(0).Rows(0)("Hote_Id")), _
                                      _Acte)
                ' The outputs are filled after the delete from the row read earlier. _bCJ is True
                ' exactly when that passage had no host.
                _NumSerie = dtsData.Tables(0).Rows(0)("Journal_Num_Serie")
                _bCJ = IsDBNull(dtsData.Tables(0).Rows(0)("Hote_Id"))
            Else
                Return False
            End If

        End If
        ' True only means a passage was found and handed to DeletePassage; that method reports its
        ' own errors and returns no status.
        Return True
    End Function

    'FIN GESTION DU PASSAGE **************************************************

    ' MÉTHODE EDITIONRECUENCAISSEMENT
    ' Cette méthode permet de récupérer dans un DataSet les données nécessaires
    ' à l'édition d'un reçu d'encaissement.
    ' Elle retourne nothing en cas d'erreur d'exécution de la requête.
    Public Shared Function EditionReçuEncaissement(ByVal iJournalId As Integer, _
                                                   ByVal iJournalPiece As Integer, _
                                                   ByVal iHoteId As Integer, _
                                                   ByVal eTypeEncaissement As TypeEncaiss) As DataSet

        'Déclaration d'un dataset qui recevra les données de sortie
        Dim dtsData As DataSet = Nothing
        'Déclaration d'une chaîne qui contiendra la requête SQL
        Dim strSQL As String = String.Empty

        'Affectation du dataset
        dtsData = New DataSet

        'Affectation de la chaîne SQL
        'On récupère d'abord les infos de l'établissement à la date du paiement
        strSQL = " SELECT " & _
                 " TSF_Etab.Etab_Nom, " & _
                 " TSF_EtabInfos.EtabInfos_Adr1, TSF_EtabInfos.EtabInfos_Adr2, " & _
                 " TSF_EtabInfos.EtabInfos_Cp, TSF_EtabInfos.EtabInfos_Ville, " & _
                 " TSF_Hote.Hote_Id, TSF_Hote.Hote_EleNom, TSF_Hote.Hote_ElePre, TSF_Hote.Hote_Carte, " & _
                 " TSF_Division.Division_DivCod, TSF_Regime.Regime_Lib, " & _
                 " CASE Hote_Elecom" & _
                 "   WHEN " & TypeHote.Eleve & " THEN Hote_Elenom" & _
                 "   ELSE TSF_HoteInfos.HoteInfos_Erenom" & _
                 " END AS HoteInfos_Erenom," & _
                 " CASE Hote_Elecom" & _
                 "   WHEN " & TypeHote.Eleve & " THEN Hote_Elepre" & _
                 "   ELSE TSF_HoteInfos.HoteInfos_Erepre" & _
                 " END AS HoteInfos_Erepre," & _
                 " TSF_HoteInfos.HoteInfos_Ereadr1, TSF_HoteInfos.HoteInfos_Ereadr2, " & _
                 " TSF_HoteInfos.HoteInfos_Erecld, TSF_HoteInfos.HoteInfos_Erelcom, " & _
                 " (SELECT FLOAT8(Sum(TSC_Journal.Journal_Mnt_Debit))/100 AS Journal_Mnt_Debit " & _
                 " FROM TSC_Journal " & _
                 " WHERE	TSC_Journal.Journal_Piece = " & iJournalPiece & ") As Journal_Mnt_Debit," & _
                 " (SELECT Compte_Lib " & _
                 " FROM TSC_Journal " & _
                 "	INNER JOIN TSC_Compte ON TSC_Compte.Compte_Id = TSC_Journal.Compte_Id " & _
                 " WHERE	TSC_Journal.Journal_Id = " & iJournalId & ") As Compte_Lib," & _
                 " (SELECT Journal_Date_Heure_Action " & _
                 " FROM TSC_Journal " & _
                 " WHERE	TSC_Journal.Journal_Id = " & iJournalId & ") As Date_Heure," & _
                 " TSC_JournalEncaiss.Journal_Id, JournalEncaiss_Etab_Payeur, " & _
                 " JournalEncaiss_Lieu_Compens, JournalEncaiss_Num_Chq, JournalEncaiss_Tireur" & _
                 " FROM TSF_Hote" & _
                 "	LEFT JOIN TSC_JournalEncaiss ON TSC_JournalEncaiss.Journal_Id = " & iJournalId & _
                 "	INNER JOIN TSF_HoteInfos ON TSF_Hote.HoteInfos_Id = TSF_HoteInfos.HoteInfos_Id " & _
                 "	INNER JOIN TSF_Etab ON TSF_Etab.Etab_Id = TSF_Hote.Etab_Id " & _
                 "	INNER JOIN TSF_EtabInfos ON TSF_Etab.EtabInfos_Id = TSF_EtabInfos.EtabInfos_Id " & _
                 "	LEFT JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id " & _
                 "	LEFT JOIN TSF_Regime ON TSF_Hote.Regime_Id = TSF_Regime.Regime_Id " & _
                 " WHERE	TSF_Hote.Hote_Id = " & iHoteId

        'Execution de la requête
        If Not BDD.ExecuteSelect(strSQL, "Encaissement", dtsData) Then
            'Si erreur d'exécution de la requête
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' A failed header query abandons the whole receipt and returns Nothing, so callers
            ' must test for Nothing. On success the Encaissement table holds the host and
            ' establishment identity, the payer name, and the piece's total debit. Amounts are
            ' stored in hundredths and divided by 100 as FLOAT8, so a sum of 1250 reads 12.5. The
            ' payer name is the pupil's own name when the host type is Eleve and the HoteInfos
            ' name otherwise. Cheque columns come through a LEFT JOIN and are null for payments
            ' without them.
            Return Nothing
        End If

        'On récupère les infos sur les comptes concernés par l'encaissement
        strSQL = "  SELECT TSC_Journal.Journal_Id, TSC_Journal.Journal_Piece, TSC_Journal.Hote_Id," & _
                 " TSC_Journal.Compte_Id, TSC_Compte.Compte_Cpt_Affect, "
        ' For DRC receipts, each line's label comes from the debt linked through
        ' TSC_JournalCreance, aliased to Compte_Lib so the receipt reads the same column either
        ' way.
        If eTypeEncaissement = TypeEncaiss.DRC Then
            strSQL &= " DRC_Creance.Creance_Lib AS Compte_Lib, "
        Else
            strSQL &= " TSC_Compte.Compte_Lib AS Compte_Lib, "
        End If
        ' The balance after each line is derived as before plus credit, e.g. 2000 and 500 in
        ' hundredths give 25.0. The host join is a LEFT JOIN, so lines without a host keep a null
        ' NomPrenom.
        strSQL &= " Hote_Elenom || ' ' || Hote_Elepre As NomPrenom, " & _
                 " FLOAT8(TSC_Journal.Journal_Solde_Avant)/100 AS Journal_Solde_Avant, " & _
                 " FLOAT8(TSC_Journal.Journal_Mnt_Credit)/100 AS Journal_Mnt_Credit, " & _
                 " FLOAT8((Journal_Solde_Avant + Journal_Mnt_Credit))/100 AS Journal_Solde_Apres " & _
                 " FROM TSC_Journal " & _
                 "	INNER JOIN TSC_Compte ON TSC_Compte.Compte_Id = TSC_Journal.Compte_Id "
        ' These inner joins mean a DRC receipt lists only credit lines that are tied to a debt.
        If eTypeEncaissement = TypeEncaiss.DRC Then
            strSQL &= " INNER JOIN TSC_JournalCreance ON TSC_JournalCreance.Journal_Id = TSC_Journal.Journal_Id "
            strSQL &= " INNER JOIN DRC_Creance ON DRC_Creance.Creance_Id = TSC_JournalCreance.Creance_Id "
        End If
        ' Keeps only the credit side of the piece (lines with no debit amount), ordered by the
        ' account's assignment code.
        strSQL &= "	LEFT JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id " & _
                 " WHERE Journal_Piece = " & iJournalPiece & _
                 "   AND TSC_Journal.Journal_Mnt_Debit Is Null" & _
                 " ORDER BY TSC_Compte.Compte_Cpt_affect "

        'Execution de la requête
        If Not BDD.ExecuteSelect(strSQL, "LignesDetailEncaissement", dtsData) Then
            ' The second query failing also returns Nothing, discarding the header already loaded
            ' into dtsData.
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        'On récupère les articles achetés
        strSQL = "  SELECT Article_Id, Article_Nom, COUNT(Conso_Id) as NbArticles " & _
                 " FROM TSC_Journal " + _
                 "   INNER JOIN ART_Conso USING (Journal_Id) " + _
                 "   INNER JOIN ART_Article USING (Article_Id) " + _
                 " WHERE Journal_Acte = " & Acte.ACVENTECMPT & _
                 "   AND (Journal_Date_Heure_Action, Compte_Id, Hote_Id) IN " & _
                 "(SELECT Journal_Date_Heure_Action, Compte_Id, Hote_Id " & _
                 "FROM TSC_Journal WHERE Journal_Acte = " & Acte.ACVENTEART & _
                 " AND Journal_Piece = " & iJournalPiece & ") "

        ' Consumptions are matched to the piece through the timestamp, account and host they share
        ' with the piece's article-sale rows. Each article's consumption count then becomes the
        ' quantity bought.
        strSQL = strSQL & " GROUP BY Article_Id, Article_Nom " & _
                          " ORDER BY Article_Nom "
        ' A failure here also returns Nothing even though the first two tables were filled.
        If Not BDD.ExecuteSelect(strSQL, "ArticlesAchetes", dtsData) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        ' On success the DataSet carries the tables Encaissement, LignesDetailEncaissement and
        ' ArticlesAchetes, filled in that order.
        Return dtsData
    End Function

    ''' <summary>
    ''' Returns display text: "Inactif" when no quota period covers the day, "Quota atteint" once
    ''' the limit is reached, otherwise "Reste" followed by what remains. The quota arguments are
    ''' Objects that may hold DBNull, and the arithmetic on them is late-bound.
    ''' </summary>
    Public Shared Function GetEtatQuota(ByVal _Jour As Date, ByVal _Hote_Id As Integer, _
                                        ByVal _Appli As Appli, ByVal _Usage As Usage, _
                                        ByVal _Quota_Frequence As Object, ByVal _Quota_Debut As Object, _
                                        ByVal _Quota_Fin As Object, ByVal _Quota_Qte As Object, _
                                        ByVal _Quota_Mnt As Object, ByVal _Quota_Borne As Object) As String
        'Fonction qui renvoie l'état d'un quota
        'ETAT_QUOTA_INACTIF             = Inactif
        'ETAT_QUOTA_ATTEINT             = Quota atteint
        'ETAT_QUOTA_PARTIEL             = Reste <mnt ou qte>
        'ETAT_QUOTA_VIDE                = Vide

        Dim _PeriodeDebut As Date
        Dim _PeriodeFin As Date

        ' GetPeriodeQuota turns the frequency and quota start/end into the period containing
        ' _Jour; False means the quota does not apply that day.
        If Not GetPeriodeQuota(_Jour, _Quota_Frequence, _Quota_Debut, _Quota_Fin, _PeriodeDebut, _PeriodeFin) Then
            GetEtatQuota = "Inactif"
            Exit Function
        End If

        ' A non-null quantity limit takes precedence and counts passages; the amount limit is used
        ' only when the quantity is DBNull. With a quantity of 5 and 3 passages the result is
        ' "Reste 2/5"; 5 or more gives "Quota atteint".
        If Not IsDBNull(_Quota_Qte) Then
            Dim _NbPassage As Integer = GetNbPassages(_Appli, _Hote_Id, _Usage, _PeriodeDebut, _PeriodeFin, _Quota_Borne)
            If _NbPassage >= _Quota_Qte Then
                GetEtatQuota = "Quota atteint"
            Else
                GetEtatQuota = String.Format("Reste {0}/{1}", _Quota_Qte - _NbPassage, _Quota_Qte)
            End If
        Else
            ' The amount branch sums spending over the same period and terminal filter. A limit of
            ' 1000 with 250 spent shows AmountToDecimal of 750 over that of 1000, each followed by
            ' the currency symbol.
            Dim _Total As Integer = GetTotal(_Appli, _Hote_Id, _Usage, _PeriodeDebut, _PeriodeFin, _Quota_Borne)
            If _Total >= _Quota_Mnt Then
                GetEtatQuota = "Quota atteint"
            Else
                GetEtatQuota = String.Format("Reste {0}" & VELRELIA.Environnement.Environnement.GetCurrencySymbol() & "/{1}" & VELRELIA.Environnement.Environnement.GetCurrencySymbol(), Convert.AmountToDecimal(_Quota_Mnt - _Total), Convert.AmountToDecimal(_Quota_Mnt))
            End If
        End If
    End Function

    ''' <summary>
    ''' Reports who made the most recent successful charge passage for a usage at one terminal on
    ''' the given day, through the ByRef arguments.
    ''' </summary>
    Public Shared Sub GetLastPassage(ByVal _DateRepas As Date, ByVal _Usage As Usage, ByVal _Borne As Integer, _
                               ByRef _Hote_EleNom As String, ByRef _Hote_ElePre As String, ByRef _Hote_Carte As Integer, _
                               ByRef _Hote_Carte2 As String, ByRef _Hote_EleCom As TypeHote, ByRef _Etab_Nom As String, _
                               ByRef _Division_Divcod As String)

        ' Only passages flagged Journal_Passage_Ok with a restaurant entry and a known host are
        ' eligible; the division is optional through the LEFT JOIN.
        Dim strSQL As String = "SELECT TSF_Hote.Hote_EleNom, TSF_Hote.Hote_ElePre, TSF_Hote.Hote_Carte, TSF_Hote.Hote_Carte2, TSF_Hote.Hote_EleCom, TSF_Etab.Etab_Nom, TSF_Division.Division_Divcod " & _
            "FROM TSC_Journal " & _
            "INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id " & _
            "INNER JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id " & _
            "INNER JOIN TSF_Etab ON TSF_Hote.Etab_Id = TSF_Etab.Etab_Id " & _
            "LEFT JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id " & _
            "WHERE TSC_Journal.Journal_Passage_Ok "
        ' Rows that carry a Jet_Id are excluded.
        strSQL = strSQL & _
        "AND TSC_Journal.Jet_Id IS Null "
        strSQL = strSQL & _
        "AND TSC_Journal.Journal_Acte = " & Acte.ACCONTRCHARGE & " "
        strSQL = strSQL & _
        "AND TSC_Journal.Journal_Usage = " & _Usage & " "
        strSQL = strSQL & _
        "AND TSC_JournalResto.JournalResto_Borne = " & _Borne & " "
        ' The lower bound and the next-day upper bound form a half-open range, so any time on
        ' _DateRepas matches while midnight of the next day does not.
        strSQL = strSQL & _
        "AND TSC_Journal.Journal_Date_Heure_Action >= " & _
        Convert.ToDateBDD(_DateRepas.ToShortDateString()) & " "
        strSQL = strSQL & _
        "AND TSC_Journal.Journal_Date_Heure_Action < " & _
        Convert.ToDateBDD(_DateRepas.AddDays(1).ToShortDateString()) & " "
        ' Newest first, so row 0 below is the last passage of the day.
        strSQL = strSQL & _
        "ORDER BY TSC_Journal.Journal_Date_Heure_Action DESC "
        Dim dtsData As DataSet = New DataSet
        ' After a failed read the DataSet has no table, so execution falls into the blank branch
        ' below instead of failing on Tables(0).
        If Not BDD.ExecuteSelect(strSQL, "Passage", dtsData) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
        ' With no passage or a failed read, the outputs are blanked and the type is reset to Eleve.
        If dtsData.Tables.Count = 0 OrElse dtsData.Tables(0).Rows.Count = 0 Then
            _Hote_EleNom = ""
            _Hote_ElePre = ""
            _Hote_Carte = 0
            _Hote_Carte2 = ""
            _Hote_EleCom = TypeHote.Eleve
            _Etab_Nom = ""
            _Division_Divcod = ""
        Else
            ' Only the newest row is read; later rows of the same day are ignored.
            Dim dtrData As DataRow = dtsData.Tables(0).Rows(0)
            _Hote_EleNom = IIf(IsDBNull(dtrData("Hote_EleNom")), "", dtrData("Hote_EleNom"))
            _Hote_ElePre = IIf(IsDBNull(dtrData("Hote_ElePre")), "", dtrData("Hote_ElePre"))
            ' A NULL card number yields Nothing, which becomes 0 for this Integer.
            _Hote_Carte = IIf(IsDBNull(dtrData("Hote_Carte")), Nothing, dtrData("Hote_Carte"))
            _Hote_Carte2 = IIf(IsDBNull(dtrData("Hote_Carte2")), "", dtrData("Hote_Carte2"))
            ' A NULL host type yields Nothing, which becomes the zero value of TypeHote rather
            ' than the explicit Eleve used when no row exists.
            _Hote_EleCom = IIf(IsDBNull(dtrData("Hote_EleCom")), Nothing, dtrData("Hote_EleCom"))
            _Etab_Nom = IIf(IsDBNull(dtrData("Etab_Nom")), "", dtrData("Etab_Nom"))
            _Division_Divcod = IIf(IsDBNull(dtrData("Division_Divcod")), "", dtrData("Division_Divcod"))
        End If
    End Sub


#End Region

End Class
