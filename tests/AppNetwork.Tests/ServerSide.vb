Imports System.Runtime.InteropServices
Imports R1234YFapp

''' <summary>
''' The server program (002) as the station's pages meet it, played by the test beside the station (Station):
''' its window "SubClass Server 1234YF" keeps the events the station sends (ce_SendEventData, WM_COPYDATA) and
''' answers some of them as the server does for its clients (Answer), with the server's MSG_AC_EU_LOGIC
''' messages (HWND_BROADCAST, as 002's app_SendEventToApp). Made on the station's thread, whose message loop
''' serves it; Start only forgets the events and answers of an earlier test.
''' </summary>
Friend Class ServerSide
    Inherits Microsoft.WindowsCE.Forms.MessageWindow

    <DllImport("coredll")> Private Shared Function PostMessage(ByVal hwnd As IntPtr, ByVal msg As Integer, ByVal wp As IntPtr, ByVal lp As IntPtr) As IntPtr
    End Function

    Private Const WM_COPYDATA As Integer = 74
    Private Shared ReadOnly events As New List(Of String)
    Private Shared ReadOnly answers As New Dictionary(Of String, Action)
    Private Shared window As ServerSide

    Public Shared Sub Start()
        events.Clear()
        answers.Clear()
        If window Is Nothing Then
            window = New ServerSide()
            window.Text = "SubClass Server 1234YF"
        End If
    End Sub

    ''' <summary>What the server does when the station sends this event.</summary>
    Public Shared Sub Answer(ByVal ev As String, ByVal action As Action)
        answers(ev) = action
    End Sub

    ''' <summary>The server program's MSG_AC_EU_LOGIC with this WParam, to every window.</summary>
    Public Shared Sub PostLogic(ByVal wparam As Integer)
        PostMessage(New IntPtr(&HFFFF), guiIdMsg_Ac_Eu_Logic, New IntPtr(wparam), IntPtr.Zero)
    End Sub

    ''' <summary>Whether the station sent this event to the server (waiting up to 10 s).</summary>
    Public Shared Function Received(ByVal ev As String) As Boolean
        Return Station.Wait(Function() events.Contains(ev), 10)
    End Function

    Protected Overrides Sub WndProc(ByRef m As Microsoft.WindowsCE.Forms.Message)
        If m.Msg = WM_COPYDATA Then
            ' COPYDATASTRUCT {dwData, cbData, lpData}: UTF-16 text with its NUL.
            Dim text As String = Marshal.PtrToStringUni(Marshal.ReadIntPtr(m.LParam, 8))
            events.Add(text)
            If answers.ContainsKey(text) Then answers(text)()
        End If
    End Sub
End Class
