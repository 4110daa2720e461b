''' <summary>
''' Settings and texts that every control of the library shares. The host program sets the
''' upper-case settings at start-up; the texts are the messages the controls show.
''' </summary>
Public Module Common

    Public OEMNAME As String = "IXRORIO"
    ''' <summary>
    ''' The empty Color means each control uses its own FocusColor.
    ''' </summary>
    Public FOCUSCOLOR As Color
    Public HELPFILE As String = ""
    Public USERLEVEL As Enums.SecurityLevel = Enums.SecurityLevel.Supervisor
    ''' <summary>
    ''' Nothing leaves each SmartBox's own Warn50Mins in force.
    ''' </summary>
    Public WARN50MINS As Nullable(Of Boolean)
    Public CUL As New Culture

    Public Const WM_KEYDOWN As Integer = &H100
    Public Const WM_SYSKEYDOWN As Integer = &H104

    Public Const TXTClickToBrowse As String = "Click To Browse"
    Public Const TXTClickToToggle As String = "Click To Toggle The Character Casing"
    Public Const TXTTextRequired As String = "An Entry Is Required"
    Public Const TXTValueRequired As String = "A Value Is Required"
    Public Const TXTValueIsLess As String = "Is Less Than The Minimum Allowed Value Of"
    Public Const TXTValueIsGreater As String = "Is Greater Than The Maximum Allowed Value Of"
    Public Const TXTInvalidMinutes As String = "Has Invalid Minutes, They Must Be .59 Or Less"
    Public Const TXTNoHelpFile As String = "There Is No Help File Available"
    Public Const TXTColorName As String = "Color Name"
    Public Const TXTSelectColor As String = "Select A Color"
    Public Const TXTCode As String = "Code"
    Public Const TXTDescription As String = "Description"
    Public Const TXTCurrency As String = "Currency"
    Public Const TXTISO As String = "ISO"
    Public Const TXTDateFormat As String = "Date Format"
    Public Const TXTNumberFormat As String = "Number Format"
    Public Const TXTYouMustEnterText As String = "You Must Enter Some Text To Search For"
    Public Const TXTNothingToSearchOn As String = "There Is Nothing To Search On"
    Public Const TXTNotFoundRestartTop As String = "Not Found, Restart From The Top?"
    Public Const TXTDoesNotExist As String = "Does Not Exist"

    ''' <summary>
    ''' True under Mono, whose WinForms the controls meet where it differs from Windows'.
    ''' </summary>
    Friend ReadOnly OnMono As Boolean = Type.GetType("Mono.Runtime") IsNot Nothing

    ''' <summary>
    ''' Mono's DataGridViewTextBoxCell.InitializeEditingControl puts its own TextBox in place of the
    ''' cell's EditType control, so under Mono the grid cells skip that base step and hand the grid
    ''' to their control here instead. Returns False elsewhere.
    ''' </summary>
    Friend Function MonoEditingControl(ByVal grid As DataGridView) As Boolean
        If Not OnMono Then Return False
        CType(grid.EditingControl, IDataGridViewEditingControl).EditingControlDataGridView = grid
        Return True
    End Function

    ''' <summary>
    ''' Mono sizes a drop-down list of no more rows than MaxDropDownItems as ItemHeight times the
    ''' rows, not by the rows' measured heights, and sizes nothing else by ItemHeight; so under Mono
    ''' an owner-drawn list's ItemHeight is its row height.
    ''' </summary>
    Friend Sub MonoListRowHeight(ByVal combo As ComboBox, ByVal rowHeight As Integer)
        If OnMono AndAlso rowHeight > 0 Then combo.ItemHeight = rowHeight
    End Sub

    ''' <summary>
    ''' Formats as SmartBox does: value right aligned in length characters with decimals places,
    ''' then trimmed. padLeadingZeros pads the result with zeros up to length.
    ''' </summary>
    Public Function FormatNum(ByVal value As Decimal, ByVal length As Integer, ByVal decimals As Integer, ByVal padLeadingZeros As Boolean) As String
        Dim Result As String = String.Format("{0," & length & ":F" & decimals & "}", value).Trim
        If padLeadingZeros AndAlso Result.Length < length Then Result = New String("0"c, length - Result.Length) & Result
        Return Result
    End Function

End Module

''' <summary>
''' The .NET date formats, one for each Enums.DateFmt member at the same position.
''' </summary>
Public Class Culture
    Public ReadOnly DateFormatStr() As String = {
        "dd/MM/yy", "dd/MMM/yyyy", "dd/MMM/yyyy HH:mm", "dd/MMM/yyyy HH:mm:ss",
        "ddd dd/MMM/yyyy", "ddd dd/MMM/yyyy HH:mm", "ddd dd/MMM/yyyy HH:mm:ss",
        "ddd dd/MM/yyyy", "ddd dd/MM/yyyy HH:mm", "ddd dd/MM/yyyy HH:mm:ss", "ddd dd/MM/yy",
        "yyyy/MM/dd HH:mm:ss", "dd/MMM/yy", "MMM/yyyy", "dd/MM/yyyy", "MM/dd/yyyy",
        "ddd dd/MM/yy HH:mm", "ddd dd/MM/yy HH:mm:ss", "HH:mm", "HH:mm:ss",
        "MM/dd/yyyy HH:mm", "MM/dd/yyyy HH:mm:ss"}
End Class
