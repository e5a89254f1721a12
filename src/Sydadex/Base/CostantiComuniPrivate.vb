Namespace Base

  ''' <summary>Values that mark an unset field.</summary>
  Public NotInheritable Class CostantiComuniPrivate
    ''' <summary>
    ''' -1 matches the ID that the store and unit-of-measure structures set in SetDefault.
    ''' </summary>
    Public Const Nothing_ID As Long = -1
    Public Const Nothing_String As String = ""
    ''' <summary>
    ''' Zero counts as unset, so a real zero amount cannot be told apart from an unset one.
    ''' </summary>
    Public Const Nothing_Decimal As Decimal = 0D
    Public Const Nothing_SqlMinDateTime As Date = #1/1/1900#
    Public Const Nothing_TimeStamp As Object = Nothing
  End Class

End Namespace
