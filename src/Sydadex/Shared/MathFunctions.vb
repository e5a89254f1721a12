Namespace [Shared]

  ''' <summary>Price arithmetic. Rates and percentages are in percent; Decimali 0 means no rounding.</summary>
  Public Module MathFunctions

    Private Function Arrotonda(Valore As Decimal, Decimali As Integer) As Decimal
      Return If(Decimali > 0, Math.Round(Valore, Decimali, MidpointRounding.AwayFromZero), Valore)
    End Function

    Public Function PiuIVA(Importo As Decimal, Aliquota As Decimal, Decimali As Integer) As Decimal
      Return Arrotonda(Importo * (1D + Aliquota / 100D), Decimali)
    End Function

    Public Function MenoIVA(Importo As Decimal, Aliquota As Decimal, Decimali As Integer) As Decimal
      Return Arrotonda(Importo / (1D + Aliquota / 100D), Decimali)
    End Function

    Public Function PiuPercentuale(Valore As Decimal, Perc As Decimal, Decimali As Integer) As Decimal
      Return Arrotonda(Valore * (1D + Perc / 100D), Decimali)
    End Function

    ''' <summary>Margin % on the sale price, 2 decimals; 0 when the price is 0.</summary>
    Public Function CalcolaMargine(PrezzoVend As Decimal, Costo As Decimal) As Decimal
      If PrezzoVend = 0 Then Return 0D
      Return Arrotonda((PrezzoVend - Costo) / PrezzoVend * 100D, 2)
    End Function

    ''' <summary>Markup % on the cost, 2 decimals; 0 when the cost is 0.</summary>
    Public Function CalcolaRicarico(PrezzoVend As Decimal, Costo As Decimal) As Decimal
      If Costo = 0 Then Return 0D
      Return Arrotonda((PrezzoVend - Costo) / Costo * 100D, 2)
    End Function

  End Module

End Namespace
