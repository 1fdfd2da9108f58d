' Asanet discovery channel (UDP), built like UDPTestBroadcastInterface and UDPTestBroadcastACSPC.
'
' Ports: [Ports] AsanetUdpListen (default 3024) and AsanetUdpSend (default 3025) of \Server\FEC1.cfg.
' A client sends a datagram that starts with "SPXACSTATION#UDP" to the listen port. About 200 ms later the
' server answers from its send port to the client's address on the send port:
'   SPXACSTATION#UDP#AC1234#<serial number>#<NANDFlash\ac\FullPackageVers.txt>   (AC1X34 if the version says 1X34)
' The serial number is the first line of \Server\unitinfo.txt. Then the Asanet TCP channel
' (AsynchronousSocketListenerAsanet) takes the client. Any other datagram ends the listening thread, as in the
' other two channels; tmrKAAsanet starts it again.
' Try it: socat - UDP-DATAGRAM:127.0.0.1:3024,bind=127.0.0.1:3025,reuseaddr   then type SPXACSTATION#UDP
Imports System.Threading

Friend Class UDPTestBroadcastAsanet
    Private Shared ReadOnly PORT_UDP_LISTEN_ASANET As Integer = app_ReadPortSetting("AsanetUdpListen", 3024)
    Private Shared ReadOnly PORT_UDP_SEND_ASANET As Integer = app_ReadPortSetting("AsanetUdpSend", 3025)
    Private Shared thServer As Thread

    ''' <summary>
    ''' Both clients bind their ports when the class is first used.
    ''' </summary>
    Public Shared srvListenBroadCast As New System.Net.Sockets.UdpClient(PORT_UDP_LISTEN_ASANET)
    Public Shared srvSendBroadCastAsanet As New System.Net.Sockets.UdpClient(PORT_UDP_SEND_ASANET)

    ' Every 3 s: starts the listening thread again if it has ended.
    Public Shared WithEvents tmrKAAsanet As System.Windows.Forms.Timer

    Private Shared strSn As String = Nothing
    Private Shared textPacket As String = Nothing
    Private Shared textBytes As Byte() = Nothing
    Private Shared b As Byte() = Nothing
    Private Shared strDati As String = Nothing

    Private Shared ep As New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, PORT_UDP_LISTEN_ASANET)
    Private Shared ep2 As New System.Net.IPEndPoint(System.Net.IPAddress.Any, PORT_UDP_SEND_ASANET)

    Public Shared Sub LaunchAsanetUdpThread()
        thServer = New Thread(AddressOf Test_BroadCast_Asanet)
        ' Background, so this thread does not keep the process alive.
        thServer.IsBackground = True
        thServer.Start()
    End Sub

    Public Shared Sub Test_BroadCast_Asanet()

        Do While True
            Try
                ' Blocks until a datagram arrives; ep becomes the sender's endpoint.
                b = srvListenBroadCast.Receive(ep)
                If b.Length > 0 Then
                    strDati = System.Text.Encoding.ASCII.GetString(b, 0, b.Length)
                    If strDati.StartsWith("SPXACSTATION#UDP") Then
                        AsynchronousSocketListenerAsanet.gstrDebugAsanet = "Asanet UDP question received..."
                        strSn = modApp.gstrSN
                        Thread.Sleep(200)

                        ' The reply goes to the sender's address, always on the send port.
                        ep2.Address = ep.Address
                        ep2.Port = PORT_UDP_SEND_ASANET

                        Dim strVersFull As String = ""
                        If System.IO.File.Exists("NANDFlash\ac\FullPackageVers.txt") Then
                            strVersFull = app_ReadTextFile("NANDFlash\ac\FullPackageVers.txt", False)
                        End If

                        textPacket = "SPXACSTATION#UDP#" & "AC1234#" & strSn & "#" & strVersFull
                        If InStr(strVersFull, "1X34") > 0 Then
                            textPacket = "SPXACSTATION#UDP#" & "AC1X34#" & strSn & "#" & strVersFull
                        End If
                        textBytes = System.Text.Encoding.ASCII.GetBytes(textPacket)
                        srvSendBroadCastAsanet.Send(textBytes, textBytes.Length, ep2)
                        Thread.Sleep(1000)

                        AsynchronousSocketListenerAsanet.gstrDebugAsanet = "Asanet UDP answer sent!"
                        Continue Do
                    End If

                End If
            Catch ex As Exception
                If srvListenBroadCast IsNot Nothing Then
                    srvListenBroadCast.Close()
                End If
            End Try

            ' Only a discovery request reaches Continue Do; anything else ends the thread.
            Exit Do
        Loop
    End Sub

    Private Shared Sub tmrKAAsanet_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrKAAsanet.Tick
        If thServer IsNot Nothing AndAlso thServer.IsAlive Then Exit Sub
        Try
            ' A socket closed after an error is bound again.
            If srvListenBroadCast.Client Is Nothing Then
                srvListenBroadCast = New System.Net.Sockets.UdpClient(PORT_UDP_LISTEN_ASANET)
            End If
            LaunchAsanetUdpThread()
        Catch ex As Exception
            AsynchronousSocketListenerAsanet.gstrDebugAsanet = ex.Message
        End Try
    End Sub

End Class
