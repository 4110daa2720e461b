Imports System.Runtime.InteropServices

''' <summary>
''' The Windows API calls that the library makes.
''' </summary>
Public Class Api32

    Public Const MOUSEEVENTF_MOVE As Integer = &H1
    Public Const MOUSEEVENTF_LEFTDOWN As Integer = &H2
    Public Const MOUSEEVENTF_LEFTUP As Integer = &H4
    Public Const MOUSEEVENTF_RIGHTDOWN As Integer = &H8
    Public Const MOUSEEVENTF_RIGHTUP As Integer = &H10
    ''' <summary>
    ''' With this flag, mouse_event reads dx and dy as absolute positions normalised to 0 to 65535
    ''' across the screen, not as relative movement.
    ''' </summary>
    Public Const MOUSEEVENTF_ABSOLUTE As Integer = &H8000

    ''' <summary>
    ''' Sequential layout keeps the fields in declared order so the structure matches the native
    ''' header item, and each IntPtr field takes the process's pointer size.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure HDITEM
        Public mask As Integer
        Public cxy As Integer
        Public pszText As IntPtr
        Public hbm As IntPtr
        Public cchTextMax As Integer
        Public fmt As Integer
        Public lParam As IntPtr
        Public iImage As Integer
    End Structure

    <DllImport("user32.dll")>
    Public Shared Sub mouse_event(ByVal dwFlags As Integer, ByVal dx As Integer, ByVal dy As Integer, ByVal cButtons As Integer, ByVal dwExtraInfo As Integer)
    End Sub

    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByVal lParam As IntPtr) As IntPtr
    End Function

    ''' <summary>
    ''' ByRef passes the structure's address as lParam, so the message can read or fill the
    ''' structure in place.
    ''' </summary>
    <DllImport("user32.dll", EntryPoint:="SendMessageW")>
    Public Shared Function SendMessage(ByVal hWnd As IntPtr, ByVal msg As UInteger, ByVal wParam As IntPtr, ByRef lParam As HDITEM) As IntPtr
    End Function

    ''' <summary>
    ''' Vbl.Is64BitSystem calls this. The Integer receives the native BOOL, and a nonzero value
    ''' means a 32-bit process running under WOW64.
    ''' </summary>
    <DllImport("kernel32.dll")>
    Public Shared Function IsWow64Process(ByVal hProcess As IntPtr, ByRef wow64Process As Integer) As Boolean
    End Function

    ''' <summary>
    ''' The returned pseudo-handle stands for the current process and is never closed.
    ''' </summary>
    <DllImport("kernel32.dll")>
    Public Shared Function GetCurrentProcess() As IntPtr
    End Function

    ''' <summary>
    ''' nameBuffer receives memory that the system allocates, and it is released through
    ''' NetApiBufferFree.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetGetJoinInformation(ByVal server As String, ByRef nameBuffer As IntPtr, ByRef bufferType As Enums.NetworkJoinStatus) As Integer
    End Function

    ''' <summary>
    ''' A nonzero resumeHandle carries on an enumeration that earlier calls did not finish. The
    ''' buffer in bufPtr is also freed with NetApiBufferFree.
    ''' </summary>
    <DllImport("netapi32.dll", CharSet:=CharSet.Unicode)>
    Public Shared Function NetServerEnum(ByVal serverName As IntPtr, ByVal level As Integer, ByRef bufPtr As IntPtr, ByVal prefMaxLen As Integer, ByRef entriesRead As Integer, ByRef totalEntries As Integer, ByVal serverType As Integer, ByVal domain As IntPtr, ByRef resumeHandle As Integer) As Integer
    End Function

    <DllImport("netapi32.dll")>
    Public Shared Function NetApiBufferFree(ByVal buffer As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The "A" entry points are the ANSI forms, so strings in the returned buffers are single-byte.
    ''' Those buffers are freed with WTSFreeMemory.
    ''' </summary>
    <DllImport("wtsapi32.dll", EntryPoint:="WTSEnumerateSessionsA")>
    Public Shared Function WTSEnumerateSessions(ByVal hServer As IntPtr, ByVal reserved As Integer, ByVal version As Integer, ByRef ppSessionInfo As IntPtr, ByRef pCount As Integer) As Boolean
    End Function

    <DllImport("wtsapi32.dll", EntryPoint:="WTSQuerySessionInformationA")>
    Public Shared Function WTSQuerySessionInformation(ByVal hServer As IntPtr, ByVal sessionId As Integer, ByVal wtsInfoClass As Enums.WTS_INFO_CLASS, ByRef ppBuffer As IntPtr, ByRef pBytesReturned As UInteger) As Boolean
    End Function

    <DllImport("wtsapi32.dll")>
    Public Shared Sub WTSFreeMemory(ByVal pMemory As IntPtr)
    End Sub

End Class
