' Writes EDrawer transaction rows through stored procedures and deletes one drawer's rows for a
' single day with a direct DELETE. The nested EDrawerTransaction carries the row. AddItem fills in
' its ID and TimeStamp from the procedure's outputs, UpdItem refreshes TimeStamp, and DelItem
' sends back both values. An item must therefore come from AddItem, or be loaded with ID and
' TimeStamp, before it is updated or deleted. Each procedure call is logged at debug level with
' its parameter names and values.
Imports Sydadex.Anag

Imports Sydadex.DB.SqlServer
Imports Sydadex.Settings
Imports Sydadex.Base.Enumerati

Public Class EDrawerTransactions

  Inherits AnagBaseItemWithInt64IDAndIntCode

  Public Class EDrawerTransaction

    ''' <summary>
    ''' -1 marks an item that has not been inserted yet; AddItem replaces it with the ID the
    ''' procedure returns.
    ''' </summary>
    Public Property ID() As Int64 = -1

    Public Property Codice() As Integer = -1

    Public Property Tipo As EDrawerTransaction_Tipo = EDrawerTransaction_Tipo.Nessuno

    Public Property IDEDrawer As Integer = -1

    Public Property Inizio As Date = #1/1/1900#

    Public Property Fine As Date = #1/1/1900#

    Public Property ValRichiesti As Decimal = 0

    Public Property ValInseriti As Decimal = 0

    Public Property ValErogati As Decimal = 0

    Public Property ValNonErogati As Decimal = 0

    ''' <summary>
    ''' Row version returned by insert and update and sent back by UpdItem and DelItem; it stays
    ''' Nothing until AddItem runs.
    ''' </summary>
    Public Property TimeStamp As Object = Nothing
  End Class

  Public Sub AddItem(ByRef Item As EDrawerTransaction)
    ' The two names after the procedure name are the parameters whose results are read back as
    ' TimeStampFieldValue and IDFieldValue once the procedure has run.
    Dim SP As New MSSqlServer.SqlDBStoredProc("uspInsEDrawerTrans", "@TimeStampCol", "@IDEDrawerTrans")
    With SP

      ' ParamNames and ParamValues are matched by position, so both arrays must keep the same
      ' order and length.
      .ParamNames = {"@Codice", "@CodTipo", "@IDEDrawer", "@Inizio", "@Fine",
                     "@ValRichiesti", "@ValInseriti", "@ValErogati", "@ValNonErogati",
                     "@TimeStampCol", "@IDEDrawerTrans"}

      ' ToString("D") sends the enum's numeric value as a string; Nothing and -1 only fill the two
      ' output slots.
      .ParamValues = {Item.Codice, Item.Tipo.ToString("D"), Item.IDEDrawer, Item.Inizio, Item.Fine,
                      Item.ValRichiesti, Item.ValInseriti, Item.ValErogati, Item.ValNonErogati,
                      Nothing, -1}
    End With

    _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    Item.ID = CLng(SP.IDFieldValue)
    Item.TimeStamp = SP.TimeStampFieldValue

    [Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Db, _
                            "EDrawerTransactions AddItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Sub UpdItem(ByRef Item As EDrawerTransaction)
    Dim SP As New MSSqlServer.SqlDBStoredProc("uspUpdEDrawerTrans", "@TimeStampCol", Nothing)
    With SP

      .ParamNames = {"@IDEDrawerTrans", "@Codice", "@CodTipo", "@IDEDrawer", "@Inizio", "@Fine",
                     "@ValRichiesti", "@ValInseriti", "@ValErogati", "@ValNonErogati",
                     "@OriginalTimeStampCol", "@TimeStampCol"}

      ' The stored TimeStamp goes in as @OriginalTimeStampCol and the new one comes back through
      ' @TimeStampCol, replacing Item.TimeStamp.
      .ParamValues = {Item.ID, Item.Codice, Item.Tipo.ToString("D"), Item.IDEDrawer, Item.Inizio, Item.Fine,
                      Item.ValRichiesti, Item.ValInseriti, Item.ValErogati, Item.ValNonErogati,
                      Item.TimeStamp, Nothing}
    End With

    _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    Item.TimeStamp = SP.TimeStampFieldValue

    [Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Db, _
                            "EDrawerTransactions UpdItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Sub DelItem(ByRef Item As EDrawerTransaction)
    Dim SP As New MSSqlServer.SqlDBStoredProc("uspDelEDrawerTrans", Nothing, Nothing)
    With SP

      .ParamNames = {"@IDEDrawerTrans", "@TimeStampCol"}
      .ParamValues = {Item.ID, Item.TimeStamp}
    End With

    _MSSqlServer.ExecStoredProcedure(SP, _DBConn, MSSqlServer.ReturnValueType.None, 360)

    [Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Db, _
                            "EDrawerTransactions DelItem", SP.ParamNames, SP.ParamValues, Nothing)

  End Sub

  Public Sub Clear(ByVal IDEDrawer As Integer, ByVal Data As Date)
    ' Only the date part of Data is formatted, so for any day the range runs from 'yyyyMMdd' to
    ' 'yyyyMMdd 23:59:59' of that same day, matching that drawer's rows whose Inizio falls on it.
    Dim Query As String = String.Format("DELETE FROM EDrawerTrans WHERE IDEDrawer = {0} AND Inizio BETWEEN '{1:yyyyMMdd}' AND '{2:yyyyMMdd 23:59:59}'", IDEDrawer, Data, Data)

    _MSSqlServer.ExecuteNonQuery(Query, _DBConn, 30)
  End Sub

  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    MyBase.New(DBParams, "EDrawerTrans", "viewEDrawerTrans", "IDEDrawerTrans", "Codice", {"IDEDrawerTrans"})
  End Sub

End Class
