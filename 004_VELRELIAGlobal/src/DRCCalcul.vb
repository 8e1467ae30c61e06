Imports System.Math
Imports VELRELIA.Conversion
Imports System.Data.SqlTypes
Imports System.Resources

Imports Infragistics.Win
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinToolbars
Imports Infragistics.Win.UltraWinEditors
Imports Infragistics.Win.UltraWinTabControl

Imports VELRELIA.Data
Imports VELRELIA.Message
Imports VELRELIA.Environnement
Imports VELRELIA.Validation

Partial Public Class DRC

#Region "Calculs"

#Region "RO"

    ' Modification du calcul de Recalcul RO en passant par les sous-créances avec un activable par profil
    ' ----------------------------------------------------------------------------------------------
    Private Shared Function RecalculerRO(ByVal Creance_Id As Integer, ByVal Periode_Id As Integer) As Boolean

        ' Déclarations des variables pour le recalcul
        Dim dsSousCreances As New DataSet
        Dim drSousCreance As DataRow

        Dim drRO As DataRow

        Dim dst As New DataSet

        Dim Sql As String


        Dim MontantRO_1Jour_OLD As Integer
        Dim MontantRO_1Jour_NEW As Integer
        Dim MontantRO_1Jour_ROJour As Double
        Dim SousCreance_NumPrecedent As Integer

        'Calcul du montant du RO/Mois
        Sql = "  SELECT * "
        Sql += " FROM DRC_SousCreance "
        Sql += " WHERE Creance_Id = " & Creance_Id
        ' For each SousCreance_Num, this sort puts the row to keep first. The pass below keeps
        ' only the first row of each Num.
        Sql += " ORDER BY SousCreance_Num, SousCreance_Constat DESC, SousCreance_Nb_Jour DESC "
        If Not BDD.ExecuteSelect(Sql, "SousCreance", dsSousCreances, False) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        'suppression des sous créances autre que la derniere création
        SousCreance_NumPrecedent = -1
        ' Walking backwards lets RemoveAt drop a row without shifting the rows not yet visited, so
        ' Rows(index - 1) is still the row's original predecessor.
        For index As Integer = dsSousCreances.Tables("SousCreance").Rows.Count - 1 To 0 Step -1
            drSousCreance = dsSousCreances.Tables("SousCreance").Rows(index)

            If index = 0 Then
                SousCreance_NumPrecedent = -1
            Else
                SousCreance_NumPrecedent = dsSousCreances.Tables("SousCreance").Rows(index - 1)("SousCreance_Num")
            End If

            ' A row is dropped when it repeats the Num of the row before it or has negative days.
            ' If the first row of a Num has negative days, the whole Num disappears, since its
            ' later rows are duplicates of it.
            If (drSousCreance("SousCreance_Num") = SousCreance_NumPrecedent) _
            OrElse (drSousCreance("SousCreance_Nb_Jour") < 0) Then

                dsSousCreances.Tables("SousCreance").Rows.RemoveAt(index)

            End If

        Next

        ' S'il n'y a plus de sous creance on sort
        If dsSousCreances.Tables("SousCreance").Rows.Count = 0 Then Return True

        SousCreance_NumPrecedent = -1
        'Recalcul des RO pour toutes les sous-créances de la créance
        MontantRO_1Jour_OLD = 0
        MontantRO_1Jour_NEW = 0
        MontantRO_1Jour_ROJour = 0.0
        For Each drSousCreance In dsSousCreances.Tables("SousCreance").Rows
            ' This starts as the row's own Id. It becomes the Id of a newly created sub-claim when
            ' the constat branch runs, and all RO reads and writes below use it.
            Dim SousCreance_Id_changed As Integer = drSousCreance("SousCreance_Id")

            ' ReCalcul : si la sous creance a disparu suite à passage forfait/sousventionforfaitaire
There_is_new_sous_creance:
            ' These are reset because the GoTo in the constat branch jumps back here for the same
            ' sub-claim row.
            SousCreance_NumPrecedent = -1
            MontantRO_1Jour_OLD = 0
            MontantRO_1Jour_NEW = 0
            MontantRO_1Jour_ROJour = 0.0
            dst = Nothing
            'Sélection des RO de la sous-créances
            Sql = "  SELECT * "
            Sql += " FROM DRC_RO "
            Sql += " WHERE SousCreance_Id = " & SousCreance_Id_changed
            ' Same sort and same pass as for sub-claims: one row per RO_Num, and rows with
            ' negative RO_Jour are removed.
            Sql += " ORDER BY RO_Num, RO_Constat DESC, RO_Jour DESC "
            If Not BDD.ExecuteSelect(Sql, "RO", dst, False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            'suppression des RO autre que la derniere création
            For index As Integer = dst.Tables("RO").Rows.Count - 1 To 0 Step -1
                drRO = dst.Tables("RO").Rows(index)

                If index = 0 Then
                    SousCreance_NumPrecedent = -1
                Else
                    SousCreance_NumPrecedent = dst.Tables("RO").Rows(index - 1)("RO_Num")
                End If

                If (drRO("RO_Num") = SousCreance_NumPrecedent) _
                OrElse (drRO("RO_Jour") < 0) Then

                    dst.Tables("RO").Rows.RemoveAt(index)

                End If
            Next
            ' S'il ne reste plus de RO alors next
            If dst.Tables("RO").Rows.Count <= 0 Then
                ' With no RO left there is nothing to price or total, so the limit checks are
                ' skipped too.
                GoTo next_sous_creance
            End If

            'Récupération du montant du RO pour 1 jour
            Sql = "  SELECT (Forfait_Mnt_1jRO::float8 / 100) As Forfait_Mnt_1jRO, (Forfait_Mnt_Forfait::float8/(Forfait_Nb_Jour*100))::Numeric As MontantParJour "
            Sql += " FROM DRC_Forfait "
            Sql += " WHERE Forfait_Id = " & drSousCreance("Forfait_Id")
            If Not BDD.ExecuteSelect(Sql, "Forfait", dst, False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If

            Dim MontantRO_1Jour As Double = 0.0
            Dim MontantParJour As Double = 0.0

            If dst.Tables("Forfait").Rows.Count > 0 Then

                MontantRO_1Jour = dst.Tables("Forfait").Rows(0)("Forfait_Mnt_1jRO")
                MontantParJour = dst.Tables("Forfait").Rows(0)("MontantParJour")

                ' A zero day amount would recalculate every RO to 0 and delete it, so the
                ' recalculation stops instead.
                If MontantRO_1Jour = 0.0 Then
                    msgBox.Show("Le recalcul de la créance (#" & Creance_Id & ") est impossible." & vbCrLf & "Le montant d'un jour de RO ne peut être nul." & vbCrLf & vbCrLf & "Veuillez vérifier vos montants de forfait et d'une journée de remise d'ordre", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                End If
            Else
                ' Dans le cas d un recalcul d une sous creance il n y a pas de forfait associée recup le montant par jour par calcul
                ' Si il y a des RO et pas de forfait
                ' pas possible msgbox et sortie
                msgBox.Show("Le recalcul de la créance (#" & Creance_Id & ") est impossible." & vbCrLf & "Des remises d'ordre ne peuvent exister sur une sous-créance sans forfait", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                ' ROs on a sub-claim whose flat rate is not found cannot be priced, so the whole
                ' recalculation returns False.
                Return False
            End If

            For Each drRO In dst.Tables("RO").Rows

                MontantRO_1Jour_ROJour = drRO("RO_Jour")
                'MontantRO_1Jour_OLD : montant du RO avant recalcul
                MontantRO_1Jour_OLD = drRO("RO_Mnt_Ro")
                ' New amount is the day amount times the days, e.g. 2.45 x 3 = 7.35 passed to
                ' AmountToInteger. It is compared with the stored RO_Mnt_Ro, so both must be in
                ' the same unit.
                MontantRO_1Jour_NEW = VELRELIA.Conversion.Convert.AmountToInteger(MontantRO_1Jour * Math.Max(MontantRO_1Jour_ROJour, 0))


                'Traitement uniquement s'il y a du changement
                If MontantRO_1Jour_NEW <> Math.Max(MontantRO_1Jour_OLD, 0) Then

                    'Mise à jour de la date de modification de la créance
                    UpdateDateModifCreance(Creance_Id, Now)
                    ' cas si constat ==> on lui crée une nouvelle sous-créance
                    If Not IsDBNull(drSousCreance("SousCreance_Constat")) _
                    AndAlso (SousCreance_Id_changed = drSousCreance("SousCreance_Id")) Then
                        Dim IntReturn As Integer
                        IntReturn = CreationSousCreance(Creance_Id _
                                                            , drSousCreance("Forfait_Id") _
                                                            , drSousCreance("Hote_Mode") _
                                                            , drSousCreance("Categorie_Id") _
                                                            , drSousCreance("Division_Divcod") _
                                                            , drSousCreance("Regime_Lib") _
                                                            , -(drSousCreance("SousCreance_Nb_Jour")) _
                                                            , drSousCreance("SousCreance_Num"))

                        ' A result below 1 is a failed creation.
                        If IntReturn < 1 Then
                            Return False
                        End If
                        SousCreance_Id_changed = CreationSousCreance(Creance_Id _
                                                                        , drSousCreance("Forfait_Id") _
                                                                        , drSousCreance("Hote_Mode") _
                                                                        , drSousCreance("Categorie_Id") _
                                                                        , drSousCreance("Division_Divcod") _
                                                                        , drSousCreance("Regime_Lib") _
                                                                        , drSousCreance("SousCreance_Nb_Jour") _
                                                                        , drSousCreance("SousCreance_Num"))
                        If SousCreance_Id_changed < 1 Then
                            Return False
                        End If

                        If Not RecopieAnciennesRO(drSousCreance("SousCreance_Id"), SousCreance_Id_changed) Then
                            Return False
                        End If
                        ' The restart reloads the ROs from the new sub-claim, so the updates below
                        ' never touch the ROs of the constat sub-claim.
                        GoTo There_is_new_sous_creance
                    End If

                    'Si Constat et changement =>msg d'erreur ( les constat ne sont plus gérés comme ça )
                    If Not IsDBNull(drRO("RO_Constat")) Then

                        msgBox.Show("Alors là gros probleme d'algo de Recalcul des RO", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False

                    End If

                    '(RO_Jour < 0) => suppression du mois 
                    If MontantRO_1Jour_ROJour < 0 Then

                        If MontantRO_1Jour_NEW > 0 Then

                            If CreationRO(SousCreance_Id_changed _
                                            , System.Math.Abs(MontantRO_1Jour_ROJour) _
                                            , MontantRO_1Jour_NEW _
                                            , drRO("RO_Motif_Ro") _
                                            , drRO("RO_Num") _
                                            ) < 1 Then
                                Return False
                            End If
                        End If
                    Else

                        'Recalcul avec Montant > 0 => modification du montant de la remise d'ordre
                        If MontantRO_1Jour_NEW > 0 Then

                            ' Pas de mise à jour de Journal car c'est effectué par le recalcul de la créance

                            'Modification de la remise d'ordre
                            Sql = "  UPDATE DRC_RO "
                            Sql += " SET "
                            Sql += "   RO_Mnt_Ro = " & MontantRO_1Jour_NEW
                            Sql += " WHERE RO_Id = " & drRO("RO_Id")
                            If Not BDD.ExecuteUpdate(Sql, False) Then
                                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Return False
                            End If

                        Else
                            'recalcul avec Montant <= 0 et Jour > 0 ==> suppression du RO 

                            If Not SuppressionRO(drRO("RO_Id")) Then
                                Return False
                            End If

                        End If

                    End If

                End If

            Next

            '-----------------------------------------------------------------------
            ' Gestion du Total des RO pour ne pas dépasser le montant du forfait/jour en nombre de jours
            '-----------------------------------------------------------------------
            Dim MntTotAnte As Integer
            ' This is the ceiling for the sum of RO amounts. For example, 10 per day x 20 days of
            ' sub-claim gives AmountToInteger(200).
            MntTotAnte = VELRELIA.Conversion.Convert.AmountToInteger(MontantParJour * drSousCreance("SousCreance_Nb_Jour"))

            Dim JourTotAnte As Integer
            JourTotAnte = drSousCreance("SousCreance_Nb_Jour")
            'Sélection du nombre de jour et du montant forfaitaire
            Sql = "  SELECT COALESCE(SUM(RO_Jour), 0) AS Total_RO_Jour, COALESCE(SUM(RO_Mnt_Ro), 0) AS Total_RO_Mnt_Ro "
            Sql += " FROM DRC_RO "
            Sql += " WHERE SousCreance_Id = " & SousCreance_Id_changed
            ' Only positive-day ROs count toward the totals.
            Sql += " AND RO_Jour > 0 "
            If Not BDD.ExecuteSelect(Sql, "TotauxRO", dst, False) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return False
            End If


            If dst.Tables("TotauxRO").Rows.Count > 0 Then

                '-----------------------------------------------------------------------
                ' on teste le total des montantrecalcule des ro pour ne pas depasser le montant de forfait recalculé par jour
                '-----------------------------------------------------------------------
                If MntTotAnte < dst.Tables("TotauxRO").Rows(0).Item("Total_RO_Mnt_Ro") Then

                    'Message déclarant que le montant total d'une sous-créance ne peut dépasser le montant forfaitaire multiplié par le nombre de jours
                    msgBox.Show("Le recalcul de la créance (#" & Creance_Id & ") est impossible." & vbCrLf & "Le montant total des RO recalculé dépasse celui du forfait de la sous créance associée" & vbCrLf & vbCrLf & "Veuillez vérifier vos montants de forfait et d'une journée de remise d'ordre", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Return False
                Else
                    '-----------------------------------------------------------------------
                    ' On teste le total du nombre de jours de ro qui ne doit pas dépasser le nombre de jours de la sous créance
                    '-----------------------------------------------------------------------

                    If JourTotAnte < dst.Tables("TotauxRO").Rows(0).Item("Total_RO_Jour") Then
                        msgBox.Show("Le recalcul de la créance (#" & Creance_Id & ") est impossible." & vbCrLf & "Le nombre total de jours de RO recalculé dépasse celui du forfait de la sous créance associée", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        Return False
                    End If

                End If

            End If

' Reached directly when a sub-claim has no RO left.
next_sous_creance:

        Next

        Return True

    End Function

    ''' <summary>
    ''' Recalculates every variable subsidy of the claim and writes only the ones whose amount
    ''' changed. Any failure returns False.
    ''' </summary>
    Private Shared Function RecalculerSubventionVariable(ByVal Creance_Id As Integer, ByVal Periode_Id As Integer) As Boolean
        Dim dstSubvention As DataSet = SelectListeSubventionMnt(Creance_Id)
        If dstSubvention Is Nothing Then Return False
        Dim MntChoixConduiteTAV As Integer = 0
        Dim MntChoixConduiteTAVRecalcule As Integer = 0


        For Each ListeSubventionRow As DataRow In dstSubvention.Tables("SubventionMnt").Rows
            ' Only rows with a SubventionVar_Id are recalculated.
            If IsDBNull(ListeSubventionRow("SubventionVar_Id")) Then
                Continue For
            End If

            'Mise à jour du montant de la subvention variable
            MntChoixConduiteTAV = ListeSubventionRow("SubventionAttrib_Mnt")
            MntChoixConduiteTAVRecalcule = CalculerMntSubventionVar(Creance_Id, ListeSubventionRow("Subvention_Id"), Nothing)

            '----------------------------------------------------------------
            '  Nouveau Recalcul des subventions variable
            '----------------------------------------------------------------
            If MntChoixConduiteTAVRecalcule < 0 Then
                Return False
            End If
            'Traitement uniquement s'il y a du changement
            'ex = 2,45 € et 245 c en base 
            ' math.max utile pour comparer la partie entière Mnt <=> MAx
            If MntChoixConduiteTAVRecalcule <> Math.Max(MntChoixConduiteTAV, 0) Then

                'Mise à jour de la date de modification de la créance
                UpdateDateModifCreance(Creance_Id, Now)

                'Si le montant existant < 0
                If MntChoixConduiteTAV < 0 Then
                    'Création de la subvention attribuée d'ajustement
                    If CreationSubventionAttrib(Creance_Id _
                                                    , ListeSubventionRow("Subvention_Id") _
                                                    , ListeSubventionRow("SubventionMotif_Id") _
                                                    , MntChoixConduiteTAVRecalcule _
                                                    , 0 _
                                                    , ListeSubventionRow("SubventionAttrib_Paiement_Separe") _
                                                    , ListeSubventionRow("SubventionAttrib_Avant_RP") _
                                                    , ListeSubventionRow("SubventionAttrib_Num") _
                                                    ) < 1 Then
                        Return False
                    End If

                Else


                    ' si SAA inexistant
                    If IsDBNull(ListeSubventionRow("SubventionAttrib_Constat")) Then
                        ' Dans cas ou le montant = 0
                        ' il faut suppprimer la ligne

                        If MntChoixConduiteTAVRecalcule = 0 Then

                            If Not SuppressionSubvention(ListeSubventionRow("SubventionAttrib_Id")) Then
                                Return False
                            End If

                        Else

                            ' Pas de mise à jour de Journal car c'est effectué par le recalcul
                            'Modification de la subvention attribuée
                            Dim Sql As String = "  UPDATE DRC_SubventionAttrib "
                            Sql &= " SET "
                            Sql &= "   SubventionAttrib_Mnt = " & MntChoixConduiteTAVRecalcule
                            Sql &= " WHERE SubventionAttrib_Id = " & ListeSubventionRow("SubventionAttrib_Id")
                            If Not BDD.ExecuteUpdate(Sql, False) Then
                                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Return False
                            End If
                        End If
                    Else ' il existe une constat SAA  dans le cas constat 
                        ' With a constat the old row stays. A row of -ABS(old) cancels it, then
                        ' the new amount is added only if positive. For example, old 245 and new
                        ' 300 add -245 and +300, while new 0 adds only -245.
                        If CreationSubventionAttrib(Creance_Id _
                                                    , ListeSubventionRow("Subvention_Id") _
                                                    , ListeSubventionRow("SubventionMotif_Id") _
                                                    , -(Math.Abs(MntChoixConduiteTAV)) _
                                                    , 0 _
                                                    , ListeSubventionRow("SubventionAttrib_Paiement_Separe") _
                                                    , ListeSubventionRow("SubventionAttrib_Avant_RP") _
                                                    , ListeSubventionRow("SubventionAttrib_Num") _
                                                    ) < 1 Then
                            Return False
                        End If
                        If MntChoixConduiteTAVRecalcule > 0 Then
                            If CreationSubventionAttrib(Creance_Id _
                                                    , ListeSubventionRow("Subvention_Id") _
                                                    , ListeSubventionRow("SubventionMotif_Id") _
                                                    , MntChoixConduiteTAVRecalcule _
                                                    , 0 _
                                                    , ListeSubventionRow("SubventionAttrib_Paiement_Separe") _
                                                    , ListeSubventionRow("SubventionAttrib_Avant_RP") _
                                                    , ListeSubventionRow("SubventionAttrib_Num") _
                                                    ) < 1 Then
                                Return False
                            End If
                        End If
                    End If
                End If
            End If
        Next

        Return True

    End Function


#End Region

#End Region

#Region "Avance,Fonds,Source"

    Public Class Avance
        Public TypeAvance As Integer = 0
        Public Compte As Integer = 0
        Public Solde As Integer = 0
        Public SoldeMax As Integer = 0
        Public SoldeAprèsEquilibrage As Integer = 0
    End Class
    Public Class Source
        Public a As Integer = 0
        Public Compte As Integer = 0
        Public Solde As Integer = 0
        Public NewSolde As Integer = 0
    End Class
#End Region

    Public Enum TypeSoldeCreance
        Toutes
        CreancesAvecAvance
        CreancesZero
        CreancesAvecResteDu
    End Enum
End Class
