Imports System.Net
Imports System.IO
Imports System.Text
Imports System.Convert
Imports System.Xml.XPath
Imports System.Threading

Public Class CoWoServer
    
    ''' <summary>
    ''' Only m_DebugOutput is set to True; the three per-verb switches are all off, and the request
    ''' methods never consult any of these constants.
    ''' </summary>
    Private Const m_DebugOutput As Boolean = True
    Private Const v_GetDebugOutput As Boolean = False
    Private Const v_PostDebugOutput As Boolean = False
    Private Const v_PatchDebugOutput As Boolean = False
    
    ''' <summary>
    ''' Pairs a server task-type code with its display text. RegisterTaskTypes and EditTaskType send
    ''' both parts as taskType/taskInfo, AddNewAcTask sends only the code, and UnRegisterTaskTypes
    ''' puts the code in the URL.
    ''' </summary>
    Public Class TaskType
        Public code As String
        Public info As String
        Public Sub New(ByVal _code As String, ByVal _info As String)
            code = _code
            info = _info
        End Sub
    End Class
    ''' <summary>
    ''' Field initialisers run on each construction, so every text is fetched from modLingue once
    ''' per CoWoServer instance and then fixed for that instance's lifetime.
    ''' </summary>
    Public ReadOnly TaskTypeAc As New TaskType("AWNTXAC000", modLingue.lng_Gets(modLingue.IDS.Air_Conditioning_Service))
    Public ReadOnly TaskTypeCharge As New TaskType("AWNTXAC010", modLingue.lng_Gets(modLingue.IDS.Air_Conditioning_Service_Charge))
    Public ReadOnly TaskTypeVacuum As New TaskType("AWNTXAC020", modLingue.lng_Gets(modLingue.IDS.AC_Service_Vacuum))
    Public ReadOnly TaskTypeRecovery As New TaskType("AWNTXAC030", modLingue.lng_Gets(modLingue.IDS.Air_Conditioning_Service_Recovery))
    Public ReadOnly TaskTypeAutomatic As New TaskType("AWNTXAC040", modLingue.lng_Gets(modLingue.IDS.Air_Conditioning_Automatic))
    Public ReadOnly TaskTypeFlush As New TaskType("AWNTXAC050", modLingue.lng_Gets(modLingue.IDS.Air_Conditioning_Flush))

    ''' <summary>
    ''' Server name and port only affect requests through m_baseUrl, which is rebuilt solely by the
    ''' constructor and Set_Server_Settings; changing these fields alone would not redirect
    ''' requests.
    ''' </summary>
    Private m_servername As String
    Private m_port As Integer
    ''' <summary>
    ''' These initial values are always replaced, because the constructor assigns user and password
    ''' unconditionally.
    ''' </summary>
    Private m_strUser As String = "cowo"
    Private m_strPassword As String = "password"
    ''' <summary>
    ''' Holds Base64 of the UTF-8 bytes of "user:password". Every Send*Request method puts it after
    ''' "Basic " in the Authorization header.
    ''' </summary>
    Private m_authInfo As String
    ''' <summary>
    ''' Copied into req.Timeout by every Send*Request call, so one value bounds each individual
    ''' request, not a whole multi-request operation.
    ''' </summary>
    Private m_timeout As Integer = 3000 'milliseconds

    ''' <summary>
    ''' Holds the last error text only. Successful calls never clear it, so GetErrorMessage can
    ''' return a message left over from an earlier failure.
    ''' </summary>
    Private m_errMsg As String
    Private m_statusCode As Integer '200 or similar
    Private m_baseUrl As String
    ''' <summary>
    ''' Shared buffer written by each successful GET, POST, PUT or PATCH. Callers must deserialise
    ''' it before issuing the next request, because nested lookups (customer, vehicle, jobcard)
    ''' overwrite it. DELETE never touches it.
    ''' </summary>
    Private m_json As String 'latest received json object

    ''' <summary>
    ''' Read only by GetAssignedJobcardHref, which refuses to run while it is empty or Nothing.
    ''' </summary>
    Private m_taskId As String 'Task Id of the current task - used for operations over the same task

    Private networkCredential As Net.NetworkCredential

    ''' <summary>
    ''' Cleared in the constructor and by non-WebException failures in GET and POST.
    ''' RegisterTaskTypes sets it to True once its first two POSTs have succeeded.
    ''' </summary>
    Private m_isConnected As Boolean
    Public ReadOnly Property IsConnected()
        Get
            Return m_isConnected
        End Get
    End Property
    ''' <summary>
    ''' Reflects the outcome of the final POST in RegisterTaskTypes; UnRegisterTaskTypes resets it
    ''' unconditionally.
    ''' </summary>
    Private m_isRegistered As Boolean
    Public ReadOnly Property IsRegistered
        Get
            Return m_isRegistered
        End Get
    End Property


    Private WriteOnly Property TaskId()
        Set(ByVal value)
            m_taskId = value
        End Set
    End Property


    Public Sub Set_Server_Settings(ByVal strServerName As String, ByVal nPortNumber As Integer, ByVal strUserName As String, ByVal strPassword As String, ByVal strTaskType As String, ByVal nTimeOut As Integer)
        m_servername = strServerName
        m_port = nPortNumber
        m_strUser = strUserName
        m_strPassword = strPassword
        m_timeout = nTimeOut
        If m_servername = "" Or m_port = 0 Then m_baseUrl = "" Else m_baseUrl = "https://" + m_servername + ":" + m_port.ToString() + "/rest/"
        m_authInfo = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(m_strUser + ":" + m_strPassword))
    End Sub

    ''' <summary>
    '''  The href of the jobcard assigned to the current task
    ''' </summary>
    Private Function GetAssignedJobcardHref() As String
        ''GET /tasks/{task_id}
        If (m_taskId = "") Then
            ' In VB a Nothing string compares equal to "", so an unset task id also ends here.
            m_errMsg = "TaskId non settato"
            Return Nothing
        End If
        ' Relative path; SendGetRequest prefixes it with m_baseUrl.
        Dim query As String = "tasks/" + m_taskId.ToString()
        Dim res As Object = SendGetRequest(query)
        ' res holds the Boolean from SendGetRequest boxed in an Object; the late-bound comparison
        ' with False still selects the failure path, and SendGetRequest's own message is replaced
        ' here.
        If (res = False) Then
            m_errMsg = "Errore ritorno SendRequest"
            Return Nothing
        End If

        Dim jsont As CodeBetter.Json.JsonTaskJobcard
        Try
            ' Parses the body just stored in m_json by the request above, before any other call
            ' can overwrite it.
            jsont = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonTaskJobcard)(m_json)
        Catch ex As Exception
            m_errMsg = ex.Message
            Return Nothing
        End Try
        Dim href As String = jsont._links.jobcard.href
        ' The server href carries one leading character that must be dropped so the rest can be
        ' appended to m_baseUrl. GetVehicleInformation passes the result straight to
        ' SendGetRequest as a query.
        Return href.Substring(1) 'removing first character at * /rest/jobcards/nnn *
    End Function

    ''' <summary>
    '''  The jobcard assigned to the task
    ''' </summary>
    Private Function GetAssignedJobcard(ByRef task As CoWoTask) As CoWoJobcard
        'GET /tasks/{task_id}
        If task Is Nothing Then
            ' Nothing is sent when no task is given; the caller sees Nothing and reads this
            ' message.
            m_errMsg = "GetAssignedTask() : task is nothing"
            Return Nothing
        End If

        Dim query As String = "tasks/" + task.id
        ' Fetches the task itself, which supplies both its action links and the href of its
        ' jobcard.
        Dim res As Object = SendGetRequest(query)
        ' No message is set here; SendGetRequest has already recorded the cause in m_errMsg.
        If res = False Then Return Nothing
        Dim jsont As CodeBetter.Json.JsonTask
        Try
            jsont = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonTask)(m_json)
        Catch ex As Exception
            m_errMsg = ex.Message
            Return Nothing
        End Try
        ' TaskFinish and TaskCancel call this method first precisely to obtain these links. A link
        ' the server omits is left at its previous value on the task, not cleared.
        If (jsont._links IsNot Nothing) Then
            If (jsont._links.cancel IsNot Nothing) Then task.linkToCancel = jsont._links.cancel.href
            If (jsont._links.finish IsNot Nothing) Then task.linkToFinish = jsont._links.finish.href
        End If
        ' The task passed ByRef is updated in place with the server's current state and user, even
        ' if the jobcard lookup below later fails.
        task.state = jsont.state
        task.user = jsont.user

        Dim ojc As Object = jsont._links.jobcard.href

        ' GetJobcardFromHref trims the first character of the href and issues a second GET, so
        ' m_json now holds the jobcard.
        Dim jsonJobcard As CodeBetter.Json.JsonJobcard = GetJobcardFromHref(ojc)
        If jsonJobcard Is Nothing Then Return Nothing

        ' Each link present on the jobcard costs one more GET, so a full result takes up to four
        ' requests: task, jobcard, customer and vehicle.
        Dim job As New CoWoJobcard()
        job.id = jsonJobcard.id
        job.state = jsonJobcard.state
        If Not jsonJobcard._links Is Nothing Then
            If jsonJobcard._links.finish IsNot Nothing Then
                job.linkToFinish = jsonJobcard._links.finish.href
            End If
            If jsonJobcard._links.close IsNot Nothing Then
                job.linkToClose = jsonJobcard._links.close.href
            End If
            If jsonJobcard._links.customer IsNot Nothing Then
                ' A failed customer lookup yields Nothing here rather than aborting the jobcard.
                job.customer = QueryForCustomerByLink(jsonJobcard._links.customer.href)
            End If
            If jsonJobcard._links.vehicle IsNot Nothing Then
                job.vehicle = GetVehicleInfoFromLink(jsonJobcard._links.vehicle.href)
            End If
        End If
        ' Mileage comes from the detailed jobcard record, not from the task.
        job.mileage = jsonJobcard.mileage
        Return job
    End Function
    ''' <summary>
    '''  Retrieve Customer information from Link
    ''' </summary>
    ''' <param name="link">the hyperlink string returned from the server</param>
    Public Function QueryForCustomerByLink(ByVal link As String) As CoWoCustomer
        ' Same href convention as elsewhere: drop the first character, then append the rest to
        ' m_baseUrl.
        Dim query As String = link.Substring(1)
        Dim customer As CodeBetter.Json.Jsoncustomer
        Dim success As Boolean = SendGetRequest(query)
        If success = False Then Return Nothing
        Try
            customer = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.Jsoncustomer)(m_json)
        Catch ex As Exception
            m_errMsg = ex.Message
            Return Nothing
        End Try
        ' If the body deserialises to Nothing, the caller receives Nothing without a new error
        ' message.
        If (customer Is Nothing) Then Return Nothing
        ' Copies the deserialised fields one by one, so the result does not depend on the JSON
        ' class.
        Dim coWoObj As CoWoCustomer = New CoWoCustomer()
        coWoObj.company = customer.company
        coWoObj.firstName = customer.firstName
        coWoObj.lastName = customer.lastName
        coWoObj.title = customer.title
        coWoObj.address = customer.address
        coWoObj.phone = customer.phone
        coWoObj.phoneMobile = customer.phoneMobile
        coWoObj.city = customer.city
        coWoObj.postalCode = customer.postalCode
        coWoObj.email = customer.email
        Return coWoObj
    End Function
 
    ''' <summary>
    ''' Both jobcard lookups, by href or by id, build a relative path and share GetJobcardQuery for
    ''' the request and parsing.
    ''' </summary>
    Private Function GetJobcardFromHref(jobcardHref As String) As CodeBetter.Json.JsonJobcard
        Dim query As String = jobcardHref.Substring(1) 'removing first character at * /rest/jobcards/nnn *
        Return GetJobcardQuery(query)
    End Function
    Private Function GetJobcardFromId(jobcardId As String) As CodeBetter.Json.JsonJobcard
        Dim query As String = "jobcards/" + jobcardId
        Return GetJobcardQuery(query)
    End Function
    Private Function GetJobcardQuery(query As String) As CodeBetter.Json.JsonJobcard
        Dim success As Boolean = SendGetRequest(query)
        If success = False Then Return Nothing
        Dim jsonJobcard As CodeBetter.Json.JsonJobcard
        Try
            jsonJobcard = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonJobcard)(m_json)
        Catch ex As Exception
            ' Prefixed so callers can tell a parse failure from a transport failure, whose message
            ' comes from SendGetRequest.
            m_errMsg = "GetJobcard() ERR: " + ex.Message
            Return Nothing
        End Try
        Return jsonJobcard
    End Function
    ''' <summary>
    ''' Walks the server's paged list of OPEN jobcards. pageTot starts at 1 so page 0 is always
    ''' requested, then takes totalPages from that first page. With totalPages = 3, pages 0, 1 and 2
    ''' are fetched; with 0 or 1, the loop stops after page 0. Any failed page or jobcard returns
    ''' Nothing and discards what was already collected.
    ''' </summary>
    Public Function GetAllOpenJobCards() As List(Of CoWoJobcard)
        Dim page As Integer = 0
        Dim pageTot As Integer = 1
        Dim jobs As New List(Of CoWoJobcard)
        '
        While (page < pageTot)
            ' The page number is zero-based, matching the loop counter.
            Dim query As String = "jobcards?attribute_filter=state:OPEN&page=" + page.ToString()
            Dim success As Boolean = SendGetRequest(query)
            If success = False Then Return Nothing

            Dim jsont As CodeBetter.Json.JsonJobcards
            Try
                jsont = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonJobcards)(m_json)
            Catch ex As Exception
                m_errMsg = ex.Message
                Return Nothing
            End Try
            If (jsont Is Nothing) Then
                m_errMsg = "GetAllOpenJobCards() - JSON jobcards null (?)"
                Return Nothing
            End If
            ' A page without _embedded adds nothing to the list, but paging still advances.
            If jsont._embedded IsNot Nothing Then

                For Each jc As CodeBetter.Json.JsonJobcards.Jobcard In jsont._embedded.jobcards
                    Dim job As New CoWoJobcard()
                    job.id = jc.id
                    job.state = jc.state
                    ' The list entry's created value is taken as milliseconds since 1970 and
                    ' converted by EpochToDateTime.
                    job.created = EpochToDateTime(jc.created)
                    job.mileage = jc.mileage

                    ' Customer and vehicle links are read from the full jobcard fetched by id. So
                    ' each listed jobcard costs one extra GET, plus one each for customer and
                    ' vehicle.
                    Dim jsonJob As CodeBetter.Json.JsonJobcard = GetJobcardFromId(job.id)
                    ' A single jobcard that cannot be fetched or parsed aborts the whole listing.
                    If jsonJob Is Nothing Then Return Nothing
                    If jsonJob._links.customer IsNot Nothing Then
                        Dim customer As Object = QueryForCustomerByLink(jsonJob._links.customer.href)
                        ' DirectCast of Nothing yields Nothing. A failed customer lookup therefore
                        ' leaves job.customer as Nothing, while a jobcard without a customer link
                        ' gets an empty CoWoCustomer.
                        job.customer = DirectCast(customer, CoWoCustomer)
                    Else
                        job.customer = New CoWoCustomer()
                    End If
                    If jsonJob._links.vehicle IsNot Nothing Then
                        Dim v As CoWoVehicle = GetVehicleInfoFromLink(jsonJob._links.vehicle.href)
                        ' The vehicle is assigned only when its lookup succeeds, so a failure
                        ' leaves whatever CoWoJobcard initialised it to.
                        If v IsNot Nothing Then
                            job.vehicle = v
                        End If
                    End If
                    jobs.Add(job)
                Next
            End If
            If (page = 0) Then
                ' Only the first page's total is trusted; later pages cannot extend or shorten the
                ' walk.
                pageTot = jsont.page.totalPages
            End If
            page += 1
        End While
        Return jobs
    End Function
    ''' <summary>
    ''' Get vehicle information related to the jobcard linked to the current task
    ''' </summary>
    Public Function GetVehicleInformation() As CoWoVehicle
        ' Depends on m_taskId. Chain: task, then jobcard href, then jobcard, then vehicle link,
        ' then vehicle, with one GET per step.
        Dim jobcardQuery As String = GetAssignedJobcardHref()
        If (jobcardQuery Is Nothing) Then Return Nothing
        ' Already stripped of its leading character by GetAssignedJobcardHref, so it can be sent
        ' as is.
        Dim query As String = jobcardQuery
        Dim success As Boolean = SendGetRequest(query)
        If (success = False) Then Return Nothing
        Dim job As CodeBetter.Json.JsonJobcard
        Try
            job = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonJobcard)(m_json)
        Catch ex As Exception
            m_errMsg = ex.Message
            Return Nothing
        End Try
        If job Is Nothing Then Return Nothing
        If job._links.vehicle Is Nothing Then Return Nothing
        ' GetVehicleInfoFromLink issues the third GET and maps the result.
        Return GetVehicleInfoFromLink(job._links.vehicle.href)
    End Function
    ''' <summary>
    ''' Get vehicle information given the link
    ''' </summary>
    ''' <param name="link">vehicle link from jobcard</param>
    Private Function GetVehicleInfoFromLink(ByVal link As String) As CoWoVehicle
        Dim query As String = link
        ' The trimmed link is held in an Object and converted back to String when passed to
        ' SendGetRequest.
        Dim vehicleId As Object = query.Substring(1)
        Dim ret As Object = SendGetRequest(vehicleId)

        If (ret = False) Then Return Nothing
        Dim jsonVeh As CodeBetter.Json.JsonVehicle
        Try
            jsonVeh = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonVehicle)(m_json)
        Catch ex As Exception
            m_errMsg = ex.Message
            Return Nothing
        End Try
        ' Fields are copied one by one; modeltype is fed from the JSON modelType field.
        Dim veh As New CoWoVehicle()
        veh.id = jsonVeh.id
        veh.make = jsonVeh.make
        veh.model = jsonVeh.model
        veh.modeltype = jsonVeh.modelType
        veh.tecdocKeys = jsonVeh.tecdocKeys
        veh.rbKeys = jsonVeh.rbKeys
        veh.licensePlate = jsonVeh.licensePlate
        veh.vin = jsonVeh.vin
        ' Creation time arrives as epoch milliseconds, like jobcard creation.
        veh.created = EpochToDateTime(jsonVeh.created)
        Return veh
    End Function


    Public Function EditTaskType(ByVal task As CoWoTask, ByVal newTaskType As TaskType) As Boolean
        'PATCH /tasks/{task_id}
        m_errMsg = "EditTaskType"
        If (task Is Nothing) Then
            Return False
        End If
        If (task.id Is Nothing) Then
            Return False
        End If
        If (newTaskType Is Nothing) Then
            Return False
        End If
        If (newTaskType.code Is Nothing) Then
            Return False
        End If
        If (newTaskType.info Is Nothing) Then
            Return False
        End If

        ' PATCH goes to the task resource itself, not to the task-type collection.
        Dim query As String = "tasks/" + task.id
        ' For code "C1" and info "X" the body is { "taskType": { "taskType" : "C1",  "taskInfo" :
        ' "X" } }. Values are inserted verbatim, so they must not contain quotes or backslashes.
        Dim json2send As String = "{ ""taskType"": {" _
        + String.Format(" ""taskType"" : ""{0}"", ", newTaskType.code) _
        + String.Format(" ""taskInfo"" : ""{0}"" ", newTaskType.info) _
        + "} }"
        Dim ret As Object = SendPatchRequest(query, json2send)

        ' Collapses the boxed Boolean result into a plain True or False for the caller.
        If (ret = False) Then Return False
        Return True
    End Function


    ''' <summary>
    '''  Edit Vehicle information
    ''' </summary>
    Public Function EditVehicleData(vehicle As CoWoReport.Vehicle) As Boolean
        'PATCH /vehicles/{vehicle_id}
        If (vehicle Is Nothing) Then
            m_errMsg = "EditVehicleData() - vehicle is null"
            Return False
        End If
        If (vehicle.id Is Nothing) Then
            m_errMsg = "EditVehicleData() - vehicle.id is null"
            Return False
        End If

        ' The vehicle id goes into the path; the body below carries only the editable fields.
        Dim query As String = "vehicles/" + vehicle.id

        ' All four fields are always sent. String.Format renders a Nothing argument as an empty
        ' string, so a missing plate is sent as "" rather than left out.
        Dim json2send As String = _
              "{" _
        + String.Format(" ""licensePlate"" : ""{0}"", ", vehicle.plate) _
        + String.Format(" ""make"" : ""{0}"", ", vehicle.make) _
        + String.Format(" ""vin"" : ""{0}"", ", vehicle.vin) _
        + String.Format(" ""model"" : ""{0}"" ", vehicle.model) _
         + " }"

        Dim ret As Object = SendPatchRequest(query, json2send)
        ' ret is the boxed Boolean from SendPatchRequest and converts implicitly to the declared
        ' Boolean result.
        Return ret
    End Function

    ''' <summary>
    '''  Edit operator information related to the current task
    ''' </summary>
    Public Function EditOperatorData(task As CoWoTask, operator_ As String) As Boolean

        If (task Is Nothing) Then
            m_errMsg = "EditOperatorData() - task is null"
            Return False
        End If
        If (task.id Is Nothing) Then
            m_errMsg = "EditOperatorData() - task.id is null"
            Return False
        End If

        Dim query As String = "tasks/" + task.id
        ' Doubled braces are literal braces in String.Format. Operator "op1" yields { "user" :
        ' "op1" }.
        Dim json2send As String = String.Format("{{ ""user"" : ""{0}"" }}" _
          , operator_)
        Dim ret As Object = SendPatchRequest(query, json2send)
        Return ret
    End Function

    ''' <summary>
    '''  Edit the mileage on the current Jobcard and Vehicle
    ''' </summary>
    Public Function EditMileageData(task As CoWoTask, mileage As Long) As Boolean
        If (task Is Nothing) Then
            m_errMsg = "EditMileageData: task is nothing"
            Return False
        End If
        If (task.jobcard Is Nothing) Then
            m_errMsg = "EditMileageData: task.jobcard is nothing"
            Return False
        End If
        If (task.jobcard.id Is Nothing) Then
            m_errMsg = "EditMileageData: taskjobcard.id is nothing"
            Return False
        End If
        'PATCH  /jobcards/{jobcard_id}
        Dim query As String = "jobcards/" + task.jobcard.id


        ' The Long is formatted inside quotes, so it travels as a JSON string. For example, 12345
        ' becomes "mileage" : "12345".
        Dim json2send As String = "{" _
            + String.Format(" ""mileage"" : ""{0}"" ", mileage) _
       + " }"

        Dim ret As Boolean = SendPatchRequest(query, json2send)
        Return ret
    End Function

    ''' <summary>
    ''' Pattern shared by every getter: check the base URL, issue the request with timeout and Basic
    ''' header, read the whole body into m_json, and return True. Callers then deserialise m_json
    ''' themselves.
    ''' </summary>
    Private Function SendGetRequest(cmd As String) As Boolean
        ' An empty base URL comes from the constructor or Set_Server_Settings when server, port or
        ' protocol were missing.
        If (m_baseUrl = "") Then
            m_errMsg = "CoWo settings not valid"
            Return False
        End If

        ' WebRequest.Create dispatches on the URL scheme, so an https address goes through the
        ' request creator the constructor registered.
        Dim req As WebRequest = System.Net.WebRequest.Create(m_baseUrl + cmd)
        '----- will be passed to the StreamReader
        Dim dataStream As Stream
        req.Method = "GET"
        req.Timeout = m_timeout
        ' The header is added by hand on every request, so credentials are sent up front without
        ' waiting for an authentication challenge.
        req.Headers.Add("Authorization", "Basic " + m_authInfo)

        Try
            Dim resp As WebResponse = req.GetResponse()
            dataStream = resp.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            ' A body consisting solely of "0" is treated as a rejected login. Only this GET path
            ' also shows a modal message box, which blocks until the user dismisses it.
            If responseFromServer = "0" Then
                MsgBox("Login Failed")
                m_errMsg = "Login failed [" + req.RequestUri.AbsoluteUri + "]"
                reader.Close()
                dataStream.Close()
                resp.Close()            '--- Close the response.
                Return False
            Else
                ' m_json changes only on success, so after a failure it still holds the previous
                ' response.
                m_json = responseFromServer
            End If
            reader.Close()
            dataStream.Close()
            resp.Close()            '--- Close the response.
        Catch ex As WebException
            m_errMsg = "ERR: " + ex.Message
            Return False
        Catch ex As Exception
            m_isConnected = False
            m_errMsg = "Err: " + ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same flow as SendGetRequest plus a JSON body; the response body also replaces m_json.
    ''' </summary>
    Private Function SendPostRequest(cmd As String, dataBody As String) As Boolean
        If (m_baseUrl = "") Then
            m_errMsg = "CoWo settings not valid"
            Return False
        End If
        Dim req As WebRequest = System.Net.WebRequest.Create(m_baseUrl + cmd)
        '----- will be passed to the StreamReader
        Dim dataStream As Stream
        req.Method = "POST"
        req.Timeout = m_timeout
        req.ContentType = "application/json"
        req.Headers.Add("Authorization", "Basic " + m_authInfo)
        '----- Encode the parameters as form data:
        Dim encoding As New UTF8Encoding()
        ' ContentLength must be the UTF-8 byte count, not the character count. For example, "é" is
        ' one character but two bytes.
        Dim body As [Byte]() = encoding.GetBytes(dataBody.ToCharArray())
        req.ContentLength = body.Length

        ' Get The Data Stream To Write To

        Try
            dataStream = req.GetRequestStream()
            dataStream.Write(body, 0, body.Length)
            dataStream.Close()
        Catch ex As WebException
            m_errMsg = "SendPostRequest() dataStream: " + ex.Message
        Catch ex As Exception
            m_errMsg = "SendPostRequest() dataStream: " + ex.Message
            Return False
        End Try
        Try
            Dim resp As WebResponse = req.GetResponse()
            dataStream = resp.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            If responseFromServer = "0" Then
                m_errMsg = "Login failed [" + req.RequestUri.AbsoluteUri + "]"
                reader.Close()
                dataStream.Close()
                resp.Close()            '--- Close the response.
                Return False
            End If
            m_json = responseFromServer

            reader.Close()
            dataStream.Close()
            resp.Close()            '--- Close the response.
        Catch ex As WebException
            m_errMsg = ex.Message
            ' Failures are also written to the trace output with the HTTP verb, in addition to
            ' m_errMsg.
            Trace.WriteLine(req.Method + " WebException: " + ex.Message)
            Return False
        Catch ex As Exception
            m_isConnected = False
            m_errMsg = "Error: " + ex.Message
            Trace.WriteLine(req.Method + " Exception: " + ex.Message)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Sends no body and never reads the response body, so m_json keeps the last payload from
    ''' another verb.
    ''' </summary>
    Private Function SendDeleteRequest(cmd As String) As Boolean
        If (m_baseUrl = "") Then
            m_errMsg = "CoWo settings not valid"
            Return False
        End If
        Dim req As WebRequest = System.Net.WebRequest.Create(m_baseUrl + cmd)
        req.Method = "DELETE"
        req.Timeout = m_timeout
        req.Headers.Add("Authorization", "Basic " + m_authInfo)
        Try
            Dim resp As WebResponse = req.GetResponse()
            Console.WriteLine("DELETE: status = " + resp.ToString())
            resp.Close()            '--- Close the response.
        Catch ex As WebException
            ' The failing URL is appended so the message identifies which delete failed.
            m_errMsg = ex.Message + " [" + req.RequestUri.AbsoluteUri + "]"
            Return False
        Catch ex As Exception
            m_errMsg = "Error: " + ex.Message
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same flow as SendPostRequest with the PUT verb; every failure is also traced.
    ''' </summary>
    Private Function SendPutRequest(cmd As String, dataBody As String) As Boolean
        If (m_baseUrl = "") Then
            m_errMsg = "CoWo settings not valid"
            Return False
        End If
        Dim req As WebRequest = System.Net.WebRequest.Create(m_baseUrl + cmd)
        '----- will be passed to the StreamReader
        Dim dataStream As Stream
        req.Method = "PUT"
        req.Timeout = m_timeout
        req.ContentType = "application/json"
        req.Headers.Add("Authorization", "Basic " + m_authInfo)
        '----- Encode the parameters as form data:
        Dim encoding As New UTF8Encoding()
        Dim body As [Byte]() = encoding.GetBytes(dataBody.ToCharArray())
        req.ContentLength = body.Length
        '----- Get The Data Stream To Write To
        Try
            dataStream = req.GetRequestStream()
            dataStream.Write(body, 0, body.Length)
            dataStream.Close()
        Catch ex As WebException
            ' Like the POST variant, a write failure falls through to GetResponse instead of
            ' returning.
            m_errMsg = "SendPutRequest() dataStream: " + ex.Message
            Trace.WriteLine(m_errMsg)
        Catch ex As Exception
            m_errMsg = "SendPutRequest() dataStream: " + ex.Message
            Trace.WriteLine(m_errMsg)
            Return False
        End Try
        Dim resp As WebResponse
        Try
            resp = req.GetResponse()
            dataStream = resp.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()

            If responseFromServer = "0" Then
                m_errMsg = "Login failed [" + req.RequestUri.AbsoluteUri + "]"
                reader.Close()
                dataStream.Close()
                resp.Close()            '--- Close the response.
                Return False
            End If
            m_json = responseFromServer
            reader.Close()
            dataStream.Close()
            resp.Close()            '--- Close the response.
        Catch ex As WebException
            m_errMsg = ex.Message + " [" + req.RequestUri.AbsoluteUri + "]"
            Trace.WriteLine("PUT WebException: " + ex.Message)
            Return False
        Catch ex As Exception
            m_errMsg = "Error: " + ex.Message
            Trace.WriteLine("PUT Exception: " + ex.Message)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Same flow as SendPostRequest, but the body is labelled as a JSON merge patch. The Edit*
    ''' methods build bodies that list only the fields they intend to change.
    ''' </summary>
    Private Function SendPatchRequest(cmd As String, dataBody As String) As Boolean
        If (m_baseUrl = "") Then
            m_errMsg = "CoWo settings not valid"
            Return False
        End If

        Dim req As WebRequest = System.Net.WebRequest.Create(m_baseUrl + cmd)
        '----- will be passed to the StreamReader
        Dim dataStream As Stream
        req.Method = "PATCH"
        req.Timeout = m_timeout
        ' The merge-patch media type is what distinguishes this from a plain JSON POST or PUT
        ' body.
        req.ContentType = "application/merge-patch+json"
        req.Headers.Add("Authorization", "Basic " + m_authInfo)
        '----- Encode the parameters as form data:
        Dim encoding As New UTF8Encoding()
        Dim body As [Byte]() = encoding.GetBytes(dataBody.ToCharArray())
        req.ContentLength = body.Length
        '----- Get The Data Stream To Write To
        Try
            dataStream = req.GetRequestStream()
            dataStream.Write(body, 0, body.Length)
            dataStream.Close()
        Catch ex As WebException
            ' As in POST and PUT, a write WebException does not stop the attempt to read a
            ' response.
            m_errMsg = "SendPatchRequest() dataStream: " + ex.Message
        Catch ex As Exception
            m_errMsg = "SendPatchRequest() dataStream: " + ex.Message
            Return False
        End Try
        Try
            Dim resp As WebResponse = req.GetResponse()
            dataStream = resp.GetResponseStream()
            Dim reader As StreamReader = New StreamReader(dataStream)
            Dim responseFromServer As String = reader.ReadToEnd()
            If responseFromServer = "0" Then
                m_errMsg = "Login failed [" + req.RequestUri.AbsoluteUri + "]"
                reader.Close()
                dataStream.Close()
                resp.Close()            '--- Close the response.
                Return False
            End If
            m_json = responseFromServer


            reader.Close()
            dataStream.Close()
            resp.Close()            '--- Close the response.
        Catch ex As WebException
            m_errMsg = ex.Message + " [" + req.RequestUri.AbsoluteUri + "]"
            Return False
        Catch ex As Exception
            m_errMsg = "Error: " + ex.Message
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    '''  Create Task Types for the Workshop
    ''' </summary>
    Public Function RegisterTaskTypes() As Boolean
        ' Cleared first so that an early failure leaves the instance marked unregistered.
        m_isRegistered = False
        Dim query As String = "taskTypes"
        Dim json2send As String = "{" _
        + String.Format(" ""taskType"":""{0}"", ""taskInfo"":""{1}"" ", TaskTypeAc.code, TaskTypeAc.info) _
        + "}"

        Dim res As Object = SendPostRequest(query, json2send)
        ' Only this POST and the next abort the sequence. From the vacuum type on, each result is
        ' overwritten by the following call, so the return value and m_isRegistered reflect just
        ' the flush type's POST.
        If res = False Then Return False

        json2send = "{" _
        + String.Format(" ""taskType"":""{0}"", ""taskInfo"":""{1}"" ", TaskTypeCharge.code, TaskTypeCharge.info) _
        + "}"

        res = SendPostRequest(query, json2send)
        If res = False Then Return False

        json2send = "{" _
            + String.Format(" ""taskType"":""{0}"", ""taskInfo"":""{1}"" ", TaskTypeVacuum.code, TaskTypeVacuum.info) _
            + "}"
        res = SendPostRequest(query, json2send)
        json2send = "{" _
            + String.Format(" ""taskType"":""{0}"", ""taskInfo"":""{1}"" ", TaskTypeRecovery.code, TaskTypeRecovery.info) _
            + "}"
        res = SendPostRequest(query, json2send)
        json2send = "{" _
           + String.Format(" ""taskType"":""{0}"", ""taskInfo"":""{1}"" ", TaskTypeAutomatic.code, TaskTypeAutomatic.info) _
           + "}"
        res = SendPostRequest(query, json2send)
        json2send = "{" _
          + String.Format(" ""taskType"":""{0}"", ""taskInfo"":""{1}"" ", TaskTypeFlush.code, TaskTypeFlush.info) _
          + "}"
        res = SendPostRequest(query, json2send)
        m_isRegistered = res
        ' Reached whenever the first two registrations succeeded, whatever the later results.
        m_isConnected = True

        Return res
    End Function
    Public Function UnRegisterTaskTypes() As Boolean

        '-------- DELETE --------------
        Dim URL As String = "taskTypes/" + TaskTypeAc.code
        ' All six deletes are attempted even if earlier ones fail. Only the last delete's result
        ' is returned.
        Dim res As Boolean = SendDeleteRequest(URL)

        URL = "taskTypes/" + TaskTypeCharge.code
        res = SendDeleteRequest(URL)

        URL = "taskTypes/" + TaskTypeVacuum.code
        res = SendDeleteRequest(URL)

        URL = "taskTypes/" + TaskTypeRecovery.code
        res = SendDeleteRequest(URL)
        URL = "taskTypes/" + TaskTypeAutomatic.code
        res = SendDeleteRequest(URL)
        URL = "taskTypes/" + TaskTypeFlush.code
        res = SendDeleteRequest(URL)
        ' Reset regardless of how the deletes went.
        m_isRegistered = False

        Return res
    End Function
    Public Function DeleteTask(task As CoWoTask) As Boolean
        'DELETE /tasks/{task_id}
        Dim URL As String = "tasks/" + task.id
        Dim ret As Boolean = SendDeleteRequest(URL)

        Return ret
    End Function
    Public Function GetErrorMessage() As String
        ' Returns the most recent failure text, which may predate the last successful call.
        Return m_errMsg
    End Function
    ''' <summary>
    ''' Create a new CoWo server class to handle all communications with the server
    ''' </summary>
    ''' <param name="user">User login value</param>
    ''' <param name="password">User password value</param>
    Public Sub New(ByVal protocol As String, ByVal server As String, ByVal port As Integer, ByVal user As String, ByVal password As String)
        m_servername = server
        m_port = port
        m_strUser = user
        m_strPassword = password

        m_isConnected = False
        m_isRegistered = False

        If protocol = "" Or m_servername = "" Or m_port = 0 Then
            m_baseUrl = ""
        Else
            m_baseUrl = protocol + "://" + m_servername + ":" + m_port.ToString() + "/rest/"
        End If

        ' Built in two steps: the plain "user:password" text, then its UTF-8 Base64 form used in
        ' every Authorization header.
        m_authInfo = m_strUser + ":" + m_strPassword
        m_authInfo = Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes(m_authInfo))

        ' initialize the request creator
        Dim creator As New Rebex.Net.HttpRequestCreator()

        ' allow TLS 1.0, 1.1 and 1.2
        creator.Settings.SslAllowedVersions = Rebex.Net.TlsVersion.TLS10 Or Rebex.Net.TlsVersion.TLS11 Or Rebex.Net.TlsVersion.TLS12

        ' validate server certificates against the system's trusted roots
        creator.Settings.SslAcceptAllCertificates = False

        ' register the request creator with the .NET framework
        creator.Register()

    End Sub
    Public Function GetAllInformation(ByVal bNewTasks As Boolean) As List(Of CoWoInfo)
        Dim coWolist As New List(Of CoWoInfo)
        ' Restricts the server's task list to tasks whose type code equals the air-conditioning
        ' type.
        Dim jsonQuery As String = "tasks?attribute_filter=taskType:" + TaskTypeAc.code
        Dim success As Boolean = SendGetRequest(jsonQuery)


        If (success) Then
            Dim tasks As CodeBetter.Json.JsonTasks
            Try
                tasks = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonTasks)(m_json)
            Catch ex As Exception
                m_errMsg = ex.Message
                Return Nothing
            End Try

            ' Each check records in m_errMsg which part of the response was missing or empty.
            If (tasks Is Nothing) Then
                m_errMsg = "GetAllInformation() - JSON task null (?)"
                Return Nothing
            End If
            If tasks._embedded Is Nothing Then
                m_errMsg = "_embedded is empty"
                Return Nothing
            End If
            If tasks._embedded.tasks Is Nothing Then
                m_errMsg = "_embedded.tasks is nothing"
                Return Nothing
            End If
            If tasks._embedded.tasks.Length = 0 Then
                m_errMsg = "_embedded.tasks is empty"
                Return Nothing
            End If
        End If
        Return Nothing
    End Function

#Region "Operations on Jobcards"
    ''' <summary>
    '''  Create a new task from a jobcard (a.k.a. assign a job for the vehicle being operated on)
    ''' </summary>
    Public Function AddNewAcTask(jobPos As Integer, job As CoWoJobcard, tasktype As TaskType) As CoWoTask
        'POST /jobcards/{jobcard_id}/tasks
        Dim query As String = "jobcards/" + job.id + "/tasks"

        ' For jobPos 2 and code "C1" the body is { "position": 2,  "taskType": { "taskType" : "C1"
        ' } }. The position is an unquoted number, while the code is a quoted string.
        Dim json2send As String = "{" _
        + String.Format(" ""position"": {0}, ", jobPos) _
        + " ""taskType"": {" _
        + String.Format(" ""taskType"" : ""{0}"" ", tasktype.code) _
        + "} }"
        ' The created task comes back in the response body and is read from m_json.
        Dim res As Object = SendPostRequest(query, json2send)
        If res = False Then Return Nothing

        Dim taObj As CodeBetter.Json.JsonTask
        Try
            taObj = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonTask)(m_json)
        Catch ex As Exception
            m_errMsg = ex.Message
            Return Nothing
        End Try
        ' The new task holds the caller's jobcard but no action links. TaskFinish and TaskCancel
        ' fetch those through GetAssignedJobcard before use.
        Dim ta As New CoWoTask()
        ta.id = taObj.id
        ta.state = taObj.state
        ta.jobcard = job
        Return ta
    End Function
    ''' <summary>
    ''' Scans every page of OPEN jobcards and requests each jobcard's task list. It keeps tasks in
    ''' state NEW whose type is the air-conditioning code, enriching each through
    ''' GetAssignedJobcard. A failed page aborts with Nothing, while a failed jobcard or task list
    ''' is only skipped.
    ''' </summary>
    Public Function GetAvailableAcTask() As List(Of CoWoTask)
        Dim page As Integer = 0
        Dim pageTot As Integer = 1
        Dim tasks As New List(Of CoWoTask)
        '
        While (page < pageTot)
            Dim query As String = "jobcards?attribute_filter=state:OPEN&page=" + page.ToString()
            Dim success As Boolean = SendGetRequest(query)
            If success = False Then Return Nothing

            Dim jsont As CodeBetter.Json.JsonJobcards
            Try
                jsont = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonJobcards)(m_json)
            Catch ex As Exception
                m_errMsg = ex.Message
                Return Nothing
            End Try
            If (jsont Is Nothing) Then
                m_errMsg = "GetAvailableAcTask() - JSON jobcard list null (?)"
                Return Nothing
            End If

            If jsont._embedded IsNot Nothing Then
                For Each jc As CodeBetter.Json.JsonJobcards.Jobcard In jsont._embedded.jobcards
                    ' One extra GET per open jobcard, on top of the page request.
                    Dim query1 As String = String.Format("jobcards/{0}/tasks", jc.id)
                    success = SendGetRequest(query1)
                    If success = False Then
                        Continue For
                    End If
                    Dim taskJson As CodeBetter.Json.JsonTasks = Nothing
                    Try
                        taskJson = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonTasks)(m_json)
                    Catch ex As Exception
                        Continue For
                    End Try
                    If taskJson IsNot Nothing AndAlso taskJson._embedded IsNot Nothing Then
                        For Each hateos As CodeBetter.Json.JsonTasks.TaskInfo In taskJson._embedded.tasks
                            ' VB And evaluates both sides, so the type code is read even for tasks
                            ' that are not NEW.
                            If hateos.state = "NEW" And hateos.taskType.taskType = TaskTypeAc.code Then
                                Dim am As New CoWoTask()
                                With am
                                    .jobcard = New CoWoJobcard()
                                    With .jobcard
                                        .id = jc.id
                                        .created = EpochToDateTime(jc.created)
                                        .mileage = jc.mileage
                                        .state = jc.state
                                    End With
                                    .id = hateos.id
                                    .state = hateos.state
                                    ' This call also stores the task's finish and cancel links,
                                    ' state and user on am. The task is listed only when its
                                    ' jobcard resolves.
                                    Dim jc2 As CoWoJobcard = GetAssignedJobcard(am)
                                    If Not jc2 Is Nothing Then
                                        ' Values from the freshly fetched jobcard replace the
                                        ' list-entry id; customer and vehicle are copied onto the
                                        ' task.
                                        .jobcard.id = jc2.id
                                        .customer = jc2.customer
                                        .vehicle = jc2.vehicle
                                        tasks.Add(am)
                                    End If
                                End With
                            End If
                        Next
                    End If

                Next
            End If
            If (page = 0) Then
                ' As in GetAllOpenJobCards, the page count is taken from the first page only.
                pageTot = jsont.page.totalPages
            End If
            page += 1
        End While
        Return tasks
    End Function
 
    ''' <summary>
    '''  Set the task in state "working"
    ''' </summary>
    Public Function TaskStart(task As CoWoTask) As CoWoTask
        If (task Is Nothing) Then
            m_errMsg = "Task not defined"
            Return Nothing
        End If

        ' The transition is requested with a GET carrying action=START on the task URL, not with a
        ' PATCH.
        Dim query As String = "tasks/" + task.id + "?action=START"
        Dim success As Boolean = SendGetRequest(query)
        If success = False Then Return Nothing
        Dim jsont As CodeBetter.Json.JsonTask
        Try
            jsont = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonTask)(m_json)
        Catch ex As Exception
            m_errMsg = ex.Message
            Return Nothing
        End Try
        ' Returns a new object with the server's id and state, keeping only the caller's jobcard.
        ' Customer, vehicle and links are not copied, so callers should keep using the returned
        ' instance for state.
        Dim ta As New CoWoTask()
        ta.id = jsont.id
        ta.state = jsont.state
        ta.jobcard = task.jobcard
        Return ta
    End Function
    Public Function TaskFinish(ByRef task As CoWoTask) As Boolean
        If (task Is Nothing) Then
            m_errMsg = "Task not defined"
            Return False
        End If
        ' Run first so that task.linkToFinish reflects the server's current links; the jobcard
        ' itself only serves as a success check.
        Dim jc As CoWoJobcard = GetAssignedJobcard(task)
        If jc Is Nothing Then Return False
        If task.linkToFinish Is Nothing Then
            m_errMsg = "No link to finish the task"
            Return False
        End If
        ' The link follows the usual href convention, with the first character dropped before
        ' appending to the base URL.
        Dim query As String = task.linkToFinish.Substring(1)
        Dim success As Boolean = SendGetRequest(query)
        If success = False Then Return False
        Dim jsont As CodeBetter.Json.JsonTask
        Try
            jsont = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonTask)(m_json)
        Catch ex As Exception
            m_errMsg = ex.Message
            Return False
        End Try
        ' The ByRef task gets the state the server reports after finishing.
        task.state = jsont.state
        Return True
    End Function
    Public Function TaskCancel(ByRef task As CoWoTask) As Boolean
        If (task Is Nothing) Then
            m_errMsg = "Task not defined"
            Return False
        End If
        ' Refreshes task.linkToCancel from the server before it is followed.
        Dim jc As CoWoJobcard = GetAssignedJobcard(task)
        If jc Is Nothing Then Return False
        If task.linkToCancel Is Nothing Then
            m_errMsg = "No link to cancel the task"
            Return False
        End If
        Dim query As String = task.linkToCancel.Substring(1)
        Dim success As Boolean = SendGetRequest(query)
        If success = False Then Return False
        Dim jsont As CodeBetter.Json.JsonTask
        Try
            jsont = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.JsonTask)(m_json)
        Catch ex As Exception
            m_errMsg = ex.Message
            Return False
        End Try
        ' Updated in place, mirroring TaskFinish.
        task.state = jsont.state
        Return True
    End Function
    Public Function PostReport(strTaskId As String, strSrcFilePath As String) As Boolean
        ' VB Or evaluates both sides. A Nothing id also compares equal to "", so either check
        ' alone catches it.
        If strTaskId Is Nothing Or strTaskId = "" Then
            m_errMsg = "TaskId null or empty"
            Return False
        End If
        If strSrcFilePath Is Nothing Or strSrcFilePath = "" Then
            m_errMsg = "FilePath null or empty"
            Return False
        End If
        Dim query As String = "tasks/" + strTaskId + "/reports"

        'Read file contents to be converted in Base64 format
        Dim json2send As String
        ' Lower-cased so ".XML" and ".Pdf" are accepted. Any other extension is rejected before
        ' the file is opened.
        Dim extension As String = System.IO.Path.GetExtension(strSrcFilePath).ToLower()
        If extension.Equals(".xml") Then
            ' The document path sent is always this fixed name, regardless of the source file's
            ' name.
            Dim xmlFileName As String = "result.xml"
            json2send = "{ ""xmlDocumentPath"" : """ & xmlFileName & """, ""xmlDocument"" : """
        ElseIf extension.Equals(".pdf") Then
            Dim pdfFileName As String = "result.pdf"
            json2send = "{ ""pdfDocumentPath"" : """ & pdfFileName & """, ""pdfDocument"" : """
        Else
            m_errMsg = "File format not supported"
            Return False
        End If

        Try
            Dim fs As System.IO.FileStream
            fs = System.IO.File.OpenRead(strSrcFilePath)

            ' VB array bounds are inclusive, so the buffer holds fs.Length + 6 bytes. The unread
            ' tail stays zero, which the XML branch strips with TrimEnd.
            Dim data(CInt(fs.Length + 5)) As Byte
            fs.Read(data, 0, CInt(fs.Length))
            fs.Close()
            If extension.Equals(".xml") Then
                ' Backslashes are escaped first so the backslashes added for quotes and line
                ' breaks are not doubled. For example, a"b becomes a\"b, and CR LF becomes \r\n.
                json2send += System.Text.Encoding.UTF8.GetString(data).TrimEnd(ChrW(0)).Replace("\", "\\").Replace("""", "\""").Replace(vbCr, "\r").Replace(vbLf, "\n")
            Else
                ' PDF content is sent as Base64 text inside the JSON string.
                json2send += System.Convert.ToBase64String(data)
            End If
            ' Closes the string value and the JSON object opened by the prefix above.
            json2send = json2send & " ""}"
        Catch ex As Exception
            m_errMsg = "PostReport() - " + ex.Message
            Return False
        End Try

        ' Only the file read is guarded; transport errors are reported through SendPostRequest's
        ' message.
        Dim ret As Object = SendPostRequest(query, json2send)
        Return ret
    End Function
#End Region
#Region "Operations on Workshops"
    Public Function GetWorkshopData() As CoWoWorkshop
        Dim oquery As Object = "workshop"
        ' The query is held as an Object and converted to String when passed to SendGetRequest.
        Dim res As Boolean = SendGetRequest(oquery)
        If res = False Then Return Nothing
        Dim jsont As CodeBetter.Json.CoWo.JsonWorkshop
        Try
            jsont = CodeBetter.Json.Converter.Deserialize(Of CodeBetter.Json.CoWo.JsonWorkshop)(m_json)
        Catch ex As Exception
            m_errMsg = ex.Message
            Return Nothing
        End Try
        ' If the body deserialises to Nothing, an empty workshop is returned rather than Nothing,
        ' unlike the other getters.
        Dim jb As New CoWoWorkshop()
        If (jsont IsNot Nothing) Then
            jb.company = jsont.company
            jb.address = jsont.address
            jb.addition = jsont.addition
            jb.city = jsont.city
            jb.email = jsont.email
            jb.fax = jsont.fax
            jb.internetAdress = jsont.internetAdress
            jb.phone = jsont.phone
            jb.phoneMobile = jsont.phoneMobile
            jb.postalCode = jsont.postalCode
            jb.state = jsont.state
            jb.taxNumber = jsont.taxNumber
        End If
        Return jb
    End Function
#End Region
    ''' <summary>
    ''' Converts milliseconds since 1970-01-01. The Unspecified date is shifted by ToLocalTime as if
    ''' it were UTC, then the milliseconds are added. For example, 86400000 gives one day after the
    ''' local equivalent of that midnight.
    ''' </summary>
    Private Function EpochToDateTime(EpochValue As Long) As DateTime
        Dim epochDbl As Double = EpochValue
        Dim Date70 As New Date(1970, 1, 1, 0, 0, 0)
        Return Date70.ToLocalTime().AddMilliseconds(epochDbl)
    End Function
    Public Class MyPolicy
        Implements ICertificatePolicy
        Public Function CheckValidationResult(srvPoint As ServicePoint, cert As System.Security.Cryptography.X509Certificates.X509Certificate, request As WebRequest, certificateProblem As Integer) As Boolean Implements ICertificatePolicy.CheckValidationResult
            ' Accepts a certificate only when the reported problem code is zero.
            Return certificateProblem = 0
        End Function
    End Class

    'added  20/07/2018
    Private m_bFlagSendPatchVehicle As Boolean = False
    ''' <summary>
    ''' These flags only store values; nothing in this class reads them before sending requests.
    ''' </summary>
    Private m_bFlagSendPatchOperator As Boolean = False
    Private m_bFlagSendPatchMileage As Boolean = False

    ''' <summary>
    ''' Setting this property only records the value; it issues no request.
    ''' </summary>
    Public Property FlagSendPatchVehicle() As Boolean
        Get
            Return m_bFlagSendPatchVehicle
        End Get
        Set(ByVal value As Boolean)
            m_bFlagSendPatchVehicle = value
        End Set
    End Property
    Public Property FlagSendPatchOperator() As Boolean
        Get
            Return m_bFlagSendPatchOperator
        End Get
        Set(ByVal value As Boolean)
            m_bFlagSendPatchOperator = value
        End Set
    End Property
    Public Property FlagSendPatchMileage() As Boolean
        Get
            Return m_bFlagSendPatchMileage
        End Get
        Set(ByVal value As Boolean)
            m_bFlagSendPatchMileage = value
        End Set
    End Property

End Class
