' Stand-in for the REST API of the TeamBox appliance, as VELRELIA.Global calls it through
' TeamBoxClientWS (001_VELRELIAGlobal/src/TeamBoxClientWS.vb, callers in Resto.Cafeteria.vb). HTTP on 127.0.0.1:
'   POST /TurboSelf/ws/login.rest {identifiant, mdp, from}  -> {"token":"..."}, or 401 on a wrong login
'   GET  /TurboSelf/ws/api/cafeteria/config.rest?hoteId=N   -> {"hoteId":N,"configStocks":true|false} of that host
'   GET  /TurboSelf/ws/api/hote/N.rest?isHoteId=true        -> the host record
'   POST /TurboSelf/ws/api/cafeteria/precommande.rest        -> stores a new pre-order (its badge must be a host's
'        hoteCarte) and answers {"resultat":"OK","value":<new id>}, else {"resultat":"ERREUR","value":-1}
'   PUT  /TurboSelf/ws/api/cafeteria/precommande.rest        -> replaces montant, isReservManuel and articles of the
'        stored pre-order precommandeID: {"resultat":"OK","value":id}, or ERREUR when there is none
'   GET  /TurboSelf/ws/api/cafeteria/precommande/N.rest      -> the stored pre-order N
'   GET|POST /TurboSelf/ws/expire.rest                       -> every token given so far is refused from now on
' Calls under /api need "Authorization: Bearer <token>" with a valid token, else 401. Unknown host or path: 404.
'   mono TeamBoxRest.exe [port] [--user NAME] [--pwd PWD] [--hotes FILE]
' port defaults to 8080; the login defaults to empty name and password. FILE (read again at each call) is a JSON
' array of hosts: [{"hoteId":1,"hoteCarte":4242,"hoteElenom":"DUPONT","hoteElepre":"Jean","configStocks":true}].
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Web.Script.Serialization

Module Program
    ReadOnly Json As New JavaScriptSerializer
    ReadOnly Tokens As New HashSet(Of String)
    ReadOnly Precommandes As New SortedDictionary(Of Integer, Dictionary(Of String, Object))
    Dim User As String = "", Pwd As String = "", HotesFile As String

    Sub Main(args As String())
        Dim port As Integer = 8080
        Dim i As Integer = 0
        While i < args.Length
            Select Case args(i)
                Case "--user" : i += 1 : User = args(i)
                Case "--pwd" : i += 1 : Pwd = args(i)
                Case "--hotes" : i += 1 : HotesFile = args(i)
                Case Else : port = Integer.Parse(args(i))
            End Select
            i += 1
        End While
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & port & "/")
        listener.Start()
        Console.WriteLine("TeamBoxRest listening on http://127.0.0.1:" & port & "/TurboSelf/ws/")
        Console.Out.Flush()
        Do
            Dim ctx As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200, answer As Object
            Try
                answer = Handle(ctx.Request, status)
            Catch ex As Exception
                status = 500 : answer = ex.Message
            End Try
            Dim text As String = If(TypeOf answer Is String, CStr(answer), Json.Serialize(answer))
            Console.WriteLine(ctx.Request.HttpMethod & " " & ctx.Request.RawUrl & " -> " & status)
            Try
                Dim bytes As Byte() = Encoding.UTF8.GetBytes(text)
                ctx.Response.StatusCode = status
                ctx.Response.ContentType = If(status = 200, "application/json; charset=utf-8", "text/plain; charset=utf-8")
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                ctx.Response.Close()
            Catch ex As Exception
                Console.WriteLine(ex.Message)
            End Try
        Loop
    End Sub

    Function Handle(req As HttpListenerRequest, ByRef status As Integer) As Object
        Dim body As String = New StreamReader(req.InputStream, Encoding.UTF8).ReadToEnd()
        Dim path As String = req.Url.AbsolutePath
        Dim verb As String = req.HttpMethod & " " & path
        If verb = "POST /TurboSelf/ws/login.rest" Then
            Dim login = Json.Deserialize(Of Dictionary(Of String, Object))(body)
            If CStr(login("identifiant")) <> User OrElse CStr(login("mdp")) <> Pwd Then status = 401 : Return "Identifiant ou mot de passe incorrect"
            Dim token As String = Guid.NewGuid().ToString("N")
            Tokens.Add(token)
            Return New Dictionary(Of String, Object) From {{"token", token}}
        End If
        If path = "/TurboSelf/ws/expire.rest" Then Tokens.Clear() : Return "{}"
        If Not path.StartsWith("/TurboSelf/ws/api/") OrElse Not path.EndsWith(".rest") Then status = 404 : Return "Ressource introuvable"
        Dim auth As String = If(req.Headers("Authorization"), "")
        If Not auth.StartsWith("Bearer ") OrElse Not Tokens.Contains(auth.Substring(7)) Then status = 401 : Return "Jeton absent ou expiré"
        Dim res As String = path.Substring(17, path.Length - 22)
        Dim parts As String() = res.Split("/"c)
        Select Case True
            Case verb.StartsWith("GET ") AndAlso res = "/cafeteria/config"
                Dim hote = TrouverHote(req.QueryString("hoteId"))
                If hote Is Nothing Then Exit Select
                Return New Dictionary(Of String, Object) From {{"hoteId", hote("hoteId")}, {"configStocks", hote.ContainsKey("configStocks") AndAlso CBool(hote("configStocks"))}}
            Case verb.StartsWith("GET ") AndAlso parts.Length = 3 AndAlso parts(1) = "hote" AndAlso req.QueryString("isHoteId") = "true"
                Dim hote = TrouverHote(parts(2))
                If hote IsNot Nothing Then Return hote
            Case verb.StartsWith("GET ") AndAlso parts.Length = 4 AndAlso res.StartsWith("/cafeteria/precommande/")
                Dim id As Integer
                If Integer.TryParse(parts(3), id) AndAlso Precommandes.ContainsKey(id) Then Return Precommandes(id)
            Case res = "/cafeteria/precommande" AndAlso req.HttpMethod = "POST"
                Dim pc = Json.Deserialize(Of Dictionary(Of String, Object))(body)
                If Not pc.ContainsKey("badge") OrElse Not Hotes().Any(Function(h) h.ContainsKey("hoteCarte") AndAlso CStr(h("hoteCarte")) = CStr(pc("badge"))) Then Return Resultat(-1)
                Dim id As Integer = If(Precommandes.Count = 0, 1, Precommandes.Keys.Max() + 1)
                pc("precommandeID") = id
                Precommandes(id) = pc
                Return Resultat(id)
            Case res = "/cafeteria/precommande" AndAlso req.HttpMethod = "PUT"
                Dim maj = Json.Deserialize(Of Dictionary(Of String, Object))(body)
                Dim id As Integer = If(maj.ContainsKey("precommandeID"), CInt(maj("precommandeID")), -1)
                If Not Precommandes.ContainsKey(id) Then Return Resultat(-1)
                For Each k As String In {"montant", "isReservManuel", "articles"}
                    If maj.ContainsKey(k) Then Precommandes(id)(k) = maj(k)
                Next
                Return Resultat(id)
        End Select
        status = 404
        Return "Ressource introuvable"
    End Function

    ' The shape TeamBoxClientWS maps into DataClass.Resultat (fields resultat, value).
    Function Resultat(id As Integer) As Dictionary(Of String, Object)
        Return New Dictionary(Of String, Object) From {{"resultat", If(id > 0, "OK", "ERREUR")}, {"value", id}}
    End Function

    Function Hotes() As List(Of Dictionary(Of String, Object))
        If HotesFile Is Nothing OrElse Not File.Exists(HotesFile) Then Return New List(Of Dictionary(Of String, Object))
        Return Json.Deserialize(Of List(Of Dictionary(Of String, Object)))(File.ReadAllText(HotesFile))
    End Function

    Function TrouverHote(id As String) As Dictionary(Of String, Object)
        Return Hotes().FirstOrDefault(Function(h) h.ContainsKey("hoteId") AndAlso CStr(h("hoteId")) = id)
    End Function
End Module
