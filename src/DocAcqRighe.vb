' Reads, writes, validates and converts document rows, each held in the DocAcqRiga structure and
' keyed by a header id (IDDocAcqTestata) plus a row number (NumRiga). Inserts, updates and deletes
' go through stored procedures. AddItem and UpdItem copy the returned row timestamp back into the
' caller's item, so a later UpdItem or DelItem sends the current value. GetItem and ClearAllRows
' run plain SQL against the view and table named in the constructor. CheckItem validates a row
' before saving, looking up the supplier code through CodArtFornOK, while Item2DataRow and
' DataRow2Item move a row between the structure and a grid DataRow, the former also deriving
' amounts, VAT and lookup descriptions.
Imports System.Collections.ObjectModel
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared

Public Class DocAcqRighe
    Inherits Anag.AnagBase

    ''' <summary>
    ''' Result of CheckItem, which returns at the first failed check; OK is zero. The numeric order
    ''' differs from the order CheckItem tests in: the purchase unit check (6) runs before the
    ''' quantity (3) and measure (4) checks.
    ''' </summary>
    Public Enum CheckItemResult
        OK = 0
        CodArtFornAssociato = 1
        PezziCartoneValoreErrato = 2
        QuantitaValoreErrato = 3
        QtaMisuraValoreErrato = 4
        CostoNegativo = 5
        UMAcqObbligatoria = 6
    End Enum

    ''' <summary>
    ''' One document row as a value type, so assigning it copies the fields; this is why AddItem and
    ''' UpdItem take it ByRef to hand back the new TimeStamp. A fresh instance has Nothing strings
    ''' and a Nothing collection, so callers run SetDefault first, as GetItem and DataRow2Item do.
    ''' </summary>
    Public Structure DocAcqRiga

        Public IDDocAcqTestata As Long
        Public NumRiga As Integer
        Public CodTipo As DocAcqRiga_Tipo
        Public IDArt As Integer
        Public IDLotto As Long
        Public CodArt As String
        Public IDFornitore As Integer
        Public IDDeposito As Integer
        Public CodArtForn As String
        Public CodArtFornCeDi As String
        Public CodVendita As String
        Public CodLetturaTerm As String
        Public QtaConf As Decimal
        Public Descrizione As String
        Public DescrArtForn As String
        Public IDUnitaMisura As Integer
        Public PezziCartone As Integer
        Public AliquotaIVA As Decimal
        Public CodStatoArt As Articolo_CodStato
        Public Ordinabile As Boolean
        Public CodTipoPrezzo As DocAcqRiga_TipoPrezzo
        Public CostoNettoSconti As Decimal
        Public CostoAggVal As Decimal
        Public CostoAggPerc As Decimal
        Public ScontoVal As Decimal
        ''' <summary>
        ''' Discounts are kept as text, not numbers; GetItem turns commas into dots when reading
        ''' them, while DataRow2Item only trims them.
        ''' </summary>
        Public ScontoPerc As String
        Public ScontoMerce As String
        Public Costo As Decimal
        Public IDUnitaMisuraAcq As Integer
        Public FLEvidenziaDocAcq As Boolean
        ''' <summary>
        ''' Quantita is a whole count and may be negative (CheckItem rejects only zero); QtaMisura
        ''' is the decimal measure that Item2DataRow uses for amounts in place of Quantita when set.
        ''' </summary>
        Public Quantita As Integer
        Public QtaMisura As Decimal
        Public Esportato As Boolean
        Public Nota As String
        Public InfoExport As String
        Public OrdDeposito As Boolean
        Public TipoOmaggio As DocAcqRiga_TipoOmaggio
        Public IDDocAcqTestataRif As Long
        Public NumRigaRif As Integer
        ''' <summary>
        ''' Saved as one pipe-separated string (ids 5 and 9 become "5|9") by AddItem, UpdItem and
        ''' Item2DataRow, and split back on '|' by GetItem and DataRow2Item. Because the collection
        ''' is a reference type, copies of the structure share the same instance.
        ''' </summary>
        Public IDsPrzListinoOrdineMF As Collection(Of Long)
        Public TimeStamp As Object
        ''' <summary>
        ''' Not sent by AddItem or UpdItem and not read by GetItem or DataRow2Item. These stock
        ''' quantities, like the article type flags and the five lookup ids below, are only written
        ''' to the grid row by Item2DataRow.
        ''' </summary>
        Public QtaGiacenza As Integer
        Public QtaMisuraGiacenza As Decimal
        Public CodTipoVendArt As Articolo_TipoVend
        Public FLArtMovMisuraCorpo As Boolean
        Public IDRepartoCassa As Integer
        Public IDCategoria As Integer
        Public IDClasse As Integer
        Public IDSottoClasse As Integer
        Public IDProduttore As Integer
        ''' <summary>
        ''' Lot fields are not sent to the stored procedures. GetItem reads Lotto, ConservazioneATM
        ''' and DataScadenzaLotto from the view but not CodTipoLotto or CodBilanciaLotto, while
        ''' DataRow2Item reads all five when not DBNull.
        ''' </summary>
        Public Lotto As String
        Public CodTipoLotto As ArtStoricoLotti_Tipo
        Public ConservazioneATM As Boolean
        Public DataScadenzaLotto As Date
        Public CodBilanciaLotto As String

        ''' <summary>
        ''' Uses -1 as the "no id" marker for every id and reference, which the class tests
        ''' elsewhere: IDUnitaMisura = -1 gives an empty abbreviation in Item2DataRow, and
        ''' IDUnitaMisuraAcq = -1 fails CheckItem. PezziCartone starts at 1, so a default row passes
        ''' the PezziCartone check, but Quantita starts at 0 and fails the quantity check until set.
        ''' </summary>
        Public Sub SetDefault()

            IDDocAcqTestata = -1
            NumRiga = -1
            IDArt = -1
            IDLotto = -1
            CodArt = String.Empty
            IDFornitore = -1
            IDDeposito = -1
            CodArtForn = String.Empty
            CodArtFornCeDi = String.Empty
            CodVendita = String.Empty
            CodLetturaTerm = String.Empty
            QtaConf = 1
            Descrizione = String.Empty
            DescrArtForn = String.Empty
            IDUnitaMisura = -1
            PezziCartone = 1
            AliquotaIVA = 0
            CodStatoArt = Articolo_CodStato.Attivo
            Ordinabile = True
            CodTipoPrezzo = DocAcqRiga_TipoPrezzo.Listino
            CostoNettoSconti = 0
            CostoAggVal = 0
            CostoAggPerc = 0
            ScontoVal = 0
            ScontoPerc = String.Empty
            ScontoMerce = String.Empty
            Costo = 0
            IDUnitaMisuraAcq = -1
            FLEvidenziaDocAcq = False
            Quantita = 0
            QtaMisura = 0
            Esportato = False
            Nota = String.Empty
            InfoExport = String.Empty
            OrdDeposito = False
            TipoOmaggio = DocAcqRiga_TipoOmaggio.Nessuno
            IDDocAcqTestataRif = -1
            NumRigaRif = -1
            ' A new empty collection, so String.Join in the save methods and the Count test in
            ' Item2DataRow do not meet Nothing for a defaulted item.
            IDsPrzListinoOrdineMF = New Collection(Of Long)
            TimeStamp = Nothing
            QtaGiacenza = 0
            QtaMisuraGiacenza = 0
            CodTipoVendArt = Articolo_TipoVend.Pezzo
            FLArtMovMisuraCorpo = False
            IDRepartoCassa = -1
            IDCategoria = -1
            IDClasse = -1
            IDSottoClasse = -1
            IDProduttore = -1
            Lotto = String.Empty
            CodTipoLotto = ArtStoricoLotti_Tipo.Nessuno
            ConservazioneATM = False
            ' Fixed date kept by DataRow2Item when the row's DataScadenzaLotto is DBNull.
            DataScadenzaLotto = #1/1/1900#
            CodBilanciaLotto = String.Empty

        End Sub

    End Structure

    ''' <summary>
    ''' Gives the base class the table name, the view name and the two key columns, which are the
    ''' same key that GetItem, DelItem and ClearAllRows filter on.
    ''' </summary>
    Public Sub New(ByVal DBParams As DBParams)
        MyBase.New(DBParams, "DocAcqRighe", "viewDocAcqRighe", New String() {"IDDocAcqTestata", "NumRiga"})
    End Sub

    ''' <summary>
    ''' Accepts a supplier code that is either unlinked or already linked to this article.
    ''' GetItemIDArt returns the article tied to that code for the supplier, and -1 counts as no
    ''' link. For example, if code X1 is linked to article 42, it passes for IDArt 42 and fails for
    ''' IDArt 43.
    ''' </summary>
    Private Function CodArtFornOK(ByVal IDFornitore As Integer, ByVal IDArt As Integer, ByVal CodArtForn As String) As Boolean

        Dim EsitoOK As Boolean
        ' The Using block disposes the ArticoliForn instance once the lookup is done.
        Using ArticoliForn As New ArticoliForn(_DBParams)
            Dim IDArtRef As Integer = ArticoliForn.GetItemIDArt(IDFornitore, CodArtForn)
            EsitoOK = (IDArtRef = -1) OrElse (IDArtRef = IDArt)
        End Using

        Return EsitoOK

    End Function

#Region " CRUD "

    Public Sub AddItem(ByRef Item As DocAcqRiga)

        ' Crea SP
        Dim sp As New SqlDBStoredProc("uspInsDocAcqRiga", "@TimeStampCol")

        With Item

            ' Names and values are matched by position, so a new field needs the same slot in both
            ' arrays and in UpdItem. CodTipo and TipoOmaggio go as their numeric text through
            ' ToString("D"), while CodTipoPrezzo goes as the enum value.
            sp.ParamNames = New String() {"@IDDocAcqTestata", "@NumRiga", "@CodTipo", "@IDArt", "@IDLotto",
                "@IDFornitore", "@IDDeposito", "@CodArtForn", "@CodArtFornCeDi", "@CodVendita", "@CodLetturaTerm",
                "@QtaConf", "@Descrizione", "@DescrArtForn", "@IDUnitaMisura", "@PezziCartone",
                "@AliquotaIVA", "@FLOrdinabile", "@CodTipoListino",
                "@CostoNettoSconti", "@CostoAggVal", "@CostoAggPerc", "@ScontoVal",
                "@ScontoPerc", "@ScontoMerce", "@Costo", "@IDUnitaMisuraAcq", "@Quantita",
                "@QtaMisura", "@FLEsportato", "@Nota", "@InfoExport", "@FLOrdDeposito",
                "@CodOmaggio", "@IDDocAcqTestataRif", "@NumRigaRif",
                "@IDsPrzListinoOrdineMF", "@TimeStampCol"}

            ' Valorizza
            sp.ParamValues = New Object() {.IDDocAcqTestata,
                .NumRiga, .CodTipo.ToString("D"), .IDArt, .IDLotto, .IDFornitore, .IDDeposito, .CodArtForn,
                .CodArtFornCeDi, .CodVendita, .CodLetturaTerm, .QtaConf, .Descrizione, .DescrArtForn,
                .IDUnitaMisura, .PezziCartone, .AliquotaIVA, .Ordinabile, .CodTipoPrezzo,
                .CostoNettoSconti, .CostoAggVal, .CostoAggPerc, .ScontoVal, .ScontoPerc, .ScontoMerce,
                .Costo, .IDUnitaMisuraAcq, .Quantita, .QtaMisura, .Esportato, .Nota, .InfoExport,
                .OrdDeposito, .TipoOmaggio.ToString("D"), .IDDocAcqTestataRif, .NumRigaRif, String.Join(Of Long)("|", .IDsPrzListinoOrdineMF), Nothing}

        End With

        ' Esegui SP
        _MSSqlServer.ExecStoredProcedure(sp, _DBConn)
        ' Logging runs after the call with the same name and value arrays, so if
        ' ExecStoredProcedure throws, nothing is logged.
        Log.WriteSPLog(, ,
                                      "DocAcqRighe AddItem",
                                      sp.ParamNames, sp.ParamValues)

        ' Item is ByRef, so the caller's copy receives the new timestamp. Without this, its next
        ' UpdItem or DelItem would send the value it had before the insert.
        Item.TimeStamp = sp.TimeStampFieldValue

    End Sub

    Public Sub UpdItem(ByRef Item As DocAcqRiga)

        ' Crea SP
        Dim sp As New SqlDBStoredProc("uspUpdDocAcqRiga", "@TimeStampCol")

        With Item

            sp.ParamNames = New String() {"@IDDocAcqTestata", "@NumRiga", "@CodTipo", "@IDArt", "@IDLotto",
                "@IDFornitore", "@IDDeposito", "@CodArtForn", "@CodArtFornCeDi", "@CodVendita", "@CodLetturaTerm",
                "@QtaConf", "@Descrizione", "@DescrArtForn", "@IDUnitaMisura", "@PezziCartone",
                "@AliquotaIVA", "@FLOrdinabile", "@CodTipoListino",
                "@CostoNettoSconti", "@CostoAggVal", "@CostoAggPerc", "@ScontoVal",
                "@ScontoPerc", "@ScontoMerce", "@Costo", "@IDUnitaMisuraAcq", "@Quantita",
                "@QtaMisura", "@FLEsportato", "@Nota", "@InfoExport", "@FLOrdDeposito",
                "@CodOmaggio", "@IDDocAcqTestataRif", "@NumRigaRif",
                "@IDsPrzListinoOrdineMF", "@OriginalTimeStampCol", "@TimeStampCol"}

            ' Valorizza
            sp.ParamValues = New Object() {.IDDocAcqTestata,
               .NumRiga, .CodTipo.ToString("D"), .IDArt, .IDLotto, .IDFornitore, .IDDeposito, .CodArtForn,
               .CodArtFornCeDi, .CodVendita, .CodLetturaTerm, .QtaConf, .Descrizione, .DescrArtForn,
               .IDUnitaMisura, .PezziCartone, .AliquotaIVA, .Ordinabile, .CodTipoPrezzo,
               .CostoNettoSconti, .CostoAggVal, .CostoAggPerc, .ScontoVal, .ScontoPerc, .ScontoMerce,
               .Costo, .IDUnitaMisuraAcq, .Quantita, .QtaMisura, .Esportato, .Nota, .InfoExport,
               .OrdDeposito, .TipoOmaggio.ToString("D"), .IDDocAcqTestataRif, .NumRigaRif, String.Join(Of Long)("|", .IDsPrzListinoOrdineMF), .TimeStamp, Nothing}

        End With

        ' Esegui SP
        _MSSqlServer.ExecStoredProcedure(sp, _DBConn)
        Log.WriteSPLog(, ,
                                      "DocAcqRighe UpdItem",
                                      sp.ParamNames, sp.ParamValues)

        ' Replaces the timestamp sent as original with the one returned, keeping the caller's item
        ' in step for further updates.
        Item.TimeStamp = sp.TimeStampFieldValue

    End Sub

    ''' <summary>
    ''' Deletes by key and passes the item's TimeStamp. Item is ByVal because nothing comes back.
    ''' </summary>
    Public Sub DelItem(ByVal Item As DocAcqRiga)

        Dim sp As New SqlDBStoredProc("uspDelDocAcqRiga")
        sp.ParamNames = New String() {"@IDDocAcqTestata", "@NumRiga", "@TimeStampCol"}
        sp.ParamValues = New Object() {Item.IDDocAcqTestata,
            Item.NumRiga, Item.TimeStamp}

        _MSSqlServer.ExecStoredProcedure(sp, _DBConn)
        Log.WriteSPLog(, ,
                                      "DocAcqRighe DelItem",
                                      sp.ParamNames, sp.ParamValues)

    End Sub

    ''' <summary>
    ''' Reads one row from the view by key into a defaulted item. If no row matches, the item keeps
    ''' its SetDefault values (IDDocAcqTestata = -1, TimeStamp Nothing). The reader is closed in
    ''' Finally even if a conversion throws.
    ''' </summary>
    Public Function GetItem(ByVal IDDocAcqTestata As Long, ByVal NumRiga As Integer) As DocAcqRiga

        Dim sqlQuery As String = String.Format("SELECT * FROM viewDocAcqRighe WHERE IDDocAcqTestata = {0} AND NumRiga = {1}", IDDocAcqTestata, NumRiga)

        Dim rd As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(sqlQuery, _DBConn, CommandBehavior.SingleResult)

        ' Restituisce il risultato
        Dim Item As New DocAcqRiga
        Item.SetDefault()

        Try
            If rd.Read Then

                ' Key fields come from the arguments, not the reader.
                Item.IDDocAcqTestata = IDDocAcqTestata
                Item.NumRiga = NumRiga
                ' CShort turns the column into a Short, which is then stored in the enum field;
                ' the same pattern is used for CodTipoPrezzo and TipoOmaggio.
                Item.CodTipo = CShort(rd("CodTipo"))
                Item.IDArt = CInt(rd("IDArt"))
                Item.IDLotto = CLng(rd("IDLotto"))
                ' Text columns go through ToString, so a DBNull becomes an empty string before
                ' Trim rather than throwing.
                Item.CodArt = rd("CodArt").ToString.Trim
                Item.IDFornitore = CInt(rd("IDFornitore"))
                Item.IDDeposito = CInt(rd("IDDeposito"))
                Item.CodArtForn = rd("CodArtForn").ToString.Trim
                Item.CodArtFornCeDi = rd("CodArtFornCeDi").ToString.Trim
                Item.CodVendita = rd("CodVendita").ToString.Trim
                Item.CodLetturaTerm = rd("CodLetturaTerm").ToString.Trim
                Item.QtaConf = CDec(rd("QtaConf"))
                Item.Descrizione = rd("Descrizione").ToString.Trim
                Item.DescrArtForn = rd("DescrArtForn").ToString.Trim
                Item.IDUnitaMisura = CInt(rd("IDUnitaMisura"))
                Item.PezziCartone = CInt(rd("PezziCartone"))
                Item.AliquotaIVA = CDec(rd("AliquotaIVA"))
                Item.Ordinabile = CBool(rd("FLOrdinabile"))
                Item.CodTipoPrezzo = CShort(rd("CodTipoListino"))
                Item.CostoNettoSconti = CDec(rd("CostoNettoSconti"))
                Item.CostoAggVal = CDec(rd("CostoAggVal"))
                Item.CostoAggPerc = CDec(rd("CostoAggPerc"))
                Item.ScontoVal = CDec(rd("ScontoVal"))
                ' Not trimmed, but commas become dots, so "10,5" is read as "10.5".
                Item.ScontoPerc = rd("ScontoPerc").ToString.Replace(",", ".")
                Item.ScontoMerce = rd("ScontoMerce").ToString.Replace(",", ".")
                Item.Costo = CDec(rd("Costo"))
                Item.IDUnitaMisuraAcq = CInt(rd("IDUnitaMisuraAcq"))
                Item.Quantita = CInt(rd("Quantita"))
                Item.QtaMisura = CDec(rd("QtaMisura"))
                Item.Esportato = CBool(rd("FLEsportato"))
                Item.Nota = rd("Nota").ToString.Trim
                Item.InfoExport = rd("InfoExport").ToString.Trim
                Item.OrdDeposito = CBool(rd("FLOrdDeposito"))
                Item.TipoOmaggio = CShort(rd("CodOmaggio"))
                Item.IDDocAcqTestataRif = CLng(rd("IDDocAcqTestataRif"))
                Item.NumRigaRif = CInt(rd("NumRigaRif"))
                ' Reverses the pipe join used when saving.
                Item.IDsPrzListinoOrdineMF = eStringhe.ToInt64Collection(rd("IDsPrzListinoOrdineMF").ToString.Split("|"c))
                Item.TimeStamp = rd("TimeStampCol")

                ' CodTipoLotto and CodBilanciaLotto are not read here and keep their SetDefault
                ' values.
                Item.Lotto = rd("Lotto").ToString.Trim
                Item.ConservazioneATM = CBool(rd("FLConservazioneATMLotto"))
                Item.DataScadenzaLotto = CDate(rd("DataScadenzaLotto"))

            End If
        Finally
            rd.Close()
        End Try

        Return Item

    End Function

#End Region

#Region " Funzioni di servizio "

    ''' <summary>
    ''' Removes every row of the header in a single DELETE. Unlike DelItem, it uses no stored
    ''' procedure, no timestamp and no log entry.
    ''' </summary>
    Public Sub ClearAllRows(ByVal IDDocAcqTestata As Long)

        Dim sqlQuery As String = $"DELETE FROM DocAcqRighe WHERE IDDocAcqTestata = {IDDocAcqTestata}"
        _MSSqlServer.ExecuteNonQuery(sqlQuery, _DBConn)

    End Sub

    ''' <summary>
    ''' Runs the checks in a fixed order and returns the first failure. For example, a row with zero
    ''' quantity and no purchase unit reports UMAcqObbligatoria, not QuantitaValoreErrato. Item is
    ''' ByRef but is not changed.
    ''' </summary>
    Public Function CheckItem(ByRef Item As DocAcqRiga, ByVal CodTipoDoc As DocAcqTestata_Tipo, Optional ByVal QtaMisuraRichiesta As Boolean = False) As CheckItemResult

        ' Controllo codice articolo fornitore
        If Not String.IsNullOrEmpty(Item.CodArtForn) AndAlso Not CodArtFornOK(Item.IDFornitore, Item.IDArt, Item.CodArtForn) Then Return CheckItemResult.CodArtFornAssociato

        ' Controllo PezziCartone
        If CodTipoDoc <> DocAcqTestata_Tipo.ConsegnaMaterIB AndAlso CodTipoDoc <> DocAcqTestata_Tipo.ConsegnaMaterTB AndAlso
            Item.PezziCartone = 0 Then Return CheckItemResult.PezziCartoneValoreErrato

        ' Controllo UMAcq
        If Item.IDUnitaMisuraAcq = -1 Then Return CheckItemResult.UMAcqObbligatoria

        ' Controllo quantità
        If Item.Quantita = 0 Then Return CheckItemResult.QuantitaValoreErrato

        ' Controllo qta misura
        If QtaMisuraRichiesta And Item.QtaMisura = 0 Then Return CheckItemResult.QtaMisuraValoreErrato

        ' Controllo importo prezzo netto scontato
        If Item.CostoNettoSconti < 0 Then Return CheckItemResult.CostoNegativo

        ' Every check passed.
        Return CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Copies the item into a grid DataRow and adds derived values: unit abbreviations,
    ''' VAT-inclusive cost, unit cost, row amount, total and tax, and code/description text from the
    ''' optional lookup tables. Lookups use Rows.Find, so each table needs a primary key on its id.
    ''' An optional table is skipped when it is Nothing or when the item's id for it is -1.
    ''' </summary>
    Public Shared Sub Item2DataRow(ByVal Item As DocAcqRiga, ByRef ItemRow As DataRow, ByVal TipoDoc As DocAcqTestata_Tipo, ByRef UnitaMisura As DataTable,
                                   Optional ByVal RepartiCassa As DataTable = Nothing, Optional ByVal Categorie As DataTable = Nothing,
                                   Optional ByVal Classi As DataTable = Nothing, Optional ByVal SottoClassi As DataTable = Nothing,
                                   Optional ByVal Produttori As DataTable = Nothing)

        ItemRow("IDDocAcqTestata") = Item.IDDocAcqTestata
        ItemRow("NumRiga") = Item.NumRiga
        ItemRow("CodTipo") = Item.CodTipo.ToString("D")
        ItemRow("IDArt") = Item.IDArt
        ItemRow("IDLotto") = Item.IDLotto
        ItemRow("CodArt") = Item.CodArt
        ItemRow("IDFornitore") = Item.IDFornitore
        ItemRow("IDDeposito") = Item.IDDeposito
        ItemRow("CodArtForn") = Item.CodArtForn
        ItemRow("CodArtFornCeDi") = Item.CodArtFornCeDi
        ItemRow("CodVendita") = Item.CodVendita
        ItemRow("CodLetturaTerm") = Item.CodLetturaTerm
        ItemRow("QtaConf") = Item.QtaConf
        ItemRow("Descrizione") = Item.Descrizione
        ItemRow("DescrArtForn") = Item.DescrArtForn
        ItemRow("IDUnitaMisura") = Item.IDUnitaMisura
        ' Empty for -1; any other id must exist in UnitaMisura, since the Sigla column is read
        ' straight from the found row.
        ItemRow("SiglaUnitaMisura") = If(Item.IDUnitaMisura = -1, String.Empty, UnitaMisura.Rows.Find(Item.IDUnitaMisura)("Sigla").ToString)
        ItemRow("PezziCartone") = Item.PezziCartone
        ItemRow("AliquotaIVA") = Item.AliquotaIVA
        ItemRow("CodStatoArt") = Item.CodStatoArt.ToString("D")
        ItemRow("CodTipoVendArt") = Item.CodTipoVendArt
        ItemRow("FLArtMovMisuraCorpo") = Item.FLArtMovMisuraCorpo
        ItemRow("FLOrdinabile") = Item.Ordinabile
        ItemRow("CodTipoListino") = Item.CodTipoPrezzo
        ItemRow("CostoNettoSconti") = Item.CostoNettoSconti
        ItemRow("CostoNettoScontiIvato") = MathFunctions.PiuIVA(Item.CostoNettoSconti, Item.AliquotaIVA, 3)
        ItemRow("CostoAggVal") = Item.CostoAggVal
        ItemRow("CostoAggPerc") = Item.CostoAggPerc
        ItemRow("ScontoVal") = Item.ScontoVal
        ItemRow("ScontoPerc") = Item.ScontoPerc
        ItemRow("ScontoMerce") = Item.ScontoMerce
        ItemRow("Costo") = Item.Costo
        ItemRow("IDUnitaMisuraAcq") = Item.IDUnitaMisuraAcq

        Dim FLImballo As Boolean
        Dim ImportoRiga, TotaleRiga As Decimal

        ' With no purchase unit there is no package logic, and the unit cost equals
        ' CostoNettoSconti.
        If Item.IDUnitaMisuraAcq = -1 Then
            ItemRow("SiglaUnitaMisuraAcq") = String.Empty
            FLImballo = False
            ItemRow("CostoUnitarioNettoSconti") = Item.CostoNettoSconti
        Else
            With UnitaMisura.Rows.Find(Item.IDUnitaMisuraAcq)
                ItemRow("SiglaUnitaMisuraAcq") = .Item("Sigla")
                FLImballo = CBool(.Item("FLImballo"))
                ' For a package unit (FLImballo), the cost is divided by PezziCartone and rounded
                ' to 3 decimals: cost 12.00 with 6 pieces gives 2.000.
                ItemRow("CostoUnitarioNettoSconti") = If(FLImballo, Math.Round(Item.CostoNettoSconti / Item.PezziCartone, 3, MidpointRounding.AwayFromZero), Item.CostoNettoSconti)
            End With
        End If

        ItemRow("UnitaMisuraAcqFLImballo") = FLImballo
        ItemRow("FLEvidenziaDocAcq") = Item.FLEvidenziaDocAcq
        ItemRow("Quantita") = Item.Quantita
        ItemRow("QtaMisura") = Item.QtaMisura
        ItemRow("FLEsportato") = Item.Esportato
        ItemRow("Nota") = Item.Nota
        ItemRow("InfoExport") = Item.InfoExport
        ItemRow("FLOrdDeposito") = Item.OrdDeposito
        ItemRow("CodOmaggio") = Short.Parse(Item.TipoOmaggio.ToString("D"))
        ItemRow("IDDocAcqTestataRif") = Item.IDDocAcqTestataRif
        ItemRow("NumRigaRif") = Item.NumRigaRif
        ItemRow("Lotto") = Item.Lotto
        ItemRow("CodTipoLotto") = Item.CodTipoLotto
        ItemRow("FLConservazioneATMLotto") = Item.ConservazioneATM
        ItemRow("DataScadenzaLotto") = Item.DataScadenzaLotto
        ItemRow("CodBilanciaLotto") = Item.CodBilanciaLotto

        ' Importo riga
        If TipoDoc = DocAcqTestata_Tipo.Ordine Then
            ' For orders, a package unit multiplies cartons by pieces by cost (3 × 6 × 2.50 =
            ' 45.00). Otherwise, piece-sold articles use Quantita and others use QtaMisura.
            ' TipoOmaggio is not consulted here, so a free-goods order row still gets an amount.
            If FLImballo Then
                ImportoRiga = Math.Round(Item.Quantita * Item.PezziCartone * Item.CostoNettoSconti, 2, MidpointRounding.AwayFromZero)
            Else
                ImportoRiga = If(Item.CodTipoVendArt = Articolo_TipoVend.Pezzo,
                    Math.Round(Item.Quantita * Item.CostoNettoSconti, 2, MidpointRounding.AwayFromZero),
                    Math.Round(Item.QtaMisura * Item.CostoNettoSconti, 2, MidpointRounding.AwayFromZero))
            End If
        ElseIf Item.TipoOmaggio = DocAcqRiga_TipoOmaggio.Omaggio Then
            ' For document types other than orders, a free-goods row is worth zero.
            ImportoRiga = 0
        Else
            ' Without QtaMisura the amount is cost × Quantita, signed like Quantita (4.00 × -2 =
            ' -8.00). With QtaMisura, the rounded cost × measure is multiplied by the absolute
            ' Quantita, so the sign is lost: 4.00 × 1.25 = 5.00, then × |-2| = 10.00.
            ImportoRiga = If(Item.QtaMisura = 0,
                Math.Round(Item.CostoNettoSconti * Item.Quantita, 2, MidpointRounding.AwayFromZero),
                Math.Round(Item.CostoNettoSconti * Item.QtaMisura, 2, MidpointRounding.AwayFromZero) * Math.Abs(Item.Quantita))
        End If

        ItemRow("ImportoRiga") = ImportoRiga
        ' A zero amount skips PiuIVA. The total uses the same MathFunctions.PiuIVA helper as the
        ' VAT-inclusive cost, with 2 as the last argument instead of 3.
        TotaleRiga = If(ImportoRiga = 0, 0D, MathFunctions.PiuIVA(ImportoRiga, Item.AliquotaIVA, 2))
        ItemRow("TotaleRiga") = TotaleRiga
        ' Tax is the total minus the amount, rounded to 2 decimals. Free-goods rows get zero tax
        ' even on orders, where the amount and total are not zero.
        ItemRow("ImpostaRiga") = If(Item.TipoOmaggio = DocAcqRiga_TipoOmaggio.Omaggio, 0D, Math.Round(TotaleRiga - ImportoRiga, 2, MidpointRounding.AwayFromZero))

        ' Each lookup writes the code and a "code - description" text, so code 10 with description
        ' Frutta gives "10 - Frutta". The producer lookup writes only the combined text.
        If RepartiCassa IsNot Nothing AndAlso Item.IDRepartoCassa <> -1 Then
            With RepartiCassa.Rows.Find(Item.IDRepartoCassa)
                ItemRow("CodRepartoCassa") = .Item("Codice").ToString
                ItemRow("DescrRepartoCassa") = String.Format("{0} - {1}", .Item("Codice"), .Item("Descrizione"))
            End With
        End If

        If Categorie IsNot Nothing AndAlso Item.IDCategoria <> -1 Then
            With Categorie.Rows.Find(Item.IDCategoria)
                ItemRow("CodCategoria") = .Item("Codice").ToString
                ItemRow("DescrCategoria") = String.Format("{0} - {1}", .Item("Codice"), .Item("Descrizione"))
            End With
        End If

        If Classi IsNot Nothing AndAlso Item.IDClasse <> -1 Then
            With Classi.Rows.Find(Item.IDClasse)
                ItemRow("CodClasse") = .Item("Codice").ToString
                ItemRow("DescrClasse") = String.Format("{0} - {1}", .Item("Codice"), .Item("Descrizione"))
            End With
        End If

        If SottoClassi IsNot Nothing AndAlso Item.IDSottoClasse <> -1 Then
            With SottoClassi.Rows.Find(Item.IDSottoClasse)
                ItemRow("CodSottoClasse") = .Item("Codice").ToString
                ItemRow("DescrSottoClasse") = String.Format("{0} - {1}", .Item("Codice"), .Item("Descrizione"))
            End With
        End If

        If Produttori IsNot Nothing AndAlso Item.IDProduttore <> -1 Then
            With Produttori.Rows.Find(Item.IDProduttore)
                ItemRow("DescrProduttore") = String.Format("{0} - {1}", .Item("Codice"), .Item("Descrizione"))
            End With
        End If

        ' Stock quantities are display-only and are not read back by DataRow2Item.
        ItemRow("QtaGiacenza") = Item.QtaGiacenza
        ItemRow("QtaMisuraGiacenza") = Item.QtaMisuraGiacenza

        ' The label-print flags are set only while the row is detached, that is, not yet added to
        ' a table. Refreshing a row that is already in the table keeps whatever those flags hold.
        If ItemRow.RowState = DataRowState.Detached Then
            ItemRow("FLStampaEtichettaScaffale") = False
            ItemRow("FLStampaEtichettaProdotto") = False
            ItemRow("FLStampaEtichettaLotto") = False
        End If

        ' An empty collection gives an empty string; otherwise the ids are joined with '|'.
        ItemRow("IDsPrzListinoOrdineMF") = If(Item.IDsPrzListinoOrdineMF.Count = 0, String.Empty, String.Join(Of Long)("|", Item.IDsPrzListinoOrdineMF))

    End Sub

    ''' <summary>
    ''' Rebuilds an item from a grid row, the reverse of Item2DataRow; CodArt, the stock quantities,
    ''' the article type flags and the lookup ids are not read back. A header id other than -1
    ''' replaces the row's own IDDocAcqTestata. Columns tested for DBNull keep their SetDefault
    ''' value when null, while the rest are converted directly.
    ''' </summary>
    Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDDocAcqTestata As Long = -1) As DocAcqRiga

        Dim Item As New DocAcqRiga
        Item.SetDefault()

        If IDDocAcqTestata = -1 Then
            Item.IDDocAcqTestata = CLng(ItemRow("IDDocAcqTestata"))
        Else
            Item.IDDocAcqTestata = IDDocAcqTestata
        End If
        Item.NumRiga = CInt(ItemRow("NumRiga"))
        Item.CodTipo = CShort(ItemRow("CodTipo"))
        Item.IDArt = CInt(ItemRow("IDArt"))
        If ItemRow("IDLotto") IsNot Nothing AndAlso Not IsDBNull(ItemRow("IDLotto")) Then
            Item.IDLotto = CLng(ItemRow("IDLotto"))
        End If
        Item.IDFornitore = CInt(ItemRow("IDFornitore"))
        Item.IDDeposito = CInt(ItemRow("IDDeposito"))
        Item.CodArtForn = ItemRow("CodArtForn").ToString.Trim
        Item.CodArtFornCeDi = ItemRow("CodArtFornCeDi").ToString.Trim
        Item.CodVendita = ItemRow("CodVendita").ToString.Trim
        Item.CodLetturaTerm = ItemRow("CodLetturaTerm").ToString.Trim
        Item.QtaConf = CDec(ItemRow("QtaConf"))
        Item.Descrizione = ItemRow("Descrizione").ToString.Trim
        ' Article rows have the description cut to 100 characters; other row types keep the full
        ' text.
        If Item.CodTipo = DocAcqRiga_Tipo.Articolo AndAlso Item.Descrizione.Length > 100 Then
            Item.Descrizione = Item.Descrizione.Substring(0, 100)
        End If
        Item.DescrArtForn = ItemRow("DescrArtForn").ToString.Trim
        Item.IDUnitaMisura = CInt(ItemRow("IDUnitaMisura"))
        Item.PezziCartone = CInt(ItemRow("PezziCartone"))
        Item.AliquotaIVA = CDec(ItemRow("AliquotaIVA"))
        If ItemRow("CodStatoArt") IsNot Nothing AndAlso Not IsDBNull(ItemRow("CodStatoArt")) Then
            Item.CodStatoArt = CShort(ItemRow("CodStatoArt"))
        End If
        Item.Ordinabile = CBool(ItemRow("FLOrdinabile"))
        Item.CodTipoPrezzo = CShort(ItemRow("CodTipoListino"))
        Item.CostoNettoSconti = CDec(ItemRow("CostoNettoSconti"))
        Item.CostoAggVal = CDec(ItemRow("CostoAggVal"))
        Item.CostoAggPerc = CDec(ItemRow("CostoAggPerc"))
        Item.ScontoVal = CDec(ItemRow("ScontoVal"))
        ' Trimmed here, and commas are kept, unlike in GetItem.
        Item.ScontoPerc = ItemRow("ScontoPerc").ToString.Trim
        Item.ScontoMerce = ItemRow("ScontoMerce").ToString.Trim
        Item.Costo = CDec(ItemRow("Costo"))
        Item.IDUnitaMisuraAcq = CInt(ItemRow("IDUnitaMisuraAcq"))
        If ItemRow("FLEvidenziaDocAcq") IsNot Nothing AndAlso Not IsDBNull(ItemRow("FLEvidenziaDocAcq")) Then
            Item.FLEvidenziaDocAcq = CBool(ItemRow("FLEvidenziaDocAcq"))
        End If
        Item.Quantita = CInt(ItemRow("Quantita"))
        If ItemRow("QtaMisura") IsNot Nothing AndAlso Not IsDBNull(ItemRow("QtaMisura")) Then
            Item.QtaMisura = CDec(ItemRow("QtaMisura"))
        End If
        Item.Esportato = CBool(ItemRow("FLEsportato"))
        Item.Nota = ItemRow("Nota").ToString.Trim
        Item.InfoExport = ItemRow("InfoExport").ToString.Trim
        If ItemRow("FLOrdDeposito") IsNot Nothing AndAlso Not IsDBNull(ItemRow("FLOrdDeposito")) Then
            Item.OrdDeposito = CBool(ItemRow("FLOrdDeposito"))
        End If
        If ItemRow("CodOmaggio") IsNot Nothing AndAlso Not IsDBNull(ItemRow("CodOmaggio")) Then
            Item.TipoOmaggio = CShort(ItemRow("CodOmaggio"))
        End If
        If ItemRow("IDDocAcqTestataRif") IsNot Nothing AndAlso Not IsDBNull(ItemRow("IDDocAcqTestataRif")) Then
            Item.IDDocAcqTestataRif = CLng(ItemRow("IDDocAcqTestataRif"))
        End If
        If ItemRow("NumRigaRif") IsNot Nothing AndAlso Not IsDBNull(ItemRow("NumRigaRif")) Then
            Item.NumRigaRif = CInt(ItemRow("NumRigaRif"))
        End If
        If ItemRow("Lotto") IsNot Nothing AndAlso Not IsDBNull(ItemRow("Lotto")) Then
            Item.Lotto = ItemRow("Lotto").ToString.Trim
        End If
        If ItemRow("CodTipoLotto") IsNot Nothing AndAlso Not IsDBNull(ItemRow("CodTipoLotto")) Then
            Item.CodTipoLotto = CShort(ItemRow("CodTipoLotto"))
        End If
        If ItemRow("FLConservazioneATMLotto") IsNot Nothing AndAlso Not IsDBNull(ItemRow("FLConservazioneATMLotto")) Then
            Item.ConservazioneATM = CBool(ItemRow("FLConservazioneATMLotto"))
        End If
        If ItemRow("DataScadenzaLotto") IsNot Nothing AndAlso Not IsDBNull(ItemRow("DataScadenzaLotto")) Then
            Item.DataScadenzaLotto = CDate(ItemRow("DataScadenzaLotto"))
        End If
        If ItemRow("CodBilanciaLotto") IsNot Nothing AndAlso Not IsDBNull(ItemRow("CodBilanciaLotto")) Then
            Item.CodBilanciaLotto = ItemRow("CodBilanciaLotto").ToString.Trim
        End If
        ' A missing or DBNull column gives a new empty collection instead of a split of an empty
        ' string.
        Item.IDsPrzListinoOrdineMF = If(ItemRow("IDsPrzListinoOrdineMF") Is Nothing OrElse IsDBNull(ItemRow("IDsPrzListinoOrdineMF")),
            New Collection(Of Long),
            eStringhe.ToInt64Collection(ItemRow("IDsPrzListinoOrdineMF").ToString.Split("|"c)))
        ' Copied with no DBNull test, so whatever the column holds becomes the TimeStamp sent by
        ' UpdItem and DelItem.
        Item.TimeStamp = ItemRow("TimeStampCol")

        Return Item

    End Function

#End Region

End Class
