' Small classes of VELRELIA.Global used across the library.

''' <summary>A right of the current user (Variables.ListDroits), from TSF_DroitGroupe:
''' DroitGroupe_Type_Acces and DroitGroupe_Particularite (for Etablissements_Autorises_Affichage,
''' the list of establishment ids).</summary>
Public Class clsDroit
    Public TypeAcces As TypeAcces
    Public Particularite As String = ""
End Class

''' <summary>Shopping basket of the application (Variables.Panier); no member is used here.</summary>
Public Class Panier
End Class

''' <summary>Code / label pair (Impaye: diner id and running amount).</summary>
Public Class Item
    Public Code As String
    Public Libelle As String
End Class

''' <summary>Closing form: the user sets resetTraitement to cancel; StopTraitement ends the run.</summary>
Public Class fCloture
    Inherits Form
    Public resetTraitement As Boolean

    Public Sub StopTraitement()
        resetTraitement = False
    End Sub
End Class

''' <summary>A meal a diner is expected to take (cafeteria check of Resto.IsAccesPermisCafet).</summary>
Public Class RepasPrevu
    Public Hote_Id As Integer
    Public Etab_Id As Integer
    Public Date_Jour As Date
    Public Heure_Jour As Date
    Public RepasPrevu_Semaine As Integer
    Public RepasPrevu_Usage As Usage
    Public RepasPrevu_Borne As Integer
    Public Appli_Code As Appli
    Public Appli_Code_Consomme As Appli
End Class

Public Class RepasPrevuCollection
    Inherits List(Of RepasPrevu)
End Class

''' <summary>
''' Profile of a diner, read by GetProfil: the key in the Usage resources ("Mode" and the number
''' of its billing mode TSF_Hote.Hote_Mode) of the usage codes that the profile allows.
''' </summary>
Public Class clsHoteProfil
    Private ReadOnly _Hote_Id As Integer
    Public Hote_Mode As String = "Mode" & CInt(Mode.Argent)

    Public Sub New(ByVal Hote_Id As Integer)
        _Hote_Id = Hote_Id
    End Sub

    Public Sub GetProfil()
        Dim ds As New DataSet
        If Not Variables.BDD.ExecuteSelect("SELECT Hote_Mode FROM TSF_Hote WHERE Hote_Id = @p0", "Hote", ds, True, _Hote_Id) Then Throw New Exception(Variables.BDD.ErrorMessage)
        If ds.Tables("Hote").Rows.Count > 0 AndAlso Not IsDBNull(ds.Tables("Hote").Rows(0)(0)) Then Hote_Mode = "Mode" & CInt(ds.Tables("Hote").Rows(0)(0))
    End Sub
End Class

''' <summary>
''' Amounts of the debts (DRC_Creance) of a diner for a period, summed over its debts: forfait,
''' RO, and the RP and rate subsidies Z to D worked out by DRC.CalculSoldeCreanceEtInitMontantTaux
''' (RP rate = current variable discount of DRC_RMVar; rates in hundredths of a percent). With
''' bAvances, lstAvance holds per advance type the aid granted under it (subsidy amounts before
''' and after RP, and the rate subsidies of that type) as SoldeMax.
''' </summary>
Public Class CreanceHisto
    Public mntForfait, mntRO, mntRP As Integer
    Public mntSubvTauxZ, mntSubvTauxA, mntSubvTauxB, mntSubvTauxC, mntSubvTauxD As Integer
    Public lstAvance As New List(Of DRC.Avance)

    Public Sub New(ByVal Hote_Id As Integer, ByVal Periode_Id As Integer, ByVal bAvances As Boolean)
        Dim ds As New DataSet
        If Not Variables.BDD.ExecuteSelect("SELECT Creance_Id FROM DRC_Creance WHERE Hote_Id = @p0 AND Periode_Id = @p1", "Creance", ds, True, Hote_Id, Periode_Id) Then Throw New Exception(Variables.BDD.ErrorMessage)
        For Each dr As DataRow In ds.Tables("Creance").Rows
            Dim id As Integer = CInt(dr("Creance_Id"))
            Dim forfait As Integer = DRC.GetTotalForfait(id), ro As Integer = DRC.GetTotalRO(id)
            Dim sAv, sAp, sSep, tZ, tA, tB, tC, tD, bAv, bAp, bSep, rAv, rAp, rSep As Integer
            Dim z, a, b, rp, c, d As Integer
            DRC.GetTotauxSubvention(id, sAv, sAp, sSep, tZ, tA, tB, tC, tD)
            DRC.GetTotauxBourse(id, bAv, bAp, bSep)
            DRC.GetTotauxRappel(id, rAv, rAp, rSep)
            Dim tRP As Integer = DRC.GetTotalTauxRemiseVariable(id, RemiseSelonTranche.ActuellementAvecTrancheActuelle)
            DRC.CalculSoldeCreanceEtInitMontantTaux(forfait, ro, tZ, bAv, tA, sAv, tB, rAv, tRP, bAp, tC, sAp, tD, rAp, 0, 0, 0, 0, 0, z, a, b, rp, c, d)
            mntForfait += forfait : mntRO += ro : mntRP += rp
            mntSubvTauxZ += z : mntSubvTauxA += a : mntSubvTauxB += b : mntSubvTauxC += c : mntSubvTauxD += d
            If bAvances Then
                Dim dsType As DataSet = Nothing
                If DRC.GetTotauxMntSubventionsParTypeAvance(id, dsType) Then
                    For Each r As DataRow In dsType.Tables(0).Rows
                        Avance(CInt(r("TypeAvance_Id"))).SoldeMax += CInt(r("MntSubvParTypeAvanceAvRP")) + CInt(r("MntSubvParTypeAvanceApRP"))
                    Next
                End If
                Dim taZ, taA, taB, taC, taD As Integer
                If DRC.GetTypeAvanceTauxSubventions(id, taZ, taA, taB, taC, taD) Then
                    For Each p As Integer() In {({taZ, z}), ({taA, a}), ({taB, b}), ({taC, c}), ({taD, d})}
                        If p(0) <> 0 Then Avance(p(0)).SoldeMax += p(1)
                    Next
                End If
            End If
        Next
    End Sub

    Private Function Avance(ByVal TypeAvance As Integer) As DRC.Avance
        Dim ava As DRC.Avance = lstAvance.Find(Function(x) x.TypeAvance = TypeAvance)
        If ava Is Nothing Then
            ava = New DRC.Avance With {.TypeAvance = TypeAvance}
            lstAvance.Add(ava)
        End If
        Return ava
    End Function
End Class
