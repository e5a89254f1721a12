' Stores, reads, validates and converts the lines of a DocRifat document, each identified by
' header ID plus NumRiga. Saves go through stored procedures that exchange a timestamp. AddItem
' receives a new timestamp, UpdItem sends the one the item holds as @OriginalTimeStampCol and
' keeps the one returned, and DelItem sends the held one; each of these writes a log entry.
' GetItem, GetNumRiga and ItemList read through the single connection opened by the constructor.
' CheckItem screens a line before saving, while Item2DataRow and DataRow2Item move a line between
' the structure and a DataRow shaped like the view, including lookup columns the procedures never
' receive.
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared
Imports System.Globalization

Public Class DocRifatRighe
    Implements IDisposable

    ''' <summary>
    ''' Writes, GetItem and ClearAllRows use the table; GetNumRiga and ItemList read the view.
    ''' </summary>
    Public Const TableName = "DocRifatRighe"
    Public Const ViewName = "viewDocRifatRighe"

    Public Const TableField_IDDocRifatTestata = "IDDocRifatTestata"
    Public Const TableField_NumRiga = "NumRiga"
    Public Const TableField_CodTipo = "CodTipo"
    Public Const TableField_IDArt = "IDArt"
    Public Const TableField_Descrizione = "Descrizione"
    Public Const TableField_IDUnitaMisura = "IDUnitaMisura"
    Public Const TableField_CodAliquotaIVA = "CodAliquotaIVA"
    Public Const TableField_AliquotaIVA = "AliquotaIVA"
    Public Const TableField_Prezzo = "Prezzo"
    Public Const TableField_ScontoVal = "ScontoVal"
    Public Const TableField_ScontoPerc = "ScontoPerc"
    Public Const TableField_CostoAggVal = "CostoAggVal"
    Public Const TableField_CostoAggPerc = "CostoAggPerc"
    Public Const TableField_PrezzoNetto = "PrezzoNetto"
    Public Const TableField_Quantita = "Quantita"
    Public Const TableField_QtaMisura = "QtaMisura"
    Public Const TableField_Imponibile = "Imponibile"
    Public Const TableField_Imposta = "Imposta"
    Public Const TableField_IDDocRifatTestataRif = "IDDocRifatTestataRif"
    Public Const TableField_NumRigaRif = "NumRigaRif"
    Public Const TableField_Nota = "Nota"
    Public Const TableField_CodOmaggio = "CodOmaggio"
    Public Const TableField_TimeStampCol = "TimeStampCol"
    Public Const TableField_Totale = "Totale"

    ''' <summary>
    ''' These columns are not procedure parameters. Item2DataRow fills them in a DataRow,
    ''' DataRow2Item reads CodArt and CodTipoVendArt back, and GetNumRiga filters the view on
    ''' CodArt.
    ''' </summary>
    Public Const TableField_SiglaUnitaMisura = "SiglaUnitaMisura"
    Public Const TableField_UnitaMisuraFLImballo = "UnitaMisuraFLImballo"
    Public Const TableField_CodArt = "CodArt"
    Public Const TableField_CodTipoVendArt = "CodTipoVendArt"

    ''' <summary>
    ''' Column captions for display. ControlChars.CrLf splits a caption over two lines, for example
    ''' "Sconto" above "Valore".
    ''' </summary>
    Public Const CaptionField_CodArt = "Cod. Art."
    Public Const CaptionField_Descrizione = "Descrizione"
    Public Const CaptionField_SiglaUnitaMisura = "Unità" & ControlChars.CrLf & "Misura"
    Public Const CaptionField_AliquotaIVA = "Aliquota" & ControlChars.CrLf & "I.V.A."
    Public Const CaptionField_Prezzo = "Prezzo"
    Public Const CaptionField_CostoAggVal = "Costo Agg." & ControlChars.CrLf & "Valore"
    Public Const CaptionField_CostoAggPerc = "Costo Agg." & ControlChars.CrLf & "Percentuale"
    Public Const CaptionField_ScontoVal = "Sconto" & ControlChars.CrLf & "Valore"
    Public Const CaptionField_ScontoPerc = "Sconto" & ControlChars.CrLf & "Percentuale"
    Public Const CaptionField_PrezzoNetto = "Prezzo Netto"
    Public Const CaptionField_Quantita = "Quantità"
    Public Const CaptionField_QtaMisura = "Q.tà Misura"
    Public Const CaptionField_Totale = "Totale"
    Public Const CaptionField_Imponibile = "Imponibile"
    Public Const CaptionField_Imposta = "Imposta"
    Public Const CaptionField_Nota = "Nota"

    Private _DBParams As MSSqlServer.DBParams
    ''' <summary>
    ''' Opened in the constructor and used by every instance method; the Shared converters do not
    ''' touch it.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing

    ''' <summary>
    ''' One document line in memory. TimeStamp is filled by AddItem, UpdItem, GetItem or
    ''' DataRow2Item, and UpdItem and DelItem send it back. ScontoPerc is carried as a String
    ''' through every save and load.
    ''' </summary>
    Public Structure DocRifatRiga
        Dim IDDocRifatTestata As Long
        Dim NumRiga As Integer
        Dim CodTipo As Tipo
        Dim IDArt As Integer
        Dim Descrizione As String
        Dim IDUnitaMisura As Integer
        Dim CodAliquotaIVA As String
        Dim AliquotaIVA As Decimal
        Dim Prezzo As Decimal
        Dim ScontoVal As Decimal
        Dim ScontoPerc As String
        Dim CostoAggVal As Decimal
        Dim CostoAggPerc As Decimal
        Dim PrezzoNetto As Decimal
        Dim Quantita As Decimal
        Dim QtaMisura As Decimal
        Dim Imponibile As Decimal
        Dim Imposta As Decimal
        Dim IDDocRifatTestataRif As Long
        Dim NumRigaRif As Integer
        Dim Nota As String
        Dim TipoOmaggio As DocRifatRighe.TipoOmaggio
        Dim TimeStamp As Object

        'Custom properties
        Dim CodArt As String
        Dim CodTipoVendArt As Articolo_TipoVend

        ''' <summary>
        ''' IDs and row numbers use -1 for "not set", and Nothing gives 0 for Decimals. Imponibile
        ''' and Imposta are not reset here; GetItem and DataRow2Item first assign Nothing to the
        ''' whole structure, so they start at 0.
        ''' </summary>
        Public Sub SetDefault()
            IDDocRifatTestata = -1
            NumRiga = -1
            CodTipo = Tipo.Articolo
            IDArt = -1
            Descrizione = String.Empty
            IDUnitaMisura = -1
            CodAliquotaIVA = String.Empty
            AliquotaIVA = Nothing
            Prezzo = Nothing
            ScontoVal = Nothing
            ScontoPerc = String.Empty
            CostoAggVal = Nothing
            CostoAggPerc = Nothing
            PrezzoNetto = Nothing
            Quantita = Nothing
            QtaMisura = Nothing
            IDDocRifatTestataRif = -1
            NumRigaRif = -1
            Nota = String.Empty
            TipoOmaggio = DocRifatRighe.TipoOmaggio.Nessuno
            TimeStamp = Nothing
            CodArt = String.Empty
            CodTipoVendArt = Articolo_TipoVend.NonDefinito
        End Sub
    End Structure

    ''' <summary>
    ''' Sent to the database as the numeric string from ToString("D"), so Tipo.Nota is sent as "3".
    ''' </summary>
    Public Enum Tipo As Short
        Articolo = 1
        Valorizzata = 2
        Nota = 3
    End Enum

    ''' <summary>
    ''' Stored in the CodOmaggio column as its number, 0 to 2.
    ''' </summary>
    Public Enum TipoOmaggio As Short
        Nessuno = 0
        Omaggio = 1
        OmaggioRivalsaIVA = 2
    End Enum

    ''' <summary>
    ''' CheckItem returns the first of these conditions it meets, or OK.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        UnitaMisuraObbligatoria
        QuantitaValoreErrata
        AliquotaIVAErrata
    End Enum

    ''' <summary>
    ''' Returns the NumRiga of the view row with the given header and article code, or -1 when the
    ''' helper returns Nothing. If several lines share the code, the first value the query returns
    ''' is used. A Nothing CodArt is treated as empty, and quotes are doubled, so "O'B" becomes
    ''' 'O''B' in the WHERE clause.
    ''' </summary>
    Public Function GetNumRiga(ByVal IDDocRifatTestata As Long, ByVal CodArt As String) As Integer
        Dim strSQL As String

        strSQL = "SELECT {0} FROM {1} " &
                 "WHERE IDDocRifatTestata = {2} AND CodArt = '{3}' "
        strSQL = String.Format(strSQL, TableField_NumRiga, ViewName, IDDocRifatTestata, If(CodArt, String.Empty).Replace("'", "''"))

        Dim Riga As Integer = -1
        Dim Result As Object

        Result = New MSSqlServer().ExecuteScalar(strSQL, _DBConn)

        If Result IsNot Nothing Then
            Riga = CInt(Result)
        End If

        Return Riga
    End Function

    ''' <summary>
    ''' Item is ByRef so the new timestamp reaches the caller's copy of the structure. The names and
    ''' values arrays must stay aligned one-to-one, 23 each; the enums go as numeric strings and the
    ''' last slot is the output timestamp.
    ''' </summary>
    Public Sub AddItem(ByRef Item As DocRifatRiga)
        Dim SDBSP As New MSSqlServer.SqlDBStoredProc("uspInsDocRifatRighe", "@TimeStampCol", Nothing)

        SDBSP.ParamNames = {
            "@IDDocRifatTestata", "@NumRiga", "@CodTipo", "@IDArt", "@Descrizione",
            "@IDUnitaMisura", "@CodAliquotaIVA", "@AliquotaIVA", "@Prezzo", "@ScontoVal",
            "@ScontoPerc", "@CostoAggVal", "@CostoAggPerc", "@PrezzoNetto", "@Quantita",
            "@QtaMisura", "@Imponibile", "@Imposta", "@IDDocRifatTestataRif", "@NumRigaRif",
            "@Nota", "@CodOmaggio", "@TimeStampCol"}

        SDBSP.ParamValues = {
            Item.IDDocRifatTestata, Item.NumRiga, Item.CodTipo.ToString("D"), Item.IDArt, Item.Descrizione,
            Item.IDUnitaMisura, Item.CodAliquotaIVA, Item.AliquotaIVA, Item.Prezzo, Item.ScontoVal,
            Item.ScontoPerc, Item.CostoAggVal, Item.CostoAggPerc, Item.PrezzoNetto, Item.Quantita,
            Item.QtaMisura, Item.Imponibile, Item.Imposta, Item.IDDocRifatTestataRif, Item.NumRigaRif,
            Item.Nota, Item.TipoOmaggio.ToString("D"), Nothing}

        Call New MSSqlServer().ExecStoredProcedure(SDBSP, _DBConn)

        ' QtaMisura and PrezzoNetto are logged with three decimals and thousands grouping, while
        ' Quantita uses its default formatting.
        Call Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB,
                          String.Format("Save riga DocRifat IDDocRifatTestata:{0} NumRiga:{1} IDArt:{2} Quantita:{3} QtaMisura:{4:#,##0.000} PrezzoNetto:{5:#,##0.000}", Item.IDDocRifatTestata, Item.NumRiga, Item.IDArt, Item.Quantita, Item.QtaMisura, Item.PrezzoNetto))

        Item.TimeStamp = SDBSP.TimeStampFieldValue
    End Sub

    Public Sub UpdItem(ByRef Item As DocRifatRiga)
        Dim SDBSP As New MSSqlServer.SqlDBStoredProc("uspUpdDocRifatRighe", "@TimeStampCol", Nothing)

        SDBSP.ParamNames = {
            "@IDDocRifatTestata", "@NumRiga", "@CodTipo", "@IDArt", "@Descrizione",
            "@IDUnitaMisura", "@CodAliquotaIVA", "@AliquotaIVA", "@Prezzo", "@ScontoVal",
            "@ScontoPerc", "@CostoAggVal", "@CostoAggPerc", "@PrezzoNetto", "@Quantita",
            "@QtaMisura", "@Imponibile", "@Imposta", "@IDDocRifatTestataRif", "@NumRigaRif",
            "@Nota", "@CodOmaggio", "@OriginalTimeStampCol", "@TimeStampCol"}

        SDBSP.ParamValues = {
            Item.IDDocRifatTestata, Item.NumRiga, Item.CodTipo.ToString("D"), Item.IDArt, Item.Descrizione,
            Item.IDUnitaMisura, Item.CodAliquotaIVA, Item.AliquotaIVA, Item.Prezzo, Item.ScontoVal,
            Item.ScontoPerc, Item.CostoAggVal, Item.CostoAggPerc, Item.PrezzoNetto, Item.Quantita,
            Item.QtaMisura, Item.Imponibile, Item.Imposta, Item.IDDocRifatTestataRif, Item.NumRigaRif,
            Item.Nota, Item.TipoOmaggio.ToString("D"), Item.TimeStamp, Nothing}

        Call New MSSqlServer().ExecStoredProcedure(SDBSP, _DBConn)

        Call Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB,
                          String.Format("Save riga DocRifat IDDocRifatTestata:{0} NumRiga:{1} IDArt:{2} Quantita:{3} QtaMisura:{4:#,##0.000} PrezzoNetto:{5:#,##0.000}", Item.IDDocRifatTestata, Item.NumRiga, Item.IDArt, Item.Quantita, Item.QtaMisura, Item.PrezzoNetto))

        Item.TimeStamp = SDBSP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Only the key and the held timestamp are sent. No timestamp comes back, so the structure is
    ''' passed ByVal.
    ''' </summary>
    Public Sub DelItem(ByVal Item As DocRifatRiga)
        Dim SDBSP As New MSSqlServer.SqlDBStoredProc("uspDelDocRifatRighe", Nothing, Nothing)

        SDBSP.ParamNames = {"@IDDocRifatTestata", "@NumRiga", "@TimeStampCol"}

        SDBSP.ParamValues = {Item.IDDocRifatTestata, Item.NumRiga, Item.TimeStamp}

        Call New MSSqlServer().ExecStoredProcedure(SDBSP, _DBConn)

        Call Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB,
                          String.Format("Delete riga DocRifat Num:{0} DocAcq ID:{1}", Item.NumRiga, Item.IDDocRifatTestata))
    End Sub

    ''' <summary>
    ''' Reads the table, not the view, so CodArt, CodTipoVendArt, IDDocRifatTestataRif and
    ''' NumRigaRif keep their SetDefault values. When no row matches, every field stays at its
    ''' default, including IDDocRifatTestata = -1, which callers can test.
    ''' </summary>
    Public Function GetItem(ByVal IDDocRifatTestata As Long, ByVal NumRiga As Integer) As DocRifatRiga
        Dim strSQL As String
        Dim DRd As SqlClient.SqlDataReader
        Dim RetItem As DocRifatRiga

        strSQL = String.Format("SELECT * FROM {0} WHERE IDDocRifatTestata = {1} AND NumRiga = {2}", TableName, IDDocRifatTestata, NumRiga)

        DRd = New MSSqlServer().ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult)

        ' Assigning Nothing zeroes every field before SetDefault applies the -1 and empty
        ' defaults.
        RetItem = Nothing
        RetItem.SetDefault()

        If DRd.Read Then
            RetItem.IDDocRifatTestata = CLng(DRd.Item(TableField_IDDocRifatTestata))
            RetItem.NumRiga = CInt(DRd.Item(TableField_NumRiga))
            RetItem.CodTipo = CType(CShort(DRd.Item(TableField_CodTipo)), DocRifatRighe.Tipo)
            RetItem.IDArt = CInt(DRd.Item(TableField_IDArt))
            RetItem.Descrizione = DRd.Item(TableField_Descrizione).ToString
            RetItem.IDUnitaMisura = CInt(DRd.Item(TableField_IDUnitaMisura))
            RetItem.CodAliquotaIVA = DRd.Item(TableField_CodAliquotaIVA).ToString
            RetItem.AliquotaIVA = CDec(DRd.Item(TableField_AliquotaIVA))
            RetItem.Prezzo = CDec(DRd.Item(TableField_Prezzo))
            RetItem.ScontoVal = CDec(DRd.Item(TableField_ScontoVal))
            RetItem.ScontoPerc = DRd.Item(TableField_ScontoPerc).ToString
            RetItem.CostoAggVal = CDec(DRd.Item(TableField_CostoAggVal))
            RetItem.CostoAggPerc = CDec(DRd.Item(TableField_CostoAggPerc))
            RetItem.PrezzoNetto = CDec(DRd.Item(TableField_PrezzoNetto))
            RetItem.Quantita = CDec(DRd.Item(TableField_Quantita))
            RetItem.QtaMisura = CDec(DRd.Item(TableField_QtaMisura))
            RetItem.Imponibile = CDec(DRd.Item(TableField_Imponibile))
            RetItem.Imposta = CDec(DRd.Item(TableField_Imposta))
            RetItem.Nota = DRd.Item(TableField_Nota).ToString
            RetItem.TipoOmaggio = CType(CShort(DRd.Item(TableField_CodOmaggio)), DocRifatRighe.TipoOmaggio)
            RetItem.TimeStamp = DRd.Item(TableField_TimeStampCol)
        End If

        ' The reader is closed before returning.
        Call DRd.Close()

        Return RetItem
    End Function

    ''' <summary>
    ''' Same query building as the summary class's ItemList. Fields that are Nothing or empty give
    ''' "*", non-blank Filter and Sort are appended verbatim, and the key columns here are
    ''' IDDocRifatTestata and NumRiga.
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

        DT = New MSSqlServer().GetDataTable(strSQL, _DBConn, {TableField_IDDocRifatTestata, TableField_NumRiga})

        DT.TableName = TableName

        Return DT
    End Function

    ''' <summary>
    ''' Checks run in a fixed order and stop at the first failure. For example, a line with Quantita
    ''' 0 and IDUnitaMisura -1 returns QuantitaValoreErrata. AliquotaIVA -1 is the only rate value
    ''' rejected, and Item is not modified.
    ''' </summary>
    Public Function CheckItem(ByRef Item As DocRifatRiga) As CheckItemResult
        Dim RetVal As CheckItemResult = CheckItemResult.OK

        If Item.Quantita = 0 Then
            RetVal = CheckItemResult.QuantitaValoreErrata
            Return RetVal
        End If

        If Item.IDUnitaMisura = -1 Then
            RetVal = CheckItemResult.UnitaMisuraObbligatoria
            Return RetVal
        End If

        If Item.AliquotaIVA = -1 Then
            RetVal = CheckItemResult.AliquotaIVAErrata
            Return RetVal
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Fills a row shaped like the view, including the lookup columns and the computed Totale.
    ''' TimeStamp is not written. UnitaMisura and AliquoteIVA are used only for lookups.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As DocRifatRiga, ByRef ItemRow As DataRow, ByRef UnitaMisura As DataTable, ByRef AliquoteIVA As DataTable)
        ItemRow.Item(TableField_IDDocRifatTestata) = Item.IDDocRifatTestata
        ItemRow.Item(TableField_NumRiga) = Item.NumRiga
        ItemRow.Item(TableField_CodTipo) = Item.CodTipo
        ItemRow.Item(TableField_IDArt) = Item.IDArt
        ItemRow.Item(TableField_Descrizione) = Item.Descrizione
        ItemRow.Item(TableField_IDUnitaMisura) = Item.IDUnitaMisura

        ' With no rate code, the first AliquoteIVA row whose Aliquota equals the line's rate
        ' supplies Codice. Invariant culture keeps the decimal point, so 22.00 gives "Aliquota =
        ' 22.00". A rate with no matching row makes the (0) index throw.
        If String.IsNullOrEmpty(Item.CodAliquotaIVA) Then
            ItemRow.Item(TableField_CodAliquotaIVA) = AliquoteIVA.Select("Aliquota = " & Item.AliquotaIVA.ToString(CultureInfo.InvariantCulture))(0).Item("Codice").ToString
        Else
            ItemRow.Item(TableField_CodAliquotaIVA) = Item.CodAliquotaIVA
        End If

        ItemRow.Item(TableField_AliquotaIVA) = Item.AliquotaIVA
        ItemRow.Item(TableField_Prezzo) = Item.Prezzo
        ItemRow.Item(TableField_ScontoVal) = Item.ScontoVal
        ItemRow.Item(TableField_ScontoPerc) = Item.ScontoPerc
        ItemRow.Item(TableField_CostoAggVal) = Item.CostoAggVal
        ItemRow.Item(TableField_CostoAggPerc) = Item.CostoAggPerc
        ItemRow.Item(TableField_PrezzoNetto) = Item.PrezzoNetto
        ItemRow.Item(TableField_Quantita) = Item.Quantita
        ItemRow.Item(TableField_QtaMisura) = Item.QtaMisura
        ItemRow.Item(TableField_Imponibile) = Item.Imponibile
        ItemRow.Item(TableField_Imposta) = Item.Imposta
        ItemRow.Item(TableField_IDDocRifatTestataRif) = Item.IDDocRifatTestataRif
        ItemRow.Item(TableField_NumRigaRif) = Item.NumRigaRif
        ItemRow.Item(TableField_Nota) = Item.Nota
        ' Converted to a Short through its numeric string, for example Omaggio gives "1" and then
        ' 1.
        ItemRow.Item(TableField_CodOmaggio) = Short.Parse(Item.TipoOmaggio.ToString("D"))

        If Item.IDUnitaMisura = -1 Then
            ItemRow.Item(TableField_SiglaUnitaMisura) = String.Empty
        Else
            ' Rows.Find needs a primary key on UnitaMisura and a row with this ID, whose Sigla is
            ' shown.
            ItemRow.Item(TableField_SiglaUnitaMisura) = UnitaMisura.Rows.Find(Item.IDUnitaMisura).Item("Sigla").ToString
        End If

        ItemRow.Item(TableField_CodArt) = Item.CodArt
        ItemRow.Item(TableField_CodTipoVendArt) = Item.CodTipoVendArt

        ' The line total is Imponibile plus Imposta, for example 100 + 22 = 122.
        ItemRow.Item(TableField_Totale) = Item.Imponibile + Item.Imposta

        ItemRow.Item(TableField_UnitaMisuraFLImballo) = False
    End Sub

    ''' <summary>
    ''' The inverse of Item2DataRow. The header ID comes from the parameter, not the row, and
    ''' defaults to -1. CodOmaggio is the only column tested for Nothing or DBNull; when it is
    ''' missing, TipoOmaggio stays Nessuno.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDDocRifatTestata As Long = -1) As DocRifatRiga
        Dim RetItem As DocRifatRiga
        RetItem = Nothing
        RetItem.SetDefault()

        RetItem.IDDocRifatTestata = IDDocRifatTestata
        RetItem.NumRiga = CInt(ItemRow.Item(TableField_NumRiga))
        RetItem.CodTipo = CType(CShort(ItemRow.Item(TableField_CodTipo)), Tipo)
        RetItem.IDArt = CInt(ItemRow.Item(TableField_IDArt))
        RetItem.Descrizione = ItemRow.Item(TableField_Descrizione).ToString
        RetItem.IDUnitaMisura = CInt(ItemRow.Item(TableField_IDUnitaMisura))
        RetItem.CodAliquotaIVA = ItemRow.Item(TableField_CodAliquotaIVA).ToString
        RetItem.AliquotaIVA = CDec(ItemRow.Item(TableField_AliquotaIVA))
        RetItem.Prezzo = CDec(ItemRow.Item(TableField_Prezzo))
        RetItem.ScontoVal = CDec(ItemRow.Item(TableField_ScontoVal))
        RetItem.ScontoPerc = ItemRow.Item(TableField_ScontoPerc).ToString
        RetItem.CostoAggVal = CDec(ItemRow.Item(TableField_CostoAggVal))
        RetItem.CostoAggPerc = CDec(ItemRow.Item(TableField_CostoAggPerc))
        RetItem.PrezzoNetto = CDec(ItemRow.Item(TableField_PrezzoNetto))
        RetItem.Quantita = CDec(ItemRow.Item(TableField_Quantita))
        RetItem.QtaMisura = CDec(ItemRow.Item(TableField_QtaMisura))
        RetItem.Imponibile = CDec(ItemRow.Item(TableField_Imponibile))
        RetItem.Imposta = CDec(ItemRow.Item(TableField_Imposta))
        RetItem.IDDocRifatTestataRif = CLng(ItemRow.Item(TableField_IDDocRifatTestataRif))
        RetItem.NumRigaRif = CInt(ItemRow.Item(TableField_NumRigaRif))
        RetItem.Nota = ItemRow.Item(TableField_Nota).ToString
        If ItemRow.Item(TableField_CodOmaggio) IsNot Nothing AndAlso Not IsDBNull(ItemRow.Item(TableField_CodOmaggio)) Then
            RetItem.TipoOmaggio = CType(CShort(ItemRow.Item(TableField_CodOmaggio)), DocRifatRighe.TipoOmaggio)
        End If
        ' Copying the row's timestamp lets a line read from a grid be passed straight to UpdItem
        ' or DelItem.
        RetItem.TimeStamp = ItemRow.Item(TableField_TimeStampCol)

        RetItem.CodArt = ItemRow.Item(TableField_CodArt).ToString
        RetItem.CodTipoVendArt = CType(CShort(ItemRow.Item(TableField_CodTipoVendArt)), Articolo_TipoVend)

        Return RetItem
    End Function

    ''' <summary>
    ''' Deletes every line of a header with one direct statement, without the stored procedures or a
    ''' log entry.
    ''' </summary>
    Public Sub ClearAllRows(ByVal IDDocRifatTestata As Long)
        Dim SQL As String

        SQL = String.Format("DELETE FROM {0} WHERE IDDocRifatTestata = {1}", TableName, IDDocRifatTestata)

        Call New MSSqlServer().ExecuteNonQuery(SQL, _DBConn)
    End Sub

#Region " IDisposable Support "
    Private disposedValue As Boolean = False        ' Per rilevare chiamate ridondanti

    ''' <summary>
    ''' The connection is opened immediately, so an open failure surfaces from New.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        _DBParams = DBParams

        Dim MSSQLServer As New MSSqlServer

        _DBConn = MSSQLServer.OpenDBConn(DBParams)
    End Sub

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' The connection is closed, released and cleared only when it is open at disposal;
        ' disposedValue is set in every case.
        If Not Me.disposedValue Then
            If disposing Then
                If _DBConn.State = ConnectionState.Open Then
                    _DBConn.Close()
                    _DBConn.Dispose()
                    _DBConn = Nothing
                End If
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
