Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati

<Collection("StandIn")>
Public Class FatturaPATests

	''' <summary>
	''' Fixture shared with the other tests of the collection; the database classes below are opened
	''' with its DBParams.
	''' </summary>
	Private ReadOnly Fx As StandInFixture

	Public Sub New(Fx As StandInFixture)
		Me.Fx = Fx
	End Sub

	''' <summary>
	''' Saves a purchase invoice whose number is "FT-" plus eight random characters, so lookups by
	''' number and date match only this one. Totals are 150 + 27 = 177, and each call adds a new
	''' supplier.
	''' </summary>
	Private Function NuovaFattura(Db As FatturePA) As FatturePA.FatturaPA
		Dim F As New FatturePA.FatturaPA
		F.SetDefault()
		F.Numero = "FT-" & Guid.NewGuid.ToString("N").Substring(0, 8)
		F.Data = #2024-04-30#
		F.ImponibileTotale = 150D
		F.ImpostaTotale = 27D
		F.ImportoTotale = 177D
		F.Cedente_Denominazione = "Fornitore Spa"
		F.IDFornitore = MasterData.NuovoFornitore(Fx)
		Db.AddItem(F)
		Return F
	End Function

#Region "Testate"
	<Fact>
	Public Sub Testata_AddTrovaLeggiAggiorna()
		Using Db As New FatturePA(Fx.DBParams)
			Dim F = NuovaFattura(Db)
			Assert.True(F.ID > 0)
			Assert.Equal(F.ID, Db.GetItemID(FatturePA_Tipo.FatturaPA, F.Numero, F.Data))
			' The lookup matches on type, number and date, so the next day gives -1.
			Assert.Equal(-1L, Db.GetItemID(FatturePA_Tipo.FatturaPA, F.Numero, #2024-05-01#))

			Dim L = Db.GetItem(F.ID)
			Assert.Equal({F.Numero, "EUR", "Fornitore Spa"}, {L.Numero, L.Divisa, L.Cedente_Denominazione})
			Assert.Equal(#2024-04-30#, L.Data)
			Assert.Equal(177D, L.ImportoTotale)
			Assert.Equal(999S, CShort(L.CodStato))
			Assert.Equal(CShort(FatturaPA_Pagamento.NonPagata), L.Pagato)
			' A missing ID returns an item with ID -1.
			Assert.Equal(-1L, Db.GetItem(-5).ID)

			' The structure copy keeps the TimeStamp read above, so after L is saved it is
			' outdated and its update fails.
			Dim Vecchia = L
			L.Causale = "Merce aprile"
			Db.UpdItem(L)
			Assert.Equal("Merce aprile", Db.GetItem(F.ID).Causale)
			Assert.Throws(Of SqlException)(Sub() Db.UpdItem(Vecchia))

			Dim IDPV = MasterData.NuovoPuntoVendita(Fx)
			' Sets store, supplier, payment scheme 3, state 1 and a note in one call; the
			' apostrophe in the note is read back intact.
			Db.UpdInfoGestionale(F.ID, IDPV, F.IDFornitore, 3, CType(1, FatturePA_Stato), "Controllata l'ordine")
			L = Db.GetItem(F.ID)
			Assert.Equal({IDPV, 3, 1}, {L.IDPV, L.IDSchemaPagForn, CInt(L.CodStato)})
			Assert.Equal("Controllata l'ordine", L.Nota)
		End Using
	End Sub

	<Fact>
	Public Sub PagamentiERighe_AddERiepilogoIVA()
		Dim IDFattura As Long
		Using Db As New FatturePA(Fx.DBParams)
			IDFattura = NuovaFattura(Db).ID
		End Using
		Using Pag As New FatturaPA_InfoPagamento(Fx.DBParams)
			Dim P As New FatturaPA_InfoPagamento.InfoPagamento
			P.SetDefault()
			P.IDFatturaPA = IDFattura
			P.DataScadenza = #2024-05-31#
			P.Importo = 177D
			P.IBAN = "IT60X0542811101000000123456"
			Pag.AddItem(P)
			Assert.True(P.ID > 0)
			Assert.NotNull(P.TimeStamp)
			' Count takes a filter expression, and exactly one payment matches it.
			Assert.Equal(1, Pag.Count("IDFatturaPA = " & IDFattura & " AND Importo = 177"))
		End Using
		Using Righe As New FatturaPA_Righe(Fx.DBParams)
			' Line number, price and rate, each with quantity 1. The 0.15 line joins the 22%
			' group.
			For Each R In {(1, 100D, 22D), (2, 50D, 10D), (3, 0.15D, 22D)}
				Dim Riga As New FatturaPA_Righe.FatturaPARiga
				Riga.SetDefault()
				Riga.IDFatturaPA = IDFattura
				Riga.NumRiga = R.Item1
				Riga.Descrizione = "Riga " & R.Item1
				Riga.Quantita = 1D
				Riga.UnitaMisura = "PZ"
				Riga.PrezzoUnitario = R.Item2
				Riga.PrezzoTotale = R.Item2
				Riga.AliquotaIVA = R.Item3
				Righe.AddItem(Riga)
				Assert.NotNull(Riga.TimeStamp)
			Next
			Dim DT = Righe.GetRiepilogoIVA(IDFattura)
			Assert.Equal(2, DT.Rows.Count)
			' For the 22% group, 100 + 0.15 = 100.15 taxable and 100.15 × 0.22 = 22.033, kept as
			' 22.03. Rows are compared by position, with the 22% group first.
			Assert.Equal({22D, 100.15D, 22.03D}, {CDec(DT.Rows(0)("AliquotaIVA")), CDec(DT.Rows(0)("Imponibile")), CDec(DT.Rows(0)("Imposta"))})
			Assert.Equal({10D, 50D, 5D}, {CDec(DT.Rows(1)("AliquotaIVA")), CDec(DT.Rows(1)("Imponibile")), CDec(DT.Rows(1)("Imposta"))})
		End Using
	End Sub
#End Region

#Region "QR code"
	''' <summary>
	''' Builds the QR payload JSON: client data with fiscal code, VAT number, name, tax address and
	''' a second nation code, plus an SDI block with PEC and recipient code when ConSDI is True.
	''' </summary>
	Private Shared Function QR(PIVA As String, Denom As String, Optional ConSDI As Boolean = True) As String
		Return "{""anag"":{""cf"":""rssmra80a01h501u"",""piva"":""" & PIVA & """,""denom"":""" & Denom & """," &
			"""domFisc"":{""prov"":""mi"",""cap"":""20100"",""com"":""Milano"",""ind"":""Via Roma 1"",""naz"":""IT""},""naz"":""SM""}" &
			If(ConSDI, ",""SDI"":{""pec"":""rossi@pec.it"",""cod"":""abc1234""}", "") & "}"
	End Function

	<Fact>
	Public Sub QRCode_CreaPoiAggiornaIlCliente()
		' Uses the last ten digits of the clock ticks, zero-padded, so each run uses a different
		' VAT number.
		Dim PIVA = (Date.Now.Ticks Mod 10000000000L).ToString("0000000000")
		Dim QRC As New FatturaPA_QRCode(Fx.DBParams)
		' For a VAT number not yet known, GetInfo creates the customer and returns its ID.
		Dim ID = QRC.GetInfo(QR(PIVA, " Rossi srl "))
		Assert.True(ID > 0)
		Using CF As New Sydadex.Anag.ClientiFatt(Fx.DBParams), Naz As New Sydadex.Anag.Nazioni(Fx.DBParams, Lingua.Italiano, True)
			Dim C = CF.GetItem(ID)
			' Stored values are trimmed and upper-cased, so the padded lower-case name comes back
			' without spaces in capitals.
			Assert.Equal({"ROSSI SRL", "RSSMRA80A01H501U", "MI", "MILANO", "ABC1234"}, {C.RagioneSociale, C.CodiceFiscale, C.Provincia, C.Citta, C.FatturaPA_Codice})
			' The nation inside the tax address goes to IDNazione, and the outer one goes to
			' FatturaPA_IDNazione.
			Assert.Equal({Naz.GetItemID("IT"), Naz.GetItemID("SM")}, {C.IDNazione, C.FatturaPA_IDNazione})

			' The same VAT number again returns the same ID and overwrites the name.
			Assert.Equal(ID, QRC.GetInfo(QR(PIVA, "Rossi Spa")))
			Assert.Equal("ROSSI SPA", CF.GetItem(ID).RagioneSociale)

			Dim Nuova = PIVA & "9"
			' An eleven-digit VAT number without the SDI block makes GetInfo throw, and no
			' customer is stored under it.
			Assert.ThrowsAny(Of Exception)(Function() QRC.GetInfo(QR(Nuova, "Bianchi", False)))
			Assert.Equal(-1, CF.GetItemID(Nuova, "RSSMRA80A01H501U"))
		End Using
	End Sub
#End Region

End Class
