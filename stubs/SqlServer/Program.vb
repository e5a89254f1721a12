' Stand-in for SQL Server (not the real server): console entry point.
Module Program

	''' <summary>Arguments: port, schema folder, optional SQLite file.</summary>
	Sub Main(args As String())
		If args.Length < 2 Then
			Console.Error.WriteLine("usage: SqlServerStandIn <port> <schema folder> [sqlite file]")
			Environment.Exit(2)
		End If
		Dim server = SqlServerStandIn.Start(CInt(args(0)), args(1), If(args.Length > 2, args(2), Nothing))
		Console.WriteLine("SQL Server stand-in ready on 127.0.0.1," & server.Port)
		Threading.Thread.Sleep(Threading.Timeout.Infinite)
	End Sub

End Module
