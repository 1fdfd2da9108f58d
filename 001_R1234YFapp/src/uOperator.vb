''' <summary>
''' Operator entry screen. Name, surname and ID are required; the note is optional. Each save
''' appends one row to Operator.csv.
''' </summary>
Module uOperator

#Region "---------------------------------------------------- CTL ----------------------------------------------------"
	''' <summary>
	''' Labels sit at even values and their text boxes at the next odd value. The layout loop
	''' depends on this pairing and order.
	''' </summary>
	Private Enum CTL
		LBLNOME
		TXTNOME
		LBLCOGNOME
		TXTCOGNOME
		LBLID
		TXTID
		LBLNOTE
		TXTNOTE
		BTNESC
		BTNOK
		last
	End Enum
#End Region

#Region "---------------------------------------------------- STATUS ----------------------------------------------------"
	Private Enum STS
		init
		LAYOUT
		INPUTUSER
		done
	End Enum
#End Region

#Region "---------------------------------------------------- LAYOUT COSTANT ----------------------------------------------------"
	''' <summary>
	''' Row spacing is (205 - 45) \ 4 = 40, giving rows at y 45, 85, 125 and 165.
	''' </summary>
	Const LAY_YBASE As Integer = 45
	Const LAY_YBOTTOM As Integer = 205
	Const LAY_NUMxCOL As Integer = 4
	Const LAY_CTLDX As Integer = 3
	''' <summary>
	''' Labels start at x 3 with width 130 - 3 - 5 = 122. Text boxes start at x 130 with width 170.
	''' </summary>
	Const LAY_CTLX As Integer = 130
#End Region

#Region "---------------------------------------------------- GLOBAL & MODULE VARIABLE ----------------------------------------------------"
	Private intSts As STS
	Private str As String
	Private bln As Boolean
	''' <summary>
	''' True while the manual SIP popup is open. OK is ignored during that time.
	''' </summary>
	Private blnSIP As Boolean = False
	Private idSIP As Integer = 0
#End Region

#Region "---------------------------------------------------- CONTROL SETUP ----------------------------------------------------"
	Private Function CtlSetup() As Integer

		' Local variable
		Dim intid As Integer
		Dim intdx, intypo, intrw, intcl As Integer

		intypo = LAY_YBASE
		intdx = (LAY_YBOTTOM - intypo) \ LAY_NUMxCOL

		app_InitCtls(CTL.last - 1)

		intid = CTL.TXTNOME
		gCtl.Ctl(intid).Text = ""

		intid = CTL.LBLNOME
		gCtl.Ctl(intid).Text = lng_Gets(IDS.Name)

		intid = CTL.TXTCOGNOME
		gCtl.Ctl(intid).Text = ""

		intid = CTL.LBLCOGNOME
		gCtl.Ctl(intid).Text = lng_Gets(IDS.Surname)

		intid = CTL.TXTID
		gCtl.Ctl(intid).Text = ""

		intid = CTL.LBLID
		gCtl.Ctl(intid).Text = lng_Gets(IDS.Id)

		intid = CTL.TXTNOTE
		gCtl.Ctl(intid).Text = ""

		intid = CTL.LBLNOTE
		gCtl.Ctl(intid).Text = lng_Gets(IDS.Note)

		For intid = 0 To CTL.TXTNOTE

			' For example, TXTID (5) gives row 5 \ 2 = 2, so y = 45 + 2 * 40 = 125 and column 5
			' Mod 2 = 1.
			intrw = intypo + ((intid \ 2) Mod LAY_NUMxCOL) * intdx
			intcl = intid Mod 2

			Select Case intcl

				Case 0
					app_LayoutAndSetCtl(intid, CTLLAYOUTTYPE.DES, LAY_CTLDX, intrw, LAY_CTLX - LAY_CTLDX - 5)

				Case 1
					' Korean uses a different input layout type from other languages.
					If gidLngg = LNGG.KO Then
						app_LayoutAndSetCtl(intid, CTLLAYOUTTYPE.INPUTIME, LAY_CTLX, intrw, 170)
					Else
						app_LayoutAndSetCtl(intid, CTLLAYOUTTYPE.INPUTUSER, LAY_CTLX, intrw, 170)
					End If
			End Select

			If gCtl.Ctl(intid).typ = CTLTYP.TXT Then CType(gCtl.Ctl(intid).ctl, clsEditMobile).NoEditabled = False

		Next intid

		intid = CTL.BTNOK
		gCtl.Ctl(intid).Text = lng_Gets(IDS.Ok)
		app_LayoutAndSetCtl(intid, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

		intid = CTL.BTNESC
		gCtl.Ctl(intid).Text = lng_Gets(IDS.Esc)
		app_LayoutAndSetCtl(intid, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

		' Add control to the form
		fMain.SuspendLayout()
		For intid = 0 To CTL.last - 1
			gCtl.Ctl(intid).ctl.Visible = True
			gCtl.Ctl(intid).ctl.Enabled = True
			fMain.Controls.Add(gCtl.Ctl(intid).ctl)
		Next intid
		' Resume form control layout
		fMain.ResumeLayout(False)

		' Init local variable
		app_PageSign("I00")

	End Function
#End Region

#Region "---------------------------------------------------- AUTOMA ----------------------------------------------------"
	Public Sub uOperator_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

		Static intStsOld As Integer = -2

		Dim pageNext As PAG = PAG.init

		' Normal message filter
		Dim blnStatusChanged As Boolean

		' Init variables for message reading
		Dim m_id As IOMSG = CType(-1, IOMSG)
		Dim m_param As Integer = -1
		Dim m_option As Integer = -1

		' Check valid parameter
		Select Case intMode
			Case 1 : intSts = STS.init
			Case 2 : intSts = intParam
			Case 3 : m_param = intParam
			Case 4 : m_id = intParam : m_option = intOption
		End Select

		' Debug
		If m_id > -1 Then io_DebugString("     !app MSG: " & m_id.ToString, False)

		' Start of code
		Do

			' Init variable change status
			blnStatusChanged = False

			' Application status change
			If intSts <> intStsOld Then
				intStsOld = intSts
				io_DebugString("   #app STS: " & intSts.ToString, False)
			End If

			' Line by line automa
			Select Case intSts

				' INIT
				Case STS.init

					' Remove object on screen
					app_TogliControlli(fMain)

					' Update status
					blnStatusChanged = True
					intSts = STS.LAYOUT

					' LAYOUT OBJECTS
				Case STS.LAYOUT

					' Setup on screen objects
					CtlSetup()

					' Define if automa change page 
					gblnOnChangePag = False

					' Change focus
					gMultiEdit = True

					gCtl.Ctl(CTL.TXTNOME).ctl.Focus()
					' Update status
					blnStatusChanged = True
					' The extra pass runs INPUTUSER with m_param at -1, which does nothing and
					' ends the call.
					intSts = STS.INPUTUSER

				Case STS.INPUTUSER

					' Manage operator input
					If m_param > -1 Then

						Static strLastTxt As Integer = CTL.TXTNOME

						' Command filter
						Select Case m_param

							Case CTL.BTNESC
								' Close manual sip popup if it is open
								If blnSIP Then
									blnSIP = False
									app_SipMobile(False)
								End If

								' Update status
								blnStatusChanged = True
								intSts = STS.done

								' Select page after 
								pageNext = app_GotoPag(gPagp)

							Case CTL.BTNOK

								' Command just if btnOk is enabled
								If gCtl.Ctl(CTL.BTNOK).ctl.Enabled Then

									' Manage command just if manual sip isn't enabled
									If blnSIP Then Exit Select

									' Check input data
									If gCtl.Ctl(CTL.TXTNOME).ctl.Text = "" Then
										app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Value_non_valid), 2000)
										Exit Select
									End If

									' Check input data
									If gCtl.Ctl(CTL.TXTCOGNOME).ctl.Text = "" Then
										app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Value_non_valid), 2000)
										Exit Select
									End If

									' Check input data
									If gCtl.Ctl(CTL.TXTID).ctl.Text = "" Then
										app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Value_non_valid), 2000)
										Exit Select
									End If

									Dim strNote, strID, strNome, strCognome As String


									Dim objWriterOperator As System.IO.StreamWriter
									' Either branch yields a writer positioned at the end of the
									' file.
									If Not System.IO.File.Exists(App.strPath & "Operator.csv") Then
										objWriterOperator = System.IO.File.CreateText(App.strPath & "Operator.csv")
									Else
										' Open file for log process
										objWriterOperator = System.IO.File.AppendText(App.strPath & "Operator.csv")
									End If


									' Log header
									strNome = gCtl.Ctl(CTL.TXTNOME).ctl.Text.TrimEnd(" "c)
									strCognome = gCtl.Ctl(CTL.TXTCOGNOME).ctl.Text.TrimEnd(" "c)
									strID = gCtl.Ctl(CTL.TXTID).ctl.Text.TrimEnd(" "c)
									strNote = gCtl.Ctl(CTL.TXTNOTE).ctl.Text.TrimEnd(" "c)

									' Fields are joined by ";" without quoting, in the order name,
									' surname, ID, note.
									objWriterOperator.WriteLine(strNome.Replace(";", ",") & ";" & strCognome.Replace(";", ",") & ";" & strID.Replace(";", ",") & ";" & strNote.Replace(";", ","))

									' Close file for writing operator
									objWriterOperator.Close()

									' Update status
									blnStatusChanged = True
									intSts = STS.done

									' Select page after 
									pageNext = app_GotoPag(gPagp)

								End If

							' Toggles the manual SIP popup. The first press opens it for the
							' focused edit control, and the next press hides it.
							Case Keys.F7
								If Not blnSIP Then

									' Set internal state for manual sip
									blnSIP = True

									' Get focused control index
									idSIP = 0
									' Scans gCtl from index 0 for the focused clsEditMobile and
									' flags it for SIP.
									Do
										If gCtl.Ctl(idSIP).ctl.Focused AndAlso TypeOf gCtl.Ctl(idSIP).ctl Is clsEditMobile Then
											CType(gCtl.Ctl(idSIP).ctl, clsEditMobile).SIP = True
											Exit Do
										End If
										idSIP += 1
									Loop While idSIP < CTL.last

									' Show manual sip in popup form
									If idSIP < CTL.last Then
										app_SipMobile(True, gCtl.Ctl(idSIP).ctl)
									Else
										blnSIP = False
									End If

								Else

									' Update manual sip var 
									blnSIP = False

									' Hide manual sip in popup form
									app_SipMobile(False)

								End If
						End Select
					End If

				Case STS.done

					' Stop status change
					blnStatusChanged = False

					' Hide message wait
					If gblnMsgBoxView Then app_MsgBox()

					' Inizialize variable for start
					If gblnPrgBarView Then app_ProgressBar(False, PROGRESSTYP.SETUP, 0, 100)
					' -1 matches no status, so later calls do nothing until a mode-1 restart.
					intSts = -1
					intStsOld = -2

					' Return to calling page
					app_StartPag(gPag, , pageNext)
					Exit Sub

			End Select

			' Manage next line automa if status is changed
			If Not blnStatusChanged Then Exit Do

			' Reset serial value
			m_param = -1

		Loop

	End Sub
#End Region

End Module
