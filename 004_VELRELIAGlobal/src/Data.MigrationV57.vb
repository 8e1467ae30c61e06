' Copies values out of each configuration row's XML tag into dedicated columns of the same row
' during the V57 migration. V57_RemplirClientIdClientKeyBorneMySodexoSol reads every row and uses
' V57_LireValeurConfig to pull optional fields from the parsed tag. It then runs up to three
' separate updates per row. A V51 helper checks and inserts one account-holding establishment, and
' an enum lists the deletion kinds.
Imports System.Data.SqlClient
Imports VELRELIA.Conversion.Convert
Imports VELRELIA.Message.Message
Imports VELRELIA.Environnement.Environnement
Imports VELRELIA.Validation.Validation
Imports VELRELIA.Config.Config

Partial Public Class Data


#Region " V57 "

	Public Shared Function V57_RemplirClientIdClientKeyBorneMySodexoSol() As Boolean
		Dim dsConfig As New DataSet
		Dim sSQL As String = "SELECT config_id, config_tag FROM Cft_Config"
		' Returns False without a message when the select fails; update failures below show the
		' error before returning False.
		If BDD.ExecuteSelect(sSQL, "RecupConfigTag", dsConfig) = False Then
			Return False
		End If

		If dsConfig.Tables(0).Rows.Count > 0 Then
			For Each dr As DataRow In dsConfig.Tables(0).Rows
				Dim oConfigId As Object = dr("config_id")
				Dim oConfigTag As Object = dr("config_tag")
				If Not IsDBNull(oConfigTag) AndAlso oConfigTag <> "" Then
					Dim dsTag As New DataSet
					' The tag text is parsed as XML into a DataSet, and only the first row of its
					' "config" table is read.
					dsTag.ReadXml(New System.IO.StringReader(CStr(oConfigTag)))
					If dsTag.Tables.Contains("config") AndAlso dsTag.Tables("config").Rows.Count > 0 Then
						Dim iBorne As Short
						Dim sClientId As String = V57_LireValeurConfig(dsTag.Tables("config").Rows(0), "clientId")
						Dim sBorne As String = V57_LireValeurConfig(dsTag.Tables("config").Rows(0), "borneResaMySodexo")
						Dim iClientId As Integer
						' An empty clientId leaves iClientId at 0, which skips its update;
						' non-numeric text makes CInt throw instead of returning False.
						If sClientId.Trim() <> "" Then iClientId = CInt(sClientId)
						Dim sClientKey As String = V57_LireValeurConfig(dsTag.Tables("config").Rows(0), "clientKey")
						If sBorne.Trim() <> "" Then iBorne = CShort(sBorne)

						' Each update is issued on its own, so a failure leaves earlier rows and
						' earlier columns of this row already written.
						If iClientId <> 0 AndAlso BDD.ExecuteUpdate("UPDATE cft_config SET config_clientid_sol = " & CStr(iClientId) & " WHERE config_id = " & oConfigId) = False Then
							MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
							Return False
						End If
						' Only the key is quoted through ToTxtBDD; the numeric values are
						' concatenated directly.
						If sClientKey <> Nothing AndAlso sClientKey.Trim() <> "" AndAlso BDD.ExecuteUpdate("UPDATE cft_config SET config_clientkey_sol = " & ToTxtBDD(sClientKey) & " WHERE config_id = " & oConfigId) = False Then
							MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
							Return False
						End If
						If iBorne <> 0 AndAlso BDD.ExecuteUpdate("UPDATE cft_config SET config_borne_mysodexo = " & CStr(CInt(iBorne)) & " WHERE config_id = " & oConfigId) = False Then
							MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
							Return False
						End If
					End If
				End If
			Next
		End If
		Return True
	End Function

	Private Shared Function V57_LireValeurConfig(ByVal row As DataRow, ByVal sColonne As String) As String
		' A missing column and a null value both give "", so callers treat them alike as absent.
		If Not row.Table.Columns.Contains(sColonne) OrElse IsDBNull(row(sColonne)) Then
			Return ""
		End If
		Return CStr(row(sColonne))
	End Function

#End Region


#Region " V51 "

	Private Shared Function V51_InsererEtabTeneurCompte(ByVal sIntitule As String, ByVal sIBAN As String, ByVal sBIC As String, _
		ByVal sCodique As String) As Boolean
		'Vérification des saisies et déclenchement du controle en amont dans frmConfigCFT_Sol

		sIntitule = sIntitule.Trim()
		sIBAN = sIBAN.Trim()
		sBIC = sBIC.Trim()
		sCodique = sCodique.Trim()
		' An overlong name is warned about but truncated rather than rejected, so a 45-character
		' name keeps its first 40.
		If sIntitule.Length > 40 Then
			MessageBox.Show("Intitulé trop long (40 car max) : " & sIntitule, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			sIntitule = sIntitule.Substring(0, 40)
		End If
		' Spaces and dashes are stripped before the length check, so a 33-character IBAN holding
		' six spaces passes as 27.
		sIBAN = sIBAN.Replace("-", "").Replace(" ", "")
		If sIBAN.Length <> 27 Then
			MessageBox.Show("IBAN Incorrect : " & sIBAN, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return False
		End If
		' Only the length is checked: 8 or 11 characters.
		If sBIC.Length <> 8 AndAlso sBIC.Length <> 11 Then
			MessageBox.Show("BIC Incorrect : " & sBIC, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return False
		End If
		If sCodique.Length <> 7 Then
			MessageBox.Show("Codique Incorrect : " & sCodique, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return False
		End If

		Dim sSQL As String = "INSERT INTO TSC_EtabTeneurCompte "
		sSQL &= "(EtabTeneurCompte_Id, EtabTeneurCompte_Intitule, EtabTeneurCompte_Iban, EtabTeneurCompte_Bic, EtabTeneurCompte_Codique) "
		sSQL &= "VALUES ("
		' The new id comes from NextId on the table, not from this code.
		sSQL &= "NextId('TSC_EtabTeneurCompte'), "
		sSQL &= ToTxtBDD(sIntitule) & ", "
		sSQL &= ToTxtBDD(sIBAN) & ", "
		sSQL &= ToTxtBDD(sBIC) & ", "
		sSQL &= ToTxtBDD(sCodique) & ") "

		If BDD.ExecuteInsert(sSQL, False) = False Then
			MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			Return False
		End If
		Return True
	End Function

#End Region


	Public Enum TypeSuppression
		NonSupprimable = 0
		Archivage = 1
		Suppression = 2
	End Enum


End Class
