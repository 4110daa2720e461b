''' <summary>
''' Checks that SmartList sorts numbers and dates by value, then checks the classes that query the
''' operating system: network membership, computer lookup, session listing and pointer movement.
''' Each answer is compared with what the machine itself reports through DNS or the screen, so the
''' expected results follow the setup of the machine that runs the tests.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class NativeTests

    ''' <summary>
    ''' Reads the displayed text of one column for every row, in the current order.
    ''' </summary>
    Private Function Column(ByVal list As SmartList, ByVal col As Integer) As String()
        Return Enumerable.Range(0, list.Items.Count).Select(Function(r) list.GetValue(r, col)).ToArray
    End Function

    <Test>
    Public Sub SmartListSortsNumbersAndDates()
        Dim List As New SmartList
        ' Each row gives a column's key, heading, width, alignment and display format.
        List.Setup(New Object(,) {{"Name", "Name", 80, HorizontalAlignment.Left, ""},
                                  {"Amount", "Amount", 80, HorizontalAlignment.Right, "#,##0.00"},
                                  {"When", "When", 90, HorizontalAlignment.Right, "dd/MMM/yyyy"}}, False)
        Dim dt As New DataTable
        dt.Columns.Add("Name", GetType(String))
        dt.Columns.Add("Amount", GetType(Decimal))
        dt.Columns.Add("When", GetType(Date))
        dt.Rows.Add("a", 9.5D, #1/2/2021#)
        dt.Rows.Add("b", 100D, #2/10/2020#)
        dt.Rows.Add("c", 10D, #3/5/2022#)
        List.Fill(dt)

        ' Amounts are compared as numbers: as text, "10.00" would sort before "9.50".
        List.Sort(1, SortOrder.Ascending)
        Assert.AreEqual(New String() {"9.50", "10.00", "100.00"}, Column(List, 1))
        List.Sort(1, SortOrder.Descending)
        Assert.AreEqual(New String() {"100.00", "10.00", "9.50"}, Column(List, 1))
        ' Dates sort by value, giving 2020, 2021, 2022, that is b, a, c; as dd/MMM/yyyy text they
        ' would give a, c, b.
        List.Sort(2, SortOrder.Ascending)
        Assert.AreEqual(New String() {"b", "a", "c"}, Column(List, 0))
        List.Sort(2, SortOrder.Descending)
        Assert.AreEqual(New String() {"c", "a", "b"}, Column(List, 0))
        ' The list remembers the last sort column and direction.
        Assert.AreEqual(2, List.SortColumn)
        Assert.AreEqual(SortOrder.Descending, List.SortOrder)
    End Sub

    <Test>
    Public Sub NetworkInfoAnswersFromThisMachine()
        Dim Info As New NetworkInfo
        Dim FullName As String = Net.Dns.GetHostEntry(Net.Dns.GetHostName).HostName
        If FullName.Contains(".") Then
            Assert.AreEqual(Enums.NetworkJoinStatus.Domain, Info.Status)
            ' The domain is everything after the first dot, so "host.a.b" gives "a.b".
            Assert.AreEqual(FullName.Substring(FullName.IndexOf("."c) + 1), Info.DomainName)
            Assert.AreEqual(" Is A Member Of The Domain " & Info.DomainName, Info.ToString)
        Else
            Assert.AreEqual(Enums.NetworkJoinStatus.UnJoined, Info.Status)
            Assert.AreEqual(" Is A Standalone Computer", Info.ToString)
        End If

        Dim Computers As DataTable = NetworkInfo.GetAllComputersInDomain
        ' Picks out the rows for this machine by its host name.
        Dim Me_ As DataRow() = Computers.Select("[PC Name] = '" & Net.Dns.GetHostName & "'")
        Assert.IsNotEmpty(Me_)
        ' Every address listed for this machine must be IPv4.
        Assert.IsTrue(Me_.All(Function(r) Net.IPAddress.Parse(r("IP Address").ToString).AddressFamily = Net.Sockets.AddressFamily.InterNetwork))
        Assert.AreEqual(NetworkInfo.GetIpAddress(Net.Dns.GetHostName, False), Me_(0)("IP Address"))
    End Sub

    <Test>
    Public Sub TerminalServicesListsSessions()
        Dim Sessions As DataTable = TerminalServices.GetInfo(True)
        Assert.IsNotEmpty(Sessions.Rows)
        ' A null WTSErrorText on every row means each session was read without an error.
        Assert.IsTrue(Sessions.Rows.Cast(Of DataRow).All(Function(r) IsDBNull(r("WTSErrorText"))))
        Dim First As DataRow = Sessions.Rows(0)
        Assert.AreEqual("WTSActive", First("WTSConnectState"))
        ' The first session's domain column holds this machine's host name.
        Assert.AreEqual(Net.Dns.GetHostName, First("WTSDomainName"))
        Assert.IsNotEmpty(First("WTSUserName").ToString)
        Assert.IsTrue(Net.IPAddress.TryParse(First("WTSClientAddress").ToString, Nothing))
    End Sub

    <Test>
    Public Sub MouseMoveMovesThePointer()
        Dim Screen As Rectangle = Windows.Forms.Screen.PrimaryScreen.Bounds
        ' 32768 and 16384 land at half the screen width and a quarter of its height, as the assert
        ' expects.
        Frm.MouseMove(32768, 16384)
        Assert.AreEqual(New Point(Screen.Width \ 2, Screen.Height \ 4), Cursor.Position)
        ' With no arguments, the pointer moves one pixel right and one pixel down.
        Frm.MouseMove()
        Assert.AreEqual(New Point(Screen.Width \ 2 + 1, Screen.Height \ 4 + 1), Cursor.Position)
    End Sub

End Class
