Imports System.Data.SqlClient
Imports Sydadex.Anag
Imports Sydadex.Base

''' <summary>Stock transfers: headers and lines.</summary>
<Collection("StandIn")>
Public Class DocTrasfMerciTests

	''' <summary>
	''' Fixture shared across the StandIn collection; it creates points of sale and articles and
	''' runs plain SQL.
	''' </summary>
	Private ReadOnly F As StandInFixture

	Public Sub New(Fixture As StandInFixture)
		F = Fixture
	End Sub

	''' <summary>
	''' Saves a transfer between two points of sale. The source is new unless Sorg is given, and the
	''' destination is always new, so it never equals the source. AddItem assigns Numero per source
	''' and suffix.
	''' </summary>
	Private Function NuovaTestata(Db As DocTrasfMerciTestate, Optional Sorg As Integer = -1, Optional Suffisso As String = "") As DocTrasfMerciTestate.DocTrasfMerciTestata
		Dim T As New DocTrasfMerciTestate.DocTrasfMerciTestata
		T.SetDefault()
		T.IDPVSorg = If(Sorg = -1, MasterData.NuovoPuntoVendita(F), Sorg)
		T.IDPVDest = MasterData.NuovoPuntoVendita(F)
		T.Suffisso = Suffisso
		Db.AddItem(T)
		Return T
	End Function

	''' <summary>
	''' Builds an unsaved line with no amounts set. The list computes them from Costo 2.5, QtaMisura
	''' 1.5, Quantita and the 10 % rate.
	''' </summary>
	Private Shared Function NuovaRiga(IDTestata As Long, NumRiga As Integer, IDArt As Integer, IDUM As Integer) As DocTrasfMerciRighe.DocTrasfMerciRiga
		Dim R As New DocTrasfMerciRighe.DocTrasfMerciRiga
		R.SetDefault()
		R.IDDocTrasfMerciTestata = IDTestata : R.NumRiga = NumRiga : R.IDArt = IDArt : R.CodArt = "ART" & IDArt
		R.Descrizione = "Prosciutto" : R.IDUnitaMisura = IDUM : R.Costo = 2.5D : R.QtaMisura = 1.5D : R.Quantita = 4
		R.AliquotaIVA = 10
		Return R
	End Function

	Private Function IDPZ() As Integer
		Using UM As New UnitaMisura(F.DBParams)
			Return UM.GetItemIDBySigla("PZ")
		End Using
	End Function

#Region " Testate "

	<Fact>
	Public Sub Testate_AddCercaUpdFlagTemplateDel()
		Dim Sorg As Integer = MasterData.NuovoPuntoVendita(F), Dest As Integer = MasterData.NuovoPuntoVendita(F)
		Using Db As New DocTrasfMerciTestate(F.DBParams)
			Dim T As New DocTrasfMerciTestate.DocTrasfMerciTestata
			T.SetDefault()
			T.IDPVSorg = Sorg : T.IDPVDest = Dest : T.WSID = Guid.NewGuid.ToString : T.Imponibile = 15 : T.Imposta = 1.5D
			Assert.Equal(Enumerati.DocTrasfMerciTestate_CheckItemResult.OK, Db.CheckItem(T))
			Db.AddItem(T)
			Assert.True(T.ID > 0)
			' Numero is an integer, 1 for the first transfer from a new source.
			Assert.Equal(1, T.Numero)

			' SetDefault keeps the time of Now(): the date column keeps the day only
			Assert.Equal(T.ID, Db.GetItemID(Sorg, 1, "", Now))
			Assert.Equal(T.ID, Db.GetItemID(Sorg, 1, Today))
			' GetItemID matches source, number, suffix and date; with suffix "B" nothing matches
			' and it returns -1. WSID alone also finds the header.
			Assert.Equal(-1L, Db.GetItemID(Sorg, 1, "B", Today))
			Assert.Equal(T.ID, Db.GetItemID(T.WSID))
			Assert.Equal(1, Db.GetNumero(T.ID))
			Assert.Equal(T.TimeStamp, Db.GetItemTimeStamp(T.ID))

			Dim Letta = Db.GetItem(T.ID)
			Assert.Equal(Today, Letta.Data)
			' A new header reads back with state 999 and IDDocVendTestataImport -1. CodPVDest is
			' the destination's Codice from PuntiVendita.
			Assert.Equal(999, CInt(Letta.CodStato))
			Assert.Equal(-1L, Letta.IDDocVendTestataImport)
			Assert.Equal(F.Exec("SELECT Codice FROM PuntiVendita WHERE IDPV = " & Dest).ToString, Letta.CodPVDest)
			Letta.NumColli = 3 : Letta.Nota = "fragile"
			Db.UpdItem(Letta)

			' CheckDocRif claims the header once: True, then False. The list row later reads
			' IsDocRif as True.
			Assert.True(Db.CheckDocRif(T.ID))
			Assert.False(Db.CheckDocRif(T.ID))
			' SetExportFlag takes a single ID or an array; either way FLEsportato reads true.
			Db.SetExportFlag(T.ID)
			Db.SetExportFlag({T.ID})
			Dim Row = Db.ItemList(Nothing, "IDDocTrasfMerciTestata = " & T.ID).Rows(0)
			Assert.True(CBool(Row("FLEsportato")))
			Dim DaRiga = Db.DataRow2Item(Row)
			Assert.Equal(3, DaRiga.NumColli)
			Assert.True(DaRiga.IsDocRif)
			' The list row yields no timestamp, so the stored one is fetched before DelItem.
			Assert.Null(DaRiga.TimeStamp)

			' GetItemTemplate keeps the destination but resets Numero to -1, clears IsDocRif,
			' empties Nota and has no timestamp.
			Dim Modello = Db.GetItemTemplate(T.ID)
			Assert.Equal(-1, Modello.Numero)
			Assert.Equal(Dest, Modello.IDPVDest)
			Assert.False(Modello.IsDocRif)
			Assert.Equal("", Modello.Nota)
			Assert.Null(Modello.TimeStamp)

			DaRiga.TimeStamp = Db.GetItemTimeStamp(T.ID)
			Db.DelItem(DaRiga)
			Assert.Equal(-1L, Db.GetItem(T.ID).ID)
		End Using
	End Sub

	''' <summary>
	''' Numbering runs per source and suffix: a second transfer from the same source gets 2, the
	''' same source with suffix B gets 1, and a new source gets 1.
	''' </summary>
	<Fact>
	Public Sub Testate_NumerazionePerSorgenteESuffisso()
		Using Db As New DocTrasfMerciTestate(F.DBParams)
			Dim A = NuovaTestata(Db)
			Assert.Equal(2, NuovaTestata(Db, A.IDPVSorg).Numero)
			Assert.Equal(1, NuovaTestata(Db, A.IDPVSorg, "B").Numero)
			Assert.Equal(1, NuovaTestata(Db).Numero)
		End Using
	End Sub

	''' <summary>
	''' Besides the stale Vecchia, an item rebuilt from a list row, which has no timestamp, is also
	''' expected to make DelItem raise SqlException.
	''' </summary>
	<Fact>
	Public Sub Testate_TimeStampScadutoSollevaErrore()
		Using Db As New DocTrasfMerciTestate(F.DBParams)
			Dim T = NuovaTestata(Db)
			Dim Vecchia = T
			Db.UpdItem(T)
			Assert.Throws(Of SqlException)(Sub() Db.UpdItem(Vecchia))
			Assert.Throws(Of SqlException)(Sub() Db.DelItem(Vecchia))
			Assert.Throws(Of SqlException)(Sub() Db.DelItem(Db.DataRow2Item(Db.ItemList(Nothing, "IDDocTrasfMerciTestata = " & T.ID).Rows(0))))
		End Using
	End Sub

	''' <summary>
	''' Rules come in order: date (1900-01-01 counts as invalid), source, destination, then source
	''' equal to destination. One external warehouse passes, but both external give NoMagEsterni.
	''' </summary>
	<Fact>
	Public Sub Testate_CheckItemEMagazziniEsterni()
		Dim A As Integer = MasterData.NuovoPuntoVendita(F), B As Integer = MasterData.NuovoPuntoVendita(F)
		Using Db As New DocTrasfMerciTestate(F.DBParams)
			Dim T As New DocTrasfMerciTestate.DocTrasfMerciTestata
			T.SetDefault()
			T.Data = #1900-01-01#
			Assert.Equal(Enumerati.DocTrasfMerciTestate_CheckItemResult.InvalidData, Db.CheckItem(T))
			T.Data = Today
			Assert.Equal(Enumerati.DocTrasfMerciTestate_CheckItemResult.InvalidIDPVSorg, Db.CheckItem(T))
			T.IDPVSorg = A
			Assert.Equal(Enumerati.DocTrasfMerciTestate_CheckItemResult.InvalidIDPVDest, Db.CheckItem(T))
			T.IDPVDest = A
			Assert.Equal(Enumerati.DocTrasfMerciTestate_CheckItemResult.InvalidIDPVs, Db.CheckItem(T))
			T.IDPVDest = B
			F.Exec("UPDATE PuntiVendita SET FLMagEsterno = 1 WHERE IDPV = " & A)
			Assert.Equal(Enumerati.DocTrasfMerciTestate_CheckItemResult.OK, Db.CheckItem(T))
			F.Exec("UPDATE PuntiVendita SET FLMagEsterno = 1 WHERE IDPV = " & B)
			Assert.Equal(Enumerati.DocTrasfMerciTestate_CheckItemResult.NoMagEsterni, Db.CheckItem(T))
		End Using
	End Sub

#End Region

#Region " Righe "

	<Fact>
	Public Sub Righe_AddGetUpdListCopiaDel()
		Dim Art As Integer = MasterData.NuovoArticolo(F)
		Dim PZ As Integer = IDPZ()
		Using Db As New DocTrasfMerciTestate(F.DBParams), R As New DocTrasfMerciRighe(F.DBParams), UM As New UnitaMisura(F.DBParams)
			Dim T = NuovaTestata(Db), T2 = NuovaTestata(Db)
			Dim Riga = NuovaRiga(T.ID, 1, Art, PZ)
			Assert.Equal(DocTrasfMerciRighe.CheckItemResult.OK, R.CheckItem(Riga, True))
			R.AddItem(Riga)
			Assert.NotNull(Riga.TimeStamp)

			' A line saved without a lot reads back IDLotto -1.
			Dim Letta = R.GetItem(T.ID, 1)
			Assert.Equal(-1L, Letta.IDLotto)
			Assert.Equal("Prosciutto", Letta.Descrizione)
			Letta.Quantita = 2
			R.UpdItem(Letta)

			' Imponibile = 2.5 x 1.5 x 2 = 7.5, Imposta 10 % = 0.75
			Dim Lista = R.ItemList(Nothing, "IDDocTrasfMerciTestata = " & T.ID)
			Dim Row = Lista.Rows.Find({T.ID, 1})
			Assert.Equal("PZ", Row("SiglaUnitaMisura").ToString)
			Assert.Equal(7.5D, CDec(Row("Imponibile")))
			Assert.Equal(8.25D, CDec(Row("Totale")))
			Dim DaRiga = DocTrasfMerciRighe.DataRow2Item(Row)
			Assert.Equal(Letta.TimeStamp, DaRiga.TimeStamp)
			Assert.False(DaRiga.FLAbilitaGestLotti)
			DaRiga.Quantita = 4 : DaRiga.AliquotaIVA = 22
			' Item2DataRow recomputes the amounts: 2.5 × 1.5 × 4 = 15, 22 % of that is 3.3, and
			' Totale is 18.3.
			DocTrasfMerciRighe.Item2DataRow(DaRiga, Row, UM.ItemList())
			Assert.Equal(15D, CDec(Row("Imponibile")))
			Assert.Equal(3.3D, CDec(Row("Imposta")))
			Assert.Equal(18.3D, CDec(Row("Totale")))

			' AddItems copies from the table, so T2's line has Quantita 4, which was set only in
			' Row.
			R.AddItems(T2.ID, Lista)
			Assert.Equal(4, R.GetItem(T2.ID, 1).Quantita)
			R.DelItem(Letta)
			Assert.Equal(-1, R.GetItem(T.ID, 1).NumRiga)
			R.ClearAllRows(T2.ID)
			Assert.Equal(0, R.Count("IDDocTrasfMerciTestata = " & T2.ID))
		End Using
	End Sub

	''' <summary>
	''' Lot fields come from the list view through IDLotto. CodTipo 1 reads back as Punti2Decimali,
	''' the expiry is 2024-03-01, and FLAbilitaGestLotti comes from the article.
	''' </summary>
	<Fact>
	Public Sub Righe_LottoDallaVista()
		Dim Art As Integer = MasterData.NuovoArticolo(F)
		F.Exec("UPDATE Articoli SET FLAbilitaGestLotti = 1 WHERE IDArt = " & Art)
		Dim Lotto As Long = F.Insert(String.Format("INSERT INTO ArtStoricoLotti (IDArt, Lotto, CodTipo, DataLotto, DataScadenza) VALUES ({0}, 'L42', 1, '20240101', '20240301')", Art))
		Using Db As New DocTrasfMerciTestate(F.DBParams), R As New DocTrasfMerciRighe(F.DBParams)
			Dim T = NuovaTestata(Db)
			Dim Riga = NuovaRiga(T.ID, 1, Art, IDPZ())
			Riga.IDLotto = Lotto
			R.AddItem(Riga)
			Dim Letta = DocTrasfMerciRighe.DataRow2Item(R.ItemList(Nothing, "IDDocTrasfMerciTestata = " & T.ID).Rows(0))
			Assert.Equal(Lotto, Letta.IDLotto)
			Assert.True(Letta.FLAbilitaGestLotti)
			Assert.Equal("L42", Letta.Lotto)
			Assert.Equal(Enumerati.ArtStoricoLotti_Tipo.Punti2Decimali, Letta.CodTipoLotto)
			Assert.Equal(#2024-03-01#, Letta.DataScadenzaLotto)
		End Using
	End Sub

	''' <summary>
	''' Lines follow the stale-timestamp rule. Deleting the header removes its lines too.
	''' </summary>
	<Fact>
	Public Sub Righe_TimeStampScadutoECancellazioneTestata()
		Using Db As New DocTrasfMerciTestate(F.DBParams), R As New DocTrasfMerciRighe(F.DBParams)
			Dim T = NuovaTestata(Db)
			Dim Riga = NuovaRiga(T.ID, 1, MasterData.NuovoArticolo(F), IDPZ())
			R.AddItem(Riga)
			Dim Vecchia = Riga
			R.UpdItem(Riga)
			Assert.Throws(Of SqlException)(Sub() R.UpdItem(Vecchia))
			Assert.Throws(Of SqlException)(Sub() R.DelItem(Vecchia))
			Db.DelItem(T)
			Assert.Equal(0, R.Count("IDDocTrasfMerciTestata = " & T.ID))
		End Using
	End Sub

	''' <summary>
	''' QtaMisura 0 fails only when the flag is True. Once Quantita is also 0, that error is
	''' reported instead, so quantity is checked first.
	''' </summary>
	<Fact>
	Public Sub Righe_CheckItemQuantita()
		Using R As New DocTrasfMerciRighe(F.DBParams)
			Dim Riga = NuovaRiga(1, 1, 1, 1)
			Riga.QtaMisura = 0
			Assert.Equal(DocTrasfMerciRighe.CheckItemResult.OK, R.CheckItem(Riga))
			Assert.Equal(DocTrasfMerciRighe.CheckItemResult.QtaMisuraValoreErrato, R.CheckItem(Riga, True))
			Riga.Quantita = 0
			Assert.Equal(DocTrasfMerciRighe.CheckItemResult.QuantitaValoreErrato, R.CheckItem(Riga, True))
		End Using
	End Sub

#End Region

End Class
