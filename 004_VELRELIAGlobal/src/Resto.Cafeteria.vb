' Records cafeteria passages, remote pre-orders and surcharges (majorations) in the database. The
' first SavePassageCafet writes the journal entry through SavePassageSelf. It then nets return
' rows out of the article list and inserts one CFT_Conso row per consumed unit, links formula
' components to their parent consumption, and stamps TSC_JournalResto with the tray flag and any
' pre-order id. InsertOrUpdatePrecommande nets the same article list the same way but sends the
' result to the REST service; the id it returns is what SavePassageCafet later stores.
' SaveMajoration compares the passage's anomaly bits with the host's configured surcharges and
' writes a credit and a debit journal row for each one that applies and is not yet recorded that
' day. Database failures show a message box (only when requested, for SaveMajoration) and make the
' method return False.
Imports VELRELIA.Main
Imports VELRELIA.Database
Imports VELRELIA.DataClass
Imports VELRELIA.Data
Imports VELRELIA.Ressources
Imports VELRELIA.Configuration
Imports VELRELIA.Conversion
Imports VELRELIA.TSDSC_Comptes
Imports VELRELIA.TSDSC_Founiture
Imports VELRELIA.TSDSC_Journal
Imports System.Drawing
Imports VELRELIA.TSFR_ForfaitDetail
Imports VELRELIA.TSDSC_NonComptes
Imports LitJson
Imports VELRELIA.TeamBoxClientWS

Partial Public Class Resto

#Region "Cafeteria"
    ''' <summary>
    ''' Enregistrement d'un passage cafétéria
    ''' </summary>
    ''' <param name="_Hote_Id">Id d'un hôte</param>
    ''' <param name="_ListeArticles">Liste des articles consommés</param>
    ''' <param name="_Usage">Usage</param>
    ''' <param name="_Prix_Montant">Prix du passage</param>
    ''' <param name="_Date_Passage">Date du passage</param>
    ''' <param name="_Hote_Mode">Mode d'un hôte</param>
    ''' <param name="_Regime_Id">Régime Id</param>
    ''' <param name="_Num_Borne">Numéro de borne</param>
    ''' <param name="_Compte_Id4">Compte Id 4</param>
    ''' <param name="_Compte_Id7">Compte Id 7</param>
    ''' <param name="_Solde">Solde d'un hôte sur le compte 7</param>
    ''' <param name="_Tarif_Num_Tarif">Numéro de tarif d'un usager</param>
    ''' <param name="_Tarif_Lib">Libellé de tarif d'un usager</param>
    ''' <param name="_Anomalie">Anomalies trouvées</param>
    ''' <param name="_Detail">Détail d'enregistrement, servant en cas d'exception de l'application</param>
    ''' <param name="_Local">Enregistrement locale ou cloud</param>
    ''' <param name="_NumSerie">Numéro de série des bornes enregistrement</param>
    ''' <param name="_Aide">Aide à la navigattion</param>
    ''' <param name="_Forfait_Module">Numéro du forfait</param>
    ''' <param name="_Num_Ticket">Numéro de ticket</param>
    ''' <param name="_Num_Service">Numéro de service</param>
    ''' <param name="_RepriseTicket">Sauvgarder la reprise de ticket</param>
    ''' <returns>True si ok sinon False</returns>
    Public Shared Function SavePassageCafet( _
                                          ByVal _Hote_Id As Integer, _
                                          ByVal _ListeArticles As DataTable, _
                                          ByVal _Usage As Usage, _
                                          ByVal _Prix_Montant As Integer, _
                                          ByVal _Date_Passage As DateTime, _
                                          ByVal _Hote_Mode As Mode, _
                                          ByVal _Regime_Id As Integer, _
                                          ByVal _Num_Borne As Integer, _
                                          ByVal _Compte_Id4 As Integer, _
                                          ByVal _Compte_Id7 As Integer, _
                                          ByVal _Solde As Integer, _
                                          ByVal _Tarif_Num_Tarif As String, _
                                          ByVal _Tarif_Lib As String, _
                                          ByVal _Anomalie As Int64, _
                                          ByVal _Detail As String, _
                                          ByVal _Local As Boolean, _
                                          ByVal _NumSerie As String, _
                                          ByVal _Aide As Boolean, _
                                          ByVal _Forfait_Module As Integer, _
                                          ByVal _Num_Ticket As Integer, _
                                          ByVal _Num_Service As Integer, _
                                          ByVal _RepriseTicket As Boolean, _
                                          ByVal _Precommande_Id As Integer) As Boolean
        Dim SQL As String
        Dim conso As Integer
        ' Holds the article rows that produce consumption records: rows with zero or positive
        ' points, or discount rows, whose amount is not negative. Negative rows are left out here
        ' and used only for netting below.
        Dim lSupprimer As List(Of DataRow) = New List(Of DataRow)
        Dim sMssgErreur As String

        ' The class 4 and class 7 accounts must be different ids. A match is refused before any
        ' database or REST work, with a message box, and the method returns False.
        If _Compte_Id4 = _Compte_Id7 Then
            sMssgErreur = "Impossible d'enregistrer le passage." & vbCrLf
            sMssgErreur = sMssgErreur & "Les comptes de classe 4 et 7 sont identiques (=" & _Compte_Id4 & ")"
            MessageBox.Show(sMssgErreur, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Dim cfgStocks As Object = False

        ' Asks the cafeteria REST service for this host's configuration. The flag becomes True
        ' only when the reply's configStocks value prints as "True"; a Nothing reply leaves it
        ' False.
        Dim apiConfig As LitJson.JsonData = TeamBoxClientWS.RestCall("/cafeteria/config?hoteId=" & _Hote_Id)
        If apiConfig IsNot Nothing Then
            If apiConfig("configStocks").ToString = "True" Then
                cfgStocks = True
            End If
        End If

        ' On a ticket resumption, every TSC_Journal row carrying this terminal serial number is
        ' deleted before the passage is written again. A failed delete stops the save before any
        ' new row is written.
        If _RepriseTicket Then
            SQL = "DELETE "
            SQL = SQL & " FROM TSC_Journal "
            SQL = SQL & " WHERE Journal_Num_Serie = " & Convert.ToTxtBDD(_NumSerie)
            If Not BDD.ExecuteDelete(SQL, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If

        ' Declared without a value and read after the call as the id of the new journal entry, so
        ' SavePassageSelf must fill it by reference for the consumption rows and the JournalResto
        ' update to point at the right entry.
        Dim Journal_Id As Integer
        ' Writes the journal part of the passage with the Cafeteria act, passing the forfait
        ' module number, ticket number and service number through. If this returns False, no
        ' consumption rows are written and the method returns False.
        If SavePassageSelf(BDD, True, _Hote_Id, Acte.Cafeteria, _Usage, _Prix_Montant, _Date_Passage, _Hote_Mode, _
                           _Regime_Id, _Num_Borne, _Compte_Id4, _Compte_Id7, _Solde, _Tarif_Num_Tarif, _Tarif_Lib, _
                           _Anomalie, _Detail, _Local, _NumSerie, _Aide, _Forfait_Module, True, Journal_Id, _Num_Ticket, _Num_Service, False, Nothing) Then

            Dim bPltStd As Boolean = False

            ' Example: a row with 2 points and price "3.50" is kept. A row with -1 point and price
            ' "-3.50" that is not a discount is skipped. A discount row is kept whatever its
            ' points, as long as its price text does not start with "-".
            For j As Integer = 0 To _ListeArticles.Rows.Count - 1
                Dim row As DataRow = _ListeArticles.Rows(j)
                If row("Article_Nb_Points") >= 0 OrElse row("Remise") = True Then
                    ' pas de montant négatif
                    If Not row("Prix_Montant").ToString.StartsWith("-") Then
                        lSupprimer.Add(row)
                    End If
                End If
            Next

            ' Every kept row is turned into consumption records, after any matching return row has
            ' been subtracted from its quantity.
            For Each del As DataRow In lSupprimer
                ' Finds return rows for the same article: negative points, or zero points with a
                ' price text starting with "-" (LIKE with the '*' wildcard), excluding discounts.
                ' Only the first match is used.
                Dim rows() As DataRow = _ListeArticles.Select("(Article_Nb_Points < 0 OR (Article_Nb_Points = 0 AND Prix_Montant LIKE '-*')) AND Article_Id = " & del("Article_Id") & " AND Not Remise")
                If rows.Length = 0 Then
                    conso = del("Nb_Article")
                Else
                    ' Example: kept row Nb_Article 3, return row Nb_Article 1, so conso is 2. The
                    ' return row is removed from the caller's table so it cannot be subtracted
                    ' again from a second row for the same article. A result of zero or less makes
                    ' the insert loop below run no times.
                    conso = del("Nb_Article") - rows(0)("Nb_Article")
                    _ListeArticles.Rows.Remove(rows(0))
                End If

                Dim Interdit As Integer = 0
                ' A formula component (Formule_Id set, Formule False) is linked to its parent. The
                ' parent is the highest Conso_Id already written for this journal whose article is
                ' the formula's own article. The parent row must therefore come earlier in the
                ' list; otherwise the query finds nothing, Interdit stays 0 and the link is
                ' written as Null.
                If del.Table.Columns.Contains("Formule_Id") AndAlso Not IsDBNull(del("Formule_Id")) AndAlso Not IsDBNull(del("Formule")) AndAlso del("Formule") = False Then
                    ' Recherche de la conso parente
                    SQL = "SELECT MAX(Conso_Id) As Conso_Formule_Id "
                    SQL = SQL & " FROM CFT_Conso c"
                    SQL = SQL & " INNER JOIN CFT_Formule f ON f.Article_Id = c.Article_Id"
                    SQL = SQL & " WHERE c.Journal_Id = " & Journal_Id
                    SQL = SQL & " AND f.Formule_Id = " & del("Formule_Id")
                    Dim dsSql As New DataSet
                    If Not BDD.ExecuteSelect(SQL, "ArticleFormule", dsSql, False) Then
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                    If dsSql.Tables(0).Rows.Count > 0 AndAlso Not IsDBNull(dsSql.Tables(0).Rows(0)("Conso_Formule_Id")) Then
                        Interdit = dsSql.Tables(0).Rows(0)("Conso_Formule_Id")
                    End If
                End If

                ' One CFT_Conso row is inserted per unit, each carrying the full unit price and
                ' points. Example: conso 2 at "3.50" gives two rows, each with the integer form of
                ' 3.50 from AmountToInteger.
                For i As Integer = 1 To conso
                    SQL = "INSERT INTO CFT_Conso "
                    SQL = SQL & "(Conso_Id, Journal_Id, Article_Id, Conso_Article, Conso_Mnt, Conso_Prix_Revient, Conso_Nb_Point, Tva_Taux, Conso_Conso_Id) "
                    SQL = SQL & "VALUES ("
                    SQL = SQL & "NextId('CFT_Conso'), "
                    SQL = SQL & Journal_Id & ", "
                    SQL = SQL & del("Article_Id") & ", "
                    SQL = SQL & Convert.ToTxtBDD(del("Article_Lib").ToString.Trim) & ", "
                    SQL = SQL & Convert.AmountToInteger(del("Prix_Montant")) & ", "
                    ' DBNull cost price and VAT rate are written as the SQL literal Null instead
                    ' of a value.
                    SQL = SQL & IIf(IsDBNull(del("Article_Prix_Revient")), "Null", del("Article_Prix_Revient")) & ","
                    SQL = SQL & del("Article_Nb_Points") & ","
                    SQL = SQL & IIf(IsDBNull(del("Tva_Taux")), "Null", del("Tva_Taux")) & ","
                    SQL = SQL & IIf(Interdit = 0, "Null", Interdit)
                    SQL = SQL & ")"
                    If Not BDD.ExecuteInsert(SQL, False) Then
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If
                Next

                ' Turns True as soon as any processed row has Article_Plateau True and never turns
                ' back. This happens even when that row's conso was zero or less.
                If bPltStd = False Then
                    bPltStd = del("Article_Plateau")
                End If
            Next

            ' Updates the restaurant side of the journal entry. The Boolean is concatenated as its
            ' text, True or False. precommande_id is written only for a positive id, so 0 or the
            ' -1 failure value from InsertOrUpdatePrecommande leave that column untouched.
            SQL = " UPDATE TSC_JournalResto"
            SQL = SQL & " SET JournalResto_Cft_Plateau = " & bPltStd
            If (_Precommande_Id > 0) Then
                SQL = SQL & " ,precommande_id = " & _Precommande_Id
            End If

            SQL = SQL & " WHERE Journal_Id = " & Journal_Id


            If Not BDD.ExecuteUpdate(SQL, False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Return True

        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Overload without an article list. It only works out the forfait value and hands the passage
    ''' to SavePassageSelf, passing -1 for the ticket and service numbers and the caller's tray flag
    ''' as is.
    ''' </summary>
    Public Shared Function SavePassageCafet( _
                                          ByVal _Hote_Id As Integer, _
                                          ByVal _Acte As Acte, _
                                          ByVal _Usage As Usage, _
                                          ByVal _Prix_Montant As Integer, _
                                          ByVal _Date_Passage As DateTime, _
                                          ByVal _Hote_Mode As Mode, _
                                          ByVal _Regime_Id As Integer, _
                                          ByVal _Num_Borne As Integer, _
                                          ByVal _Compte_Id4 As Integer, _
                                          ByVal _Compte_Id7 As Integer, _
                                          ByVal _Solde As Integer, _
                                          ByVal _Tarif_Num_Tarif As String, _
                                          ByVal _Tarif_Lib As String, _
                                          ByVal _Anomalie As Int64, _
                                          ByVal _Detail As String, _
                                          ByVal _Local As Boolean, _
                                          ByVal _NumSerie As String, _
                                          ByVal _Aide As Boolean, _
                                          ByVal _PltStd As Boolean) As Boolean

        Dim sMssgErreur As String

        ' Same guard as the first overload: identical class 4 and class 7 ids stop the save with a
        ' message box.
        If _Compte_Id4 = _Compte_Id7 Then
            sMssgErreur = "Impossible d'enregistrer le passage." & vbCrLf
            sMssgErreur = sMssgErreur & "Les comptes de classe 4 et 7 sont identiques (=" & _Compte_Id4 & ")"
            MessageBox.Show(sMssgErreur, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        Dim SQL As String
        Dim ds As DataSet
        Dim AideHote As Integer

        ' Only hosts in ForfaitModule mode read their profile's forfait module. A DBNull value
        ' becomes 0 through SiDbNull, and every other mode passes 0.
        If _Hote_Mode = Mode.ForfaitModule Then
            SQL = "SELECT HoteProfil_Forfait_Module "
            SQL = SQL & "FROM TSF_HoteProfil "
            SQL = SQL & "WHERE Hote_Id = " & _Hote_Id & " "
            ds = New DataSet
            If Not BDD.ExecuteSelect(SQL, "Liste", ds) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            AideHote = Convert.SiDbNull(ds.Tables(0).Rows(0)("HoteProfil_Forfait_Module"), Convert.RetourDbNull.Zero)
        Else
            AideHote = 0
        End If

        ' Filled by SavePassageSelf but not used further here, since this overload writes no
        ' consumption rows.
        Dim Journal_Id As Integer
        Return SavePassageSelf(BDD, True, _Hote_Id, _Acte, _Usage, _Prix_Montant, _Date_Passage, _Hote_Mode, _
                               _Regime_Id, _Num_Borne, _Compte_Id4, _Compte_Id7, _Solde, _Tarif_Num_Tarif, _Tarif_Lib, _
                               _Anomalie, _Detail, _Local, _NumSerie, _Aide, AideHote, True, Journal_Id, -1, -1, _PltStd, Nothing)

    End Function

    ''' <summary>
    ''' Builds a pre-order from the article list and sends it to the REST service. A positive
    ''' _Precommande_Id updates that pre-order; otherwise a new one is created. Returns the
    ''' pre-order id, or -1 when the service reports an error.
    ''' </summary>
    Public Shared Function InsertOrUpdatePrecommande(_Hote_Id As Integer, _ListeArticles As DataTable, _Usage As Usage, _Prix_Montant As Integer, _Date_Passage As DateTime, _Precommande_Id As Integer) As Integer
        Dim lSupprimer As List(Of DataRow) = New List(Of DataRow)
        ' Same row selection as SavePassageCafet: non-negative points or discount rows whose
        ' amount does not start with "-".
        For j As Integer = 0 To _ListeArticles.Rows.Count - 1
            Dim row As DataRow = _ListeArticles.Rows(j)
            If row("Article_Nb_Points") >= 0 OrElse row("Remise") = True Then
                ' pas de montant négatif
                If Not row("Prix_Montant").ToString.StartsWith("-") Then
                    lSupprimer.Add(row)
                End If
            End If
        Next
        Dim precommande As Precommande

        ' The amount arrives as an integer in hundredths and is sent as a decimal value. Example:
        ' 450 becomes 4.5.
        Dim montant As Double = _Prix_Montant / 100

        If _Precommande_Id > 0 Then

            ' An existing pre-order only needs its id and new amount; the article lines are added
            ' below.
            precommande = New PrecommandeMaj(_Precommande_Id, montant, True)
        Else
            ' A new pre-order needs the host's card and name fields, read from the host REST
            ' endpoint. The passage date is sent as text in day/month/year form.
            Dim hoteInfos As JsonData = TeamBoxClientWS.RestCall("/hote/" & _Hote_Id & "?isHoteId=true")
            precommande = New PrecommandeAjout(hoteInfos("hoteCarte"), hoteInfos("hoteElenom"), hoteInfos("hoteElepre"), _Date_Passage.ToString("dd/MM/yyyy"), _Usage, montant, True)


        End If


        For Each del As DataRow In lSupprimer
            ' Nets return rows exactly as in SavePassageCafet, removing each matched return row
            ' from the caller's table.
            Dim rows() As DataRow = _ListeArticles.Select("(Article_Nb_Points < 0 OR (Article_Nb_Points = 0 AND Prix_Montant LIKE '-*')) AND Article_Id = " & del("Article_Id") & " AND Not Remise")
            Dim conso As Integer
            If rows.Length = 0 Then
                conso = del("Nb_Article")
            Else
                conso = del("Nb_Article") - rows(0)("Nb_Article")
                _ListeArticles.Rows.Remove(rows(0))
            End If
            ' Only rows that are not formula headers and keep a positive quantity are sent.
            ' Example: 3 ordered minus 3 returned gives 0, so the article is left out.
            If del("Formule") = False AndAlso conso > 0 Then

                ' A Formule_Id that is present, not DBNull and not -1 makes the line a formula
                ' component; any other case is sent as a plain article with its quantity.
                If del.Table.Columns.Contains("Formule_Id") AndAlso Not IsDBNull(del("Formule_Id")) AndAlso del("Formule_Id") <> -1 Then

                    precommande.AddArticle(New ArticleFormule(del("Article_Id"), del("Formule_Id"), conso))
                Else
                    precommande.AddArticle(New Article(del("Article_Id"), conso))
                End If

            End If
        Next
        Dim result As DataClass.Resultat
        ' PUT for an update keeps the caller's id. POST for a creation takes the id from the
        ' service's result value.
        If _Precommande_Id > 0 Then
            result = TeamBoxClientWS.RestCallPut("/cafeteria/precommande", LitJson.JsonMapper.ToJson(precommande))
        Else
            result = TeamBoxClientWS.RestCallPost("/cafeteria/precommande", LitJson.JsonMapper.ToJson(precommande))
            _Precommande_Id = result.value
        End If
        ' Any ERREUR result, from either call, makes the method return -1 instead of an id.
        If result.resultat = DataClass.Resultat.ERREUR Then
            _Precommande_Id = -1
        End If


        Return _Precommande_Id

    End Function

#End Region

    ''' <summary>
    ''' Enregistrement d'une majoration
    ''' </summary>
    ''' <param name="_Hote_Id">Id de l'hôte considéré</param>
    ''' <param name="_Prix_Montant">Montant du passage</param>
    ''' <param name="_Usage">Usage</param>
    ''' <param name="_Date_Passage">Date du passage</param>
    ''' <param name="_Compte_Id4">N° Id du compte à enregistrer</param>
    ''' <param name="_Compte_Id7">N° Id du compte à enregistrer</param>
    ''' <param name="_Anomalie">Anomalies trouvées à contrôlner pour voir s'il y a une majoration</param>
    ''' <param name="_Detail">Détail de l'enregistrement. Cela sert en cas d'exception pendant l'application</param>
    ''' <param name="_Local">Enregistrement local ou cloud</param>
    ''' <param name="_NumSerie">Numéro de série de la borne</param>
    ''' <param name="_Rapport">Rapport d'enregistrement</param>
    ''' <returns>True si ok sinon False</returns>
    Public Shared Function SaveMajoration( _
                                        ByVal _Hote_Id As Integer, _
                                        ByVal _Prix_Montant As Integer, _
                                        ByVal _Usage As Usage, _
                                        ByVal _Date_Passage As DateTime, _
                                        ByVal _Compte_Id4 As Integer, _
                                        ByVal _Compte_Id7 As Integer, _
                                        ByVal _Anomalie As Int64, _
                                        ByVal _Detail As String, _
                                        ByVal _Local As Boolean, _
                                        ByVal _NumSerie As String, Optional ByVal _Rapport As clsRapport = Nothing) As Boolean

        ' Uses the shared BDD connection and turns message boxes on. The target overload takes the
        ' amount before the host id, the reverse of this method's order. Both are Integer, so
        ' swapping them would still compile.
        Return SaveMajoration( _
                              BDD, _
                                True, _
                              _Prix_Montant, _
                              _Hote_Id, _
                              _Usage, _
                              _Date_Passage, _
                              _Compte_Id4, _
                              _Compte_Id7, _
                              _Anomalie, _
                              _Detail, _
                              _Local, _
                              _NumSerie, _
                              _Rapport)

    End Function

    ''' <summary>
    ''' Enregistrement d'une majoration sur une base donnée
    ''' </summary>
    ''' <param name="_BDD">Base de données</param>
    ''' <param name="_MessageErreur">Affichage des messages d'erreur</param>
    ''' <param name="_Prix_Montant">Montant du passage</param>
    ''' <param name="_Hote_Id">Id de l'hôte considéré</param>
    ''' <param name="_Usage">Usage</param>
    ''' <param name="_Date_Passage">Date du passage</param>
    ''' <param name="_Compte_Id4">N° Id du compte à enregistrer</param>
    ''' <param name="_Compte_Id7">N° Id du compte à enregistrer</param>
    ''' <param name="_Anomalie">Anomalies trouvées</param>
    ''' <param name="_Detail">Détail de l'enregistrement</param>
    ''' <param name="_Local">Enregistrement local ou cloud</param>
    ''' <param name="_NumSerie">Numéro de série de la borne</param>
    ''' <param name="_Rapport">Rapport d'enregistrement</param>
    ''' <returns>True si une majoration a été enregistrée sinon False</returns>
    Public Shared Function SaveMajoration( _
                                        ByVal _BDD As BddNpgsql, _
                                        ByVal _MessageErreur As Boolean, _
                                        ByVal _Prix_Montant As Integer, _
                                        ByVal _Hote_Id As Integer, _
                                        ByVal _Usage As Usage, _
                                        ByVal _Date_Passage As DateTime, _
                                        ByVal _Compte_Id4 As Integer, _
                                        ByVal _Compte_Id7 As Integer, _
                                        ByVal _Anomalie As Int64, _
                                        ByVal _Detail As String, _
                                        ByVal _Local As Boolean, _
                                        ByVal _NumSerie As String, Optional ByVal _Rapport As clsRapport = Nothing) As Boolean

        ' Holds the last surcharge amount computed. When several surcharges apply in one call, the
        ' final report shows only the last one.
        Dim Montant As Integer = 0
        Dim bMajoration As Boolean

        bMajoration = False
        ' Without a report argument, lines go to the shared Rapport.
        If _Rapport Is Nothing Then
            _Rapport = Rapport
        End If

        ' A zero anomaly value skips all queries: nothing is written, NotInsertMajoration is
        ' reported and False is returned.
        If _Anomalie <> 0 Then
            ' Lists every surcharge linked to this host through TSC_HoteMajoration.
            Dim SQL As String = "SELECT TSC_Majoration.* "
            SQL = SQL & " FROM TSC_HoteMajoration "
            SQL = SQL & " LEFT JOIN TSC_Majoration ON TSC_HoteMajoration.Majoration_Id = TSC_Majoration.Majoration_Id"
            SQL = SQL & " WHERE Hote_Id = " & _Hote_Id
            Dim dsMajo As New DataSet
            If Not _BDD.ExecuteSelect(SQL, "Majoration", dsMajo) Then
                If _MessageErreur Then
                    MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                End If
                Return False
            End If

            If dsMajo.Tables(0).Rows.Count > 0 Then
                Dim dsPiece As New DataSet
                ' One piece number is drawn before any anomaly bit is checked. It is shared by
                ' every credit and debit row written in this call.
                If Not _BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", dsPiece, False) Then
                    If _MessageErreur Then
                        MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    End If
                    Return False
                End If

                Dim Majoration_Objet As Integer
                Dim Journal_Piece As Integer = CInt(dsPiece.Tables(0).Rows(0)(0))

                For Each row As DataRow In dsMajo.Tables(0).Rows
                    Majoration_Objet = CInt(row("Majoration_Objet"))
                    ' Maps the surcharge's object number to its anomaly flag. A surcharge applies
                    ' only when that bit is set in _Anomalie.
                    Dim anomalieMajo As Anomalie = Data.GetAnomalie(CType(Majoration_Objet, Majoration))
                    If Convert.IsBitTrue(_Anomalie, anomalieMajo) Then
                        ' Majoration déjà enregistrée ce jour ?
                        SQL = "SELECT Journal_Id FROM TSC_Journal "
                        SQL = SQL & " WHERE Journal_Usage = " & _Usage
                        SQL = SQL & " AND Journal_Acte = " & Acte.Majoration
                        SQL = SQL & " AND Hote_Id = " & _Hote_Id
                        SQL = SQL & " AND Journal_Majoration = " & Majoration_Objet
                        SQL = SQL & " AND Journal_Date_Heure_Action::Date = " & Convert.ToDateBDD(_Date_Passage.ToString) & "::Date"
                        Dim dsExiste As New DataSet
                        If Not _BDD.ExecuteSelect(SQL, "ExisteMajo", dsExiste) Then
                            If _MessageErreur Then
                                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                            End If
                            Return False
                        End If

                        If dsExiste.Tables(0).Rows.Count = 0 Then
                            Dim rmMajoration As New System.Resources.ResourceManager("VELRELIA.Ressources.Majoration", GetType(Ressources.Ressources).Assembly)
                            ' The amount comes from the passage price together with the row's
                            ' Majoration_Montant and Majoration_Type.
                            Montant = Data.CalculMajoration(_Prix_Montant, CInt(row("Majoration_Montant")), CType(row("Majoration_Type"), MajorationType))

                            ' Crédit sur le compte de classe 7
                            SQL = "INSERT INTO TSC_Journal "
                            SQL = SQL & "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Usage, Journal_Mnt_Credit, Journal_Acte, Journal_Detail, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok, Journal_Majoration) "
                            SQL = SQL & "VALUES ("
                            SQL = SQL & "NextId('TSC_Journal'), "
                            SQL = SQL & _Hote_Id & ", "
                            SQL = SQL & Convert.ToTxtBDD(User_Nom) & ", "
                            SQL = SQL & Journal_Piece & ", "
                            SQL = SQL & _Usage & ", "
                            SQL = SQL & Montant & ", "
                            SQL = SQL & Acte.Majoration & ", "
                            SQL = SQL & Convert.ToTxtBDD("Majoration " & rmMajoration.GetString(Majoration_Objet.ToString)) & ", "
                            SQL = SQL & Convert.ToDateBDD(Now.ToString) & ", "
                            SQL = SQL & Convert.ToDateBDD(_Date_Passage.ToString) & ", "
                            SQL = SQL & _Compte_Id7 & ", "
                            SQL = SQL & _Local & ", "
                            SQL = SQL & Convert.ToTxtBDD(_NumSerie) & ", "
                            SQL = SQL & "True, "
                            SQL = SQL & Majoration_Objet
                            SQL = SQL & ")"
                            If Not _BDD.ExecuteInsert(SQL, False) Then
                                If _MessageErreur Then
                                    MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                                ' On failure the report gets a red line with the amount in decimal
                                ' form, and the method returns False.
                                _Rapport.Add(rmErreur.GetString("InsertMajorationCpt7Ko") & " (" & Convert.AmountToDecimal(Montant) & ")", Color.Red)
                                Return False
                            End If

                            ' Débit sur le compte de classe 4
                            SQL = "INSERT INTO TSC_Journal "
                            SQL = SQL & "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Usage, Journal_Mnt_Debit, Journal_Acte, Journal_Detail, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok, Journal_Majoration) "
                            SQL = SQL & "VALUES ("
                            SQL = SQL & "NextId('TSC_Journal'), "
                            SQL = SQL & _Hote_Id & ", "
                            SQL = SQL & Convert.ToTxtBDD(User_Nom) & ", "
                            SQL = SQL & Journal_Piece & ", "
                            SQL = SQL & _Usage & ", "
                            SQL = SQL & Montant & ", "
                            SQL = SQL & Acte.Majoration & ", "
                            SQL = SQL & Convert.ToTxtBDD("Majoration " & rmMajoration.GetString(Majoration_Objet.ToString)) & ", "
                            SQL = SQL & Convert.ToDateBDD(Now.ToString) & ", "
                            SQL = SQL & Convert.ToDateBDD(_Date_Passage.ToString) & ", "
                            SQL = SQL & _Compte_Id4 & ", "
                            SQL = SQL & _Local & ", "
                            SQL = SQL & Convert.ToTxtBDD(_NumSerie) & ", "
                            SQL = SQL & "True, "
                            SQL = SQL & Majoration_Objet
                            SQL = SQL & ")"
                            If Not _BDD.ExecuteInsert(SQL, False) Then
                                If _MessageErreur Then
                                    MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                End If
                                _Rapport.Add(rmErreur.GetString("InsertMajorationCpt4Ko") & " (" & Convert.AmountToDecimal(Montant) & ")", Color.Red)
                                Return False
                            End If

                            ' Set only after both rows of a pair are written, so True means at
                            ' least one full surcharge was recorded.
                            bMajoration = True
                        End If
                    End If
                Next
            End If
        End If

        ' Every path that reaches here adds one summary line to the report; the amount shown is
        ' that of the last surcharge written.
        If Not bMajoration Then
            _Rapport.Add(rmErreur.GetString("NotInsertMajoration"))
        Else
            _Rapport.Add(rmErreur.GetString("InsertMajorationOk") & " (" & Convert.AmountToDecimal(Montant) & ")")
        End If
        Return bMajoration

    End Function

End Class
