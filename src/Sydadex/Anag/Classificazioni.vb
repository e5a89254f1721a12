Imports Sydadex.DB.SqlServer

Namespace Anag

  ''' <summary>Till departments (table RepartiCassa).</summary>
  Public Class RepartiCassa
    Inherits AnagBase

    ''' <summary>
    ''' The class has only the constructor: table and view are both RepartiCassa, and the list key
    ''' is IDRepartoCassa. All reading comes from AnagBase.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)
      MyBase.New(DBParams, "RepartiCassa", "RepartiCassa", {"IDRepartoCassa"})
    End Sub

  End Class

  ''' <summary>Article categories (table Categorie).</summary>
  Public Class Categorie
    Inherits AnagBase

    ''' <summary>
    ''' Same pattern, with Categorie as table and view, keyed by IDCategoria.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)
      MyBase.New(DBParams, "Categorie", "Categorie", {"IDCategoria"})
    End Sub

  End Class

  ''' <summary>Article classes within a category (table Classi).</summary>
  Public Class Classi
    Inherits AnagBase

    ''' <summary>
    ''' Classi is both table and view, keyed by IDClasse.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)
      MyBase.New(DBParams, "Classi", "Classi", {"IDClasse"})
    End Sub

  End Class

  ''' <summary>Article subclasses within a class (table SottoClassi).</summary>
  Public Class SottoClassi
    Inherits AnagBase

    ''' <summary>
    ''' SottoClassi is both table and view, keyed by IDSottoClasse.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)
      MyBase.New(DBParams, "SottoClassi", "SottoClassi", {"IDSottoClasse"})
    End Sub

  End Class

  ''' <summary>Producers (table Produttori).</summary>
  Public Class Produttori
    Inherits AnagBase

    ''' <summary>
    ''' Produttori is both table and view, keyed by IDProduttore. Like the classes above, each
    ''' instance holds its own open connection until disposed.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)
      MyBase.New(DBParams, "Produttori", "Produttori", {"IDProduttore"})
    End Sub

  End Class

End Namespace
