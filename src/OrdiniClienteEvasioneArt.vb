Imports Sydadex.DB.SqlServer
Imports Sydadex.Anag

''' <summary>
''' Uses _MSSqlServer and _DBConn inherited from AnagBase; it declares no connection of its own.
''' </summary>
Public Class OrdiniClienteEvasioneArt
  Inherits AnagBase


#Region " Public Methods "

  ''' <summary>
  ''' Three updates run in sequence. The first records the fulfilled quantities, the second marks
  ''' the row complete once both totals reach the ordered amounts, and the third sets the header
  ''' CodStato to 2 when no CodTipo 1 row remains unfulfilled. Each step reads what the previous one
  ''' wrote.
  ''' </summary>
  Public Sub UpdItem(ByVal IDDocVendTestata As Long, ByVal NumRiga As Integer, ByVal QuantitaEvasa As Integer, ByVal QtaMisuraEvasa As Double, ByVal FLEvaso As Boolean)
    'Update Effettuato
    Dim strSQL As String = "UPDATE DocVendRighe SET QuantitaEvasa = (CASE WHEN Quantita = 1 AND QtaMisura > 0 THEN {0} ELSE QuantitaEvasa + {0} END), QtaMisuraEvasa = (CASE WHEN Quantita > 1 AND QtaMisura > 0 THEN {1} ELSE QtaMisuraEvasa + {1} END), FLEvaso = {2} WHERE IDDocVendTestata = {3} AND NumRiga = {4}"
    ' The invariant culture keeps a dot as the decimal separator in the SQL text, and the format
    ' rounds to three decimals, so 2.5 becomes "2.500".
    strSQL = String.Format(strSQL, QuantitaEvasa.ToString("##0", System.Globalization.CultureInfo.InvariantCulture),
                                   QtaMisuraEvasa.ToString("##0.000", System.Globalization.CultureInfo.InvariantCulture),
                                   IIf(FLEvaso, 1, 0),
                                   IDDocVendTestata,
                                   NumRiga)
    _MSSqlServer.ExecuteNonQuery(strSQL, _DBConn, 30)

    'Se quantità evasa e quantitàMisuraEvasa >= alle rispettive è evasa in maniera completa
    strSQL = String.Format("UPDATE {0} SET {1} = 1 " & _
                           "WHERE {2} = {3} AND {4} = {5} AND {1} = 0 AND {6} >= {7} AND {8} >= {9}",
                           "DocVendRighe",
                           "FLEvaso",
                           "IDDocVendTestata", IDDocVendTestata,
                           "NumRiga", NumRiga,
                           "QuantitaEvasa", "Quantita",
                           "QtaMisuraEvasa", "QtaMisura")
    _MSSqlServer.ExecuteNonQuery(strSQL, _DBConn, 30)

    'Se la riga appena evasa è l'ultima non evasa => la testata diventa evasa completa
    strSQL = String.Format("UPDATE DocVendTestata SET CodStato = 2 WHERE IDDocVendTestata = {0} AND " & _
                           "(SELECT COUNT(*) FROM DocVendRighe WHERE IDDocVendTestata = {1} AND CodTipo = 1 AND FLEvaso = 0) = 0",
                           IDDocVendTestata,
                           IDDocVendTestata)
    _MSSqlServer.ExecuteNonQuery(strSQL, _DBConn, 30)
  End Sub

  ''' <summary>
  ''' Zeroes the quantities and the flag on one row only; the header CodStato is left unchanged.
  ''' </summary>
  Public Sub ResetInfo(ByVal IDDocVendTestata As Long, ByVal NumRiga As Integer)
    'Update Effettuato
    Dim strSQL As String = "UPDATE DocVendRighe SET QuantitaEvasa = 0, QtaMisuraEvasa = 0, FLEvaso = 0 "
    strSQL &= String.Format("WHERE IDDocVendTestata = {0} AND NumRiga = {1}", IDDocVendTestata, NumRiga)
    _MSSqlServer.ExecuteNonQuery(strSQL, _DBConn, 30)
  End Sub

#End Region

#Region " Sub New "

  Sub New(ByVal DBParams As MSSqlServer.DBParams)
    ' The view name is passed for both base-class names, and rows are keyed by header ID plus row
    ' number.
    MyBase.New(DBParams, "viewOrdiniClienteEvasioneArticoli", "viewOrdiniClienteEvasioneArticoli",
                         New String() {"IDDocVendTestata", "NumRiga"})
  End Sub

#End Region

End Class
