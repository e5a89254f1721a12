Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati

''' <summary>
''' Runs in the "StandIn" collection, so it shares one StandInFixture server and database with the
''' other classes of that collection. Each test therefore builds its own store and data, and counts
''' only rows under IDs it created.
''' </summary>
<Collection("StandIn")>
Public Class InventariTests

	Private ReadOnly Fx As StandInFixture

	Public Sub New(Fx As StandInFixture)
		Me.Fx = Fx
	End Sub

#Region "Helpers"
	''' <summary>
	''' Inserts a draft inventory and returns it with the ID and Numero that AddItem writes back
	''' into the structure. Leaving Numero at -1 lets AddItem assign the number, which is how two
	''' inventories of one store and day come back as 1 and 2. IDUtenteAtt is fixed at 7 so the
	''' tests can check the stored user.
	''' </summary>
	Private Function NuovoInventario(IDPV As Integer, Data As Date, Optional Numero As Integer = -1) As Inventari.Inventario
		Dim I As Inventari.Inventario
		I.SetDefault()
		I.IDPV = IDPV
		I.Data = Data
		I.Numero = Numero
		I.IDUtenteAtt = 7
		Using Inv As New Inventari(Fx.DBParams)
			Inv.AddItem(I)
		End Using
		Return I
	End Function

	''' <summary>
	''' Inserts a list under the inventory. An empty Codice is left for AddItem to fill, and the
	''' lists test expects it to become the new ID as text.
	''' </summary>
	Private Function NuovaLista(IDInventario As Long, Optional Codice As String = "") As InventarioListe.InventarioLista
		Dim L As InventarioListe.InventarioLista
		L.SetDefault()
		L.IDInventario = IDInventario
		L.Codice = Codice
		L.Descrizione = "Scaffale"
		Using Li As New InventarioListe(Fx.DBParams)
			Li.AddItem(L)
		End Using
		Return L
	End Function

	''' <summary>
	''' Only builds the article row without saving it, so each test adds it through the instance it
	''' is checking. ImportoRiga is later expected as Quantita × PrezzoAcq.
	''' </summary>
	Private Shared Function Riga(IDLista As Long, IDArt As Integer, NumRiga As Integer, Quantita As Decimal, PrezzoAcq As Decimal) As InventarioListaArticoli.InventarioListaArticolo
		Dim A As InventarioListaArticoli.InventarioListaArticolo
		A.SetDefault()
		A.IDListaInv = IDLista
		A.IDArt = IDArt
		A.NumRiga = NumRiga
		A.QtaConf = 1
		A.Descrizione = "Riga " & NumRiga
		A.Quantita = Quantita
		A.PrezzoAcq = PrezzoAcq
		Return A
	End Function
#End Region

#Region "Inventari"
	<Fact>
	Public Sub Inventario_AddGetUpdDel_ConNumeroERicerche()
		Dim PV = MasterData.NuovoPuntoVendita(Fx)
		Using Inv As New Inventari(Fx.DBParams)
			' Both inventories share store and date, so their numbers follow one per-store-and-day
			' sequence: 1, then 2.
			Dim I = NuovoInventario(PV, #2024-03-10#), I2 = NuovoInventario(PV, #2024-03-10#)
			Assert.True(I.ID > 0)
			Assert.Equal({1, 2}, {I.Numero, I2.Numero})
			Assert.Equal(2, Inv.GetNumero(I2.ID))
			Assert.Equal(I.ID, Inv.GetItemID(PV, 1, #2024-03-10#))
			' Number 3 was never assigned, so the lookup returns -1 instead of failing.
			Assert.Equal(-1L, Inv.GetItemID(PV, 3, #2024-03-10#))
			Dim G = Inv.GetItem(I.ID)
			Assert.Equal(#2024-03-10#, G.Data)
			' CodTipo comes from SetDefault, and CodPV is read back through the store, not set by
			' the helper.
			Assert.Equal(Inventario_Tipo.Totalinv, G.CodTipo)
			Assert.Equal(CStr(Fx.Exec($"SELECT Codice FROM PuntiVendita WHERE IDPV = {PV}")), G.CodPV)
			' With no lists or rows yet, both the article count and the total value are zero.
			Assert.Equal({0D, 0D}, {CDec(G.NumArt), G.ValoreTotale})
			Assert.Equal(7, G.IDUtenteAtt)
			G.Nota = "Conta annuale"
			Inv.UpdItem(G)
			Assert.Equal("Conta annuale", Inv.GetItem(I.ID).Nota)
			' GetItem reads IDUtenteAtt, so UpdItem keeps the stored user.
			Assert.Equal(7L, CLng(Fx.Exec($"SELECT IDUtenteAtt FROM Inventario WHERE IDInventario = {I.ID}")))
			Inv.DelItem(G)
			' GetItem on a deleted ID still returns a structure, with ID -1 as the not-found
			' marker.
			Assert.Equal(-1L, Inv.GetItem(I.ID).ID)
		End Using
	End Sub

	<Fact>
	Public Sub Inventario_CheckItem()
		Dim PV = MasterData.NuovoPuntoVendita(Fx)
		Dim I = NuovoInventario(PV, #2024-04-01#)
		Using Inv As New Inventari(Fx.DBParams)
			' CheckItem tests type, date, store and then duplicate number, in that order. Each
			' step below clears only the previous error, so the next result becomes visible.
			Dim N As Inventari.Inventario
			N.SetDefault()
			N.CodTipo = 0
			Assert.Equal(Inventari.CheckItemResult.TipoObbligatorio, Inv.CheckItem(N))
			N.SetDefault()
			' After SetDefault the type is filled again, so this call gets past the type check and
			' stops at the date.
			Assert.Equal(Inventari.CheckItemResult.DataObbligatoria, Inv.CheckItem(N))
			N.Data = #2024-04-01#
			Assert.Equal(Inventari.CheckItemResult.PuntoVenditaObbligatorio, Inv.CheckItem(N))
			N.IDPV = PV
			N.Numero = I.Numero
			Assert.Equal(Inventari.CheckItemResult.DocumentoDuplicato, Inv.CheckItem(N))
			Assert.Equal(Inventari.CheckItemResult.OK, Inv.CheckItem(I))
			N.Numero = I.Numero + 1
			Assert.Equal(Inventari.CheckItemResult.OK, Inv.CheckItem(N))
		End Using
	End Sub

	<Fact>
	Public Sub Inventario_AttualizzaECheckDataInventario()
		Dim PV = MasterData.NuovoPuntoVendita(Fx)
		Dim I As Inventari.Inventario
		Using Inv As New Inventari(Fx.DBParams)
			' With no inventory in the store yet, any date is free.
			Assert.Equal(Inventari.CheckDataInvResult.OK, Inv.CheckDataInventario(PV, Inventario_Tipo.Totalinv, #2024-05-20#))
			I = NuovoInventario(PV, #2024-05-10#)
			' A draft total inventory ten days earlier makes this date similar, while twenty days
			' later is accepted. The test pins only these two points, not the width of the window.
			Assert.Equal(Inventari.CheckDataInvResult.InvTotSimile, Inv.CheckDataInventario(PV, Inventario_Tipo.Totalinv, #2024-05-20#))
			Assert.Equal(Inventari.CheckDataInvResult.OK, Inv.CheckDataInventario(PV, Inventario_Tipo.Totalinv, #2024-05-30#))
			' Attualizza makes the inventory active and stamps today as its activation date.
			Inv.Attualizza(I.ID)
			Dim G = Inv.GetItem(I.ID)
			Assert.Equal(Inventario_Stato.Attivo, G.CodStato)
			Assert.Equal(Date.Today, G.DataAtt.Date)
			' Once the inventory is active, an earlier total-inventory date gets InvTotAttDataSup,
			' and the date reported as similar before is now accepted.
			Assert.Equal(Inventari.CheckDataInvResult.InvTotAttDataSup, Inv.CheckDataInventario(PV, Inventario_Tipo.Totalinv, #2024-05-01#))
			Assert.Equal(Inventari.CheckDataInvResult.OK, Inv.CheckDataInventario(PV, Inventario_Tipo.Totalinv, #2024-05-20#))
			Inv.SetExportFlag(I.ID)
		End Using
		' Read after the Using block, straight from the table, so the stored flag is what gets
		' checked.
		Assert.True(CBool(Fx.Exec($"SELECT FLEsportato FROM Inventario WHERE IDInventario = {I.ID}")))
	End Sub
#End Region

#Region "Liste"
	<Fact>
	Public Sub Lista_AddGetUpdDel_ConCodiceDato()
		Dim I = NuovoInventario(MasterData.NuovoPuntoVendita(Fx), #2024-06-01#)
		Using Li As New InventarioListe(Fx.DBParams)
			' L and L2 get codes from their own IDs, while A keeps the given "A".
			Dim L = NuovaLista(I.ID), L2 = NuovaLista(I.ID), A = NuovaLista(I.ID, "A")
			Assert.Equal(L.ID.ToString, L.Codice)
			Assert.NotEqual(L.Codice, L2.Codice)
			' Code lookup ignores letter case: "a" finds the list coded "A".
			Assert.Equal(A.ID, Li.GetItemID(I.ID, "a"))
			Assert.Equal(-1L, Li.GetItemID(I.ID, "B"))
			Dim G = Li.GetItem(A.ID)
			Assert.Equal({"A", "Scaffale"}, {G.Codice, G.Descrizione})
			G.Descrizione = ""
			' CheckItem only validates, so G reaches the table only through the UpdItem below.
			Assert.Equal(InventarioListe.CheckItemResult.DescrizioneObbligatoria, Li.CheckItem(G))
			G.Descrizione = "Banco frigo"
			Assert.Equal(InventarioListe.CheckItemResult.OK, Li.CheckItem(G))
			Li.UpdItem(G)
			Assert.Equal("Banco frigo", Li.GetItem(A.ID).Descrizione)
			Li.DelItem(G)
			Assert.Equal(-1L, Li.GetItem(A.ID).ID)
			Dim T = Li.ItemList(Filter:=$"IDInventario = {I.ID}")
			' The ItemList table is keyed on the list ID, which lets Rows.Find take it. L was not
			' deleted, so its row is still there.
			Dim R = T.Rows.Find(L.ID)
			Assert.Equal(L.TimeStamp, InventarioListe.DataRow2Item(R).TimeStamp)
			L.Nota = "nota"
			' The round trip Item2DataRow then DataRow2Item keeps both TimeStamp and Nota.
			InventarioListe.Item2DataRow(L, R)
			Assert.Equal("nota", InventarioListe.DataRow2Item(R).Nota)
			' ClearAllRows removes every list of the inventory, L and L2 included.
			Li.ClearAllRows(I.ID)
			Assert.Equal(0, Li.Count($"IDInventario = {I.ID}"))
		End Using
	End Sub
#End Region

#Region "Articoli delle liste"
	<Fact>
	Public Sub Articoli_AddItemsConPrezziEValAcq()
		Dim PV = MasterData.NuovoPuntoVendita(Fx)
		Dim A1 = MasterData.NuovoArticolo(Fx), A2 = MasterData.NuovoArticolo(Fx)
		' A1 gets an earlier and a later purchase price, each from a new supplier, plus a cluster
		' sale price. A2 gets none.
		MasterData.NuovoPrezzoAcquisto(Fx, A1, PV, #2024-01-01#, 2D)
		MasterData.NuovoPrezzoAcquisto(Fx, A1, PV, #2024-08-01#, 3D)
		MasterData.NuovoPrezzoVendita(Fx, A1, PV, 4.5D)
		' AddItems needs the store's price cluster, read from the store row MasterData created.
		Dim Cluster = CInt(Fx.Exec($"SELECT IDClusterPrezzi FROM PuntiVendita WHERE IDPV = {PV}"))
		Dim I = NuovoInventario(PV, #2024-07-01#)
		Dim L = NuovaLista(I.ID)
		Using Ar As New InventarioListaArticoli(Fx.DBParams), Inv As New Inventari(Fx.DBParams)
			' The articles are passed as one comma-separated string of IDs.
			Ar.AddItems(PV, Cluster, I.Data, L.ID, $"{A2},{A1}")
			Dim T = Ar.ItemList(Nothing, $"IDListaInv = {L.ID}", "NumRiga")
			Assert.Equal(2, T.Rows.Count)
			' Rows are keyed on list ID plus NumRiga. Row 1 holds A1 although A2 came first in the
			' string, so rows are not numbered in string order.
			Dim R1 = T.Rows.Find({L.ID, 1})
			Assert.Equal(A1, CInt(R1("IDArt")))
			' The inventory date falls between the two purchase prices, so the earlier price 2
			' applies. 4.5 is the cluster sale price and 22 the article's VAT rate.
			Assert.Equal({2D, 4.5D, 22D}, {CDec(R1("PrezzoAcq")), CDec(R1("PrezzoVendIvato")), CDec(R1("AliquotaIVA"))})
			' A2 has no prices, so both come back 0 while the VAT rate is still read from the
			' article.
			Assert.Equal({0D, 0D, 22D}, {CDec(T.Rows(1)("PrezzoAcq")), CDec(T.Rows(1)("PrezzoVendIvato")), CDec(T.Rows(1)("AliquotaIVA"))})
			Assert.Equal("PZ", CStr(R1("SiglaUnitaMisuraConf")))
			' Adding A1 again is not refused: it becomes row 3, after the two existing rows.
			Ar.AddItems(PV, Cluster, I.Data, L.ID, CStr(A1))
			Assert.Equal(3, CInt(Fx.Exec($"SELECT MAX(NumRiga) FROM Inventario_Lista_Articoli WHERE IDListaInv = {L.ID}")))
			' Moving the inventory date past the later price and calling UpdValAcq re-reads the
			' purchase prices, so row 1 changes from 2 to 3.
			Fx.Exec($"UPDATE Inventario SET Data = '20240901' WHERE IDInventario = {I.ID}")
			Inv.UpdValAcq(I.ID)
			Assert.Equal(3D, CDec(Fx.Exec($"SELECT PrezzoAcq FROM Inventario_Lista_Articoli WHERE IDListaInv = {L.ID} AND NumRiga = 1")))
		End Using
	End Sub

	<Fact>
	Public Sub Articoli_AddGetUpdDel_ImportoRigaEClear()
		Dim PV = MasterData.NuovoPuntoVendita(Fx)
		Dim Art = MasterData.NuovoArticolo(Fx)
		Dim I = NuovoInventario(PV, #2024-07-01#)
		Dim L = NuovaLista(I.ID)
		Using Ar As New InventarioListaArticoli(Fx.DBParams), Inv As New Inventari(Fx.DBParams)
			' Row 1 is worth 2.5 × 4 = 10 and row 2 is worth 1 × 1.5 = 1.5.
			Dim A = Riga(L.ID, Art, 1, 2.5D, 4D)
			Ar.AddItem(A)
			Ar.AddItem(Riga(L.ID, Art, 2, 1D, 1.5D))
			' AddItem writes the new ID back into A.
			Assert.True(A.ID > 0)
			Dim G = Ar.GetItem(A.ID)
			Assert.Equal(CStr(Fx.Exec($"SELECT CodArt FROM Articoli WHERE IDArt = {Art}")), G.CodArt)
			' The article code and state come from the article, and the description from the row.
			Assert.Equal({"Attivo", "Riga 1"}, {G.DescStatoArt, G.Descrizione})
			Assert.Equal(Articolo_CodStato.Attivo, G.CodStatoArt)
			Dim T = Ar.ItemList(Filter:=$"IDListaInv = {L.ID}")
			Assert.Equal(10D, CDec(T.Rows.Find({L.ID, 1})("ImportoRiga")))
			Dim V = Inv.GetItem(I.ID)
			' Both rows hold the same article yet NumArt is 2, so it counts rows. ValoreTotale is
			' 10 + 1.5 = 11.5.
			Assert.Equal(2, V.NumArt)
			Assert.Equal(11.5D, V.ValoreTotale)
			G.Quantita = 3
			Ar.UpdItem(G)
			Assert.Equal(3D, Ar.GetItem(A.ID).Quantita)
			Dim R = T.Rows.Find({L.ID, 1})
			' Item2DataRow recomputes ImportoRiga from the new quantity: 3 × 4 = 12.
			InventarioListaArticoli.Item2DataRow(G, R)
			Assert.Equal(12D, CDec(R("ImportoRiga")))
			Assert.Equal(G.TimeStamp, InventarioListaArticoli.DataRow2Item(R).TimeStamp)
			Ar.DelItem(G)
			Assert.Equal(-1L, Ar.GetItem(A.ID).ID)
			Ar.ClearAllRows(L.ID)
			Assert.Equal(0, Ar.Count($"IDListaInv = {L.ID}"))
		End Using
	End Sub

	<Fact>
	Public Sub Figli_CancellatiConIlPadre()
		Dim Art = MasterData.NuovoArticolo(Fx)
		Dim I = NuovoInventario(MasterData.NuovoPuntoVendita(Fx), #2024-07-01#)
		Dim L = NuovaLista(I.ID), L2 = NuovaLista(I.ID)
		Using Ar As New InventarioListaArticoli(Fx.DBParams), Li As New InventarioListe(Fx.DBParams), Inv As New Inventari(Fx.DBParams)
			Ar.AddItem(Riga(L.ID, Art, 1, 1D, 1D))
			Ar.AddItem(Riga(L2.ID, Art, 1, 1D, 1D))
			' Deleting a list removes its article rows. Deleting the inventory then removes L2 and
			' L2's rows as well.
			Li.DelItem(L)
			Assert.Equal(0, Ar.Count($"IDListaInv = {L.ID}"))
			Inv.DelItem(I)
			Assert.Equal(0, Li.Count($"IDInventario = {I.ID}"))
			Assert.Equal(0, Ar.Count($"IDListaInv = {L2.ID}"))
		End Using
	End Sub

	<Fact>
	Public Sub TimeStampScaduto_Errore()
		Dim I = NuovoInventario(MasterData.NuovoPuntoVendita(Fx), #2024-07-01#)
		Dim L = NuovaLista(I.ID)
		Dim A = Riga(L.ID, MasterData.NuovoArticolo(Fx), 1, 1D, 1D)
		Using Ar As New InventarioListaArticoli(Fx.DBParams), Li As New InventarioListe(Fx.DBParams), Inv As New Inventari(Fx.DBParams)
			Ar.AddItem(A)
			' These are structures, so the assignments copy them, and A0, L0 and I0 keep the
			' timestamps from before the updates below.
			Dim A0 = A, L0 = L, I0 = I
			' Each UpdItem renews the stored TimeStamp, which makes the copies stale.
			Ar.UpdItem(A) : Li.UpdItem(L) : Inv.UpdItem(I)
			' Every update or delete with a stale TimeStamp raises SqlException. The last delete
			' also checks the message text.
			Assert.Throws(Of SqlException)(Sub() Ar.UpdItem(A0))
			Assert.Throws(Of SqlException)(Sub() Ar.DelItem(A0))
			Assert.Throws(Of SqlException)(Sub() Li.UpdItem(L0))
			Assert.Throws(Of SqlException)(Sub() Li.DelItem(L0))
			Assert.Throws(Of SqlException)(Sub() Inv.UpdItem(I0))
			Dim Ex = Assert.Throws(Of SqlException)(Sub() Inv.DelItem(I0))
			Assert.Contains("altro utente", Ex.Message)
		End Using
	End Sub
#End Region

End Class
