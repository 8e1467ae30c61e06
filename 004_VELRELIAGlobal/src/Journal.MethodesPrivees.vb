' Private shared helpers of the Journal class build SQL text by concatenation and run it through
' BDD. ValideCompte lists the account, host and period combinations with journal actions in a date
' range for one establishment. For each one it computes a balance with GetSoldeCompte and writes a
' history row into TSC_HoteCompte, while driving fMain's progress bar and polling the closing form
' for cancellation, which goes through AnnulationCloture. GetNbPassages and GetTotal count or sum
' a host's passages per application, optionally restricted to terminals. EncaissDebit writes a
' cash-collection journal row. Failures surface as dCloture.Error, a message box or a False
' return.
Imports VELRELIA.Data
Imports VELRELIA.VELRELIAString
Imports VELRELIA.Variables
Imports VELRELIA.Systeme
Imports VELRELIA.Formatage
Imports VELRELIA.Articles
Imports VELRELIA.DateTimeFunctions
Imports VELRELIA.Conversion
Imports System.Data.SqlClient
Imports VELRELIA.Message

Partial Public Class Journal

    ''' <summary>
    ''' Returns True only after every selected row has been processed. A select or insert failure,
    ''' or a cancel request, stores a message in dCloture.Error and returns False.
    ''' </summary>
    Private Shared Function ValideCompte(ByVal DateDebut As Date, ByVal DateFin As Date, ByVal dCloture As DetailCloture) As Boolean
        Dim Progression As Decimal
        Dim Row As DataRow
        Dim SQL As String
        Dim ds As DataSet
        Dim Ok As Boolean
        Dim Solde As Integer
        Dim Nb As Integer

        ValideCompte = False
        ds = New DataSet
        SQL = "SELECT DISTINCT TSC_Journal.Compte_Id, TSC_Journal.Hote_Id, DRC_Creance.Periode_Id "
        SQL += "FROM TSC_Journal "
        SQL += "	INNER JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id "
        ' The nested LEFT JOIN keeps journals with no linked claim; their Periode_Id comes back
        ' Null, while linked journals take the period of their claim.
        SQL += " LEFT JOIN (TSC_JournalCreance INNER JOIN DRC_Creance ON DRC_Creance.Creance_Id = TSC_JournalCreance.Creance_Id) ON TSC_JournalCreance.Journal_Id = TSC_Journal.Journal_Id "
        SQL += "WHERE TSC_Journal.Hote_Id IS NOT Null "
        SQL += "	AND TSC_Journal.Compte_Id IS NOT Null "
        ' Both date bounds are inclusive, so actions stamped exactly at DateFin are included.
        SQL += "	AND TSC_Journal.Journal_Date_Heure_Action >= " & Convert.ToDateBDD(DateDebut.ToString) & " "
        SQL += "	AND TSC_Journal.Journal_Date_Heure_Action <= " & Convert.ToDateBDD(DateFin.ToString) & " "
        ' Unlinked journals are matched on the host's establishment; journals linked to a claim
        ' are matched on the claim's establishment instead.
        SQL += "	AND ( "
        SQL += "       (TSC_JournalCreance.JournalCreance_Id Is     Null AND TSF_Hote.Etab_Id    = " & dCloture.EtabId & ") "
        SQL += "	    OR "
        SQL += "       (TSC_JournalCreance.JournalCreance_Id Is Not Null AND DRC_Creance.Etab_Id = " & dCloture.EtabId & ") "
        SQL += "	    ) "
        ' DISTINCT gives one history row per account, host and period. A journal linked to claims
        ' in two periods yields two rows.
        SQL += " ORDER BY Compte_Id, Hote_Id, Periode_Id "

        If BDD.ExecuteSelect(SQL, "Liste", ds, False) = False Then
            dCloture.Error = BDD.ErrorMessage
            Exit Function
        End If

        fMain.ProgressBar.Visible = True
        ' Nb is the divisor for the progress step. With zero rows the loop body never runs, so no
        ' division by zero occurs.
        Nb = ds.Tables(0).Rows.Count
        ' The balance is requested at DateFin plus one second, matching the inclusive upper bound
        ' above. The history row itself is dated DateFin, and a Null period is passed as Nothing.
        For Each Row In ds.Tables(0).Rows
            ' Calcul du nouveau solde du compte
            Solde = GetSoldeCompte(Row.Item("Compte_Id"), Row.Item("Hote_Id"), DateFin.AddSeconds(1), IIf(IsDBNull(Row.Item("Periode_Id")) = True, Nothing, Row.Item("Periode_Id")))
            ' Insertion de l'historique des soldes par compte
            SQL = "INSERT INTO TSC_HoteCompte "
            SQL += "	(Compte_Id, Hote_Id, HoteCompte_Solde, HoteCompte_Date, Periode_Id) "
            SQL += "VALUES("
            SQL += Row.Item("Compte_Id") & ", "
            SQL += Row.Item("Hote_Id") & ", "
            SQL += Solde.ToString & ", "
            SQL += Convert.ToDateBDD(DateFin) & ", "
            ' A missing period is written as the SQL literal Null rather than an empty value,
            ' which would break the statement.
            SQL += IIf(IsDBNull(Row.Item("Periode_Id")) = True, "Null", Row.Item("Periode_Id")) & " "
            SQL += ")"

            If BDD.ExecuteInsert(SQL, False) = False Then
                dCloture.Error = BDD.ErrorMessage
                Exit Function
            End If

            ' Evènement de traitement
            If CType(dCloture.Frm, fCloture).resetTraitement = True Then
                dCloture.Error = "Annulation du traitement en cours"
                AnnulationCloture()
                Exit Function
            End If
            ' With 8 rows each step adds 12.5, so after 3 rows the label reads "37.5%". After the
            ' last row it reads about 100.
            Progression += (100 / Nb)
            fMain.ProgressBar.Position = Progression
            fMain.ProgressBar.LabelMessage = Progression.ToString("0.0") & "%"
        Next

        ValideCompte = True

        fMain.ProgressBar.Visible = False
    End Function

    ''' <summary>
    ''' If ROLLBACK fails, the error is shown and the sub exits without closing the connection or
    ''' hiding the progress bar. The bar is hidden only when the rollback succeeds, or when no
    ''' connection is open.
    ''' </summary>
    Private Shared Sub AnnulationCloture()
        Dim bStart As Boolean

        If BDD.IsOpen = True Then
            bStart = BDD.ExecuteCommand("ROLLBACK", False)
            If bStart = False Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Sub
            End If
            bStart = BDD.Close()
            If bStart = False Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If

        fMain.ProgressBar.Visible = False

    End Sub

    ''' <summary>
    ''' Retourne le nombre total de tous les passages d'un hote pour une application donnée
    ''' </summary>
    ''' <param name="_Appli">Application concernée</param>
    ''' <param name="_Hote_Id">Identifiant de l'hote</param>
    ''' <param name="_Usage">Usage du passage</param>
    ''' <param name="_DateDebut">Date début de la recherche (inclus)</param>
    ''' <param name="_DateFin">Date de fin de la recherche (exlus)</param>
    ''' <param name="_Quota_Borne">Condition du quota</param>
    ''' <returns>Nombre de passages total</returns>
    ''' <remarks>Cette fonction ne tient pas compte des ventes ainsi que du gratuit</remarks>
    Private Shared Function GetNbPassages(ByVal _Appli As Appli, ByVal _Hote_Id As Integer, ByVal _Usage As Usage, ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Quota_Borne As Object) As Integer
        ' Applications not handled below, and failures inside the helpers, leave the count at 0.
        GetNbPassages = 0

        Select Case _Appli
            Case Appli.Self, Appli.Cafeteria
                Dim _Acte As Acte

                _Acte = Data.GetActe(_Appli)

                ' A Null or 0 quota means all terminals. Otherwise the value is a bit mask, and
                ' each terminal number i from 1 to Appli_Nb_Bornes_Used whose bit is set adds its
                ' own count.
                If IsDBNull(_Quota_Borne) = True OrElse _Quota_Borne = 0 Then
                    GetNbPassages = Resto.GetNbPassages(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin)
                Else
                    For i As Integer = 1 To Variables.ListAppli(_Appli).Appli_Nb_Bornes_Used
                        If Convert.IsBitTrue(CType(_Quota_Borne, Integer), i) = True Then GetNbPassages += Resto.GetNbPassages(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin, i)
                    Next
                End If

            Case Appli.Acces
                If IsDBNull(_Quota_Borne) = True OrElse _Quota_Borne = 0 Then
                    GetNbPassages = Acces.GetNbPassages(_Hote_Id, _DateDebut, _DateFin)
                Else
                    ' For access control the quota value is passed as a single reader number, not
                    ' as a mask.
                    GetNbPassages = Acces.GetNbPassages(_Hote_Id, _DateDebut, _DateFin, CType(_Quota_Borne, Integer))
                End If

            Case Appli.Retard
                ' Lateness counts ignore both the usage and the quota.
                GetNbPassages = Retard.GetNbPassages(_Hote_Id, _DateDebut, _DateFin)

            Case Appli.Photocopie
                If IsDBNull(_Quota_Borne) = True OrElse _Quota_Borne = 0 Then
                    ' For photocopies the figure is a copy quantity rather than a number of
                    ' passages.
                    GetNbPassages = Photocop.GetQuantitePhotocop(_Hote_Id, Acte.Photocopie, _Usage, _DateDebut, _DateFin)
                Else
                    For i As Integer = 1 To Variables.ListAppli(_Appli).Appli_Nb_Bornes_Used
                        If Convert.IsBitTrue(CType(_Quota_Borne, Integer), i) = True Then GetNbPassages += Photocop.GetQuantitePhotocop(_Hote_Id, Acte.Photocopie, _Usage, _DateDebut, _DateFin, i)
                    Next
                End If

        End Select

    End Function

    ''' <summary>
    ''' Retourne le montant total de tous les passages d'un hote pour une application 
    ''' </summary>
    ''' <param name="_Appli">Application concernée</param>
    ''' <param name="_Hote_Id">Identifiant de l'hote</param>
    ''' <param name="_Usage">Usage du passage</param>
    ''' <param name="_DateDebut">Date début de la recherche (inclus)</param>
    ''' <param name="_DateFin">Date de fin de la recherche (exlus)</param>
    ''' <param name="_Quota_Borne">Condition du quota</param>
    ''' <returns>Montant des passages total</returns>
    Private Shared Function GetTotal(ByVal _Appli As Appli, ByVal _Hote_Id As Integer, ByVal _Usage As Usage, ByVal _DateDebut As Date, ByVal _DateFin As Date, ByVal _Quota_Borne As Object) As Integer
        Dim SQL As String
        Dim Join As String
        Dim Where As String
        Dim ds As DataSet

        Join = ""
        Where = ""

        ' Each application adds its detail-table join plus an optional terminal filter, which is
        ' appended after the common WHERE clause.
        Select Case _Appli
            Case Appli.Self, Appli.Cafeteria
                Join += "	INNER JOIN TSC_JournalResto ON TSC_Journal.Journal_Id = TSC_JournalResto.Journal_Id "
                If IsDBNull(_Quota_Borne) = True OrElse _Quota_Borne = 0 Then
                    Where = ""
                Else
                    For i As Integer = 1 To Variables.ListAppli(_Appli).Appli_Nb_Bornes_Used
                        If Convert.IsBitTrue(CType(_Quota_Borne, Integer), i) = True Then
                            If Where = "" Then
                                ' Selected terminals are ORed inside one parenthesis. Terminals 1
                                ' and 3 give " AND (…Borne = 1 OR …Borne = 3 ) ".
                                Where = " AND (TSC_JournalResto.JournalResto_Borne = " & i & " "
                            Else
                                Where = Where & " OR TSC_JournalResto.JournalResto_Borne = " & i & " "
                            End If
                        End If
                    Next
                    ' The closing parenthesis is added only if some terminal matched. If no bit is
                    ' set in range, no terminal filter is applied at all.
                    Where = Where & IIf(Where = "", "", ") ")
                End If

            Case Appli.Acces
                Join += "	INNER JOIN ACC_Passage ON TSC_Journal.Journal_Num_Serie = ACC_Passage.Passage_Num_Serie "
                If IsDBNull(_Quota_Borne) = True OrElse _Quota_Borne = 0 Then
                    Where = ""
                Else
                    ' As in GetNbPassages, the access quota is compared directly to a reader id.
                    Where = "	AND ACC_Passage.Lecteur_Id = " & _Quota_Borne & " "
                End If

            Case Appli.Photocopie
                Join += "	INNER JOIN TSC_JournalPhotocopie ON TSC_Journal.Journal_Id = TSC_JournalPhotocopie.Journal_Id "
                If IsDBNull(_Quota_Borne) = True OrElse _Quota_Borne = 0 Then
                    Where = ""
                Else
                    For i As Integer = 1 To Variables.ListAppli(_Appli).Appli_Nb_Bornes_Used
                        If Convert.IsBitTrue(CType(_Quota_Borne, Integer), i) = True Then
                            If Where = "" Then
                                Where = " AND (TSC_JournalPhotocopie.JournalPhotocopie_Borne = " & i & " "
                            Else
                                Where = Where & " OR TSC_JournalPhotocopie.JournalPhotocopie_Borne = " & i & " "
                            End If
                        End If
                    Next
                    Where = Where & IIf(Where = "", "", ") ")
                End If

        End Select

        ' SUM returns Null when nothing matches, which the final line turns into 0.
        SQL = "SELECT SUM(Journal_Mnt_Debit) As TotalPassage "
        SQL += "FROM TSC_Journal "
        SQL += Join
        SQL += "WHERE TSC_Journal.Journal_Passage_Ok "
        SQL += "	AND TSC_Journal.Hote_Id = " & _Hote_Id & " "
        ' Lateness has no case here or above, so its total is filtered only by host, usage and
        ' dates.
        Select Case _Appli
            Case Appli.Cafeteria
                SQL += " AND TSC_Journal.Journal_Acte = " & Acte.Restaurant
            Case Appli.Self
                SQL += " AND TSC_Journal.Journal_Acte = " & Acte.Self
            Case Appli.Photocopie
                SQL += " AND TSC_Journal.Journal_Acte = " & Acte.Photocopie
            Case Appli.Acces
                SQL += " AND TSC_Journal.Journal_Acte = " & Acte.Acces
        End Select
        ' Both -1 and Usage.Tous mean no usage filter.
        If _Usage <> -1 Then
            If _Usage <> Usage.Tous Then SQL += "	AND TSC_Journal.Journal_Usage = " & _Usage & " "
        End If
        SQL += "	AND TSC_Journal.Journal_Date_Heure_Action >= " & Convert.ToDateBDD(_DateDebut.ToString) & " "
        ' A default date for _DateFin leaves the range open-ended. Otherwise the range is
        ' start-inclusive and end-exclusive, unlike ValideCompte's inclusive bounds.
        If _DateFin <> Nothing Then SQL += "	AND TSC_Journal.Journal_Date_Heure_Action < " & Convert.ToDateBDD(_DateFin.ToString) & " "
        SQL += Where

        ds = New DataSet
        If BDD.ExecuteSelect(SQL, "TotalPassage", ds) = False Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' On failure the error is shown and the function returns the default 0, which callers
            ' cannot tell from an empty total.
            Exit Function
        End If

        ' The Null-to-zero conversion covers the empty-sum case.
        Return Convert.SiDbNull(ds.Tables(0).Rows(0).Item("TotalPassage"), Convert.RetourDbNull.Zero)

    End Function


    ''' <summary>
    ''' Retourne si l'insertion de l'encaissement a pu s'effectuer.
    ''' </summary>
    ''' <param name="_Journal_Id">Identifiant du journal</param>
    ''' <param name="_CompteDebit_Id">Identifant du compte déstimataire de l'encaissement</param>
    ''' <param name="_Mnt_Debit">Montant de l'encaissement</param>
    ''' <param name="_Date_Heure">Date du crédit</param>
    ''' <param name="_Detail_Vente">Détail de l'encaisement</param>
    ''' <param name="_TypeEncaissement">Type d'encaissement</param>
    ''' <param name="_Hote_Id">Hote_Id de l'encaissement (facultatif)</param>
    ''' <param name="_Caution_Id">Caution_Id de l'encaissement (facultatif)</param>
    ''' <returns>Retourne un true si la procédure s'est correctement déroulée, false sinon</returns>
    Private Shared Function EncaissDebit(ByVal _Journal_Id As Integer, ByVal _CompteDebit_Id As Integer, ByVal _Journal_Piece As Integer, ByVal _Mnt_Debit As Integer, ByVal _Date_Heure As DateTime, ByVal _Detail_Vente As String, ByVal _TypeEncaissement As TypeEncaiss, ByVal _Hote_Id As Integer, ByVal _Caution_Id As Integer, ByVal _Jet_Id As Integer) As Boolean
        Dim SQL As String

        SQL = "INSERT INTO TSC_Journal "
        SQL += "	(Journal_Id, Hote_Id, Jet_Id, Caution_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id) "
        SQL += "VALUES ("
        SQL += _Journal_Id & ", "
        ' The encashment type chooses the owner columns. CJ fills Jet_Id and leaves Hote_Id Null,
        ' Caution adds Caution_Id, and every other type keeps only Hote_Id.
        SQL += IIf(_TypeEncaissement = TypeEncaiss.CJ, "Null", _Hote_Id) & ", "
        SQL += IIf(_TypeEncaissement = TypeEncaiss.CJ, _Jet_Id, "Null") & ", "
        SQL += IIf(_TypeEncaissement = TypeEncaiss.Caution, _Caution_Id, "Null") & ", "
        SQL += Convert.ToTxtBDD(Variables.User_Nom) & ", "
        SQL += _Journal_Piece & ", "
        ' Tariff, usage, credit, VAT, prior-balance, mode and anomaly fields do not apply to an
        ' encashment. They are written as Null, and the tariff label as an empty string.
        SQL += "Null, "
        SQL += "'', "
        SQL += "Null, "
        SQL += "Null, "
        SQL += "Null, "
        SQL += "Null, "
        SQL += "Null, "
        SQL += "Null, "
        SQL += CType(Acte.Encaissement, Integer) & ", "
        SQL += Convert.ToTxtBDD(_Detail_Vente) & ", "
        SQL += _Mnt_Debit & ", "
        ' Journal_Date_Heure records when the row was written, while Journal_Date_Heure_Action
        ' takes the supplied date. The action date is the one GetTotal and ValideCompte filter on.
        SQL += Convert.ToDateBDD(Now.ToString) & ", "
        SQL += Convert.ToDateBDD(_Date_Heure) & ", "
        SQL += _CompteDebit_Id & " "
        SQL += ")"
        ' On failure no message is shown here, and the reason stays in BDD.ErrorMessage for the
        ' caller.
        If BDD.ExecuteInsert(SQL, False) = False Then Return False

        Return True
    End Function

End Class
