' "Interface" TCP channel: the remote job station (IXTEVIO) starts jobs on the unit and follows their status.
'
' Port: [Ports] InterfaceTcp of \Server\FEC1.cfg, default 3006 (found over UDP 3004/3005, UDPTestBroadcastInterface).
' One client at a time; a new connection replaces the old one. Text lines in UTF-8, fields separated by ";".
' A client line ends with LF (a CR before it is dropped); the server's lines end with CR LF.
' Client -> server:
'   SPXACSTATION;JOB;<kind>;<customer>;<make>;<model>;<plate>;<odometer>;<VIN>
'     kind: AUTOMATIC (or 95), RECOVERY (96), CHARGE (97), FLUSHING (98), VACUUM (99).
'     Fields [3]..[8] are written one per line to \Server\TaskIXTEVIODetails.txt, then the main application
'     gets the job as MSG_AC_EU_LOGIC with WParam = the kind's number.
'   Reply: SPXACSTATION;JOB;<number>;OK, or SPXACSTATION;JOB;<number>;ERROR when the packet is short, the
'     kind unknown (number 0) or the file or the message failed. Any other line: SPXACSTATION;ERROR
' Server -> client, whenever the main application reports the job (TODXP_MESSAGE):
'   TODXP_MESSAGE;<title>;<phase>;<result>
'     phase: PRC_START, PRC_BUSY, PRC_END, PRC_ABORT. result is empty except at PRC_END: 1 passed, 0 failed,
'     -1 not found, read from NANDFlash\ac\ResultIXTEVIO.xml (the summary of the job's step).
' Try it: socat - TCP:127.0.0.1:3006   then type SPXACSTATION;JOB;RECOVERY;Rossi;Fiat;Panda;AB123CD;12000;ZFA31200000123456
Imports System.Net
Imports System.Net.Sockets
Imports System.Text

Public Class AsynchronousSocketListener
    Private Shared ReadOnly PORT_TCP_INTERFACE As Integer = app_ReadPortSetting("InterfaceTcp", 3006)

    Public Shared listener As Socket
    ' The connected remote job station, if any.
    Public Shared handler As Socket
    Public Shared gstrDebug As String = ""
    Public Shared gblnAppKilled As Boolean = False

    ' Every second: listens again if the port could not be bound, and forgets a closed client.
    Public Shared WithEvents tmrKAInterface As System.Windows.Forms.Timer

    Private Shared decoder As Decoder = Encoding.UTF8.GetDecoder()
    ' Kind of the last job sent to the main application, and of the job it started (at PRC_START, so a job
    ' refused as busy leaves the running one's): the latter picks the result read at PRC_END.
    Private Shared intSentKind As Integer = 0
    Private Shared intJobKind As Integer = 0

    Public Shared Sub LaunchListeningInterface()
        If listener IsNot Nothing Then Exit Sub
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Try
            s.Bind(New IPEndPoint(IPAddress.Any, PORT_TCP_INTERFACE))
            s.Listen(1)
            listener = s
            listener.BeginAccept(New AsyncCallback(AddressOf AcceptCallback), listener)
            gstrDebug = "Waiting for a connection on " & PORT_TCP_INTERFACE & "..."
        Catch ex As Exception
            s.Close()
            listener = Nothing
            gstrDebug = ex.Message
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
            gstrDebug = "Connected: " & s.RemoteEndPoint.ToString()
            Dim state As New StateObjectSelterix
            state.workSocketSelterix = s
            s.BeginReceive(state.bufferSelterix, 0, StateObjectSelterix.BufferSizeSelterix, SocketFlags.None, New AsyncCallback(AddressOf ReadCallback), state)
        Catch ex As Exception
            gstrDebug = ex.Message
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
            gstrDebug = "Client disconnected"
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
            gstrDebug = ex.Message
            s.Close()
            If handler Is s Then handler = Nothing
        End Try
    End Sub

    Private Shared Sub ManageLine(ByVal s As Socket, ByVal strLine As String)
        Dim arraysplit() As String = strLine.Split(";"c)
        If arraysplit.Length < 2 OrElse arraysplit(0) <> "SPXACSTATION" OrElse arraysplit(1) <> "JOB" Then
            If strLine <> "" Then Send(s, "SPXACSTATION;ERROR")
            Exit Sub
        End If

        Dim intKind As Integer = 0
        If arraysplit.Length > 2 Then
            Select Case arraysplit(2).ToUpper()
                Case "AUTOMATIC", "95" : intKind = MSG_IXTEVIO_AUTOMATIC
                Case "RECOVERY", "96" : intKind = MSG_IXTEVIO_RECOVERY
                Case "CHARGE", "97" : intKind = MSG_IXTEVIO_CHARGE
                Case "FLUSHING", "98" : intKind = MSG_IXTEVIO_FLUSH
                Case "VACUUM", "99" : intKind = MSG_IXTEVIO_VACUUM
            End Select
        End If
        If intKind = 0 Or arraysplit.Length < 9 Then
            Send(s, "SPXACSTATION;JOB;" & intKind & ";ERROR")
            Exit Sub
        End If

        Try
            app_WriteTaskIXTEVIODetails(arraysplit)
            intSentKind = intKind
            gstrDebug = "IXTEVIO job " & intKind & ": " & arraysplit(6)
            app_SendEventToApp(intKind)
            Send(s, "SPXACSTATION;JOB;" & intKind & ";OK")
        Catch ex As Exception
            gstrDebug = ex.Message
            Send(s, "SPXACSTATION;JOB;" & intKind & ";ERROR")
        End Try
    End Sub

    ''' <summary>
    ''' Passes the main application's job status (TODXP_MESSAGE) to the connected client. At PRC_END the
    ''' result of the job's step is read from the result file.
    ''' </summary>
    Public Shared Sub SendJobStatusToIXTEVIO(ByVal strTitle As String, ByVal strPhase As String)
        Dim strResult As String = ""
        If strPhase = "PRC_START" Then intJobKind = intSentKind
        If strPhase = "PRC_END" Then
            Dim strObject As String = ""
            Select Case intJobKind
                Case MSG_IXTEVIO_AUTOMATIC, MSG_IXTEVIO_CHARGE : strObject = "CHARGE"
                Case MSG_IXTEVIO_RECOVERY : strObject = "RECOVERY"
                Case MSG_IXTEVIO_FLUSH : strObject = "FLUSHING"
                Case MSG_IXTEVIO_VACUUM : strObject = "VACUUM"
            End Select
            If strObject <> "" Then
                strResult = app_SearchXMLResult(PATH_APPLICATION & NF_IXTEVIO_XML, "OBJECT=""" & strObject & """").ToString()
            End If
        End If
        If strPhase = "PRC_END" Or strPhase = "PRC_ABORT" Then intJobKind = 0

        gstrDebug = "IXTEVIO status: " & strTitle & " " & strPhase
        Dim s As Socket = handler
        If s IsNot Nothing Then Send(s, "TODXP_MESSAGE;" & strTitle & ";" & strPhase & ";" & strResult)
    End Sub

    Private Shared Sub Send(ByVal s As Socket, ByVal strData As String)
        Dim byteData As Byte() = Encoding.UTF8.GetBytes(strData & vbCrLf)
        Try
            SyncLock s
                s.Send(byteData)
            End SyncLock
        Catch ex As Exception
            gstrDebug = ex.Message
        End Try
    End Sub

    Private Shared Sub tmrKAInterface_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrKAInterface.Tick
        If listener Is Nothing Then LaunchListeningInterface()
        Dim s As Socket = handler
        If s IsNot Nothing AndAlso Not s.Connected Then
            s.Close()
            handler = Nothing
        End If
    End Sub

End Class
