Imports System.ServiceProcess
Imports VELRELIA.Message

Partial Public Class Data

#Region "Déclaration des variables"

#End Region

#Region "IsPcDeveloppement"

  ''' <summary>
  ''' ** ATTENTION fonction à usage uniquement interne **
  ''' <para>Indique si le nom du PC spécifié est un des PC de dev connu par la "machine"... à mettre à jour le cas échéant !</para>
  ''' </summary>
  Public Shared Function IsPcDeveloppement(sPcName As String) As Boolean
    ' The name is upper-cased before comparing, so case does not matter. A Nothing name throws.
    If sPcName.ToUpper = "PC_DEV_01" Then Return True
    If sPcName.ToUpper = "PC_DEV_02" Then Return True
    If sPcName.ToUpper = "PC_DEV_03" Then Return True
    If sPcName.ToUpper = "PC_DEV_04" Then Return True
    If sPcName.ToUpper = "PC_DEV_05" Then Return True
    Return False
  End Function

#End Region

#Region "IsPcServeur"
  ''' <summary>
  ''' indique si c'est un pc serveur
  ''' </summary>
  Public Shared Function IsPcServeur() As Boolean
    Dim dsDs As New DataSet()
    Dim usComputer As String = Conversion.Convert.GetComputerName("")
    Dim sSql As String = "" _
                       & "SELECT Pc_Nom" _
                       & " FROM ZZZ_Pc" _
                       & " WHERE Pc_Serveur = True" _
                       & " AND Pc_Nom = " & Conversion.Convert.ToTxtBDD(usComputer)

    ' A query error returns False silently, unlike the other helpers.
    If Not BDD.ExecuteSelect(sSql, "pc", dsDs) Then
      Return False
    End If

    Return dsDs.Tables(0).Rows.Count > 0
  End Function
#End Region

#Region "IsPresent"
  ''' <summary>
  ''' The guest's own establishment is read from TSF_Hote, and both the holiday and working-day
  ''' checks apply.
  ''' </summary>
  Public Shared Function IsPresent(_Hote_Id As Integer, _Jour As Date) As Boolean
    Return IsPresent(_Hote_Id, _Jour, True, True)
  End Function

  Public Shared Function IsPresent(_Hote_Id As Integer, _Etab_Id As Integer, _Jour As Date) As Boolean
    Return IsPresent(_Hote_Id, _Etab_Id, _Jour, True, True, True)
  End Function

  Public Shared Function IsPresent(_Hote_Id As Integer, _Jour As Date, _Vacances As Boolean, _JoursOuvres As Boolean) As Boolean
    Dim dsHote As New DataSet
    Dim sSql As String

    sSql = "SELECT Etab_Id, Hote_Date_Sortie "
    sSql &= "FROM TSF_Hote "
    sSql &= "WHERE Hote_Id = " & _Hote_Id & " "

    If Not BDD.ExecuteSelect(sSql, "Liste", dsHote) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Exit Function
    End If

    ' An unknown Hote_Id returns no row, and Rows(0) then throws. On a query error the function
    ' exits with the default False.
    Return IsPresent(_Hote_Id, Conversion.Convert.SiDbNull(dsHote.Tables(0).Rows(0)("Hote_Date_Sortie"), Conversion.Convert.RetourDbNull.DateMin), CInt(dsHote.Tables(0).Rows(0)("Etab_Id")), _Jour, _Vacances, _JoursOuvres, True)
  End Function

  ''' <summary>
  ''' Indique si un rationnaire est présent dans un établissement à une date donnée en fonction :
  ''' <para>- des jours de vacances scolaires / P. publiques </para>
  ''' <para>- du calendrier de pré-inscription</para>
  ''' </summary>
  ''' <returns>False en cas d'erreur</returns>
  Public Shared Function IsPresent(_Hote_Id As Integer, _Etab_Id As Integer, _Jour As Date, _Vacances As Boolean, _JoursOuvres As Boolean, Optional _WithRapport As Boolean = True) As Boolean
    Dim dsHote As New DataSet
    Dim sSql As String

    sSql = "SELECT Hote_Date_Sortie "
    sSql &= "FROM TSF_Hote "
    sSql &= "WHERE Hote_Id = " & _Hote_Id & " "

    If Not BDD.ExecuteSelect(sSql, "Liste", dsHote) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Exit Function
    End If

    Return IsPresent(_Hote_Id, Conversion.Convert.SiDbNull(dsHote.Tables(0).Rows(0)("Hote_Date_Sortie"), Conversion.Convert.RetourDbNull.DateMin), _Etab_Id, _Jour, _Vacances, _JoursOuvres, _WithRapport)
  End Function

  ''' <summary>
  ''' Indique si un rationnaire est présent dans son établissement à une date donnée en fonction :
  ''' <para>- des jours de vacances scolaires / P. publiques </para>
  ''' <para>- du calendrier de pré-inscription</para>
  ''' </summary>
  ''' <returns>False en cas d'erreur</returns>
  Public Shared Function IsPresent(_Hote_Id As Integer, _Date_Sortie As Date, _Etab_Id As Integer, _Jour As Date) As Boolean
    Return IsPresent(_Hote_Id, _Date_Sortie, _Etab_Id, _Jour, True, True)
  End Function

  ''' <summary>
  ''' Indique si un rationnaire est présent dans son établissement à une date donnée en fonction :
  ''' <para>- des jours de vacances scolaires / P. publiques </para>
  ''' <para>- du calendrier de pré-inscription</para>
  ''' </summary>
  ''' <returns>False en cas d'erreur</returns>
  Public Shared Function IsPresent(_Hote_Id As Integer, _Date_Sortie As Date, _Etab_Id As Integer, _Jour As Date, _Vacances As Boolean, _JoursOuvres As Boolean, Optional _WithRapport As Boolean = True) As Boolean
    Dim bOpen As Boolean
    Dim dsPlanning As New DataSet

    '12/02/2019 - Verif Date sortie
    If _Date_Sortie <> Nothing AndAlso _Date_Sortie < _Jour Then
      If _WithRapport Then _
        Rapport.Add(rmAnomalie.GetString(22), Drawing.Color.Red)
      Return False
    End If

    ' With both flags set, the school calendar decides. With one flag, only holidays or only
    ' working days are checked. With neither flag, the establishment counts as open.
    If _Vacances And _JoursOuvres Then
      bOpen = IsJourEcole(_Etab_Id, _Jour)
    ElseIf _Vacances Then
      bOpen = Not IsJourVacances(_Etab_Id, _Jour)
    ElseIf _JoursOuvres Then
      bOpen = IsJourOuvre(_Etab_Id, _Jour)
    Else
      bOpen = True
    End If

    If Not bOpen Then
      If _WithRapport Then _
        Rapport.Add(rmAnomalie.GetString(18), Drawing.Color.Red)
      Return False
    End If

    ' The planning table is consulted only when the UsePlanning parameter is on.
    If ListParametre("UsePlanning").Parametre_Valeur Then
      Dim sSql As String

      sSql = "SELECT * "
      sSql &= "FROM TSF_PlanningPresence "
      sSql &= "WHERE Hote_Id = " & _Hote_Id & " "

      If Not BDD.ExecuteSelect(sSql, "Liste", dsPlanning) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Exit Function
      End If
      ' The planning only restricts guests who have at least one planning row. Guests without rows
      ' are present on every open day.
      If dsPlanning.Tables(0).Rows.Count > 0 Then
        'il y a un planning pour ce rationnaire, il doit etre present a cette date
        If dsPlanning.Tables(0).Select("PlanningPresence_Date = '" & _Jour.ToShortDateString & "'").Length > 0 Then
          Return True
        Else
          If _WithRapport Then _
            Rapport.Add(rmAnomalie.GetString(5), Drawing.Color.Red)
          Return False
        End If
      Else
        'il n'y a pas de planning pour ce rationnaire
        Return True
      End If
    Else
      'le planning n'est pas actif.
      'si l'etablissement est ouvert (IsOpen) alors la personne est presente
      Return True
    End If
  End Function
#End Region

#Region "IsEtabExist"
  Public Shared Function IsEtabExist(ByVal NumEtab As Integer) As Boolean
    Dim dsDs As New DataSet
    Dim sSql As String

    sSql = "SELECT EtabInfos_Code_2p5 "
    sSql = sSql & "FROM TSF_EtabInfos "
    ' This compares the last three characters of the code with NumEtab. For example, with a
    ' 7-character code, SUBSTRING starts at 7 - 3 + 1 = 5.
    sSql = sSql & "WHERE SUBSTRING(EtabInfos_Code_2p5, (LENGTH(EtabInfos_Code_2p5) - 3) + 1) = " & NumEtab & " "

    If Not BDD.ExecuteSelect(sSql, "Etablissement", dsDs) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    Else
      Return dsDs.Tables(0).Rows.Count > 0
    End If

  End Function
#End Region

#Region "IsTypeHoteModifiable"
  Public Overloads Shared Function IsTypeHoteModifiable(ByVal Hote_Id As Integer, ByVal newTypeHote As TypeHote, Optional ByRef strError As String = Nothing) As Boolean
    Dim dsDs As New DataSet
    Dim sSql As String

    sSql = "SELECT COUNT (Creance_Id) as NbCreance "
    sSql = sSql & "FROM DRC_Creance "
    sSql = sSql & "WHERE Hote_Id = " & Hote_Id & " "

    If Not BDD.ExecuteSelect(sSql, "Creance", dsDs) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    Else
      ' Any existing debt blocks the change, whatever newTypeHote is. The message is appended only
      ' when the caller passes a non-Nothing strError, and a plural "s" is added above one debt.
      If dsDs.Tables(0).Rows(0)("NbCreance") > 0 Then
        If strError IsNot Nothing Then
          strError &= ControlChars.CrLf & "Cet hôte possède " & dsDs.Tables(0).Rows(0)("NbCreance") & " créance" & IIf(dsDs.Tables(0).Rows(0)("NbCreance") > 1, "s", "") & " dans les Droits Constatés"
        End If
        Return False
      Else
        Return True
      End If
    End If

  End Function
#End Region

#Region "GetCode2p5PremierEtablissement"
  Public Shared Function GetCode2p5PremierEtablissement() As Integer
    Dim dsDs As New DataSet
    Dim code As Integer
    Dim sSql As String

    code = 0

    'récupère les 4 1ers digits de l'établissement pour déterminer le préc de l'ID
    sSql = "  SELECT EtabInfos_Code_2p5 "
    sSql &= " FROM TSF_Etab "
    sSql &= "   INNER JOIN TSF_EtabInfos ON TSF_Etab.EtabInfos_Id = TSF_EtabInfos.EtabInfos_Id "
    sSql &= " ORDER BY TSF_Etab.Etab_Id"

    If Not BDD.ExecuteSelect(sSql, "Liste", dsDs) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      ' Returns -1 on a query error and 0 when there is no establishment or the code is null. The
      ' ORDER BY makes the first row the lowest Etab_Id.
      Return -1
    End If

    If dsDs.Tables(0).Rows.Count > 0 Then
      code = Conversion.Convert.SiDbNull(dsDs.Tables(0).Rows(0)("EtabInfos_Code_2p5"), Conversion.Convert.RetourDbNull.Zero)
    End If

    Return code

  End Function
#End Region

#Region "GetHeureTraitementParDefaut"
  Public Shared Function GetHeureTraitementParDefaut() As String
    ' The string "0000" converts to 0. With no establishment configured, the default time is
    ' therefore 01:00.
    Dim Code2p5 As Integer = "0000"
    Dim ListeEtab As Dictionary(Of Int64, TSF_EtabConfig)

    Try
      ListeEtab = ListEtabConfig
      ' Only the first entry of ListEtabConfig is read.
      For Each Etab_Id As Integer In ListeEtab.Keys
        Code2p5 = ListeEtab(Etab_Id).EtabInfos_Code_2p5
        Exit For
      Next

      ' Calcul de l'heure de traitement par défaut en fonction du code de l'établissement
      ' Le traitement général doit être lancé à 1h du matin. On décale les heures de traitement 
      ' par défaut afin d'éviter les charges brutales sur le réseau et serveur (lancement de plusieurs traitements à
      ' l'heure pile). Cette heure est calculée à partir du code du premier établissement.
      Dim LesSecondes As Integer
      Dim LHeure_De_Traitement As Date
      ' The base time is 01:00, so the result is 01:00 plus 3 seconds per code unit. For example,
      ' code 120 gives 360 s, which is 01:06. "HH:mm" keeps only the time of day, so a total of
      ' 24 h or more wraps past midnight.
      LesSecondes = 3 * Code2p5
      LHeure_De_Traitement = New Date(1, 1, 1, 1, 0, 0)
      GetHeureTraitementParDefaut = LHeure_De_Traitement.AddSeconds(LesSecondes).ToString("HH:mm")
    Catch ex As Exception
      'un problème dans le calcul d'heure par défaut
      GetHeureTraitementParDefaut = "01:00"
    End Try

  End Function
#End Region

#Region "GetMntEncaissAttente"
  Public Shared Function GetMntEncaissAttente(_AppliCompte As Integer, _Hote_Id As Integer, _Etab_Id As Integer, _TypeHote As TypeHote) As Integer
    Dim iCompte_Id As Integer
    Dim dsDs As New DataSet
    Dim sSql As String

    ' A negative value is an account id passed negated, so -42 selects account 42. Otherwise the
    ' default cash account for the establishment is used.
    If _AppliCompte = Appli.Creance Then
      iCompte_Id = -1
    ElseIf _AppliCompte < 0 Then
      iCompte_Id = _AppliCompte * -1
    Else
      iCompte_Id = GetDefaultCompte(_Etab_Id, GetCompteAffect(_AppliCompte, _TypeHote), Kiosk.MoyenPaiement.Espece)
    End If

    sSql = " SELECT Sum (encaiss_mnt) as Montant"
    sSql &= " From KSK_Encaiss"
    sSql &= " WHERE Hote_Id = " & _Hote_Id
    sSql &= " AND Compte_Id = " & iCompte_Id

    If Not BDD.ExecuteSelect(sSql, "Encaiss", dsDs) Then
      ' After the message, the function ends without a Return and yields 0. A SUM over no rows is
      ' NULL and is also returned as 0.
      MessageBox.Show(BDD.ErrorMessage, "KIOSK", MessageBoxButtons.OK, MessageBoxIcon.Error)
    Else
      ' pas d'erreur
      Return IIf(IsDBNull(dsDs.Tables(0).Rows(0).Item(0)), 0, dsDs.Tables(0).Rows(0).Item(0))
    End If
  End Function
#End Region

#Region "GetMntPrelevAttente"
  Public Shared Function GetMntPrelevAttente(_AppliCompte As Integer, _Hote_Id As Integer, _Etab_Id As Integer, _TypeHote As TypeHote) As Integer
    Dim iCompte_Id, iMontant As Integer
    Dim dsDs As New DataSet
    Dim sSql As String

    ' The same account selection rules apply as in GetMntEncaissAttente.
    If _AppliCompte = Appli.Creance Then
      iCompte_Id = -1
    ElseIf _AppliCompte < 0 Then
      iCompte_Id = _AppliCompte * -1
    Else
      iCompte_Id = GetDefaultCompte(_Etab_Id, GetCompteAffect(_AppliCompte, _TypeHote), Kiosk.MoyenPaiement.Espece)
    End If

    sSql = " SELECT Sum(Prelev_Mnt) as Montant"
    sSql &= " From KSK_Prelev"
    sSql &= " WHERE Hote_Id =" & _Hote_Id
    sSql &= "	AND Compte_Id = " & iCompte_Id

    If Not BDD.ExecuteSelect(sSql, "Prelev", dsDs) Then
      MessageBox.Show(BDD.ErrorMessage, "KIOSK", MessageBoxButtons.OK, MessageBoxIcon.Error)
    Else
      ' pas d'erreur
      iMontant = IIf(IsDBNull(dsDs.Tables(0).Rows(0).Item(0)), 0, dsDs.Tables(0).Rows(0).Item(0))

      ' TSC_DiskTG is queried only when the KSK_Prelev sum is 0. A non-zero KSK_Prelev amount is
      ' returned without adding the DiskTG rows.
      If iMontant = 0 Then
        sSql = " SELECT Sum(DiskTG_Mnt) as Montant"
        sSql &= " From TSC_DiskTG"
        sSql &= " WHERE Hote_Id = " & _Hote_Id
        sSql &= "	AND DiskTG_Prelevement = True"
        ' For the debt application, rows are matched on having a Creance_Id instead of on an
        ' account. This matches the -1 account id chosen above.
        If _AppliCompte = Appli.Creance Then
          sSql &= "	AND Creance_Id IS NOT Null "
        Else
          sSql &= "	AND Creance_Id IS Null "
          sSql &= "	AND Compte_Id = " & iCompte_Id
        End If

        ' The same DataSet is reused, so this second result lands in Tables(1). Tables(0) still
        ' holds the KSK_Prelev sum.
        If Not BDD.ExecuteSelect(sSql, "PrelevDiskTG", dsDs) Then
          MessageBox.Show(BDD.ErrorMessage, "KIOSK", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
          Return IIf(IsDBNull(dsDs.Tables(1).Rows(0).Item(0)), 0, dsDs.Tables(1).Rows(0).Item(0))
        End If
      Else
        Return iMontant
      End If
    End If
  End Function
#End Region

#Region "MarquerCarteRemplaceCommeUtilisee"
  Public Shared Function MarquerCarteRemplaceCommeUtilisee(_Appli_Id As Appli, _Hote_Id As Integer, _CarteRemplace_Carte As Integer, _Jour As Date) As Boolean
    Dim sSql As String

    sSql = "  UPDATE TSF_CarteRemplace "
    sSql &= " SET "
    sSql &= "   CarteRemplace_UtiliseAppli = " & CInt(_Appli_Id)
    ' Only replacements not yet claimed are updated, so the first application to mark a card keeps
    ' it.
    sSql &= " WHERE CarteRemplace_UtiliseAppli IS Null "
    sSql &= "   AND Hote_Id = " & _Hote_Id
    sSql &= "   AND CarteRemplace_DateDebut <= " & Conversion.Convert.ToDateBDD(_Jour)
    sSql &= "   AND CarteRemplace_DateFin >= " & Conversion.Convert.ToDateBDD(_Jour)
    ' Carte.AucuneCarte marks every replacement of the guest valid on that day.
    If _CarteRemplace_Carte <> Carte.AucuneCarte Then sSql &= " AND CarteRemplace_Carte = " & _CarteRemplace_Carte

    If Not BDD.ExecuteUpdate(sSql) Then
      MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
      Return False
    End If
    Return True
  End Function
#End Region

#Region "RemplirTableQualite"
  Public Shared Function RemplirTableQualite(Etab_Id As Integer, TarifEleveParDefaut As Integer) As DataTable
    Dim dsDs As New DataSet
    Dim rQualites As DataRow
    Dim rMode As DataRow
    Dim sSql As String

    ' - récupère le mode et le tarif par défaut s'ils existent
    '   pour un établissement donné, rapports applicatifs correspondants à la qualité
    sSql = "  SELECT TSF_Regime.Regime_Id, Regime_Lib, Regime_Num, Regime_Defaut_Mode, Regime_Defaut_Tarif_Self, RDR.DroitResto_Id "
    sSql &= " FROM TSF_Regime "
    ' The LEFT JOIN keeps qualités that have no TurboSelf restaurant right; their DroitResto_Id is
    ' null.
    sSql &= "   LEFT JOIN (TSF_RegimeDroitResto RDR INNER JOIN TSF_DroitResto DR ON (RDR.DroitResto_Id = DR.DroitResto_Id AND DR.Appli_Id = " & Appli.TurboSelf & ")) ON RDR.Regime_Id = TSF_Regime.Regime_Id "
    sSql &= " GROUP BY TSF_Regime.Regime_Id, Regime_Lib, Regime_Num, Regime_Defaut_Mode, Regime_Defaut_Tarif_Self, RDR.DroitResto_Id "
    sSql &= " ORDER BY TSF_Regime.Regime_Id "

    If Not BDD.ExecuteSelect(sSql, "Qualite", dsDs) Then
      ' Unlike the other helpers, this function throws instead of showing a message box.
      Throw New Exception("Erreur dans RemplirTableQualite." & ControlChars.NewLine & ControlChars.NewLine &
                          "Détail :" & ControlChars.NewLine & BDD.ErrorMessage)
    End If

    ' - si pas de mode/tarif par défaut, récupère le mode et le tarif utilisés par la
    '   majorité des rationnaires pour chaque qualité pour un établissement donné
    sSql = "  SELECT Regime_Id, COUNT(TSF_Hote.Hote_Id) AS NbHotes, TSF_Hote.Hote_Mode, TSC_HoteTarif.Tarif_Id "
    sSql &= " FROM TSF_Hote "
    sSql &= "   LEFT JOIN TSC_HoteTarif ON TSC_HoteTarif.Hote_Id = TSF_Hote.Hote_Id "
    sSql &= "   LEFT JOIN TSC_Tarif ON TSC_HoteTarif.Tarif_Id = TSC_Tarif.Tarif_Id "
    sSql &= " WHERE Hote_Supprime = False "
    sSql &= "   AND (Division_Id IS NULL OR Division_Id NOT IN (SELECT Division_Id FROM TSF_Division WHERE Division_Sortante = True))"
    sSql &= "   AND (TSC_Tarif.Appli_Id IS NULL OR TSC_Tarif.Appli_Id = " & Appli.TurboSelf & ")"
    sSql &= "   AND TSF_Hote.Hote_Elecom = " & Exclure.Oui
    sSql &= "   AND Etab_Id = " & Etab_Id
    sSql &= " GROUP BY Regime_Id, TSF_Hote.Hote_Mode, TSC_HoteTarif.Tarif_Id "
    ' Rows are sorted by count descending, so the first row found for a Regime_Id below is the
    ' mode and tariff used by the most guests.
    sSql &= " ORDER BY Regime_Id ASC, NbHotes DESC "

    If Not BDD.ExecuteSelect(sSql, "ModeEtTarifUtilise", dsDs) Then
      Throw New Exception("Erreur dans RemplirTableQualite." & ControlChars.NewLine & ControlChars.NewLine &
                          "Détail :" & ControlChars.NewLine & BDD.ErrorMessage)
    End If

    ' maj des modes/tarifs des qualités n'ayant pas de tarif ou mode par défaut
    For Each rQualites In dsDs.Tables("Qualite").Rows

      Dim numLigne As Integer
      Dim TarifUtilise As Integer

      ' si pas de mode/tarif par défaut dans TSF_Regime, on récupère le mode/tarif qui semble être
      ' utilisé par la majorité des Rationnaires appartenant à cette qualité
      If IsDBNull(rQualites("Regime_Defaut_Mode")) Then
        For numLigne = 0 To dsDs.Tables("ModeEtTarifUtilise").Rows.Count - 1
          rMode = dsDs.Tables("ModeEtTarifUtilise").Rows(numLigne)
          If rMode("Regime_Id") = rQualites("Regime_Id") Then
            rQualites("Regime_Defaut_Mode") = rMode("Hote_Mode")
            ' If the most used combination has no tariff, only the mode is taken. The tariff stays
            ' null, and the check below throws unless the mode is Forfait.
            If IsDBNull(rMode("Tarif_Id")) Then Exit For
            rQualites("Regime_Defaut_Tarif_Self") = rMode("Tarif_Id")
            Exit For
          End If
        Next
      End If

      ' si ne possède pas un mode/tarif, mise en place sur forfait
      ' ajout du tarif élève par défaut pour éviter le forfait
      If IsDBNull(rQualites("Regime_Defaut_Mode")) Then
        TarifUtilise = TarifEleveParDefaut
        ' A positive student tariff avoids falling back to Forfait. A value of zero or less leaves
        ' Forfait with no tariff.
        If TarifUtilise > 0 Then
          rQualites("Regime_Defaut_Mode") = Mode.Argent
          rQualites("Regime_Defaut_Tarif_Self") = TarifUtilise
        Else
          rQualites("Regime_Defaut_Mode") = Mode.Forfait
          rQualites("Regime_Defaut_Tarif_Self") = DBNull.Value
        End If
      End If

      ' Every qualité leaving this loop has either Forfait with a null tariff or another mode with
      ' a tariff. Anything else raises an exception, which the caller must handle.
      If rQualites("Regime_Defaut_Mode") <> Mode.Forfait AndAlso IsDBNull(rQualites("Regime_Defaut_Tarif_Self")) Then
        Throw New Exception( _
              "La qualité '" & rQualites("Regime_Lib") & "' n'a pas de tarif par défaut." & ControlChars.NewLine &
              "Veuillez en configurer un dans TURBO-Self par le menu Configuration -> Qualités." & ControlChars.NewLine &
              "Vous pourrez ensuite relancer cet outil d'import.")
      ElseIf rQualites("Regime_Defaut_Mode") = Mode.Forfait Then
        rQualites("Regime_Defaut_Tarif_Self") = DBNull.Value
      End If

    Next

    ' The returned table is a copy, detached from the local DataSet.
    Return dsDs.Tables("Qualite").Copy
  End Function

#End Region

#Region "SetCompteVisibleParEtab"
  Public Shared Function SetCompteVisibleParEtab(ByVal _Etab_Id As Integer, ByVal _Compte_Id As Integer) As Boolean
    Dim dsDs As New DataSet
    Dim sSql As String

    ' si tous les établissements alors bouclons sur tous les établissements
    If _Etab_Id = Etablissement.Tous Then
      ' Etablissement.Tous adds the link for every establishment listed in TSF_Etab.
      If Not BDD.ExecuteSelect("SELECT Etab_Id FROM TSF_Etab", "Etab", dsDs, False) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return False
      End If

      ' pour chaque établissement
      For Each rEtab As DataRow In dsDs.Tables("Etab").Rows

        ' recherche si le compte est déjà visible pour cet établissement
        sSql = "  SELECT * "
        sSql &= " FROM TSC_CompteEtab "
        sSql &= " WHERE Compte_Id = " & _Compte_Id
        sSql &= "   AND Etab_Id = " & rEtab("Etab_Id")

        ' The "Visible" table is cleared at the end of each pass, so its row count reflects only
        ' the current establishment.
        If Not BDD.ExecuteSelect(sSql, "Visible", dsDs, False) Then
          MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        End If

        ' s'il n'y a pas de lignes dans la table c'est que le compte n'est pas visible pour l'établissement
        ' donc on l'ajoute
        If dsDs.Tables("Visible").Rows.Count = 0 Then

          ' The insert happens only when no link exists, so running this again creates no
          ' duplicate.
          sSql = "INSERT INTO TSC_CompteEtab "
          sSql &= "(Compte_id, Etab_Id) "
          sSql &= "VALUES (" & _Compte_Id & ", "
          sSql &= rEtab("Etab_Id") & " "
          sSql &= ")"

          ' A failure stops the loop, and links already inserted for earlier establishments
          ' remain.
          If Not BDD.ExecuteInsert(sSql, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
          End If

        End If

        ' on vide la table avant de rebrancher à nouveau dans la boucle
        dsDs.Tables("Visible").Clear()

      Next rEtab

    Else

      ' recherche si le compte est déjà visible pour cet établissement
      sSql = "  SELECT * "
      sSql &= " FROM TSC_CompteEtab "
      sSql &= " WHERE Compte_Id = " & _Compte_Id
      sSql &= "   AND Etab_Id = " & _Etab_Id

      If Not BDD.ExecuteSelect(sSql, "Visible", dsDs, False) Then
        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Return False
      End If

      ' s'il n'y a pas de lignes dans la table c'est que le compte n'est pas visible pour l'établissement
      ' donc on l'ajoute
      If dsDs.Tables("Visible").Rows.Count = 0 Then

        sSql = "INSERT INTO TSC_CompteEtab "
        sSql &= "(Compte_id, Etab_Id) "
        sSql &= "VALUES (" & _Compte_Id & ", "
        sSql &= _Etab_Id & " "
        sSql &= ")"

        If Not BDD.ExecuteInsert(sSql, False) Then
          MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
          Return False
        End If

      End If
    End If
    Return True
  End Function

#End Region

End Class
