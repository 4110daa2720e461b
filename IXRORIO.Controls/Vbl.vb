Imports System.IO
Imports System.Net
Imports System.Net.Mail
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports System.Drawing.Printing
Imports System.Globalization
Imports Microsoft.VisualBasic
Imports System.Drawing
Imports System.Data
Imports System.Data.OleDb
Imports System.Runtime.InteropServices
Imports Microsoft.Win32

Public Class Vbl
    ''' <summary>
    ''' Returns the current application version.
    ''' </summary>
    Shared Function AppVersion() As String
        Return AppVersion(False)
    End Function
    ''' <summary>
    ''' Returns the current application version.
    ''' (Include Minor and Build numbers for standard deployment version)
    ''' </summary>
    ''' <param name="fullVersion">If True, returns the complete the version number including Build
    ''' and Revision numbers (This should not be displayed to the system users).</param>
    Shared Function AppVersion(ByVal fullVersion As Boolean) As String
        With My.Application.Info.Version
            If fullVersion Then
                Return .ToString
            Else
                Return .Major.ToString & "." & _
                       .Minor.ToString & "." & _
                       .Build.ToString
            End If
        End With
    End Function
    ''' <summary>
    ''' Returns the version of the specified assembly.
    ''' </summary>
    ''' <param name="fullVersion">If True, returns the complete the version number including Build
    ''' and Revision numbers (This should not be displayed to the system users).</param>
    Shared Function AppVersion(ByVal fullVersion As Boolean, _
        ByVal projectAssembly As Reflection.Assembly) As String
        With projectAssembly.GetName.Version
            If fullVersion Then
                Return .ToString
            Else
                Return .Major.ToString & "." & _
                       .Minor.ToString & "." & _
                       .Build.ToString
            End If
        End With
    End Function
    ''' <summary>
    ''' Formats the passed string so that the first letter of each word is
    ''' capitalised and all remaining letters are lower-case. This is
    ''' useful for names, addresses, and other less important bits of text.
    ''' Mc and O' prefixed names are handled.
    ''' </summary>
    Shared Function NiceText(ByVal desc As Object) As String
        If desc Is Nothing Then Return ""
        ' Trim off any unwanted spaces
        NiceText = desc.ToString.Trim
        ' A blank or one-character value is upper-cased and returned without the word pass.
        If NiceText.Length < 2 Then
            NiceText = NiceText.ToUpper
            Return NiceText
        End If
        ' Use regular expressions
        Dim r As New System.Text.RegularExpressions.Regex("\b(\w|['])+\b")
        ' Lower-casing everything first means existing capitals such as "ABC" come out as "Abc".
        NiceText = NiceText.ToLowerInvariant
        ' The apostrophe is part of the word pattern, so "o'neil" is matched as one word and only
        ' its first letter is raised by the evaluator.
        NiceText = r.Replace(NiceText, New System.Text.RegularExpressions.MatchEvaluator(AddressOf CapText))
    End Function
    Private Shared Function CapText(ByVal m As System.Text.RegularExpressions.Match) As String
        ' Upper case first letter
        CapText = m.ToString
        If Char.IsLower(CapText.Chars(0)) Then
            CapText = Char.ToUpper(CapText.Chars(0)) & CapText.Substring(1, CapText.Length - 1)
        End If
        ' Handle Mc and O' names
        If CapText.Length > 3 AndAlso (CapText.StartsWith("Mc") Or CapText.StartsWith("O'")) Then
            CapText = CapText.Substring(0, 2) & CapText.Substring(2, 1).ToUpper & CapText.Substring(3)
        End If
    End Function
    ''' <summary>
    ''' Returns formated time from seconds.
    ''' </summary>
    ''' <param name="seconds">Seconds to be formated.</param>
    Shared Function FormatTime(ByVal seconds As Integer) As String
        Dim secs, mins, hrs As Integer
        ' The sign is discarded, so -65 and 65 format alike, and Math.Abs throws OverflowException
        ' for Integer.MinValue.
        secs = Math.Abs(seconds)
        mins = secs \ 60
        hrs = 0
        secs -= mins * 60
        If mins > 59 Then
            hrs = mins \ 60
            mins -= hrs * 60
        End If
        If hrs = 0 Then
            FormatTime = String.Format("{0:00}:{1:00}", mins, secs)
        Else
            FormatTime = String.Format("{0:00}:{1:00}:{2:00}", hrs, mins, secs)
        End If
        ' Only one leading zero is stripped. For example 65 gives "1:05", 3725 gives "1:02:05" and
        ' 0 gives "0:00".
        If FormatTime.StartsWith("0") Then FormatTime = FormatTime.Substring(1)
    End Function
    ''' <summary>
    ''' Releases the COM object from memory.
    ''' </summary>
    ''' <param name="obj">Unmanaged COM object to be released.</param>
    Shared Sub ReleaseCOMObject(obj As Object)
        Try
            System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
            ' obj is passed ByVal, so clearing it affects only this method's copy, and the
            ' caller's variable still holds the reference.
            obj = Nothing
        Catch ex As Exception
            obj = Nothing
        Finally
            ' The collection runs in Finally, so it happens even when the release throws. Such
            ' exceptions are swallowed above.
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End Try
    End Sub
    ''' <summary>
    ''' Executes file synchronously and returns process ExitCode.
    ''' </summary>
    ''' <param name="fileName">Contains the name of the file or application to run.</param>
    Shared Function ShellAndWait(ByVal fileName As String) As Integer
        Return ShellAndWait(fileName, "")
    End Function
    ''' <summary>
    ''' Executes file synchronously and returns process ExitCode.
    ''' </summary>
    ''' <param name="fileName">Contains the name of the file or application to run.</param>
    ''' <param name="arguments">The arguments to pass to the application being run.</param>
    Shared Function ShellAndWait(ByVal fileName As String, ByVal arguments As String) As Integer
        ShellAndWait = 0
        Dim p As New Process
        Try
            p.StartInfo.FileName = fileName
            p.StartInfo.Arguments = arguments
            p.StartInfo.WindowStyle = ProcessWindowStyle.Normal
            ' Redirecting output requires UseShellExecute to be False, so fileName must be an
            ' executable path, not a document.
            p.StartInfo.UseShellExecute = False
            p.StartInfo.RedirectStandardOutput = True
            p.Start()
            ' The output is read to its end, or a child that fills the pipe would wait for ever.
            p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ShellAndWait = p.ExitCode
        Catch ex As Exception
            ' The exception is rethrown as a plain Exception whose message is the full text of the
            ' original.
            Throw New Exception(ex.ToString)
        End Try
        p.Close()
        p.Dispose()
        p = Nothing
    End Function
    ''' <summary>
    ''' Returns the local IPV4 address.
    ''' </summary>
    Shared Function GetLocalIPV4() As String
        Dim host = System.Net.Dns.GetHostEntry(System.Net.Dns.GetHostName())
        ' If the host has no IPv4 address, FirstOrDefault returns Nothing and the ToString call
        ' throws.
        Return host.AddressList.FirstOrDefault(Function(ip) ip.AddressFamily = System.Net.Sockets.AddressFamily.InterNetwork).ToString
    End Function
    ''' <summary>
    ''' Returns a string containing the network default email client.
    ''' </summary>
    Shared Function EmailClient() As String
        EmailClient = ""
        Try
            Dim sbKeyRoot As String = "SOFTWARE\Clients\Mail"
            Dim rkey As Microsoft.Win32.RegistryKey
            rkey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(sbKeyRoot)
            ' An empty value name reads the key's default value. A missing key leaves rkey as
            ' Nothing, so the call throws and the catch returns the "not installed" text.
            EmailClient = rkey.GetValue(EmailClient, "DEFAULT-VALUE")
            rkey.Close()
        Catch ex As Exception
            EmailClient = "(No Email Client Installed)"
        End Try
    End Function
    ''' <summary>
    ''' Prints plain text files.
    ''' </summary>
    ''' <param name="fileName">The name of the file to be printed.</param>
    ''' <param name="printDialog"></param>
    Shared Sub PrintDocument(ByVal fileName As String, ByVal printDialog As PrintDialog)
        ' A missing file returns silently without printing.
        If Not File.Exists(fileName) Then Exit Sub
        Try
            Dim psInfo As New ProcessStartInfo
            psInfo.UseShellExecute = True
            psInfo.Verb = "print"
            psInfo.WindowStyle = ProcessWindowStyle.Hidden
            ' The printer name goes to whatever handles the "print" verb for this file type, and
            ' printDialog must not be Nothing.
            psInfo.Arguments = printDialog.PrinterSettings.PrinterName.ToString
            psInfo.FileName = fileName
            System.Diagnostics.Process.Start(psInfo)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
    End Sub
    ''' <summary>
    ''' Translates a number to it's baud rate meaning.
    ''' </summary>
    ''' <param name="rateNo">Number to be translated.</param>
    Shared Function BaudRate(ByVal rateNo) As Integer
        ' Val turns non-numeric input into 0, which maps to 110. A fraction such as 2.5 matches no
        ' case and gives 0.
        Select Case Val(rateNo)
            Case 0
                Return 110
            Case 1
                Return 300
            Case 2
                Return 600
            Case 3
                Return 1200
            Case 4
                Return 2400
            Case 5
                Return 9600
            Case 6
                Return 14400
            Case 7
                Return 19200
            Case 8
                Return 28800
            Case 9
                Return 38400
            Case 10
                Return 57600
            Case 11
                Return 115200
            Case Else
                Return 0
        End Select
    End Function
    ''' <summary>
    ''' Returns the path to the x86 program files.
    ''' </summary>
    Shared Function ProgramFilesx86() As String
        ' A 64-bit process, or a 32-bit process under WOW64 where PROCESSOR_ARCHITEW6432 is set,
        ' needs the (x86) folder. Only 32-bit Windows falls through to ProgramFiles.
        If IntPtr.Size = 8 OrElse (Not String.IsNullOrEmpty(Environment.GetEnvironmentVariable("PROCESSOR_ARCHITEW6432"))) Then
            Return Environment.GetEnvironmentVariable("ProgramFiles(x86)")
        End If
        Return Environment.GetEnvironmentVariable("ProgramFiles")
    End Function
    ''' <summary>
    ''' Returns a formatted string containing the file size.
    ''' </summary>
    ''' <param name="fileName">File path and name.</param>
    Shared Function FileSize(ByVal fileName As String) As String
        Dim FI As New FileInfo(fileName)
        ' N0 uses the current culture's group separator, for example 1234567 gives "1,234,567
        ' Bytes". A missing file makes Length throw FileNotFoundException.
        Return String.Format("{0:N0} Bytes", FI.Length)
    End Function
    ''' <summary>
    ''' Returns the file size in bytes.
    ''' </summary>
    ''' <param name="fileName">File path and name.</param>
    Shared Function GetFileSize(ByVal fileName As String) As Long
        Dim FI As New FileInfo(fileName)
        Return FI.Length
    End Function
    ''' <summary>
    ''' Returns the file version from the specified file or [Missing].
    ''' </summary>
    ''' <param name="fileName">File path and name or just the name of the file in the
    ''' startup path. Ex: "c:\path\myprog.exe" or "myprog.exe".</param>
    ''' <param name="incFileName">If True, adds the filename to the returned result.</param>
    Shared Function GetFileVersion(ByVal fileName As String, ByVal incFileName As Boolean) As String
        Dim fVersion As String = "*** Missing ***"
        Dim S As String = fileName
        ' Only a backslash marks a path. A name without one, including one written with forward
        ' slashes, is resolved under the startup folder.
        If Not fileName.Contains("\") Then
            S = Path.Combine(Application.StartupPath, fileName)
        End If
        If File.Exists(S) Then
            Dim fvi As FileVersionInfo = FileVersionInfo.GetVersionInfo(S)
            If fvi.FileVersion IsNot Nothing Then fVersion = fvi.FileVersion.ToString
        End If
        If incFileName Then
            Return Path.GetFileName(S) & ", v" & fVersion
        Else
            Return fVersion
        End If
    End Function
    ''' <summary>
    ''' Returns a Temporary file.
    ''' </summary>
    Shared Function GetTempFileName() As String
        Return GetTempFileName("")
    End Function
    ''' <summary>
    ''' Returns a Temporary file.
    ''' </summary>
    ''' <param name="fileName">If specified without a path, it returns the fully
    ''' qualified name for the specified file in the user's temporary directory.
    ''' If already fully qualified, it returns as is.</param>
    Shared Function GetTempFileName(ByVal fileName As String) As String
        ' Path.GetTempFileName creates an empty file on disk. The delete below removes the
        ' returned path if it exists, so the caller receives a name with no file behind it.
        GetTempFileName = Path.GetTempFileName
        Try
            If fileName <> "" Then
                GetTempFileName = Path.Combine(Path.GetTempPath, fileName)
            End If
            If File.Exists(GetTempFileName) Then
                File.Delete(GetTempFileName)
            End If
        Catch ex As Exception
            Throw New Exception(ex.ToString())
        End Try
    End Function
    ''' <summary>
    ''' Reads an text datafile into a datatable with or without headers
    ''' </summary>
    ''' <param name="csvFileName">Text file path and name</param>
    ''' <param name="hasHeaderLine">Does the file contain a header row</param>
    ''' <param name="columnTypes">Array of the field types: 1=int, 2=numeric, 3=double, 4=date, 0 or 5=string,
    ''' must include types for all columns (Pass 0 if headerline exists)</param>
    ''' <returns>DATATABLE</returns>
    Shared Function ReadCSVIntoDataTable(ByVal csvFileName As String, ByVal hasHeaderLine As Boolean, ByVal columnTypes() As Integer) As DataTable
        Dim dt As New DataTable
        ' Open file stream
        Dim tfp As New Microsoft.VisualBasic.FileIO.TextFieldParser(csvFileName)
        tfp.TextFieldType = FileIO.FieldType.Delimited
        tfp.SetDelimiters(",")
        tfp.HasFieldsEnclosedInQuotes = True
        tfp.TrimWhiteSpace = True
        Dim fn As String() 'field names/columns
        Dim ln As Integer = 0
        Try
            ' An empty file returns a table with no columns and no rows.
            While Not tfp.EndOfData
                fn = tfp.ReadFields
                ln += 1
                If ln = 1 Then
                    ' The type array is resized to the first line's field count. Missing entries
                    ' become 0 (string) and extra ones are dropped. Passing Nothing makes every
                    ' column a string. The resize makes a new array, so the caller's array is left
                    ' unchanged.
                    ReDim Preserve columnTypes(fn.Length - 1)
                    For i As Integer = 0 To fn.Length - 1
                        Dim col As New DataColumn
                        Select Case columnTypes(i)
                            Case 1
                                col.DataType = Type.GetType("System.Int32")
                            Case 2
                                col.DataType = Type.GetType("System.Decimal")
                            Case 3
                                col.DataType = Type.GetType("System.Double")
                            Case 4
                                col.DataType = Type.GetType("System.DateTime")
                            Case Else
                                col.DataType = Type.GetType("System.String")
                        End Select
                        If hasHeaderLine Then
                            col.ColumnName = fn(i)
                        Else
                            col.ColumnName = "column" & i
                        End If
                        dt.Columns.Add(col)
                    Next
                    ' The first line always defines the columns. With a header it is then skipped,
                    ' and without one it is also loaded as the first data row.
                    If hasHeaderLine Then
                        Continue While
                    End If
                End If
                Dim dr As DataRow = dt.NewRow
                ' Every later line is indexed by its own field count, so a line with more fields
                ' than the first line throws IndexOutOfRange, which is rewrapped below.
                For i As Integer = 0 To fn.Length - 1
                    Select Case columnTypes(i)
                        Case 1, 2, 3
                            ' Val reads only a leading number with '.' as the decimal point
                            ' whatever the culture. Non-numeric text becomes 0, and "1,234"
                            ' becomes 1.
                            dr(i) = Val(fn(i))
                        Case 4
                            ' Text that is not a date is stored as DBNull instead of failing the
                            ' row.
                            If IsDate(fn(i)) Then
                                dr(i) = CDate(fn(i))
                            Else
                                dr(i) = DBNull.Value
                            End If
                        Case Else
                            dr(i) = fn(i)
                    End Select
                Next
                dt.Rows.Add(dr)
            End While
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        Finally
            tfp.Close()
            tfp.Dispose()
        End Try
        Return dt
    End Function
    ''' <summary>
    ''' Reads a comma delimited text file with headers into a datatable
    ''' </summary>
    ''' <param name="txtFile">Text file path and name</param>
    ''' <param name="dt">Datatable to fill</param>
    ''' <param name="orderClause">Field to order the records by</param>
    Shared Sub CreateTableFromCSV(ByVal txtFile As String, ByRef dt As DataTable, ByVal orderClause As String)
        Dim strDir As String = Path.GetDirectoryName(txtFile)
        Dim strFile As String = Path.GetFileName(txtFile)
        dt = New DataTable()
        ' The Jet text driver treats the folder as the database and the file name as the table.
        ' HDR=Yes takes column names from the first line. Jet 4.0 is available only to 32-bit
        ' processes.
        Dim strConn As String = "Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" & strDir & ";Extended Properties=""" & _
                                "text;HDR=Yes;FMT=Delimited"""
        Try
            Using db As New OleDbConnection(strConn)
                Dim da As New OleDbDataAdapter
                ' orderClause is placed into the SQL text as it stands, so it must be a valid column
                ' expression. An empty value leaves "ORDER BY" with nothing after it, and the query
                ' fails.
                Dim cmd As New OleDbCommand("SELECT * FROM [" & strFile & "] ORDER BY " & orderClause, db)
                db.Open()
                da.SelectCommand = cmd
                da.Fill(dt)
                db.Close()
            End Using
        Catch ex As Exception
            ' Only the message of the inner exception is kept, not its stack trace.
            Throw New Exception("CreateTableFromCSV: " & ControlChars.Cr & ControlChars.Cr & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Replaces all null values with a Zero, Empty String, or False-value.
    ''' </summary>
    ''' <param name="dt">The datatable to clear nulls from.</param>
    Shared Sub ClearNulls(ByRef dt As DataTable)
        For i As Integer = 0 To dt.Rows.Count - 1
            ClearNulls(dt.Rows(i))
        Next
    End Sub
    ''' <summary>
    ''' Replaces all null values with a Zero, Empty String, or False-value.
    ''' </summary>
    ''' <param name="dr">The datarow to clear nulls from.</param>
    Shared Sub ClearNulls(ByRef dr As DataRow)
        Try
            With dr.Table
                For i As Integer = 0 To .Columns.Count - 1
                    ' Date columns are the one type set to null rather than a default. Non-dates
                    ' and any date in 1900 or earlier become DBNull, while IsValidDate still
                    ' accepts the year 1900.
                    If .Columns(i).DataType.ToString = "System.DateTime" Then
                        If IsDate(dr(i)) Then
                            If CDate(dr(i)).Year <= 1900 Then
                                dr(i) = DBNull.Value
                            End If
                        Else
                            dr(i) = DBNull.Value
                        End If
                    Else
                        If dr(i) Is DBNull.Value Then
                            Select Case .Columns(i).DataType.ToString
                                Case "System.Int16", "System.Int32", "System.Decimal", _
                                     "System.Double", "System.Byte"
                                    dr(i) = 0
                                Case "System.String"
                                    dr(i) = ""
                                Case "System.Boolean"
                                    dr(i) = False
                                ' Column types not listed above, such as Int64 or Guid, receive an
                                ' empty string, which the column must accept or the assignment
                                ' throws and is rewrapped.
                                Case Else
                                    dr(i) = ""
                            End Select
                        End If
                    End If
                Next
            End With
        Catch ex As Exception
            Throw New Exception("ClearNulls: " & ControlChars.Cr & ControlChars.Cr & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Returns True if a debugger is attached (running in the IDE).
    ''' </summary>
    Shared Function IsRunningInIDE() As Boolean
        ' Any attached debugger counts, not only one started from the IDE.
        If Debugger.IsAttached Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' The VB shell command failed to run notepad.exe on a 64 bit machine but 
    ''' instead opened an application called C:\Windows\notepad.exe. So I override 
    ''' the MY computer class to check whether we are running on a 64bit machine.
    ''' </summary>
    ''' <example>Re-direct to Api32 function.
    ''' <Code> Namespace Microsoft.VisualBasic.MyServices
    '''    Partial Friend Class MyComputer
    '''        Public Function StartProgram(ByVal filename As String) As System.Diagnostics.Process
    '''            Return Api32.StartProgramApi(filename)
    '''        End Function
    '''    End Class
    ''' End Namespace
    '''</Code></example>
    Shared Function Is64BitSystem() As Boolean
        Dim Result As Boolean = False
        Try
            Dim Is64Bit As Integer
            ' Any exception from this call is swallowed and the result stays False.
            Api32.IsWow64Process(Api32.GetCurrentProcess(), Is64Bit)
            ' Only a 32-bit process runs under WOW64; a 64-bit process runs on a 64-bit system.
            Result = (Is64Bit <> 0) OrElse Environment.Is64BitProcess
        Catch ex As Exception
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Returns whether a string is in a valid format to convert 
    ''' to a legal path.  Cannot be a valid IP address.  Cannot 
    ''' have two slashes/backslashes next to each other.  No part 
    ''' of the path except the root can contain a colon.  Cannot 
    ''' contain more than two periods in succession.  Also checks 
    ''' that the root of the path (for instance "C:\" of "C:\users\bob")
    ''' is less than 248 characters long (maximum length for a volume 
    ''' design to still have read/write capability). 
    ''' </summary>
    ''' <param name="pathString">String to check whether contains a valid path.</param>
    ''' <returns>Returns true if string is valid for converting 
    ''' to a path, otherwise false.</returns>
    Shared Function IsValidPath(ByVal pathString As String) As Boolean
        ' A Nothing argument, or characters that GetPathRoot rejects, throw here and are reported
        ' as False.
        Try
            ' Check for bad input
            If Regex.IsMatch(pathString, "^(([a-zA-Z]:|\\)\\)?(((\.)|(\.\.)|([^\\/:\*\?" & ControlChars.Quote & "\|<>\. ](([^\\/:\*\?" & ControlChars.Quote & "\|<>\. ])|([^\\/:\*\?" & ControlChars.Quote & "\|<>]*[^\\/:\*\?" & ControlChars.Quote & "\|<>\. ]))?))\\)*[^\\/:\*\?" & ControlChars.Quote & "\|<>\. ](([^\\/:\*\?" & ControlChars.Quote & "\|<>\. ])|([^\\/:\*\?" & ControlChars.Quote & "\|<>]*[^\\/:\*\?" & ControlChars.Quote & "\|<>\. ]))?$") AndAlso Path.GetPathRoot(pathString).Length <= 248 Then
                Return True
            End If
        Catch ex As Exception
        End Try
        ' The pattern allows an optional drive or backslash root and single-backslash separators.
        ' Inner parts may be "." or "..". Otherwise no part may begin or end with a period or
        ' space, and forward slashes are never accepted.
        Return False
    End Function
    ' Checks to see if a file stream is open (the file is locked for another process)
    ' from: http://blogs.msdn.com/b/bclteam/archive/2006/06/16/how-do-i-find-out-if-a-file-stream-is-open-or-not-_2700_.aspx
    ' intended to be called while locking stream object to prevent race condition in case of multithreading
    ''' <summary>
    ''' Checks to see if a file stream is open (the file is locked for another process).
    ''' </summary>
    ''' <param name="sw">Stream writer object.</param>
    Shared Function IsSWOpen(ByVal sw As StreamWriter) As Boolean
        Dim Result As Boolean = False
        Try
            If sw IsNot Nothing Then
                ' Seeking a closed writer's stream throws, which yields False. A stream that
                ' cannot seek also throws here, so it reads as closed too.
                sw.BaseStream.Seek(0, SeekOrigin.Current)
                Result = True
            End If
        Catch e As Exception
            Result = False
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Checks if the DateTime value is a valid date.
    ''' </summary>
    ''' <param name="dte">DateTime value to be checked.</param>
    Shared Function IsValidDate(ByVal dte As Object) As Boolean
        If IsDate(dte) Then
            ' Years before 1900 are rejected, so values used as blank dates, such as
            ' Date.MinValue, count as invalid.
            If CDate(dte).Year >= 1900 Then
                Return True
            End If
        End If
        Return False
    End Function
    ''' <summary>
    ''' Converts hours value to minutes value.
    ''' </summary>
    ''' <param name="hours">Hours value to convert.</param>
    Shared Function HrsToMin(ByVal hours As Object) As Integer
        If hours Is Nothing Then Return 0
        ' Decimal used for accurate arithmetic with decimal fractions.
        Dim dec As Decimal
        If Not Decimal.TryParse(hours.ToString, dec) Then Return 0
        Dim ipart As Decimal = Math.Truncate(dec)
        ' Hours are read as hours.minutes, not as a decimal fraction, so the fraction is scaled by
        ' 100 as minutes. For example 1.30 gives 60 + 30 = 90 and 1.5 gives 60 + 50 = 110. Text
        ' that does not parse in the current culture gives 0, and Convert.ToInt32 rounds half to
        ' even.
        Return Convert.ToInt32(ipart * 60 + (dec - ipart) * 100)
    End Function
    ''' <summary>
    ''' Converts minutes value to a decimal hours value.
    ''' </summary>
    ''' <param name="minutes">Minutes value to convert.</param>
    Shared Function MinToHrs(ByVal minutes As Object) As Double
        Return MinToHrs(minutes, False)
    End Function
    ''' <summary>
    ''' Converts minutes value to proper or decimal hours value.
    ''' </summary>
    ''' <param name="minutes">Minutes value to convert.</param>
    ''' <param name="decimalMins">If True, converts to decimal minutes (100% scale).</param>
    Shared Function MinToHrs(ByVal minutes As Object, ByVal decimalMins As Boolean) As Double
        If Not IsNumeric(minutes) Then Return 0
        Return MinToHrs(Val(minutes), decimalMins)
    End Function
    Shared Function MinToHrs(ByVal minutes As Double, ByVal decimalMins As Boolean) As Double
        If minutes = 0 Then Return 0
        ' Math.Abs lets the same TimeSpan split serve negative input, and the sign is put back at
        ' the end. Days are folded back into hours and seconds are dropped. For example 105 gives
        ' 1 + 0.45 = 1.45 (or 1.75 with decimalMins), 1500 gives 25.00, and 90.5 gives 1.30.
        Dim ts As System.TimeSpan = TimeSpan.FromMinutes(Math.Abs(minutes))
        ' Extract the sum total number of hours from the days and hours
        Dim result As Double = ts.Hours + (ts.Days * 24)
        ' Extract the total number of minutes and convert the minutes
        ' by transforming 45 minutes to 0.75 hour parts.
        Dim resultMins As Double = Convert.ToDouble(ts.Minutes) / 100
        ' If required, convert to a decimal minute (100% scale).
        If decimalMins Then resultMins = resultMins * 1.6666666666666667
        ' Total up the hours plus minutes.
        result = result + resultMins
        ' Apply the prefix
        If minutes < 0 Then
            Return result * -1
        Else
            Return result
        End If
    End Function
    ''' <summary>
    ''' Calculates and returns the age from the date of birth to today.
    ''' </summary>
    ''' <param name="dateOfBirth">A string, DateTime, or Object which can be converted to a date.</param>
    Shared Function CalculateAge(ByVal dateOfBirth As Object) As String
        Return CalculateAge(dateOfBirth, False)
    End Function
    ''' <summary>
    ''' Calculates and returns the age from the date of birth to today.
    ''' </summary>
    ''' <param name="dateOfBirth">A string, DateTime, or Object which can be converted to a date.</param>
    ''' <param name="fullYearsOnly">If True and 'dateOfBirth' is a valid date, then
    ''' return ONLY the full years lived so far.</param>
    ''' <returns>Returns the age as a string.</returns>
    Shared Function CalculateAge(ByVal dateOfBirth As Object, _
                                 ByVal fullYearsOnly As Boolean) As String
        Dim datDOB As Date
        Dim iYears, iMonths, iDays As Integer
        If Not IsDate(dateOfBirth) Then Return ""
        ' Convert the passed variable to a date
        datDOB = CDate(dateOfBirth)
        ' Get the Years, Months, and days in numerical form.
        iYears = datDOB.Year
        iMonths = datDOB.Month
        iDays = datDOB.Day
        ' Subtract DOB from today's date (Date.Now) to get the Age.
        ' This calculation will not always be correct. For example,
        ' you might want to display an Age of 1 in the case of someone
        ' who was born on 15th of November 1999 on 18th of October 2001.
        ' This code doesn't do that, but rather waits until 15th of November
        ' 2001 before displaying Age as 2.
        iYears = DateTime.Now.Year - iYears
        iMonths = DateTime.Now.Month - iMonths
        iDays = DateTime.Now.Day - iDays
        ' A negative day count borrows the length of the birth month, not the current month. For
        ' example, born 31 Jan 2000 and measured on 5 Mar 2024 gives days 5 - 31 = -26, then 31 -
        ' 26 = 5 with months cut from 2 to 1, so the result is "24 Yrs 1 Mths 5 Days Ago".
        If iDays < 0 Then
            ' Get the number of days in the DOB's month by subtracting
            ' one day from the first day of the month after the birth month.
            ' This number let us know how many days to "borrow" from month.
            Select Case datDOB.Month
                Case 1, 3, 5, 7, 8, 10, 12
                    iDays = 31 - Math.Abs(iDays)
                Case 4, 6, 9, 11
                    iDays = 30 - Math.Abs(iDays)
                Case 2
                    ' Calculate leap year Feb has 29 days, else has 28 days.
                    If (datDOB.Year Mod 4) = 0 Then
                        iDays = 29 - Math.Abs(iDays)
                    Else
                        iDays = 28 - Math.Abs(iDays)
                    End If
            End Select
            iMonths -= 1
        End If
        ' After any day borrow, a negative month count borrows a year. A birth date in the future
        ' leaves negative values here.
        If iMonths < 0 Then
            ' Borrow 12 months.
            iMonths = 12 - Math.Abs(iMonths)
            iYears -= 1
        End If
        If fullYearsOnly Then
            Return iYears.ToString
        ElseIf iYears Then
            Return iYears & " Yrs " & iMonths & " Mths " & iDays & " Days Ago"
        ElseIf iMonths Then
            Return iMonths & " Mths " & iDays & " Days Ago"
        Else
            Return iDays & " Days Ago"
        End If
    End Function
    ''' <summary>
    ''' Converts a valid date to the last calendar day of the month.
    ''' </summary>
    ''' <param name="dte">Valid date to convert.</param>
    Shared Function LastDayOfMonth(ByVal dte As Object) As Date
        Try
            ' Day 0 of the following month is the last day of this month, and month 13 rolls into
            ' January of the next year. For example 10 Feb 2024 gives DateSerial(2024, 3, 0),
            ' which is 29 Feb 2024, and any December date gives the 31st.
            Return DateSerial(CDate(dte).Year, CDate(dte).Month + 1, 0)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Returns next start or end daylight saving date.
    ''' </summary>
    ''' <param name="startSummerTime">If True, returns next summer start date; if
    ''' False, returns next winter start date.</param>
    Shared Function NextDaylightSavingsDate(ByVal startSummerTime As Boolean) As Date
        Dim tmpday As DaylightTime
        Dim newdate As Date = Date.Today
        Dim previousdate As Date = Date.MinValue
        Dim i As Integer = 0
        ' Only this year and next year are checked. If neither change falls after today, next
        ' year's value is returned anyway.
        Do
            ' The offset adds to the date already moved, so passes 0 and 1 give this year and then
            ' next year.
            newdate = DateAdd(DateInterval.Year, i, newdate)
            tmpday = TimeZone.CurrentTimeZone.GetDaylightChanges(newdate.Year)
            If startSummerTime Then
                previousdate = tmpday.Start
            Else
                previousdate = tmpday.End
            End If
            If Date.Compare(previousdate, Date.Today) > 0 Then Exit Do
            i += 1
        Loop While i <= 1
        Return previousdate
    End Function
    ''' <summary>
    ''' Takes the total minutes clocked and it's number, and returns the
    ''' rounded minutes according to the grace conditions. Rounding should
    ''' start minimum grace minutes past the hour. If clockedNum is odd then
    ''' rounding is to be delayed until after grace minutes, whereas if even
    ''' rounding should occur at the bottom of the hour. If clockedTime falls
    ''' within a certain range then it is rounded down to the nearest round
    ''' minutes interval.
    ''' </summary>
    ''' <example>3 = RoundHours(1, 1, 2, 15); 15 = RoundHours(14, 1, 2, 15); 0 = RoundHours(0 Or OtherNum, 1, 2, 15)</example>
    Shared Function RoundHours(ByVal clockedTime As Integer, ByVal clockedNum As Integer,
                               ByVal graceMins As Integer, ByVal roundMins As Integer) As Integer
        ' A zero clocked time stays zero, and a zero roundMins returns the time unchanged, which
        ' also keeps the integer division below from dividing by zero.
        If clockedTime = 0 Then Return 0
        If roundMins = 0 Then Return clockedTime
        Dim roundedTime As Integer
        ' Even-numbered clockings round up once the time is more than graceMins past a multiple of
        ' roundMins. Odd-numbered ones round down unless within graceMins of the next multiple.
        ' With grace 2 and round 15, even 3 gives 15 and even 2 gives 0, while odd 13 gives 15 and
        ' odd 12 gives 0.
        If (clockedNum Mod 2) = 0 Then
            roundedTime = ((clockedTime + roundMins) - graceMins - 1) \ roundMins
        Else
            roundedTime = (clockedTime + graceMins) \ roundMins
        End If
        Return roundedTime * roundMins
    End Function
    ''' <summary>
    ''' Loads an assembly's embedded bitmap resource and returns as a bitmap object.
    ''' </summary>
    ''' <param name="resourceName">Bitmap resource name.</param>
    ''' <param name="resourceAssembly">Project assembly containing the resource.</param>
    Shared Function LoadResourceBmp(ByVal resourceName As String, ByVal resourceAssembly As _Assembly) As Bitmap
        Try
            ' Note: Syntax to read resource in root folder: resourceName
            ' Syntax to read resource in sub-folder: My.Resources.Images.Advert
            Return New Bitmap(resourceAssembly.GetManifestResourceStream(My.Application.Info.ProductName & "." & resourceName))
        Catch ex As Exception
            Throw New Exception("LoadResourceBitmap: " & resourceName & ControlChars.Cr _
                                & ControlChars.Cr & ex.ToString)
        End Try
    End Function
    Shared Function LoadResourceBmp(ByVal resourceName As String) As Bitmap
        Try
            ' This overload looks the name up in the namespace scope of Vbl, not in the caller's
            ' assembly.
            Return New Bitmap(GetType(Vbl), resourceName)
        Catch ex As Exception
            Throw New Exception("LoadResourceBitmap: " & resourceName & ControlChars.Cr _
                                & ControlChars.Cr & ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Loads an assembly's embedded icon resource and returns as an icon object.
    ''' </summary>
    ''' <param name="resourceName">Bitmap resource name.</param>
    ''' <param name="resourceAssembly">Project assembly containing the resource.</param>
    Shared Function LoadResourceIco(ByVal resourceName As String, ByVal resourceAssembly As Reflection.Assembly) As Icon
        Try
            ' Note: Syntax to read resource in root folder: resourceName
            ' Syntax to read resource in sub-folder: My.Resources.Images.Advert
            Return New Drawing.Icon(resourceAssembly.GetManifestResourceStream(My.Application.Info.ProductName & "." & resourceName))
        Catch ex As Exception
            Throw New Exception("LoadResourceIco: " & resourceName & ControlChars.Cr _
                                & ControlChars.Cr & ex.ToString)
        End Try
    End Function
    Shared Function LoadResourceIco(ByVal resourceName As String) As Icon
        Try
            ' This overload looks the name up in the namespace scope of Vbl, not in the caller's
            ' assembly.
            Return New Drawing.Icon(GetType(Vbl), resourceName)
        Catch ex As Exception
            Throw New Exception("LoadResourceIco: " & resourceName & ControlChars.Cr _
                                & ControlChars.Cr & ex.ToString)
        End Try
    End Function
    Shared Function ResizeBmp(ByVal resourceName As String, ByVal resourceAssembly As Reflection.Assembly,
                              ByVal scaleFactor As Double) As Bitmap
        Try
            Using bmSource As Bitmap = LoadResourceBmp(resourceName, resourceAssembly)
                Return ResizeBmp(bmSource, scaleFactor)
            End Using
        Catch ex As Exception
            Throw New Exception(ex.ToString & " (" & resourceName & ")")
        End Try
    End Function
    Shared Function ResizeBmp(ByVal bmSource As Bitmap, ByVal scaleFactor As Double) As Bitmap
        Try
            ' CInt rounds half to even, so 10 pixels at scale 0.25 become 2. A scale that yields a
            ' width or height of 0 makes the Bitmap constructor throw.
            Dim bmDest As Bitmap = New Bitmap(CInt(bmSource.Width * scaleFactor),
                                              CInt(bmSource.Height * scaleFactor))
            Dim gDest As Graphics = Graphics.FromImage(bmDest)
            gDest.DrawImage(bmSource, 0, 0, bmDest.Width + 1, bmDest.Height + 1)
            gDest.Dispose()
            Return bmDest
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Loads an assembly's embedded sound resource and plays it in a 
    ''' device-independent manner.
    ''' </summary>
    ''' <param name="soundFileName">Wav or mp3 filename.</param>
    ''' <param name="waitToComplete">If true then method returns when sound 
    ''' completes playing; otherwise method returns immediately.</param>
    Shared Sub PlaySound(ByVal soundFileName As String, ByVal waitToComplete As Boolean)
        Try
            Dim audioFile As New FileInfo(soundFileName)
            ' The file stream opened here is closed by the stream overload.
            PlaySound(audioFile.OpenRead, waitToComplete)
        Catch ex As Exception
            Throw New Exception(ex.ToString & " (" & soundFileName & ")")
        End Try
    End Sub
    Shared Sub PlaySound(ByVal resourceName As String,
                         ByVal resourceAssembly As _Assembly, ByVal waitToComplete As Boolean)
        Try
            ' Note: Syntax to read resource in root folder: "resourceName.wav"
            ' Syntax to read resource in sub-folder: "Sounds." & "resourceName.wav"
            PlaySound(resourceAssembly.GetManifestResourceStream _
                (My.Application.Info.ProductName & "." & resourceName), waitToComplete)
        Catch ex As Exception
            Throw New Exception(ex.ToString & " (" & resourceName & ")")
        End Try
    End Sub
    Shared Sub PlaySound(ByVal sound As Enums.StandardSound, ByVal waitToComplete As Boolean)
        ' Are we playing a standard sound?
        Dim soundName As String = ""
        ' Only Buzzer is mapped. Any other value leaves soundName empty, so no resource is found
        ' and the call ends in the wrapped exception.
        Select Case sound
            Case Enums.StandardSound.Buzzer
                soundName = "Buzzer.wav"
        End Select
        Try
            PlaySound(Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream _
                ("IXRORIO.Controls." & soundName), waitToComplete)
        Catch ex As Exception
            Throw New Exception(ex.ToString & " (" & soundName & ")")
        End Try
    End Sub
    Private Shared Sub PlaySound(ByVal opStream As IO.Stream, ByVal waitToComplete As Boolean)
        If waitToComplete Then 'Play the sound wait till it ends to return the value
            My.Computer.Audio.Play(opStream, AudioPlayMode.WaitToComplete)
        Else 'Play in the background
            My.Computer.Audio.Play(opStream, AudioPlayMode.Background)
        End If
        ' This method closes the stream it is given, so callers must not reuse it afterwards.
        opStream.Close()
    End Sub
    Shared Function FillTable(ByVal specialFill As Enums.FillWith) As DataTable
        Dim dt As New DataTable
        Try
            With dt
                .BeginLoadData()
                ' A value with no case here returns an empty table with no columns.
                Select Case specialFill
                    Case Enums.FillWith.InstalledPrinters
                        .Columns.Add("Printer", GetType(String))
                        ' The blank first row gives a bound list an empty choice ahead of the
                        ' printer names.
                        .Rows.Add(New String() {""})
                        For Each printer As String In PrinterSettings.InstalledPrinters
                            .Rows.Add(New String() {printer.ToString})
                        Next
                    Case Enums.FillWith.EmailMethod
                        .Columns.Add("EmailMethod", GetType(String))
                        .Rows.Add(New String() {"SMTP"})
                        .Rows.Add(New String() {"Outlook"})
                    Case Enums.FillWith.SMTPDeliveryMethod
                        .Columns.Add("SMTPDeliveryMethod", GetType(String))
                        .Rows.Add(New String() {"Network"})
                        .Rows.Add(New String() {"SpecifiedPickupDirectory"})
                        .Rows.Add(New String() {"PickupDirectoryFromIIS"})
                    Case Enums.FillWith.KnownColors
                        .Columns.Add("Color", GetType(String))
                        .Rows.Add(New String() {""})
                        ' Loop through all KnownColors.
                        For Each colorValue As KnownColor In [Enum].GetValues(GetType(KnownColor))
                            ' Skip Transparent (Shown as an x with no string).
                            If colorValue = KnownColor.Transparent Then
                            ElseIf Not Color.FromKnownColor(colorValue).IsSystemColor Then
                                .Rows.Add(New String() {colorValue.ToString})
                            End If
                        Next colorValue
                    Case Enums.FillWith.SQLAuthentication
                        .Columns.Add("SQLAuthentication", GetType(String))
                        .Rows.Add(New String() {"Windows Authentication"})
                        .Rows.Add(New String() {"SQL Server Authentication"})
                    Case Enums.FillWith.SQLServerNames
                        ' Get all servers on the LAN:
                        .Columns.Add("SQLServerNames", GetType(String))
                        ' The list comes from a network broadcast, so it can take several seconds
                        ' and may differ between calls.
                        Dim ldt As DataTable = System.Data.Sql.SqlDataSourceEnumerator.Instance.GetDataSources
                        For Each row As DataRow In ldt.Rows
                            ' A default instance has no instance name, and so no backslash.
                            .Rows.Add(New String() {row.Item("ServerName").ToString & If(row.Item("InstanceName").ToString = "", "", "\") & _
                                                    row.Item("InstanceName").ToString})
                        Next
                    Case Enums.FillWith.Countries
                        .Columns.Add("Code", Type.GetType("System.String"))
                        .Columns.Add("Name", Type.GetType("System.String"))
                        .Columns.Add("3DigitCode", Type.GetType("System.String"))
                        Dim arCountries As ArrayList = GetCountries()
                        For i As Integer = 0 To arCountries.Count - 1
                            Dim dr As DataRow = dt.NewRow
                            ' Each entry must hold exactly two commas. The ",," entry becomes an
                            ' all-blank row.
                            Dim arTmp() As String = Strings.Split(arCountries(i).ToString, ",")
                            dr("Code") = arTmp(0)
                            dr("Name") = arTmp(1)
                            dr("3DigitCode") = arTmp(2)
                            dt.Rows.Add(dr)
                        Next
                    Case Enums.FillWith.CurrencyCodes
                        .Columns.Add("Code", Type.GetType("System.String"))
                        .Columns.Add("Currency", Type.GetType("System.String"))
                        Dim arCurrencies As ArrayList = GetCurrencies()
                        For i As Integer = 0 To arCurrencies.Count - 1
                            Dim dr As DataRow = dt.NewRow
                            ' Only the first two comma parts are used, so a currency name
                            ' containing a comma would be cut short.
                            Dim arTmp() As String = Strings.Split(arCurrencies(i).ToString, ",")
                            dr("Code") = arTmp(0)
                            dr("Currency") = arTmp(1)
                            dt.Rows.Add(dr)
                        Next
                End Select
                .EndLoadData()
            End With
        Catch ex As Exception
            Throw New Exception("FillTable: " & ex.ToString)
        End Try
        Return dt
    End Function
    Private Shared Function GetCountries() As ArrayList
        Dim ar As New ArrayList(247) From {",,", "AF,Afghanistan,AFG", "AL,Albania,ALB", "DZ,Algeria,DZA", _
                "AS,American Samoa,ASM", "AD,Andorra,AND", "AO,Angola,AGO", "AI,Anguilla,AIA", _
                "AQ,Antarctica,ATA", "AG,Antigua And Barbuda,ATG", "AR,Argentina,ARG", _
                "AM,Armenia,ARM", "AW,Aruba,ABW", "AU,Australia,AUS", "AT,Austria,AUT", _
                "AX,Aland Islands,ALA", "AZ,Azerbaijan,AZE", "BS,Bahamas,BHS", "BH,Bahrain,BHR", _
                "BD,Bangladesh,BGD", "BB,Barbados,BRB", "BY,Belarus,BLR", "BE,Belgium,BEL", _
                "BZ,Belize,BLZ", "BJ,Benin,BEN", "BM,Bermuda,BMU", "BT,Bhutan,BTN", "BO,Bolivia,BOL", _
                "BA,Bosnia And Herzegovina,BIH", "BW,Botswana,BWA", "BV,Bouvet Island,BVT", _
                "BR,Brazil,BRA", "IO,British Indian Ocean Territory,IOT", "VG,British Virgin Islands,VGB", _
                "BN,Brunei,BRN", "BG,Bulgaria,BGR", "BF,Burkina Faso,BFA", "BI,Burundi,BDI", _
                "KH,Cambodia,KHM", "CM,Cameroon,CMR", "CA,Canada,CAN", "CV,Cape Verde,CPV", _
                "KY,Cayman Islands,CYM", "CF,Central African Republic,CAF", "TD,Chad,TCD", _
                "CL,Chile,CHL", "CN,China,CHN", "CX,Christmas Island,CXR", "CC,Cocos [Keeling] Islands,CCK", _
                "CO,Colombia,COL", "KM,Comoros,COM", "CG,Congo,COG", "CD,Congo,COD", "CK,Cook Islands,COK", _
                "CR,Costa Rica,CRI", "HR,Croatia,HRV", "CU,Cuba,CUB", "CY,Cyprus,CYP", "CZ,Czech Republic,CZE", _
                "CI,Cote d'Ivoire,CIV", "DK,Denmark,DNK", "DJ,Djibouti,DJI", "DM,Dominica,DMA", "DO,Dominican Republic,DOM", _
                "EC,Ecuador,ECU", "EG,Egypt,EGY", "SV,El Salvador,SLV", "GQ,Equatorial Guinea,GNQ", "ER,Eritrea,ERI", _
                "EE,Estonia,EST", "ET,Ethiopia,ETH", "FK,Falkland Islands,FLK", "FO,Faroe Islands,FRO", "FJ,Fiji,FJI", _
                "FI,Finland,FIN", "FR,France,FRA", "GF,French Guiana,GUF", "PF,French Polynesia,PYF", _
                "TF,French Southern Territories,ATF", "GA,Gabon,GAB", "GM,Gambia,GMB", "GE,Georgia,GEO", "DE,Germany,DEU", _
                "GH,Ghana,GHA", "GI,Gibraltar,GIB", "GR,Greece,GRC", "GL,Greenland,GRL", "GD,Grenada,GRD", "GP,Guadeloupe,GLP", _
                "GU,Guam,GUM", "GT,Guatemala,GTM", "GG,Guernsey,GGY", "GN,Guinea,GIN", "GW,Guinea,GNB", "GY,Guyana,GUY", _
                "HT,Haiti,HTI", "HM,Heard Island and McDonald Islands,HMD", "HN,Honduras,HND", "HK,Hong Kong SAR China,HKG", _
                "HU,Hungary,HUN", "IS,Iceland,ISL", "IN,India,IND", "ID,Indonesia,IDN", "IR,Iran,IRN", "IQ,Iraq,IRQ", "IE,Ireland,IRL", _
                "IM,Isle of Man,IMN", "IL,Israel,ISR", "IT,Italy,ITA", "JM,Jamaica,JAM", "JP,Japan,JPN", "JE,Jersey,JEY", _
                "JO,Jordan,JOR", "KZ,Kazakhstan,KAZ", "KE,Kenya,KEN", "KI,Kiribati,KIR", "KW,Kuwait,KWT", "KG,Kyrgyzstan,KGZ", _
                "LA,Laos,LAO", "LV,Latvia,LVA", "LB,Lebanon,LBN", "LS,Lesotho,LSO", "LR,Liberia,LBR", "LY,Libya,LBY", "LI,Liechtenstein,LIE", "LT,Lithuania,LTU", _
                "LU,Luxembourg,LUX", "MO,Macau SAR China,MAC", "MK,Macedonia,MKD", "MG,Madagascar,MDG", _
                "MW,Malawi,MWI", "MY,Malaysia,MYS", "MV,Maldives,MDV", "ML,Mali,MLI", "MT,Malta,MLT", _
                "MH,Marshall Islands,MHL", "MQ,Martinique,MTQ", "MR,Mauritania,MRT", "MU,Mauritius,MUS", _
                "YT,Mayotte,MYT", "MX,Mexico,MEX", "FM,Micronesia,FSM", "MD,Moldova,MDA", "MC,Monaco,MCO", _
                "MN,Mongolia,MNG", "ME,Montenegro,MNE", "MS,Montserrat,MSR", "MA,Morocco,MAR", "MZ,Mozambique,MOZ", _
                "MM,Myanmar [Burma],MMR", "NA,Namibia,NAM", "NR,Nauru,NRU", "NP,Nepal,NPL", "NL,Netherlands,NLD", _
                "AN,Netherlands Antilles,ANT", "NC,New Caledonia,NCL", "NZ,New Zealand,NZL", "NI,Nicaragua,NIC", "NE,Niger,NER", _
                "NG,Nigeria,NGA", "NU,Niue,NIU", "NF,Norfolk Island,NFK", "KP,North Korea,PRK", "MP,Northern Mariana Islands,MNP", _
                "NO,Norway,NOR", "OM,Oman,OMN", "PK,Pakistan,PAK", "PW,Palau,PLW", "PS,Palestinian Territories,PSE", "PA,Panama,PAN", _
                "PG,Papua New Guinea,PNG", "PY,Paraguay,PRY", "PE,Peru,PER", "PH,Philippines,PHL", "PN,Pitcairn Islands,PCN", _
                "PL,Poland,POL", "PT,Portugal,PRT", "PR,Puerto Rico,PRI", "QA,Qatar,QAT", "RO,Romania,ROU", "RU,Russia,RUS", _
                "RW,Rwanda,RWA", "RE,Reunion,REU", "BL,Saint Barthelemy,BLM", "SH,Saint Helena,SHN", "KN,Saint Kitts and Nevis,KNA", _
                "LC,Saint Lucia,LCA", "MF,Saint Martin,MAF", "PM,Saint Pierre and Miquelon,SPM", "VC,Saint Vincent and the Grenadines,VCT", _
                "WS,Samoa,WSM", "SM,San Marino,SMR", "SA,Saudi Arabia,SAU", "SN,Senegal,SEN", "RS,Serbia,SRB", "SC,Seychelles,SYC", _
                "SL,Sierra Leone,SLE", "SG,Singapore,SGP", "SK,Slovakia,SVK", "SI,Slovenia,SVN", "SB,Solomon Islands,SLB", _
                "SO,Somalia,SOM", "ZA,South Africa,ZAF", "GS,South Georgia and the South Sandwich Islands,SGS", "KR,South Korea,KOR", _
                "ES,Spain,ESP", "LK,Sri Lanka,LKA", "SD,Sudan,SDN", "SR,Suriname,SUR", "SJ,Svalbard and Jan Mayen,SJM", _
                "SZ,Swaziland,SWZ", "SE,Sweden,SWE", "CH,Switzerland,CHE", "SY,Syria,SYR", "ST,Sao Tome and Principe,STP", _
                "TW,Taiwan,TWN", "TJ,Tajikistan,TJK", "TZ,Tanzania,TZA", "TH,Thailand,THA", "TL,Timor,TLS", "TG,Togo,TGO", _
                "TK,Tokelau,TKL", "TO,Tonga,TON", "TT,Trinidad And Tobago,TTO", "TN,Tunisia,TUN", "TR,Turkey,TUR", _
                "TM,Turkmenistan,TKM", "TC,Turks and Caicos Islands,TCA", "TV,Tuvalu,TUV", "UM,U.S. Minor Outlying Islands,UMI", _
                "VI,U.S. Virgin Islands,VIR", "UG,Uganda,UGA", "UA,Ukraine,UKR", "AE,United Arab Emirates,ARE", "GB,United Kingdom,GBR", _
                "US,United States,USA", "UY,Uruguay,URY", "UZ,Uzbekistan,UZB", "VU,Vanuatu,VUT", "VA,Vatican City,VAT", "VE,Venezuela,VEN", _
                "VN,Vietnam,VNM", "WF,Wallis And Futuna,WLF", "EH,Western Sahara,ESH", "YE,Yemen,YEM", "ZM,Zambia,ZMB", "ZW,Zimbabwe,ZWE"}
        ' The whole string is sorted, so the rows come out ordered by code, not by country name.
        ar.Sort()
        Return ar
    End Function
    Private Shared Function GetCurrencies() As ArrayList
        Dim ar As New ArrayList(7) From {",,", "AED,UAE Dirham", "AFN,Afghani", "ALL,Lek", "AMD,Armenian Dram", _
                "ANG,Netherlands Antillean Guilder", "AOA,Kwanza", "ARS,Argentine Peso", _
                "AUD,Australian Dollar", "AWG,Aruban Florin", "AZN,Azerbaijanian Manat", _
                "BAM,Convertible Mark", "BBD,Barbados Dollar", "BDT,Taka", "BGN,Bulgarian Lev", "BHD,Bahraini Dinar", _
                "BIF,Burundi Franc", "BMD,Bermudian Dollar", "BND,Brunei Dollar", "BOB,Boliviano", "BOV,Mvdol", _
                "BRL,Brazilian Real", "BSD,Bahamian Dollar", "BTN,Ngultrum", "BWP,Pula", "BYR,Belarussian Ruble", _
                "BZD,Belize Dollar", "CAD,Canadian Dollar", "CDF,Congolese Franc", "CHE,WIR Euro", "CHF,Swiss Franc", _
                "CHW,WIR Franc", "CLF,Unidad de Fomento", "CLP,Chilean Peso", "CNY,Yuan Renminbi", "COP,Colombian Peso", _
                "COU,Unidad de Valor Real", "CRC,Costa Rican Colon", "CUC,Peso Convertible", "CUP,Cuban Peso", _
                "CVE,Cape Verde Escudo", "CZK,Czech Koruna", "DJF,Djibouti Franc", "DKK,Danish Krone", "DOP,Dominican Peso", _
                "DZD,Algerian Dinar", "EGP,Egyptian Pound", "ERN,Nakfa", "ETB,Ethiopian Birr", "EUR,Euro", "FJD,Fiji Dollar", _
                "FKP,Falkland Islands Pound", "GBP,Pound Sterling", "GEL,Lari", "GHS,Ghana Cedi", "GIP,Gibraltar Pound", _
                "GMD,Dalasi", "GNF,Guinea Franc", "GTQ,Quetzal", "GYD,Guyana Dollar", "HKD,Hong Kong Dollar", "HNL,Lempira", _
                "HRK,Croatian Kuna", "HTG,Gourde", "HUF,Forint", "IDR,Rupiah", "ILS,New Israeli Sheqel", "INR,Indian Rupee", _
                "IQD,Iraqi Dinar", "IRR,Iranian Rial", "ISK,Iceland Krona", "JMD,Jamaican Dollar", "JOD,Jordanian Dinar", "JPY,Yen", _
                "KES,Kenyan Shilling", "KGS,Som", "KHR,Riel", "KMF,Comoro Franc", "KPW,North Korean Won", "KRW,Won", _
                "KWD,Kuwaiti Dinar", "KYD,Cayman Islands Dollar", "KZT,Tenge", "LAK,Kip", "LBP,Lebanese Pound", "LKR,Sri Lanka Rupee", _
                "LRD,Liberian Dollar", "LSL,Loti", "LTL,Lithuanian Litas", "LYD,Libyan Dinar", "MAD,Moroccan Dirham", "MDL,Moldovan Leu", _
                "MGA,Malagasy Ariary", "MKD,Denar", "MMK,Kyat", "MNT,Tugrik", "MOP,Pataca", "MRO,Ouguiya", "MUR,Mauritius Rupee", "MVR,Rufiyaa", _
                "MWK,Kwacha", "MXN,Mexican Peso", "MXV,Mexican Unidad de Inversion (UDI)", "MYR,Malaysian Ringgit", "MZN,Mozambique Metical", _
                "NAD,Namibia Dollar", "NGN,Naira", "NIO,Cordoba Oro", "NOK,Norwegian Krone", "NPR,Nepalese Rupee", "NZD,New Zealand Dollar", "OMR,Rial Omani", _
                "PAB,Balboa", "PEN,Nuevo Sol", "PGK,Kina", "PHP,Philippine Peso", "PKR,Pakistan Rupee", "PLN,Zloty", "PYG,Guarani", "QAR,Qatari Rial", _
                "RON,New Romanian Leu", "RSD,Serbian Dinar", "RUB,Russian Ruble", "RWF,Rwanda Franc", "SAR,Saudi Riyal", "SBD,Solomon Islands Dollar", _
                "SCR,Seychelles Rupee", "SDG,Sudanese Pound", "SEK,Swedish Krona", "SGD,Singapore Dollar", "SHP,Saint Helena Pound", "SLL,Leone", _
                "SOS,Somali Shilling", "SRD,Surinam Dollar", "SSP,South Sudanese Pound", "STD,Dobra", "SVC,El Salvador Colon", "SYP,Syrian Pound", _
                "SZL,Lilangeni", "THB,Baht", "TJS,Somoni", "TMT,Turkmenistan New Manat", "TND,Tunisian Dinar", "TOP,Pa’anga", "TRY,Turkish Lira", _
                "TTD,Trinidad and Tobago Dollar", "TWD,New Taiwan Dollar", "TZS,Tanzanian Shilling", "UAH,Hryvnia", "UGX,Uganda Shilling", _
                "USD,US Dollar", "UYI,Uruguay Peso en Unidades Indexadas", "UYU,Peso Uruguayo", "UZS,Uzbekistan Sum", "VEF,Bolivar", _
                "VND,Dong", "VUV,Vatu", "WST,Tala", "XAF,CFA Franc BEAC", "XCD,East Caribbean Dollar", "XOF,CFA Franc BCEAO", "XPF,CFP Franc", _
                "XSU,Sucre", "YER,Yemeni Rial", "ZAR,Rand", "ZMW,Zambian Kwacha", "ZWL,Zimbabwe Dollar"}
        ' The whole string is sorted, so the rows come out ordered by currency code.
        ar.Sort()
        Return ar
    End Function

End Class
