' Runs a series of independent configuration checks against the database and the in-memory
' settings, each returning OK, Erreur or Avertissement. Most checks build a SQL string, load it
' through Variables.BDD.ExecuteSelect into a named DataTable of a DataSet, read a count or row
' set, and compare it with a threshold. A failed query always returns Erreur, and any sMessage
' argument stays empty in that case. Checks that take sMessage clear it first and fill it from the
' Message_Global resources only for the specific shortfall found. The DRC checks scope several
' queries to Autorisation.GetListEtab and to the period enclosing the current time, and
' VerifLiaisonCompte relies on the private ListAppliLiaisonCompte to gather the account codes it
' verifies.
Imports VELRELIA.DataClass

Public Class VerifConfig

  ''' <summary>
  ''' Outcome of a check: OK when satisfied, Erreur when a required element is missing or a query
  ''' fails, Avertissement when the setup exists but is incomplete, for example a tariff bound with
  ''' no price or a current period without links.
  ''' </summary>
  Public Enum Result
    OK
    Erreur
    Avertissement
  End Enum

  ''' <summary>
  ''' Succeeds only when GlobalInit.InitConnexionBDD returns True; no query is run here.
  ''' </summary>
  Public Shared Function VerifBDD() As Result
    If GlobalInit.InitConnexionBDD() Then
      Return Result.OK
    Else
      Return Result.Erreur
    End If
  End Function

  ''' <summary>
  ''' Requires at least one shared account (Appli_Id null) in each of classes 4, 5 and 7, judged by
  ''' the first character of Compte_Cpt_Affect. All three counts are loaded into one DataSet under
  ''' distinct table names before any is tested, so a query failure stops with Erreur before any
  ''' message is set.
  ''' </summary>
  Public Shared Function VerifCompte(ByRef sMessage As String) As Result
    Dim ds As New DataSet
    Dim Cpt4, Cpt5, Cpt7 As Integer
    Dim sSql As String
    Dim ResourcesMessage As New Resources.ResourceManager("VELRELIA.Ressources.Message_Global", GetType(Ressources.Ressources).Assembly)

    sMessage = ""

    sSql = "SELECT COUNT(Compte_Id) "
    sSql += "FROM TSC_Compte "
    sSql += "WHERE Compte_Cpt_Affect LIKE '4%' "
    sSql += "  AND Appli_Id IS Null "
    If Not Variables.BDD.ExecuteSelect(sSql, "Compte4", ds) Then Return Result.Erreur

    sSql = "SELECT COUNT(Compte_Id) "
    sSql += "FROM TSC_Compte "
    sSql += "WHERE Compte_Cpt_Affect LIKE '5%' "
    sSql += "  AND Appli_Id IS Null "
    If Not Variables.BDD.ExecuteSelect(sSql, "Compte5", ds) Then Return Result.Erreur

    sSql = "SELECT COUNT(Compte_Id) "
    sSql += "FROM TSC_Compte "
    sSql += "WHERE Compte_Cpt_Affect LIKE '7%' "
    sSql += "  AND Appli_Id IS Null "
    If Not Variables.BDD.ExecuteSelect(sSql, "Compte7", ds) Then Return Result.Erreur

    ' Each COUNT query returns exactly one row, so Rows(0) is present even when no account
    ' matches; the value goes through SiDbNull before the integer comparison.
    Cpt4 = Conversion.Convert.SiDbNull(ds.Tables("Compte4").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)
    Cpt5 = Conversion.Convert.SiDbNull(ds.Tables("Compte5").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)
    Cpt7 = Conversion.Convert.SiDbNull(ds.Tables("Compte7").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

    ' Tested in order 4, 5, 7, and only the first missing class is reported. Example: 3 class-4
    ' accounts, 0 class-5 and 0 class-7 give Erreur with the Compte5 message only.
    If Cpt4 < 1 Then
      sMessage = ResourcesMessage.GetObject("VerifConfig.Compte4")
      Return Result.Erreur
    End If

    If Cpt5 < 1 Then
      sMessage = ResourcesMessage.GetObject("VerifConfig.Compte5")
      Return Result.Erreur
    End If

    If Cpt7 < 1 Then
      sMessage = ResourcesMessage.GetObject("VerifConfig.Compte7")
      Return Result.Erreur
    End If

    Return Result.OK
  End Function

  ''' <summary>
  ''' The parameterless form passes -1, which the overload treats as every application rather than a
  ''' single one.
  ''' </summary>
  Public Shared Function VerifLiaisonCompte() As Result
    Return VerifLiaisonCompte(-1)
  End Function

  ''' <summary>
  ''' Builds the list of account-assignment codes for the given application, or for Self, Cafeteria,
  ''' Photocopie, Bail and Acces when Appli is -1. It then requires each establishment in
  ''' Variables.ListEtabConfig to hold at least two TSC_CptAffect rows per code. Inactive
  ''' applications contribute no codes, so with none active the loops do nothing and OK is returned.
  ''' </summary>
  Public Shared Function VerifLiaisonCompte(ByVal Appli As Appli) As Result
    Dim minLiaison As Integer
    Dim etabConfig As TSF_EtabConfig
    Dim listApplication As New ArrayList
    Dim myApplication As Integer
    Dim CptAffectCount As Integer
    Dim sSql As String
    Dim ds As DataSet

    If Appli = -1 Then
      ListAppliLiaisonCompte(VELRELIA.[Global].Appli.Self, listApplication)
      ListAppliLiaisonCompte(VELRELIA.[Global].Appli.Cafeteria, listApplication)
      ListAppliLiaisonCompte(VELRELIA.[Global].Appli.Photocopie, listApplication)
      ListAppliLiaisonCompte(VELRELIA.[Global].Appli.Bail, listApplication)
      ListAppliLiaisonCompte(VELRELIA.[Global].Appli.Acces, listApplication)
    Else
      ListAppliLiaisonCompte(Appli, listApplication)
    End If

    ' This is an establishment-by-code loop. The first pair below the minimum ends the check with
    ' Erreur, so later pairs are not examined.
    For Each etabConfig In Variables.ListEtabConfig.Values
      For myApplication = 0 To listApplication.Count - 1

        ' A fresh DataSet per query means the Liaison table read just after holds only this pair's
        ' count.
        ds = New DataSet

        sSql = "SELECT COUNT(CptAffect_Id) "
        sSql += "FROM TSC_CptAffect "
        sSql += "WHERE Etab_Id = " & etabConfig.Etab_Id & " "
        sSql += "AND CptAffect_Application = " & listApplication.Item(myApplication) & " "
        If Not Variables.BDD.ExecuteSelect(sSql, "Liaison", ds) Then Return Result.Erreur
        CptAffectCount = Conversion.Convert.SiDbNull(ds.Tables("Liaison").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

        ' ELEVES, COMMENSAUX + 1 JETABLE, (+ 1 STAGIAIRE)
        minLiaison = 2

        ' The threshold is fixed at 2 for every code and establishment. Example: Etab_Id 3 with
        ' one row for a code gives 1 < 2, so Erreur.
        If CptAffectCount < minLiaison Then
          Return Result.Erreur
        End If
      Next
    Next

    Return Result.OK
  End Function

  ''' <summary>
  ''' Passes when at least one TSF_DroitResto row has DroitResto_En_Service true; zero active rows
  ''' is Erreur.
  ''' </summary>
  Public Shared Function VerifPlageHoraire() As Result
    Dim ds As New DataSet
    Dim sSql As String
    Dim resultCount As Integer

    sSql = "SELECT COUNT(DroitResto_Id) "
    sSql += "FROM TSF_DroitResto "
    sSql += "WHERE DroitResto_En_Service = True "
    If Not Variables.BDD.ExecuteSelect(sSql, "Plage", ds) Then Return Result.Erreur

    resultCount = Conversion.Convert.SiDbNull(ds.Tables("Plage").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

    If resultCount < 1 Then
      Return Result.Erreur
    End If

    Return Result.OK
  End Function

  ''' <summary>
  ''' Checks the tariffs of the applications listed in Variables.ListAppliTarif.
  ''' </summary>
  Public Shared Function VerifTarif(ByRef sMessage As String) As Result
    Return VerifTarif(Variables.ListAppliTarif, sMessage)
  End Function

  ''' <summary>
  ''' For each application item, requires at least one TSC_Tarif row. Then, for every tariff and
  ''' every usage from Liste.ListeUsage, it checks how TSC_Prix rows spread over the bounds
  ''' 1..Appli_Nb_Bornes_Used. A bound claimed by two price rows is an immediate Erreur. A bound
  ''' claimed by none only raises a warning flag, which is reported as Avertissement after every
  ''' application has been checked without error.
  ''' </summary>
  Public Shared Function VerifTarif(ByVal ListAppliTarif As Infragistics.Win.ValueList, ByRef sMessage As String) As Result
    Dim warning As Boolean
    Dim ds As DataSet
    Dim resultCount As Integer
    Dim sSql As String
    Dim ResourcesMessage As New Resources.ResourceManager("VELRELIA.Ressources.Message_Global", GetType(Ressources.Ressources).Assembly)
    Dim ResourcesAppli As New Resources.ResourceManager("VELRELIA.Ressources.Appli", GetType(Ressources.Ressources).Assembly)

    sMessage = ""

    ' The DataValue of each item is the application id, used in the SQL, as the key into
    ' Variables.ListAppli and as the Appli resource name.
    For Each itemAppli As Infragistics.Win.ValueListItem In ListAppliTarif.ValueListItems

      ds = New DataSet

      sSql = "SELECT Tarif_Id "
      sSql += "FROM TSC_Tarif "
      sSql += "WHERE Appli_Id = " & itemAppli.DataValue & " "
      If Not Variables.BDD.ExecuteSelect(sSql, "Tarif", ds) Then Return Result.Erreur

      resultCount = ds.Tables("Tarif").Rows.Count
      If resultCount < 1 Then
        ' The message names the application by looking up its id, as a string, in the Appli
        ' resource file.
        sMessage = ResourcesMessage.GetString("VerifConfig.TarifIncomplet") & " : " & ResourcesAppli.GetString(CStr(itemAppli.DataValue))
        Return Result.Erreur
      End If

      ' scaleMax is the number of bounds used by this application and sizes the per-usage marker
      ' array below.
      Dim scaleVL As Infragistics.Win.ValueList = Liste.ListeUsage(itemAppli.DataValue)
      Dim scaleMax As Integer = Variables.ListAppli(itemAppli.DataValue).Appli_Nb_Bornes_Used

      For Each tarifRow As DataRow In ds.Tables("Tarif").Rows
        For Each itemScale As Infragistics.Win.ValueListItem In scaleVL.ValueListItems
          sSql = "SELECT Prix_Borne "
          sSql += "FROM TSC_Prix "
          sSql += "WHERE Tarif_Id = " & tarifRow.Item("Tarif_Id") & " "
          sSql += "AND Prix_Usage = " & itemScale.DataValue & " "
          Dim dataSetPrix As New DataSet
          ' A new DataSet for each tariff/usage pair keeps the Prix table limited to this query's
          ' rows.
          If Not Variables.BDD.ExecuteSelect(sSql, "Prix", dataSetPrix) Then Return Result.Erreur

          ' Au moins un jour avec prix à tel palier ou à la croisée de telle borne
          If dataSetPrix.Tables("Prix").Rows.Count > 0 Then

            ' Autant de cases que de bornes (de 1 à n)
            Dim isScale(scaleMax - 1) As Boolean
            ' Each price row's Prix_Borne is tested with IsBitTrue for positions 1..scaleMax, and
            ' position n maps to isScale(n-1). Example with scaleMax 3: rows flagging bounds {1,2}
            ' and {3} mark all three and pass. Rows {1,2} and {2,3} hit bound 2 twice and give
            ' TarifInvalide. Rows {1} and {3} leave bound 2 unmarked and set the warning.
            For Each priceRow As DataRow In dataSetPrix.Tables("Prix").Rows
              ' Pour chaque borne
              For indexScale As Integer = 1 To scaleMax
                ' Si tarif présent alors on s'y intéresse
                If Conversion.Convert.IsBitTrue(priceRow.Item("Prix_Borne"), indexScale) Then
                  ' Si déja trouvé alors tarif invalide
                  If isScale(indexScale - 1) Then
                    ' Duplicate coverage returns at once, overriding any warning already gathered.
                    sMessage = ResourcesMessage.GetString("VerifConfig.TarifInvalide")
                    Return Result.Erreur
                  End If
                  ' Sinon on marque que le tarif a déja été trouvé pour cette borne
                  isScale(indexScale - 1) = True
                End If
              Next
            Next
            ' Au moins un palier n'est pas marqué
            For indexScale As Integer = 0 To scaleMax - 1
              ' Usages with no price row at all skip this array and never set the warning; only
              ' partial coverage does.
              If Not isScale(indexScale) Then
                warning = True
              End If
            Next
          End If
        Next
      Next
    Next

    ' warning is only ever set, never reset, so one partially covered usage anywhere yields
    ' Avertissement with BorneSansTarif.
    If warning = True Then
      sMessage = ResourcesMessage.GetString("VerifConfig.BorneSansTarif")
      Return Result.Avertissement
    End If

    Return Result.OK
  End Function

  ''' <summary>
  ''' Counts authorised establishments whose EtabInfos_Code_2p5 is not all digits, is null, or is
  ''' digits worth zero, using the PostgreSQL ~ regex match and ::int cast. Example: '0421' passes,
  ''' while '000' and '12A' are counted. Any count above zero gives Erreur.
  ''' </summary>
  Public Shared Function VerifCodeEtab() As Result
    Dim ds As New DataSet
    Dim sSql As String
    Dim resultCount As Integer

    sSql = "SELECT COUNT(TSF_EtabInfos.EtabInfos_Id) "
    sSql += " FROM TSF_EtabInfos "
    sSql += "   INNER JOIN TSF_Etab ON TSF_EtabInfos.EtabInfos_Id = TSF_Etab.EtabInfos_Id"
    sSql += " WHERE (NOT EtabInfos_Code_2p5 ~ '^[0-9]+$'"
    sSql += "   OR EtabInfos_Code_2p5 IS Null"
    sSql += "   OR (EtabInfos_Code_2p5 ~ '^[0-9]+$' AND EtabInfos_Code_2p5::int = 0))"
    ' Autorisation.GetListEtab supplies the IN list text, so only establishments it returns are
    ' checked.
    sSql += " AND TSF_Etab.Etab_Id IN (" & Autorisation.GetListEtab & ")"
    If Not Variables.BDD.ExecuteSelect(sSql, "Etab", ds) Then Return Result.Erreur

    resultCount = Conversion.Convert.SiDbNull(ds.Tables("Etab").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

    If resultCount > 0 Then
      Return Result.Erreur
    End If

    Return Result.OK
  End Function

  ''' <summary>
  ''' Erreur only when all five meal flags (Pdj, Coll, Dej, Gout, Din) in Variables.ConfigGeneral
  ''' are off; one enabled meal is enough for OK.
  ''' </summary>
  Public Shared Function VerifRepas() As Result
    If Not Variables.ConfigGeneral.Config_Pdj_Use And Not Variables.ConfigGeneral.Config_Coll_Use And Not Variables.ConfigGeneral.Config_Dej_Use And Not Variables.ConfigGeneral.Config_Gout_Use And Not Variables.ConfigGeneral.Config_Din_Use Then
      Return Result.Erreur
    End If

    Return Result.OK
  End Function

  ''' <summary>
  ''' Lists hosts of establishments that allow reservation and that have no RSV_Reserv row for the
  ''' establishment's reservation terminal. Eligible hosts need non-empty logins and passwords on
  ''' both host and establishment. They must not be blocked, deleted, hidden or pass-card, and their
  ''' division must be absent or not outgoing.
  ''' </summary>
  Public Shared Function VerifReservations() As Result
    Dim ds As DataSet = Nothing
    Dim req As String

    req = " SELECT DISTINCT Hote_EleCom, RSV_Reserv.Reserv_elecom "
    req += " FROM TSF_Hote H"
    req += vbTab & "INNER JOIN TSF_HoteInfos ON H.HoteInfos_Id = TSF_HoteInfos.HoteInfos_Id "
    req += vbTab & "INNER JOIN TSF_Etab ON H.Etab_Id = TSF_Etab.Etab_Id "
    req += vbTab & "INNER JOIN TSF_ExploitSelf ON TSF_Etab.Etab_Id = TSF_ExploitSelf.Etab_Id "
    req += vbTab & "INNER JOIN TSF_HoteProfil ON H.Hote_Id = TSF_HoteProfil.Hote_Id "
    req += "   INNER JOIN INT_EtabEspaceNum ON H.Etab_Id = INT_EtabEspaceNum.Etab_Id"
    req += "   INNER JOIN INT_HoteEspaceNum ON H.Hote_Id = INT_HoteEspaceNum.Hote_Id"
    req += "   LEFT JOIN TSF_Division ON H.Division_Id = TSF_Division.Division_Id"
    ' The left join plus the final Reserv_elecom IS Null keeps only hosts without a matching
    ' reservation row; any such host makes the check fail.
    req += "   LEFT JOIN RSV_Reserv ON H.Hote_EleCom = RSV_Reserv.Reserv_elecom AND Reserv_borne_reserv = INT_EtabEspaceNum.EtabEspaceNum_BorneReserv "
    req += " WHERE HoteEspaceNum_AutoriseReserv "
    req += "   AND (HoteEspaceNum_Login Is Not Null AND HoteEspaceNum_Login <> '')"
    req += "   AND (HoteEspaceNum_Pwd Is Not Null AND HoteEspaceNum_Pwd <> '')"
    req += "   AND (EtabEspaceNum_Login Is Not Null AND EtabEspaceNum_Login <> '')"
    req += "   AND (EtabEspaceNum_Pwd Is Not Null AND EtabEspaceNum_Pwd <> '')"
    req += "   AND Not Hote_Fiche_Bloque AND Not Hote_Supprime AND Not Hote_Cache"
    req += " AND ( (H.Division_Id IS NOT Null AND Not TSF_Division.Division_Sortante)"
    req += "  OR H.Division_Id IS Null)"
    req += " AND Not Hote_Carte_Pass"
    req += " AND INT_EtabEspaceNum.EtabEspaceNum_AutoriseReserv "
    req += " AND RSV_Reserv.Reserv_elecom IS Null "

    If Not Variables.BDD.ExecuteSelect(req, "hote", ds) Then Return Result.Erreur
    ' Il ne faut pas avoir de reservations orphelines
    If ds.Tables(0).Rows.Count > 0 Then
      Return Result.Erreur
    End If

    Return Result.OK
  End Function

  ''' <summary>
  ''' Every establishment in Variables.ListEtabConfig must have a non-zero EtabConfig_J_Ouvres. The
  ''' first zero gives Erreur, and an empty list gives OK.
  ''' </summary>
  Public Shared Function VerifJourOuvre() As Result
    For Each etabConfig As TSF_EtabConfig In Variables.ListEtabConfig.Values
      If etabConfig.EtabConfig_J_Ouvres = 0 Then
        Return Result.Erreur
      End If
    Next

    Return Result.OK
  End Function

  ''' <summary>
  ''' DRC variant of VerifCompte with higher minimums: at least 4 DRC class-4 accounts, at least 1
  ''' class-5 account and at least 2 DRC class-7 accounts. Example: counts 4, 0, 5 give Erreur with
  ''' the Compte5 message, since checks run 4, 5, 7.
  ''' </summary>
  Public Shared Function VerifDRCCompte(ByRef sMessage As String) As Result
    Dim ds As New DataSet
    Dim Cpt4, Cpt5, Cpt7 As Integer
    Dim sSql As String
    Dim ResourcesMessage As New Resources.ResourceManager("VELRELIA.Ressources.Message_Global", GetType(Ressources.Ressources).Assembly)

    sMessage = ""

    sSql = "  SELECT COUNT(Compte_Id) "
    sSql += " FROM TSC_Compte "
    sSql += " WHERE Compte_Cpt_Affect LIKE '4%' "
    sSql += "   AND Appli_Id = " & Appli.DRC
    If Not Variables.BDD.ExecuteSelect(sSql, "Compte4DRC", ds) Then Return Result.Erreur

    sSql = "  SELECT COUNT(Compte_Id) "
    sSql += " FROM TSC_Compte "
    sSql += " WHERE Compte_Cpt_Affect LIKE '5%' "
    ' Unlike the class-4 and class-7 queries, this one has no Appli_Id condition.
    If Not Variables.BDD.ExecuteSelect(sSql, "Compte5", ds) Then Return Result.Erreur

    sSql = "  SELECT COUNT(Compte_Id) "
    sSql += " FROM TSC_Compte "
    sSql += " WHERE Compte_Cpt_Affect LIKE '7%' "
    sSql += "   AND Appli_Id = " & Appli.DRC
    If Not Variables.BDD.ExecuteSelect(sSql, "Compte7DRC", ds) Then Return Result.Erreur

    Cpt4 = Conversion.Convert.SiDbNull(ds.Tables("Compte4DRC").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)
    Cpt5 = Conversion.Convert.SiDbNull(ds.Tables("Compte5").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)
    Cpt7 = Conversion.Convert.SiDbNull(ds.Tables("Compte7DRC").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

    ' Minimums differ per class (4, then 1, then 2), and the first one not met sets its message
    ' and returns Erreur.
    If Cpt4 < 4 Then
      sMessage = ResourcesMessage.GetObject("VerifConfig.Compte4DRC")
      Return Result.Erreur
    End If

    If Cpt5 < 1 Then
      sMessage = ResourcesMessage.GetObject("VerifConfig.Compte5")
      Return Result.Erreur
    End If

    If Cpt7 < 2 Then
      sMessage = ResourcesMessage.GetObject("VerifConfig.Compte7DRC")
      Return Result.Erreur
    End If

    Return Result.OK
  End Function

  ''' <summary>
  ''' OK as soon as DRC_TypeAvance holds any row; an empty table is Erreur.
  ''' </summary>
  Public Shared Function VerifDRCTypeAvance() As Result
    Dim ds As New DataSet
    Dim Cpt As Integer
    Dim sSql As String

    sSql = "  SELECT COUNT(TypeAvance_Id) "
    sSql += " FROM DRC_TypeAvance "
    If Not Variables.BDD.ExecuteSelect(sSql, "TypeAvance", ds) Then Return Result.Erreur

    Cpt = Conversion.Convert.SiDbNull(ds.Tables("TypeAvance").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)
    If Cpt > 0 Then
      Return Result.OK
    End If

    Return Result.Erreur
  End Function

  ''' <summary>
  ''' Same shape as VerifDRCTypeAvance, over DRC_Source.
  ''' </summary>
  Public Shared Function VerifDRCSource() As Result
    Dim ds As New DataSet
    Dim Cpt As Integer
    Dim sSql As String

    sSql = "  SELECT COUNT(Source_Id) "
    sSql += " FROM DRC_Source "
    If Not Variables.BDD.ExecuteSelect(sSql, "Source", ds) Then Return Result.Erreur

    Cpt = Conversion.Convert.SiDbNull(ds.Tables("Source").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)
    If Cpt > 0 Then
      Return Result.OK
    End If

    Return Result.Erreur
  End Function

  ''' <summary>
  ''' Erreur if any authorised establishment lacks a DRC_EtabConfig row; OK only when all of them
  ''' have one.
  ''' </summary>
  Public Shared Function VerifDRCEtab() As Result
    Dim ds As New DataSet
    Dim Cpt As Integer
    Dim sSql As String

    sSql = "  SELECT COUNT(TSF_Etab.Etab_Id) "
    sSql += " FROM TSF_Etab "
    sSql += " WHERE TSF_Etab.Etab_Id NOT IN (SELECT DRC_EtabConfig.Etab_Id FROM DRC_EtabConfig) "
    sSql += " AND TSF_Etab.Etab_Id IN (" & Autorisation.GetListEtab & ") "
    If Not Variables.BDD.ExecuteSelect(sSql, "Etab", ds) Then Return Result.Erreur

    Cpt = Conversion.Convert.SiDbNull(ds.Tables("Etab").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)
    If Cpt > 0 Then
      Return Result.Erreur
    End If

    Return Result.OK
  End Function

  ''' <summary>
  ''' Requires at least one active (non-outgoing) authorised division with a Niveau_Id other than
  ''' 10, otherwise Erreur with the Niveau message. When that holds, active divisions still at
  ''' Niveau_Id 10 that contain at least one usable host give Avertissement with NiveauIncomplet.
  ''' </summary>
  Public Shared Function VerifDRCNiveau(ByRef sMessage As String) As Result
    Dim ds As New DataSet
    Dim sSql As String
    Dim ResourcesMessage As New Resources.ResourceManager("VELRELIA.Ressources.Message_Global", GetType(Ressources.Ressources).Assembly)

    sMessage = ""

    sSql = "  SELECT COUNT(Division_Id) "
    sSql += " FROM TSF_Division "
    sSql += " WHERE Division_Sortante = False "
    sSql += "   AND Niveau_Id <> 10 "
    sSql += "   AND Etab_Id IN (" & Autorisation.GetListEtab & ") "
    If Not Variables.BDD.ExecuteSelect(sSql, "DivAvecNiv", ds) Then Return Result.Erreur

    ' This count is compared directly, without SiDbNull.
    If ds.Tables("DivAvecNiv").Rows(0).Item(0) > 0 Then

      sSql = "  SELECT Division_Id "
      sSql += " FROM TSF_Division "
      sSql += " WHERE Division_Sortante = False "
      sSql += "   AND Niveau_Id = 10 "
      sSql += "   AND Etab_Id IN (" & Autorisation.GetListEtab & ") "
      sSql += "   AND EXISTS ("
      sSql += "                SELECT Hote_Id "
      sSql += "                FROM TSF_Hote "
      sSql += "                WHERE TSF_Hote.Division_Id = TSF_Division.Division_Id "
      ' VB concatenates the Boolean False as its text form, so each test compares the column with
      ' False in the SQL.
      sSql += "                  AND TSF_Hote.Hote_Carte_Pass = " & False
      sSql += "                  AND TSF_Hote.Hote_Supprime = " & False
      sSql += "                  AND TSF_Hote.Hote_Cache = " & False
      sSql += "                  AND TSF_Hote.Hote_Fiche_Bloque = " & False
      sSql += "              ) "
      If Not Variables.BDD.ExecuteSelect(sSql, "DivSansNiv", ds) Then Return Result.Erreur

      ' Divisions at Niveau_Id 10 with no active, visible, unblocked, non-pass host are excluded
      ' by the EXISTS, so an empty division does not trigger the warning.
      If ds.Tables("DivSansNiv").Rows.Count > 0 Then
        sMessage = ResourcesMessage.GetObject("VerifConfig.NiveauIncomplet")
        Return Result.Avertissement
      End If

      Return Result.OK
    End If

    sMessage = ResourcesMessage.GetObject("VerifConfig.Niveau")

    Return Result.Erreur
  End Function

  ''' <summary>
  ''' Erreur with the Periode message when no DRC period exists. Otherwise it needs a period whose
  ''' start is before now and end after now, both strictly, or it returns Avertissement with
  ''' PeriodeCourante.
  ''' </summary>
  Public Shared Function VerifDRCPeriode(ByRef sMessage As String) As Result
    Dim ds As New DataSet
    Dim PeCourante As Integer
    Dim sSql As String
    Dim ResourcesMessage As New Resources.ResourceManager("VELRELIA.Ressources.Message_Global", GetType(Ressources.Ressources).Assembly)

    sMessage = ""

    sSql = "  SELECT COUNT(Periode_Id) "
    sSql += " FROM TSC_Periode "
    sSql += " WHERE Appli_Id = " & Appli.DRC
    If Not Variables.BDD.ExecuteSelect(sSql, "Periode", ds) Then Return Result.Erreur

    PeCourante = Conversion.Convert.SiDbNull(ds.Tables("Periode").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)
    If PeCourante > 0 Then
      sSql = "  SELECT Periode_Id "
      sSql += " FROM TSC_Periode "
      sSql += " WHERE Appli_Id = " & Appli.DRC
      ' Now is turned into text and then into a database date literal by ToDateBDD, once for each
      ' bound.
      sSql += "   AND Periode_Debut < " & Conversion.Convert.ToDateBDD(Now.ToString)
      sSql += "   AND Periode_Fin   > " & Conversion.Convert.ToDateBDD(Now.ToString)
      If Not Variables.BDD.ExecuteSelect(sSql, "PeriodeCourante", ds) Then Return Result.Erreur
      If ds.Tables("PeriodeCourante").Rows.Count = 0 Then
        sMessage = ResourcesMessage.GetObject("VerifConfig.PeriodeCourante")
        Return Result.Avertissement
      Else
        Return Result.OK
      End If
    Else
      sMessage = ResourcesMessage.GetObject("VerifConfig.Periode")
      Return Result.Erreur
    End If

  End Function

  ''' <summary>
  ''' Requires at least one DRC_Bourse and at least one DRC period, else Erreur with the Bourse
  ''' message. With a current period, every bourse must appear in DRC_BoursePeriode for it,
  ''' otherwise Avertissement. With no current period the check passes.
  ''' </summary>
  Public Shared Function VerifDRCBourse(ByRef sMessage As String) As Result
    Dim ds As New DataSet
    Dim BoursesPresentes As Integer
    Dim PeCourante As Integer
    Dim sSql As String
    Dim ResourcesMessage As New Resources.ResourceManager("VELRELIA.Ressources.Message_Global", GetType(Ressources.Ressources).Assembly)

    sMessage = ""

    sSql = "  SELECT COUNT(Bourse_Id) "
    sSql += " FROM DRC_Bourse "
    If Not Variables.BDD.ExecuteSelect(sSql, "Bourse", ds) Then Return Result.Erreur

    BoursesPresentes = Conversion.Convert.SiDbNull(ds.Tables("Bourse").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

    sSql = "  SELECT COUNT(Periode_Id) "
    sSql += " FROM TSC_Periode "
    sSql += " WHERE Appli_Id = " & Appli.DRC
    If Not Variables.BDD.ExecuteSelect(sSql, "Periode", ds) Then Return Result.Erreur

    PeCourante = Conversion.Convert.SiDbNull(ds.Tables("Periode").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

    If BoursesPresentes > 0 AndAlso PeCourante > 0 Then
      Dim idPeCourante As Integer

      sSql = "  SELECT Periode_Id "
      sSql += " FROM TSC_Periode "
      sSql += " WHERE Appli_Id = " & Appli.DRC
      sSql += "   AND Periode_Debut < " & Conversion.Convert.ToDateBDD(Now.ToString)
      sSql += "   AND Periode_Fin   > " & Conversion.Convert.ToDateBDD(Now.ToString)
      If Not Variables.BDD.ExecuteSelect(sSql, "PeriodeCourante", ds) Then Return Result.Erreur

      ' If several periods enclose now, only the first returned one is used.
      If ds.Tables("PeriodeCourante").Rows.Count > 0 Then
        Dim BoursesSansVersement As Integer

        idPeCourante = -1
        ' The -1 just above is always overwritten by the first current period id.
        idPeCourante = ds.Tables("PeriodeCourante").Rows(0).Item(0)

        sSql = "  SELECT COUNT(Bourse_Id) "
        sSql += " FROM DRC_Bourse "
        ' Counts bourses without a link for the current period. Example: 5 bourses with 4 linked
        ' to period 12 give 1 and the BoursePeriode warning.
        sSql += " WHERE Bourse_Id NOT IN ( SELECT DRC_BoursePeriode.Bourse_Id FROM DRC_BoursePeriode WHERE Periode_Id = " & idPeCourante & " ) "
        If Not Variables.BDD.ExecuteSelect(sSql, "BoursePeriode", ds) Then Return Result.Erreur

        BoursesSansVersement = Conversion.Convert.SiDbNull(ds.Tables("BoursePeriode").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

        If BoursesSansVersement > 0 Then
          sMessage = ResourcesMessage.GetObject("VerifConfig.BoursePeriode")
          Return Result.Avertissement
        Else
          Return Result.OK
        End If
      Else
        Return Result.OK
      End If

    Else
      sMessage = ResourcesMessage.GetObject("VerifConfig.Bourse")
      Return Result.Erreur
    End If

  End Function

  ''' <summary>
  ''' Applies the same entry rules as VerifDRCBourse to DRC_Subvention, then runs up to three checks
  ''' against the current period and stops at the first shortfall. Every subvention must be linked
  ''' in DRC_SubventionPeriode. Every subvention variable must have a tranche in
  ''' DRC_SubventionVarTranche. Every scale used by those tranches must be listed in
  ''' DRC_BaremePeriode. Each shortfall is Avertissement with its own message.
  ''' </summary>
  Public Shared Function VerifDRCAide(ByRef sMessage As String) As Result
    Dim ds As New DataSet
    Dim AidesPresentes As Integer
    Dim PeCourante As Integer
    Dim sSql As String
    Dim ResourcesMessage As New Resources.ResourceManager("VELRELIA.Ressources.Message_Global", GetType(Ressources.Ressources).Assembly)

    sMessage = ""

    sSql = "  SELECT COUNT(Subvention_Id) "
    sSql += " FROM DRC_Subvention "
    If Not Variables.BDD.ExecuteSelect(sSql, "Subvention", ds) Then Return Result.Erreur

    AidesPresentes = Conversion.Convert.SiDbNull(ds.Tables("Subvention").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

    sSql = "  SELECT COUNT(Periode_Id) "
    sSql += " FROM TSC_Periode "
    sSql += " WHERE Appli_Id = " & Appli.DRC
    If Not Variables.BDD.ExecuteSelect(sSql, "Periode", ds) Then Return Result.Erreur

    PeCourante = Conversion.Convert.SiDbNull(ds.Tables("Periode").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

    If AidesPresentes > 0 AndAlso PeCourante > 0 Then
      Dim idPeCourante As Integer

      ' Vérifier l'existence d'une période courante
      sSql = "  SELECT Periode_Id "
      sSql += " FROM TSC_Periode "
      sSql += " WHERE Appli_Id = " & Appli.DRC
      sSql += "   AND Periode_Debut < " & Conversion.Convert.ToDateBDD(Now.ToString)
      sSql += "   AND Periode_Fin   > " & Conversion.Convert.ToDateBDD(Now.ToString)
      If Not Variables.BDD.ExecuteSelect(sSql, "PeriodeCourante", ds) Then Return Result.Erreur

      If ds.Tables("PeriodeCourante").Rows.Count > 0 Then
        Dim AidesSansVersement As Integer

        idPeCourante = -1
        idPeCourante = ds.Tables("PeriodeCourante").Rows(0).Item(0)

        ' Vérifier si les aides sont toutes versables pour une période courante
        sSql = "  SELECT COUNT(Subvention_Id) "
        sSql += " FROM DRC_Subvention "
        sSql += " WHERE Subvention_Id NOT IN ( SELECT DRC_SubventionPeriode.Subvention_Id FROM DRC_SubventionPeriode WHERE Periode_Id = " & idPeCourante & " ) "
        If Not Variables.BDD.ExecuteSelect(sSql, "SubventionPeriode", ds) Then Return Result.Erreur

        AidesSansVersement = Conversion.Convert.SiDbNull(ds.Tables("SubventionPeriode").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

        If AidesSansVersement > 0 Then
          sMessage = ResourcesMessage.GetObject("VerifConfig.AidePeriode")
          Return Result.Avertissement
        Else

          ' Reached only when all subventions are linked; looks for subventions whose variable has
          ' no tranche for the period.
          sSql = "  SELECT DRC_Subvention.SubventionVar_Id "
          sSql += " FROM DRC_Subvention "
          sSql += "   INNER JOIN DRC_SubventionVar ON DRC_SubventionVar.SubventionVar_Id = DRC_Subvention.SubventionVar_Id "
          sSql += " WHERE DRC_Subvention.SubventionVar_Id NOT IN ( SELECT DISTINCT DRC_SubventionVarTranche.SubventionVar_Id "
          sSql += "                                                FROM DRC_SubventionVarTranche "
          sSql += "                                                WHERE DRC_SubventionVarTranche.Periode_Id = " & idPeCourante & " ) "
          If Not Variables.BDD.ExecuteSelect(sSql, "SubventionVarTranche", ds) Then Return Result.Erreur

          If ds.Tables("SubventionVarTranche").Rows.Count > 0 Then
            sMessage = ResourcesMessage.GetObject("VerifConfig.AideVarTranchePeriode")
            Return Result.Avertissement
          End If

          ' Vérifier si les baremes sont tous définis
          sSql = "  SELECT DRC_SubventionVarTranche.SubventionVar_Id "
          ' Looks only at tranches of this period; a scale used by one must also appear in
          ' DRC_BaremePeriode for the same period.
          sSql += " FROM DRC_SubventionVarTranche "
          sSql += "   INNER JOIN TSC_Bareme ON DRC_SubventionVarTranche.Bareme_Id = TSC_Bareme.Bareme_Id "
          sSql += " WHERE DRC_SubventionVarTranche.Periode_Id = " & idPeCourante
          sSql += "   AND TSC_Bareme.Bareme_Id NOT IN ( SELECT Bareme_Id "
          sSql += "                                     FROM DRC_BaremePeriode "
          sSql += "                                     WHERE Periode_Id = " & idPeCourante & " ) "
          If Not Variables.BDD.ExecuteSelect(sSql, "BaremePeriode", ds) Then Return Result.Erreur

          If ds.Tables("BaremePeriode").Rows.Count > 0 Then
            sMessage = ResourcesMessage.GetObject("VerifConfig.BaremePeriode")
            Return Result.Avertissement
          End If

          Return Result.OK
        End If

      Else
        Return Result.OK
      End If

    Else
      sMessage = ResourcesMessage.GetObject("VerifConfig.Aide")
      Return Result.Erreur
    End If

  End Function

  ''' <summary>
  ''' Returns OK without further checks when no authorised, active Eleve or Commensal host exists.
  ''' Otherwise it returns Erreur with the Forfait message if the authorised establishments have no
  ''' DRC_Forfait, and Avertissement when some period of the current calendar year has no forfait in
  ''' them.
  ''' </summary>
  Public Shared Function VerifDRCForfait(ByRef sMessage As String) As Result
    Dim ds As New DataSet
    Dim ForfaitPresentes As Integer
    Dim sSql As String
    Dim ResourcesMessage As New Resources.ResourceManager("VELRELIA.Ressources.Message_Global", GetType(Ressources.Ressources).Assembly)

    sMessage = ""

    sSql = "  SELECT COUNT(TSF_Hote.Hote_Id) "
    sSql += " FROM TSF_Hote "
    sSql += "   LEFT JOIN TSF_Division ON TSF_Division.Division_Id = TSF_Hote.Division_Id "
    sSql += " WHERE TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab & ") "
    sSql += "   AND TSF_Hote.Hote_Mode IN (" & TypeHote.Eleve & ", " & TypeHote.Commensal & ")"
    ' The IN list holds ProfilHote.Actif alone.
    sSql += vbTab & "  AND TSF_Hote.Hote_Elecom IN ( " & ProfilHote.Actif
    sSql += vbTab & "                              ) "
    sSql += "   AND TSF_Hote.Hote_Carte_Pass = " & False
    sSql += "   AND TSF_Hote.Hote_Supprime = " & False
    sSql += "   AND TSF_Hote.Hote_Cache = " & False
    sSql += "   AND TSF_Hote.Hote_Fiche_Bloque = " & False
    ' The Division_Sortante test sits in WHERE, so a host with no division gets NULL from the left
    ' join and is not counted.
    sSql += "   AND TSF_Division.Division_Sortante = " & False
    If Not Variables.BDD.ExecuteSelect(sSql, "HotesAuForfait", ds) Then Return Result.Erreur

    ' An empty result or a zero count means no host is concerned, so forfaits are not required.
    If ds.Tables("HotesAuForfait").Rows.Count = 0 OrElse ds.Tables("HotesAuForfait").Rows(0).Item(0) = 0 Then Return Result.OK

    sSql = "  SELECT COUNT(Forfait_Id) "
    sSql += " FROM DRC_Forfait "
    sSql += " WHERE Etab_Id IN (" & Autorisation.GetListEtab & ") "
    If Not Variables.BDD.ExecuteSelect(sSql, "Forfait", ds) Then Return Result.Erreur

    ForfaitPresentes = Conversion.Convert.SiDbNull(ds.Tables("Forfait").Rows(0).Item(0), Conversion.Convert.RetourDbNull.RetourVide_0)

    If ForfaitPresentes > 0 Then

      ' Vérifier l'existence d'une période courante
      sSql = "  SELECT TSC_Periode.Periode_Id "
      ' The calendar year is matched by comparing the text of AnneeCivile_Lib with Now.Year; any
      ' period of that year missing from the authorised establishments' forfaits triggers the
      ' warning.
      sSql += " FROM TSC_Periode "
      sSql += "   INNER JOIN TSC_AnneeCivile ON TSC_AnneeCivile.AnneeCivile_Id = TSC_Periode.AnneeCivile_Id "
      sSql += " WHERE TSC_AnneeCivile.AnneeCivile_Lib = " & Conversion.Convert.ToTxtBDD(Now.Year)
      sSql += "   AND TSC_Periode.Periode_Id NOT IN ("
      sSql += "                    SELECT DRC_Forfait.Periode_Id "
      sSql += "                    FROM DRC_Forfait "
      sSql += "                    WHERE DRC_Forfait.Etab_Id IN (" & Autorisation.GetListEtab & ") "
      sSql += "                                     ) "
      If Not Variables.BDD.ExecuteSelect(sSql, "PeriodeSansForfait", ds) Then Return Result.Erreur

      If ds.Tables("PeriodeSansForfait").Rows.Count > 0 Then
        sMessage = ResourcesMessage.GetObject("VerifConfig.ForfaitAnneeCivileCourante")
        Return Result.Avertissement
      Else
        Return Result.OK
      End If

    Else
      sMessage = ResourcesMessage.GetObject("VerifConfig.Forfait")
      Return Result.Erreur
    End If

  End Function

  ''' <summary>
  ''' Appends to lstApplication the account-assignment codes for Appli, but only when
  ''' Variables.ListAppli marks it active. Acces adds its Eleve, Commensal and Jetable codes only
  ''' when UseAccesPeage is set, and otherwise adds nothing. Bail adds CompteAffecte.Bail alone. Any
  ''' other application adds its Eleve, Commensal and Jetable codes.
  ''' </summary>
  Private Shared Sub ListAppliLiaisonCompte(ByVal Appli As Appli, ByRef lstApplication As ArrayList)

    If Variables.ListAppli(Appli).IsActivate Then

      If Appli = VELRELIA.[Global].Appli.Acces Then
        If Variables.ListParametre("UseAccesPeage").Parametre_Valeur Then
          lstApplication.Add(Data.GetCompteAffect(VELRELIA.[Global].Appli.Acces, TypeHote.Eleve))
          lstApplication.Add(Data.GetCompteAffect(VELRELIA.[Global].Appli.Acces, TypeHote.Commensal))
          lstApplication.Add(Data.GetCompteAffect(VELRELIA.[Global].Appli.Acces, TypeHote.Jetable))
        Else
          Exit Sub
        End If
      Else
        If Appli = VELRELIA.[Global].Appli.Bail Then
          lstApplication.Add(CompteAffecte.Bail)
          ' Leaving here means Bail never receives the Stagiaire code.
          Exit Sub
        Else
          lstApplication.Add(Data.GetCompteAffect(Appli, TypeHote.Eleve))
          lstApplication.Add(Data.GetCompteAffect(Appli, TypeHote.Commensal))
          lstApplication.Add(Data.GetCompteAffect(Appli, TypeHote.Jetable))
        End If
      End If

      ' Reached only by Acces with UseAccesPeage and by the general case, and adds one more code
      ' when UseStagiaire is set. Example: an active Cafeteria with UseStagiaire gives four codes,
      ' while Bail gives one.
      If Variables.ListParametre("UseStagiaire").Parametre_Valeur Then
        lstApplication.Add(Data.GetCompteAffect(Appli, TypeHote.Stagiaire))
      End If

    End If

  End Sub

End Class
