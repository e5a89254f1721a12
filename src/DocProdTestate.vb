Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Public Class DocProdTestate
  Implements IDisposable

  ''' <summary>
  ''' Opened once in the constructor and shared by every query and procedure call below; Dispose
  ''' closes it, so no method should be called after Dispose.
  ''' </summary>
  Private _DBConn As SqlClient.SqlConnection = Nothing

#Region " Constants & Enumerators "

  ''' <summary>
  ''' TableName is queried by GetNumeroDocTestata and Count; GetItem and ItemList read ViewName
  ''' instead, because it also carries the Descr* columns.
  ''' </summary>
  Public Const TableName As String = "DocProdTestata"
  Public Const ViewName As String = "viewDocProdTestata"

  ''' <summary>
  ''' These names serve as column keys when reading rows and, with an "@" prefix, as stored
  ''' procedure parameter names, so renaming one changes both.
  ''' </summary>
  Public Const TableField_ID As String = "IDDocProdTestata"
  Public Const TableField_IDPV As String = "IDPV"
  Public Const TableField_IDRepProd As String = "IDRepProd"
  Public Const TableField_IDMagProd As String = "IDMagProd"
  Public Const TableField_IDOperatoreProd As String = "IDOperatoreProd"
  Public Const TableField_CodTipo As String = "CodTipo"
  Public Const TableField_CodStato As String = "CodStato"
  Public Const TableField_Numero As String = "Numero"
  Public Const TableField_Data As String = "Data"
  Public Const TableField_Imponibile As String = "Imponibile"
  Public Const TableField_Imposta As String = "Imposta"
  Public Const TableField_Nota As String = "Nota"
  Public Const TableField_TimeStampCol As String = "TimeStampCol"
  Public Const TableField_CodPV As String = "CodPV"
  Public Const TableField_DescrPV As String = "DescrPV"
  Public Const TableField_DescrTipo As String = "DescrTipo"
  Public Const TableField_DescrStato As String = "DescrStato"
  Public Const TableField_RagioneSocialePV As String = "RagioneSocialePV"
  Public Const TableField_PartitaIVAPV As String = "PartitaIVAPV"
  Public Const TableField_CodiceFiscalePV As String = "CodiceFiscalePV"
  Public Const TableField_IndirizzoPV As String = "IndirizzoPV"
  Public Const TableField_LocalitaPV As String = "LocalitaPV"
  Public Const TableField_IndirizzoPVSede As String = "IndirizzoPVSede"
  Public Const TableField_LocalitaPVSede As String = "LocalitaPVSede"
  Public Const TableField_DescrRepProd As String = "DescrRepProd"
  Public Const TableField_DescrMagProd As String = "DescrMagProd"
  Public Const TableField_DescrOperatoreProd As String = "DescrOperatoreProd"
  ''' <summary>
  ''' Totale is not read by GetItem; ItemList adds it to the result as a computed column.
  ''' </summary>
  Public Const TableField_Totale As String = "Totale"

  ''' <summary>
  ''' Display captions, each paired by suffix with the TableField constant of the same name.
  ''' </summary>
  Public Const CaptionField_CodPV As String = "Cod. PV"
  Public Const CaptionField_DescrPV As String = "Descr. PV"
  Public Const CaptionField_DescrTipo As String = "Tipo"
  Public Const CaptionField_DescrStato As String = "Stato"
  Public Const CaptionField_DescrRepProd As String = "Reparto"
  Public Const CaptionField_DescrMagProd As String = "Magazzino"
  Public Const CaptionField_DescrOperatoreProd As String = "Operatore"
  Public Const CaptionField_Numero As String = "Numero"
  Public Const CaptionField_Data As String = "Data"
  Public Const CaptionField_Imponibile As String = "Imponibile"
  Public Const CaptionField_Imposta As String = "Imposta"
  Public Const CaptionField_Totale As String = "Totale"

  ''' <summary>
  ''' CheckItem returns only the first rule that fails; each Description attribute holds the Italian
  ''' message text for that result.
  ''' </summary>
  Public Enum CheckItemResult

    OK = 0

    <ComponentModel.Description("La Data del Documento è obbligatoria")> _
    DataObbligatoria = 1

    <ComponentModel.Description("Il Punto Vendita è obbligatorio")> _
    IDPVObbligatorio = 2

    <ComponentModel.Description("Il Reparto Produzione è obbligatorio")> _
    IDRepProdObbligatorio = 3

    <ComponentModel.Description("Il Magazzino Produzione è obbligatorio")> _
    IDMagProdObbligatorio = 4

    <ComponentModel.Description("Il Responsabile Produzione è obbligatorio")> _
    IDOperatoreProdObbligatorio = 5

  End Enum

  Public Enum Tipo
    <ComponentModel.Description("Uscita Mag Caricamento Materie Prime")>
    UscitaMagCaricoMateriePrime = 1
    <ComponentModel.Description("Entrata Mag Scarico Materie Prime")>
    EntrataMagScaricoMateriePrime = 2
  End Enum

  ''' <summary>
  ''' Stored as Short, which is why GetItem reads CodStato with CShort. In GetPageIDs, ordering by
  ''' CodStato DESC lists DaVerificare (999) before Verificato (1).
  ''' </summary>
  Public Enum Stato As Short
    <ComponentModel.Description("Bloccato")>
    Verificato = 1
    <ComponentModel.Description("Da verificare")>
    DaVerificare = 999
  End Enum

#End Region

#Region " Structures "

  ''' <summary>
  ''' Holds one header row. Because it is a value type, AddItem and UpdItem take it ByRef so the
  ''' generated ID and the new timestamp reach the caller's copy.
  ''' </summary>
  Public Structure DocProdTestata

    Public ID As Long
    Public IDPV As Integer
    Public IDRepProd As Integer
    Public IDMagProd As Integer
    Public IDOperatoreProd As Integer
    Public CodTipo As Tipo
    Public CodStato As Stato
    Public Numero As String
    Public Data As Date
    Public Imponibile As Decimal
    Public Imposta As Decimal
    Public Nota As String
    Public TimeStamp As Object

    ''' <summary>
    ''' The -1 values mark fields as unset. CheckItem rejects any ID still at -1, and AddItem treats
    ''' Numero "-1" as a request to read back the number after insert. Data defaults to today, so a
    ''' defaulted item never fails the 1/1/1900 check.
    ''' </summary>
    Sub SetDefault()
      Me.ID = -1
      Me.IDPV = -1
      Me.IDRepProd = -1
      Me.IDMagProd = -1
      Me.IDOperatoreProd = -1
      Me.CodTipo = Tipo.UscitaMagCaricoMateriePrime
      Me.CodStato = Stato.Verificato
      Me.Numero = "-1"
      Me.Data = Now.Date
      Me.Imponibile = 0
      Me.Imposta = 0
      Me.Nota = String.Empty
      Me.TimeStamp = Nothing
    End Sub

  End Structure

#End Region

#Region " Public Methods "

  ''' <summary>
  ''' The ID goes straight into the SQL text. ExecuteScalar's result is turned into text with
  ''' ToString, so a missing row fails here and does not return a value.
  ''' </summary>
  Public Function GetNumeroDocTestata(ByVal IDDocProdTestata As Long) As String
    Dim strSQL As String = String.Format("SELECT Numero FROM {0} WHERE IDDocProdTestata = {1}", TableName, IDDocProdTestata)
    Return New MSSqlServer().ExecuteScalar(strSQL, _DBConn).ToString
  End Function

  Public Function GetItem(ByVal IDDocProdTestata As Long) As DocProdTestata
    Dim strSQL As String = String.Format("SELECT * FROM {0} WHERE IDDocProdTestata = {1}", ViewName, IDDocProdTestata)
    ' At most one row is expected. The Finally block closes the reader on both paths, including
    ' when a conversion throws.
    Dim Reader As SqlClient.SqlDataReader = New MSSqlServer().ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow, 360)
    Dim ret As New DocProdTestata
    ret.SetDefault()
    Try
      ' When no row matches, the defaults from SetDefault come back unchanged, so ID = -1 signals
      ' that nothing was found.
      If Reader.Read() Then
        'legge i dati 
        ret.ID = CLng(Reader.Item(TableField_ID))
        ret.IDPV = CInt(Reader.Item(TableField_IDPV))
        ret.IDRepProd = CInt(Reader.Item(TableField_IDRepProd))
        ret.IDMagProd = CInt(Reader.Item(TableField_IDMagProd))
        ret.IDOperatoreProd = CInt(Reader.Item(TableField_IDOperatoreProd))
        ' The integer is assigned straight into the Tipo enum, so a database code with no enum
        ' member still loads as a bare number.
        ret.CodTipo = CInt(Reader.Item(TableField_CodTipo))
        ret.CodStato = CShort(Reader.Item(TableField_CodStato))
        ret.Numero = Reader.Item(TableField_Numero).ToString
        ret.Data = CDate(Reader.Item(TableField_Data))
        ret.Imponibile = CDec(Reader.Item(TableField_Imponibile))
        ret.Imposta = CDec(Reader.Item(TableField_Imposta))
        ' Nota is the only column read through ToString. A DBNull here becomes an empty string,
        ' whereas a DBNull in the cast columns above would throw.
        ret.Nota = Reader.Item(TableField_Nota).ToString.Trim
        ret.TimeStamp = Reader.Item(TableField_TimeStampCol)
      End If
    Finally
      Reader.Close()
    End Try
    GetItem = ret
  End Function

  Public Sub AddItem(ByRef Item As DocProdTestata)
    ' The extra constructor arguments name the output columns whose values are read back after
    ' execution through IDFieldValue and TimeStampFieldValue.
    Dim StoredProcedure As MSSqlServer.SqlDBStoredProc = New MSSqlServer.SqlDBStoredProc(
      "uspInsDocProdTestata",
      TableField_TimeStampCol,
      TableField_ID)
    ' ParamNames and ParamValues are paired by position, so any change to one list must be
    ' mirrored at the same index in the other.
    StoredProcedure.ParamNames = New String() {
      "@" & TableField_IDPV,
      "@" & TableField_IDRepProd,
      "@" & TableField_IDMagProd,
      "@" & TableField_IDOperatoreProd,
      "@" & TableField_CodTipo,
      "@" & TableField_CodStato,
      "@" & TableField_Numero,
      "@" & TableField_Data,
      "@" & TableField_Imponibile,
      "@" & TableField_Imposta,
      "@" & TableField_Nota,
      "@" & TableField_TimeStampCol,
      "@" & TableField_ID}
    ' The enums are sent as numeric text via the "D" format, for example Stato.DaVerificare
    ' becomes "999". The final Nothing and -1 are placeholders for the timestamp and ID returned
    ' by the procedure.
    StoredProcedure.ParamValues = New Object() {
      Item.IDPV,
      Item.IDRepProd,
      Item.IDMagProd,
      Item.IDOperatoreProd,
      Item.CodTipo.ToString("D"),
      Item.CodStato.ToString("D"),
      Item.Numero,
      Item.Data,
      Item.Imponibile,
      Item.Imposta,
      Item.Nota,
      Nothing,
      -1}
    Call New MSSqlServer().ExecStoredProcedure(StoredProcedure, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    ' These values are copied back only after the procedure succeeds; an exception leaves the
    ' caller's ID and TimeStamp as they were.
    Item.ID = StoredProcedure.IDFieldValue
    Item.TimeStamp = StoredProcedure.TimeStampFieldValue
    [Shared].Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.None, String.Format("Save testata Produzione ID:{0} IDPV:{1} IDRepProd:{2} IDMagProd:{3} IDOperatoreProd:{4} Numero:{5} Data:{6:dd/MM/yyyy}",
                        Item.ID, Item.IDPV, Item.IDRepProd, Item.IDMagProd, Item.IDOperatoreProd, Item.Numero, Item.Data), Nothing, Nothing)
    ' A Numero of "-1" means the number is assigned on the database side. The real value is reread
    ' by ID, so after AddItem the caller holds the stored number.
    If Item.Numero.Equals("-1") Then
      Item.Numero = GetNumeroDocTestata(Item.ID)
    End If
  End Sub

  Public Sub UpdItem(ByRef Item As DocProdTestata)
    ' Nothing is given as the ID field because the ID already exists; only the timestamp is read
    ' back.
    Dim StoredProcedure As MSSqlServer.SqlDBStoredProc = New MSSqlServer.SqlDBStoredProc(
      "uspUpdDocProdTestata",
      TableField_TimeStampCol,
      Nothing)
    StoredProcedure.ParamNames = New String() {
      "@" & TableField_ID,
      "@" & TableField_IDPV,
      "@" & TableField_IDRepProd,
      "@" & TableField_IDMagProd,
      "@" & TableField_IDOperatoreProd,
      "@" & TableField_CodTipo,
      "@" & TableField_CodStato,
      "@" & TableField_Numero,
      "@" & TableField_Data,
      "@" & TableField_Imponibile,
      "@" & TableField_Imposta,
      "@" & TableField_Nota,
      "@Original_" & TableField_TimeStampCol,
      "@" & TableField_TimeStampCol}
    ' Item.TimeStamp is sent as the original version, and Nothing fills the slot for the new
    ' timestamp that the procedure returns.
    StoredProcedure.ParamValues = New Object() {
      Item.ID,
      Item.IDPV,
      Item.IDRepProd,
      Item.IDMagProd,
      Item.IDOperatoreProd,
      Item.CodTipo.ToString("D"),
      Item.CodStato.ToString("D"),
      Item.Numero,
      Item.Data,
      Item.Imponibile,
      Item.Imposta,
      Item.Nota,
      Item.TimeStamp,
      Nothing}
    Call New MSSqlServer().ExecStoredProcedure(StoredProcedure, _DBConn, MSSqlServer.ReturnValueType.None, 360)
    [Shared].Log.WriteLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.None, String.Format("Save testata Produzione ID:{0} IDPV:{1} IDRepProd:{2} IDMagProd:{3} IDOperatoreProd:{4} Numero:{5} Data:{6:dd/MM/yyyy}",
                        Item.ID, Item.IDPV, Item.IDRepProd, Item.IDMagProd, Item.IDOperatoreProd, Item.Numero, Item.Data), Nothing, Nothing)
    ' The caller must keep this refreshed value, because the next UpdItem or DelItem sends
    ' whatever TimeStamp the item holds.
    Item.TimeStamp = StoredProcedure.TimeStampFieldValue
  End Sub

  ''' <summary>
  ''' Taken ByVal because nothing is written back to the item.
  ''' </summary>
  Public Sub DelItem(ByVal Item As DocProdTestata)
    Dim StoredProcedure As MSSqlServer.SqlDBStoredProc = New MSSqlServer.SqlDBStoredProc("uspDelDocProdTestata", Nothing, Nothing)
    StoredProcedure.ParamNames = New String() {
      "@" & TableField_ID,
      "@" & TableField_TimeStampCol}
    StoredProcedure.ParamValues = New Object() {
      Item.ID,
      Item.TimeStamp}
    Call New MSSqlServer().ExecStoredProcedure(StoredProcedure, _DBConn, MSSqlServer.ReturnValueType.None, 360)
  End Sub

  ''' <summary>
  ''' Fields are joined with commas into the select list. Filter and Sort are appended verbatim as
  ''' SQL text, and a null or whitespace-only value adds no clause.
  ''' </summary>
  Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                            Optional ByVal Filter As String = Nothing,
                            Optional ByVal Sort As String = Nothing) As DataTable
    Dim strSQL As String = "SELECT {0} FROM {1}"
    If Fields Is Nothing OrElse Fields.Length = 0 Then
      strSQL = String.Format(strSQL, "*", ViewName)
    Else
      strSQL = String.Format(strSQL, String.Join(",", Fields), ViewName)
    End If
    If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then strSQL &= " WHERE " & Filter
    If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then strSQL &= " ORDER BY " & Sort
    Dim ret As DataTable = New MSSqlServer().GetDataTable(strSQL, _DBConn, TableField_ID, 360, Nothing)
    'Se Imponibile e Imposta => Totale = Imponibile + Imposta
    If ret.Columns.Contains(TableField_Imponibile) AndAlso ret.Columns.Contains(TableField_Imposta) Then
      ' A DataColumn expression is recalculated by the DataTable itself, so Imponibile 100 and
      ' Imposta 22 give Totale 122 and stay in step when either value is edited.
      ret.Columns.Add(New DataColumn(TableField_Totale, GetType(Decimal), String.Format("{0} + {1}", TableField_Imponibile, TableField_Imposta)))
    End If
    Return ret
  End Function

  Public Function CheckItem(ByRef Item As DocProdTestata) As DocProdTestate.CheckItemResult
    ' 1/1/1900 is treated as an empty date. The order of these checks decides which message the
    ' user sees when several fields are missing.
    If Item.Data = #1/1/1900# Then
      Return CheckItemResult.DataObbligatoria
    ElseIf Item.IDPV = -1 Then
      Return CheckItemResult.IDPVObbligatorio
    ElseIf Item.IDRepProd = -1 Then
      Return CheckItemResult.IDRepProdObbligatorio
    ElseIf Item.IDMagProd = -1 Then
      Return CheckItemResult.IDMagProdObbligatorio
    ElseIf Item.IDOperatoreProd = -1 Then
      Return CheckItemResult.IDOperatoreProdObbligatorio
    End If
    Return CheckItemResult.OK
  End Function

  ''' <summary>
  ''' MaxPageRows must be greater than zero whenever rows exist, because it is used as a divisor.
  ''' </summary>
  Public Function GetPageCount(ByVal MaxPageRows As Integer,
                                Optional ByVal Filter As String = Nothing) As Integer
    Dim strSQL As String = "SELECT COUNT(*) FROM DocProdTestata"
    If Not String.IsNullOrEmpty(Filter) Then strSQL &= " WHERE " & Filter
    [Shared].Log.WriteLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.None, "DocProdTestate.GetPageCount: '" & strSQL & "'", Nothing, Nothing)
    Dim ret As Integer = 0
    ' The scalar object is converted implicitly to Integer.
    Dim Count As Integer = New MSSqlServer().ExecuteScalar(strSQL, _DBConn)
    If Count > 0 Then
      ' This is ceiling division. For example, Count 45 with MaxPageRows 20 gives 45 \ 20 = 2, and
      ' the remainder 5 adds one page for a total of 3. A Count of 0 gives 0 pages.
      ret = Count \ MaxPageRows
      If Count Mod MaxPageRows <> 0 Then ret += 1
    End If
    Return ret
  End Function

  Public Function GetPageIDs(ByVal PageNumber As Integer,
                              ByVal MaxPageRows As Integer,
                              Optional ByVal Filter As String = Nothing) As String()
    Dim ret() As String = New String() {}
    'OrderBy
    Dim strSQL As String = "SELECT IDDocProdTestata, ROW_NUMBER() OVER (ORDER BY CodStato DESC, Data DESC) AS RowNum FROM DocProdTestata"
    ' The filter goes inside the CTE, so numbering counts only the filtered rows and pages stay
    ' contiguous.
    If Not String.IsNullOrEmpty(Filter) Then strSQL &= " WHERE " & Filter
    ' Pages are 1-based. For example, PageNumber 2 with MaxPageRows 20 gives rows 21 to 40.
    Dim RowStart As Integer = MaxPageRows * (PageNumber - 1) + 1
    Dim RowEnd As Integer = RowStart + MaxPageRows - 1
    strSQL = String.Format("WITH tmp AS ({0}) SELECT IDDocProdTestata FROM tmp {1}",
                           strSQL,
                           String.Format("WHERE RowNum BETWEEN {0} AND {1}", RowStart, RowEnd))
    strSQL &= " ORDER BY RowNum"
    Sydadex.Shared.Log.WriteLog(Sydadex.Shared.Log.LevelType.Debug, Sydadex.Shared.Log.LoggerType.None, "DocProdTestate.GetPageIDs: '" & strSQL & "'", Nothing, Nothing)
    Using reader As SqlClient.SqlDataReader = New MSSqlServer().ExecuteReader(
      strSQL,
      _DBConn,
      CommandBehavior.SingleResult,
      360)
      While reader.Read
        ' The array starts empty with upper bound -1, so each row grows it by one and writes the
        ' new last slot. IDs come back as strings in RowNum order.
        ReDim Preserve ret(ret.GetUpperBound(0) + 1)
        ret(ret.GetUpperBound(0)) = reader.Item(TableField_ID).ToString
      End While
    End Using
    Return ret
  End Function

  ''' <summary>
  ''' Counts the base table and does not join the view.
  ''' </summary>
  Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
    Dim strSQL As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
    If Not String.IsNullOrEmpty(Filter) Then strSQL &= " WHERE " & Filter
    Return New MSSqlServer().ExecuteScalar(strSQL, _DBConn)
  End Function

#End Region

#Region " Sub New & Dispose "

  ''' <summary>
  ''' The connection is opened here once and stays open for the life of the object.
  ''' </summary>
  Sub New(ByVal DBParams As MSSqlServer.DBParams)
    Dim MSSqlServer As MSSqlServer = New MSSqlServer
    _DBConn = MSSqlServer.OpenDBConn(DBParams, 400, 120)
  End Sub

  Private disposedValue As Boolean = False        ' To detect redundant calls

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    ' disposedValue makes repeated Dispose calls do nothing. The connection is released only on
    ' the explicit disposing path.
    If Not Me.disposedValue Then
      If disposing Then
        If _DBConn.State = ConnectionState.Open Then
          _DBConn.Close()
        End If
        _DBConn.Dispose()
        _DBConn = Nothing
      End If
    End If
    Me.disposedValue = True
  End Sub

#Region " IDisposable Support "
  ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
    Dispose(True)
    ' There is no finalizer cleanup left to run once Dispose has released the connection.
    GC.SuppressFinalize(Me)
  End Sub
#End Region
#End Region

End Class
