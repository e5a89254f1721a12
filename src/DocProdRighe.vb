' Provides data access for the lines of a production document: each line belongs to a header
' identified by IDDocProdTestata and is numbered by NumRiga. The DocProdRiga structure carries one
' line between the database, DataTable rows and callers. DataRow2Item and Item2DataRow convert
' between the structure and a DataRow, and AddItem, UpdItem and DelItem send it to stored
' procedures over the connection opened at construction or by InitDBConn. Reads go through the
' view viewDocProdRighe, while Count and ClearAllRows work on the table directly. Writes store the
' procedure's timestamp back into the ByRef item, and updates and deletes send that timestamp
' again, so an item must carry the timestamp it was read or saved with.
Imports System.Data.SqlClient
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

Public Class DocProdRighe
  Implements IDisposable

  ''' <summary>
  ''' Line kind, stored as its numeric value: AddItem and UpdItem send CodTipo.ToString("D"), so
  ''' Nota travels as "3" and Articolo as "1"; GetItem and DataRow2Item cast the stored number back
  ''' to the enum.
  ''' </summary>
  Public Enum Tipo As Short
    Articolo = 1
    Nota = 3
  End Enum

  ''' <summary>
  ''' Outcome codes of CheckItem; OK is 0 and each other value names the first rule the line broke.
  ''' </summary>
  Public Enum CheckItemResult
    OK = 0

    ''' <summary>
    ''' Quantità articolo deve essere maggiore di 0
    ''' </summary>
    QuantitaArtValoreErrato = 1

    ''' <summary>
    ''' Quantità misura articolo deve essere maggiore o uguale a 0 perchè non è un articolo di magazzino
    ''' </summary>
    QtaMisuraArtValoreErrato = 2

    ''' <summary>
    ''' Quantità componente distinta base deve essere maggiore di 0
    ''' </summary>
    QuantitaComponenteDistintaBaseValoreErrato = 3

    ''' <summary>
    ''' Per il materiale in fase di carico/scarico materie prime è obbligatorio indicare un componente di distinta base
    ''' </summary>
    IDArtDistintaBaseObbligatorio = 4

    ''' <summary>
    ''' Per il materiale in fase di carico/scarico materie prime è obbligatorio indicare un componente di distinta base
    ''' </summary>
    IDCompDistintaBaseObbligatorio = 5
  End Enum

  ''' <summary>
  ''' One document line as a value type: copies are independent, so methods that must hand back a
  ''' new timestamp take it ByRef. A bare New leaves strings as Nothing and IDs as 0, so the code
  ''' calls SetDefault to get the -1 IDs and empty strings it tests for.
  ''' </summary>
  Public Structure DocProdRiga
    Dim IDDocProdTestata As Long
    Dim NumRiga As Integer
    Dim CodTipo As Tipo
    Dim IDArt As Integer 'Chiave referenziale con Articoli.IDArt
    Dim CodArt As String
    Dim DescrArt As String
    Dim IDUnitaMisuraArt As Integer
    Dim QuantitaArt As Integer
    Dim QtaMisuraArt As Decimal
    Dim CostoArt As Decimal
    Dim AliquotaIVA As Decimal
    Dim Imponibile As Decimal
    Dim Imposta As Decimal
    Dim IDArtDistintaBase As Integer
    Dim TempoOperatore As Integer
    Dim IDCompDistintaBase As Integer
    Dim CodCompDistintaBase As String
    Dim DescrCompDistintaBase As String
    Dim IDUnitaMisuraCompDistinaBase As Integer
    Dim QuantitaCompDistintaBase As Decimal
    Dim Nota As String
    Dim TimeStamp As Object
    ''' <summary>
    ''' Resets to an empty Articolo line: every ID becomes -1, which CheckItem and Item2DataRow read
    ''' as not set, quantities and amounts become 0, strings become empty and TimeStamp becomes
    ''' Nothing.
    ''' </summary>
    Public Sub SetDefault()
      Me.IDDocProdTestata = -1
      Me.NumRiga = -1
      Me.CodTipo = Tipo.Articolo
      Me.IDArt = -1
      Me.CodArt = String.Empty
      Me.DescrArt = String.Empty
      Me.IDUnitaMisuraArt = -1
      Me.QuantitaArt = 0
      Me.QtaMisuraArt = 0
      Me.CostoArt = 0
      Me.AliquotaIVA = 0
      Me.Imponibile = 0
      Me.Imposta = 0
      Me.IDArtDistintaBase = -1
      Me.TempoOperatore = 0
      Me.IDCompDistintaBase = -1
      Me.CodCompDistintaBase = String.Empty
      Me.DescrCompDistintaBase = String.Empty
      Me.IDUnitaMisuraCompDistinaBase = -1
      Me.QuantitaCompDistintaBase = 0
      Me.Nota = String.Empty
      Me.TimeStamp = Nothing
    End Sub
  End Structure

  ''' <summary>
  ''' Count and ClearAllRows target the table; GetItem and ItemList read the view, which also
  ''' supplies lookup columns such as the unit symbols.
  ''' </summary>
  Public Const TableName As String = "DocProdRighe"
  Public Const ViewName As String = "viewDocProdRighe"

  ''' <summary>
  ''' Column names shared by SQL text, DataRow access and the structure mapping, so renaming one
  ''' affects all three.
  ''' </summary>
  Public Const TableField_IDDocProdTestata As String = "IDDocProdTestata"
  Public Const TableField_NumRiga As String = "NumRiga"
  Public Const TableField_CodTipo As String = "CodTipo"
  Public Const TableField_IDArt As String = "IDArt"
  Public Const TableField_CodArt As String = "CodArt"
  Public Const TableField_DescrArt As String = "DescrArt"
  Public Const TableField_IDUnitaMisuraArt As String = "IDUnitaMisuraArt"
  Public Const TableField_QuantitaArt As String = "QuantitaArt"
  Public Const TableField_QtaMisuraArt As String = "QtaMisuraArt"
  Public Const TableField_CostoArt As String = "CostoArt"
  Public Const TableField_AliquotaIVA As String = "AliquotaIVA"
  Public Const TableField_Imponibile As String = "Imponibile"
  Public Const TableField_Imposta As String = "Imposta"
  Public Const TableField_IDArtDistintaBase As String = "IDArtDistintaBase"
  Public Const TableField_TempoOperatore As String = "TempoOperatore"
  Public Const TableField_IDCompDistintaBase As String = "IDCompDistintaBase"
  Public Const TableField_CodCompDistintaBase As String = "CodCompDistintaBase"
  Public Const TableField_DescrCompDistintaBase As String = "DescrCompDistintaBase"
  Public Const TableField_IDUnitaMisuraCompDistinaBase As String = "IDUnitaMisuraCompDistinaBase"
  Public Const TableField_QuantitaCompDistintaBase As String = "QuantitaCompDistintaBase"
  Public Const TableField_Nota As String = "Nota"
  Public Const TableField_TimeStampCol As String = "TimeStampCol"

  ''' <summary>
  ''' Not a stored column: ItemList adds it as a computed DataColumn when both Imposta and
  ''' Imponibile are selected.
  ''' </summary>
  Public Const TableField_Totale As String = "Totale"

  'Campi usati nella view della lista delle righe della FmDocProdRighe
  Public Const TableField_CodArtDistintaBase As String = "CodArtDistintaBase"
  ''' <summary>
  ''' Columns present only in the view; Item2DataRow fills the two unit symbols, so a DataRow passed
  ''' to it must have those columns.
  ''' </summary>
  Public Const TableField_DescrEstesaArtDistintaBase As String = "DescrEstesaArtDistintaBase"
  Public Const TableField_SiglaUMArt As String = "SiglaUMArt"
  Public Const TableField_SiglaUMCompDistintaBase As String = "SiglaUMCompDistintaBase"
  Public Const TableField_CodTipoTestata As String = "CodTipoTestata"
  Public Const TableField_CodTipoUtilizoCompDistintaBase As String = "CodTipoUtilizoCompDistintaBase"

  ''' <summary>
  ''' Grid header texts; the vbCrLf in some captions splits the heading over two lines.
  ''' </summary>
  Public Const CaptionField_CodArt As String = "Codice"
  Public Const CaptionField_DescrArt As String = "Descrizione"
  Public Const CaptionField_SiglaUMArt As String = "U.M."
  Public Const CaptionField_QuantitaArt As String = "Quantità"
  Public Const CaptionField_QtaMisuraArt As String = "Q.tà Misura"
  Public Const CaptionField_AliquotaIVA As String = "Aliquota" & vbCrLf & "I.V.A."
  Public Const CaptionField_CostoArt As String = "Costo"

  Public Const CaptionField_CodCompDistintaBase As String = "Codice"
  Public Const CaptionField_DescrCompDistintaBase As String = "Descrizione"
  Public Const CaptionField_SiglaUMCompDistintaBase As String = "U.M."
  Public Const CaptionField_QuantitaCompDistintaBase As String = "Quantità"
  Public Const CaptionField_Imponibile As String = "Imponibile"
  Public Const CaptionField_Imposta As String = "Imposta"
  Public Const CaptionField_Totale As String = "Totale"

  Public Const CaptionField_DescrEstesaArtDistintaBase As String = "Distinta Base"

  Public Const CaptionField_TempoOperatore As String = "Tempo (min.)" & vbCrLf & "Operatore"


  ''' <summary>
  ''' Single connection used by every instance method; it stays Nothing after the parameterless
  ''' constructor until InitDBConn runs.
  ''' </summary>
  Private _DBConn As SqlConnection = Nothing
  ''' <summary>
  ''' Set by Dispose(Boolean) so that a second Dispose skips the release block.
  ''' </summary>
  Private disposedValue As Boolean = False

  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    Dim DB As New MSSqlServer
    Me._DBConn = DB.OpenDBConn(DBParams, 400, 120)
  End Sub

  ''' <summary>
  ''' Leaves the connection unset, so InitDBConn must be called before any database method,
  ''' otherwise they receive Nothing as the connection.
  ''' </summary>
  Public Sub New()
    Me._DBConn = Nothing
  End Sub

  ''' <summary>
  ''' Apertura connessione al DB
  ''' </summary>
  ''' <param name="DBParams"></param>
  ''' <remarks></remarks>
  Public Sub InitDBConn(ByVal DBParams As MSSqlServer.DBParams)
    ' Replaces the current connection reference with a newly opened one, using the same arguments
    ' as the opening constructor.
    Dim DB As New MSSqlServer
    Me._DBConn = DB.OpenDBConn(DBParams, 400, 120)
  End Sub

  ''' <summary>
  ''' Salvataggio lista righe documento
  ''' </summary>
  ''' <param name="IDDocProdTestata"></param>
  ''' <param name="Items"></param>
  ''' <remarks></remarks>
  Public Sub AddItems(ByVal IDDocProdTestata As Long, ByVal Items As DataTable)
    ' Reused for each row; DataRow2Item rebuilds it from SetDefault each time, so no field carries
    ' over from the previous row.
    Dim Riga As New DocProdRiga
    For Each itemRow As DataRow In Items.Rows
      ' The header ID argument overrides whatever IDDocProdTestata the row holds, so rows built
      ' for a new document get the saved header's key; for header 42 with rows numbered 1 and 2,
      ' the inserted keys are (42,1) and (42,2).
      Riga = DataRow2Item(itemRow, IDDocProdTestata)
      ' Riga is passed ByRef, so the returned timestamp lands in this local copy and not in the
      ' Items table.
      Me.AddItem(Riga)
    Next
  End Sub

  ''' <summary>
  ''' Salvataggio riga documento
  ''' </summary>
  ''' <param name="Item"></param>
  ''' <remarks></remarks>
  Public Sub AddItem(ByRef Item As DocProdRiga)
    Dim DB As New MSSqlServer
    ' Names @TimeStampCol as the timestamp parameter, so after execution its value can be read
    ' from TimeStampFieldValue.
    Dim sp As New MSSqlServer.SqlDBStoredProc("uspInsDocProdRighe", "@TimeStampCol", Nothing)
    With sp
      ' Names and values are matched by position, so a new column must go into both arrays at the
      ' same index.
      .ParamNames = {"@IDDocProdTestata",
                     "@NumRiga",
                     "@CodTipo",
                     "@IDArt",
                     "@CodArt",
                     "@DescrArt",
                     "@IDUnitaMisuraArt",
                     "@QuantitaArt",
                     "@QtaMisuraArt",
                     "@CostoArt",
                     "@AliquotaIVA",
                     "@Imponibile",
                     "@Imposta",
                     "@IDArtDistintaBase",
                     "@TempoOperatore",
                     "@IDCompDistintaBase",
                     "@CodCompDistintaBase",
                     "@DescrCompDistintaBase",
                     "@IDUnitaMisuraCompDistinaBase",
                     "@QuantitaCompDistintaBase",
                     "@Nota",
                     "@TimeStampCol"}
      ' The last value is Nothing because the caller does not supply @TimeStampCol; the new value
      ' is read back after execution.
      .ParamValues = {Item.IDDocProdTestata,
                      Item.NumRiga,
                      Item.CodTipo.ToString("D"),
                      Item.IDArt,
                      Item.CodArt,
                      Item.DescrArt,
                      Item.IDUnitaMisuraArt,
                      Item.QuantitaArt,
                      Item.QtaMisuraArt,
                      Item.CostoArt,
                      Item.AliquotaIVA,
                      Item.Imponibile,
                      Item.Imposta,
                      Item.IDArtDistintaBase,
                      Item.TempoOperatore,
                      Item.IDCompDistintaBase,
                      Item.CodCompDistintaBase,
                      Item.DescrCompDistintaBase,
                      Item.IDUnitaMisuraCompDistinaBase,
                      Item.QuantitaCompDistintaBase,
                      Item.Nota,
                      Nothing}
    End With
    DB.ExecStoredProcedure(sp, Me._DBConn, Nothing, 360)
    ' Logs the saved key and quantities with grouping separators and three decimals, so a
    ' QtaMisuraArt of 1234.5 logs as 1,234.500 under an en-US culture.
    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Save riga Prod IDDocProdTestata:{0} NumRiga:{1} CodTipo:{2} IDArt:{3} Quantita:{4:#,##0} QtaMisura:{5:#,##0.000} Costo:{6:#,##0.000} IDArtDistintaBase:{7} IDCompDistinaBase:{8} IDUnitaMisuraCompDistinaBase:{9} QuantitaCompDistintaBase:{10:#,##0.000}", Item.IDDocProdTestata, Item.NumRiga, Item.CodTipo.ToString("D"), Item.IDArt, Item.QuantitaArt, Item.QtaMisuraArt, Item.CostoArt, Item.IDArtDistintaBase, Item.IDCompDistintaBase, Item.IDUnitaMisuraCompDistinaBase, Item.QuantitaCompDistintaBase), Nothing, Nothing)
    ' Returns the timestamp through the ByRef item; a later UpdItem or DelItem sends it back.
    Item.TimeStamp = sp.TimeStampFieldValue
  End Sub

  Public Sub UpdItem(ByRef Item As DocProdRiga)
    Dim DB As New MSSqlServer
    Dim sp As New MSSqlServer.SqlDBStoredProc("uspUpdDocProdRighe", "@TimeStampCol", Nothing)
    With sp
      .ParamNames = {"@IDDocProdTestata",
                     "@NumRiga",
                     "@CodTipo",
                     "@IDArt",
                     "@CodArt",
                     "@DescrArt",
                     "@IDUnitaMisuraArt",
                     "@QuantitaArt",
                     "@QtaMisuraArt",
                     "@CostoArt",
                     "@AliquotaIVA",
                     "@Imponibile",
                     "@Imposta",
                     "@IDArtDistintaBase",
                     "@TempoOperatore",
                     "@IDCompDistinaBase",
                     "@CodCompDistintaBase",
                     "@DescrCompDistintaBase",
                     "@IDUnitaMisuraCompDistinaBase",
                     "@QuantitaCompDistintaBase",
                     "@Nota",
                     "@OriginalTimeStampCol",
                     "@TimeStampCol"}
      .ParamValues = {Item.IDDocProdTestata,
                      Item.NumRiga,
                      Item.CodTipo.ToString("D"),
                      Item.IDArt,
                      Item.CodArt,
                      Item.DescrArt,
                      Item.IDUnitaMisuraArt,
                      Item.QuantitaArt,
                      Item.QtaMisuraArt,
                      Item.CostoArt,
                      Item.AliquotaIVA,
                      Item.Imponibile,
                      Item.Imposta,
                      Item.IDArtDistintaBase,
                      Item.TempoOperatore,
                      Item.IDCompDistintaBase,
                      Item.CodCompDistintaBase,
                      Item.DescrCompDistintaBase,
                      Item.IDUnitaMisuraCompDistinaBase,
                      Item.QuantitaCompDistintaBase,
                      Item.Nota,
                      Item.TimeStamp,
                      Nothing}
    End With
    DB.ExecStoredProcedure(sp, Me._DBConn, Nothing, 360)
    Log.WriteLog(Log.LevelType.Info, Log.LoggerType.File, String.Format("Save riga Prod IDDocProdTestata:{0} NumRiga:{1} CodTipo:{2} IDArt:{3} Quantita:{4:#,##0} QtaMisura:{5:#,##0.000} Costo:{6:#,##0.000} IDArtDistintaBase:{7} IDCompDistinaBase:{8} IDUnitaMisuraCompDistinaBase:{9} QuantitaCompDistintaBase:{10:#,##0.000}", Item.IDDocProdTestata, Item.NumRiga, Item.CodTipo.ToString("D"), Item.IDArt, Item.QuantitaArt, Item.QtaMisuraArt, Item.CostoArt, Item.IDArtDistintaBase, Item.IDCompDistintaBase, Item.IDUnitaMisuraCompDistinaBase, Item.QuantitaCompDistintaBase), Nothing, Nothing)
    Item.TimeStamp = sp.TimeStampFieldValue
  End Sub

  ''' <summary>
  ''' Deletes by header ID and line number and passes the held TimeStamp; no timestamp parameter is
  ''' named for reading back, so the item is taken ByVal and is not changed.
  ''' </summary>
  Public Sub DelItem(ByVal Item As DocProdRiga)
    Dim DB As New MSSqlServer
    Dim sp As New MSSqlServer.SqlDBStoredProc("uspDelDocProdRighe", Nothing, Nothing)
    With sp
      .ParamNames = {"@IDDocProdTestata",
                     "@NumRiga",
                     "@TimeStampCol"}
      .ParamValues = {Item.IDDocProdTestata,
                      Item.NumRiga,
                      Item.TimeStamp}
    End With
    DB.ExecStoredProcedure(sp, Me._DBConn, Nothing, 360)
  End Sub

  Public Function GetItem(ByVal IDDocProdTestata As Long, NumRiga As Integer) As DocProdRiga
    ' Looks up one line in the view; IDDocProdTestata 10 and NumRiga 2 give SELECT * FROM
    ' viewDocProdRighe WHERE IDDocProdTestata = 10 AND NumRiga = 2.
    Dim sqlstr As String = String.Format("SELECT * FROM {0} WHERE IDDocProdTestata = {1} AND NumRiga = {2}", ViewName, IDDocProdTestata, NumRiga)
    Dim db As New MSSqlServer
    Dim dr As SqlDataReader = db.ExecuteReader(sqlstr, Me._DBConn, CommandBehavior.SingleResult, 360)
    Dim fnRet As New DocProdRiga
    ' Defaults make a missing row detectable: if nothing is read, the result keeps NumRiga = -1
    ' and IDDocProdTestata = -1.
    fnRet.SetDefault()

    If dr.Read Then
      fnRet.IDDocProdTestata = IDDocProdTestata
      fnRet.NumRiga = NumRiga
      ' Numeric columns are converted implicitly, so a DBNull in any of them throws; text columns
      ' go through ToString, which turns DBNull into an empty string before Trim.
      fnRet.CodTipo = dr(TableField_CodTipo)
      fnRet.IDArt = dr(TableField_IDArt)
      fnRet.DescrArt = dr(TableField_DescrArt).ToString.Trim
      fnRet.CodArt = dr(TableField_CodArt).ToString.Trim
      fnRet.CodCompDistintaBase = dr(TableField_CodCompDistintaBase).ToString.Trim
      fnRet.DescrCompDistintaBase = dr(TableField_DescrCompDistintaBase).ToString.Trim
      fnRet.IDUnitaMisuraArt = dr(TableField_IDUnitaMisuraArt)
      fnRet.QuantitaArt = dr(TableField_QuantitaArt)
      fnRet.QtaMisuraArt = dr(TableField_QtaMisuraArt)
      fnRet.CostoArt = dr(TableField_CostoArt)
      fnRet.AliquotaIVA = dr(TableField_AliquotaIVA)
      fnRet.Imponibile = dr(TableField_Imponibile)
      fnRet.Imposta = dr(TableField_Imposta)
      fnRet.IDArtDistintaBase = dr(TableField_IDArtDistintaBase)
      fnRet.TempoOperatore = dr(TableField_TempoOperatore)
      fnRet.IDCompDistintaBase = dr(TableField_IDCompDistintaBase)
      fnRet.IDUnitaMisuraCompDistinaBase = dr(TableField_IDUnitaMisuraCompDistinaBase)
      fnRet.QuantitaCompDistintaBase = dr(TableField_QuantitaCompDistintaBase)
      fnRet.Nota = dr(TableField_Nota).ToString.Trim
      fnRet.TimeStamp = dr(DocProdRighe.TableField_TimeStampCol)
    End If
    ' Only the first row is read, and the reader is closed before returning.
    dr.Close()

    Return fnRet
  End Function

  ''' <summary>
  ''' Builds a SELECT over the view from optional parts; Fields {"CodArt","Nota"}, Filter
  ''' "IDDocProdTestata = 5" and Sort "NumRiga" give SELECT CodArt,Nota FROM viewDocProdRighe WHERE
  ''' IDDocProdTestata = 5 ORDER BY NumRiga. Filter and Sort are appended as given.
  ''' </summary>
  Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                           Optional ByVal Filter As String = Nothing,
                           Optional ByVal Sort As String = Nothing) As DataTable
    Dim strSQL As String = "SELECT {0} FROM {1}"

    ' Nothing or an empty array selects every column.
    If Fields Is Nothing OrElse Fields.Length = 0 Then
      strSQL = String.Format(strSQL, "*", ViewName)
    Else
      strSQL = String.Format(strSQL, String.Join(",", Fields), ViewName)
    End If

    ' Filter and sort strings that are Nothing, empty or only whitespace add no clause.
    If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then
      strSQL &= " WHERE " & Filter
    End If

    If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then
      strSQL &= " ORDER BY " & Sort
    End If

    Dim db As New MSSqlServer
    Dim fnRet As DataTable = db.GetDataTable(strSQL, Me._DBConn, {TableField_IDDocProdTestata, TableField_NumRiga}, 360, Nothing)
    ' Named after the table even though the data comes from the view.
    fnRet.TableName = TableName

    ' Totale is computed by the DataTable from the expression, so it follows edits to the two
    ' source columns; with Imposta 22 and Imponibile 100 it shows 122. If either column is left
    ' out of Fields, no Totale column exists.
    If fnRet.Columns.Contains(TableField_Imposta) AndAlso fnRet.Columns.Contains(TableField_Imponibile) Then
      Dim expr As String = String.Format("[{0}] + [{1}]", TableField_Imposta, TableField_Imponibile)
      fnRet.Columns.Add(New DataColumn(TableField_Totale, GetType(Decimal), expr))
    End If

    Return fnRet
  End Function

  ''' <summary>
  ''' Removes every line of one header directly in the table in a single statement, without checking
  ''' timestamps.
  ''' </summary>
  Public Sub ClearAllRows(ByVal IDDocProdTestata As Long)
    Dim strSQL As String = String.Format("DELETE FROM {0} WHERE IDDocProdTestata = {1}", TableName, IDDocProdTestata)
    Dim db As New MSSqlServer
    db.ExecuteNonQuery(strSQL, Me._DBConn, 30)
  End Sub

  ''' <summary>
  ''' convalida di posizione riga prima di aggiungerla alla lista
  ''' </summary>
  ''' <param name="Item"></param>
  ''' <param name="QtaMisuraArtRichiesta"></param>
  Public Function CheckItem(ByRef Item As DocProdRiga, TipoDoc As DocProdTestate.Tipo, Optional QtaMisuraArtRichiesta As Boolean = False) As CheckItemResult
    ' Checks run in order and the first failure is returned, so a line with QuantitaArt 0 and no
    ' component reports QuantitaArtValoreErrato.
    Dim fnRit As CheckItemResult = CheckItemResult.OK

    If Item.QuantitaArt = 0 Then Return CheckItemResult.QuantitaArtValoreErrato
    ' QtaMisuraArt is checked only when the caller asks for it.
    If QtaMisuraArtRichiesta AndAlso Item.QtaMisuraArt = 0 Then Return CheckItemResult.QtaMisuraArtValoreErrato

    ' For UscitaMagCaricoMateriePrime documents, the line needs a component (IDCompDistintaBase
    ' not -1, the SetDefault value) and then a nonzero QuantitaCompDistintaBase.
    If TipoDoc = DocProdTestate.Tipo.UscitaMagCaricoMateriePrime Then
      If Item.IDCompDistintaBase = -1 Then
        Return CheckItemResult.IDCompDistintaBaseObbligatorio
      ElseIf Item.QuantitaCompDistintaBase = 0 Then
        Return CheckItemResult.QuantitaComponenteDistintaBaseValoreErrato
      End If
    End If
    ' For EntrataMagScaricoMateriePrime documents, only IDArtDistintaBase must be set; the
    ' component fields are not checked here.
    If TipoDoc = DocProdTestate.Tipo.EntrataMagScaricoMateriePrime Then
      If Item.IDArtDistintaBase = -1 Then
        Return CheckItemResult.IDArtDistintaBaseObbligatorio
      End If
    End If

    Return fnRit
  End Function


  ''' <summary>
  ''' Counts rows in the table rather than the view, so Filter may only refer to DocProdRighe
  ''' columns; Nothing or empty counts every line. The scalar result is converted implicitly to
  ''' Integer.
  ''' </summary>
  Public Function Count(Optional ByVal Filter As String = Nothing) As Integer
    Dim strSQL As String = String.Format("SELECT COUNT(*) FROM {0}", TableName)
    If Not String.IsNullOrEmpty(Filter) Then
      strSQL &= " WHERE " & Filter
    End If
    Dim db As New MSSqlServer
    Return db.ExecuteScalar(strSQL, Me._DBConn)
  End Function

  ''' <summary>
  ''' Copies an item into a row shaped like the view output and resolves unit symbols through
  ''' UnitaMisura.Rows.Find, which needs a primary key on that table. Find returns Nothing for an
  ''' unknown ID, and the Sigla access then throws.
  ''' </summary>
  Public Shared Sub Item2DataRow(ByVal Item As DocProdRiga, ByRef ItemRow As DataRow, ByVal UnitaMisura As DataTable)
    ItemRow(TableField_IDDocProdTestata) = Item.IDDocProdTestata
    ItemRow(TableField_NumRiga) = Item.NumRiga
    ItemRow(TableField_CodTipo) = Item.CodTipo
    ItemRow(TableField_IDArt) = Item.IDArt
    ItemRow(TableField_CodArt) = Item.CodArt
    ItemRow(TableField_DescrArt) = Item.DescrArt
    ItemRow(TableField_IDUnitaMisuraArt) = Item.IDUnitaMisuraArt
    ItemRow(TableField_SiglaUMArt) = UnitaMisura.Rows.Find(Item.IDUnitaMisuraArt)("Sigla").ToString
    ItemRow(TableField_QuantitaArt) = Item.QuantitaArt
    ItemRow(TableField_QtaMisuraArt) = Item.QtaMisuraArt
    ItemRow(TableField_CostoArt) = Item.CostoArt
    ItemRow(TableField_AliquotaIVA) = Item.AliquotaIVA
    ItemRow(TableField_Imponibile) = Item.Imponibile
    ItemRow(TableField_Imposta) = Item.Imposta
    ItemRow(TableField_IDArtDistintaBase) = Item.IDArtDistintaBase
    ItemRow(TableField_TempoOperatore) = Item.TempoOperatore
    ItemRow(TableField_IDCompDistintaBase) = Item.IDCompDistintaBase
    ItemRow(TableField_CodCompDistintaBase) = Item.CodCompDistintaBase
    ItemRow(TableField_DescrCompDistintaBase) = Item.DescrCompDistintaBase
    ItemRow(TableField_IDUnitaMisuraCompDistinaBase) = Item.IDUnitaMisuraCompDistinaBase
    ' -1 means no component unit, so the symbol is left blank and no lookup is done; the article
    ' unit has no such branch and must always be found.
    If Item.IDUnitaMisuraCompDistinaBase = -1 Then
      ItemRow(TableField_SiglaUMCompDistintaBase) = String.Empty
    Else
      ItemRow(TableField_SiglaUMCompDistintaBase) = UnitaMisura.Rows.Find(Item.IDUnitaMisuraCompDistinaBase)("Sigla").ToString
    End If
    ItemRow(TableField_QuantitaCompDistintaBase) = Item.QuantitaCompDistintaBase
    ItemRow(TableField_Nota) = Item.Nota
    ItemRow(TableField_TimeStampCol) = Item.TimeStamp
  End Sub

  ''' <summary>
  ''' Reverse of Item2DataRow, ignoring the view-only columns. The default -1 keeps the row's own
  ''' header ID, and any other value replaces it, as AddItems relies on.
  ''' </summary>
  Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional ByVal IDDocProdTestata As Long = -1) As DocProdRiga
    Dim fnRet As New DocProdRiga
    fnRet.SetDefault()
    If IDDocProdTestata = -1 Then
      fnRet.IDDocProdTestata = ItemRow(TableField_IDDocProdTestata)
    Else
      fnRet.IDDocProdTestata = IDDocProdTestata
    End If
    fnRet.NumRiga = ItemRow(TableField_NumRiga)
    ' Same conversion rules as GetItem: numeric columns throw on DBNull, while text columns become
    ' empty strings.
    fnRet.CodTipo = ItemRow(TableField_CodTipo)
    fnRet.IDArt = ItemRow(TableField_IDArt)
    fnRet.CodArt = ItemRow(TableField_CodArt).ToString.Trim
    fnRet.DescrArt = ItemRow(TableField_DescrArt).ToString.Trim
    fnRet.IDUnitaMisuraArt = ItemRow(TableField_IDUnitaMisuraArt)
    fnRet.QuantitaArt = ItemRow(TableField_QuantitaArt)
    fnRet.QtaMisuraArt = ItemRow(TableField_QtaMisuraArt)
    fnRet.CostoArt = ItemRow(TableField_CostoArt)
    fnRet.AliquotaIVA = ItemRow(TableField_AliquotaIVA)
    fnRet.Imponibile = ItemRow(TableField_Imponibile)
    fnRet.Imposta = ItemRow(TableField_Imposta)
    fnRet.IDArtDistintaBase = ItemRow(TableField_IDArtDistintaBase)
    fnRet.TempoOperatore = ItemRow(TableField_TempoOperatore)
    fnRet.IDCompDistintaBase = ItemRow(TableField_IDCompDistintaBase)
    fnRet.CodCompDistintaBase = ItemRow(TableField_CodCompDistintaBase).ToString.Trim
    fnRet.DescrCompDistintaBase = ItemRow(TableField_DescrCompDistintaBase).ToString.Trim
    fnRet.IDUnitaMisuraCompDistinaBase = ItemRow(TableField_IDUnitaMisuraCompDistinaBase)
    fnRet.QuantitaCompDistintaBase = ItemRow(TableField_QuantitaCompDistintaBase)
    fnRet.Nota = ItemRow(TableField_Nota).ToString.Trim
    ' Carries the row's timestamp so the item can be passed straight to UpdItem or DelItem.
    fnRet.TimeStamp = ItemRow(TableField_TimeStampCol)
    Return fnRet
  End Function

  ''' <summary>
  ''' Closes and releases the connection only on an explicit Dispose while it is open; the flag is
  ''' set in every case, so later calls skip the block.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
    If Not Me.disposedValue Then
      If disposing AndAlso Me._DBConn IsNot Nothing AndAlso Me._DBConn.State = ConnectionState.Open Then
        Me._DBConn.Close()
        Me._DBConn.Dispose()
        Me._DBConn = Nothing
      End If
    End If
    Me.disposedValue = True
  End Sub

  ''' <summary>
  ''' Releases the connection through Dispose(True) and removes the object from finalization.
  ''' </summary>
  Public Sub Dispose() Implements IDisposable.Dispose
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub

End Class
