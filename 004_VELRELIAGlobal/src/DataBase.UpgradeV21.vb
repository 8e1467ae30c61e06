' Upgrades the database schema and reference data to version 21 inside one transaction on the
' shared BDD connection. UpgradeV21 first reserves identifiers one at a time through NextId:
' thirteen for TSC_Compte accounts, five for DRC_TypeAvance advance types and four for DRC_Source
' sources. It then inserts those rows in dependency order, so each later batch can cite ids taken
' earlier. Next it seeds bursary, subsidy and statistics rows, adds a DRC_EtabConfig row for each
' establishment that has none, and reshapes ksk_prelev to point at an account. It writes version
' 21 last, then commits and closes, returning False as soon as any call on BDD reports failure.
Partial Public Class DataBase

#Region " Fonctions privées "

#Region " Upgrade vers la version 21 "

    ''' <summary>
    ''' Returns True only when every batch, the ksk_prelev DDL, the version update, the commit and
    ''' the close have all succeeded. Later steps cite ids held in locals from earlier ones, so the
    ''' order cannot change freely: accounts come before advance types, advance types before
    ''' sources, and sources before subsidies and establishment configs.
    ''' </summary>
    Private Shared Function UpgradeV21() As Boolean

        ' Nothing has been started when the open fails, so the method only reports failure and
        ' does not close.
        If Not BDD.Open() Then Return False

        'Lancement de la transaction
        If Not BDD.BeginTransaction(False) Then BDD.Close() : Return False

        ' Accumulates several semicolon-separated statements, so one Execute call sends a whole
        ' batch.
        Dim StrSql As String
        ' Receives the one-row, one-column result of each NextId query, read as
        ' Tables(0).Rows(0).Item(0). The variable is set to Nothing before most calls and read
        ' right after, so the code depends on ExecuteSelect supplying the DataSet through this
        ' argument.
        Dim MaxIdBdd As DataSet

        'Déclaration des variables de gestion des Id des tables
        Dim IdCompteCreanceEnCours As Integer
        Dim IdCompteCreanceBourse As Integer
        Dim IdCompteContentieux As Integer
        Dim IdCompteExcedentTropPercu As Integer
        Dim IdCompteExcedentInstitution_Ramassage As Integer
        Dim IdCompteExcedentEtat As Integer
        Dim IdCompteExcedentRegion As Integer
        Dim IdCompteExcedentDepartement As Integer
        ' Each Aide account is later paired, through a DRC_Source row, with the advance type whose
        ' account is the Excedent account of the same level.
        Dim IdCompteAideEtat As Integer
        Dim IdCompteAideRegion As Integer
        Dim IdCompteAideDepartement As Integer
        Dim IdCompteFSE As Integer
        Dim IdCompteCaisseForfaits As Integer

        ' A fresh DataSet for the first query. Later NextId calls get the variable reset to
        ' Nothing instead.
        MaxIdBdd = New DataSet
        ' Each of the thirteen account ids comes from its own NextId call before any insert,
        ' because the INSERT batch embeds them as literals and later tables cite them. Example: if
        ' the calls returned 501 to 513 in order, CreanceEnCours gets 501, TropPercu 504, Region
        ' 506, Departement 507, Etat 508, FSE 509, AideEtat 512 and CaisseForfaits 513.
        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        ' CInt converts the scalar returned by NextId. A non-numeric or out-of-range value throws
        ' here rather than making the method return False.
        IdCompteCreanceEnCours = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteCreanceBourse = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteContentieux = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteExcedentTropPercu = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteExcedentInstitution_Ramassage = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        ' Region, Departement and Etat surplus ids are drawn in that order, which differs from
        ' their declaration order. Only the variable each value lands in matters, since the later
        ' SQL cites the variables by name.
        IdCompteExcedentRegion = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteExcedentDepartement = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteExcedentEtat = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteFSE = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteAideRegion = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteAideDepartement = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteAideEtat = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))
        MaxIdBdd = Nothing

        If Not BDD.ExecuteSelect("SELECT NextId('TSC_Compte')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdCompteCaisseForfaits = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))


        ' All thirteen account rows go into one string and one ExecuteInsert call, each with
        ' Compte_Bloque False and Appli_Id 11. Compte_Cpt_Affect values and labels are fixed,
        ' while Compte_Id comes from the ids reserved above. The spaces inside the literals only
        ' align the columns for reading.
        StrSql = "  INSERT INTO TSC_Compte" & _
                "  (Compte_Id        , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteCreanceEnCours & "       ,              4112,      'Créance en cours',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "  (Compte_Id        , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteCreanceBourse & " ,              4111,        'Créance passée',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "  (Compte_Id        , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteContentieux & "   ,               416,           'Contentieux',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "  (Compte_Id        , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteExcedentTropPercu & "          ,              4191,   'Excédent Trop-Perçu',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "  (Compte_Id        , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        ' The id held in IdCompteExcedentInstitution_Ramassage is stored under the label 'Excédent
        ' Fonds Sociaux', and the fourth advance type cites this account.
        StrSql = StrSql & _
                " VALUES      (" & IdCompteExcedentInstitution_Ramassage & "          ,            441164,'Excédent Fonds Sociaux',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "  (Compte_Id        , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteExcedentRegion & "         ,            441281, 'Excédent Aides Région',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "  (Compte_Id        , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteExcedentDepartement & "         ,            441282,'Excédent Aides Départ.',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "  (Compte_Id        , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteExcedentEtat & "        ,             44112,   'Excédent Aides Etat',         False,      11 ); "

        ' This statement is split into more string pieces than the others. Each piece starts with
        ' a space, so the resulting SQL reads the same as the others.
        StrSql = StrSql & _
                " INSERT" & _
                " INTO TSC_Compte" & _
                "   (Compte_Id       , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteAideEtat & "       ,              7412,            'Aides Etat',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "   (Compte_Id       , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteAideRegion & "        ,              7442,          'Aides Région',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "   (Compte_Id       , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteAideDepartement & "        ,              7443,         'Aides Départ.',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "   (Compte_Id       , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        StrSql = StrSql & _
                " VALUES      (" & IdCompteFSE & "         ,             74117,           'Fond Social',         False,      11 ); "

        StrSql = StrSql & _
                " INSERT INTO TSC_Compte" & _
                "   (Compte_Id       , Compte_Cpt_Affect,              Compte_Lib, Compte_Bloque, Appli_Id) "
        ' This account's id is stored later as EtabConfig_CompteHebergement for every
        ' establishment configured in this run.
        StrSql = StrSql & _
                " VALUES      (" & IdCompteCaisseForfaits & ",             70621,       'Caisse Forfaits',         False,      11 ); "


        ' If the batch is rejected, the method returns False before reserving any advance-type
        ' ids.
        If Not BDD.ExecuteInsert(StrSql, False) Then
            Return False
        End If

        'Remplissage de la table DRC_TypeAvance
        Dim IdTypeAvanceExcedentEtat As Integer
        MaxIdBdd = Nothing
        ' Five DRC_TypeAvance ids are reserved the same way, with MaxIdBdd reset before each
        ' query. The DRC_Source batch and the establishment configs cite them later.
        If Not BDD.ExecuteSelect("SELECT NextId('DRC_TypeAvance')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdTypeAvanceExcedentEtat = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))

        Dim IdTypeAvanceExcedentRegion As Integer
        MaxIdBdd = Nothing
        If Not BDD.ExecuteSelect("SELECT NextId('DRC_TypeAvance')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdTypeAvanceExcedentRegion = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))

        Dim IdTypeAvanceExcedentDepartement As Integer
        MaxIdBdd = Nothing
        If Not BDD.ExecuteSelect("SELECT NextId('DRC_TypeAvance')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdTypeAvanceExcedentDepartement = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))

        Dim IdTypeAvanceExcedentFonSocia As Integer
        MaxIdBdd = Nothing
        If Not BDD.ExecuteSelect("SELECT NextId('DRC_TypeAvance')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdTypeAvanceExcedentFonSocia = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))

        Dim IdTypeAvanceExcedentTropPercu As Integer
        MaxIdBdd = Nothing
        If Not BDD.ExecuteSelect("SELECT NextId('DRC_TypeAvance')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdTypeAvanceExcedentTropPercu = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))

        ' Each advance type gets a fixed TypeAvance_Num from 1 to 5 and the Compte_Id of its
        ' surplus account: 1 Etat, 2 Région, 3 Département, 4 Fonds Sociaux, 5 Trop-Perçu. With
        ' the example ids above, the first row would cite Compte_Id 508 and the fifth would cite
        ' 504.
        StrSql = "  INSERT INTO DRC_TypeAvance (TypeAvance_Id,          TypeAvance_Lib, TypeAvance_Num,             Compte_Id) "
        StrSql = StrSql & _
                " VALUES           (" & IdTypeAvanceExcedentEtat & ",   'Excédent Aides Etat',              1, " & IdCompteExcedentEtat & "); "

        StrSql = StrSql & _
                " INSERT INTO DRC_TypeAvance (TypeAvance_Id,          TypeAvance_Lib, TypeAvance_Num,             Compte_Id) "
        StrSql = StrSql & _
                " VALUES           (" & IdTypeAvanceExcedentRegion & " , 'Excédent Aides Région',              2, " & IdCompteExcedentRegion & " ); "

        StrSql = StrSql & _
                " INSERT INTO DRC_TypeAvance (TypeAvance_Id,          TypeAvance_Lib, TypeAvance_Num,             Compte_Id) "
        StrSql = StrSql & _
                " VALUES           (" & IdTypeAvanceExcedentDepartement & " ,'Excédent Aides Départ.',              3, " & IdCompteExcedentDepartement & " ); "

        StrSql = StrSql & _
                " INSERT INTO DRC_TypeAvance (TypeAvance_Id,          TypeAvance_Lib, TypeAvance_Num,             Compte_Id) "
        StrSql = StrSql & _
                " VALUES           (" & IdTypeAvanceExcedentFonSocia & "  ,'Excédent Fonds Sociaux',              4, " & IdCompteExcedentInstitution_Ramassage & "  ); "

        StrSql = StrSql & _
                " INSERT INTO DRC_TypeAvance (TypeAvance_Id,          TypeAvance_Lib, TypeAvance_Num,             Compte_Id) "
        StrSql = StrSql & _
                " VALUES           (" & IdTypeAvanceExcedentTropPercu & "  ,   'Excédent Trop-Perçu',              5, " & IdCompteExcedentTropPercu & "  ); "

        ' This batch must run after the account batch, since every row cites a Compte_Id inserted
        ' there.
        If Not BDD.ExecuteInsert(StrSql, False) Then
            Return False
        End If


        'Remplissage de la table DRC_Source
        Dim IdSourceAideEtat As Integer
        MaxIdBdd = Nothing
        ' Four source ids are reserved. IdSourceAideEtat is reused below by every subsidy row and
        ' every establishment config row.
        If Not BDD.ExecuteSelect("SELECT NextId('DRC_Source')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdSourceAideEtat = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))

        Dim IdSourceAideRegion As Integer
        MaxIdBdd = Nothing
        If Not BDD.ExecuteSelect("SELECT NextId('DRC_Source')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdSourceAideRegion = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))

        Dim IdSourceAideDepartement As Integer
        MaxIdBdd = Nothing
        If Not BDD.ExecuteSelect("SELECT NextId('DRC_Source')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdSourceAideDepartement = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))

        Dim IdSourceFSE As Integer
        MaxIdBdd = Nothing
        If Not BDD.ExecuteSelect("SELECT NextId('DRC_Source')", "ProchainId", MaxIdBdd, False) Then
            Return False
        End If
        IdSourceFSE = CInt(MaxIdBdd.Tables(0).Rows(0).Item(0))

        ' Each source row pairs an aid account with the advance type of the same level. Etat goes
        ' with the Etat surplus type, Région with Région, Département with Département, and the
        ' FSE account with the Fonds Sociaux type.
        StrSql = "  INSERT INTO DRC_Source (Source_Id,      Source_Lib,             Compte_Id,          TypeAvance_Id) "
        StrSql = StrSql & _
                " VALUES       (" & IdSourceAideEtat & ",    'Aides Etat'," & IdCompteAideEtat & "," & IdTypeAvanceExcedentEtat & "); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Source (Source_Id,      Source_Lib,             Compte_Id,          TypeAvance_Id) "
        StrSql = StrSql & _
                " VALUES       (" & IdSourceAideRegion & " ,  'Aides Région'," & IdCompteAideRegion & " ," & IdTypeAvanceExcedentRegion & " ); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Source (Source_Id,      Source_Lib,             Compte_Id,          TypeAvance_Id) "
        StrSql = StrSql & _
                " VALUES       (" & IdSourceAideDepartement & " , 'Aides Départ.'," & IdCompteAideDepartement & " ," & IdTypeAvanceExcedentDepartement & " ); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Source (Source_Id,      Source_Lib,             Compte_Id,          TypeAvance_Id) "
        StrSql = StrSql & _
                " VALUES       (" & IdSourceFSE & "  ,   'Fond Social'," & IdCompteFSE & "  ," & IdTypeAvanceExcedentFonSocia & "  ); "

        If Not BDD.ExecuteInsert(StrSql, False) Then
            Return False
        End If

        'Remplissage de la table DRC_Bourse
        StrSql = "  INSERT INTO DRC_Bourse (Bourse_Id, Bourse_Code_Gep,                               Bourse_Lib, Bourse_Lib_Court, Bourse_Part, Bourse_Nb_PartTaux, Bourse_Paiement_Separe, Bourse_Avant_RP) "
        StrSql = StrSql & _
                " VALUES      (NextId('DRC_Bourse'),               1,          'Bourse nationale second cycle',            'NAT.',        True,                  0,                  False,            True); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Bourse (Bourse_Id, Bourse_Code_Gep,                               Bourse_Lib, Bourse_Lib_Court, Bourse_Part, Bourse_Nb_PartTaux, Bourse_Paiement_Separe, Bourse_Avant_RP) "
        StrSql = StrSql & _
                " VALUES      (NextId('DRC_Bourse'),              81,'Bourse nationale premier cycle - Taux 1',            'NAT.',       False,                  1,                  False,            True); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Bourse (Bourse_Id, Bourse_Code_Gep,                               Bourse_Lib, Bourse_Lib_Court, Bourse_Part, Bourse_Nb_PartTaux, Bourse_Paiement_Separe, Bourse_Avant_RP) "
        StrSql = StrSql & _
                " VALUES      (NextId('DRC_Bourse'),              82,'Bourse nationale premier cycle - Taux 2',            'NAT.',       False,                  2,                  False,            True); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Bourse (Bourse_Id, Bourse_Code_Gep,                               Bourse_Lib, Bourse_Lib_Court, Bourse_Part, Bourse_Nb_PartTaux, Bourse_Paiement_Separe, Bourse_Avant_RP) "
        StrSql = StrSql & _
                " VALUES      (NextId('DRC_Bourse'),              83,'Bourse nationale premier cycle - Taux 3',            'NAT.',       False,                  3,                  False,            True); "


        If Not BDD.ExecuteInsert(StrSql, False) Then
            Return False
        End If


        'Remplissage de la table DRC_Subvention
        StrSql = "  INSERT INTO DRC_Subvention (Subvention_Id,                Subvention_Lib, Subvention_Lib_Court, Subvention_Paiement_Separe, Subvention_Avant_RP,          Source_Id) "
        StrSql = StrSql & _
                " VALUES          (NextId('DRC_Subvention'),'Prime d''entrée en terminale',               'TERM',                      False,                True," & IdSourceAideEtat & "); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Subvention (Subvention_Id,                Subvention_Lib, Subvention_Lib_Court, Subvention_Paiement_Separe, Subvention_Avant_RP,          Source_Id) "
        StrSql = StrSql & _
                " VALUES          (NextId('DRC_Subvention'), 'Prime d''entrée en première',               'PREM',                      False,                True," & IdSourceAideEtat & "); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Subvention (Subvention_Id,                Subvention_Lib, Subvention_Lib_Court, Subvention_Paiement_Separe, Subvention_Avant_RP,          Source_Id) "
        StrSql = StrSql & _
                " VALUES          (NextId('DRC_Subvention'),  'Prime d''entrée en seconde',                'SEC',                      False,                True," & IdSourceAideEtat & "); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Subvention (Subvention_Id,                Subvention_Lib, Subvention_Lib_Court, Subvention_Paiement_Separe, Subvention_Avant_RP,          Source_Id) "
        StrSql = StrSql & _
                " VALUES          (NextId('DRC_Subvention'),         'Prime d''équipement',              'EQUIP',                       True,                True," & IdSourceAideEtat & "); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Subvention (Subvention_Id,                Subvention_Lib, Subvention_Lib_Court, Subvention_Paiement_Separe, Subvention_Avant_RP,          Source_Id) "
        StrSql = StrSql & _
                " VALUES          (NextId('DRC_Subvention'),      'Prime de qualification',               'QUAL',                      False,                True," & IdSourceAideEtat & "); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Subvention (Subvention_Id,                Subvention_Lib, Subvention_Lib_Court, Subvention_Paiement_Separe, Subvention_Avant_RP,          Source_Id) "
        StrSql = StrSql & _
                " VALUES          (NextId('DRC_Subvention'),             'Prime de mérite',              'MERIT',                      False,                True," & IdSourceAideEtat & "); "

        StrSql = StrSql & _
                " INSERT INTO DRC_Subvention (Subvention_Id,                Subvention_Lib, Subvention_Lib_Court, Subvention_Paiement_Separe, Subvention_Avant_RP,          Source_Id) "
        StrSql = StrSql & _
                " VALUES          (NextId('DRC_Subvention'), 'Prime d''aide à l''internat',              'INTER',                      False,                True," & IdSourceAideEtat & "); "

        If Not BDD.ExecuteInsert(StrSql, False) Then
            Return False
        End If


        'Remplissage de la table DRC_StatDrc
        StrSql = "  INSERT INTO DRC_StatDrc (StatDrc_Id,           StatDrc_Lib) "
        ' A single statistics row is added, with its id also taken from NextId inside the
        ' statement.
        StrSql = StrSql & _
                " VALUES       (NextId('DRC_StatDRC'),'FARPI'); "

        If Not BDD.ExecuteInsert(StrSql, False) Then
            Return False
        End If

        'Remplissage de la table DRC_EtabConfig
        Dim DsConfigDRCEtab As New DataSet
        ' Selects only the establishments in TSF_Etab that have no DRC_EtabConfig row yet. An
        ' establishment that is already configured is left as it is and gets no second row from
        ' this step. If no establishment qualifies, the loop below does nothing.
        If Not BDD.ExecuteSelect("SELECT Etab_Id FROM TSF_Etab WHERE Etab_Id NOT IN (SELECT DRC_EtabConfig.Etab_Id FROM DRC_EtabConfig)", "EtabSansConfigDRC", DsConfigDRCEtab, False) Then
            Return False
        End If

        Dim DrConfigDRCEtab As DataRow
        For Each DrConfigDRCEtab In DsConfigDRCEtab.Tables("EtabSansConfigDRC").Rows
            ' Sends one INSERT per establishment, each with the same defaults.
            ' IdCompteCaisseForfaits goes into EtabConfig_CompteHebergement, the two créance
            ' accounts and Contentieux go into their own columns, IdSourceAideEtat goes into
            ' EtabConfig_SourceBourse, and the Trop-Perçu type goes into
            ' EtabConfig_TypeAvanceRappelEncaiss. Etab_Id is concatenated straight from the
            ' DataRow value.
            StrSql = "  INSERT INTO DRC_EtabConfig (EtabConfig_Id,        Etab_Id      , EtabConfig_CompteHebergement, EtabConfig_CompteCreance, EtabConfig_CompteCreancePassee, EtabConfig_CompteContentieux, EtabConfig_SourceBourse, EtabConfig_TypeAvanceRappelEncaiss) "
            StrSql &= " VALUES          (NextId('DRC_EtabConfig')," & DrConfigDRCEtab("Etab_Id") & "," & IdCompteCaisseForfaits & "," & IdCompteCreanceEnCours & "   ," & IdCompteCreanceBourse & "   ," & IdCompteContentieux & "   ," & IdSourceAideEtat & "    ," & IdTypeAvanceExcedentTropPercu & "               );"
            ' The first rejected insert ends both the loop and the method, so establishments after
            ' it get no row in this run.
            If Not BDD.ExecuteInsert(StrSql, False) Then
                Return False
            End If
        Next


        'Modification de la table ksk_prelev
        StrSql = " ALTER TABLE ksk_prelev DROP COLUMN appli_id;" & vbCrLf
        StrSql = StrSql & " ALTER TABLE ksk_prelev ADD COLUMN compte_id numeric;" & vbCrLf
        ' SET STORAGE MAIN is a PostgreSQL column storage setting and leaves the column's values
        ' unchanged.
        StrSql = StrSql & " ALTER TABLE ksk_prelev ALTER COLUMN compte_id SET STORAGE MAIN;" & vbCrLf
        StrSql = StrSql & " ALTER TABLE ksk_prelev ALTER COLUMN compte_id SET NOT NULL;" & vbCrLf
        StrSql = StrSql & " COMMENT ON COLUMN ksk_prelev.compte_id IS 'Identifiant du compte à créditer';" & vbCrLf
        StrSql = StrSql & " ALTER TABLE ksk_prelev"
        ' The vbTab pieces supply the whitespace between tokens. Without them, 'ksk_prelev' and
        ' 'ADD', or 'MATCH SIMPLE' and 'ON', would run together and the SQL would not parse.
        StrSql = StrSql & vbTab & "ADD CONSTRAINT fkc_ksk_prelev_tsc_compte FOREIGN KEY (compte_id)"
        StrSql = StrSql & " REFERENCES tsc_compte (compte_id) MATCH SIMPLE"
        ' With ON DELETE CASCADE, deleting an account also deletes the ksk_prelev rows that point
        ' at it. With ON UPDATE CASCADE, a changed compte_id is carried into those rows.
        StrSql = StrSql & vbTab & "ON UPDATE CASCADE ON DELETE CASCADE;" & vbCrLf
        StrSql = StrSql & " CREATE INDEX fki_ksk_prelev_tsc_compte"
        ' The btree index on compte_id serves lookups from an account to its ksk_prelev rows,
        ' including those made by the cascades.
        StrSql = StrSql & vbTab & "ON ksk_prelev Using btree (compte_id);"
        ' The whole DDL script is sent in one call through ExecuteCommand rather than
        ' ExecuteInsert.
        If Not BDD.ExecuteCommand(StrSql, False) Then
            Return False
        End If


        'Modification du numéro de version dans la base de données
        StrSql = "UPDATE ZZZ_Parametre "
        StrSql = StrSql & " SET "
        StrSql = StrSql & _
                vbTab & "Parametre_Valeur = '21' "
        StrSql = StrSql & _
                "WHERE Parametre_Nom = 'VersionBDD' "
        ' The version is written last, so within the transaction it reaches 21 only together with
        ' every change above.
        If Not BDD.ExecuteUpdate(StrSql, False) Then
            Return False
        End If

        ' Commit makes every batch, the DDL and the version change durable at once.
        If Not BDD.CommitTransaction() Then Return False

        ' The connection opened at the start is closed only after a successful commit, and True is
        ' returned only if the close also succeeds.
        If Not BDD.Close() Then Return False

        Return True

    End Function

#End Region

#End Region

End Class
