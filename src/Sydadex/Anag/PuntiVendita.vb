Imports Sydadex.DB.SqlServer

Namespace Anag

  ''' <summary>Stores (table PuntiVendita).</summary>
  Public Class PuntiVendita
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' PuntoVendita is a value type, so GetItem builds a local copy, fills it and returns it by
    ''' value.
    ''' </summary>
    Public Structure PuntoVendita
      Public ID As Integer
      Public IDClusterPrezzi As Integer
      Public DocVendSuffissoDDT As String
      Public DocVendSuffissoFattAcc As String
      Public DocVendSuffissoNotaCredito As String

      ''' <summary>
      ''' ID = -1 lets a caller tell "no store found" apart from a real row, because GetItem returns
      ''' this default when the procedure gives no row. The suffixes become empty strings rather
      ''' than Nothing.
      ''' </summary>
      Public Sub SetDefault()
        ID = -1
        IDClusterPrezzi = -1
        DocVendSuffissoDDT = String.Empty
        DocVendSuffissoFattAcc = String.Empty
        DocVendSuffissoNotaCredito = String.Empty
      End Sub
    End Structure

    Public Function GetItem(IDPV As Integer) As PuntoVendita
      Dim Item As New PuntoVendita
      Item.SetDefault()
      Dim R As DataRow = GetSPRow("uspGetPuntoVendita", {"@IDPV"}, {IDPV})
      If R IsNot Nothing Then
        Item.ID = CInt(R("IDPV"))
        Item.IDClusterPrezzi = CInt(R("IDClusterPrezzi"))
        ' ToString turns a DBNull suffix into an empty string. CInt on a NULL IDPV or
        ' IDClusterPrezzi above would throw instead.
        Item.DocVendSuffissoDDT = R("DocVendSuffissoDDT").ToString
        Item.DocVendSuffissoFattAcc = R("DocVendSuffissoFattAcc").ToString
        Item.DocVendSuffissoNotaCredito = R("DocVendSuffissoNotaCredito").ToString
      End If
      Return Item
    End Function

    ''' <summary>True when the store is an external warehouse; False for an unknown store.</summary>
    Public Function IsMagEsterno(IDPV As Integer) As Boolean
      Dim R As DataRow = GetSPRow("uspGetPuntoVendita", {"@IDPV"}, {IDPV})
      ' The procedure is the same one GetItem calls. AndAlso keeps R from being indexed when no
      ' row came back, and CBool would throw on a NULL FLMagEsterno.
      Return R IsNot Nothing AndAlso CBool(R("FLMagEsterno"))
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams)
      MyBase.New(DBParams, "PuntiVendita", "PuntiVendita", "IDPV", {"IDPV"})
    End Sub

  End Class

End Namespace
