' Stand-in for SQL Server (not the real server): T-SQL engine over SQLite. Engine, session,
' types and value conversions.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

#Region "Types and metadata"

''' <summary>A SQL Server type as the engine tracks it.</summary>
Friend Class TType
	Public Kind As SqlColType
	Public Prec As Byte = 18
	Public Scale As Byte
	Public Len As Integer = -1

	Public Sub New(Kind As SqlColType, Optional Prec As Integer = 18, Optional Scale As Integer = 0)
		Me.Kind = Kind
		' Out-of-range precision or scale is clamped here, so decimal(50,2) becomes decimal(38,2),
		' whereas SQL Server rejects such a declaration with an error.
		Me.Prec = CByte(Math.Min(38, Math.Max(1, Prec)))
		Me.Scale = CByte(Math.Min(Me.Prec, Math.Max(0, Scale)))
	End Sub

	Public Shared ReadOnly Text As New TType(SqlColType.NVarChar)
	Public Shared ReadOnly Int As New TType(SqlColType.Int)
	Public Shared ReadOnly Big As New TType(SqlColType.BigInt)
	Public Shared ReadOnly Flt As New TType(SqlColType.Float)
	Public Shared ReadOnly DT As New TType(SqlColType.DateTime)
	Public Shared ReadOnly Ident As New TType(SqlColType.Decimal, 38, 0)

	Public ReadOnly Property IsText As Boolean
		Get
			Return Kind = SqlColType.NVarChar
		End Get
	End Property

	Public ReadOnly Property IsDate As Boolean
		Get
			Return Kind = SqlColType.DateTime OrElse Kind = SqlColType.SmallDateTime OrElse Kind = SqlColType.Date
		End Get
	End Property

	Public ReadOnly Property IsInt As Boolean
		Get
			Return Kind = SqlColType.BigInt OrElse Kind = SqlColType.Int OrElse Kind = SqlColType.SmallInt OrElse Kind = SqlColType.TinyInt OrElse Kind = SqlColType.Bit
		End Get
	End Property

	Public ReadOnly Property IsBinary As Boolean
		Get
			Return Kind = SqlColType.VarBinary OrElse Kind = SqlColType.RowVersion
		End Get
	End Property

	''' <summary>SQL Server data type precedence (higher wins).</summary>
	Public Function Rank() As Integer
		Return Array.IndexOf({SqlColType.VarBinary, SqlColType.RowVersion, SqlColType.NVarChar, SqlColType.Bit, SqlColType.TinyInt,
							  SqlColType.SmallInt, SqlColType.Int, SqlColType.BigInt, SqlColType.Decimal, SqlColType.Float,
							  SqlColType.Date, SqlColType.SmallDateTime, SqlColType.DateTime}, Kind)
	End Function

	Public Function SqliteType() As String
		If IsInt Then Return "INTEGER"
		' Decimal columns are stored as SQLite REAL, that is as doubles, so digits beyond about 15
		' significant places are lost, unlike SQL Server's exact decimal.
		If Kind = SqlColType.Decimal OrElse Kind = SqlColType.Float Then Return "REAL"
		If IsText Then Return "TEXT COLLATE NOCASE"
		If IsDate Then Return "TEXT"
		Return "BLOB"
	End Function

	Public Shared Function FromRef(Dt As DataTypeReference) As TType
		Dim N As String = Dt.Name.BaseIdentifier.Value.ToLowerInvariant()
		Dim Ps As New List(Of Integer)
		Dim Pd = TryCast(Dt, ParameterizedDataTypeReference)
		If Pd IsNot Nothing Then
			For Each L In Pd.Parameters
				Dim V As Integer
				Ps.Add(If(Integer.TryParse(L.Value, V), V, -1))
			Next
		End If
		Select Case N
			Case "bigint" : Return New TType(SqlColType.BigInt)
			Case "int", "integer" : Return New TType(SqlColType.Int)
			Case "smallint" : Return New TType(SqlColType.SmallInt)
			Case "tinyint" : Return New TType(SqlColType.TinyInt)
			Case "bit" : Return New TType(SqlColType.Bit)
			Case "decimal", "numeric" : Return New TType(SqlColType.Decimal, If(Ps.Count > 0, Ps(0), 18), If(Ps.Count > 1, Ps(1), 0))
			Case "datetime" : Return New TType(SqlColType.DateTime)
			Case "smalldatetime" : Return New TType(SqlColType.SmallDateTime)
			Case "date" : Return New TType(SqlColType.Date)
			Case "timestamp", "rowversion" : Return New TType(SqlColType.RowVersion)
			Case "binary", "varbinary", "image" : Return New TType(SqlColType.VarBinary)
			' A char type without a length gets 30 characters here in every context, while SQL
			' Server gives 1 in column and variable declarations and 30 only in CAST and CONVERT;
			' varchar, char and nchar all become nvarchar.
			Case "nvarchar", "varchar", "nchar", "char" : Return New TType(SqlColType.NVarChar) With {.Len = If(Ps.Count > 0, Ps(0), 30)}
			Case Else : Throw New EngineException($"The type {N} is not supported by the SQL Server stand-in.", 40000)
		End Select
	End Function
End Class

Friend Class ColDef
	Public Name As String
	Public Type As TType
	Public Identity As Boolean
	Public Sub New(Name As String, Type As TType, Optional Identity As Boolean = False)
		Me.Name = Name : Me.Type = Type : Me.Identity = Identity
	End Sub
End Class

''' <summary>A table or view with its columns.</summary>
Friend Class ObjDef
	Public Name As String
	Public IsView As Boolean
	Public Cols As New List(Of ColDef)
	Public Function Col(Name As String) As ColDef
		Return Cols.Find(Function(C) C.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
	End Function
	Public ReadOnly Property IdentCol As ColDef
		Get
			Return Cols.Find(Function(C) C.Identity)
		End Get
	End Property
	Public ReadOnly Property RvCol As ColDef
		Get
			Return Cols.Find(Function(C) C.Type.Kind = SqlColType.RowVersion)
		End Get
	End Property
End Class

Friend Class ParamDef
	Public Name As String
	Public Type As TType
	Public DefaultValue As ScalarExpression
	Public IsOutput As Boolean
End Class

''' <summary>A stored procedure or scalar function, run by the interpreter.</summary>
Friend Class ModuleDef
	Public Name As String
	Public IsFunction As Boolean
	Public Params As New List(Of ParamDef)
	Public Body As StatementList
	Public Returns As TType
End Class

Friend Class VarSlot
	Public Type As TType
	Public Value As Object = DBNull.Value
End Class

''' <summary>Variables and scope values of one batch, procedure or function call.</summary>
Friend Class Frame
	Public ReadOnly S As EngineSession
	Public ReadOnly Vars As New Dictionary(Of String, VarSlot)(StringComparer.OrdinalIgnoreCase)
	Public ScopeIdentity As Object = DBNull.Value
	Public ReturnValue As Object = DBNull.Value
	Public Sub New(S As EngineSession)
		Me.S = S
	End Sub
End Class

#End Region

#Region "Values"

''' <summary>Values inside the engine are in SQLite form: Long, Double, String (dates as
''' 'yyyy-MM-dd HH:mm:ss.fff'), Byte() or DBNull.</summary>
Friend Module EngineValues
	Public ReadOnly Inv As CultureInfo = CultureInfo.InvariantCulture
	Public Const DFmt As String = "yyyy-MM-dd HH:mm:ss.fff"
	Private ReadOnly InFmts As String() = {"yyyyMMdd", "yyyyMMdd HH:mm", "yyyyMMdd HH:mm:ss", "yyyyMMdd HH:mm:ss.FFFFFFF", "yyyyMMdd HH:mm:ss:FFF",
		"yyyy-MM-dd", "yyyy-MM-dd HH:mm", "yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm:ss.FFFFFFF", "yyyy-MM-ddTHH:mm:ss", "yyyy-MM-ddTHH:mm:ss.FFFFFFF",
		"yyyy-MM-ddTHH:mm", "yyyyMMddTHH:mm:ss"}

	Public Function Q(Name As String) As String
		Return """" & Name.Replace("""", """""") & """"
	End Function

	Public Function SqlLit(S As String) As String
		Return "'" & S.Replace("'", "''") & "'"
	End Function

	Public Function ParseDate(S As String, ByRef D As Date) As Boolean
		Return Date.TryParseExact(S.Trim(), InFmts, Inv, DateTimeStyles.None, D)
	End Function

	''' <summary>A date in stored form for a date kind (date truncates, smalldatetime rounds to the minute).</summary>
	Public Function FmtDate(D As Date, Kind As SqlColType) As String
		If Kind = SqlColType.Date Then D = D.Date
		If Kind = SqlColType.SmallDateTime Then D = New Date(D.Year, D.Month, D.Day, D.Hour, D.Minute, 0).AddMinutes(If(D.Second >= 30, 1, 0))
		' A datetime keeps its exact milliseconds here, whereas SQL Server rounds datetime to
		' steps of .000, .003 or .007 seconds.
		Return D.ToString(DFmt, Inv)
	End Function

	''' <summary>Normalises a date text for a date kind; Nothing when it is no date.</summary>
	Public Function NormDate(S As String, Optional Kind As SqlColType = SqlColType.DateTime) As String
		Dim D As Date
		Return If(ParseDate(S, D), FmtDate(D, Kind), Nothing)
	End Function

	Public Function ConvErr(V As Object, T As TType) As EngineException
		If T.IsDate Then Return New EngineException("Conversion failed when converting date and/or time from character string.", 241)
		Return New EngineException($"Conversion failed when converting the {If(TypeOf V Is String, "nvarchar ", "")}value '{Convert.ToString(V, Inv)}' to data type {T.Kind.ToString().ToLowerInvariant()}.", 245)
	End Function

	Public Function ToDec(V As Object, T As TType) As Decimal
		Try
			If TypeOf V Is String Then Return Decimal.Parse(CStr(V).Trim(), NumberStyles.Float, Inv)
			If TypeOf V Is Boolean Then Return If(CBool(V), 1D, 0D)
			Return Convert.ToDecimal(V, Inv)
		Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is InvalidCastException
			Throw ConvErr(V, T)
		End Try
	End Function

	''' <summary>Any .NET value to SQLite form for the given type (Nothing: keep the value's own type).</summary>
	Public Function ToStore(V As Object, T As TType) As Object
		If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
		If T Is Nothing Then
			If TypeOf V Is Date Then Return CDate(V).ToString(DFmt, Inv)
			If TypeOf V Is Boolean Then Return If(CBool(V), 1L, 0L)
			If TypeOf V Is Decimal OrElse TypeOf V Is Single Then Return Convert.ToDouble(V, Inv)
			If TypeOf V Is Integer OrElse TypeOf V Is Short OrElse TypeOf V Is Byte Then Return Convert.ToInt64(V)
			Return V
		End If
		If T.IsDate Then
			If TypeOf V Is Date Then Return FmtDate(CDate(V), T.Kind)
			If TypeOf V Is String Then
				Dim S = NormDate(CStr(V), T.Kind)
				If S Is Nothing Then Throw ConvErr(V, T)
				Return S
			End If
			If TypeOf V Is Long OrElse TypeOf V Is Double OrElse TypeOf V Is Integer Then Return FmtDate(New Date(1900, 1, 1).AddDays(Convert.ToDouble(V)), T.Kind)
			Throw ConvErr(V, T)
		End If
		If T.Kind = SqlColType.Bit Then
			If TypeOf V Is String Then
				Dim S = CStr(V).Trim()
				If S.Equals("true", StringComparison.OrdinalIgnoreCase) Then Return 1L
				If S.Equals("false", StringComparison.OrdinalIgnoreCase) Then Return 0L
			End If
			Return If(ToDec(V, T) <> 0, 1L, 0L)
		End If
		' There is no range check per integer kind, so 300 is accepted for a tinyint here, where
		' SQL Server raises an arithmetic overflow error.
		If T.IsInt Then
			If TypeOf V Is Long Then Return V
			If TypeOf V Is String Then
				' Text converts only when it is a whole number; blank text is 0.
				Dim L As Long
				If CStr(V).Trim() = "" Then Return 0L
				If Long.TryParse(CStr(V).Trim(), NumberStyles.AllowLeadingSign, Inv, L) Then Return L
				Throw ConvErr(V, T)
			End If
			Return CLng(Decimal.Truncate(ToDec(V, T)))
		End If
		' The value is rounded to the scale but its precision is not checked, so 12345 fits
		' decimal(4,0) here, where SQL Server raises an arithmetic overflow; the result is kept as
		' a Double.
		If T.Kind = SqlColType.Decimal Then Return CDbl(Math.Round(ToDec(V, T), T.Scale, MidpointRounding.AwayFromZero))
		If T.Kind = SqlColType.Float Then Return CDbl(ToDec(V, T))
		If T.IsText Then
			Dim S As String
			If TypeOf V Is Date Then
				S = CDate(V).ToString(DFmt, Inv)
			ElseIf TypeOf V Is Boolean Then
				S = If(CBool(V), "1", "0")
			ElseIf TypeOf V Is Byte() Then
				S = Text.Encoding.Unicode.GetString(CType(V, Byte()))
			Else
				S = Convert.ToString(V, Inv)
			End If
			' Text longer than Len is cut silently whatever the target, whereas SQL Server raises
			' a truncation error when the target is a table column.
			If T.Len > 0 AndAlso S.Length > T.Len Then S = S.Substring(0, T.Len)
			Return S
		End If
		If TypeOf V Is Byte() Then Return V
		If TypeOf V Is Long Then Return BitConverter.GetBytes(CLng(V)).Reverse().ToArray()
		Throw ConvErr(V, T)
	End Function

	''' <summary>A SQLite value to the .NET value of a result column or output parameter.</summary>
	Public Function ToClr(V As Object, T As TType) As Object
		If V Is Nothing OrElse IsDBNull(V) Then Return DBNull.Value
		Select Case T.Kind
			Case SqlColType.BigInt : Return CLng(ToStore(V, T))
			Case SqlColType.Int : Return CInt(ToStore(V, T))
			Case SqlColType.SmallInt : Return CShort(ToStore(V, T))
			Case SqlColType.TinyInt : Return CByte(ToStore(V, T))
			Case SqlColType.Bit : Return CLng(ToStore(V, T)) <> 0
			Case SqlColType.Decimal : Return Math.Round(ToDec(V, T), T.Scale, MidpointRounding.AwayFromZero)
			Case SqlColType.Float : Return CDbl(ToDec(V, T))
			Case SqlColType.NVarChar : Return ToStore(V, T)
			Case SqlColType.DateTime, SqlColType.SmallDateTime, SqlColType.Date
				Return Date.ParseExact(CStr(ToStore(V, T)), DFmt, Inv)
			Case Else : Return ToStore(V, T)
		End Select
	End Function

	''' <summary>Type of a result column whose type could not be inferred, from its values.</summary>
	Public Function TypeFromValues(Rows As List(Of Object()), I As Integer) As TType
		Dim AllInt As Boolean = True, Seen As Boolean = False
		For Each R In Rows
			Dim V = R(I)
			If IsDBNull(V) Then Continue For
			Seen = True
			If TypeOf V Is Double Then Return TType.Flt
			If TypeOf V Is String Then Return TType.Text
			If TypeOf V Is Byte() Then Return New TType(SqlColType.VarBinary)
			If CLng(V) > Integer.MaxValue OrElse CLng(V) < Integer.MinValue Then AllInt = False
		Next
		Return If(Not Seen OrElse AllInt, TType.Int, TType.Big)
	End Function
End Module

#End Region

''' <summary>The T-SQL engine: one SQLite database, one connection guarded by a lock.</summary>
Public Class SqlEngine
	Implements IDisposable

	Friend ReadOnly Conn As SqliteConnection
	Friend ReadOnly Lck As New Object
	Friend ReadOnly Objects As New Dictionary(Of String, ObjDef)(StringComparer.OrdinalIgnoreCase)
	Friend ReadOnly Modules As New Dictionary(Of String, ModuleDef)(StringComparer.OrdinalIgnoreCase)
	Friend CurrentSession As EngineSession
	Private RvCounter As Long

	Public Sub New(SqliteFile As String)
		Conn = New SqliteConnection(New SqliteConnectionStringBuilder With {.DataSource = SqliteFile, .Pooling = False}.ToString())
		Conn.Open()
		Exec("PRAGMA journal_mode=WAL; PRAGMA synchronous=OFF; PRAGMA foreign_keys=ON;" &
			 "CREATE TABLE IF NOT EXISTS __cols(obj TEXT COLLATE NOCASE, ord INTEGER, name TEXT, kind INTEGER, prec INTEGER, scale INTEGER, ident INTEGER, isview INTEGER);" &
			 "CREATE TABLE IF NOT EXISTS __code(name TEXT COLLATE NOCASE PRIMARY KEY, body TEXT);" &
			 "CREATE TABLE IF NOT EXISTS __scripts(name TEXT PRIMARY KEY);")
		RegisterBuiltins()
		LoadMeta()
	End Sub

	Public Function CreateSession() As EngineSession
		Return New EngineSession(Me)
	End Function

	''' <summary>Runs every *.sql of the folder in name order, batches split on GO lines; a file
	''' already run on this database is skipped.</summary>
	Public Sub RunScriptsFolder(Folder As String)
		Dim Files = Directory.GetFiles(Folder, "*.sql").OrderBy(Function(F) Path.GetFileName(F), StringComparer.OrdinalIgnoreCase).ToList()
		Using S = CreateSession()
			For Each F In Files
				Dim Name = Path.GetFileName(F)
				SyncLock Lck
					If Scalar("SELECT COUNT(*) FROM __scripts WHERE name = @n", {Name}) > 0 Then Continue For
				End SyncLock
				Dim Line As Integer = 1
				For Each B In Regex.Split(File.ReadAllText(F), "^[ \t]*GO[ \t]*\r?$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
					If B.Trim() <> "" Then
						Try
							S.ExecuteBatch(B)
						Catch ex As EngineException
							Throw New EngineException($"{Name} (batch at line {Line}): {ex.Message}", ex.Number, ex.Severity, ex.State)
						End Try
					End If
					Line += B.Count(Function(C) C = vbLf(0)) + 1
				Next
				SyncLock Lck
					Exec("INSERT INTO __scripts(name) VALUES (@n)", {Name})
				End SyncLock
			Next
		End Using
	End Sub

#Region "SQLite helpers"

	Friend Function NewCmd(Sql As String, Optional Values As IEnumerable(Of Object) = Nothing) As SqliteCommand
		Dim C = Conn.CreateCommand()
		C.CommandText = Sql
		If Values IsNot Nothing Then
			Dim I As Integer = 0
			For Each V In Values
				C.Parameters.AddWithValue(If(I = 0, "@n", "@v" & I), If(V, DBNull.Value))
				I += 1
			Next
		End If
		Return C
	End Function

	Friend Sub Exec(Sql As String, Optional Values As IEnumerable(Of Object) = Nothing)
		Using C = NewCmd(Sql, Values)
			C.ExecuteNonQuery()
		End Using
	End Sub

	Friend Function Scalar(Sql As String, Optional Values As IEnumerable(Of Object) = Nothing) As Object
		Using C = NewCmd(Sql, Values)
			Return C.ExecuteScalar()
		End Using
	End Function

	''' <summary>Runs a public call under the lock in one SQLite transaction (rolled back on error),
	''' turning every error into an EngineException.</summary>
	Friend Function Guard(Of T)(S As EngineSession, Body As Func(Of T)) As T
		' All sessions share this one lock, so calls run one at a time, and each call is one
		' transaction rolled back in full on any error; SQL Server runs sessions concurrently and,
		' without XACT_ABORT, keeps the statements that succeeded before a statement-level error.
		SyncLock Lck
			Dim Prev = CurrentSession
			CurrentSession = S
			Try
				Exec("BEGIN")
				Dim R = Body()
				Exec("COMMIT")
				Return R
			Catch ex As Exception
				Try
					Exec("ROLLBACK")
				Catch
				End Try
				Throw ToEngineEx(ex)
			Finally
				CurrentSession = Prev
			End Try
		End SyncLock
	End Function

	Friend Shared Function ToEngineEx(ex As Exception) As EngineException
		If TypeOf ex Is EngineException Then Return DirectCast(ex, EngineException)
		If TypeOf ex Is SqliteException Then
			Dim M = Regex.Match(ex.Message, "^SQLite Error \d+: '(.*)'\.?$", RegexOptions.Singleline)
			Dim Msg = If(M.Success, M.Groups(1).Value, ex.Message)
			Dim G As Match = Regex.Match(Msg, "^(UNIQUE|PRIMARY KEY) constraint failed: (\w+)\.")
			' Every UNIQUE or PRIMARY KEY clash is reported as a PRIMARY KEY violation of a
			' made-up constraint PK_<table>; SQL Server names the real constraint and says UNIQUE
			' KEY for unique constraints.
			If G.Success Then Return New EngineException($"Violation of PRIMARY KEY constraint 'PK_{G.Groups(2).Value}'. Cannot insert duplicate key in object 'dbo.{G.Groups(2).Value}'.", 2627, 14)
			G = Regex.Match(Msg, "^NOT NULL constraint failed: (\w+)\.(\w+)")
			' The text always says INSERT fails, even when an UPDATE hit the NOT NULL column; SQL
			' Server says UPDATE fails there and names the table with its database.
			If G.Success Then Return New EngineException($"Cannot insert the value NULL into column '{G.Groups(2).Value}', table 'dbo.{G.Groups(1).Value}'; column does not allow nulls. INSERT fails.", 515)
			If Msg.StartsWith("Conversion failed") Then Return New EngineException(Msg, If(Msg.Contains("date and/or time"), 241, 245))
			If Msg.StartsWith("FOREIGN KEY constraint failed") Then Return New EngineException("The statement conflicted with a FOREIGN KEY constraint.", 547)
			G = Regex.Match(Msg, "^no such table: (?:\w+\.)?(\w+)")
			If G.Success Then Return New EngineException($"Invalid object name '{G.Groups(1).Value}'.", 208)
			G = Regex.Match(Msg, "^no such column: (.+)$")
			If G.Success Then Return New EngineException($"Invalid column name '{G.Groups(1).Value}'.", 207)
			Return New EngineException(Msg)
		End If
		If ex.InnerException IsNot Nothing AndAlso (TypeOf ex Is Reflection.TargetInvocationException) Then Return ToEngineEx(ex.InnerException)
		Return New EngineException(ex.Message)
	End Function

#End Region

#Region "Built-in functions"

	Private Sub Fn(Name As String, F As Func(Of Object(), Object), Optional Deterministic As Boolean = True)
		Conn.CreateFunction(Of Object)(Name, F, Deterministic)
	End Sub

	Private Shared Function ArgDate(V As Object) As Date
		Return CDate(ToClr(ToStore(V, TType.DT), TType.DT))
	End Function

	Private Sub RegisterBuiltins()
		Fn("__now", Function(A) Date.Now.ToString(DFmt, Inv), False)
		Fn("__rvnext", Function(A)
						   RvCounter += 1
						   Return BitConverter.GetBytes(RvCounter).Reverse().ToArray()
					   End Function, False)
		' __cv(value, kind[, scale]): a value converted to a type as SQL Server converts it (decimals
		' rounded half away from zero in System.Decimal); __trycv gives NULL where __cv fails.
		Dim Cv As Func(Of Object(), Object) = Function(A) ToStore(A(0), New TType(CType(CInt(A(1)), SqlColType), 38, If(A.Length > 2, CInt(A(2)), 0)))
		Fn("__cv", Cv)
		Fn("__trycv", Function(A)
						  Try
							  Return Cv(A)
						  Catch ex As EngineException
							  Return DBNull.Value
						  End Try
					  End Function)
		Fn("__dateadd", Function(A)
							If IsDBNull(A(0)) OrElse IsDBNull(A(1)) Then Return DBNull.Value
							Return ArgDate(A(1)).AddDays(Math.Truncate(Convert.ToDouble(A(0), Inv))).ToString(DFmt, Inv)
						End Function)
		Fn("__fmtdate", Function(A) If(IsDBNull(A(0)), DBNull.Value, CObj(ArgDate(A(0)).ToString("yyyyMMdd", Inv))))
	End Sub

#End Region

#Region "Metadata"

	Private Sub LoadMeta()
		Using C = NewCmd("SELECT obj, name, kind, prec, scale, ident, isview FROM __cols ORDER BY obj, ord"), R = C.ExecuteReader()
			While R.Read()
				Dim O As ObjDef = Nothing
				If Not Objects.TryGetValue(R.GetString(0), O) Then
					O = New ObjDef With {.Name = R.GetString(0), .IsView = R.GetInt32(6) <> 0}
					Objects.Add(O.Name, O)
				End If
				O.Cols.Add(New ColDef(R.GetString(1), New TType(CType(R.GetInt32(2), SqlColType), R.GetInt32(3), R.GetInt32(4)), R.GetInt32(5) <> 0))
			End While
		End Using
		For Each O In Objects.Values
			If Not O.IsView AndAlso O.RvCol IsNot Nothing Then
				Dim B = TryCast(Scalar($"SELECT max({Q(O.RvCol.Name)}) FROM {Q(O.Name)}"), Byte())
				If B IsNot Nothing Then RvCounter = Math.Max(RvCounter, BitConverter.ToInt64(B.Reverse().ToArray(), 0))
			End If
		Next
		Dim Codes As New List(Of String)
		Using C = NewCmd("SELECT body FROM __code"), R = C.ExecuteReader()
			While R.Read()
				Codes.Add(R.GetString(0))
			End While
		End Using
		For Each Code In Codes
			DefineModule(DirectCast(Parse(Code).Batches(0).Statements(0), TSqlStatement), Code, False)
		Next
	End Sub

	Friend Sub SaveObj(O As ObjDef)
		Objects(O.Name) = O
		Exec("DELETE FROM __cols WHERE obj = @n", {O.Name})
		For I = 0 To O.Cols.Count - 1
			Dim C = O.Cols(I)
			Exec("INSERT INTO __cols VALUES (@n, @v1, @v2, @v3, @v4, @v5, @v6, @v7)", {O.Name, I, C.Name, CInt(C.Type.Kind), C.Type.Prec, C.Type.Scale, If(C.Identity, 1, 0), If(O.IsView, 1, 0)})
		Next
	End Sub

	Friend Function GetObj(Name As String) As ObjDef
		Dim O As ObjDef = Nothing
		If Not Objects.TryGetValue(Name, O) Then Throw New EngineException($"Invalid object name '{Name}'.", 208)
		Return O
	End Function

	Friend Function GetModule(Name As String, IsFunction As Boolean) As ModuleDef
		Dim M As ModuleDef = Nothing
		If Not Modules.TryGetValue(Name, M) OrElse M.IsFunction <> IsFunction Then
			If IsFunction Then Throw New EngineException($"Cannot find either column ""dbo"" or the user-defined function or aggregate ""dbo.{Name}"", or the name is ambiguous.", 4121)
			Throw New EngineException($"Could not find stored procedure '{Name}'.", 2812)
		End If
		Return M
	End Function

	Friend Shared Function Parse(Sql As String) As TSqlScript
		Dim Errors As IList(Of ParseError) = Nothing
		Dim Frag = New TSql160Parser(True).Parse(New StringReader(Sql), Errors)
		If Errors IsNot Nothing AndAlso Errors.Count > 0 Then
			Dim E = Errors(0)
			' Every parse error is reported as number 102 with the parser's message, unlike SQL
			' Server, which uses different numbers and texts for different syntax errors.
			Throw New EngineException($"{E.Message} (line {E.Line}, column {E.Column})", 102, 15)
		End If
		Return DirectCast(Frag, TSqlScript)
	End Function

#End Region

	Public Sub Dispose() Implements IDisposable.Dispose
		SyncLock Lck
			Conn.Dispose()
		End SyncLock
	End Sub

End Class

''' <summary>One client connection: its SET NOCOUNT and @@ROWCOUNT.</summary>
Public Class EngineSession
	Implements IDisposable

	Friend ReadOnly Eng As SqlEngine
	Friend NoCount As Boolean
	Friend RowCount As Long
	Friend Results As New List(Of EngineResult)

	Friend Sub New(Eng As SqlEngine)
		Me.Eng = Eng
	End Sub

	Public Function ExecuteBatch(Sql As String) As List(Of EngineResult)
		Return Eng.Guard(Me, Function()
								 Results = New List(Of EngineResult)
								 Dim F As New Frame(Me)
								 For Each B In SqlEngine.Parse(Sql).Batches
									 If Eng.ExecList(B.Statements, F, Sql) = Flow.Return Then Exit For
								 Next
								 Return Results
							 End Function)
	End Function

	Public Function ExecuteProc(Name As String, Params As List(Of EngineParam)) As ProcResult
		Return Eng.Guard(Me, Function()
								 Results = New List(Of EngineResult)
								 ' Only the last dot-separated part of the name is kept, so schema
								 ' and database prefixes are ignored, unlike SQL Server, which
								 ' resolves them.
								 Dim M = Eng.GetModule(Name.Split("."c).Last().Trim("["c, "]"c), False)
								 Dim Args = Params.Select(Function(P) New ProcArg With {.Name = P.Name, .Value = ToStore(P.Value, Nothing)}).ToList()
								 Dim CF = Eng.CallProc(M, Args, Me)
								 Dim R As New ProcResult With {.Results = Results, .ReturnValue = If(IsDBNull(CF.ReturnValue), 0, CInt(CF.ReturnValue))}
								 For Each P In M.Params.Where(Function(X) X.IsOutput)
									 R.Outputs(P.Name) = ToClr(CF.Vars(P.Name).Value, P.Type)
								 Next
								 Return R
							 End Function)
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
	End Sub

End Class
