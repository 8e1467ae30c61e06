Imports Conversion = VELRELIA.Conversion
Imports VELRELIA.Data
Imports VELRELIA.Data.DBSelectHelper
Imports System.Windows.Forms

Partial Public Class DRC
#Region "Déclarations"
#Region "Variables"
#End Region 'Variables
#End Region 'Déclarations
#Region "Propriétés"
#Region "Méthodes"
  '12/02/2016 : gestion de la séparation Hébergement / Internat en IdF
  '29/12/2015 : départements sur les subventions
  '03/05/2013 : correction chargement prise en charge à partir d'un dataset qui contenant moins de champ que ceux demandés par cette fonction
  '29/04/2013 : correction chargement prise en charge à partir d'un dataset dans TotalHebergement
  '16/04/2010 : correction et optimisation
  ' Calcule le montant de l'aide selon les informations fournies en entrée. Si aucune info fournie en entrée, la fonction ira chercher les infos nécessaires elle-même
  '  Renvoie -1 en cas d'erreur
  Public Shared Function CalculerMntSubventionVar(ByVal Creance_Id As Integer, ByVal Subvention_Id As Integer, Optional ByRef dsInfosSubvVar As DataSet = Nothing) As Integer
    ' Returns the variable amount of one grant on one debt as a whole number: 0 when it does not
    ' apply, -1 after showing an error. dsInfosSubvVar may bring precomputed qualities and an RP
    ' table. On success it receives the QualiteCreance table with the tranche kept for each
    ' quality.
    Try
      Dim rowSubvVarTranche As DataRow ' T002148 pour merger l'info sur les tranches
      Dim rowQualiteCreance As DataRow ' pour renseigner le ds en cours ou un nouveau

      Dim bTraiterRegime As Boolean ' pour savoir si je dois bosser par régime et par tranche
      Dim bAvecInternat As Boolean '  12/02/2016

      Dim dsTemp, dsInfosSubvVarTemp As DataSet
      dsTemp = New DataSet
      ' Charger SubvVar
      Dim sSQL As String = "  SELECT DRC_SubventionVar.* " & _
                           " FROM DRC_SubventionVar " & _
                           "   INNER JOIN DRC_Subvention ON DRC_Subvention.SubventionVar_Id = DRC_SubventionVar.SubventionVar_Id " & _
                           " WHERE Subvention_Id = " & Subvention_Id
      If Not BDD.ExecuteSelect(sSQL, "SubventionVar", dsTemp) Then
        msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return -1
      End If
      ' A grant without a variable part pays 0. This is not an error.
      If dsTemp.Tables("SubventionVar").Rows.Count = 0 Then Return 0
      Dim rowSubvVarTemp As DataRow = dsTemp.Tables("SubventionVar").Rows(0)
      ' T002148 /début
      sSQL = "  SELECT DRC_SubventionVarTranche.*, TSC_Bareme.Bareme_Lib, COALESCE(GROUP_CONCAT('*' || DRC_SubventionVarTranche_Regime.Regime_Id::text || '*'), '') AS Regime_Ids " & _
             " FROM DRC_SubventionVarTranche " & _
             "   INNER JOIN DRC_Creance ON DRC_Creance.Periode_Id = DRC_SubventionVarTranche.Periode_Id " & _
             "   LEFT JOIN DRC_SubventionVarTranche_Regime ON DRC_SubventionVarTranche_Regime.SubventionVarTranche_Id = DRC_SubventionVarTranche.SubventionVarTranche_Id " & _
             "   LEFT JOIN TSC_Bareme ON TSC_Bareme.Bareme_Id = DRC_SubventionVarTranche.Bareme_Id " & _
             " WHERE SubventionVar_Id = " & rowSubvVarTemp("SubventionVar_Id") & _
             "   AND DRC_Creance.Creance_Id = " & Creance_Id & _
             " GROUP BY DRC_SubventionVarTranche.SubventionVarTranche_Id, SubventionVarTranche_Lib, SubventionVar_Id, SubventionVarTranche_Base_Sur_Jour, DRC_SubventionVarTranche.Periode_Id, DRC_SubventionVarTranche.Bareme_Id, SubventionVarTranche_Mnt, SubventionVarTranche_Mnt_RP20, SubventionVarTranche_Mnt_RP30, SubventionVarTranche_Mnt_RP40, SubventionVarTranche_Mnt_RP100, TSC_Bareme.Bareme_Lib "
      If Not BDD.ExecuteSelect(sSQL, "SubventionVarTranche", dsTemp) Then
        msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return -1
      End If
      ' The join on the debt's period keeps only tranches of that period. With none, the grant
      ' pays nothing.
      If dsTemp.Tables("SubventionVarTranche").Rows.Count = 0 Then Return 0
      ' T002148 \fin

      ' Charger la créance
      sSQL = "  SELECT Regime_Lib, Forfait_Id, DRC_Creance.Periode_Id, Bareme_Id, Etab_Id, Periode_Debut, DRC_Creance.Hote_Id " & _
             " FROM DRC_Creance " & _
             "   INNER JOIN TSC_Periode ON TSC_Periode.Periode_Id = DRC_Creance.Periode_Id" & _
             " WHERE Creance_Id = " & Creance_Id
      If Not BDD.ExecuteSelect(sSQL, "Creance", dsTemp) Then
        msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return -1
      End If
      ' Assumes the debt exists. An empty result throws and ends in the -1 path below.
      Dim rowCreanceTemp As DataRow = dsTemp.Tables("Creance").Rows(0)

      ' Charger le régime de la créance à partir de l'hôte
      sSQL = "  SELECT Regime_Id, TSF_Regime.Regime_Lib, HoteInfos_Erecld " & _
             " FROM TSF_Hote " & _
             "   INNER JOIN TSF_HoteInfos USING (HoteInfos_Id) " & _
             "   INNER JOIN DRC_Creance USING (Hote_Id) " & _
             "   LEFT JOIN TSF_Regime USING (Regime_Id) " & _
             " WHERE Creance_Id = " & Creance_Id
      If Not BDD.ExecuteSelect(sSQL, "Hote_HoteInfos", dsTemp) Then
        msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return -1
      End If
      ' Same for the host information row.
      Dim rowHote_HoteInfosTemp As DataRow = dsTemp.Tables("Hote_HoteInfos").Rows(0)

      If Not IsDBNull(rowSubvVarTemp("SubventionVar_Departements")) AndAlso rowSubvVarTemp("SubventionVar_Departements").ToString.Trim.Length > 0 Then
        Dim sCodePostal As String = ""
        Dim sDepartement As String
        Dim bDepartementTrouve As Boolean
        ' A department-restricted grant needs the host's postal code. Without one the grant pays
        ' 0, which is not treated as an error.
        If IsDBNull(rowHote_HoteInfosTemp("HoteInfos_Erecld")) OrElse rowHote_HoteInfosTemp("HoteInfos_Erecld").ToString.Trim.Length = 0 Then
          ' on ne devrait pas arriver dans cette condition
          Return 0
        Else
          sCodePostal = rowHote_HoteInfosTemp("HoteInfos_Erecld").ToString.Trim
          bDepartementTrouve = False
          For Each sDepartement In rowSubvVarTemp("SubventionVar_Departements").ToString.Trim.Split(CChar(","))
            If sDepartement.Trim.Length > 0 Then
              ' Departments match as postal-code prefixes, so "92" matches "92100". One matching
              ' entry is enough.
              If sCodePostal.StartsWith(sDepartement.Trim) Then
                bDepartementTrouve = True
                Exit For
              End If
            End If
          Next sDepartement
          ' si on n'a pas trouvé le code postal dans la liste des départements concernés par cette sub variable, cette sub variable ne s'applique pas : le montant est zéro
          If Not bDepartementTrouve Then Return 0
        End If
      End If

      Dim BaremeId_Searched As Integer = 0
      If Not IsDBNull(rowCreanceTemp("Bareme_Id")) Then BaremeId_Searched = CInt(rowCreanceTemp("Bareme_Id"))

      ' filtrer les tranches sur le barème de la créance  T002148
      For i As Integer = dsTemp.Tables("SubventionVarTranche").Rows.Count - 1 To 0 Step -1
        ' Walks backwards so that RemoveAt does not shift rows still to be visited.
        rowSubvVarTranche = dsTemp.Tables("SubventionVarTranche").Rows(i)
        ' A tranche with no scale applies to every scale and is kept. When the debt has no scale
        ' the searched value is 0, so only tranches without a scale, or with scale 0, survive.
        If Not IsDBNull(rowSubvVarTranche("Bareme_Id")) AndAlso rowSubvVarTranche("Bareme_Id") <> BaremeId_Searched Then
          dsTemp.Tables("SubventionVarTranche").Rows.RemoveAt(i)
        End If
      Next i
      If dsTemp.Tables("SubventionVarTranche").Rows.Count = 0 Then Return 0

      ' recherche si on doit faire un bosser par tranche et / ou régime
      Dim bTrancheEnJours As Boolean = False
      Dim bVariableUsagers As Boolean = False
      bTraiterRegime = False
      dsInfosSubvVarTemp = Nothing
      ' The caller's dataset is used by reference, so the amounts and chosen tranches set below
      ' are written into its QualiteCreance rows. MntAideRetenu is only ever raised, so values
      ' already in those rows act as a floor.
      If Not dsInfosSubvVar Is Nothing Then dsInfosSubvVarTemp = dsInfosSubvVar
      For Each rowSubvVarTranche In dsTemp.Tables("SubventionVarTranche").Rows
        If CBool(rowSubvVarTranche("SubventionVarTranche_Base_Sur_Jour")) Then bTrancheEnJours = True
        ' Regime_Ids holds "*id*" tokens joined by commas, e.g. "*21*,*22*". An empty string
        ' means the tranche has no regime restriction. The asterisks stop a Contains test for
        ' "*2*" from matching "*21*".
        If rowSubvVarTranche("Regime_Ids").ToString.Length > 0 Then bTraiterRegime = True
        ' A tranche varies by user when any RP-rate amount is set and differs from the base
        ' amount. Only then is the discount rate needed.
        If Not IsDBNull(rowSubvVarTranche("SubventionVarTranche_Mnt_RP20")) AndAlso _
           rowSubvVarTranche("SubventionVarTranche_Mnt_RP20") <> rowSubvVarTranche("SubventionVarTranche_Mnt") Then bVariableUsagers = True
        If Not IsDBNull(rowSubvVarTranche("SubventionVarTranche_Mnt_RP30")) AndAlso _
           rowSubvVarTranche("SubventionVarTranche_Mnt_RP30") <> rowSubvVarTranche("SubventionVarTranche_Mnt") Then bVariableUsagers = True
        If Not IsDBNull(rowSubvVarTranche("SubventionVarTranche_Mnt_RP40")) AndAlso _
           rowSubvVarTranche("SubventionVarTranche_Mnt_RP40") <> rowSubvVarTranche("SubventionVarTranche_Mnt") Then bVariableUsagers = True
        If Not IsDBNull(rowSubvVarTranche("SubventionVarTranche_Mnt_RP100")) AndAlso _
           rowSubvVarTranche("SubventionVarTranche_Mnt_RP100") <> rowSubvVarTranche("SubventionVarTranche_Mnt") Then bVariableUsagers = True
      Next rowSubvVarTranche
      ' on a donc besoin de connaître la liste des qualités de la créance dans le cas d'une subvariable à l'usager ou à la journée
      If bTrancheEnJours OrElse bTraiterRegime Then
        ' Qualities are loaded only when some tranche is day-based or regime-restricted.
        ' Otherwise the single default row added further on is enough, since a flat,
        ' unrestricted tranche does not depend on the quality.
        If dsInfosSubvVarTemp Is Nothing Then
          ' Charger la liste des qualités de la créance
          sSQL = "  SELECT Forfait_Id, Regime_Id, Regime_Lib, SUM(NbJoursRegime) AS NbJours, SUM(NbJoursForfait) AS NbJoursForfait, SUM(NbJoursRO) AS NbJoursRO, 0::int4 AS MntAideRetenu, null::numeric AS TrancheRetenue, ''::text AS TrancheRetenue_Lib, false::bool AS BaseSurJour"

          sSQL += " FROM"
          sSQL += " ("

          sSQL += "   SELECT DRC_Forfait.Forfait_Id, Regime_Id, Regime_Lib, SUM(SousCreance_Nb_Jour::float8) AS NbJoursRegime, SUM(SousCreance_Nb_Jour::float8) AS NbJoursForfait, 0::float8 AS NbJoursRO "
          sSQL += "   FROM DRC_SousCreance"
          sSQL += "     INNER JOIN DRC_Forfait USING (Forfait_Id)"
          sSQL += "   WHERE Creance_Id = " & Creance_Id
          sSQL += "   GROUP BY DRC_Forfait.Forfait_Id, Regime_Id, Regime_Lib"
          sSQL += "   UNION"
          sSQL += "   SELECT COALESCE(ForfaitActuel.Forfait_Id, DRC_Forfait.Forfait_Id) AS Forfait_Id, COALESCE(ForfaitActuel.Regime_Id, DRC_Forfait.Regime_Id) AS Regime_Id, COALESCE(SCActuelle.Regime_Lib, DRC_SousCreance.Regime_Lib) AS Regime_Lib, -COALESCE(SUM(RO_Jour)::float8,0::float8)::float8 AS NbJoursRegime, 0::float8 AS NbJoursForfait, COALESCE(SUM(RO_Jour)::float8, 0::float8) AS NbJoursRO   "
          sSQL += "   FROM DRC_Ro"
          sSQL += "     INNER JOIN DRC_SousCreance ON DRC_SousCreance.SousCreance_Id = DRC_Ro.SousCreance_Id"
          sSQL += "     INNER JOIN DRC_Forfait ON DRC_SousCreance.Forfait_Id = DRC_Forfait.Forfait_Id"
          sSQL += "     LEFT JOIN "
          sSQL += "     ("
          sSQL += "       SELECT Creance_Id, SousCreance_Id, Regime_Lib, Forfait_Id, SousCreance_Num"
          sSQL += "       FROM DRC_SousCreance "
          ' Only the latest constat of each sub-debt number counts as current, and a null
          ' constat ranks as 9999, so it is taken as the latest. RO days are then booked against
          ' the current forfait and regime, not those of the sub-debt they were recorded on.
          sSQL += "       WHERE (Creance_Id, SousCreance_Num, COALESCE(SousCreance_Constat,9999)) IN"
          sSQL += "                  ("
          sSQL += "                  SELECT Creance_Id, SousCreance_Num, MAX(COALESCE(SousCreance_Constat,9999))"
          sSQL += "                  FROM DRC_SousCreance"
          sSQL += "                  GROUP BY Creance_Id, SousCreance_Num"
          sSQL += "                  ORDER BY Creance_Id, SousCreance_Num"
          sSQL += "                  )"
          sSQL += "         AND SousCreance_Nb_Jour > 0"
          sSQL += "     ) SCActuelle ON (SCActuelle.Creance_Id = DRC_SousCreance.Creance_Id AND SCActuelle.SousCreance_Num = DRC_SousCreance.SousCreance_Num)"
          sSQL += "     LEFT JOIN DRC_Forfait AS ForfaitActuel ON ForfaitActuel.Forfait_Id = SCActuelle.Forfait_Id"
          sSQL += "   WHERE DRC_SousCreance.Creance_Id = " & Creance_Id
          sSQL += "   GROUP BY COALESCE(ForfaitActuel.Forfait_Id, DRC_Forfait.Forfait_Id), COALESCE(ForfaitActuel.Regime_Id, DRC_Forfait.Regime_Id), COALESCE(SCActuelle.Regime_Lib, DRC_SousCreance.Regime_Lib) "
          sSQL += " ) AS RegimeEtJours"
          sSQL += " GROUP BY Forfait_Id, Regime_Id, Regime_Lib"
          ' ne pas prendre en compte les régimes / qualité dont le NbJours (présence dans le dossier social hors RO) est inférieur à 0
          sSQL += " HAVING SUM(NbJoursRegime) > 0 "
          If Not BDD.ExecuteSelect(sSQL, "QualiteCreance", dsInfosSubvVarTemp) Then
            msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return -1
          End If
          If dsInfosSubvVarTemp.Tables("QualiteCreance").Rows.Count = 0 Then
            ' 23/06/2011 - ajouter la qualité de base dans le cas ou la créance n'en a pas
            Dim dsQualiteDeBase As New DataSet
            Dim iRegimeIdQualiteDeBase As Integer = 0
            Dim sRegimeLibQualiteDeBase As String = Conversion.Convert.SiDbNull(rowCreanceTemp("Regime_Lib"), Conversion.Convert.RetourDbNull.ChaineVide)
            If IsDBNull(rowCreanceTemp("Forfait_Id")) Then
              sSQL = "  SELECT Regime_Id " & _
                     " FROM TSF_Regime " & _
                     " WHERE Regime_Lib = " & Conversion.Convert.ToTxtBDD(sRegimeLibQualiteDeBase)
              If Not BDD.ExecuteSelect(sSQL, "QualiteDeBase", dsQualiteDeBase) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
              End If
            Else
              sSQL = "  SELECT Regime_Id " & _
                     " FROM DRC_Forfait " & _
                     " WHERE Forfait_Id = " & rowCreanceTemp("Forfait_Id")
              If Not BDD.ExecuteSelect(sSQL, "QualiteDeBase", dsQualiteDeBase) Then
                msgBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return -1
              End If
            End If
            ' The base quality is added only when exactly one regime matches. None or several
            ' leave the table empty, and the host's regime is used further on.
            If dsQualiteDeBase.Tables("QualiteDeBase").Rows.Count = 1 Then
              iRegimeIdQualiteDeBase = CInt(dsQualiteDeBase.Tables("QualiteDeBase").Rows(0)("Regime_Id"))
              ' general - on ajoute la qualite de base seulement s'il n'y a pas déjà un régime
              '           pour la même qualité de PeC / Cec
              '           il faut le faire avec un Select et non dans le If ci-dessous car on est pas sûr de l'ordre des lignes
              '             Percip_Id    Regime_Id    Percip_Lib
              '             P1           1            List, P1
              '             C1           22           List, C1
              '             C1-1         22           List, C1-1
              '             C1-2         22           List, C1-2
              '             C1           21           List int + RO, C1
              If dsInfosSubvVarTemp.Tables("QualiteCreance").Select("Regime_Id = " & iRegimeIdQualiteDeBase).Length = 0 Then
                ' régime entier - on ajoute une ligne
                rowQualiteCreance = dsInfosSubvVarTemp.Tables("QualiteCreance").NewRow
                rowQualiteCreance("Forfait_Id") = rowCreanceTemp("Forfait_Id")
                rowQualiteCreance("Regime_Id") = iRegimeIdQualiteDeBase
                rowQualiteCreance("Regime_Lib") = sRegimeLibQualiteDeBase
                ' The base quality has no days, so a day-based tranche yields 0 for it and only
                ' flat tranches pay through it.
                rowQualiteCreance("NbJours") = 0
                rowQualiteCreance("NbJoursForfait") = 0
                rowQualiteCreance("NbJoursRO") = 0
                rowQualiteCreance("MntAideRetenu") = 0
                rowQualiteCreance("TrancheRetenue") = DBNull.Value
                rowQualiteCreance("TrancheRetenue_Lib") = String.Empty
                rowQualiteCreance("BaseSurJour") = False
                dsInfosSubvVarTemp.Tables("QualiteCreance").Rows.Add(rowQualiteCreance)
              End If
            End If
          End If
        End If
      End If
      If dsInfosSubvVarTemp Is Nothing Then dsInfosSubvVarTemp = New DataSet
      ' Builds the same columns the quality query returns, so the loops below also run when
      ' nothing was loaded.
      If Not dsInfosSubvVarTemp.Tables.Contains("QualiteCreance") Then
        ' dataset non initialisé
        dsInfosSubvVarTemp.Tables.Add("QualiteCreance")
        dsInfosSubvVarTemp.Tables("QualiteCreance").Columns.Add("Forfait_Id", GetType(Integer))
        dsInfosSubvVarTemp.Tables("QualiteCreance").Columns.Add("Regime_Id", GetType(Integer))
        dsInfosSubvVarTemp.Tables("QualiteCreance").Columns.Add("Regime_Lib", GetType(String))
        dsInfosSubvVarTemp.Tables("QualiteCreance").Columns.Add("NbJours", GetType(Double))
        dsInfosSubvVarTemp.Tables("QualiteCreance").Columns.Add("NbJoursForfait", GetType(Double))
        dsInfosSubvVarTemp.Tables("QualiteCreance").Columns.Add("NbJoursRO", GetType(Double))
        dsInfosSubvVarTemp.Tables("QualiteCreance").Columns.Add("MntAideRetenu", GetType(Integer))
        dsInfosSubvVarTemp.Tables("QualiteCreance").Columns.Add("TrancheRetenue", GetType(Integer))
        dsInfosSubvVarTemp.Tables("QualiteCreance").Columns.Add("TrancheRetenue_Lib", GetType(String))
        dsInfosSubvVarTemp.Tables("QualiteCreance").Columns.Add("BaseSurJour", GetType(Boolean))
      End If

      ' With no quality at all, the host's regime becomes the single quality.
      If dsInfosSubvVarTemp.Tables("QualiteCreance").Rows.Count = 0 Then
        rowQualiteCreance = dsInfosSubvVarTemp.Tables("QualiteCreance").NewRow
        rowQualiteCreance("Forfait_Id") = rowCreanceTemp("Forfait_Id")
        rowQualiteCreance("Regime_Id") = rowHote_HoteInfosTemp("Regime_Id")
        rowQualiteCreance("Regime_Lib") = rowHote_HoteInfosTemp("Regime_Lib")
        rowQualiteCreance("NbJours") = 0.0
        rowQualiteCreance("NbJoursForfait") = 0.0
        rowQualiteCreance("NbJoursRO") = 0.0
        rowQualiteCreance("MntAideRetenu") = 0
        rowQualiteCreance("TrancheRetenue") = DBNull.Value
        rowQualiteCreance("TrancheRetenue_Lib") = String.Empty
        rowQualiteCreance("BaseSurJour") = False
        dsInfosSubvVarTemp.Tables("QualiteCreance").Rows.Add(rowQualiteCreance)
      End If

      ' Stays 0 when no tranche varies by rate, and then the RP table of a supplied dataset is
      ' not read.
      Dim iTauxRemiseActuellement As Integer = 0
      If bVariableUsagers Then
        If dsInfosSubvVar Is Nothing Then
          iTauxRemiseActuellement = GetTotalTauxRemiseVariable(Creance_Id, RemiseSelonTranche.ActuellementAvecTrancheActuelle)
        Else
          ' A supplied dataset must hold an RP table with at least one row. Its RP_Taux is taken
          ' as given instead of being recomputed.
          iTauxRemiseActuellement = CInt(dsInfosSubvVar.Tables("RP").Rows(0)("RP_Taux"))
        End If
      End If

      ' variables pour la spécificité IdIdFOGIL
      Dim sQualitesAvecInternat As String = ""
      Dim dtDateDebPeriodeCreance As Date = CDate(rowCreanceTemp("Periode_Debut"))
      ' 12/02/2016
      bAvecInternat = False
      If Collectivite.IsSpecificiteUtilisee(CollectiviteSpecificite.IdfRenmemex) Then
        ' Boarding amounts apply only if the specificity is active, the debt's establishment is
        ' concerned, this grant is the one configured for it, and the period starts on or after
        ' the cut-off date.
        bAvecInternat = (Collectivite.IsEtabConcerne(CInt(rowCreanceTemp("Etab_Id")), CollectiviteSpecificite.IdfRenmemex) AndAlso _
                         CollectiviteIdfRenmemex.GetConfigSubventionVar() = CInt(rowSubvVarTemp("SubventionVar_Id")) AndAlso _
                         dtDateDebPeriodeCreance >= New Date(2016, 1, 1))
        If bAvecInternat Then sQualitesAvecInternat = CollectiviteIdfRenmemex.GetQualitesAvecInternat()
      End If

      ' on bosse par tranche 
      For Each rowSubvVarTranche In dsTemp.Tables("SubventionVarTranche").Rows
        For Each rowQualiteCreance In dsInfosSubvVarTemp.Tables("QualiteCreance").Rows
          ' on bosse regime par regime : voir si on doit traiter cette tranche pour cette qualite
          ' T002148
          If rowSubvVarTranche("Regime_Ids").ToString.Length = 0 OrElse _
          rowSubvVarTranche("Regime_Ids").ToString.Contains("*" & rowQualiteCreance("Regime_Id") & "*") Then
            ' T002148 fin
            ' on bosse
            ' montant usager : on tient compte du reste à charge usager
            Dim MntAide As Integer = GetMntSubventionVarTrancheSelonRP(rowSubvVarTranche, iTauxRemiseActuellement)
            ' 12/02/2016
            If bAvecInternat AndAlso sQualitesAvecInternat.Contains("*" & rowQualiteCreance("Regime_Id") & "*") Then
              ' A null Forfait_Id is passed as 0.
              MntAide = CollectiviteIdfRenmemex.GetMntTrancheAvecInternat(rowSubvVarTranche("Bareme_Lib"), CInt(Conversion.Convert.SiDbNull(rowQualiteCreance("Forfait_Id"), Conversion.Convert.RetourDbNull.Zero)), MntAide)
            End If

            ' Each quality keeps its single best-paying tranche, and on a tie the tranche met
            ' first stays. The start value is 0, so a tranche worth 0 or less is never retained.
            ' Such a quality keeps TrancheRetenue null and adds nothing to the total.
            If MntAide > rowQualiteCreance("MntAideRetenu") Then
              rowQualiteCreance("MntAideRetenu") = MntAide
              rowQualiteCreance("TrancheRetenue") = rowSubvVarTranche("SubventionVarTranche_Id")
              rowQualiteCreance("TrancheRetenue_Lib") = rowSubvVarTranche("SubventionVarTranche_Lib")
              rowQualiteCreance("BaseSurJour") = rowSubvVarTranche("SubventionVarTranche_Base_Sur_Jour")
            End If
          End If
        Next rowQualiteCreance
      Next rowSubvVarTranche

      ' on rassemble par régimes : c'est le cas ou chaque qualite de la créance a été calculée avec une subvention differente Mais qu'au niveau de la subvention variable, sur chaque tranche de journée prise en charge, quelque soit son montant, il donnera droit a un seul et même montant
      ' T002576 début 
      ' on va majorer l'aide au régime et d'exclure les tranches qui sont déjà rentrée en compte avec ce calcul en prenant l'aide majorer et si on la trouve déjà dans la variable de comptage on l'ajoute pas
      Dim sTranchesRetenues As String = ""
      Dim MntAide_Hebergement_regime As Integer = 0
      For Each rowQualiteCreance In dsInfosSubvVarTemp.Tables("QualiteCreance").Rows
        If Not IsDBNull(rowQualiteCreance("TrancheRetenue")) Then
          ' on rassemble sur base des journées
          If CBool(rowQualiteCreance("BaseSurJour")) Then
            ' Day-based tranches pay per day net of RO days: 12 a day over NbJours 20.5 gives
            ' 246. The product is stored in an Integer, so fractional results are rounded.
            MntAide_Hebergement_regime += rowQualiteCreance("MntAideRetenu") * rowQualiteCreance("NbJours")
          Else
            ' A flat tranche is paid once per debt, however many qualities retained it. Two
            ' qualities both holding tranche 7 at 150 add 150, not 300.
            If Not sTranchesRetenues.Contains("*" & rowQualiteCreance("TrancheRetenue") & "*") Then MntAide_Hebergement_regime += CInt(rowQualiteCreance("MntAideRetenu"))
            sTranchesRetenues &= "*" & rowQualiteCreance("TrancheRetenue") & "*"
          End If
        End If
      Next rowQualiteCreance
      ' T002576 Fin

      ' T002577 début 03/05/2017 si la Variable fait partie des variables SansExcedent et elle existait durant la période de la créance alors le montant maximum de l'aide ne peut être supérieur à total Forfait - total RO - total RP (même raisonnement qu'au RP60)
      If IsSubventionVariableSansExcedent(CInt(rowSubvVarTemp("SubventionVar_Id"))) Then
        ' 03/05/2017 /début
        If dtDateDebPeriodeCreance >= New Date(2016, 1, 1) Then
          ' 03/05/2017 /fin
          Dim iMntMax As Integer = 9999999
          ' Without a supplied dataset, the cap is rebuilt from the host's debt history for the
          ' period as forfait − RO − RP, e.g. 900 − 200 − 150 = 550. With one,
          ' RP_MntSubventionVarTotalMaxSansExcedent from its RP table is used as is.
          If dsInfosSubvVar Is Nothing Then
            Dim creanceHisto As CreanceHisto
            creanceHisto = New CreanceHisto(CInt(rowCreanceTemp("Hote_Id")), CInt(rowCreanceTemp("Periode_Id")), False)
            iMntMax = creanceHisto.mntForfait - creanceHisto.mntRO - creanceHisto.mntRP
          Else
            ' T002565 / Début
            iMntMax = CInt(dsInfosSubvVar.Tables("RP").Rows(0)("RP_MntSubventionVarTotalMaxSansExcedent"))
            ' T002565 / Fin
          End If
          ' The cap applies to the total over all qualities, not to each quality.
          If MntAide_Hebergement_regime > iMntMax Then MntAide_Hebergement_regime = iMntMax
          ' 03/05/2017 /début
        End If
        ' 03/05/2017 /fin
      End If
      ' T002577 Fin

      dsInfosSubvVar = dsInfosSubvVarTemp
      ' 0 means the grant does not apply and -1 is kept for errors. The early returns of 0 leave
      ' the caller's dataset reference unchanged.
      Return MntAide_Hebergement_regime

    Catch ex As Exception
      msgBox.Show("Une erreur est survenue lors du calcul du montant variable de l'aide d'id " & Subvention_Id & _
                  " sur la créance d'id " & Creance_Id & _
                  vbCrLf & vbCrLf & _
                  "Détail : " & vbCrLf & ex.Message, _
                  Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      ' Rows of a supplied dataset may already be partly updated when an error occurs.
      CalculerMntSubventionVar = -1
    End Try
  End Function
#End Region 'Méthodes
#End Region 'Propriétés
End Class
