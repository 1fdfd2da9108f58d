' Runs the refrigerant-database page as a re-entrant state machine: wDbase_Automa receives INIT,
' GOTOSTS, KEYPC and IOMESSAGE events and, within one call, keeps stepping through STS states for
' as long as a state sets wFlag. Manual use can pass through version, subscription, update and
' personal-code checks. It then reads the database header, walks the selection levels with
' db_DbScroll into lstM and ends on a data list in lstcolDb. With gblnCoWoProcedureDb set, it
' instead searches TecDoc codes through ecolddbCE.dll and either takes the charge directly or lets
' the user pick a row in lstMTecDocs. Module fields and Static locals carry state between calls,
' and STS.done tears the lists down.
Imports System.Runtime.InteropServices

Module uDbase

    ''' <summary>
    ''' Current state of wDbase_Automa, kept between calls. STS.done sets it to -1, which matches no
    ''' Case, so later events do nothing until an INIT or GOTOSTS event sets it again.
    ''' </summary>
    Private intSts As STS

    Const DELTA_MAX As Long = 850

    ''' <summary>
    ''' Indexes returned by FindTecDoc, stored as strings in match order. READ_TECDOC later uses the
    ''' entry at gQuantiTecDoc to preselect a row in lstM when indexing is on.
    ''' </summary>
    Dim listOfTecDocIndex As List(Of String)
    Dim indexTrace As Boolean
    ''' <summary>
    ''' Level descriptions collected for the TecDoc procedure. READ_TECDOC creates the list on its
    ''' first pass and finally appends it to glstMoreTecDocTypeData.
    ''' </summary>
    Private listData As List(Of String)
    ''' <summary>
    ''' One summary line per parsed TecDoc row, filled in the same order as listTecdocFromDb so that
    ''' MORETECDOC_LAYOUT can pair the two lists by index.
    ''' </summary>
    Private listTitleDataTecDoc As List(Of String)
    ''' <summary>
    ''' Parsed TecDoc rows, each a list of field strings. The last field of each row is read as the
    ''' charge with CInt.
    ''' </summary>
    Private listTecdocFromDb As List(Of List(Of String))

    ''' <summary>
    ''' Height in pixels that READFILEDATA gives lstM. LAYOUTPAGE uses the same 120 as the cap when
    ''' it shrinks the list to fit its items.
    ''' </summary>
    Private Const ALTEZZA_LST As Short = 120
    ''' <summary>
    ''' Height of a one-line lstM row. LAYOUTPAGE multiplies it by the number of 35-character lines
    ''' the longest description needs, so an 80-character item (80 / 35 = 2.29, rounded up to 3)
    ''' gives rows of 60 pixels.
    ''' </summary>
    Private Const ALTEZZA_ITEM As Short = 20
    Private Const ALTEZZA_ITEM_MULTIPLO As Short = 60
    ''' <summary>
    ''' Characters that fit on one lstM line. Any description longer than this makes LAYOUTPAGE
    ''' switch to taller rows and strip spaces with app_TogliSpazi.
    ''' </summary>
    Private Const MAX_CARATTERI_VISUALIZZABILI As Short = 35

    ''' <summary>
    ''' Operation selector passed as the second argument of SoftwareProtection. This module treats a
    ''' COMPARE_PCODE result of 0 as needing a personal-code prompt, and a CHECK_CCODE result of 1
    ''' as an accepted code.
    ''' </summary>
    Private Enum ABILITATION
        READ_PCODE = 0
        WRITE_PCODE = 1
        CHECK_CCODE = 2
        COMPARE_PCODE = 3
    End Enum

    ''' <summary>
    ''' Indexes of the page controls in gCtl.Ctl. CtlSetup creates them through
    ''' app_InitCtls(CTL.BTNOK) and adds LBLTITLE through BTNOK to the form.
    ''' </summary>
    Private Enum CTL
        LBLTITLE = 0
        BTNESC = 1
        BTNDB = 2
        BTNOK = 3
        last = 4
    End Enum

    ''' <summary>
    ''' The same gCtl.Ctl indexes as CTL, named by role: MODIFY is the OK button.
    ''' </summary>
    Private Enum BTN
        TITOLO = CTL.LBLTITLE
        Esc = CTL.BTNESC
        DB = CTL.BTNDB
        MODIFY = CTL.BTNOK
    End Enum

    ''' <summary>
    ''' Position in gauDbIds: Pis is the first database listed by db_GetDBList.
    ''' </summary>
    Private Enum DBID
        Pis = 0
    End Enum

    ''' <summary>
    ''' Slots of gastrCliente: 1 make, 2 model, 6 charge.
    ''' </summary>
    Private Enum LencI
        Marca = 1
        Modello = 2
        Carica = 6
    End Enum

    ''' <summary>
    ''' Result codes of the native loader, counting up from 0. READ_TECDOC only tests LoadEcoldDb's
    ''' result against 0, the ECOLDDB_OK value.
    ''' </summary>
    Public Enum dbRetValue
        ECOLDDB_OK = &H0
        ECOLDDB_ERROPENFILE
        ECOLDDB_ERRREADFILE
        ECOLDDB_ERRMEM
        ECOLDDB_ERRLANG
    End Enum


''' <summary>
''' Opens the database file in the native library. READ_TECDOC calls FindTecDoc only after this
''' returns 0, and calls CloseEcoldDb once its search loop ends.
''' </summary>
<DllImport("ecolddbCE.dll")> Public Function LoadEcoldDb(ByVal wFilename As String, ByVal language As Integer) As Integer
End Function


<DllImport("ecolddbCE.dll")> Public Sub CloseEcoldDb()
End Sub

''' <summary>
''' Looks up one TecDoc search string. READ_TECDOC passes a 400-space string as the second argument,
''' treats -1 as no match, and otherwise uses the result as a list index and splits the second
''' argument into '#' rows of '@' fields.
''' </summary>
<DllImport("ecolddbCE.dll")> Public Function FindTecDoc(ByVal wTecdoc As String, ByVal wDescritions As String) As Integer
End Function

    ''' <summary>
    ''' A Forms timer, so its Tick runs on the UI thread. tmrLogo_start gives it a 1000 ms interval,
    ''' and tmrLogoEvent stops it after five ticks.
    ''' </summary>
    Private tmrLogo As New Windows.Forms.Timer
    ''' <summary>
    ''' Data-level list of description and value pairs from audata. CtlSetup creates it at the same
    ''' position as lstM, and it is shown instead of lstM once the data level is reached.
    ''' </summary>
    Dim lstcolDb As clsLstMobile
    ''' <summary>
    ''' Rows of the data level, sized to the count db_DbScroll returns. Stampa prints the first
    ''' intQuanti of them.
    ''' </summary>
    Dim audata() As UDT_LSTCOLITEM
    Dim picLogoCopyright As PictureBox
    ''' <summary>
    ''' Current selection level, 0 for the first list. READFILEDATA moves it one step per pass, and
    ''' the data level is reached when it equals uHead.numLivelliSelAuto.
    ''' </summary>
    Dim intdbLevel As Integer
    ''' <summary>
    ''' Direction requested from db_DbScroll. DATA means the data level has been requested, and this
    ''' decides how LAYOUTPAGE, OK and the print key behave.
    ''' </summary>
    Dim intdbNextLvl As DBAUTO_NEXTLVL
    ''' <summary>
    ''' Text chosen at each level, indexed by intdbLevel. It feeds the page title, the printout, and
    ''' the make and model copied into gastrCliente. In TecDoc mode it is overwritten with the first
    ''' fields of a full row.
    ''' </summary>
    Dim astrTitles(8) As String
    ''' <summary>
    ''' Selected index at each level, saved when moving forward so that going back can restore the
    ''' earlier choice.
    ''' </summary>
    Dim aintSelect(8) As Integer
    ''' <summary>
    ''' Receive the descriptions and values that db_DbScroll returns for the requested level. astrV
    ''' is read only at the data level.
    ''' </summary>
    Dim astrD() As String
    Dim astrV() As String
    ''' <summary>
    ''' Keypad table built by init_MyKeys. The first character of each entry is the key's digit, and
    ''' the rest are the letters reached by repeated presses.
    ''' </summary>
    Dim myKeys As ArrayList
    ''' <summary>
    ''' Set in init only when more TecDoc types are in use. It is cleared the first time READ_TECDOC
    ''' uses listOfTecDocIndex to preselect a row.
    ''' </summary>
    Dim blnIndexing As Boolean = False
    ''' <summary>
    ''' Comma-terminated list of level descriptions gathered for the TecDoc title; the first
    ''' READ_TECDOC pass empties it.
    ''' </summary>
    Dim strTitleTecDoc As String = ""
    ''' <summary>
    ''' Title kept from an automatic or confirmed selection, shown on level 0 while
    ''' gblnDbAutoSelected is set.
    ''' </summary>
    Dim strTitleAutoSelected As String = ""
    ''' <summary>
    ''' True until the first READ_TECDOC pass, which alone opens the native database and runs the
    ''' search. Init, and Esc at level 0 in TecDoc mode, set it back to True.
    ''' </summary>
    Dim blnPrimo As Boolean = True
    ''' <summary>
    ''' Set in LAYOUT only for dbecold1234yf.db when its header gives type 1 and version 257.2. It
    ''' then clears gblnAbilitation_Ok if no update file exists, and skips the personal-code check
    ''' in the key-1 branch of WAITINPUTYN.
    ''' </summary>
    Dim blnJumptoViewDB As Boolean = False

    ''' <summary>
    ''' Label for each title level. Stampa uses it at the same index as astrTitles, so the first two
    ''' titles print as make and model.
    ''' </summary>
    Dim db_sel_desc() As IDS = {IDS.Marca, IDS.Modello, IDS.db_type, IDS.db_year, _
                            IDS.db_engine, IDS.db_chassis, IDS.db_transmission, IDS.db_notes}

    Private Sub tmrLogoEvent(ByVal myObject As System.Object, ByVal myEventArgs As System.EventArgs)
        Static intCalled As Integer = 1
        io_DebugString("Timer Logo Interval: " & tmrLogo.Interval)
        If intCalled = 5 Then
            io_DebugString("Timer Logo tick: " & intCalled)
            tmrLogo.Enabled = False
            intCalled = 1
            If picLogoCopyright.Visible Then picLogoCopyright.Visible = False
        Else
            If tmrLogo.Enabled Then
                io_DebugString("Timer Logo tick: " & intCalled)
                intCalled += 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Adds the Tick handler on every call, but sets the 1 s interval and starts the timer only
    ''' when it is stopped.
    ''' </summary>
    Public Sub tmrLogo_start()
        AddHandler tmrLogo.Tick, AddressOf tmrLogoEvent
        If tmrLogo.Enabled = False Then
            tmrLogo.Interval = 1000
            tmrLogo.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Declared WithEvents so that tmrDB_Tick, bound by Handles, receives ticks from whichever
    ''' Timer instance is assigned. USERINPUT assigns a new 2000 ms timer after each printout.
    ''' </summary>
    Private WithEvents tmrDB As Windows.Forms.Timer

    ''' <summary>
    ''' Maps a key code to the index of the first lstM item whose description starts with the chosen
    ''' character, or returns -1. Digit keys act as a phone keypad: '2' (code 50) gives 'A', a
    ''' second quick press 'B', a third 'C', and a fourth wraps back to 'A' because the letter index
    ''' reaches the entry length of 4. Keys not in myKeys are matched as they are. The Static locals
    ''' keep the timing and the last key between calls.
    ''' </summary>
    Private Function FindLstIndexFromKey(ByVal key As Integer) As Short
        Static lastKeyPressed As Integer = 0
        Static intIdxLetter As Short = 1
        Static ticksByLastKey As Integer = 0
        Dim i As Short
        Dim j As Short
        Dim intFirstMatch As Integer = 0

        FindLstIndexFromKey = -1
        ' Multi-tap input. A key pressed within DELTA_MAX (850 ms) of the previous key advances to
        ' the next letter on that key; a slower press starts again at the first letter. A
        ' different key also starts again at the first letter.
        If (Environment.TickCount - ticksByLastKey) <= DELTA_MAX And key = lastKeyPressed Then
            intIdxLetter = intIdxLetter + 1
        Else
            intIdxLetter = 1
        End If
        ticksByLastKey = Environment.TickCount
        ' The raw key is saved before key is overwritten by the letter, so the repeat test on the
        ' next call compares keys, not letters.
        intFirstMatch = key
        For i = 0 To myKeys.Count - 1
            ' Each entry is matched by its first character, the digit, against the pressed key.
            If Chr(key) = myKeys(i).ToString.Substring(0, 1).ToUpper Then
                If intIdxLetter >= myKeys(i).ToString.Length Then intIdxLetter = 1
                ' Index 0 is the digit itself, so letters start at index 1. The entries for '0'
                ' and '1' have only their digit after it, so those keys always produce the digit.
                key = Asc(myKeys(i).ToString.Substring(intIdxLetter, 1).ToUpper)
                Exit For
            End If
        Next
        For j = 0 To aulstMdata.Length - 1
            ' Case-sensitive test on the first character. The scan stops at the first hit, so when
            ' several items start with the same letter the earliest one is selected.
            If Chr(key) = Left(aulstMdata(j).des, 1) Then
                FindLstIndexFromKey = j
                Exit For
            End If
        Next
        lastKeyPressed = intFirstMatch
    End Function

    ''' <summary>
    ''' Result of the last db_ReadHeader call in READFILEHEADER and READ_TECDOC. READFILEHEADER
    ''' treats anything other than 0 as an invalid database.
    ''' </summary>
    Private intRv As Integer
    ''' <summary>
    ''' Item count from db_DbScroll, where -1 means failure. READ_TECDOC reuses it as the count of
    ''' parsed TecDoc rows.
    ''' </summary>
    Private intQuanti As Integer
    ''' <summary>
    ''' Index to select in lstM when the list is redrawn: 0 after moving forward, or the saved
    ''' aintSelect value after moving back.
    ''' </summary>
    Private intListSelect As Integer

    Private Function CtlSetup() As Integer
        app_InitCtls(CTL.BTNOK)
        With gCtl.Ctl(CTL.LBLTITLE) ' Titolo
            .Text = "Refrigerant Database"
        End With
        app_LayoutAndSetCtl(CTL.LBLTITLE, CTLLAYOUTTYPE.MSG, 10, 34, -1, 35, BTNHORMAP.last, CODCOLOR.BLUE)
        With gCtl.Ctl(CTL.BTNESC)
            .Text = "" & lng_Gets(IDS.Esc) & ""
        End With
        app_LayoutAndSetCtl(CTL.BTNESC, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC)
        With gCtl.Ctl(CTL.BTNDB)
            .Text = ""
        End With
        app_LayoutAndSetCtl(CTL.BTNDB, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.H1)
        ' The print button's font, text and width are set after app_LayoutAndSetCtl, so they
        ' change whatever that call applied.
        gCtl.Ctl(CTL.BTNDB).ctl.Font = New Font(gstrFontUsed, 10, FontStyle.Bold)
        gCtl.Ctl(CTL.BTNDB).ctl.Text = lng_Gets(IDS.Db_PRN)
        gCtl.Ctl(CTL.BTNDB).ctl.Width += 2
        With gCtl.Ctl(CTL.BTNOK)
            .Text = "" & lng_Gets(IDS.Ok) & ""
        End With
        app_LayoutAndSetCtl(CTL.BTNOK, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK)
        lstM = New clsLstMobile
        With lstM
            .BackColor = Color.White
            .ColFrame = gColForeColor
            .Font = New Font(gstrFontUsed, 12, FontStyle.Bold)
            .FontMini = New Font(gstrFontUsed, 9, FontStyle.Regular)
            .ForeColor = Color.Black
            .ForecolorMini = Color.Blue
            .ColorBackSel = gColBackButtonSelected
            .Grid = True
            .HeightItem = ALTEZZA_ITEM
            .LeftTextItem = 1
            .Location = New System.Drawing.Point(5, 72)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            ' 310 by 120 matches ALTEZZA_LST; READFILEDATA and LAYOUTPAGE later change only the
            ' height.
            .Size = New System.Drawing.Size(310, 120)
            .Text = ""
            .TopTextItem = 0
            .Visible = False
            .Standard = True
            .StandardTextAlignHor = StringAlignment.Center
            .StandardTextAlignVer = StringAlignment.Center
            .KeysEvent = True
        End With
        ' Layout is suspended while controls are added, then resumed without an immediate layout
        ' pass.
        fMain.SuspendLayout()
        fMain.Controls.Add(lstM)
        'Picture Box Copyright
        picLogoCopyright = New PictureBox
        With picLogoCopyright
            .Width = 100
            .Height = 50
            .Image = ce_GetBitmap("info.gif")
            ' Centres the 100-pixel-wide picture on fMain; on a 320-pixel form, Left comes out as
            ' 110.
            .Left = CInt((fMain.Width - .Width) / 2)
            .Top = CInt(30)
            .SizeMode = PictureBoxSizeMode.StretchImage
            .Visible = False
            fMain.Controls.Add(picLogoCopyright)
        End With
        'End Picture Box Copyright
        lstcolDb = New clsLstMobile
        With lstcolDb
            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Font(gstrFontUsed, 10, FontStyle.Bold)
            .FontMini = New Font(gstrFontUsed, 8.25, FontStyle.Regular)
            .ForeColor = Color.Blue
            .ForecolorMini = Color.Green
            .Grid = False
            ' Fixed 45-pixel rows. Unlike lstM, this list is never resized by LAYOUTPAGE.
            .HeightItem = 45
            .LeftTextItem = 1
            .Location = New System.Drawing.Point(5, 72)
            .Name = "lstcolDb"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New System.Drawing.Size(310, 136)
            .Text = ""
            .TopTextItem = 0
            .Visible = False
        End With
        fMain.Controls.Add(lstcolDb)
        ' In TecDoc mode the title and buttons stay off the form. That procedure shows its own
        ' controls through CtlSetupSelectProcedure_MoreTecDoc when a choice is needed.
        If Not gblnCoWoProcedureDb Then
            Dim wCtl As Integer
            For wCtl = CTL.LBLTITLE To CTL.BTNOK
                gCtl.Ctl(wCtl).ctl.Visible = True
                gCtl.Ctl(wCtl).ctl.Enabled = True
                fMain.Controls.Add(gCtl.Ctl(wCtl).ctl)
            Next
        End If
        fMain.ResumeLayout(False)
        gCtl.Ctl(CTL.BTNDB).ctl.Visible = False 'visibile solo nella pagina finale
    End Function

    ''' <summary>
    ''' List for the current selection level, rebuilt from aulstMdata at every level change.
    ''' </summary>
    Dim lstM As clsLstMobile
    Dim lstMTecDocs As clsLstMobile
    ''' <summary>
    ''' Items of the current level, grown one element per item with ReDim Preserve. LAYOUTPAGE may
    ''' rewrite their des and dat before display.
    ''' </summary>
    Dim aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Items for the TecDoc choice list, one per row of listTecdocFromDb.
    ''' </summary>
    Dim aulstMdataTecDocs() As UDT_LSTCOLITEM

    ''' <summary>
    ''' Builds the TecDoc choice page: a title asking the user to pick one entry, OK and Esc
    ''' buttons, and the three-column lstMTecDocs. MORETECDOC_LAYOUT fills the list after this call.
    ''' </summary>
    Private Function CtlSetupSelectProcedure_MoreTecDoc() As Integer
        app_InitCtls(CTL.BTNOK)
        With gCtl.Ctl(0) ' Titolo
            .Text = lng_Gets(IDS.Select_one_of_these_fields)
        End With
        app_LayoutAndSetCtl(0, CTLLAYOUTTYPE.TITLE, 10, 35, -1, 25, BTNHORMAP.last, CODCOLOR.BLUE)
        With gCtl.Ctl(BTN.MODIFY)
            .Text = "" & lng_Gets(IDS.Ok) & ""
        End With
        app_LayoutAndSetCtl(BTN.MODIFY, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK)
        With gCtl.Ctl(BTN.Esc)
            .Text = "" & lng_Gets(IDS.Esc) & ""
        End With
        app_LayoutAndSetCtl(BTN.Esc, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC)
        lstMTecDocs = New clsLstMobile
        With lstMTecDocs
            .Triplo = True
            .BackColor = Color.White
            .ColFrame = Color.Black
            .Font = New Font("Arial", 12, FontStyle.Bold)
            .FontMini = New Font("Courier New", 8, FontStyle.Regular)
            .ForeColor = Color.Black
            .Grid = True
            .HeightItem = 68
            .LeftTextItem = 1
            .Location = New System.Drawing.Point(5, 65)
            .Name = "lstM"
            .ScrollVerticalVisible = True
            .SelectedIndex = -1
            .Size = New System.Drawing.Size(310, 140)
            .Text = ""
            .TopTextItem = 0

            ' The first two columns take 210 + 60 = 270 of the list's 310 pixels.
            .TriploWidth1 = 210
            .TriploWidth2 = 60
            .TriploBackcolor2 = Color.White
            .ForeColor = Color.Black
            .TriploForecolor2 = Color.Blue
            .TriploFont2 = New Font("Courier New", 7.5, FontStyle.Bold)
            .TriploFont3 = New Font("Courier New", 7.5, FontStyle.Regular)
            .StandardTextAlignHor = StringAlignment.Near
            .Visible = False
        End With
        fMain.Controls.Add(lstMTecDocs)
        fMain.SuspendLayout()
        fMain.Controls.Add(gCtl.Ctl(BTN.TITOLO).ctl)
        fMain.Controls.Add(gCtl.Ctl(BTN.Esc).ctl)
        fMain.Controls.Add(gCtl.Ctl(BTN.MODIFY).ctl)
        gCtl.Ctl(BTN.TITOLO).ctl.Visible = True
        gCtl.Ctl(BTN.Esc).ctl.Visible = True
        gCtl.Ctl(BTN.MODIFY).ctl.Visible = True
        ' Both buttons start disabled; MORETECDOC_LAYOUT enables them again right after calling
        ' this method.
        gCtl.Ctl(BTN.Esc).ctl.Enabled = False
        gCtl.Ctl(BTN.MODIFY).ctl.Enabled = False
        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Prints the current selection: a heading, the database name with its version, each title
    ''' level with its label, then every data row as description and value, sent with prn_Print. It
    ''' is called only from USERINPUT at the data level, so audata and intQuanti hold that level's
    ''' rows.
    ''' </summary>
    Private Sub Stampa()
        Dim i As Integer
        Dim intVersioneDB As UShort
        Dim strVersioneDB As String

        prn_Intestazione()
        prn_AddLine(128, "2")
        prn_AddLine(9, lng_Gets(IDS.Dati_veicolo))
        ' For headers with a type of 10 or more, the version is ORed with &H100, which makes the
        ' major part at least 1. A VersioneDB of 5 prints as rel.1.5, while type 3 with VersioneDB
        ' 515 prints as rel.2.3.
        If uHead.TypeDB >= 10 Then
            intVersioneDB = uHead.VersioneDB Or &H100
        Else
            intVersioneDB = uHead.VersioneDB
        End If
        strVersioneDB = gauDbIds(gidDbSel).strDes & " rel." & intVersioneDB \ 256 & "." & intVersioneDB Mod 256
        prn_AddLine(32, strVersioneDB)
        ''''' stampa testatina ''''''''''
        prn_AddLine(128, "1")
        For i = 0 To astrTitles.Length - 1
            ' Titles of one character or less are left out of the printout.
            If astrTitles(i).Length > 1 Then
                prn_AddLine(32, lng_Gets(db_sel_desc(i)))
                prn_AddLine(8, astrTitles(i))
                prn_AddLine(128, "1")
            End If
        Next
        For i = 0 To (intQuanti - 1)

            prn_AddLine(128, "1")
            prn_AddLine(32, audata(i).des)
            prn_AddLine(8, audata(i).dat)
        Next
        prn_Print()

    End Sub

    ''' <summary>
    ''' Fills the keypad table read by FindLstIndexFromKey. The init state calls it before any key
    ''' can reach USERINPUT.
    ''' </summary>
    Private Sub init_MyKeys()
        myKeys = New ArrayList
        myKeys.Add("00")
        myKeys.Add("11")
        myKeys.Add("2ABC")
        myKeys.Add("3DEF")
        myKeys.Add("4GHI")
        myKeys.Add("5JKL")
        myKeys.Add("6MNO")
        myKeys.Add("7PQRS")
        myKeys.Add("8TUV")
        myKeys.Add("9WXYZ")
    End Sub

    ''' <summary>
    ''' Direction that READFILEDATA applies: AVANTI steps into the chosen item, and INDIETRO returns
    ''' one level.
    ''' </summary>
    Private intModo As MODOUTENTE
    Private intPagDati As Integer

    Private xp, yp, wp, hp As Integer
    ''' <summary>
    ''' Nineteen spaces, reset in LAYOUT before each check. After SoftwareProtection's READ_PCODE
    ''' call, an all-space value is handled as a missing personal code, and only its first 18
    ''' characters are ever shown.
    ''' </summary>
    Private PersonalCode As String = New String(" ", 19)
    ''' <summary>
    ''' Confirmation code typed in WAITINPUTCCODE and passed to SoftwareProtection with CHECK_CCODE.
    ''' </summary>
    Private CCode As String

    ''' <summary>
    ''' States of wDbase_Automa. Manual use runs init, LAYOUT, the optional subscription and code
    ''' states, READFILEHEADER, LAYOUTPAGE and USERINPUT, with READFILEDATA for each level change.
    ''' TecDoc mode runs init, LAYOUT and READ_TECDOC, adding the three MORETECDOC states when rows
    ''' carry different charges.
    ''' </summary>
    Private Enum STS
        init
        LAYOUT
        READFILEHEADER
        READFILEDATA
        LAYOUTPAGE
        USERINPUT
        WAITINPUTSN
        WAITINPUTYN
        WAITINPUTCCODE
        READ_TECDOC
        MORETECDOC_INIT
        MORETECDOC_LAYOUT
        MORETECDOC_USERINPUT
        done
    End Enum
    Private Enum MODOUTENTE
        AVANTI
        INDIETRO
    End Enum

    ''' <summary>
    ''' Single entry point for every event on this page. intMode selects the event: INIT restarts,
    ''' GOTOSTS jumps to intParam, KEYPC passes the key in intParam, and IOMESSAGE passes a message
    ''' and its id. A state that sets wFlag hands over to the next state within the same call;
    ''' otherwise the call returns and waits for the next event.
    ''' </summary>
    Public Sub wDbase_Automa(Optional ByVal intMode As [AUTOMA] = [AUTOMA].none, _
    Optional ByVal intParam As Integer = -1, _
    Optional ByVal intOption As Integer = -1)
        ' -2 matches no state, so the first pass in TecDoc mode always logs.
        Static OldSts As Integer = -2
        ' Language in use when the page opened. Init switches Russian to US English, and done
        ' restores Russian.
        Static strLang As LNGG
        ' Title built in LAYOUTPAGE from astrTitles. It is kept Static so that READ_TECDOC and OK
        ' can store it as the auto-selected title.
        Static strDbTitle As String
        Dim wFlag As Boolean
        Dim intIdx As Integer
        Dim intEW As EWID = -1
        Dim intIOmsg As IOMSG = -1
        Dim intKey As Integer = -1
        Dim intPaginaRichiestaNext As PAG = PAG.init
        Dim strMsg As String
        Dim strTmp As String
        Dim strVersioneDB As String
        Dim idx As Int16
        Dim intAbilitation As Integer
        Dim listProcedure As Boolean
        Dim listStella As Boolean
        Dim wrv As Integer
        Dim w_descritions As String
        Dim keysCount As Integer
        Dim objTecDoc As Object
        Dim arrayBecauseSplit() As String
        Dim arrayTripleElements() As String
        Dim listRowTec As List(Of String)
        Dim intKeys As Integer
        Dim intVarTemp As Integer
        Dim strClear As String
        Dim strRowTec As String
        Dim intFieldsRowTec As Integer
        Dim intStartArray As Integer
        Dim rowTec As String

        If intMode = AUTOMA.INIT Then intSts = STS.init
        If intMode = AUTOMA.GOTOSTS Then intSts = intParam
        If intMode = AUTOMA.KEYPC Then intKey = intParam
        If intMode = AUTOMA.IOMESSAGE Then
            ' Messages that arrive after the page has finished are dropped without changing state.
            If intSts = STS.done Then
                Trace.WriteLine("wDbase IO canc")
                Exit Sub
            Else
                intIOmsg = intParam
                intEW = intOption
            End If
        End If
        Do
            wFlag = False
            ' Lets pending UI events run on every pass, since several states can run back to back
            ' inside one call.
            Application.DoEvents()
            If gblnCoWoProcedureDb Then
                ' Logs only when the state changes, and only in TecDoc mode.
                If intSts <> OldSts Then
                    OldSts = intSts
                    io_DebugString("   #uDbase STS: " & intSts.ToString)
                End If
            End If
            Select Case intSts
                Case STS.init
                    ' Removes the previous page's controls before CtlSetup adds this page's.
                    app_TogliControlli(fMain)
                    ' TecDoc mode starts with fresh lists, a cleared found flag, and blnPrimo
                    ' True, so READ_TECDOC runs the search once.
                    If gblnCoWoProcedureDb Then
                        blnPrimo = True
                        listOfTecDocIndex = New List(Of String)
                        indexTrace = True
                        If gblnMoreTecDocType Then blnIndexing = True
                        listTitleDataTecDoc = New List(Of String)
                        gblnTecDocTypeFound = False
                    End If
                    wFlag = True
                    intSts = STS.LAYOUT
                    init_MyKeys()
                    gstrTitleProcedure = PAG.MENUDBASE.ToString()
                    strLang = gidLngg
                    ' Russian is swapped for US English for the whole page. STS.done switches it
                    ' back, so every exit has to pass through done.
                    If strLang = LNGG.RU Then
                        gidLngg = LNGG.US
                        lng_ChangeLanguage()
                    End If
                ' Builds the controls, clears every access flag and the personal code, then picks
                ' the next state. READFILEHEADER is the default, and wFlag makes the chosen state
                ' run in this same call.
                Case STS.LAYOUT
                    CtlSetup()
                    gblnOnChangePag = False
                    gblnOpenAllKeys = True
                    wFlag = True
                    PersonalCode = New String(" ", 19)
                    gblncCodeOk = False
                    gblnAbilitation_Ok = False
                    glbnWrongCcode = False
                    intSts = STS.READFILEHEADER
                    io_GoProcedure(IOPROC.IDLE, 2000)
                    If gblnCoWoProcedureDb Then
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Matching_TecDoc), -1)
                    End If
                    ' TecDoc mode skips all the access checks and goes straight to the search.
                    If gblnCoWoProcedureDb Then
                        intSts = STS.READ_TECDOC
                    Else

                        ' Access counts as granted unless a branch below clears it or asks for a
                        ' code.
                        gblnAbilitation_Ok = True
                        db_ReadHeader(App.strPath & gauDbIds(gidDbSel).strNf, gidLngg)
                        blnJumptoViewDB = False
                        If gauDbIds(gidDbSel).strNf = "dbecold1234yf.db" Then
                            If (uHead.TypeDB And &HFF) = 1 Then
                                ' Formats the version as VersioneDB \ 10, a dot, then VersioneDB
                                ' Mod 10, so a value of 2572 gives '257.2'.
                                strVersioneDB = uHead.VersioneDB \ 10 & "." & uHead.VersioneDB Mod 10
                                If strVersioneDB = "257.2" Then
                                    blnJumptoViewDB = True
                                End If
                            End If
                        End If
                        ' The checks run in order and the first one that applies wins. The order
                        ' is: a missing update file (the database name with 'A' appended) while
                        ' blnJumptoViewDB is set, then the io DLL version, then the subscription,
                        ' then update and code handling for the first database.
                        If blnJumptoViewDB And IO.File.Exists(App.strPath & gauDbIds(gidDbSel).strNf & "A") <> True Then
                            gblnAbilitation_Ok = False

                        ElseIf Not app_CheckVersion_1234yf_io_dll() Then

                            ' When the version is too old, OK is hidden and USERINPUT waits with
                            ' only Esc visible.
                            strTmp = Nothing
                            strTmp = strTmp & lng_Gets(IDS.OS_version_must_updated) & vbLf & lng_Gets(IDS.Please_Update_OS)
                            app_MsgBox(True, MSGBOXTYP.INFO, strTmp)

                            gCtl.Ctl(BTN.MODIFY).ctl.Visible = False
                            gCtl.Ctl(BTN.Esc).ctl.Visible = True
                            intSts = STS.USERINPUT

                        ElseIf gblnSubscriptionOk = False Then

                            ' With no subscription, the serial number is shown in an input box,
                            ' and WAITINPUTSN checks the typed code.
                            app_MsgBox()
                            strMsg = "SN.:" & gstrSerialNumber & vbLf
                            strMsg = strMsg & lng_Gets(IDS.digitare_codice)
                            app_InputBox(True, INPUTBOXTYP.ALFANUMERIC, strMsg, -1, True)
                            intSts = STS.WAITINPUTSN
                            gCtl.Ctl(BTN.MODIFY).ctl.Visible = False
                            gCtl.Ctl(BTN.Esc).ctl.Visible = True
                        ElseIf gidDbSel = DBID.Pis Then
                            gCtl.Ctl(BTN.MODIFY).ctl.Visible = False
                            gCtl.Ctl(BTN.Esc).ctl.Visible = False
                            ' When an update file exists, the user is asked about it. WAITINPUTYN
                            ' keeps the current file on Esc and reads the update file on OK.
                            If IO.File.Exists(App.strPath & gauDbIds(gidDbSel).strNf & "A") Then
                                strMsg = lng_Gets(IDS.Aggiornamento_disponibile_COLON) & vbLf & _
                                         "'" & gauDbIds(gidDbSel).strDes & "' " & _
                                         lng_Gets(IDS.presente_DOT) & vbLf & _
                                         lng_Gets(IDS.Aggiornare_QUESTION)
                                app_MsgBox(True, MSGBOXTYP.ALARM, strMsg, -1, True)
                                intSts = STS.WAITINPUTYN
                                gCtl.Ctl(BTN.MODIFY).ctl.Visible = True
                                gCtl.Ctl(BTN.Esc).ctl.Visible = True
                            Else
                                ' With no update file and a type of 10 or more, WAITINPUTYN is
                                ' entered with gblncCodeOk set, which makes it run its key-1
                                ' branch in this same call.
                                db_ReadHeader(App.strPath & gauDbIds(gidDbSel).strNf, gidLngg)
                                If (uHead.TypeDB And &HFF) >= 10 Then
                                    intSts = STS.WAITINPUTYN
                                    gblncCodeOk = True
                                End If
                            End If
                        End If
                    End If
                ' Accepts the subscription when the typed text equals the first two characters of
                ' the code that app_GetCodeSubscription derives from the serial number. The full
                ' code is then saved to ini slot 3, and READFILEHEADER runs with access not yet
                ' granted. Key 1, the Esc index, closes the box and leaves the page.
                Case STS.WAITINPUTSN
                    If txtMobInput.Text <> "" Then
                        strTmp = app_GetCodeSubscription(gstrSerialNumber)
                        If txtMobInput.Text = strTmp.Substring(0, 2) Then
                            gblnSubscriptionOk = True
                            gauIni(3).Val = strTmp
                            app_IniWriteVal(3)
                            app_InputBox()
                            gCtl.Ctl(BTN.MODIFY).ctl.Visible = True
                            wFlag = True
                            intSts = STS.READFILEHEADER
                            gblnAbilitation_Ok = False
                        End If
                    End If
                    If intKey > -1 Then
                        Select Case intKey
                            Case 1
                                app_InputBox()
                                intSts = STS.done
                                intPaginaRichiestaNext = app_GotoPag(gPagp)
                                wFlag = True
                        End Select
                    End If
                ' Key 1 has the value of BTN.Esc and keeps the current file; key 3 has the value
                ' of BTN.MODIFY and reads the update file. gblncCodeOk and glbnWrongCcode force
                ' one of them without a key press. Because gblncCodeOk is tested first, a wrong
                ' code after key 1 repeats key 1, and after key 3 repeats key 3.
                Case STS.WAITINPUTYN
                    If gblncCodeOk Then
                        intKey = 1
                    ElseIf glbnWrongCcode Then
                        intKey = 3
                    End If
                    If intKey > -1 Then
                        Select Case intKey
                            Case 1
                                app_MsgBox()
                                gblncCodeOk = True
                                wFlag = True
                                db_ReadHeader(App.strPath & gauDbIds(gidDbSel).strNf, gidLngg)
                                ' The personal-code check is skipped for types below 10 and
                                ' whenever blnJumptoViewDB is set.
                                If (uHead.TypeDB And &HFF) >= 10 And blnJumptoViewDB = False Then
                                    intAbilitation = SoftwareProtection(0, ABILITATION.COMPARE_PCODE, (uHead.TypeDB And &HFF), uHead.VersioneDB \ 10)
                                    ' A COMPARE_PCODE result of 0 means a code is needed. The
                                    ' stored personal code is read and shown with the code prompt,
                                    ' or, when it is blank, reported as an error with the input
                                    ' field hidden.
                                    If intAbilitation = 0 Then
                                        intAbilitation = SoftwareProtection(PersonalCode, ABILITATION.READ_PCODE, (uHead.TypeDB And &HFF), uHead.VersioneDB \ 10)
                                        If PersonalCode.Trim(" "c) = "" Then
                                            strMsg = lng_Gets(IDS.Personal_Code) & vbLf
                                            strMsg = strMsg & lng_Gets(IDS.Errore) & vbLf
                                            strMsg = strMsg & lng_Gets(IDS.Premere_ESC_per_terminare)
                                            app_InputBox(True, INPUTBOXTYP.NUMERIC, strMsg, 0)
                                            txtMobInput.Visible = False
                                        Else
                                            strMsg = lng_Gets(IDS.digitare_codice) & vbLf
                                            strMsg = strMsg & lng_Gets(IDS.Personal_Code) & vbLf
                                            strMsg = strMsg & Mid(PersonalCode, 1, 18)
                                            app_InputBox(True, INPUTBOXTYP.NUMERIC, strMsg, 10)
                                        End If
                                        intSts = STS.WAITINPUTCCODE
                                        gCtl.Ctl(BTN.MODIFY).ctl.Visible = False
                                        gCtl.Ctl(BTN.Esc).ctl.Visible = True
                                    Else
                                        ' Any other result shows the database version for 1.5 s
                                        ' and grants access.
                                        strMsg = ShowDbVersion(uHead.TypeDB)
                                        app_MsgBox(True, MSGBOXTYP.INFO, strMsg, 1500)
                                        intSts = STS.READFILEHEADER
                                        gblnAbilitation_Ok = True
                                        gCtl.Ctl(BTN.MODIFY).ctl.Visible = True
                                        gCtl.Ctl(BTN.Esc).ctl.Visible = True
                                    End If

                                Else
                                    intSts = STS.READFILEHEADER
                                    gblnAbilitation_Ok = True
                                End If
                            Case 3
                                app_MsgBox()
                                glbnWrongCcode = False
                                wFlag = True
                                ' Reads the header of the update file, so the code check below
                                ' uses the update's type and version.
                                db_ReadHeader(App.strPath & gauDbIds(gidDbSel).strNf & "A", gidLngg)
                                If (uHead.TypeDB And &HFF) >= 10 Then
                                    intAbilitation = SoftwareProtection(0, ABILITATION.COMPARE_PCODE, (uHead.TypeDB And &HFF), uHead.VersioneDB \ 10)
                                    If intAbilitation = 0 Then
                                        intAbilitation = SoftwareProtection(PersonalCode, ABILITATION.READ_PCODE, (uHead.TypeDB And &HFF), uHead.VersioneDB \ 10)
                                        If PersonalCode.Trim(" "c) = "" Then
                                            strMsg = lng_Gets(IDS.Personal_Code) & vbLf
                                            strMsg = strMsg & lng_Gets(IDS.Errore) & vbLf
                                            strMsg = strMsg & lng_Gets(IDS.Premere_ESC_per_terminare)
                                            app_InputBox(True, INPUTBOXTYP.NUMERIC, strMsg, 0)
                                            txtMobInput.Visible = False
                                        Else
                                            strMsg = lng_Gets(IDS.digitare_codice) & vbLf
                                            strMsg = strMsg & lng_Gets(IDS.Personal_Code) & vbLf
                                            strMsg = strMsg & Mid(PersonalCode, 1, 18)
                                            app_InputBox(True, INPUTBOXTYP.NUMERIC, strMsg, 10)
                                        End If
                                        intSts = STS.WAITINPUTCCODE
                                        gCtl.Ctl(BTN.MODIFY).ctl.Visible = False
                                        gCtl.Ctl(BTN.Esc).ctl.Visible = True
                                    Else
                                        strMsg = ShowDbVersion(uHead.TypeDB)
                                        app_MsgBox(True, MSGBOXTYP.INFO, strMsg, 1500)
                                        intSts = STS.READFILEHEADER
                                        gblnAbilitation_Ok = True
                                        gCtl.Ctl(BTN.MODIFY).ctl.Visible = True
                                        gCtl.Ctl(BTN.Esc).ctl.Visible = True
                                        ' The update replaces the current file only when that file
                                        ' exists. It deletes the current file, copies the 'A' file
                                        ' over it with overwrite, then deletes the 'A' file.
                                        If IO.File.Exists(App.strPath & gauDbIds(gidDbSel).strNf) Then
                                            IO.File.Delete(App.strPath & gauDbIds(gidDbSel).strNf)
                                            IO.File.Copy(App.strPath & gauDbIds(gidDbSel).strNf & "A", App.strPath & gauDbIds(gidDbSel).strNf, True)
                                            IO.File.Delete(App.strPath & gauDbIds(gidDbSel).strNf & "A")
                                        End If
                                    End If
                                Else
                                    ' Types below 10 install the update without asking for a code.
                                    If IO.File.Exists(App.strPath & gauDbIds(gidDbSel).strNf) Then
                                        IO.File.Delete(App.strPath & gauDbIds(gidDbSel).strNf)
                                        IO.File.Copy(App.strPath & gauDbIds(gidDbSel).strNf & "A", App.strPath & gauDbIds(gidDbSel).strNf, True)
                                        IO.File.Delete(App.strPath & gauDbIds(gidDbSel).strNf & "A")
                                    End If
                                    intSts = STS.READFILEHEADER
                                    gblnAbilitation_Ok = True
                                End If
                        End Select
                    End If
                ' OK is shown only once at least 10 characters are typed, and key 3 does nothing
                ' while OK is hidden.
                Case STS.WAITINPUTCCODE
                    If Len(txtMobInput.Text) >= 10 Then
                        gCtl.Ctl(BTN.MODIFY).ctl.Visible = True
                    Else
                        gCtl.Ctl(BTN.MODIFY).ctl.Visible = False
                    End If
                    If intKey > -1 Then
                        Select Case intKey
                            Case 1
                                app_InputBox()
                                ' Esc ends the page when READFILEHEADER has already set gstrNfDb
                                ' to this database's path. Otherwise READFILEHEADER runs, sets
                                ' that path and asks for the code again.
                                If gstrNfDb = App.strPath & gauDbIds(gidDbSel).strNf Then
                                    app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Operazione_fallita), 2000)
                                    intSts = STS.done
                                    intPaginaRichiestaNext = app_GotoPag(gPagp)
                                    wFlag = True
                                Else
                                    intSts = STS.READFILEHEADER
                                    gblnAbilitation_Ok = False
                                    wFlag = True
                                End If
                            Case 3
                                If gCtl.Ctl(BTN.MODIFY).ctl.Visible Then
                                    CCode = txtMobInput.Text
                                    wFlag = True
                                    intAbilitation = SoftwareProtection(CCode, ABILITATION.CHECK_CCODE, (uHead.TypeDB And &HFF), uHead.VersioneDB \ 10)
                                    If intAbilitation = 1 Then ' Codice Corretto
                                        app_InputBox()
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Codice_valido_EXCLAMATION), 2000)
                                        ' An accepted code stores the personal code with
                                        ' WRITE_PCODE. gblncCodeOk is False only on the install
                                        ' path of WAITINPUTYN, so only there is the update file
                                        ' moved into place.
                                        SoftwareProtection(PersonalCode, ABILITATION.WRITE_PCODE, (uHead.TypeDB And &HFF), uHead.VersioneDB \ 10)
                                        If gblncCodeOk = False Then
                                            If IO.File.Exists(App.strPath & gauDbIds(gidDbSel).strNf) Then
                                                IO.File.Delete(App.strPath & gauDbIds(gidDbSel).strNf)
                                                IO.File.Copy(App.strPath & gauDbIds(gidDbSel).strNf & "A", App.strPath & gauDbIds(gidDbSel).strNf, True)
                                                IO.File.Delete(App.strPath & gauDbIds(gidDbSel).strNf & "A")
                                            End If
                                        End If
                                        intSts = STS.READFILEHEADER
                                        gblnAbilitation_Ok = True
                                    Else
                                        ' Torno ad attendere il codice
                                        app_InputBox()
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Codice_non_valido_EXCLAMATION), 3000)
                                        ' wFlag is already True, so WAITINPUTYN runs in this same
                                        ' call and prompts again for the same file, with both
                                        ' buttons hidden.
                                        intSts = STS.WAITINPUTYN
                                        glbnWrongCcode = True
                                        gCtl.Ctl(BTN.MODIFY).ctl.Visible = False
                                        gCtl.Ctl(BTN.Esc).ctl.Visible = False
                                    End If
                                End If
                        End Select
                    End If
                ' Opens the selected database for browsing. It reads the header, repeats the
                ' personal-code check when access is not yet granted and the type is 10 or more,
                ' then loads level 0 into lstM. Exit Select on the prompt path leaves wFlag False,
                ' so the call returns and waits for the code.
                Case STS.READFILEHEADER
                    app_MsgBox()
                    gstrNfDb = App.strPath & gauDbIds(gidDbSel).strNf
                    intRv = db_ReadHeader(gstrNfDb, gidLngg)
                    If intRv <> 0 Then
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Database_non_valido), 2000)
                        intSts = STS.done
                        intPaginaRichiestaNext = app_GotoPag(gPagp)
                        wFlag = True
                    Else
                        If gblnAbilitation_Ok = False And (uHead.TypeDB And &HFF) >= 10 Then
                            intAbilitation = SoftwareProtection(0, ABILITATION.COMPARE_PCODE, (uHead.TypeDB And &HFF), uHead.VersioneDB \ 10)
                            If intAbilitation = 0 Then
                                intAbilitation = SoftwareProtection(PersonalCode, ABILITATION.READ_PCODE, (uHead.TypeDB And &HFF), uHead.VersioneDB \ 10)
                                If PersonalCode.Trim(" "c) = "" Then
                                    strMsg = lng_Gets(IDS.Personal_Code) & vbLf
                                    strMsg = strMsg & lng_Gets(IDS.Errore) & vbLf
                                    strMsg = strMsg & lng_Gets(IDS.Premere_ESC_per_terminare)
                                    app_InputBox(True, INPUTBOXTYP.NUMERIC, strMsg, 0)
                                    txtMobInput.Visible = False
                                Else
                                    strMsg = lng_Gets(IDS.digitare_codice) & vbLf
                                    strMsg = strMsg & lng_Gets(IDS.Personal_Code) & vbLf
                                    strMsg = strMsg & Mid(PersonalCode, 1, 18)
                                    app_InputBox(True, INPUTBOXTYP.NUMERIC, strMsg, 10)
                                End If
                                intSts = STS.WAITINPUTCCODE
                                gCtl.Ctl(BTN.MODIFY).ctl.Visible = False
                                gCtl.Ctl(BTN.Esc).ctl.Visible = True
                                Exit Select
                            Else
                                strMsg = ShowDbVersion(uHead.TypeDB)
                                app_MsgBox(True, MSGBOXTYP.INFO, strMsg, 1500)
                                gblnAbilitation_Ok = True
                                gCtl.Ctl(BTN.MODIFY).ctl.Visible = True
                                gCtl.Ctl(BTN.Esc).ctl.Visible = True
                            End If
                        End If
                        lstM.SelectedIndex = 0
                        intdbLevel = 0
                        intdbNextLvl = DBAUTO_NEXTLVL.FORWARD
                        ' Requests level 0 going forward from index 0; astrD receives the item
                        ' descriptions.
                        intQuanti = db_DbScroll(intdbNextLvl, lstM.SelectedIndex, intdbLevel, astrD, astrV)
                        If intQuanti = -1 Then
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Operazione_fallita), 2000)
                            intSts = STS.done
                            intPaginaRichiestaNext = app_GotoPag(gPagp)
                            wFlag = True
                        Else
                            ' ReDim Preserve grows aulstMdata by one slot per item, ending with
                            ' exactly intQuanti elements when intQuanti is above 0.
                            For intIdx = 0 To intQuanti - 1
                                ReDim Preserve aulstMdata(intIdx)
                                aulstMdata(intIdx).des = astrD(intIdx)
                            Next
                            lstM.ItemsAdd(aulstMdata)
                            intListSelect = 0
                            wFlag = True
                            intSts = STS.LAYOUTPAGE
                        End If
                    End If
                ' Moves one level per pass in the direction of intModo. It repeats while a level
                ' returns exactly one item and that item is '-', so such levels are passed through
                ' without user input. The loop stops at the first level with a real entry, or at
                ' the data level, which fills audata and lstcolDb instead of lstM.
                Case STS.READFILEDATA
                    lstM.Visible = False
                    lstcolDb.Visible = False
                    listStella = False
                    If Not gblnCoWoProcedureDb Then
                        intQuanti = 1
                        While ((intQuanti = 1))
                            Select Case intModo
                                Case MODOUTENTE.AVANTI
                                    intdbNextLvl = DBAUTO_NEXTLVL.FORWARD
                                    ' Titles are recorded only for selection levels, not for the
                                    ' data level, and dat is appended to des when it is present.
                                    If intdbLevel < uHead.numLivelliSelAuto Then
                                        If aulstMdata(lstM.SelectedIndex).dat <> "" Then
                                            astrTitles(intdbLevel) = aulstMdata(lstM.SelectedIndex).des & " " & aulstMdata(lstM.SelectedIndex).dat
                                        Else
                                            astrTitles(intdbLevel) = aulstMdata(lstM.SelectedIndex).des
                                        End If
                                    End If
                                    aintSelect(intdbLevel) = lstM.SelectedIndex
                                    intdbLevel += 1
                                    intListSelect = 0
                                Case MODOUTENTE.INDIETRO
                                    intdbNextLvl = DBAUTO_NEXTLVL.BACKWARD
                                    ' Going back clears this level's title, restores its saved
                                    ' selection for redisplay, and sets lstM to the parent level's
                                    ' choice before db_DbScroll is called with it.
                                    intdbLevel -= 1
                                    astrTitles(intdbLevel) = ""
                                    intListSelect = aintSelect(intdbLevel)
                                    If intdbLevel > 0 Then lstM.SelectedIndex = aintSelect(intdbLevel - 1)
                            End Select
                            lstM.Height = ALTEZZA_LST
                            ' Reaching uHead.numLivelliSelAuto switches the request to the data
                            ' rows.
                            If intdbLevel = uHead.numLivelliSelAuto Then intdbNextLvl = DBAUTO_NEXTLVL.DATA
                            listStella = False
                            intQuanti = db_DbScroll(intdbNextLvl, lstM.SelectedIndex, intdbLevel, astrD, astrV)
                            If intQuanti > -1 Then
                                If intdbNextLvl = DBAUTO_NEXTLVL.DATA Then
                                    lstcolDb.ItemsClear()
                                    ' A count of 0 gives ReDim audata(-1), which is an empty
                                    ' array.
                                    ReDim audata(intQuanti - 1)
                                    For intIdx = 0 To intQuanti - 1
                                        If gblnCoWoProcedureDb Then
                                            io_DebugString("Descrizione: " & astrD(intIdx).ToString)
                                            io_DebugString("Dato: " & astrV(intIdx).ToString)
                                        End If
                                        ' Both columns go through app_StrConvDBCyrillic before
                                        ' they are displayed and printed.
                                        audata(intIdx).des = app_StrConvDBCyrillic(astrD(intIdx))
                                        audata(intIdx).dat = app_StrConvDBCyrillic(astrV(intIdx))
                                    Next
                                    lstcolDb.ItemsAdd(audata)
                                Else
                                    lstM.ItemsClear()
                                    For intIdx = 0 To intQuanti - 1
                                        ReDim Preserve aulstMdata(intIdx)
                                        aulstMdata(intIdx).des = astrD(intIdx)
                                        If aulstMdata(intIdx).des <> "-" Then
                                            listStella = True
                                            If gblnCoWoProcedureDb Then
                                                strTitleTecDoc = strTitleTecDoc & astrD(intIdx) & ","
                                                listData.Add(astrD(intIdx))
                                            End If
                                        End If
                                    Next
                                    lstM.ItemsAdd(aulstMdata)
                                    lstM.SelectedIndex = intListSelect
                                End If
                            End If
                            If listStella Or intdbNextLvl = DBAUTO_NEXTLVL.DATA Then Exit While
                        End While
                    End If

                    ' A -1 from the last db_DbScroll aborts the page, and wFlag below makes done
                    ' run at once.
                    If intQuanti = -1 Then
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Operazione_fallita), 2000)
                        intSts = STS.done
                        intPaginaRichiestaNext = app_GotoPag(gPagp)
                    Else
                        If Not gblnCoWoProcedureDb Then
                            intSts = STS.LAYOUTPAGE
                        Else
                            intSts = STS.READ_TECDOC
                        End If

                    End If
                    wFlag = True
                ' Runs the TecDoc search once, guarded by blnPrimo, then routes on the result. One
                ' shared charge finishes the procedure, differing charges go to MORETECDOC_INIT,
                ' and no match leaves the page. A later entry from MORETECDOC_USERINPUT skips the
                ' search, keeps listProcedure True and the DATA level set there, and so finishes
                ' with the chosen charge.
                Case STS.READ_TECDOC
                    listProcedure = True
                    If blnPrimo Then
                        blnPrimo = False
                        strTitleTecDoc = ""
                        listData = New List(Of String)
                        gstrNfDb = App.strPath & gauDbIds(gidDbSel).strNf
                        ' In TecDoc mode the search uses dbecold_tec.db in the program folder
                        ' rather than the selected database.
                        If gblnCoWoProcedureDb Then gstrNfDb = App.strPath & "dbecold_tec.db"
                        io_DebugString("Percorso DB: " & gstrNfDb)
                        intRv = db_ReadHeader(gstrNfDb, gidLngg)
                        intQuanti = 0
                        listTecdocFromDb = New List(Of List(Of String))
                        wrv = LoadEcoldDb(gstrNfDb, 0)
                        If wrv = 0 Then


                            ' Looks up each search string of each list in glstMoreTecDocTypeData
                            ' in turn; every match adds its rows to listTecdocFromDb.
                            For keysCount = 0 To glstMoreTecDocTypeData.Count - 1

                                For Each wSelect As String In glstMoreTecDocTypeData(keysCount)
                                    io_DebugString("Look for: " & wSelect)
                                    ' A fresh 400-space string is used for each lookup, and is
                                    ' split on '#' afterwards.
                                    w_descritions = Space(400)
                                    objTecDoc = FindTecDoc(wSelect, w_descritions)
                                    If objTecDoc <> -1 Then
                                        listOfTecDocIndex.Add(objTecDoc.ToString)
                                        lstM.SelectedIndex = CInt(objTecDoc)
                                        gblnTecDocTypeFound = True
                                        ' TecDoc trovato
                                        arrayBecauseSplit = w_descritions.Split("#")

                                        For Each rowTec In arrayBecauseSplit
                                            ' Empty segments, and segments with fewer than two '@'
                                            ' fields, are skipped.
                                            If String.IsNullOrEmpty(rowTec) Then Continue For
                                            arrayTripleElements = rowTec.Split("@")
                                            If arrayTripleElements.Length < 2 Then Continue For
                                            listRowTec = New List(Of String)
                                            intQuanti += 1
                                            intFieldsRowTec = arrayTripleElements.Length
                                            ' intKeys starts at 0 on each call, so the first
                                            ' usable row is always taken as a full row.
                                            If intFieldsRowTec < intKeys Then
                                                If listTecdocFromDb.Count > 0 Then
                                                    For Each wstr As String In listTecdocFromDb(listTecdocFromDb.Count - 1)
                                                        listRowTec.Add(wstr)
                                                    Next
                                                    ' A short row copies the previous row and overwrites
                                                    ' its tail from index 10 - n. With n = 3 fields,
                                                    ' indexes 7, 8 and 9 are replaced and indexes 0 to 6
                                                    ' are kept.
                                                    intVarTemp = astrTitles.Length - intFieldsRowTec + 1
                                                    intStartArray = 0
                                                    While intStartArray < intFieldsRowTec
                                                        listRowTec(intVarTemp) = arrayTripleElements(intStartArray)
                                                        intStartArray += 1
                                                        intVarTemp += 1
                                                    End While
                                                End If
                                            Else
                                                ' A full row sets the field count for later rows and
                                                ' fills astrTitles from its first nine fields.
                                                intKeys = arrayTripleElements.Length
                                                For intIdx = 0 To astrTitles.Length - 1
                                                    astrTitles(intIdx) = arrayTripleElements(intIdx)
                                                Next
                                                For intIdx = 0 To intKeys - 1
                                                    listRowTec.Add(arrayTripleElements(intIdx))
                                                Next
                                            End If
                                            ' The summary joins every field except the last with
                                            ' ', '. With intKeys at 10 it holds fields 0 to 8,
                                            ' leaving out field 9, which is read as the charge.
                                            strClear = ""
                                            For intIdx = 0 To (intKeys - 3)
                                                strClear = strClear & listRowTec(intIdx) & ", "
                                            Next
                                            strClear += listRowTec(intKeys - 2)
                                            listTitleDataTecDoc.Add(strClear)
                                            listTecdocFromDb.Add(listRowTec)
                                        Next
                                    End If
                                Next

                            Next
                            CloseEcoldDb()
                        End If
                        ' The charge is the last field of each row. If every row matches the first
                        ' row's value it is taken directly; otherwise the user must choose.
                        If gblnTecDocTypeFound = True Then
                            intStartArray = listTecdocFromDb(0).Count - 1
                            strRowTec = listTecdocFromDb(0)(intStartArray)
                            For Each rowDBSerial As List(Of String) In listTecdocFromDb
                                If (rowDBSerial(intStartArray) <> strRowTec) Then
                                    listProcedure = False
                                    Exit For
                                End If
                            Next
                            If listProcedure Then
                                uDati.intCarica = CInt(listTecdocFromDb(0)(intStartArray))
                            Else
                                wFlag = True
                                intSts = STS.MORETECDOC_INIT
                                Exit Select
                            End If
                        End If
                        io_DebugString("Trovato = " & gblnTecDocTypeFound & " - Carica unica: " & listProcedure)
                        ' DATA after a match makes the branch below finish the procedure; FORWARD
                        ' after no match leads to the exit at the end of this state.
                        intdbNextLvl = IIf(gblnTecDocTypeFound, DBAUTO_NEXTLVL.DATA, DBAUTO_NEXTLVL.FORWARD)
                        If intQuanti = -1 Then
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Operazione_fallita), 2000)
                            intSts = STS.done
                            intPaginaRichiestaNext = app_GotoPag(gPagp)
                            wFlag = True
                        End If
                    End If

                    If Not gblnCoWoProcedureDb Then
                        io_DebugString("Chiamata normale DB")
                        intListSelect = 0
                        wFlag = True
                        intSts = STS.LAYOUTPAGE
                    Else
                        io_DebugString("Chiamata da CoWo DB")
                        intListSelect = 0
                        wFlag = True
                        If intdbNextLvl = DBAUTO_NEXTLVL.DATA Then
                            gblnDbAutoSelected = True
                            gblnDbPersonalSelected = False
                            strTitleAutoSelected = strDbTitle
                            If gblnMoreTecDocType = True Then
                                io_DebugString("Stringa titolo: " & strTitleTecDoc)
                                listTitleDataTecDoc.Add(strTitleTecDoc)
                            End If
                            ' Stores the found charge in the customer record and sets STBY as the
                            ' next page. That page is replaced by gPagReturn when a browse request
                            ' is pending, and a return to STBY also ends the request.
                            gastrCliente(LencI.Carica) = CStr(uDati.intCarica)
                            io_DebugString("Carica gas: " & gastrCliente(LencI.Carica))
                            If Not gblnCoWoProcedureDb Then
                                io_DebugString("Match found")
                                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Modello_Selezionato), 1500)
                            End If
                            intPaginaRichiestaNext = app_GotoPag(PAG.STBY)
                            If gblnBrowseDbRequest Then
                                If gblnBrowseDbRequest Then
                                    If gPagReturn <> PAG.init Then
                                        intPaginaRichiestaNext = app_GotoPag(gPagReturn)
                                        If gPagReturn = PAG.STBY Then
                                            gblnBrowseDbRequest = False
                                            gPagReturn = PAG.init
                                        End If
                                    End If
                                End If
                            End If
                            ' The single-charge case ends the TecDoc procedure, marks the intro
                            ' step and shows the match message, and done then runs in this same
                            ' call.
                            If gblnCoWoProcedureDb Then
                                If listProcedure = False Then
                                    wFlag = True
                                    intSts = STS.MORETECDOC_INIT
                                Else
                                    io_DebugString("uDbase: end scan DB, gPagp: " & gPagp.ToString)
                                    intPaginaRichiestaNext = app_GotoPag(gPagp)
                                    gblnCoWoProcedureDb = False
                                    gblnCoWoIntroProc = True
                                    intSts = STS.done
                                    wFlag = True
                                    app_MsgBox()
                                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Match_Found), 1500)
                                End If
                            End If
                            glstMoreTecDocTypeData.Add(listData)
                        Else

                            ' When indexing is on and gQuantiTecDoc is 0, lstM is preselected with
                            ' the first found index before READFILEDATA runs.
                            If gQuantiTecDoc = 0 And blnIndexing Then
                                blnIndexing = False
                                io_DebugString("Dbase: num TecDoc: " & gQuantiTecDoc.ToString)
                                If listOfTecDocIndex.Count > gQuantiTecDoc Then lstM.SelectedIndex = CInt(listOfTecDocIndex(gQuantiTecDoc))
                            End If
                            picLogoCopyright.Visible = False
                            intModo = MODOUTENTE.AVANTI
                            wFlag = True
                            intSts = STS.READFILEDATA
                        End If
                    End If
                    ' In TecDoc mode with no match, this overrides the state chosen above and
                    ' leaves for gPagp.
                    If gblnCoWoProcedureDb And gblnTecDocTypeFound = False Then
                        wFlag = True
                        intSts = STS.done
                        intPaginaRichiestaNext = app_GotoPag(gPagp)
                    End If
                Case STS.MORETECDOC_INIT
                    ' Clears the page so that the choice list can be built on it.
                    app_TogliControlli(fMain)
                    wFlag = True
                    intSts = STS.MORETECDOC_LAYOUT
                Case STS.MORETECDOC_LAYOUT
                    gblnOnChangePag = False
                    wFlag = True
                    app_MsgBox()
                    ' Creates one item per parsed row, with its text taken from
                    ' listTitleDataTecDoc at the same index, which READ_TECDOC filled in step with
                    ' listTecdocFromDb.
                    Dim indexTemp As Integer = 0
                    ReDim aulstMdataTecDocs(0)
                    For Each wList As List(Of String) In listTecdocFromDb
                        ReDim Preserve aulstMdataTecDocs(indexTemp)
                        aulstMdataTecDocs(indexTemp).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                        aulstMdataTecDocs(indexTemp).intdat = 0
                        aulstMdataTecDocs(indexTemp).des = ""
                        aulstMdataTecDocs(indexTemp).des1 = listTitleDataTecDoc(indexTemp)
                        indexTemp += 1
                    Next
                    ' Creates the controls after the items are ready, then enables the OK and Esc
                    ' buttons that it created disabled.
                    CtlSetupSelectProcedure_MoreTecDoc()
                    gCtl.Ctl(BTN.Esc).ctl.Enabled = True
                    gCtl.Ctl(BTN.MODIFY).ctl.Enabled = True
                    lstMTecDocs.ItemsClear()
                    lstMTecDocs.ItemsAdd(aulstMdataTecDocs)
                    lstMTecDocs.Visible = True
                    lstMTecDocs.SelectedIndex = 0
                    lstMTecDocs.ItemVisible(lstMTecDocs.SelectedIndex)
                    lstMTecDocs.Focus()
                    wFlag = True
                    intSts = STS.MORETECDOC_USERINPUT
                ' OK takes the charge from the selected row, at the last index of the first row,
                ' switches TecDoc mode back on and re-enters READ_TECDOC, which then finishes with
                ' that charge. Esc leaves for gPagp.
                Case STS.MORETECDOC_USERINPUT
                    If intKey > -1 Then
                        Select Case intKey
                            Case BTN.MODIFY
                                gblnCoWoProcedureDb = True
                                uDati.intCarica = CInt(listTecdocFromDb(lstMTecDocs.SelectedIndex)(listTecdocFromDb(0).Count - 1))
                                intdbNextLvl = DBAUTO_NEXTLVL.DATA
                                gQuantiTecDoc = 0
                                wFlag = True
                                intSts = STS.READ_TECDOC
                            Case BTN.Esc
                                If gCtl.Ctl(BTN.Esc).ctl.Enabled Then
                                    intSts = STS.done
                                    intPaginaRichiestaNext = app_GotoPag(gPagp)
                                    wFlag = True
                                End If
                        End Select
                    End If
                ' Shows the list for the current level and sets the title; USERINPUT follows. At
                ' the data level the print button and lstcolDb are shown; otherwise lstM is
                ' resized to fit its content.
                Case STS.LAYOUTPAGE
                    intSts = STS.USERINPUT
                    gCtl.Ctl(BTN.MODIFY).ctl.Visible = True
                    gCtl.Ctl(BTN.Esc).ctl.Visible = True
                    If intdbNextLvl = DBAUTO_NEXTLVL.DATA Then
                        gCtl.Ctl(2).ctl.Visible = True
                        lstcolDb.Visible = True
                        lstcolDb.SelectedIndex = 0
                        lstcolDb.ItemVisible(lstcolDb.SelectedIndex)
                        lstcolDb.Focus()
                    Else
                        Dim wFind As Boolean = False
                        Dim aul(1) As String
                        Dim maxLineSel As Double
                        Dim lineWidth As Double
                        maxLineSel = 0
                        ' Finds the largest number of 35-character lines any description needs.
                        ' Long descriptions have their spaces stripped, and short ones have dat
                        ' cleared.
                        For intIdx = 0 To aulstMdata.Length - 1
                            lineWidth = aulstMdata(intIdx).des.Length / MAX_CARATTERI_VISUALIZZABILI
                            lineWidth = Math.Ceiling(lineWidth)
                            If maxLineSel < lineWidth Then maxLineSel = lineWidth

                            If aulstMdata(intIdx).des.Length > MAX_CARATTERI_VISUALIZZABILI Then
                                wFind = True
                                aulstMdata(intIdx).des = app_TogliSpazi(aulstMdata(intIdx).des)
                            Else
                                aulstMdata(intIdx).dat = ""
                            End If

                        Next
                        ' The rows are made taller and the items re-added only when some item is
                        ' long; otherwise the row height goes back to one line.
                        If wFind Then
                            lstM.HeightItem = ALTEZZA_ITEM * maxLineSel
                            lstM.ItemsClear()
                            lstM.ItemsAdd(aulstMdata)
                        Else
                            lstM.HeightItem = ALTEZZA_ITEM
                            lstM.Standard = True
                        End If
                        lstM.ForeColor = Color.Black
                        lstM.ForecolorMini = Color.Black
                        ' The height fits the items up to 120: four one-line rows give 80, while
                        ' eight would give 160 and are capped at 120.
                        If lstM.HeightItem * aulstMdata.Length < 120 Then
                            lstM.Height = lstM.HeightItem * aulstMdata.Length
                        Else
                            lstM.Height = 120
                        End If

                        fMain.Refresh()
                        lstM.SelectedIndex = intListSelect
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Visible = True
                        lstM.Focus()
                    End If

                    ' The title joins level titles that are 2 to 34 characters long with '-', so
                    ' 'MAKE', 'MODEL' and a one-character '-' give 'MAKE-MODEL'.
                    strDbTitle = ""
                    For intIdx = 0 To astrTitles.Length - 1
                        If astrTitles(intIdx) <> "" Then
                            strDbTitle = strDbTitle & IIf(astrTitles(intIdx).Length > 1 And astrTitles(intIdx).Length < 35, IIf(strDbTitle = "", "", "-") & astrTitles(intIdx), "")
                        End If
                    Next
                    ' At level 0 the titles are cleared so that a new browse starts empty, and the
                    ' label shows the last auto-selected title if there is one.
                    If intdbLevel = 0 Then
                        If gblnDbAutoSelected Then
                            gCtl.Ctl(BTN.TITOLO).ctl.Text = strTitleAutoSelected
                        Else
                            gCtl.Ctl(BTN.TITOLO).ctl.Text = ""
                        End If
                        For intIdx = 0 To astrTitles.Length - 1
                            astrTitles(intIdx) = ""
                        Next
                    Else
                        gCtl.Ctl(BTN.TITOLO).ctl.Text = strDbTitle
                    End If
                Case STS.USERINPUT
                    If gblnCoWoProcedureDb Then app_MsgBox()
                    If intKey > -1 Then
                        If picLogoCopyright.Visible Then picLogoCopyright.Visible = False
                        Select Case intKey
                            Case BTN.Esc
                                If gCtl.Ctl(BTN.Esc).ctl.Enabled Then
                                    If intdbLevel = 0 Then
                                        ' In TecDoc mode blnPrimo is reset so that the next entry
                                        ' searches again.
                                        If gblnCoWoProcedureDb Then blnPrimo = True
                                        intSts = STS.done
                                        intPaginaRichiestaNext = app_GotoPag(gPagp)
                                        wFlag = True
                                    Else
                                        If gCtl.Ctl(BTN.DB).ctl.Visible Then
                                            gCtl.Ctl(BTN.DB).ctl.Visible = False
                                        End If
                                        intModo = MODOUTENTE.INDIETRO
                                        wFlag = True
                                        intSts = STS.READFILEDATA
                                    End If
                                End If
                            Case Keys.F1, BTN.DB
                                If gCtl.Ctl(BTN.DB).ctl.Enabled Then
                                    If intdbNextLvl = DBAUTO_NEXTLVL.DATA Then

                                        ' The buttons stay disabled until tmrDB_Tick re-enables
                                        ' them 2 s after Stampa returns. Because the F1 path tests
                                        ' the print button's Enabled flag, it is blocked as well.
                                        gCtl.Ctl(BTN.MODIFY).ctl.Enabled = False
                                        gCtl.Ctl(BTN.Esc).ctl.Enabled = False
                                        gCtl.Ctl(BTN.DB).ctl.Enabled = False
                                        Application.DoEvents()
                                        Stampa()
                                        tmrDB = New Windows.Forms.Timer
                                        tmrDB.Interval = 2000
                                        tmrDB.Enabled = True
                                    End If
                                End If
                            Case BTN.MODIFY
                                If gCtl.Ctl(BTN.MODIFY).ctl.Enabled Then
                                    If intdbNextLvl = DBAUTO_NEXTLVL.DATA Then
                                        gblnDbAutoSelected = True
                                        gblnDbPersonalSelected = False
                                        strTitleAutoSelected = strDbTitle
                                        ' Resets the customer record, then stores the charge and,
                                        ' outside TecDoc mode, the first two titles as make and
                                        ' model.
                                        app_InitCliente()
                                        gastrCliente(LencI.Carica) = CStr(uDati.intCarica)
                                        If Not gblnCoWoProcedureDb Then
                                            gastrCliente(LencI.Marca) = astrTitles(0)
                                            gastrCliente(LencI.Modello) = astrTitles(1)
                                        End If
                                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Modello_Selezionato), 1500)
                                        Application.DoEvents()
                                        fMain.Refresh()
                                        Application.DoEvents()
                                        ' The next page is gPagp, replaced by gPagReturn when a
                                        ' browse request is pending; returning to STBY ends that
                                        ' request.
                                        intPaginaRichiestaNext = app_GotoPag(gPagp)
                                        If gblnBrowseDbRequest Then
                                            If gPagReturn <> PAG.init Then
                                                intPaginaRichiestaNext = app_GotoPag(gPagReturn)
                                                If gPagReturn = PAG.STBY Then
                                                    gblnBrowseDbRequest = False
                                                    gPagReturn = PAG.init
                                                End If
                                            End If
                                        End If
                                        intSts = STS.done
                                        wFlag = True
                                    Else
                                        picLogoCopyright.Visible = False
                                        intModo = MODOUTENTE.AVANTI
                                        wFlag = True
                                        intSts = STS.READFILEDATA
                                    End If
                                End If
                            Case Else
                                ' Other keys select the first item that starts with the mapped
                                ' letter and scroll it into view; -1 leaves the selection
                                ' unchanged.
                                If aulstMdata.Length > 0 Then
                                    idx = FindLstIndexFromKey(intKey)
                                End If
                                If idx <> (-1) Then
                                    lstM.SelectedIndex = idx
                                    lstM.ItemVisible(lstM.SelectedIndex)
                                End If
                        End Select
                    End If
                Case STS.done
                    If strLang = LNGG.RU Then
                        gidLngg = LNGG.RU
                        lng_ChangeLanguage()
                    End If
                    fMain.Refresh()
                    fMain.Controls.Remove(lstM)
                    lstM.Dispose()
                    fMain.Controls.Remove(lstcolDb)
                    lstcolDb.Dispose()
                    fMain.Controls.Remove(picLogoCopyright)
                    gblnOpenAllKeys = False
                    If gblnMsgBoxView Then app_MsgBox()
                    If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP)
                    io_GoProcedure(IOPROC.IDLE)
                    intSts = -1
                    app_StartPag(gPag, , intPaginaRichiestaNext)
            End Select
            ' A state that leaves wFlag False ends the call. Otherwise the key is cleared, so that
            ' one key is acted on by only one state.
            If Not wFlag Then Exit Do
            intKey = -1
        Loop
    End Sub

    ''' <summary>
    ''' Fires once: it disables its own timer, then re-enables the OK, Esc and print buttons that
    ''' were disabled for the printout.
    ''' </summary>
    Private Sub tmrDB_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles tmrDB.Tick
        tmrDB.Enabled = False
        gCtl.Ctl(BTN.MODIFY).ctl.Enabled = True
        gCtl.Ctl(BTN.Esc).ctl.Enabled = True
        gCtl.Ctl(BTN.DB).ctl.Enabled = True
        Application.DoEvents()
    End Sub

End Module
