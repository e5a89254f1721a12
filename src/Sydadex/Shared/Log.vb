Namespace [Shared]

  ''' <summary>Writes one line per event to System.Diagnostics.Trace.</summary>
  Public NotInheritable Class Log

    ''' <summary>
    ''' The values follow the declared order, from 0 for Debug to 3 for Warning. WriteLog prints the
    ''' name, not the number, and filters nothing by level.
    ''' </summary>
    Public Enum LevelType As Short
      Debug = 0
      Detail = 1
      Info = 2
      Warning = 3
    End Enum

    ''' <summary>
    ''' A logger only labels the line. WriteLog prints its name in the second bracket and sends
    ''' every logger to Trace alike.
    ''' </summary>
    Public Enum LoggerType As Short
      [Default] = 0
      None = 1
      Standard = 2
      Main = 3
      General = 4
      APPLICATION = 5
      File = 6
      DB = 7
      DBDatasync = 8
      DB_Classes = 9
      NLog = 10
    End Enum

    Public Shared Sub WriteLog(Level As LevelType, Logger As LoggerType, Message As String,
                               Optional Ex As Exception = Nothing, Optional Data As Object = Nothing)
      ' The timestamp is local time to the millisecond, followed by level and logger by name, as
      ' in "[Debug] [DB] message". Data and the exception text are appended after one space each.
      Dim Line As String = String.Format("{0:yyyy-MM-dd HH:mm:ss.fff} [{1}] [{2}] {3}", Now, Level, Logger, Message)
      If Data IsNot Nothing Then Line &= " " & Data.ToString
      If Ex IsNot Nothing Then Line &= " " & Ex.ToString
      Trace.WriteLine(Line)
    End Sub

    ''' <summary>A stored procedure call with its parameters, as Name=Value pairs.</summary>
    Public Shared Sub WriteSPLog(Optional Level As LevelType = LevelType.Debug, Optional Logger As LoggerType = LoggerType.DB,
                                 Optional Message As String = "", Optional ParamNames As String() = Nothing,
                                 Optional ParamValues As Object() = Nothing, Optional Ex As Exception = Nothing)
      Dim Pairs As New List(Of String)
      If ParamNames IsNot Nothing Then
        For i As Integer = 0 To ParamNames.Length - 1
          Dim V As Object = If(ParamValues IsNot Nothing AndAlso i < ParamValues.Length, ParamValues(i), Nothing)
          ' Byte arrays print as uppercase hex with 0x, so {1, 171} gives 0x01AB. A missing value
          ' prints NULL, while DBNull prints as an empty string.
          Pairs.Add(ParamNames(i) & "=" & If(TypeOf V Is Byte(), "0x" & Convert.ToHexString(CType(V, Byte())), If(V Is Nothing, "NULL", V.ToString)))
        Next
      End If
      ' The pairs follow the message after one space, so with no names the line ends in a trailing
      ' space. No Data is passed on.
      WriteLog(Level, Logger, Message & " " & String.Join(", ", Pairs), Ex)
    End Sub

  End Class

End Namespace
