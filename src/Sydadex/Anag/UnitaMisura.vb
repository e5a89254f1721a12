Imports Sydadex.DB.SqlServer

Namespace Anag

  ''' <summary>Units of measure (table UnitaMisura).</summary>
  Public Class UnitaMisura
    Inherits AnagBaseItemWithInt64ID

#Region "Nomi colonne"
    Public Const FieldName_IDUnitaMisura As String = "IDUnitaMisura"
    Public Const FieldName_Sigla As String = "Sigla"
    Public Const FieldName_FLImballo As String = "FLImballo"
    Public Const FieldName_CoefConvUMRif As String = "CoefConvUMRif"
#End Region

    ''' <summary>
    ''' The structure has the same name as its enclosing class, so inside the class UnitaMisura
    ''' means the structure. That is why GetItem's New UnitaMisura builds the structure. From
    ''' outside, the type is UnitaMisura.UnitaMisura.
    ''' </summary>
    Public Structure UnitaMisura
      Public ID As Integer
      ''' <summary>A packaging unit (e.g. a carton of pieces).</summary>
      Public Imballo As Boolean

      ''' <summary>
      ''' ID -1 with Imballo False is exactly what GetItem returns for an ID the procedure does not
      ''' find.
      ''' </summary>
      Public Sub SetDefault()
        ID = -1
        Imballo = False
      End Sub
    End Structure

    Public Function GetItem(IDUnitaMisura As Integer) As UnitaMisura
      Dim Item As New UnitaMisura
      Item.SetDefault()
      Dim R As DataRow = GetSPRow("uspGetUnitaMisura", {"@IDUnitaMisura"}, {IDUnitaMisura})
      If R IsNot Nothing Then
        Item.ID = CInt(R("IDUnitaMisura"))
        ' CBool on a NULL FLImballo throws. Only a missing row falls back to the default.
        Item.Imballo = CBool(R("FLImballo"))
      End If
      Return Item
    End Function

    ''' <summary>-1 when no unit has the symbol.</summary>
    Public Function GetItemIDBySigla(Sigla As String) As Integer
      Dim R As DataRow = GetSPRow("uspGetUnitaMisuraID", {"@Sigla"}, {Sigla})
      Return If(R Is Nothing, -1, CInt(R(0)))
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams)
      ' The same constant serves as the single ID and as the one-element key array, so a column
      ' rename touches only FieldName_IDUnitaMisura.
      MyBase.New(DBParams, "UnitaMisura", "UnitaMisura", FieldName_IDUnitaMisura, {FieldName_IDUnitaMisura})
    End Sub

  End Class

End Namespace
