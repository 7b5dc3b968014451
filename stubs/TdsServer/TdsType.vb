' Part of the SQL Server stand-in (see Program.vb): the TDS data types it reads and writes.
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>
''' Describes a column's TDS type and moves the type and its values over a BinaryReader or
''' BinaryWriter. ForClrType picks a type for a .NET type. The type-info pair writes and reads Id,
''' Length, Precision, Scale and Collation, and the value pair relies on those fields to choose each
''' encoding. Variable-length types with Length 0xFFFF travel as PLP chunks, others as data with a
''' two-byte length, and fixed types as a length byte where 0 means NULL.
''' </summary>
Public Class TdsType

    Public Const IntN As Byte = &H26
    Public Const BitN As Byte = &H68
    Public Const DecimalN As Byte = &H6A
    Public Const NumericN As Byte = &H6C
    Public Const FloatN As Byte = &H6D
    Public Const DateTimeN As Byte = &H6F
    Public Const DateN As Byte = &H28
    Public Const DateTime2N As Byte = &H2A
    Public Const NVarChar As Byte = &HE7
    Public Const BigVarChar As Byte = &HA7
    Public Const BigVarBinary As Byte = &HA5

    ' SQL_Latin1_General_CP1_CI_AS
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34}

    Private Shared ReadOnly BaseDate1900 As New Date(1900, 1, 1)
    Private Const PlpNull As ULong = &HFFFFFFFFFFFFFFFFUL
    Private Const PlpUnknownLength As ULong = &HFFFFFFFFFFFFFFFEUL

    Public Id As Byte
    Public Length As Integer
    Public Precision As Byte
    Public Scale As Byte
    Public Collation As Byte() = DefaultCollation

    Public ReadOnly Property IsMax As Boolean
        Get
            Return Length = &HFFFF AndAlso IsVariableLength()
        End Get
    End Property

    Private Function IsVariableLength() As Boolean
        Select Case Id
            Case NVarChar, BigVarChar, BigVarBinary : Return True
        End Select
        Return False
    End Function

    Private Function HasCollation() As Boolean
        Select Case Id
            Case NVarChar, BigVarChar : Return True
        End Select
        Return False
    End Function

    ''' <summary>The TDS type that carries values of a .NET type read from MariaDB.</summary>
    Public Shared Function ForClrType(ByVal Type As Type, ByVal Scale As Integer) As TdsType
        Dim t As New TdsType()
        Select Case Type.GetTypeCode(Type)
            Case TypeCode.Boolean : t.Id = BitN : t.Length = 1
            Case TypeCode.Byte : t.Id = IntN : t.Length = 1
            Case TypeCode.SByte, TypeCode.Int16 : t.Id = IntN : t.Length = 2
            Case TypeCode.UInt16, TypeCode.Int32 : t.Id = IntN : t.Length = 4
            Case TypeCode.UInt32, TypeCode.Int64 : t.Id = IntN : t.Length = 8
            Case TypeCode.UInt64, TypeCode.Decimal
                t.Id = DecimalN : t.Length = 17 : t.Precision = 38
                t.Scale = CByte(Math.Max(0, Math.Min(Scale, 18)))
            Case TypeCode.Single, TypeCode.Double : t.Id = FloatN : t.Length = 8
            Case TypeCode.DateTime : t.Id = DateTime2N : t.Scale = 7
            Case Else
                If Type Is GetType(Byte()) Then
                    t.Id = BigVarBinary : t.Length = &HFFFF
                Else
                    t.Id = NVarChar : t.Length = &HFFFF
                End If
        End Select
        Return t
    End Function

    Public Shared Function ReadTypeInfo(ByVal r As BinaryReader) As TdsType
        Dim t As New TdsType()
        t.Id = r.ReadByte()
        Select Case t.Id
            Case IntN, BitN, FloatN, DateTimeN
                t.Length = r.ReadByte()
            Case DecimalN, NumericN
                t.Length = r.ReadByte() : t.Precision = r.ReadByte() : t.Scale = r.ReadByte()
            Case DateTime2N
                t.Scale = r.ReadByte()
            Case DateN
            Case NVarChar, BigVarChar
                t.Length = r.ReadUInt16() : t.Collation = r.ReadBytes(5)
            Case BigVarBinary
                t.Length = r.ReadUInt16()
            Case Else
                ' Any type byte not listed here throws NotSupportedException in this stub, while
                ' SQL Server also sends other TDS types, such as money and uniqueidentifier.
                Throw New NotSupportedException(String.Format("TDS type 0x{0:X2} is not supported", t.Id))
        End Select
        Return t
    End Function

    Public Sub WriteTypeInfo(ByVal w As BinaryWriter)
        w.Write(Id)
        Select Case Id
            Case IntN, BitN, FloatN, DateTimeN
                w.Write(CByte(Length))
            Case DecimalN, NumericN
                w.Write(CByte(Length)) : w.Write(Precision) : w.Write(Scale)
            Case DateTime2N
                w.Write(Scale)
            Case DateN
            Case Else
                w.Write(CUShort(Length))
                If HasCollation() Then w.Write(Collation)
        End Select
    End Sub

    Public Function ReadValue(ByVal r As BinaryReader) As Object
        If IsVariableLength() Then
            Dim data As Byte()
            If IsMax Then
                data = ReadPlp(r)
            Else
                Dim len As Integer = r.ReadUInt16()
                data = If(len = &HFFFF, Nothing, r.ReadBytes(len))
            End If
            If data Is Nothing Then Return DBNull.Value
            Select Case Id
                Case NVarChar : Return Encoding.Unicode.GetString(data)
                ' Varchar data is always decoded as code page 1252 in this stub, whatever
                ' Collation holds, while SQL Server takes the code page from the column's
                ' collation.
                Case BigVarChar : Return Encoding.GetEncoding(1252).GetString(data)
                Case Else : Return data
            End Select
        End If

        Dim n As Integer = r.ReadByte()
        If n = 0 Then Return DBNull.Value
        Select Case Id
            Case IntN
                Select Case n
                    Case 1 : Return CInt(r.ReadByte())
                    Case 2 : Return CInt(r.ReadInt16())
                    Case 4 : Return r.ReadInt32()
                    Case Else : Return r.ReadInt64()
                End Select
            Case BitN : Return r.ReadByte() <> 0
            Case FloatN : Return If(n = 4, CDbl(r.ReadSingle()), r.ReadDouble())
            Case DecimalN, NumericN
                Dim positive As Boolean = r.ReadByte() = 1
                Dim magnitude As New BigInteger(r.ReadBytes(n - 1).Concat(New Byte() {0}).ToArray())
                Dim value As Decimal = CDec(magnitude) / CDec(BigInteger.Pow(10, Scale))
                Return If(positive, value, -value)
            Case DateTimeN
                If n = 4 Then Return BaseDate1900.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
                Dim days As Integer = r.ReadInt32()
                Dim ticks As UInteger = r.ReadUInt32()
                Return BaseDate1900.AddDays(days).AddMilliseconds(Math.Round(ticks * 10.0R / 3.0R))
            Case DateN
                Return Date.MinValue.AddDays(ReadUInt24(r))
            Case DateTime2N
                Dim timeBytes As Byte() = r.ReadBytes(n - 3)
                Dim time As Long = New BigInteger(timeBytes.Concat(New Byte() {0}).ToArray())
                Return Date.MinValue.AddDays(ReadUInt24(r)).AddTicks(time * CLng(Math.Pow(10, 7 - Scale)))
        End Select
        Return DBNull.Value
    End Function

    Private Shared Function ReadUInt24(ByVal r As BinaryReader) As Integer
        Dim b As Byte() = r.ReadBytes(3)
        Return b(0) Or (CInt(b(1)) << 8) Or (CInt(b(2)) << 16)
    End Function

    Private Shared Function ReadPlp(ByVal r As BinaryReader) As Byte()
        Dim total As ULong = r.ReadUInt64()
        If total = PlpNull Then Return Nothing
        Dim data As New MemoryStream()
        Do
            Dim chunk As Integer = CInt(r.ReadUInt32())
            If chunk = 0 Then Exit Do
            data.Write(r.ReadBytes(chunk), 0, chunk)
        Loop
        Return data.ToArray()
    End Function

    Public Sub WriteValue(ByVal w As BinaryWriter, ByVal value As Object)
        Dim isNull As Boolean = value Is Nothing OrElse IsDBNull(value)

        If IsVariableLength() Then
            Dim data As Byte() = Nothing
            If Not isNull Then
                If HasCollation() Then
                    data = Encoding.Unicode.GetBytes(If(TypeOf value Is Date, CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff"), Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)))
                    If Id = BigVarChar Then data = Encoding.GetEncoding(1252).GetBytes(Encoding.Unicode.GetString(data))
                Else
                    data = CType(value, Byte())
                End If
            End If
            If IsMax Then
                If data Is Nothing Then
                    w.Write(PlpNull)
                Else
                    w.Write(CULng(data.Length))
                    If data.Length > 0 Then w.Write(CUInt(data.Length)) : w.Write(data)
                    w.Write(0UI)
                End If
            ElseIf data Is Nothing Then
                w.Write(CUShort(&HFFFF))
            Else
                If data.Length > Length Then ReDim Preserve data(Length - 1)
                w.Write(CUShort(data.Length)) : w.Write(data)
            End If
            Return
        End If

        If isNull Then
            w.Write(CByte(0))
            Return
        End If
        Select Case Id
            Case IntN
                w.Write(CByte(Length))
                Select Case Length
                    Case 1 : w.Write(Convert.ToByte(value))
                    Case 2 : w.Write(Convert.ToInt16(value))
                    Case 4 : w.Write(Convert.ToInt32(value))
                    Case Else : w.Write(Convert.ToInt64(value))
                End Select
            Case BitN
                w.Write(CByte(1)) : w.Write(If(Convert.ToBoolean(value), CByte(1), CByte(0)))
            Case FloatN
                w.Write(CByte(Length))
                If Length = 4 Then w.Write(Convert.ToSingle(value)) Else w.Write(Convert.ToDouble(value))
            Case DecimalN, NumericN
                Dim d As Decimal = Math.Round(Convert.ToDecimal(value), Scale, MidpointRounding.AwayFromZero)
                Dim bits As Integer() = Decimal.GetBits(d)
                Dim magnitude As BigInteger = (New BigInteger(CUInt(bits(2))) << 64) Or (New BigInteger(CUInt(bits(1))) << 32) Or New BigInteger(CUInt(bits(0)))
                Dim valueScale As Integer = (bits(3) >> 16) And &HFF
                magnitude *= BigInteger.Pow(10, Scale - valueScale)
                Dim bytes(Length - 2) As Byte
                Dim raw As Byte() = magnitude.ToByteArray()
                Array.Copy(raw, bytes, Math.Min(raw.Length, bytes.Length))
                w.Write(CByte(Length)) : w.Write(If(d < 0, CByte(0), CByte(1))) : w.Write(bytes)
            Case DateTimeN
                Dim dt As Date = Convert.ToDateTime(value)
                w.Write(CByte(8))
                w.Write(CInt((dt.Date - BaseDate1900).TotalDays))
                w.Write(CUInt(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3R)))
            Case DateN
                w.Write(CByte(3)) : WriteUInt24(w, CInt((Convert.ToDateTime(value).Date - Date.MinValue).TotalDays))
            Case DateTime2N
                Dim dt As Date = Convert.ToDateTime(value)
                Dim timeLength As Integer = If(Scale <= 2, 3, If(Scale <= 4, 4, 5))
                Dim time As Long = dt.TimeOfDay.Ticks \ CLng(Math.Pow(10, 7 - Scale))
                w.Write(CByte(timeLength + 3))
                w.Write(BitConverter.GetBytes(time), 0, timeLength)
                WriteUInt24(w, CInt((dt.Date - Date.MinValue).TotalDays))
        End Select
    End Sub

    Private Shared Sub WriteUInt24(ByVal w As BinaryWriter, ByVal value As Integer)
        w.Write(CByte(value And &HFF)) : w.Write(CByte((value >> 8) And &HFF)) : w.Write(CByte((value >> 16) And &HFF))
    End Sub

End Class
