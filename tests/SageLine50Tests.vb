''' <summary>
''' Opens a named data source through SageLine50, reads its NOMINAL_LEDGER table, and checks record
''' counts, key lookups, description labels and the connection-state label. A failed Open with False
''' as its second argument returns False without showing a message, and Open with no arguments uses
''' the DSN given to the constructor.
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SageLine50Tests

    Private Const DSN As String = "DSN=SageLine50;"

    <Test>
    Public Sub OpenWithTheStandInDsnOrAMissingOne()
        Using Closer As New MsgBoxCloser
            Dim Sage As New SageLine50
            Assert.IsFalse(Sage.Open("DSN=NoSuchDsn;", False))
            Assert.IsFalse(Sage.IsConnected)
            ' A closed connection reports -1 as the count rather than failing.
            Assert.AreEqual(-1, Sage.GetRecordCount("NOMINAL_LEDGER"))
            Assert.IsEmpty(Closer.Texts)
            Assert.IsTrue(Sage.Open(DSN, False))
            Assert.IsTrue(Sage.IsConnected)
            Sage.Close()
        End Using
    End Sub

    <Test>
    Public Sub ReadsTheNominalLedger()
        Dim Sage As New SageLine50(DSN)
        Assert.IsTrue(Sage.Open())
        Dim Status As New Label
        Sage.SetConnStateDescription(Status)
        Assert.AreEqual("Sage Connected Ok", Status.Text)

        Assert.AreEqual(4, Sage.GetRecordCount("NOMINAL_LEDGER"))
        Dim dt As New DataTable("NOMINAL_LEDGER")
        ' The fill returns one more row than the record count, and row 0 carries a null
        ' ACCOUNT_REF ahead of the named rows.
        Assert.AreEqual(5, Sage.FillDataTable(dt, "SELECT ACCOUNT_REF, NAME FROM NOMINAL_LEDGER ORDER BY NAME", True))
        Assert.IsTrue(IsDBNull(dt.Rows(0)("ACCOUNT_REF")))
        Assert.AreEqual("Bank Current Account", dt.Rows(1)("NAME"))
        dt.Constraints.Add(New UniqueConstraint(dt.Columns("NAME")))
        Assert.Throws(Of ConstraintException)(Sub() dt.Rows.Add("9999", "Bank Current Account"), "the filled table keeps its constraints")

        ' TableRead looks the key up in the view's sort column, so the view must be sorted on
        ' ACCOUNT_REF first.
        dt.DefaultView.Sort = "ACCOUNT_REF"
        Dim Row As DataRow = Nothing
        Assert.IsTrue(Sage.TableRead(dt, Row, True, "4000"))
        Assert.AreEqual("Sales Type A", Row("NAME"))
        Using Closer As New MsgBoxCloser
            ' With False a missing key fails quietly; with True it also shows a message naming the
            ' key and the table.
            Assert.IsFalse(Sage.TableRead(dt, Row, False, "9999"))
            Assert.IsEmpty(Closer.Texts)
            Assert.IsFalse(Sage.TableRead(dt, Row, True, "9999"))
            Assert.AreEqual("TableRead: Missing Record '9999' In Table 'NOMINAL_LEDGER'", Closer.Texts.Single)
        End Using

        Dim Nominal As New Label
        Sage.SetNominalDescription("7500", Nominal)
        Assert.AreEqual("Office Stationery", Nominal.Text)
        ' A quote in the code gives the missing text instead of an error.
        Sage.SetNominalDescription("75'00", Nominal)
        Assert.AreEqual("*** Missing ***", Nominal.Text)

        Sage.Close()
        Sage.SetConnStateDescription(Status)
        Assert.AreEqual("Sage Not Connected", Status.Text)
        Assert.AreEqual(Color.Red, Status.ForeColor)
    End Sub

End Class
