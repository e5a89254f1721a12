' Reads and writes rows of the Inventario_Liste table, where each list belongs to an inventory
' through IDInventario. Reads use inline SQL and fill an InventarioLista structure. Inserts,
' updates and deletes go through stored procedures, and the ID and new timestamp that come back
' are copied onto the ByRef item. So an item should hold the TimeStamp from its latest read or
' write before UpdItem or DelItem is called. Item2DataRow and DataRow2Item map the same six
' columns between the structure and a DataRow.
Imports Sydadex.Anag
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Public Class InventarioListe
    Inherits AnagBaseItemWithInt64IDAndStrCode

#Region "Methods"
    Public Function GetItemID(ByVal IDInventario As Long, ByVal Codice As String) As Long

        ' Single quotes in the code are doubled so they stay inside the SQL literal, and a Nothing
        ' code is searched as an empty string.
        Dim sSQL As String = String.Format("SELECT IDListaInv FROM Inventario_Liste WHERE IDInventario = {0} AND Codice = '{1}'", IDInventario, If(Codice, String.Empty).Replace("'", "''"))
        Dim oVal As Object = Me._MSSqlServer.ExecuteScalar(sSQL, Me._DBConn)

        ' No matching row, or a NULL value, gives -1; for example, an unknown code in inventory 5
        ' returns -1.
        If (oVal IsNot Nothing AndAlso Not IsDBNull(oVal)) Then
            Return CType(oVal, Long)
        End If

        Return -1


    End Function

    Public Function GetItem(ByVal IDListaInv As Long) As InventarioLista

        Dim sSQL As String = String.Format("SELECT * FROM Inventario_Liste WHERE IDListaInv = {0}", IDListaInv)
        ' The reader uses a 360-second timeout and is closed below, before the item is returned.
        Dim dr As SqlClient.SqlDataReader = Me._MSSqlServer.ExecuteReader(sSQL, Me._DBConn, CommandBehavior.SingleResult, 360)
        Dim Item As New InventarioLista

        ' Defaults are set first, so when no row matches, the caller gets ID -1 and empty strings.
        Item.SetDefault()

        If (dr.Read()) Then

            Item.ID = CType(dr("IDListaInv"), Long)
            Item.IDInventario = CType(dr("IDInventario"), Long)
            Item.Codice = dr("Codice").ToString
            Item.Descrizione = dr("Descrizione").ToString
            Item.Nota = dr("Nota").ToString
            Item.TimeStamp = dr("TimeStampCol")

        End If

        dr.Close()

        Return Item

    End Function

    Public Sub AddItem(ByRef Item As InventarioLista)

        ' The last two arguments name the output parameters that are later read back as
        ' TimeStampFieldValue and IDFieldValue.
        Dim spc As New MSSqlServer.SqlDBStoredProc("uspInsListaInventario", "@TimeStampCol", "@IDListaInv")

        spc.ParamNames = {"@IDInventario", "@Codice", "@Descrizione", "@Nota", "@TimeStampCol", "@IDListaInv"}
        ' Nothing and -1L are placeholders for the two output parameters, and the values must stay
        ' in the same order as the names above.
        spc.ParamValues = {Item.IDInventario, Item.Codice, Item.Descrizione, Item.Nota, Nothing, -1L}

        Me._MSSqlServer.ExecStoredProcedure(spc, Me._DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.ID = CType(spc.IDFieldValue, Long)
        Item.TimeStamp = spc.TimeStampFieldValue


        ' When no code was supplied, the code stored for the new ID is read back so that the item
        ' matches the row.
        If String.IsNullOrEmpty(Item.Codice) Then
            Item.Codice = GetItemCode(Item.ID)
        End If

        Log.WriteSPLog(Log.LevelType.INFO, Log.LoggerType.APPLICATION, "AddItem ListeInventario", spc.ParamNames, spc.ParamValues, Nothing)


    End Sub

    Public Sub UpdItem(ByRef Item As InventarioLista)

        Dim spc As New MSSqlServer.SqlDBStoredProc("uspUpdListaInventario", "@TimeStampCol", Nothing)

        spc.ParamNames = {"@IDListaInv", "@IDInventario", "@Codice", "@Descrizione", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' The item's current TimeStamp is sent as the original, and the new one is read back below
        ' so that later updates and deletes send it.
        spc.ParamValues = {Item.ID, Item.IDInventario, Item.Codice, Item.Descrizione, Item.Nota, Item.TimeStamp, Nothing}

        Me._MSSqlServer.ExecStoredProcedure(spc, Me._DBConn, MSSqlServer.ReturnValueType.None, 360)

        Item.TimeStamp = spc.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.INFO, Log.LoggerType.APPLICATION, "UpdItem ListeInventario", spc.ParamNames, spc.ParamValues, Nothing)

    End Sub

    Public Sub DelItem(ByRef Item As InventarioLista)

        Dim spc As New MSSqlServer.SqlDBStoredProc("uspDelListaInventario", Nothing, Nothing)

        spc.ParamNames = {"@IDListaInv", "@TimeStampCol"}
        spc.ParamValues = {Item.ID, Item.TimeStamp}

        Me._MSSqlServer.ExecStoredProcedure(spc, Me._DBConn, MSSqlServer.ReturnValueType.None, 360)

        Log.WriteSPLog(Log.LevelType.INFO, Log.LoggerType.APPLICATION, "DelItem ListeInventario", spc.ParamNames, spc.ParamValues, Nothing)

    End Sub

    Public Shared Sub Item2DataRow(ByVal Item As InventarioLista, ByRef ItemRow As DataRow)

        ' The column names must match those read in GetItem and DataRow2Item.
        ItemRow("IDListaInv") = Item.ID
        ItemRow("IDInventario") = Item.IDInventario
        ItemRow("Codice") = Item.Codice
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow("Nota") = Item.Nota
        ItemRow("TimeStampCol") = Item.TimeStamp

    End Sub

    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow) As InventarioLista

        Dim Item As New InventarioLista

        Item.SetDefault()

        ' CType fails if the ID columns hold DBNull; ToString turns NULL text into an empty
        ' string.
        Item.ID = CType(ItemRow("IDListaInv"), Long)
        Item.IDInventario = CType(ItemRow("IDInventario"), Long)
        Item.Codice = ItemRow("Codice").ToString
        Item.Descrizione = ItemRow("Descrizione").ToString
        Item.Nota = ItemRow("Nota").ToString
        Item.TimeStamp = ItemRow("TimeStampCol")

        Return Item

    End Function

    Public Function CheckItem(ByRef Item As InventarioLista) As CheckItemResult

        ' Only the description is required, and both Nothing and empty fail the check.
        If String.IsNullOrEmpty(Item.Descrizione) Then
            Return CheckItemResult.DescrizioneObbligatoria
        End If

        Return CheckItemResult.OK

    End Function

    Public Sub ClearAllRows(ByVal IDInventario As Long)

        ' All lists of the inventory are removed in one statement with a 30-second timeout, and
        ' the deletion is not logged.
        Dim sSQL = String.Format("DELETE FROM Inventario_Liste WHERE IDInventario = {0}", IDInventario)
        Me._MSSqlServer.ExecuteNonQuery(sSQL, Me._DBConn, 30)

    End Sub

#End Region

#Region "Constructor"

    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

        ' Passes the table, ID column, code column and key columns to the base class.
        MyBase.New(DBParams, "Inventario_Liste", "Inventario_Liste", "IDListaInv", "Codice", New String() {"IDListaInv"})

    End Sub

#End Region

#Region "Structures"

    Public Structure InventarioLista

        Dim ID As Long
        Dim IDInventario As Long
        Dim Codice As String
        Dim Descrizione As String
        Dim Nota As String
        Dim TimeStamp As Object

        Sub SetDefault()

            ' -1 marks an item that has no row in the database yet.
            Me.ID = -1
            Me.IDInventario = -1
            Me.Codice = String.Empty
            Me.Descrizione = String.Empty
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing

        End Sub

    End Structure

    Public Enum CheckItemResult As Integer

        OK = 0
        DescrizioneObbligatoria

    End Enum
#End Region

End Class
