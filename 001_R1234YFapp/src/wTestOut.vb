' Runs the digital-output test page as a state machine driven by repeated calls to
' wTestOut_Automa. It uses the same modes as the analog page: restart, forced state, control press
' or IO message. The layout state builds the title, Esc and Ok controls and a three-column list,
' fills it with 24 output rows through Setup_IoDig, and starts the IO service procedure with
' parameter 4. Ok toggles the selected output through io_IoUtility and then runs a fixed terminal
' sequence, or undoes the toggle and raises an alarm if setting fails. Esc sets IO to idle, and
' done removes the list and opens the previous page.
Imports System.Net 'IP
Imports System.Reflection
Imports R1234YFapp.modLingue.IDS
Imports R1234YFapp.modApp



Module wTestOut
    ''' <summary>
    ''' Has only four states, with no procedure-completion handling.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum
    Private intSts As STS


    Private lstM As clsLstMobile
    ''' <summary>
    ''' Holds one entry per output row, indexed by IODIG value 0 to 23; intdat holds the row's
    ''' current 0 or 1.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM


#Region "    Layout height and width ctrls"

    Private Const LAY_SPUNTAW = 20
    Private Const LAY_SPUNTAX = 10
    Private Const LAY_MENUYBASE = 60    ' Menu label title
    Private Const LAY_MENUYBOTTOM = 210
    Private Const LAY_MENUNUMxCOL = 5
    Private Const LAY_MENUHCTL = 20
    Private Const LAY_MENUWCTL = 50
    Private Const LAY_MENUXCTL = 30
    Private Const LAY_MENUXPIC = 5
    Private Const LAY_MENUHPIC = 20
    Private Const LAY_MENUWPIC = 20


    Private y0, y1, h0, h1, w, l0 As Integer, t0, w0 As Integer

    Private str As String
    ''' <summary>
    ''' Holds the selected output: set to 0 by Setup_IoDig and to the list selection on each Ok.
    ''' </summary>
    Private idIodig As IODIG

    Private Enum CTL As Integer
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum

#End Region

#Region "    Local Routine ......................................................................... "

    ''' <summary>
    ''' Builds the title, Esc and Ok controls and the list, then adds them to fMain between
    ''' SuspendLayout and ResumeLayout so layout runs once.
    ''' </summary>
    Private Function CtlSetup() As Integer

        y0 = LAY_MENUYBASE
        y1 = LAY_MENUYBOTTOM

        h1 = (y1 - y0) \ LAY_MENUNUMxCOL

        h0 = LAY_MENUHCTL
        w = LAY_MENUWCTL

        w0 = 0

        app_InitCtls(CTL.last - 1) 'setup iniziale

        Dim i As Integer

        i = CTL.LBLTITLE
        gCtl.Ctl(i).Text = lng_Gets(IDS.Test_uscite) '; stringa
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.TITLE, LAY_SPUNTAX, 35, , 25, BTNHORMAP.last, CODCOLOR.BLUE)

        i = CTL.BTNESC
        gCtl.Ctl(i).Text = lng_Gets(IDS.Esc)  '; stringe
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC, CODCOLOR.BLACK)
        i = CTL.BTNOK
        gCtl.Ctl(i).Text = lng_Gets(IDS.Ok)  '; stringe
        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK, CODCOLOR.BLACK)

        'creazione  controlli aggiuntivi 

        lstM = New clsLstMobile
        lstM.Triplo = True
        lstM.BackColor = Color.White
        lstM.ColFrame = gColForeColor
        lstM.Font = New Font(gstrFontUsed, 11, FontStyle.Bold)
        lstM.FontMini = New Font(gstrFontUsed, 8, FontStyle.Regular)
        lstM.ForeColor = Color.Black
        lstM.ForecolorMini = Color.Blue
        lstM.Grid = True
        lstM.HeightItem = 26
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 140)
        lstM.Text = ""
        lstM.TopTextItem = 0
        ' Gives the first column 260 pixels; the second takes the rest of the width, 310 - 260 =
        ' 50.
        lstM.TriploWidth1 = 260
        lstM.TriploWidth2 = lstM.Width - lstM.TriploWidth1
        lstM.TriploBackcolor2 = Color.White
        lstM.ForeColor = Color.Black
        lstM.TriploForecolor2 = Color.Blue
        lstM.TriploFont2 = New Font(gstrFontUsed, 8, FontStyle.Bold)
        lstM.StandardTextAlignHor = StringAlignment.Near
        lstM.Visible = False

        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)

        For i = 0 To CTL.last - 1

            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next i

        fMain.ResumeLayout(False)

    End Function


#End Region

#Region "    Automa .............................................................................. "

    ''' <summary>
    ''' Mode 1 restarts, 2 forces state intParam, 3 delivers control intParam, and 4 stores message
    ''' intParam with intOption. Only control presses are acted on here.
    ''' </summary>
    Public Sub wTestOut_Automa(Optional ByVal intMode As Integer = 0, _
                                         Optional ByVal intParam As Integer = -1, _
                                         Optional ByVal intOption As Integer = -1)

        Dim idCtl As Integer
        Dim blnExit As Boolean
        Dim idio As Integer
        Dim idMsg As IOMSG
        Dim idMsgParam As Integer
        Dim idPag As PAG
        Dim imvdig As Integer

#Region " init vblocali statiche "
        Static stsPrec As Integer = -2

#End Region

        ' inizio USER INPUT 
        idPag = PAG.init
        idCtl = -1
        idMsg = -1
        idMsgParam = -1
        ' User input / Debug inibith()
        If intMode = 1 Then intSts = STS.init
        If intMode = 2 Then intSts = intParam
        ' user input tastiera
        If intMode = 3 Then idCtl = intParam
        ' esterni (nofifiche tastiera o dioRx 
        If intMode = 4 Then
            idMsg = intParam
            idMsgParam = intOption
        End If

        Do
            blnExit = False

            Application.DoEvents()

            If intSts <> stsPrec Then
                stsPrec = intSts
                io_DebugString("   #app STS: " & intSts.ToString)
            End If
            Select Case intSts
                ' Clears fMain's controls and loops on to LAYOUT within the same call.
                Case STS.init
                    app_TogliControlli(fMain)
                    blnExit = True
                    intSts = STS.LAYOUT
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False

                    intSts = STS.USERINPUT

                    ' Fills the 24 rows and sets idIodig to 0, so the first row is selected and
                    ' scrolled into view.
                    Setup_IoDig(idIodig)


                    lstM.SelectedIndex = idIodig
                    lstM.ItemVisible(lstM.SelectedIndex)

                    lstM.Visible = True
                    lstM.Focus()
                    ' Starts the IO service procedure with parameter 4.
                    io_GoProcedure(IOPROC.SERVICE, 4)

                Case STS.USERINPUT

                    If idCtl > -1 Then
                        Select Case idCtl
                            Case CTL.BTNESC
                                ' IO goes idle here because this page's done state does not do it.
                                io_GoProcedure(IOPROC.IDLE)
                                blnExit = True
                                intSts = STS.done
                                idPag = app_GotoPag(gPagp)
                            Case CTL.BTNOK

                                ' Flips the selected output in the list first, then asks the IO
                                ' layer to apply it.
                                idIodig = lstM.SelectedIndex
                                aulstMdata(idIodig).intdat = 1 - aulstMdata(idIodig).intdat
                                lstM.ItemTriploModify(idIodig, aulstMdata(idIodig).intdat, aulstMdata(idIodig).itemtype)
                                ' On success, runs the terminal sequence with a 100 ms pause
                                ' between the two valve steps and the open and reset steps. On
                                ' failure, the flip is undone so the row matches the output, and
                                ' an alarm box reports the error.
                                If io_IoUtility(IOUTILITY.IOSETDIGOUT, "", idIodig, aulstMdata(idIodig).intdat) Then
                                    io_IoUtility(IOUTILITY.VALVOLA_H) ' low terminal 
                                    io_IoUtility(IOUTILITY.VALVOLA_L) ' low terminal 
                                    System.Threading.Thread.Sleep(100)
                                    io_IoUtility(IOUTILITY.APRI_TERMINALI) ' open terminal
                                    io_IoUtility(IOUTILITY.RESETTERMINALI) ' open terminal
                                Else
                                    aulstMdata(idIodig).intdat = 1 - aulstMdata(idIodig).intdat
                                    lstM.ItemTriploModify(idIodig, aulstMdata(idIodig).intdat, aulstMdata(idIodig).itemtype)

                                    str = lng_Gets(IDS.Errore_settaggio_rele)   '; stringa "errore settaggio relè!"
                                    app_MsgBox(True, MSGBOXTYP.ALARM, str)  '; st
                                End If

                        End Select
                    End If

                ' Removes and disposes the list, closes any open message box or progress bar, and
                ' starts the page chosen on Esc.
                Case STS.done
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()

                    blnExit = False

                    If gblnMsgBoxView Then app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False)

                    ' -1 matches no state, so later calls do nothing until intMode 1. stsPrec
                    ' returns to -2 so the next state gets logged.
                    intSts = -1
                    stsPrec = -2
                    app_StartPag(gPag, , idPag)

            End Select
            ' Only a state that set blnExit runs again, and the control press is cleared first.
            If Not blnExit Then Exit Do
            idCtl = -1
        Loop

    End Sub


    ''' <summary>
    ''' Rebuilds aulstMdata and the list with one radio row per output 0 to 23, each starting at 0.
    ''' It returns True and sets idselect to 0. The local idIodig shadows the module field.
    ''' </summary>
    Private Function Setup_IoDig(ByRef idselect As Integer) As Boolean

        Dim idIodig As IODIG
        Dim ris As Boolean
        Dim i As Integer

        ris = False
        lstM.ItemsClear()
        idselect = -1

        ris = True

        For i = 0 To 23

            idIodig = i

            ReDim Preserve aulstMdata(i)
            ' Builds the row text from the IODIG value's string form followed by its name from
            ' io_DigNameGets.
            aulstMdata(i).des = idIodig.ToString & " " & io_DigNameGets(idIodig)
            aulstMdata(i).dat = "0"
            aulstMdata(i).itemtype = LSTITEM.STANDARD_RADIO
            aulstMdata(i).intdat = 0
        Next

        idselect = 0
        lstM.ItemsAdd(aulstMdata)

        Return ris

    End Function

#End Region

End Module
