' Converts stored French bank details (RIB) into IBAN/BIC pairs and also holds small database
' maintenance routines for hosts, restaurant rights and a sale article. TransformerRibEnIbanBic
' runs in a fixed order: it cleans stored RIB values, loads three result sets into one DataSet,
' loads the BIC reference data, then updates each row or logs it to a CSV file on the desktop. The
' remaining functions are independent queries or migration steps. Each of them reports database
' errors in a MessageBox and returns False or -1 instead of throwing.
Imports System.ServiceProcess
Imports System.Text
Imports System.Environment
Imports Ressources
Imports System.Windows.Forms
Imports VELRELIA.[Global]
Imports System.Drawing
Imports VELRELIA.DateHeure
Imports Infragistics.Win.UltraWinGrid
Imports Infragistics.Win.UltraWinEditors
Imports VELRELIA.Data.Iban
Imports VELRELIA.Conversion
Imports VELRELIA.Fichier
Imports System.Threading
Imports System.IO


Partial Public Class Data


#Region "Mise à jour Iban/Bic"

  ''' <summary>
  ''' Returns True when every readable RIB was converted, or when there was nothing to convert; rows
  ''' that could not be converted are logged, not fatal. It returns False on any database error, on
  ''' failure to load the BIC data, or when a single row yields an empty IBAN or BIC, and it stops
  ''' at that row. Nothing in this function undoes rows it already updated. When bQueRibSansIbanBic
  ''' is True, only host rows with both IBAN and BIC empty are handled, and establishments are
  ''' skipped entirely.
  ''' </summary>
  Public Shared Function TransformerRibEnIbanBic(ByVal bQueRibSansIbanBic As Boolean) As Boolean

    Dim sSql As String = ""
    Dim rsRIB As New DataSet
    Dim sFichErreur As String
    Dim iNbRibNonTransformes As Integer
    Dim sEntiteaParcourir As String
    Dim sBanqueGuichetaParcourir As String
    Dim sCodeIBANaParcourir As String
    Dim sNomFichErreur As String

    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    ' On commence par retirer le signe "=" s'il est devant le code de banque 
    ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
    Dim sSqlMAJ As String
    ' SUBSTRING FROM 3 FOR LENGTH-3 drops the first two characters and the last one, so a value
    ' stored as ="ABC" (6 characters) becomes ABC. This runs before the SELECTs so the later
    ' 10-character prefix is taken from the cleaned value.
    sSqlMAJ = "  UPDATE TSC_HoteRib SET HoteRib_Rib = SUBSTRING(HoteRib_Rib FROM 3 FOR (LENGTH(HoteRib_Rib)-3)) WHERE HoteRib_Rib LIKE '=%';" & vbCrLf
    sSqlMAJ &= " UPDATE TSC_DiskTg  SET HoteRib_Rib = SUBSTRING(HoteRib_Rib FROM 3 FOR (LENGTH(HoteRib_Rib)-3)) WHERE HoteRib_Rib LIKE '=%';" & vbCrLf
    If Not BDD.ExecuteUpdate(sSqlMAJ, False) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If

    '''''''''''''''''''''''''''''''''''''''''''
    ' On récupère les RIB des hôtes et étabs
    '''''''''''''''''''''''''''''''''''''''''''
    sSql = " SELECT HoteRib_Id, TSC_HoteRib.Hote_Id, (Hote_Elenom || ' ' || Hote_Elepre) AS NomPrenom, HoteRib_Rib "
    sSql &= " FROM TSC_HoteRib "
    sSql &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSC_HoteRib.Hote_Id "
    sSql &= " WHERE HoteRib_Rib IS NOT Null AND LENGTH(TRIM(HoteRib_Rib)) > 0 "
    If bQueRibSansIbanBic Then
      sSql &= " AND (HoteRib_Iban IS NULL OR LENGTH(TRIM(HoteRib_Iban)) = 0) "
      sSql &= " AND (HoteRib_Bic  IS NULL OR LENGTH(TRIM(HoteRib_Bic )) = 0) "
    End If
    ' Only the TSC_HoteRib query excludes rows flagged Cmc7; the TSC_DiskTg query below has no
    ' such filter.
    sSql &= "   AND (HoteRib_Cmc7 IS NULL OR HoteRib_Cmc7 = False) "

    If Not BDD.ExecuteSelect(sSql, "RIBHote", rsRIB, False) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If

    ' All three queries fill the same DataSet rsRIB under different table names, and the loops
    ' below look them up by those names.
    sSql = " SELECT DiskTg_id, TSC_DiskTg.Hote_Id, (Hote_Elenom || ' ' || Hote_Elepre) AS NomPrenom, HoteRib_Rib "
    sSql &= " FROM TSC_DiskTg "
    sSql &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSC_DiskTg.Hote_Id "
    sSql &= " WHERE HoteRib_Rib IS NOT Null AND LENGTH(TRIM(HoteRib_Rib)) > 0 "
    If bQueRibSansIbanBic Then
      sSql &= " AND (HoteRib_Iban IS NULL OR LENGTH(TRIM(HoteRib_Iban)) = 0) "
      sSql &= " AND (HoteRib_Bic  IS NULL OR LENGTH(TRIM(HoteRib_Bic )) = 0) "
    End If
    
    If Not BDD.ExecuteSelect(sSql, "RIBTG", rsRIB, False) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If

    ' Establishment rows are selected when either IBAN or BIC is missing, unlike host rows, which
    ' are all taken unless bQueRibSansIbanBic is set.
    sSql = " SELECT EtabRib_Id, TSC_EtabRib.Etab_Id, Etab_Nom, EtabRib_Num_Tresor "
    sSql &= " FROM TSC_EtabRib "
    sSql &= "   INNER JOIN TSF_Etab ON TSF_Etab.Etab_Id = TSC_EtabRib.Etab_Id "
    sSql &= " WHERE EtabRib_Num_Tresor IS NOT Null AND LENGTH(TRIM(EtabRib_Num_Tresor)) > 0 "
    sSql &= "   AND ( "
    sSql &= "         (EtabRib_Iban IS NULL OR LENGTH(TRIM(EtabRib_Iban)) = 0 )"
    sSql &= "       OR "
    sSql &= "         (EtabRib_Bic IS NULL OR LENGTH(TRIM(EtabRib_Bic)) = 0 )"
    sSql &= "       ) "
    ' "AND False" makes the establishment query return no rows while still running it, so the
    ' RIBEtab table is requested like the others but contributes nothing to the loop further down.
    If bQueRibSansIbanBic Then
      sSql &= " AND False "
    End If
    If Not BDD.ExecuteSelect(sSql, "RIBEtab", rsRIB, False) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If

    ' Returning here avoids loading the BIC reference data when there is nothing to convert.
    If rsRIB.Tables("RIBHote").Rows.Count = 0 AndAlso rsRIB.Tables("RIBTG").Rows.Count = 0 AndAlso rsRIB.Tables("RIBEtab").Rows.Count = 0 Then Return True

    ' The failure message asks the user to check the internet connection, so this step is treated
    ' as able to fail for network reasons; the whole conversion is abandoned in that case.
    If Not InitialiserCodesBIC(True) Then
      MessageBox.Show("Erreur de récupération du fichier contenant les codes BIC servant à convertir les RIB en IBAN/BIC." & vbCrLf & vbCrLf & "Veuillez vérifier votre connexion à internet.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If

    sEntiteaParcourir = ""
    sCodeIBANaParcourir = ""
    sBanqueGuichetaParcourir = ""
    ' Each mode writes to its own file name, so one mode's report does not overwrite the other's.
    sNomFichErreur = "Erreur de Rib vers IBAN-BIC.csv"
    If bQueRibSansIbanBic Then sNomFichErreur = "Erreur de Rib vers IBAN-BIC - pour les non déjà convertis.csv"
    sFichErreur = GetFolderPath(Environment.SpecialFolder.Desktop) & "\" & sNomFichErreur
    iNbRibNonTransformes = 0
    Dim fichErreur As StreamWriter = Nothing

    ' Deleting any earlier report makes the File.Exists checks below mean "at least one failure in
    ' this run", which also drives the final warning.
    If File.Exists(sFichErreur) Then File.Delete(sFichErreur)

    '''''''''''''''''''''''''''''''''''
    ' On parcourt les enregistrements 
    '''''''''''''''''''''''''''''''''''
    For Each rRow As DataRow In rsRIB.Tables("RIBHote").Rows

      '''''''''''''''''''''''
      ' On récupère le Iban 
      '''''''''''''''''''''''
      If rRow("HoteRib_Rib").ToString.Length > 10 AndAlso GetBICPaysDepuisBanqueGuichet(rRow("HoteRib_Rib").substring(0, 10), sEntiteaParcourir, sBanqueGuichetaParcourir) Then
        ' Reached only when the RIB has more than 10 characters and GetBICPaysDepuisBanqueGuichet
        ' accepted its first 10. The code then reads sEntiteaParcourir and
        ' sBanqueGuichetaParcourir, relying on that call to have set them. The full RIB and
        ' sEntiteaParcourir go to GetIBANDepuisRIB, and sBanqueGuichetaParcourir is what gets
        ' written to the BIC column.
        sCodeIBANaParcourir = GetIBANDepuisRIB(rRow("HoteRib_Rib"), sEntiteaParcourir)

        ' An empty IBAN or BIC after a successful lookup aborts the whole run rather than being
        ' logged like an unknown bank. Rows updated before this one remain updated.
        If sCodeIBANaParcourir Is Nothing OrElse sCodeIBANaParcourir.Length = 0 Then
          MessageBox.Show("Erreur de conversion du RIB '" & rRow("HoteRib_Rib") & "' de " & rRow("NomPrenom") & " en IBAN.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        ElseIf sBanqueGuichetaParcourir Is Nothing OrElse sBanqueGuichetaParcourir.Length = 0 Then
          MessageBox.Show("Erreur de détermination du code BIC depuis le RIB '" & rRow("HoteRib_Rib") & "' de " & rRow("NomPrenom") & ".", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        End If

        '''''''''''''''''''''''''''
        ' on met à jour le Iban
        '''''''''''''''''''''''''''
        sSql = "  UPDATE TSC_HoteRib "
        sSql &= " SET "
        sSql &= "   HoteRib_Iban = " & ToTxtBDD(sCodeIBANaParcourir) & ", "
        sSql &= "   HoteRib_Bic  = " & ToTxtBDD(sBanqueGuichetaParcourir)
        ' The row is matched by HoteRib_Id from the SELECT, so only the one RIB record is changed
        ' even when a host has several.
        sSql &= " WHERE HoteRib_Id = " & rRow("HoteRib_Id")

        If Not BDD.ExecuteUpdate(sSql, False) Then
          MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        End If
      Else
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' le RIB n'a pas permis de déterminer les 2 premier chiffres (banque et pays)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''

        If Not File.Exists(sFichErreur) Then
          ' The header and column line are written only when the file is first created. Each entry
          ' below then reopens the file in append mode and closes it right away, so the file is
          ' complete on disk whenever the loop stops.
          fichErreur = New StreamWriter(sFichErreur, False, Encoding.Default)
          fichErreur.WriteLine("Le RIB des personnes suivantes n'a pas donné un couple IBAN/BIC correct.")
          fichErreur.WriteLine("Veuillez vérifier ces codes (en redemandant l'IBAN/BIC aux parents).")
          fichErreur.WriteLine("")
          fichErreur.WriteLine("""NomPrenom"";""RIB""")
          fichErreur.Flush()
          fichErreur.Close()
        End If
        ' Entries are quoted and separated by ";" to match the header line "NomPrenom";"RIB".
        fichErreur = New StreamWriter(sFichErreur, True, Encoding.Default)
        fichErreur.WriteLine("""" & rRow("NomPrenom") & """;""" & rRow("HoteRib_Rib") & """")
        fichErreur.Flush()
        fichErreur.Close()

        ' RIBs of 10 characters or fewer also end up here, because the length test fails before
        ' any lookup.
        iNbRibNonTransformes += 1
      End If

    Next

    ' Same steps as the host loop, but it updates TSC_DiskTg by DiskTg_Id. The lookup variables
    ' carry over from the previous loop and are overwritten on each successful lookup.
    For Each rRow As DataRow In rsRIB.Tables("RIBTG").Rows

      '''''''''''''''''''''''
      ' On récupère le Iban 
      '''''''''''''''''''''''
      If rRow("HoteRib_Rib").ToString.Length > 10 AndAlso GetBICPaysDepuisBanqueGuichet(rRow("HoteRib_Rib").substring(0, 10), sEntiteaParcourir, sBanqueGuichetaParcourir) Then
        sCodeIBANaParcourir = GetIBANDepuisRIB(rRow("HoteRib_Rib"), sEntiteaParcourir)

        If sCodeIBANaParcourir Is Nothing OrElse sCodeIBANaParcourir.Length = 0 Then
          MessageBox.Show("Erreur de conversion du RIB '" & rRow("HoteRib_Rib") & "' de " & rRow("NomPrenom") & " en IBAN.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        ElseIf sBanqueGuichetaParcourir Is Nothing OrElse sBanqueGuichetaParcourir.Length = 0 Then
          MessageBox.Show("Erreur de détermination du code BIC depuis le RIB '" & rRow("HoteRib_Rib") & "' de " & rRow("NomPrenom") & ".", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        End If

        '''''''''''''''''''''''''''
        ' on met à jour le Iban
        '''''''''''''''''''''''''''
        sSql = "  UPDATE TSC_DiskTg "
        sSql &= " SET "
        sSql &= "   HoteRib_Iban = " & ToTxtBDD(sCodeIBANaParcourir) & ", "
        sSql &= "   HoteRib_Bic  = " & ToTxtBDD(sBanqueGuichetaParcourir)
        sSql &= " WHERE DiskTg_Id = " & rRow("DiskTg_Id")

        If Not BDD.ExecuteUpdate(sSql, False) Then
          MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        End If
      Else
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' le RIB n'a pas permis de déterminer les 2 premier chiffres (banque et pays)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''

        If Not File.Exists(sFichErreur) Then
          fichErreur = New StreamWriter(sFichErreur, False, Encoding.Default)
          fichErreur.WriteLine("Le RIB des personnes suivantes n'a pas donné un couple IBAN/BIC correct.")
          fichErreur.WriteLine("Veuillez vérifier ces codes (en redemandant l'IBAN/BIC aux parents).")
          fichErreur.WriteLine("")
          fichErreur.WriteLine("""NomPrenom"";""RIB""")
          fichErreur.Flush()
          fichErreur.Close()
        End If
        fichErreur = New StreamWriter(sFichErreur, True, Encoding.Default)
        fichErreur.WriteLine("""" & rRow("NomPrenom") & """;""" & rRow("HoteRib_Rib") & """")
        fichErreur.Flush()
        fichErreur.Close()

        iNbRibNonTransformes += 1
      End If

    Next

    ' Establishment loop: the RIB comes from EtabRib_Num_Tresor and the error text names the
    ' establishment instead of a person.
    For Each rRow As DataRow In rsRIB.Tables("RIBEtab").Rows

      '''''''''''''''''''''''''''''''''''''''
      ' On récupère le Iban et BIC
      '''''''''''''''''''''''''''''''''''''''
      If rRow("EtabRib_Num_Tresor").ToString.Length > 10 AndAlso GetBICPaysDepuisBanqueGuichet(rRow("EtabRib_Num_Tresor").substring(0, 10), sEntiteaParcourir, sBanqueGuichetaParcourir) Then
        sCodeIBANaParcourir = GetIBANDepuisRIB(rRow("EtabRib_Num_Tresor"), sEntiteaParcourir)

        If sCodeIBANaParcourir Is Nothing OrElse sCodeIBANaParcourir.Length = 0 Then
          MessageBox.Show("Erreur de conversion du RIB '" & rRow("EtabRib_Num_Tresor") & "' de l'établissement " & rRow("Etab_Nom") & " en IBAN.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        ElseIf sBanqueGuichetaParcourir Is Nothing OrElse sBanqueGuichetaParcourir.Length = 0 Then
          MessageBox.Show("Erreur de détermination du code BIC depuis le RIB '" & rRow("EtabRib_Num_Tresor") & "' de l'établissement " & rRow("Etab_Nom") & ".", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        End If

        '''''''''''''''''''''''''''
        ' on met à jour le Iban
        '''''''''''''''''''''''''''
        sSql = "  UPDATE TSC_EtabRib "
        sSql &= " SET "
        sSql &= "   EtabRib_Iban = " & ToTxtBDD(sCodeIBANaParcourir) & ", "
        sSql &= "   EtabRib_Bic  = " & ToTxtBDD(sBanqueGuichetaParcourir)
        sSql &= " WHERE EtabRib_Id = " & rRow("EtabRib_Id")

        If Not BDD.ExecuteUpdate(sSql, False) Then
          MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        End If
      Else
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''
        ' le RIB n'a pas permis de déterminer les 2 premier chiffres (banque et pays)
        ''''''''''''''''''''''''''''''''''''''''''''''''''''''

        If Not File.Exists(sFichErreur) Then
          fichErreur = New StreamWriter(sFichErreur, False, Encoding.Default)
          fichErreur.WriteLine("Le RIB des personnes suivantes n'a pas donné un couple IBAN/BIC correct.")
          fichErreur.WriteLine("Veuillez vérifier ces codes (en redemandant l'IBAN/BIC aux parents).")
          fichErreur.WriteLine("")
          fichErreur.WriteLine("""NomPrenom"";""RIB""")
          fichErreur.Flush()
          fichErreur.Close()
        End If
        fichErreur = New StreamWriter(sFichErreur, True, Encoding.Default)
        ' The name column is prefixed with "Etablissement : " so establishment lines can be told
        ' apart from host lines in the shared file.
        fichErreur.WriteLine("""Etablissement : " & rRow("Etab_Nom") & """;""" & rRow("EtabRib_Num_Tresor") & """")
        fichErreur.Flush()
        fichErreur.Close()

        iNbRibNonTransformes += 1
      End If
    Next

    ' The file exists only if at least one row failed in this run, so iNbRibNonTransformes is at
    ' least 1 here; 1 gives the singular sentence and, for example, 3 gives "3 RIB n'ont pas pu
    ' être convertis".
    If File.Exists(sFichErreur) Then
      Dim sMsgErreur As String = ""
      If iNbRibNonTransformes = 1 Then
        sMsgErreur = "1 RIB n'a pas pu être converti en couple IBAN/BIC."
      Else
        sMsgErreur = iNbRibNonTransformes & " RIB n'ont pas pu être convertis en couple IBAN/BIC."
      End If
      sMsgErreur &= vbCrLf & vbCrLf & "Un fichier contenant la liste va s'ouvrir."
      sMsgErreur &= vbCrLf & "(Il est sur votre bureau sous le nom '" & sNomFichErreur & "')."
      sMsgErreur &= vbCrLf & vbCrLf & "ATTENTION !!!"
      sMsgErreur &= vbCrLf & "VOUS DEVEZ CORRIGER CES ANOMALIES MANUELLEMENT."
      MessageBox.Show(sMsgErreur, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
      ' Process.Start on a .csv path opens it with the application associated with that extension.
      ' The pause that follows only delays the return and does not wait for that application to
      ' close.
      Diagnostics.Process.Start(sFichErreur)
      ' on attend quelques secondes que le fichier s'ouvre
      Threading.Thread.Sleep(3000)
    End If
    ' True is returned even when some RIBs were logged as unconverted; callers learn about those
    ' only through the warning and the file.
    Return True

  End Function

  ''' <summary>
  ''' Returns True when at least one host has Hote_Fiche_Bloque set. A database error shows a
  ''' message and returns False, and any exception is also turned into False, so False does not
  ''' distinguish "none blocked" from "query failed".
  ''' </summary>
  Public Shared Function UseFicheBloquee() As Boolean
    Try
      Dim rsFicheBloquee As New DataSet
      Dim sRequeteSQL As String = "SELECT Hote_Id FROM TSF_Hote WHERE Hote_Fiche_Bloque = true"
      If Not BDD.ExecuteSelect(sRequeteSQL, "FicheBloquee", rsFicheBloquee) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return False
      Else
        ' Only the presence of rows matters; the selected Hote_Id values are not used.
        Return (rsFicheBloquee.Tables("FicheBloquee").Rows.Count > 0)
      End If
    Catch ex As Exception
      ' The exception is discarded without a message, unlike the ExecuteSelect failure branch
      ' above.
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Same pattern as UseFicheBloquee, for hosts with Hote_Cache set; errors and exceptions also
  ''' give False.
  ''' </summary>
  Public Shared Function UseFicheCachee() As Boolean
    Try
      Dim rsFicheCachee As New DataSet
      Dim sRequeteSQL As String = "SELECT Hote_Id FROM TSF_Hote WHERE Hote_Cache = true"
      If Not BDD.ExecuteSelect(sRequeteSQL, "FicheCachee", rsFicheCachee) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return False
      Else
        Return (rsFicheCachee.Tables("FicheCachee").Rows.Count > 0)
      End If
    Catch ex As Exception
      Return False
    End Try
  End Function

  ''' <summary>
  ''' Deletes a host's restaurant right for an application when that right is the only one the host
  ''' has for that application and it equals the default right of the host's regime. Returns True
  ''' when there is nothing to delete or the delete succeeds.
  ''' </summary>
  Public Shared Function V46_NettoyerHoteDroitsResto() As Boolean
    Dim rsDroitsResto As New DataSet
    Dim sSql As String

    ' Grouping by host, application, regime and default right makes lst_DroitResto_Id list every
    ' right the host holds for that application as text. For example, with a default of 7, a host
    ' holding only 7 gets "7", while a host holding 7 and 9 gets a two-value list.
    sSql = "  SELECT TSF_HoteDroitResto.Hote_Id, TSF_DroitResto.Appli_Id, TSF_Hote.Regime_Id, Droit_Defaut.DroitResto_Id, group_concat(TSF_HoteDroitResto.DroitResto_Id::text) AS lst_DroitResto_Id"
    sSql &= " FROM TSF_HoteDroitResto"
    sSql &= "   INNER JOIN TSF_Hote on TSF_Hote.Hote_Id = TSF_HoteDroitResto.Hote_Id"
    sSql &= "   INNER JOIN TSF_DroitResto on TSF_DroitResto.DroitResto_Id = TSF_HoteDroitResto.DroitResto_Id"
    sSql &= "   LEFT JOIN "
    sSql &= "   ("
    sSql &= "     SELECT TSF_DroitResto.Appli_Id, TSF_RegimeDroitResto.Regime_Id, TSF_RegimeDroitResto.DroitResto_Id"
    sSql &= "     FROM TSF_RegimeDroitResto"
    sSql &= "       INNER JOIN TSF_DroitResto on TSF_DroitResto.DroitResto_Id = TSF_RegimeDroitResto.DroitResto_Id"
    ' LEFT JOIN keeps hosts whose regime has no default for the application; their DroitResto_Id
    ' is then null and cannot match a non-empty list in the comparison below.
    sSql &= "   ) AS Droit_Defaut on Droit_Defaut.Appli_Id = TSF_DroitResto.Appli_Id and Droit_Defaut.Regime_Id = TSF_Hote.Regime_Id"
    sSql &= " GROUP BY TSF_HoteDroitResto.Hote_Id, TSF_DroitResto.Appli_Id, TSF_Hote.Regime_Id, Droit_Defaut.DroitResto_Id"


    If Not BDD.ExecuteSelect(sSql, "DroitsResto", rsDroitsResto, False) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If

    Dim sValeurs As String = ""
    For Each rRow As DataRow In rsDroitsResto.Tables("DroitsResto").Rows
      ' The string comparison is true only when the list has a single id equal to the default: "7"
      ' matches 7, but a list such as "7,9" does not, so those rights are kept.
      If rRow("DroitResto_Id").ToString.Trim = rRow("lst_DroitResto_Id").ToString.Trim Then
        If sValeurs.Length > 0 Then sValeurs &= ","
        sValeurs &= "(" & rRow("Hote_Id") & "," & rRow("DroitResto_Id") & ")"
      End If
    Next

    If sValeurs.Length > 0 Then
      sSql = "  DELETE FROM TSF_HoteDroitResto "
      ' All matching pairs are deleted in one statement using a row-value IN list such as
      ' ((12,7),(15,7)). It is skipped when no pair matched, because an empty IN list would not be
      ' valid SQL.
      sSql &= " WHERE (Hote_Id, DroitResto_Id) IN (" & sValeurs & ")"
      If Not BDD.ExecuteDelete(sSql, False) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return False
      End If
    End If

    Return True
  End Function

  ''' <summary>
  ''' Migration step that runs its helpers in order, stopping with False at the first one that
  ''' fails. The article is created first, then the "70888" account, then the account from
  ''' RecupererCompte4_ArticleAVendre. The last two ids are linked, and then both accounts and the
  ''' article id go to ConsommerSoldesPositifs_ArticleAVendre. Steps that succeeded before a failure
  ''' are not reverted here.
  ''' </summary>
  Public Shared Function V47_PreparerComptesEtSoldesArticleAVendre() As Boolean
    ''''''''''''''''''''''
    '  Préparer la mise en service des badges
    ''''''''''''''''''''''
    Dim iID_ArticleAVendre_Badge As Integer = Creer_ArticleAVendre("BADGE", "Badge", 500)
    ' Creer_ArticleAVendre returns -1 on failure, so any id below 1 stops the sequence.
    If iID_ArticleAVendre_Badge < 1 Then Return False

    ' InsertCompte is judged the same way: an id below 1 is treated as failure.
    Dim iID_Compte3_Caisse_ArticlesAVendre As Integer = Journal.InsertCompte("Caisse Article", "70888", True, "")
    If iID_Compte3_Caisse_ArticlesAVendre < 1 Then Return False

    ' The "47182" account id is used both for the link and for consuming balances, so it must be
    ' valid before either call.
    Dim iID_Compte4_Caisse_ArticlesAVendre As Integer = RecupererCompte4_ArticleAVendre("Badges", "47182")
    If iID_Compte4_Caisse_ArticlesAVendre < 1 Then Return False

    ' The link must exist before the balance step, which receives the same two account ids.
    If Not AjouterLiaisonCpt_ArticleAVendre(iID_Compte4_Caisse_ArticlesAVendre, iID_Compte3_Caisse_ArticlesAVendre) Then Return False

    ' The badge article id created at the start is passed here together with both accounts.
    If Not ConsommerSoldesPositifs_ArticleAVendre(iID_Compte4_Caisse_ArticlesAVendre, iID_Compte3_Caisse_ArticlesAVendre, iID_ArticleAVendre_Badge) Then Return False

    Return True
  End Function
  ''' <summary>
  ''' Creates one ART_Article row with the given code, name and sale price, and returns its new id,
  ''' or -1 after showing the database error. Cost price and Tva_Id are stored as Null.
  ''' </summary>
  Private Shared Function Creer_ArticleAVendre(ByVal sCode As String, ByVal sNom As String, ByVal iPrixVente As Integer) As Integer

    Dim rsId As New DataSet
    ' The id is reserved through NextId('ART_Article') before the INSERT, so the caller gets the
    ' id without a second query. If the INSERT fails, that id has already been used up.
    If Not BDD.ExecuteStoredProcedure("SELECT NextId('ART_Article')", rsId, False) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return -1
    End If
    ' The id is read from the first column of the first row of the first table that the call
    ' returned.
    Dim iID_ArticleAVendre_Badge As Integer = rsId.Tables(0).Rows(0)(0)
    Dim sSql As String = "INSERT INTO ART_Article "
    sSql &= "(Article_Id, Article_Code, Article_Nom, Article_Prix_Vente, Article_Prix_Revient, Tva_Id) "
    sSql &= "VALUES ("
    sSql &= iID_ArticleAVendre_Badge & ", "
    sSql &= ToTxtBDD(sCode) & ", "
    sSql &= ToTxtBDD(sNom) & ", "
    sSql &= iPrixVente & ", "
    ' The two Null values fill Article_Prix_Revient and Tva_Id, in the order of the column list
    ' above.
    sSql &= "Null, "
    sSql &= "Null "
    sSql &= ")"
    If Not BDD.ExecuteInsert(sSql, False) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return -1
    End If
    ' The returned value is the reserved id, so it is always at least what NextId produced when
    ' the INSERT succeeded.
    Return iID_ArticleAVendre_Badge
  End Function


#End Region


End Class
