' Stand-in for the Itp.WinForms list-control library: a multi-column drop-down list that stores,
' finds, sorts, checks, exports and draws its rows. Only the members that IXRORIO.LorraNix calls
' are here.
Imports System.ComponentModel
Imports Itp.WinForms.Data

Namespace ListControls

    ''' <summary>
    ''' One column: its cells (Item(row)) and how it is drawn.
    ''' </summary>
    Public Class ListColumn
        Friend ReadOnly Values As New List(Of Object)
        Public Property DataType As Type
        Public Property Width As Integer = 120
        Public Property HeaderText As String = ""
        Public Property NullText As String = ""
        Public Property ItemAlignment As StringAlignment = StringAlignment.Near
        Public Property ItemLineAlignment As StringAlignment = StringAlignment.Center
        Public Property HeaderAlignment As StringAlignment = StringAlignment.Near
        Public Property HeaderSortUIText As Boolean
        Public Property SortIndicator As SortIndicator
        Public Property CustomLayoutProvider As ListColumnLayoutProviderBase
        Public Property CustomPaintProvider As IListColumnPaintProvider

        Friend Sub New(ByVal dataType As Type, ByVal rows As Integer)
            Me.DataType = dataType
            For i As Integer = 1 To rows
                Values.Add(Nothing)
            Next
        End Sub

        Default Public Property Item(ByVal row As Integer) As Object
            Get
                Return Values(row)
            End Get
            Set(ByVal value As Object)
                Values(row) = value
            End Set
        End Property

        ''' <summary>
        ''' The text of a cell: ActualText gives "" for an empty cell, DisplayText its NullText.
        ''' </summary>
        Friend Function CellText(ByVal row As Integer, ByVal options As ExportOptions) As String
            Dim Value As Object = Values(row)
            If Value Is Nothing OrElse IsDBNull(Value) Then Return If(options = ExportOptions.DisplayText, NullText, "")
            Return Value.ToString
        End Function
    End Class

    Public Class ListColumnCollection
        Implements IEnumerable(Of ListColumn)

        Private ReadOnly Owner As ListControlBase
        Private ReadOnly List As New List(Of ListColumn)

        Friend Sub New(ByVal owner As ListControlBase)
            Me.Owner = owner
        End Sub

        Default Public ReadOnly Property Item(ByVal index As Integer) As ListColumn
            Get
                Return List(index)
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return List.Count
            End Get
        End Property

        Public Function Add(ByVal dataType As Type) As ListColumn
            Dim Column As New ListColumn(dataType, Owner.Rows)
            List.Add(Column)
            Owner.Invalidate()
            Return Column
        End Function

        Public Sub Clear()
            List.Clear()
            Owner.Invalidate()
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ListColumn) Implements IEnumerable(Of ListColumn).GetEnumerator
            Return List.GetEnumerator
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return List.GetEnumerator
        End Function
    End Class

    ''' <summary>
    ''' The rows and columns of a list and what is done with them. A new or cleared list has one
    ''' column and no rows.
    ''' </summary>
    Public MustInherit Class ListControlBase
        Inherits Control

        Private ReadOnly m_Columns As ListColumnCollection
        Private m_Rows As Integer
        ''' <summary>
        ''' Per row: the item the row came from (a DataRow or list element), and its check state.
        ''' </summary>
        Private ReadOnly Items As New List(Of Object)
        Private ReadOnly Checks As New List(Of Boolean)
        Private m_SelectedIndex As Integer = -1
        Private m_HitTest As New HitTestInfo(ListElement.None, -1)

        Public Event RowStateChanged(ByVal sender As Object, ByVal e As ListRowStateChangedEventArgs)

        Protected Sub New()
            m_Columns = New ListColumnCollection(Me)
            m_Columns.Add(GetType(Object))
        End Sub

        Public ReadOnly Property Columns As ListColumnCollection
            Get
                Return m_Columns
            End Get
        End Property

        Default Public ReadOnly Property Item(ByVal column As Integer) As ListColumn
            Get
                Return m_Columns(column)
            End Get
        End Property

        ''' <summary>
        ''' Setting it adds empty rows at the end or removes rows from the end.
        ''' </summary>
        <Browsable(False)>
        Public Property Rows As Integer
            Get
                Return m_Rows
            End Get
            Set(ByVal value As Integer)
                If value < m_Rows Then
                    RemoveRowsAt(value, m_Rows - value)
                Else
                    For i As Integer = m_Rows To value - 1
                        For Each Column As ListColumn In m_Columns
                            Column.Values.Add(Nothing)
                        Next
                        Items.Add(Nothing)
                        Checks.Add(False)
                    Next
                    m_Rows = value
                End If
                Invalidate()
            End Set
        End Property

        Public Property DataSource As Object
        Public Property SimpleIListBinding As Boolean
        ''' <summary>
        ''' The column whose text the edit area shows.
        ''' </summary>
        Public Property EditCol As Integer
        Public Property CheckedList As Boolean
        ''' <summary>
        ''' The column whose cells carry the check boxes.
        ''' </summary>
        Public Property CheckedListCol As Integer
        ''' <summary>
        ''' The row the list opens at.
        ''' </summary>
        <Browsable(False)>
        Public Property CurrentRow As Integer

        <Browsable(False)>
        Public ReadOnly Property HitTest As HitTestInfo
            Get
                Return m_HitTest
            End Get
        End Property

        Public Sub Clear()
            m_Columns.Clear()
            Rows = 0
            m_Columns.Add(GetType(Object))
            DataSource = Nothing
            m_SelectedIndex = -1
            Text = ""
        End Sub

        ''' <summary>
        ''' Copies DataSource into the list's own columns and rows: a DataTable's columns (header
        ''' text from their names), or the elements of a list as one column.
        ''' </summary>
        Public Sub MakeUnbound()
            Rows = 0
            m_Columns.Clear()
            If TypeOf DataSource Is DataTable Then
                Dim Table As DataTable = CType(DataSource, DataTable)
                For Each DataColumn As DataColumn In Table.Columns
                    m_Columns.Add(DataColumn.DataType).HeaderText = DataColumn.ColumnName
                Next
                For Each Row As DataRow In Table.Rows
                    AddRow(Row, Row.ItemArray)
                Next
            ElseIf TypeOf DataSource Is IList Then
                Dim Column As ListColumn = m_Columns.Add(GetType(Object))
                For Each Element As Object In CType(DataSource, IList)
                    Column.DataType = Element.GetType
                    AddRow(Element, New Object() {Element})
                Next
            End If
            DataSource = Nothing
        End Sub

        Private Sub AddRow(ByVal item As Object, ByVal values As Object())
            Rows += 1
            For c As Integer = 0 To values.Length - 1
                m_Columns(c)(m_Rows - 1) = values(c)
            Next
            Items(m_Rows - 1) = item
        End Sub

        Public Sub RemoveRowsAt(ByVal index As Integer, ByVal count As Integer)
            For Each Column As ListColumn In m_Columns
                Column.Values.RemoveRange(index, count)
            Next
            Items.RemoveRange(index, count)
            Checks.RemoveRange(index, count)
            m_Rows -= count
            If m_SelectedIndex >= m_Rows Then m_SelectedIndex = -1
            Invalidate()
        End Sub

        ''' <summary>
        ''' The item the row came from: a DataRow or list element, or Nothing for a row added here.
        ''' </summary>
        Friend Function UnderlyingItem(ByVal row As Integer) As Object
            Return Items(row)
        End Function

        <Browsable(False)>
        Public Property SelectedIndex As Integer
            Get
                Return m_SelectedIndex
            End Get
            Set(ByVal value As Integer)
                SelectRow(value, ListUserAction.None)
            End Set
        End Property

        ''' <summary>
        ''' Moves the selection unless OnSelectedIndexChanging cancels it, then shows the row's
        ''' EditCol text. Returns whether the selection moved.
        ''' </summary>
        Friend Function SelectRow(ByVal row As Integer, ByVal action As ListUserAction) As Boolean
            If row = m_SelectedIndex Then Return True
            Dim e As New ListSelectedIndexChangingEventArgs(row, action)
            OnSelectedIndexChanging(e)
            If e.Cancel Then Return False
            m_SelectedIndex = row
            If row >= 0 Then
                CurrentRow = row
                Text = m_Columns(EditCol).CellText(row, ExportOptions.DisplayText)
            Else
                Text = ""
            End If
            OnRowStateChanged(New ListRowStateChangedEventArgs(row, True))
            Invalidate()
            Return True
        End Function

        Public Function GetSelectedItem(ByVal column As Integer) As Object
            If m_SelectedIndex < 0 Then Return Nothing
            Return m_Columns(column)(m_SelectedIndex)
        End Function

        Protected Overridable Sub OnSelectedIndexChanging(ByVal e As ListSelectedIndexChangingEventArgs)
        End Sub

        Protected Overridable Sub OnRowCheckStateChanging(ByVal e As ListRowCheckStateChangingEventArgs)
        End Sub

        Protected Overridable Sub OnRowStateChanged(ByVal e As ListRowStateChangedEventArgs)
            RaiseEvent RowStateChanged(Me, e)
        End Sub

        ''' <summary>
        ''' Sets a row's check from code; no Changing or Changed events are raised.
        ''' </summary>
        Public Sub SetCheckState(ByVal row As Integer, ByVal state As CheckState)
            If row < 0 OrElse row >= m_Rows Then Return
            Checks(row) = (state = CheckState.Checked)
            Invalidate()
        End Sub

        Friend Function IsChecked(ByVal row As Integer) As Boolean
            Return Checks(row)
        End Function

        Public Sub ClearRowCheckState()
            For i As Integer = 0 To m_Rows - 1
                Checks(i) = False
            Next
            Invalidate()
        End Sub

        Public ReadOnly Property CheckedCount As Integer
            Get
                Return Checks.Where(Function(c) c).Count
            End Get
        End Property

        ''' <summary>
        ''' A user's click on a row's check box: OnRowCheckStateChanging may cancel it, and a change
        ''' that goes through is reported by OnRowStateChanged.
        ''' </summary>
        Friend Sub UserToggleCheck(ByVal row As Integer)
            Dim e As New ListRowCheckStateChangingEventArgs(row, If(Checks(row), CheckState.Unchecked, CheckState.Checked))
            OnRowCheckStateChanging(e)
            If e.Cancel Then Return
            Checks(row) = (e.NewState = CheckState.Checked)
            OnRowStateChanged(New ListRowStateChangedEventArgs(row, False))
            Invalidate()
        End Sub

        Friend Sub SetHitTest(ByVal element As ListElement, ByVal row As Integer)
            m_HitTest = New HitTestInfo(element, row)
        End Sub

        ''' <summary>
        ''' The first row whose cell text compares to text, or -1.
        ''' </summary>
        Public Function Find(ByVal column As Integer, ByVal text As String, ByVal compare As CompareMethod, ByVal matchCase As Boolean) As Integer
            Dim Comparison As StringComparison = If(matchCase, StringComparison.Ordinal, StringComparison.OrdinalIgnoreCase)
            For r As Integer = 0 To m_Rows - 1
                Dim Cell As String = m_Columns(column).CellText(r, ExportOptions.ActualText)
                Select Case compare
                    Case CompareMethod.EqualTo
                        If String.Equals(Cell, text, Comparison) Then Return r
                    Case CompareMethod.StartsWith
                        If Cell.StartsWith(text, Comparison) Then Return r
                    Case CompareMethod.Contains
                        If Cell.IndexOf(text, Comparison) >= 0 Then Return r
                End Select
            Next
            Return -1
        End Function

        ''' <summary>
        ''' The first row from firstRow to lastRow whose cells match every MatchInfo, or -1.
        ''' </summary>
        Public Function Find(ByVal matches As MatchInfo(), ByVal options As FindOptions, ByVal firstRow As Integer, ByVal lastRow As Integer) As Integer
            For r As Integer = Math.Max(firstRow, 0) To Math.Min(lastRow, m_Rows - 1)
                Dim Row As Integer = r
                If matches.All(Function(m) m.Pattern.IsMatch(m_Columns(m.Column).CellText(Row, If(m.UseNullText, ExportOptions.DisplayText, ExportOptions.ActualText)))) Then Return r
            Next
            Return -1
        End Function

        Public Sub Sort(ByVal column As Integer, ByVal ascending As Boolean)
            Sort(column, ascending, False)
        End Sub

        ''' <summary>
        ''' Reorders the rows on a column's values (text where the values are not alike), keeping the
        ''' selected row selected. showIndicator sets that column's SortIndicator.
        ''' </summary>
        Public Sub Sort(ByVal column As Integer, ByVal ascending As Boolean, ByVal showIndicator As Boolean)
            Dim Values As List(Of Object) = m_Columns(column).Values
            Dim Order As Integer() = Enumerable.Range(0, m_Rows).ToArray
            Dim Comparer As Comparison(Of Integer) = Function(a, b) CompareValues(Values(a), Values(b))
            Order = If(ascending, Order.OrderBy(Function(i) i, Comparer.ToComparer), Order.OrderByDescending(Function(i) i, Comparer.ToComparer)).ToArray
            For Each Col As ListColumn In m_Columns
                Dim Old As Object() = Col.Values.ToArray
                For i As Integer = 0 To m_Rows - 1
                    Col.Values(i) = Old(Order(i))
                Next
            Next
            Dim OldItems As Object() = Items.ToArray, OldChecks As Boolean() = Checks.ToArray
            For i As Integer = 0 To m_Rows - 1
                Items(i) = OldItems(Order(i))
                Checks(i) = OldChecks(Order(i))
            Next
            If m_SelectedIndex >= 0 Then m_SelectedIndex = Array.IndexOf(Order, m_SelectedIndex)
            If showIndicator Then
                For Each Col As ListColumn In m_Columns
                    Col.SortIndicator = SortIndicator.None
                Next
                m_Columns(column).SortIndicator = If(ascending, SortIndicator.Ascending, SortIndicator.Descending)
            End If
            Invalidate()
        End Sub

        Private Shared Function CompareValues(ByVal x As Object, ByVal y As Object) As Integer
            Dim xEmpty As Boolean = x Is Nothing OrElse IsDBNull(x), yEmpty As Boolean = y Is Nothing OrElse IsDBNull(y)
            If xEmpty OrElse yEmpty Then Return yEmpty.CompareTo(xEmpty)
            If x.GetType Is y.GetType AndAlso TypeOf x Is IComparable AndAlso Not x.GetType.IsEnum Then Return CType(x, IComparable).CompareTo(y)
            Return String.Compare(x.ToString, y.ToString, StringComparison.OrdinalIgnoreCase)
        End Function

        ''' <summary>
        ''' The text of the cells from firstCol to lastCol of the rows from firstRow to lastRow (-1 for
        ''' the last), only the checked rows in a checked list: cells joined by columnSeparator, rows
        ''' by rowSeparator.
        ''' </summary>
        Public Function Export(ByVal options As ExportOptions, ByVal firstCol As Integer, ByVal firstRow As Integer, ByVal lastCol As Integer, ByVal lastRow As Integer,
                               ByVal header As String, ByVal footer As String, ByVal columnSeparator As String, ByVal rowPrefix As String,
                               ByVal rowSeparator As String, ByVal rowSuffix As String) As String
            If lastRow = -1 Then lastRow = m_Rows - 1
            Dim Lines As New List(Of String)
            For r As Integer = firstRow To lastRow
                If CheckedList AndAlso Not Checks(r) Then Continue For
                Dim Row As Integer = r
                Dim Cells As IEnumerable(Of String) = Enumerable.Range(firstCol, lastCol - firstCol + 1).Select(Function(c) m_Columns(c).CellText(Row, options))
                Lines.Add(rowPrefix & String.Join(columnSeparator, Cells) & rowSuffix)
            Next
            Return header & String.Join(rowSeparator, Lines) & footer
        End Function

    End Class

    Friend Module ComparisonExtensions
        <Runtime.CompilerServices.Extension>
        Friend Function ToComparer(ByVal comparison As Comparison(Of Integer)) As IComparer(Of Integer)
            Return Comparer(Of Integer).Create(comparison)
        End Function
    End Module

End Namespace
