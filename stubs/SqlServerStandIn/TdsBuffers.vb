' Part of the SQL Server stand-in (see Program.vb): reading and writing the TDS byte layouts.
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>Reads the little-endian fields of one TDS request message.</summary>
Public Class TdsReader
    Public ReadOnly Data As Byte()
    Public Position As Integer

    Public Sub New(ByVal Bytes As Byte())
        Data = Bytes
    End Sub

    Public ReadOnly Property AtEnd() As Boolean
        Get
            Return Position >= Data.Length
        End Get
    End Property

    Public Function U8() As Integer
        Position += 1
        Return Data(Position - 1)
    End Function

    Public Function U16() As Integer
        Position += 2
        Return BitConverter.ToUInt16(Data, Position - 2)
    End Function

    Public Function I32() As Integer
        Position += 4
        Return BitConverter.ToInt32(Data, Position - 4)
    End Function

    Public Function U64() As ULong
        Position += 8
        Return BitConverter.ToUInt64(Data, Position - 8)
    End Function

    Public Function Bytes(ByVal Count As Integer) As Byte()
        Dim Result(Count - 1) As Byte
        Array.Copy(Data, Position, Result, 0, Count)
        Position += Count
        Return Result
    End Function

    Public Function Utf16(ByVal Chars As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(Chars * 2))
    End Function

    Public Function BVarchar() As String
        Return Utf16(U8())
    End Function

    ''' <summary>Skips ALL_HEADERS, which opens batch, RPC and transaction requests.</summary>
    Public Sub SkipAllHeaders()
        Position += BitConverter.ToInt32(Data, Position)
    End Sub

    ''' <summary>A LOGIN7 string, given the place of its offset and length pair.</summary>
    Public Function LoginField(ByVal At As Integer) As Byte()
        Dim Result(BitConverter.ToUInt16(Data, At + 2) * 2 - 1) As Byte
        Array.Copy(Data, BitConverter.ToUInt16(Data, At), Result, 0, Result.Length)
        Return Result
    End Function

    ''' <summary>Reads a partially length-prefixed value: the chunks up to a zero length.</summary>
    Public Function Plp() As Byte()
        If U64() = ULong.MaxValue Then Return Nothing
        Dim Result As New MemoryStream
        Dim Chunk As Integer = I32()
        Do While Chunk > 0
            Result.Write(Bytes(Chunk), 0, Chunk)
            Chunk = I32()
        Loop
        Return Result.ToArray()
    End Function

    ''' <summary>Reads one RPC parameter's TYPE_INFO and value, as a .NET value (Nothing for NULL).</summary>
    Public Function TypedValue() As Object
        Dim TypeId As Integer = U8()
        Select Case TypeId
            Case &H26, &H68, &H6D, &H6F ' INTN, BITN, FLTN, DATETIMN
                U8()
                Dim Length As Integer = U8()
                If Length = 0 Then Return Nothing
                Dim Raw As Byte() = Bytes(Length)
                Select Case TypeId
                    Case &H68 : Return Raw(0) <> 0
                    Case &H6D : Return If(Length = 4, CDbl(BitConverter.ToSingle(Raw, 0)), BitConverter.ToDouble(Raw, 0))
                    Case &H6F
                        If Length = 4 Then Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(Raw, 0)).AddMinutes(BitConverter.ToUInt16(Raw, 2))
                        Return New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(Raw, 0)).AddTicks(CLng(BitConverter.ToUInt32(Raw, 4)) * 100000 \ 3)
                    Case Else
                        Select Case Length
                            Case 1 : Return CInt(Raw(0))
                            Case 2 : Return CInt(BitConverter.ToInt16(Raw, 0))
                            Case 4 : Return BitConverter.ToInt32(Raw, 0)
                            Case Else : Return BitConverter.ToInt64(Raw, 0)
                        End Select
                End Select
            Case &H6A, &H6C ' DECIMALN, NUMERICN
                U8() : U8()
                Dim Scale As Integer = U8()
                Dim Length As Integer = U8()
                If Length = 0 Then Return Nothing
                Dim Positive As Boolean = U8() = 1
                Dim Magnitude(15) As Byte
                Array.Copy(Bytes(Length - 1), Magnitude, Length - 1)
                Return New Decimal(BitConverter.ToInt32(Magnitude, 0), BitConverter.ToInt32(Magnitude, 4), BitConverter.ToInt32(Magnitude, 8), Not Positive, CByte(Scale))
            Case &HE7, &HEF, &HA7, &HAF ' NVARCHAR, NCHAR, VARCHAR, CHAR
                Dim MaxLength As Integer = U16()
                Bytes(5)
                Dim Raw As Byte()
                If MaxLength = &HFFFF Then
                    Raw = Plp()
                Else
                    Dim Length As Integer = U16()
                    Raw = If(Length = &HFFFF, Nothing, Bytes(Length))
                End If
                If Raw Is Nothing Then Return Nothing
                Return If(TypeId = &HE7 OrElse TypeId = &HEF, Encoding.Unicode.GetString(Raw), Encoding.Latin1.GetString(Raw))
            Case &H2A ' DATETIME2N
                Dim Scale As Integer = U8()
                Dim Length As Integer = U8()
                If Length = 0 Then Return Nothing
                Dim Raw(7) As Byte
                Array.Copy(Bytes(Length - 3), Raw, Length - 3)
                Dim Time As Long = BitConverter.ToInt64(Raw, 0) * CLng(10 ^ (7 - Scale))
                Dim DateBytes As Byte() = Bytes(3)
                Return New DateTime(1, 1, 1).AddDays(DateBytes(0) Or (CInt(DateBytes(1)) << 8) Or (CInt(DateBytes(2)) << 16)).AddTicks(Time)
            Case Else
                ' Parameters of any other TDS type are refused with an error, where SQL Server
                ' accepts them.
                Throw New NotSupportedException("The SQL Server stand-in does not read parameters of TDS type 0x" & Hex(TypeId) & ".")
        End Select
    End Function
End Class

''' <summary>Builds the token stream of one reply.</summary>
Public Class TdsWriter
    ''' <summary>Latin1_General_CI_AS, sent with every character type.</summary>
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private ReadOnly m_Stream As New MemoryStream

    Public Sub U8(ByVal Value As Integer)
        m_Stream.WriteByte(CByte(Value And &HFF))
    End Sub

    Public Sub U16(ByVal Value As Integer)
        Raw(BitConverter.GetBytes(CUShort(Value And &HFFFF)))
    End Sub

    Public Sub I32(ByVal Value As Integer)
        Raw(BitConverter.GetBytes(Value))
    End Sub

    Public Sub I64(ByVal Value As Long)
        Raw(BitConverter.GetBytes(Value))
    End Sub

    Public Sub Raw(ByVal Bytes As Byte())
        m_Stream.Write(Bytes, 0, Bytes.Length)
    End Sub

    Public Sub BVarchar(ByVal Text As String)
        U8(Text.Length)
        Raw(Encoding.Unicode.GetBytes(Text))
    End Sub

    Public Sub UsVarchar(ByVal Text As String)
        U16(Text.Length)
        Raw(Encoding.Unicode.GetBytes(Text))
    End Sub

    Public Function ToArray() As Byte()
        Return m_Stream.ToArray()
    End Function

    ''' <summary>A token whose body is prefixed by its 16-bit length.</summary>
    Public Sub Token(ByVal TokenType As Integer, ByVal Body As TdsWriter)
        U8(TokenType)
        U16(Body.ToArray().Length)
        Raw(Body.ToArray())
    End Sub

    Public Sub EnvChange(ByVal ChangeType As Integer, ByVal NewValue As String, ByVal OldValue As String)
        Dim Body As New TdsWriter
        Body.U8(ChangeType)
        Body.BVarchar(NewValue)
        Body.BVarchar(OldValue)
        Token(&HE3, Body)
    End Sub

    Public Sub Done(ByVal TokenType As Integer, ByVal Status As Integer, ByVal CurCmd As Integer, ByVal Count As Long)
        U8(TokenType)
        U16(Status)
        U16(CurCmd)
        I64(Count)
    End Sub

    Public Sub ErrorToken(ByVal Number As Integer, ByVal Severity As Integer, ByVal Message As String)
        Dim Body As New TdsWriter
        Body.I32(Number)
        Body.U8(1)
        Body.U8(Severity)
        Body.UsVarchar(Message)
        Body.BVarchar("MariaDB")
        Body.BVarchar("")
        Body.I32(1)
        Token(&HAA, Body)
    End Sub

    ''' <summary>TYPE_INFO for a column or return value of the given .NET type.</summary>
    Public Sub TypeInfo(ByVal ValueType As Type, ByVal Scale As Integer)
        Select Case Type.GetTypeCode(ValueType)
            Case TypeCode.Boolean : U8(&H68) : U8(1)
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : U8(&H26) : U8(4)
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : U8(&H26) : U8(8)
            Case TypeCode.Single, TypeCode.Double : U8(&H6D) : U8(8)
            ' Decimals are always announced with precision 38 and the given scale, unlike SQL
            ' Server, which sends the column's declared precision.
            Case TypeCode.Decimal : U8(&H6A) : U8(17) : U8(38) : U8(Scale)
            ' DateTime values always go out as the datetime type, whatever the column's own date
            ' or time type, unlike SQL Server, which sends date, time and datetime2 columns as
            ' those types.
            Case TypeCode.DateTime : U8(&H6F) : U8(8)
            ' Every other type, strings included, goes out as NVARCHAR(max), unlike SQL Server,
            ' which sends each column's own type and length.
            Case Else : U8(&HE7) : U16(&HFFFF) : Raw(Collation)
        End Select
    End Sub

    ''' <summary>A value in the form that TypeInfo announced for its type.</summary>
    Public Sub Value(ByVal Item As Object, ByVal ValueType As Type, ByVal Scale As Integer)
        Dim Code As TypeCode = Type.GetTypeCode(ValueType)
        If Item Is Nothing OrElse IsDBNull(Item) Then
            If Code = TypeCode.String OrElse Code = TypeCode.Object OrElse Code = TypeCode.Char Then I64(-1) Else U8(0)
            Return
        End If
        Select Case Code
            Case TypeCode.Boolean : U8(1) : U8(If(CBool(Item), 1, 0))
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : U8(4) : I32(CInt(Item))
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : U8(8) : I64(CLng(Item))
            Case TypeCode.Single, TypeCode.Double : U8(8) : Raw(BitConverter.GetBytes(CDbl(Item)))
            Case TypeCode.Decimal
                Dim Number As Decimal = CDec(Item)
                Dim Magnitude(15) As Byte
                Dim Digits As Byte() = New BigInteger(Decimal.Round(Math.Abs(Number) * CDec(10 ^ Scale))).ToByteArray()
                Array.Copy(Digits, Magnitude, Math.Min(Digits.Length, 16))
                U8(17) : U8(If(Number < 0, 0, 1)) : Raw(Magnitude)
            Case TypeCode.DateTime
                Dim Moment As DateTime = CDate(Item)
                U8(8)
                I32((Moment.Date - New DateTime(1900, 1, 1)).Days)
                I32(CInt(Math.Min(Math.Round(Moment.TimeOfDay.Ticks * 3 / 100000), 25919999)))
            Case Else
                Dim Text As Byte() = Encoding.Unicode.GetBytes(Item.ToString())
                I64(Text.Length)
                If Text.Length > 0 Then I32(Text.Length) : Raw(Text)
                I32(0)
        End Select
    End Sub

    ''' <summary>Scale of a decimal value, for return values that have no column to give it.</summary>
    Public Shared Function ScaleOf(ByVal Item As Object) As Integer
        If TypeOf Item Is Decimal Then Return (Decimal.GetBits(CDec(Item))(3) >> 16) And &HFF
        Return 0
    End Function
End Class
