' Drives a keypad and button menu that installs, upgrades, backs up, restores and resets the unit
' software, and sets the serial number and date/time. Every button click and shortcut key ends in
' OnKey, which acts according to the screen state held in intSts. Each action either switches
' intSts and calls Layout to redraw, or runs an app_ routine and calls Layout with its CTL code so
' that button stays disabled. In the MENU state, Layout has StatusCommandButton enable buttons
' from what exists in the install, download, upgrade and recovery folders. StartInstall checks
' refrigerant, settings and package versions before it calls app_Install.
Imports System
Imports System.Data
Imports System.Drawing
Imports System.Windows.Forms
Imports System.IO

Imports Microsoft
Imports Microsoft.WindowsCE.Forms
Imports System.Threading
Imports Ionic.Zip

''' <summary>
''' Gui class.
''' </summary>
''' <remarks></remarks>
Partial Public Class frmMain

#Region "Variables."

    ''' <summary>
    ''' Message window, created on the first Load with this form passed to its constructor.
    ''' </summary>
    Private fmsgWin As fmsgWindow

#End Region


#Region "Const."

    ''' <summary>
    ''' Scratch flag that OnKey uses to hold the SetDateTime result. The Static locals named bln in
    ''' Load, Paint and Layout shadow it and are separate variables.
    ''' </summary>
    Private bln As Boolean
    ''' <summary>
    ''' Scratch string that OnKey uses to take the serial number text before trimming it.
    ''' </summary>
    Private str As String

#End Region

#Region "Enum"

    ''' <summary>
    ''' Tag values for the debug controls. They are negative so they never equal a CTL value, which
    ''' starts at 0, and BtnDbg_Click matches them as -1 and -2.
    ''' </summary>
    Enum CTLBASE
        BTNESC = -1
        BTNTEST = -2
        LSTDBG = -5
    End Enum


    ''' <summary>
    ''' Action codes that Init stores in button Tags and that are passed to OnKey. Members count
    ''' from 0 in declaration order, so BTNINSTALL is 0 and BTNTESTACTIVATION is 10. The keyboard
    ''' shortcuts in frmMain_KeyDown map to the same codes.
    ''' </summary>
    Enum CTL
        BTNINSTALL
        BTNUPGRADE
        BTNBACKUP
        BTNDATETIME
        BTNSN
        BTNRESTORE
        BTNOK
        BTNESC
        BTNRESET
        BTNWRITEUL
        BTNTESTACTIVATION
    End Enum

    ''' <summary>
    ''' Screen states of the form: OnKey branches on the state and Layout draws the controls for it.
    ''' The menu actions start only from MENU, and each sub-screen returns to MENU.
    ''' </summary>
    Private Enum STS
        MENU
        SN
        DATETIME
        RESTORE
        INSTALL
    End Enum

    Private Enum ABILITATION
        READ_PCODE
        WRITE_PCODE
        CHECK_CCODE
        COMPARE_PCODE
    End Enum

#End Region

#Region "Members."

    ''' <summary>
    ''' Current screen state. It starts at MENU, and ESC on any sub-screen sets it back to MENU.
    ''' </summary>
    Private intSts As STS = STS.MENU

#End Region

    ''' <summary>
    ''' Makes sure the unit folder exists before any handler lists it with Directory.GetFiles, which
    ''' throws when the folder is missing.
    ''' </summary>
    Public Sub New()

        InitializeComponent()

        ' Any failure to create the folder is swallowed, so construction does not fail at this
        ' step.
        Try
            Dim blnExists As Boolean = Directory.Exists("NANDFlash\ac\")
            If Not blnExists Then
                Directory.CreateDirectory("NANDFlash\ac\")
            End If
        Catch ex As Exception
        End Try

    End Sub

#Region "Events."

''' <summary>
''' Handles the two debug buttons through their CTLBASE Tags: -1 closes the form and -2 empties the
''' debug list on fMain.
''' </summary>
Public Sub BtnDbg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnEsc.Click, btnTest.Click

    Select Case CInt(DirectCast(sender, Button).Tag)
        Case -1
            Me.Close()
        Case -2
            fMain.lstDbg.Items.Clear()
    End Select

End Sub

''' <summary>
''' The first Load sets the Tags through Init, creates the message window and appends gstrRelApp to
''' the upper-cased caption. Later Loads only refresh the package label.
''' </summary>
Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load

    ' Static local, so it keeps its value between calls on this form instance and the one-time
    ' block runs only once.
    Static bln As Boolean = True

    If bln Then
        bln = False
        Init()
        fmsgWin = New fmsgWindow(Me)
        Me.Text = (Me.Text.ToUpper + " " + gstrRelApp)
    End If

    ' Shows the first line of FullPackageVers.txt from the install folder. Any exception,
    ' including a missing first line, empties and hides the label instead.
    Try
        Dim str() As String = Nothing
        Call app_ReadTextFileInLines(PATH_INSTALL & "FullPackageVers.txt", str)
        Me.lblSWtoInstall.Text = str(0)
        Me.lblSWtoInstall.Visible = True
    Catch ex As Exception
        Me.lblSWtoInstall.Text = ""
        Me.lblSWtoInstall.Visible = False
    End Try

End Sub

''' <summary>
''' On the first paint only, runs Layout for the initial MENU state and puts the global serial
''' number in the serial box.
''' </summary>
Private Sub frmMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles Me.Paint

    Static bln As Boolean = True

    If bln Then
        bln = False
        Call Layout()
        txtmSN.Text = gstrSerialNumber
    End If

End Sub

''' <summary>
''' Keyboard shortcuts: Escape and Enter map to BTNESC and BTNOK, and digits 1 to 3 trigger the
''' matching enabled buttons. The other digits and F1/F2 run password-protected or service actions.
''' Keys typed in child controls reach this handler only while KeyPreview is True, which is why the
''' protected paths switch it off around modal dialogs.
''' </summary>
Private Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown

    If e.KeyCode = Keys.Escape Then
        OnKey(CTL.BTNESC)
    End If

    If e.KeyCode = Keys.Enter Then
        OnKey(CTL.BTNOK)
    End If

    Select Case e.KeyCode

        Case Keys.Up, Keys.Down, Keys.Left, Keys.Right
            ' Arrow keys are passed as their raw Keys values, 37 to 40, which lie outside CTL's 0
            ' to 10 range. They therefore reach OnKey's arrow case, which has no statements.
            OnKey(e.KeyCode)

        Case Keys.D1
            If (btn1.Enabled) Then
                OnKey(CTL.BTNINSTALL)
            End If

        Case Keys.D2
            If (btn2.Enabled) Then
                OnKey(CTL.BTNUPGRADE)
            End If

        Case Keys.D3
            If (btn3.Enabled) Then
                OnKey(CTL.BTNBACKUP)
            End If

        ' Date/time: once the password matches one of two fixed codes, the user picks which date
        ' to edit. OK selects the application clock and ESC selects the production date kept in
        ' EEPROM. That choice decides how Layout fills the fields and how SetDateTime writes them.
        Case Keys.D4
            If (btn4.Enabled) Then
                ' Preview is off while the modal password dialog runs. It is restored only after
                ' DoEvents has processed pending messages, so the keys typed in the dialog are not
                ' also handled here.
                Me.KeyPreview = False
                fPsw = New frmPsw
                fPsw.ShowDialog()
                If (gstrPsw = "34847" Or gstrPsw = "12345") Then
                    Dim res As KEY_MSGBOX = app_MsgBox("Select Date type:" & vbLf & _
                                                        "OK=PROGRAM" & "  " & _
                                                        "ESC=PRODUCTION", MSGBOXTYP.INFO)
                    If (res = KEY_MSGBOX.OK) Then
                        gDateType = DATETYPE.APPLICATION
                    Else
                        gDateType = DATETYPE.PRODUCTION
                    End If
                    OnKey(CTL.BTNDATETIME)
                End If
            End If
            Application.DoEvents()
            Me.KeyPreview = True

        Case Keys.D5
            If (btn5.Enabled) Then
                Me.KeyPreview = False
                fPsw = New frmPsw
                fPsw.ShowDialog()
                'se txtmSN.text e nullo, permetto di inserire senza password 47273 o 34847
                If (txtmSN.Text = "XXXXXXXXX" Or txtmSN.Text = "XXXXXXXXXXXXX" Or txtmSN.Text = "?????????" Or txtmSN.Text = "?????????????" Or txtmSN.Text = "") Then
                    ' With a placeholder or blank serial, either of two codes unlocks editing.
                    ' Otherwise only one code does.
                    If (gstrPsw = "34847" Or gstrPsw = "47273") Then
                        OnKey(CTL.BTNSN)
                    End If
                Else
                    'se txtmSN.text NON e null allora pretendo di non modificare il serial number senza password
                    If (gstrPsw = "34847") Then
                        OnKey(CTL.BTNSN)
                    End If
                End If
            End If
            Application.DoEvents()
            Me.KeyPreview = True

        Case Keys.D6

        Case Keys.D7
            ' Reset needs both the date/time and serial buttons enabled, and in the MENU layout
            ' both of them follow gblnIoOk.
            If (btn5.Enabled And Me.btn4.Enabled) Then
                Me.KeyPreview = False
                fPsw = New frmPsw
                fPsw.ShowDialog()
                If (gstrPsw = "34847" Or gstrPsw = "47273") Then
                    OnKey(CTL.BTNRESET)
                End If
            End If
            Application.DoEvents()
            Me.KeyPreview = True

        Case Keys.D8
            ' Writing the UL flag has the same button precondition as reset but accepts only one
            ' code.
            If (btn5.Enabled And Me.btn4.Enabled) Then
                Me.KeyPreview = False
                fPsw = New frmPsw
                fPsw.ShowDialog()
                If (gstrPsw = "34847") Then
                    OnKey(CTL.BTNWRITEUL)
                End If
            End If
            Application.DoEvents()
            Me.KeyPreview = True

        ' Writes a fixed string of 13 question marks to the EEPROM as the serial, with no
        ' password, and on success shows the global serial number.
        Case Keys.D9
            Me.KeyPreview = False
            Application.DoEvents()
            Dim bytSN() As Byte = System.Text.Encoding.ASCII.GetBytes("?????????????")
            If (eepromSetSerialNumber(bytSN)) Then
                app_MsgBox("Set S/N " & ControlChars.CrLf & gstrSerialNumber, MSGBOXTYP.INFO)
            End If

            Me.KeyPreview = True

        Case Keys.D0
            ' Forced install. It is ignored while any date or serial text box has focus, so typing
            ' 0 into those boxes is not taken as a shortcut.
            If (Not (txtmDD.Focused Or txtmHH.Focused Or txtmMM.Focused Or txtmMO.Focused Or txtmSN.Focused _
                     Or txtmYY.Focused)) Then
                Dim files() As String = Directory.GetFiles("NANDFlash\ac\")
                ' An empty unit folder sets gblnUnitEmpty before the password is asked, and that
                ' flag takes part in the password test below.
                If files.Length = 0 Then
                    app_MsgBox("Unit empty" & vbLf & "Press OK to continue", MSGBOXTYP.ALARM)
                    gblnUnitEmpty = True
                End If
                Me.KeyPreview = False
                fPsw = New frmPsw
                fPsw.ShowDialog()
                If (gstrPsw = "34847" Or gstrPsw = "47273" And gblnUnitEmpty) Then
                    ' Makes StartInstall ignore the result of app_Control_Packet_Versions.
                    gblnInstallSkipControls = True
                    OnKey(CTL.BTNINSTALL)
                End If
                Application.DoEvents()
                Me.KeyPreview = True
            End If

        ' Service key: after the password, calls SoftwareProtection with an empty string, 1, and
        ' the database type and version from uHead. It then waits two seconds with messages pumped
        ' on both sides and reports that the database enable was cancelled.
        Case Keys.F1
            Me.KeyPreview = False
            fPsw = New frmPsw
            fPsw.ShowDialog()
            If (gstrPsw = "34847") Then
                SoftwareProtection("", 1, uHead.TypeDB, uHead.VersioneDB)
                Application.DoEvents()
                Thread.Sleep(2000)
                Application.DoEvents()
                app_MsgBox("Database" & vbLf & _
                           "Canceled enable" & vbLf & _
                           "Press OK to continue", MSGBOXTYP.ALARM)
            End If
            Application.DoEvents()
            Me.KeyPreview = True

        Case Keys.F2
            Me.KeyPreview = False
            fPsw = New frmPsw
            fPsw.ShowDialog()
            If (gstrPsw = "34847") Then
                ' Overwriting initial file R1234YF.ini
                If File.Exists(PATH_UPGRADE & "R1234YF_prod.ini") Then
                    File.Copy(PATH_UPGRADE & "R1234YF_prod.ini", "NANDFlash\ac\R1234YF_prod.ini", True)
                    app_MsgBox("Production File" & vbLf & _
                               "Overwritten Correctly" & vbLf & _
                               "Press OK to continue", MSGBOXTYP.INFO)
                Else
                    app_MsgBox("Production File" & vbLf & _
                               "NOT Exist" & vbLf & _
                               "Press OK to continue", MSGBOXTYP.ALARM)
                End If
            End If
            Application.DoEvents()
            Me.KeyPreview = True

    End Select


End Sub

#End Region

''' <summary>
''' Enter in any date, time or serial box confirms the current screen through OnKey. Arrow keys fall
''' into an empty case and do nothing here.
''' </summary>
Private Sub txtmSn_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles txtmHH.KeyUp, txtmMO.KeyUp, _
                                                                                                        txtmSN.KeyUp, txtmYY.KeyUp, _
                                                                                                        txtmMM.KeyUp, txtmDD.KeyUp

    Select Case e.KeyCode

        Case Keys.Up, Keys.Down, Keys.Left, Keys.Right

        Case Keys.Enter
            OnKey(CTL.BTNOK)

    End Select

End Sub

''' <summary>
''' Menu and command buttons carry their CTL code in Tag, set in Init, so one handler turns any
''' click into an OnKey call. cmd1 is OK and cmd0 is ESC.
''' </summary>
Private Sub btn_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btn1.Click, btn2.Click, btn3.Click, btn4.Click, btn5.Click, btn6.Click, cmd1.Click, cmd0.Click

    Dim ctlKey As CTL = CType(DirectCast(sender, Button).Tag, CTL)
    OnKey(ctlKey)

End Sub

''' <summary>
''' Central state machine: the action code is read together with intSts, so the same key does
''' different things on each screen. Actions that start from the menu are ignored in other states.
''' The parameter is an Integer so both CTL codes and raw arrow key codes can be passed in.
''' </summary>
Private Sub OnKey(ByVal quale As Integer)

    Select Case quale


        Case CTL.BTNOK

            Select Case intSts

                Case STS.DATETIME
                    ' SetDateTime checks the five fields and applies them to the system clock or
                    ' to EEPROM, depending on gDateType. On failure the screen stays in DATETIME
                    ' so the entry can be corrected.
                    bln = SetDateTime()
                    If bln Then
                        Call app_MsgBox("Set Date/Time" & vbCrLf & "OK", MSGBOXTYP.INFO)

                        intSts = STS.MENU
                        Call Layout()
                        Me.cmd0.Focus()

                        ''set date time correctry set up
                    Else
                        Call app_MsgBox("Set Date/Time Error", MSGBOXTYP.ALARM)
                    End If

                Case STS.SN
                    ' The trimmed text is written as ASCII bytes and then read back from the
                    ' EEPROM, so the box shows what was actually stored.
                    str = txtmSN.Text
                    gstrSerialNumber = Trim(str)
                    Dim bytSn() As Byte = System.Text.Encoding.ASCII.GetBytes(gstrSerialNumber)
                    If (eepromSetSerialNumber(bytSn)) Then
                        app_MsgBox("Set S/N " & ControlChars.CrLf & gstrSerialNumber, MSGBOXTYP.INFO)
                    Else
                        app_MsgBox("Set S/N: Error " & ControlChars.CrLf & gstrSerialNumber, MSGBOXTYP.ALARM)
                    End If
                    ' VB array bounds are inclusive, so (13) gives 14 bytes. Only the first 13 are
                    ' decoded and null padding is removed, so a 9-character serial followed by
                    ' four zero bytes comes back as that 9-character string.
                    Dim ByteSeriaNum(13) As Byte
                    If eepromGetSerialNumber(ByteSeriaNum) Then
                        gstrSerialNumber = System.Text.Encoding.ASCII.GetString(ByteSeriaNum, 0, 13)
                        gstrSerialNumber = gstrSerialNumber.Replace(vbNullChar, "")
                    End If
                    txtmSN.Text = gstrSerialNumber


                    intSts = STS.MENU
                    Call Layout()
                    Me.cmd0.Focus()

                Case STS.RESTORE         'RESTORE

                    ' Static per form instance, so it remembers the list index between OK presses.
                    ' The value -2 makes one OK press return at once and resets the index to -1.
                    Static idx As Integer = -1
                    Dim sn As String

                    If idx = -2 Then
                        idx = -1
                        Exit Sub
                    End If

                    ' The selected entry is a recovery subfolder name, listed by Layout with the
                    ' PATH_RECOVERY prefix removed.
                    idx = fMain.lst.SelectedIndex
                    sn = fMain.lst.Items(idx)
                    'if sn is an extended serial number take only the first portion of the string trimmed by "_"
                    If sn.Length > "XXXXXXXXX".Length Then
                        sn = Microsoft.VisualBasic.Left(sn, sn.IndexOf("_"))
                    End If
                    If sn.ToLower <> gstrSerialNumber.ToLower Then
                        fMain.lstDbg.Items.Insert(0, "SN non corrispondente")
                        Call app_MsgBox("AC Unit SN doesn't match", MSGBOXTYP.ALARM)
                        Exit Sub
                    End If

                    ' Reloads the full folder name, because sn was shortened for the comparison
                    ' and the path needs the whole name.
                    sn = fMain.lst.Items(idx)
                    Dim path As String = PATH_RECOVERY & sn & "\"
                    Dim conversion As String = ""
                    Dim strOsRel As String = ""
                    Dim strAppRel As String = ""
                    ' Of the three outputs, only the second, strAppRel, is used below.
                    Call app_GetInfoUnit(strOsRel, strAppRel, conversion, False)
                    'se sto restorando un software di 2013 o 2014, controllo i pacchetti compatibili con la conversion tool
                    '2012_08-29 con questo discrimino i pacchetti di rigore che possano essre installati
                    If (strAppRel.IndexOf("2013") > 0 Or _
                        strAppRel.IndexOf("2014") > 0 Or _
                        strAppRel.IndexOf("2015") > 0 Or _
                        strAppRel.IndexOf("2016") > 0 Or _
                        strAppRel.IndexOf("2017") > 0 Or _
                        strAppRel.IndexOf("2018") > 0 Or _
                        strAppRel.IndexOf("2019") > 0 Or _
                        strAppRel.IndexOf("2020") > 0 _
                    ) AndAlso File.Exists(path & "FullPackageVers.txt") Then
                        'allora ci sono problem con la conversion Tool: AL momento (2014/07/10) non si aspetta che queste versioni siano ripristinabili in macchina
                        'mantenendo quindi l'installazione in macchina del convtool, la tool di restore non  permette di ripristinare le seguenti versioni
                        'RICEZIONE_AC1234-4_1.1_2013_08-21 RICEZIONE_AC1234-4_1.1_2013_08-21_CnvTool RICEZIONE_AC1234-4_1.1R_2013_06-05
                        'RICEZIONE_AC1234-4_1.1R_2013_06-05_CnvTool RICEZIONE_AC1234-7_1.1_2013_08-21 RICEZIONE_AC1234-7_1.1_2013_08-21_CnvTool
                        'RICEZIONE_AC1234-8_1.1_2013_08-21 RICEZIONE_AC1234-8_1.1_2013_08-21_CnvTool
                        Dim res() As String = Nothing
                        ' Reads the version line of the restore package. If its first line
                        ' contains any tag in vers, the restore is refused as an OS mismatch. The
                        ' year test uses IndexOf > 0, so a year counts only when it is not at the
                        ' very start of strAppRel.
                        Call app_ReadTextFileInLines(path & "FullPackageVers.txt", res)
                        Dim vers() As String = {"AC1234-7 1.0", _
                                                "AC1234-7 1.1", _
                                                "AC1234-7 2.0", _
                                                "AC1234-8 1.0", _
                                                "AC1234-8 1.1", _
                                                "AC1234-8 2.0", _
                                                "AC1X34-7 1.0"}
                        ' An empty version file skips the tag check, and the restore goes ahead.
                        If res.Length > 0 Then
                            For i As Integer = 0 To vers.Length - 1
                                If (res(0).IndexOf(vers(i)) > -1) Then
                                    app_MsgBox("RESTORE " & vbLf & "Impossible restore" & vbLf & "OS version mismatch", MSGBOXTYP.ALARM)
                                    Exit Sub
                                End If
                            Next
                        End If
                    End If

                    fMain.lstDbg.Items.Insert(0, "RESTORE from " & path & " ...")
                    fMain.lstDbg.Refresh()
                    ' Two gates come before recovery: the package must match the unit's
                    ' refrigerant, and the unit settings must match the refrigerant named in the
                    ' package. Either failure shows a message and stays on the RESTORE screen.
                    If Not app_CheckUnitRefrigerant(path, False) Then
                        app_MsgBox("Refrigerant mismatch!" & _
                                   vbLf & "This restore does not match" & _
                                   vbLf & "with the refrigerant type installed in AC unit" & _
                                   vbLf & "Press OK to continue", _
                                   MSGBOXTYP.INFO)
                    Else
                        Dim stringRefrigerant As String = ""
                        If Not app_CheckSettingsRefrigerant(path, stringRefrigerant) Then
                            app_MsgBox("Unit settings not correct" & vbLf & _
                                       "for refrigerant " & stringRefrigerant & " set in restore" & vbLf & _
                                       "Press OK to continue", MSGBOXTYP.INFO)
                        Else
                            ' The recovery result is logged by its enum name, and the screen
                            ' returns to MENU whatever that result is.
                            gidRetVal = app_Recovery(path)
                            fMain.lstDbg.Items.Insert(0, gidRetVal.ToString)

                            Call app_MsgBox("Restore completed", MSGBOXTYP.INFO)
                            intSts = STS.MENU
                            Call Layout()
                            Me.cmd0.Focus()

                        End If
                    End If

                    Return

                Case STS.INSTALL

                    ' Static per form instance, holding the selected package index. -1 means
                    ' nothing is selected, and -2 makes one OK press return and resets the index
                    ' to -1.
                    Static intItem As Integer = -1

                    If intItem = -2 Then
                        intItem = -1
                        Exit Sub
                    End If

                    intItem = fMain.lst.SelectedIndex

                    If intItem = -1 Then
                        ''solo quando si preme ENTER 2 volte , risulta intItem=-1 
                        Exit Sub
                    End If

                    'remove all buttons
                    Me.lst.Visible = False
                    ' Hides the package list and the OK button while the chosen package is
                    ' processed.
                    Me.cmd1.Visible = False

                    ' List entries are zip names without the extension, and the archive must be in
                    ' PATH_DOWNLOAD.
                    Dim packetName As String = fMain.lst.Items(intItem) & ".zip"

                    If File.Exists(PATH_DOWNLOAD & packetName) Then

                        'extract zip archive
                        packetName = fMain.lst.Items(intItem) & ".zip"
                        Dim fileNameAndPath As String = PATH_DOWNLOAD + packetName
                        ' Empties the install folder first so no file from an earlier package
                        ' stays beside the new one. Only files are deleted, not subfolders.
                        Dim filesDelete() As String = Directory.GetFiles(PATH_INSTALL)
                        If filesDelete.Length > 0 Then
                            'delete install directory content
                            For iDel As Integer = 0 To filesDelete.Length - 1
                                File.Delete(filesDelete(iDel))
                            Next
                        End If
                        Dim zipToUnpack As String = fileNameAndPath
                        Dim unpackDirectory As String = NP_SDMEMORY
                        ' Extracts into SD memory with DoNotOverwrite, so files already there are
                        ' kept. Entries whose names are rooted, contain a drive colon or contain
                        ' '..' are skipped and logged, so every write stays under the target
                        ' folder.
                        Using zip As ZipFile = ZipFile.Read(zipToUnpack)
                            AddHandler zip.ExtractProgress, AddressOf ZipExtractProgress
                            ' The progress bar counts entries, and ZipExtractProgress adds one for
                            ' each extracted entry.
                            fMain.pb.Maximum = zip.Count
                            fMain.pb.Value = 0
                            fMain.pb.Visible = True
                            For Each entry As ZipEntry In zip
                                If Not IsRelativeEntryName(entry.FileName) Then
                                    fMain.lstDbg.Items.Insert(0, "Skipped entry " & entry.FileName)
                                    Continue For
                                End If
                                entry.Extract(unpackDirectory, ExtractExistingFileAction.DoNotOverwrite)
                            Next
                        End Using

                        ' Adds the image for the current OS to the install set. Without it the
                        ' install is refused and the menu comes back.
                        If app_Add_OS_to_Install(gstrCurrentOSFormatted) Then
                            Call StartInstall()
                        Else
                            app_MsgBox("OS not installed" & _
                                       vbLf & "for this installation", _
                                       MSGBOXTYP.ALARM)
                            intSts = STS.MENU
                            Call Layout()
                        End If
                    Else
                        Call app_MsgBox("Download Packet error", MSGBOXTYP.ALARM)
                        intSts = STS.MENU
                        Call Layout()
                    End If

                Case Else

            End Select

        ' ESC on the menu hides every control, paints the form black and closes it. On any
        ' sub-screen it only returns to the menu.
        Case CTL.BTNESC

            Select Case intSts


                Case STS.MENU

                    For Each ctrl As Control In Me.Controls
                        ctrl.Visible = False
                    Next
                    Me.BackColor = Color.Black
                    Me.Close()

                Case STS.SN, STS.DATETIME, STS.RESTORE, STS.INSTALL
                    intSts = STS.MENU
                    Call Layout()
                    Me.cmd0.Focus()

            End Select


        ' Only switches to the INSTALL screen. Layout then runs app_SelectZIPPacket, and depending
        ' on its result may call StartInstall straight away.
        Case CTL.BTNINSTALL

            Select Case intSts

                Case STS.MENU
                    intSts = STS.INSTALL
                    Call Layout()

            End Select


        Case CTL.BTNUPGRADE

            Select Case intSts

                ' Upgrades from PATH_UPGRADE after the same refrigerant and settings gates as
                ' restore. Here app_CheckUnitRefrigerant gets True, while restore and install pass
                ' False.
                Case STS.MENU
                    'UPGRADE

                    If Not app_CheckUnitRefrigerant(PATH_UPGRADE, True) Then
                        app_MsgBox("Refrigerant mismatch!" & _
                                         vbLf & "This update does not match" & _
                                         vbLf & "with the refrigerant type installed in AC unit" & _
                                         vbLf & "Press OK to continue", _
                                         MSGBOXTYP.INFO)
                        Exit Sub
                    End If

                    Dim stringRefrigerant As String = ""
                    If Not app_CheckSettingsRefrigerant(PATH_UPGRADE, stringRefrigerant) Then
                        app_MsgBox("Unit settings not correct" & vbLf & _
                                   "for refrigerant " & stringRefrigerant & " set in update" & vbLf & _
                                   "Press OK to continue", MSGBOXTYP.INFO)
                        Exit Sub
                    End If

                    AllMenuButtonDisabled()
                    fMain.lstDbg.Items.Insert(0, "UPGRADE...")
                    fMain.lstDbg.Refresh()
                    gidRetVal = app_Upgrade()
                    fMain.lstDbg.Items.Insert(0, gidRetVal.ToString)
                    ' Passing BTNUPGRADE makes the MENU layout disable the upgrade button again
                    ' after StatusCommandButton has recomputed it.
                    Call Layout(quale)


            End Select

        Case CTL.BTNBACKUP

            Select Case intSts

                Case STS.MENU
                    'BACKUP
                    Dim buffer(13) As Byte

                    ' Backup needs a serial number that can be read from EEPROM. A failed read
                    ' stops here and asks for the serial to be set.
                    If eepromGetSerialNumber(buffer) = False Then
                        app_MsgBox("Serial Number Format Error!" & vbLf & "Set Serial Number first!", MSGBOXTYP.ALARM)
                        Exit Sub
                    End If

                    AllMenuButtonDisabled()
                    fMain.lstDbg.Items.Insert(0, "BACKUP...")
                    fMain.lstDbg.Refresh()
                    gidRetVal = app_Backup()
                    fMain.lstDbg.Items.Insert(0, gidRetVal.ToString)
                    app_MsgBox("Backup completed!" & vbLf & _
                               "Close application before" & vbLf & _
                               "extract SD Card or USB Flash Pen" & vbLf & _
                               "Press OK to continue", MSGBOXTYP.INFO)
                    Application.DoEvents()
                    ' Layout with BTNBACKUP keeps the backup button disabled after the run.
                    Call Layout(quale)

            End Select

        Case CTL.BTNDATETIME

            Select Case intSts

                Case STS.MENU
                    intSts = STS.DATETIME
                    Call Layout()
                    Me.txtmDD.Focus()
                    Me.txtmDD.Text = Me.txtmDD.Text
            End Select

        Case CTL.BTNSN

            Select Case intSts

                Case STS.MENU
                    intSts = STS.SN
                    Call layout()
                    Me.txtmSn.Focus()

            End Select

        Case Keys.Up, Keys.Down, Keys.Left, Keys.Right

            Select Case intSts


            End Select

        Case CTL.BTNRESTORE


            Dim buffer(13) As Byte
            ' The serial check runs before the state test, so it applies on every screen. Only
            ' MENU then enters RESTORE, where Layout lists the recovery folders.
            If eepromGetSerialNumber(buffer) = False Then
                app_MsgBox("Serial Number invalid!" & vbLf & "Set Serial Number first!", MSGBOXTYP.ALARM)
                Exit Sub
            End If

            Select Case intSts

                Case STS.MENU
                    intSts = STS.RESTORE
                    Call layout()

            End Select

        Case CTL.BTNRESET

            Select Case intSts

                Case STS.MENU
                    'RESET
                    Dim resultko As KEY_MSGBOX = app_MsgBox("ATTENTION!!" & vbLf & _
                                                       "DELETE ALL FILE IN AC FOLDER!" & vbLf & _
                                                       "CONTINUE?", MSGBOXTYP.INFO)
                    If resultko = KEY_MSGBOX.OK Then
                        Try
                            fMain.Refresh()
                            AllMenuButtonDisabled()
                            fMain.lstDbg.Items.Insert(0, "RESET...")
                            fMain.lstDbg.Refresh()
                            gidRetVal = app_Backup()
                            fMain.lstDbg.Items.Insert(0, gidRetVal.ToString)
                            gidRetVal = app_Reset()
                            fMain.lstDbg.Items.Insert(0, gidRetVal.ToString)
                            app_MsgBox("Reset Completed!", MSGBOXTYP.INFO)
                            layout()
                        Catch
                            app_MsgBox("Reset Failed!", MSGBOXTYP.ALARM)
                        End Try
                    End If


            End Select

        Case CTL.BTNWRITEUL

            Select Case intSts

                Case STS.MENU
                    'write SET UL flag in eeprom to 1
                    Dim resultko As KEY_MSGBOX = app_MsgBox("ATTENTION!!" & vbLf & _
                                                       "WRITE SET UL FLAG IN EEPROM!" & vbLf & _
                                                       "CONTINUE?", MSGBOXTYP.INFO)
                    If resultko = KEY_MSGBOX.OK Then
                        Try
                            Dim val1 As Integer
                            ' Writes through io_IoUtility request 18 with arguments 2 and 1, then
                            ' reads back with request 17 and argument 2 into val1. Only a
                            ' read-back of 1 is reported as success.
                            Dim domanda_write As Integer = 18
                            Dim out As String = ""
                            Dim arg1 As Integer = 2
                            Dim arg2 As Integer = 1
                            Dim arg3 As Integer = -1
                            io_IoUtility(domanda_write, out, arg1, arg2, arg3)
                            Application.DoEvents()
                            Dim domanda_Read As Integer = 17
                            out = ""
                            arg3 = 2
                            arg2 = -1
                            io_IoUtility(domanda_Read, out, arg3, val1, arg2)
                            If val1 = 1 Then
                                app_MsgBox("SET UL WRITE COMPLETED!", MSGBOXTYP.INFO)
                            Else
                                app_MsgBox("SET UL WRITE ERROR!", MSGBOXTYP.ALARM)
                            End If
                            Call Layout()
                        Catch
                            app_MsgBox("Operation Failed!", MSGBOXTYP.ALARM)
                        End Try
                    End If

            End Select

        Case CTL.BTNTESTACTIVATION
            Select Case intSts

                Case STS.MENU
                    ' Asks for an SD card that holds a .csv file, then runs app_TestActivation.
                    ' Any exception shows Operation Failed.
                    Dim resultko As KEY_MSGBOX = app_MsgBox("ATTENTION!!" & vbLf & _
                                                       "Insert SD Card" & vbLf & _
                                                       "with inside the file '*.csv'" & vbLf & _
                                                       "Press OK to continue", MSGBOXTYP.INFO)
                    If resultko = KEY_MSGBOX.OK Then
                        Try
                            app_TestActivation()
                            Call Layout()
                        Catch
                            app_MsgBox("Operation Failed!", MSGBOXTYP.ALARM)
                        End Try
                    End If

            End Select

    End Select


End Sub

''' <summary>
''' Accepts only zip entry names that stay inside the extraction folder. It refuses empty names,
''' names starting with '/' or '\', names with any ':', and names with a path segment equal to '..'
''' after trimming. For example, 'bin/app.exe' passes, while '../x', 'C:\x' and 'a/ .. /b' fail.
''' </summary>
Private Shared Function IsRelativeEntryName(ByVal entryName As String) As Boolean
    If entryName Is Nothing OrElse entryName.Length = 0 Then Return False
    If entryName.StartsWith("/") OrElse entryName.StartsWith("\") OrElse entryName.IndexOf(":"c) >= 0 Then Return False
    For Each part As String In entryName.Split(New Char() {"/"c, "\"c})
        If part.Trim() = ".." Then Return False
    Next
    Return True
End Function

Private Shared Sub ZipExtractProgress(ByVal sender As Object, ByVal e As Ionic.Zip.ExtractProgressEventArgs)
    ' Only the after-entry event is counted, so the bar advances once for each extracted entry and
    ' ignores the other progress events.
    If e.EventType = ZipProgressEventType.Extracting_AfterExtractEntry Then
        fMain.pb.Value = IIf(fMain.pb.Value <= fMain.pb.Maximum, fMain.pb.Value + 1, fMain.pb.Maximum)
    End If
End Sub

''' <summary>
''' Runs once a package sits in the install folder. It counts the files in the unit folder, reads
''' the package's conversion tag, and checks refrigerant, settings and packet versions before
''' app_Install. It then returns to the menu with BTNINSTALL, and the failure paths show a message
''' and return to MENU.
''' </summary>
Private Sub StartInstall()

    ' Number of files in the unit folder. It is also 0 when the folder cannot be read, and 0 lifts
    ' the refrigerant and settings gates below.
    Dim uffa As Integer = 0
    Try
        Dim files() As String = Directory.GetFiles("NANDFlash\ac\")
        If files.Length = 0 Then
            app_MsgBox("Unit empty" & vbLf & "Press OK to continue", MSGBOXTYP.ALARM)
            uffa = 0
            gblnUnitEmpty = True
        Else
            uffa = files.Length
        End If
    Catch ex As Exception
        uffa = 0
        app_MsgBox("Unit empty" & vbLf & "Press OK to continue", MSGBOXTYP.ALARM)
        gblnUnitEmpty = True
    End Try

    'begin control of instalation type to do in script
    Dim res() As String = Nothing
    Dim versione As String = "NO_CONVERSION"
    ' The conversion tag is the text from the last '_' to the first space in the first line of
    ' FullPackageVers.txt, so 'PKG_1.0_CnvTool rev' gives '_CnvTool'. A missing separator, or a
    ' first space before the last underscore, leaves NO_CONVERSION in place. In the second case
    ' Substring gets a negative length and throws into the Catch.
    Try
        Call app_ReadTextFileInLines(PATH_INSTALL & "FullPackageVers.txt", res)
        Dim separator1 As Integer = res(0).LastIndexOf("_")
        Dim separator2 As Integer = res(0).IndexOfAny(" ")
        If (separator1 <> -1 And separator2 <> -1) Then
            Dim app As String = res(0).Substring(separator1, separator2 - separator1)
            versione = app
        Else
            versione = "NO_CONVERSION"
        End If
    Catch ex As Exception
        versione = "NO_CONVERSION"
    End Try
    'end control of instalation type to do in script
    '2011_05 subito prima di iniziare con l'installazione, in caso di installazione di un passaggio intermedio per la conversione
    'ferro che il tester capisca perfettamente cosa sta facendo e nonchiuda la scatola fino a che nopn  finita esattamente l'installazione
    If versione = "_CnvTool" Then
        Call app_MsgBox("ATTENTION!" & vbLf & _
                           "This Software will convert this unit to work with HFO-1234yf refrigerant." & vbLf & _
                           "This procedure is not reversible." & vbLf & _
                           "Press OK to continue", MSGBOXTYP.INFO)
    End If
    ' VB's Or evaluates both sides, so the refrigerant check runs even for an empty unit. Its
    ' result is ignored when uffa is 0.
    If app_CheckUnitRefrigerant(PATH_INSTALL, False) Or uffa = 0 Then

        Dim stringRefrigerant As String = ""
        If app_CheckSettingsRefrigerant(PATH_INSTALL, stringRefrigerant) Or uffa = 0 Then

            'check control
            Dim retControl As Integer = app_Control_Packet_Versions()  ' on 2012_03-20 added check for sub-application versions
            ' The nonzero codes -1 to -5 name the mismatch reported in the Else branch. The skip
            ' flag set by the forced install makes the result count as success.
            If gblnInstallSkipControls Then retControl = 0

            If retControl = 0 Then
                AllMenuButtonDisabled()
                ' Disables and hides ESC as well as the menu buttons for the rest of the install.
                cmd0.Enabled = False
                cmd0.Visible = False
                If versione = "_CnvTool" Then
                    Call app_MsgBox("Start installation!" & vbLf & "Do not turn off the AC unit" & vbLf & "until Conversion Unit application is started" & vbLf & "Press OK to continue", MSGBOXTYP.INFO)
                Else
                    Call app_MsgBox("Start installation!" & vbLf & "Please follow application" & vbLf & "messages to perform installation" & vbLf & "Press OK to continue", MSGBOXTYP.INFO)
                End If
                Application.DoEvents()
                fMain.lstDbg.Items.Insert(0, "INSTALL...")
                fMain.lstDbg.Refresh()
                'on 1234Z_2 package, check if the right AcCode is inserted by RESTORE! ma non si richiede in quanto la tool in se del 1234Z_2 non effetta controlli
                'il controllo viene fatto prima dell'installazione in fase di selezione zip della tool dei dati convressi del 1234Z1, quindi non qui
                Dim AcCode As String = ""
                Dim OsRel As String = ""
                Dim conversion As String = ""
                Dim doIt As Boolean = False
                Call app_GetInfoUnit(OsRel, conversion, AcCode, False)
                doIt = True
                If doIt Then
                    gidRetVal = app_Install()
                    fMain.lstDbg.Items.Insert(0, gidRetVal.ToString)
                    intSts = STS.MENU
                    ' If files sit directly under NANDFlash\, StatusCommandButton shows the
                    ' completion message. Layout then disables install, upgrade and restore.
                    Call Layout(CTL.BTNINSTALL)
                End If


            Else
                ' Codes not listed here show no message, but the screen still returns to the menu.
                Select Case retControl
                    Case -5
                        app_MsgBox("Error" & _
                               vbLf & "Packet_Wrong" & _
                               vbLf & "Files_missing" & _
                               vbLf & "Press OK to continue", _
                               MSGBOXTYP.INFO)
                    Case -1
                        app_MsgBox("Error" & _
                                   vbLf & "Packet Hardware mismatch" & _
                                   vbLf & "with AC unit Hardware" & _
                                   vbLf & "Press OK to continue", _
                                   MSGBOXTYP.INFO)
                    Case -2
                        app_MsgBox("Error" & _
                                   vbLf & "Packet OS mismatch" & _
                                   vbLf & "with AC unit OS" & _
                                   vbLf & "Press OK to continue", _
                                   MSGBOXTYP.INFO)
                    Case -3
                        app_MsgBox("Error" & _
                                   vbLf & "Packet Application vers. mismatch" & _
                                   vbLf & "with AC unit Application vers." & _
                                   vbLf & "Press OK to continue", _
                                   MSGBOXTYP.INFO)
                    Case -4
                        app_MsgBox("Error" & _
                                   vbLf & "Packet OS and Application vers. mismatch" & _
                                   vbLf & "with AC unit OS and Application vers." & _
                                   vbLf & "Press OK to continue", _
                                   MSGBOXTYP.INFO)
                End Select

                intSts = STS.MENU
                Call Layout()

            End If

        Else
            app_MsgBox("Unit settings not correct" & vbLf & _
           "for refrigerant " & stringRefrigerant & " set in installation" & vbLf & _
           "Press OK to continue", MSGBOXTYP.INFO)
            intSts = STS.MENU
            Call Layout()
        End If

    Else
        ' For a conversion package, the mismatch message names the refrigerant expected before
        ' conversion and adds an abort notice.
        If versione = "_CnvTool" Then
            app_MsgBox("Refrigerant mismatch!" & _
                           vbLf & "This installation does not match" & _
                           vbLf & "with the refrigerant type installed in AC unit." & _
                           vbLf & "Expected R-134a Refrigerant in Unit before conversion." & _
                           vbLf & "Press OK to continue", _
                           MSGBOXTYP.INFO)
            app_MsgBox("Installation aborted." & _
                           vbLf & "Please contact service" & _
                           vbLf & "Press OK to close", _
                           MSGBOXTYP.INFO)
        Else
            app_MsgBox("Refrigerant mismatch!" & _
                           vbLf & "This installation does not match" & _
                           vbLf & "with the refrigerant type installed in AC unit" & _
                           vbLf & "Press OK to continue", _
                           MSGBOXTYP.INFO)
        End If
        intSts = STS.MENU
        Call Layout()

    End If

    Me.cmd0.Focus()

End Sub

''' <summary>
''' Stores CTL and CTLBASE codes in each control's Tag for btn_Click and BtnDbg_Click. It starts the
''' resume timer when either OS marker file is on SD memory, and runs once, from the first Load.
''' </summary>
Private Sub Init()


    Me.btnEsc.Tag = CTLBASE.BTNESC
    Me.btnTest.Tag = CTLBASE.BTNTEST
    Me.lstDbg.Tag = CTLBASE.LSTDBG

    Me.btn1.Tag = CTL.BTNINSTALL
    Me.btn2.Tag = CTL.BTNUPGRADE
    Me.btn3.Tag = CTL.BTNBACKUP
    Me.btn4.Tag = CTL.BTNDATETIME
    Me.btn5.Tag = CTL.BTNSN
    Me.btn6.Tag = CTL.BTNRESTORE

    Me.cmd0.Tag = CTL.BTNESC
    Me.cmd1.Tag = CTL.BTNOK

    Me.txtmSN.Text = gstrSerialNumber


    If File.Exists(NP_SDMEMORY & "OS.txt") Or File.Exists(NP_SDMEMORY & "OS2.txt") Then
        ' Assigning a new Timer to tmr reattaches tmr_Tick through its Handles clause. The first
        ' tick comes after 500 ms and resumes the interrupted installation.
        tmr = New System.Windows.Forms.Timer
        tmr.Enabled = True
        tmr.Interval = 500

    End If

End Sub


''' <summary>
''' Redraws the form for intSts. quale carries the CTL code of the menu action that just finished,
''' or -1 for none, so its button can stay disabled. The RESTORE and INSTALL branches also do work:
''' RESTORE fills the list and INSTALL runs packet selection.
''' </summary>
Private Sub Layout(Optional ByVal quale As Integer = -1)


    Dim st As SYSTEMTIME

    Static bln As Boolean = True

    ' First call only: the debug controls follow gblnIde, and the date and serial boxes are lined
    ' up with the rows of buttons 4 and 5.
    If bln Then
        bln = False
        Me.btnEsc.Visible = gblnIde
        Me.btnTest.Visible = gblnIde
        Me.lstDbg.Visible = gblnIde
        lblMessageUser.Visible = False
        Me.txtmDD.Top = Me.btn4.Top
        Me.txtmMO.Top = Me.btn4.Top
        Me.txtmYY.Top = Me.btn4.Top
        Me.txtmHH.Top = Me.btn4.Top
        Me.txtmMM.Top = Me.btn4.Top
        Me.txtmSN.Top = Me.btn5.Top
    End If

    Me.lblMsg.Visible = False
    Me.lst.Visible = False

    Select Case intSts

        Case STS.MENU
            Call StatusCommandButton(quale)
            ' After an install, the install, upgrade and restore buttons stay disabled. After an
            ' upgrade or a backup, only that button does.
            If quale <> -1 Then
                Select Case quale
                    Case CTL.BTNINSTALL
                        btn1.Enabled = False
                        btn2.Enabled = False
                        btn6.Enabled = False
                    Case CTL.BTNUPGRADE
                        btn2.Enabled = False
                    Case CTL.BTNBACKUP
                        btn3.Enabled = False
                    Case Else
                End Select
            End If
            ' On the menu the entry boxes are greyed and the date boxes hidden, and OK is hidden
            ' because menu actions start from the buttons.
            Me.txtmSN.BackColor = Color.Gray
            Me.txtmDD.BackColor = Color.Gray
            Me.txtmMO.BackColor = Color.Gray
            Me.txtmYY.BackColor = Color.Gray
            Me.txtmHH.BackColor = Color.Gray
            Me.txtmMM.BackColor = Color.Gray

            Me.txtmDD.Visible = False
            Me.txtmMO.Visible = False
            Me.txtmYY.Visible = False
            Me.txtmHH.Visible = False
            Me.txtmMM.Visible = False

            Me.cmd1.Visible = False

            Me.cmd0.Focus()

            Me.txtmSN.Enabled = True

        Case STS.SN
            AllMenuButtonDisabled()
            ' SN screen: only the serial box is highlighted, the date boxes are hidden, and OK is
            ' shown.
            Me.txtmSN.BackColor = Color.Black
            Me.txtmDD.BackColor = Color.Gray
            Me.txtmMO.BackColor = Color.Gray
            Me.txtmYY.BackColor = Color.Gray
            Me.txtmHH.BackColor = Color.Gray
            Me.txtmMM.BackColor = Color.Gray

            Me.txtmDD.Visible = False
            Me.txtmMO.Visible = False
            Me.txtmYY.Visible = False
            Me.txtmHH.Visible = False
            Me.txtmMM.Visible = False

            Me.cmd1.Visible = True
            Me.cmd1.Enabled = True

        Case STS.DATETIME
            AllMenuButtonDisabled()
            Me.txtmDD.Visible = True
            Me.txtmMO.Visible = True
            Me.txtmYY.Visible = True
            Me.txtmHH.Visible = True
            Me.txtmMM.Visible = True
            ' APPLICATION fills the fields from the current clock, and otherwise they come from
            ' the production time stored in EEPROM. Values are zero-padded, so day 7 shows '07'
            ' and the year shows four digits.
            If gDateType = DATETYPE.APPLICATION Then
                Me.txtmDD.Text = CStr(Now.Day).PadLeft(2, "0")
                Me.txtmMO.Text = CStr(Now.Month).PadLeft(2, "0")
                Me.txtmYY.Text = CStr(Now.Year).PadLeft(4, "0")
                Me.txtmHH.Text = CStr(Now.Hour).PadLeft(2, "0")
                Me.txtmMM.Text = CStr(Now.Minute).PadLeft(2, "0")
            Else
                eepromGetFactoryTime(st)
                Me.txtmDD.Text = CStr(CInt(st.Day)).PadLeft(2, "0")
                Me.txtmMO.Text = CStr(CInt(st.Month)).PadLeft(2, "0")
                Me.txtmYY.Text = CStr(CInt(st.Year)).PadLeft(4, "0")
                Me.txtmHH.Text = CStr(CInt(st.Hour)).PadLeft(2, "0")
                Me.txtmMM.Text = CStr(CInt(st.Minute)).PadLeft(2, "0")
            End If

            Me.txtmDD.BackColor = Color.Black
            Me.txtmMO.BackColor = Color.Black
            Me.txtmYY.BackColor = Color.Black
            Me.txtmHH.BackColor = Color.Black
            Me.txtmMM.BackColor = Color.Black
            Me.txtmSN.BackColor = Color.Gray
            Me.txtmSN.Enabled = False

            Me.cmd1.Visible = True
            Me.cmd1.Enabled = True

        Case STS.RESTORE

            ' Recovery subfolders are listed by name only, with the PATH_RECOVERY prefix removed,
            ' sorted by app_BubbleSort, and the first one is preselected.
            Dim dirs() As String = System.IO.Directory.GetDirectories(PATH_RECOVERY)
            Call app_BubbleSort(dirs)

            AllMenuButtonDisabled()
            fMain.lst.Items.Clear()
            For i As Integer = 0 To dirs.Length - 1
                fMain.lst.Items.Add(dirs(i).Substring(PATH_RECOVERY.Length))
            Next
            fMain.lst.SelectedIndex = 0
            fMain.lst.Visible = True
            fMain.lst.BringToFront()
            fMain.lst.Focus()

            Me.cmd1.Visible = True
            Me.cmd1.Enabled = True

        Case STS.INSTALL

            Dim ret As Integer = 0

            AllMenuButtonDisabled()
            Application.DoEvents()
            ' A result of -1 goes back to the menu and 1 starts the install at once. Any other
            ' value keeps the INSTALL state, where OK handles the selected list entry.
            ret = app_SelectZIPPacket()
            Application.DoEvents()

            Select Case ret

                Case -1
                    intSts = STS.MENU
                    Call Layout()

                Case 1
                    Call StartInstall()

            End Select

    End Select

End Sub

''' <summary>
''' Disables only the six menu buttons and leaves cmd0 and cmd1 unchanged.
''' </summary>
Private Sub AllMenuButtonDisabled()
    Me.btn1.Enabled = False
    Me.btn2.Enabled = False
    Me.btn3.Enabled = False
    Me.btn4.Enabled = False
    Me.btn5.Enabled = False
    Me.btn6.Enabled = False
End Sub

''' <summary>
''' Enables menu buttons from what is on storage. Install needs any of: files in the download
''' folder; R1234YFapp.exe in the install folder; nk*.bin or splashnew.bmp there with at most two
''' files. Upgrade needs any file in the upgrade folder, and backup needs the unit application.
''' Missing folders are logged to the debug list.
''' </summary>
Private Sub StatusCommandButton(Optional ByVal quale As Integer = -1)

    ' Install starts disabled, and any one of the conditions below can enable it.
    Me.btn1.Enabled = False

    gidRetVal = app_ExistDir(PATH_INSTALL)
    If gidRetVal <> RETVAL.Ok Then
        fMain.lstDbg.Items.Insert(0, gidRetVal.ToString & " " & PATH_INSTALL)
    Else
        Dim filesInst() As String = Directory.GetFiles(PATH_INSTALL)
        If Directory.Exists(PATH_DOWNLOAD) Then
            Dim files() As String = Directory.GetFiles(PATH_DOWNLOAD)
            If files.Length > 0 Then
                btn1.Enabled = True
            End If
        End If
        '2014_07-22 Modified cause if the download or install file 1234F is deleted the program is blocked and can not back on this installer button
        If filesInst.Length > 0 Then
            gidRetVal = app_ExistFile(PATH_INSTALL & "R1234YFapp.exe")
            If gidRetVal = RETVAL.Ok Then btn1.Enabled = True
            If (app_ExistFiles(PATH_INSTALL, "nk*.bin") = RETVAL.Ok Or _
               File.Exists(PATH_INSTALL & "splashnew.bmp")) AndAlso _
               Directory.GetFiles(PATH_INSTALL).Length <= 2 Then btn1.Enabled = True

        End If

    End If

    ' Both outcomes set the same caption, and a missing unit folder is only logged.
    gidRetVal = app_ExistDir("NANDFlash\ac\")
    If gidRetVal <> RETVAL.Ok Then
        fMain.lstDbg.Items.Insert(0, gidRetVal.ToString & " NANDFlash\ac\")
        btn1.Text = "INSTALL"
    Else
        btn1.Text = "INSTALL"
    End If

    ' Files directly under NANDFlash\ give a success message when the finished action was an
    ' install, and otherwise a warning that an installation is in progress. GetFiles is not
    ' recursive, so files in NANDFlash\ac\ do not count here.
    Dim files1() As String = Directory.GetFiles("NANDFlash\")
    If files1.Length > 0 Then
        If quale = CTL.BTNINSTALL Then
            Me.cmd0.Enabled = True
            Me.cmd1.Enabled = True
            app_MsgBox("INSTALL" & vbLf & "Installation completed successfully" & vbLf & "Press OK to continue", MSGBOXTYP.INFO)
            lblMessageUser.Visible = True
            'ELIMINATA LA MANCATA POSSIBILITA' DI ESEGUIRE UN NUOVO UPGRADE QUANDO LA CARTELLA NANDFLASH NON E' VUOTA
        Else
            app_MsgBox("ATTENTION!!" & vbLf & _
                       "Installation already in progress" & vbLf & _
                       "Press OK to continue", MSGBOXTYP.INFO)
        End If
    End If

    Me.btn2.Enabled = False
    gidRetVal = app_ExistDir(PATH_UPGRADE)
    If gidRetVal <> RETVAL.Ok Then
        fMain.lstDbg.Items.Insert(0, gidRetVal.ToString & " " & PATH_UPGRADE)
    Else
        gidRetVal = app_ExistFiles(PATH_UPGRADE, "*.*")
        If gidRetVal = RETVAL.Ok Then Me.btn2.Enabled = True
    End If

    Me.btn3.Enabled = False
    If app_ExistFile("NANDFlash\ac\R1234YFapp.exe") = RETVAL.Ok Then
        Me.btn3.Enabled = True
    End If

    ' Date/time and serial editing depend on gblnIoOk.
    If gblnIoOk = True Then
        Me.btn4.Enabled = True
        Me.btn5.Enabled = True
    Else
        Me.btn4.Enabled = False
        Me.btn5.Enabled = False
    End If

    Me.btn6.Enabled = False
    gidRetVal = app_ExistDir(PATH_RECOVERY)
    If gidRetVal <> RETVAL.Ok Then
        fMain.lstDbg.Items.Insert(0, gidRetVal.ToString & " " & PATH_RECOVERY)
    Else
        Dim dirs() As String = Directory.GetDirectories(PATH_RECOVERY)
        If dirs.Length > 0 Then Me.btn6.Enabled = False
    End If

End Sub

''' <summary>
''' Lets pending UI messages be processed.
''' </summary>
Public Sub Done()

    Application.DoEvents()
End Sub


Private Sub pnlMsgBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)

End Sub


''' <summary>
''' Checks an 11-character serial: position 0 not a space, positions 1–2 numeric and at least 10,
''' positions 3–5 and 6–8 numeric and above 0, and positions 9–10 not both spaces. Any other length
''' returns False. For example, 'A12001002XY' passes and 'A09001002XY' fails on 09.
''' </summary>
Private Function SetSerialNumber(ByVal strSN As String) As Boolean

    'SN  2 xx yyyy 

    Dim boo As Boolean

    Dim str As String
    Dim tmp As String
    Dim val As Integer

    boo = False

    str = strSN

    If str.Length = 11 Then

        'digit 2
        tmp = str.Substring(0, 1)
        If tmp = " " Then
            boo = False
        Else
            boo = True
        End If

        'digit 2 SN
        If boo Then
            boo = False
            tmp = str.Substring(1, 2)
            If (app_IsNumericString(tmp)) Then
                val = CInt(tmp)
                If val >= 10 Then
                    boo = True
                End If
            End If
        End If

        'digit 3  SN
        If boo Then
            boo = False
            tmp = str.Substring(3, 3)
            If (app_IsNumericString(tmp)) Then
                val = CInt(tmp)
                If val > 0 Then
                    boo = True
                End If
            End If
        End If

        If boo Then
            boo = False
            tmp = str.Substring(6, 3)
            If (app_IsNumericString(tmp)) Then
                val = CInt(tmp)
                If val > 0 Then
                    boo = True
                End If
            End If
        End If

        If boo Then
            tmp = str.Substring(9, 2)
            If tmp = "  " Then
                boo = False
            Else
                boo = True
            End If
        End If

    End If

    Return boo

End Function


''' <summary>
''' Checks a 13-character serial: position 0 not a space, positions 3–4 numeric and at least 10,
''' positions 5–6 between 1 and 52, and positions 7–12 numeric and above 0. Other lengths return
''' False. For example, 'ABC2315000042' passes, while 'ABC2353000042' fails on week 53.
''' </summary>
Private Function SetNewSerialNumber(ByVal strSN As String) As Boolean

    'SN  2 xx yyyy 

    Dim boo As Boolean

    Dim str As String
    Dim tmp As String
    Dim val As Integer

    boo = False

    str = strSN

    If str.Length = 13 Then

        'digit 2,1
        tmp = str.Substring(0, 1)
        If tmp = " " Then
            boo = False
        Else
            boo = True
        End If
        If boo Then
            tmp = str.Substring(1, 2)
            If tmp = " " Then
                boo = False
            End If
        End If


        'digit 2 year SN
        If boo Then
            boo = False
            tmp = str.Substring(3, 2) '2 caratteri successiv al primo
            If (app_IsNumericString(tmp)) Then
                val = CInt(tmp)
                If val >= 10 Then
                    boo = True
                End If
            End If
        End If

        'digit 3  SN week
        If boo Then
            boo = False
            tmp = str.Substring(5, 2)
            If (app_IsNumericString(tmp)) Then
                val = CInt(tmp)
                If val > 0 And val < 53 Then
                    boo = True
                End If
            End If
        End If

        If boo Then
            boo = False
            tmp = str.Substring(7, 6)
            If (app_IsNumericString(tmp)) Then
                val = CInt(tmp)
                If val > 0 Then
                    boo = True
                End If
            End If
        End If

    End If

    Return boo

End Function

''' <summary>
''' Checks the boxes in the order day, month, year, minute, hour, and stops at the first bad field,
''' returning False. Trailing spaces are trimmed before the numeric test. Valid values go to the
''' system clock for APPLICATION, or else to the EEPROM factory time.
''' </summary>
Private Function SetDateTime() As Boolean

    Dim DD As Integer
    Dim MO As Integer
    Dim YY As Integer
    Dim HH As Integer
    Dim MM As Integer
    Dim ret As Boolean

    Dim boo As Boolean = False
    Dim tmp As String
    Dim val As Integer
    Dim second As Integer = 0


    'DD
    tmp = CStr(Me.txtmDD.Text).TrimEnd(" "c)
    If (app_IsNumericString(tmp)) Then
        val = CInt(tmp)
        ' Day 1–31 is checked alone. The month length is left to the DateTime constructor, and the
        ' Catch below reports its exception.
        boo = IIf(val > 0 And val < 32, True, False)
        If boo Then
            DD = val
        End If
    End If

    'MM
    If boo Then
        tmp = CStr(Me.txtmMO.Text).TrimEnd(" "c)
        If (app_IsNumericString(tmp)) Then
            val = CInt(tmp)
            boo = IIf(val > 0 And val < 13, True, False)
            If boo Then
                MO = val
            End If
        End If
    End If

    'YY
    If boo Then
        tmp = CStr(Me.txtmYY.Text).TrimEnd(" "c)
        If (app_IsNumericString(tmp)) Then
            val = CInt(tmp)
            ' The year must lie between 2000 and 2049.
            boo = IIf(val > 1999 And val < 2050, True, False)
            If boo Then
                YY = val
            End If
        End If
    End If

    'MM
    If boo Then
        tmp = CStr(Me.txtmMM.Text).TrimEnd(" "c)
        If (app_IsNumericString(tmp)) Then
            val = CInt(tmp)
            boo = IIf(val >= 0 And val < 60, True, False)
            If boo Then
                MM = val
            End If
        End If
    End If

    'HH
    If boo Then
        tmp = CStr(Me.txtmHH.Text).TrimEnd(" "c)
        If (app_IsNumericString(tmp)) Then
            val = CInt(tmp)
            boo = IIf(val >= 0 And val < 24, True, False)
            If boo Then
                HH = val
            End If
        End If
    End If

    If boo Then

        Try
            If gDateType = DATETYPE.APPLICATION Then
                ' Seconds are set to 0, and assigning VB's Today and TimeOfDay sets the device's
                ' system date and time.
                Dim dts As DateTime = New DateTime(YY, MO, DD, HH, MM, second)
                Today = dts.Date
                TimeOfDay = dts
            Else

                Dim sTime As SYSTEMTIME
                sTime.Day = CShort(DD)
                sTime.Month = CShort(MO)
                sTime.Year = CShort(YY)
                sTime.Hour = CShort(HH)
                sTime.Minute = CShort(MM)
                If Not eepromSetFactoryTime(sTime) Then
                    Call app_MsgBox("Set Date/Time Error", MSGBOXTYP.ALARM)
                End If
                ' For a production date, product registration is cleared after the factory time is
                ' written, and each EEPROM failure shows its own message.
                If Not eepromSetProductRegistration(False) Then
                    Call app_MsgBox("Set Product Registration Error", MSGBOXTYP.ALARM)
                End If
            End If
        Catch
            Call app_MsgBox("Set Date/Time Error", MSGBOXTYP.ALARM)
        End Try

    End If

    ret = boo

    Return ret

End Function


''' <summary>
''' One-shot resume: the timer disables itself on the first tick, and the handler then refreshes
''' gblnUnitEmpty and gblnSplashPresent. It runs app_Reset and app_Install and returns to the menu
''' with the install buttons disabled.
''' </summary>
Private Sub tmr_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmr.Tick


    Me.tmr.Enabled = False
    AllMenuButtonDisabled()
    Call app_MsgBox("Continue procedure" & vbLf & "from previous installation." & vbLf & "Please follow on-screen messages" & vbLf & "Press OK to continue", MSGBOXTYP.INFO)
    Application.DoEvents()
    'all exit status from dipendent scripts os to set gblnUnitEmpty is done here. So....
    Dim files() As String = Directory.GetFiles("NANDFlash\ac\")
    If files.Length = 0 Then
        gblnUnitEmpty = True
    Else
        gblnUnitEmpty = False
    End If
    ' 'splashnew.bmp'.ToLower is already lower case, so the names checked are
    ' NANDFlash\ac\splashnew.bmp and NANDFlash\splashnew.bmp.
    If File.Exists("NANDFlash\ac\" & "splashnew.bmp".ToLower) Or File.Exists("NANDFlash\" & "splashnew.bmp".ToLower) Then
        gblnSplashPresent = True
    Else
        gblnSplashPresent = False
    End If
    gidRetVal = app_Reset()
    Application.DoEvents()
    fMain.lstDbg.Items.Insert(0, "INSTALL...")
    fMain.lstDbg.Refresh()
    gidRetVal = app_Install()
    fMain.lstDbg.Items.Insert(0, gidRetVal.ToString)
    intSts = STS.MENU
    Call Layout(CTL.BTNINSTALL)

End Sub

End Class
