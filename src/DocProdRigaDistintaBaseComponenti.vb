' Reads and writes the bill-of-materials component rows attached to a production document line,
' all through one SQL Server connection that the constructor opens and Dispose closes. ItemList
' selects from the view and adds two computed scrap columns. DataRow2Item turns such a row into
' the DocProdRigaDistintaBaseComponente structure, and AddItems sends each converted row to
' AddItem, which inserts it through a stored procedure and stores the returned timestamp. The two
' Compute functions ask database scalar functions for a component's cost.
Imports Sydadex.DB.SqlServer

Public Class DocProdRigaDistintaBaseComponenti
  Implements IDisposable

  ''' <summary>
  ''' One component row in memory; its fields follow the same order as the parameters of the insert
  ''' procedure in AddItem. TimeStamp is Object because it only holds whatever value the procedure
  ''' hands back.
  ''' </summary>
  Public Structure DocProdRigaDistintaBaseComponente
    Public IDDocProdTestata As Long
    Public NumRiga As Integer
    Public IDCompDistintaBase As Integer
    Public NumRigaDistintaBase As Integer
    Public DescrCompDistintaBase As String
    Public CodTipoCompDistintaBase As Sydadex.Base.Enumerati.ComponentiDiBa_Tipo
    Public IDUnitaMisuraCompDistintaBase As Integer
    Public QuantitaCompDistintaBase As Decimal
    Public PercScartoCompDistintaBase As Decimal
    Public CostoUnitarioCompDistintaBase As Decimal
    Public CostoCompDistintaBase As Decimal
    Public FLFissoCompDistintaBase As Boolean
    Public IDUnitaMisura As Integer
    Public QtaCalcolataCompDistintaBase As Decimal
    Public Quantita As Decimal
    Public QtaLordaScarto As Decimal
    Public Costo As Decimal
    Public Nota As String
    Public TimeStamp As Object

    ''' <summary>
    ''' Marks IDs and row numbers as unset with -1 and zeroes every amount. DataRow2Item calls it
    ''' first and then overwrites every field except TimeStamp, which stays Nothing until AddItem
    ''' fills it.
    ''' </summary>
    Public Sub SetDefault()
      IDDocProdTestata = -1
      NumRiga = -1
      IDCompDistintaBase = -1
      NumRigaDistintaBase = -1
      DescrCompDistintaBase = String.Empty
      CodTipoCompDistintaBase = Sydadex.Base.Enumerati.ComponentiDiBa_Tipo.Articolo
      IDUnitaMisuraCompDistintaBase = -1
      QuantitaCompDistintaBase = 0
      PercScartoCompDistintaBase = 0
      CostoUnitarioCompDistintaBase = 0
      CostoCompDistintaBase = 0
      FLFissoCompDistintaBase = False
      IDUnitaMisura = -1
      QtaCalcolataCompDistintaBase = 0
      Quantita = 0
      QtaLordaScarto = 0
      Costo = 0
      Nota = String.Empty
      TimeStamp = Nothing
    End Sub

  End Structure

  ''' <summary>
  ''' Reads go through ViewName, while TableName is only used to label the DataTable that ItemList
  ''' returns.
  ''' </summary>
  Public Const TableName As String = "DocProdRiga_DistintaBaseComp"
  Public Const ViewName As String = "viewDocProdRiga_DistintaBaseComp"

  Public Const TableField_IDDocProdTestata As String = "IDDocProdTestata"
  Public Const TableField_NumRiga As String = "NumRiga"
  Public Const TableField_IDCompDistintaBase As String = "IDCompDistintaBase"
  Public Const TableField_NumRigaDistintaBase As String = "NumRigaDistintaBase"
  Public Const TableField_DescrCompDistintaBase As String = "DescrCompDistintaBase"
  Public Const TableField_CodTipoCompDistintaBase As String = "CodTipoCompDistintaBase"
  Public Const TableField_IDUnitaMisuraCompDistintaBase As String = "IDUnitaMisuraCompDistintaBase"
  Public Const TableField_QuantitaCompDistintaBase As String = "QuantitaCompDistintaBase"
  Public Const TableField_PercScartoCompDistintaBase As String = "PercScartoCompDistintaBase"
  ''' <summary>
  ''' ItemList creates QtaScarto and CostoScarto as expression columns rather than reading them from
  ''' the database.
  ''' </summary>
  Public Const TableField_QtaScartoCompDistintaBase As String = "QtaScartoCompDistintaBase"
  Public Const TableField_CostoScartoCompDistintaBase As String = "CostoScartoCompDistintaBase"
  Public Const TableField_CostoUnitarioCompDistintaBase As String = "CostoUnitarioCompDistintaBase"
  Public Const TableField_CostoCompDistintaBase As String = "CostoCompDistintaBase"
  Public Const TableField_FLFissoCompDistintaBase As String = "FLFissoCompDistintaBase"
  Public Const TableField_IDUnitaMisura As String = "IDUnitaMisura"
  Public Const TableField_QtaCalcolataCompDistintaBase As String = "QtaCalcolataCompDistintaBase"
  Public Const TableField_Quantita As String = "Quantita"
  Public Const TableField_QtaLordaScarto As String = "QtaLordaScarto"
  Public Const TableField_Costo As String = "Costo"

  Public Const TableField_Nota As String = "Nota"
  Public Const TableField_TimeStampCol As String = "TimeStampCol"
  Public Const TableField_DescrTipoCompDistintaBase As String = "DescrTipoCompDistintaBase"
  Public Const TableField_SiglaUMCompDistitnaBase As String = "SiglaUMCompDistintaBase"
  Public Const TableField_SiglaUMRifCompDistitnaBase As String = "SiglaUMRifCompDistintaBase"
  Public Const TableField_CoefConvUMRifCompDistintaBase As String = "CoefConvUMRifCompDistintaBase"

  Public Const TableField_SiglaUM As String = "SiglaUM"

  ''' <summary>
  ''' Display captions paired with the field constants above; nothing in this class reads them.
  ''' </summary>
  Public Const CaptionField_DescrCompDistintaBase As String = "Descrizione"
  Public Const CaptionField_DescrTipoCompDistintaBase As String = "Tipo"
  Public Const CaptionField_FLFissoCompDistintaBase As String = "Fisso"
  Public Const CaptionField_SiglaUMCompDistitnaBase As String = "U.M."
  Public Const CaptionField_QuantitaCompDistintaBase As String = "Quantità"
  Public Const CaptionField_PercScartoCompDistintaBase As String = "% Scarto"
  Public Const CaptionField_CostoCompDistintaBase As String = "Costo"

  Public Const CaptionField_SiglaUM As String = "U.M."
  Public Const CaptionField_QtaCalcolataCompDistintaBase As String = "Q.tà Calcolata"
  Public Const CaptionField_QtaScartoCompDistintaBase As String = "Q.tà Scarto"
  Public Const CaptionField_CostoScartoCompDistintaBase As String = "Costo Scarto"
  Public Const CaptionField_Quantita As String = "Quantità"
  Public Const CaptionField_Costo As String = "Costo"

  Public Const CaptionField_Nota As String = "Nota"

  ''' <summary>
  ''' Opened by New and reused by every query, insert and scalar call of the instance.
  ''' </summary>
  Private _DBConn As SqlClient.SqlConnection = Nothing

  ''' <summary>
  ''' A Nothing table does nothing. The header id is passed on, so each row gets that id instead of
  ''' its own column unless -1 is given, in which case DataRow2Item reads the row's value. Rows are
  ''' inserted one call at a time.
  ''' </summary>
  Public Sub AddItems(IDDocProdTestata As Long, Items As DataTable)

    If Items Is Nothing Then Exit Sub

    Dim Item As New DocProdRigaDistintaBaseComponente

    For Each row As DataRow In Items.Rows
      Item = DataRow2Item(row, IDDocProdTestata)
      AddItem(Item)
    Next

  End Sub

  ''' <summary>
  ''' ByRef so that the timestamp written at the end reaches the caller's variable. ParamNames and
  ''' ParamValues are matched by position, so a new field must go at the same index in both arrays.
  ''' </summary>
  Public Sub AddItem(ByRef Item As DocProdRigaDistintaBaseComponente)

    Dim SPC As New MSSqlServer.SqlDBStoredProc("uspInsDocProdRigaDistintaBaseComp", "@TimeStampCol")

    With SPC

      .ParamNames = {
         "@IDDocProdTestata",
         "@NumRiga",
         "@IDCompDistintaBase",
         "@NumRigaDistintaBase",
         "@DescrCompDistintaBase",
         "@CodTipoCompDistintaBase",
         "@IDUnitaMisuraCompDistintaBase",
         "@QuantitaCompDistintaBase",
         "@PercScartoCompDistintaBase",
         "@CostoUnitarioCompDistintaBase",
         "@CostoCompDistintaBase",
         "@FLFissoCompDistintaBase",
         "@IDUnitaMisura",
         "@QtaCalcolataCompDistintaBase",
         "@Quantita",
         "@QtaLordaScarto",
         "@Costo",
         "@Nota",
         "@TimeStampCol"
      }

      ' The "D" format sends the enum's numeric value as text, so a member with value 1 is sent as
      ' "1", not as its name. The last value is Nothing because @TimeStampCol is the procedure's
      ' returned column, named in the constructor above.
      .ParamValues = {
         Item.IDDocProdTestata,
         Item.NumRiga,
         Item.IDCompDistintaBase,
         Item.NumRigaDistintaBase,
         Item.DescrCompDistintaBase,
         Item.CodTipoCompDistintaBase.ToString("D"),
         Item.IDUnitaMisuraCompDistintaBase,
         Item.QuantitaCompDistintaBase,
         Item.PercScartoCompDistintaBase,
         Item.CostoUnitarioCompDistintaBase,
         Item.CostoCompDistintaBase,
         Item.FLFissoCompDistintaBase,
         Item.IDUnitaMisura,
         Item.QtaCalcolataCompDistintaBase,
         Item.Quantita,
         Item.QtaLordaScarto,
         Item.Costo,
         Item.Nota,
         Nothing
      }
    End With

    Dim DBSQL As New MSSqlServer
    Dim res = DBSQL.ExecStoredProcedure(SPC, _DBConn, , 360)

    ' Read only after the procedure has run, because SPC holds the returned timestamp only from
    ' then on.
    Item.TimeStamp = SPC.TimeStampFieldValue

  End Sub

  ''' <summary>
  ''' Builds the SQL as text: Nothing or empty Fields gives "*", and non-blank Filter and Sort are
  ''' appended unchanged. For example, Fields {"NumRiga","Costo"} with Filter "IDDocProdTestata = 5"
  ''' gives "SELECT NumRiga,Costo FROM viewDocProdRiga_DistintaBaseComp WHERE IDDocProdTestata = 5".
  ''' </summary>
  Public Function ItemList(Optional ByVal Fields() As String = Nothing,
                           Optional ByVal Filter As String = Nothing,
                           Optional ByVal Sort As String = Nothing) As DataTable

    Dim Query As String = "SELECT {0} FROM {1}"

    If Fields Is Nothing OrElse Fields.Length = 0 Then
      Query = String.Format(Query, "*", ViewName)
    Else
      Query = String.Format(Query, String.Join(",", Fields), ViewName)
    End If

    If Filter IsNot Nothing AndAlso Not Filter.Trim.Equals(String.Empty) Then
      Query &= " WHERE " & Filter
    End If

    If Sort IsNot Nothing AndAlso Not Sort.Trim.Equals(String.Empty) Then
      Query &= " ORDER BY " & Sort
    End If

    Dim dt As DataTable = New MSSqlServer().GetDataTable(Query, _DBConn, {
                                                         TableField_IDDocProdTestata,
                                                         TableField_NumRiga,
                                                         TableField_IDCompDistintaBase,
                                                         TableField_NumRigaDistintaBase
                                                         })

    dt.TableName = TableName

    'Calcola la colonna Costo Scarto!
    Dim exp As String = String.Format("IIF({1} = 0, 0, ((({0} * 100) / (100 - {1})) * {2}) - {3})", TableField_CostoUnitarioCompDistintaBase,
                                      TableField_PercScartoCompDistintaBase,
                                      TableField_Quantita,
                                      TableField_Costo)
    ' Gives CostoUnitario*100/(100-Perc)*Quantita minus Costo, or 0 when Perc is 0. For example, a
    ' unit cost of 10, Perc 20, Quantita 4 and Costo 40 give 12.5*4-40 = 10. A DataColumn
    ' expression that names a missing column raises an error, so Fields must include all four of
    ' these columns.
    dt.Columns.Add(New DataColumn(TableField_CostoScartoCompDistintaBase, GetType(Decimal), exp))

    'Calcola la colonna Qta Scarto!
    exp = String.Format("IIF({1} = 0, 0, (((({0} * 1000) * 100) / (100 - {1})) - ({0} * 1000)) / 1000)", TableField_Quantita, TableField_PercScartoCompDistintaBase)
    ' Gives Quantita*100/(100-Perc) minus Quantita, working in thousandths and dividing back. For
    ' example, Quantita 4 with Perc 20 gives 4000*100/80 = 5000, minus 4000 = 1000, divided by
    ' 1000 = 1.
    dt.Columns.Add(New DataColumn(TableField_QtaScartoCompDistintaBase, GetType(Decimal), exp))

    Return dt

  End Function

  ''' <summary>
  ''' Puts the arguments straight into the query text. The date is quoted as yyyyMMdd, and the
  ''' quantity is formatted with the invariant culture so its decimal separator is a dot, rounded to
  ''' at most four decimals: 1.23456 becomes "1.2346". The scalar result is converted to Decimal on
  ''' return.
  ''' </summary>
  Public Function ComputeCostoComponente(Data As Date, IDRepProd As Integer, IDMagProd As Integer, IDCompDistintaBase As Integer, IDUMCompDistintaBase As Integer, Quantita As Decimal) As Decimal

    Dim Query As String = String.Format("SELECT dbo.ufnComputeCostoCompDistintaBase ('{0:yyyyMMdd}',{1},{2},{3},{4},{5})",
                                        Data,
                                        IDRepProd,
                                        IDMagProd,
                                        IDCompDistintaBase,
                                        IDUMCompDistintaBase,
                                        Quantita.ToString("##0.####", System.Globalization.CultureInfo.InvariantCulture))

    Return New MSSqlServer().ExecuteScalar(Query, _DBConn)

  End Function


  ''' <summary>
  ''' Uses the same literal-query pattern as ComputeCostoComponente, but without the unit of measure
  ''' or the quantity.
  ''' </summary>
  Public Function ComputeCostoUnitarioComponente(Data As Date, IDRepProd As Integer, IDMagProd As Integer, IDCompDistintaBase As Integer) As Decimal

    Dim Query As String = String.Format("SELECT dbo.ufnComputeCostoUnitarioCompDistintaBase ('{0:yyyyMMdd}',{1},{2},{3})",
                                        Data,
                                        IDRepProd,
                                        IDMagProd,
                                        IDCompDistintaBase)

    Return New MSSqlServer().ExecuteScalar(Query, _DBConn)

  End Function


  ''' <summary>
  ''' Any numeric or boolean column holding DBNull makes its CInt, CDec or CBool conversion throw.
  ''' Descr and Nota go through ToString, so DBNull becomes an empty string, and only Nota is
  ''' trimmed.
  ''' </summary>
  Public Shared Function DataRow2Item(ByVal ItemRow As DataRow, Optional IDDocProdTestata As Long = -1) As DocProdRigaDistintaBaseComponente

    Dim Item As New DocProdRigaDistintaBaseComponente
    Item.SetDefault()

    If IDDocProdTestata = -1 Then
      Item.IDDocProdTestata = CLng(ItemRow(TableField_IDDocProdTestata))
    Else
      Item.IDDocProdTestata = IDDocProdTestata
    End If
    Item.NumRiga = CInt(ItemRow(TableField_NumRiga))
    Item.IDCompDistintaBase = CInt(ItemRow(TableField_IDCompDistintaBase))
    Item.NumRigaDistintaBase = CInt(ItemRow(TableField_NumRigaDistintaBase))
    Item.DescrCompDistintaBase = ItemRow(TableField_DescrCompDistintaBase).ToString
    ' Read as a Short and then widened to the enum type, so the column holds the enum's numeric
    ' code.
    Item.CodTipoCompDistintaBase = CShort(ItemRow(TableField_CodTipoCompDistintaBase))

    Item.IDUnitaMisuraCompDistintaBase = CInt(ItemRow(TableField_IDUnitaMisuraCompDistintaBase))
    Item.QuantitaCompDistintaBase = CDec(ItemRow(TableField_QuantitaCompDistintaBase))
    Item.PercScartoCompDistintaBase = CDec(ItemRow(TableField_PercScartoCompDistintaBase))
    Item.CostoUnitarioCompDistintaBase = CDec(ItemRow(TableField_CostoUnitarioCompDistintaBase))
    Item.CostoCompDistintaBase = CDec(ItemRow(TableField_CostoCompDistintaBase))
    Item.FLFissoCompDistintaBase = CBool(ItemRow(TableField_FLFissoCompDistintaBase))

    Item.IDUnitaMisura = CInt(ItemRow(TableField_IDUnitaMisura))
    Item.QtaCalcolataCompDistintaBase = CDec(ItemRow(TableField_QtaCalcolataCompDistintaBase))
    Item.Quantita = CDec(ItemRow(TableField_Quantita))
    ' Adds the computed QtaScarto column to the net quantity, so the row must come from ItemList
    ' or carry that column itself. For example, Quantita 4 plus a scrap of 1 gives 5.
    Item.QtaLordaScarto = Item.Quantita + CDec(ItemRow(TableField_QtaScartoCompDistintaBase))
    Item.Costo = CDec(ItemRow("Costo"))

    Item.Nota = ItemRow("Nota").ToString.Trim

    Return Item

  End Function

  ''' <summary>
  ''' The connection is opened at once, so every other member relies on it being created first.
  ''' </summary>
  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

    Dim DBSQL As New MSSqlServer

    _DBConn = DBSQL.OpenDBConn(DBParams)

  End Sub

  Private disposedValue As Boolean = False

  ''' <summary>
  ''' The connection is closed and released only if it is still open; disposedValue is set in every
  ''' case, so a second call does nothing.
  ''' </summary>
  Protected Overridable Sub Dispose(disposing As Boolean)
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


End Class
