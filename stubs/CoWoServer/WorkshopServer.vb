' Stand-in for the workshop (CoWo) server that 001's CoWoServer talks to: a small HTTPS REST server on
' 127.0.0.1 under /rest/, with basic authentication. It serves the workshop, job cards, tasks,
' customers and vehicles of a JSON data file (workshop.json beside it is an example), keeps the task
' types, tasks and patches the station sends, and stores the posted reports (result XML and PDF) as
' files. Its TLS certificate is made at start with openssl (Mono's HttpListener reads it from
' ~/.config/.mono/httplistener/<port>.cer and .pvk).
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Threading
Imports Newtonsoft.Json.Linq

Public Class WorkshopServer

    Private ReadOnly m_port As Integer
    Private ReadOnly m_store As String
    Private ReadOnly m_data As JObject
    Private m_listener As HttpListener
    Private m_thread As Thread

    ''' <summary>PEM file of the certificate made at start.</summary>
    Public ReadOnly CertificateFile As String

    ''' <summary>Every request line with its answer status, for the console.</summary>
    Public Event Logged(ByVal line As String)

    Public Sub New(ByVal port As Integer, ByVal dataFile As String, ByVal storeDir As String)
        m_port = port
        m_store = Path.GetFullPath(storeDir)
        Directory.CreateDirectory(m_store)
        m_data = JObject.Parse(File.ReadAllText(dataFile))
        CertificateFile = Path.Combine(m_store, "cowo-cert.pem")
    End Sub

    ''' <summary>
    ''' Makes the certificate and listens. Mono's listener cannot use some keys (it then drops every
    ''' TLS handshake), so a first handshake tries the key and a new one is made when it fails.
    ''' </summary>
    Public Sub Start()
        For attempt As Integer = 1 To 5
            MakeCertificate()
            m_listener = New HttpListener()
            m_listener.Prefixes.Add("https://127.0.0.1:" & m_port & "/")
            m_listener.Start()
            Try
                Using c As New Sockets.TcpClient("127.0.0.1", m_port), ssl As New Security.SslStream(c.GetStream(), False, Function(s, cert, chain, errors) True)
                    ssl.AuthenticateAsClient("127.0.0.1")
                End Using
                Exit For
            Catch ex As IOException
                m_listener.Close()
                If attempt = 5 Then Throw
            End Try
        Next
        m_thread = New Thread(AddressOf Serve)
        m_thread.IsBackground = True
        m_thread.Start()
    End Sub

    Public Sub [Stop]()
        m_listener.Close()
    End Sub

    ''' <summary>
    ''' Makes the station trust this server's certificate (made by Start): puts it in the trusted
    ''' roots of the Mono configuration folder given (the station's $HOME/.config), by its subject hash.
    ''' </summary>
    Public Sub TrustIn(ByVal configHome As String)
        Dim dir As String = Path.Combine(configHome, ".mono", "new-certs", "Trust")
        Directory.CreateDirectory(dir)
        Dim hash As String = OpenSsl("x509 -noout -subject_hash -in """ & CertificateFile & """").Trim()
        File.Copy(CertificateFile, Path.Combine(dir, hash & ".0"), True)
    End Sub

    Private Sub MakeCertificate()
        Dim key As String = Path.Combine(m_store, "cowo-key.pem")
        OpenSsl("req -x509 -newkey rsa:2048 -nodes -days 30 -subj /CN=127.0.0.1 -addext subjectAltName=IP:127.0.0.1 -keyout """ & key & """ -out """ & CertificateFile & """")
        Dim dir As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), ".mono", "httplistener")
        Directory.CreateDirectory(dir)
        OpenSsl("x509 -outform DER -in """ & CertificateFile & """ -out """ & Path.Combine(dir, m_port & ".cer") & """")
        OpenSsl("rsa -outform PVK -pvk-none -in """ & key & """ -out """ & Path.Combine(dir, m_port & ".pvk") & """")
    End Sub

    Private Shared Function OpenSsl(ByVal args As String) As String
        Dim psi As New ProcessStartInfo("openssl", args)
        psi.UseShellExecute = False
        psi.RedirectStandardOutput = True
        psi.RedirectStandardError = True
        Using p As Process = Process.Start(psi)
            Dim output As String = p.StandardOutput.ReadToEnd()
            Dim err As String = p.StandardError.ReadToEnd()
            p.WaitForExit()
            If p.ExitCode <> 0 Then Throw New InvalidOperationException("openssl " & args & ": " & err)
            Return output
        End Using
    End Function

    Private Sub Serve()
        Do
            Dim ctx As HttpListenerContext
            Try
                ctx = m_listener.GetContext()
            Catch
                Exit Do
            End Try
            Dim status As Integer
            Dim body As String = Nothing
            Try
                SyncLock m_data
                    status = Handle(ctx.Request, body)
                End SyncLock
            Catch ex As Exception
                status = 400
                body = New JObject(New JProperty("error", ex.Message)).ToString()
            End Try
            RaiseEvent Logged(ctx.Request.HttpMethod & " " & ctx.Request.RawUrl & " " & status)
            Try
                ctx.Response.StatusCode = status
                If status = 401 Then ctx.Response.AddHeader("WWW-Authenticate", "Basic realm=""CoWo""")
                If body IsNot Nothing Then
                    Dim b As Byte() = Encoding.UTF8.GetBytes(body)
                    ctx.Response.ContentType = "application/hal+json"
                    ctx.Response.ContentLength64 = b.Length
                    ctx.Response.OutputStream.Write(b, 0, b.Length)
                End If
                ctx.Response.Close()
            Catch
            End Try
        Loop
    End Sub

    ''' <summary>Answers one request: the status, and the JSON body in body.</summary>
    Private Function Handle(ByVal req As HttpListenerRequest, ByRef body As String) As Integer
        Dim expected As String = "Basic " & Convert.ToBase64String(Encoding.UTF8.GetBytes(CStr(m_data("user")) & ":" & CStr(m_data("password"))))
        If req.Headers("Authorization") <> expected Then Return 401

        Dim p As String = req.Url.AbsolutePath
        If Not p.StartsWith("/rest/") Then Return 404
        Dim seg As String() = p.Substring(6).TrimEnd("/"c).Split("/"c)
        Dim input As JObject = Nothing
        If req.HasEntityBody Then
            Using r As New StreamReader(req.InputStream, Encoding.UTF8)
                input = JObject.Parse(r.ReadToEnd())
            End Using
        End If
        Dim m As String = req.HttpMethod
        Dim result As JObject = Nothing
        Dim status As Integer = 200

        Select Case seg(0)
            Case "workshop"
                If m = "GET" And seg.Length = 1 Then result = CType(m_data("workshop"), JObject)
            Case "taskTypes"
                If m = "POST" And seg.Length = 1 Then
                    Dim tt As JObject = Find("taskTypes", "taskType", CStr(input("taskType")))
                    If tt Is Nothing Then
                        tt = New JObject()
                        CType(m_data("taskTypes"), JArray).Add(tt)
                    End If
                    tt("taskType") = input("taskType")
                    tt("taskInfo") = input("taskInfo")
                    result = tt
                    status = 201
                ElseIf m = "DELETE" And seg.Length = 2 Then
                    Dim tt As JObject = Find("taskTypes", "taskType", seg(1))
                    If tt Is Nothing Then Return 404
                    tt.Remove()
                    status = 204
                End If
            Case "jobcards"
                If m = "GET" And seg.Length = 1 Then
                    result = JobcardPage(req.QueryString("attribute_filter"), req.QueryString("page"))
                ElseIf seg.Length >= 2 Then
                    Dim jc As JObject = Find("jobcards", "id", seg(1))
                    If jc Is Nothing Then Return 404
                    If seg.Length = 2 And m = "GET" Then
                        result = JobcardJson(jc)
                    ElseIf seg.Length = 2 And m = "PATCH" Then
                        If input("mileage") IsNot Nothing Then jc("mileage") = CInt(input("mileage"))
                        result = JobcardJson(jc)
                    ElseIf seg.Length = 3 And seg(2) = "tasks" And m = "GET" Then
                        result = TaskList(Function(t) CStr(t("jobcard")) = seg(1))
                    ElseIf seg.Length = 3 And seg(2) = "tasks" And m = "POST" Then
                        Dim t As New JObject()
                        t("id") = "t" & Guid.NewGuid().ToString("N").Substring(0, 8)
                        t("jobcard") = seg(1)
                        t("position") = input("position")
                        t("state") = "NEW"
                        t("user") = ""
                        t("taskType") = New JObject(New JProperty("taskType", input("taskType")("taskType")), New JProperty("taskInfo", TaskInfo(CStr(input("taskType")("taskType")))))
                        CType(m_data("tasks"), JArray).Add(t)
                        result = TaskJson(t)
                        status = 201
                    End If
                End If
            Case "tasks"
                If m = "GET" And seg.Length = 1 Then
                    Dim f As String() = (If(req.QueryString("attribute_filter"), ":")).Split(":"c)
                    result = TaskList(Function(t) f(0) = "" OrElse CStr(If(f(0) = "taskType", t("taskType")("taskType"), t(f(0)))) = f(1))
                ElseIf seg.Length >= 2 Then
                    Dim t As JObject = Find("tasks", "id", seg(1))
                    If t Is Nothing Then Return 404
                    If seg.Length = 2 And m = "GET" Then
                        Select Case req.QueryString("action")
                            Case "START"
                                If CStr(t("state")) <> "NEW" Then Return 409
                                t("state") = "ACTIVE"
                            Case "FINISH"
                                If CStr(t("state")) <> "ACTIVE" Then Return 409
                                t("state") = "FINISHED"
                            Case "CANCEL"
                                If CStr(t("state")) <> "NEW" And CStr(t("state")) <> "ACTIVE" Then Return 409
                                t("state") = "CANCELED"
                            Case Nothing
                            Case Else
                                Return 400
                        End Select
                        result = TaskJson(t)
                    ElseIf seg.Length = 2 And m = "PATCH" Then
                        If input("user") IsNot Nothing Then t("user") = input("user")
                        If input("taskType") IsNot Nothing Then t("taskType") = input("taskType")
                        result = TaskJson(t)
                    ElseIf seg.Length = 2 And m = "DELETE" Then
                        t.Remove()
                        status = 204
                    ElseIf seg.Length = 3 And seg(2) = "reports" And m = "POST" Then
                        Dim dir As String = Path.Combine(m_store, "reports", CStr(t("id")))
                        Directory.CreateDirectory(dir)
                        If input("xmlDocument") IsNot Nothing Then
                            File.WriteAllText(Path.Combine(dir, Path.GetFileName(CStr(input("xmlDocumentPath")))), CStr(input("xmlDocument")).TrimEnd(" "c))
                        End If
                        If input("pdfDocument") IsNot Nothing Then
                            File.WriteAllBytes(Path.Combine(dir, Path.GetFileName(CStr(input("pdfDocumentPath")))), Convert.FromBase64String(CStr(input("pdfDocument"))))
                        End If
                        result = TaskJson(t)
                        status = 201
                    End If
                End If
            Case "customers", "vehicles"
                If seg.Length = 2 Then
                    Dim o As JObject = Find(seg(0), "id", seg(1))
                    If o Is Nothing Then Return 404
                    If m = "PATCH" And seg(0) = "vehicles" Then
                        For Each pr As JProperty In input.Properties()
                            o(pr.Name) = pr.Value
                        Next
                    End If
                    If m = "GET" Or (m = "PATCH" And seg(0) = "vehicles") Then result = o
                End If
        End Select

        If result Is Nothing And status <> 204 Then Return 404
        If m <> "GET" Or req.QueryString("action") IsNot Nothing Then Save()
        If result IsNot Nothing Then body = result.ToString()
        Return status
    End Function

    Private Function Find(ByVal list As String, ByVal key As String, ByVal value As String) As JObject
        For Each o As JObject In CType(m_data(list), JArray)
            If CStr(o(key)) = value Then Return o
        Next
        Return Nothing
    End Function

    Private Function TaskInfo(ByVal code As String) As String
        Dim tt As JObject = Find("taskTypes", "taskType", code)
        If tt Is Nothing Then Return ""
        Return CStr(tt("taskInfo"))
    End Function

    Private Shared Function Link(ByVal href As String) As JObject
        Return New JObject(New JProperty("href", href))
    End Function

    Private Function TaskJson(ByVal t As JObject) As JObject
        Dim o As JObject = CType(t.DeepClone(), JObject)
        o.Remove("jobcard")
        Dim links As New JObject()
        links("self") = Link("/tasks/" & CStr(t("id")))
        links("jobcard") = Link("/jobcards/" & CStr(t("jobcard")))
        If CStr(t("state")) = "NEW" Or CStr(t("state")) = "ACTIVE" Then links("cancel") = Link("/tasks/" & CStr(t("id")) & "?action=CANCEL")
        If CStr(t("state")) = "ACTIVE" Then links("finish") = Link("/tasks/" & CStr(t("id")) & "?action=FINISH")
        o("_links") = links
        Return o
    End Function

    Private Function TaskList(ByVal keep As Func(Of JObject, Boolean)) As JObject
        Dim a As New JArray()
        For Each t As JObject In CType(m_data("tasks"), JArray)
            If keep(t) Then a.Add(TaskJson(t))
        Next
        Return New JObject(New JProperty("_embedded", New JObject(New JProperty("tasks", a))))
    End Function

    Private Function JobcardJson(ByVal jc As JObject) As JObject
        Dim o As JObject = CType(jc.DeepClone(), JObject)
        o.Remove("customer")
        o.Remove("vehicle")
        Dim links As New JObject()
        links("self") = Link("/jobcards/" & CStr(jc("id")))
        If jc("customer") IsNot Nothing Then links("customer") = Link("/customers/" & CStr(jc("customer")))
        If jc("vehicle") IsNot Nothing Then links("vehicle") = Link("/vehicles/" & CStr(jc("vehicle")))
        links("tasks") = Link("/jobcards/" & CStr(jc("id")) & "/tasks")
        o("_links") = links
        Return o
    End Function

    Private Const PAGE_SIZE As Integer = 10

    ''' <summary>One page of the job cards that match "attribute:value" (all when none).</summary>
    Private Function JobcardPage(ByVal filter As String, ByVal page As String) As JObject
        Dim f As String() = (If(filter, ":")).Split(":"c)
        Dim all As New List(Of JObject)
        For Each jc As JObject In CType(m_data("jobcards"), JArray)
            If f(0) = "" OrElse CStr(jc(f(0))) = f(1) Then all.Add(jc)
        Next
        Dim n As Integer = If(page Is Nothing, 0, CInt(page))
        Dim a As New JArray()
        For i As Integer = n * PAGE_SIZE To Math.Min(all.Count, (n + 1) * PAGE_SIZE) - 1
            Dim o As JObject = JobcardJson(all(i))
            a.Add(o)
        Next
        Dim pageInfo As New JObject()
        pageInfo("size") = PAGE_SIZE
        pageInfo("totalElements") = all.Count
        pageInfo("totalPages") = (all.Count + PAGE_SIZE - 1) \ PAGE_SIZE
        pageInfo("number") = n
        Return New JObject(New JProperty("_embedded", New JObject(New JProperty("jobcards", a))), New JProperty("page", pageInfo))
    End Function

    ''' <summary>Keeps the data as it is now (with what the station changed) in the store folder.</summary>
    Private Sub Save()
        File.WriteAllText(Path.Combine(m_store, "workshop.json"), m_data.ToString())
    End Sub

End Class
