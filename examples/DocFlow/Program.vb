Imports System.Data.SqlClient
Imports Sydadex.Base.Enumerati
Imports Sydadex.Doc

''' <summary>
''' A purchase document with two lines, its totals, the purchase document turned into a sale
''' document, and the sale document read back. Argument: the server as host,port.
''' </summary>
Module Program

	''' <summary>
	''' Set by Main from the command line before any insert runs. Inserisci and every data class
	''' built in Main connect with these parameters, so it must be assigned first.
	''' </summary>
	Private DBParams As MSSqlServer.DBParams

	''' <summary>Runs an INSERT with its values as parameters and returns the new IDENTITY value, if any.</summary>
	Private Function Inserisci(Sql As String, ParamArray Valori() As Object) As Object
		' Opens its own connection for each call. The appended SELECT runs in the same batch and
		' scope, so it returns the identity made by this INSERT. When the table has no identity
		' column, SCOPE_IDENTITY is NULL and DBNull.Value comes back.
		Using Conn = New MSSqlServer().OpenDBConn(DBParams), Cmd As New SqlCommand(Sql & "; SELECT CAST(SCOPE_IDENTITY() AS int)", Conn)
			For i As Integer = 0 To Valori.Length - 1
				' Values bind in order as @p0, @p1 and so on, so the SQL text must use those
				' names: two values give @p0 and @p1.
				Cmd.Parameters.AddWithValue("@p" & i, Valori(i))
			Next
			Return Cmd.ExecuteScalar()
		End Using
	End Function

	''' <summary>
	''' Returns the exit code: 2 for bad arguments and 0 after the whole flow. Any database error
	''' escapes as an exception.
	''' </summary>
	Function Main(args() As String) As Integer
		If args.Length < 1 OrElse Not args(0).Contains(","c) Then
			Console.Error.WriteLine("usage: DocFlow <host,port>")
			Return 2
		End If
		' For "db01,1433" this gives Server "db01" and Port 1433. Parts after the second are
		' ignored, and a non-numeric port fails in CInt.
		Dim Parti = args(0).Split(","c)
		DBParams = New MSSqlServer.DBParams With {.Server = Parti(0), .Port = CInt(Parti(1))}

		' Master data: a store with its price cluster, a supplier, a customer, two articles with sale prices.
		Dim Cod = Now.ToString("HHmmssfff")
		' Cod is the time to the millisecond, e.g. 14:03:22.517 gives "140322517", so each run
		' gets new codes. The cluster comes first because the store and the customer refer to it.
		Dim IDCluster As Integer = Inserisci("INSERT INTO ClusterPrezzi (Codice) VALUES (@p0)", "CL" & Cod)
		Dim IDPV As Integer = Inserisci("INSERT INTO PuntiVendita (Codice, Descrizione, IDClusterPrezzi) VALUES (@p0, @p1, @p2)", "PV" & Cod, "Negozio centro", IDCluster)
		Dim IDForn As Integer = Inserisci("INSERT INTO Fornitori (Codice, RagioneSociale) VALUES (@p0, @p1)", "FO" & Cod, "Ortofrutta srl")
		' The customer shares the store's price cluster, which is the same cluster the article
		' prices below are written for.
		Dim IDCliente As Integer = Inserisci("INSERT INTO ClientiFatt (Codice, RagioneSociale, IDClusterPrezzi) VALUES (@p0, @p1, @p2)", "CF" & Cod, "Bar Roma", IDCluster)
		Dim IDArts As New List(Of Integer)
		For Each Art In {("Mele", 2.44D), ("Pere", 3.05D)}
			' The article code is the first two letters plus Cod, e.g. "ME140322517". Unit and VAT
			' rate are found by subqueries on 'PZ' and '22'.
			Dim IDArt As Integer = Inserisci("INSERT INTO Articoli (CodArt, Descrizione, IDUnitaMisura, IDAliquotaIVA) VALUES (@p0, @p1, " &
								  "(SELECT IDUnitaMisura FROM UnitaMisura WHERE Sigla = 'PZ'), (SELECT IDAliquotaIVA FROM AliquoteIVA WHERE Codice = '22'))",
								  Art.Item1.Substring(0, 2).ToUpper & Cod, Art.Item1)
			' The returned value is ignored; this row only links the article's VAT-inclusive price
			' to the cluster.
			Inserisci("INSERT INTO ArtPrezziVendCluster (IDArt, IDClusterPrezzi, PrezzoVendIvato) VALUES (@p0, @p1, @p2)", IDArt, IDCluster, Art.Item2)
			' IDArts keeps the order of the tuple array, which the purchase lines index by i.
			IDArts.Add(IDArt)
		Next

		Using DAT As New DocAcqTestate(DBParams), DAR As New DocAcqRighe(DBParams),
			  DVT As New DocVendTestate(DBParams), DVR As New DocVendRighe(DBParams),
			  UM As New Sydadex.Anag.UnitaMisura(DBParams), Logica As New LogicaGestDoc(DBParams)

			' The purchase document with two lines.
			Dim Testata As New DocAcqTestate.DocAcqTestata
			Testata.SetDefault()
			Testata.IDPV = IDPV : Testata.IDFornitore = IDForn : Testata.CodTipo = DocAcqTestata_Tipo.DDT
			' The lines below read Testata.ID right after this call, so AddItem has to fill it in.
			DAT.AddItem(Testata)
			For i As Integer = 0 To 1
				Dim Riga As New DocAcqRighe.DocAcqRiga
				Riga.SetDefault()
				Riga.IDDocAcqTestata = Testata.ID : Riga.NumRiga = i + 1 : Riga.CodTipo = DocAcqRiga_Tipo.Articolo
				Riga.IDArt = IDArts(i) : Riga.Descrizione = If(i = 0, "Mele", "Pere")
				' NumRiga 1 gets 10 pieces at 1.20 and NumRiga 2 gets 20 pieces at 2.20. The net
				' cost equals the cost, so there is no discount.
				Riga.Quantita = 10 * (i + 1) : Riga.Costo = 1.2D + i : Riga.CostoNettoSconti = Riga.Costo : Riga.AliquotaIVA = 22
				Riga.IDUnitaMisura = UM.GetItemIDBySigla("PZ")
				' The purchase unit is set to the same unit as IDUnitaMisura.
				Riga.IDUnitaMisuraAcq = Riga.IDUnitaMisura
				DAR.AddItem(Riga)
			Next

			' Reads the saved lines back ordered by NumRiga; the totals are computed on this
			' table, not on the structures.
			Dim Righe = DAR.ItemList(Nothing, "IDDocAcqTestata = " & Testata.ID, "NumRiga")
			Console.WriteLine("Purchase document {0} number {1}, {2} lines", Testata.ID, Testata.Numero, Righe.Rows.Count)
			For Each Totale As DataRow In Logica.DocAcq_ComputeTotali(Righe, 0, 0, 0, 0, 0, 0, 0).Rows
				Console.WriteLine("  total {0}: {1:0.00}", Totale("Codice"), Totale("Valore"))
			Next

			' The purchase document turned into a sale document for the customer.
			Logica.DocAcq2DocVend(Testata.ID, IDCliente)
			' The customer was created in this run, so its newest sale document, first in
			' descending ID order, is the one DocAcq2DocVend just made. With no row, Rows(0)
			' throws.
			Dim Vendite = DVT.ItemList(Nothing, "IDClienteFatt = " & IDCliente, "IDDocVendTestata DESC")
			Dim IDVend = CLng(Vendite.Rows(0)("IDDocVendTestata"))
			Dim Vendita = DVT.GetItem(IDVend)
			Console.WriteLine("Sale document {0} number {1} for {2}, state {3}", Vendita.ID, Vendita.Numero, Vendita.Cliente_Nominativo, Vendita.DescrStato)
			For Each Riga As DataRow In DVR.ItemList(Nothing, "IDDocVendTestata = " & IDVend, "NumRiga").Rows
				' {1,-60} pads the description to 60 characters, left-aligned.
				Console.WriteLine("  {0} {1,-60} qty {2} price {3:0.00} taxable {4:0.00} VAT {5:0.00}",
								  Riga("NumRiga"), Riga("Descrizione"), Riga("Quantita"), Riga("Prezzo"), Riga("Imponibile"), Riga("Imposta"))
			Next
			' Reads the purchase header again, so the flag shows its state after the conversion
			' rather than the copy held in Testata.
			Console.WriteLine("Purchase document flagged as invoiced: {0}", DAT.GetItem(Testata.ID).EmessaFattVend)
		End Using
		Return 0
	End Function

End Module
