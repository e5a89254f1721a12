' Defines two abstract data-access bases for document tables: one for header tables keyed by a
' 64-bit ID, and one for row tables linked to a header. Each constructor passes the table, view
' and key names to the Anag base class, and the query methods build plain SQL text from the
' inherited _TableName, _TableField_ID, _MSSqlServer and _DBConn. Derived classes must supply
' their column names through the constructor before any query method is called.
Imports System.Data.SqlClient
Imports Sydadex.Base
Imports Sydadex.Base.APIBase
Imports Sydadex.Base.CostantiComuniPrivate
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer.MSSqlServer

Public MustInherit Class DocBaseTestata : Inherits Anag.AnagBaseItemWithInt64ID

#Region "Internal DBTable info"
    ''' <summary>
    ''' Column names supplied by the derived class and set only in the constructor, so each header
    ''' table can name its number and WSID columns differently.
    ''' </summary>
    Private ReadOnly _TableField_Numero As String
    Private ReadOnly _TableField_WSID As String
#End Region

#Region "DBTable common info"
    ''' <summary>
    ''' Unlike the other column names, this one is fixed for every header table that derives from
    ''' this class.
    ''' </summary>
    Private Const _TableField_TimeStampCol As String = "TimeStampCol"
#End Region

#Region "Public interface"
    ''' <summary>
    ''' Reads the number column of the header whose ID is IDTestata and converts it with CInt, so
    ''' the column must hold a value that converts to Integer.
    ''' </summary>
    Public Function GetNumero(IDTestata As Long) As Integer
        Return CInt(_MSSqlServer.ExecuteScalar(
           String.Format("SELECT {0} FROM {1} WHERE {2} = {3}",
                         _TableField_Numero,
                         _TableName,
                         _TableField_ID, IDTestata),
           _DBConn))
    End Function
    ''' <summary>
    ''' Looks a header ID up by its WSID. A null WSID is searched as an empty string, and single
    ''' quotes are doubled so the value stays one SQL literal: AB'1 becomes 'AB''1'. Returns -1 when
    ''' the scalar query gives Nothing.
    ''' </summary>
    Public Function GetItemID(WSID As String) As Long
        Dim SqlScript As String = String.Format("SELECT {0} FROM {1} WHERE {2} = '{3}'",
                                                _TableField_ID,
                                                _TableName,
                                                _TableField_WSID,
                                                If(WSID, String.Empty).Replace("'", "''"))

        Dim ItemID = _MSSqlServer.ExecuteScalar(SqlScript, _DBConn)
        If Not ItemID Is Nothing Then
            Return CLng(ItemID)
        Else
            Return -1
        End If
    End Function
    ''' <summary>
    ''' Returns the raw timestamp value as Object so callers can compare it with the timestamp held
    ''' by the row they read earlier.
    ''' </summary>
    Public Function GetItemTimeStamp(IDTestata As Long) As Object
        Return _MSSqlServer.ExecuteScalar(
           String.Format("SELECT {0} FROM {1} WHERE {2} = {3}",
                         _TableField_TimeStampCol,
                         _TableName,
                         _TableField_ID, IDTestata),
           _DBConn)
    End Function
#End Region

    Public Sub New(DBParams As DBParams,
                   TableName As String,
                   ViewName As String,
                   TableField_IDTestata As String,
                   TableField_Numero As String,
                   TableField_WSID As String,
                   ListPrimaryKey As String())
        ' The header ID column is passed to the base class as its ID field, which is the
        ' _TableField_ID used by the query methods above.
        MyBase.New(DBParams,
                   TableName,
                   ViewName,
                   TableField_IDTestata,
                   ListPrimaryKey)

        _TableField_Numero = TableField_Numero
        _TableField_WSID = TableField_WSID
    End Sub
End Class

Public MustInherit Class DocBaseRiga : Inherits Anag.AnagBase

#Region "Internal DBTable info"
    ''' <summary>
    ''' Column in the row table that links each row to its header; ClearAllRows filters on it.
    ''' </summary>
    Protected ReadOnly _TableField_IDTestata As String
#End Region

#Region "Public interface"
    Public Sub ClearAllRows(IDTestata As Long)
        ' Deletes every row of one header in a single statement with a 30-second timeout; it does
        ' nothing if the header has no rows.
        _MSSqlServer.ExecuteNonQuery(String.Format("DELETE FROM {0} WHERE {1} = {2}", _TableName, _TableField_IDTestata, IDTestata),
                                     _DBConn,
                                     30)
    End Sub
#End Region

    Public Sub New(DBParams As DBParams,
                   TableName As String,
                   ViewName As String,
                   TableField_IDTestata As String,
                   ListPrimaryKey As String())
        MyBase.New(DBParams,
                   TableName,
                   ViewName,
                   ListPrimaryKey)

        _TableField_IDTestata = TableField_IDTestata
    End Sub
End Class
