' Business logic for purchase and sales documents held as DataTables. It prepares article
' price-management data from document lines, totals a purchase document and its tax, turns a
' stored purchase document into a new sales document, compares a goods-reception document with its
' reference purchase document, and builds a per-rate VAT summary for sales lines. Methods read the
' line tables the caller passes in. When they need master data or persistence, they open
' short-lived data-access objects with the connection parameters given to the constructor.
' DocAcq_ComputeTotali relies on DocAcq_ComputeTotaleMerce and DocAcq_ComputeImposta and keeps its
' result in a table that is reused across calls, while both price routines return the
' ArtPrezziVendCluster DataSet after pruning and enriching its "Principale" rows.
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Doc.Base
Imports Sydadex.Settings
Imports Sydadex.Shared

''' <summary>
''' Extends LogicaGestDocBase, whose DocVend_ComputeTotaleMerce is used by CalcolaRiepilogoIVA. One
''' instance holds the connection parameters and the cached purchase-totals table, so the next
''' DocAcq_ComputeTotali call on the same instance overwrites the totals of the previous one.
''' </summary>
Public Class LogicaGestDoc
    Inherits LogicaGestDocBase
    Implements IDisposable

    ''' <summary>
    ''' Connection parameters handed to every data-access object the methods create. They are
    ''' Nothing when the parameterless constructor was used.
    ''' </summary>
    Private ReadOnly _DBParams As MSSqlServer.DBParams
    ''' <summary>
    ''' Result table of DocAcq_ComputeTotali. It is created on the first call with keys 0 to 6 and
    ''' then refilled in place, so every call returns this same instance.
    ''' </summary>
    Private _dtDocAcqTotali As DataTable
    ''' <summary>
    ''' Records that Dispose(Boolean) has run for this instance.
    ''' </summary>
    Private disposedValue As Boolean

    ''' <summary>
    ''' Builds price-management rows for the articles on a production document. It fetches the
    ''' cluster's price info for the distinct articles and drops rows the caller need not see. For
    ''' each remaining row it fills the new purchase cost, the cost change and either recomputed
    ''' sale prices or the markup and margin implied by the current prices. RigheDoc needs IDArt,
    ''' NumRiga, CostoArt, DescrArt and the VAT-rate column; lines with IDArt -1 are ignored.
    ''' </summary>
    Public Function DocProd_GetInfoGestPrzVendArt(ByVal IDClusterPrezzi As Integer, ByVal DataDoc As Date, ByVal RigheDoc As DataTable, ByVal RicalcolaPrezziVendArt As Boolean, ByVal VisualizzaTuttiArt As Boolean, ByVal ManageAlternativePrices As Boolean) As DataSet

        ' Distinct article IDs as strings, in line-number order. The array starts empty, so
        ' GetUpperBound(0) is -1 and the first ReDim Preserve makes a one-element array.
        Dim IDArtsDoc() As String = {}

        ' Lines with IDArt -1 are skipped, and sorting by NumRiga fixes the order of the ID list.
        For Each DRRigaDoc As DataRow In RigheDoc.Select(MSSqlServer.FieldName_IDArt & " <> -1", MSSqlServer.FieldName_NumRiga)
            Dim IDArt_VAL As String = DRRigaDoc(MSSqlServer.FieldName_IDArt).ToString
            ' IDs are compared as strings, so an article appearing on several lines is requested
            ' only once.
            If Array.IndexOf(IDArtsDoc, IDArt_VAL) = -1 Then
                ReDim Preserve IDArtsDoc(IDArtsDoc.GetUpperBound(0) + 1)
                IDArtsDoc(IDArtsDoc.GetUpperBound(0)) = IDArt_VAL
            End If
        Next

        '-----------------------------------------
        'Acquisizione info gestione prezzi articolo
        Dim DSInfoGestPrzVendArt As DataSet
        ' The data-access object is disposed as soon as the DataSet is obtained; everything
        ' afterwards works only on the returned tables.
        Using ArtPrezziVendCluster As New ArtPrezziVendCluster(Me._DBParams)
            ' ManageAlternativePrices is passed on here, and the loop below reads child rows
            ' through the Info-AlternativePrices relation only when this flag is set.
            DSInfoGestPrzVendArt = ArtPrezziVendCluster.GetInfoGestionePrzVendArtDoc(IDClusterPrezzi, IDArtsDoc, ManageAlternativePrices)
        End Using

        Dim DRInfoGestPrzVendArt As DataRow
        Dim CostoArt_VAL As Decimal
        Dim PrezzoAcq_VAL As Decimal
        Dim PrezzoVend_VAL As Decimal
        Dim PercRicarico_VAL As Decimal
        Dim Aliquota_VAL As Decimal

        '----------------------------------------
        For Each DRRigaDoc As DataRow In RigheDoc.Select(MSSqlServer.FieldName_IDArt & " <> -1", MSSqlServer.FieldName_NumRiga)

            ' Select returns an array, so removing the current row from the table inside the loop
            ' does not disturb iteration. When an article is on several lines, its info rows are
            ' visited once per line and the last line's values remain. A row removed while
            ' handling an earlier line is no longer found for later lines.
            For Each DRInfoGestPrzVendArt In DSInfoGestPrzVendArt.Tables("Principale").Select(String.Concat(MSSqlServer.FieldName_IDArt, " = ", DRRigaDoc(MSSqlServer.FieldName_IDArt).ToString))
                Dim DataUltimoAcqAssoluta_VAL As Date = CDate(DRInfoGestPrzVendArt("DataUltimoAcqAssoluta"))
                Dim NumPezzi_VAL As Integer = CInt(DRInfoGestPrzVendArt("NumPezzi"))

                ' Cost per line comes from the document line. With NumPezzi above 1 it is scaled
                ' to the pack, e.g. 1.2345 × 6 = 7.407 after rounding to three decimals away from
                ' zero.
                CostoArt_VAL = CDec(DRRigaDoc("CostoArt"))

                If NumPezzi_VAL > 1 Then
                    CostoArt_VAL = Math.Round(CostoArt_VAL * NumPezzi_VAL, 3, MidpointRounding.AwayFromZero)
                End If

                ' The stored purchase price is the reference for both the display filter and the
                ' percentage change.
                PrezzoAcq_VAL = CDec(DRInfoGestPrzVendArt("PrezzoAcq"))

                PrezzoVend_VAL = CDec(DRInfoGestPrzVendArt("PrezzoVend"))

                ' Unless the caller asked for all articles, a row with a nonzero sale price is
                ' dropped when the cost is unchanged or a purchase later than the document date
                ' already exists. Rows with a zero sale price are always kept.
                If VisualizzaTuttiArt = False AndAlso PrezzoVend_VAL <> 0 AndAlso (CostoArt_VAL = PrezzoAcq_VAL OrElse DataUltimoAcqAssoluta_VAL > DataDoc) Then
                    DSInfoGestPrzVendArt.Tables("Principale").Rows.Remove(DRInfoGestPrzVendArt)
                    Continue For
                End If

                ' The VAT rate shown is the one on the document line, and the alternative-price
                ' rows below reuse it.
                DRInfoGestPrzVendArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_AliquotaIVA) = DRRigaDoc(Anag.Articoli.ArtPrezziVendCluster.FieldName_AliquotaIVA)

                ' The supplier article code is not read from the production line and is set to an
                ' empty string.
                DRInfoGestPrzVendArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_CodArtForn) = String.Empty
                DRInfoGestPrzVendArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_DescrArt) = DRRigaDoc(Anag.Articoli.ArtPrezziVendCluster.FieldName_DescrArt)

                ' NewPrezzoAcq holds the new cost next to the stored PrezzoAcq so the two can be
                ' compared.
                DRInfoGestPrzVendArt("NewPrezzoAcq") = CostoArt_VAL

                ' With no stored purchase price the change is reported as 100 percent. Otherwise,
                ' e.g., a stored price of 10.00 and a new cost of 11.00 give (11 − 10) / 10 × 100
                ' = 10.00, rounded to two decimals.
                If PrezzoAcq_VAL = 0 Then
                    DRInfoGestPrzVendArt("PercDeltaPrezzoAcq") = CDec(100)
                Else
                    DRInfoGestPrzVendArt("PercDeltaPrezzoAcq") = Math.Round((CostoArt_VAL - PrezzoAcq_VAL) / PrezzoAcq_VAL * 100, 2, MidpointRounding.AwayFromZero)
                End If

                ' With recalculation on, the sale price is rebuilt from the new cost and the
                ' stored markup PercRicarico. Otherwise the stored sale price is kept and markup
                ' and margin are recomputed against the new cost.
                If RicalcolaPrezziVendArt = True Then
                    PercRicarico_VAL = CDec(DRInfoGestPrzVendArt("PercRicarico"))
                    Aliquota_VAL = CDec(DRRigaDoc(Anag.Articoli.ArtPrezziVendCluster.FieldName_AliquotaIVA))
                    ' PiuPercentuale is called with the cost, the markup and 2. Its result becomes
                    ' the new net sale price, from which the margin and the VAT-inclusive price
                    ' below are derived.
                    PrezzoVend_VAL = PiuPercentuale(CostoArt_VAL, PercRicarico_VAL, 2)

                    DRInfoGestPrzVendArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVend) = PrezzoVend_VAL

                    DRInfoGestPrzVendArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercMargine) = CalcolaMargine(PrezzoVend_VAL, CostoArt_VAL)
                    ' The VAT-inclusive figure goes to the column named PrezzoVendIvato plus
                    ' "New", leaving the stored PrezzoVendIvato column untouched for comparison.
                    DRInfoGestPrzVendArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVendIvato & "New") = PiuIVA(PrezzoVend_VAL, Aliquota_VAL, 2)

                    ' In this method alternative prices are recomputed only in the recalculation
                    ' branch. Each child row gets the same cost and VAT rate but uses its own
                    ' markup.
                    If ManageAlternativePrices = True Then

                        Dim RowAlternativePrice As DataRow = Nothing

                        For Each RowAlternativePrice In DRInfoGestPrzVendArt.GetChildRows("Info-AlternativePrices")

                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_AliquotaIVA) = Aliquota_VAL
                            RowAlternativePrice("NewPrezzoAcq") = CostoArt_VAL
                            PercRicarico_VAL = CDec(RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercRicarico))
                            PrezzoVend_VAL = PiuPercentuale(CostoArt_VAL, PercRicarico_VAL, 2)

                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVend) = PrezzoVend_VAL
                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercMargine) = CalcolaMargine(PrezzoVend_VAL, CostoArt_VAL)
                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVendIvato & "New") = PiuIVA(PrezzoVend_VAL, Aliquota_VAL, 2)
                        Next

                    End If
                Else
                    PrezzoVend_VAL = CDec(DRInfoGestPrzVendArt("PrezzoVend"))

                    ' Markup and margin are derived from the unchanged sale price and the new
                    ' cost. The new VAT-inclusive price simply copies the stored one.
                    DRInfoGestPrzVendArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercRicarico) = CalcolaRicarico(PrezzoVend_VAL, CostoArt_VAL)
                    DRInfoGestPrzVendArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercMargine) = CalcolaMargine(PrezzoVend_VAL, CostoArt_VAL)
                    DRInfoGestPrzVendArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVendIvato & "New") = CDec(DRInfoGestPrzVendArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVendIvato))
                End If
            Next
        Next

        ' AcceptChanges commits the edits and the removals, so the returned table carries no
        ' pending changes and removed rows are gone for good.
        DSInfoGestPrzVendArt.Tables("Principale").AcceptChanges()

        Return DSInfoGestPrzVendArt

    End Function


    ''' <summary>
    ''' Sums ImportoRiga over article, additional and subtotal lines with CodOmaggio 0. When
    ''' IDDocAcqTestata is not -1, the sum is limited to that document, so a table holding lines of
    ''' several documents can be used.
    ''' </summary>
    Public Function DocAcq_ComputeTotaleMerce(ByVal RigheDoc As DataTable,
                                              Optional ByVal IDDocAcqTestata As Long = -1) As Decimal

        ' The :D format writes the enum members as their numeric values, which the DataTable
        ' filter compares with CodTipo.
        Dim Expression As String = String.Format("{0} IN ({1:D}, {2:D}, {3:D}) AND {4} = 0",
                                           MSSqlServer.FieldName_CodTipo, DocAcqRiga_Tipo.Articolo, DocAcqRiga_Tipo.RigaAgg, DocAcqRiga_Tipo.SubTotale,
                                           MSSqlServer.FieldName_CodOmaggio)

        If IDDocAcqTestata <> -1 Then
            Expression &= String.Format(" AND {0} = {1}", MSSqlServer.FieldName_IDDocAcqTestata, IDDocAcqTestata)
        End If

        ' Compute returns DBNull when no row matches; the next line handles this, so an empty
        ' document totals zero.
        Dim Totale As Object = RigheDoc.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_ImportoRiga), Expression)

        If Totale Is Nothing OrElse IsDBNull(Totale) Then Return Decimal.Zero

        Return CDec(Totale)

    End Function
    ''' <summary>
    ''' Computes the purchase document's tax. It starts with the tax on transport costs, the PiuIVA
    ''' result minus the net value. Then, for each line, it adds the difference between the PiuIVA
    ''' result and the taxable base. Normal lines first receive a share of the subtotal surcharge or
    ''' discount in proportion to their amount, lines of the deduction kind are taxed on their own
    ''' amount, and lines matching neither case add nothing.
    ''' </summary>
    Private Function DocAcq_ComputeImposta(ByVal RigheDocAcq As DataTable,
                                           ByVal ValoreCostoAggSconto As Decimal, ByVal ValoreSpeseTrasp As Decimal, ByVal AliquotaIVASpeseTrasp As Decimal,
                                           Optional ByVal IDDocAcqTestata As Long = -1) As Decimal
        Dim Imposta As Decimal
        Dim PercRipartiz As Decimal
        Dim Importo_VAL As Decimal
        Dim CoeffRipartizCostoSconto As Decimal
        Dim BaseCalcoloCosto As Decimal
        Dim ValoreIVA As Decimal

        ' TotaleMerce is the divisor for each normal line's share, so it must be nonzero whenever
        ' a normal line has a nonzero amount.
        Dim TotaleMerce As Decimal = Me.DocAcq_ComputeTotaleMerce(RigheDocAcq, IDDocAcqTestata)
        Dim AliquotaIVA As Decimal
        ' Type codes as numeric strings for the IN list of the filter.
        Dim TipoImportoRigaArray As String() = {DocAcqRiga_Tipo.Articolo.ToString("D"), DocAcqRiga_Tipo.RigaAgg.ToString("D"), DocAcqRiga_Tipo.SubTotale.ToString("D")}

        '-----------------------------------------
        Imposta = Sydadex.Shared.MathFunctions.PiuIVA(ValoreSpeseTrasp, AliquotaIVASpeseTrasp, 2) - ValoreSpeseTrasp

        ' Lines with CodOmaggio 0 or 2 are considered here, while DocAcq_ComputeTotaleMerce counts
        ' only 0. A code-2 line can therefore add tax without adding to the merchandise total.
        Dim Expression As String = MSSqlServer.FieldName_CodTipo & " IN (" & String.Join(",", TipoImportoRigaArray) & ") AND " & MSSqlServer.FieldName_CodOmaggio & " IN (0, 2)"

        If IDDocAcqTestata <> -1 Then
            Expression &= " AND " & MSSqlServer.FieldName_IDDocAcqTestata & " = " & IDDocAcqTestata
        End If

        For Each DRigaDoc As DataRow In RigheDocAcq.Select(Expression, MSSqlServer.FieldName_NumRiga)

            ' Lines without an amount, and those with a zero amount just below, are skipped.
            If DRigaDoc("ImportoRiga") Is Nothing OrElse IsDBNull(DRigaDoc("ImportoRiga")) Then Continue For

            Importo_VAL = CDec(DRigaDoc("ImportoRiga"))

            If Importo_VAL = 0 Then Continue For

            AliquotaIVA = CDec(DRigaDoc("AliquotaIVA"))

            Select Case CShort(DRigaDoc(MSSqlServer.FieldName_CodOmaggio))
                Case DocAcqRiga_TipoOmaggio.Normale
                    '------------------------------------------------
                    'ATTENZIONE:
                    'nel formato .NET: 3.25 non corrisponde a 3.2499999999999999999999
                    'e viene arrotondato alla 3° cifra decimale
                    'com 3.24 anzichè 3.25
                    CoeffRipartizCostoSconto = 0
                    ' Example: an amount of 250 out of a merchandise total of 1000 gives a share
                    ' of 0.25. A net surcharge minus discount of −60 then adds −15, so the tax is
                    ' computed on a base of 235.
                    PercRipartiz = Importo_VAL / TotaleMerce
                    If ValoreCostoAggSconto <> 0 Then CoeffRipartizCostoSconto += ValoreCostoAggSconto * PercRipartiz
                    BaseCalcoloCosto = Importo_VAL + CoeffRipartizCostoSconto
                    ValoreIVA = Sydadex.Shared.MathFunctions.PiuIVA(BaseCalcoloCosto, AliquotaIVA, 2)

                    ' Only the tax part, the PiuIVA result minus the base, is accumulated.
                    Imposta += ValoreIVA - BaseCalcoloCosto
                Case DocAcqRiga_TipoOmaggio.InDeduzione

                    ' Deduction lines get no share of the subtotal adjustment.
                    ValoreIVA = Sydadex.Shared.MathFunctions.PiuIVA(Importo_VAL, AliquotaIVA, 2)
                    Imposta += ValoreIVA - Importo_VAL
            End Select
        Next

        Return Imposta

    End Function
    ''' <summary>
    ''' Fills and returns the cached totals table for a purchase document: quantity of article
    ''' units, merchandise, subtotal surcharges minus discounts, transport, taxable amount, tax and
    ''' grand total. Each percentage applies to the merchandise total and is rounded to two decimals
    ''' before the matching fixed value is added.
    ''' </summary>
    Public Function DocAcq_ComputeTotali(ByVal RigheDoc As DataTable,
                                         ByVal SubTotCostoAggPerc As Decimal, ByVal SubTotCostoAggVal As Decimal,
                                         ByVal SubTotScontoPerc As Decimal, ByVal SubTotScontoVal As Decimal,
                                         ByVal SpeseTraspPerc As Decimal, ByVal SpeseTraspVal As Decimal, ByVal AliquotaIVASpeseTrasp As Decimal,
                                         Optional ByVal IDDocAcqTestata As Long = -1) As DataTable

        ' The table is built only once per instance. Later calls overwrite the Valore of the
        ' existing rows, so a caller still holding an earlier result sees it change.
        If _dtDocAcqTotali Is Nothing Then
            _dtDocAcqTotali = New DataTable
            With _dtDocAcqTotali
                .BeginInit()
                .Columns.Add(New DataColumn("Codice", GetType(Integer)))
                .Columns.Add(New DataColumn("Descrizione", GetType(String)))
                .Columns.Add(New DataColumn("Valore", GetType(Decimal)))
                ' Codice is the primary key that the Rows.Find calls below rely on.
                .PrimaryKey = {.Columns("Codice")}
                .EndInit()

                ' Seven fixed rows, codes 0 to 6. The Find calls below, including those through
                ' TotDocAcq, must hit these keys, or Find returns Nothing and the assignment
                ' throws.
                Dim IDsTotale As Integer() = {0, 1, 2, 3, 4, 5, 6}
                Dim Descrizione As String = String.Empty

                .BeginLoadData()
                For Each ID As Integer In IDsTotale
                    ' LoadDataRow with True accepts each row at once, so the rows start in the
                    ' unchanged state.
                    .LoadDataRow(New Object() {ID, Descrizione, Decimal.Zero}, True)
                Next
                .EndLoadData()
            End With
        End If

        '------------------------------
        '1) ART(0), TotaleMerce
        Dim TotaleMerce As Decimal = DocAcq_ComputeTotaleMerce(RigheDoc, IDDocAcqTestata)

        '------------------------------
        '2.1) ART(1), SUBTOTALE(2), Sconto
        Dim ScontoPerc As Decimal = SubTotScontoPerc
        Dim ScontoVal As Decimal = 0

        ' Example: a merchandise total of 1000 with a 5 percent discount gives 50.00, and a fixed
        ' discount of 10 then makes 60.
        If ScontoPerc <> 0 Then ScontoVal = Math.Round((TotaleMerce * ScontoPerc) / 100, 2, MidpointRounding.AwayFromZero)
        ScontoVal += SubTotScontoVal

        '------------------------------
        '2.2) ART(1), SUBTOTALE(2), CostoAgg
        Dim CostoAggPerc As Decimal = SubTotCostoAggPerc
        Dim CostoAggVal As Decimal = 0

        ' The surcharge follows the same rule: a percentage of merchandise rounded to cents, then
        ' the fixed value added.
        If CostoAggPerc <> 0 Then CostoAggVal = Math.Round((TotaleMerce * CostoAggPerc) / 100, 2, MidpointRounding.AwayFromZero)
        CostoAggVal += SubTotCostoAggVal

        '------------------------------
        '3) Spese Traspoto
        Dim PercSpeseTrasp As Decimal = SpeseTraspPerc
        Dim ValoreSpeseTrasp As Decimal = 0

        ' Transport follows the same rule, e.g. 2 percent of 1000 is 20.00, plus SpeseTraspVal.
        If PercSpeseTrasp <> 0 Then ValoreSpeseTrasp = Math.Round((TotaleMerce * PercSpeseTrasp) / 100, 2, MidpointRounding.AwayFromZero)
        ValoreSpeseTrasp += SpeseTraspVal

        '-----------------------------------
        '4) Imponibile = TotaleMerce + SpeseTrasporto + CostiAggSubTot - ScontiSubToto
        Dim Imponibile As Decimal = TotaleMerce + ValoreSpeseTrasp + CostoAggVal - ScontoVal

        '------------------------------
        '5) Imposta
        Dim Imposta As Decimal = DocAcq_ComputeImposta(RigheDoc,
                                                       CostoAggVal - ScontoVal, ValoreSpeseTrasp, AliquotaIVASpeseTrasp,
                                                       IDDocAcqTestata)
        Dim Articoli As Integer

        ' Sums Quantita over article lines of every header in the table, without the
        ' IDDocAcqTestata restriction used for the amounts. CInt rounds a fractional sum to the
        ' nearest integer, with ties to even.
        Dim Articoli_VAL As Object = RigheDoc.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_Quantita), String.Format("{0} = {1:D}", MSSqlServer.FieldName_CodTipo, DocAcqRiga_Tipo.Articolo))

        If Articoli_VAL Is Nothing OrElse IsDBNull(Articoli_VAL) Then
            Articoli = 0
        Else
            Articoli = CInt(Articoli_VAL)
        End If


        '-----------------------------------------
        'Assegna Totali 
        'AA
        _dtDocAcqTotali.Rows.Find(0)("Valore") = Articoli
        'TotaleMerce
        _dtDocAcqTotali.Rows.Find(1)("Valore") = TotaleMerce
        'CostoAgg\Sconti
        _dtDocAcqTotali.Rows.Find(2)("Valore") = CostoAggVal - ScontoVal
        'SpeseAccessorie
        _dtDocAcqTotali.Rows.Find(3)("Valore") = ValoreSpeseTrasp

        'Imponibile
        _dtDocAcqTotali.Rows.Find(CInt(TotDocAcq.Imponibile))("Valore") = Imponibile
        'IVA
        _dtDocAcqTotali.Rows.Find(CInt(TotDocAcq.Imposta))("Valore") = Imposta

        'Totale
        _dtDocAcqTotali.Rows.Find(6)("Valore") = Imponibile + Imposta

        ' The returned reference is the shared field itself, not a copy.
        Return _dtDocAcqTotali

    End Function
    ''' <summary>
    ''' Purchase-document counterpart of DocProd_GetInfoGestPrzVendArt. It derives each article
    ''' line's real unit cost: it converts measure units, spreads transport and subtotal adjustments
    ''' over the lines, reduces packages to pieces and scales up to NumPezzi. It then fills the
    ''' price rows as the production method does. It also stores the spread amount, the supplier
    ''' code and, for CodTipo 1 rows, a pipe-separated purchase-price record.
    ''' </summary>
    Public Function DocAcq_GetInfoGestPrzVenditaArt(ByVal IDClusterPrezzi As Integer, ByVal IDFornitore As Integer, ByVal DataDoc As Date, ByVal ValoreCostoAggScontoSubTotale As Decimal, ByVal ValoreSpeseTrasporto As Decimal, ByVal RigheDoc As DataTable, ByVal RicalcolaPrezziVendArt As Boolean, ByVal VisualizzaTuttiArt As Boolean, ByVal ManageAlternativePrices As Boolean) As DataSet

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Standard, "LogicaGestDoc.DocAcq_GetInfoGestPrzVenditaArt Inizio", Nothing, Nothing)

        Dim TabUM As DataTable
        Using U As New Anag.UnitaMisura(Me._DBParams)
            ' Unit master data with its packaging flag and conversion coefficient. It is looked up
            ' per line through Rows.Find, so this table needs a primary key on the unit ID.
            TabUM = U.ItemList(New String() {Anag.UnitaMisura.FieldName_IDUnitaMisura, Anag.UnitaMisura.FieldName_Sigla, Anag.UnitaMisura.FieldName_FLImballo, Anag.UnitaMisura.FieldName_CoefConvUMRif}, Nothing, Nothing, Nothing, Nothing)
        End Using


        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Standard, "... Acquisizione righe doc. articolo.", Nothing, Nothing)

        Dim IDArtsDoc() As String = {}

        Dim SelectDRows As DataRow()
        ' The selected line array is kept and reused by the main loop, so both loops see the lines
        ' in the same NumRiga order.
        SelectDRows = RigheDoc.Select(String.Format("{0} <> -1", MSSqlServer.FieldName_IDArt), MSSqlServer.FieldName_NumRiga)

        For iROWs As Integer = 0 To SelectDRows.GetUpperBound(0)
            Dim IDArt_VAL As String = SelectDRows(iROWs)(MSSqlServer.FieldName_IDArt).ToString
            ' String comparison keeps each article only once in the request list.
            If Array.IndexOf(IDArtsDoc, IDArt_VAL) = -1 Then
                ReDim Preserve IDArtsDoc(IDArtsDoc.GetUpperBound(0) + 1)
                IDArtsDoc(IDArtsDoc.GetUpperBound(0)) = IDArt_VAL
            End If
        Next

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Standard, "... Acquisizione prezzi articolo.", Nothing, Nothing)


        Dim dsInfoGestPrzVend As DataSet
        Using ArtPrezziVendCluster As New ArtPrezziVendCluster(Me._DBParams)
            dsInfoGestPrzVend = ArtPrezziVendCluster.GetInfoGestionePrzVendArtDoc(IDClusterPrezzi, IDArtsDoc, ManageAlternativePrices)
        End Using

        Dim DRArt As DataRow
        Dim IDUnitaMisuraAcq_VAL As Integer
        Dim CostoNettoSconti_VAL As Decimal
        Dim Costo_VAL As Decimal
        Dim DRUnitaMisura As DataRow
        Dim FLImballo_VAL As Boolean
        Dim CoefConvUMRif As Decimal
        Dim CostoArt_VAL As Decimal
        Dim SpeseVentilate As Decimal
        Dim PercContrib_VAL As Decimal
        Dim VentilazioneSpese As Decimal
        Dim QtaRiga_VAL As Decimal
        Dim VentilazioneCostoAgg As Decimal
        Dim PezziCartone As Decimal
        Dim PrezzoAcq_VAL As Decimal
        Dim PrezzoVend_VAL As Decimal
        Dim PercRicarico_VAL As Decimal
        Dim Aliquota_VAL As Decimal
        Dim DataUltimoAcqAssoluta_VAL As Date
        Dim NumPezzi_VAL As Integer
        Dim ImportoRigheBase As Object
        Dim TotRigheDoc As Decimal
        Dim Filter As String

        ' Base of the spread: ImportoRiga summed over article lines only. Each line's share below
        ' is its own amount divided by this total.
        ImportoRigheBase = RigheDoc.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_ImportoRiga), String.Format("{0} = {1:D}", MSSqlServer.FieldName_CodTipo, DocAcqRiga_Tipo.Articolo))
        If ImportoRigheBase Is Nothing OrElse IsDBNull(ImportoRigheBase) Then
            TotRigheDoc = 0
        Else
            TotRigheDoc = CDec(ImportoRigheBase)
        End If


        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Standard, "... Inizio Elaborazione", Nothing, Nothing)



        ' Each line is matched with its article's info rows. An article on several lines is
        ' handled as in the production method, with the last line's values remaining.
        For iROWs As Integer = 0 To SelectDRows.GetUpperBound(0)
            DRArt = SelectDRows(iROWs)

            Filter = String.Format("{0} = {1}", MSSqlServer.FieldName_IDArt, DRArt(MSSqlServer.FieldName_IDArt))

            For Each DRInfoGestPrzVend As DataRow In dsInfoGestPrzVend.Tables("Principale").Select(Filter)
                DataUltimoAcqAssoluta_VAL = CDate(DRInfoGestPrzVend("DataUltimoAcqAssoluta"))
                NumPezzi_VAL = CInt(DRInfoGestPrzVend("NumPezzi"))

                ' Costs are re-read from the line for each info row, because the steps below
                ' change them in place.
                IDUnitaMisuraAcq_VAL = CInt(DRArt(MSSqlServer.FieldName_IDUnitaMisuraAcq))
                CostoNettoSconti_VAL = CDec(DRArt("CostoNettoSconti"))
                Costo_VAL = CDec(DRArt("Costo"))

                ' A unit missing from TabUM makes DRUnitaMisura Nothing and the next line throw,
                ' so every purchase unit used must exist.
                DRUnitaMisura = TabUM.Rows.Find(IDUnitaMisuraAcq_VAL)
                FLImballo_VAL = CBool(DRUnitaMisura("FLImballo"))
                CoefConvUMRif = CDec(DRUnitaMisura("CoefConvUMRif"))

                ' Quantity used to spread costs. Packages and piece articles count by Quantita.
                ' Other articles use QtaMisura converted by the coefficient, and their costs are
                ' divided by it down to the reference unit. Example: QtaMisura 2.5 with
                ' coefficient 1000 gives 2500, and a cost of 12 becomes 0.012.
                If FLImballo_VAL Then
                    QtaRiga_VAL = CDec(DRArt(MSSqlServer.FieldName_Quantita))
                Else
                    If CShort(DRArt(MSSqlServer.FieldName_CodTipoVendArt)) = Articolo_TipoVend.Pezzo Then
                        QtaRiga_VAL = CDec(DRArt(MSSqlServer.FieldName_Quantita))
                    Else
                        QtaRiga_VAL = CDec(DRArt("QtaMisura")) * CoefConvUMRif
                        CostoNettoSconti_VAL = Math.Round(CostoNettoSconti_VAL / CoefConvUMRif, 3, MidpointRounding.AwayFromZero)
                        Costo_VAL = Math.Round(Costo_VAL / CoefConvUMRif, 3, MidpointRounding.AwayFromZero)
                    End If
                End If

                '-----------------------------------------
                'SpeseVentilate
                If TotRigheDoc <> 0 AndAlso QtaRiga_VAL <> 0 Then
                    ' Example: a line amount of 200 out of 1000 gives a share of 0.2. Transport of
                    ' 50 then contributes 10, spread over 4 units as 2.500 each, which is added to
                    ' the net cost.
                    PercContrib_VAL = CDec(DRArt(MSSqlServer.FieldName_ImportoRiga)) / TotRigheDoc
                    VentilazioneSpese = ValoreSpeseTrasporto * PercContrib_VAL
                    VentilazioneSpese = Math.Round(VentilazioneSpese / QtaRiga_VAL, 3, MidpointRounding.AwayFromZero)
                    CostoNettoSconti_VAL = CostoNettoSconti_VAL + VentilazioneSpese

                    'Sconti\CarachAgg SubTotali; RipartizioneGenerica
                    VentilazioneCostoAgg = ValoreCostoAggScontoSubTotale * PercContrib_VAL
                    ' The subtotal surcharge or discount, possibly negative, is spread the same
                    ' way. SpeseVentilate keeps the per-unit total of both.
                    VentilazioneCostoAgg = Math.Round(VentilazioneCostoAgg / QtaRiga_VAL, 3, MidpointRounding.AwayFromZero)
                    CostoNettoSconti_VAL = CostoNettoSconti_VAL + VentilazioneCostoAgg

                    SpeseVentilate = VentilazioneSpese + VentilazioneCostoAgg
                Else
                    ' With no article total or no quantity nothing is spread, which also avoids
                    ' dividing by zero.
                    SpeseVentilate = 0
                End If


                '-----------------------------------------
                If FLImballo_VAL Then
                    ' Packages are reduced to one piece: the cost, list cost and spread amount are
                    ' divided by PezziCartone, which must be nonzero. E.g. 24.00 per case of 12
                    ' gives 2.000.
                    PezziCartone = CDec(DRArt(MSSqlServer.FieldName_PezziCartone))

                    CostoNettoSconti_VAL = Math.Round(CostoNettoSconti_VAL / PezziCartone, 3, MidpointRounding.AwayFromZero)
                    Costo_VAL = Math.Round(Costo_VAL / PezziCartone, 3, MidpointRounding.AwayFromZero)
                    SpeseVentilate = Math.Round(SpeseVentilate / PezziCartone, 3, MidpointRounding.AwayFromZero)
                End If

                '-----------------------------------------
                'Conversione Prezzi per valorizzazione magazzino (costi effettivi reali)
                If NumPezzi_VAL > 1 Then
                    ' NumPezzi above 1 scales the per-piece costs back up, e.g. 2.000 × 6 =
                    ' 12.000. The spread amount is not scaled.
                    CostoNettoSconti_VAL = Math.Round(CostoNettoSconti_VAL * NumPezzi_VAL, 3, MidpointRounding.AwayFromZero)
                    Costo_VAL = Math.Round(Costo_VAL * NumPezzi_VAL, 3, MidpointRounding.AwayFromZero)
                End If

                CostoArt_VAL = CostoNettoSconti_VAL
                PrezzoAcq_VAL = CDec(DRInfoGestPrzVend("PrezzoAcq"))
                PrezzoVend_VAL = CDec(DRInfoGestPrzVend("PrezzoVend"))

                ' Same display filter as in the production method, applied to the cost after all
                ' conversions.
                If VisualizzaTuttiArt = False AndAlso PrezzoVend_VAL <> 0 AndAlso (CostoArt_VAL = PrezzoAcq_VAL OrElse DataUltimoAcqAssoluta_VAL > DataDoc) Then
                    dsInfoGestPrzVend.Tables("Principale").Rows.Remove(DRInfoGestPrzVend)
                    Continue For
                End If

                DRInfoGestPrzVend(Anag.Articoli.ArtPrezziVendCluster.FieldName_AliquotaIVA) = DRArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_AliquotaIVA)
                ' Unlike the production method, the supplier code and the description come from
                ' the purchase line, and the per-unit spread is stored in Ventilazioni.
                DRInfoGestPrzVend(Anag.Articoli.ArtPrezziVendCluster.FieldName_CodArtForn) = DRArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_CodArtForn)
                DRInfoGestPrzVend(Anag.Articoli.ArtPrezziVendCluster.FieldName_DescrArt) = DRArt(MSSqlServer.FieldName_Descrizione)
                DRInfoGestPrzVend("Ventilazioni") = SpeseVentilate
                DRInfoGestPrzVend("NewPrezzoAcq") = CostoArt_VAL

                ' For CodTipo 1 rows, InfoPrezzoAcq packs ten fields separated by |: Costo,
                ' CostoAggVal, CostoAggPerc, ScontoVal, trimmed ScontoPerc, trimmed ScontoMerce,
                ' the final cost, the spread, IDFornitore and trimmed CodArtForn. Decimals use the
                ' invariant culture, so the decimal separator does not depend on machine settings.
                ' Other rows get an empty string.
                If DRInfoGestPrzVend("CodTipo").ToString.Equals("1") Then
                    DRInfoGestPrzVend("InfoPrezzoAcq") = String.Join("|", New Object() {Costo_VAL.ToString(Globalization.CultureInfo.InvariantCulture),
                                                                                        CDec(DRArt("CostoAggVal")).ToString(Globalization.CultureInfo.InvariantCulture),
                                                                                        CDec(DRArt("CostoAggPerc")).ToString(Globalization.CultureInfo.InvariantCulture),
                                                                                        CDec(DRArt("ScontoVal")).ToString(Globalization.CultureInfo.InvariantCulture),
                                                                                        DRArt("ScontoPerc").ToString.Trim,
                                                                                        DRArt("ScontoMerce").ToString.Trim,
                                                                                        CostoArt_VAL.ToString(Globalization.CultureInfo.InvariantCulture),
                                                                                        SpeseVentilate.ToString(Globalization.CultureInfo.InvariantCulture),
                                                                                        IDFornitore,
                                                                                        DRArt("CodArtForn").ToString.Trim})
                Else
                    DRInfoGestPrzVend("InfoPrezzoAcq") = String.Empty
                End If

                ' Change from the stored purchase price, reported as 100 when none is stored, as
                ' in the production method.
                If PrezzoAcq_VAL = 0 Then
                    DRInfoGestPrzVend("PercDeltaPrezzoAcq") = CDec(100)
                Else
                    DRInfoGestPrzVend("PercDeltaPrezzoAcq") = Math.Round((CostoArt_VAL - PrezzoAcq_VAL) / PrezzoAcq_VAL * 100, 2, MidpointRounding.AwayFromZero)
                End If

                ' With recalculation on, the stored markups, including each alternative price's
                ' own markup, yield new sale prices from the final cost. Without it, the stored
                ' prices stay and markup and margin are recomputed against that cost.
                If RicalcolaPrezziVendArt = True Then
                    PercRicarico_VAL = CDec(DRInfoGestPrzVend("PercRicarico"))
                    Aliquota_VAL = CDec(DRArt(Anag.Articoli.ArtPrezziVendCluster.FieldName_AliquotaIVA))

                    'Calcolo Prezzo VEND
                    PrezzoVend_VAL = PiuPercentuale(CostoArt_VAL, PercRicarico_VAL, 2)

                    DRInfoGestPrzVend(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVend) = PrezzoVend_VAL

                    DRInfoGestPrzVend(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercMargine) = CalcolaMargine(PrezzoVend_VAL, CostoArt_VAL)
                    DRInfoGestPrzVend(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVendIvato & "New") = PiuIVA(PrezzoVend_VAL, Aliquota_VAL, 2)

                    If ManageAlternativePrices = True Then

                        Dim RowAlternativePrice As DataRow = Nothing

                        For Each RowAlternativePrice In DRInfoGestPrzVend.GetChildRows("Info-AlternativePrices")

                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_AliquotaIVA) = Aliquota_VAL
                            RowAlternativePrice("NewPrezzoAcq") = CostoArt_VAL
                            PercRicarico_VAL = CDec(RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercRicarico))
                            PrezzoVend_VAL = PiuPercentuale(CostoArt_VAL, PercRicarico_VAL, 2)

                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVend) = PrezzoVend_VAL
                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercMargine) = CalcolaMargine(PrezzoVend_VAL, CostoArt_VAL)
                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVendIvato & "New") = PiuIVA(PrezzoVend_VAL, Aliquota_VAL, 2)
                        Next

                    End If
                Else
                    PrezzoVend_VAL = CDec(DRInfoGestPrzVend("PrezzoVend"))
                    Aliquota_VAL = CDec(DRInfoGestPrzVend("AliquotaIVA"))
                    DRInfoGestPrzVend(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercRicarico) = CalcolaRicarico(PrezzoVend_VAL, CostoArt_VAL)
                    DRInfoGestPrzVend(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercMargine) = CalcolaMargine(PrezzoVend_VAL, CostoArt_VAL)
                    DRInfoGestPrzVend(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVendIvato & "New") = CDec(DRInfoGestPrzVend(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVendIvato))

                    ' Unlike the production method, alternative prices are also updated when
                    ' prices are kept. Each child row keeps its stored sale price and
                    ' VAT-inclusive price and gets markup and margin against the new cost.
                    If ManageAlternativePrices = True Then

                        Dim RowAlternativePrice As DataRow = Nothing

                        For Each RowAlternativePrice In DRInfoGestPrzVend.GetChildRows("Info-AlternativePrices")

                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_AliquotaIVA) = Aliquota_VAL
                            RowAlternativePrice("NewPrezzoAcq") = CostoArt_VAL
                            PrezzoVend_VAL = CDec(RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVend))

                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercRicarico) = CalcolaRicarico(PrezzoVend_VAL, CostoArt_VAL)
                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PercMargine) = CalcolaMargine(PrezzoVend_VAL, CostoArt_VAL)
                            RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVendIvato & "New") = CDec(RowAlternativePrice(Anag.Articoli.ArtPrezziVendCluster.FieldName_PrezzoVendIvato))

                        Next

                    End If
                End If

            Next
        Next

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Standard, "... Fine Elaborazione", Nothing, Nothing)


        ' Commits edits and removals, as in the production method, before returning.
        dsInfoGestPrzVend.Tables("Principale").AcceptChanges()

        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.Standard, "LogicaGestDoc.DocAcq_GetInfoGestPrzVenditaArt Fine", Nothing, Nothing)

        Return dsInfoGestPrzVend

    End Function

    ''' <summary>
    ''' Creates a sales document from a stored purchase document for a billing customer. It writes a
    ''' header filled from customer data, then a descriptive reference line, then one sales line per
    ''' purchase line, priced from the customer's price cluster and price level. Last, it flags the
    ''' purchase document. The header is inserted first because the lines take its ID.
    ''' </summary>
    Public Sub DocAcq2DocVend(ByVal IDDocAcqTestata As Long, ByVal IDClienteFatt As Integer)

        Using PV As New Anag.PuntiVendita(Me._DBParams),
              DAT As New DocAcqTestate(Me._DBParams),
              DAR As New DocAcqRighe(Me._DBParams),
              DVT As New DocVendTestate(Me._DBParams),
              DVR As New DocVendRighe(Me._DBParams),
              cf As New Anag.ClientiFatt(Me._DBParams),
              C As New Settings.Configurazioni(Me._DBParams),
              A As New Anag.Articoli.Articoli(Me._DBParams),
              T As New Anag.AliquoteIVA(Me._DBParams),
              APV As New Anag.Articoli.ArtPrezziVendCluster(Me._DBParams),
              UM As New Anag.UnitaMisura(Me._DBParams)


            ' The purchase header, its sales point and the customer are read first; the sales
            ' point supplies the numbering suffixes.
            Dim DocAcqTestata As DocAcqTestate.DocAcqTestata = DAT.GetItem(IDDocAcqTestata)
            Dim PuntoVendita As Anag.PuntiVendita.PuntoVendita = PV.GetItem(DocAcqTestata.IDPV)
            Dim ClienteFatt As Anag.ClientiFatt.ClienteFatt = cf.GetItem(IDClienteFatt)

            '----------------------------------------
            'Memorizzazione Testata DocVend
            Dim DocVendTestata As Sydadex.Doc.DocVendTestate.DocVendTestata

            ' The header variable is declared without New and filled starting from SetDefault.
            DocVendTestata.SetDefault()

            DocVendTestata.IDPV = PuntoVendita.ID
            DocVendTestata.IDClienteFatt = IDClienteFatt

            DocVendTestata.Cliente_Nominativo = ClienteFatt.RagioneSociale
            DocVendTestata.Cliente_Cognome = ClienteFatt.Cognome
            DocVendTestata.Cliente_PartitaIVA = ClienteFatt.PartitaIVA
            DocVendTestata.Cliente_CodiceFiscale = ClienteFatt.CodiceFiscale
            DocVendTestata.Cliente_Indirizzo = ClienteFatt.Indirizzo
            DocVendTestata.Cliente_Citta = ClienteFatt.Citta
            DocVendTestata.Cliente_Provincia = ClienteFatt.Provincia
            DocVendTestata.Cliente_CAP = ClienteFatt.CAP
            DocVendTestata.Cliente_IDNazione = ClienteFatt.IDNazione
            DocVendTestata.Cliente_IndirizzoEMail = ClienteFatt.IndirizzoEMail
            DocVendTestata.Cliente_Telefono = ClienteFatt.Telefono

            DocVendTestata.Cliente_FatturaPA_CodTipo = ClienteFatt.FatturaPA_CodTipo
            DocVendTestata.Cliente_FatturaPA_IDNazione = ClienteFatt.FatturaPA_IDNazione
            DocVendTestata.Cliente_FatturaPA_Codice = ClienteFatt.FatturaPA_Codice
            DocVendTestata.Cliente_FatturaPA_CodEsigibilitaIVA = ClienteFatt.FatturaPA_EsigibilitaIVA
            DocVendTestata.Cliente_FatturaPA_IndirizzoPEC = ClienteFatt.FatturaPA_IndirizzoPEC

            ' The destination block repeats the billing customer's data.
            DocVendTestata.ClienteDest_Nominativo = ClienteFatt.RagioneSociale
            DocVendTestata.ClienteDest_Indirizzo = ClienteFatt.Indirizzo
            DocVendTestata.ClienteDest_Citta = ClienteFatt.Citta
            DocVendTestata.ClienteDest_Provincia = ClienteFatt.Provincia
            DocVendTestata.ClienteDest_CAP = ClienteFatt.CAP
            DocVendTestata.ClienteDest_IndirizzoEMail = ClienteFatt.IndirizzoEMail
            DocVendTestata.ClienteDest_Telefono = ClienteFatt.Telefono

            DocVendTestata.IDSchemaPagClienteFatt = ClienteFatt.IDSchemaPagClienteFatt

            DocVendTestata.Numero = -1
            ' The sales type mirrors the purchase type, and an invoice takes
            ' DocVendSuffissoFattAcc. Any other purchase type leaves CodTipo and Suffisso at their
            ' SetDefault values.
            Select Case DocAcqTestata.CodTipo

                Case DocAcqTestata_Tipo.DDT
                    DocVendTestata.CodTipo = DocVendTestata_Tipo.DDT
                    DocVendTestata.Suffisso = PuntoVendita.DocVendSuffissoDDT
                Case DocAcqTestata_Tipo.Fattura
                    DocVendTestata.CodTipo = DocVendTestata_Tipo.Fattura
                    DocVendTestata.Suffisso = PuntoVendita.DocVendSuffissoFattAcc
                Case DocAcqTestata_Tipo.NotaCredito
                    DocVendTestata.CodTipo = DocVendTestata_Tipo.NotaCredito
                    DocVendTestata.Suffisso = PuntoVendita.DocVendSuffissoNotaCredito

            End Select

            ' Header totals are set to zero, and the header is inserted before any line is
            ' written.
            DocVendTestata.Imponibile = 0
            DocVendTestata.Imposta = 0


            ' The lines below use DocVendTestata.ID as read after this call.
            DVT.AddItem(DocVendTestata)

            '----------------------------------------
            'Memorizzazione Righe DocVend [ Optional: Totale da ribaltare ]
            Dim Articolo As Anag.Articoli.Articoli.Articolo
            Dim ArtPrezzoVendCluster As Anag.Articoli.ArtPrezziVendCluster.ArtPrezzoVendCluster

            Dim DVRiga As DocVendRighe.DocVendRiga
            ' Numbering starts at 1 for the reference line and rises by one for each copied
            ' purchase line, whatever its type.
            Dim NumRiga As Integer = 1

            DVRiga.SetDefault()

            'Inserimento riga descrittiva Riferimento Doc. Acq.
            DVRiga.CodTipo = DocVendRiga_Tipo.RigaGen
            DVRiga.IDDocVendTestata = DocVendTestata.ID
            DVRiga.NumRiga = NumRiga
            DVRiga.Descrizione = String.Format("Riferimento {0} Num. {1} del {2:dd/MM/yyyy} emesso da {3}", DocAcqTestata.DescrTipo, DocAcqTestata.Numero, DocAcqTestata.Data, DocAcqTestata.DescrForn)
            DVR.AddItem(DVRiga)
            NumRiga += 1


            Dim DRRigheDocAcq As DataRow
            ' Purchase lines of this document in NumRiga order; each one yields exactly one sales
            ' line.
            For Each DRRigheDocAcq In DAR.ItemList(Nothing, String.Format("{0} = {1}", MSSqlServer.FieldName_IDDocAcqTestata, IDDocAcqTestata), MSSqlServer.FieldName_NumRiga, Nothing, Nothing).Rows
                ' Resetting at each pass stops values of the previous line, such as IDArt or
                ' prices, from carrying into line types that do not set them.
                DVRiga.SetDefault()

                DVRiga.IDDocVendTestata = DocVendTestata.ID
                DVRiga.NumRiga = NumRiga
                DVRiga.Descrizione = DRRigheDocAcq(MSSqlServer.FieldName_Descrizione).ToString
                Select Case CType(DRRigheDocAcq(MSSqlServer.FieldName_CodTipo), DocAcqRiga_Tipo)
                    Case DocAcqRiga_Tipo.Articolo
                        DVRiga.CodTipo = DocVendRiga_Tipo.Articolo
                        ' The ID is stored only to fetch the full article, which then replaces the
                        ' variable.
                        Articolo.ID = CInt(DRRigheDocAcq(MSSqlServer.FieldName_IDArt))


                        Articolo = A.GetItem(Articolo.ID)

                        ' Sale prices come from the customer's price cluster, not from the
                        ' purchase cost.
                        ArtPrezzoVendCluster = APV.GetItem(Articolo.ID, ClienteFatt.IDClusterPrezzi)

                        DVRiga.IDArt = Articolo.ID
                        DVRiga.IDLotto = CType(DRRigheDocAcq(MSSqlServer.FieldName_IDLotto), Long)

                        ' The VAT rate comes from the article's master record, not from the
                        ' purchase line.
                        Dim AliquotaIVA As Anag.AliquoteIVA.AliquotaIVA = T.GetItem(Articolo.IDAliquotaIVA)

                        DVRiga.CodAliquotaIVA = AliquotaIVA.Codice
                        DVRiga.AliquotaIVA = AliquotaIVA.Aliquota
                        AliquotaIVA = Nothing


                        ' CodPrezzo picks the price level. Levels 2 to 5 fall back to
                        ' PrezzoVendIvato when their own price is 0, e.g. level 3 with
                        ' PrezzoVendIvato3 = 0 uses PrezzoVendIvato. Any other CodPrezzo leaves
                        ' Prezzo at its default.
                        Select Case ClienteFatt.CodPrezzo
                            Case 1
                                DVRiga.Prezzo = ArtPrezzoVendCluster.PrezzoVendIvato
                            Case 2
                                DVRiga.Prezzo = If(ArtPrezzoVendCluster.PrezzoVendIvato2 = 0, ArtPrezzoVendCluster.PrezzoVendIvato, ArtPrezzoVendCluster.PrezzoVendIvato2)
                            Case 3
                                DVRiga.Prezzo = If(ArtPrezzoVendCluster.PrezzoVendIvato3 = 0, ArtPrezzoVendCluster.PrezzoVendIvato, ArtPrezzoVendCluster.PrezzoVendIvato3)
                            Case 4
                                DVRiga.Prezzo = If(ArtPrezzoVendCluster.PrezzoVendIvato4 = 0, ArtPrezzoVendCluster.PrezzoVendIvato, ArtPrezzoVendCluster.PrezzoVendIvato4)
                            Case 5
                                DVRiga.Prezzo = If(ArtPrezzoVendCluster.PrezzoVendIvato5 = 0, ArtPrezzoVendCluster.PrezzoVendIvato, ArtPrezzoVendCluster.PrezzoVendIvato5)

                        End Select
                        ' PrezzoNetto equals Prezzo; no line discount is applied.
                        DVRiga.PrezzoNetto = DVRiga.Prezzo

                        Dim UnitaMisuraAcq As Anag.UnitaMisura.UnitaMisura = UM.GetItem(CType(DRRigheDocAcq("IDUnitaMisuraAcq"), Integer))

                        ' Packaging units are converted to pieces, with unit PZ and Quantita ×
                        ' PezziCartone, e.g. 2 cases of 12 give 24.
                        If UnitaMisuraAcq.Imballo Then
                            DVRiga.IDUnitaMisura = UM.GetItemIDBySigla("PZ")
                            DVRiga.Quantita = CType(DRRigheDocAcq("PezziCartone"), Integer) * CType(DRRigheDocAcq("Quantita"), Integer)
                        Else
                            DVRiga.IDUnitaMisura = UnitaMisuraAcq.ID
                            DVRiga.Quantita = CType(DRRigheDocAcq("Quantita"), Integer)
                        End If
                        UnitaMisuraAcq = Nothing

                        DVRiga.QtaMisura = CDec(DRRigheDocAcq("QtaMisura"))

                        Dim ImportoRiga As Decimal


                        ' QtaMisura, when nonzero, is the multiplier instead of Quantita, e.g. 1.5
                        ' × 4.00 = 6.00; otherwise 3 × 2.50 = 7.50.
                        If DVRiga.QtaMisura = 0 Then
                            ImportoRiga = DVRiga.Quantita * DVRiga.Prezzo
                        Else
                            ImportoRiga = DVRiga.QtaMisura * DVRiga.Prezzo
                        End If

                        ' The price is treated as VAT-inclusive. MenoIVA with 8 gives the taxable
                        ' part and the tax is the remainder, so the two always add up to
                        ' ImportoRiga.
                        Dim Imponibile As Decimal = MenoIVA(ImportoRiga, DVRiga.AliquotaIVA, 8)

                        DVRiga.Imponibile = Imponibile
                        DVRiga.Imposta = ImportoRiga - Imponibile

                        ' Only two gift codes are carried over; any other code leaves TipoOmaggio
                        ' at its default.
                        Select Case CType(DRRigheDocAcq(MSSqlServer.FieldName_CodOmaggio), DocAcqRiga_TipoOmaggio)
                            Case DocAcqRiga_TipoOmaggio.Normale
                                DVRiga.TipoOmaggio = DocVendRiga_TipoOmaggio.Normale
                            Case DocAcqRiga_TipoOmaggio.AddebitoSpeseTrasp
                                DVRiga.TipoOmaggio = DocVendRiga_TipoOmaggio.AddebitoSpeseTrasp

                        End Select
                    Case DocAcqRiga_Tipo.RigaAgg
                        DVRiga.CodTipo = DocVendRiga_Tipo.RigaAgg


                        ' Additional lines take the purchase cost as their price, and their VAT
                        ' rate is resolved through GetItemID from the rate stored on the purchase
                        ' line.
                        DVRiga.Prezzo = CDec(DRRigheDocAcq(MSSqlServer.FieldName_Costo))
                        DVRiga.PrezzoNetto = DVRiga.Prezzo
                        Dim AliquotaIVA As Anag.AliquoteIVA.AliquotaIVA = T.GetItem(T.GetItemID(CDec(DRRigheDocAcq(Sydadex.Doc.MSSqlServer.FieldName_AliquotaIVA)), Nothing, False))
                        DVRiga.CodAliquotaIVA = AliquotaIVA.Codice
                        DVRiga.AliquotaIVA = AliquotaIVA.Aliquota
                        AliquotaIVA = Nothing


                        '-----------------------------------------------
                        'ATTENZIONE: il prezzo di un doc vendita inglobera' l'IVA

                        DVRiga.Imponibile = CDec(DRRigheDocAcq(MSSqlServer.FieldName_ImportoRiga))
                        ' The tax, like the taxable amount above, is copied as stored on the
                        ' purchase line rather than recomputed from the price.
                        DVRiga.Imposta = CDec(DRRigheDocAcq(MSSqlServer.FieldName_ImpostaRiga))

                    Case DocAcqRiga_Tipo.RigaGen
                        DVRiga.CodTipo = DocVendRiga_Tipo.RigaGen

                End Select
                ' Every purchase line produces a sales line, including types not matched above,
                ' which keep their default CodTipo.
                DVR.AddItem(DVRiga)

                NumRiga += 1

            Next


            '-------------------------------------------
            'Allineamento del Doc.Acquisto Rif. con il Doc.Vend.Generato
            DAT.SetFlagEmessaFattura(IDDocAcqTestata)

        End Using

    End Sub

    ''' <summary>
    ''' Compares a goods-reception document with its reference purchase document, article by
    ''' article, and returns one row per difference. A row reports an article documented but not
    ''' received, one received but not documented, or one present in both with different summed
    ''' quantities. Quantita1 and QtaMisura1 hold received amounts, Quantita2 and QtaMisura2 hold
    ''' documented ones. Each article appears at most once in the result.
    ''' </summary>
    Public Function ControlloIngressoMerci(ByVal IDRicezioneMerce As Long, ByVal IDDocAcqTestata As Long) As DataTable

        Dim dtDiff As New DataTable("ControlloIngressoMerci")
        With dtDiff
            .BeginInit()
            .Columns.Add(New DataColumn("NumRiga", GetType(Integer)))
            .Columns.Add(New DataColumn("CodDiff", GetType(Int16)))
            .Columns.Add(New DataColumn("DescrDiff", GetType(String)))
            .Columns.Add(New DataColumn("IDArt", GetType(Integer)))
            .Columns.Add(New DataColumn("CodArt", GetType(String)))
            .Columns.Add(New DataColumn("CodArtCassa", GetType(String)))

            .Columns.Add(New DataColumn("DescrArt", GetType(String)))
            .Columns.Add(New DataColumn("Quantita1", GetType(Integer)))
            .Columns.Add(New DataColumn("QtaMisura1", GetType(Decimal)))
            .Columns.Add(New DataColumn("Quantita2", GetType(Integer)))
            .Columns.Add(New DataColumn("QtaMisura2", GetType(Decimal)))
            .EndInit()

            ' Load mode stays on while rows are added and is closed by EndLoadData before
            ' returning.
            .BeginLoadData()
        End With


        '----------------------------
        'Calcolo delle Diff. Qta
        Dim CodiciArt As New ObjectModel.Collection(Of Integer)
        Dim DTDocCorr As DataTable
        Dim DTRicMerce As DataTable
        Dim DRDocCorr, DRRicMerce As DataRow
        Dim IDArt_VAL As Integer
        Dim Filter As String
        Dim QtaDoc As Object
        Dim LenQta1, LenQta2 As Integer
        Dim LenQtaMisura1, LenQtaMisura2 As Decimal


        ' Both documents are read through the purchase-line object; the reception's lines are
        ' those whose header ID is IDRicezioneMerce.
        Using RM As New DocAcqRighe(Me._DBParams)

            '---------------------------------------------
            'Acquisizione righe Doc.Acquisto allegato Ricezione Merce
            DTDocCorr = RM.ItemList(Nothing, String.Format("{0} = {1}", MSSqlServer.FieldName_IDDocAcqTestata, IDDocAcqTestata), Nothing, Nothing, Nothing)

            '---------------------------------------------
            'Acquisizione righe Ricevente 
            DTRicMerce = RM.ItemList(Nothing, String.Format("{0} = {1}", MSSqlServer.FieldName_IDDocAcqTestata, IDRicezioneMerce), Nothing, Nothing, Nothing)

            '---------------------------------------------
            'Individuazione Articoli NON Ricevuti o in Doc. di riferimento
            For iROWs As Integer = 0 To DTDocCorr.Rows.Count - 1

                DRDocCorr = DTDocCorr.Rows(iROWs)

                'Verifica Presenza riga in Documento Ricevente
                IDArt_VAL = CInt(DRDocCorr("IDArt"))

                Filter = String.Format("{0} = {1}", MSSqlServer.FieldName_IDArt, IDArt_VAL)

                ' COUNT over the reception lines with this IDArt; zero means the article was
                ' documented but not received.
                If CInt(DTRicMerce.Compute(String.Format("COUNT({0})", MSSqlServer.FieldName_IDArt), Filter)) = 0 Then

                    'Articolo Documentato, non ancora Verificato (Ricevuto)
                    If CodiciArt.IndexOf(IDArt_VAL) = -1 Then
                        CodiciArt.Add(IDArt_VAL)

                        QtaDoc = DTDocCorr.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_Quantita), Filter)
                        ' Quantities are summed over all document lines of the article. A DBNull
                        ' sum counts as 1 piece and 0 measured quantity.
                        LenQta1 = If(QtaDoc Is Nothing OrElse IsDBNull(QtaDoc), 1, CInt(QtaDoc))

                        QtaDoc = DTDocCorr.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_QtaMisura), Filter)
                        LenQtaMisura1 = If(QtaDoc Is Nothing OrElse IsDBNull(QtaDoc), Decimal.Zero, CDec(QtaDoc))

                        ' Received quantities are 0 and the documented sums go to the second pair
                        ' of columns. NumRiga is that of the first line found for the article.
                        dtDiff.Rows.Add({DRDocCorr(MSSqlServer.FieldName_NumRiga), IngressoMerceDiffType.NonRicevuto, "NON Ricevuto",
                                         IDArt_VAL, DRDocCorr(MSSqlServer.FieldName_CodArt), DRDocCorr(MSSqlServer.FieldName_CodVendita),
                                         DRDocCorr(MSSqlServer.FieldName_Descrizione),
                                         0, 0,
                                         LenQta1, LenQtaMisura1})

                    End If

                End If

            Next

            '----------------------------------------------------
            'Individuazione Articoli NON in Doc. di riferimento
            For iROWs As Integer = 0 To DTRicMerce.Rows.Count - 1

                DRRicMerce = DTRicMerce.Rows(iROWs)

                IDArt_VAL = CInt(DRRicMerce("IDArt"))

                Filter = String.Format("{0} = {1}", MSSqlServer.FieldName_IDArt, IDArt_VAL)
                ' An article absent from the document is reported with NumRiga -1, since it has no
                ' document line.
                If CInt(DTDocCorr.Compute(String.Format("COUNT({0})", MSSqlServer.FieldName_IDArt), Filter)) = 0 Then

                    'Articolo Ricevuto non Documentato
                    If CodiciArt.IndexOf(IDArt_VAL) = -1 Then
                        CodiciArt.Add(IDArt_VAL)

                        QtaDoc = DTRicMerce.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_Quantita), Filter)
                        LenQta1 = If(QtaDoc Is Nothing OrElse IsDBNull(QtaDoc), 1, CInt(QtaDoc))

                        QtaDoc = DTRicMerce.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_QtaMisura), Filter)
                        LenQtaMisura1 = If(QtaDoc Is Nothing OrElse IsDBNull(QtaDoc), Decimal.Zero, CDec(QtaDoc))

                        dtDiff.Rows.Add({-1, IngressoMerceDiffType.NonInDocumento, "NON in Documento",
                                         IDArt_VAL, DRRicMerce(MSSqlServer.FieldName_CodArt), DRRicMerce(MSSqlServer.FieldName_CodVendita),
                                         DRRicMerce(MSSqlServer.FieldName_Descrizione),
                                         LenQta1, LenQtaMisura1,
                                         0, Decimal.Zero})

                    End If

                Else

                    'Articolo Ricevuto e Documentato Verifica Differenza di Quantià
                    If CodiciArt.IndexOf(IDArt_VAL) = -1 Then
                        CodiciArt.Add(IDArt_VAL)

                        QtaDoc = DTRicMerce.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_Quantita), Filter)
                        LenQta1 = If(QtaDoc Is Nothing OrElse IsDBNull(QtaDoc), 1, CInt(QtaDoc))

                        QtaDoc = DTRicMerce.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_QtaMisura), Filter)
                        LenQtaMisura1 = If(QtaDoc Is Nothing OrElse IsDBNull(QtaDoc), Decimal.Zero, CDec(QtaDoc))

                        QtaDoc = DTDocCorr.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_Quantita), Filter)
                        LenQta2 = If(QtaDoc Is Nothing OrElse IsDBNull(QtaDoc), 1, CInt(QtaDoc))

                        QtaDoc = DTDocCorr.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_QtaMisura), Filter)
                        LenQtaMisura2 = If(QtaDoc Is Nothing OrElse IsDBNull(QtaDoc), Decimal.Zero, CDec(QtaDoc))

                        ' Both Quantita and QtaMisura sums are compared, e.g. 10 received against
                        ' 12 documented gives a "Quantità Differente" row with 10 and 12.
                        If LenQta1 <> LenQta2 OrElse LenQtaMisura1 <> LenQtaMisura2 Then

                            ' The reported line number is the highest NumRiga of the article in
                            ' the document, or -1 if none is found.
                            QtaDoc = DTDocCorr.Compute(String.Format("MAX({0})", MSSqlServer.FieldName_NumRiga), Filter)

                            dtDiff.Rows.Add({If(QtaDoc Is Nothing OrElse IsDBNull(QtaDoc), -1, CInt(QtaDoc)), IngressoMerceDiffType.QtaDiff, "Quantità Differente",
                                             IDArt_VAL, DRRicMerce(MSSqlServer.FieldName_CodArt), DRRicMerce(MSSqlServer.FieldName_CodVendita),
                                             DRRicMerce(MSSqlServer.FieldName_Descrizione),
                                             LenQta1, LenQtaMisura1,
                                             LenQta2, LenQtaMisura2})

                        End If

                    End If

                End If

            Next

        End Using

        ' Closes the load mode opened when the table was created.
        dtDiff.EndLoadData()

        Return dtDiff

    End Function

    ''' <summary>
    ''' Builds a VAT summary for sales lines, keyed by IDAliquotaIVA. For each rate it sums the
    ''' total and the taxable amount of Normale non-general lines after spreading
    ''' ValCostiScontiSubTot in proportion to each line. Transport costs are then added to their own
    ''' rate. Rates are resolved by value and code against the master table.
    ''' </summary>
    Public Function CalcolaRiepilogoIVA(ByVal ValCostiScontiSubTot As Decimal,
                                        ByVal SpeseTrasportoPerc As Decimal, ByVal SpeseTrasportoVal As Decimal, ByVal SpeseTrasportoIVA As Decimal, ByVal SpeseTrasportoCodIVA As String,
                                        ByVal RigheDoc As DataTable) As DataTable
        Dim DvRigaIVA As DataRow
        ' Merchandise total from the base class, the divisor for each line's share of the subtotal
        ' adjustment.
        Dim totMerce As Decimal = MyBase.DocVend_ComputeTotaleMerce(RigheDoc)


        Dim dt As New DataTable
        dt.Columns.Add(New DataColumn("IDAliquotaIVA", GetType(Integer)))
        dt.Columns.Add(New DataColumn("AliquotaIVA", GetType(Decimal)))
        dt.Columns.Add(New DataColumn("Imponibile", GetType(Decimal)))
        dt.Columns.Add(New DataColumn("Totale", GetType(Decimal)))

        ' Keyed by rate ID so Rows.Find can merge lines of the same rate. The MSSqlServer
        ' field-name constants used below must equal these column names.
        dt.PrimaryKey = {dt.Columns("IDAliquotaIVA")}

        Dim DRDoc As DataRow
        Dim AliquotaIVA As Decimal
        Dim QtaMisura As Decimal
        Dim IDAliquotaIVA As Integer
        Dim ImportoRiga As Decimal
        Dim ImponibileRiga As Decimal
        Dim ValoreCostoAgg As Decimal

        Dim Filter As String

        Dim dtAliquoteIVA As DataTable
        Using AliquoteIVA As New Anag.AliquoteIVA(Me._DBParams)
            dtAliquoteIVA = AliquoteIVA.ItemList(New String() {EcoFin.AliquotaIVA.FieldName_IDAliquotaIVA, EcoFin.AliquotaIVA.FieldName_Codice, EcoFin.AliquotaIVA.FieldName_Aliquota}, Nothing, Nothing, Nothing, Nothing)
        End Using

        Dim Quantita As Integer


        '--------------------------------------
        'Calcolo Imponibile\Imposta per singola Aliquota
        For iROWs As Integer = 0 To RigheDoc.Rows.Count - 1
            DRDoc = RigheDoc.Rows(iROWs)

            ' General lines, link lines and lines with a gift code other than Normale are left
            ' out.
            If CType(DRDoc(MSSqlServer.FieldName_CodTipo), DocVendRiga_Tipo) <> DocVendRiga_Tipo.RigaGen AndAlso
                CType(DRDoc(MSSqlServer.FieldName_CodTipo), DocVendRiga_Tipo) <> DocVendRiga_Tipo.Collegamento AndAlso
                CType(DRDoc(MSSqlServer.FieldName_CodOmaggio), DocVendRiga_TipoOmaggio) = DocVendRiga_TipoOmaggio.Normale Then


                AliquotaIVA = CDec(DRDoc("AliquotaIVA"))

                Filter = EcoFin.AliquotaIVA.FieldName_Aliquota & " = " & AliquotaIVA.ToString(Globalization.CultureInfo.InvariantCulture) & _
                            " AND " & EcoFin.AliquotaIVA.FieldName_Codice & " = '" & DRDoc("CodAliquotaIVA").ToString.Trim & "'"

                ' The first master rate matching both value and code is used. With no match,
                ' Select returns an empty array and indexing it throws, so every line's rate and
                ' code must exist in the master table.
                IDAliquotaIVA = CInt(dtAliquoteIVA.Select(Filter)(0).Item(EcoFin.AliquotaIVA.FieldName_IDAliquotaIVA))


                '-----------------------------------------------
                'ATTENZIONE:
                'se un importo riga è = 29.55 lo poss ricavare con un margine di arrototonamento di 0.005 
                'ovvero 29.54500000000000005 - 29.5549999999999999999
                'per non perdere 0.01 rispetto al totale documento,
                'confronti vengono eseguiti sempre a 2 cifre decimali
                ImportoRiga = Math.Round(CDec(DRDoc("Imponibile")) + CDec(DRDoc("Imposta")), 2, MidpointRounding.AwayFromZero)

                ' Example: a line total of 100 out of merchandise of 400, with −20 of subtotal
                ' adjustments, gives 100 − 20 × 0.25 = 95. A zero line total or zero merchandise
                ' total gives 0.
                If ImportoRiga <> Decimal.Zero AndAlso totMerce <> Decimal.Zero Then
                    ValoreCostoAgg = ImportoRiga + ValCostiScontiSubTot * (ImportoRiga / totMerce)
                Else
                    ValoreCostoAgg = 0
                End If

                ' The taxable amount is found per unit and multiplied back. The multiplier is
                ' Quantita, times PezziImballo for packaging units, when QtaMisura is zero;
                ' otherwise it is QtaMisura.
                If CDec(DRDoc("QtaMisura")).Equals(Decimal.Zero) Then
                    Quantita = CInt(DRDoc(MSSqlServer.FieldName_Quantita))

                    If CBool(DRDoc("UnitaMisuraFLImballo")) Then Quantita *= CInt(DRDoc("PezziImballo"))

                    If Quantita <> 0 AndAlso ValoreCostoAgg <> 0 Then
                        ImponibileRiga = (MenoIVA(ValoreCostoAgg / Quantita, AliquotaIVA, 0) * Quantita)
                    Else
                        ImponibileRiga = 0
                    End If

                Else

                    QtaMisura = CDec(DRDoc("QtaMisura"))

                    If QtaMisura <> Decimal.Zero AndAlso ValoreCostoAgg <> 0 Then
                        ImponibileRiga = MenoIVA(ValoreCostoAgg / QtaMisura, AliquotaIVA, 0) * QtaMisura
                    Else
                        ImponibileRiga = 0
                    End If

                End If

                ' The first line of a rate creates its summary row; later lines add to its
                ' Imponibile and Totale.
                DvRigaIVA = dt.Rows.Find(IDAliquotaIVA)
                If DvRigaIVA Is Nothing Then
                    DvRigaIVA = dt.NewRow
                    DvRigaIVA(MSSqlServer.FieldName_IDAliquotaIVA) = IDAliquotaIVA
                    DvRigaIVA(MSSqlServer.FieldName_AliquotaIVA) = AliquotaIVA
                    DvRigaIVA(MSSqlServer.FieldName_Imponibile) = ImponibileRiga
                    DvRigaIVA(MSSqlServer.FieldName_Totale) = ValoreCostoAgg
                    dt.Rows.Add(DvRigaIVA)
                Else
                    DvRigaIVA(MSSqlServer.FieldName_Imponibile) = CDec(DvRigaIVA(MSSqlServer.FieldName_Imponibile)) + ImponibileRiga
                    DvRigaIVA(MSSqlServer.FieldName_Totale) = CDec(DvRigaIVA(MSSqlServer.FieldName_Totale)) + ValoreCostoAgg
                End If

            End If

        Next


        '-------------------------------------------------
        'Inserimento\Modifica riga Spese Trasporto per riepilogo IVA
        Dim ValoreSpeseTrasp As Decimal = 0
        ' Transport value is a percentage of merchandise rounded to cents plus the fixed amount,
        ' e.g. 3 percent of 400 = 12.00 plus 5 = 17.00. Only a positive value is added to the
        ' summary.
        If SpeseTrasportoPerc <> Decimal.Zero Then ValoreSpeseTrasp = Math.Round((totMerce * SpeseTrasportoPerc) / 100D, 2, MidpointRounding.AwayFromZero)
        ValoreSpeseTrasp += SpeseTrasportoVal

        If ValoreSpeseTrasp > Decimal.Zero Then

            ' Without a code only the rate value is matched, so the first master row with that
            ' value is used.
            Filter = String.Format("{0} = {1} {2}",
                                   EcoFin.AliquotaIVA.FieldName_Aliquota, SpeseTrasportoIVA.ToString(Globalization.CultureInfo.InvariantCulture),
                                   If(String.IsNullOrEmpty(SpeseTrasportoCodIVA), String.Empty, String.Format("AND {0} = '{1}'", EcoFin.AliquotaIVA.FieldName_Codice, SpeseTrasportoCodIVA)))

            IDAliquotaIVA = CInt(dtAliquoteIVA.Select(Filter)(0).Item(EcoFin.AliquotaIVA.FieldName_IDAliquotaIVA))
            ' Transport merges into an existing row of the same rate, or creates one with its own
            ' taxable part.
            DvRigaIVA = dt.Rows.Find(IDAliquotaIVA)

            If DvRigaIVA Is Nothing Then
                DvRigaIVA = dt.NewRow
                DvRigaIVA(MSSqlServer.FieldName_IDAliquotaIVA) = IDAliquotaIVA
                DvRigaIVA(MSSqlServer.FieldName_AliquotaIVA) = SpeseTrasportoIVA
                DvRigaIVA(MSSqlServer.FieldName_Imponibile) = MenoIVA(ValoreSpeseTrasp, SpeseTrasportoIVA, 0)
                DvRigaIVA(MSSqlServer.FieldName_Totale) = ValoreSpeseTrasp
                dt.Rows.Add(DvRigaIVA)
            Else
                DvRigaIVA(MSSqlServer.FieldName_Imponibile) = CDec(DvRigaIVA(MSSqlServer.FieldName_Imponibile)) + MenoIVA(ValoreSpeseTrasp, SpeseTrasportoIVA, 0)
                DvRigaIVA(MSSqlServer.FieldName_Totale) = CDec(DvRigaIVA(MSSqlServer.FieldName_Totale)) + ValoreSpeseTrasp
            End If

        End If

        Return dt

    End Function

    ''' <summary>
    ''' Sales-document tax. It starts from the tax inside transport costs, the gross value minus the
    ''' MenoIVA result. Then, for each selected article or additional line, it adds the line total
    ''' plus its share of the subtotal adjustment, minus the taxable part found per unit.
    ''' </summary>
    Private Function DocVend_ComputeImposta(ByVal RigheDoc As DataTable, ByVal TotaleMerce As Decimal,
                                            ByVal ValoreCostoAggSconto As Decimal, ByVal ValoreSpeseTrasp As Decimal, ByVal AliquotaIVASpeseTrasp As Decimal) As Decimal

        Dim Imposta As Decimal = ValoreSpeseTrasp - MenoIVA(ValoreSpeseTrasp, AliquotaIVASpeseTrasp, 0)
        Dim PercRipartiz As Decimal
        Dim CoeffRipartizCostoSconto As Decimal
        Dim Totale_VAL As Decimal
        Dim AliquotaIVA As Decimal
        Dim Imponibile_VAL As Decimal
        Dim TipoRigaArray As String() = {DocVendRiga_Tipo.Articolo.ToString("D"), DocVendRiga_Tipo.RigaAgg.ToString("D")}
        Dim TipoOmaggioArray As String() = {DocVendRiga_TipoOmaggio.Normale.ToString("D"), DocVendRiga_TipoOmaggio.InDeduzione.ToString("D")}
        Dim Expression As String = MSSqlServer.FieldName_CodTipo & " In (" & String.Join(",", TipoRigaArray) & ") And " & MSSqlServer.FieldName_CodOmaggio & " IN (" & String.Join(",", TipoOmaggioArray) & ")"
        Dim Quantita As Integer
        Dim QtaMisura As Decimal

        For Each DRigaDoc As DataRow In RigheDoc.Select(Expression, MSSqlServer.FieldName_NumRiga)

            If DRigaDoc("Totale") Is Nothing OrElse IsDBNull(DRigaDoc("Totale")) Then Continue For

            Totale_VAL = CDec(DRigaDoc("Totale"))

            If Totale_VAL = 0 Then Continue For

            AliquotaIVA = CDec(DRigaDoc("AliquotaIVA"))

            CoeffRipartizCostoSconto = 0
            ' Share of the adjustment as in the purchase version. TotaleMerce must be nonzero
            ' whenever a selected line has a nonzero total.
            PercRipartiz = Totale_VAL / TotaleMerce
            If ValoreCostoAggSconto <> 0 Then CoeffRipartizCostoSconto = ValoreCostoAggSconto * PercRipartiz
            Totale_VAL = Totale_VAL + CoeffRipartizCostoSconto

            ' Piece articles divide by Quantita, with 0 read as 1 and packaging units multiplied
            ' by PezziImballo. Other articles divide by QtaMisura, which therefore must be
            ' nonzero.
            If CShort(DRigaDoc(MSSqlServer.FieldName_CodTipoVendArt)) = Articolo_TipoVend.Pezzo Then
                Quantita = CInt(DRigaDoc(MSSqlServer.FieldName_Quantita))
                If Quantita = 0 Then Quantita = 1

                If CBool(DRigaDoc("UnitaMisuraFLImballo")) Then Quantita *= CInt(DRigaDoc("PezziImballo"))

                Imponibile_VAL = MenoIVA(Totale_VAL / Quantita, AliquotaIVA, 0) * Quantita
            Else
                QtaMisura = CDec(DRigaDoc("QtaMisura"))

                Imponibile_VAL = MenoIVA(Totale_VAL / QtaMisura, AliquotaIVA, 0) * QtaMisura
            End If

            ' Only the tax part of each line is accumulated.
            Imposta += Totale_VAL - Imponibile_VAL
        Next

        Return Imposta

    End Function

    ''' <summary>
    ''' Sales taxable amount: the taxable part of transport, plus the per-unit taxable amount times
    ''' the quantity of each Normale article, composite-article and additional line. The sum is
    ''' rounded to cents only at the end.
    ''' </summary>
    Private Function DocVend_ComputeImponibile(ByVal RigheDoc As DataTable, ByVal TotaleMerce As Decimal,
                                               ByVal ValoreCostoAggSconto As Decimal, ByVal ValoreSpeseTrasp As Decimal, ByVal AliquotaIVASpeseTrasp As Decimal) As Decimal

        Dim Imponibile As Decimal = MenoIVA(ValoreSpeseTrasp, AliquotaIVASpeseTrasp, 2)
        Dim Totale_VAL As Decimal
        Dim AliquotaIVA As Decimal
        Dim Imponibile_VAL As Decimal
        ' Lines whose ArtCompostoRigaRifCodTipo equals the composite-article type are excluded
        ' from the sum.
        Dim Expression As String = String.Format("{0} IN ({1:D}, {2:D}, {3:D}) AND ", MSSqlServer.FieldName_CodTipo, DocVendRiga_Tipo.Articolo, DocVendRiga_Tipo.ArtComposto, DocVendRiga_Tipo.RigaAgg) &
                                   String.Format("ArtCompostoRigaRifCodTipo <> {0:D} AND ", DocVendRiga_Tipo.ArtComposto) &
                                   String.Format("{0} = {1:D}", MSSqlServer.FieldName_CodOmaggio, DocVendRiga_TipoOmaggio.Normale)
        Dim Quantita As Integer
        Dim QtaMisura As Decimal

        For Each DRigaDoc As DataRow In RigheDoc.Select(Expression, MSSqlServer.FieldName_NumRiga)

            If DRigaDoc("Totale") Is Nothing OrElse IsDBNull(DRigaDoc("Totale")) Then Continue For

            Totale_VAL = CDec(DRigaDoc("Totale"))

            If Totale_VAL = 0 Then Continue For

            AliquotaIVA = CDec(DRigaDoc("AliquotaIVA"))

            ' Example: a total of 50 out of merchandise of 200, with an adjustment of −8, becomes
            ' 50 − 8 × 0.25 = 48.
            Totale_VAL += If(ValoreCostoAggSconto = 0, Decimal.Zero, ValoreCostoAggSconto * (Totale_VAL / TotaleMerce))

            ' Unlike DocVend_ComputeImposta, the choice of divisor depends on whether QtaMisura is
            ' zero, not on CodTipoVendArt.
            If CDec(DRigaDoc("QtaMisura")).Equals(Decimal.Zero) Then
                Quantita = CInt(DRigaDoc(MSSqlServer.FieldName_Quantita))
                If Quantita = 0 Then Quantita = 1

                If CBool(DRigaDoc("UnitaMisuraFLImballo")) Then Quantita *= CInt(DRigaDoc("PezziImballo"))

                Imponibile_VAL = MenoIVA(Totale_VAL / Quantita, AliquotaIVA, 0) * Quantita
            Else
                QtaMisura = CDec(DRigaDoc("QtaMisura"))

                Imponibile_VAL = MenoIVA(Totale_VAL / QtaMisura, AliquotaIVA, 0) * QtaMisura
            End If

            Imponibile += Imponibile_VAL
        Next

        ' Per-line results keep full precision; rounding to two decimals away from zero happens
        ' once, on the sum.
        Return Math.Round(Imponibile, 2, MidpointRounding.AwayFromZero)

    End Function

    ''' <summary>
    ''' Constructor for every method that opens data-access objects, since _DBParams is passed to
    ''' each of them.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        _DBParams = DBParams
    End Sub

    ''' <summary>
    ''' Leaves _DBParams as Nothing. Only methods that work on the passed tables alone, such as
    ''' DocAcq_ComputeTotali, do not use it.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Marks the instance as disposed; derived classes can override it to release their own
    ''' resources.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not disposedValue Then
        End If
        disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        ' SuppressFinalize tells the runtime that no finalizer pass is needed for this instance.
        GC.SuppressFinalize(Me)
    End Sub

End Class
