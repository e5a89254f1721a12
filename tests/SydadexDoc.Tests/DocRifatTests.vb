Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati

<Collection("StandIn")>
Public Class DocRifatTests

	''' <summary>
	''' Fixture shared across the StandIn collection. Exec and Insert run plain SQL on the same
	''' database that the data classes open through DBParams.
	''' </summary>
	Private ReadOnly Fx As StandInFixture

	''' <summary>
	''' xUnit passes in the collection fixture. Me is needed because the parameter has the same name
	''' as the field.
	''' </summary>
	Public Sub New(Fx As StandInFixture)
		Me.Fx = Fx
	End Sub

#Region "Helpers"
	''' <summary>
	''' Builds an unsaved header with a new supplier and a new client on each call. Only a DDT
	''' carries its own Numero, "15"; other types leave it empty, and AddItem numbers them.
	''' Imponibile 100 plus Imposta 22 give the 122 totals the tests expect.
	''' </summary>
	Private Function Testata(IDPV As Integer, CodTipo As DocRifatTestate.Tipo, Optional Data As Date = #2024-05-10#) As DocRifatTestate.DocRifatTestata
		Dim T As New DocRifatTestate.DocRifatTestata
		T.SetDefault()
		T.IDPV = IDPV
		T.IDFornitore = MasterData.NuovoFornitore(Fx)
		T.IDClienteFatt = MasterData.NuovoCliente(Fx)
		T.IDSchemaPagClienteFatt = 1
		T.CodTipo = CodTipo
		T.Numero = If(CodTipo = DocRifatTestate.Tipo.DDT, "15", "")
		T.Data = Data
		T.Imponibile = 100D
		T.Imposta = 22D
		Return T
	End Function

	''' <summary>
	''' Saves a header on a new point of sale for each call, so tests never share numbering. The
	''' DocRifatTestate instance is disposed, but the returned item keeps the ID and timestamp set
	''' by AddItem.
	''' </summary>
	Private Function NuovaTestata(Optional CodTipo As DocRifatTestate.Tipo = DocRifatTestate.Tipo.DDT) As DocRifatTestate.DocRifatTestata
		Dim T = Testata(MasterData.NuovoPuntoVendita(Fx), CodTipo)
		Using DRT As New DocRifatTestate(Fx.DBParams)
			DRT.AddItem(T)
		End Using
		Return T
	End Function

	''' <summary>
	''' Builds an unsaved line with amounts that agree: Prezzo 10 × Quantita 2 = Imponibile 20, and
	''' 22 % of that is Imposta 4.4. IDArt defaults to -1, a line with no article.
	''' </summary>
	Private Function Riga(IDTestata As Long, NumRiga As Integer, Optional IDArt As Integer = -1) As DocRifatRighe.DocRifatRiga
		Dim R As New DocRifatRighe.DocRifatRiga
		R.SetDefault()
		R.IDDocRifatTestata = IDTestata
		R.NumRiga = NumRiga
		R.IDArt = IDArt
		R.Descrizione = "Riga " & NumRiga
		R.IDUnitaMisura = IDPZ()
		R.CodAliquotaIVA = "22"
		R.AliquotaIVA = 22D
		R.Prezzo = 10D
		R.PrezzoNetto = 10D
		R.Quantita = 2D
		R.QtaMisura = 2D
		R.Imponibile = 20D
		R.Imposta = 4.4D
		Return R
	End Function

	''' <summary>
	''' Reads the PZ unit ID with plain SQL through the fixture.
	''' </summary>
	Private Function IDPZ() As Integer
		Return CInt(Fx.Exec("SELECT IDUnitaMisura FROM UnitaMisura WHERE Sigla = 'PZ'"))
	End Function
#End Region

#Region "Testate"
	''' <summary>
	''' On one point of sale the deferred invoices are numbered 1 and 2, while the DDT keeps the
	''' "15" it was given. GetNumeroDocTestata returns a Long here. A new invoice reads back with no
	''' transmission state and an empty IDsDocRif. After DelItem, GetItem returns ID -1.
	''' </summary>
	<Fact>
	Public Sub Testata_AddGetUpdDel_NumeraLaFatturaDifferita()
		Dim IDPV = MasterData.NuovoPuntoVendita(Fx)
		Using DRT As New DocRifatTestate(Fx.DBParams)
			Dim D = Testata(IDPV, DocRifatTestate.Tipo.DDT)
			DRT.AddItem(D)
			Dim F1 = Testata(IDPV, DocRifatTestate.Tipo.FatturaDiff)
			DRT.AddItem(F1)
			Dim F2 = Testata(IDPV, DocRifatTestate.Tipo.FatturaDiff)
			DRT.AddItem(F2)
			Assert.True(D.ID > 0)
			Assert.Equal({"15", "1", "2"}, {D.Numero, F1.Numero, F2.Numero})
			Assert.Equal(2L, DRT.GetNumeroDocTestata(F2.ID))

			Dim Letta = DRT.GetItem(F1.ID)
			Assert.Equal(F1.ID, Letta.ID)
			Assert.Equal(DocRifatTestate.Tipo.FatturaDiff, Letta.CodTipo)
			Assert.Equal("Fattura differita", Letta.DescrTipo)
			Assert.Equal(#2024-05-10#, Letta.Data)
			Assert.Equal(122D, Letta.Imponibile + Letta.Imposta)
			Assert.Equal(FatturaPA_StatoTrasm.Nessuno, Letta.FatturaPA_CodStatoTrasm)
			Assert.Empty(Letta.IDsDocRif)

			Letta.Nota = "Riepilogo maggio"
			DRT.UpdItem(Letta)
			Assert.Equal("Riepilogo maggio", DRT.GetItem(F1.ID).Nota)
			DRT.DelItem(Letta)
			Assert.Equal(-1L, DRT.GetItem(F1.ID).ID)
		End Using
	End Sub

	''' <summary>
	''' Dates are added out of order: IDs(0) is 01-01, IDs(1) is 01-03 and IDs(2) is 01-02. Pages
	''' run newest date first, so page 1 holds 01-03 and 01-02 and page 2 holds 01-01. Every row's
	''' Totale is 100 + 22.
	''' </summary>
	<Fact>
	Public Sub Testata_ItemListConTotaleEPaginazione()
		Dim IDPV = MasterData.NuovoPuntoVendita(Fx)
		Dim IDs As New List(Of Long)
		Using DRT As New DocRifatTestate(Fx.DBParams)
			For Each Giorno In {#2024-01-01#, #2024-01-03#, #2024-01-02#}
				Dim T = Testata(IDPV, DocRifatTestate.Tipo.DDT, Giorno)
				DRT.AddItem(T)
				IDs.Add(T.ID)
			Next
			Dim Filtro = "IDPV = " & IDPV
			Dim DT = DRT.ItemList(Nothing, Filtro, "Data")
			Assert.Equal(3, DT.Rows.Count)
			Assert.Equal(122D, CDec(DT.Rows(0)("Totale")))
			Assert.NotNull(DT.Rows.Find(IDs(0)))
			Assert.Equal(2, DRT.GetPageCount(2, Filtro))
			Assert.Equal({IDs(1).ToString, IDs(2).ToString}, DRT.GetPageIDs(1, 2, Filtro))
			Assert.Equal({IDs(0).ToString}, DRT.GetPageIDs(2, 2, Filtro))
			Assert.Equal(0, DRT.GetPageCount(2, "IDPV = -5"))
		End Using
	End Sub

	''' <summary>
	''' CheckItem stops at the first failing rule. With its flag True, a missing Numero is reported;
	''' with False that rule is skipped, as the final OK with an empty number shows. Each step fixes
	''' the rule just reported and exposes the next. The order is type, date, point of sale, client,
	''' supplier, payment, then the Imponibile and Imposta limits. 10000000000000 and 10000000 fail
	''' those limits, while 10 and 1 pass.
	''' </summary>
	<Fact>
	Public Sub Testata_CheckItem_RegoleInOrdine()
		Using DRT As New DocRifatTestate(Fx.DBParams)
			Dim T As New DocRifatTestate.DocRifatTestata
			T.SetDefault()
			T.Imponibile = 10000000000000D
			T.Imposta = 10000000D
			Assert.Equal(DocRifatTestate.CheckItemResult.NumeroDocumentoObbligatorio, DRT.CheckItem(T, True))
			T.CodTipo = DocRifatTestate.Tipo.Nessuno
			Assert.Equal(DocRifatTestate.CheckItemResult.TipoObbligatorio, DRT.CheckItem(T, False))
			Dim Passi As New List(Of (Action, DocRifatTestate.CheckItemResult)) From {
				(Sub() T.CodTipo = DocRifatTestate.Tipo.FatturaDiff, DocRifatTestate.CheckItemResult.DataObbligatoria),
				(Sub() T.Data = #2024-01-01#, DocRifatTestate.CheckItemResult.PuntoVenditaObbligatorio),
				(Sub() T.IDPV = 1, DocRifatTestate.CheckItemResult.ClienteFattObbligatorio),
				(Sub() T.IDClienteFatt = 1, DocRifatTestate.CheckItemResult.FornitoreObbligatorio),
				(Sub() T.IDFornitore = 1, DocRifatTestate.CheckItemResult.ModalitaPagamentoObbligatoria),
				(Sub() T.IDSchemaPagClienteFatt = 1, DocRifatTestate.CheckItemResult.ImponibileOltreLimite),
				(Sub() T.Imponibile = 10D, DocRifatTestate.CheckItemResult.ImpostaOltreLimite),
				(Sub() T.Imposta = 1D, DocRifatTestate.CheckItemResult.OK)}
			For Each P In Passi
				P.Item1()
				Assert.Equal(P.Item2, DRT.CheckItem(T, False))
			Next
		End Using
	End Sub

	''' <summary>
	''' After UpdItem(T), updating or deleting with Vecchia is expected to raise SqlException.
	''' DelItem(T) then removes the header.
	''' </summary>
	<Fact>
	Public Sub Testata_TimeStampVecchio_UpdEDelFalliscono()
		Dim T = NuovaTestata()
		Using DRT As New DocRifatTestate(Fx.DBParams)
			Dim Vecchia = T
			DRT.UpdItem(T)
			Assert.Throws(Of SqlException)(Sub() DRT.UpdItem(Vecchia))
			Assert.Throws(Of SqlException)(Sub() DRT.DelItem(Vecchia))
			DRT.DelItem(T)
		End Using
	End Sub

	<Fact>
	Public Sub Testata_DelItemECheckDocRifConsistence_LiberanoIlDDT()
		Dim DDT = NuovaTestata()
		Dim Fatt = NuovaTestata(DocRifatTestate.Tipo.FatturaDiff)
		' The purchase header is inserted with FLIsDocRif already 1. Only the
		' CheckDocRifConsistence call below turns it off.
		Dim IDAcq = Fx.Insert("INSERT INTO DocAcqTestata (IDPV, CodTipo, Numero, Data, DataMov, FLIsDocRif) VALUES (" & DDT.IDPV & ", 3, '1', '20240501', '20240501', 1)")
		Using DRT As New DocRifatTestate(Fx.DBParams), DRR As New DocRifatRighe(Fx.DBParams)
			Dim R = Riga(Fatt.ID, 1)
			R.IDDocRifatTestataRif = DDT.ID
			R.NumRigaRif = 1
			DRR.AddItem(R)
			' A VAT summary row is added so that deleting the invoice must remove it too.
			Fx.Exec("INSERT INTO DocRifatRiepilogoIVA (IDDocRifatTestata, IDAliquotaIVA) SELECT " & Fatt.ID & ", IDAliquotaIVA FROM AliquoteIVA WHERE Codice = '22'")
			' CheckDocRif claims a document once: True while it is free, False on the next call.
			Assert.True(DRT.CheckDocRif(DDT.ID))
			Assert.False(DRT.CheckDocRif(DDT.ID))
			' IDsDocRif lists the referenced headers as strings, taken from the lines'
			' IDDocRifatTestataRif.
			Dim Rif = DRT.GetItem(Fatt.ID).IDsDocRif
			Assert.Equal({DDT.ID.ToString}, Rif)

			' Deleting the invoice removes its lines and its VAT summary rows, so the two counts
			' add up to 0.
			DRT.DelItem(DRT.GetItem(Fatt.ID))
			Assert.Equal(0, CInt(Fx.Exec("SELECT (SELECT COUNT(*) FROM DocRifatRighe WHERE IDDocRifatTestata = " & Fatt.ID & ") + (SELECT COUNT(*) FROM DocRifatRiepilogoIVA WHERE IDDocRifatTestata = " & Fatt.ID & ")")))
			' The list holds the DDT ID and the purchase ID plus 999000000000000000. Afterwards
			' the DDT can be claimed again, and the purchase header's FLIsDocRif reads false.
			DRT.CheckDocRifConsistence(Rif.Concat({(999000000000000000L + IDAcq).ToString}).ToArray)
			Assert.True(DRT.CheckDocRif(DDT.ID))
			Assert.False(CBool(Fx.Exec("SELECT FLIsDocRif FROM DocAcqTestata WHERE IDDocAcqTestata = " & IDAcq)))
		End Using
	End Sub

	''' <summary>
	''' Each FatturaPA setter writes state and fields to the header by ID, with no item or
	''' timestamp. The progressive "P'01" contains a quote and reads back unchanged.
	''' </summary>
	<Fact>
	Public Sub Testata_StatiTrasmissioneFatturaPA()
		Dim T = NuovaTestata(DocRifatTestate.Tipo.FatturaDiff)
		Using DRT As New DocRifatTestate(Fx.DBParams)
			DRT.FatturaPA_SetInfoTrasmissione(T.ID, FatturaPA_StatoTrasm.DaTrasmettere, "P'01")
			DRT.FatturaPA_SetInfoPortale(T.ID, "PORT1")
			Dim L = DRT.GetItem(T.ID)
			Assert.Equal({"P'01", "PORT1", "Da trasmettere"}, {L.FatturaPA_ProgressivoInvio, L.FatturaPA_ProgressivoPortale, L.FatturaPA_DescrStatoTrasm})

			' With an empty message, the validation error sets ErroreTrasm, and the note reads the
			' fixed text asserted below.
			DRT.FatturaPA_SetErroreValidazione(T.ID, "")
			L = DRT.GetItem(T.ID)
			Assert.Equal(FatturaPA_StatoTrasm.ErroreTrasm, L.FatturaPA_CodStatoTrasm)
			Assert.Equal("Errore Validazione File XML", L.FatturaPA_NoteTrasm)

			DRT.FatturaPA_SetErroreSDI(T.ID, "SDI1", "Scartata")
			Assert.Equal(FatturaPA_StatoTrasm.ErroreSDI, DRT.GetItem(T.ID).FatturaPA_CodStatoTrasm)
			DRT.FatturaPA_SetWarningSDI(T.ID, "SDI2", "Attenzione")
			Assert.Equal(FatturaPA_StatoTrasm.WarningSDI, DRT.GetItem(T.ID).FatturaPA_CodStatoTrasm)
			' SetTrasmOK stores the SDI identifier and note and sets state OK, described as
			' "Trasmesso".
			DRT.FatturaPA_SetTrasmOK(T.ID, "SDI3", "Consegnata")
			L = DRT.GetItem(T.ID)
			Assert.Equal({"SDI3", "Consegnata", "Trasmesso"}, {L.FatturaPA_IdentificativoSDI, L.FatturaPA_NoteTrasm, L.FatturaPA_DescrStatoTrasm})
			Assert.Equal(FatturaPA_StatoTrasm.OK, L.FatturaPA_CodStatoTrasm)

			' ImpostaDaTrasmettere goes back to DaTrasmettere and empties the note, both
			' progressives and the SDI identifier.
			DRT.FatturaPA_ImpostaDaTrasmettere(T.ID)
			L = DRT.GetItem(T.ID)
			Assert.Equal(FatturaPA_StatoTrasm.DaTrasmettere, L.FatturaPA_CodStatoTrasm)
			Assert.Equal({"", "", "", ""}, {L.FatturaPA_NoteTrasm, L.FatturaPA_ProgressivoInvio, L.FatturaPA_ProgressivoPortale, L.FatturaPA_IdentificativoSDI})
		End Using
	End Sub
#End Region

#Region "Righe"
	''' <summary>
	''' R1 carries an article and a gift type; R2 is a note line with no article. GetItem on a
	''' missing line gives NumRiga -1, and GetNumRiga gives -1 for an unknown code.
	''' </summary>
	<Fact>
	Public Sub Riga_AddGetUpdDelEListe()
		Dim T = NuovaTestata()
		Dim IDArt = MasterData.NuovoArticolo(Fx)
		Dim CodArt = Fx.Exec("SELECT CodArt FROM Articoli WHERE IDArt = " & IDArt).ToString
		Using DRR As New DocRifatRighe(Fx.DBParams)
			Dim R1 = Riga(T.ID, 1, IDArt)
			R1.TipoOmaggio = DocRifatRighe.TipoOmaggio.OmaggioRivalsaIVA
			DRR.AddItem(R1)
			Dim R2 = Riga(T.ID, 2)
			R2.CodTipo = DocRifatRighe.Tipo.Nota
			DRR.AddItem(R2)
			Assert.NotNull(R1.TimeStamp)

			Dim L = DRR.GetItem(T.ID, 1)
			Assert.Equal({"Riga 1", "22"}, {L.Descrizione, L.CodAliquotaIVA})
			Assert.Equal(20D, L.Imponibile)
			Assert.Equal(DocRifatRighe.TipoOmaggio.OmaggioRivalsaIVA, L.TipoOmaggio)
			Assert.Equal(-1, DRR.GetItem(T.ID, 9).NumRiga)

			' GetNumRiga reads CodArt from the view, as the table has no such column.
			Assert.Equal(1, DRR.GetNumRiga(T.ID, CodArt))
			Assert.Equal(-1, DRR.GetNumRiga(T.ID, "NESSUNO"))

			Dim DT = DRR.ItemList(Nothing, "IDDocRifatTestata = " & T.ID, "NumRiga")
			Assert.Equal(2, DT.Rows.Count)
			Assert.Equal({CodArt, "PZ"}, {DT.Rows(0)("CodArt").ToString, DT.Rows(0)("SiglaUnitaMisura").ToString})
			' The second row's Totale is 20 + 4.4. CodTipoVendArt reads 0 on a line with no
			' article.
			Assert.Equal(24.4D, CDec(DT.Rows(1)("Totale")))
			Assert.Equal(0S, CShort(DT.Rows(1)("CodTipoVendArt")))

			' UpdItem sends a value for each of its names, @OriginalTimeStampCol included.
			L.Descrizione = "Cambiata"
			DRR.UpdItem(L)
			Assert.Equal("Cambiata", DRR.GetItem(T.ID, 1).Descrizione)
			' R1 still holds the timestamp from AddItem, and UpdItem(L) has since replaced it in
			' the table, so both calls with Vecchia are expected to fail.
			Dim Vecchia = R1
			Assert.Throws(Of SqlException)(Sub() DRR.UpdItem(Vecchia))
			Assert.Throws(Of SqlException)(Sub() DRR.DelItem(Vecchia))
			DRR.DelItem(L)
			Assert.Equal(-1, DRR.GetItem(T.ID, 1).NumRiga)

			' ClearAllRows removes R2, the only line left.
			DRR.ClearAllRows(T.ID)
			Assert.Equal(0, DRR.ItemList(Nothing, "IDDocRifatTestata = " & T.ID).Rows.Count)
		End Using
	End Sub

	<Fact>
	Public Sub Riga_DataRowAndataERitorno()
		Dim T = NuovaTestata()
		Using DRR As New DocRifatRighe(Fx.DBParams),
			UM As New Sydadex.Anag.UnitaMisura(Fx.DBParams), IVA As New Sydadex.Anag.AliquoteIVA(Fx.DBParams)
			Dim R = Riga(T.ID, 1)
			DRR.AddItem(R)
			Dim DT = DRR.ItemList(Nothing, "IDDocRifatTestata = " & T.ID)

			' DataRow2Item takes the timestamp from the TimeStampCol column.
			Dim Item = DocRifatRighe.DataRow2Item(DT.Rows(0), T.ID)
			' The timestamps are compared as byte arrays.
			Assert.Equal(CType(R.TimeStamp, Byte()), CType(Item.TimeStamp, Byte()))
			Item.Quantita = 3D
			' The item built from the list row updates without error, because it carries the
			' stored timestamp.
			DRR.UpdItem(Item)
			Assert.Equal(3D, DRR.GetItem(T.ID, 1).Quantita)

			Item.NumRiga = 2
			' Item2DataRow fills CodAliquotaIVA from the VAT list by rate, so an empty code with
			' rate 10 becomes "10", and the sigla comes from the unit list. Totale stays 20 + 4.4
			' from the item's own amounts and is not recomputed at 10 %.
			Item.CodAliquotaIVA = ""
			Item.AliquotaIVA = 10D
			Dim Nuova = DT.NewRow
			DocRifatRighe.Item2DataRow(Item, Nuova, UM.ItemList(), IVA.ItemList())
			Assert.Equal({"10", "PZ"}, {Nuova("CodAliquotaIVA").ToString, Nuova("SiglaUnitaMisura").ToString})
			Assert.Equal(24.4D, CDec(Nuova("Totale")))
			' DataRow2Item also runs without the header ID argument, and NumRiga survives the
			' round trip.
			Assert.Equal(2, DocRifatRighe.DataRow2Item(Nuova).NumRiga)
		End Using
	End Sub

	''' <summary>
	''' Quantity fails first even though AliquotaIVA is already -1, so the order is quantity, unit,
	''' then VAT rate. A quantity of -1 passes, so that rule does not reject negatives. A rate of -1
	''' fails and 0 passes.
	''' </summary>
	<Fact>
	Public Sub Riga_CheckItem_RegoleInOrdine()
		Using DRR As New DocRifatRighe(Fx.DBParams)
			Dim R As New DocRifatRighe.DocRifatRiga
			R.SetDefault()
			R.AliquotaIVA = -1
			Assert.Equal(DocRifatRighe.CheckItemResult.QuantitaValoreErrata, DRR.CheckItem(R))
			R.Quantita = -1D
			Assert.Equal(DocRifatRighe.CheckItemResult.UnitaMisuraObbligatoria, DRR.CheckItem(R))
			R.IDUnitaMisura = 1
			Assert.Equal(DocRifatRighe.CheckItemResult.AliquotaIVAErrata, DRR.CheckItem(R))
			R.AliquotaIVA = 0D
			Assert.Equal(DocRifatRighe.CheckItemResult.OK, DRR.CheckItem(R))
		End Using
	End Sub
#End Region

#Region "Riepiloghi IVA"
	''' <summary>
	''' Rows are keyed by header and VAT rate ID. The list adds FatturaPA_CodNatura and Aliquota
	''' from AliquoteIVA: code N2 gives nature 2, and code 22 gives rate 22. ClearAllRows empties
	''' the header's summary.
	''' </summary>
	<Fact>
	Public Sub RiepilogoIVA_AddListClear()
		Dim T = NuovaTestata()
		Dim ID22 = CInt(Fx.Exec("SELECT IDAliquotaIVA FROM AliquoteIVA WHERE Codice = '22'"))
		Dim IDN2 = CInt(Fx.Exec("SELECT IDAliquotaIVA FROM AliquoteIVA WHERE Codice = 'N2'"))
		Using DRI As New DocRifatRiepiloghiIVA(Fx.DBParams)
			For Each Aliq In {(ID22, 100D, 22D), (IDN2, 50D, 0D)}
				Dim I As New DocRifatRiepiloghiIVA.DocRifatRiepilogoIVA
				I.SetDefault()
				I.IDDocRifatTestata = T.ID
				I.IDAliquotaIVA = Aliq.Item1
				I.Imponibile = Aliq.Item2
				I.Imposta = Aliq.Item3
				DRI.AddItem(I)
				Assert.NotNull(I.TimeStamp)
			Next
			Dim DT = DRI.ItemList(Nothing, "IDDocRifatTestata = " & T.ID)
			Assert.Equal(2, DT.Rows.Count)
			Dim N2 = DT.Rows.Find({T.ID, IDN2})
			Assert.Equal(2S, CShort(N2("FatturaPA_CodNatura")))
			Assert.Equal(22D, CDec(DT.Rows.Find({T.ID, ID22})("Aliquota")))
			DRI.ClearAllRows(T.ID)
			Assert.Equal(0, DRI.ItemList(Nothing, "IDDocRifatTestata = " & T.ID).Rows.Count)
		End Using
	End Sub
#End Region

End Class
