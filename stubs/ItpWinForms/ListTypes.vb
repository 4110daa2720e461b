' Stand-in for the Itp.WinForms list-control library: the enums, event arguments, layout and paint
' provider types that IXRORIO.LorraNix names. Only the members that its code calls are here.
Imports System.ComponentModel
Imports System.Text.RegularExpressions

Namespace ListControls

    ''' <summary>
    ''' Declares the list control's enums, event-argument records and layout, paint and match types,
    ''' most of which only store the values their constructors receive. ListItemLayout starts with
    ''' ContentRectangle as Bounds inset 2 pixels left and right and 1 pixel top and bottom, so
    ''' bounds of 100 by 20 give 96 by 18, and with CustomRectangle1 empty.
    ''' DrawListItemEventArgs.Draw writes its cell text into that ContentRectangle with a brush from
    ''' PaintManager. PaintManager creates one SolidBrush per ARGB value on the first request for it
    ''' and hands back that same brush afterwards.
    ''' </summary>
    Public Enum ListDropDownAutoResizeMethod
        None
        Content
        ListWidthGreatest
    End Enum

    Public Enum SortIndicator
        None
        Ascending
        Descending
    End Enum

    Public Enum CompareMethod
        EqualTo
        StartsWith
        Contains
    End Enum

    Public Enum ListUserAction
        None
        MouseClick
        KeyPress
        KeyDown
    End Enum

    Public Enum ListElement
        None
        Item
        CheckBox
        Header
    End Enum

    Public Enum ListAutoFindMethod
        None
        StartsWith
    End Enum

    Public Class ListRowStateChangedEventArgs
        Inherits EventArgs
        Public ReadOnly Row As Integer
        Public ReadOnly SelectedIndexChanged As Boolean
        Public Sub New(ByVal row As Integer, ByVal selectedIndexChanged As Boolean)
            Me.Row = row
            Me.SelectedIndexChanged = selectedIndexChanged
        End Sub
    End Class

    Public Class ListRowCheckStateChangingEventArgs
        Inherits CancelEventArgs
        Public ReadOnly Row As Integer
        Public ReadOnly NewState As CheckState
        Public Sub New(ByVal row As Integer, ByVal newState As CheckState)
            Me.Row = row
            Me.NewState = newState
        End Sub
    End Class

    Public Class ListSelectedIndexChangingEventArgs
        Inherits CancelEventArgs
        Public ReadOnly NewIndex As Integer
        Public ReadOnly UserAction As ListUserAction
        Public Sub New(ByVal newIndex As Integer, ByVal userAction As ListUserAction)
            Me.NewIndex = newIndex
            Me.UserAction = userAction
        End Sub
    End Class

    ''' <summary>
    ''' The edit area's text; a handler may change it before it is drawn. Nothing when the control
    ''' has no text.
    ''' </summary>
    Public Class DrawComboEditEventArgs
        Inherits EventArgs
        Public Property Text As String
        Public ReadOnly Graphics As Graphics
        Public Sub New(ByVal graphics As Graphics, ByVal text As String)
            Me.Graphics = graphics
            Me.Text = text
        End Sub
    End Class

    Public Class HitTestInfo
        Public ReadOnly Element As ListElement
        Public ReadOnly Row As Integer
        Public Sub New(ByVal element As ListElement, ByVal row As Integer)
            Me.Element = element
            Me.Row = row
        End Sub
    End Class

    ''' <summary>
    ''' Where a cell's parts go: ContentRectangle holds the text, CustomRectangle1 is free for a
    ''' provider's own drawing.
    ''' </summary>
    Public Class ListItemLayout
        Public ReadOnly Bounds As Rectangle
        Public Property ContentRectangle As Rectangle
        Public Property CustomRectangle1 As Rectangle
        Public Sub New(ByVal bounds As Rectangle)
            Me.Bounds = bounds
            SetDefaultLayout()
        End Sub
        Public Sub SetDefaultLayout()
            ContentRectangle = Rectangle.Inflate(Bounds, -2, -1)
            CustomRectangle1 = Rectangle.Empty
        End Sub
    End Class

    Public MustInherit Class ListColumnLayoutProviderBase
        Public MustOverride Sub SetItemLayout(ByVal itemLayout As ListItemLayout)
    End Class

    Public Interface IListColumnPaintProvider
        Sub DrawItem(ByVal e As DrawListItemEventArgs)
        Sub DrawHeader(ByVal e As DrawListHeaderEventArgs)
        Sub DrawGroupHeader(ByVal e As DrawListGroupHeaderEventArgs)
    End Interface

    ''' <summary>
    ''' One cell being drawn. Draw paints its text into the layout's ContentRectangle; a provider that
    ''' draws the rest itself sets Handled.
    ''' </summary>
    Public Class DrawListItemEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics
        Public ReadOnly Layout As ListItemLayout
        Public ReadOnly UnderlyingItem As Object
        Public ReadOnly PaintManager As Drawing.PaintManager
        Public Property Handled As Boolean
        Private ReadOnly CellText As String
        Private ReadOnly CellFont As Font
        Private ReadOnly CellColor As Color
        Private ReadOnly CellFormat As StringFormat

        Friend Sub New(ByVal graphics As Graphics, ByVal layout As ListItemLayout, ByVal underlyingItem As Object, ByVal paintManager As Drawing.PaintManager,
                       ByVal text As String, ByVal font As Font, ByVal color As Color, ByVal format As StringFormat)
            Me.Graphics = graphics
            Me.Layout = layout
            Me.UnderlyingItem = underlyingItem
            Me.PaintManager = paintManager
            CellText = text
            CellFont = font
            CellColor = color
            CellFormat = format
        End Sub

        Public Sub Draw()
            Graphics.DrawString(CellText, CellFont, PaintManager.SolidBrushFromCache(CellColor), Layout.ContentRectangle, CellFormat)
        End Sub
    End Class

    Public Class DrawListHeaderEventArgs
        Inherits EventArgs
        Public ReadOnly Graphics As Graphics
        Public ReadOnly Bounds As Rectangle
        Public Property Handled As Boolean
        Friend Sub New(ByVal graphics As Graphics, ByVal bounds As Rectangle)
            Me.Graphics = graphics
            Me.Bounds = bounds
        End Sub
    End Class

    Public Class DrawListGroupHeaderEventArgs
        Inherits EventArgs
    End Class

End Namespace

Namespace Data

    Public Enum ExportOptions
        ActualText
        DisplayText
    End Enum

    Public Enum FindOptions
        None
    End Enum

    ''' <summary>
    ''' A row matches when the text of cell Column matches Pattern.
    ''' </summary>
    Public Class MatchInfo
        Public ReadOnly Column As Integer
        Public ReadOnly Pattern As Regex
        Public ReadOnly UseNullText As Boolean
        Public Sub New(ByVal column As Integer, ByVal pattern As Regex, ByVal useNullText As Boolean)
            Me.Column = column
            Me.Pattern = pattern
            Me.UseNullText = useNullText
        End Sub
    End Class

End Namespace

Namespace Drawing

    ''' <summary>
    ''' Keeps one solid brush per colour for the painting code.
    ''' </summary>
    Public Class PaintManager
        Private ReadOnly Brushes As New Dictionary(Of Integer, SolidBrush)
        Public Function SolidBrushFromCache(ByVal color As Color) As SolidBrush
            Dim Brush As SolidBrush = Nothing
            If Not Brushes.TryGetValue(color.ToArgb, Brush) Then
                Brush = New SolidBrush(color)
                Brushes.Add(color.ToArgb, Brush)
            End If
            Return Brush
        End Function
    End Class

End Namespace
