Imports System.Threading
Imports System.Windows.Forms
Imports R1234YFapp
Imports R1234YFapp.modApp
Imports R1234YFapp.modIo

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The station application (001) running in the test host as unit.sh runs it: the unit's files as shipped
''' (001_R1234YFapp/unit) in the unit under bin/unit, where this build lies in \NANDFlash\ac, the unit status
''' USER (the first run done), Sub main on a thread of its own with its message loop. The tests use it as a
''' person does: keys of the keypad (as the form gets them), text typed into the field that has the focus,
''' the sensor file of the I/O board; they read the page (gPag), the texts on the screen and the unit's files.
''' One application per test host: the tests of the collection share it and each starts from standby.
''' </summary>
Public Class Station
    Implements IDisposable

    Public ReadOnly Root As String

    Public Sub New()
        Dim appDir As String = IO.Path.GetDirectoryName(New Uri(GetType(modMain).Assembly.CodeBase).LocalPath)
        Root = IO.Path.GetFullPath(IO.Path.Combine(appDir, "..", ".."))
        Dim repo As String = IO.Path.GetFullPath(IO.Path.Combine(Root, "..", "..", "..", ".."))
        Environment.SetEnvironmentVariable("UNIT_ROOT", Root)
        Environment.CurrentDirectory = Root
        For Each f In IO.Directory.GetFiles(Root)
            IO.File.Delete(f)
        Next
        For Each d In {"SDMemory", "USBDisk", "Server", "Windows"}
            If IO.Directory.Exists(Host(d)) Then IO.Directory.Delete(Host(d), True)
            IO.Directory.CreateDirectory(Host(d))
        Next
        For Each pattern In {"*.ini", "*.fs", "*.iniupd", "*.csv"}
            For Each f In IO.Directory.GetFiles(appDir, pattern)
                IO.File.Delete(f)
            Next
        Next
        CopyTree(IO.Path.Combine(repo, "001_R1234YFapp", "unit"), Root)
        Dim ini As String = Host("NANDFlash/ac/R1234YFapp.ini")
        IO.File.WriteAllText(ini, Text.RegularExpressions.Regex.Replace(IO.File.ReadAllText(ini), "Unitstatus = \d+", "Unitstatus = " & CInt(GUNITSTATUS.USER)))

        If Environment.GetEnvironmentVariable("STATION_LOG") = "1" Then
            Dim vals As String = Host("NANDFlash/ac/R1234YF_values.ini")
            IO.File.WriteAllText(vals, IO.File.ReadAllText(vals).Replace("bSDMemoryLOGVB=0.00", "bSDMemoryLOGVB=1.00"))
        End If
        Dim ui As New Thread(Sub() modMain.main())
        ui.IsBackground = True
        ui.SetApartmentState(ApartmentState.STA)
        ui.Start()
        ' The trial reminder of a unit not yet activated: Esc (remind me later), then OK.
        WaitUntil(Function() modMain.fMain IsNot Nothing AndAlso modMain.fMain.IsHandleCreated, 90)
        ' Standby may show for a moment before the reminder; it counts once it stays.
        Dim stays As Integer = 0
        For i As Integer = 1 To 90
            Thread.Sleep(1000)
            If gPag = PAG.INITPAGE Then
                stays = 0
                If Screen().Contains("Exiting") Then Key(Keys.Enter) Else Key(Keys.Escape)
            ElseIf gPag = PAG.STBY Then
                stays += 1
                If stays >= 4 Then Exit For
            End If
        Next
        WaitPag(PAG.STBY, 30)
    End Sub

    Private Shared Sub CopyTree(ByVal src As String, ByVal dst As String)
        IO.Directory.CreateDirectory(dst)
        For Each f In IO.Directory.GetFiles(src)
            IO.File.Copy(f, IO.Path.Combine(dst, IO.Path.GetFileName(f)), True)
        Next
        For Each d In IO.Directory.GetDirectories(src)
            CopyTree(d, IO.Path.Combine(dst, IO.Path.GetFileName(d)))
        Next
    End Sub

    ''' <summary>A file of the unit by its path relative to the unit's root.</summary>
    Public Function Host(ByVal relative As String) As String
        Return IO.Path.Combine(Root, relative)
    End Function

    ''' <summary>Runs on the application's UI thread.</summary>
    Public Sub Ui(ByVal a As Action)
        modMain.fMain.Invoke(a)
    End Sub

    ''' <summary>A key of the unit's keypad, down and up, as the form receives it (KeyPreview).</summary>
    Public Sub Key(ByVal k As Keys, Optional ByVal pauseMs As Integer = 700)
        Ui(Sub()
               Dim t As Type = GetType(Control)
               Dim e As New KeyEventArgs(k)
               t.GetMethod("OnKeyDown", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(modMain.fMain, {e})
               t.GetMethod("OnKeyUp", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(modMain.fMain, {e})
           End Sub)
        Thread.Sleep(pauseMs)
    End Sub

    Public Sub Keys_(ByVal ParamArray ks() As Keys)
        For Each k In ks
            Key(k)
        Next
    End Sub

    ''' <summary>Types into the field that has the focus (its text becomes s).</summary>
    Public Sub Type(ByVal s As String)
        Ui(Sub()
               Dim c As Control = Focused(modMain.fMain)
               If c IsNot Nothing Then c.Text = s
           End Sub)
        Thread.Sleep(300)
    End Sub

    Private Shared Function Focused(ByVal parent As Control) As Control
        For Each c As Control In parent.Controls
            If c.Focused Then Return c
            Dim f As Control = Focused(c)
            If f IsNot Nothing Then Return f
        Next
        Return Nothing
    End Function

    ''' <summary>The texts shown on the screen: visible controls and the message box, one a line.</summary>
    Public Function Screen() As String
        Dim sb As New Text.StringBuilder()
        Ui(Sub() Collect(modMain.fMain, sb))
        Return sb.ToString()
    End Function

    Private Shared Sub Collect(ByVal parent As Control, ByVal sb As Text.StringBuilder)
        For Each c As Control In parent.Controls
            If Not c.Visible Then Continue For
            If c.Text <> "" Then sb.AppendLine(c.Text)
            If TypeOf c Is ListBox Then
                For Each it In CType(c, ListBox).Items
                    sb.AppendLine(it.ToString())
                Next
            End If
            Collect(c, sb)
        Next
    End Sub

    Public Sub WaitUntil(ByVal cond As Func(Of Boolean), Optional ByVal seconds As Integer = 20)
        Dim sw As Diagnostics.Stopwatch = Diagnostics.Stopwatch.StartNew()
        Do Until cond()
            If sw.Elapsed.TotalSeconds > seconds Then Throw New TimeoutException("page " & gPag.ToString() & ": " & vbLf & Screen())
            Thread.Sleep(100)
        Loop
    End Sub

    Public Sub WaitPag(ByVal p As Integer, Optional ByVal seconds As Integer = 20)
        WaitUntil(Function() gPag = p, seconds)
        Thread.Sleep(500)
    End Sub

    Public Sub WaitText(ByVal s As String, Optional ByVal seconds As Integer = 20)
        WaitUntil(Function() Screen().Contains(s), seconds)
    End Sub

    ''' <summary>Sets readings or procedure keys of the I/O board's sensor file (name=value).</summary>
    Public Sub Sensor(ByVal name As String, ByVal value As String)
        Dim p As String = Host("sensors.txt")
        Dim lines As New List(Of String)(IO.File.ReadAllLines(p))
        lines.RemoveAll(Function(l) l.Split("="c)(0).Trim().Equals(name, StringComparison.OrdinalIgnoreCase))
        lines.Add(name & "=" & value)
        IO.File.WriteAllLines(p, lines)
        Thread.Sleep(1200)
    End Sub

    ''' <summary>Back to standby: Esc until the standby page shows.</summary>
    Public Sub Home()
        For i As Integer = 1 To 12
            If gPag = PAG.STBY Then Exit For
            Key(Keys.Escape, 1000)
        Next
        WaitPag(PAG.STBY, 20)
    End Sub

    ''' <summary>From standby: Menu, the entries by their place (Down presses), OK on each.</summary>
    Public Sub Menu(ByVal ParamArray places() As Integer)
        ' Standby takes the Menu key once its start-up checks are over.
        For i As Integer = 1 To 10
            Key(Keys.F7, 1000)
            If gPag = PAG.MENUMAIN Then Exit For
        Next
        WaitPag(PAG.MENUMAIN)
        For Each n In places
            For i As Integer = 1 To n
                Key(Keys.Down, 300)
            Next
            Key(Keys.Enter)
        Next
    End Sub

    ''' <summary>Settings › Service with its password.</summary>
    Public Sub ServiceMenu()
        Home()
        Menu(0, 0)
        Type("SRV_PASS")
        Key(Keys.Enter)
        WaitPag(PAG.MENUSERVICE)
    End Sub

    ''' <summary>Service › Production with its password.</summary>
    Public Sub ProductionMenu()
        ServiceMenu()
        Key(Keys.Enter)
        Type("PRD_PASS")
        Key(Keys.Enter)
        WaitPag(PAG.MENUPRODUCTION)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub
End Class

<CollectionDefinition("Station")>
Public Class StationCollection
    Implements ICollectionFixture(Of Station)
End Class
