Imports Sydadex.Base
Imports Sydadex.DB.SqlServer

Namespace Anag

  ''' <summary>Countries (table Nazioni), found by their two-letter code.</summary>
  Public Class Nazioni
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>-1 when no country has the code.</summary>
    Public Function GetItemID(Sigla As String) As Integer
      Dim R As DataRow = GetSPRow("uspGetNazioneID", {"@Sigla"}, {Sigla})
      Return If(R Is Nothing, -1, CInt(R(0)))
    End Function

    ''' <summary>Lingua and SoloAttive concern descriptions and lists, which no caller reads.</summary>
    Public Sub New(DBParams As MSSqlServer.DBParams, Lingua As Enumerati.Lingua, SoloAttive As Boolean)
      MyBase.New(DBParams, "Nazioni", "Nazioni", "IDNazione", {"IDNazione"})
    End Sub

  End Class

End Namespace
