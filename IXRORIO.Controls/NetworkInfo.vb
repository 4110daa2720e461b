' Reports how a computer is joined to a network and lists the servers visible on it, using Windows
' network-management calls through Api32 and DNS lookups. An instance runs the join query once, in
' its constructor. It then exposes the stored status and name through read-only properties and
' ToString. The shared GetAllComputersInDomain turns the server list into a three-column DataTable
' with a row per resolved address, while GetIpAddress resolves one name. Native buffers from these
' calls are released with NetApiBufferFree.
Imports System.Runtime.InteropServices
Imports System.ComponentModel
Imports System.Net

Public NotInheritable Class NetworkInfo

    Private Structure SERVER_INFO_100
        Public sv100_platform_id As Integer
        Public sv100_name As Integer
    End Structure

    ''' <summary>
    ''' Mirrors the native level-101 server record that NetServerEnum fills. Field order and Unicode
    ''' string marshalling must match that record, or PtrToStructure misreads each entry.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Unicode)>
    Private Structure SERVER_INFO_101
        Public dwPlatformID As Integer
        Public lpszServerName As String
        Public dwVersionMajor As Integer
        Public dwVersionMinor As Integer
        Public dwType As Integer
        Public lpszComment As String
    End Structure

    ''' <summary>
    ''' Passed unchanged to NetGetJoinInformation. The parameterless constructor stores an empty
    ''' string here, not Nothing.
    ''' </summary>
    Private m_ComputerName As String
    Private m_DomainName As String
    ''' <summary>
    ''' Stays Unknown until LoadInformation stores the status reported by the join query.
    ''' </summary>
    Private m_Status As Enums.NetworkJoinStatus = Enums.NetworkJoinStatus.Unknown

    Public Sub New()
        MyClass.New("")
    End Sub

    ''' <summary>
    ''' The native query runs during construction, so a failure surfaces as an exception from New
    ''' and no instance is returned.
    ''' </summary>
    Public Sub New(ByVal computerName As String)
        m_ComputerName = computerName
        LoadInformation()
    End Sub

    Public ReadOnly Property ComputerName() As String
        Get
            ' "(local)" replaces only Nothing; an empty string is returned unchanged.
            Return If(m_ComputerName Is Nothing, "(local)", m_ComputerName)
        End Get
    End Property

    Public ReadOnly Property DomainName() As String
        Get
            Return m_DomainName
        End Get
    End Property

    Public ReadOnly Property Status() As Enums.NetworkJoinStatus
        Get
            Return m_Status
        End Get
    End Property

    ''' <summary>
    ''' Any failure, native or managed, is rethrown as a plain Exception whose message starts with
    ''' the native return code, e.g. "Result: 5 ..." when rc is 5.
    ''' </summary>
    Private Sub LoadInformation()
        Dim pBuffer As IntPtr = IntPtr.Zero
        Dim joinStatus As Enums.NetworkJoinStatus
        Dim rc As Integer
        Try
            ' On success the native call allocates pBuffer, which holds the domain or workgroup
            ' name as a Unicode string.
            rc = Api32.NetGetJoinInformation(m_ComputerName, pBuffer, joinStatus)
            If rc <> 0 Then Throw New Win32Exception()
            m_Status = joinStatus
            m_DomainName = Marshal.PtrToStringUni(pBuffer)
        Catch ex As Exception
            Throw New Exception("Result: " & rc & " " & ex.Message.ToString() & " In NetworkInfo.LoadInformation")
        Finally
            ' The buffer belongs to the network API's allocator, so it goes back through
            ' NetApiBufferFree, and only when the call set it.
            If Not IntPtr.Zero.Equals(pBuffer) Then Api32.NetApiBufferFree(pBuffer)
        End Try
    End Sub

    ''' <summary>
    ''' Domain and Workgroup both print DomainName, because the join query returns either kind of
    ''' name in the same buffer. Any other status, including Unknown, gets the undetermined message.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case m_Status
            Case Enums.NetworkJoinStatus.Domain
                Return ComputerName & " Is A Member Of The Domain " & DomainName
            Case Enums.NetworkJoinStatus.Workgroup
                Return ComputerName & " Is A Member Of The Workgroup " & DomainName
            Case Enums.NetworkJoinStatus.UnJoined
                Return ComputerName & " Is A Standalone Computer"
            Case Else
                Return ComputerName & " (Unable To Determine The Network Status)"
        End Select
    End Function

    Public Shared Function GetAllComputersInDomain() As DataTable

        ' Fixed at False, so addresses whose text contains a colon (IPv6) are left out of the
        ' table.
        Dim blnWantIPv6 As Boolean = False

        Dim si As SERVER_INFO_101 = New SERVER_INFO_101()
        ' Stride between entries in the returned array: entry i starts at ptr + structureSize * i.
        ' With a 40-byte size, entry 2 starts 80 bytes past ptr.
        Dim structureSize As Integer = Marshal.SizeOf(si)
        Dim ptr As IntPtr, SvCount As Integer, totalEntries As Integer, resumeHandle As Integer
        Dim dret As Integer

        Const ERROR_ACCESS_DENIED As Integer = 5
        Const ERROR_NOT_SUPPORTED As Integer = 50
        Const ERROR_BAD_NETPATH As Integer = 53
        Const ERROR_NETWORK_BUSY As Integer = 54
        Const ERROR_BAD_NET_RESP As Integer = 58
        Const ERROR_INVALID_PARAMETER As Integer = 87
        Const ERROR_MORE_DATA As Integer = 234
        Const ERROR_SERVER_SERVICE_NOT_STARTED As Integer = 2114
        Const NERR_RemoteErr As Integer = 2127
        Const ERROR_WORKSTATION_DRIVER_NOT_INSTALLED As Integer = 2138
        Const ERROR_BROWSER_DRIVER_NOT_INSTALLED As Integer = 2184
        Const NERR_NoBrowserServers As Integer = 6118

        Dim dt As New DataTable
        dt.Columns.Add("PC Name", GetType(String), Nothing)
        dt.Columns.Add("Description", GetType(String), Nothing)
        dt.Columns.Add("IP Address", GetType(String), Nothing)

        Dim dr As DataRow

        ' A null server name queries the local computer, -1 as the length lets the API allocate
        ' whatever the full list needs, and -1 as the type asks for every server type in the
        ' primary domain.
        dret = Api32.NetServerEnum(IntPtr.Zero, 101, ptr, -1, SvCount, totalEntries, -1, IntPtr.Zero, resumeHandle)

        ' The warning is shown only when the call failed and also returned no entries. Any call
        ' that returned entries falls through to reading the SvCount entries.
        If dret <> 0 AndAlso dret <> ERROR_MORE_DATA AndAlso SvCount <= 0 Then
            Dim Warning As String = "Error " & CStr(dret) & " Occurred Whilst Gathering Network Information." & vbCr &
                                                   "This Is A Non-Critical Error And Can Be Ignored, However" & vbCr &
                                                   "Reporting It To IXRORIO Or Your Agent Can Assist In Product" & vbCr &
                                                   "Development" & vbCr & vbCr
            Select Case dret
                Case NERR_RemoteErr
                    Warning += "A Remote Error Occurred With No Data Returned by the server"
                Case ERROR_SERVER_SERVICE_NOT_STARTED
                    Warning += "The Server Service Is Not Started"
                Case ERROR_BROWSER_DRIVER_NOT_INSTALLED
                    Warning += "The Service Has Not Been Started"
                Case ERROR_WORKSTATION_DRIVER_NOT_INSTALLED
                    Warning += "The Workstation Service Has Not Been Started"
                Case ERROR_ACCESS_DENIED
                    Warning += "Access Was Denied"
                Case ERROR_INVALID_PARAMETER
                    Warning += "'The Parameter Is Incorrect"
                Case ERROR_MORE_DATA
                    Warning += "More Entries Are Available. Specify A Large Enough Buffer To Receive All Entries"
                Case NERR_NoBrowserServers
                    Warning += "No Browser Servers Found"
                Case ERROR_NOT_SUPPORTED
                    Warning += "The Request Is Not Supported"
                Case ERROR_BAD_NETPATH
                    Warning += "The Network Path Was Not Found"
                Case ERROR_NETWORK_BUSY
                    Warning += "The Network Is Busy"
                Case ERROR_BAD_NET_RESP
                    Warning += "The Specified Server Cannot Perform The Requested Operation"
                Case Else
                    Warning += "*** Unknown Error ***"
            End Select
            ' After the dialog, the empty table with its three columns is still returned.
            MsgBox(Warning, MsgBoxStyle.Exclamation, OEMNAME)
        Else

            ' A failed lookup for one entry is caught, so the remaining entries still load. A
            ' server with two IPv4 addresses yields two rows that repeat its name and comment.
            For i As Integer = 0 To SvCount - 1
                Try
                    ' Offset arithmetic on ToInt64 keeps addresses correct in both 32-bit and
                    ' 64-bit processes.
                    Dim ptrToStuff As New IntPtr(ptr.ToInt64 + structureSize * i)
                    si = DirectCast(Marshal.PtrToStructure(ptrToStuff, GetType(SERVER_INFO_101)), SERVER_INFO_101)

                    Dim x() As IPAddress = Dns.GetHostEntry(si.lpszServerName).AddressList
                    For y As Integer = 0 To x.Length - 1
                        If blnWantIPv6 OrElse Not (x(y).ToString.Contains(":")) Then
                            dr = dt.NewRow
                            dr.Item("PC Name") = si.lpszServerName
                            dr.Item("Description") = si.lpszComment
                            dr.Item("IP Address") = x(y).ToString()
                            dt.Rows.Add(dr)
                        End If
                    Next
                Catch ex As Exception
                End Try
            Next
        End If
        ' All entries must be read before this line, because they and their strings live in this
        ' native buffer.
        Api32.NetApiBufferFree(ptr)
        Return dt
    End Function

    ''' <summary>
    ''' Returns the first address of the resolved host, skipping IPv6 entries unless includeIPv6 is
    ''' set. A lookup error and a list with no matching address both give "?.?.?.?".
    ''' </summary>
    Public Shared Function GetIpAddress(ByVal pcName As String, ByVal includeIPv6 As Boolean) As String
        Try
            Dim x() As IPAddress = Dns.GetHostEntry(pcName).AddressList
            For y As Integer = 0 To x.Length - 1
                If includeIPv6 OrElse Not (x(y).ToString.Contains(":")) Then
                    Return x(y).ToString()
                End If
            Next
        Catch ex As Exception
        End Try
        Return "?.?.?.?"
    End Function

End Class
