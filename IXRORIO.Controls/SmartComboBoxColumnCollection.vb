''' <summary>
''' Keeps SmartComboBox list columns in a growable array, looked up by position or by Name. Add
''' rejects a column whose Name is already present, grows the array by one slot with ReDim Preserve,
''' and then increments the count. An unknown name throws rather than returning Nothing. Index
''' lookups go straight to the array, so an index at or beyond Count, or any index after Clear drops
''' the array, fails.
''' </summary>
Public Class SmartComboBoxColumnCollection

    Private m_Item() As SmartComboBoxColumn = Nothing
    Private m_Count As Integer = 0

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Count
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal index As Integer) As SmartComboBoxColumn
        Get
            Return m_Item(index)
        End Get
    End Property

    Default Public ReadOnly Property Item(ByVal name As String) As SmartComboBoxColumn
        Get
            ' Returns The Named Column
            For i As Integer = 0 To m_Count - 1
                If (m_Item(i).Name = name) Then Return m_Item(i)
            Next
            Throw New Exception("Column: " & name & " Is Not A Valid Column")
        End Get
    End Property

    Public Sub Add(ByVal column As SmartComboBoxColumn)
        ' Adds A New Column To The Collection. Duplicates Are Not Allowed
        If Contains(column) Then Throw New Exception("Column Collection Already Contains A Column Named:" & column.Name)
        ReDim Preserve m_Item(m_Count)
        m_Item(m_Count) = column
        m_Count += 1
    End Sub

    Public Function Contains(ByVal column As SmartComboBoxColumn) As Boolean
        For i As Integer = 0 To Count - 1
            If (m_Item(i).Name = column.Name) Then Return True
        Next
        Return False
    End Function

    Public Sub Clear()
        ' Clears The Column Collection
        m_Count = 0
        m_Item = Nothing
    End Sub

End Class
