' Runs the VDA pressure test page as a state machine driven by repeated calls to
' wVDAPressureTest_Automa, which takes a mode (1 reset, 2 force a state, 3 a pressed control
' index, 4 an I/O message with its option word). Each call first reacts to the message (phase
' start, timing ticks, procedure completion), then runs the state loop on intSts. The loop repeats
' within one call only when a state sets blnInterno; otherwise it returns and waits for the next
' call. CtlSetup creates the title and OK/Esc buttons in LAYOUT, user answers go back to the
' procedure through io_SetValue, and done moves on to the page returned by app_GotoPag.
Imports R1234YFapp.modIo
Imports R1234YFapp.modApp
Imports R1234YFapp.modAppLayout
Imports R1234YFapp.modLingue
Imports R1234YFapp.modMain


Module wVDAPressureTest
  ''' <summary>
  ''' Values index gCtl.Ctl; last is one past the final control, so setup and hide loops cover
  ''' indices 0 to last - 1.
  ''' </summary>
  Private Enum CTL
    LBLTITLE
    BTNESC
    BTNOK

    last
  End Enum
  ''' <summary>
  ''' Normal order is init, LAYOUT, STARTPROCEDURE, RUNPROCEDURE, then WAITPHASE and EWID_WAITUSER
  ''' alternating, and finally LAYOUTFINALE, WAITFINALE, done.
  ''' </summary>
  Private Enum STS
    init
    LAYOUT
    STARTPROCEDURE
    RUNPROCEDURE
    WAITPHASE
    EWID_WAITUSER
    INPUT_USER
    LAYOUTFINALE
    WAITFINALE

    done
  End Enum
  ''' <summary>
  ''' Codes in the low 16 bits of _WARNING messages.
  ''' </summary>
  Private Enum VDAUSEREID
    VDAPRESSURE_STDBY = 0
    VDAPRESSURE_WAITFINALEVENT = 1
    GENERIC_PAUSE = 2
  End Enum
  ''' <summary>
  ''' Kept between calls; done sets it to -1, which matches no case, so later calls run no state
  ''' until mode 1 or 2 sets it again.
  ''' </summary>
  Private intSts As STS
  Private str As String
  ''' <summary>
  ''' Sizes the control array, sets text and layout for each control, then adds all of them hidden
  ''' to fMain inside SuspendLayout/ResumeLayout so the form lays out only once.
  ''' </summary>
  Private Function CtlSetup() As Integer
    Dim nIdx As Integer
    app_InitCtls(CTL.last - 1)

    nIdx = CTL.LBLTITLE
    gCtl.Ctl(nIdx).Text = lng_Gets(IDS.VDA_Pressure_Test)
    app_LayoutAndSetCtl(nIdx, CTLLAYOUTTYPE.TITLE, 10, 42, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

    nIdx = CTL.BTNESC
    gCtl.Ctl(nIdx).Text = lng_Gets(IDS.Esc)
    app_LayoutAndSetCtl(nIdx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

    nIdx = CTL.BTNOK
    gCtl.Ctl(nIdx).Text = lng_Gets(IDS.Ok)
    app_LayoutAndSetCtl(nIdx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

    With fMain
      .SuspendLayout()
      For nIdx = 0 To CTL.last - 1
        gCtl.Ctl(nIdx).ctl.Visible = False
        .Controls.Add(gCtl.Ctl(nIdx).ctl)
      Next
      .ResumeLayout(False)
    End With

  End Function
  Dim i As Integer
  Public Sub wVDAPressureTest_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
    Static sngFilterWeight As Single
    ' Starts at -2, which is never a real state, so the first state seen is always logged.
    Static lastintSts As Integer = -2
    Dim fase As FSID
    Dim msg As IOMSG
    Dim pagNext As PAG = PAG.init
    Dim nCtl As Integer = -1
    Dim nCtlOption As Integer
    Dim nCtlVisOption As Integer
    Dim blnInterno As Boolean

    ' -1 means no message, so the message handlers below do nothing unless mode 4 supplied one.
    msg = CType(-1, IOMSG) : nCtlOption = -1 : nCtlVisOption = -1

    If intMode = 1 Then
      intSts = STS.init
    End If
    If intMode = 2 Then
      intSts = CType(intParam, STS)
    End If
    If intMode = 3 Then
      nCtl = intParam
    End If
    If intMode = 4 Then
      msg = CType(intParam, IOMSG) : nCtlOption = intOption
    End If

    fMain.lblDbg.Text = "Sep=" & Io_strConvert(ADCVAL.P2_SEPARATORE, -999999.0F, False)
    fMain.lblCount.Text = "Lp=" & Io_strConvert(ADCVAL.P1_LP, -999999.0F, False)
    fMain.lblDbg1.Text = "Pb=" & Io_strConvert(ADCVAL.P3_BOMBOLA, -999999.0F, False)

    ' Every message except the one-second tick is written to the debug log.
    If msg > -1 AndAlso msg <> IOMSG.ORARIO1SEC Then
      io_DebugString("     !app MSG: " & msg.ToString, False)
    End If
    ' The option word is split: the high 16 bits are button flags (&H20000 shows Esc, &H10000
    ' shows OK) and the low 16 bits are the code. Example: &H30001 shows both buttons and leaves
    ' code 1.
    If msg = IOMSG._ERROR Or msg = IOMSG._WARNING Or msg = IOMSG.FASE_START Then
      nCtlVisOption = nCtlOption And &HFFFF0000
      nCtlOption = nCtlOption And &HFFFF
      gCtl.Ctl(CTL.BTNESC).ctl.Visible = nCtlVisOption And 131072
      gCtl.Ctl(CTL.BTNOK).ctl.Visible = nCtlVisOption And 65536
    End If

    ' A phase start resets the progress bar, shows the DLL string and puts an ellipsis in each
    ' debug label. Known phases hide every control except the title and wait; unknown phases show
    ' their name, and the page sign is "?" plus the number padded with "?" to three characters,
    ' e.g. phase 7 gives "?7??".
    If msg = IOMSG.FASE_START Then

      fase = CType(nCtlOption, FSID)
      app_GetProcPhase_RemoteAssistance(fase)

      If gblnPrgBarView Then
        app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
      End If

      io_DebugString("       *app PHA: " & fase.ToString, False)

      io_GetString(0, gstrMsgFromDll)

      fMain.lblDbgString.Text = gstrMsgFromDll

      fMain.lblDbg.Text = lng_Gets(IDS.punct_ELLIPSIS)
      fMain.lblCount.Text = lng_Gets(IDS.punct_ELLIPSIS)
      fMain.lblDbg1.Text = lng_Gets(IDS.punct_ELLIPSIS)
      fMain.lblDbg2.Text = lng_Gets(IDS.punct_ELLIPSIS)

      Select Case fase
        Case FSID.VDAPRESSURETEST_START
          app_PageSign("VPT")
          For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
          Next
          gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
          intSts = STS.WAITPHASE

        Case FSID.VDAPRESSURETEST_VENT
          app_PageSign("VPT")
          For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = False
          Next
          gCtl.Ctl(CTL.LBLTITLE).ctl.Text = lng_Gets(IDS.Vent_unit_in_progress_ELLIPSIS)
          gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
          intSts = STS.WAITPHASE
        Case Else
          str = "?" & CStr(CInt(fase)).PadRight(3, "?"c)
          app_PageSign(str)
          gCtl.Ctl(CTL.LBLTITLE).ctl.Text = fase.ToString
          gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
      End Select
    End If
    ' The total interval is stored and becomes the progress bar maximum; each one-second tick then
    ' shows elapsed/total.
    If msg = IOMSG.INTERVALTIME Then
      gstrTTime = nCtlOption
      fMain.lblDbg2.Text = gstrTTime
      app_ProgressBar(True, PROGRESSTYP.SETUP, 0, nCtlOption)
    End If
    If msg = IOMSG.ORARIO1SEC Then
      If gblnPrgBarView Then
        fMain.lblDbg2.Text = CStr(nCtlOption) & "/" & gstrTTime
        app_ProgressBar(True, PROGRESSTYP.VALUE, nCtlOption, 100)
      End If
    End If
    ' An option of 2 or more is kept as the abort code; gblnAbortProc is set only when the user
    ' did not abort, so the final screen can tell a skip from a failure. The jump to LAYOUTFINALE
    ' happens whatever the current state is.
    If msg = IOMSG.PROCEDURECOMPLETE Then
      If nCtlOption >= 2 Then
        gblnAbortProcId = nCtlOption
        If Not gblnAbortUser Then gblnAbortProc = True
      End If
      intSts = STS.LAYOUTFINALE
    End If

    Do

      blnInterno = False

      ' Lets the form process pending events before each state step.
      Application.DoEvents()

      If intSts <> lastintSts Then
        lastintSts = intSts
        io_DebugString("   #app STS: " & intSts.ToString, False)
      End If

      Select Case intSts
        Case STS.init
          app_TogliControlli(fMain, False)
          blnInterno = True
          intSts = STS.LAYOUT

        Case STS.LAYOUT
          CtlSetup()
          gblnOnChangePag = False
          blnInterno = True
          intSts = STS.STARTPROCEDURE

        ' The state moves on before the procedure is started; RUNPROCEDURE then waits on later
        ' calls for PROCEDURESTART.
        Case STS.STARTPROCEDURE
          intSts = STS.RUNPROCEDURE
          io_GoProcedure(IOPROC.VDAPRESSURETEST, 0)

        Case STS.RUNPROCEDURE
          If msg = IOMSG.PROCEDURESTART Then
            gsngOlioRecuperato = 0
            intSts = STS.WAITPHASE
          End If

        Case STS.WAITPHASE
          Select Case msg
            ' Only the three VDAUSEREID codes open a message box and wait for the user; other
            ' warning codes and _ERROR leave the state unchanged.
            Case IOMSG._WARNING
              Select Case nCtlOption
                Case VDAUSEREID.VDAPRESSURE_STDBY
                  str = lng_Gets(IDS.VDA_Pressure_Test) & vbLf & lng_Gets(IDS.Press_OK_to_open_to_begin)
                  app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                  intSts = STS.EWID_WAITUSER
                Case VDAUSEREID.VDAPRESSURE_WAITFINALEVENT
                  str = lng_Gets(IDS.Test_pressioni) & vbLf & lng_Gets(IDS.Apply_pressure_when_test_complete) & vbLf & lng_Gets(IDS.Press_OK_to_vent)
                  app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                  intSts = STS.EWID_WAITUSER
                Case VDAUSEREID.GENERIC_PAUSE
                  str = lng_Gets(IDS.Pause_VDA_pressure_test)
                  app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                  intSts = STS.EWID_WAITUSER
              End Select
            Case IOMSG._ERROR

          End Select

        Case STS.EWID_WAITUSER
          ' nCtl comes from mode 3; only indices 0 to 2 of a visible control count, so presses on
          ' hidden buttons are ignored. OK (index 2) sends 1 to AD_USER and any other control
          ' sends 2.
          If nCtl > -1 And nCtl < 3 Then
            If gCtl.Ctl(nCtl).ctl.Visible Then
              If gblnMsgBoxView Then
                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
              End If
              gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
              gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

              If nCtl = 2 Then
                io_SetValue(IOTODLL.AD_USER, 1)
              Else
                io_SetValue(IOTODLL.AD_USER, 2)
              End If
              intSts = STS.WAITPHASE
            End If
          End If

        ' User abort marks the test SKIPPED, procedure abort FAILED, and otherwise PASSED; only OK
        ' is shown to close the page.
        Case STS.LAYOUTFINALE
          intSts = STS.WAITFINALE
          gCtl.Ctl(CTL.BTNOK).ctl.Visible = True
          If gblnAbortUser Or gblnAbortProc Then
            If gblnAbortUser Then
              gintProductionTestStatus = TEST_STATUS.SKIPPED
            Else
              gintProductionTestStatus = TEST_STATUS.FAILED
            End If
            ShowMessageError(gblnAbortProcId, CInt(gblnAbortUser), IDS.Procedura_annullata)
          Else
            gintProductionTestStatus = TEST_STATUS.PASSED
            str = lng_Gets(IDS.Procedura_completata) & vbLf & lng_Gets(IDS.Premere_OK_per_terminare)
            app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
          End If

        Case STS.WAITFINALE
          ' A press on a visible control clears the dialog, gets the next page and loops straight
          ' into done within the same call.
          If nCtl > -1 And nCtl < 3 Then
            If gCtl.Ctl(nCtl).ctl.Visible Then
              If gblnMsgBoxView Then
                app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
              End If
              gCtl.Ctl(CTL.BTNOK).ctl.Visible = False
              gCtl.Ctl(CTL.BTNESC).ctl.Visible = False

              blnInterno = True
              intSts = STS.done
              pagNext = CInt(app_GotoPag(gPagp))
            End If
          End If

        ' Hides the debug labels, closes any dialog and progress bar, returns the I/O side to IDLE
        ' and resets both state variables so the next entry starts clean before the next page
        ' starts.
        Case STS.done
          If blnInterno Then io_DebugString("Aiuto: blnInterno settato!!", False)
          blnInterno = False

          fMain.lblDbg.Visible = False
          fMain.lblCount.Visible = False
          fMain.lblDbg1.Visible = False
          fMain.lblDbg2.Visible = False

          If gblnMsgBoxView Then app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
          If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)

          io_GoProcedure(IOPROC.IDLE, 0)

          intSts = -1 : lastintSts = -2

          app_StartPag(gPag, -1, CInt(pagNext))
      End Select


      ' nCtl is cleared so a single press is handled by only one state.
      If blnInterno = False Then Exit Sub
      nCtl = -1

    Loop

  End Sub


End Module
