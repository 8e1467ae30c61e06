Imports Infragistics.Win.UltraWinGrid


Imports VELRELIA.ClientWinSock
Imports VELRELIA.Conversion
Imports VELRELIA.Protocole
Imports System
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports VELRELIA.IO


Public Class TeamBox
    Public Enum Ordre
        Maj = 1
    End Enum
    ' ----- Variables protégées
    Protected adresseIp As String = Nothing
    Protected adresseMac As String = Nothing
    Private _ErrorMessage As String = ""

    ' ----- Variables privées
    Private Client As AsynchronousClient
    Private Shared instance As TeamBox = Nothing
    Private Shared ReadOnly mylock As New Object

    Private Sub New()
        RemplirInfosTeamBox()
    End Sub

    ' ----- Propriétés
    Public ReadOnly Property ErrorMessage() As String
        Get
            Return _ErrorMessage
        End Get
    End Property

    ' ----- Methodes partagées

    ' Description : permet de transmettre à la team box un nouvel icon pour les articles de la cafet.
    Public Shared Sub CopierIconArticleTeamBox(ByVal icon As String, ByVal articleId As Integer)
        If Not IsTeamBoxPresente() Then
            Return
        End If

        ' Etablir la connexion
        If Not Samba.Connecter("\\" & GetInstance.adresseIp & "\download", "velrelia", "WORKGROUP", CStr(Variables.ConfigTS.Value("sTeamBoxPartagePwd", ""))) Then
            Return
        End If

        ' Whatever existing file in the $download shared directory on teambox, copy new article picture to teambox
        Dim iconName As Object = articleId & System.IO.Path.GetExtension(icon).ToLower
        File.Copy(icon, "\\" & GetInstance.adresseIp & "\download\media\cafeteria\images\articles\" & iconName, True)
    End Sub

    ' Description : permet de transmettre à la team box un nouvel icon pour les familles de la cafet.
    Public Shared Sub CopierIconFamilleTeamBox(ByVal icon As String, ByVal familleId As Integer)
        If Not IsTeamBoxPresente() Then
            Return
        End If

        ' Etablir la connexion
        If Not Samba.Connecter("\\" & GetInstance.adresseIp & "\download", "velrelia", "WORKGROUP", CStr(Variables.ConfigTS.Value("sTeamBoxPartagePwd", ""))) Then
            Return
        End If

        ' Whatever existing file in the $download shared directory on teambox, copy new famille picture to teambox
        Dim iconName As Object = familleId & System.IO.Path.GetExtension(icon).ToLower
        File.Copy(icon, "\\" & GetInstance.adresseIp & "\download\media\cafeteria\images\familles\" & iconName, True)
    End Sub

    ' Description : permet de transmettre à la team box un nouvel icon pour les formules de la cafet.
    Public Shared Sub CopierIconFormuleTeamBox(ByVal icon As String, ByVal formuleId As Integer)
        If Not IsTeamBoxPresente() Then
            Return
        End If

        ' Etablir la connexion
        If Not Samba.Connecter("\\" & GetInstance.adresseIp & "\download", "velrelia", "WORKGROUP", CStr(Variables.ConfigTS.Value("sTeamBoxPartagePwd", ""))) Then
            Return
        End If

        ' Whatever existing file in the $download shared directory on teambox, copy new formule picture to teambox
        Dim iconName As Object = formuleId & System.IO.Path.GetExtension(icon).ToLower
        File.Copy(icon, "\\" & GetInstance.adresseIp & "\download\media\cafeteria\images\formules\" & iconName, True)
    End Sub

    ' Description : renseigne si une nouvelle version de TS est dispo sur la team box.
    Public Shared Function GetInfosNouvelleVersionDispo(ByRef sVersion As String) As Boolean
        Dim bReturn As Boolean = False

        Try
            If Not IsTeamBoxPresente() Then
                Throw New Exception()
            End If

            Dim rm As Remote
            rm = New Remote(GetInstance.adresseIp)
            rm.VersionTSAvailable(sVersion)
            bReturn = True

        Catch ex As Exception
            sVersion = "0.0.0"
        End Try

        Return bReturn
    End Function

    ' Description : renseigne si un nouveau patch de TS est dispo sur la team box.
    Public Shared Function GetInfosPatchDispo(ByRef sVersion As String, ByRef iPatch As Integer) As Boolean
        Dim bReturn As Boolean = False
        Try
            If Not IsTeamBoxPresente() Then
                Throw New Exception()
            End If

            Dim rm As New Remote(GetInstance.adresseIp)
            rm.VersionTS(sVersion)
            rm.NumUpdateTS(iPatch)

            bReturn = True

        Catch ex As Exception
            sVersion = "0.0.0"
            iPatch = 0
        End Try

        Return bReturn
    End Function

    ' Description : renvoie l'@ip de la TeamBox.
    '               msg d'erreur dans ErrorMessage.
    Public Shared Function GetIpTeamBox() As String
        Try
            If Not IsTeamBoxPresente() Then
                Return Nothing
            End If

            Return GetInstance.adresseIp

        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Description : renvoie le répertoire d'installation de la TS présent sur la TeamBox.
    '               msg d'erreur dans ex.Message.
    Public Shared Function GetRepertoireSetup(ByRef sRepertoireSetup As String) As Boolean
        Dim bReturn As Boolean = False

        Try
            If Not IsTeamBoxPresente() Then
                Throw New Exception()
            End If
            sRepertoireSetup = "\\" & GetInstance.adresseIp & "\download\install\DerniereVersionTS\"
            bReturn = True
        Catch ex As Exception
            sRepertoireSetup = ""
        End Try

        Return bReturn
    End Function

    Public Shared Function DemanderStatusService(ByVal ordre As String) As Integer
        Try
            Dim ipep As New IPEndPoint(IPAddress.Parse(GetIpTeamBox), 12003)

            ' Instanciation de la socket
            Using _socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                ' Préparation du buffer de réception
                Dim data As Byte() = New Byte(1024) {}

                ' Connexion de la socket
                _socket.Connect(ipep)

                ' Récupération du stream réseau
                Dim sambaStream As New NetworkStream(_socket, True)

                ' Transmission du message
                Dim data2 As Byte() = Encoding.UTF8.GetBytes(ordre)
                sambaStream.Write(data2, 0, data2.Length)
                sambaStream.Flush()

                sambaStream.Read(data, 0, data.Length)

                sambaStream.Close()
                _socket.Close()

                Return System.Convert.ToInt32(Encoding.UTF8.GetString(data))
            End Using

        Catch ex As Exception
            Return -1
        End Try

    End Function

    Public Shared Sub EnvoyerOrdreMaintenance(ByVal ordre As String)
        EnvoyerOrdreMaintenance(ordre, GetIpTeamBox)
    End Sub

    Public Shared Sub EnvoyerOrdreMaintenance(ByVal ordre As String, ByVal sIpTeamBox As String)
        Try
            Dim ipep As New IPEndPoint(IPAddress.Parse(sIpTeamBox), 12003)

            ' Instanciation de la socket
            Using _socket As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)

                ' Préparation du buffer de réception
                Dim data As Byte() = New Byte(1024) {}

                ' Connexion de la socket
                _socket.Connect(ipep)

                ' Récupération du stream réseau
                Dim sambaStream As New NetworkStream(_socket, True)

                ' Transmission du message
                Dim data2 As Byte() = Encoding.UTF8.GetBytes(ordre)
                sambaStream.Write(data2, 0, data2.Length)
                sambaStream.Flush()

                sambaStream.Close()
                _socket.Close()
            End Using

        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ' Description : détermine si une TeamBox existe dans cette installation de TS.
    ' Retour : - True  si une TeamBox existe et est disponible.
    '          - False si aucune TeamBox n'existe dans cette installation ou si elle n'est pas disponible.
    Public Shared Function IsTeamBoxPresente() As Boolean
        Try
            If GetInstance.adresseIp = Nothing Then
                Return False
            End If

            Return (GetInstance.adresseIp = "203.0.113.10:8080" OrElse GetInstance.adresseIp = "127.0.0.1:8080" OrElse My.Computer.Network.Ping(GetInstance.adresseIp, 5000))

        Catch ex As Exception
            Return False
        End Try
    End Function

    ' Description : déclenche la commande de mise à jour de la team box.
    Public Shared Sub UpdateTeamBox()
        Try
            If Not IsTeamBoxPresente() Then
                MessageBox.Show("La TEAM-Box n'est pas joignable.", Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
                Return
            End If

            ' La team box est connectée, on demande la mise a jour
            GlobalInit.EnvoyerCommandeUpdateTeamBox()

        Catch ex As Exception
            MessageBox.Show("Erreur de mise à jour de la TEAM-Box." & vbCrLf & "Détail : " & ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Public Shared Sub GotoTSClientLeger(ByVal redirect As String)
        Dim dsUser As New DataSet
        Dim identifiant As String
        Dim mdp As String
        Dim params As Object
        Dim sSql As String

        ' Recupérer le mot de passe  associe a l'utilisateur courant
        Dim userId As Integer = Variables.User_Id
        ' Si l'utilisateur est le SADM (0) ou Mr MACHIN bidon (-99), on utilise le login/pwd de CPU
        If userId = Constantes.ID_USER_HYPER OrElse userId = 0 Then userId = 1
        sSql = "SELECT * FROM tsf_user WHERE user_id = " & userId
        If Not Variables.BDD.ExecuteSelect(sSql, "User", dsUser) Then
            MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            Return
        End If

        identifiant = dsUser.Tables("User").Rows(0).Item("user_nom")
        mdp = dsUser.Tables("User").Rows(0).Item("user_pwd")

        params = "identifiant=" & Uri.EscapeDataString(identifiant) & "&mdp=" & Uri.EscapeDataString(mdp) & "&redirect=" & Uri.EscapeDataString(redirect)

        ' Se connecter directement au client léger via un IE puis se mettre sur la page pour voir les menus
        ' On ne peut pas se connecter via un Webservice car il ne pourait pas gerer les sessions et cookies
        Process.Start("IEXPLORE.EXE", "http://" & GetIpTeamBox() & "/TurboSelf/Login.action?" & params)
    End Sub


    ' ----- Methodes privées

    Private Shared Function GetInstance() As TeamBox
        SyncLock mylock
            If instance Is Nothing Then
                instance = New TeamBox
            End If
            Return instance
        End SyncLock
    End Function

    Private Sub RemplirInfosTeamBox()
        Try
            ' Reinit
            adresseIp = Nothing
            adresseMac = Nothing

            Dim ds As New DataSet

            Dim sSql As String = "SELECT Pc_IpAddress, Pc_MacAddress FROM ZZZ_Pc WHERE Pc_Box = True"
            If Not Variables.BDD.ExecuteSelect(sSql, "HasTeamBox", ds) Then
                MessageBox.Show(Variables.BDD.ErrorMessage, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If

            ' Teambox connue
            If ds.Tables("HasTeamBox").Rows.Count > 0 Then
                adresseIp = VELRELIA.Conversion.Convert.SiDbNull(ds.Tables("HasTeamBox").Rows(0).Item("Pc_IpAddress"), VELRELIA.Conversion.Convert.RetourDbNull.ChaineVide)
                adresseMac = VELRELIA.Conversion.Convert.SiDbNull(ds.Tables("HasTeamBox").Rows(0).Item("Pc_MacAddress"), VELRELIA.Conversion.Convert.RetourDbNull.ChaineVide)

                ' Creation de l'objet réseau de gestion de la TeamBox
                Client = New AsynchronousClient(adresseIp, 12003)
            End If

        Catch ex As Exception
            MessageBox.Show(ex.Message, Application.ProductName, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Function SendOrder(ByVal _Message As String) As Boolean
        Dim errorMsg As String = ""
        If Not Client.Send(Protocole.Action.MAJTeamBox, _Message, errorMsg) Then
            _ErrorMessage = errorMsg
            Return False
        End If
        Return True
    End Function
End Class
