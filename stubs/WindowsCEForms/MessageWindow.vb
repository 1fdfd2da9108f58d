' Stand-in for Microsoft.WindowsCE.Forms (Windows CE): MessageWindow and Message, as the three
' programs call them. Messages travel between processes through the coredll stand-in
' (stubs/coredll): a background thread waits for them there and WndProc runs on the UI thread.
' Open top-level forms are registered by their Text, so FindWindow and WM_CLOSE reach them.
Imports System.Runtime.InteropServices
Imports System.Threading
Imports System.Windows.Forms

Namespace Microsoft.WindowsCE.Forms

    Public Structure Message
        Public Property HWnd As IntPtr
        Public Property Msg As Integer
        Public Property WParam As IntPtr
        Public Property LParam As IntPtr
        Public Property Result As IntPtr

        Public Shared Function Create(ByVal hWnd As IntPtr, ByVal msg As Integer, ByVal wparam As IntPtr, ByVal lparam As IntPtr) As Message
            Dim m As New Message
            m.HWnd = hWnd : m.Msg = msg : m.WParam = wparam : m.LParam = lparam
            Return m
        End Function
    End Structure

    Public Class MessageWindow
        Implements IDisposable

        Private Const WM_CLOSE As Integer = &H10
        Private Const WM_COPYDATA As Integer = 74
        Private Const HWND_BROADCAST As Integer = &HFFFF

        <DllImport("coredll")> Private Shared Function stub_RegisterWindow(ByVal title As String) As Integer
        End Function
        <DllImport("coredll")> Private Shared Function stub_SetWindowText(ByVal hwnd As Integer, ByVal title As String) As Integer
        End Function
        <DllImport("coredll")> Private Shared Sub stub_UnregisterWindow(ByVal hwnd As Integer)
        End Sub
        <DllImport("coredll")> Private Shared Function stub_WaitMessage(ByRef hwnd As Integer, ByRef msg As Integer, ByRef wparam As Long, ByRef lparam As Long, ByRef dwData As Integer, ByVal data As Byte(), ByVal size As Integer) As Integer
        End Function

        Private Shared ReadOnly windows As New Dictionary(Of Integer, MessageWindow)
        Private Shared ReadOnly forms As New Dictionary(Of Form, Integer)
        Private Shared listener As Thread
        Private Shared invoker As Control
        Private Shared WithEvents formTimer As System.Windows.Forms.Timer

        Private hwndValue As Integer
        Private textValue As String = ""

        Public Sub New()
            SyncLock windows
                If invoker Is Nothing Then
                    invoker = New Control()
                    invoker.CreateControl()
                    Dim h = invoker.Handle
                    formTimer = New System.Windows.Forms.Timer()
                    formTimer.Interval = 250
                    formTimer.Start()
                End If
                hwndValue = stub_RegisterWindow("")
                windows(hwndValue) = Me
                If listener Is Nothing Then
                    listener = New Thread(AddressOf Listen)
                    listener.IsBackground = True
                    listener.Name = "MessageWindow"
                    listener.Start()
                End If
            End SyncLock
        End Sub

        Public ReadOnly Property Hwnd As IntPtr
            Get
                Return New IntPtr(hwndValue)
            End Get
        End Property

        Public Property Text As String
            Get
                Return textValue
            End Get
            Set(ByVal value As String)
                textValue = value
                stub_SetWindowText(hwndValue, value)
            End Set
        End Property

        Protected Overridable Sub WndProc(ByRef m As Message)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            SyncLock windows
                windows.Remove(hwndValue)
            End SyncLock
            stub_UnregisterWindow(hwndValue)
        End Sub

        ' Keeps the registry of top-level forms in step with the open forms and their titles.
        Private Shared Sub formTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles formTimer.Tick
            ' Forms enter this registry and get their new titles only on a timer tick (every 250
            ' ms), so FindWindow or WM_CLOSE can miss a form that has just opened or been renamed,
            ' unlike Windows CE, where a form's window can be found by its title as soon as it
            ' exists.
            SyncLock windows
                Dim open As New List(Of Form)
                For Each f As Form In Application.OpenForms
                    open.Add(f)
                    If Not forms.ContainsKey(f) Then forms(f) = stub_RegisterWindow(f.Text)
                    stub_SetWindowText(forms(f), f.Text)
                Next
                For Each f As Form In New List(Of Form)(forms.Keys)
                    If Not open.Contains(f) Then
                        stub_UnregisterWindow(forms(f))
                        forms.Remove(f)
                    End If
                Next
            End SyncLock
        End Sub

        Private Shared Sub Listen()
            Dim buffer(65535) As Byte
            Do
                Dim hwnd, msg, dwData As Integer
                Dim wparam, lparam As Long
                Dim n As Integer = stub_WaitMessage(hwnd, msg, wparam, lparam, dwData, buffer, buffer.Length)
                If n = -3 Then Continue Do ' none came in time: wait again
                If n < -1 Then Thread.Sleep(100) : Continue Do
                Dim data As Byte() = Nothing
                If n >= 0 Then
                    data = New Byte(n - 1) {}
                    Array.Copy(buffer, data, n)
                End If
                Dim h = hwnd, mm = msg, wp = wparam, lp = lparam, dw = dwData
                Try
                    ' Incoming messages are only queued to the UI thread with BeginInvoke, so they
                    ' reach WndProc later and never while the sender waits, unlike Windows CE,
                    ' where SendMessage blocks the sender until the window procedure has run.
                    invoker.BeginInvoke(New MethodInvoker(Sub() Dispatch(h, mm, wp, lp, dw, data)))
                Catch ex As Exception
                End Try
            Loop
        End Sub

        Private Shared Sub Dispatch(ByVal hwnd As Integer, ByVal msg As Integer, ByVal wparam As Long, ByVal lparam As Long, ByVal dwData As Integer, ByVal data As Byte())
            Dim targets As New List(Of MessageWindow)
            SyncLock windows
                If msg = WM_CLOSE Then
                    For Each kv In forms
                        If kv.Value = hwnd Then kv.Key.Close() : Exit Sub
                    Next
                End If
                If hwnd = HWND_BROADCAST Then
                    targets.AddRange(windows.Values)
                ElseIf windows.ContainsKey(hwnd) Then
                    targets.Add(windows(hwnd))
                End If
            End SyncLock
            For Each w In targets
                Dim block As IntPtr = IntPtr.Zero
                Dim lp As New IntPtr(lparam)
                If msg = WM_COPYDATA AndAlso data IsNot Nothing Then
                    ' COPYDATASTRUCT {Int32 dwData, Int32 cbData, IntPtr lpData} followed by the data.
                    Dim head As Integer = 8 + IntPtr.Size
                    block = Marshal.AllocHGlobal(head + data.Length + 2)
                    Marshal.WriteInt32(block, 0, dwData)
                    Marshal.WriteInt32(block, 4, data.Length)
                    Marshal.WriteIntPtr(block, 8, IntPtr.Add(block, head))
                    Marshal.Copy(data, 0, IntPtr.Add(block, head), data.Length)
                    Marshal.WriteInt16(block, head + data.Length, 0)
                    lp = block
                End If
                Try
                    Dim m As Message = Message.Create(New IntPtr(w.hwndValue), msg, New IntPtr(wparam), lp)
                    ' The value WndProc puts in m.Result is dropped once it returns, so no answer
                    ' reaches the sender; on Windows CE, SendMessage hands that Result back to the
                    ' caller.
                    w.WndProc(m)
                Finally
                    If block <> IntPtr.Zero Then Marshal.FreeHGlobal(block)
                End Try
            Next
        End Sub
    End Class
End Namespace
