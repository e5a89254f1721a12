Imports System.Collections.ObjectModel
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer

Namespace Anag.Articoli

  ''' <summary>Articles (table Articoli).</summary>
  Public Class Articoli
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' Only the ID and the VAT rate link are read into this structure.
    ''' </summary>
    Public Structure Articolo
      Public ID As Integer
      Public IDAliquotaIVA As Integer

      Public Sub SetDefault()
        ' -1 marks a field not read. GetItem leaves both at -1 when the procedure returns no row,
        ' so callers test ID = -1.
        ID = -1
        IDAliquotaIVA = -1
      End Sub
    End Structure

    ''' <summary>A defaulted item (ID -1) when the article does not exist.</summary>
    Public Function GetItem(IDArt As Integer) As Articolo
      Dim Item As New Articolo
      Item.SetDefault()
      Dim R As DataRow = GetSPRow("uspGetArticolo", {"@IDArt"}, {IDArt})
      If R IsNot Nothing Then
        ' Both columns are converted with CInt, so a NULL in either throws instead of leaving the
        ' default.
        Item.ID = CInt(R("IDArt"))
        Item.IDAliquotaIVA = CInt(R("IDAliquotaIVA"))
      End If
      Return Item
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams)
      ' Table and view are both Articoli, keyed by IDArt.
      MyBase.New(DBParams, "Articoli", "Articoli", "IDArt", {"IDArt"})
    End Sub

  End Class

  ''' <summary>Supplier articles (table ArticoliForn): a supplier's code for an article.</summary>
  Public Class ArticoliForn
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' One supplier's code for one article, with its pieces per carton.
    ''' </summary>
    Public Structure ArticoloForn
      Public ID As Long
      Public IDArt As Integer
      Public IDFornitore As Integer
      Public CodArtForn As String
      Public PezziCartone As Integer

      Public Sub SetDefault()
        ID = -1
        IDArt = -1
        IDFornitore = -1
        CodArtForn = String.Empty
        ' PezziCartone defaults to 1, not 0, so a defaulted item still counts one piece per
        ' carton.
        PezziCartone = 1
      End Sub
    End Structure

    Public Function GetItem(IDArtForn As Long) As ArticoloForn
      Dim Item As New ArticoloForn
      Item.SetDefault()
      ' A missing row leaves the defaults, ID -1 included.
      Dim R As DataRow = GetSPRow("uspGetArticoloForn", {"@IDArtForn"}, {IDArtForn})
      If R IsNot Nothing Then
        Item.ID = CLng(R("IDArtForn"))
        Item.IDArt = CInt(R("IDArt"))
        Item.IDFornitore = CInt(R("IDFornitore"))
        Item.CodArtForn = R("CodArtForn").ToString
        Item.PezziCartone = CInt(R("PezziCartone"))
      End If
      Return Item
    End Function

    ''' <summary>The article of the supplier's code, -1 when there is none.</summary>
    Public Function GetItemIDArt(IDFornitore As Integer, CodArtForn As String) As Integer
      ' Maps a supplier's own code back to the article; R(0) is the first column of the first row.
      Dim R As DataRow = GetSPRow("uspGetArticoloFornIDArt", {"@IDFornitore", "@CodArtForn"}, {IDFornitore, CodArtForn})
      Return If(R Is Nothing, -1, CInt(R(0)))
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams)
      ' The ID column and the list key are both IDArtForn.
      MyBase.New(DBParams, "ArticoliForn", "ArticoliForn", "IDArtForn", {"IDArtForn"})
    End Sub

  End Class

  ''' <summary>Supplier articles per store (table ArticoliFornPV, view viewArticoliFornPV).</summary>
  Public Class ArticoliFornPV
    Inherits AnagBase

    ''' <summary>
    ''' Keyed by supplier article and store together, so the class has no single ID column and
    ''' derives from AnagBase directly.
    ''' </summary>
    Public Structure ArticoloFornPV
      Public IDDepositoForn As Integer
      Public Ordinabile As Boolean

      Public Sub SetDefault()
        IDDepositoForn = -1
        Ordinabile = False
      End Sub
    End Structure

    Public Function GetItem(IDArtForn As Long, IDPV As Integer) As ArticoloFornPV
      Dim Item As New ArticoloFornPV
      Item.SetDefault()
      ' No row leaves IDDepositoForn at -1 and Ordinabile False, so an unknown pair reads as not
      ' orderable.
      Dim R As DataRow = GetSPRow("uspGetArticoloFornPV", {"@IDArtForn", "@IDPV"}, {IDArtForn, IDPV})
      If R IsNot Nothing Then
        Item.IDDepositoForn = CInt(R("IDDepositoForn"))
        ' FLOrdinabile is the flag column. CBool accepts a bit or a number, and any non-zero value
        ' gives True.
        Item.Ordinabile = CBool(R("FLOrdinabile"))
      End If
      Return Item
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams)
      ' ItemList and HTItemList read viewArticoliFornPV, while Count reads the table
      ' ArticoliFornPV. The list key is the pair IDArtForn, IDPV.
      MyBase.New(DBParams, "ArticoliFornPV", "viewArticoliFornPV", {"IDArtForn", "IDPV"})
    End Sub

  End Class

  ''' <summary>Supplier price lists (table ArtFornPrezziListino, view viewArtFornPrezziListino).</summary>
  Public Class ArtFornPrezziListino
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' One price in a supplier list. ScontoPerc is text, while the other amounts are Decimal.
    ''' </summary>
    Public Structure ArtFornPrezzoListino
      Public ID As Long
      Public Tipo As Enumerati.ArtFornPrezzoListino_Tipo
      Public Prezzo As Decimal
      Public CostoAggVal As Decimal
      Public CostoAggPerc As Decimal
      Public ScontoVal As Decimal
      Public ScontoPerc As String
      Public PrezzoNetto As Decimal

      Public Sub SetDefault()
        ID = -1
        Tipo = Enumerati.ArtFornPrezzoListino_Tipo.Normale
        Prezzo = 0
        CostoAggVal = 0
        CostoAggPerc = 0
        ScontoVal = 0
        ScontoPerc = String.Empty
        PrezzoNetto = 0
      End Sub
    End Structure

    ''' <summary>
    ''' Reads the view through SelectSQL, so Top 0 means every row and Sort orders the items. Each
    ''' row is mapped by DataRow2Item.
    ''' </summary>
    Public Function GetItems(Filter As String, Sort As String, Top As Integer) As Collection(Of ArtFornPrezzoListino)
      Dim Items As New Collection(Of ArtFornPrezzoListino)
      For Each R As DataRow In _MSSqlServer.GetDataTable(SelectSQL(Nothing, Filter, Sort, Top), _DBConn, CType(Nothing, String())).Rows
        Items.Add(DataRow2Item(R))
      Next
      Return Items
    End Function

    ''' <summary>ID -1, or a missing row, gives a defaulted item.</summary>
    Public Function GetItem(ID As Long) As ArtFornPrezzoListino
      ' If() evaluates only the chosen branch, so ID -1 skips the procedure and returns the
      ' defaulted item.
      Dim R As DataRow = If(ID = -1, Nothing, GetSPRow("uspGetArtFornPrezzoListino", {"@IDArtFornPrezzoListino"}, {ID}))
      If R IsNot Nothing Then Return DataRow2Item(R)
      Dim Item As New ArtFornPrezzoListino
      Item.SetDefault()
      Return Item
    End Function

    ''' <summary>The price valid on Data (latest start, then higher type), -1 when there is none.</summary>
    Public Function GetValidItemID(IDArtForn As Long, IDClusterPrezzi As Integer, Data As Date) As Long
      ' Data.Date drops the time, so 15:30 on a day asks for the price valid on that day.
      Dim R As DataRow = GetSPRow("uspGetArtFornPrezzoListinoValidoID", {"@IDArtForn", "@IDClusterPrezzi", "@Data"}, {IDArtForn, IDClusterPrezzi, Data.Date})
      Return If(R Is Nothing, -1, CLng(R(0)))
    End Function

    ''' <summary>
    ''' The prices valid on the order's date for the articles of its lines, one per active, orderable
    ''' supplier article of the store's suppliers: table "Fornitore_Articoli_PrezziListino".
    ''' </summary>
    Public Function GetValidSalesPriceList(IDDocAcqTestata As Long) As DataTable
      ' One call returns the valid prices for all the order's lines, in the order the procedure
      ' gives them.
      Dim DT As DataTable = GetSPTable("uspGetArtFornPrezziListinoDocAcq", {"@IDDocAcqTestata"}, {IDDocAcqTestata})
      ' The fixed name lets the table be found by name once it is added to a DataSet.
      DT.TableName = "Fornitore_Articoli_PrezziListino"
      Return DT
    End Function

    ''' <summary>
    ''' Shared mapping for GetItems and GetItem. CodTipo is read as Short and then cast to the enum,
    ''' and CDec on a NULL column throws.
    ''' </summary>
    Private Shared Function DataRow2Item(R As DataRow) As ArtFornPrezzoListino
      Dim Item As New ArtFornPrezzoListino
      Item.ID = CLng(R("IDArtFornPrezzoListino"))
      Item.Tipo = CType(CShort(R("CodTipo")), Enumerati.ArtFornPrezzoListino_Tipo)
      Item.Prezzo = CDec(R("Prezzo"))
      Item.CostoAggVal = CDec(R("CostoAggVal"))
      Item.CostoAggPerc = CDec(R("CostoAggPerc"))
      Item.ScontoVal = CDec(R("ScontoVal"))
      Item.ScontoPerc = R("ScontoPerc").ToString
      Item.PrezzoNetto = CDec(R("PrezzoNetto"))
      Return Item
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams)
      MyBase.New(DBParams, "ArtFornPrezziListino", "viewArtFornPrezziListino", "IDArtFornPrezzoListino", {"IDArtFornPrezzoListino"})
    End Sub

  End Class

  ''' <summary>Article sale prices per price cluster (table ArtPrezziVendCluster).</summary>
  Public Class ArtPrezziVendCluster
    Inherits AnagBase

#Region "Nomi colonne"
    ''' <summary>
    ''' PrezzoVend, PercRicarico and PrezzoVendIvato are also prefixes. GetInfoGestionePrzVendArtDoc
    ''' appends a list number from 2 to 5 to reach the other lists' columns, e.g. PrezzoVendIvato3.
    ''' </summary>
    Public Const FieldName_AliquotaIVA As String = "AliquotaIVA"
    Public Const FieldName_CodArtForn As String = "CodArtForn"
    Public Const FieldName_DescrArt As String = "DescrArt"
    Public Const FieldName_PercMargine As String = "PercMargine"
    Public Const FieldName_PercRicarico As String = "PercRicarico"
    Public Const FieldName_PrezzoVend As String = "PrezzoVend"
    Public Const FieldName_PrezzoVendIvato As String = "PrezzoVendIvato"
#End Region

    ''' <summary>VAT-inclusive sale price of lists 1-5; 0 means not set.</summary>
    Public Structure ArtPrezzoVendCluster
      Public PrezzoVendIvato As Decimal
      Public PrezzoVendIvato2 As Decimal
      Public PrezzoVendIvato3 As Decimal
      Public PrezzoVendIvato4 As Decimal
      Public PrezzoVendIvato5 As Decimal
    End Structure

    ''' <summary>
    ''' There is no SetDefault here: a missing row leaves a new structure, so all five prices are 0,
    ''' the same as not set.
    ''' </summary>
    Public Function GetItem(IDArt As Integer, IDClusterPrezzi As Integer) As ArtPrezzoVendCluster
      Dim Item As New ArtPrezzoVendCluster
      Dim R As DataRow = GetSPRow("uspGetArtPrezzoVendCluster", {"@IDArt", "@IDClusterPrezzi"}, {IDArt, IDClusterPrezzi})
      If R IsNot Nothing Then
        Item.PrezzoVendIvato = CDec(R("PrezzoVendIvato"))
        Item.PrezzoVendIvato2 = CDec(R("PrezzoVendIvato2"))
        Item.PrezzoVendIvato3 = CDec(R("PrezzoVendIvato3"))
        Item.PrezzoVendIvato4 = CDec(R("PrezzoVendIvato4"))
        Item.PrezzoVendIvato5 = CDec(R("PrezzoVendIvato5"))
      End If
      Return Item
    End Function

    ''' <summary>
    ''' Table "Principale": one row per article with its prices in the cluster, the date of its latest
    ''' purchase and empty columns for the proposal. With ManageAlternativePrices, table
    ''' "AlternativePrices" holds the lists 2-5 that have a price, related by "Info-AlternativePrices" on IDArt.
    ''' </summary>
    Public Function GetInfoGestionePrzVendArtDoc(IDClusterPrezzi As Integer, IDArts As String(), ManageAlternativePrices As Boolean) As DataSet
      Dim DS As New DataSet
      ' The article IDs travel as one comma list, e.g. {"12","15"} gives "12,15". Nothing or an
      ' empty array sends "-1".
      Dim Principale As DataTable = GetSPTable("uspGetInfoGestionePrzVendArt", {"@IDClusterPrezzi", "@IDArts"},
                                               {IDClusterPrezzi, If(IDArts Is Nothing OrElse IDArts.Length = 0, "-1", String.Join(",", IDArts))})
      Principale.TableName = "Principale"
      ' The added columns start empty (DBNull) in every row and hold the proposal the caller fills
      ' in.
      For Each C As String In {FieldName_CodArtForn, FieldName_DescrArt, "InfoPrezzoAcq"}
        Principale.Columns.Add(C, GetType(String))
      Next
      For Each C As String In {"NewPrezzoAcq", "PercDeltaPrezzoAcq", FieldName_PercMargine, FieldName_PrezzoVendIvato & "New", "Ventilazioni"}
        Principale.Columns.Add(C, GetType(Decimal))
      Next
      DS.Tables.Add(Principale)

      If ManageAlternativePrices Then
        Dim Alt As New DataTable("AlternativePrices")
        ' IDArt takes the parent's data type, which the relation below needs to join the two
        ' columns.
        Alt.Columns.Add("IDArt", Principale.Columns("IDArt").DataType)
        Alt.Columns.Add("NumListino", GetType(Integer))
        For Each C As String In {FieldName_PrezzoVend, FieldName_PercRicarico, FieldName_PrezzoVendIvato, FieldName_AliquotaIVA,
                                 "NewPrezzoAcq", FieldName_PercMargine, FieldName_PrezzoVendIvato & "New"}
          Alt.Columns.Add(C, GetType(Decimal))
        Next
        For Each R As DataRow In Principale.Rows
          ' Lists 2 to 5 are checked for each article, and a row is added only for a non-zero
          ' price. For example, PrezzoVendIvato2 = 0 and PrezzoVendIvato3 = 4.50 give one row with
          ' NumListino 3.
          For N As Integer = 2 To 5
            If CDec(R(FieldName_PrezzoVendIvato & N)) <> 0 Then
              ' Values follow the column order. AliquotaIVA comes from the unsuffixed column, one
              ' per article, and the three proposal columns start at 0.
              Alt.Rows.Add(R("IDArt"), N, R(FieldName_PrezzoVend & N), R(FieldName_PercRicarico & N), R(FieldName_PrezzoVendIvato & N),
                           R(FieldName_AliquotaIVA), 0D, 0D, 0D)
            End If
          Next
        Next
        DS.Tables.Add(Alt)
        ' This overload creates constraints, so IDArt must be unique in Principale and every
        ' alternative row's IDArt must exist there, or Add throws.
        DS.Relations.Add("Info-AlternativePrices", Principale.Columns("IDArt"), Alt.Columns("IDArt"))
      End If
      Return DS
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams)
      ' Keyed by article and cluster together, with no single ID column.
      MyBase.New(DBParams, "ArtPrezziVendCluster", "ArtPrezziVendCluster", {"IDArt", "IDClusterPrezzi"})
    End Sub

  End Class

End Namespace
