''' <summary>
''' Master data for the tests, by plain INSERTs on the tables of 01_Anag.sql, with unique codes.
''' Each function returns the new ID.
''' </summary>
Public Module MasterData

	Private _Contatore As Integer

	''' <summary>A code no other call gives, within the 20 characters of the code columns.</summary>
	Public Function NuovoCodice(Prefisso As String) As String
		Return Prefisso & Threading.Interlocked.Increment(_Contatore).ToString("D6")
	End Function

#Region " Punti vendita, fornitori, clienti "

	''' <summary>A store with its own VAT number and, when IDClusterPrezzi is 0, its own price cluster.</summary>
	Public Function NuovoPuntoVendita(F As StandInFixture, Optional IDClusterPrezzi As Integer = 0) As Integer
		Dim Cod = NuovoCodice("PV")
		If IDClusterPrezzi = 0 Then IDClusterPrezzi = CInt(F.Insert($"INSERT INTO ClusterPrezzi (Codice, Descrizione) VALUES ('{Cod}', 'Cluster {Cod}')"))
		Dim PIVA = Cod.Substring(2).PadLeft(11, "0"c)
		Return CInt(F.Insert("INSERT INTO PuntiVendita (Codice, Descrizione, RagioneSociale, PartitaIVA, CodiceFiscale, IDClusterPrezzi) " &
			$"VALUES ('{Cod}', 'Negozio {Cod}', 'Negozio {Cod} srl', '{PIVA}', '{PIVA}', {IDClusterPrezzi})"))
	End Function

	Public Function NuovoFornitore(F As StandInFixture, Optional CodPriorita As Integer = 0) As Integer
		Dim Cod = NuovoCodice("FO")
		Return CInt(F.Insert($"INSERT INTO Fornitori (Codice, RagioneSociale, CodPriorita) VALUES ('{Cod}', 'Fornitore {Cod}', {CodPriorita})"))
	End Function

	''' <summary>Ties a supplier to a store; CodPrioritaForn above 0 makes it take part in multi-supplier orders.</summary>
	Public Sub NuovoFornitorePV(F As StandInFixture, IDFornitore As Integer, IDPV As Integer, CodPrioritaForn As Integer, Optional PercCorrettiva As Decimal = 0)
		F.Exec($"INSERT INTO FornPuntiVendita (IDFornitore, IDPV, CodPrioritaForn, OrdiniMF_PercCorrettiva) VALUES ({IDFornitore}, {IDPV}, {CodPrioritaForn}, {PercCorrettiva.ToString(Globalization.CultureInfo.InvariantCulture)})")
	End Sub

	Public Function NuovoCliente(F As StandInFixture) As Integer
		Dim Cod = NuovoCodice("CL")
		Return CInt(F.Insert($"INSERT INTO ClientiFatt (Codice, RagioneSociale, IDNazione, IDClusterPrezzi) VALUES ('{Cod}', 'Cliente {Cod}', (SELECT IDNazione FROM Nazioni WHERE Sigla = 'IT'), -1)"))
	End Function

#End Region

#Region " Articoli e listini fornitore "

	''' <summary>An article sold by the piece, unit PZ, VAT 22 %.</summary>
	Public Function NuovoArticolo(F As StandInFixture, Optional CodTipoVendita As Integer = 1) As Integer
		Dim Cod = NuovoCodice("AR")
		Return CInt(F.Insert("INSERT INTO Articoli (CodArt, CodVendita, Descrizione, CodTipoVendita, IDUnitaMisura, IDAliquotaIVA) " &
			$"VALUES ('{Cod}', 'V{Cod}', 'Articolo {Cod}', {CodTipoVendita}, (SELECT IDUnitaMisura FROM UnitaMisura WHERE Sigla = 'PZ'), (SELECT IDAliquotaIVA FROM AliquoteIVA WHERE Codice = '22'))"))
	End Function

	''' <summary>The supplier's article, active and orderable in the store.</summary>
	Public Function NuovoArticoloForn(F As StandInFixture, IDArt As Integer, IDFornitore As Integer, IDPV As Integer, Optional PezziCartone As Integer = 1) As Long
		Dim Cod = NuovoCodice("AF")
		Dim ID = F.Insert($"INSERT INTO ArticoliForn (IDArt, IDFornitore, CodArtForn, DescrArtForn, PezziCartone) VALUES ({IDArt}, {IDFornitore}, '{Cod}', 'Art. forn. {Cod}', {PezziCartone})")
		F.Exec($"INSERT INTO ArticoliFornPV (IDArtForn, IDPV) VALUES ({ID}, {IDPV})")
		Return ID
	End Function

	''' <summary>A price of the supplier article in the store's cluster, valid from Data on.</summary>
	Public Function NuovoPrezzoListino(F As StandInFixture, IDArtForn As Long, IDPV As Integer, Data As Date, PrezzoNetto As Decimal, Optional CodTipo As Integer = 1) As Long
		Dim P = PrezzoNetto.ToString(Globalization.CultureInfo.InvariantCulture)
		Return F.Insert("INSERT INTO ArtFornPrezziListino (IDArtForn, IDClusterPrezzi, CodTipo, DataInizioValidita, Prezzo, PrezzoNetto) " &
			$"VALUES ({IDArtForn}, (SELECT IDClusterPrezzi FROM PuntiVendita WHERE IDPV = {IDPV}), {CodTipo}, '{Data:yyyyMMdd}', {P}, {P})")
	End Function

	''' <summary>A purchase price of the article for the store from Data on, from a new supplier.</summary>
	Public Function NuovoPrezzoAcquisto(F As StandInFixture, IDArt As Integer, IDPV As Integer, Data As Date, PrezzoNetto As Decimal) As Long
		Return NuovoPrezzoListino(F, NuovoArticoloForn(F, IDArt, NuovoFornitore(F), IDPV), IDPV, Data, PrezzoNetto)
	End Function

	''' <summary>The VAT-included sale price of the article in the store's cluster.</summary>
	Public Sub NuovoPrezzoVendita(F As StandInFixture, IDArt As Integer, IDPV As Integer, PrezzoVendIvato As Decimal)
		F.Exec($"INSERT INTO ArtPrezziVendCluster (IDArt, IDClusterPrezzi, PrezzoVendIvato) VALUES ({IDArt}, (SELECT IDClusterPrezzi FROM PuntiVendita WHERE IDPV = {IDPV}), {PrezzoVendIvato.ToString(Globalization.CultureInfo.InvariantCulture)})")
	End Sub

#End Region

End Module
