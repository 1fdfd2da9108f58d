Imports System.Runtime.InteropServices
Imports System.Threading
Imports R1234YFapp

''' <summary>
''' The station application's message window (001 fmsgWindow, as frmMain holds it) on a UI thread of its own,
''' beside the window of the server program (002) played by the test: it keeps the events 001 sends to it
''' (ce_SendEventData: WM_COPYDATA to "SubClass Server 1234YF") and posts the server's MSG_AC_EU_LOGIC
''' messages (HWND_BROADCAST, as 002's app_SendEventToApp). One pair for the test run, as the programs keep
''' their windows while they run.
''' </summary>
Friend Class ServerSide
    Inherits Microsoft.WindowsCE.Forms.MessageWindow

    <DllImport("coredll")> Private Shared Function PostMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr
    End Function

    Private Const WM_COPYDATA As Integer = 74
    Private Shared ReadOnly events As New List(Of String)
    Private Shared started As ServerSide
    Private Shared station As fmsgWindow

    ''' <summary>Starts the two windows once; later calls only forget the events seen so far.</summary>
    Public Shared Sub Start()
        SyncLock events
            events.Clear()
        End SyncLock
        If started IsNot Nothing Then Exit Sub
        ' As modMain does at start.
        guiIdMsg_Ac_Eu_Value = ce_RegisterWindowMessage("MSG_AC_EU_VALUE")
        guiIdMsg_Ac_Eu_Keyb = ce_RegisterWindowMessage("MSG_AC_EU_KEYB")
        guiIdMsg_Ac_Eu_Logic = ce_RegisterWindowMessage("MSG_AC_EU_LOGIC")
        Dim ready As New ManualResetEvent(False)
        Dim ui As New Thread(Sub()
                                 started = New ServerSide()
                                 started.Text = "SubClass Server 1234YF"
                                 station = New fmsgWindow(Nothing)
                                 ready.Set()
                                 System.Windows.Forms.Application.Run()
                             End Sub)
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ready.WaitOne()
    End Sub

    ''' <summary>The server program's MSG_AC_EU_LOGIC with this WParam, to every window.</summary>
    Public Shared Sub PostLogic(ByVal wparam As Integer)
        PostMessage(New IntPtr(&HFFFF), guiIdMsg_Ac_Eu_Logic, New IntPtr(wparam), IntPtr.Zero)
    End Sub

    ''' <summary>Waits up to 10 s for the station to send this event to the server.</summary>
    Public Shared Function Received(ByVal ev As String) As Boolean
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do
            SyncLock events
                If events.Contains(ev) Then Return True
            End SyncLock
            Thread.Sleep(50)
        Loop While sw.Elapsed.TotalSeconds < 10
        Return False
    End Function

    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        If m.Msg = WM_COPYDATA Then
            ' COPYDATASTRUCT {dwData, cbData, lpData}: UTF-16 text with its NUL.
            Dim text As String = Marshal.PtrToStringUni(Marshal.ReadIntPtr(m.LParam, 8))
            SyncLock events
                events.Add(text)
            End SyncLock
        End If
    End Sub
End Class
