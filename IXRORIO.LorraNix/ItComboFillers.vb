' Shared helpers that set up and fill ItComboBox controls, plus a search over their rows. Search
' matches the text as a case-insensitive regular expression against the sorted column, starting
' after the current selection, and offers one wrap to the top. The fill routines take their rows
' from cultures, domain computers, fixed strings, SQL Server instances found on the network or in
' the registry, delimited option strings, numeric ranges and installed printers. Most of them add
' a row by raising Rows and then writing into the last row through Columns(c)(row). The methods
' share no state and can be called in any order.
#Region "Imports"
Imports System
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Drawing
Imports System.Drawing.Printing
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports System.Globalization
Imports System.Security.Principal
Imports Itp.WinForms.ListControls
Imports Itp.WinForms.Data
Imports Itp.WinForms.Drawing
Imports System.Data.Sql


Imports IXRORIO.Controls
Imports IXRORIO.Controls.Common
Imports IXRORIO.Controls.NetworkInfo
#End Region

Public Class ItComboFillers

#Region "  Search"
  ''' <summary>
  ''' Returns True only when a matching row is selected; empty search text or an empty list shows a
  ''' message and returns False first.
  ''' </summary>
  Public Shared Function Search(ByVal form As Form, ByVal itListBox As ItComboBox, ByVal smbSearch As SmartBox) As Boolean
    If smbSearch.Text.Length = 0 Then
      MsgBox(TXTYouMustEnterText, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, OEMNAME)
      smbSearch.Focus()
      Return False
    End If
    If itListBox.Rows = 0 Then
      MsgBox(TXTNothingToSearchOn, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, OEMNAME)
      Return False
    End If
    ' use current sorted column
    Dim cl As Integer = 0
    With itListBox
      For col As Integer = 0 To .Columns.Count - 1
        If .Columns(col).SortIndicator <> SortIndicator.None Then
          cl = col
          Exit For
        End If
      Next

      Dim m(0) As MatchInfo
      Dim re As System.Text.RegularExpressions.Regex
      Try
        ' The text is first tried as a case-insensitive pattern, so input like "^A" matches rows
        ' that begin with A.
        re = New System.Text.RegularExpressions.Regex(smbSearch.Text, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      Catch ex As ArgumentException
        ' Text that is not a valid pattern, such as an unbalanced bracket, is searched for as it stands.
        re = New System.Text.RegularExpressions.Regex(System.Text.RegularExpressions.Regex.Escape(smbSearch.Text), System.Text.RegularExpressions.RegexOptions.IgnoreCase)
      End Try
      Dim Found As Integer = -1
      ' The scan starts at the row after the selection, and a SelectedIndex of -1 makes the first
      ' pass cover every row.
      Dim i As Integer = .SelectedIndex
      Do
        ' With the last row selected no rows follow, so the Find is skipped and the user goes
        ' straight to the restart prompt.
        If i < .Rows - 1 Then
          m(0) = New MatchInfo(cl, re, True)
          Found = .Find(m, FindOptions.None, i + 1, .Rows - 1)
          If Found <> -1 Then
            .SelectedIndex = Found
            Return True
          End If
        End If
        ' With 10 rows and row 7 selected, the first pass checks rows 8 to 9. Answering Yes sets i
        ' to -1, and the second pass checks rows 0 to 9. After that this line leaves the loop and
        ' the not-found message shows.
        If i = -1 Then Exit Do
        If MsgBox("'" & smbSearch.Text & "' " & TXTNotFoundRestartTop, MsgBoxStyle.Question + MsgBoxStyle.YesNo, OEMNAME) = MsgBoxResult.No Then Return False
        i = -1
      Loop
    End With
    MsgBox("'" & smbSearch.Text & "' " & TXTDoesNotExist, MsgBoxStyle.Information + MsgBoxStyle.OkOnly, OEMNAME)
    Return False
  End Function
#End Region


#Region "  Fills"
  'Load cultures into ListBox
  Public Shared Sub FillCultures(ByVal ItCombo As ItComboBox)
    With ItCombo
      ' The control is cleared before its layout is set, so calling this again replaces the whole
      ' list.
      .Clear()
      .AutoSizeColumns = False
      .ColumnHeaders = True
      .DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
      .DropDownAutoResizeMethod = ListDropDownAutoResizeMethod.None
      .EditCol = 1
      .HeaderHeight = 19
      .ListRows = 16
      .ScrollOnSort = True
      .UseCompatibleTextRendering = False

      .Columns.Add(GetType(String))
      .Columns.Add(GetType(String))
      .Columns.Add(GetType(String))
      .Columns.Add(GetType(String))
      .Columns.Add(GetType(String))

      .Columns(0).Width = 60
      .Columns(1).Width = 218
      .Columns(2).Width = 65
      .Columns(3).Width = 40
      .Columns(4).Width = 85
      .Columns(5).Width = 95

      .Columns(0).HeaderText = TXTCode
      .Columns(1).HeaderText = TXTDescription
      .Columns(2).HeaderText = TXTCurrency
      .Columns(3).HeaderText = TXTISO
      .Columns(4).HeaderText = TXTDateFormat
      .Columns(5).HeaderText = TXTNumberFormat
      .Columns(5).HeaderAlignment = StringAlignment.Far
      .Columns(5).ItemAlignment = StringAlignment.Far

      ' Only specific cultures are used, because each name must also build a RegionInfo for the
      ' ISO currency column.
      Dim col As CultureInfo() = CultureInfo.GetCultures(CultureTypes.SpecificCultures)
      Dim Region As RegionInfo
      For Each lng As CultureInfo In col

        Region = New RegionInfo(lng.Name)

        ' Code, Name
        .Rows += 1
        .Columns(0)(.Rows - 1) = lng.Name
        .Columns(1)(.Rows - 1) = lng.DisplayName
        .Columns(2)(.Rows - 1) = lng.NumberFormat.CurrencySymbol
        .Columns(3)(.Rows - 1) = Region.ISOCurrencySymbol
        .Columns(4)(.Rows - 1) = lng.DateTimeFormat.ShortDatePattern.ToString()
        ' The number -1234.56 is written with the culture's separators and negative pattern, at
        ' least 7 characters wide and with 2 decimals. For en-US this gives -1,234.56.
        .Columns(5)(.Rows - 1) = String.Format(lng, "{0,7:N2}", -1234.56)

      Next

      ' The finished list is sorted on the description column.
      .Sort(1, True)

    End With
  End Sub

  'Fill the domain computers into ItComboBox
  Public Shared Sub FillNetworkUsers(ByVal itComboBox As ItComboBox, ByVal editCol As Integer)

    Dim dt As DataTable
    ' The table comes back filled, and its columns become the control's columns when it is bound
    ' below.
    dt = IXRORIO.Controls.NetworkInfo.GetAllComputersInDomain()

    With itComboBox
      .Clear()
      .EditCol = editCol
      .AutoSizeColumns = False
      .ColumnHeaders = True
      .DropDownStyle = ComboBoxStyle.DropDown
      .DropDownAutoResizeMethod = ListDropDownAutoResizeMethod.Content
      .LimitToList = False
      .HeaderHeight = 19
      .ListRows = 16
      .ScrollOnSort = True
      .UseCompatibleTextRendering = False

      .DataSource = dt
      ' The table is bound and then made unbound. The width lines that follow assume at least
      ' three columns.
      .MakeUnbound()

      .Columns(0).Width = 100
      .Columns(1).Width = 150
      .Columns(2).Width = 100

      ' The drop-down width is the sum of the three column widths plus 2, which is 100 + 150 + 100
      ' + 2 = 352.
      itComboBox.DropDownWidth = .Columns(0).Width + .Columns(1).Width + .Columns(2).Width + 2

      If .Rows > 0 Then
        .Sort(0, True)
        ' Setting the indicator makes Search look in column 0 for this list.
        .Columns(0).SortIndicator = SortIndicator.Ascending
      End If

    End With
  End Sub

  ' Fills in list of email method
  Public Shared Sub FillEmailMethod(ByVal itComboBox As ItComboBox)
    ' Rows is set to the exact count before writing, so the rows at index 0 to 2 exist.
    itComboBox.Rows = 3 'Referenced to ClsEmailFM

    With CType(itComboBox, ListControlBase)
      .Columns(0)(0) = "MAPI"
      .Columns(0)(1) = "Outlook Integration"
      .Columns(0)(2) = "SMTP Client"

    End With

  End Sub

  ' Fills sql authentication of a given data source
  Public Shared Sub FillSQLAuthentication(ByVal itComboBox As ItComboBox)
    ' The two rows are written at fixed positions 0 and 1.
    itComboBox.Rows = 2 'Referenced to authentication values of SQL Server

    With CType(itComboBox, ListControlBase)
      .Columns(0)(0) = "Windows Authentication"
      .Columns(0)(1) = "SQL Server Authentication"

    End With
  End Sub


  'Fills in list of delivery method
  Public Shared Sub FillEmailSMTPDeliveryMethods(ByVal itComboBox As ItComboBox)
    ' The strings are named after the System.Net.Mail SmtpDeliveryMethod members.
    itComboBox.Rows = 3 'Referenced to email smtp delivery methods supported by .NET

    With CType(itComboBox, ListControlBase)
      .Columns(0)(0) = "Network"
      .Columns(0)(1) = "SpecifiedPickupDirectory"
      .Columns(0)(2) = "PickupDirectoryFromIIS"

    End With

  End Sub

  ' Fills with available sql servers of a given data source
  Public Shared Sub FillSQLServers(ByVal itComboBox As ItComboBox)
    With itComboBox
      ' The list is editable and not limited to its rows, so the user can type a server that was
      ' not found.
      .DropDownStyle = ComboBoxStyle.DropDown
      .LimitToList = False
      .Rows = 1
      ' A blank first row lets the user choose no server.
      .Columns(0)(0) = ""
      ' The network enumeration can take a while, and it returns one row for each instance it
      ' finds.
      Dim dt As DataTable = SqlDataSourceEnumerator.Instance.GetDataSources()
      For Each row As DataRow In dt.Rows
        .Rows += 1
        ' A default instance has an empty InstanceName and shows only the server name. Server DB01
        ' with instance SQLEXPRESS shows DB01\SQLEXPRESS.
        .Columns(0)(.Rows - 1) = row("ServerName").ToString() & If(row("InstanceName").ToString() = "", "", "\") & row("InstanceName").ToString()

      Next row
    End With
  End Sub

  ' Fills with available local sql servers from the registry
  Public Shared Sub FillLocalSQLServersFromReg(ByVal itComboBox As ItComboBox)
    With itComboBox
      .DropDownStyle = ComboBoxStyle.DropDown
      .LimitToList = False
      .Rows = 1
      .Columns(0)(0) = ""
      ' A machine without SQL Server has no such key, and gets the blank row only.
      Dim Key As RegistryKey = Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Microsoft SQL Server")
      If Key IsNot Nothing Then
        ' A missing InstalledInstances value defaults to an empty array, so no rows are added.
        ' Each instance is paired with this machine's name, for example MYPC\MSSQLSERVER.
        For Each instance As String In CType(Key.GetValue("InstalledInstances", New String() {}), String())
          .Rows += 1
          .Columns(0)(.Rows - 1) = Environment.MachineName & "\" & instance
        Next
        Key.Close()
      End If
    End With
  End Sub

  ' Fills with specific items of a given default value
  Public Shared Sub FillUserOptions(ByVal itComboBox As ItComboBox, ByVal defaultVal As Object)

    With itComboBox
      ' The value is split on "~", and "Low~Medium~High" adds three rows. Rows are appended after
      ' any rows already in the list.
      Dim values() As String = Split(defaultVal.ToString(), "~")
      For ctr As Integer = 0 To values.GetUpperBound(0)
        .Rows += 1
        .Columns(0)(.Rows - 1) = values(ctr)
      Next

    End With
  End Sub

  ' Fills a range of specific number of a given fill parameter
  Public Shared Sub FillNumbers(ByVal itComboBox As ItComboBox, ByVal fillwith As String, ByVal defaultVal As Object)
    With itComboBox
      .Columns(0).Width = .Width - 20
      ' The fill text is "start/end" or "start/end/step". For example, "0/100/25" yields 0, 25,
      ' 50, 75 and 100, and a two-part text steps by 1.
      Dim arr() As String = Split(fillwith, "/")
      Dim increament As Integer = 1
      Dim start As Integer
      Dim ending As Integer

      If arr.Length = 3 Then
        increament = CInt(arr(arr.Length - 1))
      End If

      ' Val reads only the leading number of each part, so a part with no number gives 0. The step
      ' uses CInt instead.
      start = CInt(Val(arr(0))) 'Left
      ending = CInt(Val(arr(1))) 'Right

      For i As Integer = start To ending Step increament
        .Rows += 1
        .Columns(0)(.Rows - 1) = FormatNum(i, 4, 0, False)
      Next

      ' The default text is set after the rows exist.
      If defaultVal IsNot Nothing Then
        .Text = defaultVal.ToString()
      End If
    End With

  End Sub

  ''' <summary>
  ''' Lists a blank row and then each installed printer name, and the drop-down style limits the
  ''' choice to these rows.
  ''' </summary>
  Public Shared Sub FillPrinters(ByVal itComboBox As ItComboBox)
    With itComboBox
      .DropDownStyle = ComboBoxStyle.DropDownList
      .Rows = 1
      .Columns(0)(0) = ""
      For Each item As String In Printing.PrinterSettings.InstalledPrinters
        .Rows += 1
        .Columns(0)(.Rows - 1) = item.ToString()
      Next
    End With
  End Sub
#End Region

End Class
