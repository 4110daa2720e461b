' Draws a chart of several series, as lines or curves, onto a UserControl. Each ChartItem in Items
' holds a label, a color and integer values. Callers fill Items and call Draw, which sets the
' DrawChart flag and invalidates. OnPaint then lays out the axes from the control size and calls
' DrawAxis, DrawLabels, the two grid passes and Drawline for each series, in that order.
' DrawLabels also raises the shared MaxValue and MaxElements fields that the grid and line passes
' scale by, and Clear resets them and hides the chart.
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.ComponentModel.Design

<Designer(GetType(ChartDesigner))> Public Class Chart
    Inherits UserControl

    ''' <summary>
    ''' Joins the given container, so the container's owner disposes the chart along with it.
    ''' </summary>
    Public Sub New(ByVal Container As IContainer)
        MyClass.New()
        Container.Add(Me)
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "Class Level Declarations"

    ''' <summary>
    ''' Series drawn by OnPaint; replaced as a whole by Clear and by the Items setter.
    ''' </summary>
    Private m_Items As New ChartItems
    Private m_DrawGridLines As Boolean
    Private m_DrawPlotPoints As Boolean
    Private m_DrawWidth As Integer
    Private m_DrawStyle As Enums.ChartStyle
    ''' <summary>
    ''' Set by Draw and cleared by Clear; while False, OnPaint draws nothing of its own.
    ''' </summary>
    Private DrawChart As Boolean
    Private Const LeftPadding As Integer = 36
    Private Const RightPadding As Integer = 20
    Private Const TopPadding As Integer = 10
    Private Const BottomPadding As Integer = 40
    Private Const AxisWidth As Integer = 2
    Private DrawFont As New Font("Consolas", 8.25!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
    Private GridLinePen As New Pen(Color.Gray)
    ''' <summary>
    ''' Recomputed from the control size each time the chart is painted; OriginX and OriginY are the
    ''' pixel position of the axis corner, with Y growing downward.
    ''' </summary>
    Private VerticalAxisLength As Integer
    Private HorizontalAxisLength As Integer
    Private OriginX As Integer
    Private OriginY As Integer
    ''' <summary>
    ''' Largest value and largest value count over all series, raised by DrawLabels and reset only
    ''' by Clear, so they never shrink between Clear calls.
    ''' </summary>
    Private MaxValue As Integer
    Private MaxElements As Integer
    Private X1 As Single
    Private Y1 As Single
    Private X2 As Single
    Private Y2 As Single

#End Region

#Region "Public Properties"

    <Description("Property To Reach The Items Collection For All Lines"), Category("Chart Properties")> _
    Public Property Items() As ChartItems
        Get
            Return m_Items
        End Get
        Set(ByVal value As ChartItems)
            m_Items = value
        End Set
    End Property

    <Description("True=Autoscale & Draw Grid Lines, False=Ignore"), Category("Chart Properties")> _
    Public Property DrawGridLines() As Boolean
        Get
            Return m_DrawGridLines
        End Get
        Set(ByVal value As Boolean)
            m_DrawGridLines = value
        End Set
    End Property

    <Description("True=Draw Plot Rectangles, False=None"), Category("Chart Properties")> _
    Public Property DrawPlotPoints() As Boolean
        Get
            Return m_DrawPlotPoints
        End Get
        Set(ByVal value As Boolean)
            m_DrawPlotPoints = value
        End Set
    End Property

    <Description("The Thickness Of Each Line In Pixels"), Category("Chart Properties")> _
    Public Property DrawWidth() As Integer
        Get
            Return m_DrawWidth
        End Get
        Set(ByVal value As Integer)
            m_DrawWidth = value
            ' Values below 1 are raised to 1, so a line is at least one pixel wide.
            If m_DrawWidth < 1 Then m_DrawWidth = 1
        End Set
    End Property

    <Description("The Style Of Drawing The Chart"), Category("Chart Properties")> _
    Public Property DrawStyle() As Enums.ChartStyle
        Get
            Return m_DrawStyle
        End Get
        Set(ByVal value As Enums.ChartStyle)
            m_DrawStyle = value
        End Set
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Replaces the collection rather than emptying it, so a ChartItems reference taken earlier
    ''' from Items keeps the old series.
    ''' </summary>
    Public Sub Clear()
        m_Items = New ChartItems
        MaxValue = 0
        MaxElements = 0
        DrawChart = False
        Me.Invalidate()
    End Sub

    Public Sub Draw()
        DrawChart = True
        Me.Invalidate()
    End Sub

#End Region

#Region "Private Methods"

    ''' <summary>
    ''' Example: a 400 by 250 control gives the origin (36, 210), a vertical axis of 200 pixels and
    ''' a horizontal axis of 344 pixels.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If DrawChart Then
            OriginX = LeftPadding
            OriginY = Me.Height - BottomPadding
            VerticalAxisLength = Me.Height - TopPadding - BottomPadding
            HorizontalAxisLength = Me.Width - LeftPadding - RightPadding
            e.Graphics.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            DrawAxis(e.Graphics)
            DrawLabels(e.Graphics)

            DrawHorizontalGrid(e.Graphics)
            DrawVerticalGrid(e.Graphics)

            ' Series are drawn after the grid, so lines lie on top of the grid lines.
            For i = 0 To Items.Count - 1
                Drawline(i, e.Graphics)
            Next i
        End If
        MyBase.OnPaint(e)
    End Sub

    Private Sub DrawAxis(ByVal g As Graphics)
        Dim p As New Pen(Color.Black, 2)
        ' The horizontal axis runs from the origin to the right padding; the vertical one, a pixel
        ' right to sit on the 2-pixel pen, runs up to y 10, the top padding.
        g.DrawLine(p, OriginX, OriginY, Me.Width - RightPadding, OriginY)
        g.DrawLine(p, OriginX + 1.0F, CSng(OriginY), OriginX + 1.0F, 10.0F)
        p.Dispose()
    End Sub

    Private Sub DrawLabels(ByVal g As Graphics)
        ' Legend entries share the width from the origin to the right edge equally; 4 series on a
        ' 400-wide control get 91 pixels each. With no series the loop below does not run.
        Dim dist As Single = (Me.Width - OriginX) / Items.Count

        For i = 0 To Items.Count - 1

            X1 = OriginX + (i * dist)
            ' Swatches sit 24 pixels above the bottom edge, inside the bottom padding and below
            ' the count labels.
            Y1 = Me.Height - 24

            Dim sb As New SolidBrush(Items(i).Color)
            g.FillRectangle(sb, X1, Y1, 16, 16)
            sb.Dispose()

            TextRenderer.DrawText(g, Items(i).Label, DrawFont, New Point(CInt(X1 + 18), CInt(Y1 + 1)), Color.Black)

            ' Gathering the maxima here is why DrawLabels must run before the grid and line passes
            ' in OnPaint.
            If Items(i).MaxValue > MaxValue Then
                MaxValue = Items(i).MaxValue
            End If
            If Items(i).Elements > MaxElements Then
                MaxElements = Items(i).Elements
            End If

        Next i

    End Sub

    Private Sub DrawHorizontalGrid(ByVal g As Graphics)
        Dim sectionLength As Single = 16 '16 pixels for upto 10 horizontal grid lines
        Dim gridSections As Single = VerticalAxisLength / sectionLength
        ' Example: a 200-pixel axis has room for 12.5 sections of 16 pixels; a MaxValue of 5 cuts
        ' that to 5 sections of 40 pixels, one per unit. With MaxValue 0 no section is drawn.
        If gridSections > MaxValue Then
            gridSections = MaxValue
            sectionLength = VerticalAxisLength / MaxValue
        End If
        Dim gridIncrement As Single = MaxValue / gridSections
        gridSections = Math.Floor(CDec(gridSections))
        X1 = OriginX + 2
        X2 = Me.Width - RightPadding
        Dim labelValue As Single
        For i As Integer = 1 To CInt(gridSections)
            Y1 = OriginY - (i * sectionLength)
            If DrawGridLines Then g.DrawLine(GridLinePen, X1, Y1, X2, Y1)
            labelValue += gridIncrement
            ' Labels are right aligned in 5 characters at the left edge and lifted 6 pixels to
            ' centre on their line.
            TextRenderer.DrawText(g, CInt(labelValue).ToString.PadLeft(5), DrawFont, New Point(0, CInt(Y1 - 6)), Color.Black)
        Next i
    End Sub

    Private Sub DrawVerticalGrid(ByVal g As Graphics)
        ' Same scheme along the X axis with 20-pixel sections. Example: a 344-pixel axis fits 17.2
        ' sections; with MaxElements 10 there are 10 sections of 34.4 pixels labelled 1 to 10.
        Dim sectionLength As Single = 20 '20 pixels for upto 30 Vertical grid lines
        Dim gridSections As Single = HorizontalAxisLength / sectionLength
        If gridSections > MaxElements Then
            gridSections = MaxElements
            sectionLength = HorizontalAxisLength / MaxElements
        End If
        Dim gridIncrement As Single = MaxElements / gridSections
        gridSections = Math.Floor(CDec(gridSections))
        Y1 = OriginY - 1
        Y2 = 10
        Dim labelValue As Single
        For i As Integer = 1 To CInt(gridSections)
            X1 = OriginX + (i * sectionLength)
            If DrawGridLines Then g.DrawLine(GridLinePen, X1, Y1, X1, Y2)
            labelValue += gridIncrement
            TextRenderer.DrawText(g, CInt(labelValue).ToString, DrawFont, New Point(CInt(X1 - 5), OriginY + 2), Color.Black)
        Next i
    End Sub

    Private Sub Drawline(ByVal ele As Integer, ByVal g As Graphics)

        Dim ci As ChartItem = Items(ele)
        ' An upper bound of Elements gives Elements + 1 points: the origin plus one per value.
        Dim points(ci.Elements) As Point
        Dim p As New Pen(ci.Color)
        p.Width = DrawWidth
        Dim maxDrawn As Boolean

        points(0) = New Point(OriginX, OriginY)

        For i As Integer = 0 To ci.Elements - 1

            ' Value i lands on vertical grid line i + 1; on a 344-pixel axis with MaxElements 10
            ' the first value sits at 36 + 34.4 = 70.4.
            X1 = OriginX + ((i + 1) * (HorizontalAxisLength / MaxElements))
            If ci(i) <= 0 Then
                Y1 = OriginY
            Else
                ' Height is the value's share of MaxValue: 50 out of 100 on a 200-pixel axis is
                ' 100 pixels above the origin. Zero and negative values stay on the axis.
                Y1 = OriginY - (VerticalAxisLength * (ci(i) / MaxValue))
            End If
            If ci(i) <= 0 Then Y1 = OriginY

            points(i + 1) = New Point(CInt(X1), CInt(Y1))

            'Draw the Maximum value visible in the line
            If Not maxDrawn AndAlso ci(i) = ci.MaxValue Then
                Dim valuePt As New Point(CInt(X1 + 3), CInt(Y1 - 4))
                If X1 + 35 > OriginX + HorizontalAxisLength Then valuePt.X -= 35
                TextRenderer.DrawText(g, ci.MaxValue.ToString, DrawFont, valuePt, ci.Color)
                maxDrawn = True
            End If
        Next i

        ' Any other DrawStyle draws no line, though plot points are still drawn below.
        Select Case DrawStyle
            Case Enums.ChartStyle.Line
                g.DrawLines(p, points)
            Case Enums.ChartStyle.Curve
                ' DrawCurve fits a cardinal spline through the points, so the curve can overshoot
                ' between them.
                g.DrawCurve(p, points)
        End Select
        p.Dispose()

        If DrawPlotPoints Then
            ' Markers are 4-pixel white squares with black borders centred on each point, the
            ' origin point included.
            For i = 0 To points.Length - 1
                g.FillRectangle(Brushes.White, points(i).X - 2, points(i).Y - 2, 4, 4)
                g.DrawRectangle(Pens.Black, points(i).X - 2, points(i).Y - 2, 4, 4)
            Next i
        End If
        ci = Nothing
    End Sub

#End Region

End Class

#Region "Chart Classes"

Public Class ChartItem

    Dim m_Label As String
    ''' <summary>
    ''' Holds one slot more than the values passed to SaveValues; that last slot stays 0 and
    ''' Elements leaves it out.
    ''' </summary>
    Dim m_Values As Integer()
    Dim m_Color As Color
    Dim m_MaxValue As Integer
    Dim m_Elements As Integer


    Public Property Label() As String
        Get
            Return m_Label
        End Get
        Set(ByVal value As String)
            m_Label = value
        End Set
    End Property

    ''' <summary>
    ''' Default indexer, so an item reads as ci(i); writes here do not update MaxValue.
    ''' </summary>
    Default Public Property Values(ByVal index As Integer) As Integer
        Get
            Return m_Values(index)
        End Get
        Set(ByVal value As Integer)
            m_Values(index) = value
        End Set
    End Property

    Public ReadOnly Property MaxValue() As Integer
        Get
            Return m_MaxValue
        End Get
    End Property

    Public ReadOnly Property Elements() As Integer
        Get
            Return m_Elements
        End Get
    End Property

    Public Property Color() As Color
        Get
            Return m_Color
        End Get
        Set(ByVal value As Color)
            m_Color = value
        End Set
    End Property

    ''' <summary>
    ''' The values are copied before sorting, so the stored order is kept, and the sort works on a
    ''' copy of the caller's array. An empty array throws on the maximum lookup.
    ''' </summary>
    Sub SaveValues(ByVal arr() As Integer)
        ReDim m_Values(arr.Length)
        Array.Copy(arr, m_Values, arr.Length)
        m_Elements = arr.Length
        arr = CType(arr.Clone, Integer())
        Array.Sort(arr)
        m_MaxValue = arr(arr.Length - 1)
    End Sub

End Class

Public Class ChartItems

    Dim m_Items() As ChartItem
    Dim m_Count As Integer

    Public ReadOnly Property Count() As Integer
        Get
            Return m_Count
        End Get
    End Property

    ''' <summary>
    ''' Out-of-range indexes return Nothing rather than throwing.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal index As Integer) As ChartItem
        Get
            If m_Count = 0 Then
                Return Nothing
            ElseIf index < 0 Or index > m_Count - 1 Then
                Return Nothing
            End If
            Return m_Items(index)
        End Get
    End Property

    Public Sub Add(ByVal Label As String, ByVal color As Color, ByVal values() As Integer)
        m_Count += 1
        ' ReDim Preserve copies every existing entry into a new array one slot longer on each Add.
        ReDim Preserve m_Items(m_Count - 1)
        m_Items(m_Count - 1) = New ChartItem
        m_Items(m_Count - 1).Label = Label
        m_Items(m_Count - 1).SaveValues(values)
        m_Items(m_Count - 1).Color = color
    End Sub

End Class

#End Region
