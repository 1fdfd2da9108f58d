' Builds and runs the results page shown at the end of a service procedure: recovery, vacuum,
' flushing, charge, or the automatic cycle. The page is driven by wEsiti_Automa, a state machine
' the application calls with init, go-to-state, key and I/O message events. On its layout step it
' saves the procedure figures through the data store, then fills up to seven
' value/description/unit label rows with CtlSetup, and after recovery it starts an air purge.
' Stampa prints from those same labels, so the printout matches the screen, including oil or dye
' amounts the user typed; GetMeasures copies them into gmeasuresProcedure for the PDF report path.
' The module-level intSts and idEsito carry the state and page between calls, and idEsito must be
' set before any of these run.
Imports R1234YFapp.CoWoReport
Imports StoreDataModule

Module wEsiti

#Region "Declarations"

    ''' <summary>
    ''' States of wEsiti_Automa. A normal run goes init, LAYOUT, BEEP, then USERINPUT until a key
    ''' leads to done. WAITUSER is entered only from an I/O warning, and REQUESTCANCEL only after
    ''' the ESC print path asks about clearing vehicle data.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        BEEP
        USERINPUT
        WAITUSER
        REQUESTCANCEL
        REQUESTPRINT
        done
    End Enum

    ''' <summary>
    ''' Index of each control in gCtl.Ctl for this page. Rows come in triples (value, description,
    ''' unit), so CtlSetup takes the column from i Mod 3 and the row from i \ 3. LBL0..LBL6UDM must
    ''' stay contiguous and before LBLTITLE. The button values are also the key codes compared with
    ''' intKeyPC.
    ''' </summary>
    Private Enum CTL
        LBL0
        LBL0DES
        LBL0UDM
        LBL1
        LBL1DES
        LBL1UDM
        LBL2
        LBL2DES
        LBL2UDM
        LBL3
        LBL3DES
        LBL3UDM
        LBL4
        LBL4DES
        LBL4UDM
        LBL5
        LBL5DES
        LBL5UDM
        LBL6
        LBL6DES
        LBL6UDM

        LBLTITLE
        BTNESC
        BTNOK

        ''' <summary>
        ''' Count sentinel (24). CtlSetup passes last - 1, the BTNOK index, and WAITUSER rejects key
        ''' codes at or above it.
        ''' </summary>
        last
    End Enum

    ''' <summary>
    ''' Current state, kept at module level so it survives between wEsiti_Automa calls; the done
    ''' state parks it at -1, which is outside the enum.
    ''' </summary>
    Dim intSts As STS

    ''' <summary>
    ''' Page whose results are shown, copied from gPagp on the LAYOUT step. CtlSetup,
    ''' StoreProcedureData's call, Stampa and GetMeasures all branch on it.
    ''' </summary>
    Dim idEsito As modApp.PAG
    ''' <summary>
    ''' Vertical band for the label rows: rows are spread between a top of 60 and a bottom of 200,
    ''' and both edges are pulled inward when there are few rows.
    ''' </summary>
    Const LAY_YBASE As Integer = 60
    Const LAY_YBOTTOM As Integer = 200
    ''' <summary>
    ''' X positions of the description, value and unit columns.
    ''' </summary>
    Const LAY_CTLDX As Integer = 3
    Const LAY_CTLX As Integer = 180
    Const LAY_CTLUX As Integer = 280

    ''' <summary>
    ''' Scratch text for the message boxes raised by the state machine.
    ''' </summary>
    Dim str As String

#End Region

#Region "Structure"

    Public PreRecoverDataItems As New PreRecoverData
    ''' <summary>
    ''' WarrantyCode_UpdateAmbientTemp_Humdity writes temperature and humidity here. The pressures
    ''' and gas percentages are read as they already stand when StoreProcedureData copies them into
    ''' the report.
    ''' </summary>
    Public RefrigerantDataItems As New RefrigerantData

#End Region


#Region "REPORT"

#Region "Layout report"
#End Region

#Region "Page Setup"

    ''' <summary>
    ''' Fills and places the page's controls in three passes. First it sets label texts for the page
    ''' type and lyRows, the number of rows in use; then geometry for the 21 row labels, the title
    ''' and the buttons; then visibility and editability. Rows beyond lyRows still get a position,
    ''' because their row wraps by Mod lyRows, but the visibility pass hides them. The Integer
    ''' result is never assigned, so it is always 0.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim i As Integer
        Dim y0 As Integer, dy As Integer, iRow As Integer
        Dim strEsito As String = Nothing
        Dim j As Integer
        Dim lyRows As Integer
        Dim n As Integer
        Dim ly0 As Integer, yEnd As Integer
        Dim strMode As String
        Dim strOil As String
        Dim dvoltage As Single

        ' Passes 23, the BTNOK index, as the highest control index for this page.
        modAppLayout.app_InitCtls(CTL.last - 1)

        ' Default for pages not matched below; each Case overrides it with the number of rows it
        ' fills.
        lyRows = 1

        ' parametri video
        Select Case idEsito
            ' Recovery: row 0 is the recovered gas and row 1 the drained oil. Row 1 is shown only
            ' with gblnOilOutEnable; otherwise lyRows drops back to 1, which hides it even though
            ' its description and unit are still set.
            Case modApp.PAG.RECUPERO
                lyRows = 2
                strEsito = lng_Gets(modLingue.IDS.Esito_recupero)
                j = CTL.LBL0
                gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.PESOK05, wRecupero.gsngRefrigeranteRecuperato, False, ADCVAL.none, 0, -1)
                j = CTL.LBL0DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Gas_recovered)
                j = CTL.LBL0UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.PESOK)
                If gblnOilOutEnable = False Then
                    lyRows = 1
                Else
                    j = CTL.LBL1
                    ' With manual oil/dye the figure starts at 0, and the editing step later opens
                    ' this field so the operator types the amount.
                    If gblnManualOilDye Then
                        gCtl.Ctl(j).Text = "0"
                    Else
                        ' A failed drain shows 0 regardless of what gsngOlioRecuperato holds.
                        If wScaricoOlio.gblnOilDrainSucceded Then
                            strOil = app_ValVideo(DIMENSION.CAPACITA, wScaricoOlio.gsngOlioRecuperato, False, ADCVAL.none, 0, -1)
                        Else
                            strOil = "0"
                        End If
                        gCtl.Ctl(j).Text = strOil
                    End If
                End If
                j = CTL.LBL1DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Olio_scaricato)
                j = CTL.LBL1UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.CAPACITA)
            ' Vacuum: row 0 is the vacuum time, row 1 the leak test outcome as Passed, Failed or
            ' not performed.
            Case modApp.PAG.VUOTO
                lyRows = 2
                strEsito = lng_Gets(modLingue.IDS.Esito_vuoto)
                j = CTL.LBL0
                ' Shows whole minutes as m:00. CInt rounds halves to even, so 15.5 shows 16:00 and
                ' 16.5 also shows 16:00.
                gCtl.Ctl(j).Text = CStr(CInt(gsngTempoVuoto)) & ":00"
                j = CTL.LBL0DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Tempo_di_vuoto)
                j = CTL.LBL0UDM
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.min)
                ' When the test did not run, gblnEsitoLeakTest is ignored and the row reads not
                ' performed.
                If gblnExecLeakTest Then
                    If gblnEsitoLeakTest Then
                        strMode = lng_Gets(modLingue.IDS.Passed)
                    Else
                        strMode = lng_Gets(modLingue.IDS.Failed)
                    End If
                Else
                    strMode = lng_Gets(modLingue.IDS.non_eseguito)
                End If
                j = CTL.LBL1
                gCtl.Ctl(j).Text = strMode
                j = CTL.LBL1DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Esito_Leak_Test)
                j = CTL.LBL1UDM
                gCtl.Ctl(j).Text = ""
            ' Flushing: vacuum time and leak test, then three charged-gas rows from
            ' gsngRefrigeranteCaricatoFlush(0..2). With gblnSAE the drained oil follows as row 5,
            ' for 6 rows in all. Otherwise a fourth charge (index 3) and the drained oil as row 6
            ' follow, for 7 rows.
            Case modApp.PAG.FLUSHING
                If gblnSAE Then
                    lyRows = 6
                Else
                    lyRows = 7
                End If
                strEsito = lng_Gets(modLingue.IDS.Esito_flushing)
                j = CTL.LBL0
                gCtl.Ctl(j).Text = CStr(CInt(gsngTempoVuoto)) & ":00"
                j = CTL.LBL0DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Tempo_di_vuoto)
                j = CTL.LBL0UDM
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.min)
                If gblnExecLeakTest Then
                    If gblnEsitoLeakTest Then
                        strMode = lng_Gets(modLingue.IDS.Passed)
                    Else
                        strMode = lng_Gets(modLingue.IDS.Failed)
                    End If
                Else
                    strMode = lng_Gets(modLingue.IDS.non_eseguito)
                End If
                j = CTL.LBL1
                gCtl.Ctl(j).Text = strMode
                j = CTL.LBL1DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Esito_Leak_Test)
                j = CTL.LBL1UDM
                gCtl.Ctl(j).Text = ""
                j = CTL.LBL2
                ' Flush charges use the PESOK05 display format, as the recovered gas does, while
                ' the charge and automatic pages show charged gas with PESOK.
                gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(0), False, ADCVAL.none, 0, -1)
                j = CTL.LBL2DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Gas) & " " & lng_Gets(modLingue.IDS.Caricato)
                j = CTL.LBL2UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.PESOK)
                j = CTL.LBL3
                gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(1), False, ADCVAL.none, 0, -1)
                j = CTL.LBL3DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Gas) & " " & lng_Gets(modLingue.IDS.Caricato)
                j = CTL.LBL3UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.PESOK)
                j = CTL.LBL4
                gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(2), False, ADCVAL.none, 0, -1)
                j = CTL.LBL4DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Gas) & " " & lng_Gets(modLingue.IDS.Caricato)
                j = CTL.LBL4UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.PESOK)
                If gblnSAE Then
                    j = CTL.LBL5
                    gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.CAPACITA, wScaricoOlio.gsngOlioRecuperato, False, ADCVAL.none, 0, -1)
                    j = CTL.LBL5DES
                    gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Olio_scaricato)
                    j = CTL.LBL5UDM
                    gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.CAPACITA)
                Else
                    j = CTL.LBL5
                    gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.PESOK05, wFlush.gsngRefrigeranteCaricatoFlush(3), False, ADCVAL.none, 0, -1)
                    j = CTL.LBL5DES
                    gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Gas) & " " & lng_Gets(modLingue.IDS.Caricato)
                    j = CTL.LBL5UDM
                    gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.PESOK)
                    j = CTL.LBL6
                    If wScaricoOlio.gblnOilDrainSucceded Then
                        strOil = app_ValVideo(DIMENSION.CAPACITA, wScaricoOlio.gsngOlioRecuperato, False, ADCVAL.none, 0, -1)
                    Else
                        strOil = "0"
                    End If
                    gCtl.Ctl(j).Text = strOil
                    j = CTL.LBL6DES
                    gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Olio_scaricato)
                    j = CTL.LBL6UDM
                    gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.CAPACITA)
                End If
            ' Charge: gas, oil and dye rows. With gblnSAE or the USA market only the gas row is
            ' shown.
            Case modApp.PAG.CARICA
                If gblnSAE Or gidMarket = GMARKET.USA Then
                    lyRows = 1
                Else
                    lyRows = 3
                End If
                ' Reads a value into dvoltage. j is only a scratch output here and is reassigned
                ' on the next lines. A positive reading prefixes the title with the
                ' VDA_Test_Bottle text, and Stampa repeats the same test.
                io_GetData(TYPEDATA.VALUE, 80, dvoltage, j)
                strEsito = CStr(IIf(dvoltage > 0, lng_Gets(modLingue.IDS.VDA_Test_Bottle) & " " & lng_Gets(modLingue.IDS.Esito_carica), lng_Gets(modLingue.IDS.Esito_carica)))
                j = CTL.LBL0
                gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.PESOK, wCarica.gsngRefrigeranteCaricato, False, ADCVAL.none, 0, -1)
                j = CTL.LBL0DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Gas) & " " & lng_Gets(modLingue.IDS.Caricato)
                j = CTL.LBL0UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.PESOK)
                j = CTL.LBL1
                ' Oil shows 0 when both gblnOilInEnable and gblnOilIn2Enable are off, or when the
                ' amount is to be typed by hand.
                If (gblnOilInEnable = False And gblnOilIn2Enable = False) Or (gblnManualOilDye) Then
                    gCtl.Ctl(j).Text = "0"
                Else
                    gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.CAPACITA, wCarica.gsngOlioCaricato, False, ADCVAL.none, 0, -1)
                End If
                ' The suffix (1) or (2) follows gblnOilType: False gives (1).
                If gblnOilType = False Then
                    j = CTL.LBL1DES
                    gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Olio_caricato) & "(1)"
                Else
                    j = CTL.LBL1DES
                    gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Olio_caricato) & "(2)"
                End If
                j = CTL.LBL1UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.CAPACITA)
                j = CTL.LBL2
                ' Dye shows 0 when dye is disabled or is to be entered by hand.
                If gblnDyeEnabled = False Or gblnManualOilDye Then
                    gCtl.Ctl(j).Text = "0"
                Else
                    gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.CAPACITA, wCarica.gsngTraccianteCaricato, False, ADCVAL.none, 0, -1)
                End If
                j = CTL.LBL2DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Tracciante)
                j = CTL.LBL2UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.CAPACITA)
            ' Automatic cycle uses all seven rows: charge figures in rows 0-2, recovered gas and
            ' drained oil in rows 3-4, vacuum time in row 5 and the leak test in row 6. Row 6's
            ' unit text is not set here, and that label is hidden later.
            Case modApp.PAG.AUTOMATICA
                lyRows = 7
                strEsito = lng_Gets(modLingue.IDS.Esito_Automatico)
                j = CTL.LBL0
                gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.PESOK, wCarica.gsngRefrigeranteCaricato, False, ADCVAL.none, 0, -1)
                j = CTL.LBL0DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Gas) & " " & lng_Gets(modLingue.IDS.Caricato)
                j = CTL.LBL0UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.PESOK)
                j = CTL.LBL1
                If (gblnOilInEnable = False And gblnOilIn2Enable = False) Or (gblnManualOilDye) Then
                    gCtl.Ctl(j).Text = "0"
                Else
                    gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.CAPACITA, wCarica.gsngOlioCaricato, False, ADCVAL.none, 0, -1)
                End If
                If gblnOilType = False Then
                    j = CTL.LBL1DES
                    gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Olio_caricato) & " (1)"
                Else
                    j = CTL.LBL1DES
                    gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Olio_caricato) & " (2)"
                End If
                j = CTL.LBL1UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.CAPACITA)
                j = CTL.LBL2
                If gblnDyeEnabled = False Or gblnManualOilDye Then
                    gCtl.Ctl(j).Text = "0"
                Else
                    gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.CAPACITA, wCarica.gsngTraccianteCaricato, False, ADCVAL.none, 0, -1)
                End If
                j = CTL.LBL2DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Tracciante)
                j = CTL.LBL2UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.CAPACITA)
                j = CTL.LBL3
                gCtl.Ctl(j).Text = app_ValVideo(DIMENSION.PESOK05, wRecupero.gsngRefrigeranteRecuperato, False, ADCVAL.none, 0, -1)
                j = CTL.LBL3DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Gas_recovered)
                j = CTL.LBL3UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.PESOK)
                j = CTL.LBL4
                ' Drained oil here is gated on the oil input flags, the same test as the
                ' charged-oil row, and then on drain success.
                If (gblnOilInEnable = False And gblnOilIn2Enable = False) Or (gblnManualOilDye) Then
                    gCtl.Ctl(j).Text = "0"
                Else
                    If wScaricoOlio.gblnOilDrainSucceded Then
                        strOil = app_ValVideo(DIMENSION.CAPACITA, wScaricoOlio.gsngOlioRecuperato, False, ADCVAL.none, 0, -1)
                    Else
                        strOil = "0"
                    End If
                    gCtl.Ctl(j).Text = strOil
                End If
                j = CTL.LBL4DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Olio_scaricato)
                j = CTL.LBL4UDM
                gCtl.Ctl(j).Text = app_GetsUdm(DIMENSION.CAPACITA)
                j = CTL.LBL5
                gCtl.Ctl(j).Text = CStr(CInt(gsngTempoVuoto)) & ":00"
                j = CTL.LBL5DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Tempo_di_vuoto)
                j = CTL.LBL5UDM
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.min)
                If gblnExecLeakTest Then
                    If gblnEsitoLeakTest Then
                        strMode = lng_Gets(modLingue.IDS.Passed)
                    Else
                        strMode = lng_Gets(modLingue.IDS.Failed)
                    End If
                Else
                    strMode = lng_Gets(modLingue.IDS.non_eseguito)
                End If
                j = CTL.LBL6
                gCtl.Ctl(j).Text = strMode
                j = CTL.LBL6DES
                gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Esito_Leak_Test)
            ' Unknown page: only the title text is assigned and seven rows are laid out, with no
            ' row texts set here.
            Case Else
                lyRows = 7
                strEsito = lng_Gets(modLingue.IDS.Esito_Automatico)
        End Select

        ' formattazione layout video start
        y0 = LAY_YBASE
        ly0 = LAY_YBOTTOM
        yEnd = -1
        ' Pulls the row band inward for short pages. Two rows: top 60+36=96, bottom 200-36=164,
        ' dy=(164-96)\2=34, so rows sit at 96 and 130. Three rows: 60*0.33=19.8 is rounded on
        ' assignment to the Integer, giving top 80, bottom 180 and dy 33. One row: top 120, bottom
        ' 140, dy 20.
        Select Case lyRows
            Case 1
                y0 += LAY_YBASE
                ly0 -= LAY_YBASE
            Case 2
                y0 += LAY_YBASE * 0.6
                ly0 -= LAY_YBASE * 0.6
            Case 3
                y0 += LAY_YBASE * 0.33
                ly0 -= LAY_YBASE * 0.33
            Case 4
                y0 += LAY_YBASE * 0.08
                ly0 -= LAY_YBASE * 0.08
            ' Six and seven rows keep the full 60-200 band, with dy 23 and 20. Instead they pass
            ' yEnd to the value controls: 19.8, stored as 20, for six rows and 17 for seven.
            Case 6
                yEnd = LAY_YBASE * 0.33
            Case 7
                yEnd = 17
        End Select

        ' iRow keeps the band's top, because y0 is reused inside the loop for each control's own
        ' y.
        iRow = y0
        dy = (ly0 - iRow) \ lyRows

        ' Covers the 21 row labels, indices 0-20. Example with lyRows=2 and dy 34: i=4 (LBL1DES)
        ' is row 1 at y 130, while i=7 (LBL2DES) wraps to row 0 at y 96 and is hidden later.
        For i = 0 To CTL.LBLTITLE - 1

            y0 = iRow + ((i \ 3) Mod lyRows) * dy
            j = i Mod 3
            Select Case j
                Case 0  ' valore
                    ' Value fields use the INPUTUSER layout on six- and seven-row pages and plain
                    ' TXT otherwise. Manual oil/dye forces INPUTUSER for the LBL1, LBL2 and LBL4
                    ' value fields so the editing step can open them.
                    n = CInt(IIf(lyRows > 4, CTLLAYOUTTYPE.INPUTUSER, CTLLAYOUTTYPE.TXT))
                    Select Case idEsito
                        Case modApp.PAG.RECUPERO, modApp.PAG.CARICA, modApp.PAG.AUTOMATICA
                            If gblnManualOilDye And (i = CTL.LBL1 Or i = CTL.LBL4) Then
                                n = CTLLAYOUTTYPE.INPUTUSER
                            End If
                            If gblnManualOilDye And i = CTL.LBL2 Then
                                n = CTLLAYOUTTYPE.INPUTUSER
                            End If
                    End Select
                    app_LayoutAndSetCtl(i, CType(n, CTLLAYOUTTYPE), LAY_CTLX, y0, -1, yEnd, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
                Case 1  ' descrizione
                    app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.DES, LAY_CTLDX, y0, 170, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
                Case 2  ' udm
                    ' The unit label sits 4 pixels below its row on the automatic and flushing
                    ' pages and 8 pixels below on the others.
                    If idEsito = modApp.PAG.AUTOMATICA Or idEsito = modApp.PAG.FLUSHING Then
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, LAY_CTLUX, y0 + 4, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
                    Else
                        app_LayoutAndSetCtl(i, CTLLAYOUTTYPE.UDM, LAY_CTLUX, y0 + 8, -1, -1, BTNHORMAP.last, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)
                    End If
            End Select
        Next

        ' titolo
        j = CTL.LBLTITLE
        gCtl.Ctl(j).Text = strEsito
        ' Title is placed at (10,38) in blue, above the rows.
        app_LayoutAndSetCtl(j, CTLLAYOUTTYPE.MSG, 10, 38, -1, -1, BTNHORMAP.last, CODCOLOR.BLUE, -1, "", ContentAlignment.TopRight)

        ' pulsante avanti
        j = CTL.BTNOK
        gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Ok)
        ' Buttons are positioned by their BTNHORMAP slot; the -1 coordinates leave placement to
        ' that slot.
        app_LayoutAndSetCtl(j, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)

        ' pulsante indietro
        j = CTL.BTNESC
        gCtl.Ctl(j).Text = lng_Gets(modLingue.IDS.Esc)
        app_LayoutAndSetCtl(j, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", ContentAlignment.TopRight)


        ' Both branches set the same prompt; the PDF procedure also switches it to 8-point bold
        ' Arial.
        If gblnCoWoProcedurePDF Then
            fMain.lblMsgBottom.Text = lng_Gets(IDS.Premere_Ok_per_stampare)
            fMain.lblMsgBottom.Font = New Font("Arial", 8, FontStyle.Bold)
        Else
            fMain.lblMsgBottom.Text = lng_Gets(IDS.Premere_Ok_per_stampare)
        End If

        ' Layout stays suspended while all controls are added. ResumeLayout(False) at the end
        ' releases it without forcing an immediate layout pass.
        fMain.SuspendLayout()

        ' Only the first lyRows*3 labels are shown, for example 6 with two rows. TXT controls are
        ' made read-only and non-numeric here. The editing step below must come after this loop,
        ' because it reopens specific fields.
        For i = 0 To CTL.LBLTITLE - 1
            If i < lyRows * 3 Then
                gCtl.Ctl(i).ctl.Visible = True
            Else
                gCtl.Ctl(i).ctl.Visible = False
            End If
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
            If gCtl.Ctl(i).typ = CTLTYP.TXT Then
                CType(gCtl.Ctl(i).ctl, clsEditMobile).Numeric = False
                CType(gCtl.Ctl(i).ctl, clsEditMobile).NoEditabled = True
            End If
        Next
        ' Title and both buttons are always shown.
        For i = CTL.LBLTITLE To CTL.last - 1
            gCtl.Ctl(i).ctl.Visible = True
            fMain.Controls.Add(gCtl.Ctl(i).ctl)
        Next

        ' For the PDF procedure, adds a 24x24 logo at (30,10), stretched from a bitmap in the
        ' application folder.
        If gblnCoWoProcedurePDF Then
            Dim TheCompanyLogo As PictureBox = New PictureBox()
            TheCompanyLogo.Width = 24
            TheCompanyLogo.Height = 24
            TheCompanyLogo.Image = ce_GetBitmapFromFile(App.strPath & "logoIXTEVIO.bmp")
            TheCompanyLogo.Left = 30
            TheCompanyLogo.Top = 10
            TheCompanyLogo.SizeMode = PictureBoxSizeMode.StretchImage
            TheCompanyLogo.Visible = True
            fMain.Controls.Add(TheCompanyLogo)
        End If

        ' Both buttons start enabled; the print paths disable them while printing.
        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True

        fMain.lblMsgBottom.Visible = True

        ' Editing attivo
        Select Case idEsito
            ' Recovery with manual oil/dye turns the oil row into a focused numeric edit field.
            ' gMultiEdit records that an edit field is active.
            Case modApp.PAG.RECUPERO
                If gblnManualOilDye Then
                    gMultiEdit = True
                    CType(gCtl.Ctl(CTL.LBL1).ctl, clsEditMobile).Numeric = True
                    CType(gCtl.Ctl(CTL.LBL1).ctl, clsEditMobile).NoEditabled = False
                    gCtl.Ctl(CTL.LBL1).ctl.Focus()
                End If
            Case modApp.PAG.VUOTO, modApp.PAG.FLUSHING
                ' Vacuum with gblnSAE hides the whole leak-test row. Otherwise the row's unit
                ' label is hidden and its value control is widened to 130.
                If (idEsito = modApp.PAG.VUOTO) And (gblnSAE) Then
                    gCtl.Ctl(CTL.LBL1).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL1UDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL1DES).ctl.Visible = False
                Else
                    j = CTL.LBL1UDM
                    gCtl.Ctl(j).ctl.Visible = False
                    j = CTL.LBL1
                    gCtl.Ctl(j).ctl.Width = 130
                End If
            Case modApp.PAG.CARICA
                ' Oil and dye fields open only when a non-zero amount was charged. Oil takes focus
                ' first; dye takes focus only if gMultiEdit is still False, meaning the oil field
                ' was not opened.
                If gblnSAE Or gidMarket = GMARKET.USA Then
                    gCtl.Ctl(CTL.LBL1).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL1UDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL1DES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL2).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL2UDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL2DES).ctl.Visible = False
                Else
                    If gblnManualOilDye AndAlso wCarica.gsngOlioCaricato > 0 Then
                        gMultiEdit = True
                        CType(gCtl.Ctl(CTL.LBL1).ctl, clsEditMobile).Numeric = True
                        CType(gCtl.Ctl(CTL.LBL1).ctl, clsEditMobile).NoEditabled = False
                        gCtl.Ctl(CTL.LBL1).ctl.Focus()
                    End If
                    If gblnManualOilDye AndAlso wCarica.gsngTraccianteCaricato > 0 Then
                        CType(gCtl.Ctl(CTL.LBL2).ctl, clsEditMobile).Numeric = True
                        CType(gCtl.Ctl(CTL.LBL2).ctl, clsEditMobile).NoEditabled = False
                        If Not gMultiEdit Then
                            gMultiEdit = True
                            gCtl.Ctl(CTL.LBL2).ctl.Focus()
                        End If
                    End If
                    ' Dye rows are hidden when dye is disabled, even though their value was set to
                    ' 0 above.
                    If gblnDyeEnabled = False Then
                        gCtl.Ctl(CTL.LBL2).ctl.Visible = False
                        gCtl.Ctl(CTL.LBL2UDM).ctl.Visible = False
                        gCtl.Ctl(CTL.LBL2DES).ctl.Visible = False
                    End If
                End If
            ' Automatic: the leak-test row (LBL6) loses its unit label and its value is widened to
            ' 130, as on the vacuum page.
            Case modApp.PAG.AUTOMATICA
                j = CTL.LBL6UDM
                gCtl.Ctl(j).ctl.Visible = False
                j = CTL.LBL6
                gCtl.Ctl(j).ctl.Width = 130

                ' gblnSAE hides the drained-oil and leak-test rows. gblnSAE or the USA market also
                ' hides the oil and dye charge rows and, with gblnOilOutEnable, opens the
                ' drained-oil field for entry.
                If gblnSAE Then
                    gCtl.Ctl(CTL.LBL4).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL4UDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL4DES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL6).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL6UDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL6DES).ctl.Visible = False
                End If
                If gblnSAE Or gidMarket = GMARKET.USA Then
                    gCtl.Ctl(CTL.LBL1).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL1UDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL1DES).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL2).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL2UDM).ctl.Visible = False
                    gCtl.Ctl(CTL.LBL2DES).ctl.Visible = False
                    If gblnOilOutEnable Then
                        CType(gCtl.Ctl(CTL.LBL4).ctl, clsEditMobile).Numeric = True
                        CType(gCtl.Ctl(CTL.LBL4).ctl, clsEditMobile).NoEditabled = False
                        gCtl.Ctl(CTL.LBL4).ctl.Focus()
                    End If
                Else
                    If Not gblnOilOutEnable Then
                        gCtl.Ctl(CTL.LBL4).ctl.Visible = False
                        gCtl.Ctl(CTL.LBL4UDM).ctl.Visible = False
                        gCtl.Ctl(CTL.LBL4DES).ctl.Visible = False
                    End If
                    If gblnManualOilDye Then
                        ' gMultiEdit is set before the dye test below, so the dye field becomes
                        ' editable but focus stays on the drained-oil field.
                        gMultiEdit = True
                        If wCarica.gsngOlioCaricato > 0 Then
                            CType(gCtl.Ctl(CTL.LBL1).ctl, clsEditMobile).Numeric = True
                            CType(gCtl.Ctl(CTL.LBL1).ctl, clsEditMobile).NoEditabled = False
                        End If
                        CType(gCtl.Ctl(CTL.LBL4).ctl, clsEditMobile).Numeric = True
                        CType(gCtl.Ctl(CTL.LBL4).ctl, clsEditMobile).NoEditabled = False
                        gCtl.Ctl(CTL.LBL4).ctl.Focus()
                    End If
                    If gblnManualOilDye AndAlso wCarica.gsngTraccianteCaricato > 0 Then
                        CType(gCtl.Ctl(CTL.LBL2).ctl, clsEditMobile).Numeric = True
                        CType(gCtl.Ctl(CTL.LBL2).ctl, clsEditMobile).NoEditabled = False
                        If Not gMultiEdit Then
                            gMultiEdit = True
                            gCtl.Ctl(CTL.LBL2).ctl.Focus()
                        End If
                    End If
                    If gblnDyeEnabled = False Then
                        gCtl.Ctl(CTL.LBL2).ctl.Visible = False
                        gCtl.Ctl(CTL.LBL2UDM).ctl.Visible = False
                        gCtl.Ctl(CTL.LBL2DES).ctl.Visible = False
                    End If
                End If
        End Select

        fMain.ResumeLayout(False)

        ' Called last, after every control is placed and shown.
        app_PageSign("ES0")
    End Function

#End Region

#Region "Store procedure and vehicle data"

    ''' <summary>
    ''' Copies gastrCliente entries 1, 2 and 5 into the report's make, model and VIN. The VIN is the
    ''' key StoreProcedureData saves under and Stampa reloads by.
    ''' </summary>
    Public Sub StoreVehicleData(ByRef reportData As ReportData)
        reportData.VehicleMake = gastrCliente(1)
        reportData.VehicleModel = gastrCliente(2)
        reportData.Vin = gastrCliente(5)
    End Sub

    ''' <summary>
    ''' Stamps the current time and the configuration flag, then fills the report fields that apply
    ''' to resultsPage and saves them under reportData.Vin with a ServiceType chosen per page. Pages
    ''' not listed are not saved. WarrantyCode_UpdateAmbientTemp_Humdity must run first so the
    ''' temperature and humidity copied here are current.
    ''' </summary>
    Public Sub StoreProcedureData(ByVal resultsPage As modApp.PAG, ByVal reportData As ReportData)

        Dim dataManager As DataStoreManager
        dataManager = CType(DataStoreAccess.DataStore, DataStoreManager)
        reportData.ServiceDateAndTime = Now()
        ' True only for the one unit configuration compared here.
        reportData.ChryslerMode = CBool(IIf(gUnitConfiguration = UNITCONFIGRATION.CHRYSLER, True, False))
        reportData.AutoVinUsed = False

        Select Case resultsPage
            Case modApp.PAG.RECUPERO
                ' gblnHoseFlushPerformed is consumed: it is copied into the report and then
                ' cleared, so a later save does not report it again.
                reportData.HighVoltageSystem = gblnHoseFlushPerformed
                gblnHoseFlushPerformed = False
                reportData.AmbientTemperature = RefrigerantDataItems.Temperature
                reportData.AmbientHumidity = RefrigerantDataItems.Humidity
                reportData.HighSidePressure = RefrigerantDataItems.HighSidePressure
                reportData.LowSidePressure = RefrigerantDataItems.LowSidePressure
                reportData.PercentageOfR1234yf = RefrigerantDataItems.R1234yf
                reportData.PercentageOfR134a = RefrigerantDataItems.R134a
                reportData.PercentageOfHCR152a = RefrigerantDataItems.R152a_HC
                reportData.PercentageOfR22 = RefrigerantDataItems.R22
                reportData.PercentageOfOtherGas = RefrigerantDataItems.Other
                reportData.AirInRefrigerant = RefrigerantDataItems.Air
                reportData.RefrigerantRecovered = wRecupero.gsngRefrigeranteRecuperato
                reportData.OilRecovered = wScaricoOlio.gsngOlioRecuperato
                ' Saved under the VIN, but Stampa reads the recovery printout's record from
                ' DataStoreManager.RecoverFileName instead.
                dataManager.SaveData(reportData.Vin, ServiceType.ServiceRecovery, reportData)
            Case modApp.PAG.VUOTO
                reportData.AmbientTemperature = RefrigerantDataItems.Temperature
                reportData.AmbientHumidity = RefrigerantDataItems.Humidity
                ' Vacuum time in whole minutes via CInt, so 20.4 becomes a 20-minute TimeSpan.
                Dim itsVacuumTime As New TimeSpan(0, CInt(gsngTempoVuoto), 0)
                reportData.VacuumTime = itsVacuumTime
                ' Vacuum and flushing are both saved as ServiceScopingAuto.
                dataManager.SaveData(reportData.Vin, ServiceType.ServiceScopingAuto, reportData)


            Case modApp.PAG.CARICA
                reportData.HighVoltageSystem = gblnHoseFlushPerformed
                gblnHoseFlushPerformed = False
                reportData.RefrigerantCharged = wCarica.gsngRefrigeranteCaricato
                reportData.AmbientTemperature = RefrigerantDataItems.Temperature
                reportData.AmbientHumidity = RefrigerantDataItems.Humidity
                reportData.ChargedOil = wCarica.gsngOlioCaricato
                reportData.UVDye = wCarica.gsngTraccianteCaricato
                reportData.HighSidePressure = RefrigerantDataItems.HighSidePressure
                reportData.LowSidePressure = RefrigerantDataItems.LowSidePressure
                ' For the configuration compared here, AmountRequired is the charge minus the
                ' recovered gas. A negative recovery counts as 0 and a negative result is clamped
                ' to 0. Example: charged 0.50 and recovered 0.62 gives 0; recovered -1 gives 0.50.
                If gUnitConfiguration = UNITCONFIGRATION.CHRYSLER Then
                    Dim totQRecovery As Single = 0
                    Dim totQAllowance As Single

                    If wRecupero.gsngRefrigeranteRecuperato >= 0 Then
                        totQRecovery = wRecupero.gsngRefrigeranteRecuperato
                    End If

                    totQAllowance = wCarica.gsngRefrigeranteCaricato - totQRecovery
                    If totQAllowance < 0 Then
                        totQAllowance = 0
                    End If
                    reportData.AmountRequired = totQAllowance
                End If
                dataManager.SaveData(reportData.Vin, ServiceType.ServiceCharge, reportData)
            Case modApp.PAG.AUTOMATICA
                reportData.HighVoltageSystem = gblnHoseFlushPerformed
                gblnHoseFlushPerformed = False
                reportData.RefrigerantCharged = wCarica.gsngRefrigeranteCaricato
                reportData.AmbientTemperature = RefrigerantDataItems.Temperature
                reportData.AmbientHumidity = RefrigerantDataItems.Humidity
                reportData.ChargedOil = wCarica.gsngOlioCaricato
                reportData.UVDye = wCarica.gsngTraccianteCaricato
                reportData.RefrigerantRecovered = wRecupero.gsngRefrigeranteRecuperato
                reportData.OilRecovered = wScaricoOlio.gsngOlioRecuperato
                Dim itsVacuumTime As New TimeSpan(0, CInt(gsngTempoVuoto), 0)
                reportData.VacuumTime = itsVacuumTime
                reportData.HighSidePressure = RefrigerantDataItems.HighSidePressure
                reportData.LowSidePressure = RefrigerantDataItems.LowSidePressure
                reportData.PercentageOfR1234yf = RefrigerantDataItems.R1234yf
                reportData.PercentageOfR134a = RefrigerantDataItems.R134a
                reportData.PercentageOfHCR152a = RefrigerantDataItems.R152a_HC
                reportData.PercentageOfR22 = RefrigerantDataItems.R22
                reportData.PercentageOfOtherGas = RefrigerantDataItems.Other
                reportData.AirInRefrigerant = RefrigerantDataItems.Air
                ' Same clamped charge-minus-recovery figure as on the charge page.
                If gUnitConfiguration = UNITCONFIGRATION.CHRYSLER Then
                    Dim totQRecovery As Single = 0
                    Dim totQAllowance As Single

                    If wRecupero.gsngRefrigeranteRecuperato >= 0 Then
                        totQRecovery = wRecupero.gsngRefrigeranteRecuperato
                    End If

                    totQAllowance = wCarica.gsngRefrigeranteCaricato - totQRecovery
                    If totQAllowance < 0 Then
                        totQAllowance = 0
                    End If
                    reportData.AmountRequired = totQAllowance
                End If
                dataManager.SaveData(reportData.Vin, ServiceType.ServiceAuto, reportData)
            ' Flushing stores only ambient data and vacuum time; the flush charge amounts shown on
            ' screen are not saved here.
            Case modApp.PAG.FLUSHING

                reportData.AmbientTemperature = RefrigerantDataItems.Temperature
                reportData.AmbientHumidity = RefrigerantDataItems.Humidity

                Dim itsVacuumTime As New TimeSpan(0, CInt(gsngTempoVuoto), 0)
                reportData.VacuumTime = itsVacuumTime
                dataManager.SaveData(reportData.Vin, ServiceType.ServiceScopingAuto, reportData)
        End Select

    End Sub

#End Region

    ''' <summary>
    ''' Entry point for every event on this page. intMode selects INIT (restart), GOTOSTS (jump to
    ''' state intParam), KEYPC (control index pressed, in intParam) or IOMESSAGE (message in
    ''' intParam, option in intOption). The Do loop runs states back to back while each sets done,
    ''' and exits at the first state that leaves done False, to wait for the next call.
    ''' </summary>
    Public Sub wEsiti_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Last state traced. -2 is never a real state, so the first pass always logs, and the done
        ' state resets it.
        Static ix As Integer = -2
        Dim done As Boolean
        Dim intNewSts As PAG = PAG.init
        Dim intKeyPC As Integer = -1
        Dim inIoMsg As IOMSG = IOMSG.none
        Dim intIoOpt As Integer = -1
        Dim intSts2 As Integer

        If intMode = AUTOMA.INIT Then intSts = STS.init
        If intMode = AUTOMA.GOTOSTS Then intSts = CType(intParam, wEsiti.STS)
        If intMode = AUTOMA.KEYPC Then intKeyPC = intParam

        ' elabora i messaggi asincroni
        If intMode = AUTOMA.IOMESSAGE Then
            ' I/O messages that arrive before layout, during the beep, or after the page finished
            ' are logged and dropped.
            If intSts = wEsiti.STS.BEEP Or intSts = wEsiti.STS.done Or intSts = wEsiti.STS.init Then
                inIoMsg = CType(intParam, IOMSG)
                Trace.WriteLine("wEsiti IO canc " & inIoMsg.ToString & " (" & intSts.ToString & ")")
                Return
            Else
                inIoMsg = CType(intParam, IOMSG)
                intIoOpt = intOption
            End If
        End If

        io_DebugString("++wEsiti: " & intSts.ToString & " - Mode: " & intMode.ToString, False)
        If inIoMsg > -1 Then io_DebugString("     !app wEsiti MSG: " & inIoMsg.ToString, False)

        ' Errors and warnings pack button flags in the high 16 bits and the code in the low 16.
        ' Example: &H30042 gives intSts2 = &H30000, showing both ESC (&H20000) and OK (&H10000),
        ' and leaves code &H42 = 66.
        If inIoMsg = IOMSG._ERROR Or inIoMsg = IOMSG._WARNING Then
            intSts2 = intIoOpt And &HFFFF0000
            intIoOpt = intIoOpt And &HFFFF
            gCtl.Ctl(CTL.BTNESC).ctl.Visible = ((intSts2 And &H20000) <> 0)
            gCtl.Ctl(CTL.BTNOK).ctl.Visible = ((intSts2 And &H10000) <> 0)
        End If

        ' Jumps straight to done and picks the next page; the air purge started after recovery
        ' ends the page this way.
        If inIoMsg = IOMSG.PROCEDURECOMPLETE Then
            done = True
            intSts = STS.done
            intNewSts = CType(modApp.app_GotoPag(gPagp), PAG)
        End If

        ' Only warnings 66 and 69 show a message box and move to WAITUSER; errors and other
        ' warnings only change which buttons are visible.
        Select Case inIoMsg
            Case IOMSG._WARNING
                Select Case intIoOpt
                    Case 66
                        str = lng_Gets(modLingue.IDS.Sorgente_serbatoio_vuoto) & vbLf & lng_Gets(modLingue.IDS.Premere_OK_per_continuare)
                        modAppLayout.app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        intSts = STS.WAITUSER

                    Case 69
                        str = lng_Gets(modLingue.IDS.Errore_pulizia_aria) & vbLf & lng_Gets(modLingue.IDS.Premere_OK_per_continuare)
                        modAppLayout.app_MsgBox(True, MSGBOXTYP.INFO, str, -1, False, "")
                        ' For the configuration compared here, the air-purge error text is
                        ' appended to gstrMsgAlarm only once, with a '#' separator. gstrDateAlarm
                        ' becomes year/month/day;hour:minute; with two-digit month, day, hour and
                        ' minute.
                        If gUnitConfiguration = UNITCONFIGRATION.PSA Then
                            If gstrMsgAlarm.IndexOf(lng_Gets(modLingue.IDS.Errore_pulizia_aria)) < 0 Then
                                gstrMsgAlarm &= lng_Gets(modLingue.IDS.Errore_pulizia_aria) & "#"
                                gstrDateAlarm = String.Format("{0:00}/{1:00}/{2:00}", Now.Year, Now.Month, Now.Day) & ";" & String.Format("{0:00}:{1:00}", Now.Hour, Now.Minute) & ";"
                            End If
                        End If

                        intSts = STS.WAITUSER

                End Select

        End Select

        Do
            ' A state must set done for another state to run in the same call. A key press is used
            ' only by the first pass, because intKeyPC is cleared at the loop's end.
            done = False

            ' DoEvents lets pending UI events run between chained states.
            System.Windows.Forms.Application.DoEvents()

            If intSts <> ix Then
                ix = intSts
                io_DebugString("   #app wEsiti: " & intSts.ToString & " - Mode: " & intMode.ToString, False)
            End If

            Select Case intSts
                ' Removes the previous page's controls from fMain and continues to LAYOUT in the
                ' same call. With gblnCoWoProcedurePDF the procedure is marked completed as soon
                ' as its results page opens.
                Case STS.init
                    app_TogliControlli(fMain, False)
                    done = True
                    intSts = STS.LAYOUT
                    If gblnCoWoProcedurePDF Then
                        gblnCoWoProcedureCompleted = True
                    End If
                ' Order matters here. idEsito must be set before StoreProcedureData and CtlSetup,
                ' and the ambient refresh must come before the save so the report gets current
                ' temperature and humidity.
                Case STS.LAYOUT
                    Dim PCulReportData As New ReportData

                    StoreVehicleData(PCulReportData)

                    idEsito = gPagp
                    'Memorizzo temperatura e humidity in RefrigerantDataItems
                    WarrantyCode_UpdateAmbientTemp_Humdity()

                    StoreProcedureData(idEsito, PCulReportData)

                    CtlSetup()

                    gblnOnChangePag = False

                    ' With gblnAsanetProcedure, stores the end time as dd.MM.yyyy HH:mm and writes
                    ' the result file before removing the stop file.
                    If gblnAsanetProcedure Then
                        uAsanet.AsanetRunningService.ora_fine_test = Format(Now, "dd.MM.yyyy HH:mm")
                        app_ASANETObject_WriteResultDataFile(idEsito)

                        ' *** SEND CONTROL MESSAGE TO REMOTE CLIENT ***
                        app_removeSTOPFile()
                    End If

                    done = True
                    intSts = STS.BEEP

                    ' For a remote task, writes the result file, sets the phase to PRC_END and
                    ' notifies the server app.
                    If gblnIXTEVIOTask Then
                        app_IXTEVIOObject_WriteResultDataFile(idEsito)
                        gstrPhaseProcedure = "PRC_END"
                        app_SendIXTEVIOMessageToServerApp(False)
                    End If

                    ' After recovery an air purge starts. Its PROCEDURECOMPLETE message later ends
                    ' the page even if no key was pressed.
                    If idEsito = PAG.RECUPERO Then
                        io_GoProcedure(IOPROC.AIRPURGE, 1)
                    End If

                    If gblnCoWoProcedurePDF Then
                        app_IXTEVIOObject_WriteResultDataFile(idEsito)
                    End If

                Case STS.BEEP
                    ' Closes any open message box. The end beep then plays unless the user or the
                    ' procedure aborted or ProcEndBeepJustPerformed is already set.
                    modAppLayout.app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")


                    If Not gblnAbortUser And Not gblnAbortProc Then
                        If Not ProcEndBeepJustPerformed Then
                            io_ProcEndBeep()
                            ProcEndBeepJustPerformed = False
                        End If
                    End If
                    done = True
                    intSts = STS.USERINPUT

                Case STS.USERINPUT
                    ' Keys act only while their button is enabled, so presses during printing or
                    ' during the 2-second OK lockout are ignored.
                    If intKeyPC > -1 Then
                        Select Case intKeyPC
                            ' ESC prints through the exclusive-file variant and hides the bottom
                            ' prompt. On recovery it also sends 2 to AD_USER, and the page stays
                            ' open until the purge ends it.
                            Case CTL.BTNESC
                                If gCtl.Ctl(CTL.BTNESC).ctl.Enabled Then
                                    gCtl.Ctl(CTL.BTNESC).ctl.Focus()
                                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                                    prn_Exclusive2FileEnabled(True)
                                    Stampa()
                                    prn_Exclusive2FileEnabled(False)
                                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
                                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
                                    If fMain.lblMsgBottom.Visible Then fMain.lblMsgBottom.Visible = False
                                    If idEsito = modApp.PAG.RECUPERO Then
                                        io_SetValue(modIo.IOTODLL.AD_USER, 2)
                                    End If

                                    ' When a vehicle came from a database and gblnAsanetProcedure
                                    ' is off, asks whether to clear its data and waits in
                                    ' REQUESTCANCEL. Otherwise every page except recovery leaves
                                    ' at once.
                                    If (gblnDbAutoSelected Or gblnDbPersonalSelected) And Not gblnAsanetProcedure Then
                                        str = lng_Gets(modLingue.IDS.Cancellare_dati_veicolo_QUESTION)
                                        modAppLayout.app_MsgBox(True, MSGBOXTYP.INFO, str, -1, True, "")
                                        intSts = STS.REQUESTCANCEL
                                    Else
                                        If idEsito <> modApp.PAG.RECUPERO Then
                                            done = True
                                            intSts = STS.done
                                            intNewSts = CType(modApp.app_GotoPag(gPagp), PAG)
                                        End If
                                        If gblnCoWoProcedurePDF Then
                                            GetMeasures()
                                        End If
                                    End If
                                End If
                            ' OK prints through the file variant and keeps the page open. The
                            ' buttons stay disabled until tmrEsiti fires 2000 ms later.
                            Case CTL.BTNOK

                                If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then
                                    gCtl.Ctl(CTL.BTNOK).ctl.Focus()
                                    gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False
                                    gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
                                    ' Processes pending UI events, such as the buttons' disabled
                                    ' state, before printing starts.
                                    System.Windows.Forms.Application.DoEvents()
                                    prn_2FileEnabled(True)
                                    Stampa()
                                    prn_2FileEnabled(False)
                                    If gblnCoWoProcedurePDF Then
                                        GetMeasures()
                                    End If
                                    tmrEsiti = New Timer()
                                    tmrEsiti.Interval = 2000
                                    tmrEsiti.Enabled = True

                                End If

                        End Select
                    End If

                ' Either answer leaves the page; only OK also clears both database-selection
                ' flags.
                Case STS.REQUESTCANCEL
                    If intKeyPC > -1 Then
                        Select Case intKeyPC
                            Case CTL.BTNESC
                                done = True
                                intSts = STS.done
                                intNewSts = CType(modApp.app_GotoPag(gPagp), PAG)
                            Case CTL.BTNOK
                                done = True
                                intSts = STS.done
                                intNewSts = CType(modApp.app_GotoPag(gPagp), PAG)
                                gblnDbAutoSelected = False
                                gblnDbPersonalSelected = False
                        End Select
                    End If

                ' Entered after warnings 66 and 69. A press on a visible control closes the box
                ' and sends 1 for OK (also clearing gblnAbortUser) or 2 for ESC to AD_USER, then
                ' returns to USERINPUT.
                Case STS.WAITUSER

                    If intKeyPC > -1 And intKeyPC < CTL.last Then
                        If gCtl.Ctl(intKeyPC).ctl.Visible Then
                            If gblnMsgBoxView Then
                                modAppLayout.app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                            End If
                            Select Case intKeyPC
                                Case CTL.BTNOK
                                    io_SetValue(modIo.IOTODLL.AD_USER, 1)
                                    If gblnAbortUser Then gblnAbortUser = False
                                Case CTL.BTNESC
                                    io_SetValue(modIo.IOTODLL.AD_USER, 2)
                            End Select
                            intSts = STS.USERINPUT
                        End If
                    End If

                Case STS.done

                    ' Left False so the loop exits after handing over to the next page.
                    done = False

                    ' Closes any message box or progress bar still open so none carries over to
                    ' the next page.
                    If gblnMsgBoxView Then
                        modAppLayout.app_MsgBox(False, MSGBOXTYP.INFO, "", -1, False, "")
                    End If
                    If gblnPrgBarView Then
                        modAppLayout.app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
                    End If

                    If fMain.lblMsgBottom.Visible Then fMain.lblMsgBottom.Visible = False
                    ' The page can end (the recovery's air purge) before the OK print's timer gives the buttons
                    ' back; its tick would then reach the next page's controls.
                    If tmrEsiti IsNot Nothing Then tmrEsiti.Enabled = False
                    ' The CoRe report takes this page's measures however it ends (the air purge ends it unasked).
                    If gblnCoWoProcedurePDF Then GetMeasures()

                    ' -1 is outside STS, so later calls only reach the Case -1 trace until INIT
                    ' resets the state. ix is reset so the next state change is logged.
                    intSts = -1
                    ix = -2
                    io_IoUtility(IOUTILITY.UserEnd, "", -1, -1, -1)

                    ' Starts the page that app_GotoPag chose when the state was set to done.
                    app_StartPag(CInt(gPag), -1, CInt(intNewSts))

                Case -1
                    Trace.WriteLine("!!wEsiti sts=-1")

            End Select
            If done = False Then Exit Do
            intKeyPC = -1
        Loop

    End Sub
    ''' <summary>
    ''' Prints the results: header, vehicle data, title and refrigerant name, then for each page row
    ''' a description line followed by a "value unit" line. Both lines are read from the on-screen
    ''' controls, so hand-edited fields print as typed. The stored report is loaded mainly to carry
    ''' the warranty code on the charge and automatic pages. Ends with the disclaimer and two
    ''' prn_Print calls, the second after a 128/"2" line.
    ''' </summary>
    Private Sub Stampa()
        Dim isSpecialOpt As Boolean = False
        Dim strStampa As String
        Dim strMode As String
        Dim istrMode As String
        Dim j As CTL, k As CTL, n As CTL
        Dim dvoltage As Single, sngValue As Single

        ' A positive reading sets isSpecialOpt, which changes the charge title and adds a line in
        ' the charge section.
        io_GetData(TYPEDATA.VALUE, 80, dvoltage, sngValue)
        If dvoltage > 0 Then
            isSpecialOpt = True
        End If
        ' The second header flag is always True for the PDF procedure; otherwise it is True only
        ' for the one configuration compared.
        If gblnCoWoProcedurePDF Then
            prn_Intestazione(True, True)
        Else
            prn_Intestazione(True, CBool(IIf(gUnitConfiguration = UNITCONFIGRATION.OPEL_VAUXHALL, True, False)))
        End If

        Dim strVin As String = gastrCliente(5)
        Dim dataManager As DataStoreManager
        dataManager = CType(DataStoreAccess.DataStore, DataStoreManager)

        Dim reportData As ReportData
        ' Recovery reloads the record stored under DataStoreManager.RecoverFileName; every other
        ' page reloads by VIN.
        If idEsito = modApp.PAG.RECUPERO Then
            reportData = dataManager.LoadData(DataStoreManager.RecoverFileName)
        Else
            reportData = dataManager.LoadData(strVin)
        End If

        prn_DatiVeicolo()

        ' linea vuota
        prn_AddLine(128, "1")

        ' The special-option charge title prints on two lines, the second indented four spaces,
        ' instead of the combined screen title.
        If isSpecialOpt = True And idEsito = modApp.PAG.CARICA Then
            prn_AddLine(9, lng_Gets(modLingue.IDS.VDA_Test_Bottle))
            prn_AddLine(9, Space(4) & lng_Gets(modLingue.IDS.Esito_carica))

        Else
            prn_AddLine(9, gCtl.Ctl(CTL.LBLTITLE).ctl.Text)
        End If

        ' linea vuota
        prn_AddLine(128, "1")
        ' The refrigerant name printed depends only on gblnRefrigerantType.
        If gblnRefrigerantType Then
            prn_AddLine(8, lng_Gets(modLingue.IDS.Refrigerante) & ": " & "HFO-1234yf")

        Else
            prn_AddLine(8, lng_Gets(modLingue.IDS.Refrigerante) & ": " & "R-134a")

        End If

        ' linea vuota
        prn_AddLine(128, "1")

        reportData.ChryslerMode = CBool(IIf(gUnitConfiguration = UNITCONFIGRATION.CHRYSLER, True, False))

        Select Case idEsito
            Case modApp.PAG.RECUPERO
                ' With gblnGasAnalyser a refrigerant-OK line comes before the figures.
                If gblnGasAnalyser Then
                    modStampa.prn_AddLine(8, lng_Gets(modLingue.IDS.Refrigerant_Ok))

                End If
                j = CTL.LBL0DES
                k = CTL.LBL0
                n = CTL.LBL0UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL1DES
                k = CTL.LBL1
                n = CTL.LBL1UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)


            Case modApp.PAG.VUOTO
                j = CTL.LBL0DES
                k = CTL.LBL0
                n = CTL.LBL0UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                ' With gblnSAE the leak-test pair is skipped, matching the row hidden on screen.
                If Not gblnSAE Then
                    j = CTL.LBL1DES
                    k = CTL.LBL1
                    n = CTL.LBL1UDM
                    strStampa = gCtl.Ctl(j).ctl.Text
                    prn_AddLine(8, strStampa)
                    strMode = gCtl.Ctl(k).ctl.Text
                    istrMode = gCtl.Ctl(n).ctl.Text
                    prn_AddLine(8, strMode & " " & istrMode)

                End If

            Case modApp.PAG.FLUSHING
                j = CTL.LBL0DES
                k = CTL.LBL0
                n = CTL.LBL0UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL1DES
                k = CTL.LBL1
                n = CTL.LBL1UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL2DES
                k = CTL.LBL2
                n = CTL.LBL2UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL3DES
                k = CTL.LBL3
                n = CTL.LBL3UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL4DES
                k = CTL.LBL4
                n = CTL.LBL4UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL5DES
                k = CTL.LBL5
                n = CTL.LBL5UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL6DES
                k = CTL.LBL6
                n = CTL.LBL6UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)

            Case modApp.PAG.CARICA
                ' With the special option an extra VDA_Test_Bottle_Si line precedes the figures.
                If isSpecialOpt = True Then
                    strStampa = lng_Gets(modLingue.IDS.VDA_Test_Bottle_Si)
                    prn_AddLine(8, strStampa)
                End If
                j = CTL.LBL0DES
                k = CTL.LBL0
                n = CTL.LBL0UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                modStampa.prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                modStampa.prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL1DES
                k = CTL.LBL1
                n = CTL.LBL1UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                modStampa.prn_AddLine(8, strMode & " " & istrMode)

                ' The dye pair prints only when dye is enabled.
                If gblnDyeEnabled Then
                    j = CTL.LBL2DES
                    k = CTL.LBL2
                    n = CTL.LBL2UDM
                    strStampa = gCtl.Ctl(j).ctl.Text
                    modStampa.prn_AddLine(8, strStampa)
                    strMode = gCtl.Ctl(k).ctl.Text
                    istrMode = gCtl.Ctl(n).ctl.Text
                    modStampa.prn_AddLine(8, strMode & " " & istrMode)
                End If
                ' With warranty codes enabled, a 17-character VIN gets a fresh code generated from
                ' the record reloaded by VIN. Any other VIN prints whatever code the loaded report
                ' already holds.
                If DataStoreAccess.WarrantyCodeEnabled Then

                    If strVin.Length = 17 Then
                        Dim wCode As New WarrantyCode
                        Dim currentWarrantyCode As String = wCode.GenerateWarrantyCode(dataManager.LoadData(strVin))
                        reportData.WarrantyCode = currentWarrantyCode
                    End If
                    modStampa.prn_AddLine(128, "1")
                    modStampa.prn_AddLine(0, lng_Gets(modLingue.IDS.WCode_WarrantyCode))
                    modStampa.prn_AddLine(0, reportData.WarrantyCode)
                End If

            Case modApp.PAG.AUTOMATICA
                If gblnGasAnalyser Then
                    modStampa.prn_AddLine(8, lng_Gets(modLingue.IDS.Refrigerant_Ok))
                End If
                j = CTL.LBL0DES
                k = CTL.LBL0
                n = CTL.LBL0UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL1DES
                k = CTL.LBL1
                n = CTL.LBL1UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)

                If gblnDyeEnabled Then
                    j = CTL.LBL2DES
                    k = CTL.LBL2
                    n = CTL.LBL2UDM
                    strStampa = gCtl.Ctl(j).ctl.Text
                    prn_AddLine(8, strStampa)
                    strMode = gCtl.Ctl(k).ctl.Text
                    istrMode = gCtl.Ctl(n).ctl.Text
                    prn_AddLine(8, strMode & " " & istrMode)
                End If
                j = CTL.LBL3DES
                k = CTL.LBL3
                n = CTL.LBL3UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL4DES
                k = CTL.LBL4
                n = CTL.LBL4UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                j = CTL.LBL5DES
                k = CTL.LBL5
                n = CTL.LBL5UDM
                strStampa = gCtl.Ctl(j).ctl.Text
                prn_AddLine(8, strStampa)
                strMode = gCtl.Ctl(k).ctl.Text
                istrMode = gCtl.Ctl(n).ctl.Text
                prn_AddLine(8, strMode & " " & istrMode)
                ' With gblnSAE the leak-test pair is omitted.
                If Not gblnSAE Then
                    j = CTL.LBL6DES
                    k = CTL.LBL6
                    n = CTL.LBL6UDM
                    strStampa = gCtl.Ctl(j).ctl.Text
                    prn_AddLine(8, strStampa)
                    strMode = gCtl.Ctl(k).ctl.Text
                    istrMode = gCtl.Ctl(n).ctl.Text
                    prn_AddLine(8, strMode & " " & istrMode)
                End If

                If DataStoreAccess.WarrantyCodeEnabled Then

                    If strVin.Length = 17 Then
                        Dim wCode As New WarrantyCode
                        Dim currentWarrantyCode As String = wCode.GenerateWarrantyCode(dataManager.LoadData(strVin))
                        reportData.WarrantyCode = currentWarrantyCode
                    End If
                    modStampa.prn_AddLine(128, "1")
                    modStampa.prn_AddLine(0, lng_Gets(modLingue.IDS.WCode_WarrantyCode))
                    modStampa.prn_AddLine(0, reportData.WarrantyCode)
                End If
        End Select
        modStampa.prn_Disclaimer()
        ' Prints the report, then a 128/"2" line is added and printed separately.
        modStampa.prn_Print()
        modStampa.prn_AddLine(128, "2")
        modStampa.prn_Print()
    End Sub
    ''' <summary>
    ''' A new Timer is created on each OK print, and WithEvents binds tmrEsiti_Tick to the latest
    ''' one. The done state disables it.
    ''' </summary>
    Private WithEvents tmrEsiti As Timer
    ''' <summary>
    ''' Disables itself first so it fires only once, then gives both buttons back after the 2000 ms
    ''' lockout.
    ''' </summary>
    Private Sub tmrEsiti_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tmrEsiti.Tick
        tmrEsiti.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = True
        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = True
        System.Windows.Forms.Application.DoEvents()
    End Sub

    ''' <summary>
    ''' Rebuilds gmeasuresProcedure from scratch with one Measure per displayed row of idEsito's
    ''' page, reading description, value and unit from the controls. Numeric figures go in measure;
    ''' the leak-test outcome goes in result. Runs for the PDF procedure after printing and again
    ''' when the page ends.
    ''' </summary>
    Private Sub GetMeasures()

        gmeasuresProcedure = New List(Of Measure)

        Select Case idEsito
            Case modApp.PAG.RECUPERO

                'Stampo dati specifici della procedura
                Dim Misura As Measure

                Misura = New Measure
                Dim CTLx As CTL
                Dim CTLy As CTL
                Dim ctlZ As CTL
                Dim dir As String
                Dim x As String
                Dim y As String

                CTLx = CTL.LBL0DES
                ctlZ = CTL.LBL0
                CTLy = CTL.LBL0UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)

                Misura = New Measure
                'Stampo dati specifici della procedura

                CTLx = CTL.LBL1DES
                ctlZ = CTL.LBL1
                CTLy = CTL.LBL1UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)

            Case modApp.PAG.VUOTO
                Dim Misura As New Measure
                'Stampo dati specifici della procedura
                Dim CTLx As CTL
                Dim CTLy As CTL
                Dim ctlZ As CTL
                Dim dir As String
                Dim x As String

                CTLx = CTL.LBL0DES
                ctlZ = CTL.LBL0
                CTLy = CTL.LBL0UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                Misura.measure = x
                x = gCtl.Ctl(CTLy).ctl.Text
                Misura.unit = x

                gmeasuresProcedure.Add(Misura)

                Misura = New Measure

                ' Indices 4 and 3 are CTL.LBL1DES and CTL.LBL1, the leak-test row. Its text goes
                ' into result, and no unit is set.
                x = gCtl.Ctl(4).ctl.Text
                Misura.description = x

                x = gCtl.Ctl(3).ctl.Text
                Misura.result = x

                gmeasuresProcedure.Add(Misura)
            Case modApp.PAG.FLUSHING
                'Stampo dati specifici della procedura
                Dim Misura As Measure

                Misura = New Measure
                Dim CTLx As CTL
                Dim CTLy As CTL
                Dim ctlZ As CTL
                Dim dir As String
                Dim x As String
                Dim y As String

                CTLx = CTL.LBL0DES
                ctlZ = CTL.LBL0
                CTLy = CTL.LBL0UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)

                Misura = New Measure
                'Stampo dati specifici della procedura

                CTLx = CTL.LBL1DES
                ctlZ = CTL.LBL1
                CTLy = CTL.LBL1UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)

                Misura = New Measure

                CTLx = CTL.LBL2DES
                ctlZ = CTL.LBL2
                CTLy = CTL.LBL2UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)

                Misura = New Measure

                CTLx = CTL.LBL3DES
                ctlZ = CTL.LBL3
                CTLy = CTL.LBL3UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)
                Misura = New Measure

                CTLx = CTL.LBL4DES
                ctlZ = CTL.LBL4
                CTLy = CTL.LBL4UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)
                Misura = New Measure

                CTLx = CTL.LBL5DES
                ctlZ = CTL.LBL5
                CTLy = CTL.LBL5UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)

                ' Row 6 exists only on the seven-row flushing page without gblnSAE.
                If Not gblnSAE Then
                    Misura = New Measure

                    CTLx = CTL.LBL6DES
                    ctlZ = CTL.LBL6
                    CTLy = CTL.LBL6UDM
                    dir = gCtl.Ctl(CTLx).ctl.Text
                    Misura.description = dir
                    x = gCtl.Ctl(ctlZ).ctl.Text
                    y = gCtl.Ctl(CTLy).ctl.Text
                    Misura.measure = x
                    Misura.unit = y

                    gmeasuresProcedure.Add(Misura)
                End If

            ' Charge always records the dye row, even when dye is disabled and that row is hidden.
            Case modApp.PAG.CARICA

                'Stampo dati specifici della procedura
                Dim Misura As New Measure

                Dim CTLx As CTL
                Dim CTLy As CTL
                Dim ctlZ As CTL
                Dim dir As String
                Dim x As String
                Dim y As String

                CTLx = CTL.LBL0DES
                ctlZ = CTL.LBL0
                CTLy = CTL.LBL0UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)
                Misura = New Measure

                CTLx = CTL.LBL1DES
                ctlZ = CTL.LBL1
                CTLy = CTL.LBL1UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)
                Misura = New Measure

                CTLx = CTL.LBL2DES
                ctlZ = CTL.LBL2
                CTLy = CTL.LBL2UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y
                gmeasuresProcedure.Add(Misura)

            Case modApp.PAG.AUTOMATICA

                Dim Misura As New Measure
                Dim CTLx As CTL
                Dim CTLy As CTL
                Dim ctlZ As CTL
                Dim dir As String
                Dim x As String
                Dim y As String

                CTLx = CTL.LBL0DES
                ctlZ = CTL.LBL0
                CTLy = CTL.LBL0UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)
                Misura = New Measure

                CTLx = CTL.LBL1DES
                ctlZ = CTL.LBL1
                CTLy = CTL.LBL1UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)
                Misura = New Measure

                CTLx = CTL.LBL2DES
                ctlZ = CTL.LBL2
                CTLy = CTL.LBL2UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y
                gmeasuresProcedure.Add(Misura)
                Misura = New Measure

                CTLx = CTL.LBL3DES
                ctlZ = CTL.LBL3
                CTLy = CTL.LBL3UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)
                Misura = New Measure

                CTLx = CTL.LBL4DES
                ctlZ = CTL.LBL4
                CTLy = CTL.LBL4UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)
                Misura = New Measure

                CTLx = CTL.LBL5DES
                ctlZ = CTL.LBL5
                CTLy = CTL.LBL5UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                Misura.measure = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)

                Misura = New Measure

                CTLx = CTL.LBL6DES
                ctlZ = CTL.LBL6
                CTLy = CTL.LBL6UDM
                dir = gCtl.Ctl(CTLx).ctl.Text
                Misura.description = dir
                x = gCtl.Ctl(ctlZ).ctl.Text
                y = gCtl.Ctl(CTLy).ctl.Text
                ' The leak-test row stores its text in result rather than measure.
                Misura.result = x
                Misura.unit = y

                gmeasuresProcedure.Add(Misura)
        End Select
    End Sub
    ''' <summary>
    ''' Copies the .s values of gauAdc(8) and gauAdc(9) into RefrigerantDataItems. This must run
    ''' before StoreProcedureData reads them.
    ''' </summary>
    Public Sub WarrantyCode_UpdateAmbientTemp_Humdity()
        RefrigerantDataItems.Temperature = gauAdc(8).s
        RefrigerantDataItems.Humidity = gauAdc(9).s
    End Sub

#End Region

End Module
