Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports R1234YFapp

' The station application brought up in the test host as modMain.main brings it up (I/O library and its
' board thread, settings, language, controls, main form and its message window), on one thread of its own
' that every test runs on: the board's messages reach the pages through that thread's message loop, which
' Wait pumps. The main form is loaded but not painted, so standby is entered the way the pages return to it
' (app_StartPag to PAG.STBY) rather than through the boot checks. One station per test run, in a unit
' folder of its own with the files the unit ships (001_R1234YFapp/unit).
Friend NotInheritable Class Station

    Private Shared ReadOnly queue As New System.Collections.Concurrent.BlockingCollection(Of Action)
    Private Shared thread As Thread
    Private Shared booted As Boolean
    Private Shared bootError As Exception
    ''' <summary>Exceptions the pages threw in the message loop (they would show a dialog).</summary>
    Public Shared ReadOnly Thrown As New List(Of Exception)
    Public Shared Root As String

    ''' <summary>Runs body on the station's thread (booting the station first) and rethrows its failure.</summary>
    Public Shared Sub Run(ByVal body As Action)
        SyncLock queue
            If thread Is Nothing Then
                thread = New Thread(AddressOf Loop_)
                thread.IsBackground = True
                thread.SetApartmentState(ApartmentState.STA)
                thread.Start()
            End If
        End SyncLock
        Dim failure As Exception = Nothing
        Using finished As New ManualResetEventSlim(False)
            queue.Add(Sub()
                          Try
                              If Not booted Then Boot()
                              Environment.SetEnvironmentVariable("UNIT_ROOT", Root)
                              Environment.CurrentDirectory = Root
                              body()
                          Catch ex As Exception
                              failure = ex
                          Finally
                              finished.Set()
                          End Try
                      End Sub)
            finished.Wait()
        End Using
        If failure IsNot Nothing Then Throw New Exception(failure.Message, failure)
    End Sub

    Private Shared Sub Loop_()
        Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException)
        AddHandler Application.ThreadException, Sub(o, e) Thrown.Add(e.Exception)
        For Each a In queue.GetConsumingEnumerable()
            a()
        Next
    End Sub

    ''' <summary>A file of the unit by its path relative to the root.</summary>
    Public Shared Function Host(ByVal relative As String) As String
        Return IO.Path.Combine(Root, relative)
    End Function

    Private Shared Sub Boot()
        If bootError IsNot Nothing Then Throw bootError
        Try
            Root = IO.Path.Combine(IO.Path.GetTempPath(), "station-" & Guid.NewGuid().ToString("N"))
            For Each d In {"NANDFlash/ac", "SDMemory", "USBDisk", "Server", "Windows"}
                IO.Directory.CreateDirectory(IO.Path.Combine(Root, d))
            Next
            Dim shipped As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "unit")
            For Each f In IO.Directory.GetFiles(shipped, "*", IO.SearchOption.AllDirectories)
                Dim dest = IO.Path.Combine(Root, f.Substring(shipped.Length + 1))
                IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(dest))
                IO.File.Copy(f, dest, True)
            Next
            ' The phases last no time here; one minute of vacuum or leak test lasts 0.02 s.
            IO.File.WriteAllText(Host("sensors.txt"),
                "tank_weight=10" & vbLf & "oil_in=250" & vbLf & "oil_in2=250" & vbLf & "dye=150" & vbLf & "oil_out=50" & vbLf &
                "tank_pressure=6" & vbLf & "low_pressure=0" & vbLf & "high_pressure=0" & vbLf & "ambient_temperature=22" & vbLf &
                "vehicle_refrigerant=0.6" & vbLf & "vehicle_oil=12" & vbLf & "leak_mbar=0" & vbLf &
                "phase_seconds=0" & vbLf & "transfer_seconds=0" & vbLf & "minute_seconds=0.02" & vbLf & "airpurge_seconds=30" & vbLf)
            Environment.SetEnvironmentVariable("UNIT_ROOT", Root)
            Environment.CurrentDirectory = Root
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(o, e)
                                                                Try
                                                                    If Environment.GetEnvironmentVariable("STATION_KEEP") = "" Then IO.Directory.Delete(Root, True)
                                                                Catch
                                                                End Try
                                                            End Sub

            ' As modMain.main: I/O buffers, messages, settings, library, language, controls, main form.
            ce_AppAttributi(GetType(frmMain).Assembly, Nothing)
            Dim build As Integer = -1, version As String = ""
            gstrRelApp = app_GetProductVersion(build, version)
            If build > -1 And version <> "" Then gstrRelApp = gstrRelApp & " " & build & "." & version Else gstrRelApp = "Rel. " & modApp.App.strVersion
            modApp.App.strPath = "\NANDFlash\ac\" ' where the program lies on the unit
            io_Init()
            guiIdMsg_Ac_Eu_Value = ce_RegisterWindowMessage("MSG_AC_EU_VALUE")
            guiIdMsg_Ac_Eu_Keyb = ce_RegisterWindowMessage("MSG_AC_EU_KEYB")
            guiIdMsg_Ac_Eu_Logic = ce_RegisterWindowMessage("MSG_AC_EU_LOGIC")
            app_IniSetup()
            gstrNfIni = modApp.App.strPath & "R1234YFapp.ini"
            io_InitLibrary(0, gintVerMajor, gintVerMinor)
            gblnIoOk = True
            Dim sn(13) As Byte
            If eepromGetSerialNumber(sn) Then gstrSerialNumber = Text.Encoding.ASCII.GetString(sn, 0, 13).Replace(Chr(0), "")
            io_Readconfiguration(0)
            For i = 0 To 12
                io_SetMemoryAdcVal(gauAdc(i), i)
            Next
            For i = 0 To 10
                io_SetMemoryDatVal(gauDat(i), i)
            Next
            For i = 0 To 5
                io_SetMemoryRefrigerantValues(gauRefrigerantDataValues(i), i)
            Next
            prn_Init()
            io_SetupMainThread(0)
            app_ReadIniValues()
            ReadFlags()
            lng_Init()
            app_InitCliente()
            gPagp = PAG.init
            SetPag(PAG.init)
            app_CreateCtls()
            fMain = New frmMain()
            io_InitThreadIO(0)
            ' The form's Load (graphics, message window, standby automaton) without showing it.
            GetType(Form).GetMethod("OnLoad", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fMain, {EventArgs.Empty})
            ' The pages take keys only for controls that are Visible, which needs a visible form: the form
            ' counts as shown (Mono's Control.is_visible) without being painted, whose first paint would
            ' start the boot checks.
            GetType(Control).GetField("is_visible", BindingFlags.NonPublic Or BindingFlags.Instance).SetValue(fMain, True)
            ' The background brush, which the form's first paint makes (the wireless bars paint with it).
            gBruBack = New Drawing.SolidBrush(gColBackground)
            booted = True
        Catch ex As Exception
            bootError = ex
            Throw
        End Try
    End Sub

    ''' <summary>The unit's option flags, read from the library as modMain.main reads them.</summary>
    Public Shared Sub ReadFlags()
        Dim v As Single, r As Integer
        io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGDYE, v, r) : gblnDyeEnabled = Not (v > 0.1)
        io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGOILINJECTION, v, r) : gblnOilInEnable = Not (v > 0.1)
        io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGOILOUT, v, r) : gblnOilOutEnable = Not (v > 0.1)
        io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGOILIN2, v, r) : gblnOilIn2Enable = Not (v > 0.1)
        io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGMANUAL_MODE, v, r) : gblnManualOilDye = v > 0.1
        io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGREFRIGERANTTYPE, v, r) : gblnRefrigerantType = v > 0.1
        io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGSAEENABLE, v, r) : gblnSAE = v > 0.1
        io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGOIL_TYPE, v, r) : gblnOilType = v > 0.1
        io_GetData(TYPEDATA.SYSTEM, DATVAL.FLAGVINMODULEENABLE, v, r) : gblnVinModuleEnable = v > 0.1
    End Sub

    ''' <summary>Pumps the station's message loop until done() holds; False after the timeout.</summary>
    Public Shared Function Wait(ByVal done As Func(Of Boolean), Optional ByVal seconds As Double = 20) As Boolean
        ' By the elapsed time, not the clock: the unit's clock may move (date and time page).
        Dim watch = Diagnostics.Stopwatch.StartNew()
        Do
            Application.DoEvents()
            If done() Then Return True
            Thread.Sleep(10)
        Loop While watch.Elapsed.TotalSeconds < seconds
        Return False
    End Function

    ''' <summary>Waits for the page; fails the test with where the station stands instead.</summary>
    Public Shared Sub WaitPage(ByVal p As PAG, Optional ByVal seconds As Double = 20)
        If Not Wait(Function() gPag = p, seconds) Then
            Throw New Exception("page " & p.ToString & " not reached; on " & gPag.ToString & " (from " & gPagp.ToString & ") showing " & Shown() &
                                If(Thrown.Count > 0, vbLf & Thrown(Thrown.Count - 1).ToString, ""))
        End If
    End Sub

    ''' <summary>A key of the unit's keypad, pressed and released on the main form.</summary>
    Public Shared Sub Press(ByVal key As Keys)
        Dim a As New KeyEventArgs(key)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fMain, {a})
        GetType(Control).GetMethod("OnKeyUp", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(fMain, {a})
        Wait(Function() False, 0.3)
    End Sub

    ''' <summary>Back in standby, ready for the keys: as after a finished service.</summary>
    Public Shared Sub Standby()
        io_GoProcedure(IOPROC.IDLE, 0)
        gblnAbortUser = False
        gblnAbortProc = False
        app_StartPag(gPag, -1, PAG.STBY)
        WaitPage(PAG.STBY)
        Wait(Function() False, 1.5)
    End Sub

    ''' <summary>A key of sensors.txt (the vehicle, the tank, the phases' times).</summary>
    Public Shared Sub Sensor(ByVal key As String, ByVal value As String)
        Dim p = Host("sensors.txt")
        Dim lines As New List(Of String)(IO.File.ReadAllLines(p))
        lines.RemoveAll(Function(l) l.StartsWith(key & "="))
        lines.Add(key & "=" & value)
        IO.File.WriteAllLines(p, lines)
    End Sub

    Public Shared Function SensorValue(ByVal key As String) As Double
        For Each l In IO.File.ReadAllLines(Host("sensors.txt"))
            If l.StartsWith(key & "=") Then Return Double.Parse(l.Substring(key.Length + 1).Split("#"c)(0).Trim(), Globalization.CultureInfo.InvariantCulture)
        Next
        Return Double.NaN
    End Function

    ''' <summary>The text of the page's controls (gCtl), to find what the page shows.</summary>
    Public Shared Function Shown() As String
        Dim sb As New Text.StringBuilder
        If gCtl.Ctl IsNot Nothing Then
            For Each c In gCtl.Ctl
                If c.ctl IsNot Nothing AndAlso c.ctl.Visible Then sb.Append(c.ctl.Text).Append("|")
            Next
        End If
        Return sb.ToString
    End Function

    Public Shared Function LastReportRow() As String
        Dim p = Host("NANDFlash/ac/R1234YFreports.csv")
        If Not IO.File.Exists(p) Then Return ""
        Dim lines = IO.File.ReadAllLines(p)
        Return If(lines.Length = 0, "", lines(lines.Length - 1))
    End Function

    Public Shared Function ReportRows() As Integer
        Dim p = Host("NANDFlash/ac/R1234YFreports.csv")
        Return If(IO.File.Exists(p), IO.File.ReadAllLines(p).Length, 0)
    End Function

    Public Shared Function Printed() As String
        Dim p = Host("printer.txt")
        Return If(IO.File.Exists(p), IO.File.ReadAllText(p), "")
    End Function
End Class
