Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer

Namespace Anag

  ''' <summary>
  ''' Base of the classes that read and write one table: the connection is opened by the
  ''' constructor and closed by Dispose. Lists are read from the view.
  ''' </summary>
  Public MustInherit Class AnagBase
    Implements IDisposable

#Region "Internal DBTable info"
    Protected _DBParams As MSSqlServer.DBParams
    Protected _MSSqlServer As MSSqlServer
    Protected _DBConn As SqlConnection
    Protected _TableName As String
    Protected _ViewName As String
    Protected _ListPrimaryKey As String()
    Private disposedValue As Boolean
#End Region

#Region "Public interface"
    ''' <summary>
    ''' SELECT Fields (joined as given, * when Nothing) FROM the view [WHERE Filter] [ORDER BY Sort].
    ''' The primary key is PrimaryKey, else the class's key list, set only when its columns are read.
    ''' </summary>
    Public Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing,
                             Optional Sort As String = Nothing, Optional PrimaryKey() As String = Nothing,
                             Optional DataTableName As String = Nothing) As DataTable
      Dim DT As DataTable = _MSSqlServer.GetDataTable(SelectSQL(Fields, Filter, Sort), _DBConn, CType(Nothing, String()), 0,
                                                      If(DataTableName, _ViewName))
      Dim Key As String() = If(PrimaryKey, _ListPrimaryKey)
      If Key IsNot Nothing AndAlso Key.All(Function(K) DT.Columns.Contains(K)) Then
        DT.PrimaryKey = Array.ConvertAll(Key, Function(K) DT.Columns(K))
      End If
      Return DT
    End Function

    ''' <summary>KeyField → ValueField of the view's rows, with the values as read.</summary>
    Public Function HTItemList(KeyField As String, ValueField As String, Optional Filter As String = Nothing) As Hashtable
      Dim HT As New Hashtable
      Using Rd As SqlDataReader = _MSSqlServer.ExecuteReader(SelectSQL({KeyField, ValueField}, Filter, Nothing), _DBConn, CommandBehavior.SingleResult)
        While Rd.Read
          HT(Rd(0)) = Rd(1)
        End While
      End Using
      Return HT
    End Function

    ''' <summary>The rows of the table (not the view) that match Filter.</summary>
    Public Function Count(Optional Filter As String = Nothing) As Integer
      Return CInt(_MSSqlServer.ExecuteScalar("SELECT COUNT(*) FROM " & _TableName & If(String.IsNullOrEmpty(Filter), "", " WHERE " & Filter), _DBConn))
    End Function
#End Region

#Region "Protected"
    Protected Function SelectSQL(Fields() As String, Filter As String, Sort As String, Optional Top As Integer = 0) As String
      Dim SQL As String = String.Format("SELECT {0}{1} FROM {2}", If(Top > 0, "TOP " & Top & " ", ""),
                                        If(Fields Is Nothing OrElse Fields.Length = 0, "*", String.Join(", ", Fields)), _ViewName)
      If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
      If Not String.IsNullOrEmpty(Sort) Then SQL &= " ORDER BY " & Sort
      Return SQL
    End Function

    ''' <summary>The first result set of a stored procedure.</summary>
    Protected Function GetSPTable(SPName As String, ParamNames As String(), ParamValues As Object()) As DataTable
      Dim SP As New MSSqlServer.SqlDBStoredProc(SPName) With {.ParamNames = ParamNames, .ParamValues = ParamValues}
      Return _MSSqlServer.GetDataTable(SP, _DBConn)
    End Function

    ''' <summary>The first row of the procedure's result, Nothing when there is none.</summary>
    Protected Function GetSPRow(SPName As String, ParamNames As String(), ParamValues As Object()) As DataRow
      Dim DT As DataTable = GetSPTable(SPName, ParamNames, ParamValues)
      Return If(DT.Rows.Count = 0, Nothing, DT.Rows(0))
    End Function
#End Region

    Public Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, ListPrimaryKey As String())
      _DBParams = DBParams
      _TableName = TableName
      _ViewName = ViewName
      _ListPrimaryKey = ListPrimaryKey
      _MSSqlServer = New MSSqlServer
      _DBConn = _MSSqlServer.OpenDBConn(DBParams)
    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)
      If Not disposedValue Then
        If disposing AndAlso _DBConn IsNot Nothing Then
          If _DBConn.State = ConnectionState.Open Then _DBConn.Close()
          _DBConn.Dispose()
        End If
        disposedValue = True
      End If
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
      Dispose(True)
      GC.SuppressFinalize(Me)
    End Sub

  End Class

  ''' <summary>A table with a single ID column.</summary>
  Public MustInherit Class AnagBaseItemWithInt64ID
    Inherits AnagBase

    Protected _TableField_ID As String

    ''' <summary>The IDs of the view's rows, Top 0 meaning all.</summary>
    Public Function GetItemIDs(Optional Filter As String = Nothing, Optional Sort As String = Nothing, Optional Top As Integer = 0) As Long()
      Dim IDs As New List(Of Long)
      Using Rd As SqlDataReader = _MSSqlServer.ExecuteReader(SelectSQL({_TableField_ID}, Filter, Sort, Top), _DBConn, CommandBehavior.SingleResult)
        While Rd.Read
          IDs.Add(CLng(Rd(0)))
        End While
      End Using
      Return IDs.ToArray
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, TableField_ID As String, ListPrimaryKey As String())
      MyBase.New(DBParams, TableName, ViewName, ListPrimaryKey)
      _TableField_ID = TableField_ID
    End Sub

  End Class

  ''' <summary>A table with an ID column and a text code column.</summary>
  Public MustInherit Class AnagBaseItemWithInt64IDAndStrCode
    Inherits AnagBaseItemWithInt64ID

    Protected _TableField_Code As String

    ''' <summary>The code of the row, Nothing when there is no such row.</summary>
    Public Function GetItemCode(ID As Long) As String
      Dim Code As Object = _MSSqlServer.ExecuteScalar(String.Format("SELECT {0} FROM {1} WHERE {2} = {3}", _TableField_Code, _TableName, _TableField_ID, ID), _DBConn)
      Return If(Code Is Nothing OrElse IsDBNull(Code), Nothing, Code.ToString)
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, TableField_ID As String, TableField_Code As String, ListPrimaryKey As String())
      MyBase.New(DBParams, TableName, ViewName, TableField_ID, ListPrimaryKey)
      _TableField_Code = TableField_Code
    End Sub

  End Class

  ''' <summary>A table with an ID column and a numeric code column.</summary>
  Public MustInherit Class AnagBaseItemWithInt64IDAndIntCode
    Inherits AnagBaseItemWithInt64ID

    Protected _TableField_Code As String

    Public Sub New(DBParams As MSSqlServer.DBParams, TableName As String, ViewName As String, TableField_ID As String, TableField_Code As String, ListPrimaryKey As String())
      MyBase.New(DBParams, TableName, ViewName, TableField_ID, ListPrimaryKey)
      _TableField_Code = TableField_Code
    End Sub

  End Class

End Namespace
