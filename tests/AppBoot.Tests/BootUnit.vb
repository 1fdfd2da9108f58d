Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports R1234YFapp

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The station application started on a unit as unit.sh starts it: the unit's files as 001 ships them
''' (001_R1234YFapp/unit), changed by the test, and the program's own Sub main on a thread of its own (its UI
''' thread). The program lies where the unit has it: this project's output folder is the unit's
''' NANDFlash\ac (AppBoot.Tests.vbproj), so the unit's root is two folders up. Keys go to the main form as
''' the keypad sends them; the test reads the program's state.
''' </summary>
Friend Class BootUnit
    Implements IDisposable

    Public ReadOnly Root As String
    Private ReadOnly mainDone As New ManualResetEvent(False)
    ' Mono's own (internal) PostMessage: a message into the queue of the thread that made the window.
    Private Shared ReadOnly MsgType As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.Msg")
    Private Shared ReadOnly PostMessage As MethodInfo = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethod("PostMessage", BindingFlags.NonPublic Or BindingFlags.Static, Nothing, {GetType(IntPtr), MsgType, GetType(IntPtr), GetType(IntPtr)}, Nothing)

    Public Sub New(Optional ByVal prepare As Action(Of BootUnit) = Nothing)
        ' The program's folder as the program reads it (modCe ce_AppAttributi: its CodeBase).
        Dim app As String = Path.GetDirectoryName(New Uri(GetType(frmMain).Assembly.CodeBase).LocalPath)
        Root = Path.GetFullPath(Path.Combine(app, "..", ".."))
        ' What an earlier run left goes; the build stays.
        For Each f In Directory.GetFiles(app)
            If Array.IndexOf({".dll", ".exe", ".pdb", ".json", ".config", ".xml"}, Path.GetExtension(f).ToLower) < 0 Then File.Delete(f)
        Next
        For Each d In {"SDMemory", "USBDisk", "Server", "Windows", ".ce"}
            If Directory.Exists(Host(d)) Then Directory.Delete(Host(d), True)
            Directory.CreateDirectory(Host(d))
        Next
        For Each f In Directory.GetFiles(Root)
            File.Delete(f)
        Next
        Dim shipped As String = app
        Do Until Directory.Exists(Path.Combine(shipped, "001_R1234YFapp", "unit"))
            shipped = Path.GetDirectoryName(shipped)
        Loop
        shipped = Path.Combine(shipped, "001_R1234YFapp", "unit")
        For Each f In Directory.GetFiles(shipped, "*", SearchOption.AllDirectories)
            Dim target As String = Host(f.Substring(shipped.Length + 1))
            Directory.CreateDirectory(Path.GetDirectoryName(target))
            File.Copy(f, target, True)
        Next
        ' The board's readings; its start-up test and install check last a second here.
        File.WriteAllText(Host("sensors.txt"), "tank_weight=10" & vbLf & "oil_in=250" & vbLf & "dye=150" & vbLf & "oil_out=50" & vbLf &
                          "tank_pressure=6" & vbLf & "ambient_temperature=22" & vbLf & "tank_temperature=22" & vbLf &
                          "startup_test_seconds=1" & vbLf & "install_seconds=1" & vbLf)
        Environment.SetEnvironmentVariable("UNIT_ROOT", Root)
        Environment.CurrentDirectory = Root
        If prepare IsNot Nothing Then prepare(Me)
        ' A fresh process has no main form yet: what the waits read is this program's once its form is made.
        fMain = Nothing
        Dim t As New Thread(Sub()
                                ' Application.Run(fMain) ends once fMain is closed, as on the unit, also when the program closes it
                                ' inside Application.DoEvents (a key or a tap taken while wStby_Automa pumps). Mono's DoEvents takes
                                ' the WM_QUIT (&H12) that Close posts and drops it, and Application.ExitThread's cannot come through
                                ' the closed form: it goes to a window of this thread once the loop idles with fMain gone.
                                Dim loopWindow As New Control()
                                loopWindow.CreateControl()
                                Dim quitOnceClosed As EventHandler = Sub(sender, e)
                                                                         If fMain IsNot Nothing AndAlso fMain.IsDisposed Then PostMessage.Invoke(Nothing, {loopWindow.Handle, [Enum].ToObject(MsgType, &H12), IntPtr.Zero, IntPtr.Zero})
                                                                     End Sub
                                AddHandler Application.Idle, quitOnceClosed
                                Try
                                    modMain.main()
                                Finally
                                    RemoveHandler Application.Idle, quitOnceClosed
                                    mainDone.Set()
                                End Try
                            End Sub)
        t.SetApartmentState(ApartmentState.STA)
        t.IsBackground = True
        t.Start()
    End Sub

    ''' <summary>A file of the unit by its path on this machine, relative to the root.</summary>
    Public Function Host(ByVal relative As String) As String
        Return Path.Combine(Root, relative)
    End Function

    ''' <summary>Sets key = value in a "key=value" or "key = value" file of the unit.</summary>
    Public Sub SetKey(ByVal relative As String, ByVal key As String, ByVal value As String)
        Dim lines As New List(Of String)(File.ReadAllLines(Host(relative)))
        Dim i As Integer = lines.FindIndex(Function(l) l.Split("="c)(0).Trim() = key)
        If i < 0 Then lines.Add(key & "=" & value) Else lines(i) = lines(i).Split("="c)(0) & "=" & If(lines(i).Contains(" = "), " ", "") & value
        File.WriteAllLines(Host(relative), lines)
    End Sub

    ''' <summary>Waits up to the given seconds for the program (once its main form is made) to reach a state.</summary>
    Public Function WaitFor(ByVal reached As Func(Of Boolean), Optional ByVal seconds As Integer = 60) As Boolean
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do Until fMain IsNot Nothing AndAlso reached()
            If sw.Elapsed.TotalSeconds > seconds OrElse mainDone.WaitOne(0) Then Return fMain IsNot Nothing AndAlso reached()
            Thread.Sleep(100)
        Loop
        Return True
    End Function

    ''' <summary>Standby waits for the operator (its procedure runs, the splash is gone).</summary>
    Public Function InStandby() As Boolean
        Return WaitFor(Function() gPag = PAG.STBY AndAlso wMain.intStsMain = wMain.STSMAIN.INPUT AndAlso Not gblnOkSplash)
    End Function

    ''' <summary>A key of the keypad, pressed and released on the main form.</summary>
    Public Sub Press(ByVal key As Keys)
        ' As a person does: once the page has settled (a page takes no keys while it lays itself out).
        Thread.Sleep(1000)
        ' Ctrl+key as a keyboard sends it: Ctrl goes down first and stays down over the key.
        Dim ctrl As Boolean = (key And Keys.Control) = Keys.Control
        fMain.BeginInvoke(New MethodInvoker(Sub()
                                                Dim onKey = Sub(name As String, k As Keys) GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fMain, {New KeyEventArgs(k)})
                                                If ctrl Then onKey("OnKeyDown", Keys.ControlKey Or Keys.Control)
                                                onKey("OnKeyDown", key)
                                                onKey("OnKeyUp", key)
                                                If ctrl Then onKey("OnKeyUp", Keys.ControlKey)
                                            End Sub))
    End Sub

    ''' <summary>Runs code on the program's UI thread.</summary>
    Public Function UI(Of T)(ByVal f As Func(Of T)) As T
        Return CType(fMain.Invoke(f), T)
    End Function

    ''' <summary>The texts of the message box the program shows (read as they stand, not on the UI thread).</summary>
    Public Function MsgBoxText() As String
        Return fMain.lblMsgBox.Text & vbLf & fMain.lblMsgBox0.Text
    End Function

    ''' <summary>Answers the dialog the program shows (MessageBox.Show) with one of its buttons, as a person does.</summary>
    Public Function Answer(ByVal result As DialogResult) As Boolean
        Dim box As Form = Nothing
        If Not WaitFor(Function()
                           box = UI(Function() Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(f) f.Modal))
                           Return box IsNot Nothing
                       End Function, 20) Then Return False
        Thread.Sleep(300)
        fMain.BeginInvoke(New MethodInvoker(Sub()
                                                For Each c As Control In box.Controls
                                                    If TypeOf c Is Button AndAlso (CType(c, Button).DialogResult = result OrElse c.Text = result.ToString) Then
                                                        CType(c, Button).PerformClick()
                                                        Return
                                                    End If
                                                Next
                                            End Sub))
        Return WaitFor(Function() box.IsDisposed OrElse Not box.Visible, 20)
    End Function

    ''' <summary>A tap on the logo (the debug exit: "Uscita", OK closes the program).</summary>
    Public Sub TapLogo()
        fMain.BeginInvoke(New MethodInvoker(Sub() GetType(Control).GetMethod("OnMouseDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fMain.picLogo, {New MouseEventArgs(MouseButtons.Left, 1, 10, 10, 0)})))
    End Sub

    Public Function Ended(Optional ByVal seconds As Integer = 30) As Boolean
        Return mainDone.WaitOne(seconds * 1000)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Dim answered As Boolean
        ' As a person ends it: the debug exit, confirmed.
        If Not mainDone.WaitOne(0) AndAlso fMain IsNot Nothing AndAlso Not fMain.IsDisposed Then
            TapLogo()
            answered = Answer(DialogResult.OK)
        End If
        Dim ended As Boolean = mainDone.WaitOne(20000)
        ' A tap the page let pass (it was busy) is tried once more, as a person would.
        If Not ended AndAlso answered AndAlso fMain IsNot Nothing AndAlso Not fMain.IsDisposed Then
            TapLogo()
            answered = Answer(DialogResult.OK)
            ended = mainDone.WaitOne(20000)
        End If
        ' One that would not end is closed all the same, so the next test's program runs alone (S07 tests the exit).
        If Not ended AndAlso fMain IsNot Nothing AndAlso Not fMain.IsDisposed Then fMain.BeginInvoke(New MethodInvoker(AddressOf fMain.Close)) : mainDone.WaitOne(10000)
        Environment.CurrentDirectory = Path.GetTempPath()
        ' The test process goes on after the program (on the unit the process ends with it): its message
        ' window goes, and the next program's message windows get their own thread (the stand-in hands
        ' messages to the thread of the first message window of the process).
        If fMain IsNot Nothing Then
            Dim msgWin As Object = GetType(frmMain).GetField("fmsgWin", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(fMain)
            If msgWin IsNot Nothing Then CType(msgWin, IDisposable).Dispose()
        End If
        GetType(Microsoft.WindowsCE.Forms.MessageWindow).GetField("invoker", BindingFlags.NonPublic Or BindingFlags.Static).SetValue(Nothing, Nothing)
    End Sub
End Class
