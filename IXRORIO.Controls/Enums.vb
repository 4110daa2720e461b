''' <summary>
''' Members take default values in declaration order from 0 unless given one, so inserting a member
''' changes the number of every member after it.
''' </summary>
Public Module Enums

	Public Enum DGVColumnType
		SmartBox
		SmartPicker
		CheckBox
		ItComboBox
		TextBox
		FolderBox
		SmartComboBox
		DisableButton
	End Enum

	Public Enum DGVSpecial
		None
		DayNamesInRowHeader
		RoundingGridHeaders
		NumbersInRowHeaders
		NumberEvery4thLine
	End Enum

	'Change the width of the colourhighlighter control when one of these is selected.
	Public Enum ReportWidth
		''' <summary>
		''' These values are explicit, so their order does not matter, but changing a number changes
		''' the width applied.
		''' </summary>
		None = 0
		Narrow = 80
		Portrait = 130
		Landscape = 189
	End Enum

	Public Enum Edge
		None
		Right
		Left
		Top
		Bottom
		TopLeft
	End Enum

	'After each Baud constant is the actual device baud value.
	'Probably I should have used integers and a case statement
	'somewhere, but VB2008 doesn't give useful case error
	'messages - just returns -1. 5 minutes of trying to find
	'the problem persuaded me different.
	Public Enum Baud
		''' <summary>
		''' Members take default values 0 to 11 and not the device rate: CInt(Baud.Baud9600) is 5,
		''' not 9600.
		''' </summary>
		Baud110		 '110
		Baud300		 '300
		Baud600		 '600
		Baud1200		'1200
		Baud2400		'2400
		Baud9600		'9600
		Baud14400	   '14400
		Baud19200	   '19200
		Baud28800	   '28800
		Baud38400	   '38400
		Baud57600	   '57600
		Baud115200	   '115200
	End Enum

	Public Enum SecurityLevel
		Supervisor
		User
		Restricted
		Engineer
	End Enum

	Public Enum StandardSound
		Buzzer
	End Enum

	Public Enum EditButton
		Abort
		Ok
		Apply
		Cancel
		Back
		Quit
		Edit
		Create
		Cost
		Send
		Contacts
	End Enum

	'dd/mm/yy (excludes any letters, unlike Local.ShortDateString)
	'dd/mmm/yyyy
	'dd/mmm/yyyy hh:mm
	'dd/mmm/yyyy hh:mm:ss
	'DDD dd/mmm/yyyy
	'DDD dd/mmm/yyyy hh:mm
	'DDD dd/mmm/yyyy hh:mm:ss
	'DDD dd/mm/yyyy
	'DDD dd/mm/yyyy hh:mm
	'DDD dd/mm/yyyy hh:mm:ss
	'DDD dd/mm/yy
	'yyyy/mm/dd hh:mm:ss
	'dd/mmm/yy
	'mmm/yyyy
	'dd/mm/yyyy
	'mm/dd/yyyy
	'DDD dd/mm/yy hh:mm
	'DDD dd/mm/yy hh:mm:ss
	'hh:mm
	'hh:mm:ss
	'mm/dd/yyyy hh:mm
	'mm/dd/yyyy hh:mm:ss
	Public Enum DateFmt
		''' <summary>
		''' Each comment line above matches the member at the same position. Add new formats at the
		''' end so existing numeric values stay the same.
		''' </summary>
		ddMMyy
		ddMMMyyyy
		ddMMMyyyyHHmm
		ddMMMyyyyHHmmss
		DDDddMMMyyyy
		DDDddMMMyyyyHHmm
		DDDddMMMyyyyHHmmss
		DDDddMMyyyy
		DDDddMMyyyyHHmm
		DDDddMMyyyyHHmmss
		DDDddMMyy
		yyyyMMddHHmmss
		ddMMMyy
		MMMyyyy
		ddMMyyyy
		MMddyyyy
		DDDddMMyyHHmm
		DDDddMMyyHHmmss
		HHmm
		HHmmss
		MMddyyyyHHmm
		MMddyyyyHHmmss
	End Enum

	Public Enum NetworkJoinStatus
		Unknown
		UnJoined
		Workgroup
		Domain
	End Enum

	Public Enum ToolOption
		None
		First
		''' <summary>
		''' Bracketed because Next is a Visual Basic keyword; the same applies to Erase.
		''' </summary>
		[Next]
		Prev
		Last
		Search
		Separator
		Insert
		Edit
		Copy
		Delete
		Refresh
		Help
		Print
		Run
		Email
		Save
		Pdf
		Import
		Backup
		Restore
		Create
		ImportCSV
		ClearData
		Adept
		Sage50
		Filter
		Compact
		[Erase]
		Network
		Map
		Change
		ZoomIn
		ZoomOut
		Find32
		DailyUpdate
		Credit
		ExportCSV
		ReadKeyfob
		EditKeyfob
		UpdateKeyfob
		Settings
		Toggle
		Paypal
		Rename
		Jobs
		TakePhoto
	End Enum

	Public Enum ChartStyle
		Line
		Curve
	End Enum

	'Smartbox types
	Public Enum SmartBoxInputType
		StringBox
		NumberBox
		TimeBox
		FolderBox
		HoursBox
	End Enum

	'  WTS_INFO_CLASS enumeration defines the information to query
	'  using the WTSQuerySessionInformation function.
	Public Enum WTS_INFO_CLASS
		''' <summary>
		''' Passed as a number to WTSQuerySessionInformation, so this order from 0 must match the
		''' Windows numbering. WTSClientAddress is 14.
		''' </summary>
		WTSInitialProgram
		WTSApplicationName
		WTSWorkingDirectory
		WTSOEMId
		WTSSessionId
		WTSUserName
		WTSWinStationName
		WTSDomainName
		WTSConnectState
		WTSClientBuildNumber
		WTSClientName
		WTSClientDirectory
		WTSClientProductId
		WTSClientHardwareId
		WTSClientAddress
		WTSClientDisplay
		WTSClientProtocolType
		WTSIdleTime
		WTSLogonTime
		WTSIncomingBytes
		WTSOutgoingBytes
		WTSIncomingFrames
		WTSOutgoingFrames
		WTSClientInfo
		WTSSessionInfo
		WTSSessionInfoEx
		WTSConfigInfo
		WTSValidationInfo
		WTSSessionAddressV4
		WTSIsRemoteSession
	End Enum

	Public Enum WTS_CONNECTSTATE_CLASS
		''' <summary>
		''' Read straight from native session data, so the order must match Windows. WTSDisconnected
		''' is 4.
		''' </summary>
		WTSActive                  ' User logged on to WinStation
		WTSConnected               ' WinStation connected to client
		WTSConnectQuery            ' In the process of connecting to client
		WTSShadow                  ' Shadowing another WinStation
		WTSDisconnected            ' WinStation logged on without client
		WTSIdle                    ' Waiting for client to connect
		WTSListen                  ' WinStation is listening for connection
		WTSReset                   ' WinStation is being reset
		WTSDown                    ' WinStation is down due to error
		WTSInit                    ' WinStation in initialization
	End Enum

	Public Enum SmartPickerInputType
		''' <summary>
		''' These names repeat DateFmt names but the numbers differ: ddMMMyyyy is 0 here and 1 in
		''' DateFmt, so do not cast between the two enums.
		''' </summary>
		ddMMMyyyy
		ddMMMyyyyHHmm
		ddMMMyyyyHHmmss
		MMMyyyy
	End Enum

	Public Enum SmartBoxCharacterCasing
		Normal
		Capitalise
		Upper
		Lower
	End Enum

	Public Enum SQLAuthentication
		Windows
		SqlServer
	End Enum

	Public Enum FillWith
		Normal
		InstalledPrinters
		EmailMethod
		SMTPDeliveryMethod
		KnownColors
		SQLAuthentication
		SQLServerNames
		Countries
		CurrencyCodes
	End Enum

End Module
