' Wraps HttpClient calls that send XML, JSON or form-encoded bodies and turn each response into a
' typed result. Responses from the XML and form methods pass through the XmlHelper instance's
' XmlReadContent and are then parsed by Json.NET, so that helper must yield JSON text matching T.
' Every method except GetXmlAsync catches exceptions, logs them and returns Nothing, which is the
' default of T. Authorization headers are written to the caller's HttpClient, so they stay in
' effect for later requests made with that client.
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports Newtonsoft.Json

Public Class RequestManager

#Region "Propeties"

    ''' <summary>
    ''' Written only by GetJsonAsync when a response is not 200; nothing in this class resets it, so
    ''' after a later successful call it still holds the earlier code.
    ''' </summary>
    Public Property HttpResponseStatusError As HttpStatusCode = Nothing

    Private Property xml As XmlHelper = New XmlHelper()

    ''' <summary>
    ''' Sent as the credential by PostJsonAsync and PutJsonAsync when their Authorize argument is
    ''' True.
    ''' </summary>
    Private Property AuthDradetiaToken As String = "YOUR_AUTH_TOKEN"

#End Region

#Region "XmlAsync"

    ''' <summary>
    ''' Serializes data to XML through XmlHelper and posts it as application/xml; a non-success
    ''' status throws inside the Try, so it is logged and the default of T is returned.
    ''' </summary>
    Public Async Function PostXmlAsync(Of T)(httpClient As HttpClient, url As String, data As Object) As Task(Of T)

        Try

            Dim content = New StringContent(xml.XmlSerialize(data), Encoding.UTF8, "application/xml")

            Dim response = Await httpClient.PostAsync(New Uri(url), content)

            response.EnsureSuccessStatusCode()

            If response.Content IsNot Nothing Then

                Dim xmlstring = Await response.Content.ReadAsStringAsync()

                ' The XML body is first converted by XmlReadContent, and only that output is
                ' deserialized into T.
                Return JsonConvert.DeserializeObject(Of T)(xml.XmlReadContent(xmlstring))

            End If

        Catch ex As Exception

            Logger.Log.Error(String.Format("Exeption posting {0} -> {1}", url, ex.Message))

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Has no Try, so network errors, and the HttpRequestException raised by
    ''' EnsureSuccessStatusCode for a non-success status, reach the caller.
    ''' </summary>
    Public Async Function GetXmlAsync(Of T)(httpClient As HttpClient, url As String) As Task(Of T)

        Dim response = Await httpClient.GetAsync(url)

        response.EnsureSuccessStatusCode()

        If response.Content IsNot Nothing Then

            Dim xmlstring = Await response.Content.ReadAsStringAsync()

            Return JsonConvert.DeserializeObject(Of T)(xml.XmlReadContent(xmlstring))

        End If

        Return Nothing

    End Function

#End Region

#Region "JsonAsync"

    Public Async Function PostJsonAsync(Of T)(httpClient As HttpClient, url As String, data As Object, Optional Authorize As Boolean = False, Optional AuthType As String = "Bearer") As Task(Of T)

        Try

            Dim content = New StringContent(JsonConvert.SerializeObject(data), Encoding.UTF8, "application/json")

            If Authorize Then

                ' Setting DefaultRequestHeaders changes every later request on this client,
                ' including calls made with Authorize False.
                httpClient.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue(AuthType, AuthDradetiaToken)

            End If

            Dim response = Await httpClient.PostAsync(New Uri(url), content)

            response.EnsureSuccessStatusCode()
            If response.Content IsNot Nothing Then

                Dim jsonString = Await response.Content.ReadAsStringAsync()

                ' String and Boolean skip JSON parsing and convert the raw body text. A body of
                ' true becomes True through Boolean parsing, and a JSON string body keeps its
                ' quotes when T is String.
                If GetType(T) Is GetType(String) OrElse GetType(T) Is GetType(Boolean) Then
                    Return CType(Convert.ChangeType(jsonString, GetType(T)), T)
                End If

                Return JsonConvert.DeserializeObject(Of T)(jsonString)

            End If

        Catch ex As Exception

            Logger.Log.Error(String.Format("Exception posting {0} -> {1}", url, ex.Message))

        End Try

        Return Nothing

    End Function

    Public Async Function PostFormAsync(Of T)(httpClient As HttpClient, url As String, data As IEnumerable(Of KeyValuePair(Of String, String))) As Task(Of T)

        Try

            Using content = New FormUrlEncodedContent(data)

                ' Replaces the headers FormUrlEncodedContent created with a bare form content type
                ' that carries no charset.
                content.Headers.Clear()
                content.Headers.Add("Content-Type", "application/x-www-form-urlencoded")

                Dim response = Await httpClient.PostAsync(url, content)

                response.EnsureSuccessStatusCode()

                If response.Content IsNot Nothing Then

                    Dim jsonString = Await response.Content.ReadAsStringAsync()
                    ' Although the variable is named jsonString, the body goes through
                    ' XmlReadContent before deserialization, just as in the XML methods.
                    Return JsonConvert.DeserializeObject(Of T)(xml.XmlReadContent(jsonString))

                End If

            End Using

        Catch ex As Exception

            Logger.Log.Error(String.Format("Exeption posting {0} -> {1}", url, ex.Message))

        End Try

        Return Nothing

    End Function

    ''' <summary>
    ''' Always uses the Bearer scheme when Authorize is True, and logs failures the same way
    ''' PostJsonAsync does.
    ''' </summary>
    Public Async Function PutJsonAsync(Of T)(httpClient As HttpClient, url As String, data As Object, Optional Authorize As Boolean = False) As Task(Of T)

        Try

            Dim content = New StringContent(JsonConvert.SerializeObject(data), Encoding.UTF8, "application/json")

            If Authorize Then

                httpClient.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue("Bearer", AuthDradetiaToken)

            End If

            Dim response = Await httpClient.PutAsync(New Uri(url), content)

            response.EnsureSuccessStatusCode()

            If response.Content IsNot Nothing Then

                Dim jsonString = Await response.Content.ReadAsStringAsync()
                Return JsonConvert.DeserializeObject(Of T)(jsonString)

            End If

        Catch ex As Exception

            Logger.Log.Error(String.Format("Exeption posting {0} -> {1}", url, ex.Message))

        End Try

        Return Nothing

    End Function

    Public Async Function GetJsonAsync(Of T)(httpClient As HttpClient, url As String, Optional Authorize As Boolean = False, Optional AuthorizationToken As String = "", Optional AuthorizationType As String = "Bearer") As Task(Of T)

        Try

            ' A client created here is not disposed by this method.
            If httpClient Is Nothing Then
                httpClient = New HttpClient()
            End If

            ' The header is skipped when AuthorizationType is empty; AuthorizationToken is sent
            ' even when it is empty.
            If Authorize AndAlso Not String.IsNullOrEmpty(AuthorizationType) Then

                httpClient.DefaultRequestHeaders.Authorization = New System.Net.Http.Headers.AuthenticationHeaderValue(AuthorizationType, AuthorizationToken)

            End If

            Dim response = Await httpClient.GetAsync(url)

            If response IsNot Nothing Then

                ' Only 200 is deserialized. Other codes, such as 201 or 204, are stored in
                ' HttpResponseStatusError and the default of T is returned, so the
                ' EnsureSuccessStatusCode call below never throws.
                If response.StatusCode = HttpStatusCode.OK Then

                    response.EnsureSuccessStatusCode()

                    If response.Content IsNot Nothing Then

                        Dim jsonString = Await response.Content.ReadAsStringAsync()
                        Return JsonConvert.DeserializeObject(Of T)(jsonString)

                    End If

                Else

                    HttpResponseStatusError = response.StatusCode

                End If

            End If

        Catch ex As Exception

            ' Logs the full exception text, not just the message that the other methods log.
            Logger.Log.Error(String.Format("Error requesting json url {0} -> {1}", url, ex))

        End Try

        Return Nothing

    End Function

#End Region

End Class
