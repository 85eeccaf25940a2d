' Part of the SQL Server stand-in: the TDS value formats for parameters (read) and result
' columns (written), and their mapping to what SQLite stores.
Imports System.Globalization

Friend Module TdsValues

    Private ReadOnly Epoch1900 As New DateTime(1900, 1, 1)

    ''' <summary>Reads one TYPE_INFO and its value from an RPC parameter, moving <paramref name="pos"/> past both.</summary>
    Public Function Read(b As Byte(), ByRef pos As Integer) As Object
        Dim type = b(pos) : pos += 1
        Select Case type
            Case &H1F : Return DBNull.Value
            Case &H30 : pos += 1 : Return CLng(b(pos - 1))
            Case &H32 : pos += 1 : Return b(pos - 1) <> 0
            Case &H34 : pos += 2 : Return CLng(BitConverter.ToInt16(b, pos - 2))
            Case &H38 : pos += 4 : Return CLng(BitConverter.ToInt32(b, pos - 4))
            Case &H7F : pos += 8 : Return BitConverter.ToInt64(b, pos - 8)
            Case &H3B : pos += 4 : Return CDbl(BitConverter.ToSingle(b, pos - 4))
            Case &H3E : pos += 8 : Return BitConverter.ToDouble(b, pos - 8)
            Case &H3D : pos += 8 : Return DateTime8(b, pos - 8)
            Case &H3C : pos += 8 : Return Money8(b, pos - 8)
            Case &H26, &H68, &H6D, &H6E, &H6F, &H24
                pos += 1 ' maximum length
                Dim len = b(pos) : pos += 1
                If len = 0 Then Return DBNull.Value
                pos += len
                Dim at = pos - len
                Select Case type
                    Case &H26
                        Select Case len
                            Case 1 : Return CLng(b(at))
                            Case 2 : Return CLng(BitConverter.ToInt16(b, at))
                            Case 4 : Return CLng(BitConverter.ToInt32(b, at))
                            Case Else : Return BitConverter.ToInt64(b, at)
                        End Select
                    Case &H68 : Return b(at) <> 0
                    Case &H6D : Return If(len = 4, CDbl(BitConverter.ToSingle(b, at)), BitConverter.ToDouble(b, at))
                    Case &H6E : Return If(len = 4, BitConverter.ToInt32(b, at) / 10000D, Money8(b, at))
                    Case &H6F
                        If len = 4 Then Return Epoch1900.AddDays(BitConverter.ToUInt16(b, at)).AddMinutes(BitConverter.ToUInt16(b, at + 2))
                        Return DateTime8(b, at)
                    Case Else
                        Dim g(15) As Byte
                        Array.Copy(b, at, g, 0, 16)
                        Return New Guid(g)
                End Select
            Case &H6A, &H6C
                pos += 1
                Dim scale = b(pos + 1) : pos += 2
                Dim len = b(pos) : pos += 1
                If len = 0 Then Return DBNull.Value
                Dim positive = b(pos) = 1
                Dim mag(15) As Byte
                Array.Copy(b, pos + 1, mag, 0, Math.Min(16, len - 1))
                pos += len
                Dim value As New Decimal(BitConverter.ToInt32(mag, 0), BitConverter.ToInt32(mag, 4), BitConverter.ToInt32(mag, 8), Not positive, scale)
                Return value
            Case &H28
                Dim len = b(pos) : pos += 1
                If len = 0 Then Return DBNull.Value
                pos += 3
                Return New DateTime(1, 1, 1).AddDays(b(pos - 3) Or (CInt(b(pos - 2)) << 8) Or (CInt(b(pos - 1)) << 16))
            Case &H2A
                Dim scale = b(pos) : pos += 1
                Dim len = b(pos) : pos += 1
                If len = 0 Then Return DBNull.Value
                Dim timeLen = len - 3
                Dim time As Long = 0
                For i = timeLen - 1 To 0 Step -1
                    time = (time << 8) Or b(pos + i)
                Next
                Dim days = b(pos + timeLen) Or (CInt(b(pos + timeLen + 1)) << 8) Or (CInt(b(pos + timeLen + 2)) << 16)
                pos += len
                Return New DateTime(1, 1, 1).AddDays(days).AddTicks(time * CLng(Math.Pow(10, 7 - scale)))
            Case &HE7, &HEF, &HA7, &HAF, &HA5, &HAD
                Dim maxLen = BitConverter.ToUInt16(b, pos) : pos += 2
                Dim isText = type <> &HA5 AndAlso type <> &HAD
                If isText Then pos += 5 ' collation
                Dim data As Byte()
                If maxLen = &HFFFF Then
                    data = ReadPlp(b, pos)
                Else
                    Dim len = BitConverter.ToUInt16(b, pos) : pos += 2
                    If len = &HFFFF Then data = Nothing Else data = b.Skip(pos).Take(len).ToArray() : pos += len
                End If
                If data Is Nothing Then Return DBNull.Value
                If Not isText Then Return data
                ' Varchar text is always decoded with code page 1252, and the collation that came
                ' with it is skipped. SQL Server uses the code page of that collation.
                Return If(type = &HE7 OrElse type = &HEF, Encoding.Unicode.GetString(data), Encoding.GetEncoding(1252).GetString(data))
            Case &H63, &H23, &H22
                ' ntext, text, image: the client sends a long statement text as ntext.
                pos += 4 ' maximum length
                If type <> &H22 Then pos += 5 ' collation
                Dim len = BitConverter.ToInt32(b, pos) : pos += 4
                If len = -1 Then Return DBNull.Value
                pos += len
                If type = &H22 Then Return b.Skip(pos - len).Take(len).ToArray()
                ' The same fixed code page applies to text parameters. Ntext is read as UTF-16,
                ' and image is returned as raw bytes.
                Return If(type = &H63, Encoding.Unicode, Encoding.GetEncoding(1252)).GetString(b, pos - len, len)
        End Select
        ' Type codes not handled above throw, including time and datetimeoffset parameters, which
        ' SQL Server accepts.
        Throw New NotSupportedException("Parameter type 0x" & type.ToString("X2") & " is not supported by this stand-in.")
    End Function

    Private Function ReadPlp(b As Byte(), ByRef pos As Integer) As Byte()
        Dim total = BitConverter.ToUInt64(b, pos) : pos += 8
        If total = UInt64.MaxValue Then Return Nothing
        Using ms As New MemoryStream()
            Do
                Dim chunk = BitConverter.ToInt32(b, pos) : pos += 4
                If chunk = 0 Then Exit Do
                ms.Write(b, pos, chunk)
                pos += chunk
            Loop
            Return ms.ToArray()
        End Using
    End Function

    Private Function DateTime8(b As Byte(), at As Integer) As DateTime
        Return Epoch1900.AddDays(BitConverter.ToInt32(b, at)).AddMilliseconds(BitConverter.ToUInt32(b, at + 4) * 10.0 / 3.0)
    End Function

    Private Function Money8(b As Byte(), at As Integer) As Decimal
        Dim hi = CLng(BitConverter.ToInt32(b, at)), lo = CLng(BitConverter.ToUInt32(b, at + 4))
        Return ((hi << 32) Or lo) / 10000D
    End Function

    ''' <summary>A parameter value as SQLite keeps it: dates and GUIDs as text, decimals as REAL.</summary>
    Public Function ToSqlite(value As Object) As Object
        Select Case True
            Case value Is Nothing OrElse TypeOf value Is DBNull : Return DBNull.Value
            ' Dates are stored as text to the millisecond, so any finer datetime2 fraction in a
            ' parameter is lost. SQL Server keeps up to 100 ns.
            Case TypeOf value Is DateTime : Return CDate(value).ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture)
            Case TypeOf value Is Guid : Return value.ToString().ToUpperInvariant()
            Case TypeOf value Is Boolean : Return If(CBool(value), 1L, 0L)
            ' Decimal and money parameters become REAL. Values beyond a double's precision are
            ' rounded, unlike SQL Server's exact decimal arithmetic.
            Case TypeOf value Is Decimal : Return CDbl(value)
            Case Else : Return value
        End Select
    End Function

    Public Function EncodeDateTime(d As DateTime) As Byte()
        Dim days = CInt((d.Date - Epoch1900).TotalDays)
        Dim ticks = CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3))
        Return BitConverter.GetBytes(days).Concat(BitConverter.GetBytes(ticks)).ToArray()
    End Function

End Module

''' <summary>A result column: its SQL Server type, chosen from the declared SQLite type or the values.</summary>
Friend Class TdsColumn

    Private Enum Kind
        Int
        BigInt
        SmallInt
        TinyInt
        Bit
        Float
        Real
        [Decimal]
        Money
        NVarChar
        DateTime
        Guid
        VarBinary
    End Enum

    Private _name As String
    Private _kind As Kind
    Private _scale As Byte = 4

    Private _identity As Boolean

    Private _writable As Boolean

    Public Shared Function [For](name As String, declared As String, values As IEnumerable(Of Object), identity As Boolean, isTableColumn As Boolean) As TdsColumn
        Dim c As New TdsColumn With {._name = name, ._identity = identity, ._writable = isTableColumn AndAlso Not identity}
        Dim t = If(declared, "").ToUpperInvariant()
        If t.Contains("(") Then
            Dim args = t.Substring(t.IndexOf("("c) + 1).TrimEnd(")"c).Split(","c)
            If args.Length = 2 Then Byte.TryParse(args(1).Trim(), c._scale)
            t = t.Substring(0, t.IndexOf("("c)).Trim()
        End If
        Select Case t
            Case "INT", "INTEGER" : c._kind = Kind.Int
            Case "BIGINT" : c._kind = Kind.BigInt
            Case "SMALLINT" : c._kind = Kind.SmallInt
            Case "TINYINT" : c._kind = Kind.TinyInt
            Case "BIT" : c._kind = Kind.Bit
            Case "FLOAT", "DOUBLE" : c._kind = Kind.Float
            Case "REAL" : c._kind = Kind.Real
            Case "DECIMAL", "NUMERIC" : c._kind = Kind.Decimal
            Case "MONEY", "SMALLMONEY" : c._kind = Kind.Money
            Case "DATETIME", "DATE", "SMALLDATETIME", "DATETIME2" : c._kind = Kind.DateTime
            Case "UNIQUEIDENTIFIER" : c._kind = Kind.Guid
            Case "VARBINARY", "BINARY", "IMAGE", "BLOB" : c._kind = Kind.VarBinary
            Case "" : c._kind = FromValues(values)
            ' Any declared type not listed here, such as varchar(20), char or text, comes back as
            ' nvarchar. The declared length is not kept.
            Case Else : c._kind = Kind.NVarChar
        End Select
        Return c
    End Function

    ''' <summary>For expressions without a declared type: the widest kind among the values.</summary>
    Private Shared Function FromValues(values As IEnumerable(Of Object)) As Kind
        Dim present = values.Where(Function(v) v IsNot Nothing AndAlso Not TypeOf v Is DBNull).ToList()
        If present.Count = 0 Then Return Kind.NVarChar
        ' An expression column has no declared type. Its type comes from the values actually
        ' returned, so the same query can report int for one result and bigint or nvarchar for
        ' another, whereas SQL Server derives the type from the expression itself.
        If present.Any(Function(v) TypeOf v Is String) Then Return Kind.NVarChar
        If present.Any(Function(v) TypeOf v Is Byte()) Then Return Kind.VarBinary
        If present.Any(Function(v) TypeOf v Is Double) Then Return Kind.Float
        If present.All(Function(v) CLng(v) >= Integer.MinValue AndAlso CLng(v) <= Integer.MaxValue) Then Return Kind.Int
        Return Kind.BigInt
    End Function

    Public Function Metadata() As Byte()
        ' User type, then flags: nullable, plus identity for an identity column, and updatability
        ' "unknown" (bit 3) for the other table columns so they are not read-only; expressions stay read-only.
        Dim b As New List(Of Byte) From {0, 0, 0, 0, CByte(If(_identity, &H11, If(_writable, &H9, 1))), 0}
        Select Case _kind
            Case Kind.Int : b.AddRange({&H26, 4})
            Case Kind.BigInt : b.AddRange({&H26, 8})
            Case Kind.SmallInt : b.AddRange({&H26, 2})
            Case Kind.TinyInt : b.AddRange({&H26, 1})
            Case Kind.Bit : b.AddRange({&H68, 1})
            Case Kind.Float : b.AddRange({&H6D, 8})
            Case Kind.Real : b.AddRange({&H6D, 4})
            Case Kind.Decimal : b.AddRange({&H6A, 17, 38, _scale})
            Case Kind.Money : b.AddRange({&H6E, 8})
            Case Kind.DateTime : b.AddRange({&H6F, 8})
            Case Kind.Guid : b.AddRange({&H24, 16})
            Case Kind.VarBinary : b.AddRange({&HA5, &HFF, &HFF})
            ' Every text column is described as nvarchar(max) with a fixed collation, whatever its
            ' declared type and length. SQL Server reports the declared type, length and
            ' collation.
            Case Else : b.AddRange({&HE7, &HFF, &HFF, &H9, &H4, &HD0, &H0, &H34})
        End Select
        b.AddRange(TdsSession.BVarChar(_name))
        Return b.ToArray()
    End Function

    Public Function Encode(value As Object) As Byte()
        Dim isNull = value Is Nothing OrElse TypeOf value Is DBNull
        Select Case _kind
            Case Kind.NVarChar, Kind.VarBinary
                If isNull Then Return BitConverter.GetBytes(UInt64.MaxValue)
                Dim data = If(_kind = Kind.VarBinary AndAlso TypeOf value Is Byte(), DirectCast(value, Byte()),
                              Encoding.Unicode.GetBytes(Convert.ToString(value, CultureInfo.InvariantCulture)))
                Dim b As New List(Of Byte)(BitConverter.GetBytes(CULng(data.Length)))
                If data.Length > 0 Then
                    b.AddRange(BitConverter.GetBytes(data.Length))
                    b.AddRange(data)
                End If
                b.AddRange(BitConverter.GetBytes(0))
                Return b.ToArray()
        End Select
        If isNull Then Return {0}
        Dim payload As Byte()
        Select Case _kind
            Case Kind.Int : payload = BitConverter.GetBytes(CInt(value))
            Case Kind.BigInt : payload = BitConverter.GetBytes(CLng(value))
            Case Kind.SmallInt : payload = BitConverter.GetBytes(CShort(value))
            Case Kind.TinyInt : payload = {CByte(value)}
            Case Kind.Bit : payload = {CByte(If(Convert.ToInt64(value) <> 0, 1, 0))}
            Case Kind.Float : payload = BitConverter.GetBytes(Convert.ToDouble(value, CultureInfo.InvariantCulture))
            Case Kind.Real : payload = BitConverter.GetBytes(Convert.ToSingle(value, CultureInfo.InvariantCulture))
            Case Kind.Money
                Dim units = CLng(Math.Round(Convert.ToDecimal(value, CultureInfo.InvariantCulture) * 10000D))
                payload = BitConverter.GetBytes(CInt(units >> 32)).Concat(BitConverter.GetBytes(CUInt(units And &HFFFFFFFFL))).ToArray()
            Case Kind.Decimal
                Dim d = Convert.ToDecimal(value, CultureInfo.InvariantCulture)
                Dim scaled = Decimal.Truncate(Decimal.Round(Math.Abs(d) * CDec(Math.Pow(10, _scale))))
                Dim bits = Decimal.GetBits(scaled)
                Dim b As New List(Of Byte) From {CByte(If(d < 0, 0, 1))}
                For i = 0 To 2
                    b.AddRange(BitConverter.GetBytes(bits(i)))
                Next
                b.AddRange({0, 0, 0, 0})
                payload = b.ToArray()
            Case Kind.DateTime
                Dim d = If(TypeOf value Is DateTime, CDate(value), DateTime.Parse(Convert.ToString(value, CultureInfo.InvariantCulture), CultureInfo.InvariantCulture))
                payload = TdsValues.EncodeDateTime(d)
            Case Else
                payload = If(TypeOf value Is Byte(), DirectCast(value, Byte()), Guid.Parse(Convert.ToString(value)).ToByteArray())
        End Select
        Return New Byte() {CByte(payload.Length)}.Concat(payload).ToArray()
    End Function

End Class
