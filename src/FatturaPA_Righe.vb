' Stores the detail lines of an invoice and reads back their VAT summary. FatturaPARiga holds one
' line, keyed by invoice ID and line number. AddItem inserts a line through uspInsFatturaPARiga
' and returns only the new timestamp. GetRiepilogoIVA asks uspGetFatturaPARiepilogoIVA for the
' summary of one invoice as a DataTable.
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Anag
Imports Sydadex.Shared

Public Class FatturaPA_Righe
  Inherits AnagBase

  ''' <summary>
  ''' There is no ID field of its own: a line is identified by IDFatturaPA plus NumRiga, the same
  ''' pair given to the base class as the key.
  ''' </summary>
  Structure FatturaPARiga
    Dim IDFatturaPA As Long
    Dim NumRiga As Int32
    Dim CodiceArt As String
    Dim CodiceEAN As String
    Dim Descrizione As String
    Dim Quantita As Decimal
    Dim UnitaMisura As String
    Dim DataInizioPeriodo As Date
    Dim DataFinePeriodo As Date
    Dim PrezzoUnitario As Decimal
    Dim MaggiorazioneVal As Decimal
    Dim MaggiorazionePerc As Decimal
    Dim ScontoVal As Decimal
    Dim ScontoPerc As String
    Dim AliquotaIVA As Decimal
    Dim PrezzoTotale As Decimal
    Dim TimeStamp As Object
    Sub SetDefault()
      IDFatturaPA = Nothing_ID
      NumRiga = Nothing_ID
      CodiceArt = Nothing_String
      CodiceEAN = Nothing_String
      Descrizione = Nothing_String
      Quantita = Nothing_Decimal
      UnitaMisura = Nothing_String
      DataInizioPeriodo = Nothing_SqlMinDateTime
      DataFinePeriodo = Nothing_SqlMinDateTime
      PrezzoUnitario = Nothing_Decimal
      MaggiorazioneVal = Nothing_Decimal
      MaggiorazionePerc = Nothing_Decimal
      ScontoVal = Nothing_Decimal
      ScontoPerc = Nothing_String
      AliquotaIVA = Nothing_Decimal
      PrezzoTotale = Nothing_Decimal
      TimeStamp = Nothing_TimeStamp
    End Sub
  End Structure

  Public Sub AddItem(ByRef Item As FatturaPARiga)
    ' No ID output name is given because the caller supplies the whole key; only the timestamp
    ' comes back from the procedure.
    Dim StoredProc As New SqlDBStoredProc("uspInsFatturaPARiga", "@TimeStampCol", Nothing)
    StoredProc.ParamNames = {"@IDFatturaPA", "@NumRiga", "@CodiceArt", "@CodiceEAN", "@Descrizione", "@Quantita", "@UnitaMisura", "@DataInizioPeriodo", "@DataFinePeriodo", "@PrezzoUnitario", "@MaggiorazioneVal", "@MaggiorazionePerc", "@ScontoVal", "@ScontoPerc", "@AliquotaIVA", "@PrezzoTotale", "@TimeStampCol"}
    ' Values align by position with the names above, and the final Nothing is the placeholder for
    ' the output timestamp.
    StoredProc.ParamValues = {Item.IDFatturaPA, Item.NumRiga, Item.CodiceArt, Item.CodiceEAN, Item.Descrizione, Item.Quantita, Item.UnitaMisura, Item.DataInizioPeriodo, Item.DataFinePeriodo, Item.PrezzoUnitario, Item.MaggiorazioneVal, Item.MaggiorazionePerc, Item.ScontoVal, Item.ScontoPerc, Item.AliquotaIVA, Item.PrezzoTotale, Nothing}
    _MSSqlServer.ExecStoredProcedure(StoredProc, _DBConn, ReturnValueType.None, 360)

    ' ByRef lets the caller's structure receive the timestamp. Unlike the header and payment
    ' inserts, this one writes no log entry.
    Item.TimeStamp = StoredProc.TimeStampFieldValue
  End Sub

  Public Function GetRiepilogoIVA(ByVal IDFatturaPA As Long) As Data.DataTable
    Dim StoredProc As New SqlDBStoredProc("uspGetFatturaPARiepilogoIVA", Nothing, Nothing)
    StoredProc.ParamNames = {"@IDFatturaPA"}
    StoredProc.ParamValues = {IDFatturaPA}
    ' Only IDFatturaPA is sent; the columns of the returned table are whatever the procedure
    ' yields.
    Return _MSSqlServer.GetDataTable(StoredProc, _DBConn, Nothing, Nothing, True, Nothing)
  End Function

  Public Sub New(DBParams As MSSqlServer.DBParams)
    ' Passes two key columns and no separate ID column name, unlike the header and payment
    ' classes.
    MyBase.New(DBParams, "FatturaPA_Riga", "viewFatturaPA_Riga", {"IDFatturaPA", "NumRiga"})
  End Sub

End Class
