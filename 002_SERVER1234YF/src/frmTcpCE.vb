' A Windows Forms window that starts the server's networking and shows its status. On load it
' works out the application name used for UDP replies. It then starts three pairs of services,
' each a UDP broadcast thread and a socket listener with a keep-alive timer. A 200 ms display
' timer polls debug strings shared with the listener classes, shows them, and clears them. Closing
' the form closes the broadcast sockets and any listener that was created.
Imports System.Net.Sockets
Imports System.Threading
Imports System.IO
Imports System.Net.NetworkInformation

Public Class frmTcpCE

    ''' <summary>
    ''' Created at the end of Form1_Load with this form passed to its constructor, after all
    ''' listeners have been launched.
    ''' </summary>
    Private fmsgWin As fmsgWindow
    ''' <summary>
    ''' Declared WithEvents so that the Handles clause on tmrDisplay_Tick attaches to the instance
    ''' created in Form1_Load.
    ''' </summary>
    Friend WithEvents tmrDisplay As System.Windows.Forms.Timer

    ''' <summary>
    ''' The three broadcast threads are Shared and Public, so they are reachable from outside any
    ''' one form instance.
    ''' </summary>
    Public Shared thServerUDPAsanet As System.Threading.Thread
    Public Shared thServerUDPInterface As System.Threading.Thread
    Public Shared thServerUDPACSPC As System.Threading.Thread

    ''' <summary>
    ''' Shuts down the three service groups in the same order they were started. Each listener is
    ''' checked for Nothing first, because its launch call in Form1_Load may not have run if an
    ''' earlier step threw.
    ''' </summary>
    Private Sub frmTcpCE_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed

        UDPTestBroadcastAsanet.srvListenBroadCast.Close()
        UDPTestBroadcastAsanet.srvSendBroadCastAsanet.Close()
        If AsynchronousSocketListenerAsanet.listenerAsanet IsNot Nothing Then
            AsynchronousSocketListenerAsanet.listenerAsanet.Close()
        End If

        UDPTestBroadcastInterface.srvListenBroadCast.Close()
        UDPTestBroadcastInterface.srvSendBroadCastInterface.Close()

        If AsynchronousSocketListener.listener IsNot Nothing Then
            AsynchronousSocketListener.listener.Close()
        End If

        UDPTestBroadcastACSPC.srvListenBroadCast.Close()
        UDPTestBroadcastACSPC.srvSendBroadCastInterface.Close()

        If ACSPCSocketListener.listener IsNot Nothing Then
            ACSPCSocketListener.listener.Close()
        End If

    End Sub

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Try

            ' Lets pending window messages be processed before the long startup sequence begins.
            Application.DoEvents()

            Me.Text = "Server 1234YF"

            lblVer.Text = "v. 1.2 (Application)"

            '---- read messagges from Main Application
            guiIdMsg_Ac_Eu_Value = ce_RegisterWindowMessage("MSG_AC_EU_VALUE")
            ' The message ids come from registered names, so the main application and this form
            ' get the same id for each name.
            guiIdMsg_Ac_Eu_Keyb = ce_RegisterWindowMessage("MSG_AC_EU_KEYB")
            guiIdMsg_Ac_Eu_Logic = ce_RegisterWindowMessage("MSG_AC_EU_LOGIC")

            app_LoadNetworkSetting()

            app_GetInfoUnit(gstrSN, gstrHW, gstrOS, gstrAPP, False)


            Dim x() As String = Nothing
            Dim stritem() As String = Nothing
            Dim intind As Integer
            Dim sdata As String

            sdata = gstrAPP
            ' The application name is taken from gstrAPP, then from the acname key of the unit's
            ' ini file, then from the first line of FullPackageVers.txt; if all are empty or "-",
            ' the result is "AC1234".
            If sdata = "" Or sdata = "-" Then

                'SERVER
                sdata = app_ReadIni("NANDFlash\ac\R1234YFapp.ini", "LAYOUT", "acname")
                If sdata = "" Or sdata = "-" Then
                    sdata = ""


                    intind = app_ReadTextFileInLines("NANDFlash\ac\FullPackageVers.txt", x)
                    If intind > 0 Then

                        If x(0) = "" Or x(0) = "-" Then

                            sdata = "AC1234"
                        Else
                            sdata = x(0)
                        End If

                    Else
                        sdata = "AC1234"
                    End If

                End If
            End If

            ' Only the first space-separated word becomes the UDP name. For example, "AC1234 Plus"
            ' gives "AC1234".
            stritem = sdata.Split(" ")
            If stritem.Length >= 1 Then
                gstrAPPUDP = stritem(0)
            Else
                gstrAPPUDP = "AC1234"
            End If
            tmrDisplay = New System.Windows.Forms.Timer
            ' The display is refreshed every 200 ms. Debug messages written between two ticks into
            ' the same shared string overwrite each other, so only the latest one is shown.
            tmrDisplay.Interval = 200
            tmrDisplay.Enabled = True

            ' Label1 and Label3 echo the raw debug strings and are made visible only when a
            ' debugger is attached.
            gblnIde = System.Diagnostics.Debugger.IsAttached

            If gblnIde = True Then
                Label1.Visible = True
                Label3.Visible = True
            End If

            ' A relative path, resolved against the process's current directory. It is created
            ' here in case it is missing, although the ini and text reads above already used it.
            Dim blnDirectoryOfConfExists As Boolean = System.IO.Directory.Exists("NANDFlash\ac\")
            If Not blnDirectoryOfConfExists Then
                System.IO.Directory.CreateDirectory("NANDFlash\ac\")
            End If

            '--------Asanet launch broadcast. Asa.net is another protocol, but we are using these ports
            ' for the internal communications server-client

            thServerUDPAsanet = New System.Threading.Thread(AddressOf UDPTestBroadcastAsanet.LaunchAsanetUdpThread)
            ' Assume that the thread runs as a background thread.
            thServerUDPAsanet.IsBackground = True
            thServerUDPAsanet.Start()    ' It hangs in the class on a listen so it can accept a message

            AsynchronousSocketListenerAsanet.LaunchListeningAsanet()
            AsynchronousSocketListenerAsanet.tmrAsanet = New System.Windows.Forms.Timer
            ' Each service gets its own timer period: 5000 ms for this one, 3000 ms for the UDP
            ' keep-alive, and 1000 ms for the Interface and ACSPC listeners.
            AsynchronousSocketListenerAsanet.tmrAsanet.Interval = 5000
            AsynchronousSocketListenerAsanet.tmrAsanet.Enabled = True
            '--------
            UDPTestBroadcastAsanet.tmrKAAsanet = New System.Windows.Forms.Timer
            UDPTestBroadcastAsanet.tmrKAAsanet.Interval = 3000
            UDPTestBroadcastAsanet.tmrKAAsanet.Enabled = True

            '--------Interface launch broadcast

            UDPTestBroadcastInterface.gstrDebug = "Waiting for a UDP requests..."
            thServerUDPInterface = New System.Threading.Thread(AddressOf UDPTestBroadcastInterface.LaunchInterfaceUdpThread)
            ' Assume that the thread runs as a background thread.
            thServerUDPInterface.IsBackground = True
            thServerUDPInterface.Start()    ' It hangs in the class on a listen so it can accept a message

            AsynchronousSocketListener.LaunchListeningInterface()
            AsynchronousSocketListener.tmrKAInterface = New System.Windows.Forms.Timer
            AsynchronousSocketListener.tmrKAInterface.Interval = 1000
            AsynchronousSocketListener.tmrKAInterface.Enabled = True
            '--------
            '--------ACSPC launch broadcast
            thServerUDPACSPC = New System.Threading.Thread(AddressOf UDPTestBroadcastACSPC.LaunchInterfaceUdpThread)
            ' Assume that the thread runs as a background thread.
            thServerUDPACSPC.IsBackground = True
            thServerUDPACSPC.Start()    ' It hangs in the class on a listen so it can accept a message

            ACSPCSocketListener.LaunchListeningInterface()
            ACSPCSocketListener.tmrKAInterface = New System.Windows.Forms.Timer
            ACSPCSocketListener.tmrKAInterface.Interval = 1000
            ACSPCSocketListener.tmrKAInterface.Enabled = True
            '-------

            'new msg window
            fmsgWin = New fmsgWindow(Me)

            Me.WindowState = System.Windows.Forms.FormWindowState.Normal

            Me.ControlBox = True
            Me.MinimizeBox = True
            Me.MaximizeBox = True

            ' The form is disabled for input and then passed to ShowWindow with command 6, after
            ' the control-box buttons have been enabled.
            EnableWindow(Me.Handle, False)
            ShowWindow(Me.Handle, 6)

        Catch ex As Exception
            ' Any exception stops the remaining startup steps. For example, if the Interface
            ' listener fails to launch, the ACSPC thread and listener are never started.
            MsgBox("General Problem" & vbLf & "Please restart AC Unit", vbInformation, "Server 1234YF")

        End Try

    End Sub

    ''' <summary>
    ''' Reads the shared debug strings and then resets each one to "", so every message is shown
    ''' only once. The Asanet and Interface-listener messages both go to ListBox1, which keeps a
    ''' running history.
    ''' </summary>
    Private Sub tmrDisplay_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrDisplay.Tick

        ' The kill flag is only reset here; nothing else on the display reacts to it.
        If AsynchronousSocketListener.gblnAppKilled Then
            AsynchronousSocketListener.gblnAppKilled = False
        End If

        If AsynchronousSocketListener.gstrDebug <> "" Then
            ListBox1.Items.Add(AsynchronousSocketListener.gstrDebug)
            lblStatus.Text = AsynchronousSocketListener.gstrDebug
            Label1.Text = AsynchronousSocketListener.gstrDebug
            AsynchronousSocketListener.gstrDebug = ""
            Application.DoEvents()

        End If

        If UDPTestBroadcastInterface.gstrDebug <> "" Then
            Label3.Text = UDPTestBroadcastInterface.gstrDebug
            UDPTestBroadcastInterface.gstrDebug = ""
            Application.DoEvents()
        End If

        If AsynchronousSocketListenerAsanet.gstrDebugAsanet <> "" Then
            ListBox1.Items.Add(AsynchronousSocketListenerAsanet.gstrDebugAsanet)
            lblStatusAsanet.Text = AsynchronousSocketListenerAsanet.gstrDebugAsanet

            AsynchronousSocketListenerAsanet.gstrDebugAsanet = ""
            Application.DoEvents()

        End If

    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click


        ' Each test button sends one numeric event code to the main application and then confirms
        ' it in a message box. The codes used are 95 through 99, one per button.
        app_SendEventToApp(96)
        MessageBox.Show("IXTEVIO: Recovery request Inviato")

    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click

        app_SendEventToApp(99)
        MessageBox.Show("IXTEVIO: Vacuum request Inviato")

    End Sub

    Private Sub Button3_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button3.Click

        app_SendEventToApp(95)
        MessageBox.Show("IXTEVIO: Automtic request Inviato")

    End Sub

    Private Sub Button4_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button4.Click

        app_SendEventToApp(97)
        MessageBox.Show("IXTEVIO: Charge request Inviato")

    End Sub

    Private Sub Button5_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button5.Click

        app_SendEventToApp(98)
        MessageBox.Show("IXTEVIO: Flushing request Inviato")

    End Sub

    ''' <summary>
    ''' The five test buttons exist only after InitializeComponent, so they are hidden afterwards.
    ''' They stay hidden unless other code shows them again.
    ''' </summary>
    Public Sub New()

        ' This call is required by the Windows Form Designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Button1.Visible = False
        Button2.Visible = False
        Button3.Visible = False
        Button4.Visible = False
        Button5.Visible = False



    End Sub

End Class
