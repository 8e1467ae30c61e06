Imports VELRELIA.Config
Imports VELRELIA.Database
Imports VELRELIA.IO

''' <summary>
''' Process-wide shared state: directories, database connections, configuration, lookup lists, the
''' current user and assorted service objects, read and written by the rest of the program.
''' </summary>
Public Class Variables
    Public Shared _AppDir As String
    Public Shared _ConfigDir As String = ""

    Public Shared Property AppDir() As String
        Get
            Return _AppDir
        End Get
        Set(ByVal value As String)
            ' Each change of the application directory also moves both connection log files into
            ' it.
            _AppDir = value
            If Not BDD Is Nothing Then BDD.FichierLog = value & "\" & "LogPostgre.txt"
            If Not BDDServeur Is Nothing Then BDDServeur.FichierLog = value & "\" & "LogPostgreServeur.txt"

        End Set
    End Property

    Public Shared ReadOnly Property ConfigDir() As String
        Get
            ' The directory is resolved lazily on first read, and Nothing is returned when that
            ' fails. _ConfigDir is assigned before the migration steps run, so a migration failure
            ' returns Nothing once, and later reads return the path without retrying.
            If _ConfigDir = "" Then
                If Not InitialiserConfigDir() Then Return Nothing
            End If
            Return _ConfigDir
        End Get
    End Property

    Private Shared Function InitialiserConfigDir() As Boolean
        Try
            ' Repertoire commun CONFIG
            _ConfigDir = "C:\VELRELIA\Config"
            If Not System.IO.Directory.Exists(_ConfigDir) Then
                System.IO.Directory.CreateDirectory(_ConfigDir)
            End If

            ' Enlever la partie COMMON du path de CONFIG car est dans mes documents, plus necessaire
            Dim old_path As String = System.Environment.GetFolderPath(System.Environment.SpecialFolder.CommonApplicationData) & "\TurboSelf"
            ' Settings files are migrated from the old CommonApplicationData folder, one step per
            ' run. The first run copies each .CFG file that is missing from the new folder. A
            ' later run deletes the old copies whose target already exists. Once no .CFG files
            ' remain, the old folder is removed recursively, and errors during that removal are
            ' ignored.
            If System.IO.Directory.Exists(old_path) Then
                ' Deplacer les fichiers de paramétre vers le répertoire CONFIG central partagé
                Dim listFichiers As String() = System.IO.Directory.GetFiles(old_path, "*.CFG")
                If listFichiers.Length > 0 Then
                    ' traiter une liste de fichiers existants
                    For Each fichier As String In listFichiers
                        Dim new_file As String = System.IO.Path.Combine(_ConfigDir, System.IO.Path.GetFileName(fichier))
                        If System.IO.File.Exists(new_file) = False Then
                            ' Copier le fichier dans le repertoire partage
                            System.IO.File.Copy(fichier, new_file)
                        Else
                            ' 2016, bientot 6 ans, on s'autorise à effacer les anciens fichiers dont on sait qu'ils ne devraient plus traîner
                            If System.DateTime.Now.Year >= 2016 Then System.IO.File.Delete(fichier)
                        End If
                    Next
                Else
                    ' Supprimer le dossier contenant les anciens fichiers
                    Try
                        System.IO.Directory.Delete(old_path, True)
                    Catch
                    End Try
                End If
            End If

            Return True

        Catch ex As Exception
            ' Any failure while creating or migrating is reported to ConfigDir as False.
            Return False
        End Try
    End Function

    Public Shared fMain As Object
    Public Shared ConfigTS As XMLConfig
    Public Shared ConfigIPK As XMLConfig
    Public Shared ConfigVision As XMLConfig
    ''' <summary>
    ''' Both connections are created when the type is initialised, so the AppDir setter finds them
    ''' and can set their log files. Fields without an initialiser stay Nothing until other code
    ''' assigns them.
    ''' </summary>
    Public Shared BDD As BddNpgsql = New BddNpgsql
    Public Shared BDDServeur As BddNpgsql = New BddNpgsql
    Public Shared ListAppli As Dictionary(Of Integer, VELRELIA.DataClass.TSF_Appli)
    Public Shared ListAppliTarif As Infragistics.Win.ValueList
    Public Shared ListAppliOpposition As Infragistics.Win.ValueList
    Public Shared ListAppliQuota As Infragistics.Win.ValueList
    Public Shared ListAppliReservation As Infragistics.Win.ValueList
    Public Shared ListAppliAide As Infragistics.Win.ValueList
    Public Shared ListAppliAccesPermis As Infragistics.Win.ValueList
    Public Shared ListExploitSelf As Dictionary(Of Long, VELRELIA.DataClass.TSF_ExploitSelf)
    Public Shared ListEtabConfig As Dictionary(Of Long, VELRELIA.DataClass.TSF_EtabConfig)
    Public Shared ListConfigReserv As Dictionary(Of Integer, VELRELIA.DataClass.RSV_Config)
    Public Shared ListConfigCafet As Dictionary(Of Integer, VELRELIA.DataClass.CFT_Config)
    Public Shared ConfigGeneral As VELRELIA.DataClass.ZZZ_Config
    Public Shared ListParametre As Dictionary(Of String, VELRELIA.DataClass.ZZZ_Parametre)
    Public Shared IpBDD As String
    Public Shared PortBDD As String
    Public Shared Proxy As System.Net.WebProxy
    Public Shared ProxyFtp As System.Net.WebProxy
    Public Shared User_Id As Integer
    Public Shared User_Nom As String
    Public Shared FilterDir As String
    Public Shared EditionDir As String
    Public Shared NbDivTotal As Integer
    ''' <summary>
    ''' Starts as an empty dictionary, so lookups work before any rights are loaded.
    ''' </summary>
    Public Shared ListDroits As Dictionary(Of Droit, clsDroit) = New Dictionary(Of Droit, clsDroit)
    Public Shared Rapport As New clsRapport
    Public Shared Panier As Panier
    Public Shared Trace As VELRELIA.IO.FileRW
    Public Shared Memoire As FileRW
    Public Shared ListLibBorne As LibBorne
End Class
