''' <summary>
''' The data access class of this library, with the column names LogicaGestDoc reads.
''' </summary>
Public Class MSSqlServer
  Inherits Sydadex.DB.SqlServer.MSSqlServer

#Region "Nomi colonne"
  ''' <summary>
  ''' Column names of the rows the views return. They are pasted into DataTable filter and SUM
  ''' expressions, so each value must match the column exactly or Compute fails.
  ''' </summary>
  Public Const FieldName_IDArt As String = "IDArt"
  Public Const FieldName_NumRiga As String = "NumRiga"
  ''' <summary>
  ''' CodTipo, CodOmaggio and Totale are the columns that the sales goods total filters and sums on.
  ''' </summary>
  Public Const FieldName_CodTipo As String = "CodTipo"
  Public Const FieldName_CodOmaggio As String = "CodOmaggio"
  Public Const FieldName_IDDocAcqTestata As String = "IDDocAcqTestata"
  Public Const FieldName_ImportoRiga As String = "ImportoRiga"
  Public Const FieldName_ImpostaRiga As String = "ImpostaRiga"
  Public Const FieldName_Quantita As String = "Quantita"
  Public Const FieldName_QtaMisura As String = "QtaMisura"
  Public Const FieldName_CodTipoVendArt As String = "CodTipoVendArt"
  Public Const FieldName_IDUnitaMisuraAcq As String = "IDUnitaMisuraAcq"
  Public Const FieldName_PezziCartone As String = "PezziCartone"
  Public Const FieldName_Descrizione As String = "Descrizione"
  Public Const FieldName_IDLotto As String = "IDLotto"
  Public Const FieldName_Costo As String = "Costo"
  Public Const FieldName_CodArt As String = "CodArt"
  Public Const FieldName_CodVendita As String = "CodVendita"
  Public Const FieldName_IDAliquotaIVA As String = "IDAliquotaIVA"
  Public Const FieldName_AliquotaIVA As String = "AliquotaIVA"
  Public Const FieldName_Imponibile As String = "Imponibile"
  Public Const FieldName_Totale As String = "Totale"
#End Region

End Class
