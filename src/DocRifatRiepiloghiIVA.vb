' Reads and writes the per-rate summary rows of a DocRifat document header. All work goes through
' one SQL Server connection, which the constructor opens and Dispose closes and releases. Inserts
' use the uspInsDocRifatRiepilogoIVA stored procedure, which returns the row's timestamp.
' ClearAllRows runs a direct DELETE for one header, and reads go through the view. Create an
' instance, call its methods, then dispose it: every method uses the shared connection, which is
' set to Nothing after Dispose.
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati

Imports System.Data.SqlClient

Public Class DocRifatRiepiloghiIVA
    Implements IDisposable

    ''' <summary>
    ''' Writes (the DELETE) target the table, while ItemList reads from the view and then renames
    ''' the result after the table.
    ''' </summary>
    Public Const TableName = "DocRifatRiepilogoIVA"
    Public Const ViewName = "viewDocRifatRiepilogoIVA"

    ''' <summary>
    ''' IDDocRifatTestata and IDAliquotaIVA together are the key columns that ItemList passes to
    ''' GetDataTable.
    ''' </summary>
    Public Const TableField_IDDocRifatTestata = "IDDocRifatTestata"
    Public Const TableField_IDAliquotaIVA = "IDAliquotaIVA"
    Public Const TableField_Imponibile = "Imponibile"
    Public Const TableField_Imposta = "Imposta"
    Public Const TableField_FLEsportato = "FLEsportato"
    Public Const TableField_Aliquota = "Aliquota"
    Public Const TableField_FatturaPA_CodNatura = "FatturaPA_CodNatura"
    Public Const TableField_FatturaPA_RifNormativo = "FatturaPA_RifNormativo"

    Private _DBParams As MSSqlServer.DBParams
    ''' <summary>
    ''' Opened once in the constructor and shared by every method, so instances must be disposed to
    ''' release it.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing

    Public Structure DocRifatRiepilogoIVA
        Dim IDDocRifatTestata As Long
        Dim IDAliquotaIVA As Integer
        Dim Imponibile As Decimal
        Dim Imposta As Decimal
        Dim TimeStamp As Object


        ''' <summary>
        ''' The IDs use -1 to mean "not set"; assigning Nothing to a Decimal gives 0.
        ''' </summary>
        Public Sub SetDefault()
            IDDocRifatTestata = -1
            IDAliquotaIVA = -1
            Imponibile = Nothing
            Imposta = Nothing
            TimeStamp = Nothing
        End Sub
    End Structure

    Public Sub AddItem(ByRef Item As DocRifatRiepiloghiIVA.DocRifatRiepilogoIVA)
        Dim SDBSP As New MSSqlServer.SqlDBStoredProc("uspInsDocRifatRiepilogoIVA", "@TimeStampCol", Nothing)

        SDBSP.ParamNames = New String() {
            "@IDDocRifatTestata", "@IDAliquotaIVA", "@Imponibile", "@Imposta", "@TimeStampCol"}

        SDBSP.ParamValues = New Object() {
            Item.IDDocRifatTestata, Item.IDAliquotaIVA, Item.Imponibile, Item.Imposta, Nothing}

        Call New MSSqlServer().ExecStoredProcedure(SDBSP, _DBConn)

        Item.TimeStamp = SDBSP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Removes every summary row of one header in a single statement. The Long ID is formatted
    ''' straight into the SQL as a number.
    ''' </summary>
    Public Sub ClearAllRows(ByVal IDDocRifatTestata As Long)
        Dim SQL As String

        SQL = String.Format("DELETE FROM {0} WHERE IDDocRifatTestata = {1}", TableName, IDDocRifatTestata)

        Call New MSSqlServer().ExecuteNonQuery(SQL, _DBConn)
    End Sub

    ''' <summary>
    ''' Fields that are Nothing or empty select "*". Filter and Sort are appended verbatim only when
    ''' they are not blank. For example, Fields {"Imponibile"} with Filter "IDDocRifatTestata = 5"
    ''' gives "SELECT Imponibile FROM viewDocRifatRiepilogoIVA WHERE IDDocRifatTestata = 5".
    ''' </summary>
    Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing,
                             Optional ByVal Sort As String = Nothing) As DataTable
        Dim strSQL As String
        Dim DT As DataTable

        strSQL = "SELECT {0} FROM {1}"

        If Fields Is Nothing OrElse Fields.Length = 0 Then
            strSQL = String.Format(strSQL, "*", ViewName)
        Else
            strSQL = String.Format(strSQL, String.Join(",", Fields), ViewName)
        End If

        If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then
            strSQL &= " WHERE " & Filter
        End If

        If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then
            strSQL &= " ORDER BY " & Sort
        End If

        DT = New MSSqlServer().GetDataTable(strSQL, _DBConn, {TableField_IDDocRifatTestata, TableField_IDAliquotaIVA})

        DT.TableName = TableName

        Return DT
    End Function

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' The connection is opened here, so an open failure surfaces from New and no instance is
    ''' created.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        _DBParams = DBParams

        Dim MSSQLServer As New MSSqlServer

        _DBConn = MSSQLServer.OpenDBConn(DBParams)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only the first call does any work; later calls find disposedValue set.
        If Not Me.disposedValue Then
            If disposing Then
                ' The connection is closed if it is still open, and released in any state.
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                End If
                _DBConn.Dispose()
                _DBConn = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region
End Class
