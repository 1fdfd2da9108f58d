' Lets the user view and change the stored tank fill adjustment, which is one of two setup values
' chosen by gblnSAE. uAdjust_TankFill_Automa is a state machine that is driven by repeated calls:
' mode 1 starts it, mode 2 forces a state, mode 3 passes the index of a pressed control and mode 4
' passes an io message. The init state clears the form, LAYOUT calls CtlSetup to build the
' controls, USERINPUT reacts to OK or ESC, and done closes any open box and returns to the
' previous page. On OK the typed value is range-checked and then written through io_SetData and to
' an ini file.
#Region " Imports "

Imports System.Exception


#End Region ' Imports

#Region " Custom Types "


#End Region ' Custom Types

Module uAdjustTankFill

#Region " Declarations "

    ''' <summary>
    ''' Members 0 to 5 are control indices, and the mode 3 messages are compared against them in
    ''' USERINPUT; last (6) is only the count.
    ''' </summary>
    Private Enum CTL
        LBLTITLE
        LBLVALDES
        TXTVAL
        LBLUDM
        BTNOK
        BTNESC

        last
    End Enum

    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum
    ''' <summary>
    ''' State of the automa, kept between calls so that each call resumes where the previous one
    ''' stopped; on exit it is set to -1, which matches no STS member.
    ''' </summary>
    Private intSts As STS

    ''' <summary>
    ''' Shared scratch text: it first holds the allowed range shown in the error message, then the
    ''' two-decimal value written to the ini file.
    ''' </summary>
    Private str As String

#End Region ' Declarations

#Region "Ctl"
    ''' <summary>
    ''' Builds the six controls from the stored value and adds them to fMain; it runs once per
    ''' entry, from the LAYOUT state.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim id As Integer
        Dim idDes As Integer
        Dim val As Single
        Dim valL As Integer

        ' inizializza controls
        app_InitCtls(CTL.last - 1)

        id = CTL.LBLTITLE
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Adjust_tank_fill)
        app_LayoutAndSetCtl(id, CTLLAYOUTTYPE.MSG, _
                            10, 38, -1, 35, _
                            BTNHORMAP.last, CODCOLOR.BLUE)

        ' The gblnSAE choice of key must match the one made on save in the automa, or the value
        ' read here and the value written there would differ.
        If gblnSAE Then
            io_GetData(TYPEDATA.VALUE, IOSETUPVAL.fAdjustFill, val, valL)
        Else
            io_GetData(TYPEDATA.VALUE, IOSETUPVAL.fAdjustFill_VDA, val, valL)
        End If

        id = CTL.TXTVAL
        ' For EN display of the non-SAE value, the converted number is rounded up to two decimals:
        ' a conversion result of 11.0231 becomes 1102.31, then 1103, then 11.03.
        If gidMetrica = GMETRICA.EN And Not gblnSAE Then
            val = app_ValConvert(val, DIMENSION.PESOK, GMETRICA.EU, GMETRICA.EN)
            val = val * 100
            val = Math.Ceiling(val)
            val = val / 100

        End If
        ' The 00.000 mask pads to two integer digits and three decimals, so 5.5 shows as 05.500;
        ' the same mask is given to the input layout.
        gCtl.Ctl(id).Text = Format(val, "00.000")
        app_LayoutAndSetCtl(id, CTLLAYOUTTYPE.INPUTUSER, _
                              100, 120, 100, -1, _
                              BTNHORMAP.last, CODCOLOR.BLACK, 6, "00.000")
        CType(gCtl.Ctl(id).ctl, clsEditMobile).Numeric = True

        id = CTL.LBLVALDES
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Valore_livello_bombola)
        app_LayoutAndSetCtl(id, CTLLAYOUTTYPE.DES, _
                            70, 90, 150, -1, _
                          BTNHORMAP.last, CODCOLOR.BLACK)

        id = CTL.LBLUDM
        gCtl.Ctl(id).Text = app_GetsUdm(DIMENSION.PESOK)
        app_LayoutAndSetCtl(id, CTLLAYOUTTYPE.DES, _
                          210, 120, 25, -1, _
                          BTNHORMAP.last, CODCOLOR.BLACK)

        id = CTL.BTNOK
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Ok)
        app_LayoutAndSetCtl(id, CTLLAYOUTTYPE.BTNH, _
                          -1, -1, -1, -1, _
                          BTNHORMAP.OK, CODCOLOR.BLACK)

        id = CTL.BTNESC
        gCtl.Ctl(id).Text = lng_Gets(lng.IDS.Esc)
        app_LayoutAndSetCtl(id, CTLLAYOUTTYPE.BTNH, _
                          -1, -1, -1, -1, _
                          BTNHORMAP.ESC, CODCOLOR.BLACK)

        ' Layout is suspended while all controls from 0 to last-1 are made visible and added, so
        ' the form is laid out only once.
        fMain.SuspendLayout()
        For i = 0 To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next
        fMain.ResumeLayout(False)

    End Function
#End Region ' Ctl

#Region " Automa "

    ''' <summary>
    ''' intMode selects what the call delivers; within a single call the loop keeps running states
    ''' for as long as a state sets blnLoop.
    ''' </summary>
    Sub uAdjust_TankFill_Automa(Optional ByVal intMode As Integer = 0, _
   Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

        Const enableDebug As Boolean = True
        ' Last state written to the debug log; -2 matches no state, so the first pass always logs,
        ' and the reset in done makes the next entry log again.
        Static intStsOld As Integer = -2
        Dim blnLoop As Boolean
        Dim ctlIdTemp As Integer
        Dim valT As Single
        Dim valL As Integer

        Dim appPagP As PAG = PAG.init
        Dim appMsg As Integer = -1
        Dim ioMsg As IOMSG = -1
        Dim appTag As Integer = -1

        Select Case intMode
            'start
            Case 1
                intSts = STS.init
            Case 2
                intSts = intParam
            Case 3
                appMsg = intParam
            Case 4
                ioMsg = intParam
                appTag = intOption
        End Select

        Do

            blnLoop = False
            Application.DoEvents()

            If enableDebug Then
                If intSts <> intStsOld Then
                    intStsOld = intSts
                    io_DebugString("   #app STS: " & intSts.ToString)
                End If
            End If
            Select Case intSts
                Case STS.init
                    app_TogliControlli(fMain)
                    blnLoop = True
                    intSts = STS.LAYOUT

                Case STS.LAYOUT

                    ' No blnLoop is set here: after building the controls the call returns and
                    ' waits for a mode 3 message in USERINPUT.
                    CtlSetup()

                    gblnOnChangePag = False

                    intSts = STS.USERINPUT
                    gCtl.Ctl(CTL.TXTVAL).ctl.Focus()

                Case STS.USERINPUT

                    If (appMsg > -1) Then

                        ' A press while a message box is up only closes the box; the pressed
                        ' control is not acted on.
                        If gblnMsgBoxView Then
                            app_MsgBox(False, MSGBOXTYP.INFO)
                            Exit Sub
                        End If

                        Select Case appMsg
                            Case CTL.BTNESC
                                intSts = STS.done
                                blnLoop = True
                            Case CTL.BTNOK

                                ' bottone OK premuto
                                Dim Txt As String
                                Txt = gCtl.Ctl(CTL.TXTVAL).ctl.Text
                                ' Non-numeric text is ignored with no message, and the state stays
                                ' USERINPUT.
                                If app_IsNumericString(Txt) Then
                                    Dim newDatasetting As IOSETUPVAL
                                    Dim newVal, valTTmp As Single
                                    ' Bounds of the allowed range in EN units: val2 is the minimum
                                    ' and val1 the maximum.
                                    Dim val1 As Single = 13.45
                                    Dim val2 As Single = 3.97
                                    valT = CSng(Txt)
                                    ' Shown in lb (CtlSetup): back to kg, as the lines below take it.
                                    If gidMetrica = GMETRICA.EN And Not gblnSAE Then valT = app_ValConvert(valT, DIMENSION.PESOK, GMETRICA.EN, GMETRICA.EU)

                                    str = "[" & String.Format("{0:F1}", app_ValConvert(val2, DIMENSION.PESOK, GMETRICA.EN, GMETRICA.EU)) _
                                         & " - " & String.Format("{0:F1}", app_ValConvert(val1, DIMENSION.PESOK, GMETRICA.EN, GMETRICA.EU)) & "]"

                                    ' The entered value, now in EU, is converted to EN so that it
                                    ' compares directly with the EN bounds.
                                    valT = app_ValConvert(valT, DIMENSION.PESOK, GMETRICA.EU, GMETRICA.EN)

                                    Application.DoEvents()

                                    ' Both bounds are inclusive; after a rejection the state stays
                                    ' USERINPUT, so the user can type again.
                                    If valT < val2 Or valT > val1 Then
                                        app_MsgBox(True, MSGBOXTYP.INFO, _
                                                   lng_Gets(lng.IDS.Il_valore_non_e_corretto) & vbLf & str, 2000)

                                    Else
                                        'Rif: 422_Controllare la corretta memorizzaz. di ZERO METER UP e DOWN
                                        valT = app_ValConvert(valT, DIMENSION.PESOK, GMETRICA.EN, GMETRICA.EU)
                                        ' The value has just been converted back to EU, so EU is
                                        ' what gets stored; the key mirrors the one read in
                                        ' CtlSetup.
                                        If gblnSAE Then
                                            newDatasetting = IOSETUPVAL.fAdjustFill
                                        Else
                                            newDatasetting = IOSETUPVAL.fAdjustFill_VDA
                                        End If
                                        io_SetData(TYPEDATA.VALUE, _
                                                    newDatasetting, valT, valL)
                                        ' The ini entry is named after the enum member and holds
                                        ' the value with two decimals.
                                        str = String.Format("{0:F2}", valT)
                                        io_IniWriteValueString("R1234YF_values.ini", Nothing, _
                                                               newDatasetting.ToString, str)

                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(lng.IDS.Valore_reimpostato), 2000)

                                        intSts = STS.done
                                        blnLoop = True
                                    End If
                                    Application.DoEvents()
                                End If
                        End Select
                    End If

                Case STS.done
                    ' program exit
                    blnLoop = False
                    If gblnMsgBoxView Then
                        app_MsgBox(False, MSGBOXTYP.INFO)
                    End If
                    If gblnPrgBarView Then
                        app_ProgressBar(False)
                    End If
                    intSts = -1
                    intStsOld = -2
                    ' The page to go back to is taken from gPagp and started with gPag.
                    appPagP = app_GotoPag(gPagp)
                    app_StartPag(gPag, , appPagP)

            End Select
            If Not blnLoop Then Exit Do

            ' Clears the message so that a looping pass never acts on the same button twice.
            appMsg = -1

        Loop

    End Sub

#End Region ' Automa


End Module
