''' <summary>
''' Builds and lays out a standard set of form controls (tool strip, search panel, status bar,
''' bottom button row, edit panel, list and tab control) and offers helpers to enable, clear,
''' recolour and show or hide them. The layout methods find earlier controls by name ("StatusBar",
''' "ToolStrip", "PanEdit", "ProgressBar"), so call order matters: SetupStatusBar should come before
''' SetupButtons and SetupEditPanel, SetupToolStrip before SetupSearch, SetupSmartList and
''' SetupEditPanel, and a panel named "PanEdit" must be on the form before SetupTabControl. Buttons
''' are named after their enum option so EnableControls can convert the name back to the option. A
''' Restricted Common.USERLEVEL keeps Clear Data, Ok and Apply disabled. GetChildControls supplies
''' the recursive control list that the clearing, colouring and group box methods walk.
''' </summary>
Public Class Frm
	Public Shared Sub ShowHelp(ByVal helpType As System.Windows.Forms.HelpNavigator, ByVal helpTopic As String)
		' Display Help For A Form
		If Common.HELPFILE = "" Then
			' With no help file configured, the user is told so and no help window is opened.
			MsgBox(Common.TXTNoHelpFile, MsgBoxStyle.Information Or MsgBoxStyle.OkOnly, Common.OEMNAME)
			Return
		End If
		' A temporary form is created and given a handle to act as the owner of the help window,
		' and the Finally block disposes it whether or not help opened.
		Dim X As New Form
		Try
			X.CreateControl()
			Help.ShowHelp(X, Common.HELPFILE, helpType, helpTopic)
		Catch Ex As Exception
			' Any failure is rethrown as a plain Exception whose message starts with the method
			' name, so the original exception type is not passed on to the caller.
			Throw New Exception("Frm.ShowHelp()" & vbCr & vbCr & Ex.Message)
		Finally
			X.Dispose()
		End Try
	End Sub

	' Toolstrip Setup
	Public Shared Sub SetupToolStrip(ByVal form As Form, ByRef toolStrip As ToolStrip, ByRef toolOps() As Enums.ToolOption)
		' Setup Toolbar With Default Large Toolstrip Size
		SetupToolStrip(form, toolStrip, toolOps, False)
	End Sub

	''' <summary>
	''' The caller's ByRef strip is removed from the form and replaced by a new instance, so
	''' repeated calls never stack two strips, and the caller's variable ends up pointing at the new
	''' one.
	''' </summary>
	Public Shared Sub SetupToolStrip(ByVal form As Form, ByRef toolStrip As ToolStrip, ByRef toolOps() As Enums.ToolOption, ByVal largeSize As Boolean)
		' Purpose : Setup ToolStrip And Options

		' Remove Any Toolbar Already Created
		form.Controls.Remove(toolStrip)
		toolStrip = New ToolStrip
		form.Controls.Add(toolStrip)

		' Setup Button Styles Through Toolstrip
		With toolStrip
			.Name = "ToolStrip"
			' The 72x72 scaling size only takes effect for items set to SizeToFit, which happens
			' in the large layout; small buttons use ImageScaling None and draw their images at
			' native size.
			.ImageScalingSize = New Size(72, 72)
			.Font = New Font("Tahoma", 8.25, FontStyle.Regular, GraphicsUnit.Point, CType(0, Byte))
			For I As Integer = 0 To toolOps.GetUpperBound(0)
				If toolOps(I) = Enums.ToolOption.Separator Then
					' Separator
					Dim newSeparator As New ToolStripSeparator
					' Assigning the enum to Name stores the option's numeric value as text, which
					' the Restricted check below converts back to a ToolOption.
					newSeparator.Name = toolOps(I)
					.Items.Add(newSeparator)
				Else
					' Button
					Dim text As String = ""
					Dim image As Image = Nothing
					Dim tipText As String = ""
					Dim width As Integer = Nothing
					' SetToolDetails overwrites all four ByRef values; image must start as Nothing
					' or its file name fallback is skipped.
					SetToolDetails(toolOps(I), text, image, tipText, width)
					Dim newButton As New ToolStripButton(text, image)
					newButton.Name = toolOps(I)
					newButton.AutoSize = False
					newButton.ImageAlign = ContentAlignment.TopCenter
					' Small buttons are the option's width by 57 high, large ones 24 wider and 89
					' high, so a navigation button of width 40 becomes 40x57 or 64x89, and most
					' others 60x57 or 84x89.
					newButton.Size = New Size(width, 57)
					newButton.ImageScaling = ToolStripItemImageScaling.None
					newButton.Enabled = True
					' Only the Clear Data button is affected here; every other button stays
					' enabled for restricted users.
					If Common.USERLEVEL = Enums.SecurityLevel.Restricted AndAlso CType(newButton.Name, Enums.ToolOption) = Enums.ToolOption.ClearData Then
						' Disable Clear Data Button For Restricted Users
						newButton.Enabled = False
					End If
					If largeSize Then
						newButton.Size = New Size(width + 24, 89)
						newButton.ImageScaling = ToolStripItemImageScaling.SizeToFit
					End If
					' A top centred image and bottom centred text laid out with Overlay put the
					' caption under the picture inside the fixed button height.
					newButton.TextAlign = ContentAlignment.BottomCenter
					newButton.TextImageRelation = TextImageRelation.Overlay
					If tipText <> "" Then newButton.ToolTipText = tipText
					.Items.Add(newButton)
				End If
			Next
		End With
	End Sub

	''' <summary>
	''' Width defaults to 60, and only the four navigation options and Search narrow it to 40. Most
	''' options get only text, and the image is then loaded from a file named after the text with
	''' spaces removed, for example "Import CSV" becomes "ImportCSV.png".
	''' </summary>
	Private Shared Sub SetToolDetails(ByVal toolOpt As Enums.ToolOption, ByRef buttonText As String, ByRef buttonImage As Image, ByRef toolTipText As String, ByRef buttonWidth As Integer)
		' Purpose : Returns tool button details For The Supplied Option
		buttonWidth = 60
		Select Case toolOpt
			Case Enums.ToolOption.First : buttonText = "First" : toolTipText = "Move To The First Record" : buttonWidth = 40
			Case Enums.ToolOption.Next : buttonText = "Next" : toolTipText = "Move To The Next Record" : buttonWidth = 40
			Case Enums.ToolOption.Prev : buttonText = "Prev" : toolTipText = "Move To The Previous Record" : buttonWidth = 40
			Case Enums.ToolOption.Last : buttonText = "Last" : toolTipText = "Move To The Last Record" : buttonWidth = 40
			Case Enums.ToolOption.Search : buttonText = "Search" : toolTipText = "Toggle The Search On/Off" : buttonWidth = 40
			Case Enums.ToolOption.Insert : buttonText = "Insert"
			Case Enums.ToolOption.Edit : buttonText = "Edit"
			Case Enums.ToolOption.Copy : buttonText = "Copy"
			Case Enums.ToolOption.Delete : buttonText = "Delete"
			Case Enums.ToolOption.Refresh : buttonText = "Refresh"
			Case Enums.ToolOption.Help : buttonText = "Help"
			Case Enums.ToolOption.Print : buttonText = "Print"
			Case Enums.ToolOption.Run : buttonText = "Run"
			Case Enums.ToolOption.Email : buttonText = "Email"
			Case Enums.ToolOption.Save : buttonText = "Save"
			Case Enums.ToolOption.Pdf : buttonText = "Pdf"
			Case Enums.ToolOption.Import : buttonText = "Import"
			Case Enums.ToolOption.Backup : buttonText = "Backup"
			Case Enums.ToolOption.Restore : buttonText = "Restore"
			Case Enums.ToolOption.Create : buttonText = "Create"
			Case Enums.ToolOption.ImportCSV : buttonText = "Import CSV"
			Case Enums.ToolOption.ClearData : buttonText = "Clear Data"
			Case Enums.ToolOption.Adept : buttonText = "Adept"
			Case Enums.ToolOption.Sage50 : buttonText = "Sage50"
			Case Enums.ToolOption.Filter : buttonText = "Filter"
			Case Enums.ToolOption.Compact : buttonText = "Compact"
			Case Enums.ToolOption.Erase : buttonText = "Erase"
			Case Enums.ToolOption.Network : buttonText = "Network"
			Case Enums.ToolOption.Map : buttonText = "Map"
			Case Enums.ToolOption.Change : buttonText = "Change"
			Case Enums.ToolOption.ZoomIn : buttonText = "Zoom In"
			Case Enums.ToolOption.ZoomOut : buttonText = "Zoom Out"
			' An explicit image is needed here because the caption "Find" would resolve to
			' "Find.png", the small image the search button uses.
			Case Enums.ToolOption.Find32 : buttonText = "Find" : buttonImage = Vbl.LoadResourceBmp("Find32.png")
			Case Enums.ToolOption.DailyUpdate : buttonText = "Update" : buttonImage = Vbl.LoadResourceBmp("DailyUpdate.png")
			Case Enums.ToolOption.Credit : buttonText = "Credit"
			Case Enums.ToolOption.ExportCSV : buttonText = "Export CSV"
			Case Enums.ToolOption.ReadKeyfob : buttonText = "Read Fob" : buttonImage = Vbl.LoadResourceBmp("Keyfob.png")
			Case Enums.ToolOption.EditKeyfob : buttonText = "Edit Fob" : buttonImage = Vbl.LoadResourceBmp("EditFob.png")
			' Both this option and Daily Update show "Update", so each names its own image rather
			' than sharing the text based file name.
			Case Enums.ToolOption.UpdateKeyfob : buttonText = "Update" : buttonImage = Vbl.LoadResourceBmp("UpdateFob.png")
			Case Enums.ToolOption.Settings : buttonText = "Settings"
			Case Enums.ToolOption.Toggle : buttonText = "Toggle"
			Case Enums.ToolOption.Paypal : buttonText = "Paypal"
			Case Enums.ToolOption.Rename : buttonText = "Rename"
			Case Enums.ToolOption.Jobs : buttonText = "Jobs"
			Case Enums.ToolOption.TakePhoto : buttonText = "Take Photo"
		End Select
		' This fallback runs only when no case above assigned an image, which depends on the
		' caller passing image as Nothing.
		If buttonImage Is Nothing Then buttonImage = Vbl.LoadResourceBmp(buttonText.Replace(" ", "") & ".png")
	End Sub

	''' <summary>
	''' Gives the caption for the options that put a form into an editing mode; any other option,
	''' including the navigation ones, returns "Unknown".
	''' </summary>
	Public Shared Function EditModeText(ByVal toolOpt As Enums.ToolOption) As String
		' Purpose : Returns tool button text for the supplied option
		Select Case toolOpt
			Case Enums.ToolOption.Insert : EditModeText = "Insert"
			Case Enums.ToolOption.Edit : EditModeText = "Edit"
			Case Enums.ToolOption.Copy : EditModeText = "Copy"
			Case Enums.ToolOption.Delete : EditModeText = "Delete"
			Case Enums.ToolOption.ImportCSV : EditModeText = "Import CSV"
			Case Enums.ToolOption.ExportCSV : EditModeText = "Export CSV"
			Case Else : EditModeText = "Unknown"
		End Select
	End Function


	' Search Control Setup
	Public Shared Sub SetupSearch(ByVal form As Form, ByVal toolStrip As ToolStrip, ByVal panSearch As Panel, ByVal smbSearch As SmartBox, ByVal btnSearch As Button)
		' Purpose : Setup Controls For Searching
		Dim ToolTip As System.Windows.Forms.ToolTip
		ToolTip = New ToolTip
		ToolTip.IsBalloon = True

		' Init
		Dim srcPanLeft As Integer = 1
		Dim srcPanLeftEx As Integer = 3
		Dim srcPanWidth As Integer = 163
		Dim srcPanHeight As Integer = 57

		' The panel matches the height of the first tool strip item and spans four item widths
		' plus 5, so with 40 wide buttons it is 165 wide; the strip must already hold at least one
		' item.
		srcPanHeight = toolStrip.Items(0).Height
		srcPanWidth = toolStrip.Items(0).Width * 4 + 5
		' Centres the 21 high text box vertically: a 57 high panel gives (57 - 21) \ 2 - 1 = 17.
		Dim ctrlTop As Integer = (srcPanHeight - 21) \ 2 - 1

		' Setup Panel Properties
		With panSearch
			.Name = "PanSearch"
			.Controls.Add(smbSearch)
			.Controls.Add(btnSearch)
			.BorderStyle = BorderStyle.FixedSingle
			' The panel sits at top 1 and left 3, over the start of the tool strip, and stays
			' hidden until shown elsewhere.
			.Top = srcPanLeft
			.Left = srcPanLeftEx
			.Width = srcPanWidth
			.Height = srcPanHeight
			.Visible = False
			form.Controls.Add(panSearch)
		End With

		With smbSearch
			.Name = "SmbSearch"
			.Top = ctrlTop
			.Left = 4
			' The box leaves 31 pixels for the 22 pixel button that follows it, so with a 165 wide
			' panel the box is 134 wide and the button starts at 138.
			.Width = srcPanWidth - 31
			.Height = 21
			.MaxLength = 20
			.CharacterCasing = Enums.SmartBoxCharacterCasing.Upper
			.HideButton = True
			ToolTip.SetToolTip(smbSearch, "Enter The Text To Search For")
		End With

		With btnSearch
			.Name = "BtnSearch"
			.Top = ctrlTop - 1
			.Left = smbSearch.Left + smbSearch.Width
			.Width = 22
			.Height = 22
			.Cursor = Cursors.Hand
			.Image = Vbl.LoadResourceBmp("Find.png")
			ToolTip.SetToolTip(btnSearch, "Search For This Text")
		End With
	End Sub


	' Status Bar Setup
	Public Shared Sub SetupStatusBar(ByVal form As Form, ByRef statusBar As StatusBar, ByRef statusText As StatusBarPanel)
		' Purpose : Setup Status Bar And Panels
		SetupStatusBar(form, statusBar, statusText, Nothing, Nothing)
	End Sub

	Public Shared Sub SetupStatusBar(ByVal form As Form, ByRef statusBar As StatusBar, ByRef statusText As StatusBarPanel, ByRef statusMode As StatusBarPanel)
		' Purpose : Setup Status Bar And Panels
		SetupStatusBar(form, statusBar, statusText, statusMode, Nothing)
	End Sub

	''' <summary>
	''' This overload is chosen over the one with a status mode panel by the type of the fourth
	''' argument, a SmartProgressBar rather than a StatusBarPanel.
	''' </summary>
	Public Shared Sub SetupStatusBar(ByVal form As Form, ByRef statusStrip As StatusBar, ByRef statusText As StatusBarPanel, ByRef progressBar As SmartProgressBar)
		' Purpose : Setup Status Bar And Panels
		SetupStatusBar(form, statusStrip, statusText, Nothing, progressBar)
	End Sub

	''' <summary>
	''' The optional mode panel and progress bar are built only when the caller passes a non Nothing
	''' reference; that object is then replaced by a new one, so callers pass any instance purely as
	''' a flag and the shorter overloads pass Nothing to skip them.
	''' </summary>
	Public Shared Sub SetupStatusBar(ByVal form As Form, ByRef statusBar As StatusBar, ByRef statusText As StatusBarPanel, ByRef statusMode As StatusBarPanel, ByRef progressBar As SmartProgressBar)
		' Purpose : Setup Status Bar And Panels
		Dim borderSize As Integer = 3

		' Setup Status Bar
		form.Controls.Remove(statusBar)
		statusBar = New StatusBar
		With statusBar
			.Name = "StatusBar"
			.AutoSize = True
			.Font = form.Font
			.Height = 21
			.Visible = True
			.ShowPanels = True
			.SizingGrip = False
			If form.FormBorderStyle = FormBorderStyle.Sizable Then
				.SizingGrip = True
				' On a sizable form the border is half the gap between outer and client width, for
				' example (816 - 800) \ 2 = 8; other styles keep 3.
				borderSize = (form.Width - form.ClientSize.Width) \ 2
			End If
		End With
		form.Controls.Add(statusBar)

		' Setup Status Text Panel
		Dim statusModeWidth As Integer = 0
		statusText = New StatusBarPanel
		With statusText
			.Name = "StatusText"
			.AutoSize = StatusBarPanelAutoSize.Spring
			.BorderStyle = StatusBarPanelBorderStyle.None
		End With
		statusBar.Panels.Add(statusText)

		' Setup Optional Status Mode Panel
		statusModeWidth = 0
		If statusMode IsNot Nothing Then
			statusMode = New StatusBarPanel
			statusModeWidth = 52
			With statusMode
				.Name = "StatusMode"
				.Width = statusModeWidth
				.BorderStyle = StatusBarPanelBorderStyle.None
				.Alignment = HorizontalAlignment.Center
			End With
			statusBar.Panels.Add(statusMode)
		End If

		' Setup Optional Progress Bar
		form.Controls.Remove(progressBar)
		' The old bar is taken off the form first, so repeated calls do not leave a stale bar
		' behind.
		If progressBar IsNot Nothing Then
			progressBar = New SmartProgressBar
			With progressBar
				.Name = "ProgressBar"
				.Visible = False
				.AutoSize = False
				.Height = 18
				.Width = 132
				' Places the bar at the bottom right above the status text: a form 816 wide with
				' border 8 gives a left of 816 - 132 - 16 - 13 = 655; sizable forms shift it 10
				' lower.
				.Left = form.Width - .Width - borderSize * 2 - 13
				.Top = form.Height - .Height - SystemInformation.CaptionHeight - borderSize * 2 - 11
				If form.FormBorderStyle = FormBorderStyle.Sizable Then
					.Top += 10
				End If
				form.Controls.Add(progressBar)
				' Bringing it to the front keeps the bar drawn over the status bar it overlaps.
				form.Controls("ProgressBar").BringToFront()
			End With
		End If
	End Sub

	''' <summary>
	''' Builds one hidden button through SetupButtons from a single element option array left at the
	''' enum's default value, and returns it through btnAbort.
	''' </summary>
	Public Shared Sub SetupAbortButton(ByVal form As Form, ByRef btnAbort As Button)
		' Purpose : Setup The Edit Buttons
		Dim btnOps(0) As Button
		Dim ops(0) As Enums.EditButton
		SetupButtons(form, btnOps, ops, False)
		btnAbort = btnOps(0)
	End Sub

	''' <summary>
	''' Both arrays must have the same length. Buttons are created from the last element to the
	''' first, so the last option sits rightmost and each earlier one is placed 67 pixels further
	''' left, forming a right aligned row above the status bar.
	''' </summary>
	Public Shared Sub SetupButtons(ByVal form As Form, ByRef btnEditOp() As Button, ByRef buttonOps() As Enums.EditButton, ByVal visible As Boolean)
		' Purpose : Setup The Edit Buttons
		' Get Height Of The Status Bar If It Exists
		Dim statusHeight As Integer = 0
		Dim statusBar As StatusBar = form.Controls("StatusBar")
		If statusBar IsNot Nothing Then
			statusHeight = statusBar.Height
		End If

		' Setup Button Top And The Left Of The First Button
		Dim borderSize As Integer = 3
		If form.FormBorderStyle = FormBorderStyle.Sizable Then
			borderSize = (form.Width - form.ClientSize.Width) \ 2
		End If


		' For a form 600 high with a 21 high status bar, a caption height of 23 and a border of 3,
		' top is 600 - 21 - 23 - 23 - 6 - 13 = 514, and left for a 600 wide form is 600 - 6 - 67 -
		' 12 = 515; sizable forms add 10 to both.
		Dim btnTop As Integer = form.Height - statusHeight - 23 - SystemInformation.CaptionHeight - borderSize * 2 - 13
		Dim btnLeft As Integer = form.Width - borderSize * 2 - 67 - 12
		If form.FormBorderStyle = FormBorderStyle.Sizable Then
			btnTop += 10
			btnLeft += 10
		End If

		' Add Buttons
		Dim I As Integer
		For I = btnEditOp.GetUpperBound(0) To 0 Step -1
			form.Controls.Remove(btnEditOp(I))
			btnEditOp(I) = New Button
			With btnEditOp(I)
				' As on the tool strip, the name holds the option's numeric value so
				' EnableControls can identify Ok and Apply.
				.Name = buttonOps(I)
				.Visible = visible
				.Height = 23
				.Width = 67
				.Top = btnTop
				.Left = btnLeft
				btnLeft -= 67
				Select Case buttonOps(I)
					Case Enums.EditButton.Abort : .Text = "&Abort"
					' Ok and Apply start disabled for restricted users, and EnableControls keeps
					' them that way.
					Case Enums.EditButton.Ok : .Text = "&Ok" : If Common.USERLEVEL = Enums.SecurityLevel.Restricted Then .Enabled = False
					Case Enums.EditButton.Apply : .Text = "&Apply" : If Common.USERLEVEL = Enums.SecurityLevel.Restricted Then .Enabled = False
					Case Enums.EditButton.Cancel : .Text = "&Cancel"
					Case Enums.EditButton.Back : .Text = "&Back"
					Case Enums.EditButton.Quit : .Text = "&Quit"
					Case Enums.EditButton.Edit : .Text = "&Edit"
					Case Enums.EditButton.Create : .Text = "&Create"
					Case Enums.EditButton.Cost : .Text = "&Cost"
					Case Enums.EditButton.Send : .Text = "&Send"
					Case Enums.EditButton.Contacts : .Text = "C&ontacts"
				End Select
			End With
			form.Controls.Add(btnEditOp(I))
		Next
	End Sub


	' Form Control Utilities
	Public Shared Sub EnableControls(ByVal toolStrip As ToolStrip, ByVal btnEditOp() As Button, ByVal statusMode As StatusBarPanel, ByVal enable As Boolean)
		' Purpose : Enable Or Disable The Controls And Toolbar
		' Init
		Const BUSY As Boolean = False
		' The constants let the Select read as Busy (False) and Ready (True); disabling shows the
		' busy message and enabling clears it.
		Const READY As Boolean = True

		' Update Status, Enable Controls
		Select Case enable
			' statusMode and toolStrip are used without a Nothing check, so the form needs a mode
			' panel from the SetupStatusBar overloads that accept one; only btnEditOp may be
			' Nothing.
			Case BUSY : statusMode.Text = "Busy, Please Wait..."
			Case READY : statusMode.Text = ""
		End Select
		toolStrip.Enabled = enable

		If btnEditOp IsNot Nothing Then
			For I As Integer = 0 To btnEditOp.GetUpperBound(0)
				' Restricted users keep Ok and Apply disabled whatever the value of enable.
				If Common.USERLEVEL = Enums.SecurityLevel.Restricted AndAlso (CType(btnEditOp(I).Name, Enums.EditButton) = Enums.EditButton.Ok OrElse CType(btnEditOp(I).Name, Enums.EditButton) = Enums.EditButton.Apply) Then
					' Disable Ok And Apply Buttons For Restricted Users
					btnEditOp(I).Enabled = False
				Else
					' Every other button simply follows the enable flag.
					btnEditOp(I).Enabled = enable
				End If
			Next
		End If

		' Update The Form
		Application.DoEvents()
	End Sub

	Public Shared Sub SetupSmartList(ByRef frm As Form, ByVal smlList As SmartList, ByVal toolStrip As ToolStrip, ByVal statusBar As StatusBar)
		' Purpose : Setup The SmartList Control
		frm.Controls.Add(smlList)

		' Setup SmartList
		With smlList
			.Name = "SmlList"
			toolStrip.Invalidate()
			' The list starts 3 pixels below the first tool strip item and leaves 25 pixels at the
			' bottom for the status bar.
			.Top = toolStrip.Items(0).Height + 3
			.Left = 3
			.Width = frm.ClientSize.Width - 7
			.Height = frm.ClientSize.Height - .Top - 25
			.Visible = True
		End With
	End Sub


	' Setup The Edit Panel
	Public Shared Sub SetupEditPanel(ByVal form As Form, ByRef panel As Panel, ByVal visible As Boolean)
		' Purpose : Setup The Edit Panel

		' Get Height Of The Status Bar If It Exists
		Dim statusHeight As Integer = 0
		' Without a status bar the height calculation below uses 0 for it.
		Dim statusBar As StatusBar = form.Controls("StatusBar")
		If statusBar IsNot Nothing Then
			statusHeight = statusBar.Height
		End If

		' Setup Edit Panel
		With panel
			.BorderStyle = BorderStyle.None
			.Visible = visible
			.Top = 0
			Dim toolStrip As ToolStrip = form.Controls("ToolStrip")
			If toolStrip IsNot Nothing Then
				' With no tool strip the panel starts at the top of the form; otherwise it sits 2
				' pixels below the first item.
				.Top = toolStrip.Items(0).Height + 2
			End If
			Dim borderWidth As Integer = 3
			If form.FormBorderStyle = FormBorderStyle.Sizable Then
				borderWidth = (form.Width - form.ClientSize.Width) \ 2
			End If
			.Left = 3
			.Width = form.Width - borderWidth * 2 - 10
			' Leaves room for the 23 high button row and a 12 pixel margin; for example 600 - 23
			' caption - 59 top - 6 border - 21 status - 23 - 12 gives 456.
			.Height = form.Height - SystemInformation.CaptionHeight - .Top - borderWidth * 2 - statusHeight - 23 - 12
		End With
	End Sub

	Public Shared Sub SetupTabControl(ByRef form As Form, ByVal tabControl As TabControl)
		' Purpose : Setup The Tab Control
		form.Invalidate()
		' The panel is looked up among the form's direct controls, so a missing "PanEdit" there
		' makes the width line fail.
		Dim panEdit As Panel = form.Controls("PanEdit")
		With tabControl
			.Top = 1
			.Left = 0
			.Width = panEdit.Width - 4
			.Height = panEdit.Height - 4
		End With
	End Sub

	' General Form Functions
	Public Shared Sub ColorGroupBox(ByVal frm As Form)
		' Purpose : Renders The Title Of The Frames On A Form In Color
		Dim titleClr As Color

		' Init
		titleClr = Color.FromArgb(0, 70, 213)

		' Set Color Of Titles
		Dim ctls As Control()
		' The list includes nested controls, so group boxes inside panels or tab pages are
		' coloured too.
		ctls = GetChildControls(frm)
		For Each Ctl As Control In ctls
			If TypeOf Ctl Is GroupBox Then
				Ctl.ForeColor = titleClr
			Else
				' Any other control that already has exactly the title colour is reset to the
				' standard text colour, so only group boxes keep it.
				If Ctl.ForeColor = titleClr Then Ctl.ForeColor = Color.FromKnownColor(KnownColor.ControlText)
			End If
		Next
	End Sub

	''' <summary>
	''' The one argument form always makes every button visible.
	''' </summary>
	Public Shared Sub ButtonVisible(ByVal btn() As Button)
		ButtonVisible(btn, True)
	End Sub

	Public Shared Sub ButtonVisible(ByVal btn() As Button, ByVal visible As Boolean)
		' Purpose : Sets The Visible State Of Supplied Button
		For I As Integer = 0 To btn.GetUpperBound(0)
			btn(I).Visible = visible
		Next
	End Sub

	Public Shared Sub ChildGroupBoxesVisible(ByVal parentCtrl As Control, ByVal visible As Boolean)
		' Purpose : Sets The Group Boxes Visible Or Not Visible
		Dim ctls As Control()
		' Nested group boxes are found as well, since GetChildControls walks the whole tree.
		ctls = GetChildControls(parentCtrl)
		For Each Ctl As Control In ctls
			If TypeOf Ctl Is GroupBox Then
				Ctl.Visible = visible
			End If
		Next
	End Sub

	<Obsolete("Use The IXRORIO.Controls.SmartProgressBar Version Instead")>
	Public Shared Sub ZeroProgressBar(ByVal progressBar As System.Windows.Forms.ProgressBar, ByVal maximum As Integer)
		' A maximum of zero or less leaves the bar untouched, including its visibility.
		If maximum > 0 Then
			progressBar.Minimum = 0
			progressBar.Maximum = maximum
			progressBar.Value = 0
			progressBar.Visible = True
			Application.DoEvents()
		End If
	End Sub

	Public Shared Sub ZeroProgressBar(ByVal progressBar As SmartProgressBar, ByVal maximum As Integer)
		' Setup The Progress Bar
		If maximum > 0 Then
			progressBar.CustomDraw = True
			progressBar.ForeColor = System.Drawing.SystemColors.Highlight
			progressBar.Minimum = 0
			progressBar.Maximum = maximum
			progressBar.Value = 0
			progressBar.Visible = True
			' DoEvents lets the reset bar repaint before the caller starts a long loop.
			Application.DoEvents()
		End If
	End Sub

	''' <summary>
	''' Returns descendants depth first, each child followed by all of its own children; the
	''' starting control itself is not included.
	''' </summary>
	Public Shared Function GetChildControls(ByVal Ctrl As Control) As Control()
		Dim childCtls As New ArrayList
		For Each ChildCtl As Control In Ctrl.Controls
			childCtls.Add(ChildCtl)
			childCtls.AddRange(GetChildControls(ChildCtl))
		Next
		Return CType(childCtls.ToArray(GetType(Control)), Control())
	End Function

	Public Shared Sub MouseMove()
		' Purpose : Move The Mouse Pointer
		MouseMove(Nothing, Nothing)
	End Sub

	''' <summary>
	''' A pair summing to zero, including the 0,0 that the Nothing arguments give, becomes a
	''' relative nudge of 1,1; any other pair, such as 5 and -5 not included, is sent with the
	''' absolute flag added.
	''' </summary>
	Public Shared Sub MouseMove(ByVal X As Integer, ByVal Y As Integer)
		' Purpose : Move The Mouse To The Specified Location
		Dim mouseEventFlags As Integer = Api32.MOUSEEVENTF_MOVE
		If X + Y = 0 Then
			' Move Slightly To Make Visible
			X = 1 : Y = 1
		Else
			mouseEventFlags += Api32.MOUSEEVENTF_ABSOLUTE
		End If
		Api32.mouse_event(mouseEventFlags, X, Y, 0, 0)
	End Sub

	Public Shared Sub MouseClick()
		' Purpose : Simulate The Pressing Of The Left Mouse Button
		MouseClick(False)
	End Sub

	''' <summary>
	''' A down event followed by an up event makes one full click at the pointer's current position;
	''' Nothing passes 0 for both coordinates.
	''' </summary>
	Public Shared Sub MouseClick(ByVal rightButton As Boolean)
		' Purpose : Simulate The Pressing Of The Mouse Button
		If rightButton Then
			Api32.mouse_event(Api32.MOUSEEVENTF_RIGHTDOWN, Nothing, Nothing, 0, 0)
			Api32.mouse_event(Api32.MOUSEEVENTF_RIGHTUP, Nothing, Nothing, 0, 0)
		Else
			Api32.mouse_event(Api32.MOUSEEVENTF_LEFTDOWN, Nothing, Nothing, 0, 0)
			Api32.mouse_event(Api32.MOUSEEVENTF_LEFTUP, Nothing, Nothing, 0, 0)
		End If
	End Sub

	Public Shared Sub CantReadSelectedMsg()
		' Purpose : Inform User Of Inability To Read
		MsgBox("Cannot Read The Selected Record. The Most Likely Cause Is That" & vbCr & _
					 "It Has Been Deleted By Another User Since You Opened This Form", _
					 MsgBoxStyle.Critical Or MsgBoxStyle.OkOnly, Common.OEMNAME)
	End Sub

	''' <summary>
	''' Each supported control type is reset to an empty state; a combo box goes back to its first
	''' item and one with no items is left as it is.
	''' </summary>
	Public Shared Sub ClearControls(ByVal parent As Control)
		' Purpose : Clear The Data In The Controls
		Dim ctls() As Control = GetChildControls(parent)
		For Each Ctl As Control In ctls
			If TypeOf Ctl Is SmartBox Then
				Ctl.Text = ""

			ElseIf TypeOf Ctl Is SmartPicker Then
				CType(Ctl, SmartPicker).Display(Nothing)

			ElseIf TypeOf Ctl Is TextBox Or TypeOf Ctl Is RichTextBox Then
				Ctl.Text = ""

			ElseIf TypeOf Ctl Is CheckBox Then
				CType(Ctl, CheckBox).Checked = False

			ElseIf TypeOf Ctl Is SmartPicker Then
				CType(Ctl, SmartPicker).Display(Nothing)

			ElseIf TypeOf Ctl Is ComboBox Then
				With CType(Ctl, ComboBox)
					If .Items.Count > 0 Then
						.SelectedIndex = 0
					End If
				End With

			ElseIf TypeOf Ctl Is RadioButton Then
				CType(Ctl, RadioButton).Checked = False

			ElseIf TypeOf Ctl Is PictureBox Then
				CType(Ctl, PictureBox).Image = Nothing

			ElseIf TypeOf Ctl Is SmartList Then
				CType(Ctl, SmartList).Items.Clear()

			ElseIf TypeOf Ctl Is DataGridView Then
				' Clear All Cells
				Dim grd As DataGridView = CType(Ctl, DataGridView)
				' A grid whose Tag holds "PRESERVE" keeps its values; otherwise rows stay in place
				' and only cell values are cleared.
				If grd.Tag IsNot "PRESERVE" Then
					For Y As Integer = 0 To grd.Rows.Count - 1
						For X As Integer = 0 To grd.Columns.Count - 1
							' The column's type name picks the reset value: False for check box
							' columns, Nothing for image columns and an empty string for all
							' others.
							Select Case grd.Columns(X).GetType.ToString
								Case "System.Windows.Forms.DataGridViewCheckBoxColumn"
									grd.Rows(Y).Cells(X).Value = False
								Case "System.Windows.Forms.DataGridViewImageColumn"
									grd.Rows(Y).Cells(X).Value = Nothing
								Case Else
									grd.Rows(Y).Cells(X).Value = ""
							End Select
						Next
					Next
				End If
			End If
		Next
	End Sub
End Class
