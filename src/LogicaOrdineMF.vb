Imports Sydadex.DB.SqlServer
Imports Sydadex.Base
Imports Sydadex.Shared
Imports Sydadex.Anag
Imports System.ComponentModel
Imports Sydadex.Anag.Articoli
Imports Sydadex.Anag.PuntiVendita
Imports Sydadex.Doc.DocAcqTestata
Imports Sydadex.Doc.DocAcqRighe

''' <summary>
''' Gestione ordini di fornitura multiforn
''' </summary>
Public Class LogicaOrdineMF
    Implements IDisposable
    ''' <summary>
    ''' -1 means no header; it is used in filters, row keys and when saving.
    ''' </summary>
    Public Property IDDocAcqTestata As Long = -1


    ''' <summary>
    ''' Classe che contiene le informazioni relative al prezzo attualmente valido, al netto delle sottoscorte, che sono archiviati nel listino degli articoli fornitore.
    ''' </summary>
    Public Class ArtFornInfo

        ''' <summary>
        ''' -1 and 0 mean nothing found; callers test IDArtForn = -1.
        ''' </summary>
        Public IDArtForn As Long = -1
        Public IDArtFornPrezzoListino As Long = -1
        Public PrezzoListinoNetto As Decimal = 0

        ''' <summary>
        ''' Contiene tutti gli ID dei prezzi listino attivi alla data corrente di elaborazione presenti sul fornitore dell'articolo cercato.
        ''' Vi sono prezzi listino di tipo PROMO, NORMALE, EDI.
        ''' </summary>
        Public IDsArtFornPrezzoListino As New ObjectModel.Collection(Of Long)

    End Class

    Private ReadOnly _DBParams As MSSqlServer.DBParams
    Private _MSSqlServer As MSSqlServer
    Private _PuntoVendita As PuntoVendita
    Private _ArticoliForn As ArticoliForn
    Private _ArticoliFornPV As ArticoliFornPV
    Private _ArtFornPrezziListino As ArtFornPrezziListino

    Private Const Rel_Forn_Righe = "FORNITORE-RIGHE"
    Private Const Rel_Riga_PrezziListino = "RIGA-PREZZILISTINO"

    ''' <summary>
    ''' Tabelle di appoggio
    ''' </summary>
    Private _dtUnitaMisura As DataTable = Nothing
    Private _dtRepartiCassa As DataTable = Nothing
    Private _dtCategorie As DataTable = Nothing
    Private _dtClassi As DataTable = Nothing
    Private _dtSottoClassi As DataTable = Nothing
    Private _dtProduttori As DataTable = Nothing

    Public Sub New(DBParams As MSSqlServer.DBParams)

        _DBParams = DBParams
        _MSSqlServer = New MSSqlServer
        _PuntoVendita.SetDefault()
        _ArticoliForn = New ArticoliForn(_DBParams)
        _ArticoliFornPV = New ArticoliFornPV(_DBParams)
        _ArtFornPrezziListino = New ArtFornPrezziListino(_DBParams)

        '-- Carica tabelle di appoggio
        Using UM As New UnitaMisura(_DBParams)
            Me._dtUnitaMisura = UM.ItemList(New String() {Anag.UnitaMisura_Fields.IDUnitaMisura, Anag.UnitaMisura_Fields.Sigla, Anag.UnitaMisura_Fields.FLImballo})
        End Using
        Using RCAS As New RepartiCassa(_DBParams)
            Me._dtRepartiCassa = RCAS.ItemList(New String() {"IDRepartoCassa", "Codice", "Descrizione"}, Nothing, Anag.RepartiCassa_Fields.Codice)
        End Using
        Using CAT As New Categorie(_DBParams)
            Me._dtCategorie = CAT.ItemList(New String() {Anag.Categoria_Fields.IDCategoria, Anag.Categoria_Fields.Codice, Anag.Categoria_Fields.Descrizione}, Nothing, Anag.Categoria_Fields.Codice)
        End Using
        Using CLS As New Classi(_DBParams)
            Me._dtClassi = CLS.ItemList(New String() {Anag.Classi_Fields.IDClasse, Anag.Classi_Fields.IDCategoria, Anag.Classi_Fields.Codice, Anag.Classi_Fields.Descrizione}, Nothing, Anag.Classi_Fields.Codice)
        End Using
        Using SCLS As New SottoClassi(_DBParams)
            Me._dtSottoClassi = SCLS.ItemList(New String() {Anag.SottoClassi_Fields.IDSottoClasse, Anag.SottoClassi_Fields.IDClasse, Anag.SottoClassi_Fields.Codice, Anag.SottoClassi_Fields.Descrizione}, Nothing, Anag.SottoClassi_Fields.Codice)
        End Using
        Using PRO As New Produttori(_DBParams)
            Me._dtProduttori = PRO.ItemList(New String() {Anag.Produttore_Fields.IDProduttore, Anag.Produttore_Fields.Codice, Anag.Produttore_Fields.Descrizione}, Nothing, Anag.Produttore_Fields.Codice)
        End Using

    End Sub

    ''' <summary>
    ''' This is raised once for each selected line that MoveItems skips.
    ''' </summary>
    Public Shadows Event MoveRows_Error(ByVal e As MoveRows_Error_EventArg)

    Private _IDFornPrioritario As Integer
    Private _IDsForn() As Integer
    Private _InfoForn As Hashtable

    ''' <summary>
    ''' The reference date defaults to today with no time. It is used as yyyyMMdd in the validity
    ''' filters.
    ''' </summary>
    Private _DataRiferimento As Date = Now.Date()

    Public Property DataRiferimento() As Date

        Get
            Return Me._DataRiferimento
        End Get

        Set(value As Date)
            Me._DataRiferimento = value
        End Set

    End Property

    Public Property IDFornPrioritario() As Integer

        Get
            Return Me._IDFornPrioritario
        End Get

        Set(value As Integer)
            Me._IDFornPrioritario = value
        End Set

    End Property

    Public Property IDsForn() As Integer()

        Get
            Return Me._IDsForn
        End Get

        Set(value As Integer())
            Me._IDsForn = value
        End Set

    End Property


    ''' <summary>
    ''' Cerca l'articolo fornitore attualmente valido al momento richiesto per ordine
    ''' </summary>
    Public Function GetUsefulValidArtFornInfo(IDArt As Integer) As LogicaOrdineMF.ArtFornInfo

        Dim sSort As String
        Dim sFilter As String
        Dim colItems As ObjectModel.Collection(Of Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino)
        Dim ArtFornInf As New ArtFornInfo
        Dim PrezzoNetto As Decimal
        Dim PercCorrettiva As Decimal
        Dim IDArtForn As Long
        Dim Campi() As String = {"IDFornitore", "IDArtForn"}
        Dim rArtFornRows() As DataRow
        Dim dtArtForn As DataTable

        '-- Imposta filtri
        sFilter = String.Format("{0} = {1} AND {2} = {3} AND ", ArtFornPV_Fields.IDPV, Me._PuntoVendita.ID, ArtFornPV_Fields.IDArt, IDArt) & _
                  String.Format("{0} = 1 AND {1} = 1 AND ", ArtFornPV_Fields.FLAttivo, ArtFornPV_Fields.FLOrdinabile) & _
                  String.Format("({0} = '19000101' OR ({1} <> '19000101' AND {2} > '{3:yyyyMMdd}'))", ArtFornPV_Fields.DataNPO, ArtFornPV_Fields.DataNPO, ArtFornPV_Fields.DataNPO, Me._DataRiferimento)

        ' Newest supplier articles come first, which decides the fallback article and ties on
        ' equal prices.
        sSort = String.Format("{0} DESC", Anag.ArtFornPV_Fields.ArtFornDataInserimento)

        '-- Carica articoli fornitore aperti
        dtArtForn = Me._ArticoliFornPV.ItemList(Campi, sFilter, sSort)

        '-- Cerca articolo fornitore valido secondo priorità fornitori
        For RowCounter = 0 To Me._IDsForn.Count - 1
            ' Suppliers are visited in the order of _IDsForn, and this order decides ties.
            rArtFornRows = dtArtForn.Select(String.Format("{0} = {1}", Anag.ArtFornPV_Fields.IDFornitore, Me._IDsForn(RowCounter)))
            '-- Per ogni fornitore possono esserci più articoli
            For RowCounter2 = 0 To rArtFornRows.GetUpperBound(0)
                IDArtForn = rArtFornRows(RowCounter2)(Anag.ArtFornPV_Fields.IDArtForn)
                '-- Carica prezzo listino valido alla data richiesta. Qui possono esistere più prezzi validi sullo stesso articolo, con diverso tipo. Sarebbe corretto avere un solo tipo attivo in un certo periodo
                sFilter = String.Format("{0} = {1} AND {2} = {3} AND ", ArtFornPrezziListino_Fields.IDArtForn, IDArtForn, ArtFornPrezziListino_Fields.IDClusterPrezzi, Me._PuntoVendita.IDClusterPrezzi) & _
                          String.Format("{0} <= '{1:yyyyMMdd}' AND ", ArtFornPrezziListino_Fields.DataInizioValidita, Me._DataRiferimento) & _
                          String.Format("({0} = '19000101' OR ({1} <> '19000101' AND {2} >= '{3:yyyyMMdd}'))", ArtFornPrezziListino_Fields.DataFineValidita, ArtFornPrezziListino_Fields.DataFineValidita, ArtFornPrezziListino_Fields.DataFineValidita, Me._DataRiferimento)
                ' When several prices are valid, the one with the latest start date wins, then the
                ' highest CodTipo.
                sSort = String.Format("{0} DESC, {1} DESC", ArtFornPrezziListino_Fields.DataInizioValidita, ArtFornPrezziListino_Fields.CodTipo)

                colItems = Me._ArtFornPrezziListino.GetItems(sFilter, sSort, 1)
                If colItems.Count > 0 Then
                    With colItems.Item(0)
                        '-- Ricalcola prezzo listino al netto scorta
                        PrezzoNetto = .PrezzoNetto
                        ' _IDsForn is built from the keys of _InfoForn in Init, so every supplier
                        ' in the loop has an entry. A Nothing value converts to 0, which means no
                        ' correction.
                        PercCorrettiva = Me._InfoForn.Item(Me._IDsForn(RowCounter))
                        If PercCorrettiva <> 0 Then
                            ' The supplier percentage is added to the net price, and only the
                            ' correction is rounded to 3 decimals. Example: 10.00 at 5 gives 10.00
                            ' + 0.500 = 10.50; 12.345 at -3 gives 12.345 - 0.370 = 11.975.
                            PrezzoNetto += Math.Round((PrezzoNetto * PercCorrettiva) / 100, 3)
                        End If
                        ' The candidate replaces the current choice when nothing is chosen yet,
                        ' when the current price is 0, or when it is strictly cheaper. Equal
                        ' prices keep the first one found, in the order of _IDsForn and then
                        ' newest insertion first. A 0 price never beats a non-zero one, and any
                        ' priced row replaces a fallback that has no price.
                        If ArtFornInf.IDArtForn = -1 OrElse ArtFornInf.PrezzoListinoNetto = 0 OrElse (PrezzoNetto <> 0 AndAlso PrezzoNetto < ArtFornInf.PrezzoListinoNetto) Then
                            '-- Carica prezzo listino più conveniente
                            ArtFornInf.IDArtForn = IDArtForn
                            ArtFornInf.IDArtFornPrezzoListino = .ID
                            '-- Mi valorizzo con i dati che verranno visualizzati ed utilizzati come riferimento
                            ArtFornInf.PrezzoListinoNetto = PrezzoNetto
                        End If
                        ' Every valid price found is collected, for all suppliers, not only the
                        ' chosen one. These IDs follow the line as IDsPrzListinoOrdineMF.
                        ArtFornInf.IDsArtFornPrezzoListino.Add(.ID)
                    End With
                ElseIf ArtFornInf.IDArtForn = -1 Then
                    '-- Se non ho trovato nessun articolo fornitore valido, prendo il primo articolo fornitore valido con priorità minore, che suppongo sia l' ultima dal punto di vista creazione, per caricarmi SL1
                    ArtFornInf.IDArtForn = IDArtForn
                End If
            Next
        Next


        Return ArtFornInf

    End Function

    Public Sub AssignRow2Forn(ByRef Item As DocAcqRiga, ArtFornInfo As ArtFornInfo)

        Dim rArtForn As Anag.Articoli.ArticoliForn.ArticoloForn
        Dim rArtFornListino As Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino
        Dim rArtFornPV As Anag.Articoli.ArticoliFornPV.ArticoloFornPV

        '-- Non posso associare un fornitore ad un articolo, perchè nessuno di questi ha quell' articolo o è configurato nel punto vendita
        If ArtFornInfo.IDArtForn = -1 Then
            Item.IDFornitore = Me._IDFornPrioritario
            Item.CodArtForn = String.Empty
            Item.IDDeposito = -1
            Item.PezziCartone = 1
            Item.CodTipoPrezzo = Enumerati.DocAcqRiga_TipoPrezzo.Nessuno
            Item.CostoNettoSconti = 0
            Item.CostoAggVal = 0
            Item.CostoAggPerc = 0
            Item.ScontoVal = 0
            Item.ScontoPerc = String.Empty
            Item.Costo = 0
            Item.Ordinabile = False
            Item.IDsPrzListinoOrdineMF = New ObjectModel.Collection(Of Long)
            Exit Sub
        End If

        '-- Carica record articolo fornitore
        rArtForn = Me._ArticoliForn.GetItem(ArtFornInfo.IDArtForn)
        rArtFornListino = Me._ArtFornPrezziListino.GetItem(ArtFornInfo.IDArtFornPrezzoListino)
        rArtFornPV = Me._ArticoliFornPV.GetItem(rArtForn.ID, Me._PuntoVendita.ID)

        Item.IDFornitore = rArtForn.IDFornitore
        Item.CodArtForn = rArtForn.CodArtForn
        Item.PezziCartone = rArtForn.PezziCartone

        Item.IDDeposito = rArtFornPV.IDDepositoForn

        '--  Valorizza prezzo e sconti da listino
        Select Case rArtFornListino.Tipo
            Case Enumerati.ArtFornPrezzoListino_Tipo.Promo
                Item.CodTipoPrezzo = Enumerati.DocAcqRiga_TipoPrezzo.Promo
            Case Enumerati.ArtFornPrezzoListino_Tipo.Normale
                Item.CodTipoPrezzo = Enumerati.DocAcqRiga_TipoPrezzo.Listino
        End Select

        Item.Costo = rArtFornListino.Prezzo
        Item.CostoAggVal = rArtFornListino.CostoAggVal
        Item.CostoAggPerc = rArtFornListino.CostoAggPerc
        Item.ScontoVal = rArtFornListino.ScontoVal
        Item.ScontoPerc = rArtFornListino.ScontoPerc

        '-- NB: Non ricalcolo il prezzo perchè su QuerySnapshot ho spesso prodotto un prezzo listino tramite compilazione inserimenti di settimane diverse.
        '-- Il Load risulta quindi essere il massimo valore di questi prezzi. Su query listino ho invece la possibilità di visualizzare al netto scorte questi prezzi listino condizionati
        '-- dal fornitore ma non dal load quindi.
        Item.CostoNettoSconti = ArtFornInfo.PrezzoListinoNetto
        Item.Ordinabile = rArtFornPV.Ordinabile
        '-- ID prezzo listino origine ritrovamento per tener traccia della selezione dell'utente tra prezzi Promo e normali
        Item.IDsPrzListinoOrdineMF = ArtFornInfo.IDsArtFornPrezzoListino

    End Sub

    ''' <summary>
    ''' Aggiorna riga dell'ordine con le info del fornitore
    ''' </summary>
    ''' <param name="Item">RowOrdine da cambiare</param>
    ''' <param name="IDArtForn">ID Articolo Fornitore</param>
    Public Sub AssignRow2Forn(ByRef Item As DataRow, IDArtForn As Long)

        Dim rArtForn As Anag.Articoli.ArticoliForn.ArticoloForn
        Dim rArtFornListino As Anag.Articoli.ArtFornPrezziListino.ArtFornPrezzoListino
        Dim rArtFornPV As Anag.Articoli.ArticoliFornPV.ArticoloFornPV
        Dim Message As String

        '-- Carica record articolo fornitore
        rArtForn = Me._ArticoliForn.GetItem(IDArtForn)
        ' Here the price comes from GetValidItemID for the target article, not from the
        ' cheapest-price rule in GetUsefulValidArtFornInfo.
        rArtFornListino = Me._ArtFornPrezziListino.GetItem(Me._ArtFornPrezziListino.GetValidItemID(rArtForn.ID, Me._PuntoVendita.IDClusterPrezzi, Me._DataRiferimento))
        rArtFornPV = Me._ArticoliFornPV.GetItem(rArtForn.ID, Me._PuntoVendita.ID)

        ' The message is built before the fields change, so it still reads the old supplier from
        ' the row.
        Message = String.Format("L'articolo ID {0} spostato dal fornitore ID {1} -> {2} Art Forn ID {3}", rArtForn.IDArt, Item(DocAcqRighe_Fields.IDFornitore), rArtForn.IDFornitore, IDArtForn)
        Log.WriteLog(Log.LevelType.Warning, Log.LoggerType.Main, Message)

        '-- Valorizza
        Item(DocAcqRighe_Fields.IDFornitore) = rArtForn.IDFornitore
        Item(DocAcqRighe_Fields.CodArtForn) = rArtForn.CodArtForn
        Item(DocAcqRighe_Fields.IDDeposito) = rArtFornPV.IDDepositoForn
        Item(DocAcqRighe_Fields.PezziCartone) = rArtForn.PezziCartone
        '--  Valorizza prezzo e sconti da listino
        Select Case rArtFornListino.Tipo
            Case Enumerati.ArtFornPrezzoListino_Tipo.Promo
                Item(DocAcqRighe_Fields.CodTipoListino) = Enumerati.DocAcqRiga_TipoPrezzo.Promo.ToString("D")
            Case Enumerati.ArtFornPrezzoListino_Tipo.Normale
                Item(DocAcqRighe_Fields.CodTipoListino) = Enumerati.DocAcqRiga_TipoPrezzo.Listino.ToString("D")
        End Select
        Item(DocAcqRighe_Fields.Costo) = rArtFornListino.Prezzo
        Item(DocAcqRighe_Fields.CostoAggVal) = rArtFornListino.CostoAggVal
        Item(DocAcqRighe_Fields.CostoAggPerc) = rArtFornListino.CostoAggPerc
        Item(DocAcqRighe_Fields.ScontoVal) = rArtFornListino.ScontoVal
        Item(DocAcqRighe_Fields.ScontoPerc) = rArtFornListino.ScontoPerc

        '-- NB: Non ricalcolo il prezzo perchè su QuerySnapshot ho spesso prodotto un prezzo listino tramite compilazione inserimenti di settimane diverse.
        '-- Il Load risulta quindi essere il massimo valore di questi prezzi.
        Item(DocAcqRighe_Fields.CostoNettoSconti) = Math.Round(rArtFornListino.PrezzoNetto + ((rArtFornListino.PrezzoNetto * CDec(Me._InfoForn.Item(rArtForn.IDFornitore))) / 100), 3)
        Item("FLOrdinabile") = rArtFornPV.Ordinabile

    End Sub

    Public Sub AssignRow2Forn(ByRef Item As DocAcqRiga)

        AssignRow2Forn(Item, Me.GetUsefulValidArtFornInfo(Item.IDArt))

    End Sub

    Public Sub SaveRows()

        Dim DocAcqRowItem As DocAcqRighe.DocAcqRiga
        Dim colIDsPrzListino As ObjectModel.Collection(Of Long)
        Dim RowsPrzListino() As DataRow

        Using DocAcqRows As New DocAcqRighe(Me._DBParams)
            '-- Valorizza IDDocAcq e reinserisci le righe dell'ordine
            DocAcqRows.ClearAllRows(Me.IDDocAcqTestata)
            For rowcounter As Integer = 0 To Me._dtRighe.Rows.Count - 1
                Dim row As DataRow = Me._dtRighe.Rows(rowcounter)
                ' Every row is bound to the current header before saving, including rows added for
                ' another header.
                row(DocAcqRighe_Fields.IDDocAcqTestata) = Me.IDDocAcqTestata
                '-- Forza a Nothing, devo già valorizzarlo su MoveRows
                row(DocAcqRighe_Fields.IDsPrzListinoOrdineMF) = Nothing
                DocAcqRowItem = DocAcqRighe.DataRow2Item(row)

                colIDsPrzListino = New ObjectModel.Collection(Of Long)
                ' This needs the dataset relation, so GetDataSet must have run. The child rows
                ' hold the price rows of every supplier for the article.
                RowsPrzListino = row.GetChildRows(Rel_Riga_PrezziListino)
                If Extentions.IsNotNullOrEmpty(RowsPrzListino) Then
                    For rowcounter2 As Integer = 0 To RowsPrzListino.GetUpperBound(0)
                        colIDsPrzListino.Add(RowsPrzListino(rowcounter2)(ArtFornPrezziListino_Fields.IDArtFornPrezzoListino))
                    Next
                End If
                DocAcqRowItem.IDsPrzListinoOrdineMF = colIDsPrzListino

                DocAcqRows.AddItem(DocAcqRowItem)

            Next

        End Using

    End Sub

    Private _dsOrdine As DataSet
    Private _dtFornitori As DataTable
    Private _dtRighe As DataTable
    Private _dtPrezziListino As DataTable

    Public ReadOnly Property OrdineMF() As DataSet
        Get
            Return Me._dsOrdine
        End Get
    End Property

    Public ReadOnly Property OrdineMF_Righe() As DataTable
        Get
            Return Me._dtRighe
        End Get
    End Property

    Private Function ComputeNumRiga() As Integer

        Dim num As Object

        num = Me._dsOrdine.Tables("DocAcqRighe").Compute(String.Format("MAX({0})", DocAcqRighe_Fields.NumRiga), Nothing)

        If num IsNot Nothing AndAlso Not IsDBNull(num) Then
            Return CInt(num) + 1
        Else
            Return 1
        End If

    End Function

    Public Function GetDataSet() As DataSet

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Main, "LogicaOrdineMF.GetDataSet: Inizio")

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Main, "LogicaOrdineMF.GetDataSet: Acquisizione Info Fornitori con Priorità")
        Dim Filter As String
        Using FornPV As New FornPuntiVendita(Me._DBParams)
            ' _IDsForn must already be filled by Init, because it forms the IN list of suppliers.
            Filter = String.Format("{0} = {1} AND {2} IN ({3})", Anag.FornitorePV_Fields.IDPV, Me._PuntoVendita.ID, Anag.FornitorePV_Fields.IDFornitore, String.Join(Of Integer)(",", Me._IDsForn))
            Me._dtFornitori = FornPV.ItemList(Nothing, Filter, Anag.FornitorePV_Fields.CodPrioritaForn, Nothing, "Fornitore_PuntoVendita")
        End Using

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Main, "LogicaOrdineMF.GetDataSet: Acquisizione Righe Ordine.")

        Using DOCRows As New DocAcqRighe(Me._DBParams)
            Filter = String.Format("{0} = {1}", DocAcqRighe_Fields.IDDocAcqTestata, Me.IDDocAcqTestata)
            Me._dtRighe = DOCRows.ItemList(Nothing, Filter, DocAcqRighe_Fields.NumRiga)
            ' The relations and the other methods find this table by this name.
            Me._dtRighe.TableName = "DocAcqRighe"
        End Using

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Main, "LogicaOrdineMF.GetDataSet: Acquisizione Listini Validi alla Data Ordine.")

        '-- In questo punto va richiamata questa procedure perchè devo caricarmi quella determinata data nel path.. ovvero in IDDocAcqTestata
        Me._dtPrezziListino = Me._ArtFornPrezziListino.GetValidSalesPriceList(Me.IDDocAcqTestata)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Main, "LogicaOrdineMF.GetDataSet: Popolamento dataset e creazione relazioni.")
        Me._dsOrdine = New DataSet("OrdineMForn")
        ' The supplier table is the parent of Rel_Forn_Righe, which is created with constraints.
        ' IDFornitore must be unique there, and every line's IDFornitore must be one of the loaded
        ' suppliers, both when the relation is added and on later edits.
        Me._dsOrdine.Tables.Add(Me._dtFornitori)

        '-- Aggiungi tabella righe
        Me._dsOrdine.Tables.Add(Me._dtRighe)

        '-- Lista prezzi dell' articolo selezionato dai fornitori
        Me._dsOrdine.Tables.Add(Me._dtPrezziListino)

        '-- Relazione fornitore e righe d'ordine
        Me._dsOrdine.Relations.Add(LogicaOrdineMF.Rel_Forn_Righe, Me._dsOrdine.Tables("Fornitore_PuntoVendita").Columns(Anag.FornitorePV_Fields.IDFornitore), Me._dsOrdine.Tables("DocAcqRighe").Columns(DocAcqRighe_Fields.IDFornitore))
        ' This relation has no constraints and matches on IDArt only. So each line's child rows
        ' are the price rows of that article from every supplier, and removing a line does not
        ' cascade.
        Me._dsOrdine.Relations.Add(LogicaOrdineMF.Rel_Riga_PrezziListino, Me._dsOrdine.Tables("DocAcqRighe").Columns(DocAcqRighe_Fields.IDArt), Me._dsOrdine.Tables("Fornitore_Articoli_PrezziListino").Columns(Anag.ArtFornPrezziListino_Fields.IDArt), False)

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Main, "LogicaOrdineMF.GetDataSet: Fine")
        '-- Risetto il dtRighe in quanto il dataset modificherà il riferimento originario e non ho il riferimento diretto
        Me._dtRighe = Me._dsOrdine.Tables("DocAcqRighe")

        Return Me._dsOrdine

    End Function

    Public Sub MoveItems(SelRowNums As ObjectModel.Collection(Of Integer), IDFornitore As Integer)

        Dim rRow As DataRow
        Dim rArtForn() As DataRow
        Dim Filter As String

        For RowCounter As Integer = 0 To SelRowNums.Count - 1

            ' NumRiga values from the caller are matched against the current header only.
            rRow = Me._dsOrdine.Tables("DocAcqRighe").Rows.Find(New Object() {Me.IDDocAcqTestata, SelRowNums(RowCounter)})

            '-- controllo che sia lo stesso fornitore
            If CInt(rRow(DocAcqRighe_Fields.IDFornitore)) = IDFornitore Then
                RaiseEvent MoveRows_Error(New MoveRows_Error_EventArg With {
                                          .Tipo = SpostaRigheOrdine_TipoErrore.ArticoloGiaAssociato,
                                          .CodArt = rRow(DocAcqRighe_Fields.CodArt).ToString,
                                          .CodArtCassa = rRow(DocAcqRighe_Fields.CodVendita).ToString,
                                          .CodLetturaTerm = rRow(DocAcqRighe_Fields.CodLetturaTerm).ToString,
                                          .Descrizione = rRow(DocAcqRighe_Fields.Descrizione).ToString,
                                          .Quantita = rRow(DocAcqRighe_Fields.Quantita)})
                Continue For
            End If

            '-- Verifica se l'articolo fornitore è spostabile, quindi è riconducibile allo stesso articolo.. con sicurezza..
            Filter = String.Format("{0} = {1} AND {2} = {3}", Anag.ArtFornPrezziListino_Fields.IDFornitore, IDFornitore, Anag.ArtFornPrezziListino_Fields.IDArt, rRow(DocAcqRighe_Fields.IDArt))
            ' Only the price table loaded for the order date is searched. A line can move only
            ' when the target supplier has a price row for the same IDArt.
            rArtForn = Me._dsOrdine.Tables("Fornitore_Articoli_PrezziListino").Select(Filter)

            If rArtForn.Length = 0 Then
                RaiseEvent MoveRows_Error(New MoveRows_Error_EventArg With {
                                          .Tipo = SpostaRigheOrdine_TipoErrore.ArticoloNonOrdinabile,
                                          .CodArt = rRow(DocAcqRighe_Fields.CodArt).ToString,
                                          .CodArtCassa = rRow(DocAcqRighe_Fields.CodVendita).ToString,
                                          .CodLetturaTerm = rRow(DocAcqRighe_Fields.CodLetturaTerm).ToString,
                                          .Descrizione = rRow(DocAcqRighe_Fields.Descrizione).ToString,
                                          .Quantita = rRow(DocAcqRighe_Fields.Quantita)})
                Continue For
            End If

            ' The first matching price row gives the supplier article for the target supplier.
            AssignRow2Forn(rRow, CLng(rArtForn(0)(ArticoliForn_Fields.IDArtForn)))

        Next

    End Sub

    Public Sub AddItem(Item As DocAcqRighe.DocAcqRiga)

        Dim Row As DataRow

        ' The key is IDDocAcqTestata then NumRiga. If the key is not found, a line with the same
        ' IDArt is reused, so an order holds at most one line per article added here.
        Row = Me._dtRighe.Rows.Find(New Object() {Item.IDDocAcqTestata, Item.NumRiga})

        '-- Verifica che non abbia già inserito questo articolo sullo stesso ordine. Nel caso associa i dati alla stessa riga e non crearne un' altra
        If Row Is Nothing Then
            Dim FoundRows() As DataRow = Me._dtRighe.Select(String.Format("{0} = {1}", DocAcqRighe_Fields.IDArt, Item.IDArt))
            If FoundRows.Length <> 0 Then
                Row = FoundRows(0)
            End If
        End If
        '-- In caso di già caricato una riga con quell' articolo nell' ordine fornitore, sovrascrivo. Se non disponibile lo inserisco in coda
        If Row Is Nothing Then
            Row = Me._dtRighe.NewRow
        End If

        If Item.NumRiga = -1 Then
            Item.NumRiga = Me.ComputeNumRiga
        End If

        DocAcqRighe.Item2DataRow(Item, Row, Enumerati.DocAcqTestata_Tipo.Ordine, Me._dtUnitaMisura, Me._dtRepartiCassa, Me._dtCategorie, Me._dtClassi, Me._dtSottoClassi, Nothing)

        ' Only a newly created line is Detached. A reused line is overwritten in place and gets no
        ' new price rows.
        If Row.RowState = DataRowState.Detached Then
            Me._dtRighe.Rows.Add(Row)
            ' A line with no supplier article, as set by the fallback in AssignRow2Forn, has an
            ' empty CodArtForn and no price IDs, so nothing is loaded.
            If Not String.IsNullOrEmpty(Item.CodArtForn) AndAlso Extentions.IsNotNullOrEmpty(Item.IDsPrzListinoOrdineMF) Then
                '-- Dal DB carico le informazioni mancanti per l' associazione del listino selezionato alla riga ordine corrente.
                Dim dtListino As DataTable = Me._ArtFornPrezziListino.ItemList(Nothing, String.Format("{0} IN ({1})", Anag.ArtFornPrezziListino_Fields.IDArtFornPrezzoListino, String.Join(Of Long)(",", Item.IDsPrzListinoOrdineMF)))
                For Each rRow As DataRow In dtListino.Rows
                    ' Imported rows become children of the new line through IDArt in
                    ' Rel_Riga_PrezziListino.
                    Me._dtPrezziListino.ImportRow(rRow)
                Next
            End If
        End If

    End Sub

    Public Sub DelItems(SelRowNums As ObjectModel.Collection(Of Integer))

        Dim rRow As DataRow
        Dim PrezziListino() As DataRow

        For RowCounter As Integer = 0 To SelRowNums.Count - 1
            ' Line numbers not found are skipped.
            rRow = Me._dtRighe.Rows.Find(New Object() {Me.IDDocAcqTestata, SelRowNums(RowCounter)})
            If rRow Is Nothing Then Continue For


            ' Because the relation has no cascade, price rows of the line are removed by hand
            ' before the line itself.
            PrezziListino = rRow.GetChildRows(Rel_Riga_PrezziListino)
            '-- Rimuovi relativi prezzi listino alla riga
            If PrezziListino.Length > 0 Then
                For rowcounter2 As Integer = 0 To PrezziListino.GetUpperBound(0)
                    Me._dtPrezziListino.Rows.Remove(PrezziListino(rowcounter2))
                Next
            End If

            Me._dtRighe.Rows.Remove(rRow)

        Next

        ' Removed rows are already gone from the tables. AcceptChanges also marks every remaining
        ' row as Unchanged.
        Me._dtPrezziListino.AcceptChanges()
        Me._dtRighe.AcceptChanges()

    End Sub

    Public Function ComputeImponibile() As Decimal

        Dim num As Object

        ' An empty filter sums all lines. No lines gives DBNull, which returns 0.
        num = Me._dtRighe.Compute(String.Format("SUM({0})", DocAcqRighe_Fields.ImportoRiga), String.Empty)

        If num IsNot Nothing AndAlso Not IsDBNull(num) Then
            Return CDec(num)
        Else
            Return 0
        End If

    End Function

    Public Function ComputeImposta() As Decimal

        Dim num As Object

        ' The same rule applies to tax: no lines returns 0.
        num = Me._dtRighe.Compute(String.Format("SUM({0})", DocAcqRighe_Fields.ImpostaRiga), String.Empty)

        If num IsNot Nothing AndAlso Not IsDBNull(num) Then
            Return CDec(num)
        Else
            Return 0
        End If

    End Function

    ''' <summary>
    ''' This must run before GetDataSet and the price lookups, because it sets the store, the
    ''' suppliers and their percentages.
    ''' </summary>
    Public Sub Init(PuntoVendita As PuntoVendita)

        Dim Filter As String
        Dim keys As ICollection

        Me._PuntoVendita = PuntoVendita

        '-- Test per la valorizzazione dei fornitori da interrogare e del prioritario
        Using ForniPV As New FornPuntiVendita(Me._DBParams)
            Filter = String.Format("{0} = {1} AND {2} > 0", Anag.FornitorePV_Fields.IDPV, Me._PuntoVendita.ID, Anag.FornitorePV_Fields.CodPrioritaForn)
            ' Only suppliers with CodPrioritaForn > 0 for this store take part. The key is the
            ' supplier, and the value is the correction percentage.
            Me._InfoForn = ForniPV.HTItemList(Anag.FornitorePV_Fields.IDFornitore, Anag.FornitorePV_Fields.OrdiniMF_PercCorrettiva, Filter)
        End Using
        keys = Me._InfoForn.Keys
        ' With no suppliers this creates an empty array.
        ReDim Me._IDsForn(keys.Count - 1)

        keys.CopyTo(Me._IDsForn, 0)

        Using forn As New Fornitori(Me._DBParams)
            '-- Selezione fornitore con priorità massima
            Me._IDFornPrioritario = forn.GetItemIDs(String.Format("{0} > 0", Anag.Fornitore_Fields.CodPriorita), Anag.Fornitore_Fields.CodPriorita, 1)(0)
        End Using

    End Sub

    Public Enum SpostaRigheOrdine_TipoErrore As Integer
        ArticoloGiaAssociato = 0
        ArticoloNonOrdinabile = 1
    End Enum

    Public Class MoveRows_Error_EventArg
        Public Tipo As SpostaRigheOrdine_TipoErrore
        Public Property CodArt() As String
        Public Property CodArtCassa() As String
        Public Property CodLetturaTerm() As String
        Public Property Descrizione() As String
        Public Property Quantita() As Decimal

    End Class

#Region "IDisposable"

    Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)

        If Not Me.disposedValue Then
            If disposing Then
                '-- Liberare le risorse gestite
                Me._ArticoliForn.Dispose()
                Me._ArticoliFornPV.Dispose()
                Me._ArtFornPrezziListino.Dispose()


                '-- Tabelle di appoggio
                Me._dtUnitaMisura.Dispose()
                Me._dtRepartiCassa.Dispose()
                Me._dtCategorie.Dispose()
                Me._dtClassi.Dispose()
                Me._dtSottoClassi.Dispose()
                Me._dtProduttori.Dispose()

                ' The dataset exists only after GetDataSet.
                If Me._dsOrdine IsNot Nothing Then
                    Me._dsOrdine.Dispose()
                End If

            End If

            Me.disposedValue = True
        End If

    End Sub

    ' Visual Basic aggiunge questo codice per implementare in modo corretto il modello Dispose.
    Public Sub Dispose() Implements IDisposable.Dispose

        Dispose(True)
        GC.SuppressFinalize(Me)

    End Sub

#End Region

End Class
