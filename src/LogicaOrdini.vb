''' <summary>
''' Sorts the rows of an order into separate problem tables: duplicated codes, empty codes, zero
''' cost, not orderable, not active, zero quantity, over a maximum quantity and not in the archive.
''' Checkup runs every check over the same input table. Each check replaces its property with an
''' empty copy of the input's schema and then imports the matching rows, so one row can appear in
''' several tables. Dispose releases whichever tables currently exist.
''' </summary>
Public Class LogicaOrdini
	Implements IDisposable

#Region "Variabili"

	''' <summary>
	''' Each property stays Nothing until Checkup fills it. A MultiForn call leaves ArtQtaOrdMax and
	''' ArtNonInArchivio at whatever an earlier call set.
	''' </summary>
	Public Property ArtDuplicati As DataTable = Nothing
	Public Property ArtNonTrovati As DataTable = Nothing
	Public Property ArtSenzaCosto As DataTable = Nothing
	Public Property ArtNonOrdinabili As DataTable = Nothing
	Public Property ArtNonAttivi As DataTable = Nothing
	Public Property ArtQtaOrdZero As DataTable = Nothing
	Public Property ArtQtaOrdMax As DataTable = Nothing
	Public Property ArtNonInArchivio As DataTable = Nothing

#End Region

#Region "Check articolo"

	''' <summary>
	''' Sorting by CodArt puts equal codes next to each other, so a row counts as duplicated when
	''' its trimmed code equals the one before or after it. For the codes A, B, B, C, both B rows
	''' are imported. Rows with an empty code are filtered out and never compared.
	''' </summary>
	Private Sub CheckArtDuplicati(ByRef Items As DataTable)
		_ArtDuplicati = New DataTable
		' Clone copies the columns but no rows, so ImportRow lands on a matching schema.
		_ArtDuplicati = Items.Clone

		Dim WorkRows() As DataRow = Items.Select("CodArt <> ''", "CodArt")
		Dim CurrentRow, NextRow, PreviousRow As String

		For ii As Integer = 0 To WorkRows.GetUpperBound(0)
			CurrentRow = WorkRows(ii).Item("CodArt").ToString().Trim()
			NextRow = If(ii < WorkRows.GetUpperBound(0), WorkRows(ii + 1).Item("CodArt").ToString().Trim(), String.Empty)
			PreviousRow = If(ii > 0, WorkRows(ii - 1).Item("CodArt").ToString().Trim(), String.Empty)

			If (CurrentRow.Equals(NextRow) OrElse CurrentRow.Equals(PreviousRow)) Then
				_ArtDuplicati.ImportRow(WorkRows(ii))
			End If
		Next
	End Sub
	Private Sub CheckArtNonTrovati(ByRef Items As DataTable)
		_ArtNonTrovati = New DataTable
		_ArtNonTrovati = Items.Clone

		' These are the same empty-code rows that the duplicate check skipped.
		Dim WorkRows() As DataRow = Items.Select("CodArt = ''")

		If WorkRows.Length Then
			For ii As Integer = 0 To WorkRows.GetUpperBound(0)
				_ArtNonTrovati.ImportRow(WorkRows(ii))
			Next
		End If
	End Sub
	Private Sub CheckArtSenzaCosto(ByRef Items As DataTable)
		_ArtSenzaCosto = New DataTable
		_ArtSenzaCosto = Items.Clone()

		Dim WorkRows() As DataRow = Items.Select("Costo = 0")

		If WorkRows.Length Then
			For ii As Integer = 0 To WorkRows.GetUpperBound(0)
				_ArtSenzaCosto.ImportRow(WorkRows(ii))
			Next
		End If
	End Sub
	Private Sub CheckArtNonOrdinabili(ByRef Items As DataTable)
		_ArtNonOrdinabili = New DataTable
		_ArtNonOrdinabili = Items.Clone()

		Dim WorkRows() As DataRow = Items.Select("FLOrdinabile = FALSE")

		If WorkRows.Length Then
			For ii As Integer = 0 To WorkRows.GetUpperBound(0)
				_ArtNonOrdinabili.ImportRow(WorkRows(ii))
			Next
		End If
	End Sub
	Private Sub CheckArtNonAttivi(ByRef Items As DataTable)
		_ArtNonAttivi = New DataTable
		_ArtNonAttivi = Items.Clone()

		' The active status is formatted into the filter as its numeric Short value. Any row with
		' a different status code is collected.
		Dim WorkRows() As DataRow = Items.Select(String.Format("CodStatoArt <> {0}", CShort(Sydadex.Base.Enumerati.Articolo_CodStato.Attivo)))

		If WorkRows.Length Then
			For ii As Integer = 0 To WorkRows.GetUpperBound(0)
				_ArtNonAttivi.ImportRow(WorkRows(ii))
			Next
		End If
	End Sub
	Private Sub CheckArtQtaOrdZero(ByRef Items As DataTable)
		_ArtQtaOrdZero = New DataTable
		_ArtQtaOrdZero = Items.Clone()

		Dim WorkRows() As DataRow = Items.Select("Quantita = 0")

		If WorkRows.Length Then
			For ii As Integer = 0 To WorkRows.GetUpperBound(0)
				_ArtQtaOrdZero.ImportRow(WorkRows(ii))
			Next
		End If
	End Sub
	''' <summary>
	''' The check works on an ordered quantity in base units. If the purchase unit is a pack, that
	''' is Quantita times PezziCartone. If the article is sold by the piece, it is Quantita.
	''' Otherwise it is QtaMisura. For example, Quantita 3 and PezziCartone 12 give 36, which
	''' exceeds a QtaMax of 30, so the row is imported. A QtaMax of 0 turns the check off and leaves
	''' an empty table.
	''' </summary>
	Private Sub CheckArtQtaOrdMaxMonoForn(ByRef Items As DataTable, QtaMax As Decimal)
		_ArtQtaOrdMax = New DataTable
		_ArtQtaOrdMax = Items.Clone()

		If QtaMax <> 0 Then
			Dim CurrentRow As DataRow
			Dim QtaOrd As Decimal

			' Loading is suspended around the imports and resumed by EndLoadData after the loop.
			_ArtQtaOrdMax.BeginLoadData()

			For ii As Integer = 0 To Items.Rows.Count - 1
				CurrentRow = Items.Rows(ii)

				' The column value is converted to Boolean implicitly. A DBNull here, or in the
				' quantity columns below, makes the conversion throw.
				If CurrentRow.Item("UnitaMisuraAcqFLImballo") Then
					QtaOrd = CType(CurrentRow.Item("Quantita"), Decimal) * CInt(CurrentRow.Item("PezziCartone"))
				ElseIf CType(CurrentRow.Item("CodTipoVendArt"), Short) = Sydadex.Base.Enumerati.Articolo_TipoVend.Pezzo Then
					QtaOrd = CType(CurrentRow.Item("Quantita"), Decimal)
				Else
					QtaOrd = CType(CurrentRow.Item("QtaMisura"), Decimal)
				End If

				If QtaOrd > QtaMax Then
					_ArtQtaOrdMax.ImportRow(CurrentRow)
				End If
			Next

			_ArtQtaOrdMax.EndLoadData()
		End If
	End Sub
	Private Sub CheckArtNonInArchivio(ByRef Items As DataTable)
		_ArtNonInArchivio = New DataTable
		_ArtNonInArchivio = Items.Clone()

		' IDArt -1 marks rows that have no article identifier in the archive.
		Dim WorkRows() As DataRow = Items.Select("IDArt = -1")

		If WorkRows.Length Then
			For ii As Integer = 0 To WorkRows.GetUpperBound(0)
				_ArtNonInArchivio.ImportRow(WorkRows(ii))
			Next
		End If
	End Sub
	''' <summary>
	''' The default QtaMaxArt of 0 means the maximum-quantity check collects nothing.
	''' </summary>
	Public Sub Checkup(RigheOrdine As DataTable, Optional ByVal MultiForn As Boolean = False, Optional ByVal QtaMaxArt As Decimal = 0)
		CheckArtDuplicati(RigheOrdine) 'Righe ordine dupicate (più di una riga per lo stesso articolo)
		CheckArtNonTrovati(RigheOrdine)	'Articoli non trovati in ArchivioArticoli
		CheckArtSenzaCosto(RigheOrdine)	'Articoli senza costo
		CheckArtNonOrdinabili(RigheOrdine)	'Articoli non ordinabili
		CheckArtNonAttivi(RigheOrdine)
		CheckArtQtaOrdZero(RigheOrdine)	'Articoli con quantità inserita a 0

		' With several suppliers, the maximum-quantity and archive checks are skipped.
		If (Not MultiForn) Then
			CheckArtQtaOrdMaxMonoForn(RigheOrdine, QtaMaxArt)	'Articoli con quantità inserita > di quella massima consentita
			CheckArtNonInArchivio(RigheOrdine)
		End If
	End Sub

#End Region


#Region "IDisposable Support"

	Private disposedValue As Boolean ' Per rilevare chiamate ridondanti

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' disposedValue makes a repeat call do nothing. With disposing False, no table is touched.
		If Not Me.disposedValue Then
			If disposing Then
				If _ArtDuplicati IsNot Nothing Then
					_ArtDuplicati.Dispose()
					_ArtDuplicati = Nothing
				End If
				If _ArtNonTrovati IsNot Nothing Then
					_ArtNonTrovati.Dispose()
					_ArtNonTrovati = Nothing
				End If
				If _ArtSenzaCosto IsNot Nothing Then
					_ArtSenzaCosto.Dispose()
					_ArtSenzaCosto = Nothing
				End If
				If _ArtNonOrdinabili IsNot Nothing Then
					_ArtNonOrdinabili.Dispose()
					_ArtNonOrdinabili = Nothing
				End If
				If _ArtNonAttivi IsNot Nothing Then
					_ArtNonAttivi.Dispose()
					_ArtNonAttivi = Nothing
				End If
				If _ArtQtaOrdZero IsNot Nothing Then
					_ArtQtaOrdZero.Dispose()
					_ArtQtaOrdZero = Nothing
				End If
				If _ArtQtaOrdMax IsNot Nothing Then
					_ArtQtaOrdMax.Dispose()
					_ArtQtaOrdMax = Nothing
				End If
				If _ArtNonInArchivio IsNot Nothing Then
					_ArtNonInArchivio.Dispose()
					_ArtNonInArchivio = Nothing
				End If
			End If
		End If
		Me.disposedValue = True
	End Sub

	' Codice aggiunto da Visual Basic per implementare in modo corretto il modello Disposable.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Non modificare questo codice. Inserire il codice di pulitura in Dispose(Boolean disposing).
		Dispose(True)
		' A finalizer has no more work once the tables have been released here.
		GC.SuppressFinalize(Me)
	End Sub

#End Region


End Class
