' Shared helpers on the partial Data class that read and create reference rows in the database:
' school-year dates, find-or-create of divisions and paying banks, mapping an account's
' application code to a host type or an application, default account lookup, host details and the
' server clock. Every query is built as SQL text and run through BDD.ExecuteSelect or
' BDD.ExecuteInsert. On a database error the methods show a message box and return a fallback
' value (-1, 0, Nothing, False, Indefini or the local clock) instead of throwing. GetDivisionId is
' the one method that can open its own connection and transaction, when Connect is True. New keys
' come from a NextId query run just before each insert.
Imports VELRELIA.Conversion.Convert
Imports VELRELIA.Config.Config
Imports VELRELIA.DateTime.DateTime


Partial Public Class Data

#Region "Propriétés Publiques des données"


#End Region


#Region "Propriétés Privées des données"

#End Region


#Region "Méthodes"

#Region "Méthodes Publiques"
    ''' <summary>
    ''' Renvoit la date de début d'archive (c'est à dire 2 ans de plus pour voir 3 années)
    ''' </summary>
    ''' <returns>Datetime de l'année de début d'archive</returns>
    ''' <remarks></remarks>
    Public Shared Function GetDateArchive() As Date
        ' Finds the start year of the current school year, with the year assumed to begin in
        ' August, then goes back two more years so that three school years are covered. In March
        ' of year N the month is below 8, so the year is N-1 and the result is 1 August of N-3. In
        ' September of year N the result is 1 August of N-2.
        Dim MyYear As Integer
        GetDateArchive = Date.Now

        ' The August threshold is fixed here, while GetDateDebutAnneeScolaire reads the month from
        ' the MoisDebutAnneeSco parameter, so the two can disagree if that parameter is not 8.
        MyYear = IIf(GetDateArchive.Month >= 8, Date.Now.Year, Date.Now.Year - 1)

        MyYear = MyYear - 2
        GetDateArchive = New Date(MyYear, 8, 1)
        Return GetDateArchive

    End Function

    ''' <summary>
    ''' Renvoit la date de début d'année scolaire pour une date d'entrée (Subdivision de DateTime.Class)
    ''' </summary>
    ''' <param name="TheDate">Date de référence</param>
    ''' <returns>Date de début d'année de la Date d'entrée </returns>
    ''' <remarks></remarks>
    Public Shared Function GetDateDebutAnneeScolaire(ByVal TheDate As Date) As Date
        ' With the parameter set to 9, a June date of year N gives 1 September of N-1, and a
        ' September date of year N gives 1 September of N. The parameter must be between 1 and 12,
        ' or the New Date call throws.
        Dim MonYear As Integer = IIf(TheDate.Month >= ListParametre("MoisDebutAnneeSco").Parametre_Valeur, TheDate.Year, TheDate.Year - 1)
        Return New Date(MonYear, ListParametre("MoisDebutAnneeSco").Parametre_Valeur, 1)
    End Function

    ''' <summary>
    ''' Returns the latest EventFiche timestamp for either recovery act among the hosts of one
    ''' establishment. MAX still returns one row when no event matches, holding DBNull, and SiDbNull
    ''' turns that into the ZeroDateMin value. On a query error, Return Nothing gives Date's default
    ''' value.
    ''' </summary>
    Public Shared Function GetDateDerniereRecupSiecleReussie(ByVal EtabId As Integer) As Date
        Dim ds As DataSet = New DataSet
        Dim Sql As String = "  SELECT MAX(EventFiche_Date_Heure) "
        Sql &= " FROM TSF_EventFiche "
        Sql &= "   INNER JOIN TSF_Hote ON TSF_Hote.Hote_Id = TSF_EventFiche.Hote_Id "
        Sql &= " WHERE Etab_Id = " & EtabId
        Sql &= "   AND EventFiche_Acte IN (" & EventFicheActe.RecuperationSieclePleine & "," & EventFicheActe.RecuperationSiecleVide & ")"

        If Not BDD.ExecuteSelect(Sql, "DateDerniereRecupSiecleReussie", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If
        Return SiDbNull(ds.Tables("DateDerniereRecupSiecleReussie").Rows(0)(0), RetourDbNull.ZeroDateMin)
    End Function


    ''' <summary>
    ''' Finds a division by code inside one establishment, or inserts it. It returns the existing or
    ''' new Division_Id, or -1 when the lookup, key or insert fails. The Exit Function branches
    ''' (open, transaction, establishment or commit failure) return the Integer default of 0. EtabId
    ''' is ByRef: when it is 0 it is replaced with the lowest Etab_Id, and the caller sees that
    ''' value.
    ''' </summary>
    Public Shared Function GetDivisionId(ByVal Divcod As String, ByRef EtabId As Integer, Optional ByVal Connect As Boolean = False) As Integer
        Dim ds As DataSet = Nothing
        Dim Sql As String = String.Empty
        Dim LibMax As String
        Dim NewDivisionId As Integer

        ' LibMax keeps the full code. It is replaced below by the first 20 characters when the
        ' code is longer, so Division_Lib never exceeds 20 characters. For example, a 35-character
        ' code stores all 35 in Division_Divcod and the first 20 in Division_Lib.
        LibMax = Divcod

        ' Only with Connect does this method own the connection. Every exit in that mode must
        ' commit or roll back and then close, which is why each return path repeats the Connect
        ' test.
        If Connect Then
            If Not BDD.Open() Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Exit Function
            End If
            If Not BDD.BeginTransaction(False) Then
                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                BDD.Close()
                Exit Function
            End If
        End If

        ' The code is cut to 50 characters before the lookup and the insert.
        If Divcod.Length > 50 Then Divcod = Divcod.Substring(0, 50)
        ' Vérifie si la division en cours appartient déjà à la base
        Sql = " SELECT Division_Id, Etab_Id, Division_Divcod "
        Sql &= " FROM TSF_Division "
        ' Quotes are doubled by hand here, while the insert below escapes through ToTxtBDD. Both
        ' must produce the same stored text, or a division inserted once would never be found
        ' again.
        Sql &= " WHERE Division_Divcod = '" & Replace(Divcod, "'", "''") & "'"
        Sql &= " AND Etab_Id = " & EtabId
        If Not BDD.ExecuteSelect(Sql, "Division", ds, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
            Variables.Trace.AddToLogFile("GetDivisionId1 - " & Sql)
        Else
            If ds.Tables(0).Rows.Count > 0 Then 'Si la Division existe déjà, donc on retourne son Id
                ' In a single-line If, both statements after Then belong to the condition, so
                ' Close runs only when Connect is True.
                If Connect Then BDD.CommitTransaction(False) : BDD.Close()
                Return ds.Tables(0).Rows(0).Item("Division_Id") 'Sortie
            Else
                ' The key is fetched into a separate "Division_Id" table of the same DataSet, so
                ' the Division lookup result stays as Tables(0).
                If Not BDD.ExecuteSelect("SELECT NextId('TSF_Division')", "Division_Id", ds, False) Then
                    MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Variables.Trace.AddToLogFile("GetDivisionId2")
                Else
                    NewDivisionId = ds.Tables("Division_Id").Rows(0).Item(0)
                    ' An EtabId of 0 means "no establishment given". The division is then attached
                    ' to the establishment with the smallest Etab_Id, and the method gives up
                    ' (returning 0) if the Etab_Id table has no row.
                    If EtabId = 0 Then
                        If Not BDD.ExecuteSelect("SELECT Min(Etab_Id) FROM TSF_Etab", "Etab_Id", ds, False) Then
                            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Variables.Trace.AddToLogFile("SelectEtabId - " & Sql)
                            If Connect Then BDD.RollbackTransaction(False) : BDD.Close()
                            Exit Function
                        Else
                            If ds.Tables("Etab_Id").Rows.Count > 0 Then 'Si on a un établissement dans la base
                                EtabId = ds.Tables("Etab_Id").Rows(0).Item(0)
                            Else
                                If Connect Then BDD.RollbackTransaction(False) : BDD.Close()
                                Exit Function
                            End If
                        End If
                    End If

                    If Divcod.Length > 20 Then 'On a une division qui est trop longue pour tenir dans le champ Divlib  
                        LibMax = Divcod.Substring(0, 20)
                    End If

                    'Maintenant ajouter cette division à la base
                    Sql = " INSERT INTO TSF_Division (Division_Id, Etab_Id, Division_Divcod, Division_Lib, Niveau_Id "
                    Sql &= "  ) VALUES ("
                    Sql &= NewDivisionId & ","
                    Sql &= EtabId & ","
                    Sql &= ToTxtBDD(Divcod) & ","
                    Sql &= ToTxtBDD(LibMax) & ","
                    Sql &= "10" & ")" ' Affectation du Niveau 10 par défaut
                    If Not BDD.ExecuteInsert(Sql, False) Then
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Variables.Trace.AddToLogFile("InsertDivision - " & Sql)
                    Else
                        ' Commit comes before Close. If either fails, Exit Function returns 0
                        ' instead of the new key, even though the insert itself succeeded.
                        If Connect Then
                            If Not BDD.CommitTransaction(False) Then
                                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Exit Function
                            End If
                            If Not BDD.Close Then
                                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                                Exit Function
                            End If
                        End If
                        ' Sortie de la fonction avec retour de la clé nouvellement créée
                        Return NewDivisionId
                    End If
                End If
            End If
        End If
        ' Shared fall-through for the failed lookup, key or insert branches: the transaction is
        ' undone when this method opened it, and -1 signals failure.
        If Connect Then BDD.RollbackTransaction(False) : BDD.Close()
        Return -1
    End Function

    ''' <summary>
    ''' Finds a paying bank by label, or creates it when bAjoutSiNonTrouve is True. It returns the
    ''' Id, or -1 when nothing is found and adding is off, the label is empty, or a query fails. The
    ''' label is cut to 30 characters first, so a longer label matches the stored 30-character
    ''' prefix.
    ''' </summary>
    Public Shared Function GetEtabPayeurId(ByVal EtabPayeur_Lib As String, ByVal EtabPayeur_Bic As String,
                                           ByVal EtabPayeur_Code_Banque As Integer, Optional ByVal bAjoutSiNonTrouve As Boolean = True) As Integer
        Dim ds As DataSet = Nothing
        Dim Sql As String = String.Empty
        Dim newEtabPayeur_Id As Integer

        If EtabPayeur_Lib.Length > 30 Then
            EtabPayeur_Lib = EtabPayeur_Lib.Substring(0, 30)
        End If
        Sql = "  SELECT EtabPayeur_Id "
        Sql &= " FROM TSC_EtabPayeur "
        ' Both sides go through the database function NoSpecialChar, so the match is made on the
        ' transformed text and not on the raw label.
        Sql &= " WHERE NoSpecialChar(EtabPayeur_Lib) = NoSpecialChar(" & ToTxtBDD(EtabPayeur_Lib) & ")"
        If Not BDD.ExecuteSelect(Sql, "EtabPayeur", ds, False) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
        Else
            If ds.Tables(0).Rows.Count > 0 Then 'Si l'établissement existe déjà, donc on retourne son Id
                Return ds.Tables(0).Rows(0).Item("EtabPayeur_Id") 'Sortie
            Else
                If bAjoutSiNonTrouve Then ' on l'ajoute
                    If EtabPayeur_Lib.Length = 0 Then
                        MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    Else
                        If Not BDD.ExecuteSelect("SELECT NextId('TSC_EtabPayeur')", "EtabPayeur_Id", ds, False) Then
                            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                        Else
                            newEtabPayeur_Id = ds.Tables("EtabPayeur_Id").Rows(0).Item(0)

                            Sql = "  INSERT INTO TSC_EtabPayeur (EtabPayeur_Id, EtabPayeur_Lib, EtabPayeur_Code_Banque, EtabPayeur_Logo, EtabPayeur_Bic, EtabPayeur_Actif) "
                            Sql &= " VALUES ("
                            Sql &= newEtabPayeur_Id & ","
                            Sql &= ToTxtBDD(EtabPayeur_Lib) & ", "
                            ' A bank code of 0 or less is stored as Null. For example, 123 is
                            ' written as 123, and 0 becomes Null.
                            Sql &= IIf(EtabPayeur_Code_Banque > 0, EtabPayeur_Code_Banque, "Null") & ", "
                            ' The logo is stored as an empty string, and the new bank is created
                            ' active.
                            Sql &= "'', "
                            Sql &= ToTxtBDD(EtabPayeur_Bic) & ", "
                            Sql &= "True )"

                            If Not BDD.ExecuteInsert(Sql, False) Then
                                MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Warning)
                            Else
                                Return newEtabPayeur_Id
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return -1

    End Function

    ''' <summary>
    ''' Maps the application code of an account's affectation to a host category, taking only
    ''' accounts whose Compte_Cpt_Affect starts with "4". There is no establishment filter, so only
    ''' the first returned row decides. No row, a query error or an unlisted code all give -1 cast
    ''' to TypeHote.
    ''' </summary>
    Public Shared Function GetCompteAffectElecom(ByVal _Compte_Id As Integer) As TypeHote
        Dim ds As New DataSet
        Dim Sql As String
        Dim TypeHote As TypeHote = -1

        '  Récupérer l'application liée au compte passé en param

        Sql = " SELECT CptAffect_Application"
        Sql &= " FROM TSC_CptAffect"
        Sql &= "   INNER JOIN TSC_Compte ON TSC_CptAffect.Compte_Id = TSC_Compte.Compte_Id"
        Sql &= " WHERE TSC_CptAffect.Compte_Id = " & _Compte_Id

        Sql &= "   AND TSC_Compte.Compte_Cpt_Affect LIKE '4%' "

        If Not BDD.ExecuteSelect(Sql, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            If ds.Tables(0).Rows.Count > 0 Then
                ' The Accueil codes are mapped to a category here, but GetCompteAffectAppli has no
                ' Accueil case and returns Indefini for them.
                Select Case CInt(ds.Tables(0).Rows(0).Item("CptAffect_Application"))
                    Case CompteAffecte.SelfEleves, CompteAffecte.CafetEleves, CompteAffecte.PhotocopEleves, CompteAffecte.ArticleAVendreEleves, CompteAffecte.AccueilEleves
                        TypeHote = TypeHote.Eleve

                    Case CompteAffecte.SelfCommensaux, CompteAffecte.CafetCommensaux, CompteAffecte.PhotocopCommensaux, CompteAffecte.ArticleAVendreCommensaux, CompteAffecte.AccueilCommensaux
                        TypeHote = TypeHote.Commensal
                    Case CompteAffecte.SelfStagiaires, CompteAffecte.CafetStagiaires, CompteAffecte.PhotocopStagiaires, CompteAffecte.ArticleAVendreStagiaires, CompteAffecte.AccueilStagiaires
                        TypeHote = TypeHote.Stagiaire
                    Case CompteAffecte.SelfJetables, CompteAffecte.CafetJetables, CompteAffecte.PhotocopJetables, CompteAffecte.ArticleAVendreJetables, CompteAffecte.AccueilJetables
                        TypeHote = TypeHote.Jetable
                    Case Else
                        TypeHote = -1
                End Select
            End If
        End If
        Return TypeHote
    End Function

    ''' <summary>
    ''' Renvoi l'Application associée au Compte affecté passé en param
    ''' </summary>
    ''' <param name="_Compte_Id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetCompteAffectAppli(ByVal _Compte_Id As Integer, ByVal _Etab_Id As Integer) As Appli
        ' Same query as GetCompteAffectElecom, but it maps the code to an application instead of a
        ' host category. An _Etab_Id of 0 or less drops the establishment filter, and only the
        ' first matching row is read.
        Dim ds As New DataSet
        Dim Sql As String
        Dim Appli As Appli

        '  Récupérer l'application liée au compte passé en param
        Appli = Appli.Indefini
        Sql = " SELECT CptAffect_Application"
        Sql &= " FROM TSC_CptAffect"
        Sql &= " INNER JOIN TSC_Compte ON TSC_CptAffect.Compte_Id = TSC_Compte.Compte_Id"
        Sql &= " WHERE TSC_CptAffect.Compte_Id = " & _Compte_Id
        If _Etab_Id > 0 Then
            Sql &= " AND TSC_CptAffect.Etab_Id = " & _Etab_Id

        End If
        Sql &= " AND TSC_Compte.Compte_Cpt_Affect LIKE '4%' "

        If Not BDD.ExecuteSelect(Sql, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            If ds.Tables(0).Rows.Count > 0 Then
                Select Case ds.Tables(0).Rows(0).Item("CptAffect_Application")
                    Case CompteAffecte.SelfEleves, CompteAffecte.SelfStagiaires, CompteAffecte.SelfCommensaux, CompteAffecte.SelfJetables
                        Appli = Appli.Self
                    Case CompteAffecte.CafetEleves, CompteAffecte.CafetStagiaires, CompteAffecte.CafetCommensaux, CompteAffecte.CafetJetables
                        Appli = Appli.Cafeteria
                    Case CompteAffecte.PhotocopEleves, CompteAffecte.PhotocopStagiaires, CompteAffecte.PhotocopCommensaux, CompteAffecte.PhotocopJetables
                        Appli = Appli.Photocopie
                    Case CompteAffecte.ArticleAVendreEleves, CompteAffecte.ArticleAVendreStagiaires, CompteAffecte.ArticleAVendreCommensaux, CompteAffecte.ArticleAVendreJetables
                        Appli = Appli.ArticleAVendre
                    Case Else
                        Appli = Appli.Indefini
                End Select
            End If
        End If
        Return Appli
    End Function


    ''' <summary>
    ''' récupère le compte défini par défaut pour la classe 4 ou classe 7
    ''' </summary>
    ''' <param name="_Etab_Id">Etablissement</param>
    ''' <param name="_CptAffect_Application">Appli</param>
    ''' <param name="_Compte_Id4">clase 4</param>
    ''' <param name="_Compte_Id7">clase 7</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>20170403 Ajout du test pour qu'un test retourne True</history>
    Public Shared Function GetDefaultCompte(ByVal _Etab_Id As Integer, _
                                            ByVal _CptAffect_Application As CompteAffecte, _
                                            ByRef _Compte_Id4 As Integer, _
                                            ByRef _Compte_Id7 As Integer) As Boolean
        ' Both ByRef outputs are reset to 0 before the query, so on failure or with no rows the
        ' caller sees 0 for both. When several class 4 or class 7 accounts match, each row
        ' overwrites the previous one, so the last row of each class wins.
        Dim ds As New DataSet
        Dim Sql As String
        Dim i As Integer = 0

        '  Récupérer le Compte lié  
        Sql = "SELECT TSC_CptAffect.Compte_Id, TSC_Compte.Compte_Cpt_Affect "
        Sql &= "FROM TSC_CptAffect "
        Sql &= "INNER JOIN TSC_Compte ON TSC_CptAffect.Compte_Id = TSC_Compte.Compte_Id "
        Sql &= "WHERE TSC_CptAffect.CptAffect_Application = " & CType(_CptAffect_Application, Integer) & " "

        Sql &= "   AND (TSC_Compte.Compte_Cpt_Affect LIKE '4%' "
        Sql &= " OR TSC_Compte.Compte_Cpt_Affect LIKE '7%') "
        ' The filter is skipped only for -1 or below. An _Etab_Id of 0 still filters on Etab_Id =
        ' 0, unlike GetCompteAffectAppli, where 0 means "all establishments".
        If _Etab_Id > -1 Then
            Sql &= "AND TSC_CptAffect.Etab_Id = " & _Etab_Id & " "
        End If

        _Compte_Id4 = 0
        _Compte_Id7 = 0

        If Not BDD.ExecuteSelect(Sql, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        Else
            If ds.Tables(0).Rows.Count > 0 Then
                For Each myRow As DataRow In ds.Tables(0).Rows
                    If myRow("Compte_Cpt_Affect").ToString.StartsWith("4") Then

                        _Compte_Id4 = myRow("Compte_Id")
                        i += 1
                    End If
                    If myRow("Compte_Cpt_Affect").ToString.StartsWith("7") _
                        Then
                        _Compte_Id7 = myRow("Compte_Id")
                        i += 1
                    End If
                Next
                ' The result depends on the two Ids, not on the counter i. The counter stays at 2
                ' or more if one class matched twice, but the result is False unless both classes
                ' produced a nonzero Id.
                Return (_Compte_Id4 <> 0 And _Compte_Id7 <> 0)
            Else
                ' With no rows, i is still 0, so this always returns False. The result above is
                ' True only when both classes were found.
                Return (i = 2)
            End If
        End If

    End Function


    ''' <summary>
    ''' récupère le compte défini par défaut pour une clase de compte d'une séquence 
    ''' </summary>
    ''' <param name="_Etab_Id"></param>
    ''' <param name="_CptAffect_Application"></param>
    ''' <param name="_ClasseCompte">clasee de compte à rchercher (login de la category)</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDefaultCompte(ByVal _Etab_Id As Integer, _
                                            ByVal _CptAffect_Application As CompteAffecte, _
                                            ByVal _ClasseCompte As Integer) As Integer
        ' Returns the first Compte_Id whose account number starts with the given class digit; for
        ' example, a class of 6 builds LIKE '6%'. When the query fails or finds no row, the
        ' function reaches End Function without a Return and yields 0.
        Dim ds As New DataSet
        Dim Sql As String

        '  Récupérer le Catégory lié  
        Sql = "SELECT TSC_CptAffect.Compte_Id "
        Sql &= "FROM TSC_CptAffect "
        Sql &= "INNER JOIN TSC_Compte ON TSC_CptAffect.Compte_Id = TSC_Compte.Compte_Id "
        Sql &= "WHERE TSC_CptAffect.CptAffect_Application = " & CType(_CptAffect_Application, Integer) & " "

        Sql &= "   AND TSC_Compte.Compte_Cpt_Affect LIKE '" & _ClasseCompte & "%' "
        If _Etab_Id > -1 Then
            Sql &= "AND TSC_CptAffect.Etab_Id = " & _Etab_Id & " "
        End If

        If Not BDD.ExecuteSelect(Sql, "Liste", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        Else
            If ds.Tables(0).Rows.Count > 0 Then
                Return ds.Tables(0).Rows(0).Item("Compte_Id")
            End If

        End If
    End Function

    ''' <summary>
    ''' Renvoi un tableau avec les différentes informations de l'hote désiré
    ''' </summary>
    ''' <param name="_Hote_Id"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    ''' <history>
    ''' 240608 - Suppression du concat pour le mode d'avec l'enumeration (apparition de nombres 0/1/2 dans les fenetres )
    ''' </history>
    Public Shared Function GetHoteInfos(ByVal _Hote_Id As Integer) As Hashtable
        ' Builds a Hashtable of one host's name, first name, division code, regime, mode and card,
        ' keyed by column name, with DBNull values converted by SiDbNull. It returns Nothing on a
        ' query error or when the host does not exist. The two LEFT JOINs keep hosts that have no
        ' division or regime.
        Dim ds As New DataSet
        Dim HoteInfos As New Hashtable
        ' The mode resource set is loaded on each call, and its strings are written into the SQL
        ' as literal labels. The CASE has no ELSE, so any other Hote_Mode value comes back as
        ' NULL.
        Dim rm As New Resources.ResourceManager("VELRELIA.Ressources.Mode", GetType(VELRELIA.Ressources.Ressources).Assembly)
        Dim Sql As String

        Sql = "SELECT Hote_Elenom , Hote_Elepre, Division_Divcod, Regime_Lib, Hote_Carte, Hote_Elecom, "

        Sql &= " CASE TSF_Hote.Hote_Mode "
        Sql &= "   WHEN " & THoteMode.Acces & " THEN '" & rm.GetString(THoteMode.Acces) & "' "
        Sql &= "   WHEN " & THoteMode.NonAutorise & " THEN '" & rm.GetString(THoteMode.NonAutorise) & "' "
        Sql &= "   WHEN " & THoteMode.Autorise & " THEN '" & rm.GetString(THoteMode.Autorise) & "' "
        Sql &= " END AS Hote_Mode "

        Sql &= " FROM TSF_Hote"
        Sql &= "   LEFT JOIN TSF_Division ON TSF_Hote.Division_Id = TSF_Division.Division_Id"
        Sql &= "   LEFT JOIN TSF_Regime ON TSF_Hote.Regime_Id = TSF_Regime.Regime_Id"
        Sql &= " WHERE Hote_Id = " & _Hote_Id & " "

        If Not BDD.ExecuteSelect(Sql, "Hote", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Nothing
        End If

        If ds.Tables(0).Rows.Count > 0 Then
            HoteInfos.Add("Hote_Elenom", SiDbNull(ds.Tables("Hote").Rows(0).Item("Hote_Elenom"), RetourDbNull.VbNullString))
            HoteInfos.Add("Hote_Elepre", SiDbNull(ds.Tables("Hote").Rows(0).Item("Hote_Elepre"), RetourDbNull.VbNullString))
            HoteInfos.Add("Division_Divcod", SiDbNull(ds.Tables("Hote").Rows(0).Item("Division_Divcod"), RetourDbNull.VbNullString))
            HoteInfos.Add("Regime_Lib", SiDbNull(ds.Tables("Hote").Rows(0).Item("Regime_Lib"), RetourDbNull.VbNullString))
            HoteInfos.Add("Hote_Mode", SiDbNull(ds.Tables("Hote").Rows(0).Item("Hote_Mode"), RetourDbNull.VbNullString))
            HoteInfos.Add("Hote_Carte", SiDbNull(ds.Tables("Hote").Rows(0).Item("Hote_Carte"), RetourDbNull.VbNullString))
            Return HoteInfos

        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Récupèrer le mode de défaut stocker en BDD
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetHoteElecomMode(ByVal _Hote_Id As Integer,
                                             ByRef _Hote_EleCom As Integer, ByRef _Hote_Mode As Integer) As Boolean
        ' Reads the raw category and mode of one host into the ByRef integers, casting through
        ' TypeHote and THoteMode and back to Integer. Both outputs are left untouched when the
        ' query fails or the host is missing, and the method returns False in those cases.
        Dim ds As New DataSet
        Dim Sql As String
        Sql = "SELECT Hote_EleCom , Hote_Mode FROM TSF_Hote WHERE Hote_Id = " & _Hote_Id & " "

        If Not BDD.ExecuteSelect(Sql, "Hote", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return False
        End If
        If ds.Tables(0).Rows.Count > 0 Then
            _Hote_EleCom = CType(ds.Tables("Hote").Rows(0).Item("Hote_EleCom"), TypeHote)
            _Hote_Mode = CType(ds.Tables("Hote").Rows(0).Item("Hote_Mode"), THoteMode)
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' renvoi le premier bit à 1 en partant de 1
    ''' </summary>
    ''' <param name="_Bornes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFirstBorne(ByVal _Bornes As Integer, ByVal _Appli As Appli) As Integer
        ' Scans bit positions from 1 up to the number of terminals the application uses, in
        ' IsBitTrue's numbering, and returns the first one that is set. If only positions 2 and 3
        ' are set, the result is 2. It returns 0 when no bit in range is set or the count is 0.
        Dim i As Integer
        For i = 1 To Variables.ListAppli(_Appli).Appli_Nb_Bornes_Used
            If IsBitTrue(_Bornes, i) Then
                Return i
            End If
        Next
        Return 0
    End Function

#Region "Jours de vacances"

    ''' <summary>
    ''' Renvoyer les jours de vacances séparés par des virgules
    ''' </summary>
    ''' <param name="_DateDebut">Date de début de la plage à tester</param>
    ''' <param name="_DateFin">Date de fin de la plage à tester</param>
    ''' <returns>une string avec les différents jours de vacances séparés par des virgules, ou une string vide</returns>
    ''' <remarks></remarks>
    Public Shared Function GetJoursVacances(ByVal _DateDebut As Date, _
                                             ByVal _DateFin As Date, _
                                             ByVal _Etab_Id As Long) As String
        ' The vacation days are computed only for establishments whose configuration enables them.
        ' Otherwise the empty string means "no vacation days", as it does from the two-argument
        ' overload.
        If ListEtabConfig(_Etab_Id).EtabConfig_Look_Vacances Then
            Return GetJoursVacances(_DateDebut, _DateFin)
        Else
            Return ""
        End If
    End Function

#End Region

    ''' <summary>
    ''' Asks the database server for its own clock so that timestamps agree across client machines.
    ''' It falls back to the local Now when the query fails, and also when the value cannot be
    ''' converted, because the empty Catch swallows the conversion error.
    ''' </summary>
    Public Shared Function GetDateHeureDePostgre() As Date
        Dim ds As New DataSet

        If Not BDD.ExecuteSelect("SELECT now()", "DateHeureDePostgre", ds) Then
            MessageBox.Show(BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return Now
        End If
        Try
            Return CDate(ds.Tables("DateHeureDePostgre").Rows(0).Item(0))
        Catch : End Try
        Return Now
    End Function
#End Region


#Region "Méthodes Privées"

#End Region

#End Region

End Class
