' Sets up the accounting for articles sold: it finds or creates a class-4 account, links the
' class-4 and class-7 accounts to every establishment for each customer category, and turns
' positive class-4 balances into sales. All three functions are private and shared, and read or
' write through BDD with hand-built SQL. Any failed query shows BDD.ErrorMessage in a message box
' before returning a failure value (-1 or False). Accounts linked in TSC_CptAffect by
' AjouterLiaisonCpt_ArticleAVendre are the ones RecupererCompte4_ArticleAVendre skips when it
' looks for an account to reuse.
Option Strict Off
Option Explicit On

Imports Infragistics.Win.UltraWinGrid
Imports VELRELIA.WS.TeamBox
Imports VELRELIA.Data.Requetes
Imports VELRELIA.Data.Requetes.TeamBox

Partial Public Class Data
#Region "Article à vendre"
	
	''' <summary>
	''' Returns the Compte_Id of an unlinked class-4 account in three steps. It first looks for a
	''' match on both label and affected account, then on label alone, and otherwise creates the
	''' account through Journal.InsertCompte.
	''' </summary>
	Private Shared Function RecupererCompte4_ArticleAVendre(ByVal sLibelle As String, ByVal sCptAffect As String) As Integer

           Dim ds As New DataSet
           Dim sSQL As String
           'D'abord rechercher une occurence correspondant aux 2 critères et non affectée
           sSQL = "  SELECT Compte_Id "
           sSQL = sSQL & " FROM TSC_Compte "
           sSQL = sSQL & " WHERE Compte_Cpt_Affect Like '4%' "
           sSQL = sSQL & "   AND Compte_Lib = " & Conversion.Convert.ToTxtBDD(sLibelle)
           sSQL = sSQL & "   AND Compte_Cpt_Affect = " & Conversion.Convert.ToTxtBDD(sCptAffect)
           ' Accounts already present in TSC_CptAffect are in use and are never reused here.
           sSQL = sSQL & "   AND Compte_Id NOT IN (SELECT Compte_Id FROM TSC_CptAffect) "
           ' The -1 on a query failure must be told apart from a real account id by the caller.
           If Not BDD.ExecuteSelect(sSQL, "Compte4", ds, False) Then
               MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
               Return -1
           End If
           If ds.Tables(0).Rows.Count > 0 Then
               ' The query has no ORDER BY, so when several accounts match, which one is returned
               ' is not fixed.
               Return CInt(ds.Tables(0).Rows(0).Item(0))
           Else
               ' This fallback drops the Compte_Cpt_Affect condition. Any unlinked class-4 account
               ' with the same label is accepted, even if its affected account differs from
               ' sCptAffect.
               sSQL = "  SELECT Compte_Id "
               sSQL = sSQL & " FROM TSC_Compte "
               sSQL = sSQL & " WHERE Compte_Cpt_Affect Like '4%' "
               sSQL = sSQL & "   AND Compte_Lib = " & Conversion.Convert.ToTxtBDD(sLibelle)
               sSQL = sSQL & "   AND Compte_Id NOT IN (SELECT Compte_Id FROM TSC_CptAffect) "
               ' A fresh DataSet ensures that Tables(0) is built from this second query alone.
               ds = New DataSet
               If Not BDD.ExecuteSelect(sSQL, "Compte4", ds, False) Then
                   MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                   Return -1
               End If
               If ds.Tables(0).Rows.Count > 0 Then
                   Return CInt(ds.Tables(0).Rows(0).Item(0))
               End If
           End If

           ' This is reached only when neither query found a row. Its result is passed straight
           ' back to the caller.
           Return Journal.InsertCompte(sLibelle, sCptAffect, True, "")

       End Function

	''' <summary>
	''' Links the class-4 and class-7 accounts to every establishment in TSF_Etab, one TSC_CptAffect
	''' row per account and category. Categories are students, commensals, disposables and, when the
	''' UseStagiaire parameter is on, trainees. It returns False at the first failed insert.
	''' </summary>
	Private Shared Function AjouterLiaisonCpt_ArticleAVendre(ByVal iCpt4 As Integer, ByVal iCpt7 As Integer) As Boolean

           Dim ds As New DataSet
           Dim sSQL As String
           sSQL = "  SELECT Etab_Id "
           sSQL = sSQL & " FROM TSF_Etab "
           If Not BDD.ExecuteSelect(sSQL, "Etab", ds, False) Then
               MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
               Return False
           End If
           Dim bUseStagiaire As Boolean = False
           sSQL = "  SELECT CASE Parametre_Valeur WHEN 'True' THEN True ELSE False END "
           sSQL = sSQL & " FROM ZZZ_Parametre "
           sSQL = sSQL & " WHERE Parametre_Nom = 'UseStagiaire' "
           ' The parameter is read into the same DataSet under its own table name, so the "Etab"
           ' rows stay available for the loop below.
           If Not BDD.ExecuteSelect(sSQL, "bUseStagiaire", ds, False) Then
               MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
               Return False
           End If
           ' Unless exactly one parameter row exists, trainees stay disabled.
           If ds.Tables("bUseStagiaire").Rows.Count = 1 Then bUseStagiaire = CBool(ds.Tables("bUseStagiaire").Rows(0).Item(0))
           ' Each establishment receives 6 rows, or 8 with trainees. For example, 3 establishments
           ' with UseStagiaire on give 24 inserts. Each id comes from NextId('TSC_CptAffect').
           For Each dr As DataRow In ds.Tables("Etab").Rows
               sSQL = "  INSERT INTO TSC_CptAffect "
               sSQL = sSQL & " (CptAffect_Id, Etab_Id, Compte_Id, CptAffect_Application) "
               sSQL = sSQL & " VALUES "
               sSQL = sSQL & " (NextId('TSC_CptAffect'), " & dr("Etab_Id") & ", " & iCpt4 & ", " & CompteAffecte.ArticleAVendreEleves & ") "
               If Not BDD.ExecuteInsert(sSQL, False) Then
                   MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                   Return False
               End If
               sSQL = "  INSERT INTO TSC_CptAffect "
               sSQL = sSQL & " (CptAffect_Id, Etab_Id, Compte_Id, CptAffect_Application) "
               sSQL = sSQL & " VALUES "
               sSQL = sSQL & " (NextId('TSC_CptAffect'), " & dr("Etab_Id") & ", " & iCpt7 & ", " & CompteAffecte.ArticleAVendreEleves & ") "
               If Not BDD.ExecuteInsert(sSQL, False) Then
                   MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                   Return False
               End If

               sSQL = "  INSERT INTO TSC_CptAffect "
               sSQL = sSQL & " (CptAffect_Id, Etab_Id, Compte_Id, CptAffect_Application) "
               sSQL = sSQL & " VALUES "
               sSQL = sSQL & " (NextId('TSC_CptAffect'), " & dr("Etab_Id") & ", " & iCpt4 & ", " & CompteAffecte.ArticleAVendreCommensaux & ") "
               If Not BDD.ExecuteInsert(sSQL, False) Then
                   MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                   Return False
               End If
               sSQL = "  INSERT INTO TSC_CptAffect "
               sSQL = sSQL & " (CptAffect_Id, Etab_Id, Compte_Id, CptAffect_Application) "
               sSQL = sSQL & " VALUES "
               sSQL = sSQL & " (NextId('TSC_CptAffect'), " & dr("Etab_Id") & ", " & iCpt7 & ", " & CompteAffecte.ArticleAVendreCommensaux & ") "
               If Not BDD.ExecuteInsert(sSQL, False) Then
                   MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                   Return False
               End If

               ' Trainee links are only created when the parameter is on.
               If bUseStagiaire Then
                   sSQL = "  INSERT INTO TSC_CptAffect "
                   sSQL = sSQL & " (CptAffect_Id, Etab_Id, Compte_Id, CptAffect_Application) "
                   sSQL = sSQL & " VALUES "
                   sSQL = sSQL & " (NextId('TSC_CptAffect'), " & dr("Etab_Id") & ", " & iCpt4 & ", " & CompteAffecte.ArticleAVendreStagiaires & ") "
                   If Not BDD.ExecuteInsert(sSQL, False) Then
                       MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                       Return False
                   End If
                   sSQL = "  INSERT INTO TSC_CptAffect "
                   sSQL = sSQL & " (CptAffect_Id, Etab_Id, Compte_Id, CptAffect_Application) "
                   sSQL = sSQL & " VALUES "
                   sSQL = sSQL & " (NextId('TSC_CptAffect'), " & dr("Etab_Id") & ", " & iCpt7 & ", " & CompteAffecte.ArticleAVendreStagiaires & ") "
                   If Not BDD.ExecuteInsert(sSQL, False) Then
                       MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                       Return False
                   End If
               End If

               ' Disposable articles get the same pair of links as the other categories.
               sSQL = "  INSERT INTO TSC_CptAffect "
               sSQL = sSQL & " (CptAffect_Id, Etab_Id, Compte_Id, CptAffect_Application) "
               sSQL = sSQL & " VALUES "
               sSQL = sSQL & " (NextId('TSC_CptAffect'), " & dr("Etab_Id") & ", " & iCpt4 & ", " & CompteAffecte.ArticleAVendreJetables & ") "
               If Not BDD.ExecuteInsert(sSQL, False) Then
                   MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                   Return False
               End If
               sSQL = "  INSERT INTO TSC_CptAffect "
               sSQL = sSQL & " (CptAffect_Id, Etab_Id, Compte_Id, CptAffect_Application) "
               sSQL = sSQL & " VALUES "
               sSQL = sSQL & " (NextId('TSC_CptAffect'), " & dr("Etab_Id") & ", " & iCpt7 & ", " & CompteAffecte.ArticleAVendreJetables & ") "
               If Not BDD.ExecuteInsert(sSQL, False) Then
                   MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                   Return False
               End If
           Next

           Return True

       End Function
	
	''' <summary>
	''' For each host in TSF_Hote with a positive balance on iCpt4, this records a sale of one
	''' iArticleBadge article priced at that balance. The sale goes through
	''' ArticleAVendre.SaveConsoArticleAVendre and uses both accounts.
	''' </summary>
	Private Shared Function ConsommerSoldesPositifs_ArticleAVendre(ByVal iCpt4 As Integer, ByVal iCpt7 As Integer, ByVal iArticleBadge As Integer) As Boolean

		Dim ds As New DataSet
           Dim sSQL As String = "  SELECT Hote_Id, Hote_Mode "
           sSQL = sSQL & " FROM TSF_Hote "
           If Not BDD.ExecuteSelect(sSQL, "Hote", ds, False) Then
               MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
               Return False
           End If

		' This builds the article table passed to SaveConsoArticleAVendre. Article_Prix_Revient
		' and Tva_Taux are left empty.
		Dim dtb As New DataTable
		dtb.Columns.Add("Article_Id", GetType(Integer))
           dtb.Columns.Add("Article_Prix_Vente", GetType(Double))
           dtb.Columns.Add("Article_Prix_Revient", GetType(Integer))
           dtb.Columns.Add("Tva_Taux", GetType(Integer))
           dtb.Columns.Add("Nb_Article", GetType(Integer))

		' A single row with quantity 1 is reused for every host. Only its sale price is
		' overwritten on each pass.
		Dim dr As DataRow = dtb.NewRow
		dr("Article_Id") = iArticleBadge
		dr("Nb_Article") = 1
		dtb.Rows.Add(dr)

		Dim iSoldeCpt As Integer = 0
		For Each drHote As DataRow In ds.Tables("Hote").Rows
			' The balance is an integer amount, read separately for each host.
			iSoldeCpt = Journal.GetSoldeCompte(iCpt4, CInt(drHote("Hote_Id")))
			If iSoldeCpt > 0 Then
				' For a host whose balance is 250, the price is set to
				' Conversion.Convert.AmountToDecimal(250), and 250 is passed as the amount. Hosts
				' with zero or negative balances are skipped and get no sale.
				dtb.Rows(0)("Article_Prix_Vente") = Conversion.Convert.AmountToDecimal(iSoldeCpt)
				' The sale uses the current time, the host's mode and a new serial number from
				' Utils.GetNumSerie. The loop stops with False at the first host whose save fails.
				If Not ArticleAVendre.SaveConsoArticleAVendre(CInt(drHote("Hote_Id")), dtb, iSoldeCpt, Now, CType(drHote("Hote_Mode"), Mode), iCpt4, iCpt7, "Vente pour régularisation initiale du compte", CStr(Utils.GetNumSerie()), Nothing) Then Return False
			End If
		Next

		' True is also returned when there are no hosts or when no host has a positive balance.
		Return True
		
	End Function
	
#End Region
	
End Class
