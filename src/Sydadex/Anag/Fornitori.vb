Imports Sydadex.DB.SqlServer

Namespace Anag

  ''' <summary>Suppliers (table Fornitori).</summary>
  Public Class Fornitori
    Inherits AnagBaseItemWithInt64ID

    Public Sub New(DBParams As MSSqlServer.DBParams)
      ' IDFornitore is passed both alone and as the one-element key array. PuntiVendita,
      ' UnitaMisura and Nazioni follow the same pattern with their own ID columns.
      MyBase.New(DBParams, "Fornitori", "Fornitori", "IDFornitore", {"IDFornitore"})
    End Sub

  End Class

  ''' <summary>Suppliers of each store (table FornPuntiVendita).</summary>
  Public Class FornPuntiVendita
    Inherits AnagBase

    Public Sub New(DBParams As MSSqlServer.DBParams)
      ' The key has two names, in the order IDFornitore then IDPV.
      MyBase.New(DBParams, "FornPuntiVendita", "FornPuntiVendita", {"IDFornitore", "IDPV"})
    End Sub

  End Class

End Namespace
