' The tests share one web application and one database: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' What a request answered.
<Serializable> Public Class Reply
    ' HTTP status (200, 302 for a redirect, 500 for an error: then Body holds the error).
    Public Status As Integer = 200
    ' The response headers as {name, value} pairs, in the order sent.
    Public Headers As New List(Of String())
    ' The body as bytes (GetFile, GetTempFile).
    Public Bytes As Byte() = {}

    ' A header's value by name, ignoring case ("" when absent).
    Public Function Header(name As String) As String
        For Each h In Headers
            If String.Equals(h(0), name, StringComparison.OrdinalIgnoreCase) Then Return h(1)
        Next
        Return ""
    End Function

    ' Where a redirect goes, URL-decoded, e.g. "/SystemMsg.aspx?SystemMsg=This requestXpress beta demo has expired.".
    Public ReadOnly Property Location As String
        Get
            Return HttpUtility.UrlDecode(Header("Location"))
        End Get
    End Property

    ' The Content-Type header.
    Public ReadOnly Property ContentType As String
        Get
            Return Header("Content-Type")
        End Get
    End Property

    ' The body as (UTF-8) text.
    Public ReadOnly Property Body As String
        Get
            Return Encoding.UTF8.GetString(Bytes)
        End Get
    End Property

    ' The value of a hidden field that a save page sends back ("" when absent).
    Public Function Field(name As String) As String
        Dim m = Regex.Match(Body, "<input[^>]*name=""" & name & """[^>]*>")
        Return HttpUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value)
    End Function

    ' Status, location and body: handy as an assertion message.
    Public Overrides Function ToString() As String
        Return Status & " " & Location & vbLf & Body
    End Function
End Class

' One user's browser: its own session cookie, so its own Session and DBCon connection.
' Two Browsers are two sessions (record locks). Form fields are passed as name, value pairs.
Public Class Browser
    Private Shared web As WebHost
    ' The ASP.NET session ID from the session cookie ("" before the first page that uses the session).
    Public SessionId As String = ""
    Private Shared ReadOnly recent As New Queue(Of Browser)

    ' A new browser: no session yet. Each session holds a database connection for its life (20 minutes), so the
    ' connection of the 9th browser back is closed: a test uses at most 8 at once.
    Public Sub New()
        recent.Enqueue(Me)
        If recent.Count > 8 Then Host.Close(recent.Dequeue().SessionId)
    End Sub

    ' The web application (src/ hosted in its own app domain), started on first use.
    Friend Shared ReadOnly Property Host As WebHost
        Get
            If web Is Nothing Then
                Environment.SetEnvironmentVariable("PATH", Path.Combine(Root, "stubs") & ":" & Environment.GetEnvironmentVariable("PATH"))
                ' no restart of the web application when a build (another run's) rewrites src/bin during the run
                Environment.SetEnvironmentVariable("MONO_MANAGED_WATCHER", "disabled")
                ' Mono compiles the views into a temp folder named by a hash of this path: "./" segments as many as a
                ' number from the process ID give each test run its own folder, so runs side by side don't clash.
                Dim dir = Path.Combine(Root, "src") & "/" & String.Concat(Enumerable.Repeat("./", Process.GetCurrentProcess().Id Mod 64 + 1))
                web = CType(ApplicationHost.CreateApplicationHost(GetType(WebHost), "/", dir), WebHost)
            End If
            Return web
        End Get
    End Property

    ' The repository's root folder.
    Public Shared ReadOnly Property Root As String
        Get
            Dim d = AppDomain.CurrentDomain.BaseDirectory
            Do Until File.Exists(Path.Combine(d, "src", "Web.config"))
                d = Path.GetDirectoryName(d.TrimEnd("/"c))
            Loop
            Return d
        End Get
    End Property

    ' Logs on through the real SystemLogon.aspx (GET, then post the form back like a browser).
    ' Returns the post's reply: a 302 to MainFrm.aspx when it worked. Use: New Browser().Logon("admin", "admin").
    Public Function Logon(user As String, password As String, Optional timeOffSet As String = "-600") As Reply
        Dim g = Pipeline("SystemLogon.aspx")
        If g.Status <> 200 Then Return g
        Return Pipeline("SystemLogon.aspx", Hidden(g.Body, "UsernameEdit", user, "PasswordEdit", password,
                                                  "TimeOffSet", timeOffSet, "LogonBtn", "Logon"))
    End Function

    ' A new Browser logged on as admin (fails the test when the logon does not redirect to MainFrm.aspx).
    Public Shared Function Admin() As Browser
        Dim b As New Browser
        Dim r = b.Logon("admin", "admin")
        Assert.True(r.Location.EndsWith("MainFrm.aspx"), r.ToString())
        Return b
    End Function

    ' A request through the whole ASP.NET pipeline (Global.Session_Start, ProjectTemplateFrm's expiry check...).
    ' For logon, logout, message pages. path may hold a query: "SystemMsg.aspx?SystemMsg=x".
    ' No form fields: GET; else POST url-encoded (with __VIEWSTATE added when absent, so IsPostBack is True).
    Public Function Pipeline(path As String, ParamArray form() As String) As Reply
        Dim q = Split(path.TrimStart("/"c), "?", 2)
        Dim r = Host.Pipeline(q(0), If(q.Length > 1, q(1), ""), If(form.Length = 0, "GET", "POST"), Encode(form),
                              "application/x-www-form-urlencoded", If(SessionId = "", "", "ASP.NET_SessionId=" & SessionId))
        Dim m = Regex.Match(r.Header("Set-Cookie"), "ASP\.NET_SessionId=(\w+)")
        If m.Success Then SessionId = m.Groups(1).Value
        Return r
    End Function

    ' A page behind the expiry check, run in this Browser's session (log on first) with ProjectTemplateFrm.Page_Load
    ' taken off (the page's own Page_Load runs). Same form rules as Pipeline. Use: b.Page("FrmUser.aspx?UserID=1").
    ' Event validation is off unless the form carries __EVENTVALIDATION (from a GET of the page: see Hidden).
    Public Function Page(path As String, ParamArray form() As String) As Reply
        Return Send(path, If(form.Length = 0, "GET", "POST"), Encode(form), "application/x-www-form-urlencoded",
                    Array.IndexOf(form, "__EVENTVALIDATION") >= 0)
    End Function

    ' A multipart post of one file (field name, file name, content type, bytes) plus form fields, through Page.
    ' Use: b.Upload("DlgDocumentUpload.aspx", "File1", "a.txt", "text/plain", bytes, "Action", "x").
    Public Function Upload(path As String, field As String, fileName As String, contentType As String, data As Byte(),
                           ParamArray form() As String) As Reply
        Dim bound = "----rx" & Guid.NewGuid().ToString("N")
        Dim ms As New MemoryStream
        Dim put = Sub(s As String) ms.Write(Encoding.UTF8.GetBytes(s), 0, Encoding.UTF8.GetByteCount(s))
        Dim f = If(form.Length = 0, {"__VIEWSTATE", ""}, WithViewState(form))
        For i = 0 To f.Length - 2 Step 2
            put("--" & bound & vbCrLf & "Content-Disposition: form-data; name=""" & f(i) & """" & vbCrLf & vbCrLf & f(i + 1) & vbCrLf)
        Next
        put("--" & bound & vbCrLf & "Content-Disposition: form-data; name=""" & field & """; filename=""" & fileName & """" &
            vbCrLf & "Content-Type: " & contentType & vbCrLf & vbCrLf)
        ms.Write(data, 0, data.Length)
        put(vbCrLf & "--" & bound & "--" & vbCrLf)
        Return Send(path, "POST", ms.ToArray(), "multipart/form-data; boundary=" & bound, False)
    End Function

    ' A value of this Browser's session (Nothing when absent; DBCon comes back as its type name).
    Public Function Session(key As String) As Object
        Return Host.SessionValue(SessionId, key)
    End Function

    ' Sets a value of this Browser's session (strings and numbers).
    Public Sub SetSession(key As String, value As Object)
        Host.SetSessionValue(SessionId, key, value)
    End Sub

    ' The hidden fields of a page's html as name, value pairs, followed by the extra pairs given (which win).
    Public Shared Function Hidden(html As String, ParamArray extra() As String) As String()
        Dim l As New List(Of String)
        For Each m As Match In Regex.Matches(html, "<input[^>]*type=""hidden""[^>]*>", RegexOptions.IgnoreCase)
            Dim n = Regex.Match(m.Value, "name=""([^""]*)""").Groups(1).Value
            If n <> "" AndAlso Array.IndexOf(extra, n) Mod 2 <> 0 Then
                l.Add(n) : l.Add(HttpUtility.HtmlDecode(Regex.Match(m.Value, "value=""([^""]*)""").Groups(1).Value))
            End If
        Next
        l.AddRange(extra)
        Return l.ToArray()
    End Function

    Private Function Send(path As String, method As String, body As Byte(), contentType As String, validate As Boolean) As Reply
        Dim q = Split(path.TrimStart("/"c), "?", 2)
        Return Host.Page(SessionId, q(0), If(q.Length > 1, q(1), ""), method, body, contentType, validate)
    End Function

    Private Shared Function WithViewState(form() As String) As String()
        If form.Length = 0 OrElse Array.IndexOf(form, "__VIEWSTATE") >= 0 Then Return form
        Return form.Concat({"__VIEWSTATE", ""}).ToArray()
    End Function

    Private Shared Function Encode(form() As String) As Byte()
        Dim f = WithViewState(form)
        Dim s = String.Join("&", Enumerable.Range(0, f.Length \ 2).Select(
            Function(i) HttpUtility.UrlEncode(f(2 * i)) & "=" & HttpUtility.UrlEncode(f(2 * i + 1))))
        Return Encoding.UTF8.GetBytes(s)
    End Function
End Class

' Lives in the web application's app domain (this assembly is copied to src/bin for that); Browser calls it.
Public Class WebHost
    Inherits MarshalByRefObject

    Public Overrides Function InitializeLifetimeService() As Object
        Return Nothing
    End Function

    Public Function Pipeline(path As String, query As String, method As String, body As Byte(), contentType As String,
                             cookie As String) As Reply
        Dim wr As New WorkerRequest(path, query, method, body, contentType, cookie)
        HttpRuntime.ProcessRequest(wr)
        If Not wr.Done.WaitOne(120000) Then Throw New TimeoutException("no answer from " & path)
        Return wr.Reply
    End Function

    Public Function Page(sessionId As String, path As String, query As String, method As String, body As Byte(),
                         contentType As String, validate As Boolean) As Reply
        Dim wr As New WorkerRequest(path, query, method, body, contentType, "ASP.NET_SessionId=" & sessionId)
        Dim ctx As New HttpContext(wr)
        HttpContext.Current = ctx
        Try
            SessionStateUtility.AddHttpSessionStateToContext(ctx, New HttpSessionStateContainer(sessionId, Items(sessionId),
                New HttpStaticObjectsCollection(), 20, False, HttpCookieMode.UseCookies, SessionStateMode.InProc, False))
            Dim pg = CType(BuildManager.CreateInstanceFromVirtualPath("~/" & path, GetType(UI.Page)), UI.Page)
            Dim t = pg.GetType()
            Do Until t Is Nothing OrElse t.Name = "ProjectTemplateFrm"
                t = t.BaseType
            Loop
            If t IsNot Nothing Then
                Dim load = t.GetMethod("Page_Load", BindingFlags.Instance Or BindingFlags.NonPublic)
                GetType(UI.Control).GetEvent("Load").RemoveEventHandler(pg, [Delegate].CreateDelegate(GetType(EventHandler), pg, load))
            End If
            pg.EnableEventValidation = validate
            ctx.Handler = pg
            ' as in the pipeline, Response.End (Redirect) then ends the page
            GetType(HttpContext).GetMethod("BeginTimeoutPossible", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(ctx, Nothing)
            Try
                pg.ProcessRequest(ctx)
            Catch ex As ThreadAbortException
                Thread.ResetAbort()
            End Try
            ctx.Response.Flush()
        Catch ex As Exception
            wr.Reply.Status = 500
            wr.Fail(ex.ToString())
        Finally
            HttpContext.Current = Nothing
        End Try
        wr.EndOfRequest()
        Return wr.Reply
    End Function

    Public Function SessionValue(sessionId As String, key As String) As Object
        Dim v = Items(sessionId)?(key)
        Return If(v Is Nothing OrElse v.GetType().IsSerializable, v, v.GetType().Name)
    End Function

    Public Sub Close(sessionId As String)
        Dim c = TryCast(Items(sessionId)?("DBCon"), SqlConnection)
        If c Is Nothing Then Return
        SqlConnection.ClearPool(c) ' no reuse: a test may have ended its backend
        c.Dispose()
    End Sub

    Public Sub SetSessionValue(sessionId As String, key As String, value As Object)
        Items(sessionId)(key) = value
    End Sub

    ' The live items of an InProc session (Mono keeps them in HttpRuntime's internal cache).
    Private Shared Function Items(sessionId As String) As ISessionStateItemCollection
        Dim cache = CType(GetType(HttpRuntime).GetProperty("InternalCache", BindingFlags.Static Or BindingFlags.NonPublic).GetValue(Nothing), Caching.Cache)
        Dim it = cache("@@@InProc@" & sessionId)
        If it Is Nothing Then Return Nothing
        Return CType(it.GetType().GetField("items").GetValue(it), ISessionStateItemCollection)
    End Function
End Class

' A request as the host hands it to ASP.NET, keeping what comes back.
Friend Class WorkerRequest
    Inherits SimpleWorkerRequest
    Public Reply As New Reply, Done As New ManualResetEvent(False)
    Private ReadOnly method, contentType, cookie As String, body As Byte(), output As New MemoryStream

    Public Sub New(path As String, query As String, method As String, body As Byte(), contentType As String, cookie As String)
        MyBase.New(path, query, TextWriter.Null)
        Me.method = method : Me.body = body : Me.contentType = contentType : Me.cookie = cookie
    End Sub

    Public Sub Fail(text As String)
        output.SetLength(0)
        Dim b = Encoding.UTF8.GetBytes(text)
        output.Write(b, 0, b.Length)
    End Sub

    Public Overrides Function GetHttpVerbName() As String
        Return method
    End Function

    Public Overrides Function GetKnownRequestHeader(index As Integer) As String
        Select Case index
            Case HeaderContentType : Return If(method = "POST", contentType, Nothing)
            Case HeaderContentLength : Return body.Length.ToString()
            Case HeaderCookie : Return cookie
            Case HeaderUserAgent : Return "Mozilla/4.0 (compatible; MSIE 6.0; Windows NT 5.1)"
        End Select
        Return MyBase.GetKnownRequestHeader(index)
    End Function

    Public Overrides Function GetPreloadedEntityBody() As Byte()
        Return body
    End Function

    Public Overrides Function IsEntireEntityBodyIsPreloaded() As Boolean
        Return True
    End Function

    Public Overrides Function GetTotalEntityBodyLength() As Integer
        Return body.Length
    End Function

    Public Overrides Function ReadEntityBody(buffer() As Byte, size As Integer) As Integer
        Return 0
    End Function

    Public Overrides Sub SendStatus(statusCode As Integer, statusDescription As String)
        Reply.Status = statusCode
    End Sub

    Public Overrides Sub SendKnownResponseHeader(index As Integer, value As String)
        Reply.Headers.Add({GetKnownResponseHeaderName(index), value})
    End Sub

    Public Overrides Sub SendUnknownResponseHeader(name As String, value As String)
        Reply.Headers.Add({name, value})
    End Sub

    Public Overrides Sub SendResponseFromMemory(data() As Byte, length As Integer)
        output.Write(data, 0, length)
    End Sub

    Public Overrides Sub EndOfRequest()
        Reply.Bytes = output.ToArray()
        Done.Set()
    End Sub
End Class

' The test's own connection to the database (through the SQL Server stand-in, as requestXpress.udl says), for setup
' and asserts. Parameters as name, value pairs, named @name in the text:
' Db.Scalar("SELECT count(*) FROM dbo.users WHERE username = @n", "n", name).
Public Class Db
    Private Shared con As SqlConnection

    ' The first column of the first row (Nothing when no row, DBNull for NULL).
    Public Shared Function Scalar(sql As String, ParamArray args() As Object) As Object
        Return Command(sql, args).ExecuteScalar()
    End Function

    ' Runs a statement; returns the rows it touched.
    Public Shared Function Exec(sql As String, ParamArray args() As Object) As Integer
        Return Command(sql, args).ExecuteNonQuery()
    End Function

    ' All rows: Db.Rows("SELECT ...").Rows(0)("username").
    Public Shared Function Rows(sql As String, ParamArray args() As Object) As DataTable
        Dim t As New DataTable
        Using r = Command(sql, args).ExecuteReader()
            t.Load(r)
        End Using
        Return t
    End Function

    ' The next ID under a name, as GetNextID.aspx hands it out: Db.NextId("ProjectID").
    Public Shared Function NextId(name As String) As Integer
        Return CInt(Scalar("SELECT idvalue FROM dbo.sa_GetNextID(@n)", "n", name))
    End Function

    ' A name no other test uses: prefix & a number (keep prefix short: user names hold 30 characters).
    Public Shared Function Unique(prefix As String) As String
        Return prefix & (DateTime.Now.Ticks \ 10000 Mod 100000000).ToString() & Interlocked.Increment(count)
    End Function
    Private Shared count As Integer

    ' The upper-case MD5 hex the pages store for a password.
    Public Shared Function Md5(password As String) As String
        Using h = System.Security.Cryptography.MD5.Create()
            Return String.Concat(h.ComputeHash(Encoding.UTF8.GetBytes(password)).Select(Function(b) b.ToString("X2")))
        End Using
    End Function

    ' Adds a user (securitylevel 2, not flagged) with the given password; returns its userid.
    ' Set flags afterwards: Db.Exec("UPDATE dbo.users SET lockedout = true WHERE userid = @id", "id", id).
    Public Shared Function NewUser(name As String, password As String, Optional level As Integer = 2) As Integer
        Return CInt(Scalar("INSERT INTO dbo.users (userid, username, password, securitylevel) VALUES " &
            "((SELECT idvalue FROM dbo.sa_GetNextID('UserID')), @n, @p, @l) RETURNING userid", "n", name, "p", Md5(password), "l", level))
    End Function

    Private Shared Function Command(sql As String, args() As Object) As SqlCommand
        If con Is Nothing OrElse con.State <> ConnectionState.Open Then
            Dim udl = File.ReadAllText(Path.Combine(Browser.Root, "src", "requestXpress.udl"))
            con = New SqlConnection(Regex.Match(udl, "Provider=SQLOLEDB\.1;(.*)").Groups(1).Value.Trim())
            con.Open()
        End If
        Dim c As New SqlCommand(sql, con)
        For i = 0 To args.Length - 2 Step 2
            c.Parameters.AddWithValue("@" & CStr(args(i)), If(args(i + 1), DBNull.Value))
        Next
        Return c
    End Function
End Class
