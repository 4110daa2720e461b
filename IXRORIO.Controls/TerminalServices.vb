Imports System.Runtime.InteropServices

Public Class TerminalServices

	''' <summary>
	''' Returns one row per session, skipping disconnected ones unless getAllSessions is True. Every
	''' column is text. On an exception, a row carrying the error text is added after the rows
	''' already read.
	''' </summary>
	Public Shared Function GetInfo(ByVal getAllSessions As Boolean) As DataTable
		' will hold all the WkStation and thier associated user
		Dim RetVal As New DataTable

		With RetVal
			.Columns.Add("WTSSessionId", GetType(String))
			.Columns.Add("WTSConnectState", GetType(String))
			.Columns.Add("WTSWinStationName", GetType(String))
			.Columns.Add("WTSClientAddress", GetType(String))
			.Columns.Add("WTSDomainName", GetType(String))
			.Columns.Add("WTSUserName", GetType(String))
			.Columns.Add("WTSClientDirectory", GetType(String))
			.Columns.Add("WTSInitialProgram", GetType(String))
			.Columns.Add("WTSApplicationName", GetType(String))
			.Columns.Add("WTSErrorText", GetType(String))
		End With
		Dim NewRow As DataRow = RetVal.NewRow

		Try
			' will be a reference of the current Terminal Server
			Dim IntPtr_Server As IntPtr = IntPtr.Zero
			Dim ppSessionInfo As IntPtr = IntPtr.Zero
			Dim pCount As Integer = 0   ' get the number of terminal sessions

			' 0 is the reserved argument and 1 the required version.
			If Api32.WTSEnumerateSessions(IntPtr_Server, 0, 1, ppSessionInfo, pCount) Then
				' get a list of all the sessions on the current Terminal Server

				Dim iNext As Long = CLng(ppSessionInfo)  ' ppSessionInfo acts as an array
				' This is the marshalled size of one entry: 12 bytes on 32-bit and 24 on 64-bit,
				' because of pointer alignment.
				Dim dataSize As Int32 = Marshal.SizeOf(GetType(WTS_SESSION_INFO))
				' loop through each session
				For i As Integer = 0 To pCount - 1

					Dim oWTS_SESSION_INFO As WTS_SESSION_INFO = CType(Marshal.PtrToStructure(New IntPtr(iNext),
						GetType(WTS_SESSION_INFO)), WTS_SESSION_INFO)

					' Advanced before the filter so skipped sessions still move to the next entry.
					iNext += CLng(dataSize)

					'  Possible constants for oState:
					'      Active Disconnected Idle Listen Connected Down Init
					' listing out each user at the current station
					Dim iReturned As UInt32 = 0

					' check if it is a real session or just a connection
					If getAllSessions OrElse oWTS_SESSION_INFO.oState <> WTS_CONNECTSTATE_CLASS.WTSDisconnected Then
						NewRow("WTSSessionId") = oWTS_SESSION_INFO.iSessionID
						NewRow("WTSConnectState") = oWTS_SESSION_INFO.oState
						NewRow("WTSWinStationName") = oWTS_SESSION_INFO.sWinsWorkstationName

						Dim pBuffer As IntPtr = IntPtr.Zero
						' Query the session information
						Dim oWTS_CLIENT_ADDRESS As New WTS_CLIENT_ADDRESS

						' For an IPv4 client the address sits in bAddress(2) to bAddress(5).
						If Api32.WTSQuerySessionInformation(IntPtr_Server, oWTS_SESSION_INFO.iSessionID, WTS_INFO_CLASS.WTSClientAddress, pBuffer, iReturned) Then
							' because this came to us as an IntPtr, get the Address Bytes into a useable structure

							oWTS_CLIENT_ADDRESS = CType(Marshal.PtrToStructure(pBuffer, oWTS_CLIENT_ADDRESS.GetType()), WTS_CLIENT_ADDRESS)

							' and return the IP Address
							NewRow("WTSClientAddress") = oWTS_CLIENT_ADDRESS.bAddress(2) & "." & oWTS_CLIENT_ADDRESS.bAddress(3) & "." & oWTS_CLIENT_ADDRESS.bAddress(4) & "." & oWTS_CLIENT_ADDRESS.bAddress(5)
							Api32.WTSFreeMemory(pBuffer)

						End If

						If Api32.WTSQuerySessionInformation(IntPtr_Server, oWTS_SESSION_INFO.iSessionID, WTS_INFO_CLASS.WTSDomainName, pBuffer, iReturned) Then
							NewRow("WTSDomainName") = Marshal.PtrToStringAnsi(pBuffer)
							Api32.WTSFreeMemory(pBuffer)
						End If
						If Api32.WTSQuerySessionInformation(IntPtr_Server, oWTS_SESSION_INFO.iSessionID, WTS_INFO_CLASS.WTSUserName, pBuffer, iReturned) Then
							NewRow("WTSUserName") = Marshal.PtrToStringAnsi(pBuffer)
							Api32.WTSFreeMemory(pBuffer)
						End If
						If Api32.WTSQuerySessionInformation(IntPtr_Server, oWTS_SESSION_INFO.iSessionID, WTS_INFO_CLASS.WTSClientDirectory, pBuffer, iReturned) Then
							NewRow("WTSClientDirectory") = Marshal.PtrToStringAnsi(pBuffer)
							Api32.WTSFreeMemory(pBuffer)
						End If
						If Api32.WTSQuerySessionInformation(IntPtr_Server, oWTS_SESSION_INFO.iSessionID, WTS_INFO_CLASS.WTSInitialProgram, pBuffer, iReturned) Then
							NewRow("WTSInitialProgram") = Marshal.PtrToStringAnsi(pBuffer)
							Api32.WTSFreeMemory(pBuffer)
						End If
						If Api32.WTSQuerySessionInformation(IntPtr_Server, oWTS_SESSION_INFO.iSessionID, WTS_INFO_CLASS.WTSApplicationName, pBuffer, iReturned) Then
							NewRow("WTSApplicationName") = Marshal.PtrToStringAnsi(pBuffer)
							Api32.WTSFreeMemory(pBuffer)
						End If

						RetVal.Rows.Add(NewRow)
						' A DataRow can belong to a table only once, so each session needs a new
						' row.
						NewRow = RetVal.NewRow
					End If
				Next
				Api32.WTSFreeMemory(ppSessionInfo)
			End If
		Catch ex As Exception
			' The pending row may already hold fields from a session that was partly read.
			NewRow("WTSErrorText") = ex.ToString
			RetVal.Rows.Add(NewRow)
		End Try
		Return RetVal
	End Function

	'  WTS_SESSION_INFO
	Private Structure WTS_SESSION_INFO
		Dim iSessionID As Int32
		<MarshalAs(UnmanagedType.LPStr)> Dim sWinsWorkstationName As String
		Dim oState As WTS_CONNECTSTATE_CLASS
	End Structure

	'  WTS_CLIENT_ADDRESS
	Private Structure WTS_CLIENT_ADDRESS
		Dim iAddressFamily As Int32               ' AF_INET, AF_IPX, AF_NETBIOS, AF_UNSPEC}
		''' <summary>
		''' 20 matches the fixed size of the native address array.
		''' </summary>
		<MarshalAs(UnmanagedType.ByValArray, SizeConst:=20)> Dim bAddress() As Byte
	End Structure

	'  WTS_CLIENT_DISPLAY
	Private Structure WTS_CLIENT_DISPLAY
		Dim iHorizontalResolution As Int32		   ' horizontal dimension, in pixels
		Dim iVerticalResolution As Int32			 ' vertical dimension, in pixels
		Dim iColorDepth As Int32					 ' 1 = 16 color,  2 = 256 color, 4 = 64K color
	End Structure
End Class
