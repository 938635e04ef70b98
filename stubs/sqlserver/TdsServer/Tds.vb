' Stand-in for SQL Server: speaks enough TDS for SqlClient and hands each call to MariaDB.
' Tds.vb: the TDS data types the stand-in reads (RPC parameters) and writes (columns, output values, tokens).
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>A TYPE_INFO: type tag, maximum length (&HFFFF = MAX, sent as PLP), precision and scale.</summary>
Public Class TdsType
    Public Tag As Byte, Len As Integer, Prec As Byte, Scale As Byte
    Public Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' SQL_Latin1_General_CP1_CI_AS (code page 1252)
    Public Shared ReadOnly Ansi As Encoding = Encoding.GetEncoding(1252)
    Public Shared ReadOnly Epoch1900 As New DateTime(1900, 1, 1)

    Public Sub New(tag As Byte, Optional len As Integer = 0, Optional prec As Byte = 0, Optional scale As Byte = 0)
        Me.Tag = tag : Me.Len = len : Me.Prec = prec : Me.Scale = scale
    End Sub

    ' BIGVARBINARY, BIGVARCHAR, BIGBINARY, BIGCHAR, NVARCHAR, NCHAR: 2-byte length (or PLP)
    Public ReadOnly Property IsUShortLen As Boolean
        Get
            Return Tag = &HA5 OrElse Tag = &HAD OrElse HasCollation
        End Get
    End Property
    Public ReadOnly Property HasCollation As Boolean
        Get
            Return Tag = &HA7 OrElse Tag = &HAF OrElse IsUnicode
        End Get
    End Property
    Public ReadOnly Property IsUnicode As Boolean
        Get
            Return Tag = &HE7 OrElse Tag = &HEF
        End Get
    End Property

    ''' <summary>The type a MariaDB result column goes out as (strings and blobs as NVARCHAR/VARBINARY(MAX)).</summary>
    Public Shared Function ForColumn(t As Type, c As System.Data.Common.DbColumn) As TdsType
        ' Precision always goes out as 38, where SQL Server sends the column's declared precision.
        ' Only the scale is taken from the column.
        If c.DataTypeName = "BIT" AndAlso c.ColumnSize = 1 Then Return New TdsType(&H68, 1) ' BIT(1) is SQL Server's bit
        Select Case Type.GetTypeCode(t)
            Case TypeCode.Boolean : Return New TdsType(&H68, 1)
            ' SQL Server describes tinyint and smallint columns with their own 1- and 2-byte
            ' widths. Here every integer up to Int32 goes out as a 4-byte INTN and wider ones as 8
            ' bytes, so SqlClient reads them back as Int32 or Int64.
            Case TypeCode.SByte, TypeCode.Byte, TypeCode.Int16, TypeCode.UInt16, TypeCode.Int32 : Return New TdsType(&H26, 4)
            Case TypeCode.UInt32, TypeCode.Int64, TypeCode.UInt64 : Return New TdsType(&H26, 8)
            Case TypeCode.Decimal : Return New TdsType(&H6A, 17, 38, CByte(Math.Min(If(c.NumericScale, 0), 38)))
            ' A 4-byte float still goes out as an 8-byte FLTN. SqlClient therefore returns Double
            ' where a SQL Server real column would give Single.
            Case TypeCode.Single, TypeCode.Double : Return New TdsType(&H6D, 8)
            Case TypeCode.DateTime : Return New TdsType(&H6F, 8)
        End Select
        Return New TdsType(If(t Is GetType(Byte()), &HA5, &HE7), &HFFFF)
    End Function
End Class

''' <summary>Reads a client message: little-endian numbers, UCS-2 strings, TYPE_INFO and values.</summary>
Public Class TdsReader
    Private ReadOnly b As Byte()
    Public Pos As Integer

    Public Sub New(data As Byte(), pos As Integer)
        b = data : Me.Pos = pos
    End Sub

    Public ReadOnly Property More As Boolean
        Get
            Return Pos < b.Length
        End Get
    End Property
    Public Function Peek() As Byte
        Return b(Pos)
    End Function
    Public Function U8() As Byte
        Pos += 1 : Return b(Pos - 1)
    End Function
    Public Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(b, Pos - 2)
    End Function
    Public Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(b, Pos - 4)
    End Function
    Public Function Str(chars As Integer) As String
        Pos += chars * 2 : Return Encoding.Unicode.GetString(b, Pos - chars * 2, chars * 2)
    End Function
    Private Function Bytes(n As Integer) As Byte()
        Dim r(n - 1) As Byte
        Array.Copy(b, Pos, r, 0, n) : Pos += n : Return r
    End Function
    Private Function Int24(p As Integer) As Integer
        Return b(p) Or CInt(b(p + 1)) << 8 Or CInt(b(p + 2)) << 16
    End Function

    Public Function TypeInfo() As TdsType
        Dim t As New TdsType(U8())
        Select Case t.Tag
            Case &H26, &H68, &H6D, &H6F : t.Len = U8()          ' INTN, BITN, FLTN, DATETIMN
            Case &H6A, &H6C : t.Len = U8() : t.Prec = U8() : t.Scale = U8() ' DECIMALN, NUMERICN
            Case &H28                                             ' DATEN
            Case &H22, &H23, &H63                                 ' IMAGE, TEXT, NTEXT: 4-byte length
                t.Len = I32()
                If t.Tag <> &H22 Then Pos += 5
            Case Else
                ' SQL Server also accepts parameter types such as uniqueidentifier, datetime2 or
                ' money. This reader throws NotSupportedException for every tag not handled above.
                If Not t.IsUShortLen Then Throw New NotSupportedException($"TDS parameter type 0x{t.Tag:X2} is not supported")
                t.Len = U16()
                If t.HasCollation Then Pos += 5
        End Select
        Return t
    End Function

    Public Function Value(t As TdsType) As Object
        If t.Tag = &H22 OrElse t.Tag = &H23 OrElse t.Tag = &H63 Then
            Dim n = I32()
            If n = -1 Then Return DBNull.Value
            Dim raw = Bytes(n)
            Return If(t.Tag = &H63, Encoding.Unicode.GetString(raw), If(t.Tag = &H23, TdsType.Ansi.GetString(raw), CObj(raw)))
        End If
        If t.IsUShortLen Then
            Dim raw As Byte()
            If t.Len = &HFFFF Then
                raw = Plp()
            Else
                Dim n = U16()
                raw = If(n = &HFFFF, Nothing, Bytes(n))
            End If
            If raw Is Nothing Then Return DBNull.Value
            If t.IsUnicode Then Return Encoding.Unicode.GetString(raw)
            If t.HasCollation Then Return TdsType.Ansi.GetString(raw)
            Return raw
        End If
        Dim len = U8()
        If len = 0 Then Return DBNull.Value
        Dim p = Pos
        Pos += len
        Select Case t.Tag
            Case &H26
                Select Case len
                    Case 1 : Return b(p)
                    Case 2 : Return BitConverter.ToInt16(b, p)
                    Case 4 : Return BitConverter.ToInt32(b, p)
                    Case Else : Return BitConverter.ToInt64(b, p)
                End Select
            Case &H68 : Return b(p) <> 0
            Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(b, p)), BitConverter.ToDouble(b, p))
            Case &H6A, &H6C
                Dim m(15) As Byte
                Array.Copy(b, p + 1, m, 0, len - 1)
                Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(p) = 0, t.Scale)
            Case &H6F
                If len = 4 Then Return TdsType.Epoch1900.AddDays(BitConverter.ToUInt16(b, p)).AddMinutes(BitConverter.ToUInt16(b, p + 2))
                Return TdsType.Epoch1900.AddDays(BitConverter.ToInt32(b, p)).AddTicks((CLng(BitConverter.ToUInt32(b, p + 4)) * 100000 + 1) \ 3)
            Case Else : Return DateTime.MinValue.AddDays(Int24(p)) ' DATEN
        End Select
    End Function

    Private Function Plp() As Byte()
        Dim total = BitConverter.ToInt64(b, Pos)
        Pos += 8
        If total = -1 Then Return Nothing
        Dim ms As New MemoryStream()
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(b, Pos, n)
            Pos += n
        Loop
        Return ms.ToArray()
    End Function
End Class

''' <summary>Builds a server message (token stream).</summary>
Public Class TdsWriter
    Public ReadOnly Buf As New MemoryStream()
    Private Shared ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture

    Public Sub U8(v As Integer)
        Buf.WriteByte(CByte(v And &HFF))
    End Sub
    Public Sub U16(v As Integer)
        U8(v) : U8(v >> 8)
    End Sub
    Public Sub I32(v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub
    Public Sub I64(v As Long)
        Raw(BitConverter.GetBytes(v))
    End Sub
    Public Sub Raw(b As Byte())
        Buf.Write(b, 0, b.Length)
    End Sub
    Public Sub BStr(s As String)
        U8(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>DONE (&HFD), DONEPROC (&HFE) or DONEINPROC (&HFF).</summary>
    Public Sub Done(token As Integer, status As Integer, curCmd As Integer, count As Long)
        U8(token) : U16(status) : U16(curCmd) : I64(count)
    End Sub

    Public Sub [Error](number As Integer, cls As Integer, msg As String, proc As String)
        If msg.Length > 4000 Then msg = msg.Substring(0, 4000)
        U8(&HAA) : U16(4 + 1 + 1 + 2 + msg.Length * 2 + 1 + 1 + proc.Length * 2 + 4)
        ' The state byte is always 1, where SQL Server sends each error's own state.
        I32(number) : U8(1) : U8(cls)
        U16(msg.Length) : Raw(Encoding.Unicode.GetBytes(msg))
        ' The server name goes out empty and the line number as 1, where SQL Server sends its own
        ' name and the line that failed.
        BStr("") : BStr(proc) : I32(1)
    End Sub

    ''' <summary>ENVCHANGE with string values (1 = database, 4 = packet size).</summary>
    Public Sub EnvChange(type As Integer, newValue As String, oldValue As String)
        U8(&HE3) : U16(3 + 2 * (newValue.Length + oldValue.Length)) : U8(type) : BStr(newValue) : BStr(oldValue)
    End Sub

    Public Sub ColMetadata(types As TdsType(), names As String())
        U8(&H81) : U16(types.Length)
        For i = 0 To types.Length - 1
            ' Every column goes out with user type 0 and flags 1 (nullable only), where SQL Server
            ' sets the flags per column, for example clearing nullable or marking identity
            ' columns.
            I32(0) : U16(1) : TypeInfo(types(i)) : BStr(names(i))
        Next
    End Sub

    Public Sub ReturnValue(ordinal As Integer, name As String, t As TdsType, v As Object)
        U8(&HAC) : U16(ordinal) : BStr(name) : U8(1) : I32(0) : U16(1) : TypeInfo(t) : Value(t, v)
    End Sub

    Public Sub TypeInfo(t As TdsType)
        U8(t.Tag)
        Select Case t.Tag
            Case &H26, &H68, &H6D, &H6F : U8(t.Len)
            Case &H6A, &H6C : U8(t.Len) : U8(t.Prec) : U8(t.Scale)
            Case &H28
            Case Else
                U16(t.Len)
                If t.HasCollation Then Raw(TdsType.Collation)
        End Select
    End Sub

    Public Sub Value(t As TdsType, v As Object)
        If v Is Nothing OrElse TypeOf v Is DBNull Then
            If Not t.IsUShortLen Then
                U8(0)
            ElseIf t.Len = &HFFFF Then
                I64(-1)
            Else
                U16(&HFFFF)
            End If
            Return
        End If
        Select Case t.Tag
            Case &H26 : U8(t.Len) : Buf.Write(BitConverter.GetBytes(Convert.ToInt64(v)), 0, t.Len)
            Case &H68 : U8(1) : U8(If(Convert.ToBoolean(v), 1, 0))
            Case &H6D
                U8(t.Len)
                Raw(If(t.Len = 4, BitConverter.GetBytes(Convert.ToSingle(v)), BitConverter.GetBytes(Convert.ToDouble(v))))
            Case &H6A, &H6C
                Dim d = Math.Round(Convert.ToDecimal(v, Inv), t.Scale)
                Dim m = BigInteger.Parse(Math.Abs(d).ToString("F" & t.Scale, Inv).Replace(".", "")).ToByteArray()
                Array.Resize(m, t.Len - 1)
                U8(t.Len) : U8(If(d < 0, 0, 1)) : Raw(m)
            Case &H6F
                Dim d = Convert.ToDateTime(v)
                Dim days = (d.Date - TdsType.Epoch1900).Days, ticks = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                If t.Len = 4 Then
                    U8(4) : U16(days) : U16(CInt(ticks \ 18000))
                Else
                    U8(8) : I32(days) : I32(CInt(ticks))
                End If
            Case &H28
                Dim days = (Convert.ToDateTime(v).Date - DateTime.MinValue).Days
                U8(3) : U8(days) : U8(days >> 8) : U8(days >> 16)
            Case Else
                Dim bytes As Byte()
                If TypeOf v Is Byte() Then
                    bytes = v
                Else
                    Dim s = If(TypeOf v Is DateTime, CDate(v).ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", Inv), Convert.ToString(v, Inv))
                    bytes = If(t.IsUnicode, Encoding.Unicode.GetBytes(s), If(t.HasCollation, TdsType.Ansi.GetBytes(s), Encoding.UTF8.GetBytes(s)))
                End If
                If t.Len = &HFFFF Then
                    I64(bytes.Length)
                    If bytes.Length > 0 Then I32(bytes.Length) : Raw(bytes)
                    I32(0)
                Else
                    If bytes.Length > t.Len Then Array.Resize(bytes, t.Len)
                    U16(bytes.Length) : Raw(bytes)
                End If
        End Select
    End Sub
End Class
