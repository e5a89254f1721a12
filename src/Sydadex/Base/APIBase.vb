Imports Sydadex.DB.SqlServer

Namespace Base

  ''' <summary>Base of the classes that are created with a DBParams and disposed.</summary>
  Public MustInherit Class APIBase
    Implements IDisposable

    Protected _DBParams As MSSqlServer.DBParams

    Protected Sub New(DBParams As MSSqlServer.DBParams)
      _DBParams = DBParams
    End Sub

    Public Overridable Sub Dispose() Implements IDisposable.Dispose
      _DBParams = Nothing
    End Sub

  End Class

End Namespace
