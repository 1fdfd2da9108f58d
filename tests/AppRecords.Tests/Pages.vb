Imports System.Drawing
Imports System.Windows.Forms
Imports R1234YFapp

' The station app's pages in a test: the unit folder gets the files the unit is shipped with
' (001_R1234YFapp/unit and the vehicle databases of the build), the app's settings, controls and main
' window are set up as modMain does at start-up, and keys reach the pages through app_OnKey, as the
' keypad's keys do.
Friend Module Pages
    Public Sub Boot(ByVal u As Unit)
        Dim repo As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../.."))
        CopyFolder(IO.Path.Combine(repo, "001_R1234YFapp/unit"), u.Root)
        For Each db In IO.Directory.GetFiles(AppDomain.CurrentDomain.BaseDirectory, "*.db")
            IO.File.Copy(db, u.Host("NANDFlash/ac/" & IO.Path.GetFileName(db)), True)
        Next
        modApp.App.strPath = "\NANDFlash\ac\"
        modApp.App.strName = "R1234YFapp"
        modApp.gstrRelApp = "Rel. 1.0.0.0"
        modApp.app_IniSetup()
        modApp.app_ReadIniValues()
        modIo.io_Readconfiguration(0)
        modLingue.lng_Init()
        modLingue.gstrFontUsed = "Arial"
        modAppLayout.app_CreateCtls()
        modMain.fMain = New frmMain()
        ' What frmMain_Load sets up for the pages (it then starts the standby page, which a test of
        ' another page does without).
        modAppLayout.gGra = modMain.fMain.CreateGraphics()
        modAppLayout.gFnt = New Font(modLingue.gstrFontUsed, 8.0!, FontStyle.Regular)
        modAppLayout.gFntCN10 = New Font(modLingue.gstrFontUsed, 10.0!, FontStyle.Bold)
        modDb.gblnDbOnLine = modDb.db_GetDBList()
        modStampa.prn_Init()
        modAppLayout.gblnOpenAllKeys = False ' as at start, whatever page an earlier test left open
    End Sub

    ''' <summary>
    ''' Opens a page as its menu entry does, from the page given. The I/O board's clock messages of
    ''' the next seconds follow (some pages lay out only on the next message).
    ''' </summary>
    Public Sub Open(ByVal from As modApp.PAG, ByVal pag As modApp.PAG)
        modApp.SetPag(from)
        modApp.app_StartPag(modApp.gPag, -1, pag)
        For i As Integer = 1 To 5
            modApp.app_LanciaAutoma(modApp.AUTOMA.IOMESSAGE, modIo.IOMSG.ORARIO1SEC, -1)
        Next
        Pump(50)
    End Sub

    ''' <summary>A key of the unit's keypad (frmMain hands each key to app_OnKey).</summary>
    Public Sub Key(ByVal k As Keys)
        modAppLayout.gLastKeyDown = k
        modApp.app_OnKey(k)
        Pump(50)
    End Sub

    ''' <summary>A tap on a row of a page's list (a list the page keeps to itself).</summary>
    Public Sub Tap(ByVal page As String, ByVal list As String, ByVal row As Integer)
        Dim f = GetType(modApp).Assembly.GetType("R1234YFapp." & page).GetField(list, Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static)
        CType(f.GetValue(Nothing), OwnerDrawnListBox).SelectedIndex = row
        Pump(50)
    End Sub

    ''' <summary>Lets the page's timers and messages run for a while.</summary>
    Public Sub Pump(ByVal ms As Integer)
        Dim t As DateTime = DateTime.Now.AddMilliseconds(ms)
        Do
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop While DateTime.Now < t
    End Sub

    ''' <summary>The message or input box's text, "" when none is shown.</summary>
    Public Function Message() As String
        If Not modAppLayout.gblnMsgBoxView AndAlso Not modAppLayout.gblnInputBoxView Then Return ""
        Return modMain.fMain.lblMsgBox.Text & vbLf & modMain.fMain.lblMsgBox0.Text
    End Function

    ''' <summary>What the ticket printer has printed so far.</summary>
    Public Function Printed(ByVal u As Unit) As String
        Return If(IO.File.Exists(u.Host("printer.txt")), IO.File.ReadAllText(u.Host("printer.txt")), "")
    End Function

    Private Sub CopyFolder(ByVal src As String, ByVal dst As String)
        IO.Directory.CreateDirectory(dst)
        For Each f In IO.Directory.GetFiles(src)
            IO.File.Copy(f, IO.Path.Combine(dst, IO.Path.GetFileName(f)), True)
        Next
        For Each d In IO.Directory.GetDirectories(src)
            CopyFolder(d, IO.Path.Combine(dst, IO.Path.GetFileName(d)))
        Next
    End Sub
End Module
