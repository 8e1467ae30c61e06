' Applies a fixed-amount aid to a claim and inserts the aid's configuration rows. The short
' AppliquerSubventionMontant overload reads the aid's per-period flags, then hands off to the full
' overload. The full overload loads the claim's existing attributions numbered above 4 and keeps
' one per number. It then creates, cancels, modifies or deletes attribution rows. Last, it either
' recalculates the claim or moves the difference between accounts and rebalances.
' GetNextSubventionAttribNum provides attribution numbers of at least 5, and the Inserer functions
' build INSERT statements whose failures go through GererRetourErreur.
Imports VELRELIA.Data
Imports VELRELIA.Data.Enumerations
Imports VELRELIA.Data.Schedule.Constantes
Imports VELRELIA.Global.Variables
Imports VELRELIA.Global.Enumerations
Imports VELRELIA.Conversion
Imports VELRELIA.Message
Imports VELRELIA.Graphisme.FWA
Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid

Partial Public Class DRC

  ''' <summary>
  ''' Reads the payment flags from the aid's period configuration only when Subvention_Id is
  ''' positive. Otherwise the defaults are not paid separately and before RP. It returns False with
  ''' a message when the lookup fails or the aid has no row for the period. Otherwise it delegates
  ''' to the full overload and discards every ByRef output.
  ''' </summary>
  Public Shared Function AppliquerSubventionMontant(ByVal Creance_Id As Integer, ByVal Hote_Id As Integer, ByVal Periode_Id As Integer, ByVal Subvention_Id As Integer, ByVal SubventionMotif_Id As Integer, ByVal MntSubvention As Integer, _
                                                    ByVal sEleNom As String, ByVal sElePre As String) As Boolean

    Dim bPaiementSepare As Boolean = False
    Dim bAvantRP As Boolean = True
    If Subvention_Id > 0 Then

      Dim DS_SubventionPeriode As New DataSet
      Dim strSQL As String = "  SELECT DRC_SubventionPeriode.Subvention_Id, SubventionPeriode_Paiement_Separe, SubventionPeriode_Avant_RP "
      strSQL &= " FROM DRC_SubventionPeriode "
      strSQL &= "   INNER JOIN DRC_Subvention ON DRC_Subvention.Subvention_Id = DRC_SubventionPeriode.Subvention_Id "
      strSQL &= " WHERE DRC_SubventionPeriode.Subvention_Id = " & Subvention_Id
      strSQL &= "   AND Periode_Id = " & Periode_Id
      If Not BDD.ExecuteSelect(strSQL, "SubventionPeriode", DS_SubventionPeriode, False) Then
        msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Return False
      End If

      If DS_SubventionPeriode.Tables("SubventionPeriode").Rows.Count > 0 Then
        ' Only the first configuration row is used, and each column is assigned straight to a
        ' Boolean.
        bPaiementSepare = DS_SubventionPeriode.Tables("SubventionPeriode").Rows(0).Item("SubventionPeriode_Paiement_Separe")
        bAvantRP = DS_SubventionPeriode.Tables("SubventionPeriode").Rows(0).Item("SubventionPeriode_Avant_RP")
      Else
        msgBox.Show("L'aide n'étant pas configurée pour la période demandée, son attribution est annulée", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Hand)
        Return False
      End If
    End If

    ' Passing bCreanceATaux as True sends the full overload through RecalculerCreance rather than
    ' the account transfers. The empty strParametres means no leading separator is added.
    Dim bCreanceATaux As Boolean = True
    Dim strParametres As String = ""
    Dim bSubventionModifiee As Boolean = False
    Dim bSubventionAnnulee As Boolean = False
    Dim bCreanceModifiee As Boolean = False
    Dim bSubventionAppliquee As Boolean = False
    Dim NbExemplairesSubvention As Integer = 0

    Return AppliquerSubventionMontant(Creance_Id, Hote_Id, Periode_Id, Subvention_Id, SubventionMotif_Id, _
                                      bPaiementSepare, bAvantRP, MntSubvention, _
                                      sEleNom, sElePre, bCreanceATaux, strParametres, bSubventionModifiee, _
                                      bSubventionAnnulee, bCreanceModifiee, bSubventionAppliquee, NbExemplairesSubvention)

  End Function

  ''' <summary>
  ''' The five result flags are reset first. Every Exit Function leaves the function returning the
  ''' default False, so True means the whole path, including recalculation or transfers, succeeded.
  ''' </summary>
  Public Shared Function AppliquerSubventionMontant(ByVal Creance_Id As Integer, ByVal Hote_Id As Integer, ByVal Periode_Id As Integer, ByVal Subvention_Id As Integer, ByVal SubventionMotif_Id As Integer, _
                                                    ByVal PaiementSepare As Boolean, ByVal AvantRP As Boolean, ByVal MntSubvention As Integer, _
                                                    ByVal sEleNom As String, ByVal sElePre As String, _
                                                    ByVal bCreanceATaux As Boolean, ByRef strParam As String, _
                                                    ByRef bSubventionModifiee As Boolean, ByRef bSubventionAnnulee As Boolean, _
                                                    ByRef bCreanceModifiee As Boolean, ByRef Subvention_Appliquee As Boolean, ByRef NbExemplairesSubvention As Integer) As Boolean

    bSubventionModifiee = False
    bSubventionAnnulee = False
    bCreanceModifiee = False
    Subvention_Appliquee = False

    Dim DR_Aide As DataRow
    Dim DS_Aide As DataSet
    Dim i As Integer
    Dim MntPaiementSepare As Integer = 0
    Dim strSQL As String = String.Empty
    Dim SubventionPrecedenteNum As Integer

    DS_Aide = New DataSet
    SubventionPrecedenteNum = -1
    ' Starts at the same floor of 5 that GetNextSubventionAttribNum enforces. The query below also
    ' ignores attribution numbers 4 and under.
    Dim SubventionAttrib_NumMin As Integer = 5

    strSQL = "  SELECT DRC_SubventionAttrib.*, SubventionMotif_Lib "
    strSQL &= " FROM DRC_SubventionAttrib "
    strSQL &= "   INNER JOIN DRC_SubventionMotif ON DRC_SubventionMotif.SubventionMotif_Id = DRC_SubventionAttrib.SubventionMotif_Id "
    strSQL &= " WHERE Creance_Id = " & Creance_Id
    strSQL &= "   AND SubventionAttrib_Num > 4 "
    strSQL &= "   AND Subvention_Id = " & Subvention_Id
    ' The sort places all rows of one attribution number together, so the loop below keeps the
    ' first row of each number group.
    strSQL &= " ORDER BY SubventionAttrib_Num, SubventionAttrib_Constat DESC, SubventionAttrib_Mnt DESC "
    If Not BDD.ExecuteSelect(strSQL, "Aide", DS_Aide, False) Then
      msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Exit Function
    End If

    'ctr255---------
    SubventionPrecedenteNum = -1
    ' Walks backwards so that RemoveAt never shifts a row not yet visited, while row i-1 is still
    ' in place for the comparison. It drops each row that repeats the previous row's number, plus
    ' every negative-amount row. For example, rows 5/100, 5/-100, 6/50 leave 5/100 and 6/50, and
    ' that count of two goes to Case Else.
    For i = DS_Aide.Tables("Aide").Rows.Count - 1 To 0 Step -1
      DR_Aide = DS_Aide.Tables("Aide").Rows(i)
      If i = 0 Then
        SubventionPrecedenteNum = -1
      Else
        SubventionPrecedenteNum = DS_Aide.Tables("Aide").Rows(i - 1).Item("SubventionAttrib_Num")
      End If
      If (SubventionPrecedenteNum = DR_Aide.Item("SubventionAttrib_Num")) OrElse (DR_Aide.Item("SubventionAttrib_Mnt") < 0) Then DS_Aide.Tables("Aide").Rows.RemoveAt(i)
    Next
    'ctr255---------
    NbExemplairesSubvention = DS_Aide.Tables("Aide").Rows.Count
    ' After deduplication, zero rows means the aid is new to the claim and one row means it is
    ' compared and updated. More than one distinct number is refused.
    Select Case DS_Aide.Tables("Aide").Rows.Count
      Case 0
        ' Records the attribution as it stood before this call, in the form
        ' claim;aid;amount;motif;before-RP T/F;separate T/F, with entries joined by ¤. Here it
        ' records amount 0, motif -1 and both flags F.
        If strParam.Length > 0 Then strParam &= "¤"
        strParam &= Creance_Id & ";" & Subvention_Id & ";0;-1;F;F"
        ' With a zero amount nothing is written, but Subvention_Appliquee is still set, so the
        ' recalculation or rebalancing below still runs.
        If MntSubvention > 0 Then
          ' Récupération du prochain numéro d'attrib d'aide à montant de la créance 
          SubventionAttrib_NumMin = GetNextSubventionAttribNum(Creance_Id)
          ' GetNextSubventionAttribNum returns -1 when its query fails, and any value under 5 is
          ' treated as an error.
          If SubventionAttrib_NumMin < 5 Then
            msgBox.Show("Erreur de récupération du prochain numéro d'aide à montant de la créance de " & sEleNom & " " & sElePre, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Function
          End If
          ' Création des aides à appliquer à la créance
          If CreationSubventionAttrib(Creance_Id, Subvention_Id, SubventionMotif_Id, MntSubvention, 0, PaiementSepare, AvantRP, SubventionAttrib_NumMin) = -1 Then Exit Function
          ' Only the creation path marks the aid and claim as modified, because a zero amount
          ' wrote nothing.
          bSubventionModifiee = True
          bCreanceModifiee = True
        End If
        Subvention_Appliquee = True
      Case 1
        DR_Aide = DS_Aide.Tables("Aide").Rows(0)
        ' Récupération du montant déjà attribué hors paiement séparé éventuellement
        If Not DR_Aide.Item("SubventionAttrib_Paiement_Separe") Then
          MntPaiementSepare = DR_Aide.Item("SubventionAttrib_Mnt")
        End If
        ' Same record format as the empty case, filled from the existing attribution before any
        ' change.
        If strParam.Length > 0 Then strParam &= "¤"
        strParam &= Creance_Id & ";"
        strParam &= Subvention_Id & ";"
        strParam &= DR_Aide.Item("SubventionAttrib_Mnt") & ";"
        strParam &= DR_Aide.Item("SubventionMotif_Id") & ";"
        strParam &= IIf(DR_Aide.Item("SubventionAttrib_Avant_RP"), "T", "F") & ";"
        strParam &= IIf(DR_Aide.Item("SubventionAttrib_Paiement_Separe"), "T", "F")
        ' Sauf si aide de même montant, même motif et même type de paiement
        If (DR_Aide.Item("SubventionAttrib_Mnt") <> MntSubvention) OrElse _
           (DR_Aide.Item("SubventionMotif_Id") <> SubventionMotif_Id) OrElse _
           (DR_Aide.Item("SubventionAttrib_Avant_RP") <> AvantRP) OrElse _
           (DR_Aide.Item("SubventionAttrib_Paiement_Separe") <> PaiementSepare) _
        Then

          ' Attribution rows whose Constat is filled are not edited in place. A row with the
          ' opposite amount under the same number cancels the old one, and the new amount gets its
          ' own row with that number too. Because negative rows are removed by the deduplication
          ' loop, the cancelling row is ignored on later calls.
          If Not IsDBNull(DR_Aide.Item("SubventionAttrib_Constat")) Then
            ' Attribution existante d'origine historique
            ' Création des aides opposée à supprimer
            If CreationSubventionAttrib(Creance_Id, DR_Aide.Item("Subvention_Id"), DR_Aide.Item("SubventionMotif_Id"), _
                                        -DR_Aide.Item("SubventionAttrib_Mnt"), 0, _
                                        DR_Aide.Item("SubventionAttrib_Paiement_Separe"), _
                                        DR_Aide.Item("SubventionAttrib_Avant_RP"), DR_Aide.Item("SubventionAttrib_Num")) = -1 Then Exit Function
            ' A zero amount means only the cancellation is written.
            If MntSubvention = 0 Then
              bSubventionAnnulee = True
            Else
              ' Création de l'aide à appliquer à la créance
              If CreationSubventionAttrib(Creance_Id, Subvention_Id, SubventionMotif_Id, _
                                          MntSubvention, 0, _
                                          PaiementSepare, AvantRP, _
                                          DR_Aide.Item("SubventionAttrib_Num")) = -1 Then Exit Function
              ' The flags are only set once every insert has succeeded, because each failure exits
              ' first.
              bSubventionModifiee = True
            End If
          Else
            ' Attribution existante créée par le logiciel
            ' Création ou modification des aides 
            If MntSubvention = 0 Then
              ' Suppression de l'aide de la créance
              If Not SuppressionSubvention(DR_Aide.Item("SubventionAttrib_Id")) Then Exit Function
              ' Rows without a Constat are deleted outright when the new amount is zero.
              bSubventionAnnulee = True
            Else
              ' Modification de l'aide de la créance
              If Not ModificationSubvention(DR_Aide.Item("SubventionAttrib_Id"), _
                                            Subvention_Id, SubventionMotif_Id, _
                                            MntSubvention, 0, _
                                            PaiementSepare, AvantRP, _
                                            DR_Aide.Item("SubventionAttrib_Num")) Then Exit Function
            End If
            ' Reached after either a deletion or an in-place modification that keeps the same
            ' attribution number.
            bSubventionModifiee = True
          End If
          ' Création ou modification de l'aide
          bCreanceModifiee = True
        End If
        ' Set even when the existing attribution already matched, so the recalculation or
        ' rebalance below runs on every successful path.
        Subvention_Appliquee = True

      ' Several distinct attribution numbers for the same aid on one claim stop the function
      ' before anything is written.
      Case Else
        msgBox.Show("Erreur de récupération des attributions existantes de l'aide demandée pour la créance de " & sEleNom & " " & sElePre, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Exit Function

    End Select

    ' Always true at this point, because every path that leaves it false has already exited.
    If Subvention_Appliquee Then

      ' Recalcul taux éventuel
      If bCreanceATaux Then
        ' The Then branch is empty, so a failed recalculation is the only outcome that leaves
        ' early.
        If RecalculerCreance(Hote_Id, Periode_Id) Then
        Else
          Exit Function
        End If
      Else

        ' Récupération de la créance concernée
        strSQL = "  SELECT TSF_Hote.Hote_Id, TSF_Hote.Hote_Mode, DRC_Source.Source_Id, DRC_Source.Compte_Id "
        ' Combines the claim's host row with the aid's source and its account through two joined
        ' pairs. Only the first resulting row is used.
        strSQL &= " FROM (DRC_Creance INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = DRC_Creance.Hote_Id), (DRC_Subvention INNER JOIN DRC_Source ON DRC_Subvention.Source_Id = DRC_Source.Source_Id) "
        strSQL &= " WHERE DRC_Subvention.Subvention_Id = " & Subvention_Id
        strSQL &= "   AND DRC_Creance.Creance_Id = " & Creance_Id
        ' DS_Aide is reused, and this result lands in a separate SourceAide table next to the Aide
        ' table.
        If Not BDD.ExecuteSelect(strSQL, "SourceAide", DS_Aide, False) Then
          msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Exit Function
        ElseIf DS_Aide.Tables("SourceAide").Rows.Count = 0 Then
          msgBox.Show("Erreur de récupération de la créance (#" & Creance_Id & ")", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Exit Function
        Else

          DR_Aide = DS_Aide.Tables("SourceAide").Rows(0)

          Dim Compte_Creance_Id As Integer = GetCompteCreance(Creance_Id)
          Dim Compte_Aide_Id As Integer = DR_Aide.Item("Compte_Id")
          Dim Source_Id As Integer = DR_Aide.Item("Source_Id")
          ' Subtracts the amount already transferred from the amount due now, where separately
          ' paid aid counts as 0. For example, an existing 300 not paid separately and a new 500
          ' gives 200, the positive branch. A new separately paid 500 against that 300 gives -300,
          ' so the reverse branch moves 300.
          Dim MntTrsf As Integer = IIf(PaiementSepare, 0, MntSubvention) - MntPaiementSepare
          If MntTrsf > 0 Then
            ' enlever la somme notifiée sur le compte payeur
            Dim Droit_Nature_Id As Integer = 0
            ' The two calls swap the account arguments and move Source_Id from one argument
            ' position to the other, so each branch passes a positive amount.
            If TransfertEntreComptesDRC(Droit_Nature_Id, _
                                        Creance_Id, Hote_Id, DR_Aide.Item("Hote_Mode"), Compte_Aide_Id, MntTrsf, Compte_Creance_Id, _
                                        Acte.DroitsConstates, False, Source_Id, 0, 0, 0) = False Then Exit Function
          ElseIf MntTrsf < 0 Then
            ' ajouter la somme payée sur le compte payeur
            Dim Droit_Nature_Id As Integer = 0
            ' Receives -MntTrsf, so the amount passed stays positive while the accounts are
            ' reversed.
            If TransfertEntreComptesDRC(Droit_Nature_Id, _
                                        Creance_Id, Hote_Id, DR_Aide.Item("Hote_Mode"), Compte_Creance_Id, -MntTrsf, Compte_Aide_Id, _
                                        Acte.DroitsConstates, False, 0, Source_Id, 0, 0) = False Then Exit Function
          End If

        End If

        ' Réequilibrage comptable de la créance
        If Not ReequilibrerCreance(Creance_Id) Then Exit Function

      End If
    End If

    ' Reached only after every database step above has succeeded.
    Return True

  End Function

  ''' <summary>
  ''' Returns the id of the first motif whose label matches. It returns -1 when a non-empty label
  ''' has no match and 0 when a query or insert fails. An empty label with no row gets a row created
  ''' with the id from NextId, then the lookup is repeated once.
  ''' </summary>
  Public Shared Function GetIdSubventionMotif(ByVal motif As String) As Integer

    GetIdSubventionMotif = -1
    Dim strSQL As String = String.Empty

    Dim DS As DataSet
    strSQL = "  SELECT SubventionMotif_Id"
    strSQL &= " FROM DRC_SubventionMotif"
    strSQL &= " WHERE SubventionMotif_Lib = " & Convert.ToTxtBDD(motif)
    DS = New DataSet
    If BDD.ExecuteSelect(strSQL, "SubventionMotif_Id", DS, False) = False Then
      msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return 0
    End If
    If DS.Tables(0).Rows.Count > 0 Then
      GetIdSubventionMotif = DS.Tables(0).Rows(0).Item(0)
    End If
    ' Only the empty label is created on demand. Any other unknown label keeps the -1 set at the
    ' start.
    If motif = "" AndAlso DS.Tables(0).Rows.Count = 0 Then
      strSQL = " INSERT INTO DRC_SubventionMotif ("
      strSQL &= "SubventionMotif_Id, "
      strSQL &= "SubventionMotif_Lib, "
      strSQL &= "SubventionMotif_Supprime "
      strSQL &= ") "
      strSQL &= "VALUES ("
      strSQL &= "NextId('DRC_SubventionMotif'), "
      strSQL &= " '', "
      strSQL &= "False) "
      If BDD.ExecuteInsert(strSQL, False) = False Then
        msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return 0
      End If
      Return GetIdSubventionMotif(motif)
    End If

  End Function

  ''' <summary>
  ''' Takes the highest attribution number across all of the claim's aids, so new numbers are unique
  ''' per claim. For example, no rows (DBNull) gives 5, a maximum of 3 gives 5, and a maximum of 7
  ''' gives 8. A failed query gives -1.
  ''' </summary>
  Public Shared Function GetNextSubventionAttribNum(ByVal Creance_Id As Integer) As Integer

    Dim strSQL As String = String.Empty

    strSQL = "  SELECT Max(SubventionAttrib_Num)"
    strSQL &= " FROM DRC_SubventionAttrib"
    strSQL &= " WHERE Creance_Id = " & Creance_Id

    Dim DS_SubventionAttrib_Num As New DataSet
    If Not BDD.ExecuteSelect(strSQL, "SubventionAttribNum", DS_SubventionAttrib_Num, False) Then
      msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Hand)
      Return -1
    End If

    Dim NextNum As Integer = 5

    If Not IsDBNull(DS_SubventionAttrib_Num.Tables(0).Rows(0).Item(0)) Then
      NextNum = Math.Max(5, DS_SubventionAttrib_Num.Tables(0).Rows(0).Item(0) + 1)
    End If

    Return NextNum

  End Function

  ''' <summary>
  ''' A default amount or rate of -1 is stored as Null. The Booleans are concatenated as their text
  ''' form. Because of OrElse, GererRetourErreur is only called when the insert fails, and it
  ''' receives False as its result value.
  ''' </summary>
  Public Shared Function InsererSubventionPeriode(ByVal Periode_Id As Integer, ByVal Subvention_Id As Integer, _
                                                  ByVal MntPeriode_Defo As Integer, ByVal TauxPeriode_Defo As Integer, _
                                                  ByVal Paiement_Separe As Boolean, ByVal Avant_RP As Boolean, _
                                                  Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Boolean

    Dim strSQL As String = " INSERT INTO DRC_SubventionPeriode ("
    strSQL &= "Periode_Id, "
    strSQL &= "Subvention_Id, "
    strSQL &= "SubventionPeriode_Mnt_Defo, "
    strSQL &= "SubventionPeriode_Taux_Defo, "
    strSQL &= "SubventionPeriode_Paiement_Separe, "
    strSQL &= "SubventionPeriode_Avant_RP "
    strSQL &= ") "
    strSQL &= "VALUES ("
    strSQL &= Periode_Id & ", "
    strSQL &= Subvention_Id & ", "
    strSQL &= IIf(MntPeriode_Defo = -1, "Null", MntPeriode_Defo) & ", "
    strSQL &= IIf(TauxPeriode_Defo = -1, "Null", TauxPeriode_Defo) & ", "
    strSQL &= Paiement_Separe & ", "
    strSQL &= Avant_RP & ") "

    Return BDD.ExecuteInsert(strSQL, False) OrElse GererRetourErreur(BDD.ErrorMessage, False, bThrowExceptionAuLieuDeMessageBox)

  End Function

  Public Shared Function InsererSubvention(ByVal Subvention_Lib As String, ByVal Subvention_Lib_Court As String, _
                                           ByVal Subvention_Paiement_Separe As Boolean, ByVal Subvention_Avant_RP As Boolean, _
                                           ByVal Source_Id As Integer, ByVal SubventionVar_Id As Integer, _
                                           Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Integer

    ' The id is reserved before the insert and returned only if the insert succeeds. -1 signals
    ' failure in both places.
    Dim Subvention_Id As Integer = GetNextIdTable("DRC_Subvention", bThrowExceptionAuLieuDeMessageBox)
    If Subvention_Id = -1 Then Return -1

    Dim strSQL As String = " INSERT INTO DRC_Subvention ("
    strSQL &= "Subvention_Id, "
    strSQL &= "Subvention_Lib, "
    strSQL &= "Subvention_Lib_Court, "
    strSQL &= "Subvention_Paiement_Separe, "
    strSQL &= "Subvention_Avant_RP, "
    strSQL &= "Source_Id, "
    strSQL &= "SubventionVar_Id "
    strSQL &= ") "
    strSQL &= "VALUES ("
    strSQL &= Subvention_Id & ", "
    strSQL &= Convert.ToTxtBDD(Subvention_Lib) & ", "
    strSQL &= Convert.ToTxtBDD(Subvention_Lib_Court) & ", "
    strSQL &= Subvention_Paiement_Separe & ", "
    strSQL &= Subvention_Avant_RP & ", "
    strSQL &= Source_Id & ", "
    ' Unlike the -1 convention elsewhere, any SubventionVar_Id of 0 or less is stored as Null.
    strSQL &= IIf(SubventionVar_Id > 0, SubventionVar_Id, "Null") & ") "

    If Not BDD.ExecuteInsert(strSQL, False) Then Return GererRetourErreur(BDD.ErrorMessage, -1, bThrowExceptionAuLieuDeMessageBox)
    Return Subvention_Id

  End Function

  Public Shared Function InsererSubventionVar(ByVal SubventionVar_Lib As String, ByVal SubventionVar_Departements As String, _
                                              ByVal SubventionVar_SansExcedent As Boolean, _
                                              Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Integer

    ' Uses the same reserve-then-insert pattern as InsererSubvention and returns the new id, or
    ' -1.
    Dim SubventionVar_Id As Integer = GetNextIdTable("DRC_SubventionVar", bThrowExceptionAuLieuDeMessageBox)
    If SubventionVar_Id = -1 Then Return -1

    Dim strSQL As String = " INSERT INTO DRC_SubventionVar ("
    strSQL &= "SubventionVar_Id, "
    strSQL &= "SubventionVar_Lib, "
    strSQL &= "SubventionVar_Departements, "
    strSQL &= "SubventionVar_SansExcedent "
    strSQL &= ") "
    strSQL &= "VALUES ("
    strSQL &= SubventionVar_Id & ", "
    strSQL &= Convert.ToTxtBDD(SubventionVar_Lib) & ", "
    strSQL &= Convert.ToTxtBDD(SubventionVar_Departements) & ", "
    strSQL &= SubventionVar_SansExcedent & ") "

    If Not BDD.ExecuteInsert(strSQL, False) Then Return GererRetourErreur(BDD.ErrorMessage, -1, bThrowExceptionAuLieuDeMessageBox)
    Return SubventionVar_Id

  End Function

  Public Shared Function InsererSubventionVarTranche(ByVal Periode_Id As Integer, ByVal SubventionVar_Id As Integer, _
                                                     ByVal Bareme_Id As Integer, ByVal SubventionVarTranche_Lib As String, ByVal SubventionVarTranche_Base_Sur_Jour As Boolean, _
                                                     ByVal Mnt As Integer, ByVal Mnt_Rp20 As Integer, ByVal Mnt_Rp30 As Integer, ByVal Mnt_Rp40 As Integer, ByVal Mnt_Rp100 As Integer, _
                                                     Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Integer

    Dim SubventionVarTranche_Id As Integer = GetNextIdTable("DRC_SubventionVarTranche", bThrowExceptionAuLieuDeMessageBox)
    If SubventionVarTranche_Id = -1 Then Return -1

    Dim strSQL As String

    ' Mise en place d'un libellé unique pour la tranche
    While True
      ' Appends a space to the label until no tranche with the same variable and period uses it.
      ' For example, if "A" is taken, "A " is tried next. A failed lookup ends the function
      ' through GererRetourErreur.
      Dim DS As New DataSet
      strSQL = "  SELECT SubventionVarTranche_Id"
      strSQL &= " FROM DRC_SubventionVarTranche"
      strSQL &= " WHERE SubventionVar_Id = " & SubventionVar_Id
      strSQL &= "   AND SubventionVarTranche_Lib = " & Convert.ToTxtBDD(SubventionVarTranche_Lib)
      strSQL &= "   AND Periode_Id = " & Periode_Id
      If Not BDD.ExecuteSelect(strSQL, "SubventionVarTranche", DS) Then
        Return GererRetourErreur(BDD.ErrorMessage, -1, bThrowExceptionAuLieuDeMessageBox)
      ElseIf DS.Tables("SubventionVarTranche").Rows.Count = 0 Then
        Exit While
      Else
        SubventionVarTranche_Lib &= " "
      End If
    End While


    strSQL = "INSERT INTO DRC_SubventionVarTranche (SubventionVarTranche_Id, SubventionVarTranche_Lib, SubventionVar_Id, SubventionVarTranche_Base_Sur_Jour, Periode_Id, Bareme_Id, SubventionVarTranche_Mnt, SubventionVarTranche_Mnt_Rp20, SubventionVarTranche_Mnt_Rp30, SubventionVarTranche_Mnt_Rp40, SubventionVarTranche_Mnt_Rp100) "
    strSQL &= "VALUES ("
    strSQL &= SubventionVarTranche_Id & ", "
    strSQL &= Convert.ToTxtBDD(SubventionVarTranche_Lib) & ", "
    strSQL &= SubventionVar_Id & ", "
    strSQL &= SubventionVarTranche_Base_Sur_Jour & ", "
    strSQL &= Periode_Id & ", "
    ' A Bareme_Id of -1 is stored as Null, while the five amounts are always written as given.
    strSQL &= IIf(Bareme_Id = -1, "Null", Bareme_Id) & ", "
    strSQL &= Mnt & ", "
    strSQL &= Mnt_Rp20 & ", "
    strSQL &= Mnt_Rp30 & ", "
    strSQL &= Mnt_Rp40 & ", "
    strSQL &= Mnt_Rp100 & ") "

    If Not BDD.ExecuteInsert(strSQL, False) Then Return GererRetourErreur(BDD.ErrorMessage, -1, bThrowExceptionAuLieuDeMessageBox)
    Return SubventionVarTranche_Id

  End Function

  ''' <summary>
  ''' Links one tranche to one regime with a two-column insert. Errors go through GererRetourErreur
  ''' exactly as in InsererSubventionPeriode.
  ''' </summary>
  Public Shared Function InsererSubventionVarTrancheRegime(ByVal SubventionVarTranche_Id As Integer, ByVal Regime_Id As Integer, _
                                                           Optional ByVal bThrowExceptionAuLieuDeMessageBox As Boolean = True) As Boolean

    Dim strSQL As String = " INSERT INTO DRC_SubventionVarTranche_Regime (SubventionVarTranche_Id, Regime_Id) VALUES ("
    strSQL &= SubventionVarTranche_Id & ", "
    strSQL &= Regime_Id & ") "

    Return BDD.ExecuteInsert(strSQL, False) OrElse GererRetourErreur(BDD.ErrorMessage, False, bThrowExceptionAuLieuDeMessageBox)

  End Function

End Class
