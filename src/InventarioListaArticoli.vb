' Manages the article lines of an inventory list. GetItem reads one line, with its article, unit,
' department and category details, from viewInventario_Lista_Articoli, while writes go through
' stored procedures that return the new ID and the row timestamp. Lines can also be handled as
' DataRows: ItemList adds a computed line amount, and Item2DataRow and DataRow2Item copy data
' between a row and the InventarioListaArticolo structure. AddItems and ClearAllRows act on a
' whole list at once. As with single lines, the TimeStamp from each write must be kept for the
' next update or delete.
Imports Sydadex.Shared
Imports Sydadex.Shared.Log
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Base.Enumerati
Imports System.Data.SqlClient

Public Class InventarioListaArticoli
    Inherits Sydadex.Anag.AnagBase

    ''' <summary>
    ''' One line of an inventory list. The fields under Join are read from the view only, and
    ''' AddItem and UpdItem never send them.
    ''' </summary>
    Public Structure InventarioListaArticolo
        Public ID As Int64
        Public IDListaInv As Int64
        Public IDArt As Integer
        Public NumRiga As Integer
        Public CodCassa As String
        Public CodLetturaTerm As String
        Public QtaConf As Decimal
        Public IDUnitaMisuraConf As Integer
        Public Descrizione As String
        Public AliquotaIVA As Decimal
        Public Quantita As Decimal
        Public PrezzoAcq As Decimal
        Public PrezzoVendIvato As Decimal
        Public Nota As String
        Public TimeStamp As Object

        'Join
        Public CodArt As String
        Public CodStatoArt As Articolo_CodStato
        Public DescStatoArt As String
        Public SiglaUnitaMisuraConf As String
        Public CodRepartoCassa As Integer
        Public DescrRepartoCassa As String

        Public CodCategoria As String
        Public DescrCategoria As String
        Public CodClasse As String
        Public DescrClasse As String
        Public CodSottoClasse As String
        Public DescrSottoClasse As String

        ''' <summary>
        ''' ID -1 marks a line not yet stored. CodStatoArt defaults to Proposto, and DataRow2Item
        ''' leaves that default in place because it does not read the field.
        ''' </summary>
        Public Sub SetDefault()

            ID = -1
            IDListaInv = -1
            IDArt = -1
            NumRiga = -1
            CodCassa = String.Empty
            CodLetturaTerm = String.Empty
            QtaConf = 0
            IDUnitaMisuraConf = -1
            Descrizione = String.Empty
            AliquotaIVA = 0
            Quantita = 0
            PrezzoAcq = 0
            PrezzoVendIvato = 0
            Nota = String.Empty
            TimeStamp = Nothing

            CodArt = String.Empty
            CodStatoArt = Articolo_CodStato.Proposto
            DescStatoArt = String.Empty
            SiglaUnitaMisuraConf = String.Empty
            CodRepartoCassa = -1
            DescrRepartoCassa = String.Empty

            CodCategoria = String.Empty
            DescrCategoria = String.Empty
            CodClasse = String.Empty
            DescrClasse = String.Empty
            CodSottoClasse = String.Empty
            DescrSottoClasse = String.Empty

        End Sub

    End Structure

    ''' <summary>
    ''' When no row matches, the SetDefault values are returned with ID -1. Note that the view
    ''' column DescrStatoArt fills the field DescStatoArt.
    ''' </summary>
    Public Function GetItem(IDArtListaInv As Int64) As InventarioListaArticolo

        Dim sql As String
        Dim r As SqlDataReader
        Dim item As InventarioListaArticolo

        sql = String.Format("SELECT * FROM viewInventario_Lista_Articoli WHERE IDArtListaInv = {0}",
                             IDArtListaInv)

        r = _MSSqlServer.ExecuteReader(sql, _DBConn, CommandBehavior.SingleResult)

        item = New InventarioListaArticolo
        item.SetDefault()

        If r.Read Then

            item.ID = CLng(r("IDArtListaInv"))
            item.IDListaInv = CLng(r("IDListaInv"))
            item.IDArt = CInt(r("IDArt"))
            item.NumRiga = CInt(r("NumRiga"))
            item.CodCassa = r("CodCassa").ToString
            item.CodLetturaTerm = r("CodLetturaTerm").ToString
            item.QtaConf = CDec(r("QtaConf"))
            item.IDUnitaMisuraConf = CInt(r("IDUnitaMisuraConf"))
            item.Descrizione = r("Descrizione").ToString
            item.AliquotaIVA = CDec(r("AliquotaIVA"))
            item.Quantita = CDec(r("Quantita"))
            item.PrezzoAcq = CDec(r("PrezzoAcq"))
            item.PrezzoVendIvato = CDec(r("PrezzoVendIvato"))
            item.Nota = r("Nota").ToString
            item.TimeStamp = r("TimeStampCol")

            item.CodArt = r("CodArt").ToString
            item.CodStatoArt = CType(CShort(r("CodStatoArt")), Articolo_CodStato)
            item.DescStatoArt = r("DescrStatoArt").ToString
            item.SiglaUnitaMisuraConf = r("SiglaUnitaMisuraConf").ToString
            item.CodRepartoCassa = CInt(r("CodRepartoCassa"))
            item.DescrRepartoCassa = r("DescrRepartoCassa").ToString

            item.CodCategoria = r("CodCategoria").ToString
            item.DescrCategoria = r("DescrCategoria").ToString
            item.CodClasse = r("CodClasse").ToString
            item.DescrClasse = r("DescrClasse").ToString
            item.CodSottoClasse = r("CodSottoClasse").ToString
            item.DescrSottoClasse = r("DescrSottoClasse").ToString

        End If

        r.Close()

        Return item

    End Function

    Public Sub AddItems(IDPuntoVendita As Integer, IDClusterPrezzi As Integer, DataInventario As Date, IDListaInv As Int64, IDsArt As String)

        Dim SP As New SqlDBStoredProc("uspInsArtsListaInventario")

        SP.ParamNames = {"@IDPV", "@IDClusterPrezzi", "@DataInventario", "@IDListaInv", "@IDArts"}
        SP.ParamValues = {IDPuntoVendita, IDClusterPrezzi, DataInventario, IDListaInv, IDsArt}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn)

        Log.WriteSPLog(LevelType.DEBUG, LoggerType.File, "ArticoliListaInventario AddItems", SP.ParamNames, SP.ParamValues)

    End Sub

    ''' <summary>
    ''' Inserts one line and writes the generated IDArtListaInv and timestamp back into the caller's
    ''' structure; Nothing and -1 fill the two output parameters named in the constructor. Unlike
    ''' Inventari.AddItem, nothing else is read back, so a NumRiga of -1 stays -1 in the structure.
    ''' </summary>
    Public Sub AddItem(ByRef Item As InventarioListaArticolo)

        Dim SP As New SqlDBStoredProc("uspInsArtListaInventario", "@TimeStampCol", "@IDArtListaInv")

        SP.ParamNames = {"@IDListaInv", "@IDArt", "@NumRiga", "@CodCassa", "@CodLetturaTerm", "@QtaConf", "@IDUnitaMisuraConf", "@Descrizione", "@AliquotaIVA",
                         "@Quantita", "@PrezzoAcq", "@PrezzoVendIvato", "@Nota", "@TimeStampCol", "@IDArtListaInv"}
        SP.ParamValues = {Item.IDListaInv, Item.IDArt, Item.NumRiga, Item.CodCassa, Item.CodLetturaTerm, Item.QtaConf, Item.IDUnitaMisuraConf, Item.Descrizione, Item.AliquotaIVA,
                         Item.Quantita, Item.PrezzoAcq, Item.PrezzoVendIvato, Item.Nota, Nothing, -1L}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn)

        Item.ID = CLng(SP.IDFieldValue)
        Item.TimeStamp = SP.TimeStampFieldValue

        Log.WriteSPLog(LevelType.DEBUG, LoggerType.File, "ArticoliListaInventario AddItem", SP.ParamNames, SP.ParamValues)

    End Sub

    Public Sub UpdItem(ByRef Item As InventarioListaArticolo)

        Dim SP As New SqlDBStoredProc("uspUpdArtListaInventario", "@TimeStampCol")

        SP.ParamNames = {"@IDArtListaInv", "@IDListaInv", "@IDArt", "@NumRiga", "@CodCassa", "@CodLetturaTerm", "@QtaConf", "@IDUnitaMisuraConf", "@Descrizione", "@AliquotaIVA",
                         "@Quantita", "@PrezzoAcq", "@PrezzoVendIvato", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        SP.ParamValues = {Item.ID, Item.IDListaInv, Item.IDArt, Item.NumRiga, Item.CodCassa, Item.CodLetturaTerm, Item.QtaConf, Item.IDUnitaMisuraConf, Item.Descrizione, Item.AliquotaIVA,
                         Item.Quantita, Item.PrezzoAcq, Item.PrezzoVendIvato, Item.Nota, Item.TimeStamp, Nothing}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn)

        Item.TimeStamp = SP.TimeStampFieldValue

        Log.WriteSPLog(LevelType.DEBUG, LoggerType.File, "ArticoliListaInventario UpdItem", SP.ParamNames, SP.ParamValues)

    End Sub

    ''' <summary>
    ''' Sends only the line ID and its timestamp, and leaves the structure unchanged.
    ''' </summary>
    Public Sub DelItem(ByRef Item As InventarioListaArticolo)

        Dim SP As New SqlDBStoredProc("uspDelArtListaInventario")

        SP.ParamNames = {"@IDArtListaInv", "@TimeStampCol"}
        SP.ParamValues = {Item.ID, Item.TimeStamp}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn)

        Log.WriteSPLog(LevelType.DEBUG, LoggerType.File, "ArticoliListaInventario DelItem", SP.ParamNames, SP.ParamValues)

    End Sub

    ''' <summary>
    ''' Declared Overloads with the same signature as the base method, so it hides AnagBase.ItemList
    ''' by signature. The extra column appears only when the call goes through a reference typed as
    ''' InventarioListaArticoli, not through an AnagBase reference.
    ''' </summary>
    Public Overloads Function ItemList(Optional Fields() As String = Nothing, Optional Filter As String = Nothing,
                                       Optional Sort As String = Nothing, Optional PrimayKey() As String = Nothing,
                                       Optional DataTableName As String = Nothing) As DataTable

        Dim t As DataTable

        t = MyBase.ItemList(Fields, Filter, Sort, PrimayKey, DataTableName)

        ' ImportoRiga is an expression column that ADO.NET computes and keeps current as Quantita
        ' or PrezzoAcq change; for example, Quantita 3 and PrezzoAcq 2.50 give 7.50. When Fields
        ' lists a subset of columns it must include both source columns, or adding the expression
        ' column fails.
        t.Columns.Add(New DataColumn("ImportoRiga", GetType(Decimal), "Quantita * PrezzoAcq"))

        Return t

    End Function

    ''' <summary>
    ''' Copies the structure into an existing row, such as one from ItemList, which must already
    ''' have every column named here. A missing column makes the indexer throw. Every joined field
    ''' except CodStatoArt is written.
    ''' </summary>
    Public Shared Sub Item2DataRow(Item As InventarioListaArticolo, ByRef ItemRow As DataRow)

        ItemRow("IDArtListaInv") = Item.ID
        ItemRow("IDListaInv") = Item.IDListaInv
        ItemRow("IDArt") = Item.IDArt
        ItemRow("NumRiga") = Item.NumRiga
        ItemRow("CodCassa") = Item.CodCassa
        ItemRow("CodLetturaTerm") = Item.CodLetturaTerm
        ItemRow("QtaConf") = Item.QtaConf
        ItemRow("IDUnitaMisuraConf") = Item.IDUnitaMisuraConf
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow("AliquotaIVA") = Item.AliquotaIVA
        ItemRow("Quantita") = Item.Quantita
        ItemRow("PrezzoAcq") = Item.PrezzoAcq
        ItemRow("PrezzoVendIvato") = Item.PrezzoVendIvato
        ItemRow("Nota") = Item.Nota
        ItemRow("TimeStampCol") = Item.TimeStamp

        ItemRow("CodArt") = Item.CodArt
        ItemRow("DescrStatoArt") = Item.DescStatoArt
        ItemRow("SiglaUnitaMisuraConf") = Item.SiglaUnitaMisuraConf
        ItemRow("CodRepartoCassa") = Item.CodRepartoCassa
        ItemRow("DescrRepartoCassa") = Item.DescrRepartoCassa

        ItemRow("CodCategoria") = Item.CodCategoria
        ItemRow("DescrCategoria") = Item.DescrCategoria
        ItemRow("CodClasse") = Item.CodClasse
        ItemRow("DescrClasse") = Item.DescrClasse
        ItemRow("CodSottoClasse") = Item.CodSottoClasse
        ItemRow("DescrSottoClasse") = Item.DescrSottoClasse

    End Sub

    ''' <summary>
    ''' Reads back only the stored columns. The joined fields keep their SetDefault values, so
    ''' CodArt and the descriptions are empty even when the row holds them. CLng, CInt and CDec
    ''' throw on DBNull, so those columns must be filled.
    ''' </summary>
    Public Shared Function DataRow2Item(ItemRow As DataRow) As InventarioListaArticolo

        Dim item As InventarioListaArticolo

        item = New InventarioListaArticolo
        item.SetDefault()

        item.ID = CLng(ItemRow("IDArtListaInv"))
        item.IDListaInv = CLng(ItemRow("IDListaInv"))
        item.IDArt = CInt(ItemRow("IDArt"))
        item.NumRiga = CInt(ItemRow("NumRiga"))
        item.CodCassa = ItemRow("CodCassa").ToString
        item.CodLetturaTerm = ItemRow("CodLetturaTerm").ToString
        item.QtaConf = CDec(ItemRow("QtaConf"))
        item.IDUnitaMisuraConf = CInt(ItemRow("IDUnitaMisuraConf"))
        item.Descrizione = ItemRow("Descrizione").ToString
        item.AliquotaIVA = CDec(ItemRow("AliquotaIVA"))
        item.Quantita = CDec(ItemRow("Quantita"))
        item.PrezzoAcq = CDec(ItemRow("PrezzoAcq"))
        item.PrezzoVendIvato = CDec(ItemRow("PrezzoVendIvato"))
        item.Nota = ItemRow("Nota").ToString
        item.TimeStamp = ItemRow("TimeStampCol")

        Return item

    End Function

    ''' <summary>
    ''' Removes every line of the list with a direct DELETE, without timestamps or logging. Any
    ''' timestamps callers still hold for those lines no longer match a row.
    ''' </summary>
    Public Sub ClearAllRows(IDListaInv As Int64)

        Dim SQL As String

        SQL = String.Format("DELETE FROM Inventario_Lista_Articoli WHERE IDListaInv = {0}",
                            IDListaInv)

        _MSSqlServer.ExecuteNonQuery(SQL, _DBConn)

    End Sub

    ''' <summary>
    ''' No separate ID column is passed, unlike Inventari. The key given to the base is IDListaInv
    ''' plus NumRiga, not the IDArtListaInv identity that GetItem, UpdItem and DelItem use.
    ''' </summary>
    Public Sub New(DBParams As DBParams)
        MyBase.New(DBParams, "Inventario_Lista_Articoli", "viewInventario_Lista_Articoli", {"IDListaInv", "NumRiga"})
    End Sub

End Class
