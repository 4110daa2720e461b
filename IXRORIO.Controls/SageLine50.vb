' Wraps one ODBC connection for Windows Forms code: it opens the connection from a DSN connection
' string and runs SQL into DataTables. Open records success in IsConnected. FillDataTable and
' GetRecordCount check that flag before touching the connection and return 0 or -1 when it is
' False. TableRead searches rows already loaded in a table through its DefaultView. The two
' Set...Description methods colour a Label from the live connection state, and the second also
' looks up a nominal account name. Dialogs use OEMNAME as their title.
Imports System.ComponentModel
Imports System.Data.Odbc

Public NotInheritable Class SageLine50

    ''' <summary>
    ''' Open(String, Boolean) overwrites this with whatever string it is given, so the overloads
    ''' without a string reuse the most recent one.
    ''' </summary>
    Private m_DSNString As String
    Private m_Connection As OdbcConnection
    ''' <summary>
    ''' Only a flag: FillDataTable and GetRecordCount rely on it rather than m_Connection.State, and
    ''' the public setter changes it without touching the connection.
    ''' </summary>
    Private m_IsConnected As Boolean

    Public Sub New()
        m_IsConnected = False
    End Sub

    Public Sub New(ByVal dsnString As Object)
        m_IsConnected = False
        ' ToString is called on the argument, so Nothing raises NullReferenceException.
        m_DSNString = dsnString.ToString
    End Sub

    <Category("SageLine50 Properties"), Description("The DSN Connection String To The Database, i.e: DSN=SageLine50v19;uid=manager;pwd=;")>
    Public Property DSNString() As String
        Get
            Return m_DSNString
        End Get
        Set(ByVal value As String)
            m_DSNString = value
        End Set
    End Property

    <Category("SageLine50 Properties"), Description("Flag For The Caller To Tell If We Are Connected To The Database")>
    Public Property IsConnected() As Boolean
        Get
            Return m_IsConnected
        End Get
        Set(ByVal value As Boolean)
            m_IsConnected = value
        End Set
    End Property

    Public Function Open() As Boolean
        Return Open(m_DSNString, False)
    End Function

    Public Function Open(ByVal dsnString As Object) As Boolean
        Return Open(dsnString.ToString, False)
    End Function

    Public Function Open(ByVal showSuccessMsg As Boolean) As Boolean
        Return Open(m_DSNString, showSuccessMsg)
    End Function

    ''' <summary>
    ''' Each call disposes any earlier connection and builds a new one. Exceptions are swallowed, so
    ''' the outcome shows only in the return value, in IsConnected and, when showSuccessMsg is True,
    ''' in a dialog.
    ''' </summary>
    Public Function Open(ByVal dsnString As String, ByVal showSuccessMsg As Boolean) As Boolean
        Try
            m_DSNString = dsnString
            If m_Connection IsNot Nothing Then m_Connection.Dispose()
            m_Connection = New OdbcConnection()
            m_Connection.ConnectionString = m_DSNString
            m_Connection.Open()
            If showSuccessMsg Then MsgBox("Sage Line 50 Database Opened Ok", MsgBoxStyle.Information, OEMNAME)
            m_IsConnected = True
            Return True
        Catch ex As Exception
        End Try
        ' Reached only when the Try block failed, so showSuccessMsg also controls the error
        ' dialog.
        If showSuccessMsg Then
            MsgBox("Error Opening Sage Database With Connection String" + vbCr + vbCr + m_DSNString, MsgBoxStyle.Critical, OEMNAME)
        End If
        m_IsConnected = False
        Return False
    End Function

    Public Sub Close()
        ' With no connection, or one already closed, the method returns early and IsConnected
        ' keeps its current value.
        If m_Connection Is Nothing Then Exit Sub
        If m_Connection.State = ConnectionState.Closed Then Exit Sub
        ' Lets IsConnected be cleared even if Close throws.
        On Error Resume Next
        m_Connection.Close()
        m_IsConnected = False
    End Sub

    Public Function FillDataTable(ByRef dt As DataTable, ByVal sqlStr As String) As Integer
        Return FillDataTable(dt, sqlStr, False)
    End Function

    ''' <summary>
    ''' Existing rows are cleared but the table's columns stay, then the adapter fills it.
    ''' BeginLoadData and EndLoadData suspend notifications and constraint checks during the load. A
    ''' blank row added at index 0 is counted, so 5 fetched rows return 6. Errors are rethrown as a
    ''' plain Exception carrying the full text of the original.
    ''' </summary>
    Public Function FillDataTable(ByRef dt As DataTable, ByVal sqlStr As String, addBlankLine As Boolean) As Integer
        If m_IsConnected = False Then Return 0
        dt.Rows.Clear()
        Try
            'Fill our DataTable with records from our SQL statement
            Dim odbcCmd As New OdbcCommand(sqlStr, m_Connection)
            Dim da As OdbcDataAdapter = New OdbcDataAdapter(odbcCmd)
            dt.BeginLoadData()
            da.Fill(dt)
            dt.EndLoadData()
            da.Dispose()
            If addBlankLine Then
                dt.Rows.InsertAt(dt.NewRow, 0)
            End If
            Return dt.Rows.Count
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
    End Function

    ''' <summary>
    ''' Returns -1 when not connected, which differs from the 0 an empty table gives. A count cell
    ''' that does not parse also leaves rtnVal at 0.
    ''' </summary>
    Public Function GetRecordCount(ByVal tblNam As String) As Integer
        If m_IsConnected = False Then Return -1
        Dim rtnVal As Integer = 0
        Dim dt As New DataTable
        Try
            FillDataTable(dt, "SELECT COUNT(*) FROM " & tblNam)
            Int32.TryParse(dt.Rows(0).Item(0).ToString, rtnVal)
        Catch ex As Exception
            Throw New Exception(ex.ToString)
        End Try
        dt.Dispose()
        Return rtnVal
    End Function

    Public Function TableRead(ByVal dt As DataTable, ByRef dr As DataRow, ByVal shouldExist As Boolean, ByVal Key1 As Object, Optional ByVal Key2 As Object = "", Optional ByVal Key3 As Object = "", Optional ByVal Key4 As Object = "") As Boolean
        Dim rowNum As Integer
        ' Find searches on the view's sort key, so the caller must have set DefaultView.Sort,
        ' otherwise Find throws. Only Key1 is searched; Key2 appears only in the missing-record
        ' message.
        rowNum = dt.DefaultView.Find(Key1)
        If rowNum = -1 Then
            If shouldExist Then
                Dim Str As String = Key1.ToString
                If Key2.ToString <> "" Then
                    Str += "," + Key2.ToString
                End If
                MsgBox("TableRead: Missing Record '" & Str & "' In Table '" & dt.TableName & "'", MsgBoxStyle.Critical, OEMNAME)
            End If
            Return False
        End If
        ' Find returns an index into the sorted view, so the row is taken from the view rather
        ' than dt.Rows, whose order may differ.
        dr = dt.DefaultView.Item(rowNum).Row
        Return True
    End Function

    Public Sub SetConnStateDescription(ByVal lblDesc As Label)
        With lblDesc
            ' Reads m_Connection directly, so Open must have been called at least once. Any state
            ' other than Closed or Open shows blue.
            Select Case m_Connection.State
                Case ConnectionState.Closed
                    .ForeColor = Color.Red
                    .Text = "Sage Not Connected"
                Case ConnectionState.Open
                    .ForeColor = Color.DarkGreen
                    .Text = "Sage Connected Ok"
                Case Else
                    .ForeColor = Color.Blue
                    .Text = "Sage Connection Unknown"
            End Select
        End With
    End Sub

    Public Sub SetNominalDescription(ByVal nominalCode As String, ByVal lblDesc As Label)
        With lblDesc
            Select Case m_Connection.State
                Case ConnectionState.Closed
                    .ForeColor = Color.Red
                    .Text = "Sage Not Connected"
                Case ConnectionState.Open
                    .ForeColor = Color.DarkGreen
                    Dim dt As New DataTable()
                    ' Doubling quotes keeps a code such as O'Neil inside the string literal as
                    ' O''Neil. FillDataTable returns without querying when IsConnected is False,
                    ' even if the state is Open.
                    FillDataTable(dt, "SELECT NAME FROM NOMINAL_LEDGER WHERE ACCOUNT_REF='" & Replace(nominalCode, "'", "''") & "'")
                    ' A name is shown only when exactly one row matches; zero or several rows both
                    ' show "*** Missing ***".
                    If dt.Rows.Count = 1 Then
                        .Text = dt.Rows(0).Item("NAME").ToString
                    Else
                        .Text = "*** Missing ***"
                    End If
                    dt.Dispose()
                Case Else
                    .ForeColor = Color.Blue
                    .Text = "Sage Connection Unknown"
            End Select
        End With
    End Sub

End Class
