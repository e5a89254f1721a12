Imports Sydadex.Base.Enumerati

''' <summary>
''' These tests build LogicaOrdini with no database parameters and feed it an in-memory DataTable.
''' </summary>
Public Class LogicaOrdiniTests

	''' <summary>
	''' After A1, each row trips one check: B2 twice, an empty code, zero cost, not orderable, zero
	''' quantity, 12 per carton with the packaging flag, IDArt -1, and state Proposto.
	''' </summary>
	Private Shared Function RigheOrdine() As DataTable
		Dim dt As New DataTable
		dt.Columns.Add("CodArt", GetType(String))
		dt.Columns.Add("IDArt", GetType(Integer))
		dt.Columns.Add("Costo", GetType(Decimal))
		dt.Columns.Add("FLOrdinabile", GetType(Boolean))
		dt.Columns.Add("Quantita", GetType(Decimal))
		dt.Columns.Add("QtaMisura", GetType(Decimal))
		dt.Columns.Add("PezziCartone", GetType(Integer))
		dt.Columns.Add("CodTipoVendArt", GetType(Short))
		dt.Columns.Add("UnitaMisuraAcqFLImballo", GetType(Boolean))
		' Rows added with nine values take this default, so only H8 is not Attivo.
		dt.Columns.Add("CodStatoArt", GetType(Short)).DefaultValue = Articolo_CodStato.Attivo
		dt.Rows.Add("A1", 1, 2D, True, 1D, 1D, 1, 1, False)
		dt.Rows.Add("B2", 2, 2D, True, 1D, 1D, 1, 1, False)
		dt.Rows.Add("B2", 2, 2D, True, 2D, 2D, 1, 1, False)
		dt.Rows.Add("", 3, 2D, True, 1D, 1D, 1, 1, False)
		dt.Rows.Add("C3", 4, 0D, True, 1D, 1D, 1, 1, False)
		dt.Rows.Add("D4", 5, 2D, False, 1D, 1D, 1, 1, False)
		dt.Rows.Add("E5", 6, 2D, True, 0D, 0D, 1, 1, False)
		dt.Rows.Add("F6", 7, 2D, True, 3D, 3D, 12, 1, True)
		dt.Rows.Add("G7", -1, 2D, True, 1D, 1D, 1, 1, False)
		dt.Rows.Add("H8", 8, 2D, True, 1D, 1D, 1, 1, False, Articolo_CodStato.Proposto)
		Return dt
	End Function

	Private Shared Function Codici(dt As DataTable) As String
		Return String.Join(",", dt.Rows.Cast(Of DataRow).Select(Function(r) r("CodArt").ToString()))
	End Function

	<Fact>
	Public Sub Checkup_SeparaOgniAnomaliaNellaSuaTabella()
		Using Logica As New LogicaOrdini
			Logica.Checkup(RigheOrdine(), False, 10D)
			' Both copies of a duplicated code are reported.
			Assert.Equal("B2,B2", Codici(Logica.ArtDuplicati))
			Assert.Equal("", Codici(Logica.ArtNonTrovati))
			' The empty-code row lands in ArtNonTrovati, so Codici gives "" and only the row count
			' proves it is there.
			Assert.Equal(1, Logica.ArtNonTrovati.Rows.Count)
			Assert.Equal("C3", Codici(Logica.ArtSenzaCosto))
			Assert.Equal("D4", Codici(Logica.ArtNonOrdinabili))
			Assert.Equal("H8", Codici(Logica.ArtNonAttivi))
			Assert.Equal("E5", Codici(Logica.ArtQtaOrdZero))
			Assert.Equal("F6", Codici(Logica.ArtQtaOrdMax))
			Assert.Equal("G7", Codici(Logica.ArtNonInArchivio))
		End Using
	End Sub

	<Fact>
	Public Sub Checkup_MultiFornNonRicostruisceQtaMaxNeArchivio()
		Using Logica As New LogicaOrdini
			Logica.Checkup(RigheOrdine(), True, 10D)
			' With the multi-supplier flag True, these two tables stay Nothing while the duplicate
			' check still runs.
			Assert.Null(Logica.ArtQtaOrdMax)
			Assert.Null(Logica.ArtNonInArchivio)
			Assert.Equal("B2,B2", Codici(Logica.ArtDuplicati))
		End Using
	End Sub

End Class
