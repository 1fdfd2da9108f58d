' Runs screens where the user picks an existing server task or makes one from an open job card,
' chooses a procedure for the vehicle, then concludes or cancels the task and uploads its report.
' uCoWo_Automa is the entry point. Each call may set intSts, then runs states in a loop while a
' state asks to continue, so setup and server steps chain together and the call stops at a state
' that waits for a key. Helpers lay out controls in gCtl, fill module lists from gCowo that later
' steps read by lstM.SelectedIndex, and start, cancel or finish the task. blnSelectTask and
' blnCreateTask pick which lists apply.
Imports System.Threading


Module uCoWo
    ''' <summary>
    ''' Chooses what MakeListBox builds. TECDOCTYPE creates a fresh lstMTecDocs, while SELECT_TASK
    ''' and CREATE_TASK both create a fresh lstM with identical settings.
    ''' </summary>
    Private Enum LISTBOX_MODE
        TECDOCTYPE
        SELECT_TASK
        CREATE_TASK
    End Enum
    'Select Task Mode
    Public Class UDT_COWOTASK
        ''' <summary>
        ''' Filled by CoWo_GetACServicesAvailable from the vehicle, customer and job card of one
        ''' CoWoTask. A field whose source object is Nothing stays Nothing. The OK handler copies
        ''' several fields into gvehicleData and parses strMileage with CInt.
        ''' </summary>
        Public strId As String
        Public strVin As String
        Public strMileage As String
        Public strTarga As String
        Public strMarca As String
        Public strModello As String
        Public strModello1 As String
        Public strAzienda As String
        Public strNome As String
        Public strCognome As String
        Public strIndirizzo As String
        Public strTelefono As String
        Public strCellulare As String
        Public strCity As String
        Public strCap As String
        Public strEmail As String
        ''' <summary>
        ''' Left as "" unless the task carries no vehicle make, model, modeltype and no customer
        ''' lastName. Only then does it take the job card creation date, or "--" if that text is
        ''' empty.
        ''' </summary>
        Public strDate As String
        ''' <summary>
        ''' Keeps the source job card so the list builder can read its state when deciding which
        ''' rows to show.
        ''' </summary>
        Public jobcard As CoWoJobcard
    End Class
    'Create Task Mode
    Public Class UDT_COWOJOBCARD
        ''' <summary>
        ''' Same layout as UDT_COWOTASK, built by CoWo_GetAllJobCards from a CoWoJobcard. strId
        ''' starts empty and is set by CoWo_StartNewACTask to the id of the new task, which report
        ''' generation and upload use.
        ''' </summary>
        Public strId As String
        Public strVin As String
        Public strMileage As String
        Public strTarga As String
        Public strMarca As String
        Public strModello As String
        Public strModello1 As String
        Public strAzienda As String
        Public strNome As String
        Public strCognome As String
        Public strIndirizzo As String
        Public strTelefono As String
        Public strCellulare As String
        Public strCity As String
        Public strCap As String
        Public strEmail As String
        Public strDate As String
        ''' <summary>
        ''' Copied into gvehicleData.id when the user confirms this job card, so later vehicle edits
        ''' address the right vehicle.
        ''' </summary>
        Public strVehicleId As String

    End Class

#Region "ENUM"
    ''' <summary>
    ''' Indices into gCtl.Ctl for the menu and list screens. The values are: BTN0..BTN2 = 0..2,
    ''' PIC0..PIC2 = 3..5, BTNESC = 6, BTNOK = 7, LBLTITLE = 8. Key codes 6 and 7 in the automa
    ''' match ESC and OK through these values.
    ''' </summary>
    Private Enum CTL
        BTN0
        BTN1
        BTN2
        PIC0
        PIC1
        PIC2
        BTNESC
        BTNOK
        LBLTITLE
        last
    End Enum
    ''' <summary>
    ''' Indices for the procedure screen. The values are: BTN0..BTN4 = 0..4, their pictures 5..9,
    ''' BTNESC = 10, BTNOK = 11, LBLTITLE = 12. Key code 10 in SELECTPROCEDURE_USERINPUT is
    ''' therefore the ESC button.
    ''' </summary>
    Private Enum CTL_SELECT
        BTN0
        BTN1
        BTN2
        BTN3
        BTN4
        PIC0
        PIC1
        PIC2
        PIC3
        PIC4
        BTNESC
        BTNOK
        LBLTITLE
        last
    End Enum
    'Select Procedure
    Private Enum PROCEDURECOMPLETED_RETURNS
        ZERO
        NOT_SEND
        ERR_SEND_REPORT_YES
        ERR_SEND_REPORT_NO
        ERR_IMPOSSIBLE_CONCLUDE_TASK_YES
        ERR_IMPOSSIBLE_CONCLUDE_TASK_NO
        ERR_PDF_CREATION
        ERR_GET_WORKSHOP
    End Enum
    ''' <summary>
    ''' YES = 0 and NO = 1. mkMessageBoxYN returns these, and so does CheckTecDocType. Its value,
    ''' converted by CInt, becomes intResult, so Case 0 in SELECTPROCEDURE_RESULT means the vehicle
    ''' has a tecdoc key and Case 1 means it has none.
    ''' </summary>
    Private Enum ACTIONS
        YES
        NO
    End Enum
    'Add New Task
    Private Enum STARTACTASK_RETURNS
        ZERO
        ERR_ADD_NEW_ACTASK
        ERR_START_TASK
        ERR_CORE_TASK_NOT_STARTED_YES
        ERR_CORE_TASK_NOT_STARTED_NO
        ERR_CREATION_NEW_TASK_YES
        ERR_CREATION_NEW_TASK_NO
    End Enum

    ''' <summary>
    ''' Declared order fixes each state's number. Setup and server steps (INIT, TRY, LAYOUT, RESULT)
    ''' chain within one call, while USERINPUT states wait for the next call with a key. The done
    ''' state tears down the screen and parks intSts at -1, which matches no named member.
    ''' </summary>
    Private Enum STS
        init
        ' ---
        LAYOUT
        CONNECT_TRY
        CONNECT_RESULT
        ' ---
        DISCONNECT_TRY
        DISCONNECT_RESULT
        ' ---
        USERINPUT_MAIN
        ' ---
        SELECTTASK_INIT
        SELECTTASK_RESULT
        SELECTTASK_USERINPUT
        ' ---
        CREATETASK_INIT
        CREATETASK_RESULT
        CREATETASK_USERINPUT
        ' ---
        SELECTPROCEDURE_INIT
        SELECTPROCEDURE_LAYOUT
        SELECTPROCEDURE_RESULT
        SELECTPROCEDURE_USERINPUT
        SELECTPROCEDURE_COMPLETED
        SELECTPROCEDURE_COMPLETED_USERINPUT
        SELECTPROCEDURE_COMPLETED_DONE
        SELECTPROCEDURE_CANCELED
        ' ---
        done
    End Enum
#End Region


    ''' <summary>
    ''' Current state, kept between calls. It changes through the INIT and GOTOSTS modes, through
    ''' each state step, and through the procedure-PDF flag at the top of uCoWo_Automa.
    ''' </summary>
    Private intSts As STS
    ''' <summary>
    ''' Highest button index laid out, not a count. The value 2 lays out buttons 0 to 2 and the
    ''' value 4 lays out buttons 0 to 4.
    ''' </summary>
    Private intNumVoci As Integer

    ''' <summary>
    ''' Set after a failed connection or disconnection so LAYOUT stops trying to connect on its own.
    ''' It is cleared after a successful disconnect or when the user opens the config page.
    ''' </summary>
    Private blnTentativo As Boolean = False

    ' base connessione e jobcards
    Private selectTasks As List(Of CoWoTask)
    ''' <summary>
    ''' Open job cards from the last CoWo_GetAllJobCards call, in the server's order.
    ''' CoWo_StartNewACTask and CheckTecDocType index it with lstM.SelectedIndex, so it must stay in
    ''' step with the list rows.
    ''' </summary>
    Private listJobCards As List(Of CoWoJobcard)
    ''' <summary>
    ''' The task this module works on once a start succeeds: the TaskStart result on the select
    ''' path, or the AddNewAcTask result on the create path. Patching, EditTaskType, TaskFinish and
    ''' DeleteTask all use it.
    ''' </summary>
    Private startedTask As CoWoTask
    Private strTaskSelected As String
    Private strJobCardSelected As String

    ' form della listview
    Private lstM As clsLstMobile
    ''' <summary>
    ''' lstM serves both task lists and is replaced each time a list screen is built; lstMTecDocs is
    ''' used only by the tecdoc choice screen.
    ''' </summary>
    Private lstMTecDocs As clsLstMobile

    'campo data della listview
    Private aulstMdata() As UDT_LSTCOLITEM
    ''' <summary>
    ''' Row data built in the same loop as selectTasks, one entry per kept task, so the selected
    ''' list index addresses the matching task and row data.
    ''' </summary>
    Private audtCoWotask As List(Of UDT_COWOTASK)
    Private audtCoWoJobCard As List(Of UDT_COWOJOBCARD)

    ' CoReport
    Private report As CoWoReport

    ' Dati officina
    Private workshop As CoWoWorkshop

    ' Stato operazioni
    Private gAcTaskType As CoWoServer.TaskType

    Private str As String
    ''' <summary>
    ''' Carries a step's outcome to the next state, for example from SELECTTASK_INIT to
    ''' SELECTTASK_RESULT. It works because the loop in uCoWo_Automa runs the following state before
    ''' returning.
    ''' </summary>
    Private intResult As Integer
    ' === MessageBoxYN ===
    Private msgError As String

    ' === SELECT PROCEDURE ===
    ' Serve a mantenere le tecDoc che il getMoreInfo() restituisce.
    ' Esistono dei veicoli che effettivamente hanno piu' di una tecDocType.
    ' L'elenco e' diviso per riga, ognuna associata ad una tecDocType.
    ' La lista viene poi caricata tutta nella gestione moreTecDocTypeData.
    Private tecDocTypes As List(Of String())
    ''' <summary>
    ''' Set by the main menu keys 0 and 1, and cleared on exit, completion and cancel. Report,
    ''' cancel and finish code tests these to choose between selectTasks/audtCoWotask and
    ''' startedTask/audtCoWoJobCard.
    ''' </summary>
    Private blnCreateTask As Boolean = False
    Private blnSelectTask As Boolean = False

    Private blnRunProcedure As Boolean = False
    ' Retry in caso di errore sendew report
    Private blnRetrySendReport As Boolean = False

    ' Retry in caso di errore concludi task
    Private blnRetryConcludeTask As Boolean = False
    ''' <summary>
    ''' Last answer from mkMessageBoxYN, kept at module level and overwritten by each Yes/No
    ''' question.
    ''' </summary>
    Private action As ACTIONS

    ''' <summary>
    ''' Builds the main menu. It lays out three large buttons in one row, each with a picture beside
    ''' it, plus the title and ESC. OK is added but hidden because menu choices arrive as button key
    ''' codes. The button width is (150 - 35) \ 3 = 38.
    ''' </summary>
    Private Function CtlSetup() As Integer
        Dim idx As Integer
        Const intLeftTab As Integer = 35
        Const intWidthTab As Integer = 150
        Dim intWidthBtn As Integer = (intWidthTab - intLeftTab) \ 3
        Const intHeightBtn As Integer = 27
        Const intHeightBtnDx As Integer = 120

        Dim intFirstLeftOfsDx As Integer = 10
        Dim intWidthBtnDx As Integer = intHeightBtnDx
        Dim intLeftOfsDx As Integer = 0

        ' CTL.last - 1 is 8, the index of LBLTITLE, the highest control this screen uses.
        app_InitCtls(CTL.last - 1)
        ' The count is fixed at 2, so both tests below pass. The button width becomes 240, the
        ' picture offset 20, and the first offset 50.
        intNumVoci = 2

        If intNumVoci < 5 Then
            intWidthBtnDx = 240
            intLeftOfsDx = 20
            If intNumVoci < 3 Then
                intFirstLeftOfsDx = 50
            End If
        End If

        idx = 0
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Select_Available_AC_Task)
        idx += 1
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Create_New_AC_Task)
        idx += 1
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Settings)

        idx = CTL.LBLTITLE
        gCtl.Ctl(idx).Text = CStr(lng_Gets(IDS.CoRe_Main_Menu))
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 42, -1, 45, BTNHORMAP.LAST, CODCOLOR.BLUE, -1, "", 4)

        idx = CTL.BTNOK
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", 4)

        idx = CTL.BTNESC
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", 4)

        ' Every index is below 3, so idx \ 3 is 0 and all buttons share one row. For idx = 1 the
        ' first coordinate is 30 + 30 = 60 and the second is 50 + 35 + 1 * 38 = 123. The picture
        ' goes to index idx + 3, which pairs BTN1 with PIC1.
        For idx = CTL.BTN0 To intNumVoci
            Dim intOfsDx As Integer = 30 + (intHeightBtnDx + 30) * (idx \ 3)
            Dim intOfsSx As Integer = intLeftTab + (idx Mod 3) * intWidthBtn
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNV, 30 + intOfsDx, intFirstLeftOfsDx + intOfsSx, intWidthBtnDx, intHeightBtn, -1, CODCOLOR.BLACK, -1, "", 4)

            intOfsDx = 5 + (intHeightBtnDx + 30) * (idx \ 3)
            app_LayoutAndSetCtl(idx + 3, CTLLAYOUTTYPE.BTNVPIC, intLeftOfsDx + intOfsDx, intFirstLeftOfsDx + intOfsSx, intHeightBtn, intHeightBtn, -1, CODCOLOR.BLACK, -1, "", 4)
        Next

        fMain.SuspendLayout()
        ' Adds indices 0 to 7: buttons, pictures, ESC and OK.
        For idx = CTL.BTN0 To CTL.BTNOK
            fMain.Controls.Add(gCtl.Ctl(idx).ctl)
            gCtl.Ctl(idx).ctl.Visible = True
        Next
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = False

        fMain.Controls.Add(gCtl.Ctl(CTL.LBLTITLE).ctl)
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True

        ' The first two buttons follow the live connection state. When gCowo does not exist yet,
        ' they keep whatever state app_InitCtls gave them until CONNECT_TRY or CONNECT_RESULT sets
        ' it.
        If gCowo IsNot Nothing Then
            If Not gCowo.IsConnected Then
                gCtl.Ctl(0).ctl.Enabled = False
                gCtl.Ctl(1).ctl.Enabled = False
            Else
                gCtl.Ctl(0).ctl.Enabled = True
                gCtl.Ctl(1).ctl.Enabled = True
            End If
        End If

        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Builds the screen listing tasks to choose from. lstM is created and added before layout is
    ''' suspended. OK and ESC stay disabled until SELECTTASK_RESULT has loaded rows and decides
    ''' whether OK may be pressed.
    ''' </summary>
    Private Function CtlSetupSelectAvailableTask() As Integer
        Dim idx As Integer

        app_InitCtls(CTL.last - 1)
        idx = CTL.LBLTITLE
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Select_Available_AC_Job_Cards)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 0 + 25 + 10, -1, 25, BTNHORMAP.LAST, CODCOLOR.BLUE, -1, "", 4)

        idx = CTL.BTNOK
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", 4)

        idx = CTL.BTNESC
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", 4)

        MakeListBox(LISTBOX_MODE.SELECT_TASK)
        fMain.Controls.Add(lstM)

        fMain.SuspendLayout()

        fMain.Controls.Add(gCtl.Ctl(CTL.LBLTITLE).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNESC).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNOK).ctl)
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False

        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Same layout as the task-selection screen, but for open job cards. CREATETASK_RESULT enables
    ''' the buttons once the list is loaded.
    ''' </summary>
    Private Function CtlSetupCreateNewTask() As Integer
        Dim idx As Integer

        app_InitCtls(CTL.last - 1)
        idx = CTL.LBLTITLE
        gCtl.Ctl(idx).Text = lng_Gets(IDS.List_of_Available_Job_Cards)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 0 + 25 + 10, -1, 25, BTNHORMAP.LAST, CODCOLOR.BLUE, -1, "", 4)

        idx = CTL.BTNOK
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", 4)

        idx = CTL.BTNESC
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", 4)

        MakeListBox(LISTBOX_MODE.CREATE_TASK)
        fMain.Controls.Add(lstM)

        fMain.SuspendLayout()

        fMain.Controls.Add(gCtl.Ctl(CTL.LBLTITLE).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNESC).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNOK).ctl)
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False

        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Builds the procedure choice screen: five buttons in one row, with a small picture next to
    ''' each. The button width is (185 - 50) \ 5 = 27.
    ''' </summary>
    Private Function CtlSetupSelectProcedure() As Integer
        Dim idx As Integer
        Const intLeftTab As Integer = 50
        Const intWidthTab As Integer = 185
        Dim intWidthBtn As Integer = (intWidthTab - intLeftTab) \ 5
        Const intHeightBtn As Integer = 25
        Const intHeightBtnDx As Integer = 120
        Dim intFirstLeftOfsDx As Integer = 10
        Dim intWidthBtnDx As Integer = intHeightBtnDx
        Dim intLeftOfsDx As Integer = 0

        app_InitCtls(CTL_SELECT.last - 1)
        intNumVoci = 5 - 1
        intWidthBtnDx = 120
        intLeftOfsDx = 0
        intFirstLeftOfsDx = 10
        intWidthBtnDx = intHeightBtnDx
        intLeftOfsDx = 0

        ' intNumVoci is 4, so the width becomes 240 and the picture offset 20. The inner test
        ' fails, so the first offset stays 10.
        If intNumVoci < 5 Then
            intWidthBtnDx = 240
            intLeftOfsDx = 20
            If intNumVoci < 3 Then
                intFirstLeftOfsDx = 50
            End If
        End If

        idx = 0
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Automatica)
        idx += 1
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Carica)
        idx += 1
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Recupero)
        idx += 1
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Vuoto)
        idx += 1
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Flushing)

        idx = CTL_SELECT.LBLTITLE
        gCtl.Ctl(idx).Text = CStr(lng_Gets(IDS.Select_Procedure_to_Run))

        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 0 + 25 + 10, -1, 25, BTNHORMAP.LAST, CODCOLOR.BLUE, -1, "", 4)

        idx = CTL_SELECT.BTNOK
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", 4)

        idx = CTL_SELECT.BTNESC
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", 4)

        ' idx \ 5 is 0 for indices 0 to 4, so all buttons share one row. For idx = 4 the second
        ' coordinate is 10 + 50 + 4 * 27 = 168. Each picture goes to idx + 5 and uses the mini
        ' picture type at 25 by 25.
        For idx = CTL_SELECT.BTN0 To intNumVoci
            Dim intOfsDx As Integer = 30 + (intHeightBtnDx + 30) * (idx \ 5)
            Dim intOfsSx As Integer = intLeftTab + (idx Mod 5) * intWidthBtn
            app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNV, 30 + intOfsDx, intFirstLeftOfsDx + intOfsSx, intWidthBtnDx, intHeightBtn, -1, CODCOLOR.BLACK, -1, "", 4)

            intOfsDx = 5 + (intHeightBtnDx + 30) * (idx \ 5)
            app_LayoutAndSetCtl(idx + 5, CTLLAYOUTTYPE.BTNVPICMINI, intLeftOfsDx + intOfsDx, intFirstLeftOfsDx + intOfsSx, 25, 25, -1, CODCOLOR.BLACK, -1, "", 4)
        Next

        fMain.SuspendLayout()

        ' Logo
        Dim PictureBox1 As New PictureBox
        ' A new logo picture box, 24 pixels square and stretched to fit, is created and added each
        ' time this screen is built.
        PictureBox1.Width = 24
        PictureBox1.Height = 24
        PictureBox1.Image = ce_GetBitmapFromFile(App.strPath + "logoIXTEVIO.bmp")
        PictureBox1.Left = 30
        PictureBox1.Top = 10
        PictureBox1.SizeMode = PictureBoxSizeMode.StretchImage
        PictureBox1.Visible = True
        fMain.Controls.Add(PictureBox1)

        ' Adds indices 0 to 12 (buttons, pictures, ESC, OK and title), then hides OK because
        ' procedures start directly from their buttons.
        For idx = CTL_SELECT.BTN0 To CTL_SELECT.LBLTITLE
            fMain.Controls.Add(gCtl.Ctl(idx).ctl)
            gCtl.Ctl(idx).ctl.Visible = True
        Next
        gCtl.Ctl(CTL_SELECT.BTNOK).ctl.Visible = False

        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Builds the screen for choosing among several tecdoc entries. It uses lstMTecDocs instead of
    ''' lstM, and leaves OK and ESC disabled like the other list screens.
    ''' </summary>
    Private Function CtlSetupSelectProcedure_MoreTecDoc() As Integer
        Dim idx As Integer

        app_InitCtls(CTL.last - 1)
        idx = CTL.LBLTITLE
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Select_one_of_this_TecDoc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.TITLE, 10, 0 + 25 + 10, -1, 25, BTNHORMAP.LAST, CODCOLOR.BLUE, -1, "", 4)

        idx = CTL.BTNOK
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Ok)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.OK, CODCOLOR.BLACK, -1, "", 4)

        idx = CTL.BTNESC
        gCtl.Ctl(idx).Text = lng_Gets(IDS.Esc)
        app_LayoutAndSetCtl(idx, CTLLAYOUTTYPE.BTNH, -1, -1, -1, -1, BTNHORMAP.ESC, CODCOLOR.BLACK, -1, "", 4)

        MakeListBox(LISTBOX_MODE.TECDOCTYPE)
        fMain.Controls.Add(lstMTecDocs)

        fMain.SuspendLayout()

        fMain.Controls.Add(gCtl.Ctl(CTL.LBLTITLE).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNESC).ctl)
        fMain.Controls.Add(gCtl.Ctl(CTL.BTNOK).ctl)
        gCtl.Ctl(CTL.LBLTITLE).ctl.Visible = True
        gCtl.Ctl(CTL.BTNESC).ctl.Visible = True
        gCtl.Ctl(CTL.BTNOK).ctl.Visible = True

        gCtl.Ctl(CTL.BTNESC).ctl.Enabled = False
        gCtl.Ctl(CTL.BTNOK).ctl.Enabled = False

        fMain.ResumeLayout(False)
    End Function

    ''' <summary>
    ''' Questo è un automa di transizione
    ''' </summary>
    ''' <param name="intMode">0=partenza 1=errore init 2=ini</param>
    ''' <remarks></remarks>
    Public Sub uCoWo_Automa(Optional ByVal intMode As AUTOMA = AUTOMA.none, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)
        ' Remembers the last state logged so the debug line is written only on a change. The done
        ' state resets it to -2 so the first state of the next session is always logged.
        Static int_Sts As Integer = -2      'Stato precedente
        Dim intKeyPC As Integer = -1        '=-1 nessun tasto premuto
        Dim intPage As PAG = PAG.init
        Dim intIoMessage As IOMSG = -1
        Dim intIoOption As Integer = -1
        ' This local, not the module field of the same name, controls the loop below. It is reset
        ' at the start of every pass.
        Dim blnRunProcedure As Boolean

        '--- init
        If intMode = AUTOMA.INIT Then
            intSts = STS.init
        End If
        If intMode = AUTOMA.GOTOSTS Then
            intSts = intParam
        End If
        If intMode = AUTOMA.KEYPC Then intKeyPC = intParam
        If intMode = AUTOMA.IOMESSAGE Then
            ' In these states the module is not waiting on IO, so the message is traced and the
            ' call returns without running any state.
            If (intSts = uCoWo.STS.init) Or _
                (intSts = uCoWo.STS.done) Or _
                (intSts = uCoWo.STS.CONNECT_RESULT) Or _
                (intSts = uCoWo.STS.SELECTPROCEDURE_INIT) Or _
                (intSts = uCoWo.STS.SELECTPROCEDURE_RESULT) Or _
                (intSts = uCoWo.STS.SELECTPROCEDURE_USERINPUT) Or _
                (intSts = uCoWo.STS.SELECTPROCEDURE_COMPLETED_DONE) Or _
                (intSts = uCoWo.STS.CREATETASK_INIT) Then
                System.Diagnostics.Trace.WriteLine("#uCowo IO canc")
                Exit Sub
            End If
            intIoMessage = CType(intParam, IOMSG)
            intIoOption = intOption
        End If

        'flag impostato nella funzione showSettingDatiGenerali (modApp.vb)
        If gblnCoWoIntroProc Then
            gblnCoWoIntroProc = False
            blnRunProcedure = True
        End If

        ' While this flag is set, every call restarts at SELECTPROCEDURE_INIT, whatever the mode
        ' asked for. Procedure buttons set it before switching page, so coming back from a
        ' procedure page rebuilds the procedure screen. SELECTPROCEDURE_LAYOUT and the completion
        ' paths clear it.
        If gblnCoWoProcedurePDF Then
            blnRunProcedure = True
            intSts = STS.SELECTPROCEDURE_INIT
        End If

        Do
            ' Each pass starts with blnRunProcedure false, so a state that does not set it ends
            ' the call. DoEvents lets pending window messages run between chained steps.
            blnRunProcedure = False
            Application.DoEvents()

            If intSts <> int_Sts Then int_Sts = intSts : io_DebugString("   #uCoWo: " & intSts.ToString)
            Select Case intSts
                ' Clears the screen, reloads settings, resets both retry flags and the tecdoc
                ' flag, and creates a fresh vehicle record and report. ggarageData is created only
                ' when missing, so workshop data survives between sessions.
                Case STS.init
                    app_TogliControlli(fMain)
                    app_LoadCoWoSettings()

                    blnRunProcedure = True
                    intSts = STS.LAYOUT
                    blnRetryConcludeTask = False
                    blnRetrySendReport = False
                    gblnMoreTecDocType = False

                    ' Coming back with a database flag still set skips the menu and reconnection,
                    ' and returns straight to procedure selection.
                    If gblnCoWoProcedureDb Or gblnCoWoAnalisiDb Then
                        intSts = STS.SELECTPROCEDURE_INIT
                    End If

                    gvehicleData = New CoWoReport.Vehicle()
                    If ggarageData Is Nothing Then
                        ggarageData = New CoWoWorkshop
                    End If
                    report = New CoWoReport()
                    report.header = New CoWoReport.ReportHeader()

                ' Three cases. Never connected and no failed try yet: show a wait box and connect.
                ' Already connected: go to CONNECT_RESULT with intResult 0 so workshop data is
                ' fetched again. Otherwise, after a failed try: wait for a key with the buttons as
                ' CtlSetup left them.
                Case STS.LAYOUT
                    CtlSetup()
                    blnRunProcedure = True
                    gblnOnChangePag = False
                    If (Not gCowoConnected) And (Not blnTentativo) Then
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))
                        intSts = STS.CONNECT_TRY
                    ElseIf gCowo.IsConnected Then
                        intResult = 0
                        intSts = STS.CONNECT_RESULT
                    Else
                        intSts = STS.USERINPUT_MAIN
                    End If

                ' The server object is built once from gstrCoWoConfig entries 0, 2 and 3 plus the
                ' parsed port, and then reused. Task types are registered only if the server
                ' reports none. Every branch leaves intSts at CONNECT_RESULT and an intResult for
                ' it.
                Case STS.CONNECT_TRY
                    blnRunProcedure = False
                    intSts = STS.CONNECT_RESULT

                    'Server credentials
                    Dim port As Integer = 0
                    ' A missing or non-numeric port entry is swallowed here, and the port stays 0.
                    Try
                        port = CInt(gstrCoWoConfig(1))
                    Catch ex As Exception
                    End Try
                    If gCowo Is Nothing Then
                        gCowo = New CoWoServer("https", gstrCoWoConfig(0), port, gstrCoWoConfig(2), gstrCoWoConfig(3))
                    End If

                    If gCowo Is Nothing Then
                        'errore server non configurato
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Check_Connection), 2500)
                        blnRunProcedure = True
                        intSts = STS.done
                        intPage = CType(app_GotoPag(PAG.STBY), PAG)

                    ElseIf gCowo IsNot Nothing Then
                        ' registra app corrente su server
                        If gCowo.IsRegistered = False Then
                            ' On failure the message is kept for CONNECT_RESULT to show, and the
                            ' two task buttons are disabled at once.
                            Dim bRet As Boolean = gCowo.RegisterTaskTypes
                            ' gCowo blocca chiamata in corso se app gia' registrata per quel veicolo
                            If bRet = False Then
                                'active per disabledtask
                                ' errore registrazione task type/server
                                msgError = gCowo.GetErrorMessage
                                gCtl.Ctl(0).ctl.Enabled = False
                                gCtl.Ctl(1).ctl.Enabled = False

                                intSts = STS.CONNECT_RESULT
                                intResult = 1
                                blnRunProcedure = True
                            Else
                                'active per enabledtask
                                ' connected & registered
                                intResult = 0
                                blnRunProcedure = True
                            End If
                        Else
                            ' gia' registrata
                            'active per enabledtask
                            intSts = STS.CONNECT_RESULT
                            intResult = 0
                            blnRunProcedure = True
                        End If
                    End If

                Case STS.CONNECT_RESULT
                    app_MsgBox(False)
                    ' On success the menu buttons are enabled and workshop data is fetched. The
                    ' workshop fields are copied one by one into the existing ggarageData, so
                    ' other code holding that object sees the update. A missing workshop ends on
                    ' the COWO page.
                    If intResult = 0 Then
                        blnRunProcedure = True
                        gCowoConnected = True
                        gCtl.Ctl(0).ctl.Enabled = True
                        gCtl.Ctl(1).ctl.Enabled = True
                        intSts = STS.USERINPUT_MAIN
                        'market
                        workshop = gCowo.GetWorkshopData

                        If workshop Is Nothing Then
                            ' errore: workshop non trovato.
                            msgError = gCowo.GetErrorMessage
                            app_MsgBox(True, MSGBOXTYP.ALARM, gCowo.GetErrorMessage, 2500)
                            blnCreateTask = False
                            blnSelectTask = False
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Error_Get_Workshop_Data), 2500)
                            blnRunProcedure = True
                            intSts = STS.done
                            intPage = CType(app_GotoPag(PAG.COWO), PAG)
                        Else
                            ' storing workshop
                            ggarageData.company = workshop.company
                            ggarageData.address = workshop.address
                            ggarageData.postalCode = workshop.postalCode
                            ggarageData.city = workshop.city
                            ggarageData.state = workshop.state
                            ggarageData.phone = workshop.phone
                            ggarageData.phoneMobile = workshop.phoneMobile
                            ggarageData.fax = workshop.fax
                            ggarageData.email = workshop.email

                        End If
                        'end market
                    Else
                        ' notifica utente errore e passa in run mode
                        If msgError Is Nothing Then msgError = "uCoWoAutoma - CONNECT_RESULT - No msgError?"
                        ' Shows the stored server message, or a fixed text if none was stored.
                        ' blnTentativo is set so the next LAYOUT waits for the user instead of
                        ' reconnecting.
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_connessione), 3500, True, msgError)
                        blnTentativo = True
                        gCowoConnected = False
                        blnRunProcedure = True
                        intSts = STS.done
                        intPage = CType(app_GotoPag(PAG.COWO), PAG)
                    End If

                ' No server call happens here. intResult is forced to 0, so DISCONNECT_RESULT
                ' takes its success branch: it clears blnTentativo and goes to the standby page.
                Case STS.DISCONNECT_TRY
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))
                    Application.DoEvents()
                    intResult = 0
                    blnRunProcedure = True
                    intSts = STS.DISCONNECT_RESULT

                Case STS.DISCONNECT_RESULT
                    app_MsgBox(False)
                    If intResult = 0 Then
                        blnTentativo = False
                        blnRunProcedure = True
                        intSts = STS.done
                        intPage = CType(app_GotoPag(PAG.STBY), PAG)

                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore_connessione), 3500, True, msgError)
                        blnTentativo = True
                        blnRunProcedure = True
                        intSts = STS.done
                        intPage = CType(app_GotoPag(PAG.COWO), PAG)
                    End If

                ' Key codes are button indices. Keys 0 and 1 act only while their buttons are
                ' enabled, which CONNECT_RESULT ties to a working connection. Key 2 opens the
                ' config page and key 6 is ESC. Any other code leaves the state unchanged.
                Case STS.USERINPUT_MAIN
                    If intKeyPC > -1 Then
                        Select Case intKeyPC
                            Case 0 'btnSelectTask
                                If gCtl.Ctl(0).ctl.Enabled Then
                                    blnRunProcedure = True
                                    intSts = STS.SELECTTASK_INIT
                                    blnSelectTask = True
                                End If
                            Case 1 'btnCreateTask
                                If gCtl.Ctl(1).ctl.Enabled Then
                                    blnRunProcedure = True
                                    intSts = STS.CREATETASK_INIT
                                    blnCreateTask = True
                                End If
                            Case 2 'btnStatus->tastoSimbolo
                                blnTentativo = False
                                blnRunProcedure = True
                                intSts = STS.done
                                intPage = CType(app_GotoPag(PAG.COWO_CFG), PAG)
                            ' Leaving clears the path flags and the procedure database flag. It
                            ' goes through the disconnect states only when a connection was made.
                            Case 6 'btnExit
                                blnSelectTask = False
                                blnCreateTask = False
                                blnRunProcedure = True
                                gblnCoWoProcedureDb = False
                                If gCowoConnected Then
                                    intSts = STS.DISCONNECT_TRY

                                Else
                                    intSts = STS.done
                                    intPage = CType(app_GotoPag(PAG.STBY), PAG)
                                End If

                        End Select
                    End If

                ' The wait box is shown before the blocking fetch. The result is handled on the
                ' next pass, which closes the box.
                Case STS.SELECTTASK_INIT
                    app_TogliControlli(fMain)
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))
                    CtlSetupSelectAvailableTask()
                    intResult = CoWo_GetACServicesAvailable()
                    blnRunProcedure = True
                    intSts = STS.SELECTTASK_RESULT

                Case STS.SELECTTASK_RESULT
                    app_MsgBox(False)
                    If intResult = 0 Then
                        blnRunProcedure = True
                        gCtl.Ctl(6).ctl.Enabled = True
                        ' OK is enabled only when row 0 is not the -1 placeholder used for an
                        ' empty list. Row 0 is then selected and scrolled into view.
                        gCtl.Ctl(7).ctl.Enabled = CBool(IIf(aulstMdata(0).intdat <> -1, True, False))

                        lstM.ItemsClear()
                        lstM.ItemsAdd(aulstMdata)
                        lstM.Visible = True
                        lstM.SelectedIndex = 0
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        intSts = STS.SELECTTASK_USERINPUT
                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore), 3500, True, msgError)
                        blnRunProcedure = True
                        intSts = STS.done
                        intPage = CType(app_GotoPag(PAG.COWO), PAG)

                    End If

                Case STS.SELECTTASK_USERINPUT
                    If intKeyPC > -1 Then
                        Select Case intKeyPC
                            Case 7
                                ' OK does nothing until a list has been loaded. A placeholder row,
                                ' with intdat -1, is ignored as well.
                                If audtCoWotask Is Nothing Then
                                    Exit Select
                                End If
                                If aulstMdata(0).intdat <> -1 Then

                                    gCoWoSelectedTask = selectTasks(lstM.SelectedIndex)

                                    strTaskSelected = audtCoWotask(lstM.SelectedIndex).strTarga

                                    gvehicleData.name = audtCoWotask(lstM.SelectedIndex).strNome
                                    gvehicleData.surname = audtCoWotask(lstM.SelectedIndex).strCognome
                                    gvehicleData.make = audtCoWotask(lstM.SelectedIndex).strMarca
                                    gvehicleData.model = audtCoWotask(lstM.SelectedIndex).strModello
                                    gvehicleData.plate = audtCoWotask(lstM.SelectedIndex).strTarga
                                    ' CInt parses the mileage text, so the text must be a whole
                                    ' number. Only the vehicle id depends on the task actually
                                    ' having a vehicle object.
                                    gvehicleData.km = CInt(audtCoWotask(lstM.SelectedIndex).strMileage)
                                    gvehicleData.vin = audtCoWotask(lstM.SelectedIndex).strVin
                                    If selectTasks(lstM.SelectedIndex).vehicle IsNot Nothing Then gvehicleData.id = selectTasks(lstM.SelectedIndex).vehicle.id
                                    ' Results dispatch as follows. Success goes on to procedure
                                    ' selection. A Yes to the retry question reloads the task
                                    ' list, and a No goes to the COWO page. Both start errors show
                                    ' msgError and stay in this state, so the user can press OK
                                    ' again.
                                    intResult = CoWo_StartSelectACTask()
                                    Select Case intResult
                                        Case STARTACTASK_RETURNS.ZERO
                                            blnRunProcedure = True
                                            intSts = STS.SELECTPROCEDURE_INIT
                                        Case STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_YES
                                            blnRunProcedure = True
                                            intSts = STS.SELECTTASK_INIT
                                        Case STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_NO
                                            blnRunProcedure = True
                                            intSts = STS.done
                                            intPage = CType(app_GotoPag(PAG.COWO), PAG)
                                        Case STARTACTASK_RETURNS.ERR_START_TASK
                                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore), 3500, True, msgError)
                                        Case STARTACTASK_RETURNS.ERR_ADD_NEW_ACTASK
                                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore), 3500, True, msgError)
                                    End Select
                                End If

                            Case 6 'btnExit
                                blnSelectTask = False
                                blnCreateTask = False
                                blnRunProcedure = True
                                intSts = STS.done
                                intPage = CType(app_GotoPag(PAG.COWO), PAG)

                        End Select
                    End If

                ' Same wait-box-then-fetch sequence as SELECTTASK_INIT, but it loads open job
                ' cards.
                Case STS.CREATETASK_INIT
                    app_TogliControlli(fMain)
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Wait))
                    CtlSetupCreateNewTask()
                    intResult = CoWo_GetAllJobCards()
                    blnRunProcedure = True
                    intSts = STS.CREATETASK_RESULT

                Case STS.CREATETASK_RESULT
                    app_MsgBox(False)
                    If intResult = 0 Then
                        blnRunProcedure = True
                        gCtl.Ctl(6).ctl.Enabled = True
                        ' With no job cards, row 0 (the one element CoWo_GetAllJobCards leaves)
                        ' becomes a placeholder with intdat -1. OK stays disabled and key 7 is
                        ' ignored.
                        If audtCoWoJobCard.Count > 0 Then
                            gCtl.Ctl(7).ctl.Enabled = True
                        Else
                            gCtl.Ctl(7).ctl.Enabled = False
                            If aulstMdata IsNot Nothing Then
                                aulstMdata(0).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                                aulstMdata(0).intdat = -1
                                aulstMdata(0).des = "Empty task list"
                            End If
                        End If

                        lstM.ItemsClear()
                        lstM.ItemsAdd(aulstMdata)
                        lstM.Visible = True
                        lstM.SelectedIndex = 0
                        lstM.ItemVisible(lstM.SelectedIndex)
                        lstM.Focus()

                        intSts = STS.CREATETASK_USERINPUT
                    Else
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore), 3500, True, msgError)
                        blnRunProcedure = True
                        intSts = STS.done
                        intPage = CType(app_GotoPag(PAG.COWO), PAG)
                    End If

                ' The create path handles more outcomes than the select path. Failure to create
                ' the task with a Yes answer leaves the state unchanged, so the user can press OK
                ' again. A core-task failure with a Yes answer opens the config page instead of
                ' reloading the list.
                Case STS.CREATETASK_USERINPUT
                    If intKeyPC > -1 Then
                        Select Case intKeyPC
                            Case 7
                                If aulstMdata(0).intdat <> -1 Then
                                    strJobCardSelected = audtCoWoJobCard(lstM.SelectedIndex).strTarga

                                    gvehicleData.name = audtCoWoJobCard(lstM.SelectedIndex).strNome
                                    gvehicleData.surname = audtCoWoJobCard(lstM.SelectedIndex).strCognome
                                    gvehicleData.make = audtCoWoJobCard(lstM.SelectedIndex).strMarca
                                    gvehicleData.model = audtCoWoJobCard(lstM.SelectedIndex).strModello
                                    gvehicleData.plate = audtCoWoJobCard(lstM.SelectedIndex).strTarga
                                    gvehicleData.km = CInt(audtCoWoJobCard(lstM.SelectedIndex).strMileage)
                                    gvehicleData.vin = audtCoWoJobCard(lstM.SelectedIndex).strVin
                                    ' Unlike the select path, the vehicle id comes from the row
                                    ' data, which CoWo_GetAllJobCards filled only when the job
                                    ' card had a vehicle.
                                    gvehicleData.id = audtCoWoJobCard(lstM.SelectedIndex).strVehicleId

                                    ' gCoWoSelectedTask is set to startedTask only when the task
                                    ' was both created and started.
                                    intResult = CoWo_StartNewACTask()
                                    Select Case intResult
                                        Case STARTACTASK_RETURNS.ZERO
                                            blnRunProcedure = True
                                            gCoWoSelectedTask = startedTask
                                            intSts = STS.SELECTPROCEDURE_INIT
                                        Case STARTACTASK_RETURNS.ERR_START_TASK
                                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore), 3500, True, msgError)

                                        Case STARTACTASK_RETURNS.ERR_ADD_NEW_ACTASK
                                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore), 3500, True, msgError)

                                        Case STARTACTASK_RETURNS.ERR_CREATION_NEW_TASK_YES

                                        Case STARTACTASK_RETURNS.ERR_CREATION_NEW_TASK_NO
                                            blnRunProcedure = True
                                            intSts = STS.done
                                            intPage = CType(app_GotoPag(PAG.COWO), PAG)

                                        Case STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_YES
                                            blnRunProcedure = True
                                            intSts = STS.done
                                            intPage = CType(app_GotoPag(PAG.COWO_CFG), PAG)

                                        Case STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_NO
                                            blnRunProcedure = True
                                            intSts = STS.done
                                            intPage = CType(app_GotoPag(PAG.COWO), PAG)

                                    End Select
                                End If
                            Case 6 'btnExit
                                blnSelectTask = False
                                blnCreateTask = False
                                blnRunProcedure = True
                                intSts = STS.done
                                intPage = CType(app_GotoPag(PAG.COWO), PAG)
                        End Select
                    End If


                ' ////////  STATO: SELECT PROCEDURE
                Case STS.SELECTPROCEDURE_INIT
                    ' Clears controls and the intro flag, then lays out on the next pass.
                    ' Separating the two steps lets a GOTOSTS or flag-driven entry start here.
                    app_TogliControlli(fMain)
                    gblnCoWoIntroProc = False
                    blnRunProcedure = True
                    intSts = STS.SELECTPROCEDURE_LAYOUT

                ' CheckTecDocType runs after the list screen has been replaced, but it still reads
                ' lstM.SelectedIndex from the chosen row. Its YES (0) or NO (1) becomes intResult.
                Case STS.SELECTPROCEDURE_LAYOUT
                    CtlSetupSelectProcedure()
                    gblnOnChangePag = False
                    intResult = CInt(CheckTecDocType())

                    ' cerca procedure compatibili
                    blnRunProcedure = True
                    intSts = STS.SELECTPROCEDURE_RESULT

                    ' On a return from a procedure, one of these flags is still set. The flag is
                    ' cleared and RESULT is skipped, so the database flags that RESULT sets are
                    ' not applied twice.
                    If gblnCoWoProcedureDb Then
                        gblnCoWoProcedureDb = False
                        intSts = STS.SELECTPROCEDURE_USERINPUT
                    ElseIf gblnCoWoProcedurePDF Then
                        gblnCoWoProcedurePDF = False
                        intSts = STS.SELECTPROCEDURE_USERINPUT
                    End If

                    If gblnCoWoAnalisiDb Then
                        gblnCoWoAnalisiDb = False
                        intSts = STS.SELECTPROCEDURE_USERINPUT
                    End If

                    io_DebugString("gblnCoWoProcedure: " & gblnCoWoProcedureDb.ToString(), False)

                ' Case 0 means the vehicle has a tecdoc key and selects the database procedure.
                ' Case 1 means none, and selects the analysis database.
                Case STS.SELECTPROCEDURE_RESULT
                    io_DebugString("gblnCoWoProcedure: " & gblnCoWoProcedureDb.ToString(), False)
                    Select Case intResult
                        Case 0
                            ' Database Raffredamento
                            gblnCoWoProcedureDb = True

                            ' Per gestire piu' TecDocType
                            Dim c As Integer
                            ' Counts the tecdoc keys stored for the chosen row. With three keys c
                            ' is 3, so gblnMoreTecDocType is set and gQuantiTecDoc is 2. With one
                            ' key (or the single "" entry) gQuantiTecDoc is 0.
                            c = 0
                            For Each str As String In tecDocTypes(lstM.SelectedIndex)
                                c += 1
                            Next
                            If c > 1 Then
                                gblnMoreTecDocType = True
                                gQuantiTecDoc = c - 1
                            Else
                                gQuantiTecDoc = 0
                            End If

                        Case 1
                            ' Database Analisi refrigerante
                            gblnCoWoAnalisiDb = True
                    End Select

                    blnRunProcedure = True
                    intSts = STS.SELECTPROCEDURE_USERINPUT

                ' The completed and canceled flags are checked before keys, and canceled wins if
                ' both are set because it is assigned last.
                Case STS.SELECTPROCEDURE_USERINPUT
                    If gblnCoWoProcedureCompleted Then
                        blnRunProcedure = True
                        intSts = STS.SELECTPROCEDURE_COMPLETED
                    End If

                    If gblnCoWoProcedureCanceled Then
                        blnRunProcedure = True
                        intSts = STS.SELECTPROCEDURE_CANCELED
                    End If
                    ' Each of keys 0 to 4 records the server task type for the chosen procedure
                    ' and sets the PDF flag so the next entry returns here. It then ends on the
                    ' matching procedure page. A disabled button is ignored.
                    If intKeyPC > -1 Then
                        Select Case intKeyPC
                            Case 0 'btnSelPro1
                                If gCtl.Ctl(0).ctl.Enabled Then
                                    gblnCoWoProcedurePDF = True
                                    gAcTaskType = gCowo.TaskTypeAutomatic
                                    blnRunProcedure = True
                                    intSts = STS.done
                                    intPage = CType(app_GotoPag(PAG.AUTOMATICA), PAG)
                                End If
                            Case 1 'btnSelPro2
                                If gCtl.Ctl(1).ctl.Enabled Then
                                    gblnCoWoProcedurePDF = True
                                    gAcTaskType = gCowo.TaskTypeCharge
                                    blnRunProcedure = True
                                    intSts = STS.done
                                    intPage = CType(app_GotoPag(PAG.CARICA), PAG)
                                End If
                            Case 2 'btnSelPro3
                                If gCtl.Ctl(2).ctl.Enabled Then
                                    gblnCoWoProcedurePDF = True
                                    gAcTaskType = gCowo.TaskTypeRecovery
                                    blnRunProcedure = True
                                    intSts = STS.done
                                    intPage = CType(app_GotoPag(PAG.RECUPERO), PAG)
                                End If
                            Case 3 'btnSelPro4
                                If gCtl.Ctl(3).ctl.Enabled Then
                                    gblnCoWoProcedurePDF = True
                                    gAcTaskType = gCowo.TaskTypeVacuum
                                    blnRunProcedure = True
                                    intSts = STS.done
                                    intPage = CType(app_GotoPag(PAG.VUOTO), PAG)
                                End If
                            Case 4 'btnSelPro5
                                If gCtl.Ctl(4).ctl.Enabled Then
                                    gblnCoWoProcedurePDF = True
                                    gAcTaskType = gCowo.TaskTypeFlush
                                    blnRunProcedure = True
                                    intSts = STS.done
                                    intPage = CType(app_GotoPag(PAG.FLUSHING), PAG)
                                End If
                            ' ESC only raises the canceled flag and keeps the loop running. The
                            ' next pass sees the flag at the canceled check and moves to
                            ' SELECTPROCEDURE_CANCELED.
                            Case 10
                                gblnCoWoProcedureCanceled = True

                                blnRunProcedure = True

                                gblnCoWoProcedureDb = False
                                gblnCoWoAnalisiDb = False
                        End Select
                    End If

                ' Runs the completion only while the flag is set, then clears the flag.
                ' SELECTPROCEDURE_COMPLETED_DONE on the next pass acts on the result.
                Case STS.SELECTPROCEDURE_COMPLETED
                    If gblnCoWoProcedureCompleted Then
                        intResult = Cowo_ProcedureCompleted(True)
                        intSts = STS.SELECTPROCEDURE_COMPLETED_DONE
                        blnRunProcedure = True
                        gblnCoWoProcedureCompleted = False
                    End If

                ' Outcomes that end the session clear the path flags and go to standby, or to the
                ' COWO page on errors. Success also drops the tecdoc data so the next vehicle
                ' rebuilds it.
                Case STS.SELECTPROCEDURE_COMPLETED_DONE
                    Select Case intResult
                        Case PROCEDURECOMPLETED_RETURNS.ZERO
                            blnCreateTask = False
                            blnSelectTask = False
                            gblnCoWoProcedureCompleted = False
                            gblnCoWoProcedurePDF = False
                            glstMoreTecDocTypeData = Nothing
                            blnRunProcedure = True
                            intSts = STS.done
                            intPage = CType(app_GotoPag(PAG.STBY), PAG)

                        Case PROCEDURECOMPLETED_RETURNS.NOT_SEND
                            blnCreateTask = False
                            blnSelectTask = False
                            gblnCoWoProcedurePDF = False
                            blnRunProcedure = True
                            intSts = STS.done
                            intPage = CType(app_GotoPag(PAG.STBY), PAG)

                        Case PROCEDURECOMPLETED_RETURNS.ERR_PDF_CREATION
                            blnCreateTask = False
                            blnSelectTask = False
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Error_PDF_Creation), 2500)
                            blnRunProcedure = True
                            intSts = STS.done
                            intPage = CType(app_GotoPag(PAG.COWO), PAG)

                        Case PROCEDURECOMPLETED_RETURNS.ERR_GET_WORKSHOP
                            blnCreateTask = False
                            blnSelectTask = False
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Error_Get_Workshop_Data), 2500)
                            blnRunProcedure = True
                            intSts = STS.done
                            intPage = CType(app_GotoPag(PAG.COWO), PAG)

                        Case PROCEDURECOMPLETED_RETURNS.ERR_SEND_REPORT_NO
                            blnCreateTask = False
                            blnSelectTask = False
                            gblnCoWoProcedurePDF = False
                            blnRunProcedure = True
                            intSts = STS.done
                            intPage = CType(app_GotoPag(PAG.STBY), PAG)

                        ' For a retry, the completed flag is set again and the automa returns to
                        ' SELECTPROCEDURE_COMPLETED. The next pass calls Cowo_ProcedureCompleted
                        ' again, and the retry flags it set make that call skip the steps that
                        ' already succeeded.
                        Case PROCEDURECOMPLETED_RETURNS.ERR_SEND_REPORT_YES, PROCEDURECOMPLETED_RETURNS.ERR_IMPOSSIBLE_CONCLUDE_TASK_YES
                            blnRunProcedure = True
                            intSts = STS.SELECTPROCEDURE_COMPLETED
                            gblnCoWoProcedureCompleted = True

                        Case PROCEDURECOMPLETED_RETURNS.ERR_IMPOSSIBLE_CONCLUDE_TASK_NO
                            blnCreateTask = False
                            blnSelectTask = False
                            gblnCoWoProcedurePDF = False
                            blnRunProcedure = True
                            intSts = STS.done
                            intPage = CType(app_GotoPag(PAG.STBY), PAG)
                    End Select

                Case STS.SELECTPROCEDURE_COMPLETED_USERINPUT

                ' Cancels the task on the server first. On the create path the newly created task
                ' is then deleted, and the outcome of that delete is not acted on. Only a cancel
                ' failure shows an error.
                Case STS.SELECTPROCEDURE_CANCELED
                    If gblnCoWoProcedureCanceled Then

                        gblnCoWoProcedureCanceled = False
                        gblnCoWoProcedurePDF = False
                        gblnCoWoAnalisiDb = False

                        ' cancella task su server
                        intResult = CoWo_CancelACTask()
                        If blnCreateTask Then
                            Dim rr = gCowo.DeleteTask(startedTask)
                            If rr = False Then
                            End If
                        End If
                        If intResult <> 0 Then
                            ' gestione errore
                            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Errore), 3500, True, msgError)
                        End If
                        blnCreateTask = False
                        blnSelectTask = False

                        blnRunProcedure = True
                        intSts = STS.done
                        intPage = CType(app_GotoPag(PAG.COWO), PAG)
                        glstMoreTecDocTypeData = Nothing
                    End If

                ' Closes any open message, progress or input box, sets intSts to -1 so a later
                ' call does nothing until INIT or GOTOSTS, sets the IO layer to idle, and starts
                ' the page chosen by the state that ended.
                Case STS.done
                    blnRunProcedure = False
                    If gblnMsgBoxView Then app_MsgBox(False)
                    If gblnPrgBarView Then app_ProgressBar(False)
                    If gblnInputBoxView Then app_InputBox(False)
                    intSts = CType(-1, STS)
                    int_Sts = -2
                    io_GoProcedure(IOPROC.IDLE)
                    app_StartPag(gPag, -1, intPage)

                Case CType(-1, STS)
                    System.Diagnostics.Trace.WriteLine("uCovo sts=-1")
            End Select
            ' intKeyPC is cleared after the first pass, so a key press is seen only by the state
            ' that was current when the call began.
            If Not blnRunProcedure Then Exit Do
            intKeyPC = -1
        Loop
    End Sub

    ''' <summary>
    ''' Registers task types with the server. It returns 0 on success, or 1 with the server's
    ''' message stored in msgError.
    ''' </summary>
    Private Function CoWo_RegisterServer() As Integer
        Dim b As Boolean = gCowo.RegisterTaskTypes
        If b = False Then
            msgError = gCowo.GetErrorMessage
            Return 1
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' On success the connection flag is cleared and the thread then sleeps 2.5 seconds, blocking
    ''' the UI for that time. On failure it returns 1 with the server message in msgError.
    ''' </summary>
    Private Function CoWo_UnRegisterServer() As Integer
        Dim b = gCowo.UnRegisterTaskTypes

        ' Se e' registrata errore altrimenti torna true
        If b = False Then
            msgError = gCowo.GetErrorMessage
            Return 1
        Else
            gCowoConnected = False
            ' This pause runs on the calling thread, so no window messages are processed while it
            ' lasts.
            Thread.Sleep(2500)
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Fetches the server's available tasks and builds four structures in step: selectTasks,
    ''' audtCoWotask, tecDocTypes and the rows in aulstMdata. It returns 1 with msgError when the
    ''' fetch fails. It returns 0 otherwise, including for an empty list, which yields a placeholder
    ''' row.
    ''' </summary>
    Private Function CoWo_GetACServicesAvailable() As Integer
        Application.DoEvents()

        Dim tasks As Object = gCowo.GetAvailableAcTask

        If tasks Is Nothing Then
            msgError = gCowo.GetErrorMessage
            ' Server messages starting with "Expected", in any case, are replaced by a localized
            ' hint to check the job cards.
            If msgError.StartsWith("Expected", StringComparison.OrdinalIgnoreCase) Then
                msgError = lng_Gets(IDS.Check_JobCards)
            End If
            Return 1
        End If
        ' FINISHED tasks are left out here, so list rows and task indices stay aligned.
        selectTasks = New List(Of CoWoTask)
        For Each t As CoWoTask In CType(tasks, List(Of CoWoTask))
            ' A task is kept when it is Nothing, when its job card is missing, or when the job
            ' card's state compares different from "FINISHED".
            If t Is Nothing OrElse t.jobcard Is Nothing OrElse t.jobcard.state.CompareTo("FINISHED") <> 0 Then
                selectTasks.Add(t)
            End If
        Next

        Dim index As Integer
        tecDocTypes = New List(Of String())
        audtCoWotask = New List(Of UDT_COWOTASK)
        Dim uInfo As UDT_COWOTASK
        Dim b As Boolean
        Dim v As String
        Dim ia As Integer
        Dim kList As Integer
        Dim arrStr As String()
        Dim i As Integer
        ' One row is built per kept task, in the same order as selectTasks.
        For i = 0 To selectTasks.Count() - 1
            uInfo = New UDT_COWOTASK
            If selectTasks Is Nothing Then
                app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Errore), 2500)
            End If
            If selectTasks IsNot Nothing Then

                If selectTasks.Item(i) IsNot Nothing Then

                    If selectTasks.Item(i).jobcard IsNot Nothing Then
                        uInfo.jobcard = selectTasks.Item(i).jobcard
                    End If


                    If selectTasks.Item(i).vehicle IsNot Nothing Then
                        With uInfo

                            .strVin = selectTasks.Item(i).vehicle.vin
                            ' Mileage comes from the task's job card even though this block is
                            ' gated only on the vehicle.
                            .strMileage = selectTasks.Item(i).jobcard.mileage.ToString
                            .strTarga = selectTasks.Item(i).vehicle.licensePlate
                            .strMarca = selectTasks.Item(i).vehicle.make
                            .strModello = selectTasks.Item(i).vehicle.model
                            .strModello1 = selectTasks.Item(i).vehicle.modeltype
                        End With
                    End If

                    If selectTasks.Item(i).customer IsNot Nothing Then
                        With uInfo
                            .strAzienda = selectTasks.Item(i).customer.company
                            .strNome = selectTasks.Item(i).customer.firstName
                            .strCognome = selectTasks.Item(i).customer.lastName
                            .strIndirizzo = selectTasks.Item(i).customer.address
                            .strTelefono = selectTasks.Item(i).customer.phone
                            .strCellulare = selectTasks.Item(i).customer.phoneMobile
                            .strCity = selectTasks.Item(i).customer.city
                            .strCap = selectTasks.Item(i).customer.postalCode
                            .strEmail = selectTasks.Item(i).customer.email
                        End With
                    End If
                    uInfo.strDate = ""
                    With selectTasks.Item(i)
                        'controllo anagrafica
                        b = True
                        ' b stays True only when make, model, modeltype and customer lastName are
                        ' all empty or their objects are missing. A task whose vehicle has any
                        ' make gets b False, and its date text stays "".
                        If .vehicle IsNot Nothing Then
                            If Not String.IsNullOrEmpty(.vehicle.make) Then b = False
                            If Not String.IsNullOrEmpty(.vehicle.model) Then b = False
                            If Not String.IsNullOrEmpty(.vehicle.modeltype) Then b = False
                        End If
                        If .customer IsNot Nothing Then
                            If Not String.IsNullOrEmpty(.customer.lastName) Then b = False
                        End If
                        If b Then
                            uInfo.strDate = .jobcard.created.ToString
                            If String.IsNullOrEmpty(uInfo.strDate) Then
                                uInfo.strDate = "--"
                            End If
                        End If
                    End With

                End If
            End If
            audtCoWotask.Add(uInfo)
            ' gvehicleData is overwritten for every row, so after the loop it holds the last task.
            ' The OK handler later overwrites it with the chosen task.
            gvehicleData.name = audtCoWotask(i).strNome
            gvehicleData.surname = audtCoWotask(i).strCognome
            gvehicleData.make = audtCoWotask(i).strMarca
            gvehicleData.model = audtCoWotask(i).strModello
            gvehicleData.plate = audtCoWotask(i).strTarga
            gvehicleData.km = CInt(audtCoWotask(i).strMileage)
            gvehicleData.vin = audtCoWotask(i).strVin

            ' Each row of tecDocTypes is a copy of the vehicle's tecdoc keys. When there are no
            ' keys or no vehicle, it is a one-element array holding "", which CheckTecDocType
            ' reads as no tecdoc.
            kList = 0
            If selectTasks(i) IsNot Nothing Then
                If selectTasks(i).vehicle IsNot Nothing Then
                    If selectTasks(i).vehicle.tecdocKeys Is Nothing = False AndAlso selectTasks(i).vehicle.tecdocKeys.Length > 0 Then
                        ia = selectTasks(i).vehicle.tecdocKeys.Length()
                        ReDim arrStr(ia - 1)
                        For Each v In selectTasks(i).vehicle.tecdocKeys
                            arrStr(kList) = CStr(v)
                            io_DebugString("TecDocType " + v)
                            kList += 1
                        Next
                    Else
                        ReDim arrStr(0)
                        arrStr(kList) = ""
                    End If
                Else
                    ReDim arrStr(0)
                    arrStr(kList) = ""
                End If
                tecDocTypes.Add(arrStr)
            End If

        Next
        ' ReDim (0) leaves one default element to serve as the placeholder when nothing is added.
        ' ReDim Preserve then grows the array by one element for each shown row.
        ReDim aulstMdata(0)

        If audtCoWotask Is Nothing = False And audtCoWotask.Count > 0 Then
            index = 0
            For i = 0 To audtCoWotask.Count() - 1

                ' Only rows whose job card state is not "FINISHED" are shown.
                If audtCoWotask(i).jobcard.state.CompareTo("FINISHED") <> 0 Then
                    ReDim Preserve aulstMdata(index)
                    aulstMdata(index).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                    aulstMdata(index).intdat = 0
                    aulstMdata(index).des = audtCoWotask(i).strTarga
                    ' The second description is three line feeds followed by whichever of company
                    ' and surname is present, padded with spaces. With company C and surname S, it
                    ' ends with "C, S".
                    If audtCoWotask(i).strAzienda = "" And audtCoWotask(i).strCognome = "" Then
                        aulstMdata(index).des1 = vbLf + vbLf + vbLf
                    ElseIf audtCoWotask(i).strAzienda = "" And audtCoWotask(i).strCognome <> "" Then
                        aulstMdata(index).des1 = vbLf + vbLf + vbLf + audtCoWotask(i).strCognome + "                   "
                    ElseIf audtCoWotask(i).strAzienda <> "" And audtCoWotask(i).strCognome = "" Then
                        aulstMdata(index).des1 = vbLf + vbLf + vbLf + audtCoWotask(i).strAzienda + "                   "
                    Else
                        With aulstMdata(index)
                            .des1 = vbLf + vbLf + vbLf + audtCoWotask(i).strAzienda + ", " + audtCoWotask(i).strCognome + "                   "
                        End With
                    End If

                    With aulstMdata(index)
                        ' Make, model and modeltype are joined with single spaces. The date goes
                        ' on its own line below.
                        .dat = audtCoWotask(i).strMarca + " " + audtCoWotask(i).strModello + " " + audtCoWotask(i).strModello1
                        .dat1 = vbLf + audtCoWotask(i).strDate
                    End With
                    index += 1

                End If

            Next

        Else
            ' If the task list is empty show a message
            aulstMdata(0).itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
            ' intdat -1 marks the row as a placeholder. The OK enable test and the OK handler both
            ' check this.
            aulstMdata(0).intdat = -1
            aulstMdata(0).des = "Empty task list"

        End If
        Return 0
    End Function

    ''' <summary>
    ''' Starts the selected task on the server. A Nothing result returns 1 with msgError. A state of
    ''' "ACTIVE" records the task id in the row data and keeps the task as startedTask. Any other
    ''' state asks whether to retry.
    ''' </summary>
    Private Function CoWo_StartSelectACTask() As Integer
        Dim element As CoWoTask

        ' Relies on selectTasks and the list rows sharing indices, which the FINISHED filter in
        ' CoWo_GetACServicesAvailable keeps.
        element = gCowo.TaskStart(selectTasks(lstM.SelectedIndex))
        If element Is Nothing Then
            msgError = gCowo.GetErrorMessage
            Return 1
        ElseIf element.state.CompareTo("ACTIVE") = 0 Then

            ' The id stored here is the one later used to name the report and to upload it.
            With audtCoWotask(lstM.SelectedIndex)
                .strId = element.id.ToString
            End With
            ' SELECTED TASK = STARTED TASKQ
            startedTask = element
            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Task_In_Progress), 2500)
            io_DebugString("Task in Progress")
        Else
            io_DebugString("Core task not started", False)
            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Core_task_not_started), 2500)
            'ERR_CORE_TASK_NOT_STARTED
            action = mkMessageBoxYN(MsgBoxStyle.Critical, lng_Gets(IDS.Core_Task_Error), lng_Gets(IDS.WIFI_Please_retry) + "?")
            ' A No answer returns the _NO code. Any other answer returns the _YES code, and the
            ' automa then reloads the task list.
            If action = ACTIONS.NO Then
                Return STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_NO
            End If
            Return STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_YES
        End If
        Return STARTACTASK_RETURNS.ZERO
    End Function
    ''' <summary>
    ''' Creates a task from the selected job card with the AC task type, expects state "NEW", and
    ''' stores its id in the row. It then starts the task and expects "ACTIVE". Each failure returns
    ''' its own STARTACTASK_RETURNS code, and the two wrong-state cases ask the user whether to
    ''' retry.
    ''' </summary>
    Private Function CoWo_StartNewACTask() As Integer
        'addNewAcTask crea la task e la memorizza tramite id
        startedTask = gCowo.AddNewAcTask(lstM.SelectedIndex, listJobCards(lstM.SelectedIndex), gCowo.TaskTypeAc)
        If startedTask Is Nothing Then
            msgError = gCowo.GetErrorMessage
            Return STARTACTASK_RETURNS.ERR_ADD_NEW_ACTASK
        Else
            ' Only a task whose state is exactly "NEW" is started. Any other state counts as a
            ' failed creation.
            If startedTask.state.CompareTo("NEW") = 0 Then
                io_DebugString("ID Current: " + startedTask.id.ToString(), False)
                audtCoWoJobCard(lstM.SelectedIndex).strId = startedTask.id.ToString

                ' startedTask keeps the object returned by AddNewAcTask. The one returned here is
                ' used only for its state and id.
                Dim element As CoWoTask = gCowo.TaskStart(startedTask)

                If element Is Nothing Then
                    'TaskStart Return NULL
                    msgError = gCowo.GetErrorMessage
                    Return STARTACTASK_RETURNS.ERR_START_TASK
                Else
                    io_DebugString("ID Returned: " + element.id.ToString(), False)
                    If element.state.CompareTo("ACTIVE") = 0 Then
                        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Task_In_Progress), 2500)
                        io_DebugString("Task in Progress")
                    Else
                        ' task non avviata sul server?
                        io_DebugString("Core task not started", False)
                        app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Core_task_not_started), 2500)
                        'ERR_CORE_TASK_NOT_STARTED
                        action = mkMessageBoxYN(MsgBoxStyle.Critical, lng_Gets(IDS.Core_Task_Error), lng_Gets(IDS.WIFI_Please_retry) + "?")
                        If action = ACTIONS.NO Then
                            Return STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_NO
                        End If
                        Return STARTACTASK_RETURNS.ERR_CORE_TASK_NOT_STARTED_YES
                    End If
                End If
            Else
                'NEW Task not created
                io_DebugString("New Task not created", False)
                app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.New_Task_not_created), 2500)
                'ERR_CREATION_NEW_TASK
                action = mkMessageBoxYN(MsgBoxStyle.Critical, lng_Gets(IDS.Task_Creation_Error), lng_Gets(IDS.WIFI_Please_retry) + "?")
                ' A No answer returns ERR_CREATION_NEW_TASK_NO. Any other answer returns the _YES
                ' code, which the automa treats as staying on the list.
                If action = ACTIONS.NO Then
                    Return STARTACTASK_RETURNS.ERR_CREATION_NEW_TASK_NO
                End If
                Return STARTACTASK_RETURNS.ERR_CREATION_NEW_TASK_YES
            End If
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Fetches open job cards and builds listJobCards, audtCoWoJobCard, tecDocTypes and aulstMdata.
    ''' It returns 1 with msgError when the fetch fails, and 0 otherwise, even when no job cards
    ''' exist.
    ''' </summary>
    Private Function CoWo_GetAllJobCards() As Integer
        Dim index As Integer
        Application.DoEvents()

        Dim jobCards As List(Of CoWoJobcard) = gCowo.GetAllOpenJobCards

        If jobCards Is Nothing Then
            msgError = gCowo.GetErrorMessage
            If msgError.StartsWith("Expected", StringComparison.OrdinalIgnoreCase) Then
                msgError = lng_Gets(IDS.Check_JobCards)
            End If
            Return 1
        End If
        ' Kept so CoWo_StartNewACTask and CheckTecDocType can reach the full job card by list
        ' index.
        listJobCards = jobCards
        Dim v As String
        Dim ia As Integer
        Dim kList As Integer
        Dim arrStr As String()
        Dim i As Integer
        tecDocTypes = New List(Of String())
        audtCoWoJobCard = New List(Of UDT_COWOJOBCARD)

        If listJobCards.Count > 0 Then
            For i = 0 To listJobCards.Count - 1
                Dim uInfo As UDT_COWOJOBCARD
                uInfo = New UDT_COWOJOBCARD
                If listJobCards Is Nothing Then
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Errore), 2500)
                End If

                If listJobCards Is Nothing = False Then
                    ' A job card that is Nothing adds no row, while the gvehicleData lines below
                    ' still index by the loop counter.
                    If listJobCards(i) Is Nothing = False Then
                        If listJobCards.Item(i).vehicle IsNot Nothing Then
                            uInfo.strVin = listJobCards.Item(i).vehicle.vin
                            uInfo.strMileage = listJobCards.Item(i).mileage.ToString
                            uInfo.strTarga = listJobCards.Item(i).vehicle.licensePlate
                            uInfo.strMarca = listJobCards.Item(i).vehicle.make
                            uInfo.strModello = listJobCards.Item(i).vehicle.model
                            uInfo.strModello1 = listJobCards.Item(i).vehicle.modeltype
                            uInfo.strVehicleId = listJobCards.Item(i).vehicle.id

                        End If
                        If listJobCards.Item(i).customer IsNot Nothing Then
                            uInfo.strAzienda = listJobCards.Item(i).customer.company
                            uInfo.strNome = listJobCards.Item(i).customer.firstName
                            uInfo.strCognome = listJobCards.Item(i).customer.lastName
                            uInfo.strIndirizzo = listJobCards.Item(i).customer.address
                            uInfo.strTelefono = listJobCards.Item(i).customer.phone
                            uInfo.strCellulare = listJobCards.Item(i).customer.phoneMobile
                            uInfo.strCity = listJobCards.Item(i).customer.city
                            uInfo.strCap = listJobCards.Item(i).customer.postalCode
                            uInfo.strEmail = listJobCards.Item(i).customer.email
                        End If

                        uInfo.strDate = ""
                        With listJobCards.Item(i)
                            ' Unlike the task list, the date is shown only for job cards without a
                            ' vehicle, with "EE" when the date text is empty.
                            If .vehicle Is Nothing Then
                                uInfo.strDate = .created.ToString
                                If String.IsNullOrEmpty(uInfo.strDate) Then uInfo.strDate = "EE"
                            End If
                        End With

                        audtCoWoJobCard.Add(uInfo)
                    End If
                End If
                ' As in the task list, gvehicleData ends up holding the last job card until the
                ' user confirms a choice.
                gvehicleData.name = audtCoWoJobCard(i).strNome
                gvehicleData.surname = audtCoWoJobCard(i).strCognome
                gvehicleData.make = audtCoWoJobCard(i).strMarca
                gvehicleData.model = audtCoWoJobCard(i).strModello
                gvehicleData.plate = audtCoWoJobCard(i).strTarga
                gvehicleData.km = CInt(audtCoWoJobCard(i).strMileage)
                gvehicleData.vin = audtCoWoJobCard(i).strVin
                gvehicleData.id = audtCoWoJobCard(i).strVehicleId

                'lista dei tecdoc
                kList = 0
                If listJobCards.Item(i) IsNot Nothing Then
                    If listJobCards.Item(i).vehicle IsNot Nothing Then
                        ' Same rule as the task list: the vehicle's tecdoc keys are copied, or a
                        ' single "" stands for none.
                        If listJobCards.Item(i).vehicle.tecdocKeys Is Nothing = False AndAlso listJobCards.Item(i).vehicle.tecdocKeys.Length > 0 Then
                            ia = listJobCards.Item(i).vehicle.tecdocKeys.Length()
                            ReDim arrStr(ia - 1)
                            For Each v In listJobCards.Item(i).vehicle.tecdocKeys
                                arrStr(kList) = v
                                io_DebugString("TecDocType " + v)
                                kList += 1
                            Next
                        Else
                            ReDim arrStr(0)
                            arrStr(kList) = ""
                        End If
                    Else
                        ReDim arrStr(0)
                        arrStr(kList) = ""
                    End If
                    tecDocTypes.Add(arrStr)
                End If
            Next
        End If

        ' If there are no job cards the loop does not run. The one default element is left for
        ' CREATETASK_RESULT to turn into a placeholder.
        ReDim aulstMdata(0)

        ' Row text follows the same layout as the task list: plate, padded company and surname
        ' after three line feeds, then make, model, type and date.
        For index = 0 To audtCoWoJobCard.Count() - 1
            ReDim Preserve aulstMdata(index)
            With aulstMdata(index)
                .itemtype = LSTITEM.STANDARD_SUPPLEMENTARE
                .intdat = 0
                .des = audtCoWoJobCard(index).strTarga
                If audtCoWoJobCard(index).strAzienda = "" And audtCoWoJobCard(index).strCognome = "" Then
                    .des1 = vbLf + vbLf + vbLf
                ElseIf audtCoWoJobCard(index).strAzienda = "" _
                    And audtCoWoJobCard(index).strCognome <> "" Then
                    .des1 = vbLf + vbLf + vbLf + audtCoWoJobCard(index).strCognome + "                   "
                ElseIf audtCoWoJobCard(index).strAzienda <> "" And audtCoWoJobCard(index).strCognome = "" Then
                    .des1 = vbLf + vbLf + vbLf + audtCoWoJobCard(index).strAzienda + "                   "
                Else
                    .des1 = vbLf + vbLf + vbLf + audtCoWoJobCard(index).strAzienda + ", " + audtCoWoJobCard(index).strCognome + "                   "
                End If
                .dat = audtCoWoJobCard(index).strMarca + " " + audtCoWoJobCard(index).strModello + " " + audtCoWoJobCard(index).strModello1
                .dat1 = vbLf + audtCoWoJobCard(index).strDate
            End With
        Next
        Return 0
    End Function

    ''' <summary>
    ''' a starts True, so with neither path flag set it returns 0 without a server call. The select
    ''' path cancels the entry in selectTasks rather than startedTask.
    ''' </summary>
    Private Function CoWo_CancelACTask() As Integer
        Dim a As Boolean = True
        'errore canceltask-->no object reference set to instance of an object
        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Reset_CoRe_Task_in_Progress), 2500)
        If blnCreateTask Then a = gCowo.TaskCancel(startedTask)
        If blnSelectTask Then a = gCowo.TaskCancel(selectTasks(lstM.SelectedIndex))

        ' On failure the server's message is kept in msgError for the canceled state to show.
        If Not a Then
            ' errore cancel task
            msgError = gCowo.GetErrorMessage
            Return 1
        End If

        app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Cancel_the_current_task), 2500)
        Return 0
    End Function

    ''' <summary>
    ''' Order of work: optional vehicle, operator and mileage patches, each gated by a gCowo flag,
    ''' whose failures only show a box. Then the report is generated and uploaded, the task type is
    ''' recorded, and the task is finished. Retry flags skip work that a previous call already did.
    ''' The patches run again on every retry.
    ''' </summary>
    Private Function Cowo_ProcedureCompleted(ByVal bSendReport As Boolean) As Integer
        Dim success As Boolean
        ' in caso di retry se l'invio del report e' gia' avvenuto con successo non devo rinviarlo ??
        Const SEND_REPORT_SUCCESS = True
        ' Both send results default to True, so a conclude retry, which skips uploading, passes
        ' the report check and goes straight to finishing the task.
        Dim sendPdf As Boolean = SEND_REPORT_SUCCESS
        Dim sendXml As Boolean = SEND_REPORT_SUCCESS

        ' Without a started task, only a warning is shown and the report and finish steps still
        ' run.
        If startedTask IsNot Nothing Then

            If gCowo.FlagSendPatchVehicle Then
                success = gCowo.EditVehicleData(gvehicleData)
                If Not success Then
                    MessageBox.Show(gCowo.GetErrorMessage(), "ProcedureCompleted", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                End If
            End If

            If gCowo.FlagSendPatchOperator Then
                success = gCowo.EditOperatorData(startedTask, gvehicleData.operator_)
                If Not success Then
                    MessageBox.Show(gCowo.GetErrorMessage(), "ProcedureCompleted", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                End If
            End If

            If gCowo.FlagSendPatchMileage Then
                If gvehicleData IsNot Nothing Then
                    success = gCowo.EditMileageData(startedTask, gvehicleData.km)
                    If Not success Then
                        MessageBox.Show(gCowo.GetErrorMessage(), "ProcedureCompleted", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
                    End If
                End If
            End If
        Else
            MessageBox.Show("StartedTask is Nothing, no data to PATCH", "ProcedureCompleted", MessageBoxButtons.OK, MessageBoxIcon.Exclamation, MessageBoxDefaultButton.Button1)
        End If

        Dim intRet As Integer
        ' spedizione report su server
        If bSendReport Then

            ' retry sul conclude task se e' andato a gabbio prende un pdf inesistente quindi muore qui
            ' se invece sono in retry dell'invio report non lo faccio ancora 1 volta
            ' report andra' salvare ed inviare al server
            If Not blnRetryConcludeTask Then
                ' On a send retry the PDF is not generated again; the XML and PDF are only posted
                ' again. glstMoreTecDocTypeData is cleared so the next vehicle rebuilds it.
                If Not blnRetrySendReport Then
                    app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Procedura_completata), 2500)
                    glstMoreTecDocTypeData = Nothing

                    ' genera report pdf
                    If blnSelectTask Then
                        ' Only ERR_GET_WORKSHOP or ERR_PDF_CREATION stops here. ZERO, or no call
                        ' at all when neither path flag is set, carries on to the upload.
                        intRet = CoWo_GenerateReport(audtCoWotask(lstM.SelectedIndex).strId)
                    End If
                    If blnCreateTask Then
                        intRet = CoWo_GenerateReport(audtCoWoJobCard(lstM.SelectedIndex).strId)
                    End If
                    If intRet = PROCEDURECOMPLETED_RETURNS.ERR_GET_WORKSHOP Or intRet = PROCEDURECOMPLETED_RETURNS.ERR_PDF_CREATION Then
                        Return intRet
                    End If

                End If
                ' procedure completato upload report su server, inviati sia ProcedureReport (xml) che pdf
                If blnSelectTask Then
                    ' The XML result file and the generated PDF are posted under the same task id.
                    ' Both must succeed for the report to count as sent.
                    sendXml = gCowo.PostReport(audtCoWotask(lstM.SelectedIndex).strId, "\NANDFlash\ac\ResultIXTEVIO.xml")
                    sendPdf = gCowo.PostReport(audtCoWotask(lstM.SelectedIndex).strId, "testreport.pdf")
                End If
                If blnCreateTask Then
                    sendXml = gCowo.PostReport(audtCoWoJobCard(lstM.SelectedIndex).strId, "\NANDFlash\ac\ResultIXTEVIO.xml")
                    sendPdf = gCowo.PostReport(audtCoWoJobCard(lstM.SelectedIndex).strId, "testreport.pdf")
                End If

            End If
            ' risultato invio report
            If (sendPdf) And (sendXml) Then
                ' Skipped on a conclude retry, because the previous call already reported a
                ' successful send.
                If Not blnRetryConcludeTask Then
                    ' msg invio report success non serve in retry della conclude task xche' la gestione del msg e' gia fatta se il concludeTask e' success
                    io_DebugString("PDF and XML Report sent")
                End If
            Else
                ' errore o invio incompleto report
                io_DebugString("Error sending report: " + gCowo.GetErrorMessage() + " [ pdf=" + CStr(sendPdf) + " xml=" + CStr(sendXml) + "]")
                ' A Yes answer sets blnRetrySendReport, which stays set until the user answers No
                ' here or the init state clears it.
                app_MsgBox(True, MSGBOXTYP.ALARM, gCowo.GetErrorMessage, 2500)
                ' dialog errore invio report: chiedi se provare di nuovo ?
                action = mkMessageBoxYN(MsgBoxStyle.Information, lng_Gets(IDS.Server_Error), lng_Gets(IDS.Impossible_to_send_the_report) + ", " + lng_Gets(IDS.WIFI_Please_retry) + "?")
                If action = ACTIONS.NO Then
                    blnRetrySendReport = False
                    Return PROCEDURECOMPLETED_RETURNS.ERR_SEND_REPORT_NO
                Else
                    blnRetrySendReport = True
                    Return PROCEDURECOMPLETED_RETURNS.ERR_SEND_REPORT_YES
                End If
            End If
        End If

        ' The task type result is overwritten by TaskFinish below, so only the finish decides
        ' success whenever a path flag is set.
        success = gCowo.EditTaskType(startedTask, gAcTaskType)

        If blnSelectTask Then
            success = gCowo.TaskFinish(selectTasks(lstM.SelectedIndex))
        End If
        If blnCreateTask Then
            success = gCowo.TaskFinish(startedTask)
        End If

        ' A failed finish asks whether to retry. A Yes answer sets blnRetryConcludeTask, so the
        ' next call skips report work entirely.
        If success Then
            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Task_completed_successfully), 2500)
            Return PROCEDURECOMPLETED_RETURNS.ZERO
        Else
            app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Server_is_not_responding), 2500)
            action = mkMessageBoxYN(MsgBoxStyle.Information, lng_Gets(IDS.Server_Error), lng_Gets(IDS.Impossible_to_conclude_the_task) + ", " + lng_Gets(IDS.WIFI_Please_retry) + "?")
            If action = ACTIONS.NO Then
                blnRetryConcludeTask = False
                Return PROCEDURECOMPLETED_RETURNS.ERR_IMPOSSIBLE_CONCLUDE_TASK_NO
            Else
                blnRetryConcludeTask = True
                Return PROCEDURECOMPLETED_RETURNS.ERR_IMPOSSIBLE_CONCLUDE_TASK_YES
            End If
        End If
    End Function

    ''' <summary>
    ''' Returns an ACTIONS value with no declared type, and the caller converts it with CInt. As a
    ''' side step it fills glstMoreTecDocTypeData once per session with one list holding all the
    ''' tecdoc keys of the chosen task or job card.
    ''' </summary>
    Private Function CheckTecDocType()
        ' Lista per le procedure TecDoc
        If glstMoreTecDocTypeData Is Nothing Then
            ' Runs only while glstMoreTecDocTypeData is Nothing. Completion and cancel reset it,
            ' so later visits to this screen reuse the first list built.
            Dim cycle As Integer = 0

            io_DebugString("CheckTecDocType() SelectedIndex: " & lstM.SelectedIndex())
            glstMoreTecDocTypeData = New List(Of List(Of String))


            ' Creare il vettore alla riga i-esima
            Dim tecDocData As New List(Of String)
            ' Riempire il vettore con tutte le tecDoc del veicolo arrivate dal server
            If blnSelectTask Then
                If selectTasks(lstM.SelectedIndex).vehicle IsNot Nothing Then
                    If selectTasks(lstM.SelectedIndex).vehicle.tecdocKeys Is Nothing = False Then
                        For Each tDTmp As String In selectTasks(lstM.SelectedIndex).vehicle.tecdocKeys
                            io_DebugString("TecDocType " + tDTmp)
                            tecDocData.Add(CStr(tDTmp))
                            cycle += 1
                        Next
                    End If
                End If
            ElseIf blnCreateTask Then
                If listJobCards(lstM.SelectedIndex).vehicle IsNot Nothing Then
                    If listJobCards(lstM.SelectedIndex).vehicle.tecdocKeys Is Nothing = False Then
                        For Each tDTmp As String In listJobCards(lstM.SelectedIndex).vehicle.tecdocKeys
                            io_DebugString("TecDocType " + tDTmp)
                            tecDocData.Add(CStr(tDTmp))
                            cycle += 1
                        Next
                    End If
                End If
            End If

            ' Aggiungere il vettore in base a dove siamo arrivati
            glstMoreTecDocTypeData.Add(tecDocData)
        End If

        ' Returns YES only when the chosen row in tecDocTypes exists and its first entry is not
        ' empty. For example, no keys gives the row {""}, which returns NO, and the automa then
        ' picks the analysis database.
        If tecDocTypes Is Nothing Then
            Return ACTIONS.NO
        Else
            ' verifica se c'e' almeno una TecDocType diversa da vuota (1 ritorno e vettore di 1 elemento se c'e' almeno un tecdocType diverso da null
            If tecDocTypes(lstM.SelectedIndex) Is Nothing Then
                Return ACTIONS.NO
            End If
            If tecDocTypes(lstM.SelectedIndex)(0) Is Nothing Then
                Return ACTIONS.NO
            End If
            If tecDocTypes(lstM.SelectedIndex)(0).CompareTo("") = 0 Then
                Return ACTIONS.NO
            End If
        End If
        Return ACTIONS.YES

    End Function

    ''' <summary>
    ''' Builds the report: a unit row with the program version, a refrigerant row, the logo,
    ''' customer data from the chosen row, vehicle data from gvehicleData, and every stored measure.
    ''' It then generates the file and returns ZERO or ERR_PDF_CREATION.
    ''' </summary>
    Private Function CoWo_GenerateReport(ByVal jobid As String) As Integer
        Dim ret As Object

        ' unitData, vehicleData and measuresData are replaced on each call, so a retry does not
        ' duplicate rows.
        report.unitData = New List(Of CoWoReport.AcUnit)

        Dim intVers As Integer
        Dim intSottoVers As Integer
        Dim strVers As String
        Dim strSottoVers As String
        Dim strModel As String
        strVers = app_GetProductVersion(intVers, intSottoVers)
        strModel = strVers
        strSottoVers = "-.-"
        ' With version parts 2 and 5 the text becomes "2.5". If either part is negative it stays
        ' "-.-".
        If (intVers > -1) And (intSottoVers > -1) Then
            strSottoVers = intVers.ToString() + "." + intSottoVers.ToString()
        End If

        report.unitData.Add(New CoWoReport.AcUnit(strModel, strSottoVers))

        ' gblnRefrigerantType chooses which of the two refrigerant labels the report shows.
        If gblnRefrigerantType = False Then
            report.unitData.Add(New CoWoReport.AcUnit(lng_Gets(IDS.Refrigerante), "R134a"))
        Else
            report.unitData.Add(New CoWoReport.AcUnit(lng_Gets(IDS.Refrigerante), "R1234yf"))
        End If

        report.header.logoFilename = App.strPath + "logoIxdalin.jpg"

        report.vehicleData = New CoWoReport.Vehicle()

        ' Customer fields come from the list row, while vehicle fields come from gvehicleData,
        ' which may have been edited during the procedure. Both paths fill the same fields, only
        ' in a different order.
        If blnCreateTask Then
            report.vehicleData.name = audtCoWoJobCard(lstM.SelectedIndex).strNome
            report.vehicleData.surname = audtCoWoJobCard(lstM.SelectedIndex).strCognome

            report.vehicleData.phone = audtCoWoJobCard(lstM.SelectedIndex).strTelefono
            report.vehicleData.town = audtCoWoJobCard(lstM.SelectedIndex).strCity
            report.vehicleData.zipcode = audtCoWoJobCard(lstM.SelectedIndex).strCap
            report.vehicleData.email = audtCoWoJobCard(lstM.SelectedIndex).strEmail

            report.vehicleData.operator_ = gvehicleData.operator_

            report.vehicleData.km = gvehicleData.km

            report.vehicleData.vin = gvehicleData.vin

            report.vehicleData.plate = gvehicleData.plate

            report.vehicleData.make = gvehicleData.make

            report.vehicleData.model = gvehicleData.model

        End If

        If blnSelectTask Then
            report.vehicleData.operator_ = gvehicleData.operator_

            report.vehicleData.vin = gvehicleData.vin

            report.vehicleData.km = gvehicleData.km

            report.vehicleData.plate = gvehicleData.plate

            report.vehicleData.make = gvehicleData.make

            report.vehicleData.model = gvehicleData.model

            report.vehicleData.name = audtCoWotask(lstM.SelectedIndex).strNome

            report.vehicleData.surname = audtCoWotask(lstM.SelectedIndex).strCognome

            report.vehicleData.phone = audtCoWotask(lstM.SelectedIndex).strTelefono

            report.vehicleData.town = audtCoWotask(lstM.SelectedIndex).strCity

            report.vehicleData.zipcode = audtCoWotask(lstM.SelectedIndex).strCap

            report.vehicleData.email = audtCoWotask(lstM.SelectedIndex).strEmail

        End If

        'Misurazione Data
        report.measuresData = New List(Of CoWoReport.Measure)

        Dim I As Integer = 0

        ' Measures are copied item by item from the shared procedure list. When that list is
        ' Nothing, the report simply has no measures.
        If gmeasuresProcedure IsNot Nothing Then
            For I = 0 To gmeasuresProcedure.Count - 1
                report.measuresData.Add(gmeasuresProcedure.Item(I))
            Next
        End If

        ' The Object result is converted with CBool. False shows the report's own error message
        ' and returns ERR_PDF_CREATION.
        ret = report.GenerateReport()
        If CBool(ret) = True Then
            app_MsgBox(True, MSGBOXTYP.INFO, lng_Gets(IDS.Report), 2500)
            io_DebugString("Report: " + report.header.reportFilename, False)
        Else
            io_DebugString("Report error: " + report.errMessage, False)
            app_MsgBox(True, MSGBOXTYP.ALARM, report.errMessage, 2500)
            Return PROCEDURECOMPLETED_RETURNS.ERR_PDF_CREATION
        End If
        Return PROCEDURECOMPLETED_RETURNS.ZERO
    End Function

    ''' <summary>
    ''' Processes pending window messages, then blocks for 3.5 seconds and returns 0.
    ''' </summary>
    Private Function CoWo_GetCustomerInfo() As Integer
        Application.DoEvents()
        Thread.Sleep(3500)
        Return 0
    End Function


    ''' <summary>
    ''' Creates a new list control on each call and stores it in lstM or lstMTecDocs. Both modes
    ''' apply identical settings, and the control stays hidden until a result state loads rows and
    ''' shows it. It always returns True.
    ''' </summary>
    Private Function MakeListBox(ByVal come As LISTBOX_MODE) As Boolean
        Select Case come
            Case LISTBOX_MODE.SELECT_TASK, LISTBOX_MODE.CREATE_TASK
                lstM = New clsLstMobile

                With lstM
                    .Triplo = True
                    .BackColor = Color.White
                    .ColFrame = Color.Black
                    .Font = New Font("Arial", 12, FontStyle.Bold)
                    .FontMini = New Font("Courier New", 8, FontStyle.Regular)
                    .ForeColor = Color.Black
                    .Grid = True
                    ' Each item is 10 + 50 + 8 = 68 pixels tall. The list sits at (5, 65), below
                    ' the title.
                    .HeightItem = 10 + 50 + 8
                    .LeftTextItem = 1
                    .Location = New Point(5, 30 + 35)
                    .Name = "lstM"
                    .ScrollVerticalVisible = True
                    .SelectedIndex = -1
                    .Size = New System.Drawing.Size(310, 140)
                    .Text = ""
                    .TopTextItem = 0
                    .TriploWidth1 = 210
                    .TriploWidth2 = 60

                    'triploDes (al posto di triploDat2)
                    .TriploBackcolor2 = Color.White
                    .ForeColor = Color.Black
                    .TriploForecolor2 = Color.Blue
                    .TriploFont2 = New Font("Courier New", 7.5, FontStyle.Bold)
                    .TriploFont3 = New Font("Courier New", 7.5, FontStyle.Regular)
                    .StandardTextAlignHor = StringAlignment.Near ' Left
                    .Visible = False
                End With

            Case LISTBOX_MODE.TECDOCTYPE
                lstMTecDocs = New clsLstMobile

                With lstMTecDocs
                    .Triplo = True
                    .BackColor = Color.White
                    .ColFrame = Color.Black
                    .Font = New Font("Arial", 12, FontStyle.Bold)
                    .FontMini = New Font("Courier New", 8, FontStyle.Regular)
                    .ForeColor = Color.Black
                    .Grid = True
                    .HeightItem = 10 + 50 + 8
                    .LeftTextItem = 1
                    .Location = New Point(5, 30 + 35)
                    .Name = "lstM"
                    .ScrollVerticalVisible = True
                    .SelectedIndex = -1
                    .Size = New System.Drawing.Size(310, 140)
                    .Text = ""
                    .TopTextItem = 0
                    .TriploWidth1 = 210
                    .TriploWidth2 = 60

                    'triploDes (al posto di triploDat2)
                    .TriploBackcolor2 = Color.White
                    .ForeColor = Color.Black
                    .TriploForecolor2 = Color.Blue
                    .TriploFont2 = New Font("Courier New", 7.5, FontStyle.Bold)
                    .TriploFont3 = New Font("Courier New", 7.5, FontStyle.Regular)
                    .StandardTextAlignHor = StringAlignment.Near ' Left
                    .Visible = False
                End With
        End Select
        Return True
    End Function

    ''' <summary>
    ''' Shows a modal Yes/No box with the first button as default. The style passed in is combined
    ''' with DefaultButton1 and YesNo using Or. Any answer other than Yes maps to NO.
    ''' </summary>
    Private Function mkMessageBoxYN(ByVal type As MsgBoxStyle, ByVal title As String, ByVal msg As String) As ACTIONS
        Dim response As MsgBoxResult
        Dim msgBoxSts As MsgBoxStyle = MsgBoxStyle.DefaultButton1 Or type Or MsgBoxStyle.YesNo
        response = MsgBox(msg, msgBoxSts, title)
        ' After the box closes, the keypad is shown and hidden again with a 300 ms pause between,
        ' blocking the calling thread for that time.
        io_IoUtility(IOUTILITY.KEYPAD_SHOW)
        Thread.Sleep(300)
        io_IoUtility(IOUTILITY.KEYPAD_HIDE)
        If response = MsgBoxResult.Yes Then
            Return ACTIONS.YES
        Else
            Return ACTIONS.NO
        End If
    End Function

End Module
