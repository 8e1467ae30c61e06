Imports System
Imports System.Data
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Text
Imports LitJson
Imports VELRELIA.DataClass

Public Class TeamBoxClientWS
    Public Shared AdresseIp As String = Nothing
    ''' <summary>
    ''' The token is cached for the whole process. RestCall clears it on a 401 response so that the
    ''' next GetToken logs in again.
    ''' </summary>
    Private Shared Token As String
    Public Shared User_Nom As String
    Public Shared User_Pwd As String

    Public Shared Function GetToken() As String
        ' In VB, comparing a String to Nothing treats Nothing as an empty string, so an empty
        ' cached token also triggers a new login.
        If Token <> Nothing Then Return Token


        ' The login endpoint sits under /TurboSelf/ws/, not under the /api path that RestCall
        ' uses.
        Dim req As HttpWebRequest = DirectCast(HttpWebRequest.Create("http://" & AdresseIp + "/TurboSelf/ws/login.rest"), HttpWebRequest)

        Dim ds_1 As New DataSet()
        req.Method = "POST"

        ' The request body is the JSON object {identifiant, mdp, from: "2"}. Credentials that are
        ' Nothing are sent as empty strings.
        Dim writer As New LitJson.JsonWriter()
        writer.WriteObjectStart()
        writer.WritePropertyName("identifiant")
        writer.Write(If(User_Nom, String.Empty))
        writer.WritePropertyName("mdp")
        writer.Write(If(User_Pwd, String.Empty))
        writer.WritePropertyName("from")
        writer.Write("2")
        writer.WriteObjectEnd()
        Dim json As String = writer.ToString()
        Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(json)

        req.ContentType = "application/json"
        req.ContentLength = bytes.Length
        ' Turning off Expect100Continue makes the body go out at once, without waiting for an
        ' interim 100 response from the server.
        req.ServicePoint.Expect100Continue = False
        Dim reqStream As System.IO.Stream = req.GetRequestStream()
        reqStream.Write(bytes, 0, bytes.Length)
        reqStream.Close()
        ' A non-success status raises a WebException here, which is not caught in this method.
        ' Inside RestCall, that exception reaches RestCall's outer handler.
        Dim ws_resp As WebResponse = req.GetResponse()
        Dim resStream As System.IO.Stream = ws_resp.GetResponseStream()
        Dim sr As New System.IO.StreamReader(resStream)
        Dim s As String = sr.ReadToEnd()
        sr.Close()
        resStream.Close()
        ws_resp.Close()

        Dim result As JsonData = LitJson.JsonMapper.ToObject(s)
        Token = CStr(result("token"))
        Return Token
    End Function

    Public Shared Function RestCallDataSet(resourceUrl As [String]) As DataSet
        Dim result As String

        ' The data is requested as XML text rather than JSON, so that DataSet.ReadXml can load it
        ' directly.
        result = RestCall(Of String)(resourceUrl, "GET", "application/xml")

        Dim ds_1 As New DataSet()
        ' Both a Nothing result and an empty result fail this test, so the method then returns an
        ' empty DataSet instead of throwing.
        If result <> Nothing Then
            Dim sr As New StringReader(result)
            ds_1.ReadXml(sr)

        End If
        Return ds_1
    End Function

    Public Shared Function RestCall(resourceUrl As [String]) As LitJson.JsonData
        Return RestCall(Of LitJson.JsonData)(resourceUrl, "GET")
    End Function


    Public Shared Function RestCallGet(Of T)(resourceUrl As [String]) As T
        Return RestCall(Of T)(resourceUrl, "GET")
    End Function

    Public Shared Function RestCallPost(resourceUrl As [String], postData As [String]) As Resultat
        Return RestCall(Of Resultat)(resourceUrl, "POST", "application/json", postData)
    End Function

    Public Shared Function RestCallPut(resourceUrl As [String], postData As [String]) As Resultat
        Return RestCall(Of Resultat)(resourceUrl, "PUT", "application/json", postData)
    End Function

    Public Shared Function RestCallDelete(resourceUrl As [String]) As Resultat
        Return RestCall(Of Resultat)(resourceUrl, "DELETE")
    End Function

    Public Shared Function RestCall(Of T)(resourceUrl As [String], method As [String]) As T
        Return RestCall(Of T)(resourceUrl, method, "application/json")
    End Function

    Public Shared Function RestCall(Of T)(resourceUrl As [String], method As [String], contentType As [String], Optional postData As [String] = Nothing) As T
        Try
            ' A Nothing URL returns the default value of T without making a request.
            If resourceUrl Is Nothing Then Return Nothing
            ' The URL is normalised to the ".rest" form. For example, "/eleves" becomes
            ' "/eleves.rest", "/eleves?id=3" becomes "/eleves.rest?id=3", and "/eleves.rest?id=3"
            ' is left unchanged.
            If Not resourceUrl.Contains("?") AndAlso Not resourceUrl.EndsWith(".rest") Then
                resourceUrl += ".rest"
            ElseIf resourceUrl.Contains("?") AndAlso Not resourceUrl.Contains(".rest?") Then
                resourceUrl = resourceUrl.Insert(resourceUrl.IndexOf("?"), ".rest")
            End If
            Dim request As HttpWebRequest = DirectCast(HttpWebRequest.Create("http://" & AdresseIp + "/TurboSelf/ws/api" + resourceUrl), HttpWebRequest)

            request.Method = method
            request.Accept = contentType + "; charset=utf-8"
            request.ContentType = contentType
            request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & GetToken())
            request.ServicePoint.Expect100Continue = False
            Dim response As HttpWebResponse
            Try
                ' Only POST and PUT send a body, and both force the ContentType to
                ' application/json whatever contentType was passed in.
                If method = "POST" OrElse method = "PUT" Then
                    Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
                    request.ContentType = "application/json"
                    request.ContentLength = bytes.Length
                    Dim reqStream As System.IO.Stream = request.GetRequestStream()
                    reqStream.Write(bytes, 0, bytes.Length)
                    reqStream.Close()
                End If

                response = DirectCast(request.GetResponse(), HttpWebResponse)
            Catch ex As WebException


                ' ex.Response is Nothing when no HTTP response arrived, for example on a
                ' connection failure. The status then stays 0 and is reported the same way as a
                ' 404.
                Dim resp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
                Dim status As HttpStatusCode = CType(0, HttpStatusCode)
                If resp IsNot Nothing Then
                    status = resp.StatusCode
                End If

                If status = CType(0, HttpStatusCode) OrElse status = HttpStatusCode.NotFound Then
                    If resp IsNot Nothing Then resp.Close()
                    Throw New Exception("Ressource introuvable (/TurboSelf/ws/api" + resourceUrl & ")")
                ElseIf status = HttpStatusCode.Unauthorized Then
                    resp.Close()
                    Token = Nothing
                    request = DirectCast(HttpWebRequest.Create("http://" + AdresseIp + "/TurboSelf/ws/api" & resourceUrl), HttpWebRequest)

                    request.Method = method
                    request.Accept = contentType + "; charset=utf-8"
                    request.ContentType = contentType
                    request.Headers.Add(HttpRequestHeader.Authorization, "Bearer " & GetToken())
                    request.ServicePoint.Expect100Continue = False
                    If method = "POST" OrElse method = "PUT" Then
                        Dim retryBytes As Byte() = System.Text.Encoding.UTF8.GetBytes(postData)
                        request.ContentType = "application/json"
                        request.ContentLength = retryBytes.Length
                        Dim retryStream As System.IO.Stream = request.GetRequestStream()
                        retryStream.Write(retryBytes, 0, retryBytes.Length)
                        retryStream.Close()
                    End If
                    response = DirectCast(request.GetResponse(), HttpWebResponse)
                Else
                    ' Any other status is passed on to the outer WebException handler.
                    Throw ex
                End If
            End Try

            Dim resStream As Stream = response.GetResponseStream()
            Dim sr As New StreamReader(resStream)
            Dim s As [String] = sr.ReadToEnd()


            sr.Close()
            resStream.Close()
            response.Close()

            ' For JSON, the raw text is returned when T is String, and otherwise LitJson maps it
            ' into T. For any other content type, the raw string is cast to T, so T must then be
            ' String or Object.
            If contentType = "application/json" Then
                If GetType(T).Equals(GetType([String])) Then
                    Return DirectCast(DirectCast(s, Object), T)
                End If
                Return LitJson.JsonMapper.ToObject(Of T)(s)
            End If

            Return DirectCast(CObj(s), T)
        Catch ex As WebException
            ' The generic message that names the URL is replaced by the server's error body
            ' whenever a response exists. Exceptions other than WebException, including the
            ' "Ressource introuvable" one, pass through unchanged.
            Dim resp As HttpWebResponse = DirectCast(ex.Response, HttpWebResponse)
            Dim errorMessage As String = "Erreur lors de l'appel au Web Service " + "http://" & AdresseIp + "/TurboSelf/ws/api" & resourceUrl
            If resp IsNot Nothing Then
                Dim status As HttpStatusCode = resp.StatusCode
                Try
                    Using reader = New StreamReader(ex.Response.GetResponseStream())
                        errorMessage = reader.ReadToEnd()
                    End Using
                Catch readEx As Exception
                    Throw readEx
                End Try

            End If
            ' Callers therefore receive a plain Exception carrying a message, not the WebException
            ' or its status code.
            Throw New Exception(errorMessage)
        End Try
    End Function
End Class
