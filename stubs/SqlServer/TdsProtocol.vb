' Stand-in for Microsoft SQL Server (test/development use only): speaks part of TDS and runs on SQLite.
' This file: TDS data types - reading TYPE_INFO and values from requests, writing them in replies.
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>A TDS TYPE_INFO (only the fields this stand-in needs).</summary>
Friend Class TdsType
    Public Id As Byte
    Public MaxLen As Integer
    Public Precision As Byte
    Public Scale As Byte

    ''' <summary>
    ''' The collation is fixed here, so every varchar and nvarchar column and parameter carries it,
    ''' whereas SQL Server sends the collation of the column or database.
    ''' </summary>
    Public Shared ReadOnly DefaultCollation As Byte() = {&H9, &H4, &HD0, &H0, &H34} ' Latin1_General CI_AS, code page 1252
    Public Shared ReadOnly Int As New TdsType(&H26, 4), BigInt As New TdsType(&H26, 8), Bit As New TdsType(&H68, 1)
    Public Shared ReadOnly Float As New TdsType(&H6D, 8), DateOnly As New TdsType(&H28, 0), DateTime As New TdsType(&H6F, 8)
    Public Shared ReadOnly NVarChar As New TdsType(&HE7, &HFFFF), VarBinary As New TdsType(&HA5, &HFFFF)

    Private Shared ReadOnly Latin1 As Encoding = CreateLatin1()
    Private Shared Function CreateLatin1() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(1252)
    End Function

    Public Sub New(id As Byte, maxLen As Integer, Optional precision As Byte = 0, Optional scale As Byte = 0)
        Me.Id = id : Me.MaxLen = maxLen : Me.Precision = precision : Me.Scale = scale
    End Sub

    Public Shared Function Dec(scale As Byte, Optional precision As Byte = 38) As TdsType
        Return New TdsType(&H6A, 17, precision, scale)
    End Function

    Public ReadOnly Property IsPlp As Boolean
        Get
            Return (MaxLen = &HFFFF AndAlso (Id = &HA5 OrElse Id = &HA7 OrElse Id = &HE7 OrElse Id = &HAD OrElse Id = &HAF OrElse Id = &HEF)) OrElse Id = &HF1
        End Get
    End Property

    ''' <summary>The type to send back for an OUTPUT parameter of this type: the nullable ("N") form.</summary>
    Public Function ForReply() As TdsType
        Select Case Id
            Case &H30 : Return New TdsType(&H26, 1)
            Case &H34 : Return New TdsType(&H26, 2)
            Case &H38 : Return Int
            Case &H7F : Return BigInt
            Case &H32 : Return Bit
            Case &H3B : Return New TdsType(&H6D, 4)
            Case &H3E : Return Float
            Case &H3C, &H7A, &H6E : Return Dec(4, 19)
            Case &H3D, &H3A, &H6F : Return DateTime
            Case &H37, &H3F, &H6A, &H6C : Return Dec(Scale, If(Precision = 0, CByte(38), Precision))
            Case &H22 : Return VarBinary
            Case &HAD : Return New TdsType(&HA5, MaxLen)
            Case &HAF : Return New TdsType(&HA7, MaxLen)
            Case &HEF : Return New TdsType(&HE7, MaxLen)
            Case &H26, &H68, &H6D, &H28, &H29, &H2A, &H2B, &H24, &HA5, &HA7, &HE7 : Return Me
            Case Else : Return NVarChar
        End Select
    End Function

    ' ---------- reading from a request ----------

    Public Shared Function Read(r As TdsReader) As TdsType
        Dim t As New TdsType(r.U8(), 0)
        Select Case t.Id
            Case &H1F : t.MaxLen = 0
            Case &H30, &H32 : t.MaxLen = 1
            Case &H34 : t.MaxLen = 2
            Case &H38, &H3A, &H3B, &H7A : t.MaxLen = 4
            Case &H3C, &H3D, &H3E, &H7F : t.MaxLen = 8
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F : t.MaxLen = r.U8()
            Case &H37, &H3F, &H6A, &H6C : t.MaxLen = r.U8() : t.Precision = r.U8() : t.Scale = r.U8()
            Case &H28
            Case &H29, &H2A, &H2B : t.Scale = r.U8()
            Case &HA5, &HAD : t.MaxLen = r.U16()
            Case &HA7, &HAF, &HE7, &HEF : t.MaxLen = r.U16() : r.Skip(5)
            Case &H22 : t.MaxLen = r.I32()
            Case &H23, &H63 : t.MaxLen = r.I32() : r.Skip(5)
            Case &HF1
                If r.U8() <> 0 Then r.BVarChar() : r.BVarChar() : r.Skip(r.U16() * 2)
            ' SQL Server accepts other types, such as sql_variant and the old text and image
            ' types, but here any TYPE_INFO not listed stops the whole request with an error.
            Case Else : Throw New NotSupportedException($"TDS type 0x{t.Id:X2} is not supported by the stand-in")
        End Select
        Return t
    End Function

    ''' <summary>Reads a value of this type and returns it in the form bound into SQLite.</summary>
    Public Function ReadValue(r As TdsReader) As Object
        Dim len As Integer
        Dim b As Byte() = Nothing
        Select Case Id
            Case &H1F : Return DBNull.Value
            Case &H30, &H32, &H34, &H38, &H3A, &H3B, &H7A, &H3C, &H3D, &H3E, &H7F : len = MaxLen
            Case &H24, &H26, &H68, &H6D, &H6E, &H6F, &H37, &H3F, &H6A, &H6C, &H28, &H29, &H2A, &H2B : len = r.U8()
            Case &H22, &H23, &H63 : len = r.I32()
            Case Else
                If IsPlp Then
                    b = r.Plp()
                Else
                    len = r.U16()
                    If len <> &HFFFF Then b = r.Bytes(len)
                End If
                If b Is Nothing Then Return DBNull.Value
                Select Case Id
                    Case &HA5, &HAD : Return b
                    Case &HA7, &HAF : Return TextValue(Latin1.GetString(b))
                    Case Else : Return TextValue(Encoding.Unicode.GetString(b))
                End Select
        End Select
        If Id = &H22 OrElse Id = &H23 OrElse Id = &H63 Then
            If len < 0 Then Return DBNull.Value
        ElseIf len = 0 Then
            Return DBNull.Value
        End If
        b = r.Bytes(len)
        Select Case Id
            Case &H30, &H34, &H38, &H7F, &H26
                Select Case len
                    Case 1 : Return CLng(b(0))
                    Case 2 : Return CLng(BitConverter.ToInt16(b, 0))
                    Case 4 : Return CLng(BitConverter.ToInt32(b, 0))
                    Case Else : Return BitConverter.ToInt64(b, 0)
                End Select
            Case &H32, &H68 : Return If(b(0) <> 0, 1L, 0L)
            Case &H3B, &H3E, &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(b, 0)), BitConverter.ToDouble(b, 0))
            Case &H3C, &H7A, &H6E
                If len = 4 Then Return BitConverter.ToInt32(b, 0) / 10000.0
                Return ((CLng(BitConverter.ToInt32(b, 0)) << 32) Or BitConverter.ToUInt32(b, 4)) / 10000.0
            Case &H37, &H3F, &H6A, &H6C : Return CDbl(DecodeDecimal(b, Scale))
            Case &H3A, &H3D, &H6F
                If len = 4 Then Return IsoText(New DateTime(1900, 1, 1).AddDays(BitConverter.ToUInt16(b, 0)).AddMinutes(BitConverter.ToUInt16(b, 2)))
                Return IsoText(New DateTime(1900, 1, 1).AddDays(BitConverter.ToInt32(b, 0)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(b, 4) * 10 / 3.0)))
            Case &H28 : Return DecodeDate(b, 0).ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
            Case &H29
                Dim ts = DecodeTime(b, 0, len)
                Return ts.ToString(If(ts.Milliseconds <> 0, "hh\:mm\:ss\.fff", "hh\:mm\:ss"), CultureInfo.InvariantCulture)
            Case &H2A : Return IsoText(DecodeDate(b, len - 3).Add(DecodeTime(b, 0, len - 3)))
            Case &H2B
                Dim utc = DecodeDate(b, len - 5).Add(DecodeTime(b, 0, len - 5))
                Return IsoText(utc.AddMinutes(BitConverter.ToInt16(b, len - 2)))
            Case &H24 : Return New Guid(b).ToString().ToUpperInvariant()
            Case &H22 : Return b
            Case &H23 : Return TextValue(Latin1.GetString(b))
            Case Else : Return TextValue(Encoding.Unicode.GetString(b))
        End Select
    End Function

    ''' <summary>String parameter values in the Australian date forms become ISO text.</summary>
    Private Shared Function TextValue(s As String) As String
        ' SQL Server passes a string parameter through as sent, but here a string in an Australian
        ' date form is rewritten as ISO text before it reaches SQLite.
        Return If(AuDateToIso(s), s)
    End Function

    Private Shared Function DecodeDecimal(b As Byte(), scale As Integer) As Decimal
        Dim mag(b.Length - 1) As Byte ' magnitude little-endian, plus a zero byte so it reads unsigned
        Array.Copy(b, 1, mag, 0, b.Length - 1)
        Dim v = New BigInteger(mag)
        If scale <= 28 AndAlso v < (BigInteger.One << 96) Then
            Dim m(11) As Byte
            Dim vb = v.ToByteArray()
            Array.Copy(vb, m, Math.Min(12, vb.Length))
            Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), b(0) = 0, CByte(scale))
        End If
        Return CDec(CDbl(v) / Math.Pow(10, scale) * If(b(0) = 0, -1, 1))
    End Function

    Private Function TimeLength() As Integer
        Return If(Scale <= 2, 3, If(Scale <= 4, 4, 5))
    End Function

    Private Function DecodeTime(b As Byte(), offset As Integer, n As Integer) As TimeSpan
        Dim units As Long = 0
        For k = n - 1 To 0 Step -1 : units = (units << 8) Or b(offset + k) : Next
        Return TimeSpan.FromTicks(units * CLng(Math.Pow(10, 7 - Scale)))
    End Function

    Private Shared Function DecodeDate(b As Byte(), offset As Integer) As DateTime
        Return System.DateTime.MinValue.AddDays(b(offset) Or (CInt(b(offset + 1)) << 8) Or (CInt(b(offset + 2)) << 16))
    End Function

    ' ---------- converting a value for a reply ----------

    ''' <summary>Converts a value (as SQLite gives it, or as bound) to the .NET type that Write sends for this type.</summary>
    Public Shared Function Coerce(t As TdsType, v As Object) As Object
        If v Is Nothing OrElse TypeOf v Is DBNull Then Return DBNull.Value
        Dim inv = CultureInfo.InvariantCulture
        ' like SQL Server, an empty string read as a date is 1900-01-01
        If TypeOf v Is String AndAlso CStr(v).Trim() = "" AndAlso (t.Id = &H28 OrElse t.Id = &H6F OrElse t.Id = &H2A) Then v = New System.DateTime(1900, 1, 1)
        Select Case t.Id
            Case &H26
                Dim l As Long
                If TypeOf v Is String Then l = Long.Parse(CStr(v).Trim(), NumberStyles.Integer Or NumberStyles.AllowDecimalPoint, inv) Else l = Convert.ToInt64(v, inv)
                Select Case t.MaxLen
                    Case 1 : Return CByte(l)
                    Case 2 : Return CShort(l)
                    Case 4 : Return CInt(l)
                    Case Else : Return l
                End Select
            Case &H68
                If TypeOf v Is String Then
                    Dim s = CStr(v).Trim()
                    If s.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return True
                    If s.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return False
                    Return Double.Parse(s, inv) <> 0
                End If
                Return Convert.ToDouble(v, inv) <> 0
            Case &H6A
                Return Math.Round(Convert.ToDecimal(v, inv), t.Scale, MidpointRounding.AwayFromZero)
            Case &H6D
                Dim dbl = Convert.ToDouble(v, inv)
                Return If(t.MaxLen = 4, CObj(CSng(dbl)), CObj(dbl))
            Case &H28 : Return ParseDate(v).Date
            Case &H6F, &H2A : Return ParseDate(v)
            Case &H2B
                If TypeOf v Is DateTimeOffset Then Return v
                Return New DateTimeOffset(System.DateTime.SpecifyKind(ParseDate(v), DateTimeKind.Unspecified), TimeSpan.Zero)
            Case &H29
                If TypeOf v Is TimeSpan Then Return v
                Dim ts As TimeSpan
                If TimeSpan.TryParse(Convert.ToString(v, inv), inv, ts) Then Return ts
                Return ParseDate(v).TimeOfDay
            Case &H24
                If TypeOf v Is Byte() Then Return New Guid(CType(v, Byte()))
                Return Guid.Parse(Convert.ToString(v, inv))
            Case &HA5
                If TypeOf v Is Byte() Then Return v
                Return Encoding.UTF8.GetBytes(Convert.ToString(v, inv))
            Case Else
                If TypeOf v Is Double Then Return CDbl(v).ToString("R", inv)
                If TypeOf v Is System.DateTime Then Return IsoText(CDate(v))
                If TypeOf v Is Byte() Then Return Convert.ToBase64String(CType(v, Byte()))
                Return Convert.ToString(v, inv)
        End Select
    End Function

    ' ---------- writing ----------

    Public Sub WriteInfo(w As TdsWriter)
        w.U8(Id)
        Select Case Id
            Case &H26, &H68, &H6D, &H6F, &H24 : w.U8(CByte(MaxLen))
            Case &H6A, &H6C : w.U8(17) : w.U8(Precision) : w.U8(Scale)
            Case &H29, &H2A, &H2B : w.U8(Scale)
            Case &HE7, &HA7 : w.U16(MaxLen) : w.Raw(DefaultCollation)
            Case &HA5 : w.U16(MaxLen)
        End Select
    End Sub

    ''' <summary>Writes a value already converted by Coerce.</summary>
    Public Sub WriteValue(w As TdsWriter, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Select Case Id
            Case &HE7, &HA7, &HA5
                Dim b As Byte() = Nothing
                If Not isNull Then b = If(Id = &HA5, CType(v, Byte()), If(Id = &HA7, Latin1, Encoding.Unicode).GetBytes(CStr(v)))
                If IsPlp Then
                    If b Is Nothing Then w.U64(ULong.MaxValue) : Return
                    w.U64(CULng(b.Length))
                    If b.Length > 0 Then w.I32(b.Length) : w.Raw(b)
                    w.I32(0)
                Else
                    If b Is Nothing Then w.U16(&HFFFF) : Return
                    If b.Length > MaxLen Then Array.Resize(b, MaxLen)
                    w.U16(b.Length) : w.Raw(b)
                End If
                Return
        End Select
        If isNull Then w.U8(0) : Return
        Select Case Id
            Case &H26
                w.U8(CByte(MaxLen))
                Select Case MaxLen
                    Case 1 : w.U8(CByte(v))
                    Case 2 : w.Raw(BitConverter.GetBytes(CShort(v)))
                    Case 4 : w.I32(CInt(v))
                    Case Else : w.Raw(BitConverter.GetBytes(CLng(v)))
                End Select
            Case &H68 : w.U8(1) : w.U8(If(CBool(v), CByte(1), CByte(0)))
            Case &H6D
                If MaxLen = 4 Then w.U8(4) : w.Raw(BitConverter.GetBytes(CSng(v))) Else w.U8(8) : w.Raw(BitConverter.GetBytes(CDbl(v)))
            Case &H6A, &H6C
                Dim d = CDec(v)
                Dim bits = Decimal.GetBits(d)
                Dim s0 = (bits(3) >> 16) And &HFF
                Dim raw(12) As Byte
                Buffer.BlockCopy(bits, 0, raw, 0, 12)
                Dim mag = New BigInteger(raw) * BigInteger.Pow(10, Math.Max(0, Scale - s0)) / BigInteger.Pow(10, Math.Max(0, s0 - Scale))
                Dim out(15) As Byte
                Dim mb = mag.ToByteArray()
                Array.Copy(mb, out, Math.Min(16, mb.Length))
                w.U8(17) : w.U8(If(d < 0, CByte(0), CByte(1))) : w.Raw(out)
            Case &H6F
                Dim dt = CDate(v)
                Dim days = CInt((dt.Date - New System.DateTime(1900, 1, 1)).TotalDays)
                Dim ticks = CLng(Math.Round(dt.TimeOfDay.TotalMilliseconds * 0.3))
                If ticks >= 25920000 Then days += 1 : ticks = 0
                w.U8(8) : w.I32(days) : w.I32(CInt(ticks))
            Case &H28 : w.U8(3) : WriteDate(w, CDate(v))
            Case &H29 : w.U8(CByte(TimeLength())) : WriteTime(w, CType(v, TimeSpan))
            Case &H2A
                Dim dt = CDate(v)
                w.U8(CByte(TimeLength() + 3)) : WriteTime(w, dt.TimeOfDay) : WriteDate(w, dt)
            Case &H2B
                Dim dto = CType(v, DateTimeOffset), utc = dto.UtcDateTime
                w.U8(CByte(TimeLength() + 5)) : WriteTime(w, utc.TimeOfDay) : WriteDate(w, utc)
                w.Raw(BitConverter.GetBytes(CShort(dto.Offset.TotalMinutes)))
            Case &H24 : w.U8(16) : w.Raw(CType(v, Guid).ToByteArray())
        End Select
    End Sub

    Private Sub WriteTime(w As TdsWriter, ts As TimeSpan)
        Dim units = ts.Ticks \ CLng(Math.Pow(10, 7 - Scale))
        For k = 0 To TimeLength() - 1 : w.U8(CByte((units >> (8 * k)) And &HFF)) : Next
    End Sub

    Private Shared Sub WriteDate(w As TdsWriter, d As System.DateTime)
        Dim days = CInt((d.Date - System.DateTime.MinValue).TotalDays)
        w.U8(CByte(days And &HFF)) : w.U8(CByte((days >> 8) And &HFF)) : w.U8(CByte((days >> 16) And &HFF))
    End Sub
End Class

''' <summary>Reads little-endian TDS fields from a request payload.</summary>
Friend Class TdsReader
    Private ReadOnly b As Byte()
    Public Pos As Integer
    Public Sub New(data As Byte(), Optional start As Integer = 0)
        b = data : Pos = start
    End Sub
    Public ReadOnly Property AtEnd As Boolean
        Get
            Return Pos >= b.Length
        End Get
    End Property
    Public Function U8() As Byte
        If Pos >= b.Length Then Throw New InvalidDataException("TDS request ended early")
        Pos += 1 : Return b(Pos - 1)
    End Function
    Public Function Peek() As Byte
        Return b(Pos)
    End Function
    Public Function Bytes(n As Integer) As Byte()
        If Pos + n > b.Length Then Throw New InvalidDataException("TDS request ended early")
        Dim r(n - 1) As Byte
        Array.Copy(b, Pos, r, 0, n) : Pos += n
        Return r
    End Function
    Public Sub Skip(n As Integer)
        Pos += n
    End Sub
    Public Function U16() As Integer
        Return BitConverter.ToUInt16(Bytes(2), 0)
    End Function
    Public Function I32() As Integer
        Return BitConverter.ToInt32(Bytes(4), 0)
    End Function
    Public Function U64() As ULong
        Return BitConverter.ToUInt64(Bytes(8), 0)
    End Function
    Public Function Chars(n As Integer) As String
        Return Encoding.Unicode.GetString(Bytes(n * 2))
    End Function
    Public Function BVarChar() As String
        Return Chars(U8())
    End Function
    ''' <summary>A PLP (chunked) value; Nothing for NULL.</summary>
    Public Function Plp() As Byte()
        If U64() = ULong.MaxValue Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Bytes(n), 0, n)
        Loop
        Return ms.ToArray()
    End Function
End Class

''' <summary>Builds a reply payload (little-endian fields, token helpers).</summary>
Friend Class TdsWriter
    Public ReadOnly Buf As New MemoryStream
    Public Sub U8(v As Byte)
        Buf.WriteByte(v)
    End Sub
    Public Sub U16(v As Integer)
        Buf.WriteByte(CByte(v And &HFF)) : Buf.WriteByte(CByte((v >> 8) And &HFF))
    End Sub
    Public Sub I32(v As Integer)
        Raw(BitConverter.GetBytes(v))
    End Sub
    Public Sub U64(v As ULong)
        Raw(BitConverter.GetBytes(v))
    End Sub
    Public Sub Raw(b As Byte())
        Buf.Write(b, 0, b.Length)
    End Sub
    Public Sub BVarChar(s As String)
        s = If(s, "")
        If s.Length > 255 Then s = s.Substring(0, 255)
        U8(CByte(s.Length)) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub
    Public Sub UsVarChar(s As String)
        s = If(s, "")
        If s.Length > 32000 Then s = s.Substring(0, 32000)
        U16(s.Length) : Raw(Encoding.Unicode.GetBytes(s))
    End Sub

    ''' <summary>A token whose body starts with a USHORT length (ENVCHANGE, ERROR, LOGINACK).</summary>
    Public Sub LengthToken(token As Byte, body As Action(Of TdsWriter))
        Dim inner As New TdsWriter
        body(inner)
        U8(token) : U16(CInt(inner.Buf.Length)) : Raw(inner.Buf.ToArray())
    End Sub

    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte())
        LengthToken(&HE3, Sub(x)
                              x.U8(type)
                              x.U8(CByte(newValue.Length)) : x.Raw(newValue)
                              x.U8(CByte(oldValue.Length)) : x.Raw(oldValue)
                          End Sub)
    End Sub

    Public Sub EnvChangeText(type As Byte, newValue As String, oldValue As String)
        LengthToken(&HE3, Sub(x)
                              x.U8(type) : x.BVarChar(newValue) : x.BVarChar(oldValue)
                          End Sub)
    End Sub

    Public Const DoneMore = &H1, DoneError = &H2, DoneCount = &H10, DoneAttn = &H20
    Public Const TokDone As Byte = &HFD, TokDoneProc As Byte = &HFE, TokDoneInProc As Byte = &HFF

    Public Sub Done(token As Byte, status As Integer, curCmd As Integer, count As Long)
        U8(token) : U16(status) : U16(curCmd) : Raw(BitConverter.GetBytes(count))
    End Sub

    Public Sub [Error](message As String, procName As String)
        LengthToken(&HAA, Sub(x)
                              x.I32(50000) : x.U8(1) : x.U8(16)
                              x.UsVarChar(message) : x.BVarChar("SQLSTANDIN") : x.BVarChar(procName) : x.I32(1)
                          End Sub)
    End Sub

    Public Sub ColMetadata(rs As ResultSet)
        U8(&H81) : U16(rs.Names.Length)
        For c = 0 To rs.Names.Length - 1
            I32(0) : U16(&H9) ' UserType; flags: nullable + updatable-unknown
            rs.Types(c).WriteInfo(Me)
            BVarChar(rs.Names(c))
        Next
    End Sub

    Public Sub Rows(rs As ResultSet)
        For Each row In rs.Rows
            U8(&HD1)
            For c = 0 To rs.Types.Length - 1 : rs.Types(c).WriteValue(Me, row(c)) : Next
        Next
    End Sub

    Public Function ToArray() As Byte()
        Return Buf.ToArray()
    End Function
End Class
