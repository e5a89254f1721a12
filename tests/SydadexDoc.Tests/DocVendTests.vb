Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati

''' <summary>
''' Runs in the xUnit collection named "StandIn", so every test here is handed the same injected
''' StandInFixture and does not run in parallel with other classes of that collection.
''' </summary>
<Collection("StandIn")>
Public Class DocVendTests

	''' <summary>
	''' Shared database fixture: each table class below is opened with its DBParams, and Exec runs
	''' raw SQL for setup and for reading columns directly.
	''' </summary>
	Private ReadOnly Fx As StandInFixture

	Public Sub New(Fx As StandInFixture)
		Me.Fx = Fx
	End Sub

#Region "Helpers"
	''' <summary>
	''' Builds a sales header in memory only, with nothing written. The payment scheme is set to 1
	''' because CheckItem reports IDSchemaPagClienteFattNonImpostato when it is -1 (see
	''' Testata_CheckItem).
	''' </summary>
	Private Function Testata(IDPV As Integer, IDCliente As Integer, Optional CodTipo As DocVendTestata_Tipo = DocVendTestata_Tipo.DDT) As DocVendTestate.DocVendTestata
		Dim T As DocVendTestate.DocVendTestata
		T.SetDefault()
		T.IDPV = IDPV
		T.IDClienteFatt = IDCliente
		T.IDSchemaPagClienteFatt = 1
		T.CodTipo = CodTipo
		T.Cliente_Nominativo = "Rossi Srl"
		Return T
	End Function

	''' <summary>
	''' Creates a new store and customer on every call, so the saved header is the first of its type
	''' in that store. AddItem fills ID, Numero and TimeStamp into T itself, which is why T is
	''' returned after the insert instead of being read again.
	''' </summary>
	Private Function NuovaTestata(Optional CodTipo As DocVendTestata_Tipo = DocVendTestata_Tipo.DDT) As DocVendTestate.DocVendTestata
		Dim T = Testata(MasterData.NuovoPuntoVendita(Fx), MasterData.NuovoCliente(Fx), CodTipo)
		Using DVT As New DocVendTestate(Fx.DBParams)
			DVT.AddItem(T)
		End Using
		Return T
	End Function

	''' <summary>
	''' Builds one article line in memory with quantity 1 and a gross price equal to taxable plus
	''' tax; for example, Riga(ID, 1, 100, 22) gives Prezzo and PrezzoNetto 122. The tax is not
	''' derived from the rate, so callers pass matching pairs, and the rate defaults to code "22" at
	''' 22%.
	''' </summary>
	Private Shared Function Riga(IDTestata As Long, NumRiga As Integer, Imponibile As Decimal, Imposta As Decimal,
								 Optional CodIVA As String = "22", Optional Aliquota As Decimal = 22D) As DocVendRighe.DocVendRiga
		Dim R As DocVendRighe.DocVendRiga
		R.SetDefault()
		R.IDDocVendTestata = IDTestata
		R.NumRiga = NumRiga
		R.CodTipo = DocVendRiga_Tipo.Articolo
		R.Descrizione = "Riga " & NumRiga
		R.CodAliquotaIVA = CodIVA
		R.AliquotaIVA = Aliquota
		R.Quantita = 1
		R.Prezzo = Imponibile + Imposta
		R.PrezzoNetto = R.Prezzo
		R.Imponibile = Imponibile
		R.Imposta = Imposta
		Return R
	End Function

	''' <summary>
	''' Saves the given lines through a single DocVendRighe instance, in argument order.
	''' </summary>
	Private Sub AggiungiRighe(ParamArray Righe() As DocVendRighe.DocVendRiga)
		Using DVR As New DocVendRighe(Fx.DBParams)
			For Each R In Righe
				DVR.AddItem(R)
			Next
		End Using
	End Sub

	''' <summary>
	''' The tests use this for single-column SELECTs and convert the returned object themselves.
	''' </summary>
	Private Function Valore(Sql As String) As Object
		Return Fx.Exec(Sql)
	End Function
#End Region

#Region "Testate"
	<Fact>
	Public Sub Testata_AddGetUpdDel_ConNumeroERicerche()
		Dim IDPV = MasterData.NuovoPuntoVendita(Fx)
		Dim IDCliente = MasterData.NuovoCliente(Fx)
		Using DVT As New DocVendTestate(Fx.DBParams)
			Dim T = Testata(IDPV, IDCliente)
			T.Suffisso = "A"
			' A fresh GUID in "N" form, so the WSID lookup further down can only match this
			' header.
			T.WSID = Guid.NewGuid.ToString("N")
			T.CodStato = DocVendTestata_Stato.Ordine
			DVT.AddItem(T)
			Dim T2 = Testata(IDPV, IDCliente)
			DVT.AddItem(T2)
			Dim F = Testata(IDPV, IDCliente, DocVendTestata_Tipo.FatturaImmediata)
			DVT.AddItem(F)
			Assert.True(T.ID > 0)
			' Numbering runs per store and document type: the two DDTs take 1 and 2, while the
			' immediate invoice in the same store starts again at 1.
			Assert.Equal({1L, 2L, 1L}, {T.Numero, T2.Numero, F.Numero})
			Assert.Equal(T.Numero, CLng(DVT.GetNumero(T.ID)))
			' TimeStamp is compared as a byte array; it is the value UpdItem and DelItem check
			' (see Testata_TimeStampVecchio).
			Assert.Equal(CType(T.TimeStamp, Byte()), CType(DVT.GetItemTimeStamp(T.ID), Byte()))

			Dim Letta = DVT.GetItem(T.ID)
			Assert.Equal("Ordine", Letta.DescrStato)
			Assert.Equal("DDT", Letta.DescrTipo)
			Assert.Equal("Rossi Srl", Letta.Cliente_Nominativo)
			Assert.Equal(DocVendTestata_Stato.Ordine, DVT.GetItemStato(T.ID))
			Assert.Equal(-1L, DVT.GetIDDocImport(T.ID))

			' The template keeps the header's data, such as the store, but resets ID and Numero to
			' -1.
			Dim Copia = DVT.GetItemTemplate(T.ID)
			Assert.Equal({-1L, -1L}, {Copia.ID, Copia.Numero})
			Assert.Equal(IDPV, Copia.IDPV)

			' Lookup by store, type, number, optional suffix and date; an unused number gives -1.
			Assert.Equal(T.ID, DVT.GetItemID(IDPV, DocVendTestata_Tipo.DDT, 1, "A", Now.Date))
			Assert.Equal(T.ID, DVT.GetItemID(IDPV, DocVendTestata_Tipo.DDT, 1, Now.Date))
			Assert.Equal(-1L, DVT.GetItemID(IDPV, DocVendTestata_Tipo.DDT, 9, Now.Date))
			' The VAT-number overload is fed the store's own VAT number and fiscal code, read
			' straight from PuntiVendita.
			Dim PIVA = Valore("SELECT PartitaIVA FROM PuntiVendita WHERE IDPV = " & IDPV).ToString
			Dim CF = Valore("SELECT CodiceFiscale FROM PuntiVendita WHERE IDPV = " & IDPV).ToString
			' Number 1 with an empty suffix finds the immediate invoice F. An unknown number
			' returns 0 here, unlike the -1 of the other overloads.
			Assert.Equal(F.ID, DVT.GetItemID(PIVA, CF, 1, "", Now.Date))
			Assert.Equal(0L, DVT.GetItemID(PIVA, CF, 7, "", Now.Date))
			Dim Diff As New DocRifatTestate.DocRifatTestata
			Diff.SetDefault()
			Diff.IDPV = IDPV
			Diff.IDClienteFatt = IDCliente
			Diff.CodTipo = DocRifatTestate.Tipo.FatturaDiff
			Diff.Suffisso = "D"
			Diff.Data = Now.Date
			Using DRT As New DocRifatTestate(Fx.DBParams)
				DRT.AddItem(Diff)
			End Using
			' A deferred invoice saved in DocRifatTestata with suffix "D" comes back through the
			' same overload as its ID negated, so the sign tells the two tables apart.
			Assert.Equal(-Diff.ID, DVT.GetItemID(PIVA, CF, 1, "D", Now.Date))
			' The three GetItemID overloads leave the base GetItemID(WSID) in reach.
			Assert.Equal(T.ID, DVT.GetItemID(T.WSID))
			' An unknown WSID gives -1.
			Assert.Equal(-1L, DVT.GetItemID("nessuno"))

			Letta.Nota = "Consegna al mattino"
			' UpdItem writes the new TimeStamp back into Letta, since the DelItem that follows
			' with the same variable has to succeed.
			DVT.UpdItem(Letta)
			Assert.Equal("Consegna al mattino", DVT.GetItem(T.ID).Nota)
			DVT.DelItem(Letta)
			' After a delete, GetItem returns an empty item with ID -1 instead of throwing.
			Assert.Equal(-1L, DVT.GetItem(T.ID).ID)
		End Using
	End Sub

	<Fact>
	Public Sub Testata_TimeStampVecchio_UpdEDelFalliscono()
		Dim T = NuovaTestata()
		Using DVT As New DocVendTestate(Fx.DBParams)
			' Read before the update, so Vecchia keeps the old TimeStamp.
			Dim Vecchia = DVT.GetItem(T.ID)
			DVT.UpdItem(T)
			' Once T has been updated, both update and delete with the outdated TimeStamp fail
			' with SqlException.
			Assert.Throws(Of SqlException)(Sub() DVT.UpdItem(Vecchia))
			Assert.Throws(Of SqlException)(Sub() DVT.DelItem(Vecchia))
			' This delete succeeds because UpdItem wrote the new TimeStamp back into T.
			DVT.DelItem(T)
		End Using
	End Sub

	<Fact>
	Public Sub Testata_CheckItem()
		Dim T = NuovaTestata()
		Using DVT As New DocVendTestate(Fx.DBParams)
			' CheckItem on an already saved header reports DocDuplicato.
			Assert.Equal(DocVendTestata_CheckItemResult.DocDuplicato, DVT.CheckItem(T, True, False))
			Dim Nuova = Testata(T.IDPV, T.IDClienteFatt)
			' A fresh header has no number yet, which gives NumDocNonImpostato. With Numero 2,
			' unused in this new store, it passes.
			Assert.Equal(DocVendTestata_CheckItemResult.NumDocNonImpostato, DVT.CheckItem(Nuova, True, False))
			Nuova.Numero = 2
			Assert.Equal(DocVendTestata_CheckItemResult.Nessuno, DVT.CheckItem(Nuova, True, False))
			' Setting the third argument makes a missing destination customer an error, though the
			' same header passed with it False.
			Assert.Equal(DocVendTestata_CheckItemResult.CliDestNonImpostato, DVT.CheckItem(Nuova, True, True))
			Nuova.IDSchemaPagClienteFatt = -1
			Assert.Equal(DocVendTestata_CheckItemResult.IDSchemaPagClienteFattNonImpostato, DVT.CheckItem(Nuova, False, False))
			Nuova.CodTipo = DocVendTestata_Tipo.NonValido
			' The payment scheme is still -1 here, yet CodTipoNonValido is returned, so the type
			' check takes precedence over the payment-scheme check.
			Assert.Equal(DocVendTestata_CheckItemResult.CodTipoNonValido, DVT.CheckItem(Nuova, False, False))
			' Credit notes are numbered per type, as delivery notes are
			Assert.Equal(DocVendTestata_CheckItemResult.DocDuplicato, DVT.CheckItem(NuovaTestata(DocVendTestata_Tipo.NoteCredito), True, False))
		End Using
	End Sub

	<Fact>
	Public Sub Testata_CheckInfoTrasmFatturaPA()
		' The header is not saved; CheckInfoTrasmFatturaPA is called on the in-memory value, whose
		' client data below form a set that passes.
		Dim T = Testata(1, 1, DocVendTestata_Tipo.FatturaImmediata)
		T.Cliente_FatturaPA_IDNazione = 1
		T.Cliente_FatturaPA_SiglaNazione = "IT"
		T.Cliente_FatturaPA_Codice = "UFABCDE"
		T.Cliente_PartitaIVA = "01234567897"
		T.Cliente_CodiceFiscale = "01234567897"
		T.Cliente_Indirizzo = "Via Roma 1"
		T.Cliente_CAP = "20100"
		T.Cliente_Citta = "Milano"
		T.Cliente_Provincia = "MI"
		T.Cliente_IDNazione = 1
		Using DVT As New DocVendTestate(Fx.DBParams)
			Assert.Equal(DocVendTestata_CheckInfoFatturaPAResult.Nessuno, DVT.CheckInfoTrasmFatturaPA(T))
			' Headers are structures, so each X = T starts again from a copy of the valid header
			' and only one field differs per check.
			Dim X = T
			X.Cliente_PartitaIVA = "01234567890"
			Assert.Equal(DocVendTestata_CheckInfoFatturaPAResult.PIVANonValido, DVT.CheckInfoTrasmFatturaPA(X))
			X = T
			X.Cliente_CodiceFiscale = "RSSMRA80A01F205Z"
			Assert.Equal(DocVendTestata_CheckInfoFatturaPAResult.CFNonValido, DVT.CheckInfoTrasmFatturaPA(X))
			X = T
			X.Cliente_FatturaPA_Codice = ""
			Assert.Equal(DocVendTestata_CheckInfoFatturaPAResult.CodDestinatarioNonImpostato, DVT.CheckInfoTrasmFatturaPA(X))
			' An empty recipient code is still reported when the client type is ConSoloPECFatture.
			X.Cliente_FatturaPA_CodTipo = ClienteFatt_FatturaPA_Tipo.ConSoloPECFatture
			Assert.Equal(DocVendTestata_CheckInfoFatturaPAResult.CodDestinatarioNonImpostato, DVT.CheckInfoTrasmFatturaPA(X))
			X = T
			X.Cliente_FatturaPA_Codice = "ABC"
			' A three-character code is rejected as CodDestinatarioNonValido, while the
			' seven-character one above passes.
			Assert.Equal(DocVendTestata_CheckInfoFatturaPAResult.CodDestinatarioNonValido, DVT.CheckInfoTrasmFatturaPA(X))
			X = T
			X.Cliente_Provincia = ""
			' An empty province alone is enough for IndirizzoIncompleto.
			Assert.Equal(DocVendTestata_CheckInfoFatturaPAResult.IndirizzoIncompleto, DVT.CheckInfoTrasmFatturaPA(X))
		End Using
	End Sub

	<Fact>
	Public Sub Testata_ItemListCastellettoIVAEDocRif()
		Dim T = Testata(MasterData.NuovoPuntoVendita(Fx), MasterData.NuovoCliente(Fx))
		' Taxable 160 and tax 34 make the Totale of 194 asserted below. The three lines add up to
		' the same 194 (122 + 61 + 11).
		T.Imponibile = 160D
		T.Imposta = 34D
		T.IDClienteFattDest = 77
		Dim Rif = NuovaTestata()
		Using DVT As New DocVendTestate(Fx.DBParams)
			DVT.AddItem(T)
			Dim R3 = Riga(T.ID, 3, 10D, 1D, "10", 10D)
			R3.IDDocVendTestataRif = Rif.ID
			AggiungiRighe(Riga(T.ID, 1, 100D, 22D), Riga(T.ID, 2, 50D, 11D), R3)

			Dim DT = DVT.ItemList(Nothing, "IDDocVendTestata = " & T.ID)
			Assert.Equal(1, DT.Rows.Count)
			' Totale is 160 + 34. The header keeps its default state, listed as "Preordine".
			Assert.Equal(194D, CDec(DT.Rows(0)("Totale")))
			Assert.Equal("Preordine", DT.Rows(0)("DescrStato").ToString)
			' DataRow2Item takes IDClienteFattDest from its own column.
			Assert.Equal(77, DVT.DataRow2Item(DT.Rows(0)).IDClienteFattDest)
			Assert.Equal({Rif.ID}, DVT.GetItem(T.ID).IDsDocRif.ToArray)

			Dim Cast = DVT.GetCastellettoIVA(T.ID)
			Assert.Equal(2, Cast.Rows.Count)
			Dim Iva22 = Cast.Select("CodAliquotaIVA = '22'")(0)
			Assert.Equal({150D, 33D}, {CDec(Iva22("Imponibile")), CDec(Iva22("Imposta"))})

			' Deferred invoice 1 stands in the view as -1, the reference of lines 1 and 2 that refer to nothing.
			Fx.Exec("SET IDENTITY_INSERT DocRifatTestata ON; DELETE FROM DocRifatTestata WHERE IDDocRifatTestata = 1; " &
				"INSERT INTO DocRifatTestata (IDDocRifatTestata, IDPV, CodTipo, Data) VALUES (1, " & T.IDPV & ", 2, GETDATE()); SET IDENTITY_INSERT DocRifatTestata OFF")
			' Single() requires Rif to be the only header returned once deferred invoice 1 exists.
			Dim DocRif = DVT.ItemListDocRif(T.ID)
			Assert.Equal(Rif.ID, CLng(DocRif.Rows.Cast(Of DataRow).Single()("IDDocVendTestata")))
		End Using
	End Sub

	<Fact>
	Public Sub Testata_RiferimentiEFlag()
		' A PreConto header in state Ordine, which CheckDocRif below moves to OrdineEvaso.
		Dim T = Testata(MasterData.NuovoPuntoVendita(Fx), MasterData.NuovoCliente(Fx), DocVendTestata_Tipo.PreConto)
		T.CodStato = DocVendTestata_Stato.Ordine
		Using DVT As New DocVendTestate(Fx.DBParams)
			DVT.AddItem(T)
			' The first call marks the header as referenced and returns True; a second call on the
			' same header returns False.
			Assert.True(DVT.CheckDocRif(T.ID))
			Assert.False(DVT.CheckDocRif(T.ID))
			Dim Letta = DVT.GetItem(T.ID)
			Assert.True(Letta.IsDocRif)
			Assert.Equal(DocVendTestata_Stato.OrdineEvaso, Letta.CodStato)

			Dim IDs As New Collections.ObjectModel.Collection(Of Long) From {T.ID}
			' No line refers to T yet, so the consistency check clears the IsDocRif just set.
			DVT.CheckDocRifConsistence(IDs)
			Assert.False(DVT.GetItem(T.ID).IsDocRif)
			Dim Altra = NuovaTestata()
			Dim R = Riga(Altra.ID, 1, 1D, 0D)
			R.IDDocVendTestataRif = T.ID
			AggiungiRighe(R)
			IDs.Add(999000000000000000L + T.ID)
			' A line of Altra now refers to T, so this check sets IsDocRif again for T even with
			' the extra value in IDs.
			DVT.CheckDocRifConsistence(IDs)
			Assert.True(DVT.GetItem(T.ID).IsDocRif)

			' SetItemStato takes an array, so several headers can be moved at once.
			DVT.SetItemStato({T.ID}, DocVendTestata_Stato.PreOrdine)
			Assert.Equal(DocVendTestata_Stato.PreOrdine, DVT.GetItemStato(T.ID))
			DVT.SetFlagEsportato(T.ID)
			DVT.SetECommExportFlag(T.ID)
			Letta = DVT.GetItem(T.ID)
			Assert.True(Letta.Esportato AndAlso Letta.ECommEsportato)
			DVT.SetFlagExpClienteFatt(T.ID)
			Assert.True(CBool(Valore("SELECT FLExpClienteFatt FROM DocVendTestata WHERE IDDocVendTestata = " & T.ID)))
			DVT.FatturaPA_SetTrasmOK(T.ID, "SDI", "")
			DVT.SetEsportaInfoFatturaPAFlag(T.ID)
			' After a successful transmission followed by SetEsportaInfoFatturaPAFlag, the
			' info-export column reads False.
			Assert.False(CBool(Valore("SELECT FLEsportaInfoFatturaPA FROM DocVendTestata WHERE IDDocVendTestata = " & T.ID)))
		End Using
	End Sub

	<Fact>
	Public Sub Testata_FatturaPA_StatiDiTrasmissione()
		Dim T = NuovaTestata(DocVendTestata_Tipo.FatturaImmediata)
		' Reads the column again on each call, since it changes between the steps below.
		Dim Flag = Function() CBool(Valore("SELECT FLEsportaInfoFatturaPA FROM DocVendTestata WHERE IDDocVendTestata = " & T.ID))
		Using DVT As New DocVendTestate(Fx.DBParams)
			DVT.SetFlagEsportato(T.ID)
			' Marking the invoice to be transmitted also clears the Esportato flag set just
			' before.
			DVT.FatturaPA_ImpostaDaTrasmettere(T.ID)
			Dim L = DVT.GetItem(T.ID)
			Assert.Equal(FatturaPA_StatoTrasm.DaTrasmettere, L.FatturaPA_CodStatoTrasm)
			Assert.False(L.Esportato)
			DVT.FatturaPA_SetInfoTrasmissione(T.ID, FatturaPA_StatoTrasm.DaTrasmettere, "INV01")
			Assert.Equal("INV01", DVT.GetItem(T.ID).FatturaPA_ProgressivoInvio)
			' A validation error is stored as ErroreSDI with a fixed note and leaves the
			' info-export flag False. The SDI rejection further down sets that flag instead.
			DVT.FatturaPA_SetErroreValidazione(T.ID)
			L = DVT.GetItem(T.ID)
			Assert.Equal(FatturaPA_StatoTrasm.ErroreSDI, L.FatturaPA_CodStatoTrasm)
			Assert.Equal("Errore Validazione File XML", L.FatturaPA_NoteTrasm)
			Assert.False(Flag())

			' A random 20-character portal ID, so the lookup cannot hit another invoice. Before
			' the ID is stored, the lookup returns 0.
			Dim Portale = Guid.NewGuid.ToString("N").Substring(0, 20)
			Assert.Equal(0L, DVT.FatturaPA_GetItemID(Portale))
			DVT.FatturaPA_SetInfoPortale(T.ID, Portale)
			Assert.Equal(T.ID, DVT.FatturaPA_GetItemID(Portale))

			DVT.FatturaPA_SetErroreSDI(T.ID, "SDI1", "scartata")
			Assert.Equal(FatturaPA_StatoTrasm.ErroreSDI, DVT.GetItem(T.ID).FatturaPA_CodStatoTrasm)
			Assert.True(Flag())
			' The warning state replaces the note with the given text.
			DVT.FatturaPA_SetWarningSDI(T.ID, "SDI1", "l'avviso")
			L = DVT.GetItem(T.ID)
			Assert.Equal({"WarningSDI", "l'avviso"}, {L.FatturaPA_CodStatoTrasm.ToString, L.FatturaPA_NoteTrasm})
			' SetTrasmOK stores the SDI identifier and shows the state as "Trasmesso".
			DVT.FatturaPA_SetTrasmOK(T.ID, "SDI2", "ok")
			L = DVT.GetItem(T.ID)
			Assert.Equal({"SDI2", "Trasmesso"}, {L.FatturaPA_IdentificativoSDI, L.FatturaPA_DescrStatoTrasm})

			' UpdateInfo overwrites the transmission data and the client data on the header in one
			' call. The checks below read back name, city, PEC address, SDI identifier and client
			' type.
			DVT.FatturaPA_UpdateInfo(T.ID, FatturaPA_StatoTrasm.TrasmessoOK, Portale, "SDI3", "", "Bianchi Spa", "", "Via Po 2",
									 "Torino", "TO", "10100", 1, "a@b.it", "011", ClienteFatt_FatturaPA_Tipo.ConSoloPECFatture, 1,
									 "0000000", ClienteFatt_FatturaPA_EsigibilitaIVA.Immediata, "pec@b.it")
			L = DVT.GetItem(T.ID)
			Assert.Equal({"Bianchi Spa", "Torino", "pec@b.it", "SDI3"}, {L.Cliente_Nominativo, L.Cliente_Citta, L.Cliente_FatturaPA_IndirizzoPEC, L.FatturaPA_IdentificativoSDI})
			Assert.Equal(ClienteFatt_FatturaPA_Tipo.ConSoloPECFatture, L.Cliente_FatturaPA_CodTipo)
		End Using
	End Sub

	<Fact>
	Public Sub Testata_ScontrinoGiaFatturato()
		Dim T = NuovaTestata(DocVendTestata_Tipo.FatturaImmediata)
		' Derived from T.ID, so it differs for each new header.
		Dim IDScontrino = 900000000000L + T.ID
		Using DVT As New DocVendTestate(Fx.DBParams)
			' The receipt counts as not billed while no invoice line carries its ID; adding one
			' line with it is enough to flip the answer.
			Assert.False(DVT.ScontrinoGiaFatturato(IDScontrino))
			Dim R = Riga(T.ID, 1, 10D, 2.2D)
			R.IDScontrino = IDScontrino
			AggiungiRighe(R)
			Assert.True(DVT.ScontrinoGiaFatturato(IDScontrino))
		End Using
	End Sub
#End Region

#Region "Righe"
	<Fact>
	Public Sub Righe_AddGetUpdDelEListe()
		Dim T = NuovaTestata()
		' CodArt is read from Articoli because GetNumRiga searches by article code, not by ID.
		Dim IDArt = MasterData.NuovoArticolo(Fx)
		Dim CodArt = Valore("SELECT CodArt FROM Articoli WHERE IDArt = " & IDArt).ToString
		Using DVR As New DocVendRighe(Fx.DBParams), UM As New Anag.UnitaMisura(Fx.DBParams)
			Dim R1 = Riga(T.ID, 1, 100D, 22D)
			Dim R2 = Riga(T.ID, 2, 10D, 1D, "10", 10D)
			R2.IDArt = IDArt
			R2.IDUnitaMisura = UM.GetItemIDBySigla("PZ")
			DVR.AddItem(R1)
			DVR.AddItem(R2)
			Assert.NotNull(R2.TimeStamp)
			Assert.Equal(2, DVR.GetNumRiga(T.ID, CodArt))
			Assert.Equal(-1, DVR.GetNumRiga(T.ID, "nessuno"))

			Dim L = DVR.GetItem(T.ID, 2)
			Assert.Equal({CodArt, "Riga 2"}, {L.CodArt, L.Descrizione})
			Assert.Equal(11D, L.Imponibile + L.Imposta)
			L.Quantita = 3
			DVR.UpdItem(L)
			Assert.Equal(3, DVR.GetItem(T.ID, 2).Quantita)
			' R2 still holds the TimeStamp from its insert, which the update of L made outdated,
			' so both calls fail.
			Assert.Throws(Of SqlException)(Sub() DVR.UpdItem(R2))
			Assert.Throws(Of SqlException)(Sub() DVR.DelItem(R2))

			Dim DT = DVR.ItemList(Nothing, "IDDocVendTestata = " & T.ID, "NumRiga")
			Assert.Equal(2, DT.Rows.Count)
			Dim DaRiga = DocVendRighe.DataRow2Item(DT.Rows(1))
			Assert.Equal("PZ", DaRiga.SiglaUM)
			' DataRow2Item keeps the row's TimeStamp, so the update passes its check.
			DaRiga.Nota = "da griglia"
			DVR.UpdItem(DaRiga)
			Assert.Equal("da griglia", DVR.GetItem(T.ID, 2).Nota)

			Dim Nuova = DT.NewRow
			Dim R3 = Riga(T.ID, 3, 5D, 0.5D, "10", 10D)
			R3.IDUnitaMisura = R2.IDUnitaMisura
			R3.PezziImballo = 6
			' Item2DataRow fills a new grid row from R3 and uses the unit list to put the symbol
			' into SiglaUnitaMisura. Totale is 5 + 0.5 = 5.5.
			DocVendRighe.Item2DataRow(R3, Nuova, UM.ItemList())
			Assert.Equal({"PZ", "5.5", "6"}, {Nuova("SiglaUnitaMisura").ToString, CDec(Nuova("Totale")).ToString(Globalization.CultureInfo.InvariantCulture), Nuova("PezziImballo").ToString})
			' DataRow2Item with a header ID turns the unsaved grid row back into a line.
			Assert.Equal(R3.Descrizione, DocVendRighe.DataRow2Item(Nuova, T.ID).Descrizione)

			DVR.DelItem(DVR.GetItem(T.ID, 1))
			' A missing line comes back with NumRiga -1.
			Assert.Equal(-1, DVR.GetItem(T.ID, 1).NumRiga)
			' ClearAllRows removes every remaining line of the header.
			DVR.ClearAllRows(T.ID)
			Assert.Equal(0, DVR.ItemList(Nothing, "IDDocVendTestata = " & T.ID).Rows.Count)
		End Using
	End Sub

	<Fact>
	Public Sub Righe_CheckItem()
		' CheckItem is Shared and is called here on a line that is never saved.
		Dim R = Riga(1, 1, 1D, 0D)
		R.IDUnitaMisura = 1
		Assert.Equal(DocVendRighe.DocVendRiga_CheckItemResult.OK, DocVendRighe.CheckItem(R))
		' With the second argument True, the same line fails with QtaMisuraValoreErrato.
		Assert.Equal(DocVendRighe.DocVendRiga_CheckItemResult.QtaMisuraValoreErrato, DocVendRighe.CheckItem(R, True))
		R.AliquotaIVA = -1
		Assert.Equal(DocVendRighe.DocVendRiga_CheckItemResult.AliquotaIVAErrata, DocVendRighe.CheckItem(R))
		R.IDUnitaMisura = -1
		' The rate is still -1, yet the missing unit is reported, so the unit check wins over the
		' rate check.
		Assert.Equal(DocVendRighe.DocVendRiga_CheckItemResult.UnitaMisuraObbligatoria, DocVendRighe.CheckItem(R))
		R.Quantita = 0
		' With all three faults present, quantity 0 is the one reported, so quantity is checked
		' first of the three.
		Assert.Equal(DocVendRighe.DocVendRiga_CheckItemResult.QuantitaValoreErrata, DocVendRighe.CheckItem(R))
	End Sub

	<Fact>
	Public Sub RiepiloghiIVA_AddListClear()
		Dim T = NuovaTestata()
		Dim IDIva22 = CInt(Valore("SELECT IDAliquotaIVA FROM AliquoteIVA WHERE Codice = '22'"))
		Dim IDIva10 = CInt(Valore("SELECT IDAliquotaIVA FROM AliquoteIVA WHERE Codice = '10'"))
		Using RIVA As New DocVendRiepiloghiIVA(Fx.DBParams)
			' Rate ID, taxable and tax: 22 on 100 and 5 on 50.
			For Each V In {(IDIva22, 100D, 22D), (IDIva10, 50D, 5D)}
				Dim Item As DocVendRiepiloghiIVA.DocVendRiepilogoIVA
				Item.SetDefault()
				Item.IDDocVendTestata = T.ID
				Item.IDAliquotaIVA = V.Item1
				Item.Imponibile = V.Item2
				Item.Imposta = V.Item3
				RIVA.AddItem(Item)
				Assert.NotNull(Item.TimeStamp)
			Next
			Dim DT = RIVA.ItemList(Nothing, "IDDocVendTestata = " & T.ID)
			Assert.Equal(2, DT.Rows.Count)
			' Rows.Find works only because the returned table has a primary key of header ID and
			' rate ID, in that order.
			Assert.Equal(22D, CDec(DT.Rows.Find({T.ID, IDIva22})("Imposta")))
			RIVA.ClearAllRows(T.ID)
			Assert.Equal(0, RIVA.ItemList(Nothing, "IDDocVendTestata = " & T.ID).Rows.Count)
		End Using
	End Sub
#End Region

#Region "Evasione ordini cliente"
	<Fact>
	Public Sub OrdiniCliente_EvasioneChiudeLaTestataEReset()
		Dim T = NuovaTestata(DocVendTestata_Tipo.PreConto)
		Dim R1 = Riga(T.ID, 1, 10D, 1D)
		Dim R2 = Riga(T.ID, 2, 10D, 1D)
		R1.Quantita = 2
		R2.Quantita = 3
		AggiungiRighe(R1, R2)
		Using OC As New OrdiniClienteEvasioneArt(Fx.DBParams), DVT As New DocVendTestate(Fx.DBParams), DVR As New DocVendRighe(Fx.DBParams)
			OC.UpdItem(T.ID, 1, 2, 0, True)
			Assert.Equal(DocVendTestata_Stato.PreOrdine, DVT.GetItemStato(T.ID))
			OC.UpdItem(T.ID, 2, 1, 0, False)
			Assert.False(DVR.GetItem(T.ID, 2).Evaso)
			' The last row becomes shipped by its quantity, without the flag
			OC.UpdItem(T.ID, 2, 2, 0, False)
			' Shipped quantities add up: 1 + 2 = 3 equals the ordered 3, which also closes the
			' header as OrdineEvaso.
			Assert.Equal(3, DVR.GetItem(T.ID, 2).QuantitaEvasa)
			Assert.Equal(DocVendTestata_Stato.OrdineEvaso, DVT.GetItemStato(T.ID))
			' Both lines appear in the shipping list.
			Assert.Equal(2, OC.ItemList(Nothing, "IDDocVendTestata = " & T.ID).Rows.Count)
			OC.ResetInfo(T.ID, 2)
			Dim L = DVR.GetItem(T.ID, 2)
			Assert.Equal((0, False), (L.QuantitaEvasa, L.Evaso))
		End Using
	End Sub
#End Region

#Region "LogicaGestDoc"
	<Fact>
	Public Sub DocAcq2DocVend_CreaIlDocumentoDiVenditaConLeRighe()
		Dim IDPV = MasterData.NuovoPuntoVendita(Fx)
		Dim IDCliente = MasterData.NuovoCliente(Fx)
		Dim IDArt = MasterData.NuovoArticolo(Fx)
		' Gives the customer the store's price cluster before a sale price is added for the
		' article in that store; the article line is then expected at that price.
		Fx.Exec($"UPDATE ClientiFatt SET IDClusterPrezzi = (SELECT IDClusterPrezzi FROM PuntiVendita WHERE IDPV = {IDPV}) WHERE IDClienteFatt = {IDCliente}")
		MasterData.NuovoPrezzoVendita(Fx, IDArt, IDPV, 12.2D)
		Dim IDPZ = CInt(Valore("SELECT IDUnitaMisura FROM UnitaMisura WHERE Sigla = 'PZ'"))
		Dim Acq As DocAcqTestate.DocAcqTestata
		Using DAT As New DocAcqTestate(Fx.DBParams), DAR As New DocAcqRighe(Fx.DBParams)
			Acq.SetDefault()
			Acq.IDPV = IDPV : Acq.IDFornitore = MasterData.NuovoFornitore(Fx) : Acq.CodTipo = DocAcqTestata_Tipo.DDT
			Acq.Numero = "-1" : Acq.Data = #2024-03-01# : Acq.DataMov = Acq.Data
			DAT.AddItem(Acq)
			' Two purchase lines: the article at 2 units and cost 5, and an extra line with no
			' article (IDArt -1) at cost 10.
			For Each V In {(DocAcqRiga_Tipo.Articolo, IDArt, 5D, 2), (DocAcqRiga_Tipo.RigaAgg, -1, 10D, 1)}
				Dim R As DocAcqRighe.DocAcqRiga
				R.SetDefault()
				R.IDDocAcqTestata = Acq.ID : R.NumRiga = If(V.Item2 = -1, 2, 1) : R.CodTipo = V.Item1 : R.IDArt = V.Item2
				R.Descrizione = "Acq " & R.NumRiga : R.Costo = V.Item3 : R.CostoNettoSconti = V.Item3 : R.Quantita = V.Item4
				R.AliquotaIVA = 22D : R.IDUnitaMisura = IDPZ : R.IDUnitaMisuraAcq = IDPZ
				DAR.AddItem(R)
			Next
		End Using

		Using L As New LogicaGestDoc(Fx.DBParams)
			L.DocAcq2DocVend(Acq.ID, IDCliente)
		End Using

		Using DVT As New DocVendTestate(Fx.DBParams), DVR As New DocVendRighe(Fx.DBParams), DAT As New DocAcqTestate(Fx.DBParams)
			Dim T = DVT.DataRow2Item(DVT.ItemList(Nothing, "IDClienteFatt = " & IDCliente).Rows.Cast(Of DataRow).Single())
			Assert.Equal((DocVendTestata_Tipo.DDT, 1L, IDPV), (T.CodTipo, T.Numero, T.IDPV))
			Assert.StartsWith("Cliente CL", T.Cliente_Nominativo)
			Dim Righe = DVR.ItemList(Nothing, "IDDocVendTestata = " & T.ID, "NumRiga").Rows.Cast(Of DataRow).ToArray
			' Three lines come back: a reference line naming the purchase DDT, then the two
			' purchase lines in order.
			Assert.Equal(3, Righe.Length)
			Assert.StartsWith("Riferimento DDT Num. 1 del 01", Righe(0)("Descrizione").ToString)
			' The article line takes the sale price 12.2, not the cost 5: 2 × 12.2 = 24.4 gross,
			' and 24.4 / 1.22 = 20 taxable.
			Assert.Equal((CShort(DocVendRiga_Tipo.Articolo), IDArt, 2, 12.2D), (CShort(Righe(1)("CodTipo")), CInt(Righe(1)("IDArt")), CInt(Righe(1)("Quantita")), CDec(Righe(1)("Prezzo"))))
			Assert.Equal(20D, Math.Round(CDec(Righe(1)("Imponibile")), 2))
			Assert.Equal(24.4D, CDec(Righe(1)("Totale")))
			' The extra line keeps its cost of 10 as taxable, and 22% on it gives 2.2 tax.
			Assert.Equal((CShort(DocVendRiga_Tipo.RigaAgg), 10D, 2.2D), (CShort(Righe(2)("CodTipo")), CDec(Righe(2)("Imponibile")), CDec(Righe(2)("Imposta"))))
			' The purchase document is flagged as having produced a sales document.
			Assert.True(DAT.GetItem(Acq.ID).EmessaFattVend)
		End Using
	End Sub

	<Fact>
	Public Sub CalcolaRiepilogoIVA_RipartisceScontoETrasporto()
		Dim T = NuovaTestata()
		' Gross per rate: 100 + 22 = 122 at 22% and 50 + 5 = 55 at 10%, 177 in all.
		AggiungiRighe(Riga(T.ID, 1, 100D, 22D), Riga(T.ID, 2, 50D, 5D, "10", 10D))
		' A RigaGen line with no amounts and no rate; the summary still returns only two rows.
		Dim Gen = Riga(T.ID, 3, 0D, 0D, "", 0D)
		Gen.CodTipo = DocVendRiga_Tipo.RigaGen
		AggiungiRighe(Gen)
		Using DVR As New DocVendRighe(Fx.DBParams), L As New LogicaGestDoc(Fx.DBParams)
			Dim Righe = DVR.ItemList(Nothing, "IDDocVendTestata = " & T.ID)
			' The asserted figures fit this reading: -17.7 is 10% of 177, so each rate loses 10%
			' (122 to 109.8, 55 to 49.5), and 12.2 at 22% adds 10 taxable and 2.2 tax to the 22%
			' group, giving 90 + 10 = 100 and 109.8 + 12.2 = 122.
			Dim Riep = L.CalcolaRiepilogoIVA(-17.7D, 0D, 12.2D, 22D, "22", Righe)
			Assert.Equal(2, Riep.Rows.Count)
			Dim Iva22 = Riep.Select("AliquotaIVA = 22")(0)
			Dim Iva10 = Riep.Select("AliquotaIVA = 10")(0)
			Assert.Equal({100D, 122D}, {Math.Round(CDec(Iva22("Imponibile")), 2), Math.Round(CDec(Iva22("Totale")), 2)})
			' Only the 10% group shows the discount: 50 - 5 = 45 taxable and 49.5 total.
			Assert.Equal({45D, 49.5D}, {Math.Round(CDec(Iva10("Imponibile")), 2), Math.Round(CDec(Iva10("Totale")), 2)})
		End Using
	End Sub
#End Region

End Class
