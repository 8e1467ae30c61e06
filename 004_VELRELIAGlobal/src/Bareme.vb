' Stores and reads income scales ("barèmes") that have ceilings per number of children, finds the
' scale tranche that a household's income or quotient falls into, and keeps a host's household
' information and its scale-linked aids in step. InfosFoyer carries one household's values, where
' -1 or an empty string means "not set". GetInfosFoyerTS fills it from the database, and
' ModifierInfosFoyerTSEtCorrigerDroitsAuxAidesSelfABareme writes it back. That update first
' compares the stored values with the new ones through GetMessageModifInfosFoyer and logs an
' event. It then updates the record and rebuilds the host's aid links from the new scale. Every
' database call goes through BDD with SQL built as strings; each method turns a failure into a
' return value, an exception or a message box.
Imports System.Text
Imports VELRELIA
Imports VELRELIA.Message
Imports VELRELIA.Config
Imports VELRELIA.Ressource

Partial Public Class Bareme

#Region "Propriétés"


    ''' <summary>
    ''' Holds one household's stored values. GetInfosFoyerTS sets the integer fields to -1 and the
    ''' strings to "" when the row or column is absent, and the update method writes -1 (and an
    ''' empty type or status) back as Null.
    ''' </summary>
    Public Structure InfosFoyer
        Public iRevenuFiscal As Integer
        Public iNbEnfantsCharge As Integer
        Public bInfosFoyerForcees As Boolean
        Public sTypeJustQf As String
        Public sNomUtilisateur As String
        Public sPrenomUtilisateur As String
        Public sStatut As String
        Public iBaremeId As Integer
    End Structure

#End Region

#Region "Methodes Static Public"

    ''' <summary>
    ''' Insérer un nouveau barème en BDD
    ''' </summary>
    ''' <param name="Bareme_Lib">Libellé</param>
    ''' <param name="Plafond1Enfant">Plafond pour la tranche avec 1 enfant (en €)</param>
    ''' <param name="Plafond2Enfants">Plafond pour la tranche avec 2 enfants (en €)</param>
    ''' <param name="Plafond3Enfants">Plafond pour la tranche avec 3 enfants (en €)</param>
    ''' <param name="Plafond4Enfants">Plafond pour la tranche avec 4 enfants (en €)</param>
    ''' <param name="Plafond5Enfants">Plafond pour la tranche avec 5 enfants (en €)</param>
    ''' <param name="PlafondEnfantSupplementaire">Plafond lié à un enfant supplémentaire (à partir du 6ème) (en €)</param>
    ''' <param name="bThrowExceptionAuLieuDeMessageBox">Lève une exception au lieu d'afficher un message d'erreur (True par défaut)</param>
    Public Shared Function InsererBareme(ByVal Bareme_Lib As String, _
                                         ByVal Plafond1Enfant As Integer, _
                                         ByVal Plafond2Enfants As Integer, _
                                         ByVal Plafond3Enfants As Integer, _
                                         ByVal Plafond4Enfants As Integer, _
                                         ByVal Plafond5Enfants As Integer, _
                                         ByVal PlafondEnfantSupplementaire As Integer, _
                                         Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True _
                                         ) As Integer

        ' The new id comes from GetNextIdTable, not from the database. A result of -1 means no id
        ' could be obtained, so the insert is never attempted.
        Dim iBaremeId As Integer = GetNextIdTable("TSC_Bareme", bThrowExceptionAuLieuDeMessageBox)

        If iBaremeId = -1 Then
            Return -1
        End If

        Dim strsql As String
        strsql = " INSERT INTO TSC_Bareme ("
        strsql += "  Bareme_Id, "
        strsql += "  Bareme_Lib, "
        strsql += "  Bareme_Plafond_1_Enfant, "
        strsql += "  Bareme_Plafond_2_Enfants, "
        strsql += "  Bareme_Plafond_3_Enfants, "
        strsql += "  Bareme_Plafond_4_Enfants, "
        strsql += "  Bareme_Plafond_5_Enfants, "
        strsql += "  Bareme_Plafond_Enfant_Supplementaire "
        strsql += " ) VALUES ("
        strsql += iBaremeId & ", "
        ' Only the label goes through ToTxtBDD. The integer ceilings are concatenated as they are,
        ' in the same order as the column list above.
        strsql += Conversion.Convert.ToTxtBDD(Bareme_Lib) & ", "
        strsql += Plafond1Enfant & ","
        strsql += Plafond2Enfants & ","
        strsql += Plafond3Enfants & ","
        strsql += Plafond4Enfants & ","
        strsql += Plafond5Enfants & ","
        strsql += PlafondEnfantSupplementaire & ")"

        ' On failure, the database message, -1 and the caller's flag go to GererRetourErreur, and
        ' its result is returned instead of the new id.
        If Not BDD.ExecuteInsert(strsql, False) Then
            Return GererRetourErreur(BDD.ErrorMessage, -1, bThrowExceptionAuLieuDeMessageBox)
        End If

        Return iBaremeId

    End Function

    ''' <summary>
    ''' Modifier un barème en BDD
    ''' </summary>
    ''' <param name="Bareme_Id">Id du Barème</param>
    ''' <param name="Bareme_Lib">Libellé</param>
    ''' <param name="Plafond1Enfant">Plafond pour la tranche avec 1 enfant (en €)</param>
    ''' <param name="Plafond2Enfants">Plafond pour la tranche avec 2 enfants (en €)</param>
    ''' <param name="Plafond3Enfants">Plafond pour la tranche avec 3 enfants (en €)</param>
    ''' <param name="Plafond4Enfants">Plafond pour la tranche avec 4 enfants (en €)</param>
    ''' <param name="Plafond5Enfants">Plafond pour la tranche avec 5 enfants (en €)</param>
    ''' <param name="PlafondEnfantSupplementaire">Plafond lié à un enfant supplémentaire (à partir du 6ème) (en €)</param>
    ''' <param name="bThrowExceptionAuLieuDeMessageBox">Lève une exception au lieu d'afficher un message d'erreur (True par défaut)</param>
    Public Shared Function ModifierBareme(ByVal Bareme_Id As Integer, _
                                          ByVal Bareme_Lib As String, _
                                          ByVal Plafond1Enfant As Integer, _
                                          ByVal Plafond2Enfants As Integer, _
                                          ByVal Plafond3Enfants As Integer, _
                                          ByVal Plafond4Enfants As Integer, _
                                          ByVal Plafond5Enfants As Integer, _
                                          ByVal PlafondEnfantSupplementaire As Integer, _
                                          Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True _
                                          ) As Boolean

        ' Every column of the row matching Bareme_Id is rewritten, so callers must pass all
        ' ceilings, including the ones that have not changed.
        Dim strsql As String
        strsql = " UPDATE TSC_Bareme SET "
        strsql += "   Bareme_Lib = " & Conversion.Convert.ToTxtBDD(Bareme_Lib)
        strsql += " , Bareme_Plafond_1_Enfant = " & Plafond1Enfant
        strsql += " , Bareme_Plafond_2_Enfants = " & Plafond2Enfants
        strsql += " , Bareme_Plafond_3_Enfants = " & Plafond3Enfants
        strsql += " , Bareme_Plafond_4_Enfants = " & Plafond4Enfants
        strsql += " , Bareme_Plafond_5_Enfants = " & Plafond5Enfants
        strsql += " , Bareme_Plafond_Enfant_Supplementaire = " & PlafondEnfantSupplementaire
        strsql += " WHERE Bareme_Id = " & Bareme_Id

        ' Only a failed execution produces False; any successful execution is reported as True.
        If Not BDD.ExecuteUpdate(strsql, False) Then
            Return GererRetourErreur(BDD.ErrorMessage, False, bThrowExceptionAuLieuDeMessageBox)
        End If

        Return True

    End Function


    ''' <summary>
    ''' Returns the tranche with the smallest ceiling that still covers the income or quotient for
    ''' this number of children, or -1 if none does. For more than five children the ceiling is
    ''' Plafond_5 + Supplementaire × (n − 5). For example, 7 children with 20000 and 3000 gives
    ''' 26000. Zero children maps to -10, so only an income of -10 or less can match.
    ''' </summary>
    Public Shared Function GetIdTrancheBaremeLaPlusBasse(ByVal Revenu_ou_QF As Integer, ByVal Nb_Enfants As Integer, ByVal bDRC As Boolean, Optional ByVal iPeriodeId As Integer = -1) As Integer
        Dim ds As DataSet = Nothing
        Dim strsql As String = String.Empty

        strsql = "  SELECT Bareme_Id "
        ' The per-period DRC table is read when bDRC is set. The query expects both tables to have
        ' the same ceiling columns.
        strsql &= " FROM " & IIf(bDRC, "DRC_BaremePeriode", "TSC_Bareme")
        strsql &= " WHERE " & Revenu_ou_QF & " <="
        strsql &= "   (CASE " & Nb_Enfants
        strsql &= "      WHEN 0 THEN -10"
        strsql &= "      WHEN 1 THEN Bareme_Plafond_1_Enfant"
        strsql &= "      WHEN 2 THEN Bareme_Plafond_2_Enfants"
        strsql &= "      WHEN 3 THEN Bareme_Plafond_3_Enfants"
        strsql &= "      WHEN 4 THEN Bareme_Plafond_4_Enfants"
        strsql &= "      WHEN 5 THEN Bareme_Plafond_5_Enfants"
        strsql &= "      ELSE Bareme_Plafond_5_Enfants + Bareme_Plafond_Enfant_Supplementaire * (" & Nb_Enfants & " - 5)"
        strsql &= "    END)"
        ' The period filter applies only in DRC mode with an id other than -1; otherwise rows from
        ' every period compete.
        If bDRC AndAlso iPeriodeId <> -1 Then
            strsql &= " AND Periode_Id = " & iPeriodeId
        End If
        ' The same CASE sorted ascending with LIMIT 1 keeps the lowest qualifying ceiling. With
        ' ceilings 15000, 22000 and 30000 and an income of 18000, the last two pass and the
        ' tranche at 22000 is returned.
        strsql &= " ORDER BY (CASE " & Nb_Enfants
        strsql &= "             WHEN 0 THEN -10"
        strsql &= "             WHEN 1 THEN Bareme_Plafond_1_Enfant"
        strsql &= "             WHEN 2 THEN Bareme_Plafond_2_Enfants"
        strsql &= "             WHEN 3 THEN Bareme_Plafond_3_Enfants"
        strsql &= "             WHEN 4 THEN Bareme_Plafond_4_Enfants"
        strsql &= "             WHEN 5 THEN Bareme_Plafond_5_Enfants"
        strsql &= "             ELSE Bareme_Plafond_5_Enfants + Bareme_Plafond_Enfant_Supplementaire * (" & Nb_Enfants & " - 5)"
        strsql &= "           END)"
        strsql &= " LIMIT 1;"

        ' Errors here always pass False as the flag, whatever the caller would prefer, with -1 as
        ' the value handed over.
        If Not BDD.ExecuteSelect(strsql, "TrancheBareme", ds, False) Then
            Return GererRetourErreur(BDD.ErrorMessage, -1, False)
        End If
        ' No row means the income exceeds every ceiling, or there are zero children; both cases
        ' give -1.
        If ds.Tables(0).Rows.Count > 0 Then
            Return ds.Tables(0).Rows(0).Item("Bareme_Id")
        End If

        Return -1

    End Function

    ''' <summary>
    ''' Reads the household row linked to the host through the join on HoteInfos_Id. A database
    ''' failure throws instead of returning defaults.
    ''' </summary>
    Public Shared Function GetInfosFoyerTS(ByVal Hote_Id As Integer) As InfosFoyer
        Dim result As New InfosFoyer
        Dim ds As New DataSet

        Dim strsql As String
        strsql = "  SELECT HoteInfos_Revenu_Fiscal, HoteInfos_Nb_Enfants_Charge, HoteInfos_Infos_Foyer_Forcees" & _
                 ", HoteInfos_TypeJustQf, HoteInfos_Nom_Utilisateur, HoteInfos_Prenom_Utilisateur, HoteInfos_Statut, Bareme_Id "
        strsql &= " FROM TSF_HoteInfos "
        strsql &= "   INNER JOIN TSF_Hote USING (HoteInfos_Id) "
        strsql &= " WHERE TSF_Hote.Hote_Id = " & Hote_Id

        If Not BDD.ExecuteSelect(strsql, "InfosFoyerTS", ds) Then
            Throw New System.Exception(BDD.ErrorMessage)
        End If

        ' Defaults are set before reading, so a missing row or Null columns leave the sentinel
        ' values that the other methods test against.
        result.iRevenuFiscal = -1
        result.iNbEnfantsCharge = -1
        result.bInfosFoyerForcees = False
        result.sTypeJustQf = ""
        result.sNomUtilisateur = ""
        result.sPrenomUtilisateur = ""
        result.sStatut = ""
        result.iBaremeId = -1

        ' Only the first matching row is used.
        If ds.Tables("InfosFoyerTS").Rows.Count > 0 Then
            If Not IsDBNull(ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Revenu_Fiscal")) Then
                result.iRevenuFiscal = ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Revenu_Fiscal")
            End If
            If Not IsDBNull(ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Nb_Enfants_Charge")) Then
                result.iNbEnfantsCharge = ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Nb_Enfants_Charge")
            End If
            If Not IsDBNull(ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Infos_Foyer_Forcees")) Then
                result.bInfosFoyerForcees = ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Infos_Foyer_Forcees")
            End If
            If Not IsDBNull(ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_TypeJustQf")) Then
                result.sTypeJustQf = ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_TypeJustQf")
            End If
            If Not IsDBNull(ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Nom_Utilisateur")) Then
                result.sNomUtilisateur = ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Nom_Utilisateur")
            End If
            If Not IsDBNull(ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Prenom_Utilisateur")) Then
                result.sPrenomUtilisateur = ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Prenom_Utilisateur")
            End If
            If Not IsDBNull(ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Statut")) Then
                result.sStatut = ds.Tables("InfosFoyerTS").Rows(0)("HoteInfos_Statut")
            End If
            If Not IsDBNull(ds.Tables("InfosFoyerTS").Rows(0)("Bareme_Id")) Then
                result.iBaremeId = ds.Tables("InfosFoyerTS").Rows(0)("Bareme_Id")
            End If
        End If

        Return result
    End Function

    ''' <summary>
    ''' Retourne le libellé du barème spécifié tel qu'il est stocké en BDD
    ''' </summary>
    ''' <param name="Bareme_Id">Barème dont on veut le libellé</param>
    ''' <returns>Libellé du barème, qui peut être vide si le barème n'a pas de libellé, ou "" en cas d'erreur BDD</returns>
    Public Shared Function GetLibelle(ByVal Bareme_Id As Integer) As String
        Dim ds As DataSet = Nothing
        Dim strsql As String = String.Empty

        strsql = " SELECT Bareme_Lib FROM TSC_Bareme WHERE Bareme_Id = " & Bareme_Id
        If Not BDD.ExecuteSelect(strsql, "Libelle", ds) Then
            Return GererRetourErreur("", "", False)
        End If
        ' A missing id returns "", the same as an empty label, so callers cannot tell the two
        ' apart.
        If ds.Tables("Libelle").Rows.Count > 0 Then
            Return ds.Tables("Libelle").Rows(0)("Bareme_Lib")
        Else
            Return ""
        End If
    End Function


    ''' <summary>
    ''' Builds a one-line description of what changed, or "" when nothing relevant changed; the
    ''' update method relies on "" to skip logging. bDRCMultiple only adds " (multiple)" after the
    ''' action word.
    ''' </summary>
    Public Shared Function GetMessageModifInfosFoyer(ByVal oldInfosFoyer As InfosFoyer, ByVal newInfosFoyer As InfosFoyer, ByVal bDRCMultiple As Boolean) As String
        Dim Message As String = ""

        ' With the IdfRenmemex specificity, only the scale id is compared and labels come from
        ' GetLibelle; income and children are ignored.
        If Collectivite.IsSpecificiteUtilisee(CollectiviteSpecificite.IdfRenmemex) Then
            If oldInfosFoyer.iBaremeId = -1 Then
                If newInfosFoyer.iBaremeId <> -1 Then
                    Message = "Ajout Infos Foyer" & IIf(bDRCMultiple, " (multiple)", "") & " : " & GetLibelle(newInfosFoyer.iBaremeId)
                End If
            ElseIf newInfosFoyer.iBaremeId = -1 Then
                Message = "Suppr Infos Foyer" & IIf(bDRCMultiple, " (multiple)", "") & " : " & GetLibelle(oldInfosFoyer.iBaremeId)
            ElseIf oldInfosFoyer.iBaremeId <> newInfosFoyer.iBaremeId Then
                Message = "Modif Infos Foyer" & IIf(bDRCMultiple, " (multiple)", "") & " : " & GetLibelle(oldInfosFoyer.iBaremeId)
                Message &= " -> " & GetLibelle(newInfosFoyer.iBaremeId)
            End If
        Else
            ' Otherwise the revenue decides the case: -1 on the old side means an addition, -1 on
            ' the new side a removal. If both sides are -1, no message is produced even when the
            ' children count changed.
            If oldInfosFoyer.iRevenuFiscal = -1 Then
                If newInfosFoyer.iRevenuFiscal <> -1 Then
                    ' The UseRevenuFiscalAuLieuDeQF parameter decides the format: when it is set,
                    ' both revenue and children are shown; when it is not, only the amount with
                    ' the currency symbol.
                    If ListParametre("UseRevenuFiscalAuLieuDeQF").Parametre_Valeur Then
                        Message = "Ajout Infos Foyer" & IIf(bDRCMultiple, " (multiple)", "") & " : Revenu=" & Conversion.Convert.AmountToDecimal(newInfosFoyer.iRevenuFiscal) & " " & Environnement.Environnement.GetCurrencySymbol() & ", Enfants=" & newInfosFoyer.iNbEnfantsCharge
                    Else
                        Message = "Ajout Infos Foyer" & IIf(bDRCMultiple, " (multiple)", "") & " : " & Conversion.Convert.AmountToDecimal(newInfosFoyer.iRevenuFiscal) & " " & Environnement.Environnement.GetCurrencySymbol()
                    End If
                End If
            ElseIf newInfosFoyer.iRevenuFiscal = -1 Then
                If ListParametre("UseRevenuFiscalAuLieuDeQF").Parametre_Valeur Then
                    Message = "Suppr Infos Foyer" & IIf(bDRCMultiple, " (multiple)", "") & " : Revenu=" & Conversion.Convert.AmountToDecimal(oldInfosFoyer.iRevenuFiscal) & " " & Environnement.Environnement.GetCurrencySymbol() & ", Enfants=" & oldInfosFoyer.iNbEnfantsCharge
                Else
                    Message = "Suppr Infos Foyer" & IIf(bDRCMultiple, " (multiple)", "") & " : " & Conversion.Convert.AmountToDecimal(oldInfosFoyer.iRevenuFiscal) & " " & Environnement.Environnement.GetCurrencySymbol()
                End If
            ElseIf oldInfosFoyer.iRevenuFiscal <> newInfosFoyer.iRevenuFiscal OrElse oldInfosFoyer.iNbEnfantsCharge <> newInfosFoyer.iNbEnfantsCharge Then
                If ListParametre("UseRevenuFiscalAuLieuDeQF").Parametre_Valeur Then
                    Message = "Modif Infos Foyer" & IIf(bDRCMultiple, " (multiple)", "") & " : Revenu:" & Conversion.Convert.AmountToDecimal(oldInfosFoyer.iRevenuFiscal) & " " & Environnement.Environnement.GetCurrencySymbol() & ", Enfants:" & oldInfosFoyer.iNbEnfantsCharge
                    Message &= " -> Revenu:" & Conversion.Convert.AmountToDecimal(newInfosFoyer.iRevenuFiscal) & " " & Environnement.Environnement.GetCurrencySymbol() & ", Enfants:" & newInfosFoyer.iNbEnfantsCharge
                Else
                    Message = "Modif Infos Foyer" & IIf(bDRCMultiple, " (multiple)", "") & " : " & Conversion.Convert.AmountToDecimal(oldInfosFoyer.iRevenuFiscal) & " " & Environnement.Environnement.GetCurrencySymbol()
                    Message &= " -> " & Conversion.Convert.AmountToDecimal(newInfosFoyer.iRevenuFiscal) & " " & Environnement.Environnement.GetCurrencySymbol()
                End If
            End If
        End If

        Return Message
    End Function

    ''' <summary>
    ''' Le Bareme est-il accepté ?
    ''' </summary>
    ''' <param name="QuotientFamilialOuRevenuFiscal">Revenu ou QF du Foyer</param>
    ''' <param name="NbEnfants">Nombre d'Enfants du Foyer</param>
    ''' <param name="Bareme_Id">Id du Bareme du Foyer</param>
    ''' <returns>True / False</returns>
    ''' <remarks>Méthode obsolète, ne plus utiliser car ne prend pas en compte le changement de barèmes au cours de l'année GLCT2812</remarks>
    Public Shared Function IsBaremeAccepte_OBSOLETE(ByVal QuotientFamilialOuRevenuFiscal As Integer, ByVal NbEnfants As Integer, ByVal Bareme_Id As Integer, ByVal bDRC As Boolean, Optional ByVal iPeriodeId As Integer = -1) As Boolean

        ' Compares the income or quotient with the scale's ceiling for the number of children; the
        ' comparison is inclusive. The whole body sits in a Try, so any failure shows a message
        ' box and returns False.
        Try

            Dim ds As New DataSet
            Dim strsql As String = "SELECT * "

            If bDRC Then
                strsql &= " FROM DRC_BaremePeriode "
            Else
                strsql &= " FROM TSC_Bareme "
            End If

            strsql &= " WHERE Bareme_Id = " & Bareme_Id

            ' Here the period filter needs an id above 0, unlike GetIdTrancheBaremeLaPlusBasse,
            ' which filters on any id other than -1.
            If bDRC AndAlso iPeriodeId > 0 Then
                strsql &= "   AND Periode_Id = " & iPeriodeId
            End If

            If Not BDD.ExecuteSelect(strsql, "Bareme", ds) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Dim Plafond As Integer = 0

            ' Uses the same ceiling rule as the tranche query. For example, 6 children with 20000
            ' and 3000 gives 23000, and a value of 23000 is accepted. Zero or negative children
            ' return False without reading a ceiling.
            Select Case NbEnfants
                Case 1
                    ' The code reads row 0 without checking the count. An unknown id raises an
                    ' error here, and the Catch below turns it into False.
                    Plafond = ds.Tables("Bareme").Rows(0).Item("Bareme_Plafond_1_Enfant")
                Case 2
                    Plafond = ds.Tables("Bareme").Rows(0).Item("Bareme_Plafond_2_Enfants")
                Case 3
                    Plafond = ds.Tables("Bareme").Rows(0).Item("Bareme_Plafond_3_Enfants")
                Case 4
                    Plafond = ds.Tables("Bareme").Rows(0).Item("Bareme_Plafond_4_Enfants")
                Case 5
                    Plafond = ds.Tables("Bareme").Rows(0).Item("Bareme_Plafond_5_Enfants")
                Case Is > 5
                    Plafond = ds.Tables("Bareme").Rows(0).Item("Bareme_Plafond_5_Enfants")
                    Plafond += (NbEnfants - 5) * ds.Tables("Bareme").Rows(0).Item("Bareme_Plafond_Enfant_Supplementaire")
                Case Else
                    Return False
            End Select

            Return (Plafond >= QuotientFamilialOuRevenuFiscal)

        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Parmi la liste des libellés de barèmes, vérifier mini 1 barème est affecté à un foyer + nettoyage de "Pour tranche ..."
    ''' </summary>
    ''' <param name="dt">Liste des libellés de barèmes dans un datatable</param>
    ''' <param name="bViderBaremeLib">Vide le libellé du barème</param>
    ''' <returns>Renvoi True si mini 1 barème est affecté</returns>
    Public Shared Function IsBaremeLibUtiliseEtNettoyage(ByRef dt As DataTable, Optional ByVal bViderBaremeLib As Boolean = False) As Boolean
        Dim bBaremeUtilise As Boolean = False
        Dim strBaremeLib As String

        ' Rows are changed in place, so the caller's table comes back holding the cleaned or
        ' emptied labels.
        For Each row As DataRow In dt.Rows
            ' In emptying mode every label is blanked and the flag is never set, so the result is
            ' always False.
            If bViderBaremeLib Then
                row("Bareme_Lib") = ""
            Else
                strBaremeLib = Conversion.Convert.SiDbNull(row("Bareme_Lib"), Conversion.Convert.RetourDbNull.ChaineVide)

                ' Nettoyage
                strBaremeLib = strBaremeLib.Replace("_", " ")
                ' Underscores were turned into spaces just above, and now all spaces go, so
                ' "Tranche_A" becomes "TrancheA".
                strBaremeLib = strBaremeLib.Replace(" ", "")
                ' Whole words are stripped before "Tr", so "Tranche" disappears fully instead of
                ' leaving "anche". "Tr" is also removed inside any other word: "TrancheA" ends as
                ' "A", and a lone "Tranche" ends as "".
                strBaremeLib = strBaremeLib.Replace("Tranche", "").Replace("tranche", "").Replace("TRANCHE", "")
                strBaremeLib = strBaremeLib.Replace("Tr", "").Replace("tr", "").Replace("TR", "")
                strBaremeLib = strBaremeLib.Replace("Bareme", "").Replace("bareme", "").Replace("BAREME", "")
                strBaremeLib = strBaremeLib.Trim
                row("Bareme_Lib") = strBaremeLib
                ' Any non-empty remainder in any row is enough to return True.
                If strBaremeLib.Length > 0 Then
                    bBaremeUtilise = True
                End If
            End If
        Next

        Return bBaremeUtilise
    End Function

    ''' <summary>
    ''' Modifier les infos foyer du Foyer
    ''' </summary>
    Public Shared Sub ModifierInfosFoyerTSEtCorrigerDroitsAuxAidesSelfABareme(ByVal Hote_Id As Integer, ByVal newInfosFoyer As InfosFoyer)

        'Message
        Dim Message As String = GetMessageModifInfosFoyer(GetInfosFoyerTS(Hote_Id), newInfosFoyer, False)
        ' The message is built from the stored values before the UPDATE below; afterwards old and
        ' new would be identical. It is logged only when non-empty, and a failed log throws before
        ' anything is updated.
        If Message.Length <> 0 AndAlso Not Evenement.SetEvenFiche(Hote_Id, Acte.Modif_Infos_Foyer, Message, -1) Then
            Throw New System.Exception(BDD.ErrorMessage)
        End If

        'Update HoteInfos
        Dim strsql As String
        strsql = "  UPDATE TSF_HoteInfos "
        strsql &= " SET "
        ' A value of -1 becomes Null. The boolean is concatenated as its text form.
        strsql &= "   HoteInfos_Revenu_Fiscal = " & IIf(newInfosFoyer.iRevenuFiscal = -1, "Null", newInfosFoyer.iRevenuFiscal)
        strsql &= " , HoteInfos_Nb_Enfants_Charge = " & IIf(newInfosFoyer.iNbEnfantsCharge = -1, "Null", newInfosFoyer.iNbEnfantsCharge)
        strsql &= " , HoteInfos_Infos_Foyer_Forcees = " & newInfosFoyer.bInfosFoyerForcees
        strsql &= " , HoteInfos_TypeJustQf = " & IIf(String.IsNullOrEmpty(newInfosFoyer.sTypeJustQf), "Null", Conversion.Convert.ToTxtBDD(newInfosFoyer.sTypeJustQf))
        ' Names always go through ToTxtBDD and are never written as Null, unlike the type and
        ' status fields.
        strsql &= " , HoteInfos_Nom_Utilisateur = " & Conversion.Convert.ToTxtBDD(newInfosFoyer.sNomUtilisateur)
        strsql &= " , HoteInfos_Prenom_Utilisateur = " & Conversion.Convert.ToTxtBDD(newInfosFoyer.sPrenomUtilisateur)
        strsql &= " , HoteInfos_Statut = " & IIf(String.IsNullOrEmpty(newInfosFoyer.sStatut), "Null", Conversion.Convert.ToTxtBDD(newInfosFoyer.sStatut))
        strsql &= " , Bareme_Id = " & IIf(newInfosFoyer.iBaremeId = -1, "Null", newInfosFoyer.iBaremeId)
        ' The subquery targets the information row that the host points to.
        strsql &= " WHERE HoteInfos_Id IN (SELECT HoteInfos_Id FROM TSF_Hote WHERE Hote_Id = " & Hote_Id & ")"

        ' An update failure goes to GererRetourErreur with the throw flag True.
        If Not BDD.ExecuteUpdate(strsql, False) Then
            GererRetourErreur(BDD.ErrorMessage, False, True)
        End If

        'Mise à jour du tarif sélectionné pour le Foyer
        If Collectivite.IsSpecificiteUtilisee(CollectiviteSpecificite.IdfRenmemex) Then
            ' The IdfRenmemex tariff assignment runs only after the new household values have been
            ' written.
            CollectiviteIdfRenmemex.AttribuerTarifSelf(Hote_Id)
        End If

        'On récupère les Aides Selfs spécifiques du Barème
        ' Ajout des aides spécifiques IDF (Renmemex) car elles n'ont aucun lien avec le barème.
        Dim strStrictAides As String = ""
        ' A negative scale id, such as -1 for "none", leaves the list empty. In that case the
        ' delete below removes every scale-linked aid of the host and nothing is inserted.
        If newInfosFoyer.iBaremeId >= 0 Then
            Dim ds As New DataSet
            strsql = "  SELECT Source_Id, Aide_Mnt_Aide, Aide_Id, Bareme_Id, Aide_Usage "
            strsql &= " FROM AID_Aide "
            strsql &= " WHERE Bareme_Id = " & newInfosFoyer.iBaremeId

            ''GLCT28-0212
            If Collectivite.IsSpecificiteUtilisee(CollectiviteSpecificite.IdfRenmemex) Then
                Dim aidesSpecifsIdfRenmemex As String = CollectiviteIdfRenmemex.GetListeUsagesAides(Hote_Id)
                If aidesSpecifsIdfRenmemex.Length > 0 Then
                    ' Under IdfRenmemex, aids from the configured source are kept only if their
                    ' usage is in the host's list; aids from other sources are unaffected.
                    strsql &= " AND (Source_Id <> " & CollectiviteIdfRenmemex.GetConfigSourceAide()
                    strsql &= " OR Aide_Usage IN (" & aidesSpecifsIdfRenmemex & "))"
                End If
            End If
            ''FIN GLCT28-0212

            strsql &= " ORDER BY Source_Id, Aide_Usage, Aide_Mnt_Aide DESC"

            If Not BDD.ExecuteSelect(strsql, "Aides", ds, False) Then
                GererRetourErreur(BDD.ErrorMessage, False, True)
            End If
            'Parcours ds
            If ds.Tables("Aides").Rows.Count > 0 Then
                Dim SourceCourante As Integer = -1
                Dim Usage_Courant As Integer = -1
                ' Rows are sorted by source, usage and descending amount, and the loop keeps the
                ' first row of each (source, usage) pair, which is its highest amount. For
                ' example, (S1,U1,50,id 7), (S1,U1,30,id 8) and (S1,U2,20,id 9) give "7,9".
                For i As Integer = 0 To ds.Tables("Aides").Rows.Count - 1
                    Dim r As DataRow = ds.Tables("Aides").Rows(i)
                    ' Starting at -1 makes the first row always count as a new pair unless its
                    ' source and usage are also -1.
                    If SourceCourante <> r.Item("Source_Id") OrElse Usage_Courant <> r.Item("Aide_Usage") Then
                        If strStrictAides.Length > 0 Then strStrictAides &= ","
                        strStrictAides &= r.Item("Aide_Id")
                        SourceCourante = r.Item("Source_Id")
                        Usage_Courant = r.Item("Aide_Usage")
                    End If
                Next
            End If
        End If

        'Delete: Aides Selfs de Sources déjà affectées en BDD qui n'ont plus le même Usage
        strsql = "  DELETE FROM AID_HoteAide "
        ' Only links to aids whose source has at least one scale-linked aid are affected; links to
        ' aids from other sources stay.
        strsql &= " WHERE Hote_Id = " & Hote_Id
        '------ GLCT28-0212 --------------
        strsql &= "   AND Aide_Id IN (SELECT Aide_Id FROM AID_Aide WHERE Source_Id IN (SELECT DISTINCT Source_Id FROM AID_Aide WHERE Bareme_Id IS NOT NULL)) "
        '------ FIN : GLCT28-0212 --------------
        If strStrictAides.Length > 0 Then
            ' Aids selected for the new scale are excluded, so their existing links keep their
            ' original dates.
            strsql &= " AND Aide_Id NOT IN (" & strStrictAides & ")"
        End If
        If Not BDD.ExecuteDelete(strsql, False) Then
            GererRetourErreur(BDD.ErrorMessage, False, True)
        End If

        'Insert: Nouvelles Aides Selfs suite au changement de de Bareme
        If strStrictAides.Length > 0 Then

            Dim dtDebut As New Date
            Dim dtFin As New Date
            ' GetDatesDebutFinAide fills both dates from the current time. An end left at
            ' Date.MinValue is written as Null.
            GetDatesDebutFinAide(Now, dtDebut, dtFin)

            strsql = "INSERT INTO AID_HoteAide "
            strsql &= " (Hote_Id, HoteAide_Date_Debut, HoteAide_Date_Fin, Aide_Id) "
            strsql &= " (SELECT " & Hote_Id
            strsql &= ", " & Conversion.Convert.ToDateBDD(dtDebut.Date.ToString)
            If dtFin = Date.MinValue Then
                strsql &= ",  Null "
            Else
                strsql &= ", " & Conversion.Convert.ToDateBDD(dtFin.Date.ToString)
            End If
            strsql &= ",  Aide_Id "
            strsql &= "  FROM AID_Aide "
            strsql &= "  WHERE Aide_Id IN (" & strStrictAides & ") "
            ' Aids already linked to the host are skipped, so links kept by the delete are not
            ' duplicated.
            strsql &= "    AND Aide_Id NOT IN (SELECT Aide_Id FROM AID_HoteAide WHERE Hote_Id = " & Hote_Id & ") )"

            If Not BDD.ExecuteInsert(strsql, False) Then
                GererRetourErreur(BDD.ErrorMessage, False, True)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Utilisation des Barèmes dans WinSigec
    ''' </summary>
    ''' <returns>True / False</returns>
    Public Shared Function UseBareme() As Boolean
        ' Returns True when TSC_Bareme holds at least one row. A database error or exception shows
        ' a message box and returns False.
        Try
            Dim ds As New DataSet
            Dim strsql As String = "SELECT COUNT(Bareme_Id) FROM TSC_Bareme"
            If Not BDD.ExecuteSelect(strsql, "Bareme", ds) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            ' COUNT always returns a single row, so reading row 0 does not depend on the table's
            ' content.
            Return (ds.Tables("Bareme").Rows(0).Item(0) > 0)
        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End Try
    End Function

#End Region


End Class
