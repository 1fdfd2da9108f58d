' The unit the tests run on: a temporary folder that is the current directory, holding the files 001 leaves
' for the server, and a plain client for the server's channels on 127.0.0.1.
' The server's paths ("\Server\...", "NANDFlash\ac\...") are used as the server writes them: with the unit's
' file-system stand-in preloaded they land in the folder's Server\ and NANDFlash\ac\, without it they are
' file names with backslashes in the folder itself; both ways the tests read what the server wrote.

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module TestUnit
    Public Const SN As String = "AC1234TEST001"
    Public Const VERSION As String = "AC1234 2.1.0"
    ' The TCP and Asanet UDP ports the tests give the server in \Server\FEC1.cfg [Ports].
    Public Const PORT_INTERFACE_TCP As Integer = 23006
    Public Const PORT_ACSPC_TCP As Integer = 23016
    Public Const PORT_ASANET_TCP As Integer = 23026
    Public Const PORT_ASANET_UDP_LISTEN As Integer = 23024
    Public Const PORT_ASANET_UDP_SEND As Integer = 23025

    Private strRoot As String = Nothing

    Public Sub Prepare()
        If strRoot IsNot Nothing Then Exit Sub
        strRoot = Path.Combine(Path.GetTempPath(), "server-tests-" & Diagnostics.Process.GetCurrentProcess().Id)
        Directory.CreateDirectory(strRoot)
        Environment.CurrentDirectory = strRoot
        Directory.CreateDirectory("\Server\")
        Directory.CreateDirectory("NANDFlash\ac\")
        File.WriteAllLines("\Server\unitinfo.txt", New String() {SN, "2019/05/10", "HW 1.0", "AC1234 2.1"})
        File.WriteAllLines("\Server\FEC1.cfg", New String() {
            "[Type]", "AddressType = DHCP", "",
            "[Ports]",
            "InterfaceTcp = " & PORT_INTERFACE_TCP,
            "ACSPCTcp = " & PORT_ACSPC_TCP,
            "AsanetTcp = " & PORT_ASANET_TCP,
            "AsanetUdpListen = " & PORT_ASANET_UDP_LISTEN,
            "AsanetUdpSend = " & PORT_ASANET_UDP_SEND})
        File.WriteAllText("NANDFlash\ac\FullPackageVers.txt", VERSION & vbCrLf)
        ' As frmTcpCE does at start.
        app_GetInfoUnit(gstrSN, gstrHW, gstrOS, gstrAPP, False)
    End Sub

    ' The folder the paths map to when the unit's file-system stand-in is preloaded.
    Public ReadOnly Property MappedPaths As Boolean
        Get
            Return Directory.Exists(Path.Combine(strRoot, "Server"))
        End Get
    End Property

    ''' <summary>
    ''' Sends a discovery request from 127.0.0.1:sendPort to listenPort and returns the reply.
    ''' </summary>
    Public Function Discover(ByVal listenPort As Integer, ByVal sendPort As Integer) As String
        Using c As New UdpClient()
            c.Client.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReuseAddress, True)
            c.Client.Bind(New IPEndPoint(IPAddress.Loopback, sendPort))
            c.Client.ReceiveTimeout = 10000
            Dim req As Byte() = Encoding.ASCII.GetBytes("SPXACSTATION#UDP")
            c.Send(req, req.Length, New IPEndPoint(IPAddress.Loopback, listenPort))
            Dim ep As New IPEndPoint(IPAddress.Any, 0)
            Return Encoding.ASCII.GetString(c.Receive(ep))
        End Using
    End Function

    ''' <summary>
    ''' Connects to port and waits until the listener has taken this connection as its client.
    ''' </summary>
    Public Function Connect(ByVal port As Integer, ByVal serverClient As Func(Of Socket)) As TcpClient
        Dim cl As New TcpClient()
        cl.Connect(IPAddress.Loopback, port)
        cl.ReceiveTimeout = 10000
        Dim myPort As Integer = CType(cl.Client.LocalEndPoint, IPEndPoint).Port
        Dim t As DateTime = Now
        Do
            Dim s As Socket = serverClient()
            Try
                If s IsNot Nothing AndAlso CType(s.RemoteEndPoint, IPEndPoint).Port = myPort Then Return cl
            Catch ex As ObjectDisposedException
            End Try
            Threading.Thread.Sleep(20)
        Loop While (Now - t).TotalSeconds < 10
        Throw New TimeoutException("the server did not take the connection")
    End Function

    Public Sub SendLine(ByVal cl As TcpClient, ByVal strLine As String)
        Dim b As Byte() = Encoding.UTF8.GetBytes(strLine & vbLf)
        cl.GetStream().Write(b, 0, b.Length)
    End Sub

    Public Sub SendBytes(ByVal cl As TcpClient, ByVal b As Byte())
        cl.GetStream().Write(b, 0, b.Length)
    End Sub

    ''' <summary>
    ''' One line from the server, without its CR LF.
    ''' </summary>
    Public Function ReadLine(ByVal cl As TcpClient) As String
        Dim ms As New MemoryStream()
        Do
            Dim b As Integer = cl.GetStream().ReadByte()
            If b < 0 Then Throw New IOException("connection closed")
            If b = 10 Then Exit Do
            ms.WriteByte(CByte(b))
        Loop
        Return Encoding.UTF8.GetString(ms.ToArray()).TrimEnd(ChrW(13))
    End Function

    Public Function ReadBytes(ByVal cl As TcpClient, ByVal n As Integer) As Byte()
        Dim b(n - 1) As Byte
        Dim i As Integer = 0
        Do While i < n
            Dim k As Integer = cl.GetStream().Read(b, i, n - i)
            If k <= 0 Then Throw New IOException("connection closed")
            i += k
        Loop
        Return b
    End Function

    ''' <summary>
    ''' Waits up to 10 s for cond.
    ''' </summary>
    Public Function WaitFor(ByVal cond As Func(Of Boolean)) As Boolean
        Dim t As DateTime = Now
        Do Until cond()
            If (Now - t).TotalSeconds > 10 Then Return False
            Threading.Thread.Sleep(20)
        Loop
        Return True
    End Function
End Module
