Imports Sydadex.DB.SqlServer

''' <summary>
''' Starts the SQL Server stand-in of stubs/SqlServer in-process, once for every test class of the
''' "StandIn" collection, on a free port of 127.0.0.1 with the schema of src/Database.
''' </summary>
Public Class StandInFixture
	Implements IDisposable

	Public ReadOnly Server As SqlServerStandIn.SqlServerStandIn
	Public ReadOnly DBParams As MSSqlServer.DBParams

	Public Sub New()
		Server = SqlServerStandIn.SqlServerStandIn.Start(0, SchemaFolder())
		DBParams = New MSSqlServer.DBParams With {.Server = "127.0.0.1", .Port = Server.Port}
	End Sub

	''' <summary>src/Database, found from this source file's folder.</summary>
	Private Shared Function SchemaFolder(<Runtime.CompilerServices.CallerFilePath> Optional Here As String = "") As String
		Return IO.Path.GetFullPath(IO.Path.Combine(IO.Path.GetDirectoryName(Here), "..", "..", "src", "Database"))
	End Function

	''' <summary>Runs plain SQL (master data) and returns the first value, or Nothing.</summary>
	Public Function Exec(Sql As String) As Object
		Dim Db As New MSSqlServer
		Using Conn = Db.OpenDBConn(DBParams)
			Return Db.ExecuteScalar(Sql, Conn)
		End Using
	End Function

	''' <summary>Runs a plain INSERT and returns the new IDENTITY value.</summary>
	Public Function Insert(Sql As String) As Long
		Return CLng(Exec(Sql & "; SELECT CAST(SCOPE_IDENTITY() AS bigint)"))
	End Function

	Public Sub Dispose() Implements IDisposable.Dispose
		Server.Dispose()
	End Sub

End Class

<CollectionDefinition("StandIn")>
Public Class StandInCollection
	Implements ICollectionFixture(Of StandInFixture)
End Class
