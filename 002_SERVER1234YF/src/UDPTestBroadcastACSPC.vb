' Answers UDP discovery probes for the ACSPC channel and, after a probe, frees that channel's TCP
' connection for a new client. A background thread blocks on port 3014, and each datagram
' beginning with "SPXACSTATION#UDP" gets an ASCII reply with the model, the serial and the package
' version, sent to the sender's IP on port 3015. If ACSPCSocketListener then holds a client that
' is neither in keep-alive nor downloading, that socket is closed and listening restarts.
' StateObjectSelterix is the receive state the TCP listeners hand to their callbacks.
Imports System.Text
Imports System.IO
Imports System.Threading
Imports System.Data
Imports System.Drawing
Imports Rebex.Net

''' <summary>
''' Holds one connection's receive state: the socket, the byte buffer and the text of a line not yet
''' ended by LF. A VB array declared with upper bound 10240 (1024 * 10) has 10241 bytes, and
''' receives ask for 10240 of them.
''' </summary>
Class StateObjectSelterix
    Public workSocketSelterix As System.Net.Sockets.Socket = Nothing
    ' Size of receive buffer.
    Public Const BufferSizeSelterix As Integer = 1024 * 10
    ' Receive buffer.
    Public bufferSelterix(BufferSizeSelterix) As Byte
    ' Received data String.
    Public sbSelterix As New StringBuilder

    Public tlsSocket As TlsSocket = Nothing

End Class

Friend Class UDPTestBroadcastACSPC
    ' for listen
    Public Shared listenerInterface As System.Net.Sockets.Socket
    ''' <summary>
    ''' Probes arrive on 3014; replies go out from the socket bound to 3015 and are addressed to
    ''' port 3015.
    ''' </summary>
    Private Const PORT_UDP_LISTEN_ACSPC As Integer = 3014
    Private Const PORT_UDP_SEND_ACSPC As Integer = 3015
    Private Shared thServer As Thread
    Private Shared thServer_old As Thread

    ''' <summary>
    ''' Both UDP ports are bound when the class is first used, so a port already in use makes that
    ''' first use fail.
    ''' </summary>
    Public Shared srvListenBroadCast As New System.Net.Sockets.UdpClient(PORT_UDP_LISTEN_ACSPC)
    Public Shared srvSendBroadCastInterface As New System.Net.Sockets.UdpClient(PORT_UDP_SEND_ACSPC)

    Private Shared strIp As String = ""
    Private Shared strLocalIp As String = ""
    Private Shared strSn As String = Nothing
    Private Shared textPacket As String = Nothing
    Private Shared textBytes As Byte() = Nothing
    Private Shared b As Byte() = Nothing
    Private Shared strDati As String = Nothing

    ''' <summary>
    ''' Receive overwrites ep with the sender's endpoint, so the broadcast address is only its
    ''' starting value.
    ''' </summary>
    Private Shared ep As New System.Net.IPEndPoint(System.Net.IPAddress.Broadcast, PORT_UDP_LISTEN_ACSPC)
    Private Shared ep2 As New System.Net.IPEndPoint(System.Net.IPAddress.Any, PORT_UDP_SEND_ACSPC)

    ''' <summary>
    ''' As a background thread, the loop does not keep the process alive on exit.
    ''' </summary>
    Public Shared Sub LaunchInterfaceUdpThread()
        thServer = New Thread(AddressOf Test_BroadCast_Interface)
        thServer.IsBackground = True
        thServer.Start()
    End Sub


    ' accetta le interattivazionia primo avvio via UDP
    Public Shared Sub Test_BroadCast_Interface()

        Do While True
            Try
                b = srvListenBroadCast.Receive(ep)
                If b.Length > 0 Then
                    strDati = System.Text.Encoding.ASCII.GetString(b, 0, b.Length)
                    If strDati.StartsWith("SPXACSTATION#UDP") Then
                        blnNewComunication = True
                        strSn = Nothing
                        strSn = Strings.Space(13)
                        strSn = modApp.gstrSN
                        Thread.Sleep(200)

                        ' The reply uses the probe's source IP but always port 3015, not the
                        ' probe's source port.
                        ep2.Address = ep.Address
                        ep2.Port = PORT_UDP_SEND_ACSPC

                        Dim strVersFull As String = ""

                        If System.IO.File.Exists("NANDFlash\ac\FullPackageVers.txt") Then
                            strVersFull = app_ReadTextFile("NANDFlash\ac\FullPackageVers.txt", False)
                        End If

                        ' With serial S and version text V the reply is
                        ' "SPXACSTATION#UDP#AC1234#S#V". When the version file contains "1X34",
                        ' the model field becomes AC1X34.
                        textPacket = "SPXACSTATION#UDP#" & "AC1234#" & strSn & "#" & strVersFull
                        If System.IO.File.Exists("NANDFlash\ac\FullPackageVers.txt") AndAlso InStr(app_ReadTextFile("NANDFlash\ac\FullPackageVers.txt", False), "1X34") > 0 Then
                            textPacket = "SPXACSTATION#UDP#" & "AC1X34#" & strSn & "#" & strVersFull
                        End If
                        textBytes = System.Text.Encoding.ASCII.GetBytes(textPacket)
                        srvSendBroadCastInterface.Send(textBytes, textBytes.Length, ep2)
                        Thread.Sleep(1000)

                        System.GC.Collect()
                        System.GC.WaitForPendingFinalizers()
                        System.GC.Collect()

                        ' A client in keep-alive or in an application download is left connected.
                        ' Otherwise it is dropped and listening restarts, so the station that just
                        ' probed can connect.
                        If ACSPCSocketListener.handler IsNot Nothing AndAlso Not ACSPCSocketListener.blnKAInterface And Not ACSPCSocketListener.blnComunicationAppDownload Then

                            If ACSPCSocketListener.handler.Connected Then
                                ACSPCSocketListener.handler.Shutdown(System.Net.Sockets.SocketShutdown.Both)
                            End If
                            ACSPCSocketListener.handler.Close()
                            ACSPCSocketListener.handler = Nothing


                            ACSPCSocketListener.LaunchListeningInterface()
                        End If
                        Continue Do
                    End If

                End If
            Catch ex As Exception
                ' Any failure is only logged, and the loop goes back to Receive unless the UDP
                ' listener has been closed.
                System.Diagnostics.Debug.WriteLine("Test_BroadCast_Interface: " & ex.Message)
                ' A listener closed at shutdown ends the loop.
                If srvListenBroadCast.Client Is Nothing Then Exit Do
            End Try

            ' A datagram that starts with the discovery prefix reaches Continue Do above. Any other
            ' datagram, or an exception, also goes back to Receive and the thread keeps listening.
            Continue Do
        Loop
    End Sub


End Class
