Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer
Imports Sydadex.Base
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared.Log
Imports Sydadex.Anag

''' <summary>
''' Reads, validates and writes purchase document header rows, using SQL text against table
''' DocAcqTestata and view viewDocAcqTestata plus insert, update, delete and consistency stored
''' procedures. Every method runs on the one SqlConnection opened in the constructor, so calls are
''' valid only between construction and Dispose. Data moves in the DocAcqTestata structure: GetItem
''' fills it from the view, CheckItem validates it (querying for duplicates last), and AddItem and
''' UpdItem send it to stored procedures and write the returned ID and TimeStamp back into the
''' caller's copy. UpdItem and DelItem need that TimeStamp. DataRow2Item builds a structure from an
''' external DataRow, merging with any existing row and recomputing totals through LogicaGestDoc.
''' GetPageCount and GetPageIDs page through the table, and every Filter and Sort argument is
''' appended to the SQL as raw text.
''' </summary>
Public Class DocAcqTestate : Implements IDisposable

  ''' <summary>
  ''' Opened once in New and shared by every query below; Dispose sets it to Nothing only if it was
  ''' still open.
  ''' </summary>
  Private _DBConn As SqlConnection = Nothing
  ''' <summary>
  ''' Kept only to build a LogicaGestDoc in DataRow2Item, which needs its own parameters rather than
  ''' this connection.
  ''' </summary>
  Private ReadOnly _DBParams As MSSqlServer.DBParams

#Region " Helper"
  ''' <summary>
  ''' Value type, so passing it ByVal copies it; AddItem and UpdItem take it ByRef so the ID,
  ''' TimeStamp and Numero they write back reach the caller. Fields set to -1 by SetDefault mean
  ''' "not set", and CheckItem and CheckUniqueItem test for that value.
  ''' </summary>
  Public Structure DocAcqTestata
    Public ID As Long
    Public IDPV As Integer
    Public IDFornitore As Integer
    Public IDFornitoreCeDi As Integer
    Public CodIDMercato As String
    Public CodStato As Enumerati.DocAcqTestata_Stato
    Public CodTipo As Enumerati.DocAcqTestata_Tipo
    Public Numero As String
    Public Data As Date
    Public DataMov As Date
    Public SubTotCostoAggPerc As Decimal
    Public SubTotCostoAggVal As Decimal
    Public SubTotScontoPerc As Decimal
    Public SubTotScontoVal As Decimal
    Public SpeseTrasportoVal As Decimal
    Public SpeseTrasportoPerc As Decimal
    Public SpeseTrasportoIVA As Decimal
    Public Imponibile As Decimal
    Public Imposta As Decimal
    Public MultiForn As Boolean
    Public DataTrasmissione As Date
    Public IsDocRif As Boolean
    Public DecArrotondamento As Byte
    Public Nota As String
    ''' <summary>
    ''' Holds whatever the view returns in TimeStampCol; UpdItem and DelItem send it back unchanged,
    ''' and it is Nothing until GetItem or AddItem fills it.
    ''' </summary>
    Public TimeStamp As Object
    Public CodPV As String
    Public DescrPV As String
    Public CodForn As String
    Public DescrForn As String
    Public CodFornCeDi As String
    Public DescrFornCeDi As String
    Public IDDocAcqTestataImport As Long
    Public IDDocRifatTestataImport As Long
    ''' <summary>
    ''' Filled by splitting a pipe-separated column in GetItem, while CheckDocRifConsistence joins
    ''' such IDs with commas instead.
    ''' </summary>
    Public IDsDocRif() As String
    Public DescrTipo As String
    Public EmessaFattVend As Boolean

    ''' <summary>
    ''' Inizializza la Testata con i valori di default
    ''' </summary>
    Public Sub SetDefault()
      ' -1 marks a new header: CheckUniqueItem then skips the self-exclusion, and DataRow2Item
      ' leaves it at -1 when no match exists.
      Me.ID = -1
      Me.IDPV = -1
      Me.IDFornitore = -1
      Me.IDFornitoreCeDi = -1
      Me.CodIDMercato = String.Empty
      Me.CodStato = Enumerati.DocAcqTestata_Stato.Generato
      ' Zero is not a valid type here, so CheckItem returns TipoMancante until the caller sets
      ' one.
      Me.CodTipo = 0
      ' AddItem rereads Numero from the saved row when it is still "-1", so the number actually
      ' stored for the new row replaces this placeholder.
      Me.Numero = "-1"
      Me.Data = Now.Date
      Me.DataMov = Now.Date
      Me.SubTotCostoAggPerc = 0
      Me.SubTotCostoAggVal = 0
      Me.SubTotScontoPerc = 0
      Me.SubTotScontoVal = 0
      Me.SpeseTrasportoVal = 0
      Me.SpeseTrasportoPerc = 0
      Me.SpeseTrasportoIVA = 0
      Me.Imponibile = 0
      Me.Imposta = 0
      Me.MultiForn = False
      ' This date is the "no date" marker; CheckItem compares Data against the same literal to
      ' detect a missing document date.
      Me.DataTrasmissione = #1/1/1900#
      Me.IsDocRif = False
      Me.DecArrotondamento = 3
      Me.Nota = String.Empty
      Me.TimeStamp = Nothing
      Me.CodPV = String.Empty
      Me.DescrPV = String.Empty
      Me.CodForn = String.Empty
      Me.DescrForn = String.Empty
      Me.CodFornCeDi = String.Empty
      Me.DescrFornCeDi = String.Empty
      Me.IDDocAcqTestataImport = -1
      Me.IDDocRifatTestataImport = -1
      ' An empty array rather than Nothing lets callers use Length or String.Join without a null
      ' test.
      Me.IDsDocRif = New String() {}
      Me.DescrTipo = String.Empty
      Me.EmessaFattVend = False
    End Sub

  End Structure

  ''' <summary>
  ''' Verifica se il Documento è già stato registrato
  ''' </summary>
  Private Function CheckUniqueItem(ByVal ItemID As Long, ByVal IDFornitore As Integer,
                                   ByVal CodTipo As Enumerati.DocAcqTestata_Tipo,
                                   ByVal Numero As String, ByVal Data As Date) As Boolean

    ' Returns True when no other row shares supplier, type, number and date. When updating, ItemID
    ' excludes the row itself, so saving row 42 unchanged does not count row 42 as a duplicate.
    Dim sSQL As String
    If ItemID = -1 Then
      ' Single quotes in Numero are doubled to keep the literal intact, e.g. O'B becomes O''B. The
      ' date is written as yyyyMMdd, which SQL Server reads the same under any language setting,
      ' and ToString("D") gives the enum's numeric value.
      sSQL = String.Format("SELECT COUNT(*) FROM DocAcqTestata WHERE IDFornitore = {0} AND CodTipo = {1} AND Numero = '{2}' AND Data = '{3:yyyyMMdd}'", IDFornitore, CodTipo.ToString("D"), Replace(Numero, "'", "''"), Data)
    Else
      sSQL = String.Format("SELECT COUNT(*) FROM DocAcqTestata WHERE IDDocAcqTestata <> {0} AND IDFornitore = {1} AND CodTipo = {2} AND Numero = '{3}' AND Data = '{4:yyyyMMdd}'", ItemID, IDFornitore, CodTipo.ToString("D"), Replace(Numero, "'", "''"), Data)
    End If
    Dim MSSQLServer As New MSSqlServer
    ' The scalar COUNT result is converted implicitly to Integer; zero rows means the document is
    ' unique.
    Dim Rows As Integer = MSSQLServer.ExecuteScalar(sSQL, _DBConn)

    Return (Rows = 0)

  End Function
#End Region

  ''' <summary>
  ''' Filter and Sort are inserted verbatim as WHERE and ORDER BY text against the view, so they
  ''' must use view column names. With no matching rows the result is an empty array, not Nothing.
  ''' </summary>
  Public Function GetItemIDs(Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing) As Long()

    Dim sSQL As String = "SELECT IDDocAcqTestata FROM viewDocAcqTestata"
    If Not String.IsNullOrEmpty(Filter) Then
      sSQL &= " WHERE " & Filter
    End If
    If Not String.IsNullOrEmpty(Sort) Then
      sSQL &= " ORDER BY " & Sort
    End If
    Dim IDs() As Long = {}
    Dim MSSQLServer As New MSSqlServer
    Dim DR As SqlDataReader = MSSQLServer.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult,
                                                        360)
    While DR.Read
      ' The array grows by one element per row, so the order of IDs follows Sort, or whatever
      ' order the server returns.
      ReDim Preserve IDs(IDs.GetUpperBound(0) + 1)
      IDs(IDs.GetUpperBound(0)) = CInt(DR("IDDocAcqTestata"))
    End While
    DR.Close()

    Return IDs

  End Function

  ''' <summary>
  ''' Looks up a header by the same four keys CheckUniqueItem uses; DataRow2Item relies on it to
  ''' decide between update and insert.
  ''' </summary>
  Public Function GetItemID(ByVal IDFornitore As Integer, ByVal CodTipo As Enumerati.DocAcqTestata_Tipo,
                            ByVal Numero As String, ByVal Data As Date) As Long

    Dim sSQL As String = String.Format(
      "SELECT IDDocAcqTestata FROM DocAcqTestata WHERE IDFornitore = {0} AND CodTipo = {1:D} AND Numero = '{2}' AND Data = '{3:yyyyMMdd}'", IDFornitore, CodTipo, Replace(Numero, "'", "''"), Data)
    Dim MSSQLServer As New MSSqlServer
    Dim ID As Object = MSSQLServer.ExecuteScalar(sSQL, _DBConn)
    ' No matching row yields Nothing or DBNull, both mapped to -1, the same "new item" marker
    ' SetDefault uses.
    If ID IsNot Nothing AndAlso Not IsDBNull(ID) Then
      Return CLng(ID)
    Else
      Return -1
    End If

  End Function
  ''' <summary>
  ''' Called by AddItem right after an insert to pick up the number stored for the new row.
  ''' </summary>
  Public Function GetNumeroDoc(ByVal IDDocAcqTestata As Long) As String
    Dim sSQL As String = String.Format(
                                   "SELECT Numero FROM DocAcqTestata WHERE IDDocAcqTestata = {0}", IDDocAcqTestata)
    Dim MSSQLServer As New MSSqlServer
    Dim res As Object = (MSSQLServer.ExecuteScalar(sSQL, _DBConn))
    ' If no row has this ID the scalar result is not a value, so ToString is called on Nothing and
    ' raises an exception.
    Return res.ToString
  End Function
  Public Function GetStatoDoc(ByVal IDDocAcqTestata As Long) As Enumerati.DocAcqTestata_Stato
    Dim sSQL As String = String.Format(
                                   "SELECT CodStato FROM DocAcqTestata WHERE IDDocAcqTestata = {0}", IDDocAcqTestata)
    Dim MSSQLServer As New MSSqlServer
    Dim res As Object = (MSSQLServer.ExecuteScalar(sSQL, _DBConn))
    ' CShort is widened implicitly into the enum, so any stored code converts, even one with no
    ' named member.
    Return CShort(res)
  End Function
  ''' <summary>
  ''' Segna il Documento Acquisto come abilitato per gli abbinamenti 
  ''' Finanziario Emesso &lt;--&gt; Documento Acquisto
  ''' </summary>
  Public Function CheckDocRif(ByVal IDDocAcqTestata As Long) As Boolean
    Dim sSQL As String = String.Format(
      "UPDATE DocAcqTestata SET FLIsDocRif = 1 WHERE IDDocAcqTestata = {0} AND FLIsDocRif = 0", IDDocAcqTestata)
    Dim MSSQLServer As New MSSqlServer
    Dim Rows As Long = MSSQLServer.ExecuteNonQuery(sSQL, _DBConn)
    Return (Rows > 0)
  End Function

  ''' <summary>
  ''' Ci spostiamo gli accrediti dai documenti rettificati ai documenti rettificanti
  ''' </summary>
  Public Sub CheckDocRifConsistence(ByVal IDsDocRif() As String)

    ' Nothing as the second argument means no output field is read back, unlike in AddItem.
    Dim StoredProc As New MSSqlServer.SqlDBStoredProc(
      "uspCheckDocAcqRifConsistence", Nothing)
    StoredProc.ParamNames = {"@IDsDocAcqTestate"}
    ' The IDs are passed as one comma-separated string, e.g. {"12","15"} becomes "12,15"; an empty
    ' array sends an empty string.
    StoredProc.ParamValues = {String.Join(",", IDsDocRif)}
    Dim MSSQLServer As New MSSqlServer
    MSSQLServer.ExecStoredProcedure(StoredProc, _DBConn)

  End Sub

  ''' <summary>
  ''' Returns a defaulted structure with ID -1 when the ID is not found, so callers test Item.ID
  ''' rather than Nothing.
  ''' </summary>
  Public Function GetItem(ByVal IDDocAcqTestata As Long) As DocAcqTestata
    Dim sSQL As String = String.Format(
      "SELECT * FROM viewDocAcqTestata WHERE IDDocAcqTestata = {0}", IDDocAcqTestata)
    Dim MSSQLServer As New MSSqlServer
    ' SingleRow fetches at most one row. The reader must be closed before the shared connection
    ' runs another command, which is why it is closed before returning.
    Dim DR As SqlDataReader = MSSQLServer.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult Or CommandBehavior.SingleRow, 360)
    Dim Item As New DocAcqTestata
    ' Defaults are set before reading, so a missing row still yields usable fields, including an
    ' empty IDsDocRif array.
    Item.SetDefault()
    If DR.Read Then
      ' Numeric, date and flag columns are converted directly, so a NULL in any of them raises an
      ' InvalidCastException, while string columns read through ToString turn NULL into an empty
      ' string.
      Item.ID = CLng(DR("IDDocAcqTestata"))
      Item.IDPV = CInt(DR("IDPV"))
      Item.IDFornitore = CInt(DR("IDFornitore"))
      Item.IDFornitoreCeDi = CInt(DR("IDFornitoreCeDi"))
      Item.CodStato = CShort(DR("CodStato"))
      Item.CodTipo = CShort(DR("CodTipo"))
      Item.Numero = DR("Numero").ToString
      Item.Data = CDate(DR("Data"))
      Item.DataMov = CDate(DR("DataMov"))
      Item.SubTotCostoAggPerc = CDec(DR("SubTotCostoAggPerc"))
      Item.SubTotCostoAggVal = CDec(DR("SubTotCostoAggVal"))
      Item.SubTotScontoPerc = CDec(DR("SubTotScontoPerc"))
      Item.SubTotScontoVal = CDec(DR("SubTotScontoVal"))
      Item.SpeseTrasportoVal = CDec(DR("SpeseTrasportoVal"))
      Item.SpeseTrasportoPerc = CDec(DR("SpeseTrasportoPerc"))
      Item.SpeseTrasportoIVA = CDec(DR("SpeseTrasportoIVA"))
      Item.Imponibile = CDec(DR("Imponibile"))
      Item.Imposta = CDec(DR("Imposta"))
      Item.MultiForn = CBool(DR("FLMultiForn"))
      Item.DataTrasmissione = CDate(DR("DataTrasmissione"))
      Item.EmessaFattVend = CBool(DR("FLEmessaFattVend"))
      Item.IsDocRif = CBool(DR("FLIsDocRif"))
      Item.DecArrotondamento = CByte(DR("DecArrotondamento"))
      Item.Nota = DR("Nota").ToString
      Item.TimeStamp = DR("TimeStampCol")
      Item.CodIDMercato = DR("CodIDMercato").ToString
      Item.CodForn = DR("CodForn").ToString
      Item.DescrForn = DR("DescrForn").ToString
      Item.CodFornCeDi = DR("CodFornCeDi").ToString
      Item.DescrFornCeDi = DR("DescrFornCeDi").ToString
      Item.CodPV = DR("CodPV").ToString
      Item.DescrPV = DR("DescrPV").ToString
      Item.IDDocAcqTestataImport = CLng(DR("IDDocAcqTestataImport"))
      Item.IDDocRifatTestataImport = CLng(DR("IDDocRifatTestataImport"))
      ' A value such as "12|15" becomes {"12","15"}; a blank or NULL column keeps the empty array
      ' from SetDefault.
      Dim IDsDocRif As String = DR("IDsDocRif").ToString.Trim
      If Not String.IsNullOrEmpty(IDsDocRif) Then
        Item.IDsDocRif = IDsDocRif.Split("|"c)
      End If
      Item.DescrTipo = DR("DescrTipo").ToString
    End If
    DR.Close()
    Return Item
  End Function

  Public Sub AddItem(ByRef Item As DocAcqTestata)

    ' The two names after the procedure name are the outputs whose values are read back through
    ' TimeStampFieldValue and IDFieldValue below.
    Dim StoredProc As New MSSqlServer.SqlDBStoredProc(
      "uspInsDocAcqTestata", "@TimeStampCol", "@IDDocAcqTestata")
    ' ParamNames and ParamValues are matched by position, so any parameter added or removed must
    ' change both arrays at the same index.
    StoredProc.ParamNames = {"@IDPV", "@IDFornitore", "@IDFornitoreCeDi", "@CodStato",
                             "@CodTipo", "@Numero", "@Data",
                             "@DataMov", "@SubTotCostoAggPerc", "@SubTotCostoAggVal",
                             "@SubTotScontoPerc", "@SubTotScontoVal", "@SpeseTrasportoVal",
                             "@SpeseTrasportoPerc", "@SpeseTrasportoIVA", "@Imponibile",
                             "@Imposta", "@FLMultiForn", "@DataTrasmissione",
                             "@DecArrotondamento", "@Nota",
                             "@TimeStampCol", "@IDDocAcqTestata"}
    ' Enums are sent as their numeric text through ToString("D"); the trailing Nothing and -1 are
    ' the initial values of the two output parameters.
    StoredProc.ParamValues = {Item.IDPV, Item.IDFornitore, Item.IDFornitoreCeDi, Item.CodStato.ToString("D"),
                              Item.CodTipo.ToString("D"), Item.Numero, Item.Data,
                              Item.DataMov, Item.SubTotCostoAggPerc, Item.SubTotCostoAggVal,
                              Item.SubTotScontoPerc, Item.SubTotScontoVal, Item.SpeseTrasportoVal,
                              Item.SpeseTrasportoPerc, Item.SpeseTrasportoIVA, Item.Imponibile,
                              Item.Imposta, Item.MultiForn, Item.DataTrasmissione,
                              Item.DecArrotondamento, Item.Nota,
                              Nothing, -1}
    Dim MSSQLServer As New MSSqlServer
    MSSQLServer.ExecStoredProcedure(StoredProc, _DBConn)
    ' The new key and row timestamp are copied into the caller's structure, which is why Item is
    ' ByRef; a later UpdItem or DelItem needs both.
    Item.ID = CLng(StoredProc.IDFieldValue)
    Item.TimeStamp = StoredProc.TimeStampFieldValue
    ' Logging happens only after the procedure succeeds, because an exception from
    ' ExecStoredProcedure skips it.
    Sydadex.Shared.Log.WriteSPLog([Shared].Log.LevelType.Info, _
                                [Shared].Log.LoggerType.DB, _
                                "DocAcqTestate AddItem", _
                                StoredProc.ParamNames, _
                                StoredProc.ParamValues)
    ' Numero is reread only when the caller left the "-1" placeholder, which costs one extra query
    ' per insert in that case.
    If Item.Numero.Equals("-1") Then
      Item.Numero = GetNumeroDoc(Item.ID)
    End If
  End Sub

  Public Sub UpdItem(ByRef Item As DocAcqTestata)

    ' Only @TimeStampCol is read back; the ID is already known and goes in as the first input.
    Dim StoredProc As New MSSqlServer.SqlDBStoredProc(
      "uspUpdDocAcqTestata", "@TimeStampCol")
    StoredProc.ParamNames = {"@IDDocAcqTestata", "@IDPV", "@IDFornitore", "@IDFornitoreCeDi",
                             "@CodStato",
                             "@CodTipo", "@Numero", "@Data",
                             "@DataMov", "@SubTotCostoAggPerc", "@SubTotCostoAggVal",
                             "@SubTotScontoPerc", "@SubTotScontoVal", "@SpeseTrasportoVal",
                             "@SpeseTrasportoPerc", "@SpeseTrasportoIVA", "@Imponibile",
                             "@Imposta", "@FLMultiForn", "@DataTrasmissione",
                             "@DecArrotondamento", "@Nota",
                             "@OriginalTimeStampCol", "@TimeStampCol"}
    ' Item.TimeStamp goes in as @OriginalTimeStampCol, so the caller must hold the timestamp from
    ' GetItem, AddItem or a previous UpdItem.
    StoredProc.ParamValues = {Item.ID, Item.IDPV, Item.IDFornitore, Item.IDFornitoreCeDi,
                              Item.CodStato.ToString("D"),
                              Item.CodTipo.ToString("D"), Item.Numero, Item.Data,
                              Item.DataMov, Item.SubTotCostoAggPerc, Item.SubTotCostoAggVal,
                              Item.SubTotScontoPerc, Item.SubTotScontoVal, Item.SpeseTrasportoVal,
                              Item.SpeseTrasportoPerc, Item.SpeseTrasportoIVA, Item.Imponibile,
                              Item.Imposta, Item.MultiForn, Item.DataTrasmissione,
                              Item.DecArrotondamento, Item.Nota,
                              Item.TimeStamp, Nothing}
    Dim MSSQLServer As New MSSqlServer
    MSSQLServer.ExecStoredProcedure(StoredProc, _DBConn)
    Sydadex.Shared.Log.WriteSPLog([Shared].Log.LevelType.Info, _
                        [Shared].Log.LoggerType.DB, _
                        "DocAcqTestate UpdItem", _
                        StoredProc.ParamNames, _
                        StoredProc.ParamValues)
    ' The timestamp is replaced after the call so that a second UpdItem or a DelItem on the same
    ' structure sends the current value.
    Item.TimeStamp = StoredProc.TimeStampFieldValue
  End Sub

  ''' <summary>
  ''' ByVal is enough because nothing is written back; the procedure receives only the ID and the
  ''' held timestamp.
  ''' </summary>
  Public Sub DelItem(ByVal Item As DocAcqTestata)

    Dim StoredProc As New MSSqlServer.SqlDBStoredProc(
      "uspDelDocAcqTestata", Nothing)
    StoredProc.ParamNames = {"@IDDocAcqTestata", "@TimeStampCol"}
    StoredProc.ParamValues = {Item.ID, Item.TimeStamp}
    Dim MSSQLServer As New MSSqlServer
    MSSQLServer.ExecStoredProcedure(StoredProc, _DBConn)
    Sydadex.Shared.Log.WriteSPLog([Shared].Log.LevelType.Info, _
                                [Shared].Log.LoggerType.DB, _
                                "DocAcqTestate DelItem", _
                                StoredProc.ParamNames, _
                                StoredProc.ParamValues)
  End Sub

  ''' <summary>
  ''' Empty or missing Fields selects every view column. Filter and Sort are ignored when blank or
  ''' whitespace, unlike GetItemIDs, which only ignores empty strings.
  ''' </summary>
  Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                           Optional ByVal Filter As String = Nothing,
                           Optional ByVal Sort As String = Nothing) As DataTable

    Dim sSQL As String = "SELECT {0} FROM {1}"
    If Fields Is Nothing OrElse Fields.Length = 0 Then
      sSQL = String.Format(sSQL, "*", "viewDocAcqTestata")
    Else
      sSQL = String.Format(sSQL, String.Join(",", Fields), "viewDocAcqTestata")
    End If
    If Not String.IsNullOrWhiteSpace(Filter) Then
      sSQL &= " WHERE " & Filter
    End If
    If Not String.IsNullOrWhiteSpace(Sort) Then
      sSQL &= " ORDER BY " & Sort
    End If
    Dim MSSQLServer As New MSSqlServer
    Dim dt As DataTable = MSSQLServer.GetDataTable(sSQL, _DBConn, "IDDocAcqTestata", 360)
    ' Totale is an expression column evaluated by the DataTable, so it is added only when both
    ' source columns were selected. Example: Fields {"Numero","Imponibile"} yields no Totale.
    If dt.Columns.Contains("Imponibile") AndAlso dt.Columns.Contains("Imposta") Then
      dt.Columns.Add(New DataColumn(
                     "Totale", GetType(Decimal),
                     "Imponibile + Imposta"))
    End If

    Return dt

  End Function

  ''' <summary>
  ''' Torna il numero totale di pagine su cui esteso il risultato del Filtro applicato
  ''' dato il numero di elementi/pagina
  ''' </summary>
  ''' <param name="MaxPageRows">Numero max di elementi in una pagina</param>
  Public Function GetPageCount(ByVal MaxPageRows As Integer, Optional ByVal Filter As String = Nothing) As Integer

    ' Counts on the table, not the view, so Filter must use table column names, the same as
    ' GetPageIDs, which pages the same set.
    Dim sSQL As String = "SELECT COUNT(*) FROM DocAcqTestata"
    If Not String.IsNullOrEmpty(Filter) Then
      sSQL &= " WHERE " & Filter
    End If
    [Shared].Log.WriteLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.DB,
                 "DocAcqTestate.GetPageCount: '" & sSQL & "'")
    Dim MSSQLServer As New MSSqlServer
    Dim TotRows As Integer = MSSQLServer.ExecuteScalar(sSQL, _DBConn)
    Dim PageCount As Integer = 0

    ' Integer division plus one page for any remainder. Example: 45 rows at 20 per page gives 45 \
    ' 20 = 2, remainder 5, so 3 pages; 0 rows gives 0. A MaxPageRows of 0 raises
    ' DivideByZeroException whenever rows exist.
    If TotRows > 0 Then
      PageCount = TotRows \ MaxPageRows
      If TotRows Mod MaxPageRows <> 0 Then
        PageCount += 1
      End If
    End If
    Return PageCount

  End Function

  ''' <summary>
  ''' Torna gli ID di una pagina dei risultati dati n. pagina e massimo n. elementi per pagina
  ''' E' dotata di SortKey di default, per cui è consigliabile usare solo questa proc per
  ''' gestire la paginazione
  ''' </summary>
  '''<param name="PageNumber">Numero della pagina</param>
  ''' <param name="MaxPageRows">Numero massimo di elementi di una pagina</param>
  ''' <param name="Filter">Espressione Where</param>
  Public Function GetPageIDs(ByVal PageNumber As Integer, ByVal MaxPageRows As Integer,
                             Optional ByVal Filter As String = Nothing) As String()

    Dim PageIDs() As String = {}
    ' The filter is applied inside the numbered query, so row numbers count only matching rows.
    ' The fixed order (CodStato, Data and Numero, all descending) decides which IDs fall on each
    ' page.
    Dim sSQL As String = "SELECT IDDocAcqTestata, " &
                         "ROW_NUMBER() OVER (ORDER BY CodStato DESC, Data DESC, Numero DESC) AS RowNum " &
                         "FROM DocAcqTestata"
    If Not String.IsNullOrEmpty(Filter) Then
      sSQL &= " WHERE " & Filter
    End If
    ' PageNumber is 1-based. Example: page 3 with 20 rows per page covers rows 41 to 60. Page 0
    ' gives a negative range, so the result is an empty array.
    Dim RowStart As Integer = MaxPageRows * (PageNumber - 1) + 1
    Dim RowEnd As Integer = RowStart + MaxPageRows - 1
    sSQL = String.Format(
    "WITH tmp AS ({0}) SELECT IDDocAcqTestata FROM tmp WHERE RowNum BETWEEN {1} AND {2} ORDER BY RowNum",
      sSQL, RowStart, RowEnd)
    [Shared].Log.WriteLog([Shared].Log.LevelType.Debug, [Shared].Log.LoggerType.DB, "DocAcqTestate.GetPageIDs: '" & sSQL & "'")

    Dim MSSQLServer As New MSSqlServer
    ' Using closes the reader even if reading fails, freeing the shared connection for the next
    ' command; the IDs come back as strings.
    Using DR As SqlDataReader = MSSQLServer.ExecuteReader(sSQL, _DBConn, CommandBehavior.SingleResult, 360)
      While DR.Read
        ReDim Preserve PageIDs(PageIDs.GetUpperBound(0) + 1)
        PageIDs(PageIDs.GetUpperBound(0)) = DR("IDDocAcqTestata").ToString
      End While
    End Using

    Return PageIDs

  End Function

  ''' <summary>
  ''' Tests run in a fixed order and the first failure is returned, so a missing type hides every
  ''' later problem. The duplicate test runs last because it is the only one that queries the
  ''' database.
  ''' </summary>
  Public Function CheckItem(ByRef Item As DocAcqTestata, Optional ByVal NumDocObbligatorio As Boolean = True) As Enumerati.DocAcqTestata_CheckItemResult
    If Item.CodTipo = 0 Then
      Return Enumerati.DocAcqTestata_CheckItemResult.TipoMancante
    ElseIf NumDocObbligatorio AndAlso String.IsNullOrEmpty(Item.Numero) Then
      Return Enumerati.DocAcqTestata_CheckItemResult.NumeroMancante
    ElseIf Item.Data = #1/1/1900# Then
      Return Enumerati.DocAcqTestata_CheckItemResult.DataDocMancante
    ElseIf Item.DataMov < Item.Data OrElse Item.DataMov > Now.Date Then
      Return Enumerati.DocAcqTestata_CheckItemResult.DataMovNonValida
    ElseIf Item.CodTipo <> Enumerati.DocAcqTestata_Tipo.Ordine _
            AndAlso Item.CodTipo <> Enumerati.DocAcqTestata_Tipo.OrdineManuale _
            AndAlso Not Item.MultiForn _
            AndAlso Item.IDFornitore = -1 Then
      ' A supplier is required unless the type is Ordine or OrdineManuale, or MultiForn is set.
      Return Enumerati.DocAcqTestata_CheckItemResult.FornitoreMancante
    ElseIf Item.IDPV = -1 Then
      Return Enumerati.DocAcqTestata_CheckItemResult.PuntoVenditaMancante
    ElseIf Not CheckUniqueItem(Item.ID, Item.IDFornitore, Item.CodTipo, Item.Numero, Item.Data) Then
      Return Enumerati.DocAcqTestata_CheckItemResult.DocumentoGiaRegistrato
    Else
      Return Enumerati.DocAcqTestata_CheckItemResult.OK
    End If
  End Function
  ''' <summary>
  ''' Same count as GetPageCount without the paging arithmetic; Filter uses table column names.
  ''' </summary>
  Public Function Count(Optional ByVal Filter As String = Nothing) As Integer

    Dim sSQL As String = "SELECT COUNT(*) FROM DocAcqTestata"
    If Not String.IsNullOrEmpty(Filter) Then
      sSQL &= " WHERE " & Filter
    End If
    Dim MSSQLServer As New MSSqlServer
    Dim Result As Integer = MSSQLServer.ExecuteScalar(sSQL, _DBConn)
    Return Result

  End Function

  ''' <summary>
  ''' Sets the flag unconditionally, without a timestamp and with no result returned; running it
  ''' twice has the same effect as once.
  ''' </summary>
  Public Sub SetExportFlag(ByVal IDDocAcqTestata As Long)

    Dim MSSQLServer As New MSSqlServer
    MSSQLServer.ExecuteNonQuery(
      String.Format("UPDATE DocAcqTestata SET FLEsportato = 1 WHERE IDDocAcqTestata = {0}", IDDocAcqTestata), _DBConn)

  End Sub
  Public Sub SetFlagEmessaFattura(ByVal IDDocAcqTestata As Long)

    Dim MSSQLServer As New MSSqlServer
    MSSQLServer.ExecuteNonQuery(
      String.Format("UPDATE DocAcqTestata SET FLEmessaFattVend = 1 WHERE IDDocAcqTestata = {0}", IDDocAcqTestata), _DBConn)
  End Sub
  ''' <summary>
  ''' Matches an existing header by supplier, type, number and date. When one exists, the whole row
  ''' is loaded, so its ID, TimeStamp and view fields are kept and only the fields below are
  ''' overwritten. Otherwise ID stays -1 and the item is ready for AddItem.
  ''' </summary>
  Public Function DataRow2Item(ByVal ItemRow As DataRow,
                               ByVal Righe As DataTable) As DocAcqTestata

    Dim Item As New DocAcqTestata
    Item.SetDefault()
    Item.IDFornitore = CInt(ItemRow("IDFornitore"))
    Item.CodTipo = CShort(ItemRow("CodTipo"))
    Item.Numero = ItemRow("Numero").ToString
    Item.Data = CDate(ItemRow("Data"))
    Item.ID = GetItemID(Item.IDFornitore, Item.CodTipo, Item.Numero, Item.Data)
    If Item.ID <> -1 Then
      ' GetItem replaces the whole structure, so the four key fields now come from the database;
      ' they equal the values just matched.
      Item = GetItem(Item.ID)
    End If

    ' An absent or NULL supplier column keeps the value loaded above, or -1 for a new item.
    If ItemRow("IDFornitoreCeDi") IsNot Nothing AndAlso
                    Not IsDBNull(ItemRow("IDFornitoreCeDi")) Then
      Item.IDFornitoreCeDi = CInt(ItemRow("IDFornitoreCeDi"))
    End If

    Item.DataMov = CDate(ItemRow("DataMov"))
    Item.IDPV = CInt(ItemRow("IDPV"))
    Item.CodIDMercato = ItemRow("CodIDMercato").ToString
    Item.CodStato = CShort(ItemRow("CodStato"))
    Item.SubTotCostoAggPerc = CDec(ItemRow("SubTotCostoAggPerc"))
    Item.SubTotCostoAggVal = CDec(ItemRow("SubTotCostoAggVal"))
    Item.SubTotScontoPerc = CDec(ItemRow("SubTotScontoPerc"))
    Item.SubTotScontoVal = CDec(ItemRow("SubTotScontoVal"))
    Item.SpeseTrasportoPerc = CDec(ItemRow("SpeseTrasportoPerc"))
    Item.SpeseTrasportoVal = CDec(ItemRow("SpeseTrasportoVal"))
    Item.SpeseTrasportoIVA = CDec(ItemRow("SpeseTrasportoIVA"))

    Using LogicaGestDoc As New LogicaGestDoc(_DBParams)
      ' Totals are recomputed from Righe and the header amounts rather than copied from ItemRow.
      ' The ID passed comes from ItemRow, not from the matched Item.ID.
      Dim ImpImp As DataTable = LogicaGestDoc.DocAcq_ComputeTotali(
        Righe,
        Item.SubTotCostoAggPerc, Item.SubTotCostoAggVal,
        Item.SubTotScontoPerc, Item.SubTotScontoVal,
        Item.SpeseTrasportoPerc, Item.SpeseTrasportoVal,
        Item.SpeseTrasportoIVA, CLng(ItemRow("IDDocAcqTestata")))
      ' Rows.Find looks up by primary key, so the returned table must have its key set on the
      ' TotDocAcq code; a missing code row makes the indexer fail on Nothing.
      Item.Imponibile = CDec(ImpImp.Rows.Find(CInt(Enumerati.TotDocAcq.Imponibile))("Valore"))
      Item.Imposta = CDec(ImpImp.Rows.Find(CInt(Enumerati.TotDocAcq.Imposta))("Valore"))
    End Using

    Item.MultiForn = CBool(ItemRow("FLMultiForn"))
    Item.DataTrasmissione = CDate(ItemRow("DataTrasmissione"))
    ' FLIsDocRif is optional too; when absent, IsDocRif keeps the loaded or default value. Fields
    ' never set here, such as DecArrotondamento and EmessaFattVend, also keep those values.
    If ItemRow("FLIsDocRif") IsNot Nothing AndAlso
            Not IsDBNull(ItemRow("FLIsDocRif")) Then
      Item.IsDocRif = CBool(ItemRow("FLIsDocRif"))
    End If
    Item.Nota = ItemRow("Nota").ToString

    Return Item

  End Function

  ''' <summary>
  ''' The connection is opened at construction, so every method can use _DBConn without checking it,
  ''' and failures to connect surface here.
  ''' </summary>
  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

    _DBParams = DBParams
    Dim MSSQLServer As New MSSqlServer
    _DBConn = MSSQLServer.OpenDBConn(DBParams, 400, 120)

  End Sub

#Region "IDisposable Support"
  Private disposedValue As Boolean = False

  ''' <summary>
  ''' The connection is closed and released only when it is open. disposedValue is set afterwards in
  ''' every case, so later calls do nothing.
  ''' </summary>
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing Then
        If _DBConn.State = ConnectionState.Open Then
          _DBConn.Close()
          _DBConn.Dispose()
          _DBConn = Nothing
        End If
      End If
    End If
    Me.disposedValue = True
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
#End Region

End Class
