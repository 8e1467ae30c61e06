Imports VELRELIA.[Global]
Imports VELRELIA.Message
Imports VELRELIA.Conversion
Imports VELRELIA.Graphisme

Public Class Photocop
    ''' <summary>
    ''' Resource lookups for anomaly labels. The field named rmErreur reads the "Rapport" resource
    ''' set and supplies every report line keyed by name, such as "AccesPermisPhotocopOk" and
    ''' "TarifNonDefinit".
    ''' </summary>
    Private Shared rmAnomalie As Resources.ResourceManager = New Resources.ResourceManager("VELRELIA.Ressources.Anomalie", GetType(VELRELIA.Ressources.Ressources).Assembly)
    Private Shared rmErreur As Resources.ResourceManager = New Resources.ResourceManager("VELRELIA.Ressources.Rapport", GetType(VELRELIA.Ressources.Ressources).Assembly)

    ''' <summary>
    ''' Fills both ByRef account ids from the establishment's default account for the photocopy kind
    ''' that matches the host type. A host type other than Eleve, Commensal or Stagiaire matches no
    ''' Case, so the two ByRef values come back exactly as the caller passed them.
    ''' </summary>
    Public Shared Sub GetComptePhotocop( _
        ByVal _Hote_EleCom As TypeHote, _
        ByVal _Etab_Id As Integer, ByRef _Compte_Id4 As Integer, ByRef _Compte_Id7 As Integer _
        )
        Select Case _Hote_EleCom
            Case TypeHote.Eleve
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.PhotocopEleves, _Compte_Id4, _Compte_Id7)
            Case TypeHote.Commensal
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.PhotocopCommensaux, _Compte_Id4, _Compte_Id7)
            Case TypeHote.Stagiaire
                Data.GetDefaultCompte(_Etab_Id, CompteAffecte.PhotocopStagiaires, _Compte_Id4, _Compte_Id7)
        End Select
    End Sub

    ''' <summary>
    ''' Counts the copies of one host over all terminals. The -1 passed as the terminal number
    ''' switches off the terminal filter in the full overload.
    ''' </summary>
    Public Shared Function GetQuantitePhotocop( _
        ByVal _Hote_Id As Integer, _
        ByVal _Acte As Acte, _
        ByVal _Usage As Usage, _
        ByVal _DateDebut As Date, _
        ByVal _DateFin As Date _
        ) As Integer
        Return GetQuantitePhotocop(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin, -1)
    End Function

    ''' <summary>
    ''' Passes an establishment of 0 to the seven-argument overload. That value only matters when
    ''' the host id is -1, where 0 widens the search to every establishment returned by
    ''' Autorisation.GetListEtab.
    ''' </summary>
    Public Shared Function GetQuantitePhotocop( _
        ByVal _Hote_Id As Integer, _
        ByVal _Acte As Acte, _
        ByVal _Usage As Usage, _
        ByVal _DateDebut As Date, _
        ByVal _DateFin As Date, _
        ByVal _Borne As Integer _
        ) As Integer
        Return GetQuantitePhotocop(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin, _Borne, 0)
    End Function

    ''' <summary>
    ''' Counts copies for a whole establishment rather than one host. The host id and terminal are
    ''' both -1, so the establishment filter and the optional host-type filter decide which rows
    ''' count.
    ''' </summary>
    Public Shared Function GetQuantitePhotocop( _
        ByVal _Acte As Acte, _
        ByVal _Usage As Usage, _
        ByVal _DateDebut As Date, _
        ByVal _DateFin As Date, _
        ByVal _Elecom As TypeHote, _
        ByVal _Etab_Id As Integer _
        ) As Integer
        Return GetQuantitePhotocop(-1, _Acte, _Usage, _DateDebut, _DateFin, -1, _Elecom, _Etab_Id)
    End Function

    ''' <summary>
    ''' Passes -1 as the host type, which drops the Hote_Elecom filter in the full overload.
    ''' </summary>
    Public Shared Function GetQuantitePhotocop( _
        ByVal _Hote_Id As Integer, _
        ByVal _Acte As Acte, _
        ByVal _Usage As Usage, _
        ByVal _DateDebut As Date, _
        ByVal _DateFin As Date, _
        ByVal _Borne As Integer, _
        ByVal _Etab_Id As Integer _
        ) As Integer
        Return GetQuantitePhotocop(_Hote_Id, _Acte, _Usage, _DateDebut, _DateFin, _Borne, -1, _Etab_Id)
    End Function

    ''' <summary>
    ''' Builds one SUM query over journal rows that have a photocopy detail line, filtered by act,
    ''' usage, date range and optional host, establishment, terminal and host type. A value of -1
    ''' switches off the host, terminal and host-type filters. An establishment of 0 means every
    ''' authorised establishment.
    ''' </summary>
    Public Shared Function GetQuantitePhotocop( _
        ByVal _Hote_Id As Integer, _
        ByVal _Acte As Acte, _
        ByVal _Usage As Usage, _
        ByVal _DateDebut As Date, _
        ByVal _DateFin As Date, _
        ByVal _Borne As Integer, _
        ByVal _Elecom As TypeHote, _
        ByVal _Etab_Id As Integer _
        ) As Integer
        Dim strCommande As String
        Dim DSet As DataSet

        strCommande = "SELECT SUM(Journalphotocopie_qte) AS NbCopie "
        strCommande += "FROM TSC_Journal "
        strCommande += "	INNER JOIN TSC_JournalPhotocopie ON TSC_Journal.Journal_Id = TSC_JournalPhotocopie.Journal_Id "
        strCommande += "	LEFT JOIN TSF_Hote ON TSC_Journal.Hote_Id = TSF_Hote.Hote_Id "
        strCommande += "	LEFT JOIN TSF_Jet ON TSC_Journal.Jet_Id = TSF_Jet.Jet_Id "
        strCommande += "	LEFT JOIN TSF_JetDistrib ON TSF_Jet.JetDistrib_Id = TSF_JetDistrib.JetDistrib_Id "
        ' Only rows flagged Journal_Passage_Ok are summed. SavePassage writes True and
        ' SaveAnomalie writes False, so recorded anomalies never add to the count.
        strCommande += "WHERE TSC_Journal.Journal_Passage_Ok "
        ' With a host id, only journal rows tied directly to that host and carrying no Jet_Id are
        ' counted, and the establishment filter is ignored.
        If _Hote_Id <> -1 Then
            strCommande += " AND TSC_Journal.Hote_Id = " & _Hote_Id & " "
            strCommande += " AND TSC_Journal.Jet_Id IS Null "
        Else
            ' Without a host, a row matches if either the host's establishment or the
            ' establishment of the Jet's distributor matches. That is why the query uses the two
            ' LEFT JOINs to TSF_Jet and TSF_JetDistrib.
            If _Etab_Id <> 0 Then
                strCommande += " AND (TSF_Hote.Etab_Id = " & _Etab_Id
                strCommande += "   OR TSF_JetDistrib.Etab_Id = " & _Etab_Id & ")"
            Else
                strCommande += " AND (TSF_Hote.Etab_Id IN (" & Autorisation.GetListEtab() & ")"
                strCommande += "   OR TSF_JetDistrib.Etab_Id IN (" & Autorisation.GetListEtab() & "))"
            End If
        End If
        strCommande += " AND TSC_Journal.Journal_Acte = " & _Acte & " "
        ' Usage.Tous and -1 both mean every usage, so no usage condition is added.
        If _Usage <> -1 AndAlso _Usage <> Usage.Tous Then
            strCommande += " AND TSC_Journal.Journal_Usage = " & _Usage & " "
        End If
        ' Both date bounds are inclusive and are compared against the action date
        ' (Journal_Date_Heure_Action), not the time the row was written.
        strCommande += " AND TSC_Journal.Journal_Date_Heure_Action >= " & Convert.ToDateBDD(_DateDebut.ToString) & " "
        strCommande += " AND TSC_Journal.Journal_Date_Heure_Action <= " & Convert.ToDateBDD(_DateFin.ToString) & " "
        If _Borne <> -1 Then
            strCommande += " AND TSC_JournalPhotocopie.JournalPhotocopie_Borne = " & _Borne & " "
        End If
        ' This filter tests a TSF_Hote column. Rows reached only through a Jet have no matching
        ' host, so they drop out whenever a host type is given.
        If _Elecom <> -1 Then
            strCommande += "	AND TSF_Hote.Hote_Elecom = " & _Elecom & " "
        End If

        DSet = New DataSet
        ' A failed query shows the database error and returns 0, which callers cannot tell apart
        ' from a period with no copies.
        If Variables.BDD.ExecuteSelect(strCommande, "NbCopie", DSet) = False Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return 0
        Else
            ' SUM yields NULL when no row matches, so an empty result is turned into 0 here.
            If IsDBNull(DSet.Tables(0).Rows(0)("NbCopie")) = True Then
                Return 0
            Else
                Return DSet.Tables(0).Rows(0)("NbCopie")
            End If
        End If
    End Function

    ''' <summary>
    ''' Looks up the balance of the host's default photocopy account for the establishment, then
    ''' delegates the division to the overload below. _ResteSolde receives the leftover amount.
    ''' </summary>
    Public Shared Function GetNbPhotocop( _
        ByVal _Hote_Id As Integer, _
        ByVal _Hote_EleCom As TypeHote, _
        ByVal _Etab_Id As Integer, _
        ByVal _Usage As Usage, _
        ByVal _Num_Borne As Integer, _
        ByRef _ResteSolde As Integer _
        ) As Integer
        Dim CompteP7 As Integer
        Dim _Type_Compte As CompteAffecte
        Select Case _Hote_EleCom
            Case TypeHote.Eleve
                _Type_Compte = CompteAffecte.PhotocopEleves
            Case TypeHote.Commensal
                _Type_Compte = CompteAffecte.PhotocopCommensaux
            Case TypeHote.Stagiaire
                _Type_Compte = CompteAffecte.PhotocopStagiaires
        End Select
        CompteP7 = Data.GetDefaultCompte(_Etab_Id, _Type_Compte, 4)

        Return GetNbPhotocop(_Hote_Id, _Hote_EleCom, _Usage, _Num_Borne, _ResteSolde, Journal.GetSoldeCompte(CompteP7, _Hote_Id))
    End Function

    ''' <summary>
    ''' Divides the given balance by the host's photocopy tariff for this usage and terminal. It
    ''' returns how many copies the balance pays for and puts the unspent remainder in _ResteSolde.
    ''' </summary>
    Public Shared Function GetNbPhotocop( _
        ByVal _Hote_Id As Integer, _
        ByVal _Hote_EleCom As TypeHote, _
        ByVal _Usage As Usage, _
        ByVal _Num_Borne As Integer, _
        ByRef _ResteSolde As Integer, _
        ByVal _SoldeCompte As Integer _
        ) As Integer
        Dim Tarif_Montant As Integer
        Dim Solde As Integer

        Solde = _SoldeCompte
        Data.GetTarif(_Hote_Id, Appli.Photocopie, _Usage, _Num_Borne, Tarif_Montant)
        ' Integer division. For example, a balance of 250 at a tariff of 20 gives 12 copies and a
        ' remainder of 10. A negative balance gives a zero or negative count.
        If Tarif_Montant <> 0 Then
            GetNbPhotocop = Solde \ Tarif_Montant
            _ResteSolde = Solde - (GetNbPhotocop * Tarif_Montant)
        Else
            GetNbPhotocop = 9999
            _ResteSolde = Solde
        End If
    End Function

    ''' <summary>
    ''' Same check without writing to Variables.Rapport, so it stops at the first failed condition.
    ''' </summary>
    Public Shared Function IsAccesPermisPhotocop( _
        ByVal _Hote_Id As Integer, _
        ByVal _TypeHote As TypeHote, _
        ByVal _Etab_Id As Integer, _
        ByVal _Jour As Date, _
        ByVal _Usage As Usage, _
        ByVal _NumBorne As Integer _
        ) As Boolean
        Return IsAccesPermisPhotocop(_Hote_Id, _TypeHote, _Etab_Id, _Jour, _Usage, _NumBorne, False)
    End Function

    ''' <summary>
    ''' Runs the access checks in order: profile flag and validity window, presence, opposition,
    ''' defined tariff, balance against the allowed negative amount, and quota. Without a report,
    ''' the first failure returns False. With a report, most failures are counted in _NbAnomalies
    ''' and the final lines write an OK or KO summary.
    ''' </summary>
    Public Shared Function IsAccesPermisPhotocop( _
        ByVal _Hote_Id As Integer, _
        ByVal _TypeHote As TypeHote, _
        ByVal _Etab_Id As Integer, _
        ByVal _Jour As Date, _
        ByVal _Usage As Usage, _
        ByVal _NumBorne As Integer, _
        ByVal _WithRapport As Boolean _
        ) As Boolean
        Dim strCommande As String
        Dim DSet As DataSet
        Dim PhotocopAutorise As Boolean
        Dim _NbAnomalies As Integer
        Dim _Type_Compte As CompteAffecte

        ' Détermine si l'élève a accès au photocopieur :
        ' - il ne doit pas avoir fait une demande d'opposition
        ' - il ne doit pas avoir une interdiction d'accès

        'Recherche de l'éligibilité de cette personne à l'accès au photocopieur
        strCommande = "SELECT Hote_Mode, Hote_Elecom, HoteProfil_Photocopie, HoteProfil_Photocopie_Mntnegatif, HoteProfil_Photocopie_Debut, HoteProfil_Photocopie_Fin "
        strCommande += "FROM TSF_Hote "
        strCommande += "	INNER JOIN TSF_HoteProfil ON TSF_Hote.Hote_Id = TSF_HoteProfil.Hote_Id "
        ' Reads the host's profile. Each later test assumes exactly one row comes back for this
        ' host id.
        strCommande += "WHERE TSF_Hote.Hote_Id = " & _Hote_Id & " "

        DSet = New DataSet
        If Variables.BDD.ExecuteSelect(strCommande, "Liste", DSet) = False Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If

        ' A NULL profile value is treated as 0, so bit Un is clear and access is refused.
        PhotocopAutorise = Convert.IsBitTrue(Convert.SiDBNull(DSet.Tables(0).Rows(0)("HoteProfil_Photocopie"), Convert.RetourDbNull.ZeroInteger), Bit.Un)

        ' A NULL start or end date leaves that side of the window open. Both bounds are inclusive
        ' of _Jour.
        If PhotocopAutorise = True AndAlso ((IsDBNull(DSet.Tables(0).Rows(0)("HoteProfil_Photocopie_Debut")) OrElse DSet.Tables(0).Rows(0)("HoteProfil_Photocopie_Debut") <= _Jour) And (IsDBNull(DSet.Tables(0).Rows(0)("HoteProfil_Photocopie_Fin")) OrElse DSet.Tables(0).Rows(0)("HoteProfil_Photocopie_Fin") >= _Jour)) Then
            ' When bit Deux of the profile value is set, the presence check is called with extra
            ' flags instead of its default form.
            If IsDBNull(DSet.Tables(0).Rows(0)("HoteProfil_Photocopie")) = True OrElse Convert.IsBitTrue(DSet.Tables(0).Rows(0)("HoteProfil_Photocopie"), Bit.Deux) = True Then
                IsAccesPermisPhotocop = Data.IsPresent(_Hote_Id, _Etab_Id, _Jour, False, False, True)
            Else
                IsAccesPermisPhotocop = Data.IsPresent(_Hote_Id, _Etab_Id, _Jour)
            End If
            ' The function's own result variable holds the presence result here, so later checks
            ' can overwrite it.
            If _WithRapport = False AndAlso IsAccesPermisPhotocop = False Then
                Return False
            ElseIf IsAccesPermisPhotocop = False Then
                _NbAnomalies = _NbAnomalies + 1
            End If
        Else
            'empeche l'eleve de photocopier car pas dans la bonne periode
            'ou l'eleve à le mode photocopie a non
            If _WithRapport = False Then
                Return False
            Else
                Variables.Rapport.Add(rmAnomalie.GetString(AnomalieClass.PresencePhotocopInvalide), Color.Red)
                _NbAnomalies = _NbAnomalies + 1
                Variables.Rapport.Add(rmErreur.GetString("AccesPermisPhotocopKo"), Color.Red, FontStyle.Bold)
                Return False
            End If
        End If

        ' With a report, an opposition is only counted in _NbAnomalies, and this method writes no
        ' line for it.
        If Data.IsInOpposition(_Hote_Id, _Jour, Appli.Photocopie, _Usage, _NumBorne) = True Then
            If _WithRapport = False Then
                Return False
            Else
                'Evolution V2.0
                _NbAnomalies = _NbAnomalies + 1
            End If
        End If

        'Selection du prix du service
        Dim Prix As Integer
        Dim rmUsage As New Resources.ResourceManager("VELRELIA.Ressources.Usage", GetType(VELRELIA.Ressources.Ressources).Assembly)

        ' -1 stays in Prix when GetTarif finds no tariff, which marks the tariff as missing.
        Prix = -1
        Data.GetTarif(_Hote_Id, Appli.Photocopie, _Usage, _NumBorne, Prix)
        If Prix = -1 Then
            If _WithRapport = False Then
                Return False
            Else
                Variables.Rapport.Add(rmErreur.GetString("TarifNonDefinit") & " " & _NumBorne.ToString & " (" & rmUsage.GetString(_Usage) & ")", Color.Red)
                _NbAnomalies = _NbAnomalies + 1
            End If
        End If

        Dim Max As Integer
        Dim Solde As Integer

        'Selection du montant négatif autorisé
        Max = Convert.SiDBNull(DSet.Tables(0).Rows(0)("HoteProfil_Photocopie_Mntnegatif"), Convert.RetourDbNull.ZeroInteger)

        'Selection du Solde
        Solde = 0
        Select Case _TypeHote
            Case TypeHote.Eleve
                _Type_Compte = CompteAffecte.PhotocopEleves
            Case TypeHote.Commensal
                _Type_Compte = CompteAffecte.PhotocopCommensaux
            Case TypeHote.Stagiaire
                _Type_Compte = CompteAffecte.PhotocopStagiaires
        End Select
        ' Same account choice as GetNbPhotocop: the default photocopy account for the host type
        ' and establishment.
        Solde = Journal.GetSoldeCompte(Data.GetDefaultCompte(_Etab_Id, _Type_Compte, 4), _Hote_Id)
        'Controle du solde disponible
        Solde = Solde - Prix
        ' The result variable becomes True when paying the price would push the balance below the
        ' allowed negative amount. For example, a balance of 150, a price of 200 and Max of 100
        ' give -50, which is not below -100, so the host is not flagged.
        IsAccesPermisPhotocop = Solde < -Max

        If IsAccesPermisPhotocop = True Then
            If _WithRapport = False Then
                Return False
            Else
                ' Amounts are held in hundredths, so a balance of -250 is shown as -2.50.
                Variables.Rapport.Add(rmAnomalie.GetString(AnomalieClass.SoldeNegatifAtteint) & " (" & String.Format("{0:###0.00}", Solde / 100) & ")", Color.Red)
                _NbAnomalies = _NbAnomalies + 1
            End If
        End If

        'Controle des quotas
        If Journal.IsQuotaOK(_Hote_Id, _Jour, Appli.Photocopie, _Usage, _NumBorne) = False Then
            If _WithRapport = False Then
                Return IsAccesPermisPhotocop
            Else
                _NbAnomalies = _NbAnomalies + 1
            End If
        End If

        ' With a report, any counted anomaly, including presence, opposition or quota, turns the
        ' result into False and writes the KO line.
        If _WithRapport Then
            If _NbAnomalies = 0 Then
                Variables.Rapport.Add(rmErreur.GetString("AccesPermisPhotocopOk"), Color.Green, FontStyle.Bold)
                Return True
            Else
                Variables.Rapport.Add(rmErreur.GetString("AccesPermisPhotocopKo"), Color.Red, FontStyle.Bold)
                Return False
            End If
        End If

        ' Without a report, this line is reached only if every check above passed.
        Return True
    End Function

    ''' <summary>
    ''' Reads the same bit Un that IsAccesPermisPhotocop tests on HoteProfil_Photocopie.
    ''' </summary>
    Public Shared Function IsPhotocopAutorise(ByVal _HoteProfil_Photocop As Integer) As Boolean
        Return Convert.IsBitTrue(_HoteProfil_Photocop, Bit.Un)
    End Function

    ''' <summary>
    ''' Records an anomaly on the shared connection and shows database errors in a message box.
    ''' </summary>
    Public Shared Function SaveAnomalie( _
        ByVal _Hote_Id As Integer, _
        ByVal _Acte As Acte, _
        ByVal _Usage As Usage, _
        ByVal _Date_Passage As Date, _
        ByVal _Hote_Mode As Mode, _
        ByVal _Regime_Id As Integer, _
        ByVal _Anomalie As Long, _
        ByVal Local As Boolean, _
        ByVal _NumSerie As String _
        ) As Boolean
        Return SaveAnomalie(Variables.BDD, True, _Hote_Id, _Acte, _Usage, _Date_Passage, _Hote_Mode, _Regime_Id, _Anomalie, Local, _NumSerie)
    End Function

    ''' <summary>
    ''' Opens the connection, starts a transaction, reserves a journal id, and inserts a single
    ''' journal row with no amounts or account. Every failure path before the commit closes the
    ''' connection and returns False.
    ''' </summary>
    Public Shared Function SaveAnomalie( _
        ByVal _BDD As VELRELIA.Database.BddNpgsql, _
        ByVal _MessageErreur As Boolean, _
        ByVal _Hote_Id As Integer, _
        ByVal _Acte As Acte, _
        ByVal _Usage As Usage, _
        ByVal _Date_Passage As Date, _
        ByVal _Hote_Mode As Mode, _
        ByVal _Regime_Id As Integer, _
        ByVal _Anomalie As Long, _
        ByVal Local As Boolean, _
        ByVal _NumSerie As String _
        ) As Boolean
        'Reserver pour enregistrement sur le serveur
        Dim strCommande As String
        Dim DSet As DataSet
        Dim JournalId As Integer

        'Ouverture de la base de donnees
        If _BDD.Open = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If

        'Debut de la transaction
        If _BDD.BeginTransaction(False) = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            _BDD.Close()
            Return False
        End If

        'Ajout du journal
        DSet = New DataSet
        ' The id is reserved by a separate NextId call before the INSERT so the value is known in
        ' advance.
        If _BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", DSet, False) = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            _BDD.Close()
            Return False
        Else
            JournalId = DSet.Tables(0).Rows(0).Item(0)
        End If
        ' Journal_Passage_Ok is written as False, which keeps this row out of the copy totals
        ' computed by GetQuantitePhotocop.
        strCommande = "INSERT INTO TSC_Journal "
        strCommande += "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Regime_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
        strCommande += "VALUES ("
        strCommande += JournalId & ", "
        strCommande += _Hote_Id & ", "
        strCommande += "'', "
        strCommande += "Null, "
        strCommande += "Null, "
        strCommande += "'', "
        strCommande += _Usage & ", "
        strCommande += "Null, "
        strCommande += "Null, "
        strCommande += "Null, "
        strCommande += _Hote_Mode & ", "
        strCommande += _Anomalie & ", "
        strCommande += _Acte & ", "
        strCommande += "'', "
        strCommande += "Null, "
        ' Journal_Date_Heure is the time of writing. Journal_Date_Heure_Action is the passage
        ' date, which is the column the copy counts filter on.
        strCommande += Convert.ToDateBDD(Now.ToString) & ", "
        strCommande += Convert.ToDateBDD(_Date_Passage.ToString) & ", "
        strCommande += "Null, "
        strCommande += _Regime_Id & ","
        strCommande += Local & ", "
        ' _NumSerie is placed in the SQL as given, so the caller must pass text that is already a
        ' valid SQL value.
        strCommande += _NumSerie & ", "
        strCommande += "False "
        strCommande += ")"
        If _BDD.ExecuteInsert(strCommande, False) = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            _BDD.Close()
            Return False
        End If

        'Validation de la transaction
        If _BDD.CommitTransaction(False) = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If
        ' The close is checked separately, so a failure to close still makes the method return
        ' False after a successful commit.
        If _BDD.Close = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Records a paid passage on the shared connection and shows database errors in a message box.
    ''' </summary>
    Public Shared Function SavePassage( _
        ByVal _Hote_Id As Integer, _
        ByVal _Acte As Acte, _
        ByVal _Usage As Usage, _
        ByVal _Prix_Montant As Integer, _
        ByVal _Date_Passage As Date, _
        ByVal _Hote_Mode As Mode, _
        ByVal _Regime_Id As Integer, _
        ByVal _Qte As Integer, _
        ByVal _Num_Borne As Integer, _
        ByVal _Compte_Id4 As Integer, _
        ByVal _Compte_Id7 As Integer, _
        ByVal _Solde As Integer, _
        ByVal _Tarif_Num_Tarif As String, _
        ByVal _Tarif_Lib As String, _
        ByVal _Anomalie As Long, _
        ByVal _Detail As String, _
        ByVal _Local As Boolean, _
        ByVal _NumSerie As String _
        ) As Boolean
        Return SavePassage(Variables.BDD, True, _Hote_Id, _Acte, _Usage, _Prix_Montant, _Date_Passage, _Hote_Mode, _Regime_Id, _Qte, _Num_Borne, _Compte_Id4, _Compte_Id7, _Solde, _Tarif_Num_Tarif, _Tarif_Lib, _Anomalie, _Detail, _Local, _NumSerie)
    End Function

    ''' <summary>
    ''' Writes one billed passage as two journal rows sharing one piece number, plus a photocopy
    ''' detail row. It opens no connection and starts no transaction, so the caller handles both.
    ''' Each failure reports and returns False, leaving earlier inserts to the caller's transaction.
    ''' </summary>
    Public Shared Function SavePassage( _
        ByVal _BDD As VELRELIA.Database.BddNpgsql, _
        ByVal _MessageErreur As Boolean, _
        ByVal _Hote_Id As Integer, _
        ByVal _Acte As Acte, _
        ByVal _Usage As Usage, _
        ByVal _Prix_Montant As Integer, _
        ByVal _Date_Passage As Date, _
        ByVal _Hote_Mode As Mode, _
        ByVal _Regime_Id As Integer, _
        ByVal _Qte As Integer, _
        ByVal _Num_Borne As Integer, _
        ByVal _Compte_Id4 As Integer, _
        ByVal _Compte_Id7 As Integer, _
        ByVal _Solde As Integer, _
        ByVal _Tarif_Num_Tarif As String, _
        ByVal _Tarif_Lib As String, _
        ByVal _Anomalie As Long, _
        ByVal _Detail As String, _
        ByVal _Local As Boolean, _
        ByVal _NumSerie As String _
        ) As Boolean
        Dim DSet As DataSet
        Dim strCommande As String
        Dim Piece As Integer
        Dim JournalId As Integer

        'Reservation d'une piece
        DSet = New DataSet
        Piece = 0
        ' One piece number is reserved and reused by both journal rows, which ties the credit and
        ' the debit of the same passage together.
        If _BDD.ExecuteStoredProcedure("SELECT NextValeur('Journal_Piece')", DSet, False) = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        Else
            Piece = DSet.Tables(0).Rows(0).Item(0)
        End If

        'Debit compte 7
        strCommande = "INSERT INTO TSC_Journal "
        strCommande += "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Aide_Id, Regime_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
        strCommande += "VALUES ("
        strCommande += "NextId('TSC_Journal'), "
        strCommande += _Hote_Id & ", "
        strCommande += Convert.ToTxtBDD(Variables.User_Nom) & ", "
        strCommande += Piece & ", "
        ' _Tarif_Num_Tarif is inserted unquoted, like _NumSerie, so the caller must pass a ready
        ' SQL value.
        strCommande += _Tarif_Num_Tarif & ", "
        strCommande += Convert.ToTxtBDD(_Tarif_Lib) & ", "
        strCommande += _Usage & ", "
        strCommande += _Prix_Montant & ", "
        strCommande += "Null, "
        strCommande += "Null, "
        strCommande += _Hote_Mode & ", "
        ' An anomaly code of 0 is stored as NULL rather than 0.
        If _Anomalie = 0 Then
            strCommande += "Null, "
        Else
            strCommande += _Anomalie & ", "
        End If
        strCommande += _Acte & ", "
        strCommande += Convert.ToTxtBDD(_Detail) & ", "
        strCommande += "Null, "
        strCommande += Convert.ToDateBDD(Now.ToString) & ", "
        strCommande += Convert.ToDateBDD(_Date_Passage.ToString) & ", "
        strCommande += _Compte_Id7 & ", "
        strCommande += "Null, "
        ' A regime of 0 is stored as NULL.
        If _Regime_Id = 0 Then
            strCommande += "Null, "
        Else
            strCommande += _Regime_Id & ", "
        End If
        strCommande += _Local & ", "
        strCommande += _NumSerie & ", "
        ' Passage_Ok True makes this passage count in GetQuantitePhotocop.
        strCommande += "True "
        strCommande += ")"
        If _BDD.ExecuteInsert(strCommande, False) = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            ' The price is shown in units, so 150 becomes 1.50 in the current culture's format.
            Variables.Rapport.Add(rmErreur.GetString("InsertPassageJournalCpt7Ko") & " (" & (_Prix_Montant / 100).ToString("#0.00") & ")", Color.Red)
            Return False
        End If

        'Debit compte photocop
        DSet = New DataSet
        If _BDD.ExecuteStoredProcedure("SELECT NextId('TSC_Journal')", DSet, False) = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Return False
        Else
            JournalId = DSet.Tables(0).Rows(0).Item(0)
        End If
        ' The second row puts the price in Journal_Mnt_Debit on account 4 and records _Solde as
        ' Journal_Solde_Avant.
        strCommande = "INSERT INTO TSC_Journal "
        strCommande += "(Journal_Id, Hote_Id, Journal_User, Journal_Piece, Journal_Num_Tarif, Journal_Lib_Tarif, Journal_Usage, Journal_Mnt_Credit, Journal_Taux_Tva, Journal_Solde_Avant, Journal_Mode, Journal_Anomalie, Journal_Acte, Journal_Detail, Journal_Mnt_Debit, Journal_Date_Heure, Journal_Date_Heure_Action, Compte_Id, Aide_Id, Regime_Id, Journal_Local, Journal_Num_Serie, Journal_Passage_Ok) "
        strCommande += "VALUES ("
        strCommande += JournalId & ", "
        strCommande += _Hote_Id & ", "
        strCommande += Convert.ToTxtBDD(Variables.User_Nom) & ", "
        strCommande += Piece & ", "
        strCommande += _Tarif_Num_Tarif & ", "
        strCommande += Convert.ToTxtBDD(_Tarif_Lib) & ", "
        strCommande += _Usage & ", "
        strCommande += "Null, "
        strCommande += "Null, "
        strCommande += _Solde & ", "
        strCommande += _Hote_Mode & ", "
        If _Anomalie = 0 Then
            strCommande += "Null, "
        Else
            strCommande += _Anomalie & ", "
        End If
        strCommande += _Acte & ", "
        strCommande += Convert.ToTxtBDD(_Detail) & ", "
        strCommande += _Prix_Montant & ", "
        strCommande += Convert.ToDateBDD(Now.ToString) & ", "
        strCommande += Convert.ToDateBDD(_Date_Passage.ToString) & ", "
        strCommande += _Compte_Id4 & ", "
        strCommande += "Null, "
        If _Regime_Id = 0 Then
            strCommande += "Null, "
        Else
            strCommande += _Regime_Id & ", "
        End If
        strCommande += _Local & ", "
        strCommande += _NumSerie & ", "
        strCommande += "True "
        strCommande += ")"
        If _BDD.ExecuteInsert(strCommande, False) = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Variables.Rapport.Add(rmErreur.GetString("InsertPassageJournalCpt4Ko") & " (" & (_Prix_Montant / 100).ToString("#0.00") & ")", Color.Red)
            Return False
        End If

        'Ajout de la photocop
        strCommande = "INSERT INTO TSC_JournalPhotocopie "
        strCommande += "(JournalPhotocopie_Id, Journal_Id, JournalPhotocopie_Qte, JournalPhotocopie_Borne) "
        strCommande += "VALUES ("
        strCommande += "NextId('TSC_JournalPhotocopie'), "
        strCommande += JournalId & ", "
        strCommande += _Qte & ", "
        strCommande += _Num_Borne & " "
        strCommande += ")"
        If _BDD.ExecuteInsert(strCommande, False) = False Then
            If _MessageErreur = True Then
                MessageBox.Show(_BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
            Variables.Rapport.Add(rmErreur.GetString("InsertPassagePhotocopKo"), Color.Red)
            Return False
        End If

        ' The success line shows the price in units, the same way as the failure lines.
        Variables.Rapport.Add(rmErreur.GetString("InsertPassagePhotocopOk") & " (" & (_Prix_Montant / 100).ToString("#0.00") & ")")

        Return True
    End Function

End Class
