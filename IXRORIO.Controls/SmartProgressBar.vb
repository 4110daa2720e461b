''' <summary>
''' ProgressBar that can paint its own bar with percentage text when CustomDraw is True.
''' </summary>
Public Class SmartProgressBar
    Inherits System.Windows.Forms.ProgressBar

    Private m_CustomDraw As Boolean

    Private m_Factor As Double
    Private m_Percentage As Integer
    Private m_Padding As New Padding(2, 2, 2, 2)
    Private m_DrawingRectangle As New Rectangle

    Private m_BarBrush As New SolidBrush(SystemColors.Highlight)
    Private m_OverlayTextColor As Color = Color.White
    Private m_TextColor As Color = Color.Black
    Private Const m_TextAlign As TextFormatFlags = _
                                    TextFormatFlags.NoPrefix Or _
                                    TextFormatFlags.PreserveGraphicsClipping Or _
                                    TextFormatFlags.HorizontalCenter

    Public Sub New()
        ' This Call Is Required By The Component Designer
        InitializeComponent()
        ' Add Any Initialization After The InitializeComponent() Call.        
        ' Setup The Control 
        SetupControl()
    End Sub

    <System.ComponentModel.Category("SmartProgressBar Properties"), _
    System.ComponentModel.Description _
    ("True=Show The Percentage Complete Using Our Own Painting, False=Microsoft Standard")> _
    Property CustomDraw() As Boolean
        Get
            Return m_CustomDraw
        End Get
        Set(ByVal value As Boolean)
            m_CustomDraw = value
            SetupControl()
        End Set
    End Property

    ''' <summary>
    ''' Shadows members run SetupControl only when set through this type. Setting them through a
    ''' ProgressBar reference skips the recalculation.
    ''' </summary>
    Public Shadows Property Width() As Integer
        Get
            Return MyBase.Width
        End Get
        Set(ByVal value As Integer)
            MyBase.Width = value
            SetupControl()
        End Set
    End Property

    Public Shadows Property Height() As Integer
        Get
            Return MyBase.Height
        End Get
        Set(ByVal value As Integer)
            MyBase.Height = value
            SetupControl()
        End Set
    End Property

    Public Shadows Property ForeColor() As Color
        Get
            Return MyBase.ForeColor
        End Get
        Set(ByVal value As Color)
            MyBase.ForeColor = value
            SetupControl()
        End Set
    End Property

    Public Shadows Property Maximum() As Integer
        Get
            Return MyBase.Maximum
        End Get
        Set(ByVal value As Integer)
            MyBase.Maximum = value
            SetupControl()
        End Set
    End Property

    Public Shadows Property Value() As Integer
        Get
            Return MyBase.Value
        End Get
        Set(ByVal value As Integer)
            ' Setting the current value again does nothing, so the percentage is not recomputed.
            If (value <> Me.Value) Then
                Select Case value
                    Case Is <= 0
                        MyBase.Value = 0
                    Case Is >= Maximum
                        MyBase.Value = Maximum
                    Case Else
                        ' Stepping one above the target and back makes the native bar show the
                        ' value at once instead of animating up to it. This branch runs only below
                        ' Maximum, so value + 1 stays in range.
                        MyBase.Value = value + 1
                        MyBase.Value = value
                End Select

                ' Example: Maximum 200 and Value 50 gives 50 * 0.5 = 25%. Convert.ToInt32 rounds
                ' halves to even, so 12.5 shows as 12.
                m_Percentage = Convert.ToInt32(MyBase.Value * m_Factor)
                ' Mono paints in the base setter above, before the new percentage is known.
                Invalidate()

            End If
        End Set
    End Property

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' Paint The Base Control
        MyBase.OnPaint(e)
        ' Draw The New Border
        ControlPaint.DrawBorder3D(e.Graphics, ClientRectangle, Border3DStyle.Flat)
        ' Create A Rectangle For The Vertical Bar Couting The Border (Null)
        Dim rBar As RectangleF = m_DrawingRectangle
        ' Bar width scales with Value/Maximum. Example: a width of 96 with Value 30 and Maximum
        ' 120 gives 24.
        rBar.Width = Convert.ToSingle(rBar.Width * Me.Value / Maximum)
        e.Graphics.FillRectangle(m_BarBrush, rBar)
        ' Create A Region
        Dim rInside As New Region(rBar)
        ' Create A Region (Outside The Vertical Bar, On The Background Color)
        Dim rOutside As New Region(m_DrawingRectangle)
        ' Substract The Inside From The Outside
        rOutside.Exclude(rInside)
        ' Draw The Text (Inside The Vertical Bar)
        e.Graphics.Clip = rInside
        ' The same text is drawn twice over the whole rectangle, clipped first to the bar and then
        ' to the rest. Characters over the bar use the overlay colour and the others use the text
        ' colour, so one number can change colour where the bar ends.
        TextRenderer.DrawText(e.Graphics, m_Percentage & "%", Font, m_DrawingRectangle, m_OverlayTextColor, m_TextAlign)
        ' Draw The Text (Outside The Vertival Bar On The Background)
        e.Graphics.Clip = rOutside
        TextRenderer.DrawText(e.Graphics, m_Percentage & "%", Font, m_DrawingRectangle, m_TextColor, m_TextAlign)
        rInside.Dispose()
        rOutside.Dispose()
    End Sub

    Protected Overrides Sub OnResize(ByVal e As EventArgs)
        MyBase.OnResize(e)
        ' A size set by layout, docking or the designer bypasses the shadowed Width and Height.
        SetupControl()
    End Sub

    ''' <summary>
    ''' Recomputes the paint state after any change to size, colour, Maximum or CustomDraw.
    ''' </summary>
    Private Sub SetupControl()
        ' Ensure Sanity
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        ' OnPaint runs only with UserPaint on. With CustomDraw False the native bar paints itself.
        SetStyle(ControlStyles.UserPaint, m_CustomDraw)
        Me.BackColor = Color.LightGray
        ' Calculate The "Factor"
        m_Factor = 100 / Me.Maximum
        m_Percentage = Convert.ToInt32(MyBase.Value * m_Factor)
        m_BarBrush.Dispose()
        m_BarBrush = New SolidBrush(MyBase.ForeColor)
        ' The drawing area sits 2 pixels inside each edge. Example: a 100x20 control gives a 96x16
        ' rectangle at (2,2).
        m_DrawingRectangle = New Rectangle( _
                                        m_Padding.Left, _
                                        m_Padding.Top, _
                                        Me.Width - m_Padding.Left - m_Padding.Right, _
                                        Me.Height - m_Padding.Top - m_Padding.Bottom)
    End Sub

End Class
