' Stand-in for SQL Server (not the real server): TDS TYPE_INFO and the encoding of values.
Imports System.Globalization
Imports System.IO
Imports System.Numerics
Imports System.Text

''' <summary>TYPE_INFO of a column, RPC parameter or return value.</summary>
Friend Structure TdsTipo
	Public Id As Byte
	Public Lunghezza As Integer
	Public Precisione As Byte
	Public Scala As Byte
	Public Collazione As Byte()
	Public UserType As Integer
End Structure

Friend Module TdsTipi

#Region "Costanti"
	''' <summary>LCID 0x0409, case-insensitive flags, sort id 52.</summary>
	Public ReadOnly Collazione As Byte() = {&H9, &H4, &HD0, &H0, &H34}
	Private ReadOnly Base1900 As New DateTime(1900, 1, 1)
	Private ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
	Private Const INTN As Byte = &H26, BITN As Byte = &H68, FLTN As Byte = &H6D, DATETIMN As Byte = &H6F
	Private Const DECIMALN As Byte = &H6A, NUMERICN As Byte = &H6C, DATEN As Byte = &H28
	Private Const BIGVARBIN As Byte = &HA5, BIGBINARY As Byte = &HAD, BIGVARCHR As Byte = &HA7, BIGCHAR As Byte = &HAF
	Private Const NVARCHAR As Byte = &HE7, NCHAR As Byte = &HEF
#End Region

#Region "TYPE_INFO"
	Private Function IsVar(Id As Byte) As Boolean
		Select Case Id
			Case BIGVARBIN, BIGBINARY, BIGVARCHR, BIGCHAR, NVARCHAR, NCHAR : Return True
		End Select
		Return False
	End Function

	''' <summary>The TYPE_INFO of a result column; strings and binaries too long for 4000/8000 go as max (PLP).</summary>
	Public Function DaColonna(Colonna As EngineColumn, Righe As List(Of Object()), Indice As Integer) As TdsTipo
		Dim t As New TdsTipo With {.Id = INTN, .Lunghezza = 8}
		Select Case Colonna.Type
			Case SqlColType.Int : t.Lunghezza = 4
			Case SqlColType.SmallInt : t.Lunghezza = 2
			Case SqlColType.TinyInt : t.Lunghezza = 1
			Case SqlColType.Bit : t.Id = BITN : t.Lunghezza = 1
			Case SqlColType.Float : t.Id = FLTN
			Case SqlColType.DateTime : t.Id = DATETIMN
			Case SqlColType.SmallDateTime : t.Id = DATETIMN : t.Lunghezza = 4
			Case SqlColType.Date : t.Id = DATEN
			Case SqlColType.RowVersion : t.Id = BIGBINARY : t.UserType = 80
			Case SqlColType.Decimal
				t.Id = DECIMALN : t.Precisione = If(Colonna.Precision = 0, 18, Colonna.Precision) : t.Scala = Colonna.Scale
				t.Lunghezza = If(t.Precisione <= 9, 5, If(t.Precisione <= 19, 9, If(t.Precisione <= 28, 13, 17)))
			Case SqlColType.NVarChar
				' Every NVARCHAR column is reported with the single fixed collation, whereas SQL
				' Server sends the collation of the column itself.
				t.Id = NVARCHAR : t.Collazione = Collazione
				t.Lunghezza = If(Righe.Any(Function(r) Convert.ToString(r(Indice), Inv).Length > 4000), &HFFFF, 8000)
			Case SqlColType.VarBinary
				t.Id = BIGVARBIN
				t.Lunghezza = If(Righe.Any(Function(r) TypeOf r(Indice) Is Byte() AndAlso CType(r(Indice), Byte()).Length > 8000), &HFFFF, 8000)
		End Select
		Return t
	End Function

	Public Function LeggiTipo(r As BinaryReader) As TdsTipo
		Dim t As New TdsTipo With {.Id = r.ReadByte()}
		Select Case t.Id
			Case DATEN
			Case DECIMALN, NUMERICN : t.Lunghezza = r.ReadByte() : t.Precisione = r.ReadByte() : t.Scala = r.ReadByte()
			Case BIGVARBIN, BIGBINARY : t.Lunghezza = r.ReadUInt16()
			Case BIGVARCHR, BIGCHAR, NVARCHAR, NCHAR : t.Lunghezza = r.ReadUInt16() : t.Collazione = r.ReadBytes(5)
			Case INTN, BITN, DATETIMN : t.Lunghezza = r.ReadByte()
			' This stub reads only the TYPE_INFO ids listed above and throws for any other, FLTN
			' included, so a float RPC parameter fails here, whereas SQL Server accepts float and
			' many other parameter types.
			Case Else : Throw New NotSupportedException("TDS type 0x" & t.Id.ToString("X2") & " is not supported by the SQL Server stand-in")
		End Select
		Return t
	End Function

	Public Sub ScriviTipo(w As BinaryWriter, t As TdsTipo)
		w.Write(t.Id)
		Select Case t.Id
			Case DATEN
			Case DECIMALN, NUMERICN : w.Write(CByte(t.Lunghezza)) : w.Write(t.Precisione) : w.Write(t.Scala)
			Case BIGVARBIN, BIGBINARY : w.Write(CUShort(t.Lunghezza))
			Case BIGVARCHR, BIGCHAR, NVARCHAR, NCHAR : w.Write(CUShort(t.Lunghezza)) : w.Write(If(t.Collazione, Collazione))
			Case Else : w.Write(CByte(t.Lunghezza))
		End Select
	End Sub
#End Region

#Region "Valori"
	''' <summary>A value as the engine takes it: DBNull, Long/Integer/Short/Byte, Boolean, Decimal, String, DateTime or Byte().</summary>
	Public Function LeggiValore(r As BinaryReader, t As TdsTipo) As Object
		If IsVar(t.Id) Then
			Dim b As Byte()
			If t.Lunghezza = &HFFFF Then
				b = LeggiPlp(r)
			Else
				Dim n = r.ReadUInt16()
				b = If(n = &HFFFF, Nothing, r.ReadBytes(n))
			End If
			If b Is Nothing Then Return DBNull.Value
			Select Case t.Id
				Case NVARCHAR, NCHAR : Return Encoding.Unicode.GetString(b)
				' VARCHAR and CHAR bytes are decoded as Latin-1 whatever collation came with the
				' type, whereas SQL Server uses the code page of that collation, which differs
				' from Latin-1 in some byte values.
				Case BIGVARCHR, BIGCHAR : Return Encoding.Latin1.GetString(b)
			End Select
			Return b
		End If
		Dim l As Integer = r.ReadByte()
		If l = 0 Then Return DBNull.Value
		Select Case t.Id
			Case INTN
				Select Case l
					Case 1 : Return r.ReadByte()
					Case 2 : Return r.ReadInt16()
					Case 4 : Return r.ReadInt32()
				End Select
				Return r.ReadInt64()
			Case BITN : Return r.ReadByte() <> 0
			Case DATETIMN
				If l = 4 Then Return Base1900.AddDays(r.ReadUInt16()).AddMinutes(r.ReadUInt16())
				Dim giorni = r.ReadInt32()
				Return Base1900.AddDays(giorni).AddMilliseconds(Math.Round(r.ReadUInt32() * 10 / 3.0))
			Case DECIMALN, NUMERICN
				Dim positivo = r.ReadByte() <> 0
				Dim m(15) As Byte
				Array.Copy(r.ReadBytes(l - 1), m, l - 1)
				Return New Decimal(BitConverter.ToInt32(m, 0), BitConverter.ToInt32(m, 4), BitConverter.ToInt32(m, 8), Not positivo, t.Scala)
			Case DATEN : Return LeggiData(r)
		End Select
		Throw New NotSupportedException("TDS type 0x" & t.Id.ToString("X2"))
	End Function

	''' <summary>Writes a value in the type t, converting what the engine gives (Long, Double, String, ...).</summary>
	Public Sub ScriviValore(w As BinaryWriter, t As TdsTipo, v As Object)
		Dim nullo = v Is Nothing OrElse IsDBNull(v)
		If IsVar(t.Id) Then
			Dim b As Byte() = Nothing
			If Not nullo Then
				Select Case t.Id
					Case NVARCHAR, NCHAR : b = Encoding.Unicode.GetBytes(Convert.ToString(v, Inv))
					Case BIGVARCHR, BIGCHAR : b = Encoding.Latin1.GetBytes(Convert.ToString(v, Inv))
					Case Else : b = InByte(v)
				End Select
			End If
			If t.Lunghezza = &HFFFF Then
				If b Is Nothing Then
					w.Write(ULong.MaxValue)
					Return
				End If
				w.Write(CULng(b.Length))
				If b.Length > 0 Then
					w.Write(b.Length)
					w.Write(b)
				End If
				w.Write(0I)
			ElseIf b Is Nothing Then
				w.Write(UShort.MaxValue)
			Else
				w.Write(CUShort(b.Length))
				w.Write(b)
			End If
			Return
		End If
		If nullo Then
			w.Write(CByte(0))
			Return
		End If
		Select Case t.Id
			Case INTN
				w.Write(CByte(t.Lunghezza))
				Select Case t.Lunghezza
					Case 1 : w.Write(Convert.ToByte(v, Inv))
					Case 2 : w.Write(Convert.ToInt16(v, Inv))
					Case 4 : w.Write(Convert.ToInt32(v, Inv))
					Case Else : w.Write(Convert.ToInt64(v, Inv))
				End Select
			Case BITN
				w.Write(CByte(1))
				w.Write(CByte(If(InBool(v), 1, 0)))
			Case FLTN
				w.Write(CByte(8))
				w.Write(Convert.ToDouble(v, Inv))
			Case DATETIMN
				Dim d = InData(v)
				Dim giorni = (d.Date - Base1900).Days
				If t.Lunghezza = 4 Then
					Dim minuti = CInt(Math.Round(d.TimeOfDay.TotalMinutes))
					w.Write(CByte(4))
					w.Write(CUShort(giorni + minuti \ 1440))
					w.Write(CUShort(minuti Mod 1440))
				Else
					Dim tick = CLng(Math.Round(d.TimeOfDay.Ticks * 3 / 100000.0))
					w.Write(CByte(8))
					w.Write(CInt(giorni + tick \ 25920000))
					w.Write(CUInt(tick Mod 25920000))
				End If
			Case DECIMALN, NUMERICN
				Dim d = Math.Round(InDecimale(v), t.Scala, MidpointRounding.AwayFromZero)
				Dim bits = Decimal.GetBits(d)
				Dim mb(12) As Byte
				For k = 0 To 2
					BitConverter.GetBytes(bits(k)).CopyTo(mb, k * 4)
				Next
				Dim m = New BigInteger(mb) * BigInteger.Pow(10, t.Scala - ((bits(3) >> 16) And &HFF))
				Dim b = m.ToByteArray()
				ReDim Preserve b(t.Lunghezza - 2)
				w.Write(CByte(t.Lunghezza))
				w.Write(CByte(If(d < 0, 0, 1)))
				w.Write(b)
			Case DATEN
				w.Write(CByte(3))
				ScriviData(w, InData(v))
			Case Else
				Throw New NotSupportedException("TDS type 0x" & t.Id.ToString("X2"))
		End Select
	End Sub
#End Region

#Region "Conversioni"
	Private Function LeggiPlp(r As BinaryReader) As Byte()
		If r.ReadUInt64() = ULong.MaxValue Then Return Nothing
		Using ms As New MemoryStream
			Do
				Dim n = r.ReadInt32()
				If n = 0 Then Exit Do
				ms.Write(r.ReadBytes(n), 0, n)
			Loop
			Return ms.ToArray()
		End Using
	End Function

	Private Function LeggiData(r As BinaryReader) As DateTime
		Dim b = r.ReadBytes(3)
		Return New DateTime((CInt(b(0)) Or CInt(b(1)) << 8 Or CInt(b(2)) << 16) * TimeSpan.TicksPerDay)
	End Function

	Private Sub ScriviData(w As BinaryWriter, d As DateTime)
		w.Write(BitConverter.GetBytes(CInt(d.Date.Ticks \ TimeSpan.TicksPerDay)), 0, 3)
	End Sub

	Private Function InData(v As Object) As DateTime
		If TypeOf v Is String Then Return DateTime.Parse(CStr(v), Inv)
		Return Convert.ToDateTime(v, Inv)
	End Function

	Private Function InBool(v As Object) As Boolean
		If TypeOf v Is String Then Return CStr(v).Trim() = "1" OrElse CStr(v).Trim().Equals("true", StringComparison.OrdinalIgnoreCase)
		Return Convert.ToBoolean(v, Inv)
	End Function

	Private Function InDecimale(v As Object) As Decimal
		If TypeOf v Is String Then Return Decimal.Parse(CStr(v), NumberStyles.Float, Inv)
		Return Convert.ToDecimal(v, Inv)
	End Function

	''' <summary>Byte() as is; a number (a rowversion) as 8 bytes, most significant first.</summary>
	Private Function InByte(v As Object) As Byte()
		If TypeOf v Is Byte() Then Return CType(v, Byte())
		Dim b = BitConverter.GetBytes(Convert.ToInt64(v, Inv))
		Array.Reverse(b)
		Return b
	End Function
#End Region

End Module
