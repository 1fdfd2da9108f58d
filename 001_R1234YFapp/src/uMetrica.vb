''' <summary>
''' Screen for choosing the unit-of-measure system. It is a state machine advanced by repeated calls
''' to uMetrica_Automa.
''' </summary>
Module uMetrica

#Region "---------------------------------------------------- CTL ----------------------------------------------------"
	Private Enum CTL
		LBLTITLE
		BTNESC
		BTNOK
		last
	End Enum
#End Region

#Region "---------------------------------------------------- STATUS ----------------------------------------------------"
	Private Enum STS
		init
		LAYOUT
		USERINPUT
		done
	End Enum
#End Region

#Region "---------------------------------------------------- GLOBAL & MODULE VARIABLE ----------------------------------------------------"
	Private intSts As STS
	Private lstM As clsLstMobile
	Private aulstMdata() As UDT_LSTCOLITEM
	''' <summary>
	''' Indexed directly by GMETRICA value with bounds 0 to 1, so every GMETRICA shown in the list
	''' must be 0 or 1.
	''' </summary>
	Private astrMetricaDes(1) As String
#End Region

#Region "---------------------------------------------------- PAGE SETUP ----------------------------------------------------"
	''' <summary>
	''' Refills the localized names, so it runs before the list is built and again before the
	''' confirmation message.
	''' </summary>
	Private Sub SetupPage()

		Dim id As GMETRICA

		id = GMETRICA.EU
		astrMetricaDes(id) = lng_Gets(IDS.Metrica)
		id = GMETRICA.EN
		astrMetricaDes(id) = lng_Gets(IDS.Inglese)

	End Sub

	Private Function CtlSetup() As Integer

		Dim intid As Integer

		' Init collection of control
		app_InitCtls(CTL.last - 1)

		intid = CTL.LBLTITLE
		gCtl.Ctl(intid).Text = lng_Gets(IDS.Selezionare_unita_di_misura)
		app_LayoutAndSetCtl(intid, CTLLAYOUTTYPE.MSG, 10, 38, , 35, BTNHORMAP.LAST, CODCOLOR.BLUE)

		intid = CTL.BTNESC
		gCtl.Ctl(intid).Text = lng_Gets(IDS.Esc)
		app_LayoutAndSetCtl(intid, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.ESC)

		intid = CTL.BTNOK
		gCtl.Ctl(intid).Text = lng_Gets(IDS.Ok)
		app_LayoutAndSetCtl(intid, CTLLAYOUTTYPE.BTNH, , , , , BTNHORMAP.OK)

		lstM = New clsLstMobile
		lstM.Standard = True
		lstM.StandardTextAlignHor = StringAlignment.Center
		lstM.StandardTextAlignVer = StringAlignment.Center
		lstM.BackColor = Color.White
		lstM.ColFrame = Color.Black
		lstM.Font = New Font(gstrFontUsed, 16, FontStyle.Bold)
		lstM.ForeColor = Color.Black
		lstM.ColorBackSel = gColBackButtonSelected
		lstM.Grid = True
		lstM.HeightItem = 45
		lstM.LeftTextItem = 1
		lstM.Location = New System.Drawing.Point(16, 80)
		lstM.Name = "lstM"
		lstM.ScrollVerticalVisible = True
		lstM.SelectedIndex = -1
		lstM.Size = New System.Drawing.Size(293, 100)
		lstM.Text = ""
		lstM.TopTextItem = 0
		' Stays hidden until GetMetrica has filled it; LAYOUT shows it only on success.
		lstM.Visible = False

		' Add control to the form
		fMain.SuspendLayout()
		fMain.Controls.Add(lstM)
		' lstM is not part of gCtl, so it is added to the form separately.
		For intid = 0 To CTL.last - 1
			gCtl.Ctl(intid).ctl.Visible = True
			fMain.Controls.Add(gCtl.Ctl(intid).ctl)
		Next intid
		' Resume form control layout
		fMain.ResumeLayout(False)

	End Function
#End Region

#Region "---------------------------------------------------- GET COM ----------------------------------------------------"
	''' <summary>
	''' Fills the list and returns True once any item is added. idselect returns the list position
	''' to preselect.
	''' </summary>
	Private Function GetMetrica(ByRef idselect As GMETRICA) As Boolean

		Dim intn As Integer
		Dim idmetrica As GMETRICA

		GetMetrica = False

		' Empty item list in list boxes
		lstM.ItemsClear()

		' Set initial seleced response number to default one
		idselect = CType(gauIni(1).IdDef, GMETRICA)

		' Prepare data for list
		ReDim aulstMdata(1)
		intn = -1
		For idmetrica = 0 To 1
			intn += 1
			GetMetrica = True
			aulstMdata(intn).des = astrMetricaDes(idmetrica)
			aulstMdata(intn).intdat = idmetrica
			' Matched by enum name, the same form saved to the ini in BTNOK.
			If idmetrica.ToString = gidMetrica.ToString Then
				idselect = intn
			End If
		Next

		' Load data in list
		lstM.ItemsAdd(aulstMdata)

	End Function
#End Region

#Region "---------------------------------------------------- AUTOMA ----------------------------------------------------"
	''' <summary>
	''' intMode 1 restarts, 2 forces a status, 3 delivers a control index as a command, 4 delivers
	''' an IO message. The loop keeps stepping within one call while blnStatusChanged is True.
	''' </summary>
	Public Sub uMetrica_Automa(Optional ByVal intMode As Integer = 0, Optional ByVal intParam As Integer = -1, Optional ByVal intOption As Integer = -1)

		' Starts at -2 so the first status is always logged. It is reset at done for the next
		' entry.
		Static intStsOld As Integer = -2
		Dim pageNext As PAG = PAG.init

		' Normal message filter
		Dim blnOk, blnStatusChanged As Boolean
		Dim intResponseNumber As Integer
		Dim result As GMETRICA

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

		' Start of code
		Do

			' Init variable change status
			blnStatusChanged = False

			Application.DoEvents()

			' Application status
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

				Case STS.LAYOUT

					' Set string for describe Metrica
					SetupPage()

					' Setup on screen objects
					CtlSetup()

					' Define if automa change page 
					gblnOnChangePag = False

					' Load data in list boxes
					blnOk = GetMetrica(result)

					If blnOk Then
						' Update list index
						lstM.Visible = True
						lstM.SelectedIndex = result
						lstM.ItemVisible(lstM.SelectedIndex)
						lstM.Focus()
						' blnStatusChanged stays False, so the call returns and waits for a
						' command.
						intSts = STS.USERINPUT

					Else
						' Update list index
						app_MsgBox(True, MSGBOXTYP.ALARM, lng_Gets(IDS.Item_non_disponibile), 2000)
						blnStatusChanged = True
						intSts = STS.done

						' Select page after 
						pageNext = app_GotoPag(gPagp)

					End If


				Case STS.USERINPUT

					' Manage operator input
					If m_param > -1 Then

						' If message box if open -> close it
						If gblnMsgBoxView Then
							' A command arriving while a message box is open only closes it and is
							' then dropped.
							app_MsgBox()
							Return
						End If

						Select Case m_param

							Case CTL.BTNESC
								' Update status
								blnStatusChanged = True
								intSts = STS.done

								' Select page after 
								pageNext = app_GotoPag(gPagp)


							Case CTL.BTNOK

								' Select list item
								intResponseNumber = lstM.SelectedIndex
								' Select Metrica object
								result = CType(aulstMdata(intResponseNumber).intdat, GMETRICA)

								' Save value
								gauIni(1).Val = result.ToString
								app_IniWriteVal(1)
								gidMetrica = result

								' Setup page with Metrica
								SetupPage()

								' Show change Metrica
								app_MsgBox(True, MSGBOXTYP.INFO, astrMetricaDes(result) & Chr(10) & lng_Gets(IDS.Impostata), 2500)

								' Update status
								blnStatusChanged = True
								intSts = STS.done

								' Select page after 
								pageNext = app_GotoPag(gPagp)

						End Select

					End If

				Case STS.done

					' Remove list and clear it
					fMain.Controls.Remove(lstM)
					' lstM is created again on every LAYOUT, so it is removed and disposed here.
					lstM.Dispose()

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
