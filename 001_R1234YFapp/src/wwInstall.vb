' Walks the installation pages in a fixed order, INITPAGE in EULA mode, then I30, I20,
' INSTALLVALIDATION, ADJUST_TANKFILL and U30, and then returns to the page it started from.
Option Explicit On
Imports R1234YFapp.modLingue
Imports R1234YFapp.modApp
Imports R1234YFapp.modAppLayout
Imports R1234YFapp.modAppInput
Imports R1234YFapp.modIo
Imports R1234YFapp.modDb
Imports R1234YFapp.uInitPage
Module wwInstall
    Dim str As String
    Dim pagP As PAG
    Public Sub wwInstall_Automa(Optional intMode As Integer = 0, Optional intParam As Integer = -1, Optional intOption As Integer = -1)

        Dim intPagNext As Integer
        Application.DoEvents()

        Select Case gPagp
            Case PAG.STBY, PAG.MENUSERVICE
                ' pagP keeps the entry page, STBY or MENUSERVICE, for the return after U30 or on
                ' abort. It is set only here.
                pagP = gPagp
                gInitPageMode = INITPAGEMODE.EULA
                intPagNext = app_gotopag(PAG.INITPAGE)
            Case PAG.INITPAGE
                intPagNext = app_gotopag(PAG.I30)
            ' SUBBRAND joins the chain at I30.
            Case PAG.SUBBRAND
                intPagNext = app_gotopag(PAG.I30)
            Case PAG.I30
                intPagNext = app_gotopag(PAG.I20)
            Case PAG.I20
                intPagNext = app_gotopag(PAG.INSTALLVALIDATION)
            Case PAG.INSTALLVALIDATION
                intPagNext = app_gotopag(PAG.ADJUST_TANKFILL)
            Case PAG.ADJUST_TANKFILL
                intPagNext = app_gotopag(PAG.U30)
            Case PAG.U30
                intPagNext = app_gotopag(pagP)
        End Select

        ' An abort jumps back to the entry page from any step.
        If gblnAbortUser Or gblnAbortProc Then
            intPagNext = app_gotopag(pagP)
        End If
        app_StartPag(gPag, -1, intPagNext)

    End Sub

End Module
