' Republishes the unset-field values of CostantiComuniPrivate in the DB namespace, so code that
' imports Sydadex.DB can read them without also importing Sydadex.Base.
Imports Sydadex.Base

Namespace DB

  ''' <summary>The unset-field values, for the files that import Sydadex.DB.</summary>
  Public Module Costanti
    ''' <summary>
    ''' Each constant takes its value from its CostantiComuniPrivate counterpart, so the two sets
    ''' always match.
    ''' </summary>
    Public Const Nothing_ID As Long = CostantiComuniPrivate.Nothing_ID
    Public Const Nothing_String As String = CostantiComuniPrivate.Nothing_String
    Public Const Nothing_Decimal As Decimal = CostantiComuniPrivate.Nothing_Decimal
    Public Const Nothing_SqlMinDateTime As Date = CostantiComuniPrivate.Nothing_SqlMinDateTime
    Public Const Nothing_TimeStamp As Object = CostantiComuniPrivate.Nothing_TimeStamp
  End Module

End Namespace
