' Turns a JSON payload read from a FatturaPA QR code into a billing-client record and returns that
' client's ID. Clients are matched by VAT number and tax code. A match is loaded and overwritten
' with the payload's name, fiscal address, nations and SDI data; otherwise a defaulted item is
' filled in and inserted. Every string taken from the payload is upper-cased and trimmed.
Imports Newtonsoft
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq
Imports Sydadex.Base.Enumerati

Imports Sydadex.DB.SqlServer
Imports Sydadex.Anag


Public Class FatturaPA_QRCode

  Private ReadOnly _DBParams As MSSqlServer.DBParams


  Public Function GetInfo(ByVal QRCode As String) As Integer

    ' Invalid JSON makes Parse throw. A missing key makes SelectToken return Nothing, and the
    ' ToString that follows then throws.
    Dim anag_Json As JObject = Newtonsoft.Json.Linq.JObject.Parse(QRCode)

    Dim Item As New Sydadex.Anag.ClientiFatt.ClienteFatt

    Using ClientiDB As New ClientiFatt(_DBParams)
      Using NazioniDB As New Sydadex.Anag.Nazioni(Me._DBParams, Lingua.Italiano, True)
        Item.SetDefault()
        Item.CodiceFiscale = anag_Json.SelectToken("anag").SelectToken("cf").ToString.ToUpper.Trim
        Item.PartitaIVA = anag_Json.SelectToken("anag").SelectToken("piva").ToString.ToUpper.Trim
        Item.ID = ClientiDB.GetItemID(Item.PartitaIVA, Item.CodiceFiscale)

        ' Loading the stored record keeps the fields the payload lacks; the payload's values then
        ' overwrite the rest.
        If Item.ID <> -1 Then Item = ClientiDB.GetItem(Item.ID)

        Item.RagioneSociale = anag_Json.SelectToken("anag").SelectToken("denom").ToString.ToUpper.Trim

        Item.Provincia = anag_Json.SelectToken("anag").SelectToken("domFisc").SelectToken("prov").ToString.ToUpper.Trim

        Item.CAP = anag_Json.SelectToken("anag").SelectToken("domFisc").SelectToken("cap").ToString.ToUpper.Trim
        Item.Citta = anag_Json.SelectToken("anag").SelectToken("domFisc").SelectToken("com").ToString.ToUpper.Trim
        Item.Indirizzo = anag_Json.SelectToken("anag").SelectToken("domFisc").SelectToken("ind").ToString.ToUpper.Trim
        ' Nation codes become IDs through NazioniDB, once for the fiscal address and once for the
        ' client itself.
        Item.IDNazione = NazioniDB.GetItemID(anag_Json.SelectToken("anag").SelectToken("domFisc").SelectToken("naz").ToString.ToUpper.Trim)
        Item.FatturaPA_IDNazione = NazioniDB.GetItemID(anag_Json.SelectToken("anag").SelectToken("naz").ToString.ToUpper.Trim)

        Item.FatturaPA_IndirizzoPEC = anag_Json.SelectToken("SDI").SelectToken("pec").ToString.ToUpper.Trim
        Item.FatturaPA_Codice = anag_Json.SelectToken("SDI").SelectToken("cod").ToString.ToUpper.Trim

        If Item.ID = -1 Then
          ClientiDB.AddItem(Item)
        Else
          ClientiDB.UpdItem(Item)
        End If
      End Using
    End Using

    ' This is Item.ID as it stands after the save, returned once both Using blocks have disposed
    ' their DB objects.
    Return Item.ID

  End Function

  Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
    _DBParams = DBParams
  End Sub

End Class
