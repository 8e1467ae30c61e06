' Records, changes or cancels a bourse grant on a creance, then settles the money that the change
' moves. The short AppliquerBourse overload prices the grant from the bourse's period
' configuration and hands off to the full overload. The full overload reads the creance's latest
' grant row and chooses one of four actions: create a grant, update it in place, delete it, or
' write a negative reversal row followed by a new row. It then either recalculates the rate-based
' creance or transfers the difference between DRC accounts. CreationBourse, ModificationBourse and
' SuppressionBourse each write a single DRC_BourseAttrib row, and GetMontantBoursePeriode1Jour
' supplies the daily rate used for pricing.
Option Strict Off
Option Explicit On

Partial Public Class DRC

#Region "Bourse"

    ''' <summary>
    ''' Entry point when only a bourse, a period and a part count are known. It derives days,
    ''' payment mode, before-RP flag and amount, then always delegates with bCreanceATaux True, so
    ''' the creance is recalculated rather than balanced by transfers. The ByRef outputs are passed
    ''' as literals, so the caller never sees strParam or the three flags.
    ''' </summary>
    Public Shared Function AppliquerBourse(ByVal Creance_Id As Integer, ByVal Hote_Id As Integer, ByVal Periode_Id As Integer, ByVal Bourse_Id As Integer, ByVal NbPartTaux As Integer) As Boolean

        ' These defaults reach the full overload unchanged when Bourse_Id is 0 or negative. With
        ' -1, the full overload then cancels any existing grant.
        Dim Nb_Jours As Integer = 90
        Dim PaiementSepare As Boolean = False
        Dim AvantRP As Boolean = True
        Dim MntBourse As Integer = 0
        If Bourse_Id > 0 Then
            Dim ds As New DataSet
            Dim RQ As String = "  SELECT DRC_BoursePeriode.Bourse_Id, Bourse_Part, Bourse_Nb_PartTaux, BoursePeriode_Nb_Jours, BoursePeriode_Paiement_Separe, BoursePeriode_Avant_RP "
            RQ &= " FROM DRC_BoursePeriode "
            RQ &= "   INNER JOIN DRC_Bourse ON DRC_Bourse.Bourse_Id = DRC_BoursePeriode.Bourse_Id "
            RQ &= " WHERE DRC_BoursePeriode.Bourse_Id = " & Bourse_Id
            RQ &= "   AND Periode_Id = " & Periode_Id
            If Not BDD.ExecuteSelect(RQ, "BoursePeriode", ds, False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            If ds.Tables("BoursePeriode").Rows.Count > 0 Then
                ' Bourse_Part decides whether the amount scales with the part count. When it is
                ' False, the configured part count must equal the requested one, or the grant is
                ' refused.
                Dim EstTaux As Boolean = CBool(ds.Tables("BoursePeriode").Rows(0)("Bourse_Part"))
                If Not EstTaux AndAlso ds.Tables("BoursePeriode").Rows(0).Item("Bourse_Nb_PartTaux") <> NbPartTaux Then
                    msgBox.Show("La bourse est prévue pour un taux de " & ds.Tables("BoursePeriode").Rows(0).Item("Bourse_Nb_PartTaux") & " alors que dans le fichier d'import le taux demandé est de " & NbPartTaux & "." & vbCrLf & "Son attribution est annulée", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
                Nb_Jours = CInt(ds.Tables("BoursePeriode").Rows(0)("BoursePeriode_Nb_Jours"))
                PaiementSepare = CBool(ds.Tables("BoursePeriode").Rows(0)("BoursePeriode_Paiement_Separe"))
                AvantRP = CBool(ds.Tables("BoursePeriode").Rows(0)("BoursePeriode_Avant_RP"))
                ' Nb_Jours comes from the same DRC_BoursePeriode row that
                ' GetMontantBoursePeriode1Jour divides by, so the days cancel out. With 90 days, 3
                ' parts and a default amount A, the result is 90 × 3 × (A / 90) = 3A, apart from
                ' floating-point rounding, converted by AmountToInteger.
                MntBourse = VELRELIA.Conversion.Convert.AmountToInteger(Nb_Jours * IIf(EstTaux, NbPartTaux, 1) * GetMontantBoursePeriode1Jour(Bourse_Id, Periode_Id))
            Else
                msgBox.Show("La bourse n'étant pas configurée pour la période demandée, son attribution est annulée", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
        End If

        Return AppliquerBourse(Creance_Id, Hote_Id, Periode_Id, Bourse_Id, NbPartTaux, Nb_Jours, PaiementSepare, AvantRP, MntBourse, True, "", False, False, False)

    End Function

    Public Shared Function AppliquerBourse(ByVal Creance_Id As Integer, ByVal Hote_Id As Integer, ByVal Periode_Id As Integer, ByVal Bourse_Id As Integer, ByVal NbPartTaux As Integer, ByVal NbJours As Integer, ByVal PaiementSepare As Boolean, ByVal AvantRP As Boolean, ByVal MntBourse As Integer, ByVal bCreanceATaux As Boolean, ByRef strParam As String, ByRef bBourseModifiee As Boolean, ByRef bBourseAnnulee As Boolean, ByRef bCreanceModifiee As Boolean) As Boolean

        bBourseModifiee = False
        bBourseAnnulee = False
        bCreanceModifiee = False

        Dim ds As New DataSet
        Dim RQ As String
        Dim Bourse As DataRow
        Dim MntBourseCommune As Integer

        'Recupérer la bourse actuelle
        MntBourseCommune = 0
        ' Only the most recent row for the creance matters. Ordering by constat first and then by
        ' id descending makes the latest row the current state.
        RQ = "  SELECT DRC_BourseAttrib.* "
        RQ &= " FROM DRC_BourseAttrib "
        RQ &= " WHERE Creance_Id = " & Creance_Id

        RQ &= " ORDER BY BourseAttrib_Constat DESC, BourseAttrib_Id DESC "
        RQ &= " LIMIT 1 "
        If Not BDD.ExecuteSelect(RQ, "Bourse", ds, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' A negative part count marks a reversal record. Sorting by id descending puts the most
        ' recent record ahead of older ones with the same constat, so a grant that was last
        ' reversed counts as absent.
        If ds.Tables("Bourse").Rows.Count = 0 OrElse ds.Tables("Bourse").Rows(0).Item("BourseAttrib_Nb_Part") < 0 Then
            'Pas de bourse
            If strParam.Length > 0 Then strParam &= "¤"
            ' Records the previous state as "creance;bourse;parts;days;T/F" entries, joined by
            ' "¤". Here -1, 0, 0, F stands for "no grant".
            strParam &= Creance_Id & ";" & -1 & ";" & 0 & ";" & 0 & ";" & "F"
            ' Any id other than -1, including 0, creates a row. CreationBourse signals failure
            ' with -1.
            If Bourse_Id <> -1 Then
                If CreationBourse(Creance_Id, Bourse_Id, NbJours, NbPartTaux, MntBourse, PaiementSepare, AvantRP) = -1 Then Return False
                bBourseModifiee = True
                bCreanceModifiee = True
            End If
        Else
            'Creance déjà bourséee
            Bourse = ds.Tables("Bourse").Rows(0)

            ' A grant paid on the common account has already been credited. Its amount is
            ' subtracted later, so only the difference is transferred.
            If Not Bourse.Item("BourseAttrib_Paiement_Separe") Then
                MntBourseCommune = CInt(Bourse.Item("BourseAttrib_Mnt_Bourse_Eleve"))
            End If

            If strParam.Length > 0 Then strParam &= "¤"
            strParam &= Creance_Id & ";" & Bourse.Item("Bourse_Id") & ";" & Bourse.Item("BourseAttrib_Nb_Part") & ";" & Bourse.Item("BourseAttrib_Nb_Jour") & ";" & IIf(CBool(Bourse.Item("BourseAttrib_Paiement_Separe")), "T", "F")
            ' A NULL BourseAttrib_Constat means the row can still be edited or deleted in place. A
            ' constated row is never rewritten; it is offset by a negative row instead.
            If IsDBNull(Bourse.Item("BourseAttrib_Constat")) Then
                'La bourse n'est pas constatée
                If Bourse_Id = -1 Then
                    'Annulation de bourse
                    If SuppressionBourse(Bourse.Item("BourseAttrib_Id")) Then
                        bBourseAnnulee = True
                        bCreanceModifiee = True
                    Else
                        Return False
                    End If
                Else
                    'Modification de bourse
                    If Bourse.Item("Bourse_Id") <> Bourse_Id OrElse Bourse.Item("BourseAttrib_Nb_Part") <> NbPartTaux OrElse Bourse.Item("BourseAttrib_Nb_Jour") <> NbJours OrElse Bourse.Item("BourseAttrib_Mnt_Bourse_Eleve") <> MntBourse OrElse Bourse.Item("BourseAttrib_Paiement_Separe") <> PaiementSepare Then
                        ' Reached only when the bourse, parts, days, amount or payment mode
                        ' differ. BourseAttrib_Avant_RP is not compared and is not updated.
                        If ModificationBourse(Bourse.Item("BourseAttrib_Id"), Bourse_Id, NbJours, NbPartTaux, MntBourse, PaiementSepare) Then
                            bCreanceModifiee = True
                        Else
                            Return False
                        End If
                    End If
                    ' Set even when nothing differed and no update ran. Only bCreanceModifiee
                    ' shows that a write actually happened.
                    bBourseModifiee = True
                End If
            Else
                'La bourse est constatée
                If Bourse.Item("Bourse_Id") <> Bourse_Id OrElse Bourse.Item("BourseAttrib_Nb_Part") <> NbPartTaux OrElse Bourse.Item("BourseAttrib_Nb_Jour") <> NbJours OrElse Bourse.Item("BourseAttrib_Mnt_Bourse_Eleve") <> MntBourse OrElse Bourse.Item("BourseAttrib_Paiement_Separe") <> PaiementSepare Then

                    'Annulation de la bourse
                    If CreationBourse(Creance_Id, Bourse.Item("Bourse_Id"), -Bourse.Item("BourseAttrib_Nb_Jour"), -Bourse.Item("BourseAttrib_Nb_Part"), -Bourse.Item("BourseAttrib_Mnt_Bourse_Eleve"), Bourse.Item("BourseAttrib_Paiement_Separe"), Bourse.Item("BourseAttrib_Avant_RP")) = -1 Then Return False
                    ' A negated copy of the constated row, with negative days, parts and amount,
                    ' has just been inserted. The next read treats the grant as absent because its
                    ' part count is below zero. A new row then follows unless this is a
                    ' cancellation.
                    If Bourse_Id = -1 Then
                        bBourseAnnulee = True
                    Else
                        'Réattribution de la bourse
                        If CreationBourse(Creance_Id, Bourse_Id, NbJours, NbPartTaux, MntBourse, PaiementSepare, AvantRP) = -1 Then Return False
                        bBourseModifiee = True
                    End If

                    bCreanceModifiee = True
                End If

            End If
        End If

        ' In the rate-based case no transfer is made here. RecalculerCreance rebuilds the creance
        ' for the host and period instead.
        If bCreanceATaux Then
            'Recalcul de la créance à taux
            If Not (RecalculerCreance(Hote_Id, Periode_Id)) Then Return False
        Else

            'Récupérer les infos sur la créance
            RQ = "  SELECT TSF_Hote.Hote_Id, TSF_Hote.Hote_Mode, EtabConfig_SourceBourse, DRC_Source.Compte_Id "
            RQ &= " FROM DRC_Creance "
            RQ &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = DRC_Creance.Hote_Id "
            RQ &= "   INNER JOIN DRC_EtabConfig ON DRC_EtabConfig.Etab_Id = DRC_Creance.Etab_Id "
            RQ &= "   INNER JOIN DRC_Source ON DRC_EtabConfig.EtabConfig_SourceBourse = DRC_Source.Source_Id "
            RQ &= " WHERE Creance_Id = " & Creance_Id
            If Not BDD.ExecuteSelect(RQ, "Creance", ds, False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            If ds.Tables("Creance").Rows.Count = 0 Then
                msgBox.Show("Erreur de récupération de la créance (#" & Creance_Id & ")", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If
            Dim Creance As DataRow = ds.Tables("Creance").Rows(0)

            ' The student account comes from GetCompteCreance. The DRC account is the one tied to
            ' the establishment's configured bourse source.
            Dim CompteEleve_Id As Integer = GetCompteCreance(Creance_Id)
            Dim CompteDRC_Id As Integer = Creance.Item("Compte_Id")
            Dim SourceBourse_Id As Integer = Creance.Item("EtabConfig_SourceBourse")
            ' The net change on the common account. For example, a previous common grant of 300
            ' replaced by a common grant of 450 gives 150. Replacing it with a separately paid
            ' grant, or cancelling it with amount 0, gives -300.
            Dim MontantBourse As Integer = IIf(PaiementSepare, 0, MntBourse) - MntBourseCommune

            ' Positive amounts pass CompteDRC_Id before the amount and CompteEleve_Id after it,
            ' with SourceBourse_Id in the tenth argument. The negative branch swaps the two
            ' accounts, negates the amount and moves SourceBourse_Id to the eleventh argument. A
            ' zero difference moves nothing.
            If MontantBourse > 0 Then
                Dim TransfertAuto_Id As Integer
                TransfertAuto_Id = 0
                If Not TransfertEntreComptesDRC(TransfertAuto_Id, Creance_Id, Creance.Item("Hote_Id"), Creance.Item("Hote_Mode"), CompteDRC_Id, MontantBourse, CompteEleve_Id, Acte.DroitsConstates, False, SourceBourse_Id, 0, 0, 0) Then Return False

            ElseIf MontantBourse < 0 Then
                Dim TransfertAuto_Id As Integer
                TransfertAuto_Id = 0
                If Not TransfertEntreComptesDRC(TransfertAuto_Id, Creance_Id, Creance.Item("Hote_Id"), Creance.Item("Hote_Mode"), CompteEleve_Id, -MontantBourse, CompteDRC_Id, Acte.DroitsConstates, False, 0, SourceBourse_Id, 0, 0) Then Return False
            End If

            ' Runs after any transfer, whether or not one was made.
            If Not ReequilibrerCreance(Creance_Id) Then Return False
        End If

        Return True

    End Function

    ''' <summary>
    ''' Returns the configured default amount divided by the configured days for that bourse and
    ''' period. It returns 0 when no row exists or the query fails; the failure is also shown to the
    ''' user.
    ''' </summary>
    Public Shared Function GetMontantBoursePeriode1Jour(ByVal Bourse_Id As Integer, ByVal Periode_Id As Integer) As Double

        Dim RQ As String
        Dim dataSet_Renamed As DataSet
        RQ = "SELECT BoursePeriode_Mnt_Defo, BoursePeriode_Nb_Jours "
        RQ &= "FROM DRC_BoursePeriode "
        RQ &= "WHERE Bourse_Id = " & Bourse_Id
        RQ &= " AND Periode_Id = " & Periode_Id

        dataSet_Renamed = New DataSet
        If Not BDD.ExecuteSelect(RQ, "BoursePeriode", dataSet_Renamed) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        End If

        If dataSet_Renamed.Tables(0).Rows.Count > 0 Then
            Dim BoursePeriode As Double = 0
            ' The amount goes through AmountToDecimal before the division, so the caller's
            ' AmountToInteger converts the product back.
            BoursePeriode = (VELRELIA.Conversion.Convert.AmountToDecimal(dataSet_Renamed.Tables(0).Rows(0).Item("BoursePeriode_Mnt_Defo")) / dataSet_Renamed.Tables(0).Rows(0).Item("BoursePeriode_Nb_Jours"))
            Return BoursePeriode
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' Inserts an unconstated row and returns its new id, or -1 if either the id query or the
    ''' insert fails. Callers pass negated values here to write reversal rows.
    ''' </summary>
    Public Shared Function CreationBourse(ByVal Creance_Id As Integer, ByVal Bourse_Id As Integer, ByVal Nb_Jours As Integer, ByVal Nb_PartTaux As Integer, ByVal Montant As Integer, ByVal Paiement_Separe As Boolean, ByVal Avant_RP As Boolean) As Integer

        Dim RQ As String

        ' The id is reserved through NextId before the insert, so the returned value is known
        ' without reading it back.
        RQ = "SELECT NextId('DRC_BourseAttrib') "
        Dim DS As New DataSet
        Dim BourseAttrib_Id As Integer = -1
        If Not BDD.ExecuteSelect(RQ, "BourseAttribId", DS, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            BourseAttrib_Id = DS.Tables(0).Rows(0).Item(0)

            RQ = "INSERT INTO DRC_BourseAttrib (BourseAttrib_Id, Bourse_Id, Creance_Id, "
            RQ &= " BourseAttrib_Nb_Part, BourseAttrib_Nb_Jour, BourseAttrib_Mnt_Bourse_Eleve, "
            RQ &= " BourseAttrib_Paiement_Separe, BourseAttrib_Avant_RP, "
            RQ &= " BourseAttrib_Constat)"
            RQ &= "VALUES ("
            RQ &= BourseAttrib_Id & ", "
            RQ &= Bourse_Id & ", "
            RQ &= Creance_Id & ", "
            RQ &= Nb_PartTaux & ", "
            RQ &= Nb_Jours & ", "
            RQ &= Montant & ", "
            ' VB converts Booleans to the text True or False when concatenating, so the SQL
            ' receives those literals.
            RQ &= Paiement_Separe & ", "
            RQ &= Avant_RP & ", "
            ' New rows always start unconstated, which keeps them editable by ModificationBourse
            ' and removable by SuppressionBourse.
            RQ &= "Null ) "
            If Not BDD.ExecuteInsert(RQ, False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                BourseAttrib_Id = -1
            End If
        End If

        Return BourseAttrib_Id

    End Function

    ''' <summary>
    ''' Overwrites the bourse, days, parts, amount and payment mode of one row.
    ''' BourseAttrib_Avant_RP and BourseAttrib_Constat are left as they were. The caller uses this
    ''' only for unconstated rows.
    ''' </summary>
    Public Shared Function ModificationBourse(ByVal BourseAttrib_Id As Integer, ByVal Bourse_Id As Integer, ByVal Nb_Jours As Integer, ByVal Nb_PartTaux As Integer, ByVal Montant As Integer, ByVal Paiement_Separe As Boolean) As Boolean

        Dim RQ As String

        RQ = "  UPDATE DRC_BourseAttrib "
        RQ &= " SET "
        RQ &= "   Bourse_Id = " & Bourse_Id & ", "
        RQ &= "   BourseAttrib_Nb_Jour = " & Nb_Jours & ", "
        RQ &= "   BourseAttrib_Nb_Part = " & Nb_PartTaux & ", "
        RQ &= "   BourseAttrib_Mnt_Bourse_Eleve = " & Montant & ", "
        RQ &= "   BourseAttrib_Paiement_Separe = " & Paiement_Separe & " "
        RQ &= " WHERE BourseAttrib_Id = " & BourseAttrib_Id
        If Not BDD.ExecuteUpdate(RQ, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        Return True

    End Function

    ''' <summary>
    ''' Physically removes one grant row. The caller uses this only for unconstated rows, while
    ''' constated rows are cancelled by reversal.
    ''' </summary>
    Public Shared Function SuppressionBourse(ByVal BourseAttrib_Id As Integer) As Boolean

        Dim RQ As String

        RQ = "  DELETE FROM DRC_BourseAttrib "
        RQ &= " WHERE BourseAttrib_Id = " & BourseAttrib_Id
        If Not BDD.ExecuteDelete(RQ, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        Return True

    End Function
#End Region

End Class
