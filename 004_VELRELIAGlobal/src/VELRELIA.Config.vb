Imports System.Xml

Namespace Global.VELRELIA.Config

    ''' <summary>
    ''' A settings file of key/value pairs in XML:
    ''' &lt;Config&gt;&lt;Param Cle="key" Valeur="value" /&gt;...&lt;/Config&gt;.
    ''' The file is read when the object is made (a missing file is an empty configuration) and
    ''' written by Save. Values are kept as text; enums and numbers are stored as their number.
    ''' </summary>
    Public Class XMLConfig
        Private ReadOnly _Valeurs As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Public ReadOnly Property FileName As String

        Public Sub New(ByVal FileName As String)
            Me.FileName = FileName
            If System.IO.File.Exists(FileName) Then
                Dim doc As New XmlDocument
                doc.Load(FileName)
                For Each p As XmlElement In doc.DocumentElement.GetElementsByTagName("Param")
                    _Valeurs(p.GetAttribute("Cle")) = p.GetAttribute("Valeur")
                Next
            End If
        End Sub

        ''' <summary>The text stored under Cle, or Defaut (as given) when the key is absent.</summary>
        Default Public ReadOnly Property Value(ByVal Cle As String, Optional ByVal Defaut As Object = Nothing) As Object
            Get
                Dim s As String = Nothing
                If _Valeurs.TryGetValue(Cle, s) Then Return s
                Return Defaut
            End Get
        End Property

        ''' <summary>
        ''' Stores Valeur under Cle. A key not yet present is added only when Creer is True;
        ''' Sauver writes the file at once.
        ''' </summary>
        Public Sub SetValue(ByVal Cle As String, ByVal Valeur As Object, Optional ByVal Creer As Boolean = True, Optional ByVal Sauver As Boolean = False)
            If Not Creer AndAlso Not _Valeurs.ContainsKey(Cle) Then Return
            _Valeurs(Cle) = If(TypeOf Valeur Is [Enum], CLng(Valeur).ToString, CStr(Valeur))
            If Sauver Then Save()
        End Sub

        ''' <summary>Removes every key (the file changes at the next Save).</summary>
        Public Sub Clear()
            _Valeurs.Clear()
        End Sub

        Public Sub Save()
            Dim dossier As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(FileName))
            If Not System.IO.Directory.Exists(dossier) Then System.IO.Directory.CreateDirectory(dossier)
            Dim doc As New XmlDocument
            doc.AppendChild(doc.CreateElement("Config"))
            For Each kv In _Valeurs
                Dim p As XmlElement = doc.CreateElement("Param")
                p.SetAttribute("Cle", kv.Key)
                p.SetAttribute("Valeur", If(kv.Value, ""))
                doc.DocumentElement.AppendChild(p)
            Next
            doc.Save(FileName)
        End Sub
    End Class

End Namespace
