Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions

Namespace [Shared]

  Public NotInheritable Class Stringhe

    ''' <summary>Italian VAT number: 11 digits, the last one the check digit.</summary>
    Public Shared Function IsVatNumberOK(Value As String) As Boolean
      If Value Is Nothing OrElse Not Regex.IsMatch(Value, "^[0-9]{11}$") Then Return False
      Dim Somma As Integer = 0
      For i As Integer = 0 To 9
        Dim C As Integer = AscW(Value(i)) - 48
        ' Odd 0-based positions are doubled, less 9 when over 9 (a 7 counts 14 - 9 = 5); even
        ' positions count as they are.
        If i Mod 2 = 1 Then C = If(C * 2 > 9, C * 2 - 9, C * 2)
        Somma += C
      Next
      ' The check digit completes the sum to a multiple of 10: a sum of 43 needs 7, and a sum of
      ' 40 needs 0 because the outer Mod turns 10 into 0.
      Return (10 - Somma Mod 10) Mod 10 = AscW(Value(10)) - 48
    End Function

    ''' <summary>Italian tax code: 16 characters with a check letter, or the 11-digit form of companies.</summary>
    Public Shared Function IsFiscalCodeOK(Value As String) As Boolean
      If Value Is Nothing Then Return False
      Value = Value.ToUpperInvariant
      If Value.Length = 11 Then Return IsVatNumberOK(Value)
      Const O As String = "[0-9LMNPQRSTUV]"
      If Not Regex.IsMatch(Value, "^[A-Z]{6}" & O & "{2}[A-Z]" & O & "{2}[A-Z]" & O & "{3}[A-Z]$") Then Return False
      Dim Dispari As Integer() = {1, 0, 5, 7, 9, 13, 15, 17, 19, 21, 2, 4, 18, 20, 11, 3, 6, 8, 12, 14, 16, 10, 22, 25, 24, 23}
      Dim Somma As Integer = 0
      For i As Integer = 0 To 14
        Dim C As Char = Value(i)
        ' Digits and letters share one 0-based range ('0' and 'A' both give 0); characters at even
        ' indexes go through the table, the others add this value.
        Dim N As Integer = If(Char.IsDigit(C), AscW(C) - 48, AscW(C) - 65)
        Somma += If(i Mod 2 = 0, Dispari(N), N)
      Next
      ' The sum modulo 26 picks the letter: a sum of 27 gives 1, so 'B'.
      Return ChrW(65 + Somma Mod 26) = Value(15)
    End Function

  End Class

  Public Module eStringhe

    ''' <summary>The numbers of the items; blank items are skipped.</summary>
    Public Function ToInt64Collection(Values As String()) As Collection(Of Long)
      Dim Res As New Collection(Of Long)
      If Values Is Nothing Then Return Res
      For Each V As String In Values
        ' A non-blank item that is not a number makes Long.Parse throw, which fails the whole
        ' call.
        If Not String.IsNullOrWhiteSpace(V) Then Res.Add(Long.Parse(V.Trim))
      Next
      Return Res
    End Function

  End Module

  Public Module Extentions

    <Extension()>
    Public Function IsNotNullOrEmpty(Of T)(Source As IEnumerable(Of T)) As Boolean
      Return Source IsNot Nothing AndAlso Source.Any()
    End Function

  End Module

End Namespace
