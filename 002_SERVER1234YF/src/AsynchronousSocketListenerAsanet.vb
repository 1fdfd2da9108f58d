' Asanet TCP channel: the workshop's Asanet client gives the unit its service orders and gets their state.
'
' Port: [Ports] AsanetTcp of \Server\FEC1.cfg, default 3026 (found over UDP, UDPTestBroadcastAsanet).
' One client at a time; a new connection replaces the old one. Text lines in UTF-8, fields separated by ";".
' A client line ends with LF (a CR before it is dropped); the server's lines end with CR LF.
' Server -> client:
'   ASANETLIST_REQUEST                    the main application opened its Asanet page and wants the order list
'   ORDERSTATE;<order>/<pos>;<state>      the main application started (START) or stopped (STOP) the order;
'                                         END when the order's procedure is over and the STOP mark was removed
'   ACUNITSTATE;<order>/<pos>;START       every 5 s while the unit runs the order
'   ORDERRESULT;<order>/<pos>;<Y|N>;<n>   after END when a result file exists; the n bytes of
'                                         NANDFlash\ac\<order>_<pos>_<Y|N>_AsanetResult.xml follow the line
' Client -> server:
'   ASANETLIST;<n>   followed by n lines, each a row of 19 fields TARGA;MARCA;MODELLO;TYPE;KBA1;KBA23;KM;VIN;
'                    ORDINE;POSITION;ORDERSTATE;CUSTOMER_TITLE;FIRSTNAME;LASTNAME;ADDRESS;CITY;ZIP;TEL;DATA
'                    They are written to NANDFlash\ac\AsanetServices.txt, the main application is told
'                    (MSG_AC_EU_LOGIC 93, MSG_ASANET_SERVICES), and the reply is ASANETLIST;<n>;OK (or ;ERROR).
'   SELECT_ITEM_OK;<order>/<pos>   the client takes the order the unit started: MSG_AC_EU_LOGIC 92
'                    (MSG_ASANET_SELECT_ITEM_OK). Reply SELECT_ITEM_OK;<order>/<pos>;OK (or ;ERROR).
'   Any other line: ERROR
' While an order runs the unit keeps NANDFlash\ac\<order>_<pos>.STOP; the main application deletes it when it
' writes the order's result.
' Try it: socat - TCP:127.0.0.1:3026   then type ASANETLIST;1 and a row such as
'   AB123CD;Fiat;Panda;312;0000;000;12000;ZFA31200000123456;4711;2;New;Herr;Max;Muster;Hauptstr. 1;Berlin;10115;030123;01.02.2024
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class AsynchronousSocketListenerAsanet
    Private Shared ReadOnly PORT_TCP_ASANET As Integer = app_ReadPortSetting("AsanetTcp", 3026)
    Private Const NF_ASANET_SERVICES As String = "AsanetServices.txt"

    Public Shared listenerAsanet As Socket
    ' The connected Asanet client, if any.
    Public Shared handler As Socket
    Public Shared gstrDebugAsanet As String = ""

    ' Every 5 s: listens again if the port could not be bound, and asks the main application whether it still
    ' runs the order (MSG_ASANET_STATUS_PROGRAM); it answers ASANET_RUNNING or ASANET_NOT_RUNNING.
    Public Shared WithEvents tmrAsanet As System.Windows.Forms.Timer

    Private Shared decoder As Decoder = Encoding.UTF8.GetDecoder()
    ' Rows of the order list still to come, and those already read.
    Private Shared intRowsToRead As Integer = 0
    Private Shared lstRows As New List(Of String)

    Public Shared Sub LaunchListeningAsanet()
        If listenerAsanet IsNot Nothing Then Exit Sub
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            s.Bind(New IPEndPoint(IPAddress.Any, PORT_TCP_ASANET))
            s.Listen(1)
            listenerAsanet = s
            listenerAsanet.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), listenerAsanet)
            gstrDebugAsanet = "Asanet: waiting for a connection on " & PORT_TCP_ASANET & "..."
        Catch ex As Exception
            s.Close()
            listenerAsanet = Nothing
            gstrDebugAsanet = ex.Message
        End Try
    End Sub

    Private Shared Sub AcceptCallback(ByVal ar As IAsyncResult)
        Dim lsn As Socket = CType(ar.AsyncState, Socket)
        Dim s As Socket
        Try
            s = lsn.EndAccept(ar)
        Catch ex As Exception
            ' The listener was closed.
            Exit Sub
        End Try
        Try
            If handler IsNot Nothing Then handler.Close()
            handler = s
            decoder.Reset()
            intRowsToRead = 0
            gstrDebugAsanet = "Asanet connected: " & s.RemoteEndPoint.ToString()
            Dim state As New StateObjectSelterix
            state.workSocketSelterix = s
            s.BeginReceive(state.bufferSelterix, 0, StateObjectSelterix.BufferSizeSelterix, SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
        Catch ex As Exception
            gstrDebugAsanet = ex.Message
        End Try
        Try
            lsn.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), lsn)
        Catch ex As Exception
        End Try
    End Sub

    Private Shared Sub ReadCallback(ByVal ar As IAsyncResult)
        Dim state As StateObjectSelterix = CType(ar.AsyncState, StateObjectSelterix)
        Dim s As Socket = state.workSocketSelterix
        Dim bytesRead As Integer = 0
        Try
            bytesRead = s.EndReceive(ar)
        Catch ex As Exception
        End Try
        If bytesRead <= 0 Then
            s.Close()
            If handler Is s Then handler = Nothing
            gstrDebugAsanet = "Asanet client disconnected"
            Exit Sub
        End If

        Try
            Dim i As Integer = 0
            Do While i < bytesRead
                Dim j As Integer = Array.IndexOf(state.bufferSelterix, CByte(10), i, bytesRead - i)
                Dim intEnd As Integer = If(j < 0, bytesRead, j)
                Dim c(intEnd - i) As Char
                Dim n As Integer = decoder.GetChars(state.bufferSelterix, i, intEnd - i, c, 0)
                state.sbSelterix.Append(c, 0, n)
                If j < 0 Then Exit Do
                Dim strLine As String = state.sbSelterix.ToString().TrimEnd(ChrW(13))
                state.sbSelterix.Length = 0
                ManageLine(s, strLine)
                i = j + 1
            Loop
            s.BeginReceive(state.bufferSelterix, 0, StateObjectSelterix.BufferSizeSelterix, SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
        Catch ex As Exception
            gstrDebugAsanet = ex.Message
            s.Close()
            If handler Is s Then handler = Nothing
        End Try
    End Sub

    Private Shared Sub ManageLine(ByVal s As Socket, ByVal strLine As String)
        If intRowsToRead > 0 Then
            lstRows.Add(strLine)
            intRowsToRead -= 1
            If intRowsToRead = 0 Then WriteAsaList(s)
            Exit Sub
        End If

        Dim astr() As String = strLine.Split(";"c)
        If astr(0) = "ASANETLIST" AndAlso astr.Length > 1 AndAlso IsNumeric(astr(1)) Then
            lstRows.Clear()
            intRowsToRead = CInt(astr(1))
            If intRowsToRead <= 0 Then intRowsToRead = 0 : WriteAsaList(s)
        ElseIf astr(0) = "SELECT_ITEM_OK" AndAlso astr.Length > 1 Then
            Try
                app_SendEventToApp(MSG_ASANET_SELECT_ITEM_OK)
                Send(s, "SELECT_ITEM_OK;" & astr(1) & ";OK")
            Catch ex As Exception
                gstrDebugAsanet = ex.Message
                Send(s, "SELECT_ITEM_OK;" & astr(1) & ";ERROR")
            End Try
        ElseIf strLine <> "" Then
            Send(s, "ERROR")
        End If
    End Sub

    ' Writes the order list for the main application's Asanet page and tells it the list is there.
    Private Shared Sub WriteAsaList(ByVal s As Socket)
        Try
            If Not Directory.Exists(PATH_APPLICATION) Then Directory.CreateDirectory(PATH_APPLICATION)
            Dim wr1 As TextWriter = File.CreateText(PATH_APPLICATION & NF_ASANET_SERVICES)
            For Each strRow As String In lstRows
                wr1.WriteLine(strRow)
            Next
            wr1.Close()
            gstrDebugAsanet = "Asanet list: " & lstRows.Count & " orders"
            app_SendEventToApp(MSG_ASANET_SERVICES)
            Send(s, "ASANETLIST;" & lstRows.Count & ";OK")
        Catch ex As Exception
            gstrDebugAsanet = ex.Message
            Send(s, "ASANETLIST;" & lstRows.Count & ";ERROR")
        End Try
    End Sub

    ''' <summary>
    ''' The main application asks for the order list (ASANETLIST_REQUEST); the request goes to the client.
    ''' </summary>
    Public Shared Sub SendRequestAsaList()
        Dim s As Socket = handler
        If s Is Nothing Then
            gstrDebugAsanet = "Asanet list requested, no client"
            Exit Sub
        End If
        gstrDebugAsanet = "Asanet list requested"
        Send(s, "ASANETLIST_REQUEST")
    End Sub

    ''' <summary>
    ''' The main application still runs the order (ASANET_RUNNING).
    ''' </summary>
    Public Shared Sub SendOrderACUnitState(ByVal strOrder As String, ByVal strState As String)
        Dim s As Socket = handler
        If s Is Nothing Or strOrder = "" Then Exit Sub
        Send(s, "ACUNITSTATE;" & strOrder & ";" & strState)
    End Sub

    ''' <summary>
    ''' The main application started or stopped an order ("order;state"). A START leaves the order's STOP
    ''' mark until the main application writes the result; a STOP removes it.
    ''' </summary>
    Public Shared Sub SendOrderState(ByVal strOrder As String, ByVal strState As String)
        Dim strStopFile As String = PATH_APPLICATION & strOrder.Replace("/", "_") & ".STOP"
        Try
            If strState = "START" Then
                File.WriteAllText(strStopFile, strOrder)
            ElseIf strState = "STOP" Then
                If File.Exists(strStopFile) Then File.Delete(strStopFile)
                If strOrder = gstrOrderTest Then gstrOrderTest = ""
            End If
        Catch ex As Exception
            gstrDebugAsanet = ex.Message
        End Try
        gstrDebugAsanet = "Asanet order " & strOrder & " " & strState
        Dim s As Socket = handler
        If s IsNot Nothing Then Send(s, "ORDERSTATE;" & strOrder & ";" & strState)
    End Sub

    ''' <summary>
    ''' The main application no longer runs an Asanet order (ASANET_NOT_RUNNING). If the order's STOP mark is
    ''' still there, the procedure ended without a result: the client gets STOP. Otherwise it gets END and the
    ''' newest result file of the order.
    ''' </summary>
    Public Shared Sub ManageSTOPEvent()
        Dim strOrder As String = gstrOrderTest
        If strOrder = "" Then Exit Sub
        gstrOrderTest = ""
        Dim strFile As String = PATH_APPLICATION & strOrder.Replace("/", "_")
        Dim s As Socket = handler
        Try
            If File.Exists(strFile & ".STOP") Then
                File.Delete(strFile & ".STOP")
                gstrDebugAsanet = "Asanet order " & strOrder & " stopped"
                If s IsNot Nothing Then Send(s, "ORDERSTATE;" & strOrder & ";STOP")
                Exit Sub
            End If
            gstrDebugAsanet = "Asanet order " & strOrder & " done"
            If s Is Nothing Then Exit Sub
            Send(s, "ORDERSTATE;" & strOrder & ";END")
            Dim strFlag As String = ""
            For Each strYN As String In New String() {"Y", "N"}
                Dim strResult As String = strFile & "_" & strYN & "_AsanetResult.xml"
                If File.Exists(strResult) Then
                    If strFlag = "" OrElse File.GetLastWriteTime(strResult) > File.GetLastWriteTime(strFile & "_" & strFlag & "_AsanetResult.xml") Then strFlag = strYN
                End If
            Next
            If strFlag <> "" Then
                Dim byteXml As Byte() = File.ReadAllBytes(strFile & "_" & strFlag & "_AsanetResult.xml")
                Dim byteHead As Byte() = Encoding.UTF8.GetBytes("ORDERRESULT;" & strOrder & ";" & strFlag & ";" & byteXml.Length & vbCrLf)
                SyncLock s
                    s.Send(byteHead)
                    s.Send(byteXml)
                End SyncLock
            End If
        Catch ex As Exception
            gstrDebugAsanet = ex.Message
        End Try
    End Sub

    Private Shared Sub Send(ByVal s As Socket, ByVal strData As String)
        Dim byteData As Byte() = Encoding.UTF8.GetBytes(strData & vbCrLf)
        Try
            SyncLock s
                s.Send(byteData)
            End SyncLock
        Catch ex As Exception
            gstrDebugAsanet = ex.Message
        End Try
    End Sub

    Private Shared Sub tmrAsanet_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrAsanet.Tick
        If listenerAsanet Is Nothing Then LaunchListeningAsanet()
        If handler IsNot Nothing AndAlso gstrOrderTest <> "" Then
            Try
                app_SendEventToApp(MSG_ASANET_STATUS_PROGRAM)
            Catch ex As Exception
                gstrDebugAsanet = ex.Message
            End Try
        End If
    End Sub

End Class
