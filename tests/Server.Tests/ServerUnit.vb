Imports System.Runtime.InteropServices
Imports System.Threading

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One unit for the whole run, as the server lives on a unit for as long as it runs: its listeners, its ports
''' and its message window stay for the process. The unit holds what the main application leaves for the
''' server (\Server\unitinfo.txt, \Server\FEC1.cfg with the test ports, FullPackageVers.txt). A thread with a
''' message loop holds the server's message window (fmsgWindow) and the window of the main application played
''' by the tests (MainAppWindow), as the two programs' UI threads do.
''' </summary>
Public Class ServerUnit
    Implements IDisposable

    Public Const SN As String = "AC1234TEST001"
    Public Const VERSION As String = "AC1234 2.1.0"
    Public Const PORT_INTERFACE_TCP As Integer = 23006
    Public Const PORT_ACSPC_TCP As Integer = 23016
    Public Const PORT_ASANET_TCP As Integer = 23026
    Public Const PORT_ASANET_UDP_LISTEN As Integer = 23024
    Public Const PORT_ASANET_UDP_SEND As Integer = 23025

    Public ReadOnly U As New Unit()
    Public AppWindow As MainAppWindow
    Private ServerWindow As fmsgWindow

    Public Sub New()
        File.WriteAllLines(U.Host("Server/unitinfo.txt"), New String() {SN, "2019/05/10", "HW 1.0", "AC1234 2.1"})
        File.WriteAllLines(U.Host("Server/FEC1.cfg"), New String() {
            "[Type]", "AddressType = DHCP", "",
            "[Ports]",
            "InterfaceTcp = " & PORT_INTERFACE_TCP,
            "ACSPCTcp = " & PORT_ACSPC_TCP,
            "AsanetTcp = " & PORT_ASANET_TCP,
            "AsanetUdpListen = " & PORT_ASANET_UDP_LISTEN,
            "AsanetUdpSend = " & PORT_ASANET_UDP_SEND})
        File.WriteAllText(U.Host("NANDFlash/ac/FullPackageVers.txt"), VERSION & vbCrLf)

        ' As frmTcpCE does at start.
        guiIdMsg_Ac_Eu_Logic = ce_RegisterWindowMessage("MSG_AC_EU_LOGIC")
        app_GetInfoUnit(gstrSN, gstrHW, gstrOS, gstrAPP, False)

        Dim ready As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 ServerWindow = New fmsgWindow(Nothing)
                                 AppWindow = New MainAppWindow()
                                 ready.Set()
                                 System.Windows.Forms.Application.Run()
                             End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ready.WaitOne()
        ' The windows take messages once their process listens; a message to itself shows when.
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do Until AppWindow.Seen(-1) OrElse sw.Elapsed.TotalSeconds > 10
            MainAppWindow.PostLogic(-1)
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        U.Dispose()
    End Sub
End Class

<CollectionDefinition("Server")>
Public Class ServerCollection
    Implements ICollectionFixture(Of ServerUnit)
End Class

''' <summary>
''' The main application (001) toward the server, through the coredll stand-in as 001 does: it sees the
''' server's MSG_AC_EU_LOGIC messages and sends its own events as WM_COPYDATA (ce_SendEventData).
''' </summary>
Public Class MainAppWindow
    Inherits Microsoft.WindowsCE.Forms.MessageWindow

    <DllImport("coredll")> Private Shared Function FindWindow(ByVal cls As IntPtr, ByVal title As String) As IntPtr
    End Function
    <DllImport("coredll")> Private Shared Function SendMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wp As IntPtr, ByRef cds As COPYDATASTRUCT) As IntPtr
    End Function
    <DllImport("coredll")> Private Shared Function PostMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr
    End Function
    <DllImport("coredll")> Private Shared Function RegisterWindowMessage(ByVal name As String) As Integer
    End Function

    Private ReadOnly logic As New List(Of Integer)

    ' LOGIC messages seen, by WParam.
    Public Function Seen(ByVal wparam As Integer) As Boolean
        SyncLock logic
            Return logic.Contains(wparam)
        End SyncLock
    End Function

    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        If m.Msg = RegisterWindowMessage("MSG_AC_EU_LOGIC") Then
            SyncLock logic
                logic.Add(m.WParam.ToInt32())
            End SyncLock
        End If
    End Sub

    Public Shared Sub PostLogic(ByVal wparam As Integer)
        PostMessage(New IntPtr(&HFFFF), RegisterWindowMessage("MSG_AC_EU_LOGIC"), New IntPtr(wparam), IntPtr.Zero)
    End Sub

    ''' <summary>
    ''' As 003 modCe.ce_SendEventData, which 001 calls: the text in UTF-16 with its NUL, as WM_COPYDATA to the
    ''' window "SubClass Server 1234YF".
    ''' </summary>
    Public Shared Sub SendEventData(ByVal str As String)
        Dim hwnd As IntPtr = FindWindow(IntPtr.Zero, "SubClass Server 1234YF")
        Assert.NotEqual(IntPtr.Zero, hwnd)
        Dim cds As New COPYDATASTRUCT
        cds.dwData = 1
        cds.cbData = (str.Length + 1) * 2
        cds.lpData = Marshal.StringToHGlobalUni(str)
        Try
            SendMessage(hwnd, WM_COPYDATA, IntPtr.Zero, cds)
        Finally
            Marshal.FreeHGlobal(cds.lpData)
        End Try
    End Sub
End Class

''' <summary>
''' A client of the server's channels on 127.0.0.1.
''' </summary>
Public Module Client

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
        Assert.True(WaitFor(Function()
                                Try
                                    Dim s As Socket = serverClient()
                                    Return s IsNot Nothing AndAlso CType(s.RemoteEndPoint, IPEndPoint).Port = myPort
                                Catch ex As ObjectDisposedException
                                    Return False
                                End Try
                            End Function), "the server did not take the connection")
        Return cl
    End Function

    Public Sub SendLine(ByVal cl As TcpClient, ByVal strLine As String)
        SendBytes(cl, Encoding.UTF8.GetBytes(strLine & vbLf))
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
    ''' Waits up to 10 s for cond (on the machine's steady clock: a test may move the unit's clock).
    ''' </summary>
    Public Function WaitFor(ByVal cond As Func(Of Boolean)) As Boolean
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do Until cond()
            If sw.Elapsed.TotalSeconds > 10 Then Return False
            Thread.Sleep(20)
        Loop
        Return True
    End Function
End Module
