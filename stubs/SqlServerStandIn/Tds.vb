' Stand-in for SQL Server: the TDS packets and tokens that the stand-in reads and writes.
Imports System.Numerics

''' <summary>
''' The SQL Server type a result column is sent as.
''' </summary>
Friend Enum ColumnKind
    Int
    BigInt
    Bit
    Float
    [Decimal]
    DateTime
    NVarChar
    VarBinary
End Enum

Friend Class ResultColumn
    Public Name As String
    Public Kind As ColumnKind
    Public Size As Integer = 4000
    Public Precision As Byte = 18
    Public Scale As Byte
    Public TableNumber As Integer
    Public BaseName As String
    Public IsKey As Boolean
    Public IsIdentity As Boolean
End Class

''' <summary>
''' Builds a TDS message: little-endian numbers, UCS-2 text, and the tokens of a response.
''' </summary>
Friend Class TdsWriter
    Private ReadOnly Data As New MemoryStream
    ' Latin1_General_CI_AS
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Public Sub [Byte](ByVal value As Integer)
        Data.WriteByte(CByte(value And &HFF))
    End Sub

    Public Sub Bytes(ByVal value As Byte())
        Data.Write(value, 0, value.Length)
    End Sub

    Public Sub UInt16(ByVal value As Integer)
        Bytes(BitConverter.GetBytes(CUShort(value And &HFFFF)))
    End Sub

    Public Sub Int32(ByVal value As Integer)
        Bytes(BitConverter.GetBytes(value))
    End Sub

    Public Sub Int64(ByVal value As Long)
        Bytes(BitConverter.GetBytes(value))
    End Sub

    Public Sub Ucs2(ByVal text As String)
        Bytes(Encoding.Unicode.GetBytes(text))
    End Sub

    ''' <summary>
    ''' Text with a one-byte character count.
    ''' </summary>
    Public Sub BVarChar(ByVal text As String)
        [Byte](text.Length)
        Ucs2(text)
    End Sub

    Public ReadOnly Property Length As Integer
        Get
            Return CInt(Data.Length)
        End Get
    End Property

    Public Function ToArray() As Byte()
        Return Data.ToArray
    End Function

    ''' <summary>
    ''' A token whose body is written by fill, preceded by its two-byte length.
    ''' </summary>
    Private Sub LengthToken(ByVal token As Integer, ByVal fill As Action(Of TdsWriter))
        Dim Body As New TdsWriter
        fill(Body)
        [Byte](token)
        UInt16(Body.Length)
        Bytes(Body.ToArray)
    End Sub

    Public Sub EnvChange(ByVal type As Integer, ByVal newValue As String, ByVal oldValue As String)
        LengthToken(&HE3, Sub(w)
                              w.Byte(type)
                              w.BVarChar(newValue)
                              w.BVarChar(oldValue)
                          End Sub)
    End Sub

    Public Sub CollationChange()
        LengthToken(&HE3, Sub(w)
                              w.Byte(7)
                              w.Byte(Collation.Length)
                              w.Bytes(Collation)
                              w.Byte(0)
                          End Sub)
    End Sub

    Public Sub LoginAck(ByVal tdsVersion As Byte(), ByVal programName As String)
        LengthToken(&HAD, Sub(w)
                              w.Byte(1)
                              w.Bytes(tdsVersion)
                              w.BVarChar(programName)
                              w.Bytes(New Byte() {1, 0, 0, 0})
                          End Sub)
    End Sub

    Public Sub [Error](ByVal number As Integer, ByVal message As String)
        LengthToken(&HAA, Sub(w)
                              w.Int32(number)
                              ' State is always 1 and class always 16 in this stub, and the line
                              ' number written below is always 1, whereas SQL Server sends the
                              ' state, severity and batch line of the actual error.
                              w.Byte(1)
                              w.Byte(16)
                              w.UInt16(message.Length)
                              w.Ucs2(message)
                              w.BVarChar(Environment.MachineName)
                              w.BVarChar("")
                              w.Int32(1)
                          End Sub)
    End Sub

    Public Const DONETOKEN As Integer = &HFD, DONEPROCTOKEN As Integer = &HFE, DONEINPROCTOKEN As Integer = &HFF
    Public Const DONE_MORE As Integer = 1, DONE_ERROR As Integer = 2, DONE_COUNT As Integer = &H10, DONE_ATTN As Integer = &H20

    Public Sub Done(ByVal token As Integer, ByVal status As Integer, ByVal count As Long)
        [Byte](token)
        UInt16(status)
        ' CurCmd is always 0 here, whereas SQL Server fills it with the code of the statement that
        ' finished.
        UInt16(0)
        Int64(count)
    End Sub

    Public Sub ReturnStatus(ByVal value As Integer)
        [Byte](&H79)
        Int32(value)
    End Sub

    ''' <summary>
    ''' COLMETADATA, and with browse information the TABNAME and COLINFO tokens that name each
    ''' column's table and key.
    ''' </summary>
    Public Sub ColumnMetadata(ByVal columns As List(Of ResultColumn), ByVal tables As List(Of String))
        [Byte](&H81)
        UInt16(columns.Count)
        For Each c As ResultColumn In columns
            Int32(0)
            ' Every column is flagged nullable here, whereas SQL Server sets that bit only for
            ' columns that allow NULL.
            UInt16(1 Or If(c.TableNumber > 0 AndAlso Not c.IsIdentity, 8, 0) Or If(c.IsIdentity, &H10, 0))
            Select Case c.Kind
                Case ColumnKind.Int : [Byte](&H26) : [Byte](4)
                Case ColumnKind.BigInt : [Byte](&H26) : [Byte](8)
                Case ColumnKind.Bit : [Byte](&H68) : [Byte](1)
                Case ColumnKind.Float : [Byte](&H6D) : [Byte](8)
                ' Decimal columns always declare a 17-byte length whatever the precision, whereas
                ' SQL Server sends 5, 9, 13 or 17 bytes according to precision; Row matches this
                ' stub by always sending 17.
                Case ColumnKind.Decimal : [Byte](&H6A) : [Byte](17) : [Byte](c.Precision) : [Byte](c.Scale)
                Case ColumnKind.DateTime : [Byte](&H6F) : [Byte](8)
                Case ColumnKind.NVarChar : [Byte](&HE7) : UInt16(c.Size * 2) : Bytes(Collation)
                ' VarBinary columns always declare 8000 bytes and ignore Size, whereas SQL Server
                ' sends the column's declared length.
                Case ColumnKind.VarBinary : [Byte](&HA5) : UInt16(8000)
            End Select
            BVarChar(c.Name)
        Next
        If tables Is Nothing Then Return
        LengthToken(&HA4, Sub(w)
                              For Each Table As String In tables
                                  w.Byte(1)
                                  w.UInt16(Table.Length)
                                  w.Ucs2(Table)
                              Next
                          End Sub)
        LengthToken(&HA5, Sub(w)
                              For i As Integer = 0 To columns.Count - 1
                                  Dim c As ResultColumn = columns(i)
                                  Dim Different As Boolean = c.TableNumber > 0 AndAlso c.BaseName <> c.Name
                                  w.Byte(i + 1)
                                  w.Byte(c.TableNumber)
                                  w.Byte(If(c.TableNumber = 0, 4, 0) Or If(c.IsKey, 8, 0) Or If(Different, &H20, 0))
                                  If Different Then w.BVarChar(c.BaseName)
                              Next
                          End Sub)
    End Sub

    Public Sub Row(ByVal columns As List(Of ResultColumn), ByVal values As Object())
        [Byte](&HD1)
        For i As Integer = 0 To columns.Count - 1
            Dim Value As Object = values(i)
            Dim Empty As Boolean = Value Is Nothing OrElse IsDBNull(Value)
            Select Case columns(i).Kind
                Case ColumnKind.Int
                    If Empty Then [Byte](0) Else [Byte](4) : Int32(Convert.ToInt32(Value))
                Case ColumnKind.BigInt
                    If Empty Then [Byte](0) Else [Byte](8) : Int64(Convert.ToInt64(Value))
                Case ColumnKind.Bit
                    If Empty Then [Byte](0) Else [Byte](1) : [Byte](If(Convert.ToBoolean(Value), 1, 0))
                Case ColumnKind.Float
                    If Empty Then [Byte](0) Else [Byte](8) : Bytes(BitConverter.GetBytes(Convert.ToDouble(Value)))
                Case ColumnKind.Decimal
                    If Empty Then
                        [Byte](0)
                    Else
                        Dim Number As Decimal = Convert.ToDecimal(Value)
                        Dim Whole As BigInteger = BigInteger.Parse(Math.Round(Math.Abs(Number) * CDec(Math.Pow(10, columns(i).Scale))).ToString("F0"))
                        Dim Mantissa(15) As Byte
                        Dim Raw As Byte() = Whole.ToByteArray
                        Array.Copy(Raw, Mantissa, Math.Min(Raw.Length, 16))
                        [Byte](17)
                        [Byte](If(Number < 0, 0, 1))
                        Bytes(Mantissa)
                    End If
                Case ColumnKind.DateTime
                    If Empty Then
                        [Byte](0)
                    Else
                        Dim Stamp As Date = If(TypeOf Value Is Date, CDate(Value), Date.Parse(Value.ToString, Globalization.CultureInfo.InvariantCulture))
                        [Byte](8)
                        Int32(CInt((Stamp.Date - #1/1/1900#).TotalDays))
                        Bytes(BitConverter.GetBytes(CUInt(Math.Round(Stamp.TimeOfDay.TotalMilliseconds * 0.3))))
                    End If
                Case ColumnKind.NVarChar
                    If Empty Then
                        UInt16(&HFFFF)
                    Else
                        Dim Text As String = Convert.ToString(Value, Globalization.CultureInfo.InvariantCulture)
                        UInt16(Text.Length * 2)
                        Ucs2(Text)
                    End If
                Case ColumnKind.VarBinary
                    If Empty Then
                        UInt16(&HFFFF)
                    Else
                        UInt16(CType(Value, Byte()).Length)
                        Bytes(CType(Value, Byte()))
                    End If
            End Select
        Next
    End Sub

End Class

''' <summary>
''' Reads the parts of a client message.
''' </summary>
Friend Class TdsReader
    Private ReadOnly Data As Byte()
    Public Position As Integer

    Public Sub New(ByVal data As Byte())
        Me.Data = data
    End Sub

    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Position >= Data.Length
        End Get
    End Property

    Public Function [Byte]() As Integer
        Position += 1
        Return Data(Position - 1)
    End Function

    Public Function Bytes(ByVal count As Integer) As Byte()
        Dim Result(count - 1) As Byte
        Array.Copy(Data, Position, Result, 0, count)
        Position += count
        Return Result
    End Function

    Public Function UInt16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(Data, Position - 2)
    End Function

    Public Function Int32() As Integer
        Position += 4
        Return BitConverter.ToInt32(Data, Position - 4)
    End Function

    Public Function Ucs2(ByVal chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(chars * 2))
    End Function

    ''' <summary>
    ''' Text at an offset and character count given relative to start, as LOGIN7 lays it out.
    ''' </summary>
    Public Function Ucs2At(ByVal start As Integer, ByVal offsetPosition As Integer) As String
        Dim Offset As Integer = BitConverter.ToUInt16(Data, offsetPosition)
        Dim Chars As Integer = BitConverter.ToUInt16(Data, offsetPosition + 2)
        Return Encoding.Unicode.GetString(Data, start + Offset, Chars * 2)
    End Function

    ''' <summary>
    ''' A value in the form PLP sends it: a total length, then chunks until a zero chunk.
    ''' </summary>
    Private Function Plp() As Byte()
        Dim Total As ULong = BitConverter.ToUInt64(Data, Position)
        Position += 8
        If Total = ULong.MaxValue Then Return Nothing
        Dim Result As New MemoryStream
        Do
            Dim Chunk As Integer = Int32()
            If Chunk = 0 Then Exit Do
            Result.Write(Bytes(Chunk), 0, Chunk)
        Loop
        Return Result.ToArray
    End Function

    ''' <summary>
    ''' An RPC parameter's TYPE_INFO and value, as a .NET value (DBNull for NULL).
    ''' </summary>
    Public Function TypedValue() As Object
        Dim Type As Integer = [Byte]()
        Select Case Type
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                [Byte]()
                Dim Length As Integer = [Byte]()
                If Length = 0 Then Return DBNull.Value
                Dim Raw As Byte() = Bytes(Length)
                Select Case Type
                    Case &H26
                        Select Case Length
                            Case 1 : Return CInt(Raw(0))
                            Case 2 : Return CInt(BitConverter.ToInt16(Raw, 0))
                            Case 4 : Return BitConverter.ToInt32(Raw, 0)
                            Case Else : Return BitConverter.ToInt64(Raw, 0)
                        End Select
                    Case &H68 : Return Raw(0) <> 0
                    Case &H6D : Return If(Length = 4, CDbl(BitConverter.ToSingle(Raw, 0)), BitConverter.ToDouble(Raw, 0))
                    Case &H6E
                        Dim Money As Long = If(Length = 4, BitConverter.ToInt32(Raw, 0), (CLng(BitConverter.ToInt32(Raw, 0)) << 32) Or BitConverter.ToUInt32(Raw, 4))
                        Return Money / 10000D
                    Case &H6F
                        If Length = 4 Then Return #1/1/1900#.AddDays(BitConverter.ToUInt16(Raw, 0)).AddMinutes(BitConverter.ToUInt16(Raw, 2))
                        Return #1/1/1900#.AddDays(BitConverter.ToInt32(Raw, 0)).AddMilliseconds(BitConverter.ToUInt32(Raw, 4) / 0.3)
                    Case Else : Return New Guid(Raw)
                End Select
            Case &H6A, &H6C
                [Byte]()
                [Byte]()
                Dim Scale As Integer = [Byte]()
                Dim Length As Integer = [Byte]()
                If Length = 0 Then Return DBNull.Value
                Dim Sign As Integer = [Byte]()
                Dim Mantissa As New BigInteger(Bytes(Length - 1).Concat(New Byte() {0}).ToArray)
                Dim Number As Decimal = CDec(Mantissa) / CDec(Math.Pow(10, Scale))
                Return If(Sign = 0, -Number, Number)
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim MaxLength As Integer = UInt16()
                Dim IsText As Boolean = Type <> &HA5 AndAlso Type <> &HAD
                If IsText Then Bytes(5)
                Dim Raw As Byte()
                If MaxLength = &HFFFF Then
                    Raw = Plp()
                Else
                    Dim Length As Integer = UInt16()
                    Raw = If(Length = &HFFFF, Nothing, Bytes(Length))
                End If
                If Raw Is Nothing Then Return DBNull.Value
                If Not IsText Then Return Raw
                ' Non-Unicode text is always decoded as code page 1252 and the collation bytes
                ' skipped above are ignored, whereas SQL Server decodes it by the parameter's
                ' collation.
                Return If(Type = &HE7 OrElse Type = &HEF, Encoding.Unicode.GetString(Raw), Encoding.GetEncoding(1252).GetString(Raw))
            Case &H38 : Return Int32()
            Case &H7F : Return BitConverter.ToInt64(Bytes(8), 0)
            Case &H32 : Return [Byte]() <> 0
            Case &H3E : Return BitConverter.ToDouble(Bytes(8), 0)
            Case Else
                Throw New NotSupportedException("Parameter type 0x" & Type.ToString("X2") & " is not supported")
        End Select
    End Function
End Class
