Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati

''' <summary>
''' Shares the "StandIn" server with the other test classes, so every test makes its own store and
''' till.
''' </summary>
<Collection("StandIn")>
Public Class ScontriniTests

	Private ReadOnly Fx As StandInFixture

	Public Sub New(Fx As StandInFixture)
		Me.Fx = Fx
	End Sub

#Region "Helpers"
	''' <summary>A store with a till of its own: (IDPV, IDRegCassa).</summary>
	Private Function NuovaCassa() As (PV As Integer, RC As Integer)
		' A new store and till per call keeps the transaction numbers and the store filters
		' limited to this test's receipts.
		Dim PV = MasterData.NuovoPuntoVendita(Fx)
		Return (PV, CInt(Fx.Insert($"INSERT INTO RegistratoriCassa (IDPV, Codice) VALUES ({PV}, '{MasterData.NuovoCodice("RC")}')")))
	End Function

	''' <summary>
	''' Fine is set two minutes after Inizio, and NumFiscale is NumTransazione + 100, so transaction
	''' 10 has fiscal number 110. Elaborato starts True so the cancel test can see it cleared.
	''' </summary>
	Private Function NuovoScontrino(C As (PV As Integer, RC As Integer), Inizio As Date, NumTransazione As Integer,
									Optional Totale As Decimal = 10D, Optional CodTipo As Scontrini_Tipo = Scontrini_Tipo.Definitivo) As Scontrini.Scontrino
		Dim S As Scontrini.Scontrino
		S.SetDefault()
		S.CodTipo = CodTipo
		S.IDPV = C.PV
		S.IDRegCassa = C.RC
		S.Inizio = Inizio
		S.Fine = Inizio.AddMinutes(2)
		S.NumTransazione = NumTransazione
		S.NumFiscale = NumTransazione + 100
		S.Totale = Totale
		S.Elaborato = True
		Using Sc As New Scontrini(Fx.DBParams)
			Sc.AddItem(S)
		End Using
		Return S
	End Function

	''' <summary>
	''' Every detail row is worth 1.25 for quantity 1. Only the code and state vary between tests.
	''' </summary>
	Private Function NuovaRiga(IDScontrino As Long, NumRiga As Integer, Codice As String,
							   Optional CodStato As ScontrinoDettaglio_Stato = ScontrinoDettaglio_Stato.Normale) As ScontriniDettaglio.ScontrinoDettaglio
		Dim R As ScontriniDettaglio.ScontrinoDettaglio
		R.SetDefault()
		R.IDScontrino = IDScontrino
		R.NumRiga = NumRiga
		R.CodStato = CodStato
		R.Codice = Codice
		R.Descrizione = "Riga " & NumRiga
		R.Importo = 1.25D
		R.Quantita = 1
		Using D As New ScontriniDettaglio(Fx.DBParams)
			D.AddItem(R)
		End Using
		Return R
	End Function

	Private Function Valore(Sql As String) As Long
		Return CLng(Fx.Exec(Sql))
	End Function
#End Region

#Region "Scontrini"
	<Fact>
	Public Sub Scontrino_AddGetUpdDel_EGetNumTransazione()
		Dim C = NuovaCassa()
		Dim Op = Fx.Insert($"INSERT INTO OperatoriRegCassa (Codice) VALUES ('{MasterData.NuovoCodice("OP")}')")
		Using Sc As New Scontrini(Fx.DBParams)
			Dim CodPV = CStr(Fx.Exec($"SELECT Codice FROM PuntiVendita WHERE IDPV = {C.PV}"))
			Dim CodRC = CStr(Fx.Exec($"SELECT Codice FROM RegistratoriCassa WHERE IDRegCassa = {C.RC}"))
			' With no receipts the next transaction number is 1, looked up either by till ID or by
			' store and till codes.
			Assert.Equal({1, 1}, {Sc.GetNumTransazione(C.RC), Sc.GetNumTransazione(CodPV, CodRC)})
			NuovoScontrino(C, #2024-02-01 09:00:00#, 41)
			Dim S = NuovoScontrino(C, #2024-02-01 10:00:00#, 42, 12.34D)
			' The next number is the last one plus one: 42 gives 43.
			Assert.Equal({43, 43}, {Sc.GetNumTransazione(C.RC), Sc.GetNumTransazione(CodPV, CodRC)})
			Assert.True(S.ID > 0)
			Assert.Equal(S.TimeStamp, Sc.GetItemTimeStamp(S.ID))
			Dim G = Sc.GetItem(S.ID)
			' No operator is set yet, so the joined operator code is "".
			Assert.Equal({CodPV, CodRC, ""}, {G.CodPV, G.CodRegCassa, G.CodOperatoreRegCassa})
			Assert.Equal(12.34D, G.Totale)
			Assert.Equal(#2024-02-01 10:02:00#, G.Fine)
			Assert.Equal(Scontrini_Stato.Valido, G.CodStato)
			G.IDOperatoreRegCassa = CInt(Op)
			G.CodTessera = "FID1"
			Sc.UpdItem(G)
			G = Sc.GetItem(S.ID)
			Assert.Equal("FID1", G.CodTessera)
			Assert.Equal(CStr(Fx.Exec($"SELECT Codice FROM OperatoriRegCassa WHERE IDOperatoreRegCassa = {Op}")), G.CodOperatoreRegCassa)
			NuovaRiga(S.ID, 1, "A")
			' The receipt now has a detail row, and DelItem removes it too, as the count below
			' checks.
			Sc.DelItem(G)
			Assert.Equal(-1L, Sc.GetItem(S.ID).ID)
			Assert.Equal(0L, Valore($"SELECT COUNT(*) FROM ScontrinoDettaglio WHERE IDScontrino = {S.ID}"))
			NuovoScontrino(C, #2024-02-02 10:00:00#, 999999)
			' After transaction 999999 the next number expected is 1.
			Assert.Equal(1, Sc.GetNumTransazione(C.RC))
		End Using
	End Sub

	<Fact>
	Public Sub Scontrino_GetItemID()
		Dim C = NuovaCassa()
		Dim Oggi = Date.Today.AddHours(8)
		Dim S = NuovoScontrino(C, #2024-02-01 22:00:00#, 7)
		Dim S2 = NuovoScontrino(C, New Date(2024, 2, 3, 10, 15, 30, 123), 8)
		Dim S3 = NuovoScontrino(C, Oggi, 9)
		Dim S4 = NuovoScontrino(C, #2024-02-04 11:00:00#, 10)
		Using Sc As New Scontrini(Fx.DBParams)
			' TPTouch_GetItemID matches on the calendar day, so the same number on the next day
			' gives -1.
			Assert.Equal(S.ID, Sc.TPTouch_GetItemID(C.PV, C.RC, 7, #2024-02-01#))
			Assert.Equal(-1L, Sc.TPTouch_GetItemID(C.PV, C.RC, 7, #2024-02-02#))
			' Without a start time, number 9 finds S3, which started today, while number 8 does
			' not find S2, which is from another day.
			Assert.Equal({S3.ID, -1L}, {Sc.GetItemID(C.PV, C.RC, 9), Sc.GetItemID(C.PV, C.RC, 8)})
			' With a start time the match is exact to the millisecond, so dropping the 123 ms
			' below gives -1.
			Assert.Equal(S2.ID, Sc.GetItemID(C.PV, C.RC, 8, New Date(2024, 2, 3, 10, 15, 30, 123)))
			Assert.Equal(-1L, Sc.GetItemID(C.PV, C.RC, 8, #2024-02-03 10:15:30#))
			' This form matches fiscal number 110 and the start time. A transaction number of -1
			' skips the transaction check, while 9 makes the match fail.
			Assert.Equal(S4.ID, Sc.GetItemID(C.PV, C.RC, 110, 10, #2024-02-04 11:00:00#))
			Assert.Equal(S4.ID, Sc.GetItemID(C.PV, C.RC, 110, -1, #2024-02-04 11:00:00#))
			Assert.Equal(-1L, Sc.GetItemID(C.PV, C.RC, 110, 9, #2024-02-04 11:00:00#))
		End Using
	End Sub

	<Fact>
	Public Sub Scontrino_TotaliEArticoli()
		Dim C = NuovaCassa()
		' The far-future year keeps GetDataUltimaChiusuraSerale, which takes no store, from
		' picking a closing receipt of another test as the latest.
		Dim S = NuovoScontrino(C, #2031-03-05 10:00:00#, 1, 10D)
		NuovoScontrino(C, #2031-03-05 11:00:00#, 2, 5.5D)
		NuovoScontrino(C, #2031-03-05 12:00:00#, 3, 100D, Scontrini_Tipo.Chiusura)
		NuovoScontrino(C, #2031-03-06 10:00:00#, 4, 7D)
		NuovaRiga(S.ID, 1, "A") : NuovaRiga(S.ID, 2, "A") : NuovaRiga(S.ID, 3, "B")
		NuovaRiga(S.ID, 4, "C", ScontrinoDettaglio_Stato.Annullato) : NuovaRiga(S.ID, 5, "")
		Using Sc As New Scontrini(Fx.DBParams)
			' Within the day range, only Definitivo and Valido receipts count: 10 + 5.5 = 15.5.
			' The closing receipt and the next day's receipt are left out.
			Assert.Equal(15.5D, Sc.ComputeTotal(#2031-03-05#, #2031-03-05 23:59:59#, Scontrini_Tipo.Definitivo, Scontrini_Stato.Valido))
			Assert.Equal(0D, Sc.ComputeTotal(#2031-03-05#, #2031-03-05 23:59:59#, Scontrini_Tipo.Definitivo, Scontrini_Stato.Annullato))
			' With the store filter alone the sum is 10 + 5.5 + 7 = 22.5, so the closing receipt's
			' 100 is still left out.
			Assert.Equal(22.5D, Sc.ComputeTotal($"IDPV = {C.PV}"))
			' The five rows give 2, which fits the distinct codes A and B with the annulled row
			' and the empty-coded row not counted.
			Assert.Equal(2, Sc.ComputeArtNumber($"IDPV = {C.PV}"))
			Assert.Equal(#2031-03-05 12:00:00#, Sc.GetDataUltimaChiusuraSerale())
		End Using
	End Sub

	<Fact>
	Public Sub Scontrino_FlagEsportazioneEDate()
		Dim C = NuovaCassa()
		Dim S = NuovoScontrino(C, #2032-04-01 10:00:00#, 1)
		Dim S2 = NuovoScontrino(C, #2032-04-02 23:59:59#, 2)
		NuovoScontrino(C, #2032-04-03 10:00:00#, 3)
		Using Sc As New Scontrini(Fx.DBParams)
			' Lists, as yyyyMMdd strings, the days that still have unexported receipts. The
			' 23:59:59 receipt counts for its own day.
			Assert.Equal({"20320401", "20320402", "20320403"}, Sc.DateToExport(C.PV))
			Assert.Equal({#2032-04-01#, #2032-04-02#, #2032-04-03#}, Sc.DateToExportContabilita(C.PV).ToArray)
			Sc.SetExportFlag(S.ID)
			' Flagging by receipt ID and flagging a whole day both remove that day from the list.
			Sc.SetExportFlag(#2032-04-02#)
			Assert.Equal({"20320403"}, Sc.DateToExport(C.PV))
			Sc.SetExportFlagContabilita(#2032-04-01#)
			' The call without a store marks the first day. A store ID that matches no store
			' leaves the second day unmarked here, and only the call with C.PV marks it.
			Sc.SetExportFlagContabilita(C.PV + 1000000, #2032-04-02#)
			Assert.Equal({#2032-04-02#, #2032-04-03#}, Sc.DateToExportContabilita(C.PV).ToArray)
			Sc.SetExportFlagContabilita(C.PV, #2032-04-02#)
			Assert.Equal({#2032-04-03#}, Sc.DateToExportContabilita(C.PV).ToArray)
		End Using
		' Read after the Using block: the accounting flag on S2 comes from the store-specific
		' call.
		Assert.True(CBool(Fx.Exec($"SELECT FLEsportatoC FROM Scontrino WHERE IDScontrino = {S2.ID}")))
	End Sub

	<Fact>
	Public Sub Scontrino_SetStatoAnullato()
		Dim C = NuovaCassa()
		Dim S = NuovoScontrino(C, #2024-02-01 10:00:00#, 1), T = NuovoScontrino(C, #2024-02-01 11:00:00#, 2)
		NuovaRiga(S.ID, 1, "A") : NuovaRiga(S.ID, 2, "B", ScontrinoDettaglio_Stato.Annullato)
		NuovaRiga(T.ID, 1, "A") : NuovaRiga(T.ID, 2, "B", ScontrinoDettaglio_Stato.Annullato)
		Using Sc As New Scontrini(Fx.DBParams)
			' Without the second argument CodTipo stays Definitivo, and with True it becomes
			' AnnullatoTelematico. Both receipts end Annullato with Elaborato cleared.
			Sc.SetStatoAnullato(S.ID)
			Sc.SetStatoAnullato(T.ID, True)
			Dim G = Sc.GetItem(S.ID), H = Sc.GetItem(T.ID)
			Assert.Equal({Scontrini_Tipo.Definitivo, Scontrini_Tipo.AnnullatoTelematico}, {G.CodTipo, H.CodTipo})
			Assert.Equal({Scontrini_Stato.Annullato, Scontrini_Stato.Annullato}, {G.CodStato, H.CodStato})
			Assert.False(G.Elaborato Or H.Elaborato)
		End Using
		' For S, both detail rows end with state code 2. T is left with a single row, in state
		' code 2.
		Assert.Equal(2L, Valore($"SELECT COUNT(*) FROM ScontrinoDettaglio WHERE IDScontrino = {S.ID} AND CodStato = 2"))
		Assert.Equal(1L, Valore($"SELECT COUNT(*) FROM ScontrinoDettaglio WHERE IDScontrino = {T.ID} AND CodStato = 2"))
		Assert.Equal(1L, Valore($"SELECT COUNT(*) FROM ScontrinoDettaglio WHERE IDScontrino = {T.ID}"))
	End Sub
#End Region

#Region "Righe"
	<Fact>
	Public Sub Riga_SchemaAddGetUpdDelEClear()
		Dim S = NuovoScontrino(NuovaCassa(), #2024-02-01 10:00:00#, 1)
		Using D As New ScontriniDettaglio(Fx.DBParams)
			' GetTableSchema returns the columns with no rows.
			Dim T = D.GetTableSchema()
			Assert.Equal(0, T.Rows.Count)
			Assert.True(T.Columns.Contains("FLOffertaFid") AndAlso T.Columns.Contains("InfoDC"))
			Dim R = NuovaRiga(S.ID, 1, "A")
			NuovaRiga(S.ID, 2, "B")
			' Detail rows are read by receipt ID and row number. A missing row comes back with
			' IDScontrino -1.
			Dim G = D.GetItem(S.ID, 1)
			Assert.Equal({"A", "Riga 1"}, {G.Codice, G.Descrizione})
			Assert.Equal(OffertaDettaglio_Tipo.Nessuna, G.CodTipoOfferta)
			Assert.Equal(1.25D, G.Importo)
			Assert.Equal(R.TimeStamp, G.TimeStamp)
			G.Peso = 0.75D
			G.IsOffertaFid = True
			D.UpdItem(G)
			G = D.GetItem(S.ID, 1)
			Assert.Equal(0.75D, G.Peso)
			Assert.True(G.IsOffertaFid)
			D.DelItem(G)
			Assert.Equal(-1L, D.GetItem(S.ID, 1).IDScontrino)
			D.ClearAllRows(S.ID)
			Assert.Equal(0, D.Count($"IDScontrino = {S.ID}"))
		End Using
	End Sub
#End Region

#Region "Cassetto"
	''' <summary>
	''' Uses fixed amounts, so the tests vary only the drawer and the start time.
	''' </summary>
	Private Shared Function Transazione(IDEDrawer As Integer, Inizio As Date) As EDrawerTransactions.EDrawerTransaction
		Return New EDrawerTransactions.EDrawerTransaction With {.Codice = 1, .IDEDrawer = IDEDrawer, .Inizio = Inizio,
			.Fine = Inizio.AddMinutes(1), .ValRichiesti = 20D, .ValInseriti = 50D, .ValErogati = 30D}
	End Function

	<Fact>
	Public Sub Cassetto_AddUpdDelEClearDelGiorno()
		' NuovoCodice with an empty prefix yields a six-digit counter, so the drawer ID is new on
		' every call and well above the drawer 1 used elsewhere.
		Dim Cassetto = 500000 + CInt(MasterData.NuovoCodice(""))
		Using E As New EDrawerTransactions(Fx.DBParams), Det As New EDrawerTransactionDetails(Fx.DBParams)
			Dim T = Transazione(Cassetto, #2024-02-01 09:00:00#)
			E.AddItem(T)
			Assert.True(T.ID > 0)
			T.ValNonErogati = 0.5D
			E.UpdItem(T)
			Assert.Equal(0.5D, CDec(E.ItemList(Filter:=$"IDEDrawerTrans = {T.ID}").Rows(0)("ValNonErogati")))
			E.DelItem(T)
			Assert.Equal(0, E.Count($"IDEDrawerTrans = {T.ID}"))
			Dim T1 = Transazione(Cassetto, #2024-02-01 23:59:59#), T2 = Transazione(Cassetto, #2024-02-02 00:00:00#)
			E.AddItem(T1) : E.AddItem(T2)
			Det.AddItem(New EDrawerTransactionDetails.EDrawerTransactionDetail With {.IDEDrawerTrans = T1.ID, .Qta00001 = 1})
			' Clear removes the drawer's transactions of the given calendar day, whatever the
			' hour, together with their details. T1 at 23:59:59 goes, and T2 at midnight of the
			' next day stays.
			E.Clear(Cassetto, #2024-02-01 15:00:00#)
			Assert.Equal({0, 0, 1}, {E.Count($"IDEDrawerTrans = {T1.ID}"), Det.Count($"IDEDrawerTrans = {T1.ID}"), E.Count($"IDEDrawerTrans = {T2.ID}")})
		End Using
	End Sub

	<Fact>
	Public Sub CassettoDettagli_AddValTotaleEClear()
		Using E As New EDrawerTransactions(Fx.DBParams), Det As New EDrawerTransactionDetails(Fx.DBParams)
			Dim T = Transazione(1, #2024-02-01 09:00:00#)
			E.AddItem(T)
			' 521.03 = 3 × 0.01 + 2 × 0.50 + 1 × 20 + 1 × 500, each count times the amount its
			' column name shows in hundredths.
			Dim D = New EDrawerTransactionDetails.EDrawerTransactionDetail With {.IDEDrawerTrans = T.ID, .Qta00001 = 3, .Qta00050 = 2, .Qta02000 = 1, .Qta50000 = 1}
			Det.AddItem(D)
			Assert.NotNull(D.TimeStamp)
			Dim R = Det.ItemList(Filter:=$"IDEDrawerTrans = {T.ID}").Rows(0)
			Assert.Equal(521.03D, CDec(R("ValTotale")))
			Det.Clear(T.ID)
			Assert.Equal(0, Det.Count($"IDEDrawerTrans = {T.ID}"))
		End Using
	End Sub
#End Region

	<Fact>
	Public Sub TimeStampScaduto_Errore()
		Dim S = NuovoScontrino(NuovaCassa(), #2024-02-01 10:00:00#, 1)
		Dim R = NuovaRiga(S.ID, 1, "A")
		Dim T = Transazione(1, #2024-02-01 09:00:00#)
		Using Sc As New Scontrini(Fx.DBParams), D As New ScontriniDettaglio(Fx.DBParams), E As New EDrawerTransactions(Fx.DBParams)
			E.AddItem(T)
			' T0 holds only the ID and the pre-update TimeStamp, and that is enough for both its
			' calls to be refused.
			Dim S0 = S, R0 = R, T0 = New EDrawerTransactions.EDrawerTransaction With {.ID = T.ID, .TimeStamp = T.TimeStamp}
			' Each update renews the stored TimeStamp, so S0, R0 and T0 become stale.
			Sc.UpdItem(S) : D.UpdItem(R) : E.UpdItem(T)
			Assert.Throws(Of SqlException)(Sub() Sc.UpdItem(S0))
			Assert.Throws(Of SqlException)(Sub() Sc.DelItem(S0))
			Assert.Throws(Of SqlException)(Sub() D.UpdItem(R0))
			Assert.Throws(Of SqlException)(Sub() D.DelItem(R0))
			Assert.Throws(Of SqlException)(Sub() E.UpdItem(T0))
			Assert.Contains("altro utente", Assert.Throws(Of SqlException)(Sub() E.DelItem(T0)).Message)
		End Using
	End Sub

End Class
