Imports System.IO
Imports System.Net
Imports System.Xml


Public Class clsBridgeHttpClient
    Implements IDisposable
    Implements IRequestMaker

    ''' <summary>
    ''' Hub that keeps the registry of HTTP clients and routes requests to the app. Terminate and
    ''' Dispose both set it to Nothing.
    ''' </summary>
    Dim mHub As clsGarterexBridge
    Dim mHttpContext As HttpListenerContext
    ''' <summary>
    ''' A new GUID for each request, exposed as SessionId. The hub keys mHTTPClients by it and
    ''' stores it as the pending request's CallerId, so the result can find this object again.
    ''' </summary>
    Dim mConnectionId As String = Guid.NewGuid().ToString
    ''' <summary>
    ''' Guards Terminate so the hub is notified and the response is closed at most once.
    ''' </summary>
    Dim mTerminated As Boolean = False
    ''' <summary>
    ''' The second URL path segment. SubmitRequest uses it to choose which registered app receives
    ''' the request.
    ''' </summary>
    Dim mExcelRTDAppId As String = ""
    ''' <summary>
    ''' Set when the path has a fourth segment "xml". ReceiveRequestResponse then converts JSON
    ''' responses to XML.
    ''' </summary>
    Dim mWantXml As Boolean = False


    Public Sub New(ByVal pHub As clsGarterexBridge, context As HttpListenerContext)
        mHub = pHub
        mHttpContext = context
    End Sub

    Public ReadOnly Property SessionId() As String Implements IRequestMaker.SessionId
        Get
            Return mConnectionId
        End Get
    End Property
    Public ReadOnly Property CallerType() As String Implements IRequestMaker.CallerType
        Get
            Return "http"
        End Get
    End Property


    ''' <summary>
    ''' Tells the hub first so it drops this client from its registry, then closes the response.
    ''' Errors while closing are ignored because the connection may already be gone.
    ''' </summary>
    Public Sub Terminate()
        If Not mTerminated Then
            mTerminated = True
            mHub.HandleHttpRequestTermination(Me)
            Try
                Me.mHttpContext.Response.Close()
            Catch ex As Exception

            End Try
            mHub = Nothing
            mHttpContext = Nothing
        End If
    End Sub



    ''' <summary>
    ''' Returns True when the response has already been written and closed (bad path, foreign origin
    ''' or any error). Returns False once the request has been handed to the hub; the response then
    ''' stays open until ReceiveRequestResponse runs.
    ''' </summary>
    Public Function HandleRequest() As Boolean
        Try
            ' A non-local Origin header throws into the catch below, so the caller only gets the
            ' 400 error body.
            If Not clsMisc.IsLocalOrigin(Me.mHttpContext.Request.Headers("Origin")) Then Throw New Exception("Page of another site")
            Me.mHttpContext.Response.AddHeader("Access-Control-Allow-Origin", "*")
            Me.mHttpContext.Response.AddHeader("Access-Control-Allow-Credentials", "true")
            Me.mHttpContext.Response.AddHeader("Expires", "-1")

            ' Paths start with "/", so "/app1/request/xml" splits into "", "app1", "request",
            ' "xml". Fewer than three pieces means there is no command segment.
            Dim urlsegs = Split(mHttpContext.Request.Url.AbsolutePath, "/")
            If urlsegs.Count < 3 Then
                Me.mHttpContext.Response.StatusCode = 400

                Using sw As New System.IO.StreamWriter(Me.mHttpContext.Response.OutputStream)
                    sw.Write("{""errorMessage"":""Invalid request""}")
                End Using

                Terminate()
                Return True
            End If

            Me.mExcelRTDAppId = urlsegs(1)
            Select Case urlsegs(2)
                Case "request", "command"
                    If urlsegs.Count > 3 Then
                        If urlsegs(3) = "xml" Then
                            Me.mWantXml = True
                        End If
                    End If
                    HandleRequest_Message()

            Case Else
                Me.mHttpContext.Response.StatusCode = 400

                Using sw As New System.IO.StreamWriter(Me.mHttpContext.Response.OutputStream)
                    sw.Write("{""errorMessage"":""Invalid request""}")
                End Using

                Terminate()
                    Return True
            End Select


        Catch ex As Exception

            ' Nested so that a failure while writing the error body, such as a closed connection,
            ' cannot escape this method.
            Try
                Me.mHttpContext.Response.StatusCode = 400

                Using sw As New System.IO.StreamWriter(Me.mHttpContext.Response.OutputStream)
                    sw.Write("{""errorMessage"":""Invalid request""}")
                End Using
                Terminate()
            Catch exa As Exception

            End Try
            Return True
        End Try

        Return False
    End Function

    ''' <summary>
    ''' POST bodies are passed on unchanged as the request JSON. Other methods build the JSON from
    ''' the query string.
    ''' </summary>
    Private Sub HandleRequest_Message()
        Dim strInputJSON = ""

        If Me.mHttpContext.Request.HttpMethod = "POST" Then
            Using sr As New System.IO.StreamReader(Me.mHttpContext.Request.InputStream)
                strInputJSON = sr.ReadToEnd
            End Using
        Else
            'convert from querystring to JSON
            Dim json As New Newtonsoft.Json.Linq.JObject()

            For Each strKey As String In Me.mHttpContext.Request.QueryString.Keys
                'split by dashes. Add each successive object in the dash-separated pieces, then the last
                Dim strVal = Me.mHttpContext.Request.QueryString(strKey)
                Me.AddKVToJson(json, strKey, strVal)
            Next

            strInputJSON = Newtonsoft.Json.JsonConvert.SerializeObject(json)
        End If


        ' The new GUID is never empty, so the hub records a pending request under it and later
        ' routes the result back through ReceiveRequestResponse.
        Me.mHub.SubmitRequest(Me.mExcelRTDAppId, Me, Guid.NewGuid().ToString, strInputJSON)

    End Sub

    ''' <summary>
    ''' Dashes in a key nest objects: "a-b-c=5" gives {"a":{"b":{"c":5}}}, and a later "a-x=1" adds
    ''' "x" next to "b" inside "a".
    ''' </summary>
    Private Sub AddKVToJson(json As Newtonsoft.Json.Linq.JObject, strKey As String, strVal As String)

        Dim keys() = Split(strKey, "-")

        Dim jo = json
        For i = 0 To keys.Length - 2
            Dim key = keys(i)
            If Not jo.ContainsKey(key) Then
                jo(key) = New Newtonsoft.Json.Linq.JObject()
            End If
            ' The implicit conversion to JObject throws if an earlier parameter stored a plain
            ' value under this key, as with "a=1" then "a-b=2". The exception reaches
            ' HandleRequest's catch and gives a 400.
            jo = jo(key)
        Next

        ' Only the exact lowercase words become booleans, so "True" stays a string.
        If strVal = "false" Then
            jo(keys(keys.Count - 1)) = False
        ElseIf strVal = "true" Then
            jo(keys(keys.Count - 1)) = True
        ElseIf Double.TryParse(strVal, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, Nothing) Then
            jo(keys(keys.Count - 1)) = Val(strVal)
        Else
            jo(keys(keys.Count - 1)) = strVal
        End If

    End Sub

    Public Sub ReceiveRequestResponse(RequestId As String, ResponseData As String) Implements IRequestMaker.ReceiveRequestResponse
        ' Only JSON-object text gets a content type or conversion. Other text, such as the hub's
        ' "ERR:excel-rtd-not-running", is written as-is with status 200.
        If ResponseData.StartsWith("{") Then
            If Me.mWantXml Then
                'turn to XML
                Me.mHttpContext.Response.ContentType = "text/xml"
                ' Wraps the JSON in a root element named "response" so the XML has a single root.
                ResponseData = Newtonsoft.Json.JsonConvert.DeserializeXmlNode(ResponseData, "response").OuterXml

                'and transform all the epoch dates into string dates
                Dim doc As XmlDocument = New XmlDocument()

                doc.LoadXml(ResponseData)
                For Each node As XmlNode In doc.SelectNodes("//*[name() = 'openTime' or name() = 'closeTime' or name() = 'expiry' or name() = 'time' or name() = 'ts']")
                    Dim v = node.InnerText
                    If v <> "" Then
                        ' Timestamps are read as milliseconds since 1970-01-01, so 2000 becomes
                        ' 1970/01/01 00:00:02. Non-numeric text gives 0 from Val and, like any
                        ' value at or below zero, is blanked.
                        Dim epoch As Decimal = Val(v)
                        If epoch > 0 Then
                            node.InnerText = Format(DateAdd(DateInterval.Second, epoch / 1000, New DateTime(1970, 1, 1, 0, 0, 0, 0)), "yyyy/MM/dd HH:mm:ss")
                        Else
                            node.InnerText = ""
                        End If
                    End If

                Next

                ResponseData = doc.OuterXml
            Else
                Me.mHttpContext.Response.ContentType = "application/json"
            End If
        End If

        Me.mHttpContext.Response.StatusCode = 200

        Using sw As New System.IO.StreamWriter(Me.mHttpContext.Response.OutputStream)
            sw.Write(ResponseData)
        End Using

        ' Closing the response and deregistering from the hub finish the request that
        ' HandleRequest began.
        Terminate()
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ''' <summary>
    ''' Only drops references. Unlike Terminate, it neither notifies the hub nor closes the
    ''' response.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                mHub = Nothing
                mHttpContext = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub


    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
#End Region
End Class
