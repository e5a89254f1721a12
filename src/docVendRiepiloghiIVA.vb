' Maintains the per-rate summary rows of a sales document, each identified by IDDocVendTestata and
' IDAliquotaIVA. Rows are added one at a time through a stored procedure, removed all at once for
' a header, and listed from viewDocVendRiepilogoIVA as a DataTable. Each instance opens its own
' connection in New and closes it in Dispose. Every method uses that connection, so none of them
' may be called after Dispose.
Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer
Imports Sydadex.Base

Public Class DocVendRiepiloghiIVA
    Implements IDisposable

    ''' <summary>
    ''' Owned by this instance: opened in New, then closed, disposed and cleared in Dispose.
    ''' </summary>
    Private _DBConn As SqlConnection = Nothing
    Private disposedValue As Boolean

    Public Structure DocVendRiepilogoIVA
        Public IDDocVendTestata As Long
        Public IDAliquotaIVA As Integer
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public TimeStamp As Object

        Public Sub SetDefault()
            Me.IDDocVendTestata = -1
            Me.IDAliquotaIVA = -1
            Me.Imponibile = 0
            Me.Imposta = 0
            Me.TimeStamp = Nothing
        End Sub
    End Structure

    ''' <summary>
    ''' Inserts one summary row and stores the returned timestamp in the caller's structure. A new
    ''' MSSqlServer helper is created for each call, but all of them share _DBConn.
    ''' </summary>
    Public Overloads Sub AddItem(ByRef Item As DocVendRiepiloghiIVA.DocVendRiepilogoIVA)
        Dim SP As MSSqlServer.SqlDBStoredProc

        SP = New MSSqlServer.SqlDBStoredProc("uspInsDocVendRiepilogoIVA", "@TimeStampCol")
        SP.ParamNames = New String() {"@IDDocVendTestata", _
                                      "@IDAliquotaIVA", _
                                      "@Imponibile", _
                                      "@Imposta", _
                                      "@TimeStampCol"}
        SP.ParamValues = New Object() {Item.IDDocVendTestata, _
                                        Item.IDAliquotaIVA, _
                                        Item.Imponibile, _
                                        Item.Imposta, _
                                        Nothing}

        Dim DBMSSqlServer As New MSSqlServer
        DBMSSqlServer.ExecStoredProcedure(SP, _DBConn, , 360)

        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Deletes every summary row of the header. A header with no rows just affects zero rows.
    ''' </summary>
    Public Sub ClearAllRows(ByVal IDDocVendTestata As Long)
        Dim SQL As String = String.Format("DELETE FROM {0} WHERE {1} = {2}", _
                                          "DocVendRiepilogoIVA", _
                                          "IDDocVendTestata", IDDocVendTestata)
        Dim DBMSSqlServer As New MSSqlServer
        DBMSSqlServer.ExecuteNonQuery(SQL, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Builds the query from its parts. Fields are joined with commas, or * is used when none are
    ''' given. Filter and Sort are appended as written, and only when they are not blank. For
    ''' example, Fields {"IDAliquotaIVA","Imposta"} with Filter "IDDocVendTestata = 7" gives SELECT
    ''' IDAliquotaIVA,Imposta FROM viewDocVendRiepilogoIVA WHERE IDDocVendTestata = 7.
    ''' </summary>
    Public Function ItemList( _
                Optional ByVal Fields() As String = Nothing, _
                Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing _
          ) As DataTable
        Dim SQL As String = "SELECT {0} FROM {1}"
        Dim DT As DataTable
        Dim DBMSSqlServer As MSSqlServer

        If (Fields Is Nothing) OrElse (Fields.Length = 0) Then
            SQL = String.Format(SQL, "*", _
                                "viewDocVendRiepilogoIVA")
        Else
            SQL = String.Format(SQL, String.Join(",", Fields), _
                                "viewDocVendRiepilogoIVA")
        End If
        If (Filter IsNot Nothing) AndAlso (Not Filter.Trim.Equals(String.Empty)) Then
            SQL = SQL & " WHERE " & Filter
        End If
        If (Sort IsNot Nothing) AndAlso (Not Sort.Trim.Equals(String.Empty)) Then
            SQL = SQL & " ORDER BY " & Sort
        End If

        DBMSSqlServer = New MSSqlServer
        DT = DBMSSqlServer.GetDataTable(SQL, _DBConn, _
                                        {"IDDocVendTestata", "IDAliquotaIVA"}, 360)
        DT.TableName = "DocVendRiepilogoIVA"

        Return DT
    End Function

    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        _DBConn = New MSSqlServer().OpenDBConn(DBParams, 400, 120)
    End Sub

#Region " IDisposable Support "
    ' Falso rilevamento di chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The disposedValue check makes a second Dispose do nothing. The connection is closed only
        ' if it is open, then disposed. The flag is set even when disposing is False.
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                End If
                _DBConn.Dispose()
                _DBConn = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' Questo codice è aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Non modificare questo codice. Inserire il codice di pulitura in Dispose(ByVal disposing As Boolean).
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class
