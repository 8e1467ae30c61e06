''' <summary>
''' Settings of one local authority for one school: connection URL, login and password read from
''' COL_EtabConfig.
''' </summary>
Public Class Collectivite

    Protected iEtab_Id As Integer = -1
    Protected sUrl As String = ""
    Protected sLogin As String = ""
    Protected sPwd As String = ""

    Public Sub New(ByVal Etab_Id As Integer, ByVal specificite As CollectiviteSpecificite)
        ' Affecte les valeurs correspondantes à l'établissement spécifié
        Me.iEtab_Id = Etab_Id

        ' Récupère les informations de l'établissement
        GetEtabConfig(specificite)

    End Sub


    Private Sub GetEtabConfig(ByVal specificite As CollectiviteSpecificite)
        ' Récupère les informations de l'établissement dans la table COL_EtabConfig 
        Dim ds As New DataSet
        Dim sCmd As String

        ' Composition de la requete
        sCmd = "  SELECT * "
        sCmd &= " FROM COL_EtabConfig "
        ' Only an Etab_Id above zero selects one school; the default -1 or 0 falls back to
        ' every school from Autorisation.GetListEtab.
        If iEtab_Id > 0 Then
            sCmd &= " WHERE Etab_Id = " & iEtab_Id
        Else
            sCmd &= " WHERE Etab_Id IN (" & Autorisation.GetListEtab & ") "
        End If
        sCmd &= "   AND EtabConfig_Collectivite = " & specificite
        ' When several schools match, the ordering makes the lowest Etab_Id supply the
        ' settings.
        sCmd &= " ORDER BY Etab_Id "

        ' Execution de la requete
        If Not BDD.ExecuteSelect(sCmd, "EtabConfig", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' Expects at least one matching row; Rows(0) throws when the school has no
        ' configuration for this authority.
        With ds.Tables("EtabConfig")
            sUrl = .Rows(0).Item("EtabConfig_Url")
            sLogin = .Rows(0).Item("EtabConfig_Login")
            sPwd = .Rows(0).Item("EtabConfig_Pwd")
        End With
    End Sub

    ''' <summary>
    ''' Returns -1 with empty outputs when no fee scale matches the label. Otherwise only the
    ''' first row is used, in no set order.
    ''' </summary>
    Public Shared Function GetBaremeId(ByVal libelleRecherche As String, ByRef Bareme_Lib As String, ByRef QF As Integer, ByRef TarifSelf As Integer) As Integer

        ' Récupère Bareme_Id grâce au libelle
        Dim ds As New DataSet
        Dim sCmd As String

        ' Composition de la requete
        sCmd = "  SELECT TSC_Bareme.Bareme_Id, Bareme_Lib, Bareme_Plafond_1_Enfant, COALESCE(Tarif_Id, -1) AS Tarif_Id "
        sCmd &= " FROM TSC_Bareme "
        sCmd &= "   LEFT JOIN COL_IdfBaremeTarif ON COL_IdfBaremeTarif.Bareme_Id = TSC_Bareme.Bareme_Id "
        ' ILIKE matches without regard to case.
        sCmd &= " WHERE Bareme_Lib ILIKE " & Conversion.Convert.ToTxtBDD(libelleRecherche)

        ' Execution de la requete
        If Not BDD.ExecuteSelect(sCmd, "Bareme", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        ' Test si le barème existe dans la table TSC_Bareme
        If ds.Tables("Bareme").Rows.Count = 0 Then
            Bareme_Lib = ""
            QF = 0
            TarifSelf = -1
            Return -1
        End If


        Bareme_Lib = ds.Tables("Bareme").Rows(0).Item("Bareme_Lib")
        QF = ds.Tables("Bareme").Rows(0).Item("Bareme_Plafond_1_Enfant")
        TarifSelf = ds.Tables("Bareme").Rows(0).Item("Tarif_Id")

        ' retourne la valeur de bareme_Id
        Return CType(ds.Tables("Bareme").Rows(0).Item("Bareme_Id"), Integer)

    End Function

    Public Shared Function GetListeEtabConcernes(ByVal specificite As CollectiviteSpecificite) As String
        ' Permet de récuperer la liste des établissements suivis par la collectivité
        Dim ds As New DataSet
        Dim sCmd As String

        ' Composition de la requete
        sCmd = "  SELECT GROUP_CONCAT(Etab_Id::text) "
        sCmd &= " FROM COL_EtabConfig "
        sCmd &= " WHERE EtabConfig_Collectivite = " & specificite

        ' Execution de la requete
        If Not BDD.ExecuteSelect(sCmd, "ListeEtabConcernes", ds, False) Then
            Throw New Exception(BDD.ErrorMessage)
        End If

        Return Conversion.Convert.SiDbNull(ds.Tables("ListeEtabConcernes").Rows(0).Item(0))


    End Function

    Public Shared Function IsEtabConcerne(ByVal Etab_Id As Integer, ByVal specificite As CollectiviteSpecificite) As Boolean
        ' Récupère Les établissements suivis par la collectivité
        Dim ds As New DataSet
        Dim sCmd As String

        ' Composition de la requete
        sCmd = "  SELECT Etab_Id "
        sCmd &= " FROM COL_EtabConfig "
        sCmd &= " WHERE EtabConfig_Collectivite = " & specificite
        sCmd &= "   AND Etab_Id = " & Etab_Id

        ' Execution de la requete
        If Not BDD.ExecuteSelect(sCmd, "IsEtabConcerne", ds) Then Throw (New Exception(BDD.ErrorMessage))

        ' Test si l'établissement existe dans la table COL_EtabConfig
        Return ds.Tables("IsEtabConcerne").Rows.Count > 0

    End Function

    ''' <summary>
    ''' Each authority owns bit (value - 1) of the Collectivite parameter. For example, value 3
    ''' tests 2^2 = 4, and a parameter of 5 (binary 101) switches on values 1 and 3.
    ''' </summary>
    Public Shared Function IsSpecificiteUtilisee(ByVal specificite As CollectiviteSpecificite) As Boolean
        ' Verification de l'activation de la collectivite
        If specificite = CollectiviteSpecificite.Alsace Then
            Return (CType(ListParametre("Collectivite").Parametre_Valeur, Integer) And (2 ^ (CType(specificite, Integer) - 1))) > 0
        Else
            Return ListAppli.Item(34).IsActivate AndAlso (CType(ListParametre("Collectivite").Parametre_Valeur, Integer) And (2 ^ (CType(specificite, Integer) - 1))) > 0
        End If
    End Function

End Class
