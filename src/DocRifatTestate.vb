Imports Sydadex.Base.Enumerati
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared

''' <summary>
''' Reads and writes document header rows over one SQL Server connection that the constructor opens
''' and that Dispose closes. Reads go through the view, both for single rows (GetItem) and for
''' tables (ItemList). Inserts, updates and deletes go through stored procedures that exchange the
''' row timestamp, so the TimeStamp returned by GetItem, AddItem or UpdItem is what the next UpdItem
''' or DelItem must carry. Paging pairs GetPageCount with GetPageIDs under the same filter, and the
''' IDs returned are keys for GetItem. The FatturaPA methods move a document's transmission state
''' with direct UPDATE statements, apart from the save path, while CheckItem validates a header
''' before it is saved.
''' </summary>
Public Class DocRifatTestate
	Implements IDisposable

#Region "Structures"

    ''' <summary>
    ''' In-memory copy of one header row. Being a value type, it is taken ByRef by AddItem and
    ''' UpdItem so they can write ID, TimeStamp and Numero back to the caller's copy. One created
    ''' with New but without SetDefault has IDs of 0 and Data of DateTime.MinValue, which the -1 and
    ''' 1900-01-01 checks in CheckItem do not match.
    ''' </summary>
    Public Structure DocRifatTestata
        Public ID As Long
        Public IDPV As Integer
        Public IDFornitore As Integer
        Public IDClienteFatt As Integer
        Public IDSchemaPagClienteFatt As Integer

        ''' <summary>
        ''' The transmission fields are changed only by the FatturaPA methods of this class; AddItem
        ''' and UpdItem do not send them to their stored procedures.
        ''' </summary>
        Public FatturaPA_CodStatoTrasm As FatturaPA_StatoTrasm
        Public FatturaPA_NoteTrasm As String
        Public FatturaPA_ProgressivoInvio As String
        Public FatturaPA_ProgressivoPortale As String
        Public FatturaPA_IdentificativoSDI As String

        Public CodTipo As Tipo
        Public Numero As String
        Public Suffisso As String
        Public Data As DateTime

        Public SubTotCostoAggVal As Decimal
        Public SubTotCostoAggPerc As Decimal
        Public SubTotScontoVal As Decimal
        Public SubTotScontoPerc As Decimal
        Public ValCostiScontiSubTot As Decimal
        Public SpeseTrasportoVal As Decimal
        Public SpeseTrasportoPerc As Decimal
        Public SpeseTrasportoIVA As Decimal
        Public SpeseTrasportoCodIVA As String
        Public Imponibile As Decimal
        Public Imposta As Decimal

        Public IsDocRif As Boolean
        Public Nota As String

        ''' <summary>
        ''' Row version read from TimeStampCol; Nothing until GetItem or AddItem fills it, then
        ''' passed back as the original timestamp to the update and delete procedures.
        ''' </summary>
        Public TimeStamp As Object

        ''' <summary>
        ''' Filled by GetItem from the view's CodPagato column.
        ''' </summary>
        Public Pagato As Short

        Public DescrTipo As String

        Public IDDocRifatTestataImport As Long

        ''' <summary>
        ''' Referenced document IDs as strings; GetItem fills it by splitting the view column on
        ''' "|".
        ''' </summary>
        Public IDsDocRif As String()

        Public FatturaPA_DescrStatoTrasm As String

        ''' <summary>
        ''' Puts every field into its "not set" state: IDs -1, empty strings, zero amounts and the
        ''' 1900-01-01 date, which CheckItem reads as missing values.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.IDPV = -1
            Me.IDFornitore = -1
            Me.IDClienteFatt = -1
            Me.IDSchemaPagClienteFatt = -1

            Me.FatturaPA_CodStatoTrasm = FatturaPA_StatoTrasm.Nessuno
            Me.FatturaPA_NoteTrasm = String.Empty
            Me.FatturaPA_ProgressivoInvio = String.Empty
            Me.FatturaPA_ProgressivoPortale = String.Empty
            Me.FatturaPA_IdentificativoSDI = String.Empty

            Me.CodTipo = Tipo.DDT
            Me.Numero = String.Empty
            Me.Suffisso = String.Empty
            Me.Data = New DateTime(1900, 1, 1)

            Me.SubTotCostoAggVal = 0
            Me.SubTotCostoAggPerc = 0
            Me.SubTotScontoVal = 0
            Me.SubTotScontoPerc = 0
            Me.ValCostiScontiSubTot = 0
            Me.SpeseTrasportoVal = 0
            Me.SpeseTrasportoPerc = 0
            Me.SpeseTrasportoIVA = 0
            Me.SpeseTrasportoCodIVA = String.Empty
            Me.Imponibile = 0
            Me.Imposta = 0

            Me.IsDocRif = False
            Me.Nota = String.Empty

            Me.TimeStamp = Nothing
            Me.Pagato = 0

            Me.DescrTipo = String.Empty

            Me.IDDocRifatTestataImport = -1

            ' An empty array rather than Nothing, so callers can read Length without a null check.
            Me.IDsDocRif = {}

            Me.FatturaPA_DescrStatoTrasm = String.Empty
        End Sub
    End Structure

#End Region

#Region "Enums"

    ''' <summary>
    ''' Stored as Short; the write paths send it as its number through ToString("D"), so FatturaDiff
    ''' goes out as "2".
    ''' </summary>
    Public Enum Tipo As Short
        Nessuno = 0
        DDT = 1
        FatturaDiff = 2
    End Enum

    ''' <summary>
    ''' Outcome of CheckItem; only the first failing check is reported.
    ''' </summary>
    Public Enum CheckItemResult
        OK
        TipoObbligatorio
        NumeroDocumentoObbligatorio
        DataObbligatoria
        ClienteFattObbligatorio
        PuntoVenditaObbligatorio
        FornitoreObbligatorio
        ModalitaPagamentoObbligatoria
        ImponibileOltreLimite
        ImpostaOltreLimite
    End Enum

#End Region

#Region "Fields"

    ''' <summary>
    ''' Writes and single-value reads use the table, while GetItem and ItemList use the view, which
    ''' adds lookup columns such as DescrPV, DescrTipo and IDsDocRif.
    ''' </summary>
    Public Const TableName As String = "DocRifatTestata"
    Public Const ViewName As String = "viewDocRifatTestata"
    Public Const TableField_ID As String = "IDDocRifatTestata"
    Public Const TableField_IDPV As String = "IDPV"
    Public Const TableField_IDFornitore As String = "IDFornitore"
    Public Const TableField_IDClienteFatt As String = "IDClienteFatt"
    Public Const TableField_IDSchemaPagClienteFatt As String = "IDSchemaPagClienteFatt"
    Public Const TableField_FatturaPA_CodStatoTrasm As String = "FatturaPA_CodStatoTrasm"
    Public Const TableField_FatturaPA_NoteTrasm As String = "FatturaPA_NoteTrasm"
    Public Const TableField_FatturaPA_ProgressivoInvio As String = "FatturaPA_ProgressivoInvio"
    Public Const TableField_FatturaPA_ProgressivoPortale As String = "FatturaPA_ProgressivoPortale"
    Public Const TableField_FatturaPA_IdentificativoSDI As String = "FatturaPA_IdentificativoSDI"
    Public Const TableField_CodTipo As String = "CodTipo"
    Public Const TableField_Numero As String = "Numero"
    Public Const TableField_Suffisso As String = "Suffisso"
    Public Const TableField_Data As String = "Data"
    Public Const TableField_SubTotCostoAggVal As String = "SubTotCostoAggVal"
    Public Const TableField_SubTotCostoAggPerc As String = "SubTotCostoAggPerc"
    Public Const TableField_SubTotScontoVal As String = "SubTotScontoVal"
    Public Const TableField_SubTotScontoPerc As String = "SubTotScontoPerc"
    Public Const TableField_ValCostiScontiSubTot As String = "ValCostiScontiSubTot"
    Public Const TableField_SpeseTrasportoVal As String = "SpeseTrasportoVal"
    Public Const TableField_SpeseTrasportoPerc As String = "SpeseTrasportoPerc"
    Public Const TableField_SpeseTrasportoIVA As String = "SpeseTrasportoIVA"
    Public Const TableField_SpeseTrasportoCodIVA As String = "SpeseTrasportoCodIVA"
    Public Const TableField_Imponibile As String = "Imponibile"
    Public Const TableField_Imposta As String = "Imposta"
    Public Const TableField_FLIsDocRif As String = "FLIsDocRif"
    Public Const TableField_Nota As String = "Nota"
    Public Const TableField_TimeStampCol As String = "TimeStampCol"
    ''' <summary>
    ''' Not a stored column: ItemList adds it as a computed DataTable column.
    ''' </summary>
    Public Const TableField_Totale As String = "Totale"
    Public Const TableField_CodPV As String = "CodPV"
    Public Const TableField_DescrPV As String = "DescrPV"
    Public Const TableField_CodFornitore As String = "CodFornitore"
    Public Const TableField_DescrFornitore As String = "DescrFornitore"
    Public Const TableField_ClienteFattRagioneSociale As String = "ClienteFattRagioneSociale"
    Public Const TableField_ClienteFattPartitaIVA As String = "ClienteFattPartitaIVA"
    Public Const TableField_ClienteFattCodiceFiscale As String = "ClienteFattCodiceFiscale"
    Public Const TableField_Cliente_FatturaPA_CodTipo As String = "Cliente_FatturaPA_CodTipo"
    Public Const TableField_CodPagato As String = "CodPagato"
    Public Const TableField_DescrTipo As String = "DescrTipo"
    Public Const TableField_DescrStato As String = "DescrStato"
    Public Const TableField_IDsDocRif As String = "IDsDocRif"
    Public Const TableField_FatturaPA_DescrStatoTrasm As String = "FatturaPA_DescrStatoTrasm"

    ''' <summary>
    ''' Grid captions; vbCrLf splits the longer ones onto two header lines.
    ''' </summary>
    Public Const CaptionField_DescrTipo As String = "Tipo"
    Public Const CaptionField_CodPV As String = "Codice" & vbCrLf & "Punto Vendita"
    Public Const CaptionField_DescrPV As String = "Descrizione" & vbCrLf & "Punto Vendita"
    Public Const CaptionField_CodFornitore As String = "Codice" & vbCrLf & "Fornitore"
    Public Const CaptionField_DescrFornitore As String = "Descrizione" & vbCrLf & "Fornitore"
    Public Const CaptionField_ClienteFattRagioneSociale As String = "Cliente" & vbCrLf & "Ragione Sociale"
    Public Const CaptionField_ClienteFattPartitaIVA As String = "Cliente" & vbCrLf & "Partita I.V.A."
    Public Const CaptionField_ClienteFattCodiceFiscale As String = "Cliente" & vbCrLf & "Codice Fiscale"
    Public Const CaptionField_Numero As String = "Numero"
    Public Const CaptionField_Suffisso As String = "Suffisso"
    Public Const CaptionField_Data As String = "Data"
    Public Const CaptionField_DescrStato As String = "Stato"
    Public Const CaptionField_Imponibile As String = "Imponibile"
    Public Const CaptionField_Imposta As String = "Imposta"
    Public Const CaptionField_Totale As String = "Totale"
    Public Const CaptionField_Nota As String = "Nota"
    Public Const CaptionField_CodPagato As String = "Pagato"

#End Region

#Region "Fatturazione Pubblica Amministrazione"

    ''' <summary>
    ''' Records a transmission attempt: sets the state code as its number and the send progressive,
    ''' and clears the notes, while the portal progressive and SDI identifier keep their values.
    ''' </summary>
    Public Sub FatturaPA_SetInfoTrasmissione(IDDocRifatTestata As Long, CodStatoTrasm As FatturaPA_StatoTrasm, ProgressivoInvio As String)
        Dim MSSqlServer As New MSSqlServer()
        Dim SQL As String = "UPDATE DocRifatTestata SET FatturaPA_CodStatoTrasm = {1}, FatturaPA_ProgressivoInvio = '{2}', FatturaPA_NoteTrasm = ''" _
            & " WHERE IDDocRifatTestata = {0}"
        ' Single quotes are doubled so the value stays inside its SQL literal, e.g. AB'1 is
        ' written as 'AB''1'.
        SQL = String.Format(SQL, IDDocRifatTestata, CodStatoTrasm.ToString("D"), Replace(ProgressivoInvio, "'", "''"))
        MSSqlServer.ExecuteNonQuery(SQL, Me._DBConn, 30)
    End Sub


    ''' <summary>
    ''' Returns the document to DaTrasmettere and blanks every transmission detail, so a later send
    ''' starts from empty notes, progressives and SDI identifier.
    ''' </summary>
    Public Sub FatturaPA_ImpostaDaTrasmettere(IDDocRifatTestata As Long)
        Dim MSSqlServer As New MSSqlServer()
        Dim SQL As String = "UPDATE DocRifatTestata SET FatturaPA_CodStatoTrasm = {1}, FatturaPA_NoteTrasm = ''" &
            ", FatturaPA_ProgressivoInvio = '', FatturaPA_ProgressivoPortale = '', FatturaPA_IdentificativoSDI = ''" &
            " WHERE IDDocRifatTestata = {0}"
        SQL = String.Format(SQL, IDDocRifatTestata, FatturaPA_StatoTrasm.DaTrasmettere.ToString("D"))
        MSSqlServer.ExecuteNonQuery(SQL, Me._DBConn, 30)
    End Sub


    ''' <summary>
    ''' Marks a validation failure as ErroreTrasm with a note and leaves the progressives and SDI
    ''' identifier untouched.
    ''' </summary>
    Public Sub FatturaPA_SetErroreValidazione(IDDocRifatTestata As Long, DescrErrore As String)
        ' Besides supplying default text, this keeps DescrErrore non-null for the String.Replace
        ' call below.
        If String.IsNullOrEmpty(DescrErrore) Then DescrErrore = "Errore Validazione File XML"
        Dim MSSqlServer = New MSSqlServer()
        Dim SQL = "UPDATE DocRifatTestata SET" &
                " FatturaPA_CodStatoTrasm = {1}, FatturaPA_NoteTrasm = '{2}'" &
                " WHERE IDDocRifatTestata = {0}"
        SQL = String.Format(SQL, IDDocRifatTestata, FatturaPA_StatoTrasm.ErroreTrasm.ToString("D"), DescrErrore.Replace("'", "''"))
        MSSqlServer.ExecuteNonQuery(SQL, Me._DBConn, 30)
    End Sub

    ''' <summary>
    ''' Stores only the portal progressive; the state code is not changed.
    ''' </summary>
    Public Sub FatturaPA_SetInfoPortale(IDDocRifatTestata As Long, ProgressivoPortale As String)
        Dim MSSQLServer As New MSSqlServer()
        Dim SQL As String = "UPDATE DocRifatTestata SET FatturaPA_ProgressivoPortale = '{1}'" &
            " WHERE IDDocRifatTestata = {0}"
        SQL = String.Format(SQL, IDDocRifatTestata, Replace(ProgressivoPortale, "'", "''"))
        MSSqlServer.ExecuteNonQuery(SQL, Me._DBConn, 30)
    End Sub

    ''' <summary>
    ''' Stores the SDI identifier and notes and sets ErroreTrasm. SetWarningSDI and SetTrasmOK run
    ''' the same update and differ only in the state code they write.
    ''' </summary>
    Public Sub FatturaPA_SetErroreSDI(IDDocRifatTestata As Long, IdentificativoSDI As String, NoteTrasm As String)
        Dim MSSQLServer As New MSSqlServer()
        Dim SQL As String = "UPDATE DocRifatTestata SET" &
            " FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3}" &
            " WHERE IDDocRifatTestata = {0}"
        SQL = String.Format(SQL, IDDocRifatTestata, Replace(IdentificativoSDI, "'", "''"), Replace(NoteTrasm, "'", "''"), FatturaPA_StatoTrasm.ErroreTrasm.ToString("D"))
        MSSQLServer.ExecuteNonQuery(SQL, Me._DBConn, 30)
    End Sub

    ''' <summary>
    ''' Same update as FatturaPA_SetErroreSDI, writing the WarningSDI state.
    ''' </summary>
    Public Sub FatturaPA_SetWarningSDI(IDDocRifatTestata As Long, IdentificativoSDI As String, NoteTrasm As String)
        Dim MSSQLServer As New MSSqlServer()
        Dim SQL As String = "UPDATE DocRifatTestata SET" &
            " FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3}" &
            " WHERE IDDocRifatTestata = {0}"
        SQL = String.Format(SQL, IDDocRifatTestata, Replace(IdentificativoSDI, "'", "''"), Replace(NoteTrasm, "'", "''"), FatturaPA_StatoTrasm.WarningSDI.ToString("D"))
        MSSQLServer.ExecuteNonQuery(SQL, Me._DBConn, 30)
    End Sub

    ''' <summary>
    ''' Same update as FatturaPA_SetErroreSDI, writing the OK state.
    ''' </summary>
    Public Sub FatturaPA_SetTrasmOK(IDDocRifatTestata As Long, IdentificativoSDI As String, NoteTrasm As String)
        Dim MSSQLServer As New MSSqlServer()
        Dim SQL As String = "UPDATE DocRifatTestata SET" &
            " FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3}" &
            " WHERE IDDocRifatTestata = {0}"
        SQL = String.Format(SQL, IDDocRifatTestata, Replace(IdentificativoSDI, "'", "''"), Replace(NoteTrasm, "'", "''"), FatturaPA_StatoTrasm.OK.ToString("D"))
        MSSQLServer.ExecuteNonQuery(SQL, Me._DBConn, 30)
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' Counts matching rows on the table, not the view, so Filter may name only table columns; it
    ''' is raw SQL placed after WHERE. The page count is rounded up: 45 rows at 20 per page gives 45
    ''' \ 20 = 2, remainder 5, so 3. Zero rows gives 0 without dividing, and MaxPageRows must be
    ''' positive whenever a row matches.
    ''' </summary>
    Public Function GetPageCount(MaxPageRows As Integer, Optional Filter As String = Nothing) As Integer
        Dim SQL As String
        SQL = "SELECT COUNT(*) FROM DocRifatTestata"
        If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.DBDatasync, "DocRifatTestata.GetPageCount: '" & SQL & "'", Nothing, Nothing)
        Dim PageCount As Integer = 0
        ' The scalar result is converted implicitly to Integer.
        Dim DocRifCount As Integer = New MSSqlServer().ExecuteScalar(SQL, Me._DBConn)
        If DocRifCount > 0 Then
            PageCount = DocRifCount \ MaxPageRows
            If DocRifCount Mod MaxPageRows <> 0 Then PageCount += 1
        End If
        Return PageCount
    End Function

    ''' <summary>
    ''' Returns one 1-based page of IDs as strings, in Sort order (Data DESC when none is given).
    ''' Rows are numbered with ROW_NUMBER after Filter is applied, so numbering counts only matching
    ''' rows. Page 3 at 20 rows gives StartRow 41 and EndRow 60. A page past the end returns an
    ''' empty array.
    ''' </summary>
    Function GetPageIDs(PageNumber As Integer, MaxPageRows As Integer, Optional Filter As String = Nothing, Optional Sort As String = Nothing) As String()
        ' Declared with upper bound -1, i.e. empty; each row read grows it by one element.
        Dim PageIDs(-1) As String
        If String.IsNullOrEmpty(Sort) Then Sort = "Data DESC"
        Dim SQL As String = String.Format("SELECT IDDocRifatTestata, ROW_NUMBER() OVER (ORDER BY {0}) AS RowNum FROM DocRifatTestata", Sort)
        If Not String.IsNullOrEmpty(Filter) Then SQL &= " WHERE " & Filter
        Dim StartRow As Integer = MaxPageRows * (PageNumber - 1) + 1
        Dim EndRow As Integer = StartRow + MaxPageRows - 1
        ' The CTE is needed because RowNum cannot be filtered in the same SELECT that computes it.
        SQL = String.Format("WITH tmp AS ({0}) SELECT IDDocRifatTestata FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum", SQL, StartRow, EndRow)
        Log.WriteLog(Log.LevelType.Debug, Log.LoggerType.DBDatasync, "DocRifatTestata.GetPageIDs: '" & SQL & "'", Nothing, Nothing)
        Using Rows As SqlClient.SqlDataReader = New MSSqlServer().ExecuteReader(SQL, Me._DBConn, CommandBehavior.SingleResult, 360)
            Do While Rows.Read
                ReDim Preserve PageIDs(PageIDs.GetUpperBound(0) + 1)
                PageIDs(PageIDs.GetUpperBound(0)) = Rows.Item(TableField_ID).ToString
            Loop
        End Using
        Return PageIDs
    End Function

    ''' <summary>
    ''' Reads Numero and converts it to Long, so the stored value must hold only digits for the
    ''' conversion to succeed.
    ''' </summary>
    Public Function GetNumeroDocTestata(IDDocRifatTestata As Long) As Long
        Dim MSSQLServer As New MSSqlServer()
        Dim SQL As String = String.Format("SELECT Numero FROM {0} WHERE IDDocRifatTestata = {1}", TableName, IDDocRifatTestata)
        Return CType(MSSQLServer.ExecuteScalar(SQL, Me._DBConn), Long)
    End Function

    ''' <summary>
    ''' Loads one header from the view. When no row matches, the item returned still carries its
    ''' SetDefault values, with ID -1, which is how callers can tell it was not found. Text fields
    ''' are trimmed except Numero and Nota, which are kept exactly as read. IsDocRif is not read
    ''' here and stays False.
    ''' </summary>
    Public Function GetItem(IDDocRifatTestata As Long) As DocRifatTestata
        Dim SQL As String = String.Format("SELECT * FROM {0} WHERE IDDocRifatTestata = {1}", ViewName, IDDocRifatTestata)
        Dim MSSqlServer As New MSSqlServer()
        ' SingleRow lets the provider stop after the first row; the reader is closed explicitly
        ' below, not through Using.
        Dim Data As SqlClient.SqlDataReader = MSSqlServer.ExecuteReader(SQL, Me._DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow, 360)
        Dim Item As New DocRifatTestata
        Item.SetDefault()

        If Data.Read Then
            ' Assigned through implicit conversion from the reader's object value.
            Item.ID = Data.Item(TableField_ID)
            Item.IDPV = CType(Data.Item(TableField_IDPV), Integer)
            Item.IDFornitore = CType(Data.Item(TableField_IDFornitore), Integer)
            Item.IDClienteFatt = CType(Data.Item(TableField_IDClienteFatt), Integer)
            Item.IDSchemaPagClienteFatt = CType(Data.Item(TableField_IDSchemaPagClienteFatt), Integer)
            Item.FatturaPA_CodStatoTrasm = CType(Data.Item(TableField_FatturaPA_CodStatoTrasm), FatturaPA_StatoTrasm)
            Item.FatturaPA_NoteTrasm = Data.Item(TableField_FatturaPA_NoteTrasm).ToString.Trim
            Item.FatturaPA_ProgressivoInvio = Data.Item(TableField_FatturaPA_ProgressivoInvio).ToString.Trim
            Item.FatturaPA_ProgressivoPortale = Data.Item(TableField_FatturaPA_ProgressivoPortale).ToString.Trim
            Item.FatturaPA_IdentificativoSDI = Data.Item(TableField_FatturaPA_IdentificativoSDI).ToString.Trim
            Item.CodTipo = CType(Data.Item(TableField_CodTipo), Tipo)
            Item.Numero = Data.Item(TableField_Numero).ToString
            Item.Suffisso = Data.Item(TableField_Suffisso).ToString.Trim
            Item.Data = Data.Item(TableField_Data)
            Item.SubTotCostoAggVal = Data.Item(TableField_SubTotCostoAggVal)
            Item.SubTotCostoAggPerc = Data.Item(TableField_SubTotCostoAggPerc)
            Item.SubTotScontoVal = Data.Item(TableField_SubTotScontoVal)
            Item.SubTotScontoPerc = Data.Item(TableField_SubTotScontoPerc)
            Item.ValCostiScontiSubTot = Data.Item(TableField_ValCostiScontiSubTot)
            Item.SpeseTrasportoVal = Data.Item(TableField_SpeseTrasportoVal)
            Item.SpeseTrasportoPerc = Data.Item(TableField_SpeseTrasportoPerc)
            Item.SpeseTrasportoIVA = Data.Item(TableField_SpeseTrasportoIVA)
            Item.SpeseTrasportoCodIVA = Data.Item(TableField_SpeseTrasportoCodIVA).ToString.Trim
            Item.Imponibile = Data.Item(TableField_Imponibile)
            Item.Imposta = Data.Item(TableField_Imposta)
            Item.Nota = Data.Item(TableField_Nota).ToString
            Item.TimeStamp = Data.Item(TableField_TimeStampCol)
            Item.Pagato = CType(Data.Item(TableField_CodPagato), Short)
            Item.DescrTipo = Data.Item(TableField_DescrTipo).ToString.Trim
            Item.FatturaPA_DescrStatoTrasm = Data.Item(TableField_FatturaPA_DescrStatoTrasm).ToString.Trim
            ' The view column is pipe separated, e.g. "12|34" becomes {"12","34"}; an empty value
            ' leaves the default empty array.
            Dim IDsDocRif As String = Data.Item(TableField_IDsDocRif).ToString.Trim
            If Not String.IsNullOrEmpty(IDsDocRif) Then
                Item.IDsDocRif = IDsDocRif.Split("|")
            End If
        End If
        Data.Close()

        Return Item
    End Function

    ''' <summary>
    ''' Inserts through uspInsDocRifatTestata; the constructor names the timestamp and ID outputs so
    ''' their values come back through TimeStampFieldValue and IDFieldValue. ParamNames and
    ''' ParamValues are paired by position, so a parameter must be added at the same index in both
    ''' arrays.
    ''' </summary>
    Public Sub AddItem(ByRef Item As DocRifatTestata)
        Dim Params As New SqlDBStoredProc("uspInsDocRifatTestata", "@TimeStampCol", "@IDDocRifatTestata")
        Params.ParamNames = {"@IDPV", "@IDFornitore", "@IDClienteFatt", "@IDSchemaPagClienteFatt",
                             "@CodTipo", "@Numero", "@Suffisso", "@Data",
                             "@SubTotCostoAggVal", "@SubTotCostoAggPerc", "@SubTotScontoVal", "@SubTotScontoPerc", "@ValCostiScontiSubTot",
                             "@SpeseTrasportoVal", "@SpeseTrasportoPerc", "@SpeseTrasportoIVA", "@SpeseTrasportoCodIVA",
                             "@Imponibile", "@Imposta", "@Nota",
                             "@TimeStampCol", "@IDDocRifatTestata"}
        ' Nothing and -1 are only the starting values of the two output parameters.
        Params.ParamValues = {Item.IDPV, Item.IDFornitore, Item.IDClienteFatt, Item.IDSchemaPagClienteFatt,
                              Item.CodTipo.ToString("D"), Item.Numero, Item.Suffisso, Item.Data,
                              Item.SubTotCostoAggVal, Item.SubTotCostoAggPerc, Item.SubTotScontoVal, Item.SubTotScontoPerc, Item.ValCostiScontiSubTot,
                              Item.SpeseTrasportoVal, Item.SpeseTrasportoPerc, Item.SpeseTrasportoIVA, Item.SpeseTrasportoCodIVA,
                              Item.Imponibile, Item.Imposta, Item.Nota,
                              Nothing, -1}
        Dim MSSqlServer As New MSSqlServer()
        MSSqlServer.ExecStoredProcedure(Params, Me._DBConn, ReturnValueType.None, 360)
        ' These write-backs reach the caller because Item is ByRef; without them a following
        ' UpdItem or DelItem would send ID -1 and a null timestamp.
        Item.ID = CLng(Params.IDFieldValue)
        Item.TimeStamp = Params.TimeStampFieldValue
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DBDatasync, String.Format("Insert testata DocRifat ID:{0} IDFornitore:{1} IDCliente:{2} IDPV:{3} Numero:{4} Data:{5:dd/MM/yyyy} CodTipo:{6}", Item.ID, Item.IDFornitore, Item.IDClienteFatt, Item.IDPV, Item.Numero, Item.Data, Item.CodTipo.ToString("D")), Nothing, Nothing)
        ' The Numero sent in is replaced by the stored value, read back as a Long, so leading
        ' zeros are lost: "007" comes back as "7".
        If Item.CodTipo = Tipo.FatturaDiff Then
            'Determina Numero impostato dal trigger on insert
            Item.Numero = Me.GetNumeroDocTestata(Item.ID).ToString
        End If
    End Sub

    Public Sub UpdItem(ByRef Item As DocRifatTestata)
        Dim Params As New SqlDBStoredProc("uspUpdDocRifatTestata", "@TimeStampCol", Nothing)
        Params.ParamNames = {"@IDDocRifatTestata", "@IDPV", "@IDFornitore", "@IDClienteFatt", "@IDSchemaPagClienteFatt",
                             "@CodTipo", "@Numero", "@Suffisso", "@Data",
                             "@SubTotCostoAggVal", "@SubTotCostoAggPerc", "@SubTotScontoVal", "@SubTotScontoPerc", "@ValCostiScontiSubTot",
                             "@SpeseTrasportoVal", "@SpeseTrasportoPerc", "@SpeseTrasportoIVA", "@SpeseTrasportoCodIVA",
                             "@Imponibile", "@Imposta", "@Nota",
                             "@OriginalTimeStampCol", "@TimeStampCol"}
        Params.ParamValues = {Item.ID, Item.IDPV, Item.IDFornitore, Item.IDClienteFatt, Item.IDSchemaPagClienteFatt,
                              Item.CodTipo.ToString("D"), Item.Numero, Item.Suffisso, Item.Data,
                              Item.SubTotCostoAggVal, Item.SubTotCostoAggPerc, Item.SubTotScontoVal, Item.SubTotScontoPerc, Item.ValCostiScontiSubTot,
                              Item.SpeseTrasportoVal, Item.SpeseTrasportoPerc, Item.SpeseTrasportoIVA, Item.SpeseTrasportoCodIVA,
                              Item.Imponibile, Item.Imposta, Item.Nota,
                              Item.TimeStamp, Nothing}
        Dim MSSqlServer As New MSSqlServer()
        MSSqlServer.ExecStoredProcedure(Params, Me._DBConn, ReturnValueType.None, 360)
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DBDatasync, String.Format("Update testata DocRifat ID:{0} IDFornitore:{1} IDCliente:{2} IDPV:{3} Numero:{4} Data:{5:dd/MM/yyyy} CodTipo:{6}", Item.ID, Item.IDFornitore, Item.IDClienteFatt, Item.IDPV, Item.Numero, Item.Data, Item.CodTipo.ToString("D")), Nothing, Nothing)
        ' Storing the new timestamp lets a second UpdItem or a DelItem on the same Item pass the
        ' current row version.
        Item.TimeStamp = Params.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Deletes by ID together with the held timestamp. Item is ByVal because nothing is written
    ''' back, and the log line is written only after the procedure call returns.
    ''' </summary>
    Public Sub DelItem(Item As DocRifatTestata)
        Dim Params As New SqlDBStoredProc("uspDelDocRifatTestata", Nothing, Nothing)
        Params.ParamNames = {"@IDDocRifatTestata", "@TimeStampCol"}
        Params.ParamValues = {Item.ID, Item.TimeStamp}
        Dim MSSqlServer As New MSSqlServer()
        MSSqlServer.ExecStoredProcedure(Params, Me._DBConn, ReturnValueType.None, 360)
        Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DBDatasync, String.Format("Delete testata DocRifat ID:{0}", Item.ID), Nothing, Nothing)
    End Sub

    ''' <summary>
    ''' Builds a SELECT on the view from the requested columns (all columns when none are given),
    ''' then appends Filter after WHERE and Sort after ORDER BY as raw SQL. Either one is skipped
    ''' when it is Nothing or only whitespace.
    ''' </summary>
    Public Function ItemList(Optional Fields As String() = Nothing, _
                         Optional Filter As String = Nothing, _
                         Optional Sort As String = Nothing) As DataTable
        Dim SQL As String = "SELECT {0} FROM {1}"
        If (Fields Is Nothing OrElse Fields.Length = 0) Then SQL = String.Format(SQL, "*", ViewName) Else SQL = String.Format(SQL, String.Join(",", Fields), ViewName)
        If (Not (Filter Is Nothing) AndAlso Not Filter.Trim.Equals(String.Empty)) Then SQL &= " WHERE " & Filter
        If (Not (Sort Is Nothing) AndAlso Not Sort.Trim.Equals(String.Empty)) Then SQL &= " ORDER BY " & Sort
        Dim DocTable As DataTable = New MSSqlServer().GetDataTable(SQL, Me._DBConn, TableField_ID, 360, Nothing)
        ' Totale can be computed only when both source columns were selected, e.g. Fields
        ' {"Numero","Imponibile"} yields no Totale column.
        If DocTable.Columns.Contains(TableField_Imponibile) AndAlso DocTable.Columns.Contains(TableField_Imposta) Then
            ' An expression column, so Totale follows any later change to Imponibile or Imposta in
            ' the returned table.
            DocTable.Columns.Add(New DataColumn(TableField_Totale, GetType(Decimal), String.Concat(TableField_Imponibile, " + ", TableField_Imposta)))
        End If
        Return DocTable
    End Function

    ''' <summary>
    ''' Runs checks in a fixed order and returns the first failure: Numero (only when
    ''' NumDocRequired), type, date, store, invoiced customer, supplier, payment scheme for deferred
    ''' invoices, then the two amount limits.
    ''' </summary>
    Public Function CheckItem(ByRef Item As DocRifatTestata, NumDocRequired As Boolean, Optional IDClienteFattGenerico As Integer = -1, Optional IDClienteFattEComm As Integer = -1) As CheckItemResult
        If NumDocRequired AndAlso String.IsNullOrEmpty(Item.Numero) Then Return CheckItemResult.NumeroDocumentoObbligatorio
        If Item.CodTipo = Tipo.Nessuno Then Return CheckItemResult.TipoObbligatorio

        ' Compares against the same 1900-01-01 value SetDefault assigns.
        If Item.Data = (New DateTime(1900, 1, 1)) Then Return CheckItemResult.DataObbligatoria
        If Item.IDPV = -1 Then Return CheckItemResult.PuntoVenditaObbligatorio
        If Item.IDClienteFatt = -1 Then Return CheckItemResult.ClienteFattObbligatorio
        ' The -1 tests match the SetDefault values, so an ID of 0 passes.
        If Item.IDFornitore = -1 Then Return CheckItemResult.FornitoreObbligatorio

        'Se fattura Differita devo specificare la modalità di pagamento
        If Item.CodTipo = Tipo.FatturaDiff AndAlso Item.IDSchemaPagClienteFatt = -1 Then Return CheckItemResult.ModalitaPagamentoObbligatoria

        'Se i totali escono dai limiti ammessi
        If Item.Imponibile > 9999999999999.99 Then Return CheckItemResult.ImponibileOltreLimite
        ' Only upper bounds are checked: an Imponibile above 9,999,999,999,999.99 or an Imposta
        ' above 9,999,999.99 fails, while negative amounts pass.
        If Item.Imposta > 9999999.99 Then Return CheckItemResult.ImpostaOltreLimite

        Return CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Splits the referenced IDs into two lists at the 999000000000000000 threshold, then passes
    ''' both lists, comma joined, to uspCheckDocRifatRifConsistence. An input that is Nothing or
    ''' empty makes no database call, and a non-numeric entry makes Long.Parse throw before the
    ''' procedure runs.
    ''' </summary>
    Public Sub CheckDocRifConsistence(IDsDocRif As String())
        If IDsDocRif Is Nothing OrElse IDsDocRif.Length = 0 Then Exit Sub

        Dim IDsDocRifTestateElab(-1) As String
        Dim IDsDocRifElabGruppoImporto(-1) As String
        Dim IDDocAcqTestata As Long
        For Each IDDocRif As String In IDsDocRif
            IDDocAcqTestata = Long.Parse(IDDocRif)
            ' E.g. "123" goes to the first list unchanged, while "999000000000000042" goes to the
            ' second list as "42" once the threshold is subtracted.
            If IDDocAcqTestata < 999000000000000000 Then
                'ID DDT
                ReDim Preserve IDsDocRifTestateElab(IDsDocRifTestateElab.GetUpperBound(0) + 1)
                IDsDocRifTestateElab(IDsDocRifTestateElab.GetUpperBound(0)) = IDDocRif
            Else
                'ID ElabGruppoImporto
                ReDim Preserve IDsDocRifElabGruppoImporto(IDsDocRifElabGruppoImporto.GetUpperBound(0) + 1)
                IDsDocRifElabGruppoImporto(IDsDocRifElabGruppoImporto.GetUpperBound(0)) = (IDDocAcqTestata - 999000000000000000).ToString
            End If
        Next
        Dim Params As New SqlDBStoredProc("uspCheckDocRifatRifConsistence", Nothing, Nothing)
        Params.ParamNames = {"@IDsDocRifatTestate", "@IDsDocAcqTestata"}
        ' Order follows ParamNames: the first list goes to @IDsDocRifatTestate and the offset list
        ' to @IDsDocAcqTestata. A list with no entries is sent as an empty string.
        Params.ParamValues = {String.Join(",", IDsDocRifTestateElab), String.Join(",", IDsDocRifElabGruppoImporto)}
        Dim MSSqlServer As New MSSqlServer()
        MSSqlServer.ExecStoredProcedure(Params, Me._DBConn, ReturnValueType.None, 360)
    End Sub

    ''' <summary>
    ''' Sets FLIsDocRif only while it is still 0 and returns True when a row changed. Only the first
    ''' call for an ID therefore returns True; later calls, or an unknown ID, return False.
    ''' </summary>
    Public Function CheckDocRif(IDDocRifatTestata As Long) As Boolean
        Dim MSSQLServer As New MSSqlServer()
        Dim SQL As String = String.Format("UPDATE DocRifatTestata SET FLIsDocRif = 1 WHERE IDDocRifatTestata = {0} AND FLIsDocRif = 0", IDDocRifatTestata)
        Return (MSSQLServer.ExecuteNonQuery(SQL, Me._DBConn, 30) > 0)
    End Function

#End Region

#Region "Constructor"
    ''' <summary>
    ''' Every method of the instance uses this one connection, which stays open until Dispose.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)
        Dim MSSQLServer As New MSSqlServer()
        Me._DBConn = MSSQLServer.OpenDBConn(DBParams, 400, 120)
    End Sub
#End Region

#Region "IDisposable Support"

    ''' <summary>
    ''' Closes and releases the connection only when it is open. The instance is marked disposed in
    ''' every case, so a repeated call does nothing.
    ''' </summary>
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me._disposedValue Then
            If disposing Then
                If Me._DBConn.State = ConnectionState.Open Then
                    Me._DBConn.Close()
                    Me._DBConn.Dispose()
                    Me._DBConn = Nothing
                End If
            End If
        End If
        Me._disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' The instance declares no finalizer; this call keeps the standard disposable pattern.
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' The connection shared by every query and procedure call of the instance; it is set in the
    ''' constructor and cleared in Dispose.
    ''' </summary>
    Private _DBConn As SqlClient.SqlConnection = Nothing
    Private _disposedValue As Boolean = False

#End Region

End Class
