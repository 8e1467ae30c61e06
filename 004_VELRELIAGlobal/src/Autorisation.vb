' Checks the current user's rights and applies them to the user interface: it returns access
' levels, enables or disables controls, styles menu tools as locked or unlocked, and covers tab
' pages with a refusal label. Every check reads the shared rights table Variables.ListDroits,
' keyed by Droit, and the user ids -99 and 1 skip that table and are granted everything. The list
' functions build comma-separated id strings of establishments and record types, which
' IsEtabAutorised then searches. HasAccessAllEtab and IsInGroupeUserAdmin query the database
' through Variables.BDD and show its error message in a box when the query fails.
Option Explicit On
Option Infer Off

Imports System.Windows.Forms

Public Class Autorisation
    ''' <summary>
    ''' Shared by every method in the class. The key "Droit.MsgBoxAcces" supplies the refusal text
    ''' shown whenever a caller passes ShowMessage as True and access is denied.
    ''' </summary>
    Private Shared rmMessage As Resources.ResourceManager = New Resources.ResourceManager("VELRELIA.Ressources.Message_Global", GetType(VELRELIA.Ressources.Ressources).Assembly)

#Region "Droit d'accès"

    ''' <summary>
    ''' Same as the two-argument overload but silent, so GetListElecom and other callers can test
    ''' rights without any message box.
    ''' </summary>
    Public Shared Function TypeAcces(ByVal Droit As Droit) As TypeAcces
        Return TypeAcces(Droit, False)
    End Function

    Public Shared Function TypeAcces(ByVal Droit As Droit, ByVal ShowMessage As Boolean) As TypeAcces
        ' Users -99 and 1 never look at ListDroits and always get AccesTotal. Every other method
        ' in this class uses the same test.
        If Variables.User_Id <> -99 AndAlso Variables.User_Id <> 1 Then
            ' A right missing from ListDroits is treated the same as one stored with AucunAcces.
            ' OrElse makes sure the indexer is only reached when the key exists.
            If Not Variables.ListDroits.ContainsKey(Droit) OrElse Variables.ListDroits(Droit).TypeAcces = VELRELIA.Global.TypeAcces.AucunAcces Then
                If ShowMessage Then
                    MessageBox.Show(rmMessage.GetString("Droit.MsgBoxAcces"), Application.ProductName, MessageBoxButtons.OK)
                End If
                Return VELRELIA.Global.TypeAcces.AucunAcces
            Else
                ' Returns the stored level converted to TypeAcces, so any level other than
                ' AucunAcces passes through unchanged.
                Return CType(Variables.ListDroits(Droit).TypeAcces, VELRELIA.Global.TypeAcces)
            End If
        Else
            Return VELRELIA.Global.TypeAcces.AccesTotal
        End If
    End Function

#Region "Acces control"
    ''' <summary>Autorise l'accès à un CONTROL suivant les droits de l'utilisateur courant.</summary>
    ''' <param name="Droit">Droit.</param>
    ''' <param name="ctrl">Nom du contrôle sur lequel s'applique le droit.</param>
    ''' <returns>True si l'utilisateur a accès aux informations.</returns>
    Public Shared Function AccesControl(ByVal Droit As Droit, ByRef ctrl As Object) As Boolean
        ' Silent overload: the control is enabled or disabled, but no message box is shown.
        Return AccesControl(Droit, ctrl, False)
    End Function

    ''' <summary>Autorise l'accès à un CONTROL suivant les droits de l'utilisateur courant.</summary>
    ''' <param name="Droit">Droit.</param>
    ''' <param name="ctrl">Nom du contrôle sur lequel s'applique le droit.</param>
    ''' <returns>True si l'utilisateur a accès aux informations.</returns>
    Public Shared Function AccesControl(ByVal Droit As Droit, ByRef ctrl As Object, ByVal ShowMessage As Boolean) As Boolean
        ' ctrl is late-bound, so any object with an Enabled property works. An object without one
        ' fails at run time.
        If Variables.User_Id <> -99 AndAlso Variables.User_Id <> 1 Then
            ' Stricter than TypeAcces: only AccesTotal enables the control. Any lower stored level
            ' disables it, just as a missing right does.
            If Variables.ListDroits.ContainsKey(Droit) AndAlso Variables.ListDroits(Droit).TypeAcces = VELRELIA.Global.TypeAcces.AccesTotal Then
                ctrl.Enabled = True
                Return True
            Else
                ctrl.Enabled = False
                If ShowMessage Then
                    MessageBox.Show(rmMessage.GetString("Droit.MsgBoxAcces"), Application.ProductName, MessageBoxButtons.OK)
                End If
                Return False
            End If
        Else
            ctrl.Enabled = True
            Return True
        End If
    End Function

#End Region

#Region "Acces menu"

    ''' <summary>
    ''' Styles one of the Configuration menu tools on frmMain. The caller decides the enabled flag;
    ''' no rights are read here. Any exception, for example from the late-bound MenuTS lookup when
    ''' the form differs, is caught and discarded, so a failure leaves the menu unchanged without
    ''' notice.
    ''' </summary>
    Public Shared Sub AccesMenu(ByVal droit As Droit, ByVal enabled As Boolean)
        Try
            Dim form As Object = Nothing
            Dim col As Infragistics.Win.UltraWinToolbars.ToolBase = Nothing
            Dim tbm As Infragistics.Win.UltraWinToolbars.UltraToolbarsManager = Nothing

            form = Variables.fMain
            If Not (form Is Nothing) AndAlso form.Name = "frmMain" Then
                ' The Droit name's suffix chooses the parent menu, mnuConfig or mnuEdition. Any
                ' other suffix leaves tbm as Nothing and nothing is done.
                If droit.ToString.EndsWith("Configuration") Then
                    tbm = CType(form.MenuTS.Toolbars("MainMenu").Tools("mnuConfig").ToolbarsManager, Infragistics.Win.UltraWinToolbars.UltraToolbarsManager)
                ElseIf droit.ToString.EndsWith("Edition") Then
                    tbm = CType(form.MenuTS.Toolbars("MainMenu").Tools("mnuEdition").ToolbarsManager, Infragistics.Win.UltraWinToolbars.UltraToolbarsManager)
                End If
                If Not (tbm Is Nothing) Then
                    ' Only six Configuration rights are mapped here. An Edition right still finds
                    ' tbm, but no Case matches, col stays Nothing and the menu is untouched.
                    Select Case droit
                        Case VELRELIA.Global.Droit.Reservation_Configuration
                            col = tbm.Tools("mnuConfigReserv")
                        Case VELRELIA.Global.Droit.Acces_Configuration
                            col = tbm.Tools("mnuConfigAcces")
                        Case VELRELIA.Global.Droit.Aide_Configuration
                            col = tbm.Tools("mnuConfigAide")
                        Case VELRELIA.Global.Droit.ArticleAVendre_Configuration
                            col = tbm.Tools("mnuConfigArticleAVendre")
                        Case VELRELIA.Global.Droit.Cafeteria_Configuration
                            col = tbm.Tools("mnuConfigCafet")
                        Case VELRELIA.Global.Droit.Comptabilite_Configuration
                            col = tbm.Tools("mnuConfigCompte")
                    End Select
                    If Not (col Is Nothing) Then
                        If enabled Then
                            col.SharedProps.Enabled = True
                            col.SharedProps.AppearancesLarge.Appearance.ForeColor = Color.Empty
                            col.SharedProps.AppearancesSmall.Appearance.ForeColor = Color.Empty
                            col.SharedProps.AppearancesSmall.AppearanceOnMenu.Image = Nothing
                            col.SharedProps.AppearancesLarge.AppearanceOnToolbar.Image = Nothing
                        Else
                            ' In the locked state the tool stays enabled and only looks locked:
                            ' gray text plus lock images. Callers that must block the action need
                            ' their own check.
                            col.SharedProps.Enabled = True
                            col.SharedProps.AppearancesLarge.Appearance.ForeColor = Color.Gray
                            col.SharedProps.AppearancesSmall.Appearance.ForeColor = Color.Gray
                            col.SharedProps.AppearancesSmall.AppearanceOnMenu.Image = VELRELIA.Graphisme.Image.GetFromRessource("VELRELIA.Ressources.lock_ctrl.png")
                            col.SharedProps.AppearancesLarge.AppearanceOnToolbar.Image = VELRELIA.Graphisme.Image.GetFromRessource("VELRELIA.Ressources.locked3.png")
                        End If
                    End If
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Shows a menu tool as unlocked or locked by rights, and returns True only when the user may
    ''' use it. As in the Sub above, a refused tool stays enabled and is only greyed with lock
    ''' images, so the return value is the real gate.
    ''' </summary>
    Public Shared Function AccesMenu(ByVal Droit As Droit, ByRef Menu As Infragistics.Win.UltraWinToolbars.ToolBase, Optional ByVal ShowMessage As Boolean = True) As Boolean
        Dim ParentAutorise As Boolean = False
        If Variables.User_Id <> -99 AndAlso Variables.User_Id <> 1 Then
            ' Starts as the presence of the requested right itself. For a right outside the Select
            ' below, this alone guards the ListDroits indexer on the following test.
            ParentAutorise = Variables.ListDroits.ContainsKey(Droit)

            Select Case Droit
                ' Historique, Edition and Configuration sub-rights also need their module's parent
                ' right present in ListDroits. Only the parent key's presence is checked, not its
                ' level. For example, Aide_Edition with no Aide entry is refused even if
                ' Aide_Edition is stored with full access.
                Case VELRELIA.Global.Droit.Self_Historique, VELRELIA.Global.Droit.Self_Edition, VELRELIA.Global.Droit.Self_Configuration
                    ParentAutorise = Variables.ListDroits.ContainsKey(VELRELIA.Global.Droit.Self) AndAlso ParentAutorise
                Case VELRELIA.Global.Droit.Aide_Historique, VELRELIA.Global.Droit.Aide_Edition, VELRELIA.Global.Droit.Aide_Configuration
                    ParentAutorise = Variables.ListDroits.ContainsKey(VELRELIA.Global.Droit.Aide) AndAlso ParentAutorise
                Case VELRELIA.Global.Droit.Cafeteria_Historique, VELRELIA.Global.Droit.Cafeteria_Edition, VELRELIA.Global.Droit.Cafeteria_Configuration
                    ParentAutorise = Variables.ListDroits.ContainsKey(VELRELIA.Global.Droit.Cafeteria) AndAlso ParentAutorise
                Case VELRELIA.Global.Droit.Reservation_Historique, VELRELIA.Global.Droit.Reservation_Edition, VELRELIA.Global.Droit.Reservation_Configuration
                    ParentAutorise = Variables.ListDroits.ContainsKey(VELRELIA.Global.Droit.Reservation) AndAlso ParentAutorise
                Case VELRELIA.Global.Droit.Retard_Historique, VELRELIA.Global.Droit.Retard_Edition, VELRELIA.Global.Droit.Retard_Configuration
                    ParentAutorise = Variables.ListDroits.ContainsKey(VELRELIA.Global.Droit.Retard) AndAlso ParentAutorise
                Case VELRELIA.Global.Droit.Acces_Historique, VELRELIA.Global.Droit.Acces_Edition, VELRELIA.Global.Droit.Acces_Configuration
                    ParentAutorise = Variables.ListDroits.ContainsKey(VELRELIA.Global.Droit.Acces) AndAlso ParentAutorise
                Case VELRELIA.Global.Droit.GestClef_Edition, VELRELIA.Global.Droit.GestClef_Historique, VELRELIA.Global.Droit.GestClef_Configuration
                    ParentAutorise = Variables.ListDroits.ContainsKey(VELRELIA.Global.Droit.GestClef) AndAlso ParentAutorise
                Case VELRELIA.Global.Droit.Photocopie_Historique, VELRELIA.Global.Droit.Photocopie_Edition, VELRELIA.Global.Droit.Photocopie_Configuration
                    ParentAutorise = Variables.ListDroits.ContainsKey(VELRELIA.Global.Droit.Photocopie) AndAlso ParentAutorise
                Case VELRELIA.Global.Droit.Sondage_Historique, VELRELIA.Global.Droit.Sondage_Edition, VELRELIA.Global.Droit.Sondage_Configuration
                    ParentAutorise = Variables.ListDroits.ContainsKey(VELRELIA.Global.Droit.Sondage) AndAlso ParentAutorise
                Case Else
                    'pas de test
            End Select
            ' ParentAutorise is False whenever the Droit key is missing, so AndAlso keeps the
            ' indexer from running on an absent key.
            If ParentAutorise AndAlso Variables.ListDroits(Droit).TypeAcces <> VELRELIA.Global.TypeAcces.AucunAcces Then
                Menu.SharedProps.Enabled = True
                Menu.SharedProps.AppearancesLarge.Appearance.ForeColor = Color.Empty
                Menu.SharedProps.AppearancesSmall.Appearance.ForeColor = Color.Empty
                Menu.SharedProps.AppearancesSmall.AppearanceOnMenu.Image = Nothing
                Menu.SharedProps.AppearancesLarge.AppearanceOnToolbar.Image = Nothing
                Return True
            Else
                Menu.SharedProps.Enabled = True
                Menu.SharedProps.AppearancesLarge.Appearance.ForeColor = Color.Gray
                Menu.SharedProps.AppearancesSmall.Appearance.ForeColor = Color.Gray
                Menu.SharedProps.AppearancesSmall.AppearanceOnMenu.Image = VELRELIA.Graphisme.Image.GetFromRessource("VELRELIA.Ressources.lock_ctrl.png")
                Menu.SharedProps.AppearancesLarge.AppearanceOnToolbar.Image = VELRELIA.Graphisme.Image.GetFromRessource("VELRELIA.Ressources.locked3.png")
                If ShowMessage Then
                    MessageBox.Show(rmMessage.GetString("Droit.MsgBoxAcces"), Application.ProductName, MessageBoxButtons.OK)
                End If
                Return False
            End If
        Else
            Menu.SharedProps.Enabled = True
            Menu.SharedProps.AppearancesLarge.Appearance.ForeColor = Color.Empty
            Menu.SharedProps.AppearancesSmall.Appearance.ForeColor = Color.Empty
            Menu.SharedProps.AppearancesSmall.AppearanceOnMenu.Image = Nothing
            Menu.SharedProps.AppearancesLarge.AppearanceOnToolbar.Image = Nothing
            Return True
        End If
    End Function

#End Region

#Region "Acces tabulation"

    ''' <summary>
    ''' Shows or hides a red label that covers the whole tab page and returns whether access is
    ''' granted. Any level other than AucunAcces counts as access. The tab page itself is never
    ''' disabled; the label in front of it blocks its content.
    ''' </summary>
    Public Shared Function AccesTab(ByVal Droit As Droit, ByRef Tab As Infragistics.Win.UltraWinTabControl.UltraTab) As Boolean
        Dim lblInterdit As Label = Nothing
        Dim ctrls() As Control

        ' Searches only the page's direct children for a label named lblInterdit, so repeated
        ' calls reuse the same label instead of adding another.
        ctrls = Tab.TabPage.Controls.Find("lblInterdit", False)
        If ctrls.Length = 0 Then
            lblInterdit = New Label
            Tab.TabPage.Controls.Add(lblInterdit)
            lblInterdit.Name = "lblInterdit"
            lblInterdit.ForeColor = Color.Red
            lblInterdit.TextAlign = ContentAlignment.MiddleCenter
            lblInterdit.Text = "Vous n'avez pas accès à cette fonction"
        Else
            lblInterdit = CType(ctrls(0), Label)
        End If
        lblInterdit.AutoSize = False
        ' Resized and brought to front on every call, so the label still covers the page if the
        ' page was resized or controls were added since the last call.
        lblInterdit.Size = Tab.TabPage.Size
        lblInterdit.Location = New Point(0, 0)
        lblInterdit.BringToFront()

        If Variables.User_Id <> -99 AndAlso Variables.User_Id <> 1 Then
            If Not Variables.ListDroits.ContainsKey(Droit) OrElse Variables.ListDroits(Droit).TypeAcces = VELRELIA.Global.TypeAcces.AucunAcces Then
                lblInterdit.Visible = True
                Return False
            Else
                lblInterdit.Visible = False
                Return True
            End If
        Else
            lblInterdit.Visible = False
            Return True
        End If
    End Function

#End Region

#End Region

#Region "Etablissements Editables"

    ''' <summary>
    ''' For ordinary users, returns the Particularite text stored on the
    ''' Etablissements_Autorises_Affichage right as it is. For users -99 and 1, it joins every key
    ''' of ListEtabConfig, for example "3,7,12". IsEtabAutorised relies on this comma format.
    ''' </summary>
    Public Shared Function GetListEtab() As String
        Dim sList As String
        Dim iEtab As Int32

        If Variables.User_Id <> -99 AndAlso Variables.User_Id <> 1 Then
            sList = Variables.ListDroits(VELRELIA.Global.Droit.Etablissements_Autorises_Affichage).Particularite
        Else
            sList = ""
            For Each iEtab In Variables.ListEtabConfig.Keys
                If sList <> "" Then
                    sList &= ","
                End If
                sList &= iEtab.ToString
            Next
        End If

        Return sList
    End Function

#End Region

#Region "Fiches affichables"

    ''' <summary>
    ''' Builds comma-separated ElementCommunType ids: the record types the user may display, or the
    ''' types refused when AucunAcces is True. Example: with Fiches_Eleves granted, UseStagiaire
    ''' false and Fiches_Commensaux refused, sList becomes Eleve and sListN becomes
    ''' Stagiaire,Commensal.
    ''' </summary>
    Public Shared Function GetListElecom(Optional ByVal AucunAcces As Boolean = False) As String
        Dim sList As String = ""
        Dim sListN As String = ""

        If Variables.User_Id <> -99 AndAlso Variables.User_Id <> 1 Then
            If TypeAcces(Droit.Fiches_Eleves) <> VELRELIA.Global.TypeAcces.AucunAcces Then
                sList = CInt(ElementCommunType.Eleve).ToString
                If CBool(Variables.ListParametre("UseStagiaire").Parametre_Valeur) Then
                    sList &= IIf(sList = "", "", ",") & CInt(ElementCommunType.Stagiaire).ToString
                Else
                    sListN &= IIf(sListN = "", "", ",") & CInt(ElementCommunType.Stagiaire).ToString
                End If
            Else
                ' Without the Fiches_Eleves right, Stagiaire is refused too, whatever the
                ' UseStagiaire parameter says.
                sListN = CInt(ElementCommunType.Eleve).ToString
                sListN &= "," & CInt(ElementCommunType.Stagiaire).ToString
            End If
            If TypeAcces(Droit.Fiches_Commensaux) <> VELRELIA.Global.TypeAcces.AucunAcces Then
                sList &= IIf(sList = "", "", ",") & CInt(ElementCommunType.Commensal).ToString
            Else
                sListN &= IIf(sListN = "", "", ",") & CInt(ElementCommunType.Commensal).ToString
            End If

            ' When neither right grants anything, the displayable list falls back to Eleve and
            ' Commensal, plus Stagiaire if UseStagiaire is set. sListN still lists the refused
            ' types, so the two lists can overlap.
            If sList = "" Then
                sList = CInt(ElementCommunType.Eleve).ToString & "," & CInt(ElementCommunType.Commensal).ToString
                If CBool(Variables.ListParametre("UseStagiaire").Parametre_Valeur) Then
                    sList &= IIf(sList = "", "", ",") & CInt(ElementCommunType.Stagiaire).ToString
                End If
            End If
        Else
            ' Users -99 and 1 see every type. The refused list then holds only Stagiaire, and only
            ' when UseStagiaire is off.
            sList = CInt(ElementCommunType.Eleve).ToString & "," & CInt(ElementCommunType.Commensal).ToString
            If CBool(Variables.ListParametre("UseStagiaire").Parametre_Valeur) Then
                sList &= IIf(sList = "", "", ",") & CInt(ElementCommunType.Stagiaire).ToString
            Else
                sListN &= IIf(sListN = "", "", ",") & CInt(ElementCommunType.Stagiaire).ToString
            End If
        End If

        If AucunAcces Then
            Return sListN
        Else
            Return sList
        End If
    End Function

#End Region

#Region "Etablissements"

    ''' <summary>
    ''' Returns True when the number of rows in TSF_Etab equals the number of establishments in
    ''' ListEtabConfig. Users -99 and 1 always get True. A failed query shows the database error and
    ''' returns False.
    ''' </summary>
    Public Shared Function HasAccessAllEtab() As Boolean
        Dim ds As New DataSet

        If Variables.User_Id = -99 OrElse Variables.User_Id = 1 Then
            'Droit adminsys
            Return True
        End If

        If Not Variables.BDD.ExecuteSelect("SELECT COUNT(Etab_Id) AS iNbEtab FROM TSF_Etab", "NbEtab", ds) Then
            System.Windows.Forms.MessageBox.Show(Variables.BDD.ErrorMessage, System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Return False
        End If
        ' The database count is compared late-bound with the Keys count. An empty result set
        ' returns False before any row is read.
        Return (ds.Tables("NbEtab").Rows.Count > 0 AndAlso ds.Tables("NbEtab").Rows(0).Item("iNbEtab") = Variables.ListEtabConfig.Keys.Count)
    End Function

    ''' <summary>
    ''' An empty list gives ",," to search, so every id is refused. The fixed-width search is why
    ''' GetListEtab must keep plain comma separators.
    ''' </summary>
    Public Shared Function IsEtabAutorised(ByVal Etab_Id As Integer) As Boolean
        Dim sListEtab As String
        sListEtab = GetListEtab()
        ' Both strings get commas on both sides so that only whole ids match. The list must
        ' hold no spaces around its commas.
        If ("," + sListEtab + ",").IndexOf("," + Etab_Id.ToString + ",") = -1 Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

#Region "Groupe User"

    ''' <summary>Verifier que l'utilisateur appartient au groupe ADMIN</summary>
    ''' <returns>True si l'user appartient au groupe Admin</returns>
    Public Shared Function IsInGroupeUserAdmin() As Boolean
        Dim ds As New DataSet
        Dim requete As String

        If Variables.User_Id = -99 OrElse Variables.User_Id = 1 Then
            Return True
        End If
        requete = " SELECT GroupeUser_Id "
        requete &= " FROM TSF_UsersInGroupe "
        ' Both ids are numbers joined straight into the SQL text.
        requete &= " WHERE User_Id = " & Variables.User_Id
        requete &= "   AND GroupeUser_Id = " & Variables.GROUPEUSER_LOGS_ADMIN

        If Not Variables.BDD.ExecuteSelect(requete, "GroupeUserAdmin", ds) Then
            System.Windows.Forms.MessageBox.Show(Variables.BDD.ErrorMessage, System.Windows.Forms.Application.ProductName, System.Windows.Forms.MessageBoxButtons.OK, System.Windows.Forms.MessageBoxIcon.Error)
            Return False
        End If

        ' Any row at all means membership. A failed query has already returned False after showing
        ' the database error.
        Return (ds.Tables("GroupeUserAdmin").Rows.Count > 0)
    End Function

#End Region

End Class
