Imports Sydadex.Base
Imports Sydadex.DB.SqlServer

Namespace Settings

  ''' <summary>Program settings read through the given connection parameters.</summary>
  Public Class Configurazioni
    Inherits APIBase

    Public Sub New(DBParams As MSSqlServer.DBParams)
      MyBase.New(DBParams)
    End Sub

  End Class

End Namespace
