Imports System.Collections.Specialized
Imports System.Security.Cryptography.X509Certificates
Imports System.Web
Imports HttpMultipartParser
Imports NAudio.Wave
Imports WebSocketSharp.Net
Imports WebSocketSharp.Server

Partial Public Class Http

    ''' <summary>
    ''' GET: the login page, stylesheets and scripts for anyone; with a session the other pages, the
    ''' JSON under /api/ and the downloads. /logout ends the session.
    ''' </summary>
    Public Sub ProcessGet(sender As Object, e As HttpRequestEventArgs)
        Try
            Dim path As String = e.Request.Url.AbsolutePath
            ' The root path is served as the login page, which the next branch sends without a
            ' session.
            If path = "/" Then path = "/index.html"
            ' This test must come before the "/css/" prefix test, or the theme file would be
            ' looked up by its literal path instead of through getCSSThemePath().
            If path = "/css/theme.css" Then
                SendFile(e, getCSSThemePath())
                Return
            ElseIf path = "/index.html" OrElse path.StartsWith("/css/") OrElse path.StartsWith("/js/") Then
                SendFile(e, path)
                Return
            End If

            ' Within this method GetSession always returns an object; isLoggedin is True only when
            ' the cookie names a live session row whose user still exists.
            Dim session As ExtendedCookie = GetSession(e.Request)
            ' Logout is handled before the login check, so an already expired session still gets
            ' its cookie cleared and the login page back, with status 200 rather than Refuse's
            ' default 401.
            If path = "/logout" Then
                If session.isLoggedin Then expireSession(session)
                Refuse(e, 200)
                Return
            End If
            ' Every path below this point needs a live session; without one the caller gets the
            ' login page with status 401.
            If Not session.isLoggedin Then
                Refuse(e)
                Return
            End If

            ' AbsolutePath holds no query string, so "/api/fillschedules?guid=…" still matches its
            ' case label and the guid is read from QueryString.
            Select Case path
                Case "/api/status"
                    SendText(e.Response, 200, buildJsonArray_delaytime(), "application/json")
                Case "/api/settings"
                    SendText(e.Response, 200, buildJsonArray_settings(), "application/json")
                Case "/api/logs"
                    SendText(e.Response, 200, buildJsonArray_Logs(), "application/json")
                Case "/api/licence"
                    ' The licence flag is recomputed on every request, so a missing EPLicence
                    ' object reads as not licensed instead of throwing.
                    isLicenced = EPLicence IsNot Nothing AndAlso EPLicence.isValid
                    SendText(e.Response, 200, buildJsonArray_licence(), "application/json")
                Case "/api/fillschedules", "/api/censorschedules"
                    Dim guid As String = e.Request.QueryString("guid")
                    ' The guid is matched against the unit's ToString text; a missing guid
                    ' parameter matches no unit and falls through to the 404 branch.
                    Dim du As DelayUnit = DelayUnits.Find(Function(x) x.DelayUnitGuid.ToString = guid)
                    If du Is Nothing Then
                        SendText(e.Response, 404, "Error: no delay unit " & guid)
                    ElseIf path = "/api/fillschedules" Then
                        SendText(e.Response, 200, buildJsonArray_FillSchedules(du), "application/json")
                    Else
                        SendText(e.Response, 200, buildJsonArray_CensorSchedules(du), "application/json")
                    End If
                Case "/download/settings.xml"
                    ' The header is added before SendBytes, because SendBytes writes the body and
                    ' closes the response.
                    e.Response.AppendHeader("Content-Disposition", "attachment; filename=""settings.xml""")
                    ' Settings.xml is read from the application folder on each request; a missing
                    ' file throws and ends in Fail with status 500.
                    SendBytes(e.Response, 200, File.ReadAllBytes(My.Application.Info.DirectoryPath & "\Settings.xml"), "text/xml")
                Case "/download/debug.txt"
                    e.Response.AppendHeader("Content-Disposition", "attachment; filename=""debug.txt""")
                    ' debug grows through BroadcastDebugMessage and is Nothing before the first
                    ' message, so the If supplies an empty body; Encoding.Unicode matches the
                    ' utf-16le charset in the content type.
                    SendBytes(e.Response, 200, Encoding.Unicode.GetBytes(If(debug, "")), "text/plain; charset=utf-16le")
                Case Else
                    ' Any other path is treated as a file once the session is valid; SendFile
                    ' answers 404 if it cannot be read.
                    SendFile(e, path)
            End Select
        Catch ex As Exception
            ' Any exception from routing or from building a JSON body is logged here and answered
            ' with status 500 and the exception message.
            Fail(e, ex)
        End Try
    End Sub

    ''' <summary>
    ''' POST: /login for anyone; with a session the configuration posts.
    ''' </summary>
    Public Sub ProcessPost(sender As Object, e As HttpRequestEventArgs)
        Try
            Dim path As String = e.Request.Url.AbsolutePath
            ' Login is the only POST route open without a session.
            If path = "/login" Then
                Login(e)
                Return
            End If
            Dim session As ExtendedCookie = GetSession(e.Request)
            If Not session.isLoggedin Then
                Refuse(e)
                Return
            End If

            ' Uploads are routed before ReadForm, because ReadForm consumes the request stream and
            ' the multipart body has to reach Upload intact.
            If path.StartsWith("/upload/") Then
                Upload(e, path)
                Return
            End If

            ' The url-encoded body is parsed once, and every case below reads from this
            ' collection.
            Dim form As NameValueCollection = ReadForm(e.Request)

            Select Case path
                Case "/settings/save"
                    SaveSettingsForm(e, form)
                Case "/players/add"
                    Dim before As Integer = DelayUnits.Count
                    RaiseEvent AddNewPlayer()
                    ' The unit count is the only sign of success here: if the AddNewPlayer
                    ' handlers leave DelayUnits unchanged, the request is answered with the
                    ' licence limit.
                    If DelayUnits.Count > before Then
                        SendText(e.Response, 200, "Player added")
                    Else
                        SendText(e.Response, 403, "The new player was written to Settings.xml but not loaded: the licence allows " & EPLicence.PlayerCount & " player(s)")
                    End If
                Case "/players/delete"
                    Dim guid As String = form("guid")
                    ' The existence check comes before the event, so an unknown guid gets a 404
                    ' and DeletePlayer is never raised for it.
                    If DelayUnits.Find(Function(x) x.DelayUnitGuid.ToString = guid) Is Nothing Then
                        SendText(e.Response, 404, "Error: no delay unit " & guid)
                    Else
                        RaiseEvent DeletePlayer(guid)
                        SendText(e.Response, 200, "Player deleted")
                    End If
                Case "/players/reload"
                    service.ReloadAllPlayers(EventArgs.Empty)
                    SendText(e.Response, 200, "Players reloading")
                Case "/blades/add"
                    service.AddWS(form("name"), form("address"))
                    ' The new blade is saved straight away through the SaveSettings event.
                    RaiseEvent SaveSettings()
                    SendText(e.Response, 200, "Blade added")
                Case Else
                    SendText(e.Response, 404, "Not found")
            End Select
        Catch ex As Exception
            Fail(e, ex)
        End Try
    End Sub

    Private Sub Login(e As HttpRequestEventArgs)
        Dim form As NameValueCollection = ReadForm(e.Request)
        Dim name As String = form("username")
        Dim pass As String = form("password")
        ' A missing or empty name or password gets status 400; Refuse also clears the session
        ' cookie.
        If String.IsNullOrEmpty(name) OrElse String.IsNullOrEmpty(pass) Then
            Refuse(e, 400)
            Return
        End If
        Dim user As bdsuser = db.GetCollection(Of bdsuser)("users").FindOne(Function(x) x.Username.Equals(name))
        ' An unknown user and a wrong password get the same 401 answer; only the log records which
        ' name was tried and the remote endpoint.
        If user Is Nothing OrElse PasswordHash.Decode(user.Password) <> pass Then
            logger.Info("Web login refused for " & name & " from " & e.Request.RemoteEndPoint.ToString)
            Refuse(e)
            Return
        End If
        ' A session lasts one day from login, in UTC. Its expiry is stored with the round-trip "o"
        ' format, which GetSession parses back with RoundtripKind.
        Dim expires As DateTime = DateTime.UtcNow.AddDays(1)
        ' The "N" format gives 32 hex digits without hyphens, so the cookie value contains no
        ' separators.
        Dim row As New RPCookie With {.SessionID = Guid.NewGuid.ToString("N"), .Username = user.Username, .PasswordHash = user.Password,
            .Expirey = expires.ToString("o"), .adGroup = user.adGroup.ToString}
        Dim collection = db.GetCollection(Of RPCookie)("cookies")
        ' The SessionID index is the one GetSession looks rows up by on every request.
        collection.EnsureIndex(Function(x) x.SessionID)
        collection.Insert(row)
        logger.Info("Web login " & name & " from " & e.Request.RemoteEndPoint.ToString)
        ' SetCookie returns a raw "Set-Cookie:" line ending in CRLF; ApplyHeaders splits it at the
        ' first colon into a header name and value.
        ApplyHeaders(e.Response, SetCookie("JSESSIONID", row.SessionID, expires))
        ' A 303 makes the browser follow up with a GET to /status.html; the response is closed
        ' with no body.
        e.Response.StatusCode = 303
        e.Response.AppendHeader("Location", "/status.html")
        e.Response.Close()
    End Sub

    ''' <summary>
    ''' The request's login, from its JSESSIONID cookie and the "cookies" row of that id; isLoggedin
    ''' stays False without a live row.
    ''' </summary>
    Private Function GetSession(req As HttpListenerRequest) As ExtendedCookie
        ' Even an anonymous session carries the request cookies and the remote endpoint.
        Dim session As New ExtendedCookie With {.cookie = req.Cookies, .remoteEndPoint = req.RemoteEndPoint.ToString}
        If req.Cookies("JSESSIONID") Is Nothing Then Return session
        Dim sessionid As String = req.Cookies("JSESSIONID").Value
        Dim collection = db.GetCollection(Of RPCookie)("cookies")
        collection.EnsureIndex(Function(x) x.SessionID)
        Dim row As RPCookie = collection.FindOne(Function(x) x.SessionID.Equals(sessionid))
        ' Rows already marked expired are rejected without parsing their date again.
        If row Is Nothing OrElse row.isExpired Then Return session
        ' The expired flag is written back to the row, so later requests with the same cookie stop
        ' at the check above.
        If DateTime.Parse(row.Expirey, Nothing, System.Globalization.DateTimeStyles.RoundtripKind) < DateTime.UtcNow Then
            row.isExpired = True
            collection.Update(row)
            Return session
        End If
        ' The user is looked up again on every request, so a deleted user loses access even while
        ' the session row is live, and isAdmin follows the user's current record.
        Dim user As bdsuser = db.GetCollection(Of bdsuser)("users").FindOne(Function(x) x.Username.Equals(row.Username))
        If user Is Nothing Then Return session
        session.rpuser = New CookieUser With {.cookie = row, .isExpiryDateVerified = True, .isLoggedIn = True}
        session.user = user
        session.isLoggedin = True
        session.isAdmin = user.isAdmin
        session.sessionid = row.SessionID
        session.guid = user._guid
        Return session
    End Function

    ''' <summary>
    ''' Applies the globals and, with a guid, the unit values that the settings JSON shows, raises
    ''' SaveSettings, then starts or stops what the changed values switch.
    ''' </summary>
    Private Sub SaveSettingsForm(e As HttpRequestEventArgs, form As NameValueCollection)
        Dim pd As ProfanityDelay = service
        Dim du As DelayUnit = Nothing
        ' Without a guid only the global keys can be applied. An unknown guid is answered with 404
        ' before anything changes.
        If form("guid") IsNot Nothing Then
            du = DelayUnits.Find(Function(x) x.DelayUnitGuid.ToString = form("guid"))
            If du Is Nothing Then
                SendText(e.Response, 404, "Error: no delay unit " & form("guid"))
                Return
            End If
        End If
        ' These snapshots are compared after the form is applied, so only a real change starts or
        ' stops a feature.
        Dim useAxia As Boolean = pd.AxiaGpioObj.useAxia
        Dim useEmberPlus As Boolean = pd.useEmberPlus
        ' Joining a group of values into one string makes any change within the group visible. For
        ' example, WebPort 8080 with an empty path, an empty password and useSSL False gives
        ' "8080False"; changing the port to 8443 gives "8443False", which no longer matches.
        Dim syslog As String = pd.syslogEnabled & pd.syslogServer & pd.syslogPort
        Dim web As String = pd.WebPort & pd.sslCertPath & pd.sslCertPass & pd.useSSL

        ' Keys are applied in form order and unknown keys are ignored. A value that CInt, CBool or
        ' Enum.Parse rejects throws; ProcessPost's handler then answers 500, with earlier keys
        ' already applied and SaveSettings not raised.
        For Each key As String In form.AllKeys
            Dim v As String = form(key)
            Select Case key
                Case "webPort" : pd.WebPort = CInt(v)
                Case "webTheme"
                    ' The theme is stored both on the service and in this class's cssTheme.
                    pd.webTheme = CInt(v)
                    cssTheme = CInt(v)
                ' Enum.Parse accepts a member name or its numeric text; any other text throws.
                Case "sortingMode" : pd.sortingoptions = [Enum].Parse(GetType(ProfanityDelay.Sorting), v)
                Case "keepsLogsForDays" : pd.keepsLogsForDays = CInt(v)
                Case "keepsDumpFilesForDays" : pd.keepsDumpFilesForDays = CInt(v)
                Case "defaultEncodingRate" : pd.defaultEncodingRate = CInt(v)
                Case "mailServer" : EmailServerSettings.Server.server = v
                Case "mailPort" : EmailServerSettings.Server.port = v
                Case "mailAuth" : EmailServerSettings.Server.auth = CBool(v)
                Case "mailUser" : EmailServerSettings.Server.user = v
                Case "mailPass" : EmailServerSettings.Server.pass = v
                Case "mailFrom" : EmailServerSettings.Server.mailfrom = v
                Case "mailAudioSend"
                    ' The audio-send flag is kept in two places, and both are updated together.
                    EmailServerSettings.Server.sendAudio = CBool(v)
                    pd.mailsendaudio = CBool(v)
                Case "sslCertPath" : pd.sslCertPath = v
                Case "sslCertPass" : pd.sslCertPass = v
                Case "useSSL" : pd.useSSL = CBool(v)
                Case "syslogEnabled" : pd.syslogEnabled = CBool(v)
                Case "syslogRemoteAddress" : pd.syslogServer = v
                Case "syslogRemotePort" : pd.syslogPort = v
                Case "useAxia" : pd.AxiaGpioObj.useAxia = CBool(v)
                Case "useEmberPlus" : pd.useEmberPlus = CBool(v)
                ' The unit keys from here on use du, which is Nothing when the form carries no
                ' guid, so sending them without a guid throws.
                Case "delayunitname" : du.DelayUnitName = v
                Case "delaysize" : du.DelaySize = CInt(v)
                Case "dumpsize" : du.DumpSize = CInt(v)
                Case "offset" : du.InternalDelayOffsetMS = CInt(v)
                Case "buildrate" : du.BuildRate = CInt(v)
                Case "exitrate" : du.ExitRate = CInt(v)
                Case "buildmode" : du.BuildMode.BuildMode = [Enum].Parse(GetType(BuildModeType.DELAYBUILDMODE), v)
                Case "insertmode" : du.BuildMode.BuildInsertMode = [Enum].Parse(GetType(BuildModeType.INSERTMODE), v)
                Case "filldelayfill" : du.BuildMode.FillDelayFillAudio = CBool(v)
                Case "exitmode" : du.ExitMode.ExitMode = [Enum].Parse(GetType(ExitModeType.DELAYEXITMODE), v)
                Case "dumpmode" : du.DumpMode.DumpMode = [Enum].Parse(GetType(DumpModeType.DELAYDUMPMODE), v)
                Case "buildafterdumpmode" : du.BuildAfterDumpNode.BuildAfterDumpMode = [Enum].Parse(GetType(BuildAfterDumpType.BUILDAFTERDUMP), v)
                Case "buildafterdump" : du._buildAfterDump = CBool(v)
                Case "censorfrequency" : du.censorFrequency = CInt(v)
                Case "censoramplitude" : du._censorAmplitude = CSng(v)
                Case "precensoroffsettimems" : du._precensorOffSet = CInt(v)
                Case "postcensoroffsettimems" : du.postcensordelayoffset = CInt(v)
                Case "usecensoroffset" : du.UsePostCensorOffset = CBool(v)
                Case "rolloutoffset" : du.exitoverlaptimeMS = CInt(v)
                Case "censorunderfill" : du._precensorunderfill = CInt(v)
                Case "censoroverfill" : du._precensoroverfill = CInt(v)
                Case "DefaultFillFile" : du._defaultfillfile = v
                Case "emailGroup" : du.EmailGroup = v
            End Select
        Next
        ' SaveSettings is raised once, after all keys are applied and before any feature is
        ' started or stopped.
        RaiseEvent SaveSettings()

        If pd.AxiaGpioObj.useAxia <> useAxia Then
            If pd.AxiaGpioObj.useAxia Then pd.StartAxiaGPIO() Else pd.StopAxiaGPIO()
        End If
        If pd.useEmberPlus <> useEmberPlus Then
            If pd.useEmberPlus Then pd.StartEmberPlus() Else pd.StopEmberPlus()
        End If
        If pd.syslogEnabled & pd.syslogServer & pd.syslogPort <> syslog Then
            ' A syslog change either re-points the UDP appender at the new server and port or
            ' turns it off.
            If pd.syslogEnabled Then pd.updateUDPAppender(pd.syslogServer, pd.syslogPort) Else pd.disableUDPAppender()
        End If
        ' A change to the port, the certificate path, its password or the SSL flag sends the reply
        ' first, then hands ReloadWebServer to pd.Execute.
        If pd.WebPort & pd.sslCertPath & pd.sslCertPass & pd.useSSL <> web Then
            ' The answer goes out on this server before it is replaced.
            SendText(e.Response, 200, "Settings saved; the web server restarts on port " & pd.WebPort)
            pd.Execute(AddressOf pd.ReloadWebServer, 500)
        Else
            SendText(e.Response, 200, "Settings saved")
        End If
    End Sub

    ''' <summary>
    ''' Multipart uploads: a fill file into the fillfiles folder, or a certificate (PFX with its
    ''' password) into the "sslcertificates" collection as the active one, then a web restart.
    ''' </summary>
    Private Sub Upload(e As HttpRequestEventArgs, path As String)
        Dim parser As MultipartFormDataParser
        Dim data As New MemoryStream
        ' The body is buffered using the declared content length, and only the first file's bytes
        ' are copied out into data, which stays usable after the buffer is disposed.
        Using body As MemoryStream = GetUploadDataFile(e.Request.InputStream, e.Request.ContentLength64.ToString)
            parser = MultipartFormDataParser.Parse(body)
            If parser.Files.Count > 0 Then parser.Files(0).Data.CopyTo(data)
        End Using
        ' GetFileName strips any directory part from the client's file name; a name that is empty
        ' after that is treated the same as no file.
        If parser.Files.Count = 0 OrElse String.IsNullOrEmpty(IO.Path.GetFileName(parser.Files(0).FileName)) Then
            SendText(e.Response, 400, "Error: no file")
            Return
        End If
        Dim name As String = IO.Path.GetFileName(parser.Files(0).FileName)

        Select Case path
            Case "/upload/fillfile"
                Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\fillfiles")
                ' CreateDirectory does nothing if the folder already exists; a fill file with the
                ' same name is overwritten.
                File.WriteAllBytes(AppDomain.CurrentDomain.BaseDirectory & "\fillfiles\" & name, data.ToArray)
                SendText(e.Response, 200, "Fill file " & name & " saved")
            Case "/upload/certificate"
                ' A missing password field is passed as an empty string.
                Dim password As String = If(parser.GetParameterValue("password"), "")
                Dim cert As X509Certificate2
                Try
                    ' The certificate is loaded before anything is written, so a bad file or a
                    ' wrong password leaves the folder and the collection unchanged.
                    cert = New X509Certificate2(data.ToArray, password)
                Catch ex As Exception
                    SendText(e.Response, 400, "Error: certificate not loaded - " & ex.Message)
                    Return
                End Try
                Dim filename As String = AppDomain.CurrentDomain.BaseDirectory & "\certificates\" & name
                Directory.CreateDirectory(AppDomain.CurrentDomain.BaseDirectory & "\certificates")
                File.WriteAllBytes(filename, data.ToArray)
                Dim col = db.GetCollection(Of sslcertificates)("sslcertificates")
                col.EnsureIndex(Function(x) x._guid)
                ' Every existing row is deactivated first, so the row inserted next is the only
                ' active certificate.
                For Each row As sslcertificates In col.FindAll
                    row.isActive = False
                    col.Update(row)
                Next
                col.Insert(New sslcertificates With {.Filename = filename, .Password = PasswordHash.Encode(password), .isActive = True,
                    .CommonName = cert.GetNameInfo(X509NameType.SimpleName, False), .Issuer = cert.Issuer, .IssueDate = cert.NotBefore,
                    .ExpirationDate = cert.NotAfter, .SerialNumber = cert.SerialNumber, .SignatureAlgorithm = cert.SignatureAlgorithm.FriendlyName,
                    .Status = If(cert.HasPrivateKey, "private key", "no private key")})
                ' Turning SSL on, saving, and only then restarting lets the reloaded server pick
                ' up the new active certificate.
                service.useSSL = True
                RaiseEvent SaveSettings()
                SendText(e.Response, 200, "Certificate " & name & " saved; the web server restarts")
                service.Execute(AddressOf service.ReloadWebServer, 500)
            Case Else
                SendText(e.Response, 404, "Not found")
        End Select
    End Sub

    Public Sub BroadcastMessage(message As String)
        ' Each broadcast goes to the WebSocket service registered at the root path.
        websocket2.BroadcastMessage(httpsv.WebSocketServices("/"), message)
    End Sub

    ''' <summary>Also kept in debug, the text of the debug.txt download.</summary>
    Public Sub BroadcastDebugMessage(message As String)
        ' Each message is appended with CRLF, so the debug.txt download holds one line per
        ' broadcast.
        debug &= message & vbCrLf
        websocket2.BroadcastDebugMessage(httpsv.WebSocketServices("/"), message)
    End Sub

    Public Sub BroadcastAxiaMessage(message As String)
        websocket2.BroadcastAxiaMessage(httpsv.WebSocketServices("/"), message)
    End Sub

    Public Sub [Stop]()
        httpsv.Stop()
    End Sub

    ''' <summary>A "Set-Cookie:" header line for the whole site.</summary>
    Public Function SetCookie(name As String, value As String, expires As DateTime) As String
        ' The "R" format writes the date as GMT without converting it, which is correct here
        ' because Login passes a UTC time.
        Return "Set-Cookie: " & name & "=" & value & "; expires=" & expires.ToString("R") & "; path=/; HttpOnly" & vbCrLf
    End Function

    ''' <summary>
    ''' Applies a raw header block such as sendNoAuthCookies builds; the status line is left out.
    ''' </summary>
    Private Sub ApplyHeaders(res As HttpListenerResponse, header As String)
        ' Empty lines are dropped, the status line is skipped, and lines with no name before the
        ' colon are ignored. Splitting at the first colon keeps values that contain colons whole.
        For Each line As String In header.Split({vbCrLf}, StringSplitOptions.RemoveEmptyEntries)
            Dim colon As Integer = line.IndexOf(":"c)
            If line.StartsWith("HTTP/") OrElse colon < 1 Then Continue For
            ' Content-type is set through ContentType; every other line is appended as a header.
            If line.Substring(0, colon).Equals("Content-type", StringComparison.OrdinalIgnoreCase) Then
                res.ContentType = line.Substring(colon + 1).Trim
            Else
                res.AppendHeader(line.Substring(0, colon), line.Substring(colon + 1).Trim)
            End If
        Next
    End Sub

    ''' <summary>No session: the JSESSIONID cookie is cleared and the login page answers.</summary>
    Private Sub Refuse(e As HttpRequestEventArgs, Optional status As Integer = 401)
        ApplyHeaders(e.Response, sendNoAuthCookies())
        Dim page As Byte() = Nothing
        ' The login page is read if it can be found; otherwise the plain-text fallback is sent,
        ' still labelled text/html.
        e.TryReadFile("/index.html", page)
        SendBytes(e.Response, status, If(page, Encoding.UTF8.GetBytes("Not logged in")), "text/html; charset=utf-8")
    End Sub

    Private Sub Fail(e As HttpRequestEventArgs, ex As Exception)
        logger.Error("Web " & e.Request.HttpMethod & " " & e.Request.RawUrl & " - " & ex.ToString)
        ' The response may already be closed by an earlier SendBytes, so a failure while answering
        ' here is swallowed instead of escaping the handler.
        Try
            SendText(e.Response, 500, "Error: " & ex.Message)
        Catch
        End Try
    End Sub

    Private Function ReadForm(req As HttpListenerRequest) As NameValueCollection
        Using reader As New StreamReader(req.InputStream, Encoding.UTF8)
            ' ParseQueryString decodes a url-encoded body: "a=1&b=x%20y" gives a "1" and b "x y",
            ' and a repeated key such as "a=1&a=2" reads back as "1,2".
            Return HttpUtility.ParseQueryString(reader.ReadToEnd())
        End Using
    End Function

    Private Sub SendFile(e As HttpRequestEventArgs, path As String)
        Dim bytes As Byte() = Nothing
        If Not e.TryReadFile(path, bytes) Then
            SendText(e.Response, 404, "Not found")
            Return
        End If
        Dim type As String
        ' The extension is lower-cased, so ".HTML" matches too; unlisted extensions are sent as
        ' octet-stream.
        Select Case IO.Path.GetExtension(path).ToLower
            Case ".html" : type = "text/html; charset=utf-8"
            Case ".css" : type = "text/css"
            Case ".js" : type = "application/javascript"
            Case ".png" : type = "image/png"
            Case ".ico" : type = "image/x-icon"
            Case Else : type = "application/octet-stream"
        End Select
        SendBytes(e.Response, 200, bytes, type)
    End Sub

    Private Sub SendText(res As HttpListenerResponse, status As Integer, text As String, Optional contentType As String = "text/plain; charset=utf-8")
        SendBytes(res, status, Encoding.UTF8.GetBytes(text), contentType)
    End Sub

    Private Sub SendBytes(res As HttpListenerResponse, status As Integer, bytes As Byte(), contentType As String)
        ' The status, the type and the length are set before the body is written, and Close ends
        ' the response, so nothing more can be sent for this request afterwards.
        res.StatusCode = status
        res.ContentType = contentType
        res.ContentLength64 = bytes.Length
        res.OutputStream.Write(bytes, 0, bytes.Length)
        res.Close()
    End Sub

End Class
