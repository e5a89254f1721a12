Imports System.Collections.ObjectModel
Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati

''' <summary>Purchase documents: headers, lines, the multi-supplier order and the purchase jobs of LogicaGestDoc.</summary>
<Collection("StandIn")>
Public Class DocAcqTests

	''' <summary>
	''' Shared fixture of the StandIn collection, injected by xUnit; it supplies the connection
	''' parameters and runs raw SQL through Exec and Insert, and the tests read Exec's result as a
	''' single scalar value.
	''' </summary>
	Private ReadOnly F As StandInFixture
	''' <summary>
	''' Fixed document date for every header built here; it is also the reference date for price
	''' lists, so a price list dated after it is not yet valid.
	''' </summary>
	Private Shared ReadOnly Data As Date = #2024-03-01#

	Public Sub New(Fx As StandInFixture)
		F = Fx
	End Sub

#Region " Helper "

	''' <summary>
	''' Looks up a unit of measure by its abbreviation; the tests use only PZ and CT.
	''' </summary>
	Private Function IDUM(Sigla As String) As Integer
		Return CInt(F.Exec($"SELECT IDUnitaMisura FROM UnitaMisura WHERE Sigla = '{Sigla}'"))
	End Function

	''' <summary>
	''' Numero "-1" asks AddItem for the next free number, which it writes back into the object. An
	''' omitted DataDoc stays at the Date default, Nothing, and is replaced by the fixed date, and
	''' DataMov always equals Data, so the header passes the date checks.
	''' </summary>
	Private Shared Function Testata(IDPV As Integer, IDForn As Integer, Tipo As DocAcqTestata_Tipo, Optional Numero As String = "-1", Optional DataDoc As Date = Nothing) As DocAcqTestate.DocAcqTestata
		Dim T As New DocAcqTestate.DocAcqTestata
		T.SetDefault()
		T.IDPV = IDPV : T.IDFornitore = IDForn : T.CodTipo = Tipo : T.Numero = Numero
		T.Data = If(DataDoc = Nothing, Data, DataDoc) : T.DataMov = T.Data
		Return T
	End Function

	''' <summary>
	''' Both cost fields get the same value, so the line carries no discount, and the purchase unit
	''' equals the base unit PZ. The VAT rate defaults to 22.
	''' </summary>
	Private Function Riga(IDTestata As Long, NumRiga As Integer, IDArt As Integer, Costo As Decimal, Quantita As Integer, Optional Aliquota As Decimal = 22D) As DocAcqRighe.DocAcqRiga
		Dim R As New DocAcqRighe.DocAcqRiga
		R.SetDefault()
		R.IDDocAcqTestata = IDTestata : R.NumRiga = NumRiga : R.CodTipo = DocAcqRiga_Tipo.Articolo : R.IDArt = IDArt
		R.Descrizione = "Riga " & NumRiga : R.CostoNettoSconti = Costo : R.Costo = Costo : R.Quantita = Quantita
		R.AliquotaIVA = Aliquota : R.IDUnitaMisura = IDUM("PZ") : R.IDUnitaMisuraAcq = R.IDUnitaMisura
		Return R
	End Function

	''' <summary>A header of the type with its lines saved.</summary>
	Private Function Documento(IDPV As Integer, IDForn As Integer, Tipo As DocAcqTestata_Tipo, ParamArray Righe() As (IDArt As Integer, Costo As Decimal, Quantita As Integer)) As Long
		Using D As New DocAcqTestate(F.DBParams), R As New DocAcqRighe(F.DBParams)
			Dim T = Testata(IDPV, IDForn, Tipo)
			D.AddItem(T)
			For i As Integer = 0 To Righe.Length - 1
				R.AddItem(Riga(T.ID, i + 1, Righe(i).IDArt, Righe(i).Costo, Righe(i).Quantita))
			Next
			Return T.ID
		End Using
	End Function

	''' <summary>
	''' Returns the saved lines of one header, ordered by NumRiga, as the raw list that
	''' LogicaGestDoc and the Find calls work on.
	''' </summary>
	Private Function Righe(IDTestata As Long) As DataTable
		Using R As New DocAcqRighe(F.DBParams)
			Return R.ItemList(Nothing, "IDDocAcqTestata = " & IDTestata, "NumRiga")
		End Using
	End Function

#End Region

#Region " Testate "

	<Fact>
	Public Sub Testate_AggiungiLeggiModificaCancella()
		' A new point of sale and supplier per test keep the numbering and the lookups apart from
		' what other tests in the shared database have saved.
		Dim PV = MasterData.NuovoPuntoVendita(F), Forn = MasterData.NuovoFornitore(F)
		Using D As New DocAcqTestate(F.DBParams)
			Dim T = Testata(PV, Forn, DocAcqTestata_Tipo.DDT), T2 = Testata(PV, Forn, DocAcqTestata_Tipo.DDT)
			D.AddItem(T)
			D.AddItem(T2)
			' Both headers asked for "-1" and got consecutive numbers from the same counter.
			Assert.Equal("1", T.Numero)
			Assert.Equal("2", T2.Numero)
			Assert.NotNull(T.TimeStamp)

			Dim L = D.GetItem(T.ID)
			Assert.Equal(Forn, L.IDFornitore)
			' A header with no central-warehouse supplier reads back -1, not zero or null.
			Assert.Equal(-1, L.IDFornitoreCeDi)
			Assert.StartsWith("Fornitore FO", L.DescrForn)
			Assert.StartsWith("FO", L.CodForn)
			Assert.StartsWith("PV", L.CodPV)
			Assert.StartsWith("Negozio PV", L.DescrPV)
			Assert.Equal("DDT", L.DescrTipo)
			Assert.Equal(Data, L.Data)
			Assert.Empty(L.IDsDocRif)

			Dim Vecchio = L.TimeStamp
			L.Nota = "Consegna parziale"
			L.Imponibile = 12.5D
			D.UpdItem(L)
			' UpdItem writes the new row version back into L, so L can be saved again without a
			' stale-timestamp error.
			Assert.NotEqual(Vecchio, L.TimeStamp)
			Assert.Equal(12.5D, D.GetItem(T.ID).Imponibile)
			Assert.Equal("Consegna parziale", D.GetItem(T.ID).Nota)

			Assert.Equal(T.ID, D.GetItemID(Forn, DocAcqTestata_Tipo.DDT, "1", Data))
			' Type is part of the lookup key: the same supplier, number and date as a Fattura find
			' nothing and give -1.
			Assert.Equal(-1L, D.GetItemID(Forn, DocAcqTestata_Tipo.Fattura, "1", Data))
			Assert.Equal("2", D.GetNumeroDoc(T2.ID))
			Assert.Equal(DocAcqTestata_Stato.Generato, D.GetStatoDoc(T.ID))
			' GetItemIDs orders by its second argument, so the IDs come back in the order of their
			' numbers.
			Assert.Equal({T.ID, T2.ID}, D.GetItemIDs("IDPV = " & PV, "Numero"))

			D.DelItem(L)
			Assert.Equal(-1L, D.GetItemID(Forn, DocAcqTestata_Tipo.DDT, "1", Data))
			Assert.Equal({T2.ID}, D.GetItemIDs("IDPV = " & PV))
		End Using
	End Sub

	<Fact>
	Public Sub Testate_CheckItem_DocumentoGiaRegistrato()
		Dim PV = MasterData.NuovoPuntoVendita(F), Forn = MasterData.NuovoFornitore(F)
		Using D As New DocAcqTestate(F.DBParams)
			Dim T = Testata(PV, Forn, DocAcqTestata_Tipo.Fattura, "F/12")
			Assert.Equal(DocAcqTestata_CheckItemResult.OK, D.CheckItem(T))
			D.AddItem(T)
			' The saved header checked again still gives OK, so the duplicate check does not count
			' the record against itself.
			Assert.Equal(DocAcqTestata_CheckItemResult.OK, D.CheckItem(T))
			Dim T2 = Testata(PV, Forn, DocAcqTestata_Tipo.Fattura, "F/12")
			Assert.Equal(DocAcqTestata_CheckItemResult.DocumentoGiaRegistrato, D.CheckItem(T2))
			' Moving the document date one day earlier makes it a different document. DataMov
			' stays on the fixed date because a DataMov before Data fails with DataMovNonValida,
			' as the next test shows.
			T2.Data = Data.AddDays(-1)
			T2.DataMov = Data
			Assert.Equal(DocAcqTestata_CheckItemResult.OK, D.CheckItem(T2))
			' The typed number F/12 is left out when the next number is taken
			Dim T3 = Testata(PV, Forn, DocAcqTestata_Tipo.Fattura)
			D.AddItem(T3)
			' The typed number F/12 does not move the counter, so the next number for this
			' supplier is still 1.
			Assert.Equal("1", T3.Numero)
		End Using
	End Sub

	''' <summary>The checks run in order and the first that fails is returned.</summary>
	<Fact>
	Public Sub Testate_CheckItem_Regole()
		Using D As New DocAcqTestate(F.DBParams)
			' Each header gets a fresh number so that no check reports a duplicate and only the
			' field changed on each line is under test.
			Dim Nuova = Function() Testata(1, 1, DocAcqTestata_Tipo.DDT, MasterData.NuovoCodice("N"))
			Dim T = Nuova() : T.CodTipo = 0
			Assert.Equal(DocAcqTestata_CheckItemResult.TipoMancante, D.CheckItem(T))
			T = Nuova() : T.Numero = ""
			Assert.Equal(DocAcqTestata_CheckItemResult.NumeroMancante, D.CheckItem(T))
			' With the second argument False the number check is skipped and the same header
			' passes.
			Assert.Equal(DocAcqTestata_CheckItemResult.OK, D.CheckItem(T, False))
			' This is the same base date that an empty lot expiry reads back as on a line, and
			' here it counts as no document date.
			T = Nuova() : T.Data = #1/1/1900#
			Assert.Equal(DocAcqTestata_CheckItemResult.DataDocMancante, D.CheckItem(T))
			T = Nuova() : T.DataMov = Data.AddDays(-1)
			Assert.Equal(DocAcqTestata_CheckItemResult.DataMovNonValida, D.CheckItem(T))
			' A DataMov after today is rejected like one before the document date.
			T = Nuova() : T.DataMov = Now.Date.AddDays(1)
			Assert.Equal(DocAcqTestata_CheckItemResult.DataMovNonValida, D.CheckItem(T))
			T = Nuova() : T.IDFornitore = -1
			Assert.Equal(DocAcqTestata_CheckItemResult.FornitoreMancante, D.CheckItem(T))
			' Changing the type does not lift the rule: DDT and Fattura both need a supplier.
			T.CodTipo = DocAcqTestata_Tipo.Fattura
			Assert.Equal(DocAcqTestata_CheckItemResult.FornitoreMancante, D.CheckItem(T))
			' A multi-supplier document, or an order, needs no supplier
			T.MultiForn = True
			Assert.Equal(DocAcqTestata_CheckItemResult.OK, D.CheckItem(T))
			' An order passes with no supplier but still needs a point of sale.
			T = Nuova() : T.CodTipo = DocAcqTestata_Tipo.Ordine : T.IDFornitore = -1 : T.IDPV = -1
			Assert.Equal(DocAcqTestata_CheckItemResult.PuntoVenditaMancante, D.CheckItem(T))
		End Using
	End Sub

	<Fact>
	Public Sub Testate_ItemListConteggioPagine()
		Dim PV = MasterData.NuovoPuntoVendita(F), Forn = MasterData.NuovoFornitore(F)
		Dim IDs As New List(Of Long)
		Using D As New DocAcqTestate(F.DBParams)
			For i As Integer = 0 To 2
				Dim T = Testata(PV, Forn, DocAcqTestata_Tipo.DDT, "-1", Data.AddDays(i))
				' Header totals are 12.20, 24.40 and 36.60 (taxable 10 × n plus tax 2.2 × n for n
				' = 1..3), and Totale is derived as their sum.
				T.Imponibile = 10D * (i + 1) : T.Imposta = 2.2D * (i + 1)
				D.AddItem(T)
				IDs.Add(T.ID)
			Next
			Dim Filtro = "IDPV = " & PV
			Dim Lista = D.ItemList(Nothing, Filtro, "Numero")
			Assert.Equal(3, Lista.Rows.Count)
			Assert.Equal(12.2D, CDec(Lista.Rows(0)("Totale")))
			' Rows.Find works because the list has IDDocAcqTestata as its primary key.
			Assert.Equal(36.6D, CDec(Lista.Rows.Find(IDs(2))("Totale")))
			' Asking for named columns leaves out the derived Totale column.
			Assert.False(D.ItemList({"IDDocAcqTestata", "Numero"}, Filtro).Columns.Contains("Totale"))
			Assert.Equal(3, D.Count(Filtro))
			' Three rows at two per page give two pages; a filter that matches nothing gives zero
			' pages, not one.
			Assert.Equal(2, D.GetPageCount(2, Filtro))
			Assert.Equal(0, D.GetPageCount(2, Filtro & " AND Numero = 'X'"))
			' Latest date first
			Assert.Equal({IDs(2).ToString, IDs(1).ToString}, D.GetPageIDs(1, 2, Filtro))
			' Page 2 holds what is left after the first page: the oldest header alone.
			Assert.Equal({IDs(0).ToString}, D.GetPageIDs(2, 2, Filtro))
		End Using
	End Sub

	<Fact>
	Public Sub Testate_FlagRiferimentiEDataRow2Item()
		Dim PV = MasterData.NuovoPuntoVendita(F), Forn = MasterData.NuovoFornitore(F), Art = MasterData.NuovoArticolo(F)
		' A delivery note with one line, which the invoice below refers to.
		Dim IDDDT = Documento(PV, Forn, DocAcqTestata_Tipo.DDT, (Art, 5D, 2))
		Using D As New DocAcqTestate(F.DBParams), R As New DocAcqRighe(F.DBParams)
			Dim Fatt = Testata(PV, Forn, DocAcqTestata_Tipo.Fattura)
			D.AddItem(Fatt)
			Dim RigaRif = Riga(Fatt.ID, 1, Art, 5D, 2)
			RigaRif.IDDocAcqTestataRif = IDDDT : RigaRif.NumRigaRif = 1
			R.AddItem(RigaRif)
			Dim IDsDocRif = D.GetItem(Fatt.ID).IDsDocRif
			Assert.Equal({IDDDT.ToString}, IDsDocRif)

			' CheckDocRif returns True only on the call that sets the referenced flag; the second
			' call on the same note returns False.
			Assert.True(D.CheckDocRif(IDDDT))
			Assert.False(D.CheckDocRif(IDDDT))
			Assert.True(D.GetItem(IDDDT).IsDocRif)
			D.SetExportFlag(IDDDT)
			Assert.True(CBool(F.Exec("SELECT FLEsportato FROM DocAcqTestata WHERE IDDocAcqTestata = " & IDDDT)))
			D.SetFlagEmessaFattura(IDDDT)
			Assert.True(D.GetItem(IDDDT).EmessaFattVend)

			' The invoice no longer refers to the delivery note: the flag follows
			D.CheckDocRifConsistence(IDsDocRif)
			' While the invoice line still refers to the note, the consistency check leaves the
			' flag set; once the lines are cleared it resets it, and the invoice lists no
			' references.
			Assert.True(D.GetItem(IDDDT).IsDocRif)
			R.ClearAllRows(Fatt.ID)
			D.CheckDocRifConsistence(IDsDocRif)
			Assert.False(D.GetItem(IDDDT).IsDocRif)
			Assert.Empty(D.GetItem(Fatt.ID).IDsDocRif)

			' Totals of the header rebuilt from its lines: goods 10.00 + transport 10.00, VAT 22 % on both
			Dim Riga0 = D.ItemList(Nothing, "IDDocAcqTestata = " & IDDDT).Rows(0)
			Riga0("SpeseTrasportoVal") = 10D
			Riga0("SpeseTrasportoIVA") = 22D
			Riga0("Nota") = "Da import"
			' Imponibile is rebuilt as the line's 2 × 5.00 = 10.00 plus the row's 10.00 transport,
			' that is 20.00, and Imposta as 22 % of 20.00 = 4.40. The note and timestamp are taken
			' from the row.
			Dim Item = D.DataRow2Item(Riga0, Righe(IDDDT))
			Assert.Equal(IDDDT, Item.ID)
			Assert.Equal(20D, Item.Imponibile)
			Assert.Equal(4.4D, Item.Imposta)
			Assert.Equal("Da import", Item.Nota)
			Assert.NotNull(Item.TimeStamp)
		End Using
	End Sub

#End Region

#Region " Righe "

	<Fact>
	Public Sub Righe_AggiungiLeggiModificaCancella()
		Dim PV = MasterData.NuovoPuntoVendita(F), Forn = MasterData.NuovoFornitore(F)
		Dim Art = MasterData.NuovoArticolo(F), Art2 = MasterData.NuovoArticolo(F)
		Dim IDTestata = Documento(PV, Forn, DocAcqTestata_Tipo.DDT)
		Using R As New DocAcqRighe(F.DBParams)
			' Costs with three decimals check the rounding of the line amount: 2.345 × 3 and
			' 16.415 × 1.
			Dim R1 = Riga(IDTestata, 1, Art, 2.345D, 3), R2 = Riga(IDTestata, 2, Art2, 16.415D, 1)
			' The discount string is stored as typed, and the list of price-list IDs round-trips
			' as Long.
			R1.CodArtForn = "XF1" : R1.ScontoPerc = "10+5" : R1.IDsPrzListinoOrdineMF.Add(7)
			R.AddItem(R1)
			R.AddItem(R2)
			Assert.NotNull(R1.TimeStamp)

			Dim L = R.GetItem(IDTestata, 1)
			Assert.Equal(Art, L.IDArt)
			Assert.Equal(CStr(F.Exec("SELECT CodArt FROM Articoli WHERE IDArt = " & Art)), L.CodArt)
			Assert.Equal(2.345D, L.CostoNettoSconti)
			Assert.Equal("XF1", L.CodArtForn)
			Assert.Equal("10+5", L.ScontoPerc)
			Assert.Equal({7L}, L.IDsPrzListinoOrdineMF)
			Assert.Equal(#1/1/1900#, L.DataScadenzaLotto)
			' A line that does not exist comes back as an item with NumRiga -1, not as Nothing.
			Assert.Equal(-1, R.GetItem(IDTestata, 9).NumRiga)

			L.Quantita = 5
			R.UpdItem(L)
			' R1 still holds the version from AddItem, while L took the new one from UpdItem.
			Assert.NotEqual(R1.TimeStamp, L.TimeStamp)
			Dim Lista = R.ItemList(Nothing, "IDDocAcqTestata = " & IDTestata, "NumRiga")
			Assert.Equal(5, CInt(Lista.Rows.Find({IDTestata, 1})("Quantita")))
			' After the update, 2.345 × 5 = 11.725, which rounds to 11.73.
			Assert.Equal(11.73D, CDec(Lista.Rows(0)("ImportoRiga")))
			' Half a cent rounds away from zero, as SQL Server rounds decimals
			Assert.Equal(16.42D, CDec(Lista.Rows(1)("ImportoRiga")))

			R.DelItem(R.GetItem(IDTestata, 2))
			Assert.Equal(1, R.Count("IDDocAcqTestata = " & IDTestata))
			R.ClearAllRows(IDTestata)
			Assert.Equal(0, R.Count("IDDocAcqTestata = " & IDTestata))

			' A supplier code already tied to another article fails
			Dim AF = MasterData.NuovoArticoloForn(F, Art2, Forn, PV)
			Dim CodArtForn = CStr(F.Exec("SELECT CodArtForn FROM ArticoliForn WHERE IDArtForn = " & AF))
			Dim Nuova = Riga(IDTestata, 3, Art, 1D, 1)
			Nuova.IDFornitore = Forn : Nuova.CodArtForn = CodArtForn
			Assert.Equal(DocAcqRighe.CheckItemResult.CodArtFornAssociato, R.CheckItem(Nuova, DocAcqTestata_Tipo.DDT))
			Nuova.IDArt = Art2
			Assert.Equal(DocAcqRighe.CheckItemResult.OK, R.CheckItem(Nuova, DocAcqTestata_Tipo.DDT))
		End Using
	End Sub

	<Fact>
	Public Sub Righe_CheckItem_Regole()
		Using R As New DocAcqRighe(F.DBParams)
			' Zero pieces per carton fails for a delivery note but passes for the ConsegnaMaterIB
			' type.
			Dim I = Riga(1, 1, 1, 1D, 1) : I.PezziCartone = 0
			Assert.Equal(DocAcqRighe.CheckItemResult.PezziCartoneValoreErrato, R.CheckItem(I, DocAcqTestata_Tipo.DDT))
			Assert.Equal(DocAcqRighe.CheckItemResult.OK, R.CheckItem(I, DocAcqTestata_Tipo.ConsegnaMaterIB))
			I = Riga(1, 1, 1, 1D, 1) : I.IDUnitaMisuraAcq = -1
			Assert.Equal(DocAcqRighe.CheckItemResult.UMAcqObbligatoria, R.CheckItem(I, DocAcqTestata_Tipo.DDT))
			' Zero quantity is rejected, while a negative one such as -2 passes unless the third
			' argument is True, which then gives QtaMisuraValoreErrato.
			I = Riga(1, 1, 1, 1D, 0)
			Assert.Equal(DocAcqRighe.CheckItemResult.QuantitaValoreErrato, R.CheckItem(I, DocAcqTestata_Tipo.DDT))
			I = Riga(1, 1, 1, 1D, -2)
			Assert.Equal(DocAcqRighe.CheckItemResult.OK, R.CheckItem(I, DocAcqTestata_Tipo.DDT))
			Assert.Equal(DocAcqRighe.CheckItemResult.QtaMisuraValoreErrato, R.CheckItem(I, DocAcqTestata_Tipo.DDT, True))
			' Even one cent below zero fails the cost check.
			I = Riga(1, 1, 1, -0.01D, 1)
			Assert.Equal(DocAcqRighe.CheckItemResult.CostoNegativo, R.CheckItem(I, DocAcqTestata_Tipo.DDT))
		End Using
	End Sub

	''' <summary>Grid rows: the derived figures of Item2DataRow, those the view computes, and DataRow2Item back.</summary>
	<Fact>
	Public Sub Righe_Item2DataRowEDataRow2Item()
		Dim PV = MasterData.NuovoPuntoVendita(F), Forn = MasterData.NuovoFornitore(F), Art = MasterData.NuovoArticolo(F)
		Dim Cod = MasterData.NuovoCodice("")
		' Creates a cash department whose numeric code comes from a new code and ties the article
		' to it, so the view can show the department.
		Dim IDReparto = CInt(F.Insert($"INSERT INTO RepartiCassa (Codice, Descrizione) VALUES ({CInt(Cod)}, 'Reparto {Cod}')"))
		F.Exec($"UPDATE Articoli SET IDRepartoCassa = {IDReparto} WHERE IDArt = {Art}")
		Dim IDTestata = Documento(PV, Forn, DocAcqTestata_Tipo.DDT)
		Using R As New DocAcqRighe(F.DBParams), UM As New Anag.UnitaMisura(F.DBParams), RC As New Anag.RepartiCassa(F.DBParams)
			Dim Item = Riga(IDTestata, 1, Art, 10D, 3)
			' Buying in cartons (CT) of 12 pieces; the export flag and the goods discount must
			' survive the round trip through the grid row.
			Item.IDUnitaMisuraAcq = IDUM("CT") : Item.PezziCartone = 12 : Item.Esportato = True : Item.ScontoMerce = "1+1"
			R.AddItem(Item)
			Dim Lista = R.ItemList(Nothing, "IDDocAcqTestata = " & IDTestata)
			Dim DaVista = Lista.Rows(0)
			' From the view: 10.00 × 3 = 30.00, and the unit cost is 10.00 / 12 = 0.8333, shown as
			' 0.833. The department appears as "code - description".
			Assert.Equal(30D, CDec(DaVista("ImportoRiga")))
			Assert.Equal(0.833D, CDec(DaVista("CostoUnitarioNettoSconti")))
			Assert.Equal($"{CInt(Cod)} - Reparto {Cod}", DaVista("DescrRepartoCassa").ToString)

			Item = R.GetItem(IDTestata, 1)
			' Item2DataRow takes the department from the item and resolves its code and
			' description through the RepartiCassa list passed to it.
			Item.IDRepartoCassa = IDReparto
			Dim Riga0 = Lista.NewRow
			DocAcqRighe.Item2DataRow(Item, Riga0, DocAcqTestata_Tipo.DDT, UM.ItemList(), RC.ItemList())
			' Every figure Item2DataRow derives must match the view's value for the same line.
			For Each Col In {"ImportoRiga", "TotaleRiga", "ImpostaRiga", "CostoUnitarioNettoSconti", "CostoNettoScontiIvato", "SiglaUnitaMisuraAcq", "UnitaMisuraAcqFLImballo", "DescrRepartoCassa", "CodRepartoCassa"}
				Assert.Equal(DaVista(Col), Riga0(Col))
			Next
			' Line total is 30.00 + 22 % = 36.60, tax is 6.60, and the taxed unit cost is 10.00 ×
			' 1.22 = 12.20.
			Assert.Equal(36.6D, CDec(Riga0("TotaleRiga")))
			Assert.Equal(6.6D, CDec(Riga0("ImpostaRiga")))
			Assert.Equal(12.2D, CDec(Riga0("CostoNettoScontiIvato")))
			' In an order a packaging unit counts Quantita × PezziCartone
			DocAcqRighe.Item2DataRow(Item, Riga0, DocAcqTestata_Tipo.Ordine, UM.ItemList())
			' 10.00 × 3 cartons × 12 pieces = 360.00. No department list is passed here, and none
			' is needed for these figures.
			Assert.Equal(360D, CDec(Riga0("ImportoRiga")))
			' A gift line has no amount and no tax
			Item.TipoOmaggio = DocAcqRiga_TipoOmaggio.Omaggio
			DocAcqRighe.Item2DataRow(Item, Riga0, DocAcqTestata_Tipo.DDT, UM.ItemList())
			Assert.Equal(0D, CDec(Riga0("ImportoRiga")))
			Assert.Equal(0D, CDec(Riga0("ImpostaRiga")))

			' Back from the grid row, the export flag included
			Dim Letto = DocAcqRighe.DataRow2Item(Riga0)
			Assert.Equal(IDTestata, Letto.IDDocAcqTestata)
			Assert.Equal(12, Letto.PezziCartone)
			Assert.Equal("1+1", Letto.ScontoMerce)
			Assert.Equal(DocAcqRiga_TipoOmaggio.Omaggio, Letto.TipoOmaggio)
			Assert.True(Letto.Esportato)
			' A header ID passed as second argument replaces the one in the row.
			Assert.Equal(99L, DocAcqRighe.DataRow2Item(Riga0, 99).IDDocAcqTestata)
		End Using
	End Sub

	<Fact>
	Public Sub TimeStampScaduto_Errore()
		Dim PV = MasterData.NuovoPuntoVendita(F), Art = MasterData.NuovoArticolo(F)
		Dim IDTestata = Documento(PV, MasterData.NuovoFornitore(F), DocAcqTestata_Tipo.DDT, (Art, 1D, 1))
		Using D As New DocAcqTestate(F.DBParams), R As New DocAcqRighe(F.DBParams)
			' Two copies of the same record with the same version; saving T makes Vecchia's
			' version stale.
			Dim T = D.GetItem(IDTestata), Vecchia = D.GetItem(IDTestata)
			D.UpdItem(T)
			' An update or delete with a stale version fails with a SqlException for both headers
			' and lines, and the data stays as it was.
			Assert.Throws(Of SqlException)(Sub() D.UpdItem(Vecchia))
			Assert.Throws(Of SqlException)(Sub() D.DelItem(Vecchia))
			Dim L = R.GetItem(IDTestata, 1), LVecchia = R.GetItem(IDTestata, 1)
			R.UpdItem(L)
			Assert.Throws(Of SqlException)(Sub() R.UpdItem(LVecchia))
			Assert.Throws(Of SqlException)(Sub() R.DelItem(LVecchia))
			' The line goes first, then the header. A deleted header reads back with ID -1.
			R.DelItem(L)
			D.DelItem(T)
			Assert.Equal(-1L, D.GetItem(IDTestata).ID)
		End Using
	End Sub

#End Region

#Region " Ordine multifornitore "

	<Fact>
	Public Sub OrdineMF_PrezzoMigliore_Sposta_Cancella_Salva()
		Dim PV = MasterData.NuovoPuntoVendita(F)
		Dim FornA = MasterData.NuovoFornitore(F, 1), FornB = MasterData.NuovoFornitore(F, 2)
		MasterData.NuovoFornitorePV(F, FornA, PV, 1)
		' The 10 for supplier B is the percentage that turns B's 9.00 list price into the 9.90
		' asserted below, while A's prices count as listed.
		MasterData.NuovoFornitorePV(F, FornB, PV, 2, 10D)
		Dim X = MasterData.NuovoArticolo(F), Y = MasterData.NuovoArticolo(F)
		Dim AFXA = MasterData.NuovoArticoloForn(F, X, FornA, PV), AFXB = MasterData.NuovoArticoloForn(F, X, FornB, PV)
		MasterData.NuovoPrezzoListino(F, AFXA, PV, #2024-01-01#, 10D)
		MasterData.NuovoPrezzoListino(F, AFXB, PV, #2024-01-01#, 9D)
		' This later, lower price is dated after the reference date, so it must be ignored.
		MasterData.NuovoPrezzoListino(F, AFXB, PV, #2024-04-01#, 1D)
		MasterData.NuovoPrezzoListino(F, MasterData.NuovoArticoloForn(F, Y, FornA, PV), PV, #2024-01-01#, 5D)
		' A multi-supplier order with no supplier passes CheckItem, as the rules test shows.
		Dim T = Testata(PV, -1, DocAcqTestata_Tipo.Ordine)
		T.MultiForn = True
		Using D As New DocAcqTestate(F.DBParams)
			D.AddItem(T)
		End Using

		Dim Errori As New List(Of LogicaOrdineMF.SpostaRigheOrdine_TipoErrore)
		Using MF As New LogicaOrdineMF(F.DBParams), PVs As New Anag.PuntiVendita(F.DBParams)
			' Errors from MoveItems are collected in the order they are raised, one for each line
			' that cannot be moved.
			AddHandler MF.MoveRows_Error, Sub(e) Errori.Add(e.Tipo)
			' The reference date is set before Init, and the header is chosen before the data set
			' is loaded.
			MF.DataRiferimento = Data
			MF.Init(PVs.GetItem(PV))
			' Init fills IDsForn with the suppliers linked to the point of sale.
			Assert.Equal({FornA, FornB}, MF.IDsForn.OrderBy(Function(I) I))
			MF.IDDocAcqTestata = T.ID
			Dim DS = MF.GetDataSet()
			Assert.Equal(0, DS.Tables("DocAcqRighe").Rows.Count)
			Assert.Equal(2, DS.Tables("Fornitore_PuntoVendita").Rows.Count)

			' Supplier B: 9.00 + 10 % = 9.90, cheaper than A's 10.00 (B's price from April is not valid yet)
			Dim Info = MF.GetUsefulValidArtFornInfo(X)
			Assert.Equal(AFXB, Info.IDArtForn)
			Assert.Equal(9.9D, Info.PrezzoListinoNetto)
			Assert.Equal(2, Info.IDsArtFornPrezzoListino.Count)
			' An article with no supplier gives an info with IDArtForn -1.
			Assert.Equal(-1L, MF.GetUsefulValidArtFornInfo(MasterData.NuovoArticolo(F)).IDArtForn)
			' A zero price found after a priced supplier does not take its place
			Dim Z = MasterData.NuovoArticolo(F), AFZA = MasterData.NuovoArticoloForn(F, Z, FornA, PV)
			MasterData.NuovoPrezzoListino(F, AFZA, PV, #2024-01-01#, 10D)
			MasterData.NuovoPrezzoListino(F, MasterData.NuovoArticoloForn(F, Z, FornB, PV), PV, #2024-01-01#, 0D)
			MF.IDsForn = {FornA, FornB}
			Assert.Equal(AFZA, MF.GetUsefulValidArtFornInfo(Z).IDArtForn)

			For Each A In {(X, 2), (Y, 1)}
				' Lines start with NumRiga -1 and cost 0; AssignRow2Forn picks the supplier and
				' its price, and AddItem numbers them 1 and 2.
				Dim Item = Riga(T.ID, -1, A.Item1, 0D, A.Item2)
				MF.AssignRow2Forn(Item)
				MF.AddItem(Item)
			Next
			Dim RigheMF = MF.OrdineMF_Righe
			Dim RX = RigheMF.Rows.Find({T.ID, 1}), RY = RigheMF.Rows.Find({T.ID, 2})
			Assert.Equal(FornB, CInt(RX("IDFornitore")))
			' X goes to B at 9.90 × 2 = 19.80. Y has only A's 5.00, so the taxable total is 19.80
			' + 5.00 = 24.80, and the tax is 22 % of it, 5.456, rounded to 5.46.
			Assert.Equal(19.8D, CDec(RX("ImportoRiga")))
			Assert.Equal(FornA, CInt(RY("IDFornitore")))
			Assert.Equal(24.8D, MF.ComputeImponibile())
			Assert.Equal(5.46D, MF.ComputeImposta())

			' X is already B's; B has no price for Y
			MF.MoveItems(New Collection(Of Integer)({1, 2}), FornB)
			' Two lines moved, two errors, in line order: X already with B, and Y with no B price.
			Assert.Equal({LogicaOrdineMF.SpostaRigheOrdine_TipoErrore.ArticoloGiaAssociato, LogicaOrdineMF.SpostaRigheOrdine_TipoErrore.ArticoloNonOrdinabile}, Errori)
			MF.MoveItems(New Collection(Of Integer)({1}), FornA)
			Assert.Equal(FornA, CInt(RX("IDFornitore")))
			' Moved to A, X takes A's own price of 10.00, with no surcharge.
			Assert.Equal(10D, CDec(RX("CostoNettoSconti")))

			MF.DelItems(New Collection(Of Integer)({2, 7}))
			Assert.Equal(1, RigheMF.Rows.Count)
			MF.SaveRows()
		End Using
		Dim Salvate = Righe(T.ID)
		Assert.Equal(1, Salvate.Rows.Count)
		Assert.Equal(FornA, CInt(Salvate.Rows(0)("IDFornitore")))
		' The saved line keeps its price-list IDs as one pipe-separated string holding two IDs.
		Assert.Equal(2, Salvate.Rows(0)("IDsPrzListinoOrdineMF").ToString.Split("|"c).Length)

		' Saved again after reloading (the lines are cleared first)
		Using MF As New LogicaOrdineMF(F.DBParams), PVs As New Anag.PuntiVendita(F.DBParams)
			MF.DataRiferimento = Data
			MF.Init(PVs.GetItem(PV))
			MF.IDDocAcqTestata = T.ID
			Assert.Equal(2, MF.GetDataSet().Tables("Fornitore_Articoli_PrezziListino").Rows.Count)
			MF.SaveRows()
		End Using
		' Saving a second time still leaves one line, so the saved lines are replaced, not added
		' to.
		Assert.Equal(1, Righe(T.ID).Rows.Count)
	End Sub

#End Region

#Region " LogicaGestDoc "

	<Fact>
	Public Sub GestDoc_TotaliDocumento()
		Dim PV = MasterData.NuovoPuntoVendita(F), Art = MasterData.NuovoArticolo(F)
		Dim IDTestata = Documento(PV, MasterData.NuovoFornitore(F), DocAcqTestata_Tipo.DDT, (Art, 10D, 2))
		Using R As New DocAcqRighe(F.DBParams)
			' Lines: 2 × 10.00 at 22 %, 1 × 5.00 at 10 %, a gift of 3.00, and an added line of
			' 4.00 with no article.
			Dim R2 = Riga(IDTestata, 2, Art, 5D, 1, 10D), Omaggio = Riga(IDTestata, 3, Art, 3D, 1), Agg = Riga(IDTestata, 4, -1, 4D, 1)
			Omaggio.TipoOmaggio = DocAcqRiga_TipoOmaggio.Omaggio
			Agg.CodTipo = DocAcqRiga_Tipo.RigaAgg
			For Each Item In {R2, Omaggio, Agg}
				R.AddItem(Item)
			Next
		End Using
		Dim Lista = Righe(IDTestata)
		Using G As New LogicaGestDoc(F.DBParams)
			' Goods total 29.00 = 20.00 + 5.00 + 4.00, leaving out the gift. A header ID that
			' matches no row gives 0.
			Assert.Equal(29D, G.DocAcq_ComputeTotaleMerce(Lista))
			Assert.Equal(29D, G.DocAcq_ComputeTotaleMerce(Lista, IDTestata))
			Assert.Equal(0D, G.DocAcq_ComputeTotaleMerce(Lista, IDTestata + 1000))
			' 10 % discount (2.90) spread over the rows, transport 5.00 at 22 %
			Dim Tot = G.DocAcq_ComputeTotali(Lista, 0, 0, 10D, 0, 0, 5D, 22D, IDTestata)
			' Each line of the totals table is keyed by a code and holds its amount in Valore.
			Dim V = Function(C As Integer) CDec(Tot.Rows.Find(C)("Valore"))
			' Code 0 holds 4.00, the value of the added line. Taxable is 29.00 − 2.90 + 5.00 =
			' 31.10. Tax is 18.00 × 22 % + 4.50 × 10 % + 3.60 × 22 % + 5.00 × 22 % = 6.302, shown
			' as 6.30, so the total is 37.40.
			Assert.Equal(4D, V(0))
			Assert.Equal(29D, V(1))
			Assert.Equal(-2.9D, V(2))
			Assert.Equal(5D, V(3))
			Assert.Equal(31.1D, V(TotDocAcq.Imponibile))
			Assert.Equal(6.3D, V(TotDocAcq.Imposta))
			Assert.Equal(37.4D, V(6))
		End Using
	End Sub

	Private Sub PrezziVendita(Art As Integer, IDCluster As Integer, PrezzoAcq As Decimal, PrezzoVend As Decimal, PercRicarico As Decimal, Ivato As Decimal, Optional Vend2 As Decimal = 0, Optional Ric2 As Decimal = 0, Optional Ivato2 As Decimal = 0)
		' Invariant culture keeps a dot as the decimal separator in the SQL literals.
		Dim S = Function(D As Decimal) D.ToString(Globalization.CultureInfo.InvariantCulture)
		F.Exec("INSERT INTO ArtPrezziVendCluster (IDArt, IDClusterPrezzi, PrezzoAcq, PrezzoVend, PercRicarico, PrezzoVendIvato, PrezzoVend2, PercRicarico2, PrezzoVendIvato2) " &
			$"VALUES ({Art}, {IDCluster}, {S(PrezzoAcq)}, {S(PrezzoVend)}, {S(PercRicarico)}, {S(Ivato)}, {S(Vend2)}, {S(Ric2)}, {S(Ivato2)})")
	End Sub

	''' <summary>New cost of 4.41: 4.20 + transport 0.42 − discount 0.21 per piece; markup 50 % (40 % on list 2).</summary>
	<Fact>
	Public Sub GestDoc_PropostaPrezziVendita_DocAcq()
		Dim PV = MasterData.NuovoPuntoVendita(F), Forn = MasterData.NuovoFornitore(F)
		Dim Cluster = CInt(F.Exec("SELECT IDClusterPrezzi FROM PuntiVendita WHERE IDPV = " & PV))
		Dim X = MasterData.NuovoArticolo(F), Y = MasterData.NuovoArticolo(F)
		PrezziVendita(X, Cluster, 4D, 6D, 50D, 7.32D, 5.5D, 40D, 6.71D)
		Dim IDTestata = Documento(PV, Forn, DocAcqTestata_Tipo.DDT, (X, 4.2D, 10), (Y, 29D, 2))
		Using G As New LogicaGestDoc(F.DBParams)
			' The −5 and 10 are percentages of the 4.20 cost: −0.21 discount and 0.42 transport.
			' They add a net 0.21 per piece.
			Dim DS = G.DocAcq_GetInfoGestPrzVenditaArt(Cluster, Forn, Data, -5D, 10D, Righe(IDTestata), True, True, True)
			Dim P = DS.Tables("Principale").Select("IDArt = " & X)(0)
			Assert.Equal(4.41D, CDec(P("NewPrezzoAcq")))
			Assert.Equal(0.21D, CDec(P("Ventilazioni")))
			' (4.41 − 4.00) / 4.00 = 10.25 %. The price is 4.41 × 1.5 = 6.615, shown as 6.62, and
			' the margin is (6.62 − 4.41) / 6.62 = 33.38 %. With VAT, 6.62 × 1.22 = 8.0764, shown
			' as 8.08.
			Assert.Equal(10.25D, CDec(P("PercDeltaPrezzoAcq")))
			Assert.Equal(6.62D, CDec(P("PrezzoVend")))
			Assert.Equal(33.38D, CDec(P("PercMargine")))
			Assert.Equal(8.08D, CDec(P("PrezzoVendIvatoNew")))
			' The ninth pipe-separated field of InfoPrezzoAcq holds the supplier ID.
			Assert.Equal(Forn.ToString, P("InfoPrezzoAcq").ToString.Split("|"c)(8))
			Dim Alt = P.GetChildRows("Info-AlternativePrices").Single
			' List 2 at 40 %: 4.41 × 1.4 = 6.174, shown as 6.17, and × 1.22 = 7.5274, shown as
			' 7.53.
			Assert.Equal(6.17D, CDec(Alt("PrezzoVend")))
			Assert.Equal(7.53D, CDec(Alt("PrezzoVendIvatoNew")))
			' Y has no selling prices yet still gets a row. The table comes back with no pending
			' changes.
			Assert.Equal(2, DS.Tables("Principale").Rows.Count)
			Assert.Null(DS.Tables("Principale").GetChanges())
		End Using
	End Sub

	''' <summary>Current prices kept: markup and margin re-derived; an unchanged cost drops the article.</summary>
	<Fact>
	Public Sub GestDoc_PropostaPrezziVendita_DocProd()
		Dim PV = MasterData.NuovoPuntoVendita(F)
		Dim Cluster = CInt(F.Exec("SELECT IDClusterPrezzi FROM PuntiVendita WHERE IDPV = " & PV))
		Dim X = MasterData.NuovoArticolo(F), Z = MasterData.NuovoArticolo(F)
		PrezziVendita(X, Cluster, 4D, 6D, 50D, 7.32D)
		PrezziVendita(Z, Cluster, 2D, 3D, 50D, 3.66D)
		Dim RigheProd As New DataTable
		For Each C In {"IDArt", "NumRiga"}
			RigheProd.Columns.Add(C, GetType(Integer))
		Next
		RigheProd.Columns.Add("CostoArt", GetType(Decimal))
		RigheProd.Columns.Add("AliquotaIVA", GetType(Decimal))
		RigheProd.Columns.Add("DescrArt", GetType(String))
		RigheProd.Rows.Add(X, 1, 4.41D, 22D, "X")
		RigheProd.Rows.Add(Z, 2, 2D, 22D, "Z")
		' A row with IDArt -1 is a note line, not an article.
		RigheProd.Rows.Add(-1, 3, 1D, 22D, "nota")
		Using G As New LogicaGestDoc(F.DBParams)
			Dim P = G.DocProd_GetInfoGestPrzVendArt(Cluster, Data, RigheProd, False, False, False).Tables("Principale")
			' Only X is kept: Z's cost is unchanged at 2.00, and the note line has no article.
			Assert.Equal(1, P.Rows.Count)
			Dim R = P.Rows(0)
			Assert.Equal(X, CInt(R("IDArt")))
			Assert.Equal(6D, CDec(R("PrezzoVend")))
			' The price stays at 6.00. The markup is (6.00 − 4.41) / 4.41 = 36.05 %, and the
			' margin is 1.59 / 6.00 = 26.50 %.
			Assert.Equal(36.05D, CDec(R("PercRicarico")))
			Assert.Equal(26.5D, CDec(R("PercMargine")))
			Assert.Equal(7.32D, CDec(R("PrezzoVendIvatoNew")))
			Assert.Equal("X", R("DescrArt").ToString)
			' With the first two flags set the result holds two rows, so the unchanged article is
			' no longer dropped.
			Assert.Equal(2, G.DocProd_GetInfoGestPrzVendArt(Cluster, Data, RigheProd, True, True, False).Tables("Principale").Rows.Count)
		End Using
	End Sub

	<Fact>
	Public Sub GestDoc_ControlloIngressoMerci()
		Dim PV = MasterData.NuovoPuntoVendita(F), Forn = MasterData.NuovoFornitore(F)
		Dim X = MasterData.NuovoArticolo(F), Y = MasterData.NuovoArticolo(F), Z = MasterData.NuovoArticolo(F), W = MasterData.NuovoArticolo(F)
		Dim Ordine = Documento(PV, Forn, DocAcqTestata_Tipo.Ordine, (X, 1D, 5), (Y, 1D, 3), (Z, 1D, 1))
		Dim DDT = Documento(PV, Forn, DocAcqTestata_Tipo.DDT, (X, 1D, 4), (Y, 1D, 3), (W, 1D, 2))
		Using G As New LogicaGestDoc(F.DBParams)
			' Quantita1 comes from the first document, the delivery note, and Quantita2 from the
			' second, the order. Articles with equal quantities, such as Y, give no row.
			Dim Diff = G.ControlloIngressoMerci(DDT, Ordine)
			Assert.Equal(3, Diff.Rows.Count)
			Dim Di = Function(Art As Integer) Diff.Select("IDArt = " & Art).Single
			' Z is only in the order. Its row takes the order line number and the order quantity.
			Assert.Equal(CShort(IngressoMerceDiffType.NonRicevuto), CShort(Di(Z)("CodDiff")))
			Assert.Equal(3, CInt(Di(Z)("NumRiga")))
			Assert.Equal(1, CInt(Di(Z)("Quantita2")))
			' W is only in the delivery note. Its row has no order line, so NumRiga is -1.
			Assert.Equal(CShort(IngressoMerceDiffType.NonInDocumento), CShort(Di(W)("CodDiff")))
			Assert.Equal(2, CInt(Di(W)("Quantita1")))
			Assert.Equal(-1, CInt(Di(W)("NumRiga")))
			Assert.Equal(CShort(IngressoMerceDiffType.QtaDiff), CShort(Di(X)("CodDiff")))
			Assert.Equal({4, 5}, {CInt(Di(X)("Quantita1")), CInt(Di(X)("Quantita2"))})
			Assert.Equal(CStr(F.Exec("SELECT CodArt FROM Articoli WHERE IDArt = " & X)), Di(X)("CodArt").ToString)
			Assert.Empty(Diff.Select("IDArt = " & Y))
		End Using
	End Sub

#End Region

End Class
