' Scrolls a line of text across the control, optionally with a shadow behind it. Each timer tick
' moves the shared startPosition one pixel right, wraps it back to 25 near the right edge, and
' invalidates. The Paint handler then draws the shadow and the text at that position, centred
' vertically. ScrollSpeed sets the timer interval, so it controls how often the text moves.
Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Windows.Forms
Imports Microsoft.VisualBasic

Public Class Marquee

    Public Sub New()
        InitializeComponent()
        ' The paint routine is a private overload with an event-handler signature rather than an
        ' override, so it is attached to Paint here.
        AddHandler Paint, AddressOf Me.OnPaint
    End Sub

#Region "Class Level Declarations"

    Private m_MarqueeText As String
    Private m_ScrollSpeed As Integer = 5
    Private m_TextShadow As Boolean = True
    Private m_ShadowColor As Color = Color.White
    ''' <summary>
    ''' X pixel of the text's left edge, shared by the timer tick and the paint handler.
    ''' </summary>
    Private startPosition As Integer = 25

#End Region

#Region "Public Properties"

    <Description("Gets/Sets the text that scrolls accross the marquee"), _
    Category("Marquee Properties")>
    Public Property MarqueeText() As String
        Get
            Return Me.m_MarqueeText
        End Get
        Set(ByVal Value As String)
            Me.m_MarqueeText = Value
            Me.Invalidate()
        End Set
    End Property

    <Description("Gets/Sets the scroll speed of the control. Values can be from 1 to 10."), _
    Category("Marquee Properties")>
    Public Property ScrollSpeed() As Integer
        Get
            Return Me.m_ScrollSpeed
        End Get
        Set(ByVal Value As Integer)
            If Value < 1 Then
                Me.m_ScrollSpeed = 1
            ElseIf Value > 10 Then
                Me.m_ScrollSpeed = 10
            Else
                Me.m_ScrollSpeed = Value
            End If
            ' The interval is ScrollSpeed times 10 ms, so 1 ticks every 10 ms and 10 every 100 ms:
            ' a larger value scrolls more slowly.
            Me.TimTimer.Interval = (Me.m_ScrollSpeed * 10)
            Me.Invalidate()
        End Set
    End Property

    <Description("Boolean property that determines if the text will have a shadow."), _
    Category("Marquee Properties")>
    Public Property TextShadow() As Boolean
        Get
            Return Me.m_TextShadow
        End Get
        Set(ByVal Value As Boolean)
            Me.m_TextShadow = Value
            Me.Invalidate()
        End Set
    End Property

    <Description("Gets/Sets the color of the shadow text."), _
    Category("Marquee Properties")>
    Public Property ShadowColor() As Color
        Get
            Return Me.m_ShadowColor
        End Get
        Set(ByVal Value As Color)
            Me.m_ShadowColor = value
            Me.Invalidate()
        End Set
    End Property

#End Region

#Region "Private Methods"

    Private Sub Marque_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        'Define the styles used for drawing (properties cannot be set in
        'the property editor)
        Me.SetStyle(ControlStyles.UserPaint Or ControlStyles.ResizeRedraw Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.DoubleBuffer, True)
    End Sub

    Private Sub OnPaint(ByVal sender As System.Object, ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        'Set the smoothing mode to high for nicer text
        g.SmoothingMode = SmoothingMode.HighQuality
        Dim sz As SizeF
        If Me.m_TextShadow = True Then
            'Draw out the text as "shadow"
            sz = g.MeasureString(Me.m_MarqueeText, Me.Font)
            Using sb As New SolidBrush(Me.m_ShadowColor)
                ' The shadow sits 3 pixels left of and above the text, and the text drawn after it
                ' overlaps it.
                g.DrawString(Me.m_MarqueeText, Me.Font, sb, (startPosition - 3), Me.Height / 2 - sz.Height / 2 - 3)
            End Using
        End If
        'Draw out the actual text
        sz = g.MeasureString(Me.m_MarqueeText, Me.Font)
        Using sb As New SolidBrush(Me.ForeColor)
            g.DrawString(Me.m_MarqueeText, Me.Font, sb, startPosition, Me.Height / 2 - sz.Height / 2)
        End Using
    End Sub

    Private Sub TimTimer_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TimTimer.Tick
        ' Example: with Width 200 the text moves from 25 to 176, one pixel per tick, and the tick
        ' after 176 puts it back at 25.
        If (Me.startPosition > (Me.Width - 25)) Then
            Me.startPosition = 25
        Else
            Me.startPosition += 1
        End If
        Me.Invalidate()
    End Sub

    Private Sub Marque_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        Me.Invalidate()
    End Sub

    Private Sub Marque_SizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SizeChanged
        Me.Invalidate()
    End Sub

#End Region

End Class
