' Inserts detail rows of EDrawer transactions through a stored procedure and deletes all details
' of one transaction with a direct DELETE. Each EDrawerTransactionDetail links to its parent
' through IDEDrawerTrans, the ID that EDrawerTransactions.AddItem returns. The base class is keyed
' on IDEDrawerTrans together with CodTipo.
Imports Sydadex.Anag

Imports Sydadex.DB.SqlServer
Imports Sydadex.Settings
Imports Sydadex.Base.Enumerati

Public Class EDrawerTransactionDetails

  Inherits AnagBase

  Public Class EDrawerTransactionDetail
    Private _IDEDrawerTrans As Int64 = -1
    Public Property IDEDrawerTrans() As Int64
      Get
        Return _IDEDrawerTrans
      End Get
      Set(ByVal value As Int64)
        _IDEDrawerTrans = value
      End Set
    End Property

    Public Tipo As EDrawerTransactionDetails_Tipo = EDrawerTransactionDetails_Tipo.Nessuno
    ''' <summary>
    ''' Each count is sent unchanged as the parameter with the same suffix.
    ''' </summary>
    Public Qta00001 As Integer = 0
    Public Qta00002 As Integer = 0
    Public Qta00005 As Integer = 0
    Public Qta00010 As Integer = 0
    Public Qta00020 As Integer = 0
    Public Qta00050 As Integer = 0
    Public Qta00100 As Integer = 0
    Public Qta00200 As Integer = 0
    Public Qta00500 As Integer = 0
    Public Qta01000 As Integer = 0
    Public Qta02000 As Integer = 0
    Public Qta05000 As Integer = 0
    Public Qta10000 As Integer = 0
    Public Qta20000 As Integer = 0
    Public Qta50000 As Integer = 0
    Public TimeStamp As Object = Nothing
    ''' <summary>
    ''' AddItem does not send ValTotale, so this class never writes it.
    ''' </summary>
    Public ValTotale As Decimal = 0
  End Class

  Public Sub AddItem(ByRef Item As EDrawerTransactionDetail)
    Dim SP As New MSSqlServer.SqlDBStoredProc("uspInsEDrawerTransDet", "@TimeStampCol", Nothing)
    With SP

      ' Names and values are matched by position: 17 inputs plus the TimeStamp output, whose
      ' Nothing value only fills its slot.
      .ParamNames = {"@IDEDrawerTrans", "@CodTipo",
                     "@Qta00001", "@Qta00002", "@Qta00005", "@Qta00010", "@Qta00020",
                     "@Qta00050", "@Qta00100", "@Qta00200", "@Qta00500", "@Qta01000",
                     "@Qta02000", "@Qta05000", "@Qta10000", "@Qta20000", "@Qta50000",
                     "@TimeStampCol"}

      .ParamValues = {Item.IDEDrawerTrans, Item.Tipo.ToString("D"),
                      Item.Qta00001, Item.Qta00002, Item.Qta00005, Item.Qta00010, Item.Qta00020,
                      Item.Qta00050, Item.Qta00100, Item.Qta00200, Item.Qta00500, Item.Qta01000,
                      Item.Qta02000, Item.Qta05000, Item.Qta10000, Item.Qta20000, Item.Qta50000,
                      Nothing}
    End With

    _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    ' No ID is read back, because the detail is identified by its parent ID and type; only
    ' TimeStamp is refreshed.
    Item.TimeStamp = SP.TimeStampFieldValue

    [Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Db, _
                            "EDrawerTransactionDetails AddItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Sub Clear(ByVal IDEDrawerTrans As Int64)
    ' Removes every detail of one transaction, whatever its Tipo.
    Dim Query As String = String.Format("DELETE FROM EDrawerTransDet WHERE IDEDrawerTrans = {0}", IDEDrawerTrans)

    _MSSqlServer.ExecuteNonQuery(Query, _DBConn, 30)
  End Sub

  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, "EDrawerTransDet", "viewEDrawerTransDet", {"IDEDrawerTrans", "CodTipo"})
  End Sub

End Class
