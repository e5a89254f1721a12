' Stand-in for SQL Server: the contract between the TDS front end (Tds*.vb) and the T-SQL
' engine over SQLite (Engine*.vb). Not the real server.

''' <summary>Column types the engine reports and the TDS layer encodes.</summary>
Public Enum SqlColType
	BigInt
	Int
	SmallInt
	TinyInt
	Bit
	[Decimal]
	Float
	NVarChar
	DateTime
	SmallDateTime
	[Date]
	VarBinary
	RowVersion
End Enum

Public Class EngineColumn
	Public Name As String
	Public Type As SqlColType
	Public Precision As Byte = 18
	Public Scale As Byte = 0
End Class

''' <summary>One result of a batch or procedure: a result set (Columns not Nothing) or a
''' row count of a statement (Columns Nothing, RowCount >= 0).</summary>
Public Class EngineResult
	Public Columns As List(Of EngineColumn)
	Public Rows As New List(Of Object())
	Public RowCount As Integer = -1
End Class

''' <summary>A parameter of an RPC call. Value is DBNull.Value for NULL, else a Long, Integer,
''' Short, Byte, Boolean, Decimal, String, DateTime or Byte().</summary>
Public Class EngineParam
	Public Name As String
	Public Value As Object
	Public IsOutput As Boolean
End Class

Public Class ProcResult
	Public Results As New List(Of EngineResult)
	''' <summary>Final values of the OUTPUT parameters, by name with its '@'.</summary>
	Public Outputs As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
	Public ReturnValue As Integer
End Class

''' <summary>A T-SQL error (RAISERROR, constraint, unknown object, ...): the TDS layer sends it
''' as an ERROR token.</summary>
Public Class EngineException
	Inherits Exception
	Public ReadOnly Number As Integer
	Public ReadOnly Severity As Byte
	Public ReadOnly State As Byte
	Public Sub New(Message As String, Optional Number As Integer = 50000, Optional Severity As Byte = 16, Optional State As Byte = 1)
		MyBase.New(Message)
		Me.Number = Number
		Me.Severity = Severity
		Me.State = State
	End Sub
End Class

' The engine side implements (in Engine*.vb):
'   Public Class SqlEngine : Implements IDisposable
'     Public Sub New(SqliteFile As String)             ' a file path; created when missing
'     Public Sub RunScriptsFolder(Folder As String)     ' *.sql in name order, batches split on GO lines
'     Public Function CreateSession() As EngineSession  ' one per TDS connection
'   Public Class EngineSession : Implements IDisposable
'     Public Function ExecuteBatch(Sql As String) As List(Of EngineResult)
'     Public Function ExecuteProc(Name As String, Params As List(Of EngineParam)) As ProcResult
'   Both throw EngineException on a T-SQL error. Sessions may run on several threads at once;
'   the engine serialises what SQLite needs.
' The front end implements (in Tds*.vb, Program.vb):
'   Public Class SqlServerStandIn : Implements IDisposable
'     Public Shared Function Start(Port As Integer, SchemaFolder As String, Optional SqliteFile As String = Nothing) As SqlServerStandIn
'     Public ReadOnly Property Port As Integer
'   Program.Main(args): <port> <schema folder> [sqlite file]
