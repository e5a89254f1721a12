Imports System.Data.SqlClient

Namespace DB.SqlServer

  ''' <summary>
  ''' Data access over System.Data.SqlClient: plain SQL as CommandType.Text with no parameters,
  ''' stored procedures as CommandType.StoredProcedure. Any SQL error throws.
  ''' </summary>
  Public Class MSSqlServer

#Region "Tipi"

    ''' <summary>
    ''' Database, User and Password have defaults, but Server and Port do not, so Port stays 0
    ''' unless it is set.
    ''' </summary>
    Public Class DBParams
      Public Property Server As String
      Public Property Port As Integer
      Public Property Database As String = "Sydadex"
      Public Property User As String = "sa"
      Public Property Password As String = ""

      Public ReadOnly Property ConnectionString As String
        Get
          ' DataSource takes the SqlClient "server,port" form. Server "db1" with Port 1433 gives
          ' "db1,1433", while Port left at 0 gives "db1,0". Encrypt is switched off explicitly.
          Dim CSB As New SqlConnectionStringBuilder With {
            .DataSource = Server & "," & Port.ToString,
            .InitialCatalog = Database,
            .UserID = User,
            .Password = Password,
            .Encrypt = False
          }
          ' The string is rebuilt on every read, so property changes show up in the next
          ' connection opened.
          Return CSB.ConnectionString
        End Get
      End Property
    End Class

    Public Enum ReturnValueType As Short
      None = 0
      ReturnValueCol = 1
      OnlyTimeStamp = 2
      BothIDAndTimeStamp = 3
    End Enum

    ''' <summary>
    ''' A stored procedure call: ParamNames and ParamValues are paired by position. The parameters
    ''' named in the constructor (with or without "@") are InputOutput and are read back after the call.
    ''' </summary>
    Public Class SqlDBStoredProc
      Public Property Name As String
      Public Property TimeStampFieldName As String
      Public Property IDFieldName As String
      Public Property ParamNames As String()
      Public Property ParamValues As Object()

      ''' <summary>
      ''' The Friend setters let code in this assembly, here ReadOutputs, write these values after a
      ''' call. Outside the assembly the values are read-only.
      ''' </summary>
      Private _TimeStampFieldValue As Object
      Private _IDFieldValue As Object

      Public Sub New(Name As String, Optional TimeStampFieldName As String = Nothing, Optional IDFieldName As String = Nothing)
        Me.Name = Name
        Me.TimeStampFieldName = TimeStampFieldName
        Me.IDFieldName = IDFieldName
      End Sub

      Public Property TimeStampFieldValue As Object
        Get
          Return _TimeStampFieldValue
        End Get
        Friend Set(value As Object)
          _TimeStampFieldValue = value
        End Set
      End Property

      Public Property IDFieldValue As Object
        Get
          Return _IDFieldValue
        End Get
        Friend Set(value As Object)
          _IDFieldValue = value
        End Set
      End Property

      Friend Shared Function SameName(A As String, B As String) As Boolean
        Return Not String.IsNullOrEmpty(A) AndAlso Not String.IsNullOrEmpty(B) AndAlso
               String.Equals(A.TrimStart("@"c), B.TrimStart("@"c), StringComparison.OrdinalIgnoreCase)
      End Function
    End Class

#End Region

#Region "Connessione"

    ''' <summary>
    ''' LoadBalanceTimeout sets the pooled-connection lifetime in seconds, and 0 places no limit.
    ''' ConnectTimeout is in seconds. The connection comes back already open, and the caller must
    ''' close or dispose it.
    ''' </summary>
    Public Function OpenDBConn(DBParams As DBParams, Optional ConnectionLifetime As Integer = 0, Optional ConnectTimeout As Integer = 15) As SqlConnection
      Dim CSB As New SqlConnectionStringBuilder(DBParams.ConnectionString) With {
        .LoadBalanceTimeout = ConnectionLifetime,
        .ConnectTimeout = ConnectTimeout
      }
      Dim Conn As New SqlConnection(CSB.ConnectionString)
      Conn.Open()
      Return Conn
    End Function

#End Region

#Region "Comandi SQL"

    Private Shared Function NewCommand(SQL As String, DBConn As SqlConnection, Timeout As Integer,
                                       Optional Tipo As CommandType = CommandType.Text) As SqlCommand
      Dim Cmd As New SqlCommand(SQL, DBConn) With {.CommandType = Tipo}
      ' A Timeout of 0 or less keeps SqlCommand's own 30-second default. Assigning CommandTimeout
      ' = 0 directly would instead mean waiting without limit.
      If Timeout > 0 Then Cmd.CommandTimeout = Timeout
      Return Cmd
    End Function

    ''' <summary>First column of the first row; Nothing when there is no row, DBNull for NULL.</summary>
    Public Function ExecuteScalar(SQL As String, DBConn As SqlConnection, Optional Timeout As Integer = 0) As Object
      Using Cmd As SqlCommand = NewCommand(SQL, DBConn, Timeout)
        Return Cmd.ExecuteScalar()
      End Using
    End Function

    Public Function ExecuteNonQuery(SQL As String, DBConn As SqlConnection, Optional Timeout As Integer = 0) As Integer
      Using Cmd As SqlCommand = NewCommand(SQL, DBConn, Timeout)
        Return Cmd.ExecuteNonQuery()
      End Using
    End Function

    ''' <summary>The caller closes the reader; the connection stays open.</summary>
    Public Function ExecuteReader(SQL As String, DBConn As SqlConnection, Behavior As CommandBehavior, Optional Timeout As Integer = 0) As SqlDataReader
      ' The SqlCommand is not disposed here, because the returned reader still depends on it.
      Return NewCommand(SQL, DBConn, Timeout).ExecuteReader(Behavior)
    End Function

    Public Function GetDataTable(SQL As String, DBConn As SqlConnection, PrimaryKey As String,
                                 Optional Timeout As Integer = 0, Optional DataTableName As String = Nothing) As DataTable
      ' A Nothing key stays Nothing rather than becoming a one-element array holding Nothing, so
      ' Fill sets no primary key.
      Return GetDataTable(SQL, DBConn, If(PrimaryKey Is Nothing, Nothing, {PrimaryKey}), Timeout, DataTableName)
    End Function

    Public Function GetDataTable(SQL As String, DBConn As SqlConnection, PrimaryKey As String(),
                                 Optional Timeout As Integer = 0, Optional DataTableName As String = Nothing) As DataTable
      Using Cmd As SqlCommand = NewCommand(SQL, DBConn, Timeout)
        Return Fill(Cmd, PrimaryKey, DataTableName)
      End Using
    End Function

    ''' <summary>Empty table with the columns of a table or view.</summary>
    Public Function GetTableSchema(ObjectName As String, DBConn As SqlConnection, Optional PrimaryKey As String() = Nothing) As DataTable
      ' TOP 0 returns the columns with no rows. ObjectName is placed in the SQL text as given and
      ' also becomes the table's name.
      Return GetDataTable("SELECT TOP 0 * FROM " & ObjectName, DBConn, PrimaryKey, 0, ObjectName)
    End Function

    Private Shared Function Fill(Cmd As SqlCommand, PrimaryKey As String(), DataTableName As String) As DataTable
      Dim DT As New DataTable
      Using DA As New SqlDataAdapter(Cmd)
        ' Fill leaves an already open connection open. A closed one it opens and then closes
        ' again.
        DA.Fill(DT)
      End Using
      If Not String.IsNullOrEmpty(DataTableName) Then DT.TableName = DataTableName
      If PrimaryKey IsNot Nothing AndAlso PrimaryKey.Length > 0 Then
        ' Each key name is looked up among the filled columns, and a name absent from the result
        ' yields Nothing in the array. Rows with duplicate key values make the assignment throw.
        DT.PrimaryKey = Array.ConvertAll(PrimaryKey, Function(K) DT.Columns(K))
      End If
      Return DT
    End Function

#End Region

#Region "Stored procedure"

    ''' <summary>
    ''' Runs the procedure; the outputs named in the SqlDBStoredProc constructor are read back
    ''' whatever RetType says. Returns Nothing: no caller reads a RETURN value.
    ''' </summary>
    Public Function ExecStoredProcedure(SP As SqlDBStoredProc, DBConn As SqlConnection,
                                        Optional RetType As ReturnValueType = ReturnValueType.None,
                                        Optional Timeout As Integer = 0) As Object
      Using Cmd As SqlCommand = SPCommand(SP, DBConn, Timeout)
        ' Outputs can be read only after the call completes, which is why ReadOutputs follows
        ' ExecuteNonQuery.
        Cmd.ExecuteNonQuery()
        ReadOutputs(SP, Cmd)
      End Using
      Return Nothing
    End Function

    ''' <summary>The procedure's first result set; with ReadOutputValues the named outputs are read back too.</summary>
    Public Function GetDataTable(SP As SqlDBStoredProc, DBConn As SqlConnection, Optional PrimaryKey As String() = Nothing,
                                 Optional Timeout As Integer = 0, Optional ReadOutputValues As Boolean = True,
                                 Optional DataTableName As String = Nothing) As DataTable
      Using Cmd As SqlCommand = SPCommand(SP, DBConn, Timeout)
        ' SqlClient fills output parameters only once the reader is closed. Fill closes the reader
        ' after reading the first result set, so the outputs must be read after Fill.
        Dim DT As DataTable = Fill(Cmd, PrimaryKey, DataTableName)
        If ReadOutputValues Then ReadOutputs(SP, Cmd)
        Return DT
      End Using
    End Function

    Private Shared Function SPCommand(SP As SqlDBStoredProc, DBConn As SqlConnection, Timeout As Integer) As SqlCommand
      Dim Cmd As SqlCommand = NewCommand(SP.Name, DBConn, Timeout, CommandType.StoredProcedure)
      ' A Nothing ParamNames adds no parameters. A ParamValues shorter than ParamNames sends NULL
      ' for the missing tail: names {"@A","@B"} with values {5} give @A = 5 and @B = NULL.
      Dim Names As String() = If(SP.ParamNames, New String() {})
      For i As Integer = 0 To Names.Length - 1
        Dim Value As Object = If(SP.ParamValues IsNot Nothing AndAlso i < SP.ParamValues.Length, SP.ParamValues(i), Nothing)
        AddParam(Cmd, SP, Names(i), Value)
      Next
      Return Cmd
    End Function

    Private Shared Sub AddParam(Cmd As SqlCommand, SP As SqlDBStoredProc, Name As String, Value As Object)
      ' "@" is prefixed when absent, so "IDPV" and "@IDPV" address the same parameter.
      Dim ParName As String = If(Name.StartsWith("@"), Name, "@" & Name)
      Dim Par As SqlParameter
      If SqlDBStoredProc.SameName(Name, SP.TimeStampFieldName) Then
        ' The timestamp parameter is binary(8), the size of a SQL Server rowversion. The ID is
        ' bigint. The timestamp test runs first, so a name equal to both field names is typed as
        ' binary.
        Par = Cmd.Parameters.Add(ParName, SqlDbType.Binary, 8)
      ElseIf SqlDBStoredProc.SameName(Name, SP.IDFieldName) Then
        Par = Cmd.Parameters.Add(ParName, SqlDbType.BigInt)
      Else
        ' Every other parameter is input-only and typed by AddWithValue from its .NET value, with
        ' Nothing sent as DBNull.
        Cmd.Parameters.AddWithValue(ParName, If(Value, DBNull.Value))
        Return
      End If
      ' Only the timestamp and ID parameters are InputOutput, and that is the direction
      ' ReadOutputs filters on.
      Par.Direction = ParameterDirection.InputOutput
      Par.Value = If(Value, DBNull.Value)
    End Sub

    Private Shared Sub ReadOutputs(SP As SqlDBStoredProc, Cmd As SqlCommand)
      For Each Par As SqlParameter In Cmd.Parameters
        If Par.Direction <> ParameterDirection.InputOutput Then Continue For
        ' DBNull comes back as Nothing, so TimeStampFieldValue and IDFieldValue hold Nothing,
        ' never DBNull.
        Dim Value As Object = If(IsDBNull(Par.Value), Nothing, Par.Value)
        If SqlDBStoredProc.SameName(Par.ParameterName, SP.TimeStampFieldName) Then SP.TimeStampFieldValue = Value
        If SqlDBStoredProc.SameName(Par.ParameterName, SP.IDFieldName) Then SP.IDFieldValue = Value
      Next
    End Sub

#End Region

  End Class

End Namespace
