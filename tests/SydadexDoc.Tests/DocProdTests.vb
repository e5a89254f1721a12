Imports System.Data.SqlClient
Imports Sydadex.Anag

''' <summary>Production documents: headers, lines and bill-of-materials components.</summary>
<Collection("StandIn")>
Public Class DocProdTests

	''' <summary>
	''' Fixture shared by every test in the StandIn collection; its DBParams opens each data class
	''' used below, and MasterData receives it to create points of sale, articles and purchase
	''' prices.
	''' </summary>
	Private ReadOnly F As StandInFixture

	''' <summary>
	''' xUnit passes in the collection fixture, so all tests here work on the one database that
	''' StandInFixture prepares.
	''' </summary>
	Public Sub New(Fixture As StandInFixture)
		F = Fixture
	End Sub

	''' <summary>
	''' Saves a header with the fields that CheckItem asks for: IDMagProd reuses the point-of-sale
	''' ID, and the rep and operator are 1. AddItem fills T.ID, T.Numero and T.TimeStamp, which
	''' callers then read. The default date 2024-03-01 falls after the 1.5 purchase price dated
	''' 2024-01-01, so costs computed at T.Data find that price.
	''' </summary>
	Private Function NuovaTestata(Db As DocProdTestate, IDPV As Integer, Optional Stato As DocProdTestate.Stato = DocProdTestate.Stato.Verificato, Optional Data As Date = #2024-03-01#) As DocProdTestate.DocProdTestata
		Dim T As New DocProdTestate.DocProdTestata
		T.SetDefault()
		T.IDPV = IDPV : T.IDRepProd = 1 : T.IDMagProd = IDPV : T.IDOperatoreProd = 1
		T.CodStato = Stato : T.Data = Data
		Db.AddItem(T)
		Return T
	End Function

	''' <summary>
	''' Builds an unsaved line whose amounts agree: 2 units at 1.5 give Imponibile 3, and 10 % of
	''' that gives Imposta 0.3. The same article also serves as the bill-of-materials component,
	''' with quantity 0.5 and the same unit.
	''' </summary>
	Private Shared Function NuovaRiga(IDTestata As Long, NumRiga As Integer, IDArt As Integer, IDUM As Integer) As DocProdRighe.DocProdRiga
		Dim R As New DocProdRighe.DocProdRiga
		R.SetDefault()
		R.IDDocProdTestata = IDTestata : R.NumRiga = NumRiga : R.IDArt = IDArt : R.CodArt = "ART" & IDArt
		R.DescrArt = "Torta" : R.IDUnitaMisuraArt = IDUM : R.QuantitaArt = 2 : R.CostoArt = 1.5D
		R.AliquotaIVA = 10 : R.Imponibile = 3 : R.Imposta = 0.3D
		R.IDCompDistintaBase = IDArt : R.CodCompDistintaBase = "C" & IDArt : R.DescrCompDistintaBase = "Farina"
		R.IDUnitaMisuraCompDistinaBase = IDUM : R.QuantitaCompDistintaBase = 0.5D
		Return R
	End Function

	''' <summary>
	''' Builds an unsaved bill-of-materials component for line NumRiga with BOM line number 1: 2
	''' units at a unit cost of 1.5 give Costo 3. PercScartoCompDistintaBase 20 is the figure the
	''' list view turns into scrap quantity and scrap cost.
	''' </summary>
	Private Shared Function NuovoComponente(IDTestata As Long, NumRiga As Integer, IDComp As Integer, IDUM As Integer) As DocProdRigaDistintaBaseComponenti.DocProdRigaDistintaBaseComponente
		Dim C As New DocProdRigaDistintaBaseComponenti.DocProdRigaDistintaBaseComponente
		C.SetDefault()
		C.IDDocProdTestata = IDTestata : C.NumRiga = NumRiga : C.IDCompDistintaBase = IDComp : C.NumRigaDistintaBase = 1
		C.DescrCompDistintaBase = "Farina" : C.IDUnitaMisuraCompDistintaBase = IDUM : C.IDUnitaMisura = IDUM
		C.QuantitaCompDistintaBase = 2 : C.QtaCalcolataCompDistintaBase = 2 : C.Quantita = 2
		C.PercScartoCompDistintaBase = 20 : C.CostoUnitarioCompDistintaBase = 1.5D : C.Costo = 3
		Return C
	End Function

	''' <summary>
	''' Looks up the ID of the unit whose sigla is PZ; the tests expect the database to hold it.
	''' </summary>
	Private Function IDPZ() As Integer
		Using UM As New UnitaMisura(F.DBParams)
			Return UM.GetItemIDBySigla("PZ")
		End Using
	End Function

#Region " Testate "

	''' <summary>
	''' After SetDefault, IDPV is the first rule CheckItem reports. A fresh point of sale makes this
	''' header Numero "1". Data is never set, and it reads back as Today, so SetDefault supplies it.
	''' UpdItem gives the item a new timestamp. The list's Totale is Imponibile plus Imposta, 10 +
	''' 2.2 = 12.2, and DescrStato is the text for CodStato. After DelItem, GetItem returns an item
	''' with ID -1, not Nothing.
	''' </summary>
	<Fact>
	Public Sub Testate_AddGetUpdListDel()
		Dim PV As Integer = MasterData.NuovoPuntoVendita(F)
		Using Db As New DocProdTestate(F.DBParams)
			Dim T As New DocProdTestate.DocProdTestata
			T.SetDefault()
			Assert.Equal(DocProdTestate.CheckItemResult.IDPVObbligatorio, Db.CheckItem(T))
			T.IDPV = PV : T.IDRepProd = 1 : T.IDMagProd = PV : T.IDOperatoreProd = 1 : T.Imponibile = 10 : T.Imposta = 2.2D
			Assert.Equal(DocProdTestate.CheckItemResult.OK, Db.CheckItem(T))
			Db.AddItem(T)
			Assert.True(T.ID > 0)
			Assert.Equal("1", T.Numero)
			Assert.Equal("1", Db.GetNumeroDocTestata(T.ID))

			Dim Letta = Db.GetItem(T.ID)
			Assert.Equal(PV, Letta.IDPV)
			Assert.Equal(Today, Letta.Data)
			Assert.Equal(T.TimeStamp, Letta.TimeStamp)
			Letta.Nota = "controllo" : Letta.CodStato = DocProdTestate.Stato.DaVerificare
			Db.UpdItem(Letta)
			Assert.NotEqual(T.TimeStamp, Letta.TimeStamp)

			Dim Lista = Db.ItemList(Nothing, "IDPV = " & PV)
			Dim Row = Lista.Rows.Find(T.ID)
			Assert.Equal(12.2D, CDec(Row("Totale")))
			Assert.Equal("Da verificare", Row("DescrStato").ToString)
			Assert.Equal("controllo", Row("Nota").ToString)
			Assert.Equal(1, Db.Count("IDPV = " & PV))

			Db.DelItem(Letta)
			Assert.Equal(-1L, Db.GetItem(T.ID).ID)
		End Using
	End Sub

	''' <summary>
	''' Three headers on one point of sale are numbered 1 to 3. With two per page, the expected
	''' order puts B first, the only DaVerificare header. C comes before A, dated 2024-02-10 against
	''' 2024-01-10. A filter that matches no header yields 0 pages.
	''' </summary>
	<Fact>
	Public Sub Testate_PaginePerStatoEData()
		Dim PV As Integer = MasterData.NuovoPuntoVendita(F)
		Using Db As New DocProdTestate(F.DBParams)
			Dim A = NuovaTestata(Db, PV, DocProdTestate.Stato.Verificato, #2024-01-10#)
			Dim B = NuovaTestata(Db, PV, DocProdTestate.Stato.DaVerificare, #2024-01-01#)
			Dim C = NuovaTestata(Db, PV, DocProdTestate.Stato.Verificato, #2024-02-10#)
			Assert.Equal("3", C.Numero)
			Assert.Equal(2, Db.GetPageCount(2, "IDPV = " & PV))
			Assert.Equal({B.ID.ToString, C.ID.ToString}, Db.GetPageIDs(1, 2, "IDPV = " & PV))
			Assert.Equal({A.ID.ToString}, Db.GetPageIDs(2, 2, "IDPV = " & PV))
			Assert.Equal(0, Db.GetPageCount(2, "IDPV = -5"))
		End Using
	End Sub

	''' <summary>
	''' After UpdItem(T) the stored timestamp changes. The test expects UpdItem and DelItem with
	''' Vecchia to raise SqlException, and DelItem(T) to succeed and remove the header.
	''' </summary>
	<Fact>
	Public Sub Testate_TimeStampScadutoSollevaErrore()
		Using Db As New DocProdTestate(F.DBParams)
			Dim T = NuovaTestata(Db, MasterData.NuovoPuntoVendita(F))
			Dim Vecchia = T
			Db.UpdItem(T)
			Assert.Throws(Of SqlException)(Sub() Db.UpdItem(Vecchia))
			Assert.Throws(Of SqlException)(Sub() Db.DelItem(Vecchia))
			Db.DelItem(T)
		End Using
	End Sub

	''' <summary>
	''' CheckItem reports one rule at a time. Setting each field in turn shows the order: Data
	''' (1900-01-01 counts as missing), IDPV, IDRepProd, IDMagProd, IDOperatoreProd. The date rule
	''' is reported while IDPV is still unset.
	''' </summary>
	<Fact>
	Public Sub Testate_CheckItemNellOrdine()
		Using Db As New DocProdTestate(F.DBParams)
			Dim T As New DocProdTestate.DocProdTestata
			T.SetDefault()
			T.Data = #1900-01-01#
			Assert.Equal(DocProdTestate.CheckItemResult.DataObbligatoria, Db.CheckItem(T))
			T.Data = Today : T.IDPV = 1
			Assert.Equal(DocProdTestate.CheckItemResult.IDRepProdObbligatorio, Db.CheckItem(T))
			T.IDRepProd = 1
			Assert.Equal(DocProdTestate.CheckItemResult.IDMagProdObbligatorio, Db.CheckItem(T))
			T.IDMagProd = 1
			Assert.Equal(DocProdTestate.CheckItemResult.IDOperatoreProdObbligatorio, Db.CheckItem(T))
		End Using
	End Sub

#End Region

#Region " Righe "

	''' <summary>
	''' A line is keyed by header ID plus NumRiga, both for GetItem and for Rows.Find on the list.
	''' T2 is a second header that receives a copy of T's lines.
	''' </summary>
	<Fact>
	Public Sub Righe_AddGetUpdListCopiaDel()
		Dim PV As Integer = MasterData.NuovoPuntoVendita(F)
		Dim Art As Integer = MasterData.NuovoArticolo(F)
		Dim PZ As Integer = IDPZ()
		Using Db As New DocProdTestate(F.DBParams), R As New DocProdRighe(F.DBParams), UM As New UnitaMisura(F.DBParams)
			Dim T = NuovaTestata(Db, PV), T2 = NuovaTestata(Db, PV)
			Dim Riga = NuovaRiga(T.ID, 1, Art, PZ)
			Assert.Equal(DocProdRighe.CheckItemResult.OK, R.CheckItem(Riga, DocProdTestate.Tipo.UscitaMagCaricoMateriePrime))
			R.AddItem(Riga)
			Assert.NotNull(Riga.TimeStamp)

			Dim Letta = R.GetItem(T.ID, 1)
			Assert.Equal(Art, Letta.IDArt)
			Assert.Equal(0.5D, Letta.QuantitaCompDistintaBase)
			' UpdItem saves IDCompDistintaBase -1, and the list reads it back unchanged.
			Letta.QuantitaArt = 4 : Letta.IDCompDistintaBase = -1
			R.UpdItem(Letta)

			Dim Lista = R.ItemList(Nothing, "IDDocProdTestata = " & T.ID)
			Dim Row = Lista.Rows.Find({T.ID, 1})
			Assert.Equal(4, CInt(Row("QuantitaArt")))
			Assert.Equal(-1, CInt(Row("IDCompDistintaBase")))
			Assert.Equal("PZ", Row("SiglaUMArt").ToString)
			Assert.Equal("ART" & Art, Row("CodArt").ToString)
			Assert.Equal("C" & Art, Row("CodCompDistintaBase").ToString)
			' Totale stays at the stored Imponibile plus Imposta, 3 + 0.3 = 3.3, even though
			' QuantitaArt is now 4.
			Assert.Equal(3.3D, CDec(Row("Totale")))
			Assert.Equal(1, R.Count("IDDocProdTestata = " & T.ID))

			' DataRow2Item carries the row's timestamp. Item2DataRow, given the unit list, writes
			' the edited item back into the same row.
			Dim DaRiga = DocProdRighe.DataRow2Item(Row)
			Assert.Equal(Letta.TimeStamp, DaRiga.TimeStamp)
			DaRiga.DescrArt = "Crostata"
			DocProdRighe.Item2DataRow(DaRiga, Row, UM.ItemList())
			Assert.Equal("Crostata", Row("DescrArt").ToString)
			' AddItems copies from the DataTable, not from stored lines: the copy on T2 has
			' "Crostata", which was set only in Row.
			R.AddItems(T2.ID, Lista)
			Assert.Equal("Crostata", R.GetItem(T2.ID, 1).DescrArt)

			' GetItem on the deleted line gives NumRiga -1. ClearAllRows then removes every line
			' of T2.
			R.DelItem(Letta)
			Assert.Equal(-1, R.GetItem(T.ID, 1).NumRiga)
			R.ClearAllRows(T2.ID)
			Assert.Equal(0, R.Count("IDDocProdTestata = " & T2.ID))
		End Using
	End Sub

	''' <summary>
	''' Lines follow the same stale-timestamp rule as headers: after UpdItem(Riga), both calls with
	''' Vecchia are expected to raise SqlException.
	''' </summary>
	<Fact>
	Public Sub Righe_TimeStampScadutoSollevaErrore()
		Using Db As New DocProdTestate(F.DBParams), R As New DocProdRighe(F.DBParams)
			Dim Riga = NuovaRiga(NuovaTestata(Db, MasterData.NuovoPuntoVendita(F)).ID, 1, MasterData.NuovoArticolo(F), IDPZ())
			R.AddItem(Riga)
			Dim Vecchia = Riga
			R.UpdItem(Riga)
			Assert.Throws(Of SqlException)(Sub() R.UpdItem(Vecchia))
			Assert.Throws(Of SqlException)(Sub() R.DelItem(Vecchia))
		End Using
	End Sub

	''' <summary>
	''' A DocProdRighe built without DBParams still runs CheckItem. QuantitaArt 0 fails first. With
	''' the extra True argument, QtaMisuraArtValoreErrato is reported for the line as built. Once
	''' IDCompDistintaBase is -1, that rule is reported even though the component quantity is still
	''' 0, so it is checked first. For EntrataMagScaricoMateriePrime the line needs
	''' IDArtDistintaBase instead. It then passes with component ID -1 and component quantity 0.
	''' </summary>
	<Fact>
	Public Sub Righe_CheckItemPerTipoDocumento()
		Using R As New DocProdRighe()
			Dim Riga = NuovaRiga(1, 1, 1, 1)
			Riga.QuantitaArt = 0
			Assert.Equal(DocProdRighe.CheckItemResult.QuantitaArtValoreErrato, R.CheckItem(Riga, DocProdTestate.Tipo.UscitaMagCaricoMateriePrime))
			Riga.QuantitaArt = 1
			Assert.Equal(DocProdRighe.CheckItemResult.QtaMisuraArtValoreErrato, R.CheckItem(Riga, DocProdTestate.Tipo.UscitaMagCaricoMateriePrime, True))
			Riga.QuantitaCompDistintaBase = 0
			Assert.Equal(DocProdRighe.CheckItemResult.QuantitaComponenteDistintaBaseValoreErrato, R.CheckItem(Riga, DocProdTestate.Tipo.UscitaMagCaricoMateriePrime))
			Riga.IDCompDistintaBase = -1
			Assert.Equal(DocProdRighe.CheckItemResult.IDCompDistintaBaseObbligatorio, R.CheckItem(Riga, DocProdTestate.Tipo.UscitaMagCaricoMateriePrime))
			Assert.Equal(DocProdRighe.CheckItemResult.IDArtDistintaBaseObbligatorio, R.CheckItem(Riga, DocProdTestate.Tipo.EntrataMagScaricoMateriePrime))
			Riga.IDArtDistintaBase = 1
			Assert.Equal(DocProdRighe.CheckItemResult.OK, R.CheckItem(Riga, DocProdTestate.Tipo.EntrataMagScaricoMateriePrime))
		End Using
	End Sub

#End Region

#Region " Componenti distinta base "

	''' <summary>
	''' At T.Data (2024-03-01) the only list price is 1.5, dated 2024-01-01, and that becomes the
	''' unit cost. ComputeCostoComponente multiplies it by Quantita 2 to give 3.
	''' </summary>
	<Fact>
	Public Sub Componenti_AddListCostiCopia()
		Dim PV As Integer = MasterData.NuovoPuntoVendita(F)
		Dim Comp As Integer = MasterData.NuovoArticolo(F)
		Dim PZ As Integer = IDPZ()
		MasterData.NuovoPrezzoAcquisto(F, Comp, PV, #2024-01-01#, 1.5D)
		Using Db As New DocProdTestate(F.DBParams), R As New DocProdRighe(F.DBParams), C As New DocProdRigaDistintaBaseComponenti(F.DBParams)
			Dim T = NuovaTestata(Db, PV), T2 = NuovaTestata(Db, PV)
			R.AddItem(NuovaRiga(T.ID, 1, Comp, PZ))
			R.AddItem(NuovaRiga(T2.ID, 1, Comp, PZ))

			Dim Componente = NuovoComponente(T.ID, 1, Comp, PZ)
			Componente.CostoUnitarioCompDistintaBase = C.ComputeCostoUnitarioComponente(T.Data, T.IDRepProd, T.IDMagProd, Comp)
			Componente.Costo = C.ComputeCostoComponente(T.Data, T.IDRepProd, T.IDMagProd, Comp, PZ, Componente.Quantita)
			Assert.Equal(1.5D, Componente.CostoUnitarioCompDistintaBase)
			Assert.Equal(3D, Componente.Costo)
			C.AddItem(Componente)
			Assert.NotNull(Componente.TimeStamp)

			Dim Lista = C.ItemList(Nothing, "IDDocProdTestata = " & T.ID)
			' A component row is found by four keys: header ID, line number, component ID and BOM
			' line number.
			Dim Row = Lista.Rows.Find({T.ID, 1, Comp, 1})
			Assert.Equal("PZ", Row("SiglaUM").ToString)
			' 20 % scrap on 2 units: 0.5 units more, at 1.5 each
			Assert.Equal(0.5D, CDec(Row("QtaScartoCompDistintaBase")))
			Assert.Equal(0.75D, CDec(Row("CostoScartoCompDistintaBase")))
			Dim Letto = DocProdRigaDistintaBaseComponenti.DataRow2Item(Row)
			' QtaLordaScarto is quantity plus scrap, 2 + 0.5 = 2.5. CodTipoCompDistintaBase is
			' never set here and reads back as Articolo.
			Assert.Equal(2.5D, Letto.QtaLordaScarto)
			Assert.Equal(Sydadex.Base.Enumerati.ComponentiDiBa_Tipo.Articolo, Letto.CodTipoCompDistintaBase)

			' AddItems with Nothing adds no rows and raises no error, so T2 ends with only the one
			' copied component.
			C.AddItems(T2.ID, Lista)
			C.AddItems(T2.ID, Nothing)
			Assert.Equal(1, C.ItemList(Nothing, "IDDocProdTestata = " & T2.ID).Rows.Count)
		End Using
	End Sub

	''' <summary>
	''' The unit cost is the latest list price dated on or before the given date. 2023-12-31 has no
	''' price and gives 0, 2024-05-31 gives 2, and the change date 2024-06-01 itself gives 3.
	''' ComputeCostoComponente multiplies price by quantity: 3 × 2.5 = 7.5.
	''' </summary>
	<Fact>
	Public Sub Componenti_CostoAllaDataDelListino()
		Dim PV As Integer = MasterData.NuovoPuntoVendita(F)
		Dim Comp As Integer = MasterData.NuovoArticolo(F)
		MasterData.NuovoPrezzoAcquisto(F, Comp, PV, #2024-01-01#, 2D)
		MasterData.NuovoPrezzoAcquisto(F, Comp, PV, #2024-06-01#, 3D)
		Using C As New DocProdRigaDistintaBaseComponenti(F.DBParams)
			Assert.Equal(0D, C.ComputeCostoUnitarioComponente(#2023-12-31#, 1, PV, Comp))
			Assert.Equal(2D, C.ComputeCostoUnitarioComponente(#2024-05-31#, 1, PV, Comp))
			Assert.Equal(3D, C.ComputeCostoUnitarioComponente(#2024-06-01#, 1, PV, Comp))
			Assert.Equal(7.5D, C.ComputeCostoComponente(#2024-07-01#, 1, PV, Comp, IDPZ(), 2.5D))
		End Using
	End Sub

	<Fact>
	Public Sub Componenti_CancellatiConRigaETestata()
		Dim PV As Integer = MasterData.NuovoPuntoVendita(F)
		Dim Comp As Integer = MasterData.NuovoArticolo(F)
		Dim PZ As Integer = IDPZ()
		Using Db As New DocProdTestate(F.DBParams), R As New DocProdRighe(F.DBParams), C As New DocProdRigaDistintaBaseComponenti(F.DBParams)
			Dim T = NuovaTestata(Db, PV)
			Dim Riga1 = NuovaRiga(T.ID, 1, Comp, PZ)
			R.AddItem(Riga1)
			R.AddItem(NuovaRiga(T.ID, 2, Comp, PZ))
			C.AddItem(NuovoComponente(T.ID, 1, Comp, PZ))
			C.AddItem(NuovoComponente(T.ID, 2, Comp, PZ))
			Dim Conta = Function() C.ItemList(Nothing, "IDDocProdTestata = " & T.ID).Rows.Count
			R.DelItem(Riga1)
			Assert.Equal(1, Conta())
			R.ClearAllRows(T.ID)
			Assert.Equal(0, Conta())
			' saved again: lines and components go in anew, then leave with the header
			R.AddItem(NuovaRiga(T.ID, 2, Comp, PZ))
			C.AddItem(NuovoComponente(T.ID, 2, Comp, PZ))
			' Reading the header again gives DelItem its current stored timestamp. Deleting the
			' header removes its lines and components as well.
			Db.DelItem(Db.GetItem(T.ID))
			Assert.Equal(0, Conta())
			Assert.Equal(0, R.Count("IDDocProdTestata = " & T.ID))
		End Using
	End Sub

#End Region

End Class
