Imports Sydadex.Base.Enumerati

Namespace Base

  ''' <summary>In-memory computations shared by the document logic classes.</summary>
  Public Class LogicaGestDocBase

    ''' <summary>
    ''' Goods total of a sales document: SUM(Totale) of the article, composed-article and additional
    ''' rows that are not components of a composed article, with gift code Normale. 0 when no row matches.
    ''' </summary>
    Public Function DocVend_ComputeTotaleMerce(ByVal RigheDoc As DataTable) As Decimal
      Dim Expression As String = String.Format("{0} IN ({1:D}, {2:D}, {3:D}) AND {4} <> {2:D} AND {5} = {6:D}",
                                               MSSqlServer.FieldName_CodTipo, DocVendRiga_Tipo.Articolo, DocVendRiga_Tipo.ArtComposto,
                                               DocVendRiga_Tipo.RigaAgg, "ArtCompostoRigaRifCodTipo",
                                               MSSqlServer.FieldName_CodOmaggio, DocVendRiga_TipoOmaggio.Normale)
      Dim Totale As Object = RigheDoc.Compute(String.Format("SUM({0})", MSSqlServer.FieldName_Totale), Expression)
      If Totale Is Nothing OrElse IsDBNull(Totale) Then Return Decimal.Zero
      Return CDec(Totale)
    End Function

    Public Sub New()
    End Sub

  End Class

End Namespace
