Namespace Global.VELRELIA.IO

    ''' <summary>
    ''' A log file: each AddToLogFile appends one line "date time text". Used on an instance
    ''' (Variables.Trace, Variables.Memoire) or shared with the file named in the call.
    ''' </summary>
    Public Class FileRW
        Public Property FileName As String

        Public Sub New(ByVal FileName As String)
            Me.FileName = FileName
        End Sub

        Public Sub AddToLogFile(ByVal Texte As String)
            AddToLogFile(FileName, Texte)
        End Sub

        Public Shared Sub AddToLogFile(ByVal Fichier As String, ByVal Texte As String)
            Dim dossier As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(Fichier))
            If Not System.IO.Directory.Exists(dossier) Then System.IO.Directory.CreateDirectory(dossier)
            System.IO.File.AppendAllText(Fichier, Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & Texte & Environment.NewLine)
        End Sub

        ''' <summary>Empties the log file, or deletes it when Supprimer is True.</summary>
        Public Sub ClearLogFile(ByVal Supprimer As Boolean)
            If Supprimer Then
                System.IO.File.Delete(FileName)
            Else
                System.IO.File.WriteAllText(FileName, "")
            End If
        End Sub
    End Class

    ''' <summary>File helpers.</summary>
    Public NotInheritable Class File
        Public Shared Function IsFileExist(ByVal Fichier As String) As Boolean
            Return System.IO.File.Exists(Fichier)
        End Function

        ''' <summary>File version of an executable or library ("" when the file is missing or has none).</summary>
        Public Shared Function GetVersion(ByVal Fichier As String) As String
            If Not System.IO.File.Exists(Fichier) Then Return ""
            Return If(FileVersionInfo.GetVersionInfo(Fichier).FileVersion, "")
        End Function

        Public Shared Sub Copy(ByVal Source As String, ByVal Destination As Object, ByVal Ecraser As Boolean)
            System.IO.File.Copy(Source, CStr(Destination), Ecraser)
        End Sub

        ''' <summary>Size in bytes; 0 when the file does not exist.</summary>
        Public Shared Function GetFileSize(ByVal Fichier As String) As Long
            If Not System.IO.File.Exists(Fichier) Then Return 0
            Return New System.IO.FileInfo(Fichier).Length
        End Function
    End Class

    ''' <summary>
    ''' Access to a network share. Logging on with a user name is the system's business (a share
    ''' mounted beforehand); Connecter tells whether the share can be reached.
    ''' </summary>
    Public NotInheritable Class Samba
        Public Shared Function Connecter(ByVal Partage As String, ByVal Utilisateur As String, ByVal Domaine As String, ByVal MotDePasse As String) As Boolean
            Return System.IO.Directory.Exists(Partage)
        End Function
    End Class

End Namespace
