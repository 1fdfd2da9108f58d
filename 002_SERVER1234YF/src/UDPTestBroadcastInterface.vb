' Answers UDP discovery requests: a background thread blocks on port 3004, and when a datagram
' starts with the request marker it replies to the sender's host on port 3005. The reply carries a
' model token, the serial from gstrSN and the package text read from a file.
' LaunchInterfaceUdpThread starts the loop, and progress or errors show up in gstrDebug.
Imports System.Net
Imports System.Net.Sockets

Module UDPTestBroadcastInterface
    Dim strIp As String = ""
    Dim strLocalIp As String = ""
    Dim strSn As String = Nothing
    Dim textPacket As String = Nothing
    Dim textBytes As Byte() = Nothing
    Dim b As Byte() = Nothing
    Dim strDati As String = Nothing

    ''' <summary>
    ''' Receive takes this ByRef and overwrites it with the sender's endpoint, so after each receive
    ''' it holds the requester's address rather than the broadcast address.
    ''' </summary>
    Dim ep As New IPEndPoint(IPAddress.Broadcast, 3004)
    Dim ep2 As New IPEndPoint(IPAddress.Any, 3005)
    ''' <summary>
    ''' Both clients bind their ports when the module is first used, so the ports must be free at
    ''' that moment.
    ''' </summary>
    Public srvListenBroadCast As New UdpClient(3004)
    Public srvSendBroadCastInterface As New UdpClient(3005)
    Public gstrDebug As String = ""
    Public listenerInterface As Socket
    Dim thServer As Threading.Thread
    Dim thServer_old As Threading.Thread


    Private Const PORT_UDP_LISTEN_INTERFACE As Integer = 3004
    Private Const PORT_UDP_SEND_INTERFACE As Integer = 3005
    Sub LaunchInterfaceUdpThread()
        thServer = New Threading.Thread(AddressOf Test_BroadCast_Interface)
        thServer.IsBackground = True
        thServer.Start()
    End Sub
    ''' <summary>
    ''' Runs on the background thread. A handled discovery request, or an empty or unrecognised
    ''' datagram, reaches Continue Do. Any exception is reported in gstrDebug and falls through
    ''' to Exit Do and the thread ends.
    ''' </summary>
    Public Sub Test_BroadCast_Interface()
        Do
            Try
                gstrDebug = "Waiting for a UDP requests..."

                ' Blocks until a datagram arrives on port 3004.
                b = srvListenBroadCast.Receive(ep)

                If Not b.Length <= 0 Then
                    strDati = System.Text.Encoding.ASCII.GetString(b, 0, b.Length)
                Else
                    GoTo skipincomming
                End If

                If strDati.StartsWith("SPXACSTATION#UDP") Then
                    gstrDebug = "UDP question received..."
                    blnNewComunication = True
                    strSn = Nothing
                    strSn = Space(13)
                    strSn = gstrSN
                    Threading.Thread.Sleep(200)

                    ' The reply goes to the requesting host's address but always to fixed port
                    ' 3005, not to the sender's source port.
                    ep2.Address = ep.Address
                    ep2.Port = PORT_UDP_SEND_INTERFACE


                    Dim strPackage As String = ""
                    If System.IO.File.Exists("NANDFlash\ac\FullPackageVers.txt") Then
                        strPackage = app_ReadTextFile("NANDFlash\ac\FullPackageVers.txt", False)
                    End If

                    textPacket = "SPXACSTATION#UDP#AC1234#" & strSn & "#" & strPackage
                    ' If the file text contains "1X34", the model token switches, giving
                    ' "SPXACSTATION#UDP#AC1X34#" followed by the serial, "#" and the file text.
                    If System.IO.File.Exists("NANDFlash\ac\FullPackageVers.txt") AndAlso InStr(app_ReadTextFile("NANDFlash\ac\FullPackageVers.txt", False), "1X34") > 0 Then
                        textPacket = "SPXACSTATION#UDP#AC1X34#" & strSn & "#" & strPackage
                    End If
                    textBytes = System.Text.Encoding.ASCII.GetBytes(textPacket)
                    srvSendBroadCastInterface.Send(textBytes, textBytes.Length, ep2)

                    Threading.Thread.Sleep(1000)

                    gstrDebug = "UDP risposta inviata!"
                    GC.Collect()
                    GC.WaitForPendingFinalizers()
                    GC.Collect()
                    Continue Do
                End If

skipincomming:
                Continue Do
            Catch ex As Exception
                gstrDebug = "UDP error: " & ex.Message
                ' The listener is closed here before Exit Do ends the thread.
                If srvListenBroadCast IsNot Nothing Then
                    srvListenBroadCast.Close()
                End If


            End Try


            Exit Do

        Loop

    End Sub


End Module
