Imports System.IO

''' <summary>
''' Brand layout screen, built as the same re-entered state machine as the other setup screens.
''' </summary>
Module uBrand

#Region "DECLARE"
    Private intSts As STS
    Private Enum STS
        init
        LAYOUT
        USERINPUT
        done
    End Enum
    Private Enum CTL
        LBLTITLE
        BTNESC
        BTNOK
        last
    End Enum
    ' estendo CTLCH di clsLst
    Dim lstM As clsLstMobile
    ''' <summary>
    ''' Entry 0 is the built-in default; entries 1 and up are one per .lay file. The indexes match
    ''' the rows of lstM.
    ''' </summary>
    Private aulstMdata() As UDT_LSTCOLITEM  ' dati lista opzioni
#End Region


#Region "LAYOUT CTLs"

    Private Function CtlSetup() As Integer
        Dim ret As Integer

INIT:
        ' CTL.last - 1 is BTNOK, the last control.
        app_InitCtls(CTL.last - 1)
        Dim k As Integer

WRITE:
        k = CTL.LBLTITLE
        gCtl.Ctl(k).Text = lng_Gets(IDS.Brand)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.MSG, 10, 38, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE)

        k = CTL.BTNESC
        gCtl.Ctl(k).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK)

        k = CTL.BTNOK
        gCtl.Ctl(k).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(k, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK)

        ' A new list is built on each entry to the screen. It is removed and disposed in the done
        ' state.
        lstM = New clsLstMobile
        lstM.BackColor = System.Drawing.Color.White
        lstM.ColFrame = gColForeColor
        lstM.Font = New System.Drawing.Font(gstrFontUsed, 12.0!, System.Drawing.FontStyle.Bold)
        lstM.FontMini = New System.Drawing.Font(gstrFontUsed, 9.0!, System.Drawing.FontStyle.Regular)
        lstM.ForeColor = System.Drawing.Color.Black
        lstM.ForecolorMini = System.Drawing.Color.Blue
        lstM.ColorBackSel = gColBackButtonSelected
        lstM.Grid = True
        lstM.HeightItem = 20
        lstM.LeftTextItem = 1
        lstM.Location = New System.Drawing.Point(5, 65)
        lstM.Name = "lstM"
        lstM.ScrollVerticalVisible = True
        lstM.SelectedIndex = -1
        lstM.Size = New System.Drawing.Size(310, 120)
        lstM.Text = ""
        lstM.TopTextItem = 0
        ' Kept hidden until GetBrands has filled it.
        lstM.Visible = False

        Call fMain.SuspendLayout()
        fMain.Controls.Add(lstM)
        ' lstM is added on its own, so this loop only covers the gCtl controls.
        For k = CTL.LBLTITLE To CTL.BTNOK
            gCtl.Ctl(k).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(k).ctl)
        Next
        Call fMain.ResumeLayout(False)

RESULT:
        Return ret

ERRORS:
    End Function

#End Region


#Region "AUTOMATIC"
    ' ciclo semipermanente che serve per controllare gli eventi a seconda di quello che seleziona lo 
    ' utente, lo stato della macchina o eventi esterni
    ' (non classico ciclo permanente che blocca programma in quanto riserva che rientra tramite Timer)
    Public Sub uBrand_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        Static intStsOld As Integer = -2
        Dim blnRefresh As Boolean, blnSelectedOk As Boolean, Rpag As PAG = PAG.init
        Dim itemselected As Integer
        Dim intKeyBrd As Integer = -1
        Dim ioMessage As IOMSG = -1 : Dim IOopt As Integer = -1

        If intMode = AUTOMAIN_MODE.RESET Then intSts = STS.init
        If intMode = AUTOMAIN_MODE.FORCE Then intSts = intParam
        If intMode = AUTOMAIN_MODE.WKEY Then intKeyBrd = intParam
        If intMode = AUTOMAIN_MODE.WMSG Then ioMessage = intParam : IOopt = intOption

BOF:
        blnRefresh = False
        ' giro di programma per intercettare tutte le modifiche delle label ecc..
        Call Application.DoEvents()

        ' se e accordi sullo stato
        If intSts <> intStsOld Then
            intStsOld = intSts
            io_DebugString("   #app STS: " & intSts.ToString)
        End If

        Select Case intSts

            Case STS.init
                app_TogliControlli(fMain)
                blnRefresh = True
                intSts = STS.LAYOUT

            Case STS.LAYOUT

                Call CtlSetup()
                gblnOnChangePag = False

                blnSelectedOk = GetBrands(itemselected)
                If blnSelectedOk Then
                    lstM.Visible = True
                    lstM.SelectedIndex = itemselected
                    ' Scrolls so the preselected row is in view.
                    lstM.ItemVisible(lstM.SelectedIndex)
                    lstM.Focus()
                    intSts = STS.USERINPUT
                Else
                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Item_non_disponibile), 2000)
                    blnRefresh = True
                    intSts = STS.done : Rpag = app_GotoPag(gPagp)
                End If

            Case STS.USERINPUT

                If intKeyBrd > -1 Then

                    ' While a message box is shown, a key only closes it. The key is consumed and
                    ' the state does not change.
                    If gblnMsgBoxView Then Call app_MsgBox(False) : Return

                    Select Case intKeyBrd

                        Case BTNHCODMAP.ESC
                            ' esce senza accettare eventuali modif
                            blnRefresh = True
                            intSts = STS.done : Rpag = app_GotoPag(gPagp)

                        Case BTNHCODMAP.OK
                            blnSelectedOk = False

                            itemselected = lstM.SelectedIndex
                            ' With no row selected, the default entry is used.
                            If itemselected < 0 Then itemselected = 0 : lstM.SelectedIndex = itemselected

                            ' seleziono il primo di default
                            Dim strP As String = aulstMdata(itemselected).dat
                            ' Entry 0 has dat "-", which is not a file name, so only entries above
                            ' 0 are joined to a path.
                            If itemselected > 0 Then
                                ' Plain concatenation, so App.strPath must already end with a path
                                ' separator.
                                strP = App.strPath & strP
                                If File.Exists(strP) Then
                                    ' accetto se è diverso e il file esiste
                                    ' "copio" i .ini relativi
                                    For k As GINIKEY = GINIKEY.LOGO To 35

                                        Dim strVal As String = app_IniGetVal(k, strP)

                                        gauIni(k).Val = strVal
                                        Call app_IniWriteVal(k)
                                    Next
                                    ' Stores the upper-case name with no extension, which is what
                                    ' GetBrands compares against.
                                    gauIni(GINIKEY.BRAND).Val = aulstMdata(itemselected).des
                                    Call app_IniWriteVal(GINIKEY.BRAND)
                                    blnSelectedOk = True
                                Else
                                    ' Nothing is written, blnSelectedOk stays False, and the
                                    ' screen still exits below.
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Brand) & vbLf & strP & vbLf & lng_Gets(IDS.non_disponibile), 2500)
                                End If
                            Else
                                ' allora metto default e azzero le vars
                                blnSelectedOk = True
                                ' Same key range as the copy above, so choosing the default
                                ' empties every brand value.
                                For k As GINIKEY = GINIKEY.LOGO To 35
                                    Dim strVal2 = ""
                                    gauIni(k).Val = strVal2
                                    Call app_IniWriteVal(k)
                                Next
                                gauIni(GINIKEY.BRAND).Val = ""
                                Call app_IniWriteVal(GINIKEY.BRAND)
                            End If


                            If blnSelectedOk Then

                                ' Reloads the layout globals from the values just written, before
                                ' they are applied to the form.
                                Call app_GetIniLayout()

                                ' rilegge colori e forme
                                ' fondo
                                fMain.BackColor = gColBackground
                                gBruBack = New SolidBrush(gColBackground)
                                ' logo
                                If Not IsNothing(gBmpLogo) Then
                                    ' Centres the logo. For example, a form width of 320 and a
                                    ' logo width of 200 give Left = 60.
                                    fMain.picLogo.Left = (fMain.Width - gBmpLogo.Width) / 2
                                    fMain.picLogo.Width = gBmpLogo.Width
                                    fMain.picLogo.Image = gBmpLogo
                                End If

                                ' immagine tastiera numerica
                                If gUnitConfiguration <> UNITCONFIGRATION.PSA Then
                                    For k As Integer = 0 To bmpKeyNum.Length - 1

                                        ' solo per il bmp externo !!!!
                                        Call app_ChangeColBmp("m" + (k + 1).ToString + ".gif", bmpKeyNum(k), gcolBmpButton, gColBackButton, gcolBmpBackButton, gColBackground, True, CBool(IIf(itemselected = 0, False, True)))

                                    Next
                                End If

                                Call app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Brand) & vbLf & lng_Gets(IDS.Impostata), 2000)

                            End If
                            ' esce accettando eventuali modif

                            blnRefresh = True
                            ' Reached whether or not the brand was applied.
                            intSts = STS.done : Rpag = app_GotoPag(gPagp)

                    End Select

                End If

            Case STS.done
                fMain.Controls.Remove(lstM)
                lstM.Dispose()
                blnRefresh = False
                If gblnMsgBoxView Then Call app_MsgBox(False)
                If gblnPrgBarView Then Call app_ProgressBar(False, PROGRESSTYP.SETUP)
                intSts = -1 : intStsOld = -2
                Call app_StartPag(gPag, -1, Rpag) ' passo tutti i parametri per usare la sola riga gotopag, anche PROGRAM

        End Select

        If blnRefresh Then intKeyBrd = -1 : GoTo BOF
    End Sub
#End Region


    ''' <summary>
    ''' Fills aulstMdata and lstM and sets idselect to the row that matches the saved layout. ret is
    ''' set True before the file loop, so a completed call always returns True with at least the
    ''' default row.
    ''' </summary>
    Private Function GetBrands(ByRef idselect As Integer) As Boolean
        ' intercetta tutt i file con estensione "*.lay" presenti nella cartella
        ' della R1234YFapp e li mette in lista con DES senza estensione e DAT con il nome del file
        ' la risposta è True se la lista è stata caricata; copia tutto in aulstMdata
        ' attualmente redatto per la versione R1234YFapp dove la cartella del programma è di solito \root

        Dim ret As Boolean = False

        ' pulisce dati
        lstM.ItemsClear()  ' pulisce el items and objects
        idselect = -1

INIT:
        ' "AU" è auxiliar array var
        Dim dir As DirectoryInfo = New DirectoryInfo(App.strPath)
        Dim fis As FileInfo() = dir.GetFiles("*.lay")

WRITE:
        ret = True

        ' default
        Dim k As Integer = 0
        ' Row 0 is always the default. It stays selected when no file name matches.
        ReDim aulstMdata(k)
        aulstMdata(k).des = "default"
        aulstMdata(k).dat = "-"
        idselect = k

FORLOOP:
        ' load returned array
        For Each tfile As FileInfo In fis
            k = k + 1
            ReDim Preserve aulstMdata(k) ' resize dynamic array
            ' "brandx.lay" gives "BRANDX". Replace is case-sensitive and removes ".lay" wherever
            ' it occurs in the name.
            aulstMdata(k).des = tfile.Name.Replace(".lay", "").ToUpper
            aulstMdata(k).dat = tfile.Name
            ' seleziona quello impostato
            If gauIni(GINIKEY.BRAND).Val = aulstMdata(k).des Then idselect = k
        Next

RESULT:
        lstM.ItemsAdd(aulstMdata)
        Return ret

ERRORS:
    End Function

End Module
