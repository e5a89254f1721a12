Imports Sydadex.DB.SqlServer

Namespace Anag

  ''' <summary>VAT rates (table AliquoteIVA).</summary>
  Public Class AliquoteIVA
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' Filled by GetItem. After SetDefault the code is empty and the rate 0, which is also what a
    ''' missing row leaves.
    ''' </summary>
    Public Structure AliquotaIVA
      Public Codice As String
      Public Aliquota As Decimal

      Public Sub SetDefault()
        Codice = String.Empty
        Aliquota = 0
      End Sub
    End Structure

    Public Function GetItem(IDAliquotaIVA As Integer) As AliquotaIVA
      Dim Item As New AliquotaIVA
      Item.SetDefault()
      ' A missing rate is not an error: the item keeps its defaults, so callers see an empty
      ' Codice and Aliquota 0.
      Dim R As DataRow = GetSPRow("uspGetAliquotaIVA", {"@IDAliquotaIVA"}, {IDAliquotaIVA})
      If R IsNot Nothing Then
        Item.Codice = R("Codice").ToString
        Item.Aliquota = CDec(R("Aliquota"))
      End If
      Return Item
    End Function

    ''' <summary>
    ''' The first rate with this value and, unless Codice is Nothing, this code. -1 when there is none.
    ''' </summary>
    Public Function GetItemID(Aliquota As Decimal, Optional Codice As String = Nothing, Optional SoloAttive As Boolean = False) As Integer
      ' Codice is sent as given, Nothing included. The first column of the first row is taken as
      ' the ID.
      Dim R As DataRow = GetSPRow("uspGetAliquotaIVAID", {"@Aliquota", "@Codice"}, {Aliquota, Codice})
      Return If(R Is Nothing, -1, CInt(R(0)))
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams)
      ' Table and view have the same name, and IDAliquotaIVA is both the ID column and the list
      ' key.
      MyBase.New(DBParams, "AliquoteIVA", "AliquoteIVA", EcoFin.AliquotaIVA.FieldName_IDAliquotaIVA, {EcoFin.AliquotaIVA.FieldName_IDAliquotaIVA})
    End Sub

  End Class

End Namespace

Namespace Anag.EcoFin

  ''' <summary>Column names of the VAT rates.</summary>
  Public NotInheritable Class AliquotaIVA
    Public Const FieldName_IDAliquotaIVA As String = "IDAliquotaIVA"
    Public Const FieldName_Codice As String = "Codice"
    Public Const FieldName_Aliquota As String = "Aliquota"
  End Class

End Namespace
