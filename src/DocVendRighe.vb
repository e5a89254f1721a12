' Reads, writes, validates and converts the lines of a sales document, each held as a DocVendRiga
' structure keyed by header id plus line number. Reads come from viewDocVendRighe through GetItem
' and GetNumRiga. Inserts, updates and deletes go through stored procedures via the _MSSqlServer
' and _DBConn members that this class uses without declaring. Item2DataRow and DataRow2Item move a
' line into and out of a DataRow. Every structure built here starts from SetDefault and is then
' overwritten column by column. The TimeStamp that GetItem, DataRow2Item, AddItem or UpdItem
' leaves on an item is what UpdItem and DelItem later send back, so the item must come from one of
' those before it is updated or deleted.
Option Explicit On
Option Strict Off

Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati

Public Class DocVendRighe
    Inherits DocBaseRiga

    ''' <summary>
    ''' One document line in memory. Id and reference fields use -1 for "none", while amounts use 0.
    ''' A structure made with New has every field zeroed or Nothing, so SetDefault must be called
    ''' before use for those sentinels to hold.
    ''' </summary>
    Public Structure DocVendRiga
        Public IDDocVendTestata As Long
        Public NumRiga As Integer
        Public CodTipo As DocVendRiga_Tipo
        Public IDArt As Integer
        Public IDLotto As Long
        Public Descrizione As String
        Public CodAliquotaIVA As String
        Public AliquotaIVA As Decimal
        Public Prezzo As Decimal
        Public ScontoVal As Decimal
        Public ScontoPerc As String
        Public CostoAggVal As Decimal
        Public CostoAggPerc As Decimal
        Public PrezzoNetto As Decimal
        Public PezziImballo As Integer
        Public IDUnitaMisura As Integer
        Public Quantita As Integer
        Public QtaMisura As Decimal
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public IDScontrino As Long
        Public IDDocVendTestataRif As Long
        Public NumRigaRif As Integer
        Public ArtCompostoNumRigaRif As Integer
        Public Nota As String
        Public QuantitaEvasa As Integer
        Public QtaMisuraEvasa As Decimal
        Public Evaso As Boolean
        Public TipoOmaggio As DocVendRiga_TipoOmaggio
        Public ValVentilazione As Decimal
        Public TimeStamp As Object
        Public CodArt As String
        Public CodTipoVendArt As Articolo_TipoVend
        Public FLArtMovMisuraCorpo As Boolean
        Public Lotto As String
        Public CodTipoLotto As ArtStoricoLotti_Tipo
        Public DataLotto As Date
        Public DataScadenzaLotto As Date
        Public FatturaPA_CodNatura As AliquoteIVA_FatturaPA_Natura
        Public ArtCompostoRigaRifCodTipo As DocVendRiga_Tipo
        Public SiglaUM As String

        ''' <summary>
        ''' Puts every field at its "empty" value; GetItem and DataRow2Item call it first so any
        ''' column they skip or find null keeps these values. PezziImballo starts at 1 rather than
        ''' 0, and both lot dates use 1/1/1900 as the "no date" value.
        ''' </summary>
        Public Sub SetDefault()
            Me.IDDocVendTestata = -1
            Me.NumRiga = -1
            Me.CodTipo = DocVendRiga_Tipo.Corpo
            Me.IDArt = -1
            Me.IDLotto = -1
            Me.Descrizione = String.Empty
            Me.CodAliquotaIVA = String.Empty
            Me.AliquotaIVA = 0
            Me.Prezzo = 0
            Me.ScontoVal = 0
            Me.ScontoPerc = String.Empty
            Me.CostoAggVal = 0
            Me.CostoAggPerc = 0
            Me.PrezzoNetto = 0
            Me.PezziImballo = 1
            Me.IDUnitaMisura = -1
            Me.Quantita = 0
            Me.QtaMisura = 0
            Me.IDScontrino = -1
            Me.IDDocVendTestataRif = -1
            Me.NumRigaRif = -1
            Me.ArtCompostoNumRigaRif = -1
            Me.Nota = String.Empty
            Me.QuantitaEvasa = 0
            Me.QtaMisuraEvasa = 0
            Me.Evaso = False
            Me.TipoOmaggio = DocVendRiga_TipoOmaggio.NonOmaggio
            Me.ValVentilazione = 0
            Me.TimeStamp = Nothing
            Me.CodArt = String.Empty
            ' Not a neutral zero: an item filled by GetItem, which never reads CodTipoVendArt,
            ' reports AALotto here.
            Me.CodTipoVendArt = Articolo_TipoVend.AALotto
            Me.FLArtMovMisuraCorpo = False
            Me.Lotto = String.Empty
            Me.CodTipoLotto = ArtStoricoLotti_Tipo._Non_Gestito_
            Me.DataLotto = #1/1/1900#
            Me.DataScadenzaLotto = #1/1/1900#
            Me.FatturaPA_CodNatura = AliquoteIVA_FatturaPA_Natura.NonDefinita
            ' Kept by DataRow2Item when ArtCompostoRigaRifCodTipo is null, so a line without a
            ' composite-article reference reads as Commento.
            Me.ArtCompostoRigaRifCodTipo = DocVendRiga_Tipo.Commento
            Me.SiglaUM = String.Empty
            Me.Imponibile = 0
            Me.Imposta = 0
        End Sub

    End Structure

    ''' <summary>
    ''' Returns the NumRiga of the line in the given header whose CodArt matches, or -1 when the
    ''' query yields no value. A Nothing CodArt is searched as an empty string.
    ''' </summary>
    Public Function GetNumRiga(ByVal IDDocVendTestata As Long, ByVal CodArt As String) As Integer
        Dim sSQL As String
        Dim Result As Object

        ' Quotes inside the article code are doubled before being placed in the literal, e.g. O'R
        ' is sent as 'O''R'; the header id is formatted in as a plain number.
        sSQL = String.Format("SELECT {0} FROM {1} WHERE {2} = {3} AND {4} = '{5}' ", _
                             "NumRiga", _
                             "viewDocVendRighe", _
                             "IDDocVendTestata", IDDocVendTestata, _
                             "CodArt", If(CodArt, String.Empty).Replace("'", "''"))

        Result = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)

        If Not Result Is Nothing Then
            Return CInt(Result)
        Else
            Return -1
        End If

    End Function

    ''' <summary>
    ''' Inserts the line through uspInsDocVendRighe. Item is ByRef only so the TimeStamp produced by
    ''' the insert can be written back to the caller's copy. CodArt, Lotto, SiglaUM,
    ''' FatturaPA_CodNatura and the other lookup fields are not sent, so only the listed columns are
    ''' stored.
    ''' </summary>
    Public Sub AddItem(ByRef Item As DocVendRiga)
        Dim DBSP As SqlDBStoredProc

        ' "@TimeStampCol" is named here and again as the last parameter with value Nothing, and
        ' after execution its result is read from TimeStampFieldValue.
        DBSP = New SqlDBStoredProc("uspInsDocVendRighe", "@TimeStampCol", Nothing)

        ' Names and values pair by position, 31 of each, so any parameter added or removed must
        ' change both arrays at the same index.
        DBSP.ParamNames = {"@IDDocVendTestata",
                           "@NumRiga",
                           "@CodTipo",
                           "@IDArt",
                           "@IDLotto",
                           "@Descrizione",
                           "@CodAliquotaIVA",
                           "@AliquotaIVA",
                           "@Prezzo",
                           "@ScontoVal",
                           "@ScontoPerc",
                           "@CostoAggVal",
                           "@CostoAggPerc",
                           "@PrezzoNetto",
                           "@PezziImballo",
                           "@IDUnitaMisura",
                           "@Quantita",
                           "@QtaMisura",
                           "@Imponibile",
                           "@Imposta",
                           "@IDScontrino",
                           "@IDDocVendTestataRif",
                           "@NumRigaRif",
                           "@ArtCompostoNumRigaRif",
                           "@Nota",
                           "@QuantitaEvasa",
                           "@QtaMisuraEvasa",
                           "@FLEvaso",
                           "@CodOmaggio",
                           "@ValVentilazione",
                           "@TimeStampCol"}

        ' Enums go as their numeric text through ToString("D"), e.g. a CodTipo member with value 2
        ' is sent as "2". The Boolean Evaso is sent as 1 or 0.
        DBSP.ParamValues = {Item.IDDocVendTestata,
                            Item.NumRiga,
                            Item.CodTipo.ToString("D"),
                            Item.IDArt,
                            Item.IDLotto,
                            Item.Descrizione,
                            Item.CodAliquotaIVA,
                            Item.AliquotaIVA,
                            Item.Prezzo,
                            Item.ScontoVal,
                            Item.ScontoPerc,
                            Item.CostoAggVal,
                            Item.CostoAggPerc,
                            Item.PrezzoNetto,
                            Item.PezziImballo,
                            Item.IDUnitaMisura,
                            Item.Quantita,
                            Item.QtaMisura,
                            Item.Imponibile,
                            Item.Imposta,
                            Item.IDScontrino,
                            Item.IDDocVendTestataRif,
                            Item.NumRigaRif,
                            Item.ArtCompostoNumRigaRif,
                            Item.Nota,
                            Item.QuantitaEvasa,
                            Item.QtaMisuraEvasa,
                            If(Item.Evaso, 1, 0),
                            Item.TipoOmaggio.ToString("D"),
                            Item.ValVentilazione,
                            Nothing}

        _MSSqlServer.ExecStoredProcedure(DBSP, _DBConn, ReturnValueType.None, 360)

        ' Logs the same name and value arrays that were passed to the procedure, after the call
        ' has run.
        [Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Standard, "DocVendRighe AddItem", DBSP.ParamNames, DBSP.ParamValues, Nothing)

        ' Without this write-back the caller's item would still hold the old timestamp and would
        ' carry it into a later UpdItem or DelItem.
        Item.TimeStamp = DBSP.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As DocVendRiga)
        Dim DBSP As SqlDBStoredProc

        DBSP = New SqlDBStoredProc("uspUpdDocVendRighe", "@TimeStampCol", Nothing)

        DBSP.ParamNames = {"@IDDocVendTestata",
                           "@NumRiga",
                           "@CodTipo",
                           "@IDArt",
                           "@IDLotto",
                           "@Descrizione",
                           "@CodAliquotaIVA",
                           "@AliquotaIVA",
                           "@Prezzo",
                           "@ScontoVal",
                           "@ScontoPerc",
                           "@CostoAggVal",
                           "@CostoAggPerc",
                           "@PrezzoNetto",
                           "@PezziImballo",
                           "@IDUnitaMisura",
                           "@Quantita",
                           "@QtaMisura",
                           "@Imponibile",
                           "@Imposta",
                           "@IDScontrino",
                           "@IDDocVendTestataRif",
                           "@NumRigaRif",
                           "@ArtCompostoNumRigaRif",
                           "@Nota",
                           "@QuantitaEvasa",
                           "@QtaMisuraEvasa",
                           "@FLEvaso",
                           "@CodOmaggio",
                           "@ValVentilazione",
                           "@OriginalTimeStampCol",
                           "@TimeStampCol"}

        DBSP.ParamValues = {Item.IDDocVendTestata,
                            Item.NumRiga,
                            Item.CodTipo.ToString("D"),
                            Item.IDArt,
                            Item.IDLotto,
                            Item.Descrizione,
                            Item.CodAliquotaIVA,
                            Item.AliquotaIVA,
                            Item.Prezzo,
                            Item.ScontoVal,
                            Item.ScontoPerc,
                            Item.CostoAggVal,
                            Item.CostoAggPerc,
                            Item.PrezzoNetto,
                            Item.PezziImballo,
                            Item.IDUnitaMisura,
                            Item.Quantita,
                            Item.QtaMisura,
                            Item.Imponibile,
                            Item.Imposta,
                            Item.IDScontrino,
                            Item.IDDocVendTestataRif,
                            Item.NumRigaRif,
                            Item.ArtCompostoNumRigaRif,
                            Item.Nota,
                            Item.QuantitaEvasa,
                            Item.QtaMisuraEvasa,
                            If(Item.Evaso, 1, 0),
                            Item.TipoOmaggio.ToString("D"),
                            Item.ValVentilazione,
                            Item.TimeStamp,
                            Nothing}

        _MSSqlServer.ExecStoredProcedure(DBSP, _DBConn, ReturnValueType.None, 360)

        [Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Standard, "DocVendRighe UpdItem", DBSP.ParamNames, DBSP.ParamValues, Nothing)

        Item.TimeStamp = DBSP.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by the header id and line number key and sends the item's current TimeStamp with
    ''' them. No timestamp field is named in the constructor and nothing is written back, so Item is
    ''' passed ByVal.
    ''' </summary>
    Public Sub DelItem(ByVal Item As DocVendRiga)
        Dim DBSP As SqlDBStoredProc

        DBSP = New SqlDBStoredProc("uspDelDocVendRighe", Nothing, Nothing)

        DBSP.ParamNames = {"@IDDocVendTestata",
                           "@NumRiga",
                           "@TimeStampCol"}

        DBSP.ParamValues = {Item.IDDocVendTestata,
                            Item.NumRiga,
                            Item.TimeStamp}

        _MSSqlServer.ExecStoredProcedure(DBSP, _DBConn, ReturnValueType.None, 360)

        [Shared].Log.WriteSPLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.Standard, "DocVendRighe DelItem", DBSP.ParamNames, DBSP.ParamValues, Nothing)

    End Sub

    ''' <summary>
    ''' Loads one line from viewDocVendRighe by header id and line number. When no row matches, the
    ''' result is the SetDefault structure, so NumRiga = -1 tells the caller nothing was found.
    ''' Columns not read here, such as Lotto, SiglaUM and CodTipoVendArt, keep their defaults.
    ''' </summary>
    Public Function GetItem(ByVal IDDocVendTestata As Long, ByVal NumRiga As Integer) As DocVendRiga
        Dim DBR As SqlClient.SqlDataReader
        Dim RetItem As DocVendRiga
        Dim sSQL As String

        sSQL = String.Format("SELECT * FROM viewDocVendRighe WHERE IDDocVendTestata = {0} AND NumRiga = {1}", IDDocVendTestata, NumRiga)

        DBR = _MSSqlServer.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)

        ' New alone would leave ids at 0 instead of -1, so SetDefault follows straight away.
        RetItem = New DocVendRiga

        RetItem.SetDefault()

        ' The Finally closes the reader even when a cast below throws, for instance CInt or CDec
        ' meeting a DBNull in a column this method treats as required.
        Try
            If DBR.Read Then
                RetItem.IDDocVendTestata = CLng(DBR("IDDocVendTestata"))
                RetItem.NumRiga = CInt(DBR("NumRiga"))
                RetItem.CodTipo = CType(DBR("CodTipo"), DocVendRiga_Tipo)
                RetItem.IDArt = CInt(DBR("IDArt"))
                RetItem.IDLotto = CLng(DBR("IDLotto"))
                RetItem.Descrizione = DBR("Descrizione").ToString
                RetItem.CodAliquotaIVA = DBR("CodAliquotaIVA").ToString
                RetItem.AliquotaIVA = CDec(DBR("AliquotaIVA"))
                RetItem.Prezzo = CDec(DBR("Prezzo"))
                RetItem.ScontoVal = CDec(DBR("ScontoVal"))
                RetItem.ScontoPerc = DBR("ScontoPerc").ToString
                RetItem.CostoAggVal = CDec(DBR("CostoAggVal"))
                RetItem.CostoAggPerc = CDec(DBR("CostoAggPerc"))
                RetItem.PrezzoNetto = CDec(DBR("PrezzoNetto"))
                RetItem.PezziImballo = CInt(DBR("PezziImballo"))
                RetItem.IDUnitaMisura = CInt(DBR("IDUnitaMisura"))
                RetItem.Quantita = CInt(DBR("Quantita"))
                RetItem.QtaMisura = CDec(DBR("QtaMisura"))
                RetItem.Imponibile = CDec(DBR("Imponibile"))
                RetItem.Imposta = CDec(DBR("Imposta"))
                RetItem.IDScontrino = CLng(DBR("IDScontrino"))
                RetItem.IDDocVendTestataRif = CLng(DBR("IDDocVendTestataRif"))
                RetItem.NumRigaRif = CInt(DBR("NumRigaRif"))
                RetItem.ArtCompostoNumRigaRif = CInt(DBR("ArtCompostoNumRigaRif"))
                RetItem.Nota = DBR("Nota").ToString
                RetItem.QuantitaEvasa = CInt(DBR("QuantitaEvasa"))
                RetItem.QtaMisuraEvasa = CDec(DBR("QtaMisuraEvasa"))
                RetItem.Evaso = CBool(DBR("FLEvaso"))
                RetItem.TipoOmaggio = CType(DBR("CodOmaggio"), DocVendRiga_TipoOmaggio)
                ' Kept as an untyped Object exactly as read, so UpdItem and DelItem can pass it
                ' back unchanged.
                RetItem.TimeStamp = DBR("TimeStampCol")
                RetItem.CodArt = DBR("CodArt").ToString
                RetItem.ArtCompostoRigaRifCodTipo = CType(DBR("ArtCompostoRigaRifCodTipo"), DocVendRiga_Tipo)
            End If
        Finally
            DBR.Close()
        End Try

        Return RetItem

    End Function

    ''' <summary>
    ''' Outcome of CheckItem; OK means every check passed, and each other value names the first
    ''' check that failed.
    ''' </summary>
    Public Enum DocVendRiga_CheckItemResult
        OK
        UnitaMisuraObbligatoria
        QuantitaValoreErrata
        AliquotaIVAErrata
        QtaMisuraValoreErrato
    End Enum

    ''' <summary>
    ''' Runs the checks in a fixed order and returns at the first failure, so only one problem is
    ''' reported. For example, Quantita 0 together with IDUnitaMisura -1 yields
    ''' QuantitaValoreErrata. Only a zero Quantita is rejected, so negative quantities pass. Item is
    ''' ByRef but is never changed.
    ''' </summary>
    Public Shared Function CheckItem(ByRef Item As DocVendRiga, Optional ByVal QtaMisuraReguired As Boolean = False) As DocVendRiga_CheckItemResult
        If Item.Quantita = 0 Then
            Return DocVendRiga_CheckItemResult.QuantitaValoreErrata
        End If
        If Item.IDUnitaMisura = -1 Then
            Return DocVendRiga_CheckItemResult.UnitaMisuraObbligatoria
        End If
        ' Only the -1 sentinel fails; a SetDefault item has AliquotaIVA 0 and passes this check.
        If Item.AliquotaIVA = -1 Then
            Return DocVendRiga_CheckItemResult.AliquotaIVAErrata
        End If
        ' QtaMisura is checked only when the caller asks for it, and then only an exact zero
        ' fails.
        If QtaMisuraReguired AndAlso Item.QtaMisura.Equals(0D) Then
            Return DocVendRiga_CheckItemResult.QtaMisuraValoreErrato
        End If

        Return DocVendRiga_CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Copies the item into an existing row, so ItemRow must already have every column named here.
    ''' UnitaMisura is looked up with Rows.Find, which needs a primary key on the unit id. Any unit
    ''' id other than -1 must be present in that table, because the found row is read without a
    ''' check.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As DocVendRiga, ByRef ItemRow As DataRow, ByRef UnitaMisura As DataTable)
        ItemRow("IDDocVendTestata") = Item.IDDocVendTestata
        ItemRow("NumRiga") = Item.NumRiga
        ItemRow("CodTipo") = Item.CodTipo
        ItemRow("IDArt") = Item.IDArt
        ItemRow("IDLotto") = Item.IDLotto
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow("CodAliquotaIVA") = Item.CodAliquotaIVA
        ItemRow("AliquotaIVA") = Item.AliquotaIVA
        ' FatturaPA_CodNatura and CodTipoLotto are stored as numeric text, CodOmaggio as an Int16,
        ' and CodTipo and CodTipoVendArt as enum values, so the row's columns must accept those
        ' forms.
        ItemRow("FatturaPA_CodNatura") = Item.FatturaPA_CodNatura.ToString("D")
        ItemRow("Prezzo") = Item.Prezzo
        ItemRow("ScontoVal") = Item.ScontoVal
        ItemRow("ScontoPerc") = Item.ScontoPerc
        ItemRow("CostoAggVal") = Item.CostoAggVal
        ItemRow("CostoAggPerc") = Item.CostoAggPerc
        ItemRow("PrezzoNetto") = Item.PrezzoNetto
        ItemRow("PezziImballo") = Item.PezziImballo
        ItemRow("IDUnitaMisura") = Item.IDUnitaMisura
        ItemRow("Quantita") = Item.Quantita
        ItemRow("QtaMisura") = Item.QtaMisura
        ItemRow("Imponibile") = Item.Imponibile
        ItemRow("Imposta") = Item.Imposta
        ItemRow("IDScontrino") = Item.IDScontrino
        ItemRow("IDDocVendTestataRif") = Item.IDDocVendTestataRif
        ItemRow("NumRigaRif") = Item.NumRigaRif
        ItemRow("ArtCompostoNumRigaRif") = Item.ArtCompostoNumRigaRif
        ItemRow("Nota") = Item.Nota
        ItemRow("CodOmaggio") = Int16.Parse(Item.TipoOmaggio.ToString("D"))
        ItemRow("QuantitaEvasa") = Item.QuantitaEvasa
        ItemRow("QtaMisuraEvasa") = Item.QtaMisuraEvasa
        ItemRow("FLEvaso") = Item.Evaso
        ' With no unit (-1) the sigla is blank and the packaging flag is False; otherwise both
        ' come from the unit's row and not from the item's SiglaUM.
        If Item.IDUnitaMisura = -1 Then
            ItemRow("SiglaUnitaMisura") = String.Empty
            ItemRow("UnitaMisuraFLImballo") = False
        Else
            Dim DRUM As DataRow = UnitaMisura.Rows.Find(Item.IDUnitaMisura)
            ItemRow("SiglaUnitaMisura") = DRUM("Sigla").ToString
            ItemRow("UnitaMisuraFLImballo") = CBool(DRUM("FLImballo"))
            DRUM = Nothing
        End If
        ItemRow("CodArt") = Item.CodArt
        ItemRow("CodTipoVendArt") = Item.CodTipoVendArt
        ItemRow("FLArtMovMisuraCorpo") = Item.FLArtMovMisuraCorpo
        ' Derived rather than stored on the item: Imponibile 100 and Imposta 22 give Totale 122.
        ItemRow("Totale") = Item.Imponibile + Item.Imposta
        ItemRow("Lotto") = Item.Lotto
        ItemRow("CodTipoLotto") = Item.CodTipoLotto.ToString("D")
        ItemRow("DataLotto") = Item.DataLotto
        ItemRow("DataScadenzaLotto") = Item.DataScadenzaLotto
        ' TimeStampCol and ValVentilazione are not written, so the row keeps whatever values it
        ' already holds for them, and DataRow2Item reads those back.
        ItemRow("ArtCompostoRigaRifCodTipo") = Item.ArtCompostoRigaRifCodTipo
    End Sub

    ''' <summary>
    ''' Builds an item from a row in the form Item2DataRow fills. A passed IDDocVendTestata other
    ''' than -1 replaces the row's value, e.g. 57 gives 57 whatever the row says. Optional columns
    ''' that are null keep their SetDefault values; the rest are cast directly and must not be null.
    ''' FatturaPA_CodNatura and FLArtMovMisuraCorpo are not read, so they come back as NonDefinita
    ''' and False.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDDocVendTestata As Long = -1) As DocVendRiga
        Dim RetItem As DocVendRiga

        RetItem = New DocVendRiga

        RetItem.SetDefault()

        ' With the default -1 the row's own header id is used, so the row must hold one in that
        ' case.
        RetItem.IDDocVendTestata = If(IDDocVendTestata <> -1, IDDocVendTestata, CLng(ItemRow("IDDocVendTestata")))
        RetItem.NumRiga = CInt(ItemRow("NumRiga"))
        RetItem.CodTipo = CType(ItemRow("CodTipo"), DocVendRiga_Tipo)
        RetItem.IDArt = CInt(ItemRow("IDArt"))
        If Not ItemRow("IDLotto") Is Nothing AndAlso Not IsDBNull(ItemRow("IDLotto")) Then
            RetItem.IDLotto = CLng(ItemRow("IDLotto"))
        End If
        RetItem.Descrizione = ItemRow("Descrizione").ToString
        RetItem.CodAliquotaIVA = ItemRow("CodAliquotaIVA").ToString
        RetItem.AliquotaIVA = CDec(ItemRow("AliquotaIVA"))
        RetItem.Prezzo = CDec(ItemRow("Prezzo"))
        RetItem.ScontoVal = CDec(ItemRow("ScontoVal"))
        RetItem.ScontoPerc = ItemRow("ScontoPerc").ToString
        RetItem.CostoAggVal = CDec(ItemRow("CostoAggVal"))
        RetItem.CostoAggPerc = CDec(ItemRow("CostoAggPerc"))
        RetItem.PrezzoNetto = CDec(ItemRow("PrezzoNetto"))
        If Not ItemRow("PezziImballo") Is Nothing AndAlso Not IsDBNull(ItemRow("PezziImballo")) Then
            RetItem.PezziImballo = CInt(ItemRow("PezziImballo"))
        End If
        RetItem.IDUnitaMisura = CInt(ItemRow("IDUnitaMisura"))
        ' The sigla is trimmed, as is Lotto below, so padded text from the row becomes the bare
        ' code.
        If Not ItemRow("SiglaUnitaMisura") Is Nothing AndAlso Not IsDBNull(ItemRow("SiglaUnitaMisura")) Then
            RetItem.SiglaUM = ItemRow("SiglaUnitaMisura").ToString.Trim
        End If
        RetItem.Quantita = CInt(ItemRow("Quantita"))
        RetItem.QtaMisura = CDec(ItemRow("QtaMisura"))
        RetItem.Imponibile = CDec(ItemRow("Imponibile"))
        RetItem.Imposta = CDec(ItemRow("Imposta"))
        RetItem.IDScontrino = CLng(ItemRow("IDScontrino"))
        RetItem.IDDocVendTestataRif = CLng(ItemRow("IDDocVendTestataRif"))
        RetItem.NumRigaRif = CInt(ItemRow("NumRigaRif"))
        If Not ItemRow("ArtCompostoNumRigaRif") Is Nothing AndAlso Not IsDBNull(ItemRow("ArtCompostoNumRigaRif")) Then
            RetItem.ArtCompostoNumRigaRif = CInt(ItemRow("ArtCompostoNumRigaRif"))
        End If
        RetItem.Nota = ItemRow("Nota").ToString
        If Not ItemRow("QuantitaEvasa") Is Nothing AndAlso Not IsDBNull(ItemRow("QuantitaEvasa")) Then
            RetItem.QuantitaEvasa = CInt(ItemRow("QuantitaEvasa"))
        End If
        If Not ItemRow("QtaMisuraEvasa") Is Nothing AndAlso Not IsDBNull(ItemRow("QtaMisuraEvasa")) Then
            RetItem.QtaMisuraEvasa = CDec(ItemRow("QtaMisuraEvasa"))
        End If
        If Not ItemRow("FLEvaso") Is Nothing AndAlso Not IsDBNull(ItemRow("FLEvaso")) Then
            RetItem.Evaso = CBool(ItemRow("FLEvaso"))
        End If
        If Not ItemRow("CodOmaggio") Is Nothing AndAlso Not IsDBNull(ItemRow("CodOmaggio")) Then
            RetItem.TipoOmaggio = CType(ItemRow("CodOmaggio"), DocVendRiga_TipoOmaggio)
        End If
        If Not ItemRow("ValVentilazione") Is Nothing AndAlso Not IsDBNull(ItemRow("ValVentilazione")) Then
            RetItem.ValVentilazione = CDec(ItemRow("ValVentilazione"))
        End If
        ' Taken as-is, including DBNull, so the result can be passed to UpdItem or DelItem.
        RetItem.TimeStamp = ItemRow("TimeStampCol")
        RetItem.CodArt = ItemRow("CodArt").ToString
        RetItem.CodTipoVendArt = CType(ItemRow("CodTipoVendArt"), Articolo_TipoVend)
        If Not ItemRow("Lotto") Is Nothing AndAlso Not IsDBNull(ItemRow("Lotto")) Then
            RetItem.Lotto = ItemRow("Lotto").ToString.Trim
        End If
        If Not ItemRow("CodTipoLotto") Is Nothing AndAlso Not IsDBNull(ItemRow("CodTipoLotto")) Then
            RetItem.CodTipoLotto = CType(ItemRow("CodTipoLotto"), ArtStoricoLotti_Tipo)
        End If
        If Not ItemRow("DataLotto") Is Nothing AndAlso Not IsDBNull(ItemRow("DataLotto")) Then
            RetItem.DataLotto = CDate(ItemRow("DataLotto"))
        End If
        If Not ItemRow("DataScadenzaLotto") Is Nothing AndAlso Not IsDBNull(ItemRow("DataScadenzaLotto")) Then
            RetItem.DataScadenzaLotto = CDate(ItemRow("DataScadenzaLotto"))
        End If
        If Not ItemRow("ArtCompostoRigaRifCodTipo") Is Nothing AndAlso Not IsDBNull(ItemRow("ArtCompostoRigaRifCodTipo")) Then
            RetItem.ArtCompostoRigaRifCodTipo = CType(ItemRow("ArtCompostoRigaRifCodTipo"), DocVendRiga_Tipo)
        End If
        Return RetItem
    End Function

    ''' <summary>
    ''' Hands the base class the table name, the view name, the header id column and the two key
    ''' columns. That key pair, header id plus line number, is the same one GetItem and DelItem use.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        MyBase.New(DBParams, "DocVendRighe", "viewDocVendRighe", "IDDocVendTestata", New String() {"IDDocVendTestata", "NumRiga"})
    End Sub

End Class
