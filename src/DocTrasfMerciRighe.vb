' Reads and writes DocTrasfMerciRighe rows, each identified by its header ID plus NumRiga. Rows
' are carried in the DocTrasfMerciRiga structure. AddItems turns a DataTable into structures and
' sends each one through AddItem. AddItem, UpdItem and DelItem call stored procedures and log
' their parameters, and GetItem reads one row back from viewDocTrasfMerciRighe. AddItem and
' UpdItem write a new timestamp back into the structure, and UpdItem and DelItem send it, so a row
' should come from an insert, GetItem or DataRow2Item before it is changed or deleted.
' Item2DataRow and DataRow2Item convert between the structure and a DataRow, and Item2DataRow also
' computes taxable amount, tax and total.
Imports System.Data.SqlClient
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer.MSSqlServer


Public Class DocTrasfMerciRighe
    Inherits Sydadex.Doc.DocBaseRiga

#Region "Public interface"
    Public Sub AddItems(IDDocTrasfMerciTestata As Long, Items As DataTable)
        ' One structure is reused for every row. SetDefault clears it on each pass, so values from
        ' the previous row, including the timestamp AddItem wrote back, do not carry over.
        Dim ItemData As New DocTrasfMerciRiga
        For Each ItemRow As DataRow In Items.Rows
            ItemData.SetDefault()

            ItemData.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata
            ' Every listed column must exist in Items and hold a convertible value, because the
            ' conversions below throw otherwise.
            ItemData.NumRiga = CInt(ItemRow("NumRiga"))
            ItemData.CodTipo = CType(CShort(ItemRow("CodTipo")), DocTrasfMerciRighe_Tipo)
            ItemData.IDArt = CInt(ItemRow("IDArt"))
            ItemData.IDLotto = CLng(ItemRow("IDLotto"))
            ItemData.CodArt = ItemRow("CodArt").ToString
            ItemData.Descrizione = ItemRow("Descrizione").ToString
            ItemData.AliquotaIVA = CDec(ItemRow("AliquotaIVA"))
            ItemData.Costo = CDec(ItemRow("Costo"))
            ItemData.IDUnitaMisura = CInt(ItemRow("IDUnitaMisura"))
            ItemData.Quantita = CInt(ItemRow("Quantita"))
            ItemData.QtaMisura = CDec(ItemRow("QtaMisura"))
            ItemData.IDDocVendTestataRif = CLng(ItemRow("IDDocVendTestataRif"))
            ItemData.NumRigaRif = CInt(ItemRow("NumRigaRif"))
            ItemData.Nota = ItemRow("Nota").ToString

            ' All rows are tied to the single IDDocTrasfMerciTestata passed in, whatever the table
            ' holds, and are inserted one stored-procedure call at a time in table order.
            AddItem(ItemData)
        Next
    End Sub
    Public Sub AddItem(ByRef Item As DocTrasfMerciRiga)
        ' Naming @TimeStampCol here marks it as the timestamp output, which is read back through
        ' TimeStampFieldValue after the call.
        Dim SPParams As New SqlDBStoredProc("uspInsDocTrasfMerciRighe", "@TimeStampCol", Nothing)
        SPParams.ParamNames = New String() {"@IDDocTrasfMerciTestata", "@NumRiga", "@CodTipo", "@IDArt", "@IDLotto", "@CodArt", "@Descrizione", "@AliquotaIVA", "@Costo", "@IDUnitaMisura", "@Quantita", "@QtaMisura", "@IDDocVendTestataRif", "@NumRigaRif", "@Nota", "@TimeStampCol"}
        ' The parameter values must stay in the same order as ParamNames. CodTipo is sent as its
        ' numeric text through format "D", so a value of 2 goes as "2" rather than the member
        ' name, and the final Nothing is the slot for the returned timestamp.
        SPParams.ParamValues = New Object() {Item.IDDocTrasfMerciTestata, Item.NumRiga, Item.CodTipo.ToString("D"), Item.IDArt, Item.IDLotto, Item.CodArt, Item.Descrizione, Item.AliquotaIVA, Item.Costo, Item.IDUnitaMisura, Item.Quantita, Item.QtaMisura, Item.IDDocVendTestataRif, Item.NumRigaRif, Item.Nota, Nothing}

        _MSSqlServer.ExecStoredProcedure(SPParams, _DBConn, ReturnValueType.None, 360)
        [Shared].Log.WriteSPLog([Shared].Log.LevelType.Detail,
                                [Shared].Log.LoggerType.DB_Classes,
                                "DocTrasfMerciRighe AddItem",
                                SPParams.ParamNames,
                                SPParams.ParamValues,
                                Nothing)

        ' Item is ByRef because the structure is a value type; without ByRef the caller's copy
        ' would not receive the new timestamp.
        Item.TimeStamp = SPParams.TimeStampFieldValue
    End Sub
    Public Sub UpdItem(ByRef Item As DocTrasfMerciRiga)
        Dim SPParams As New SqlDBStoredProc("uspUpdDocTrasfMerciRighe", "@TimeStampCol", Nothing)
        SPParams.ParamNames = New String() {"@IDDocTrasfMerciTestata", "@NumRiga", "@CodTipo", "@IDArt", "@IDLotto", "@CodArt", "@Descrizione", "@AliquotaIVA", "@Costo", "@IDUnitaMisura", "@Quantita", "@QtaMisura", "@IDDocVendTestataRif", "@NumRigaRif", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' Item.TimeStamp, read or written earlier, is sent as @OriginalTimeStampCol, and the last
        ' slot receives the new timestamp.
        SPParams.ParamValues = New Object() {Item.IDDocTrasfMerciTestata, Item.NumRiga, Item.CodTipo.ToString("D"), Item.IDArt, Item.IDLotto, Item.CodArt, Item.Descrizione, Item.AliquotaIVA, Item.Costo, Item.IDUnitaMisura, Item.Quantita, Item.QtaMisura, Item.IDDocVendTestataRif, Item.NumRigaRif, Item.Nota, Item.TimeStamp, Nothing}

        _MSSqlServer.ExecStoredProcedure(SPParams, _DBConn, ReturnValueType.None, 360)
        [Shared].Log.WriteSPLog([Shared].Log.LevelType.Detail,
                                [Shared].Log.LoggerType.DB_Classes,
                                "DocTrasfMerciRighe UpdItem",
                                SPParams.ParamNames,
                                SPParams.ParamValues,
                                Nothing)

        ' The new timestamp replaces the old one, so a later UpdItem or DelItem on the same
        ' structure sends the current value.
        Item.TimeStamp = SPParams.TimeStampFieldValue
    End Sub
    Public Sub DelItem(Item As DocTrasfMerciRiga)
        Dim SPParams As New SqlDBStoredProc("uspDelDocTrasfMerciRighe", Nothing, Nothing)
        SPParams.ParamNames = New String() {"@IDDocTrasfMerciTestata", "@NumRiga", "@TimeStampCol"}
        ' Only the two key columns and the last known timestamp are sent, so the other fields of
        ' Item are not needed for a delete.
        SPParams.ParamValues = New Object() {Item.IDDocTrasfMerciTestata, Item.NumRiga, Item.TimeStamp}

        _MSSqlServer.ExecStoredProcedure(SPParams, _DBConn, ReturnValueType.None, 360)
        [Shared].Log.WriteSPLog([Shared].Log.LevelType.Detail,
                                [Shared].Log.LoggerType.DB_Classes,
                                "DocTrasfMerciRighe DelItem",
                                SPParams.ParamNames,
                                SPParams.ParamValues,
                                Nothing)
    End Sub
    Public Function GetItem(IDDocTrasfMerciTestata As Long, NumRiga As Integer) As DocTrasfMerciRiga
        Dim SQLQuery As String = String.Format("SELECT * FROM viewDocTrasfMerciRighe WHERE IDDocTrasfMerciTestata = {0} AND NumRiga = {1}", IDDocTrasfMerciTestata, NumRiga)
        ' The reader is closed in the Finally block even if a conversion throws while fields are
        ' read.
        Dim ItemReader As SqlDataReader = _MSSqlServer.ExecuteReader(SQLQuery, _DBConn, CommandBehavior.SingleResult, 360)

        Dim ItemData As New DocTrasfMerciRiga
        ' If no row matches, the structure comes back with its SetDefault values
        ' (IDDocTrasfMerciTestata and NumRiga both -1), which callers can test for.
        ItemData.SetDefault()
        Try
            If ItemReader.Read Then
                ItemData.IDDocTrasfMerciTestata = IDDocTrasfMerciTestata
                ItemData.NumRiga = NumRiga
                ItemData.CodTipo = CType(CShort(ItemReader("CodTipo")), DocTrasfMerciRighe_Tipo)
                ItemData.IDArt = CInt(ItemReader("IDArt"))
                ' A null IDLotto leaves the default -1. The other columns are converted directly
                ' and must not be null.
                If Not IsDBNull(ItemReader("IDLotto")) Then ItemData.IDLotto = CLng(ItemReader("IDLotto"))
                ItemData.CodArt = ItemReader("CodArt").ToString.Trim
                ItemData.Descrizione = ItemReader("Descrizione").ToString.Trim
                ItemData.AliquotaIVA = CDec(ItemReader("AliquotaIVA"))
                ItemData.Costo = CDec(ItemReader("Costo"))
                ItemData.IDUnitaMisura = CInt(ItemReader("IDUnitaMisura"))
                ItemData.Quantita = CInt(ItemReader("Quantita"))
                ItemData.QtaMisura = CDec(ItemReader("QtaMisura"))
                ItemData.IDDocVendTestataRif = CLng(ItemReader("IDDocVendTestataRif"))
                ItemData.NumRigaRif = CInt(ItemReader("NumRigaRif"))
                ItemData.Nota = ItemReader("Nota").ToString.Trim
                ' The timestamp is kept as the raw Object the reader returns and is later sent
                ' back unchanged by UpdItem and DelItem.
                ItemData.TimeStamp = ItemReader("TimeStampCol")
            End If
        Finally
            ItemReader.Close()
        End Try

        Return ItemData
    End Function

    ''' <summary>
    ''' Results of CheckItem; anything other than OK names the first field that failed.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        QuantitaValoreErrato
        QtaMisuraValoreErrato
    End Enum
    Public Function CheckItem(ByRef Item As DocTrasfMerciRiga, Optional QtaMisuraRichiesta As Boolean = False) As CheckItemResult
        ' Quantita is checked first, so a row with both Quantita and QtaMisura at zero reports
        ' QuantitaValoreErrato.
        If Item.Quantita = 0 Then Return CheckItemResult.QuantitaValoreErrato
        ' QtaMisura only has to be non-zero when the caller asks for it.
        If QtaMisuraRichiesta And Item.QtaMisura = 0 Then Return CheckItemResult.QtaMisuraValoreErrato

        Return CheckItemResult.OK
    End Function
#End Region

    Public Sub New(DBParams As DBParams)
        ' The composite key (IDDocTrasfMerciTestata, NumRiga) matches what GetItem and DelItem use
        ' to identify a row, and the header column is what ClearAllRows deletes by.
        MyBase.New(DBParams,
                   "DocTrasfMerciRighe",
                   "viewDocTrasfMerciRighe",
                   "IDDocTrasfMerciTestata",
                   {"IDDocTrasfMerciTestata", "NumRiga"})
    End Sub

    ''' <summary>
    ''' Fills an existing DataRow that must already have every column written below; the shared
    ''' UnitaMisura table supplies the unit abbreviation.
    ''' </summary>
    Public Shared Sub Item2DataRow(Item As DocTrasfMerciRiga, ByRef ItemRow As DataRow, ByRef UnitaMisura As DataTable)
        ItemRow("IDDocTrasfMerciTestata") = Item.IDDocTrasfMerciTestata
        ItemRow("NumRiga") = Item.NumRiga
        ItemRow("CodTipo") = Item.CodTipo.ToString("D")
        ItemRow("IDArt") = Item.IDArt
        ItemRow("IDLotto") = Item.IDLotto
        ItemRow("CodArt") = Item.CodArt
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow("AliquotaIVA") = Item.AliquotaIVA
        ItemRow("Costo") = Item.Costo
        ItemRow("IDUnitaMisura") = Item.IDUnitaMisura
        ' An IDUnitaMisura of -1 gives an empty abbreviation. Any other ID is looked up with
        ' Rows.Find, so UnitaMisura needs a primary key on that ID and must contain it.
        ItemRow("SiglaUnitaMisura") = If(Item.IDUnitaMisura = -1, String.Empty, UnitaMisura.Rows.Find(Item.IDUnitaMisura)("Sigla").ToString)
        ItemRow("Quantita") = Item.Quantita
        ItemRow("QtaMisura") = Item.QtaMisura
        ItemRow("IDDocVendTestataRif") = Item.IDDocVendTestataRif
        ItemRow("NumRigaRif") = Item.NumRigaRif
        ItemRow("Nota") = Item.Nota
        ItemRow("FLAbilitaGestLotti") = Item.FLAbilitaGestLotti
        ItemRow("Lotto") = Item.Lotto
        ItemRow("CodTipoLotto") = Item.CodTipoLotto.ToString("D")
        ItemRow("DataLotto") = Item.DataLotto
        ItemRow("DataScadenzaLotto") = Item.DataScadenzaLotto

        ' Calcolo valori collegati necessari per la collezione riepiloghi imponibili/imposte
        Dim Imponibile As Decimal = Item.Costo * If(Item.QtaMisura = 0, Item.Quantita, (Item.QtaMisura * Item.Quantita))
        ' Imponibile is Costo times Quantita, or times QtaMisura*Quantita when QtaMisura is set.
        ' With Costo 2.50, Quantita 4 and QtaMisura 0 it is 10.00; with QtaMisura 1.5 it is 15.00.
        ' Imposta is rounded to 2 decimals with midpoint away from zero, so 10.00 at rate 22 gives
        ' 2.20, and a zero rate gives 0 without rounding.
        Dim Imposta As Decimal = If(Item.AliquotaIVA = 0, 0, Math.Round((Imponibile * Item.AliquotaIVA) / 100, 2, MidpointRounding.AwayFromZero))

        ItemRow("Imponibile") = Imponibile
        ItemRow("Imposta") = Imposta
        ' Totale is the sum of the two rounded parts, so 10.00 plus 2.20 gives 12.20.
        ItemRow("Totale") = Imponibile + Imposta
    End Sub
    ''' <summary>
    ''' An IDDocTrasfMerciTestata of -1 means take the header ID from the row. Any other value
    ''' overrides the row's value, which lets rows be assigned to a different header.
    ''' </summary>
    Public Shared Function DataRow2Item(ItemRow As DataRow, Optional ByVal IDDocTrasfMerciTestata As Long = -1) As DocTrasfMerciRiga
        Dim ItemData As New DocTrasfMerciRiga
        ItemData.SetDefault()

        ItemData.IDDocTrasfMerciTestata = If(IDDocTrasfMerciTestata = -1, CLng(ItemRow("IDDocTrasfMerciTestata")), IDDocTrasfMerciTestata)
        ItemData.NumRiga = CInt(ItemRow("NumRiga"))
        ItemData.CodTipo = CType(CShort(ItemRow("CodTipo")), DocTrasfMerciRighe_Tipo)
        ItemData.IDArt = CInt(ItemRow("IDArt"))
        ' IDLotto and the lot columns below may be null and then keep their SetDefault values. The
        ' remaining columns, including TimeStampCol, must exist in the row.
        If Not ItemRow("IDLotto") Is Nothing AndAlso Not IsDBNull(ItemRow("IDLotto")) Then ItemData.IDLotto = CLng(ItemRow("IDLotto"))
        ItemData.CodArt = ItemRow("CodArt").ToString.Trim()
        ItemData.Descrizione = ItemRow("Descrizione").ToString.Trim
        ItemData.AliquotaIVA = CDec(ItemRow("AliquotaIVA"))
        ItemData.Costo = CDec(ItemRow("Costo"))
        ItemData.IDUnitaMisura = CInt(ItemRow("IDUnitaMisura"))
        ItemData.Quantita = CInt(ItemRow("Quantita"))
        ItemData.QtaMisura = CDec(ItemRow("QtaMisura"))
        ItemData.IDDocVendTestataRif = CLng(ItemRow("IDDocVendTestataRif"))
        ItemData.NumRigaRif = CInt(ItemRow("NumRigaRif"))
        ItemData.Nota = ItemRow("Nota").ToString.Trim
        ItemData.TimeStamp = ItemRow("TimeStampCol")

        If Not ItemRow("FLAbilitaGestLotti") Is Nothing AndAlso Not IsDBNull(ItemRow("FLAbilitaGestLotti")) Then ItemData.FLAbilitaGestLotti = CBool(ItemRow("FLAbilitaGestLotti"))
        If Not ItemRow("Lotto") Is Nothing AndAlso Not IsDBNull(ItemRow("Lotto")) Then ItemData.Lotto = ItemRow("Lotto").ToString.Trim
        ' The stored numeric code is converted to ArtStoricoLotti_Tipo through Short, so it must
        ' fit in that range.
        If Not ItemRow("CodTipoLotto") Is Nothing AndAlso Not IsDBNull(ItemRow("CodTipoLotto")) Then ItemData.CodTipoLotto = CType(CShort(ItemRow("CodTipoLotto")), ArtStoricoLotti_Tipo)
        If Not ItemRow("DataLotto") Is Nothing AndAlso Not IsDBNull(ItemRow("DataLotto")) Then ItemData.DataLotto = CDate(ItemRow("DataLotto"))
        If Not ItemRow("DataScadenzaLotto") Is Nothing AndAlso Not IsDBNull(ItemRow("DataScadenzaLotto")) Then ItemData.DataScadenzaLotto = CDate(ItemRow("DataScadenzaLotto"))

        Return ItemData
    End Function

    ''' <summary>
    ''' Holds one row in memory. Item2DataRow and DataRow2Item read and write the lot fields, while
    ''' the stored procedures and GetItem do not use them.
    ''' </summary>
    Public Structure DocTrasfMerciRiga
        Dim IDDocTrasfMerciTestata As Long
        Dim NumRiga As Integer
        Dim CodTipo As Enumerati.DocTrasfMerciRighe_Tipo
        Dim IDArt As Integer
        Dim IDLotto As Long
        Dim CodArt As String
        Dim Descrizione As String
        Dim AliquotaIVA As Decimal
        Dim Costo As Decimal
        Dim IDUnitaMisura As Integer
        Dim Quantita As Integer
        Dim QtaMisura As Decimal
        Dim IDDocVendTestataRif As Long
        Dim NumRigaRif As Integer
        Dim Nota As String
        ''' <summary>
        ''' Kept as Object so the database value can be passed back to the stored procedures without
        ''' conversion.
        ''' </summary>
        Dim TimeStamp As Object
        Dim SiglaUM As String
        Dim FLAbilitaGestLotti As Boolean
        Dim Lotto As String
        Dim CodTipoLotto As ArtStoricoLotti_Tipo
        Dim DataLotto As Date
        Dim DataScadenzaLotto As Date

        ''' <summary>
        ''' Sets the -1 ID sentinels, empty strings, zero amounts and 1/1/1900 dates that the
        ''' readers above keep when a column is null. CodTipo is not reset.
        ''' </summary>
        Public Sub SetDefault()
            Me.IDDocTrasfMerciTestata = -1
            Me.NumRiga = -1
            Me.IDArt = -1
            Me.IDLotto = -1
            Me.CodArt = String.Empty
            Me.Descrizione = String.Empty
            Me.AliquotaIVA = Decimal.Zero
            Me.Costo = Decimal.Zero
            Me.IDUnitaMisura = -1
            Me.Quantita = 0
            Me.QtaMisura = Decimal.Zero
            Me.IDDocVendTestataRif = -1
            Me.NumRigaRif = -1
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing
            Me.SiglaUM = String.Empty
            Me.FLAbilitaGestLotti = False
            Me.Lotto = String.Empty
            Me.CodTipoLotto = ArtStoricoLotti_Tipo.Punti2Decimali
            Me.DataLotto = #1/1/1900#
            Me.DataScadenzaLotto = #1/1/1900#
        End Sub
    End Structure

End Class
