' Main window of the app: the first Load hides the cursor, builds the shared fonts, brushes and
' gGra, and starts wStby_Automa. The first Paint sets the background and makes the next
' wStby_Automa call. KeyDown filters each key and forwards the survivors to io_Notify. A tap on
' the logo or btnEsc pauses the IO side and asks whether to exit; OK calls Done, which stops the
' threads and disposes the shared objects. Init must run before keys arrive because it creates
' tmrBeep. The remote-assistance timer acts on the flag files RA.txt and RD.txt.
Imports System.IO

Partial Public Class frmMain
    ''' <summary>
    ''' Created once, on the first Load, with this form as its owner.
    ''' </summary>
    Dim fmsgWin As fmsgWindow 'CLS_MessageWindow

    ''' <summary>
    ''' While True, the logo/exit path returns at once without pausing IO or asking anything.
    ''' </summary>
    Dim blnStress As Boolean
    Dim intPhaseStress As Integer          'fase inteveento

    Dim blnEnableKey As Boolean

    ''' <summary>
    ''' Area filled red (with "RC") or with the background by tmrRemoteAssitance_Tick to show or
    ''' hide the remote-control marker.
    ''' </summary>
    Dim rcRemote As System.Drawing.Rectangle
    Dim sfnc As System.Drawing.StringFormat

    ''' <summary>
    ''' Created in Init. KeyDown enables it when BEEP_ON_KEYPRESS is "1"; its first tick calls
    ''' VALVE_CLOSE and disables it, so there is one tick about 100 ms after the key.
    ''' </summary>
    Friend WithEvents tmrBeep As System.Windows.Forms.Timer
    Friend WithEvents tmrRemoteAssitance As System.Windows.Forms.Timer


	''' <summary>
	''' Dispatches on the Tag that Init assigns, so the sender must be a Button. picLogo_MouseDown
	''' passes btnEsc to reach the PICLOGO path.
	''' </summary>
	Public Sub BtnDbg_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnTest.Click, btnEsc.Click, Button1.Click

		'----------------------------------------------------------------------------------------------------
		'	Tag
		'----------------------------------------------------------------------------------------------------
		Select Case CType(CType(sender, Button).Tag, Integer)

			' The IO side is paused before the modal question so nothing runs while it waits. OK
			' shuts down; Cancel undoes each step in reverse order.
			Case wMain.CTLBASE.PICLOGO		'-1		dbg esci solo con tap immagine/logo
				If blnStress Then Exit Sub

				Dim sts As Integer
				'se sono in standby mi metto in idle (serve per timer leds)
				If gPag = PAG.STBY Then
					sts = wMain.intStsMain
					wMain.intStsMain = wMain.STSMAIN.idle
				End If

                ' Order: switch to the IDLE procedure first, then stop the IO thread. The Cancel
                ' branch selects STANDBY and then restarts the thread.
                io_GoProcedure(IOPROC.IDLE, 0)
                Application.DoEvents()
                io_VaiThread(False)
                Application.DoEvents()

				Dim dlgrslt As DialogResult
				dlgrslt = MessageBox.Show("Uscita", "testce", MessageBoxButtons.OKCancel, MessageBoxIcon.Asterisk, MessageBoxDefaultButton.Button1)

				If dlgrslt = DialogResult.OK Then
                    ' Done runs before Close because it stops the IO threads and disposes the
                    ' shared drawing objects.
                    Done()
					Me.Close()

                Else
					If gPag = PAG.STBY Then wMain.intStsMain = sts
					' Cancel always returns to the STANDBY procedure, whatever page was showing.
					io_GoProcedure(IOPROC.STANDBY, 0)
					Application.DoEvents()
					io_VaiThread(True)
					Application.DoEvents()
				End If

            ' BTNTEST has no action.
            Case wMain.CTLBASE.BTNTEST		'-2		dbg

        End Select

    End Sub


    Private Sub frmMain_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Static flag, so the setup runs only on the first Load event.
        Static blnInit As Boolean = True


        If blnInit Then
			blnInit = False

			System.Windows.Forms.Cursor.Hide()

			' gGra lets Paint and the remote timer draw outside a PaintEventArgs; Done disposes
			' it.
			gGra = Me.CreateGraphics

            gFnt = New Font(gstrFontUsed, 8.0, FontStyle.Regular)
			gFntCN10 = New Font(gstrFontUsed, 10.0, FontStyle.Bold)
			gBruGreen = New SolidBrush(Color.Green)
			gBruRed = New SolidBrush(Color.Red)
            gBruBlu = New SolidBrush(Color.Blue)
            gBruBlack = New SolidBrush(Color.Black)
            gBruWhite = New SolidBrush(Color.White)
            gBruGray = New SolidBrush(Color.Gray)
            gPen = New Pen(Color.White)


            fmsgWin = New fmsgWindow(Me)

            ' First automaton step; the first Paint makes the (2, 3, -1) call.
            wMain.wStby_Automa(1, -1, -1)
		End If


	End Sub

	''' <summary>
	''' Draws straight on gGra. Order: service texts, then version and date on standby, then
	''' one-time setup, then the bottom band.
	''' </summary>
	Private Sub frmMain_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles MyBase.Paint
		Static blnInit As Boolean = True

        If gblnAsanetProcedure Then
            ' The Asanet text is drawn only when an order is set and the ASANET page is not
            ' showing.
            If AsanetRunningService.ordine = "" Then
            ElseIf gPag = PAG.ASANET Then
            Else
                app_PaintAsanetService(GMODEDRAW.TESTO, AsanetRunningService)
            End If
        End If
        If gblnIXTEVIOTask Then
            app_PaintIXTEVIOService(GMODEDRAW.TESTO)
        End If

        If gPag = PAG.STBY Then
            app_PaintVersion(GMODEDRAW.TESTO)
            app_PaintDataOra(GMODEDRAW.TESTO)
        End If

        If blnInit Then
			blnInit = False

			'BackColor Form
			Me.BackColor = gColBackground
			' gBruBack first exists here, so the first paint must happen before the band clearing,
			' the remote timer's hiding, or Done.
			gBruBack = New SolidBrush(gColBackground)


			wMain.wStby_Automa(2, 3, -1)


        End If


        ' Banner centred at x=160 over the cleared band from y=167 (50 high), with its text
        ' starting at y=157.
        If gblnShipMode Then
            Dim sfnc As New System.Drawing.StringFormat
            Dim rcClear As System.Drawing.Rectangle

            'pulisco
            rcClear = New System.Drawing.Rectangle(1, 167, 316, 50)
            gGra.FillRectangle(gBruBack, rcClear)

            sfnc.Alignment = StringAlignment.Center
            Using fntShip As New Font(gstrFontUsed, 30.0, FontStyle.Bold)
                gGra.DrawString("Ship mode", fntShip, gBruWhite, 160, 157, sfnc)
            End Using
        End If

        ' A value of 0 or more means a test is running, and the index is shown 1-based. Example:
        ' gintProductionTest=2 with a 5-step sequence gives "Production Test #3/5"; + binds before
        ' &, so 2+1 is computed first. The whole screen is cleared first.
        If gintProductionTest >= 0 Then
            Dim sfnc As System.Drawing.StringFormat
            Dim rcClear As System.Drawing.Rectangle

            'pulisco
            rcClear = New System.Drawing.Rectangle(1, 1, 316, 240)
            gGra.FillRectangle(gBruBack, rcClear)

            sfnc = New System.Drawing.StringFormat
            ' The bottom band (1,167,316,50) is cleared on every paint, except under the ship-mode banner.
            rcClear = New System.Drawing.Rectangle(1, 167, 316, 50)
            gGra.FillRectangle(gBruBack, rcClear)
            sfnc.Alignment = StringAlignment.Center

            Using fntTest As New Font("Courier New", 20.0, FontStyle.Bold)
                gGra.DrawString("Production Test #" & gintProductionTest + 1 & "/" & aEmeaProductionTestsSequence.Length, fntTest, gBruWhite, rcClear, sfnc)
            End Using
        ElseIf Not gblnShipMode Then
            Dim rcClear As System.Drawing.Rectangle
            rcClear = New System.Drawing.Rectangle(1, 167, 316, 50)
            gGra.FillRectangle(gBruBack, rcClear)

        End If
    End Sub
	Private Sub frmMain_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseMove

	End Sub

	Private Sub frmMain_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles MyBase.MouseDown

	End Sub

    Private Sub picLogo_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles picLogo.MouseDown
        Dim bmpLogo As Bitmap = DirectCast(Me.picLogo.Image, Bitmap)
        Dim pixel As Color = bmpLogo.GetPixel(e.X, e.Y)
        ' The tap on the logo is the hidden debug "Esci" button (both carry CTLBASE.PICLOGO).
        BtnDbg_Click(btnEsc, e)
    End Sub
    Private Sub frmMain_ControlRemoved(ByVal sender As Object, ByVal e As ControlEventArgs) Handles MyBase.ControlRemoved
        ' Mono leaves the keyboard on a control taken off the form (CE gives it back to the form).
        If e.Control.ContainsFocus Then Me.Focus()
    End Sub
    Protected Overrides Function ProcessDialogKey(ByVal keyData As Keys) As Boolean
        ' The keypad's arrows reach the pages as keys (as on CE); Mono would move the focus with them instead.
        If (keyData And Keys.KeyCode) >= Keys.Left And (keyData And Keys.KeyCode) <= Keys.Down Then Return False
        Return MyBase.ProcessDialogKey(keyData)
    End Function
    Private Sub frmMain_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyUp
        blnEnableKey = False
    End Sub

	''' <summary>
	''' Filters run in order: disabled keyboard, repeat latch, beep, clsSipMobile focus, one-shot
	''' internal button, Ctrl+F1, multi-edit arrows. A key that passes them all goes to io_Notify.
	''' </summary>
	Public Sub frmMain_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyBase.KeyDown
        Dim NoTextBox As Boolean = False
        ' Dropped before the repeat latch is touched.
        If gblnKeyboardDisabled Then Exit Sub
        ' Controls lists direct children only, so a clsEditMobile nested in a panel does not
        ' count.
        For Each ctrl As Control In fMain.Controls
            If ctrl.Focused Then
                If TypeOf ctrl Is clsEditMobile Then
                    NoTextBox = True
                    Exit For
                End If
            End If
        Next

        ' Auto-repeat is dropped until KeyUp clears blnEnableKey, except while a clsEditMobile has
        ' focus. Ctrl held for Ctrl+F1 is no key held down.
        If Not NoTextBox And e.KeyCode <> Keys.ControlKey Then
            If blnEnableKey Then Exit Sub
            blnEnableKey = True
        End If
        Dim strIni As String
        strIni = gauIni(gauINItag.BEEP_ON_KEYPRESS).Val
        If strIni = "1" Then
            tmrBeep.Enabled = True
        End If


        ' With a clsSipMobile focused, every key but F7 is left to it and never reaches io_Notify.
        For Each ctrl As Control In fMain.Controls
            If ctrl.Focused Then
                If TypeOf ctrl Is clsSipMobile Then

                    If Not e.KeyValue = Keys.F7 Then ' gestisce solo F7 (aggiorna)
                        e.Handled = False
                        Exit Sub
                    End If
                End If
            End If
        Next

        ' Consumes exactly one KeyDown. It comes after the beep, so that key still beeps.
        If gblnInternalButton Then
            gblnInternalButton = False
            Exit Sub
        End If
        ' KeyCode: Mono's KeyValue keeps the modifier bits (Ctrl+F1 = &H20070), .NET's is the key alone.
        Select Case CInt(e.KeyCode)
            ' Ctrl+F1 saves a capture named after the gPag enum, on \SDMemory\ or else \USBDisk\.
            ' If <name>.jpg exists, _000, _001… are tried in turn. Example: STBY.jpg and
            ' STBY_000.jpg exist, so STBY_001 is used. Plain F1 goes on as a normal key.
            Case 112    ' F1 HELP
                If e.Modifiers = Keys.Control Then
                    Dim strPath As String = Nothing
                    Dim blnFileNameok As Boolean
                    If Directory.Exists("\SDMemory\") Then strPath = "\SDMemory\" Else strPath = "\USBDisk\"
                    If Directory.Exists(strPath) Then
                        Dim strFile As String
                        strFile = gPag.ToString
                        Dim strFileName As String = strPath & strFile
                        If File.Exists(strFileName & ".jpg") Then 'esiste file sulla usb
                            Dim sign As Integer = -1
                            Do
                                sign = sign + 1
                                strFileName = (strPath & strFile & "_" & sign.ToString.PadLeft(3, "0"c))
                                blnFileNameok = File.Exists(strFileName & ".jpg")
                            Loop While (blnFileNameok = True)
                        End If
                        app_CatturaForm(Me, strFileName, True)
                    Else
                        MessageBox.Show("Please insert External Device")
                    End If
                    ' Handled and returned even when no device was found, so Ctrl+F1 never reaches
                    ' io_Notify.
                    e.Handled = True
                    Return
                End If
            Case 117
                If gPag <> PAG.KEYPAD And gPag <> PAG.INITPAGE Then
                End If

		End Select

        ' problemi scroll combo e String Compare Ordinal
        Dim i As Integer
        i = e.KeyValue


        ' Up/Down on a focused non-Button child become Shift+Tab/Tab and are consumed. A focused
        ' Button is skipped, so the key falls through to io_Notify.
        If gMultiEdit Then
            If e.KeyValue = Keys.Up Or e.KeyValue = Keys.Down Then
                For n As Integer = 0 To fMain.Controls.Count - 1

                    If fMain.Controls.Item(n).Focused Then
                        If TypeOf fMain.Controls.Item(n) Is Button Then
                            Continue For
                        End If
                        If e.KeyValue = Keys.Up Then
                            ce_SendKey(Keys.Tab, True)      'simula SHIFT+TAB
                        Else
                            ce_SendKey(Keys.Tab, False)     'simula TAB
                        End If
                        e.Handled = True
                        Return
                    End If
                Next
            End If
        End If

        ' KeyValue is stored and forwarded, not KeyCode.
        gLastKeyDown = i


        io_Notify(IONOTIFY.KEYB, i, 0, 0)

        e.Handled = False
    End Sub

    Private Sub pnlMsgBox_Paint(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pnlMsgBox.Paint
        ' Only ALARM and INFO boxes carry a bitmap. The target rectangle is the bitmap's own size
        ' at Leftbmp/Topbmp, so it is not scaled. Pixels of the key colour are left undrawn.
        If uMsgBox.type = MSGBOXTYP.ALARM Or uMsgBox.type = MSGBOXTYP.INFO Then
            Dim g As Graphics = e.Graphics
            Dim rectSource As Rectangle
            Dim iaAttr As Imaging.ImageAttributes

            iaAttr = New Imaging.ImageAttributes
            rectSource = New Rectangle(uMsgBox.Leftbmp, uMsgBox.Topbmp, uMsgBox.bmp.Width, uMsgBox.bmp.Height)

            iaAttr.SetColorKey(Color.FromArgb(252, 254, 252), Color.FromArgb(252, 254, 252))
            g.DrawImage(uMsgBox.bmp, rectSource, 0, 0, uMsgBox.bmp.Width, uMsgBox.bmp.Height, GraphicsUnit.Pixel, iaAttr)
        End If
    End Sub


	''' <summary>
	''' Sets the Tag values BtnDbg_Click switches on, and creates both timers disabled. It also
	''' deletes any leftover RA/RD flag files, since the remote tick acts on their mere presence.
	''' </summary>
	Public Sub Init()

		'tag property (values associated to control used by automation)
		btnEsc.Tag = wMain.CTLBASE.PICLOGO
        btnTest.Tag = wMain.CTLBASE.BTNTEST
        lblCount.Tag = wMain.CTLBASE.LBLCOUNT
        picLogo.Tag = wMain.CTLBASE.PICLOGO
        lblCount.Tag = wMain.CTLBASE.LBLCOUNT
        lblDbg1.Tag = wMain.CTLBASE.LBLDBG1
        lblDbg2.Tag = wMain.CTLBASE.LBLDBG2
        lblDbgString.Tag = wMain.CTLBASE.LBLDBGSTRING
        picLogoIXTEVIO.Tag = wMain.CTLBASE.PICDXP
        pnlMsgBox.Tag = wMain.CTLBASE.PNLMSGBOX
        lblMsgBottom.Tag = wMain.CTLBASE.LBLMSGBOTTOM
        lblMsgBox.Tag = wMain.CTLBASE.LBLMSGBOX
		pgb.Tag = wMain.CTLBASE.PGB

		'----------------------------------------------------------------------------------------------------
		'	Top e Bottom
		'----------------------------------------------------------------------------------------------------
		picTop.Tag = wMain.CTLBASE.PICTOP
		picBottom.Tag = wMain.CTLBASE.PICBOTTOM

        'BEEP
        tmrBeep = New Timer
        tmrBeep.Interval = 100
        tmrBeep.Enabled = False
        If File.Exists("\NandFlash\ac\" & "RA" & ".txt") Then File.Delete("\NandFlash\ac\" & "RA" & ".txt")
        If File.Exists("\NandFlash\ac\" & "RD" & ".txt") Then File.Delete("\NandFlash\ac\" & "RD" & ".txt")

        tmrRemoteAssitance = New Timer
        tmrRemoteAssitance.Interval = 300
        tmrRemoteAssitance.Enabled = False


        If (Not (IsNothing(gBmpLogo))) Then
            ' Centres the logo. Example: form width 320 and logo width 200 give Left 60; an odd
            ' difference is a .5 result, rounded when stored in the Integer.
            fMain.picLogo.Left = (fMain.Width - gBmpLogo.Width) / 2
            fMain.picLogo.Width = gBmpLogo.Width
            fMain.picLogo.Image = gBmpLogo
        End If

        If (Not (IsNothing(gBmpIXTEVIOLogo))) Then
            fMain.picLogoIXTEVIO.Image = gBmpIXTEVIOLogo
        End If


		If gblnIoOk Then
		End If

        picTop.BackColor = gColBackground			'10.04
		picBottom.BackColor = gColBackground


	End Sub

	''' <summary>
	''' Disables the base controls so none of them takes input, and clears gblnModeLayout.
	''' </summary>
	Public Sub LayoutInit()

        pnlMsgBox.Enabled = False		'12.03.2008
		pgb.Enabled = False				'12.03.2008

		gblnModeLayout = False


        btnTest.Enabled = False			'09.10.2007 (errore: INIT PRODUZIONE: errore sempre "IO" InitBios)
        Button1.Enabled = False
        btnEsc.Enabled = False

		lblDbg.Enabled = False

		lblCount.Enabled = False

        lblDbg1.Enabled = False
        lblDbg2.Enabled = False
        lblDbgString.Enabled = False
        lblMsgBottom.Enabled = False
        picLogoIXTEVIO.Enabled = False
        picTop.Enabled = False
        picBottom.Enabled = False

    End Sub

    ''' <summary>
    ''' Stops the remote timer, the IO thread and the DLL thread before disposing the shared
    ''' objects. gBruBack comes from the first Paint. Nothing shown recreates these objects
    ''' afterwards.
    ''' </summary>
    Public Sub Done()
        tmrRemoteAssitance.Enabled = False
        io_VaiThread(False)
        Application.DoEvents()
        io_EndThreadDll()
        Application.DoEvents()
        gFnt.Dispose()
        gFntCN10.Dispose()

        gPen.Dispose()

        gBruGreen.Dispose()
        gBruRed.Dispose()
        gBruBlu.Dispose()

        gBruBlack.Dispose()
        gBruBack.Dispose()
        gBruWhite.Dispose()

        gGra.Dispose()
    End Sub

    Private Sub pnlMsgBox_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlMsgBox.Resize

    End Sub

    Private Sub pnlMsgBox_Validated(ByVal sender As Object, ByVal e As System.EventArgs) Handles pnlMsgBox.Validated

    End Sub

    Private Sub tmrBeep_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrBeep.Tick
        ' Single tick: VALVE_CLOSE, then the timer turns itself off.
        io_IoUtility(IOUTILITY.VALVE_CLOSE, "", -1, -1, -1)
        tmrBeep.Enabled = False

    End Sub

    ''' <summary>
    ''' With RA.txt present, each tick reads one ADC channel, from B1_REFRIGERANTE upward and
    ''' wrapping when adcc reaches last, so last is never read. It then calls app_RemoteAssistance.
    ''' RD.txt triggers app_RemoteDesktop.
    ''' </summary>
    Private Sub tmrRemoteAssitance_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles tmrRemoteAssitance.Tick
        If File.Exists("\NANDFlash\ac\" & "RA" & ".txt") Then
            Static intCtIORead As Integer = 0
            Static adcc As ADCVAL = ADCVAL.B1_REFRIGERANTE
            If adcc = ADCVAL.last Then adcc = ADCVAL.B1_REFRIGERANTE
            app_ReadADC(adcc)
            adcc = adcc + 1
            app_RemoteAssistance()
        End If
        If File.Exists("\NANDFlash\ac\" & "RD" & ".txt") Then
            app_RemoteDesktop()
        End If
        ' gblnDrawRemote makes the marker draw once when a flag appears and clear once when both
        ' are gone, not on every 300 ms tick.
        If File.Exists("\NANDFlash\ac\" & "RA" & ".txt") Or File.Exists("\NANDFlash\ac\" & "RD" & ".txt") Then
            If (Not gblnDrawRemote) Then
                gblnDrawRemote = True
                gGra.FillRectangle(gBruRed, rcRemote)
                gGra.DrawString("RC", gFnt, gBruWhite, 5, -1, sfnc)
            End If
        ElseIf (Not File.Exists("\NANDFlash\ac\" & "RA" & ".txt") And Not File.Exists("\NANDFlash\ac\" & "RD" & ".txt")) Then
            If gblnDrawRemote Then
                gblnDrawRemote = False
                gGra.FillRectangle(gBruBack, rcRemote)
            End If
        End If

    End Sub

End Class
