' Stand-in for SQL Server (part of stubs/SqlServer): writes TDS 7.4 tokens and reads RPC parameter values.
Imports System.IO
Imports System.Text

''' <summary>A column of a result set, with the SQL Server type it is sent as.</summary>
Public Class Col
    Public Name As String = ""
    Public Type As String = "nvarchar"   ' int bigint smallint tinyint bit float real money smallmoney decimal datetime uniqueidentifier nvarchar varchar ntext text image varbinary
    Public Length As Integer = 4000      ' characters or bytes; -1 = max
    Public Prec As Byte = 18, Scale As Byte = 0
    Public Nullable As Boolean = True, Identity As Boolean, IsKey As Boolean, IsExpr As Boolean
    Public BaseTable As String, BaseColumn As String
End Class

''' <summary>Builds a tabular-result message (packet type 4) token by token.</summary>
Public Class TdsWriter
    Public Const DONE_MORE = 1, DONE_ERROR = 2, DONE_COUNT = &H10, DONE_ATTN = &H20
    Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Public Shared ReadOnly Ansi As Encoding = GetAnsi()
    Public ReadOnly Ms As New MemoryStream
    Public ReadOnly W As New BinaryWriter(Ms, Encoding.Unicode)

    Shared Function GetAnsi() As Encoding
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Return Encoding.GetEncoding(1252)
    End Function

    Sub BVar(s As String)
        W.Write(CByte(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    Sub USVar(s As String)
        W.Write(CUShort(s.Length)) : W.Write(Encoding.Unicode.GetBytes(s))
    End Sub
    ''' <summary>Writes a token whose body starts with a USHORT length.</summary>
    Sub Sized(token As Byte, body As Action(Of TdsWriter))
        Dim t As New TdsWriter : body(t)
        W.Write(token) : W.Write(CUShort(t.Ms.Length)) : W.Write(t.Ms.ToArray())
    End Sub

    Sub Done(status As Integer, curCmd As Integer, count As Long, Optional token As Byte = &HFD)
        W.Write(token) : W.Write(CUShort(status)) : W.Write(CUShort(curCmd)) : W.Write(count)
    End Sub
    Sub EnvChange(type As Byte, newV As String, oldV As String)
        Sized(&HE3, Sub(t)
                        t.W.Write(type) : t.BVar(newV) : t.BVar(oldV)
                    End Sub)
    End Sub
    Sub EnvChangeBytes(type As Byte, newV As Byte(), oldV As Byte())
        Sized(&HE3, Sub(t)
                        t.W.Write(type) : t.W.Write(CByte(newV.Length)) : t.W.Write(newV)
                        t.W.Write(CByte(oldV.Length)) : t.W.Write(oldV)
                    End Sub)
    End Sub
    Sub Message(number As Integer, cls As Byte, msg As String, Optional proc As String = "")
        Sized(If(cls > 10, &HAA, &HAB), Sub(t)
                                            t.W.Write(number) : t.W.Write(CByte(1)) : t.W.Write(cls)
                                            t.USVar(If(msg.Length > 4000, msg.Substring(0, 4000), msg)) : t.BVar("SqlServerStandIn") : t.BVar(proc) : t.W.Write(1)
                                        End Sub)
    End Sub
    Sub LoginAck()
        Sized(&HAD, Sub(t)
                        t.W.Write(CByte(1)) : t.W.Write(New Byte() {&H74, 0, 0, 4}) : t.BVar("Microsoft SQL Server")
                        t.W.Write(New Byte() {15, 0, &H7, &HD0})
                    End Sub)
    End Sub
    Sub ReturnStatus(v As Integer)
        W.Write(CByte(&H79)) : W.Write(v)
    End Sub

    Shared Function Fixed(c As Col) As Byte
        If c.Nullable Then Return 0
        Select Case c.Type
            Case "int" : Return &H38
            Case "bigint" : Return &H7F
            Case "smallint" : Return &H34
            Case "tinyint" : Return &H30
            Case "bit" : Return &H32
            Case "float" : Return &H3E
            Case "real" : Return &H3B
            Case "money" : Return &H3C
            Case "smallmoney" : Return &H7A
            Case "datetime" : Return &H3D
        End Select
        Return 0
    End Function
    Shared Function FixedLen(c As Col) As Integer
        Select Case c.Type
            Case "bigint", "float", "money", "datetime" : Return 8
            Case "smallint" : Return 2
            Case "tinyint", "bit" : Return 1
        End Select
        Return 4
    End Function

    Sub ColMetadata(cols As List(Of Col))
        W.Write(CByte(&H81)) : W.Write(CUShort(cols.Count))
        For Each c In cols
            W.Write(0)
            W.Write(CUShort(If(c.Nullable, 1, 0) Or If(c.IsExpr, 0, 8) Or If(c.Identity, &H10, 0)))
            Dim f = Fixed(c)
            If f <> 0 Then
                W.Write(f)
            Else
                Select Case c.Type
                    Case "int", "bigint", "smallint", "tinyint" : W.Write(CByte(&H26)) : W.Write(CByte(FixedLen(c)))
                    Case "bit" : W.Write(CByte(&H68)) : W.Write(CByte(1))
                    Case "float", "real" : W.Write(CByte(&H6D)) : W.Write(CByte(FixedLen(c)))
                    Case "money", "smallmoney" : W.Write(CByte(&H6E)) : W.Write(CByte(FixedLen(c)))
                    Case "datetime" : W.Write(CByte(&H6F)) : W.Write(CByte(8))
                    Case "uniqueidentifier" : W.Write(CByte(&H24)) : W.Write(CByte(16))
                    Case "decimal" : W.Write(CByte(&H6A)) : W.Write(CByte(17)) : W.Write(c.Prec) : W.Write(c.Scale)
                    Case "ntext", "text", "image"
                        W.Write(CByte(If(c.Type = "ntext", &H63, If(c.Type = "text", &H23, &H22)))) : W.Write(&H7FFFFFFF)
                        If c.Type <> "image" Then W.Write(Collation)
                        W.Write(CByte(1)) : USVar(If(c.BaseTable, ""))
                    Case "varbinary"
                        W.Write(CByte(&HA5)) : W.Write(CUShort(If(c.Length < 0 OrElse c.Length > 8000, &HFFFF, c.Length)))
                    Case "varchar"
                        W.Write(CByte(&HA7)) : W.Write(CUShort(If(c.Length < 0 OrElse c.Length > 8000, &HFFFF, c.Length))) : W.Write(Collation)
                    Case Else
                        W.Write(CByte(&HE7)) : W.Write(CUShort(If(c.Length < 0 OrElse c.Length > 4000, &HFFFF, c.Length * 2))) : W.Write(Collation)
                End Select
            End If
            BVar(c.Name)
        Next
    End Sub

    Sub Row(cols As List(Of Col), values As Object())
        W.Write(CByte(&HD1))
        For i = 0 To cols.Count - 1
            Value(cols(i), values(i))
        Next
    End Sub

    Sub Value(c As Col, v As Object)
        Dim isNull = v Is Nothing OrElse TypeOf v Is DBNull
        Dim fixedType = Fixed(c) <> 0
        Select Case c.Type
            Case "int", "bigint", "smallint", "tinyint", "bit", "float", "real", "money", "smallmoney", "datetime"
                If isNull Then W.Write(CByte(0)) : Return
                If Not fixedType Then W.Write(CByte(FixedLen(c)))
                Select Case c.Type
                    Case "int" : W.Write(CInt(v))
                    Case "bigint" : W.Write(CLng(v))
                    Case "smallint" : W.Write(CShort(v))
                    Case "tinyint" : W.Write(CByte(v))
                    Case "bit" : W.Write(CByte(If(CBool(v), 1, 0)))
                    Case "float" : W.Write(CDbl(v))
                    Case "real" : W.Write(CSng(v))
                    Case "money"
                        Dim m = CLng(Math.Round(CDec(v) * 10000D)) : W.Write(CInt(m >> 32)) : W.Write(CUInt(m And &HFFFFFFFFL))
                    Case "smallmoney" : W.Write(CInt(Math.Round(CDec(v) * 10000D)))
                    Case "datetime"
                        Dim d = CDate(v), days = (d.Date - New Date(1900, 1, 1)).Days
                        W.Write(days) : W.Write(CUInt(Math.Round((d - d.Date).TotalMilliseconds * 0.3)))
                End Select
            Case "uniqueidentifier"
                If isNull Then W.Write(CByte(0)) Else W.Write(CByte(16)) : W.Write(CType(v, Guid).ToByteArray())
            Case "decimal"
                If isNull Then W.Write(CByte(0)) : Return
                Dim d = Math.Round(CDec(v), c.Scale, MidpointRounding.AwayFromZero)
                Dim n = Numerics.BigInteger.Parse(Math.Abs(d).ToString("F" & c.Scale, Globalization.CultureInfo.InvariantCulture).Replace(".", ""))
                Dim b = n.ToByteArray() : ReDim Preserve b(15)
                W.Write(CByte(17)) : W.Write(CByte(If(d < 0, 0, 1))) : W.Write(b)
            Case "ntext", "text", "image"
                If isNull Then W.Write(CByte(0)) : Return
                Dim b = Bytes(c, v)
                W.Write(CByte(16)) : W.Write(New Byte(15) {}) : W.Write(New Byte(7) {}) : W.Write(b.Length) : W.Write(b)
            Case Else
                Dim big = c.Length < 0 OrElse c.Length > If(c.Type = "nvarchar", 4000, 8000)
                If isNull Then
                    If big Then W.Write(&HFFFFFFFFFFFFFFFFUL) Else W.Write(CUShort(&HFFFF))
                    Return
                End If
                Dim b = Bytes(c, v)
                If big Then
                    W.Write(CULng(b.Length))
                    If b.Length > 0 Then W.Write(b.Length) : W.Write(b)
                    W.Write(0)
                Else
                    W.Write(CUShort(b.Length)) : W.Write(b)
                End If
        End Select
    End Sub

    Shared Function Bytes(c As Col, v As Object) As Byte()
        If TypeOf v Is Byte() Then Return v
        If c.Type = "image" OrElse c.Type = "varbinary" Then Return Encoding.UTF8.GetBytes(CStr(v))
        If c.Type = "text" OrElse c.Type = "varchar" Then Return Ansi.GetBytes(CStr(v))
        Return Encoding.Unicode.GetBytes(CStr(v))
    End Function

    ''' <summary>TABNAME + COLINFO: browse-mode key information for SqlCommandBuilder.</summary>
    Sub BrowseInfo(cols As List(Of Col))
        Dim tables = cols.Where(Function(c) c.BaseTable IsNot Nothing).Select(Function(c) c.BaseTable).Distinct(StringComparer.OrdinalIgnoreCase).ToList()
        Sized(&HA4, Sub(t)
                        For Each n In tables
                            t.W.Write(CByte(1)) : t.USVar(n)
                        Next
                    End Sub)
        Sized(&HA5, Sub(t)
                        For i = 0 To cols.Count - 1
                            Dim c = cols(i), tn = If(c.BaseTable Is Nothing, 0, tables.FindIndex(Function(x) String.Equals(x, c.BaseTable, StringComparison.OrdinalIgnoreCase)) + 1)
                            Dim diff = tn > 0 AndAlso Not String.Equals(c.Name, c.BaseColumn, StringComparison.OrdinalIgnoreCase)
                            t.W.Write(CByte(i + 1)) : t.W.Write(CByte(tn))
                            t.W.Write(CByte(If(tn = 0, 4, 0) Or If(c.IsKey, 8, 0) Or If(diff, &H20, 0)))
                            If diff Then t.BVar(c.BaseColumn)
                        Next
                    End Sub)
    End Sub
End Class

''' <summary>Reads RPC parameter TYPE_INFO and values into the values SQLite stores.</summary>
Public Class TdsReader
    Public ReadOnly B As Byte()
    Public Pos As Integer
    Sub New(b As Byte(), pos As Integer)
        Me.B = b : Me.Pos = pos
    End Sub
    Function U8() As Byte
        Pos += 1 : Return B(Pos - 1)
    End Function
    Function U16() As Integer
        Pos += 2 : Return BitConverter.ToUInt16(B, Pos - 2)
    End Function
    Function I32() As Integer
        Pos += 4 : Return BitConverter.ToInt32(B, Pos - 4)
    End Function
    Function Take(n As Integer) As Byte()
        Dim r = B.Skip(Pos).Take(n).ToArray() : Pos += n : Return r
    End Function
    Function BVar() As String
        Dim n = U8() : Return Encoding.Unicode.GetString(Take(n * 2))
    End Function
    Function Plp() As Byte()
        Dim total = BitConverter.ToUInt64(B, Pos) : Pos += 8
        If total = &HFFFFFFFFFFFFFFFFUL Then Return Nothing
        Dim ms As New MemoryStream
        Do
            Dim n = I32()
            If n = 0 Then Exit Do
            ms.Write(Take(n))
        Loop
        Return ms.ToArray()
    End Function

    ''' <summary>Reads one TYPE_INFO + value; returns the value as SQLite stores it and the SQL type name.</summary>
    Function Param(ByRef typeName As String) As Object
        Dim ty = U8()
        Select Case ty
            Case &HE7, &HA7, &HEF, &HAF, &HA5, &HAD
                Dim max = U16()
                If ty <> &HA5 AndAlso ty <> &HAD Then Take(5)
                Dim raw As Byte()
                If max = &HFFFF Then
                    raw = Plp()
                Else
                    Dim n = U16() : raw = If(n = &HFFFF, Nothing, Take(n))
                End If
                typeName = If(ty = &HE7 OrElse ty = &HEF, "nvarchar", If(ty = &HA5 OrElse ty = &HAD, "varbinary", "varchar"))
                If raw Is Nothing Then Return Nothing
                If typeName = "varbinary" Then Return raw
                Return If(typeName = "nvarchar", Encoding.Unicode.GetString(raw), TdsWriter.Ansi.GetString(raw))
            Case &H22, &H23, &H63
                I32()
                If ty <> &H22 Then Take(5)
                Dim n = I32()
                typeName = If(ty = &H22, "image", If(ty = &H23, "text", "ntext"))
                If n = -1 Then Return Nothing
                Dim raw = Take(n)
                Return If(ty = &H22, raw, If(ty = &H63, Encoding.Unicode.GetString(raw), CObj(TdsWriter.Ansi.GetString(raw))))
            Case &H6A, &H6C
                U8() : Dim prec = U8(), scale = U8(), n = U8()
                typeName = "decimal(" & prec & "," & scale & ")"
                If n = 0 Then Return Nothing
                Dim sign = U8(), mag As New Numerics.BigInteger(Take(n - 1).Concat({CByte(0)}).ToArray())
                Dim d = CDec(mag.ToString()) / CDec(Math.Pow(10, scale))
                Return CDbl(If(sign = 0, -d, d))
            Case &H62
                I32() : Dim total = I32()
                typeName = "sql_variant"
                If total = 0 Then Return Nothing
                Dim bt = U8(), pl = U8(), props = Take(pl), data = Take(total - 2 - pl)
                Select Case bt
                    Case &HE7, &HEF : Return Encoding.Unicode.GetString(data)
                    Case &HA7, &HAF : Return TdsWriter.Ansi.GetString(data)
                    Case &HA5, &HAD : Return data
                    Case &H24 : Return New Guid(data).ToString().ToUpperInvariant()
                    Case &H6A, &H6C
                        Return New TdsReader(New Byte() {bt, 17, props(0), props(1), CByte(data.Length)}.Concat(data).ToArray(), 0).Param(typeName)
                    Case Else
                        Return New TdsReader(New Byte() {bt}.Concat(data).ToArray(), 0).Param(typeName)
                End Select
            Case &H28, &H29, &H2A, &H2B
                Dim scale = If(ty = &H28, 0, U8()), n = U8()
                typeName = "datetime"
                If n = 0 Then Return Nothing
                Dim raw = Take(n), ticks As Long = 0, tlen = If(ty = &H28, 0, If(scale <= 2, 3, If(scale <= 4, 4, 5)))
                For i = tlen - 1 To 0 Step -1 : ticks = ticks * 256 + raw(i) : Next
                ticks *= CLng(Math.Pow(10, 7 - scale))
                Dim days = If(ty = &H29, 0, raw(tlen) + raw(tlen + 1) * 256 + raw(tlen + 2) * 65536)
                Return Engine.Iso(New Date(1, 1, 1).AddDays(days).AddTicks(ticks))
            Case Else
                Dim n As Integer
                Select Case ty
                    Case &H30, &H32 : n = 1
                    Case &H34 : n = 2
                    Case &H38, &H3A, &H3B, &H7A : n = 4
                    Case &H3C, &H3D, &H3E, &H7F : n = 8
                    Case &H26, &H68, &H6D, &H6E, &H6F, &H24 : U8() : n = U8()
                    Case Else : Throw New SqlError(8009, "Parameter type 0x" & ty.ToString("X2") & " is not supported by the SQL Server stand-in.")
                End Select
                Dim raw = Take(n)
                Select Case ty
                    Case &H26, &H30, &H34, &H38, &H7F
                        typeName = If(n = 8, "bigint", "int")
                        If n = 0 Then Return Nothing
                        Return If(n = 1, raw(0), If(n = 2, BitConverter.ToInt16(raw), If(n = 4, BitConverter.ToInt32(raw), BitConverter.ToInt64(raw))))
                    Case &H68, &H32
                        typeName = "bit" : If n = 0 Then Return Nothing
                        Return CLng(raw(0))
                    Case &H6D, &H3B, &H3E
                        typeName = "float" : If n = 0 Then Return Nothing
                        Return If(n = 4, CDbl(BitConverter.ToSingle(raw)), BitConverter.ToDouble(raw))
                    Case &H6E, &H3C, &H7A
                        typeName = "money" : If n = 0 Then Return Nothing
                        Dim v = If(n = 4, BitConverter.ToInt32(raw), (CLng(BitConverter.ToInt32(raw, 0)) << 32) Or BitConverter.ToUInt32(raw, 4))
                        Return CDbl(v / 10000D)
                    Case &H6F, &H3A, &H3D
                        typeName = "datetime" : If n = 0 Then Return Nothing
                        Dim d As Date
                        If n = 4 Then
                            d = New Date(1900, 1, 1).AddDays(BitConverter.ToUInt16(raw)).AddMinutes(BitConverter.ToUInt16(raw, 2))
                        Else
                            d = New Date(1900, 1, 1).AddDays(BitConverter.ToInt32(raw)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(raw, 4) / 0.3))
                        End If
                        Return Engine.Iso(d)
                    Case Else
                        typeName = "uniqueidentifier" : If n = 0 Then Return Nothing
                        Return New Guid(raw).ToString().ToUpperInvariant()
                End Select
        End Select
    End Function
End Class

''' <summary>An error reported to the client as an ERROR token.</summary>
Public Class SqlError : Inherits Exception
    Public ReadOnly Number As Integer
    Sub New(number As Integer, msg As String)
        MyBase.New(msg) : Me.Number = number
    End Sub
End Class
