' Stand-in for SQL Server (not the real server): a TDS listener on 127.0.0.1 over the SQLite engine.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>Runs the schema scripts, then serves TDS clients, each connection on its own thread and engine session.</summary>
Public Class SqlServerStandIn
	Implements IDisposable

	Private ReadOnly _Engine As SqlEngine
	Private ReadOnly _Listener As TcpListener
	Private ReadOnly _FileTemp As String
	Private ReadOnly _Connessioni As New List(Of TdsConnessione)

	''' <summary>The port really listened on (also when started with 0).</summary>
	Public ReadOnly Property Port As Integer
		Get
			Return CType(_Listener.LocalEndpoint, IPEndPoint).Port
		End Get
	End Property

	Private Sub New(Port As Integer, SchemaFolder As String, SqliteFile As String)
		If SqliteFile Is Nothing Then
			_FileTemp = Path.Combine(Path.GetTempPath(), "sqlserver-standin-" & Guid.NewGuid().ToString("N") & ".db")
			SqliteFile = _FileTemp
		End If
		_Engine = New SqlEngine(SqliteFile)
		_Engine.RunScriptsFolder(SchemaFolder)
		_Listener = New TcpListener(IPAddress.Loopback, Port)
		_Listener.Start()
		Call New Thread(AddressOf Accetta) With {.IsBackground = True}.Start()
	End Sub

	''' <summary>Port 0 takes any free port; SqliteFile Nothing uses a fresh temporary database.</summary>
	Public Shared Function Start(Port As Integer, SchemaFolder As String, Optional SqliteFile As String = Nothing) As SqlServerStandIn
		Return New SqlServerStandIn(Port, SchemaFolder, SqliteFile)
	End Function

	Private Sub Accetta()
		Try
			Do
				Dim client = _Listener.AcceptTcpClient()
				client.NoDelay = True
				Dim c As New TdsConnessione(client, _Engine.CreateSession())
				SyncLock _Connessioni
					_Connessioni.Add(c)
				End SyncLock
				Call New Thread(Sub()
									c.Esegui()
									SyncLock _Connessioni
										_Connessioni.Remove(c)
									End SyncLock
								End Sub) With {.IsBackground = True}.Start()
			Loop
		Catch
			' listener stopped
		End Try
	End Sub

	Public Sub Dispose() Implements IDisposable.Dispose
		_Listener.Stop()
		SyncLock _Connessioni
			For Each c In _Connessioni.ToArray()
				c.Dispose()
			Next
		End SyncLock
		_Engine.Dispose()
		If _FileTemp IsNot Nothing Then
			Try
				File.Delete(_FileTemp)
			Catch
			End Try
		End If
	End Sub

End Class
