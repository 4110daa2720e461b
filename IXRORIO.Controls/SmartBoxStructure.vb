' Holds the settings a SmartBox applies to its own behaviour: input type, casing, alignment,
' length and numeric limits, colours and folder-browser options. The three shorter constructors
' each forward to the seven-argument one, which stores the given values and then fills in defaults
' for the chosen input type. Any field it does not set, such as FocusColor, Multiline or
' ScrollBars, keeps the structure's zero or empty default.
Imports System.Runtime.InteropServices

''' <summary>
''' Used with SmartBox to store instructions on how its contents should behave
''' </summary>
''' <remarks></remarks>
<StructLayout(LayoutKind.Auto)>
Public Structure SmartBoxStructure

	Dim BoxType As Enums.SmartBoxInputType
	Dim CharacterCasing As Enums.SmartBoxCharacterCasing
	Dim RightToLeft As RightToLeft
	Dim TextAlign As HorizontalAlignment
	Dim MaxLength As Integer
	Dim DecimalPlaces As Integer
	Dim MinimumValue As Decimal
	Dim MaximumValue As Decimal
	Dim MustMakeEntry As Boolean
	Dim HideButton As Boolean
	Dim PadLeadingZeros As Boolean
	Dim ShowZero As Boolean
	Dim Warn50Mins As Boolean
	Dim [ReadOnly] As Boolean
	Dim Multiline As Boolean
	Dim UseSystemPasswordChar As Boolean
	Dim BrowserTitle As String
	Dim ShowNewFolderButton As Boolean

	Dim NormalColor As System.Drawing.Color
	Dim FocusColor As System.Drawing.Color

	Dim ScrollBars As ScrollBars

	Public Sub New(ByVal boxType As Enums.SmartBoxInputType,
				   ByVal maxLength As Integer)

		' Text-style box with no numeric limits: decimal places, minimum and maximum are all 0,
		' and there is no browser title.
		Me.New(boxType, maxLength, 0, 0, 0, Nothing, False)
	End Sub

	Public Sub New(ByVal boxType As Enums.SmartBoxInputType,
				   ByVal maxLength As Integer,
				   ByVal browserTitle As String,
				   ByVal showNewFolderButton As Boolean)

		' Nothing passed for the Integer decimalPlaces becomes 0, so a folder box ends up with the
		' same zero numeric limits as the overload above.
		Me.New(boxType, maxLength, Nothing, 0, 0, browserTitle, showNewFolderButton)

	End Sub

	'Sets various box manipulations based on the BoxType
	Public Sub New(ByVal boxType As Enums.SmartBoxInputType,
				   ByVal maxLength As Integer,
				   ByVal decimalPlaces As Integer,
				   ByVal minimumValue As Decimal,
				   ByVal maximumValue As Decimal)

		' Nothing for the Boolean argument becomes False, and the title is only kept for FolderBox
		' anyway.
		Me.New(boxType, maxLength, decimalPlaces, minimumValue, maximumValue, Nothing, Nothing)

	End Sub

	'Sets various box manipulations based on the BoxType
	Public Sub New(ByVal boxType As Enums.SmartBoxInputType,
				   ByVal maxLength As Integer,
				   ByVal decimalPlaces As Integer,
				   ByVal minimumValue As Decimal,
				   ByVal maximumValue As Decimal,
				   ByVal browserTitle As String,
				   ByVal showNewFolderButton As Boolean)

		'SetDefault values here

		Me.BoxType = boxType
		Me.MaxLength = maxLength
		Me.DecimalPlaces = decimalPlaces
		Me.MinimumValue = minimumValue
		Me.MaximumValue = maximumValue
		NormalColor = System.Drawing.Color.FromKnownColor(System.Drawing.KnownColor.Window) 'control normal
		RightToLeft = RightToLeft.No

		' Number, time and hours boxes are right-aligned with the button hidden. Only HoursBox
		' sets Warn50Mins. There is no Case Else, so any other value keeps TextAlign at its
		' default of Left.
		Select Case Me.BoxType
			Case Enums.SmartBoxInputType.FolderBox
				CharacterCasing = Enums.SmartBoxCharacterCasing.Normal
				TextAlign = HorizontalAlignment.Left
				Me.BrowserTitle = browserTitle
				Me.ShowNewFolderButton = showNewFolderButton

			Case Enums.SmartBoxInputType.StringBox
				CharacterCasing = Enums.SmartBoxCharacterCasing.Normal
				TextAlign = HorizontalAlignment.Left

			Case Enums.SmartBoxInputType.NumberBox
				TextAlign = HorizontalAlignment.Right
				HideButton = True

			Case Enums.SmartBoxInputType.TimeBox
				TextAlign = HorizontalAlignment.Right
				HideButton = True

			Case Enums.SmartBoxInputType.HoursBox
				TextAlign = HorizontalAlignment.Right
				HideButton = True
				Warn50Mins = True

		End Select

	End Sub

End Structure
