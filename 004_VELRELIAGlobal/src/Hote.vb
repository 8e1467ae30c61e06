' Loads one host (TSF_Hote) with its division code, regime label, mode label and a linked account,
' and offers shared helpers that insert the rows a new host needs and change its bank details,
' division, mode, regime and self tariff. The constructor stores the id and runs one SELECT whose
' first row fills the private fields behind the read-only properties, and Exists tells whether
' that row was read. Each shared method builds SQL text, runs it through BDD and turns a failed
' call into an exception caught in the same method. ModifierDivision, ModifierMode and
' ModifierRegime write an event through Evenement.SetEvenFiche only after their update succeeds
' and only when the value really changed. ModifierRegime chains into ModifierMode and
' ModifierTarifSelf.
Imports VELRELIA.Data
Imports VELRELIA.Message
Imports VELRELIA.Validation
Imports VELRELIA.Conversion
Imports VELRELIA.Configuration
Imports VELRELIA.ClientWebService
Imports VELRELIA.Windows
Imports VELRELIA.Config
Imports VELRELIA.Message.VELRELIAMessageBox
Imports VELRELIA.Windows.Forms
Imports VELRELIA.Ressources
Imports VELRELIA.Securite

''' <summary>
''' Instances are snapshots taken at construction; the fields are set only in SelectHote, so they do
''' not follow later changes made by the shared methods.
''' </summary>
Public Class Hote

#Region "Déclaration de variables"

	Private _Hote_Id As Integer
#End Region	' Déclaration de variables

#Region "Constructeur"

	''' <summary>
	''' The query runs at once; when nothing is found the fields keep their defaults (Nothing
	''' strings, zero numbers) and Exists stays False.
	''' </summary>
	Public Sub New(ByVal Hote_Id As Integer)
		_Hote_Id = Hote_Id
		SelectHote()
	End Sub

	Private Sub SelectHote()
		Dim dsHote As New DataSet
		Dim htClesEnums As New Hashtable

		' Mode labels are read from the resource set with the current UI culture and embedded as
		' SQL literals, so Hote_Mode_Lib comes back already translated.
		Dim rsmResources As New Resources.ResourceManager("VELRELIA.Ressources.Mode", GetType(Ressources.Ressources).Assembly)

		Dim sSQL As String = "SELECT Hote_Elenom, Hote_Elepre, Division_Divcod, Regime_Lib, Hote_Carte, Hote_Elecom, Hote_Mode, "

		sSQL &= " CASE H.Hote_Mode "
		' Only stored modes 0, 1 and 2 get a label; any other value yields NULL, which is read
		' back as an empty string.
		sSQL &= "   WHEN " & 0 & " THEN '" & rsmResources.GetString("0") & "' "
		sSQL &= "   WHEN " & 1 & " THEN '" & rsmResources.GetString("1") & "' "
		sSQL &= "   WHEN " & 2 & " THEN '" & rsmResources.GetString("2") & "' "
		sSQL &= " END AS Hote_Mode_Lib, "

		' Correlated subquery that picks the account assigned to the host's establishment for an
		' application number derived from Hote_Elecom, limited to accounts whose Compte_Cpt_Affect
		' begins with 4.
		sSQL &= " (SELECT TSC_CptAffect.Compte_Id "
		sSQL &= "   FROM TSC_CptAffect"
		sSQL &= "       INNER JOIN TSC_Compte ON TSC_CptAffect.Compte_Id = TSC_Compte.Compte_Id"
		sSQL &= "   WHERE TSC_CptAffect.CptAffect_Application = "
		sSQL &= "        (SELECT CASE H.Hote_Elecom "
		' Hote_Elecom 0 maps to application 10, 1 to 12 and 2 to 11; any other value gives NULL,
		' so no account is found and CompteSelf_Id4 is read as 0.
		sSQL &= "           WHEN " & 0 & " THEN " & 10
		sSQL &= "           WHEN " & 1 & " THEN " & 12
		sSQL &= "           WHEN " & 2 & " THEN " & 11
		sSQL &= "      END)"
		sSQL &= "   AND TSC_Compte.Compte_Cpt_Affect LIKE '4%'"
		sSQL &= "   AND TSC_CptAffect.Etab_Id = H.Etab_Id) AS CompteSelf_Id4, H.Etab_Id, HoteProfil_Forfait_Module "

		sSQL &= " FROM TSF_Hote As H"
		' The INNER JOIN means a host without a TSF_HoteProfil row is not found at all, so Exists
		' stays False even when TSF_Hote has the row; division and regime are optional through the
		' LEFT JOINs.
		sSQL &= "   INNER JOIN TSF_HoteProfil ON H.Hote_Id = TSF_HoteProfil.Hote_Id "
		sSQL &= "   LEFT JOIN TSF_Division ON H.Division_Id = TSF_Division.Division_Id "
		sSQL &= "   LEFT JOIN TSF_Regime ON H.Regime_Id = TSF_Regime.Regime_Id "
		sSQL &= " WHERE H.Hote_Id = " & _Hote_Id

		' AndAlso keeps Rows.Count from being read when the select failed; only the first row is
		' used.
		If BDD.ExecuteSelect(sSQL, "Hote", dsHote) AndAlso dsHote.Tables(0).Rows.Count > 0 Then
			_Hote_Elenom = Convert.SiDbNull(dsHote.Tables("Hote").Rows(0).Item("Hote_Elenom"), Convert.RetourDbNull.Chaine_vide)
			_Hote_Elepre = Convert.SiDbNull(dsHote.Tables("Hote").Rows(0).Item("Hote_Elepre"), Convert.RetourDbNull.Chaine_vide)
			_Division_Divcod = Convert.SiDbNull(dsHote.Tables("Hote").Rows(0).Item("Division_Divcod"), Convert.RetourDbNull.Chaine_vide)
			_Regime_Lib = Convert.SiDbNull(dsHote.Tables("Hote").Rows(0).Item("Regime_Lib"), Convert.RetourDbNull.Chaine_vide)
			' A NULL mode becomes 0 before the cast to Mode; Hote_Elecom below is handled the same
			' way with TypeHote.
			_Hote_Mode = CType(Convert.SiDbNull(dsHote.Tables("Hote").Rows(0).Item("Hote_Mode"), Convert.RetourDbNull.Zero_permis), Mode)
			_Hote_Mode_Lib = Convert.SiDbNull(dsHote.Tables("Hote").Rows(0).Item("Hote_Mode_Lib"), Convert.RetourDbNull.Chaine_vide)
			_Hote_Carte = Convert.SiDbNull(dsHote.Tables("Hote").Rows(0).Item("Hote_Carte"), Convert.RetourDbNull.Zero_permis)
			_Hote_Elecom = CType(Convert.SiDbNull(dsHote.Tables("Hote").Rows(0).Item("Hote_Elecom"), Convert.RetourDbNull.Zero_permis), TypeHote)
			_CompteSelf_Id4 = Convert.SiDbNull(dsHote.Tables("Hote").Rows(0).Item("CompteSelf_Id4"), Convert.RetourDbNull.Zero_permis)
			' Unlike the other columns, Etab_Id is cast without a DBNull fallback, so a NULL value
			' raises an exception out of the constructor.
			_Etab_Id = CType(dsHote.Tables("Hote").Rows(0).Item("Etab_Id"), Integer)
			_HoteProfil_Forfait_Module = Convert.SiDbNull(dsHote.Tables("Hote").Rows(0).Item("HoteProfil_Forfait_Module"), Convert.RetourDbNull.Zero_permis)
			' Set last, so Exists is True only when every read above completed.
			_Exists = True
		End If
	End Sub

#End Region	' Constructeur

#Region "Accesseurs"

	Private _Etab_Id As Integer
	Private _Hote_Elecom As TypeHote
	Private _Hote_Elenom As String
	Private _Hote_Elepre As String
	Private _Division_Divcod As String
	Private _Regime_Lib As String
	Private _Hote_Mode As Mode
	Private _Hote_Mode_Lib As String
	Private _Hote_Carte As Integer

	Private _CompteSelf_Id4 As Integer
	Private _HoteProfil_Forfait_Module As Integer
	Private _Exists As Boolean

	ReadOnly Property Hote_Id() As Integer
		Get
			Return _Hote_Id
		End Get
	End Property
	ReadOnly Property Etab_Id() As Integer
		Get
			Return _Etab_Id
		End Get
	End Property
	ReadOnly Property Hote_Elecom() As TypeHote
		Get
			Return _Hote_Elecom
		End Get
	End Property
	ReadOnly Property Hote_Elenom() As String
		Get
			Return _Hote_Elenom
		End Get
	End Property
	ReadOnly Property Hote_Elepre() As String
		Get
			Return _Hote_Elepre
		End Get
	End Property
	ReadOnly Property Division_Divcod() As String
		Get
			Return _Division_Divcod
		End Get
	End Property
	ReadOnly Property Regime_Lib() As String
		Get
			Return _Regime_Lib
		End Get
	End Property
	ReadOnly Property Hote_Mode() As Mode
		Get
			Return _Hote_Mode
		End Get
	End Property
	ReadOnly Property Hote_Mode_Lib() As String
		Get
			Return _Hote_Mode_Lib
		End Get
	End Property
	ReadOnly Property Hote_Carte() As Integer
		Get
			Return _Hote_Carte
		End Get
	End Property
	ReadOnly Property CompteSelf_Id4() As Integer
		Get
			Return _CompteSelf_Id4
		End Get
	End Property
	ReadOnly Property HoteProfil_Forfait_Module() As Integer
		Get
			Return _HoteProfil_Forfait_Module
		End Get
	End Property
    ReadOnly Property Exists() As Boolean
        Get
            Return _Exists
        End Get
    End Property

#End Region ' Accesseurs

#Region "Méthodes Shared"

	''' <summary>
	''' Adds an INT_HoteEspaceNum row for the host with its own id from NextId; nothing checks for
	''' an existing row first.
	''' </summary>
	Public Shared Function InsertIntHoteEspaceNum(ByVal Hote_Id As Integer, Optional ByVal bWithMessage As Boolean = True) As Boolean
		Try
			Dim sSQL As String

			sSQL = " INSERT INTO INT_HoteEspaceNum "
			sSQL &= " (HoteEspaceNum_Id, Hote_Id) VALUES (NextId('INT_HoteEspaceNum'), " & Hote_Id & ")"

			' A False result from BDD is turned into an exception carrying BDD.ErrorMessage so the
			' catch reports it like any other error and the function returns False.
			If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)

			Return True

		Catch ex As Exception
			If bWithMessage Then
				MessageBox.Show(ex.Message & vbCrLf & "(Fonction:InsertIntHoteEspaceNum)", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			End If
			Return False
		End Try
	End Function

	''' <summary>
	''' Same pattern as InsertIntHoteEspaceNum, for COL_NpdcHote.
	''' </summary>
	Public Shared Function InsertColNpdcHote(ByVal Hote_Id As Integer, Optional ByVal bWithMessage As Boolean = True) As Boolean
		Try
			Dim sSQL As String

			sSQL = " INSERT INTO COL_NpdcHote "
			sSQL &= " (NpdcHote_Id, Hote_Id) VALUES (NextId('COL_NpdcHote'), " & Hote_Id & ")"

			If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)

			Return True

		Catch ex As Exception
			If bWithMessage Then
				MessageBox.Show(ex.Message & vbCrLf & "(Fonction:InsertColNpdcHote)", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			End If
			Return False
		End Try
	End Function

    ''' <summary>
    ''' Writes the TSF_Hote row with the caller's Hote_Id (no NextId here), so the caller owns the
    ''' key. Ids are written as given, including 0, while the two name strings pass through
    ''' Convert.ToTxtBDD. SelectHote also needs the profile row inserted by InsertTsfHoteProfil.
    ''' </summary>
    Public Shared Function InsertTsfHote(ByVal Hote_Id As Integer, _
     ByVal Regime_Id As Integer, _
     ByVal Division_Id As Integer, _
     ByVal Etab_Id As Integer, _
     ByVal HoteInfos_Id As Integer, _
     ByVal Hote_Elecom As Integer, _
     ByVal Hote_Elenom As String, _
     ByVal Hote_Elepre As String, _
     ByVal Hote_Mode As Integer, _
      Optional ByVal bWithMessage As Boolean = True) As Boolean
        Try
            Dim sSQL As String

            sSQL = " INSERT INTO TSF_Hote "
            sSQL &= " (Hote_Id, "
            sSQL &= "  Regime_Id, "
            sSQL &= "  Division_Id, "
            sSQL &= "  Etab_Id, "
            sSQL &= "  HoteInfos_Id, "
            sSQL &= "  Hote_Elecom, "
            sSQL &= "  Hote_Elenom, "
            sSQL &= "  Hote_Elepre, "
            sSQL &= "  Hote_Mode "
            sSQL &= " ) VALUES ("
            sSQL &= Hote_Id & ", "
            sSQL &= Regime_Id & ", "
            sSQL &= Division_Id & ", "
            sSQL &= Etab_Id & ", "
            sSQL &= HoteInfos_Id & ", "
            sSQL &= Hote_Elecom & ", "
            sSQL &= Convert.ToTxtBDD(Hote_Elenom) & ", "
            sSQL &= Convert.ToTxtBDD(Hote_Elepre) & ", "
            sSQL &= Hote_Mode & ") "

            If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)

            Return True

        Catch ex As Exception
            If bWithMessage Then
                MessageBox.Show(ex.Message & vbCrLf & "(Fonction:InsertTsfHote)", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End Try
    End Function

	''' <summary>
	''' Creation and last-modification are both set to today's date, time dropped by Now.Date; the
	''' caller supplies the id that InsertTsfHote takes as HoteInfos_Id.
	''' </summary>
	Public Shared Function InsertTsfHoteInfos(ByVal HoteInfos_Id As Integer, Optional ByVal bWithMessage As Boolean = True) As Boolean
		Try
			Dim sSQL As String

			sSQL = " INSERT INTO TSF_HoteInfos "
			sSQL &= " (HoteInfos_Id, HoteInfos_Creation, HoteInfos_LastModif "
			sSQL &= " ) VALUES ("
			sSQL &= HoteInfos_Id & ","
			sSQL &= Convert.ToDateBDD(Now.Date) & ", "
			sSQL &= Convert.ToDateBDD(Now.Date) & ") "

			If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)

			Return True

		Catch ex As Exception
			If bWithMessage Then
				MessageBox.Show(ex.Message & vbCrLf & "(Fonction:InsertTsfHoteInfos)", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			End If
			Return False
		End Try
	End Function

	''' <summary>
	''' Memo row keyed by host, its own id taken from NextId.
	''' </summary>
	Public Shared Function InsertTsfHoteMemo(ByVal Hote_Id As Integer, Optional ByVal bWithMessage As Boolean = True) As Boolean
		Try
			Dim sSQL As String

			sSQL = " INSERT INTO TSF_HoteMemo "
			sSQL &= " (Hote_Id, HoteMemo_Id "
			sSQL &= " ) VALUES ("
			sSQL &= Hote_Id & ", "
			sSQL &= " NextId('TSF_HoteMemo') ) "

			If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)

			Return True

		Catch ex As Exception
			If bWithMessage Then
				MessageBox.Show(ex.Message & vbCrLf & "(Fonction:InsertTsfHoteMemo)", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			End If
			Return False
		End Try
	End Function

	''' <summary>
	''' Inserts a profile with fixed starting values 1, 31, 0, 0, 0, 0, 0 and 127 in the listed
	''' column order, so HoteProfil_Forfait_Module starts at 127. Without this row the constructor's
	''' INNER JOIN finds no host.
	''' </summary>
	Public Shared Function InsertTsfHoteProfil(ByVal Hote_Id As Integer, Optional ByVal bWithMessage As Boolean = True) As Boolean
		Try
			Dim sSQL As String

			sSQL = " INSERT INTO TSF_HoteProfil"
			sSQL &= " (HoteProfil_Id, Hote_Id, "
			sSQL &= " HoteProfil_Pass_Max_Passages, HoteProfil_Pass_Self_Repas, HoteProfil_Reserve, HoteProfil_Self, "
			sSQL &= " HoteProfil_General, HoteProfil_Acces, HoteProfil_Cafeteria, HoteProfil_Forfait_Module"
			sSQL &= " ) VALUES ( "

			sSQL &= " NextId('TSF_HoteProfil'), " & Hote_Id & ","

			sSQL &= " 1, 31, 0, 0, "
			sSQL &= " 0, 0, 0, 127)"

			If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)

			Return True

		Catch ex As Exception
			If bWithMessage Then
				MessageBox.Show(ex.Message & vbCrLf & "(Fonction:InsertTsfHoteProfil)", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			End If
			Return False
		End Try
	End Function

	''' <summary>
	''' Makes the given account the host's principal bank details: looks for an existing TSC_HoteRib
	''' row matching the RIB or IBAN, validates the inputs, resolves clearing place and paying
	''' establishment, clears the old principal flag when needed, then inserts a new row or updates
	''' the matched one.
	''' </summary>
	Public Shared Function ModifierCoordonneesBancairesPrincipales(ByVal Hote_Id As Integer, ByVal sRIB As String, ByVal sIBAN As String, ByVal sBIC As String, ByVal sTitulaire As String, ByVal LieuCompensId As Integer, ByVal EtabPayeur_Lib As String, Optional ByVal bWithMessage As Boolean = True) As Boolean
		Try
			Dim sSQL As String
			Dim drLigne As DataRow
			Dim dsRib As New DataSet
			Dim EtabPayeurId As Integer

			If Not BDD.ExecuteSelect("SELECT * FROM TSC_HoteRib WHERE Hote_Id = " & Hote_Id, "HoteRib", dsRib, False) Then Throw New Exception(BDD.ErrorMessage)

			drLigne = Nothing
			' For each row the RIB is compared first, then the IBAN, and the first row matching
			' either wins. An empty RIB or IBAN never matches, so two empty values leave drLigne
			' Nothing.
			For Each row As DataRow In dsRib.Tables("HoteRib").Rows
				If sRIB.Length > 0 AndAlso row("HoteRib_Rib").ToString.CompareTo(sRIB) = 0 Then
					drLigne = row
					Exit For
				ElseIf sIBAN.Length > 0 AndAlso row("HoteRib_Iban").ToString.CompareTo(sIBAN) = 0 Then
					drLigne = row
					Exit For
				End If
			Next

			' Validation runs after the search but before any write, so a rejected input leaves
			' the table unchanged. A 27-character IBAN starting with FR also requires a
			' 23-character RIB.
			If sRIB.Length <> 23 And sIBAN.Length = 27 And sIBAN.StartsWith("FR") Then Throw New Exception("'" & sRIB & "' n'est pas un RIB valide.")
			' An IBAN starting with FR must be 27 characters long; a 27-character FR IBAN and
			' every other IBAN then go through Iban.VerifierIBAN.
			If Not (sIBAN.Length = 27) And sIBAN.StartsWith("FR") Then
				Throw New Exception("'" & sIBAN & "' n'est pas un IBAN valide.")
			ElseIf Not Iban.VerifierIBAN(sIBAN) Then
				Throw New Exception("'" & sIBAN & "' n'est pas un IBAN valide.")
			End If
			' Only the length is checked: 8 or 11 characters pass, so a 10-character BIC is
			' refused whatever its content.
			If Not (sBIC.Length = 8 OrElse sBIC.Length = 11) Then Throw New Exception("'" & sBIC & "' n'est pas un BIC valide.")
			If sTitulaire.Length = 0 Then Throw New Exception("'" & sTitulaire & "' n'est pas un titulaire valide.")
			' A clearing place of 0 or less falls back to the one labelled FRANCE from
			' Data.GetLieuCompensId, and a result still under 1 aborts.
			If LieuCompensId < 1 Then
				LieuCompensId = Data.GetLieuCompensId("FRANCE", True)
				If LieuCompensId < 1 Then Throw New Exception("Erreur lors de la préparation du lieu de compensation 'FRANCE'")
			End If
			' An empty paying-establishment label is replaced by a fixed text so GetEtabPayeurId
			' always receives one.
			If EtabPayeur_Lib.Length = 0 Then EtabPayeur_Lib = "Non spécifié"
			' The first five characters of the RIB are converted with CInt. A RIB shorter than
			' five characters (a foreign account) gives no bank code; one that is not numeric
			' there throws and is reported like the other checks.
			EtabPayeurId = Data.GetEtabPayeurId(EtabPayeur_Lib, sBIC, If(sRIB.Length >= 5, CInt(sRIB.Substring(0, 5)), 0), True)
			If EtabPayeurId < 1 Then Throw New Exception("Erreur lors de la préparation de l'établissement payeur '" & EtabPayeur_Lib & "'")

			' Principal flags are cleared only when the target row is new or not yet principal;
			' saving the current principal row again skips both the clear and the RUM step.
			If drLigne Is Nothing OrElse drLigne.Item("HoteRib_Rib_Principal") = False Then
				' le RIB qu'on va set principal n'est pas modifié !
				If Not BDD.ExecuteUpdate("UPDATE TSC_HoteRib SET HoteRib_Rib_Principal = False WHERE Hote_Id = " & Hote_Id, False) Then Throw New Exception(BDD.ErrorMessage)
				' The RUM is removed when the host already had any bank row, or, for a host with
				' none, when Sepa.IsRumDifferenteDePreviousRum returns False.
				If dsRib.Tables("HoteRib").Rows.Count > 0 OrElse Not Sepa.IsRumDifferenteDePreviousRum(Hote_Id) Then
					' il y a un RIB principal, on supprime donc le RUM
					If Not Sepa.SupprimerRUM(Hote_Id) Then Throw New Exception(BDD.ErrorMessage)
				End If
			End If

			' A new row starts as principal, with HoteRib_Code_Paiement NULL and HoteRib_Cmc7 and
			' HoteRib_AutorisePrelev False.
			If drLigne Is Nothing Then
				sSQL = "  INSERT INTO TSC_HoteRib "
				sSQL &= " (HoteRib_Id, Hote_Id, LieuCompens_Id, EtabPayeur_Id, HoteRib_Rib, HoteRib_Iban, HoteRib_Bic, HoteRib_Titulaire, HoteRib_Code_Paiement, HoteRib_Rib_Principal, HoteRib_Cmc7, HoteRib_AutorisePrelev "
				sSQL &= " ) VALUES ("
				sSQL &= " NextId('TSC_HoteRib'), "
				sSQL &= Hote_Id & ", "
				sSQL &= LieuCompensId & ", "
				sSQL &= EtabPayeurId & ", "
				sSQL &= Convert.ToTxtBDD(sRIB) & ", "
				sSQL &= Convert.ToTxtBDD(sIBAN) & ", "
				sSQL &= Convert.ToTxtBDD(sBIC) & ", "
				sSQL &= Convert.ToTxtBDD(sTitulaire) & ", "
				sSQL &= "Null, "
				sSQL &= "True, "
				sSQL &= "False, "
				sSQL &= "False) "
				If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
			Else
				' The matched row keeps its id, CMC7 and authorisation flags; its RIB, IBAN, BIC,
				' holder, clearing place and paying establishment are overwritten with the
				' validated values.
				sSQL = "  UPDATE TSC_HoteRib "
				sSQL &= " SET HoteRib_Rib_Principal = True "
				sSQL &= ", LieuCompens_Id = " & LieuCompensId
				sSQL &= ", EtabPayeur_Id = " & EtabPayeurId
				sSQL &= ", HoteRib_Titulaire = " & Convert.ToTxtBDD(sTitulaire)
				sSQL &= ", HoteRib_Iban = " & Convert.ToTxtBDD(sIBAN)
				sSQL &= ", HoteRib_Bic = " & Convert.ToTxtBDD(sBIC)
				sSQL &= ", HoteRib_Rib = " & Convert.ToTxtBDD(sRIB)
				sSQL &= " WHERE HoteRib_Id = " & drLigne.Item("HoteRib_Id")

				If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
			End If

			Return True

		Catch ex As Exception
			If bWithMessage Then
				MessageBox.Show(ex.Message & vbCrLf & "(Fonction:ModifierCoordonneesBancairesPrincipales)", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			End If
			Return False
		End Try
	End Function

	''' <summary>
	''' Changes the division only when the new code differs ignoring case and outer spaces; e.g.
	''' stored ' 3a' and given '3A ' compare equal, so nothing is written or logged. A missing
	''' division reads as an empty code through COALESCE.
	''' </summary>
	Public Shared Function ModifierDivision(ByVal Hote_Id As Integer, ByVal Division_Divcod As String, Optional ByVal bWithMessage As Boolean = True) As Boolean
		Try
			Dim drLigne As DataRow
			Dim dsInfosActuelles As DataSet
			Dim sSQL As String
			Dim DivisionId As Integer

			dsInfosActuelles = New DataSet

			sSQL = "  SELECT TSF_Hote.Etab_Id, Hote_Elecom, Hote_Supprime, COALESCE(Division_Divcod, '') AS Division_Divcod "
			sSQL &= " FROM TSF_Hote "
			sSQL &= "   LEFT JOIN TSF_Division ON TSF_Division.Division_Id = TSF_Hote.Division_Id "
			sSQL &= " WHERE Hote_Id = " & Hote_Id
			If Not BDD.ExecuteSelect(sSQL, "InfosActuelles", dsInfosActuelles, False) Then Throw New Exception(BDD.ErrorMessage)

			' Rows(0) expects the host to exist; an unknown id throws here and the catch reports
			' it.
			drLigne = dsInfosActuelles.Tables("InfosActuelles").Rows(0)
			If drLigne.Item("Division_Divcod").ToUpper.Trim.CompareTo(Division_Divcod.ToUpper.Trim) <> 0 Then
				DivisionId = -1
				' A blank code means removing the division, allowed only when Hote_Elecom is
				' Commensal or Hote_Supprime is set; DivisionId 0 is then written as NULL.
				If Division_Divcod.Trim.Length = 0 Then
					If drLigne.Item("Hote_Elecom") = TypeHote.Commensal OrElse drLigne.Item("Hote_Supprime") Then
						DivisionId = 0
					Else
						' il n'est pas permis de supprimer une division sauf s'il s'agit d'un élève plus présent ou d'un commensal
						Throw New Exception("Il n'est pas permis de supprimer la division d'un élève présent dans l'établissement.")
					End If
				Else
					' si la division est nouvelle, on la créée. S'il ne s'agit que d'une modification, on trouve l'id selon le nouveau libellé
					DivisionId = Data.GetDivisionId(Division_Divcod, drLigne.Item("Etab_Id"), False)
					' GetDivisionId looks the code up within the host's establishment; a result
					' under 1 aborts before any update.
					If DivisionId < 1 Then Throw New Exception("Erreur lors de la recherche de la division '" & Division_Divcod & "'.")
				End If

				' Apporter la modification
				sSQL = " UPDATE TSF_Hote SET "
				' Any id under 1 is written as NULL, otherwise the numeric id.
				sSQL &= "   Division_Id = " & IIf(DivisionId < 1, "Null", DivisionId)
				sSQL &= " WHERE Hote_Id = " & Hote_Id

				If Not BDD.ExecuteUpdate(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
				' Logged after the update succeeds, as old code (empty when there was none), '
				' vers ' and the code as given, e.g. '3A vers 4B'.
				Evenement.SetEvenFiche(Hote_Id, Acte.Modif_Division, drLigne.Item("Division_Divcod") & " vers " & Division_Divcod)
			End If

			Return True

		Catch ex As Exception
			' The message goes to Data.GererRetourErreur with False and the inverse of
			' bWithMessage, and its return value is what the caller receives.
			Return Data.GererRetourErreur(ex.Message & vbCrLf & "(Fonction:ModifierDivision)", False, Not bWithMessage)
		End Try
	End Function

	''' <summary>
	''' Writes Hote_Mode only when the stored value differs from the requested enum value, then logs
	''' old and new labels from Data.GetModeLib.
	''' </summary>
	Public Shared Function ModifierMode(ByVal Hote_Id As Integer, ByVal Hote_Mode As Mode, Optional ByVal bWithMessage As Boolean = True) As Boolean
		Try
			Dim drLigne As DataRow
			Dim dsInfosActuelles As DataSet
			Dim sSQL As String
			Dim rsmResources As New Resources.ResourceManager("VELRELIA.Ressources.Mode", GetType(Ressources.Ressources).Assembly)

			dsInfosActuelles = New DataSet

			sSQL = "  SELECT Hote_Mode "
			sSQL &= " FROM TSF_Hote "
			sSQL &= " WHERE Hote_Id = " & Hote_Id
			If Not BDD.ExecuteSelect(sSQL, "InfosActuelles", dsInfosActuelles, False) Then Throw New Exception(BDD.ErrorMessage)

			drLigne = dsInfosActuelles.Tables("InfosActuelles").Rows(0)
			If drLigne.Item("Hote_Mode") <> Hote_Mode Then
				sSQL = " UPDATE TSF_Hote SET "
				sSQL &= "   Hote_Mode = " & CType(Hote_Mode, Integer)
				sSQL &= " WHERE Hote_Id = " & Hote_Id

				If Not BDD.ExecuteUpdate(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
				Evenement.SetEvenFiche(Hote_Id, Acte.Modif_Mode, Data.GetModeLib(CType(drLigne.Item("Hote_Mode"), Mode)) & " vers " & Data.GetModeLib(Hote_Mode))
			End If

			Return True

		Catch ex As Exception
			Return Data.GererRetourErreur(ex.Message & vbCrLf & "(Fonction:ModifierDivision)", False, Not bWithMessage)
		End Try
	End Function

	''' <summary>
	''' Changes the regime and, when a qualities table is given, applies that regime's default mode
	''' and self tariff. A NULL stored regime reads as -1 through COALESCE, so any valid id counts
	''' as a change.
	''' </summary>
	Public Shared Function ModifierRegime(ByVal Hote_Id As Integer, ByVal Regime_Id As Integer, ByVal dtQualite As DataTable, Optional ByVal bWithMessage As Boolean = True) As Boolean
		Try
			Dim drLigne As DataRow
			Dim sSQL As String
			Dim dsInfosActuelles As New DataSet

			sSQL = "  SELECT Etab_Id, COALESCE(TSF_Hote.Regime_Id, -1) AS Regime_Id, COALESCE(Regime_Lib, '') AS Regime_Lib "
			sSQL &= " FROM TSF_Hote "
			sSQL &= "   LEFT JOIN TSF_Regime ON TSF_Regime.Regime_Id = TSF_Hote.Regime_Id "
			sSQL &= " WHERE Hote_Id = " & Hote_Id
			If Not BDD.ExecuteSelect(sSQL, "InfosActuelles", dsInfosActuelles, False) Then Throw New Exception(BDD.ErrorMessage)

			drLigne = dsInfosActuelles.Tables("InfosActuelles").Rows(0)
			If drLigne.Item("Regime_Id") <> Regime_Id Then
				' An id under 1 is refused only when it differs from the stored one, and before
				' any write.
				If Regime_Id < 1 Then Throw New Exception("Erreur lors de l'attribution de la qualité de clé primaire '" & Regime_Id & "'.")
				' Apporter la modification
				sSQL = " UPDATE TSF_Hote SET "
				sSQL &= "   Regime_Id = " & Regime_Id
				sSQL &= " WHERE Hote_Id = " & Hote_Id

				If Not BDD.ExecuteUpdate(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
				' Logged with the old label (empty when none) and the new label from
				' Data.GetRegimeLib.
				Evenement.SetEvenFiche(Hote_Id, Acte.Modif_Regime, drLigne.Item("Regime_Lib") & " vers " & Data.GetRegimeLib(Regime_Id))

				' dtQualite needs Regime_Id, Regime_Defaut_Mode and Regime_Defaut_Tarif_Self
				' columns and only its first matching row is used. The regime update is already
				' written when these calls run, so their failure returns False without undoing it.
				If dtQualite IsNot Nothing Then
					Dim drQualites() As DataRow = dtQualite.Select("Regime_Id = " & Regime_Id)
					If drQualites.Length > 0 Then
						If Not ModifierMode(Hote_Id, CType(drQualites(0).Item("Regime_Defaut_Mode"), Mode), bWithMessage) Then Return False
						' A NULL default tariff becomes 0, so ModifierTarifSelf removes the host's
						' Appli_Id 1 tariffs without adding one.
						If Not ModifierTarifSelf(Hote_Id, Convert.SiDbNull(drQualites(0).Item("Regime_Defaut_Tarif_Self"), Convert.RetourDbNull.Zero_permis), bWithMessage) Then Return False
					End If
				End If
			End If

			Return True

		Catch ex As Exception
			Return Data.GererRetourErreur(ex.Message & vbCrLf & "(Fonction:ModifieRegime)", False, Not bWithMessage)
		End Try
	End Function

	''' <summary>
	''' Replaces the host's Appli_Id 1 tariffs with Tarif_Id, or only removes them when Tarif_Id is
	''' 0 or less. When the Cafeteria application is active it then makes sure the host has an
	''' Appli_Id 3 tariff.
	''' </summary>
	Public Shared Function ModifierTarifSelf(ByVal Hote_Id As Integer, ByVal Tarif_Id As Integer, Optional ByVal bWithMessage As Boolean = True) As Boolean
		Try
			Dim sSQL As String
			Dim dsHoteTarifs As DataSet

			sSQL = "  DELETE FROM TSC_HoteTarif "
			sSQL &= " WHERE Hote_Id = " & Hote_Id
			' Only tariffs whose TSC_Tarif row has Appli_Id 1 are deleted; those of other
			' applications stay.
			sSQL &= "   AND Tarif_Id IN (SELECT TSC_Tarif.Tarif_Id FROM TSC_Tarif WHERE Appli_Id = " & 1 & ")"

			If Not BDD.ExecuteDelete(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)

			If Tarif_Id > 0 Then
				sSQL = " INSERT INTO TSC_HoteTarif "
				sSQL &= " (Hote_Id, Tarif_Id"
				sSQL &= " ) VALUES ("
				sSQL &= Hote_Id & "," & Tarif_Id & ")"

				If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
			End If

			' This step runs whatever Tarif_Id was passed and reuses the Tarif_Id variable for the
			' Appli_Id 3 choice.
			If Variables.ListAppli(Appli.Cafeteria).IsActivate Then
				Dim dsTarifs As New DataSet
				dsHoteTarifs = New DataSet

				sSQL = "  SELECT * "
				sSQL &= " FROM TSC_HoteTarif "
				sSQL &= "   INNER JOIN TSC_Tarif USING (Tarif_Id) "
				sSQL &= " WHERE Appli_Id = " & 3
				sSQL &= " AND Hote_Id = " & Hote_Id
				If Not BDD.ExecuteSelect(sSQL, "HoteTarif", dsHoteTarifs, False) Then Throw New Exception(BDD.ErrorMessage)

				' Si l'élève n'a pas de tarif espace numerique
				If dsHoteTarifs.Tables(0).Rows.Count = 0 Then
					sSQL = "  SELECT * "
					sSQL &= " FROM TSC_Tarif "
					sSQL &= "   INNER JOIN TSC_Prix USING (Tarif_Id) "
					sSQL &= " WHERE Appli_Id = " & 3
					If Not BDD.ExecuteSelect(sSQL, "ListeTarif", dsTarifs, False) Then Throw New Exception(BDD.ErrorMessage)

					'Par défaut le tarif 100%
					Tarif_Id = -1
					' The first tariff whose Prix_Montant is 100 wins; without one, the last row
					' read is kept. E.g. rows priced 80 then 50 give the tariff of the 50 row,
					' rows 80, 100, 50 give the 100 row. With no rows Tarif_Id stays -1 and
					' nothing is inserted.
					For Each drTarif As DataRow In dsTarifs.Tables(0).Rows
						If drTarif.Item("Prix_Montant") = 100 Then
							Tarif_Id = drTarif.Item("Tarif_Id")
							Exit For
						Else
							Tarif_Id = drTarif.Item("Tarif_Id")
						End If
					Next

					If Tarif_Id > 0 Then
						'Ajout en base du tarif
						sSQL = " INSERT INTO TSC_HoteTarif "
						sSQL &= " (Hote_Id, Tarif_Id"
						sSQL &= " ) VALUES ("
						sSQL &= Hote_Id & "," & Tarif_Id & ")"

						If Not BDD.ExecuteInsert(sSQL, False) Then Throw New Exception(BDD.ErrorMessage)
					End If
				End If
			End If

			Return True

		Catch ex As Exception
			If bWithMessage Then
				MessageBox.Show(ex.Message & vbCrLf & "(Fonction:ModifierTarifSelf)", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
			End If
			Return False
		End Try
	End Function

#End Region ' Méthodes Shared

End Class
