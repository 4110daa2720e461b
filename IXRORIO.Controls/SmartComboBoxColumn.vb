' Describes one display column of a SmartComboBox list: a name, a width, text alignment flags and
' a format string. It is a plain holder with no checks, and SmartComboBoxColumnCollection groups
' these columns, treating Name as the unique key.
Option Explicit On
Option Strict On

Public Class SmartComboBoxColumn

    Private m_Name As String
    Private m_Width As Integer
    Private m_TextAlign As TextFormatFlags
    Private m_FormatStr As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' Name is filled from the code argument, and every value is stored as given, with no range
    ''' checks.
    ''' </summary>
    Public Sub New(ByVal code As String, ByVal width As Integer, ByVal textAlign As TextFormatFlags, ByVal formatStr As String)
        Me.Name = code
        Me.Width = width
        Me.TextAlign = textAlign
        Me.FormatStr = formatStr
    End Sub

    Public Property Name() As String
        Get
            Return m_Name
        End Get
        Set(ByVal value As String)
            m_Name = value
        End Set
    End Property

    Public Property Width() As Integer
        Get
            Return m_Width
        End Get
        Set(ByVal value As Integer)
            m_Width = value
        End Set
    End Property

    Public Property TextAlign() As TextFormatFlags
        Get
            Return m_TextAlign
        End Get
        Set(ByVal value As TextFormatFlags)
            m_TextAlign = value
        End Set
    End Property

    Public Property FormatStr() As String
        Get
            Return m_FormatStr
        End Get
        Set(ByVal value As String)
            m_FormatStr = value
        End Set
    End Property

End Class
