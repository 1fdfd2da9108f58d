Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Ionic.Zip
Imports updR1234YF

' A person at the unit with the updater on its card: the unit as the tests find it (a station with its
' application, the operating system's version file, an S/N), the updater's main window started as main()
' starts it, keys pressed on it, and the updater's dialogs answered as they come up (the password box gets
' the next answer, a message box OK or, for "ESC", Esc). The texts of the message boxes are kept.
Friend Class Keypad
    Implements IDisposable

    Public ReadOnly U As New Unit()
    Public ReadOnly Boxes As New List(Of String)
    Private ReadOnly answers As New Queue(Of String)
    Private ReadOnly shown As New HashSet(Of Form)
    Private WithEvents tmr As New Timer With {.Interval = 20}

    ''' <summary>A station with R1234yf settings and application release AC1234-7 2.02 (unless given).</summary>
    Public Sub New(Optional ByVal refrigerant As String = "1.00", Optional ByVal installed As Boolean = True)
        For Each d In {"SDMemory/i", "SDMemory/u", "SDMemory/r", "SDMemory/sw_updates/os"}
            Directory.CreateDirectory(U.Host(d))
        Next
        File.WriteAllText(U.Host("Windows/osversion"), "winceR6_r1234YF" & vbCrLf & "01/02/2016" & vbCrLf & "10.30" & vbCrLf)
        File.WriteAllText(U.Host("eeprom.txt"), "serial_number=AB12345678901" & vbLf)
        If installed Then
            File.WriteAllText(U.Host("NANDFlash/ac/R1234YFapp.exe"), "OLD APPLICATION")
            File.WriteAllText(U.Host("NANDFlash/ac/FullPackageVers.txt"), "AC1234-7 2.02" & vbCrLf)
            File.WriteAllText(U.Host("NANDFlash/ac/R1234YF_values.ini"),
                              "[VALUES]" & vbCrLf & "bRefrigerantType = " & refrigerant & vbCrLf & "fMaxCharge = 4.00" & vbCrLf)
        End If
        ' As main() does before it shows the window (the S/N as read from the EEPROM).
        modCe.ce_AppAttributi(GetType(frmMain).Assembly, Nothing)
        modMain.gstrSerialNumber = "AB12345678901"
        CardPaths()
        modMain.gblnUnitEmpty = False
        modMain.gblnInstallSkipControls = False
        modIo.gblnIoOk = True
        tmr.Start()
    End Sub

    ''' <summary>The updater's window as main() shows it: loaded and laid out, with its menu.</summary>
    Public Sub Start(ParamArray answers() As String)
        Answer(answers)
        modMain.fMain = New frmMain()
        modMain.fMain.Show()
        For i As Integer = 1 To 20
            Application.DoEvents()
        Next
    End Sub

    Public Sub Wait(ByVal ms As Integer)
        Dim sw = Diagnostics.Stopwatch.StartNew()
        Do While sw.ElapsedMilliseconds < ms
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    Public Sub Answer(ParamArray answers() As String)
        For Each a In answers
            Me.answers.Enqueue(a)
        Next
    End Sub

    ''' <summary>A key of the keypad pressed on the updater's window, with the answers to the dialogs it opens.</summary>
    Public Sub Press(ByVal key As Keys, ParamArray answers() As String)
        Answer(answers)
        KeyDown(key)
        Application.DoEvents()
    End Sub

    Private Sub KeyDown(ByVal key As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(modMain.fMain, {New KeyEventArgs(key)})
    End Sub

    ''' <summary>Esc on the menu as soon as the updater's window is up with no dialog open.</summary>
    Public ExitWhenIdle As Boolean

    Private Sub tmr_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmr.Tick
        If ExitWhenIdle AndAlso Application.OpenForms.Count = 1 AndAlso modMain.fMain IsNot Nothing AndAlso modMain.fMain.Visible Then
            If shown.Contains(modMain.fMain) Then
                ExitWhenIdle = False
                KeyDown(Keys.Escape)
            Else
                shown.Add(modMain.fMain)
            End If
            Return
        End If
        For Each f As Form In Application.OpenForms
            ' A dialog is answered once it is up (its Load, which pumps messages, is over).
            If Not (f.Visible AndAlso f.IsHandleCreated) OrElse Not shown.Contains(f) Then
                If f.Visible AndAlso f.IsHandleCreated Then shown.Add(f)
                Continue For
            End If
            If TypeOf f Is frmPsw Then
                modApp.gstrPsw = Next_()
                f.Close()
                Exit For
            ElseIf TypeOf f Is frmMsgBox Then
                ' This one takes no key: the program closes it when the operating system is written.
                If modApp.gMsgBoxStr.StartsWith("Waiting for OS update") Then Continue For
                Boxes.Add(modApp.gMsgBoxStr)
                modApp.gMsgBoxKey = If(Next_() = "ESC", modApp.KEY_MSGBOX.ESC, modApp.KEY_MSGBOX.OK)
                f.Close()
                Exit For
            End If
        Next
    End Sub

    Private Function Next_() As String
        Return If(answers.Count > 0, answers.Dequeue(), "OK")
    End Function

    ''' <summary>A key of eeprom.txt or board.txt (the EEPROM and I/O board stand-ins' files).</summary>
    Public Function Stored(ByVal file As String, ByVal key As String) As String
        If Not IO.File.Exists(U.Host(file)) Then Return Nothing
        For Each l In IO.File.ReadAllLines(U.Host(file))
            If l.StartsWith(key & "=") Then Return l.Substring(key.Length + 1)
        Next
        Return Nothing
    End Function

    ''' <summary>An INI file in the CRYPT form, written by the updater's own CryptFile.</summary>
    Public Sub Crypted(ByVal relative As String, ByVal text As String)
        Dim plain As String = U.Host(relative) & ".plain"
        IO.File.WriteAllText(plain, text)
        modApp.CryptFile(plain, 55, U.Host(relative))
        IO.File.Delete(plain)
    End Sub

    ''' <summary>
    ''' A package zip in sw_updates: the given files under i/ and, after them, desc_pack.xml (title, HW, OS and
    ''' APP lists) at its root, with R1234YF_values.ini in the CRYPT form.
    ''' </summary>
    Public Sub Package(ByVal name As String, ByVal hw As String, ByVal os As String, ByVal app As String, ByVal files As Dictionary(Of String, String))
        Using zip As New ZipFile()
            For Each f In files
                If f.Key.EndsWith(".ini") Then
                    Crypted("SDMemory/" & f.Key, f.Value)
                    zip.AddEntry("i/" & f.Key, IO.File.ReadAllBytes(U.Host("SDMemory/" & f.Key)))
                    IO.File.Delete(U.Host("SDMemory/" & f.Key))
                Else
                    zip.AddEntry("i/" & f.Key, f.Value)
                End If
            Next
            zip.AddEntry("desc_pack.xml", "<" & name & ">" & vbCrLf & "<HW>" & vbCrLf & hw & vbCrLf & "<OS>" & vbCrLf & os & vbCrLf & "<APP>" & vbCrLf & app & vbCrLf)
            zip.Save(U.Host("SDMemory/sw_updates/" & name & ".zip"))
        End Using
    End Sub

    ''' <summary>
    ''' The card's folders as the program starts with them (main() turns them to \USBDisk\ when the updater
    ''' does not run from \SDMemory\, as in the test host).
    ''' </summary>
    Private Shared Sub CardPaths()
        modApp.NP_SDMEMORY = "\SDMemory\" : modApp.PATH_INSTALL = "SDMemory\i\"
        modApp.PATH_UPGRADE = "SDMemory\u\" : modApp.PATH_RECOVERY = "SDMemory\r\"
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        CardPaths()
        tmr.Stop()
        If modMain.fMain IsNot Nothing AndAlso Not modMain.fMain.IsDisposed Then modMain.fMain.Dispose()
        U.Dispose()
    End Sub
End Class
