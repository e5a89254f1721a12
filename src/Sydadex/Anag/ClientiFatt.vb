Imports Sydadex.Base
Imports Sydadex.DB.SqlServer

Namespace Anag

  ''' <summary>Invoiced customers (table ClientiFatt).</summary>
  Public Class ClientiFatt
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' Mirror of a customer row. GetItem fills it, and AddItem and UpdItem write every field except
    ''' ID and TimeStamp through ParamValues.
    ''' </summary>
    Public Structure ClienteFatt
      Public ID As Integer
      Public RagioneSociale As String
      Public Cognome As String
      Public PartitaIVA As String
      Public CodiceFiscale As String
      Public Indirizzo As String
      Public Citta As String
      Public Provincia As String
      Public CAP As String
      Public IDNazione As Integer
      Public IndirizzoEMail As String
      Public Telefono As String
      Public FatturaPA_CodTipo As Enumerati.ClienteFatt_FatturaPA_Tipo
      Public FatturaPA_IDNazione As Integer
      Public FatturaPA_Codice As String
      Public FatturaPA_EsigibilitaIVA As Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA
      Public FatturaPA_IndirizzoPEC As String
      Public IDSchemaPagClienteFatt As Integer
      Public IDClusterPrezzi As Integer
      ''' <summary>Price list 1-5.</summary>
      Public CodPrezzo As Short
      ''' <summary>
      ''' The row version as read from column TimeStampCol. UpdItem sends it back as the original
      ''' value to detect changes made since the read.
      ''' </summary>
      Public TimeStamp As Object

      Public Sub SetDefault()
        ' ID -1 marks a customer not yet saved or not found; CodPrezzo starts at list 1.
        ID = -1
        RagioneSociale = String.Empty
        Cognome = String.Empty
        PartitaIVA = String.Empty
        CodiceFiscale = String.Empty
        Indirizzo = String.Empty
        Citta = String.Empty
        Provincia = String.Empty
        CAP = String.Empty
        IDNazione = -1
        IndirizzoEMail = String.Empty
        Telefono = String.Empty
        FatturaPA_CodTipo = Enumerati.ClienteFatt_FatturaPA_Tipo.NonImpostato
        FatturaPA_IDNazione = -1
        FatturaPA_Codice = String.Empty
        FatturaPA_EsigibilitaIVA = Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA.Immediata
        FatturaPA_IndirizzoPEC = String.Empty
        IDSchemaPagClienteFatt = -1
        IDClusterPrezzi = -1
        CodPrezzo = 1
        TimeStamp = Nothing
      End Sub
    End Structure

    ''' <summary>The customer with this VAT number and tax code, -1 when there is none.</summary>
    Public Function GetItemID(PartitaIVA As String, CodiceFiscale As String) As Integer
      ' Nothing becomes an empty string, so a missing VAT number or tax code is sent as ''.
      Dim R As DataRow = GetSPRow("uspGetClienteFattID", {"@PartitaIVA", "@CodiceFiscale"}, {If(PartitaIVA, ""), If(CodiceFiscale, "")})
      Return If(R Is Nothing, -1, CInt(R(0)))
    End Function

    Public Function GetItem(IDClienteFatt As Integer) As ClienteFatt
      Dim Item As New ClienteFatt
      Item.SetDefault()
      Dim R As DataRow = GetSPRow("uspGetClienteFatt", {"@IDClienteFatt"}, {IDClienteFatt})
      ' With no row, the defaulted item with ID -1 is returned.
      If R Is Nothing Then Return Item
      With Item
        .ID = CInt(R("IDClienteFatt"))
        .RagioneSociale = R("RagioneSociale").ToString
        .Cognome = R("Cognome").ToString
        .PartitaIVA = R("PartitaIVA").ToString
        .CodiceFiscale = R("CodiceFiscale").ToString
        .Indirizzo = R("Indirizzo").ToString
        .Citta = R("Citta").ToString
        .Provincia = R("Provincia").ToString
        .CAP = R("CAP").ToString
        .IDNazione = CInt(R("IDNazione"))
        .IndirizzoEMail = R("IndirizzoEMail").ToString
        .Telefono = R("Telefono").ToString
        ' Enum columns are read as Short and cast; the same values go out as numeric text in
        ' ParamValues.
        .FatturaPA_CodTipo = CType(CShort(R("FatturaPA_CodTipo")), Enumerati.ClienteFatt_FatturaPA_Tipo)
        .FatturaPA_IDNazione = CInt(R("FatturaPA_IDNazione"))
        .FatturaPA_Codice = R("FatturaPA_Codice").ToString
        .FatturaPA_EsigibilitaIVA = CType(CShort(R("FatturaPA_CodEsigibilitaIVA")), Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA)
        .FatturaPA_IndirizzoPEC = R("FatturaPA_IndirizzoPEC").ToString
        .IDSchemaPagClienteFatt = CInt(R("IDSchemaPagClienteFatt"))
        .IDClusterPrezzi = CInt(R("IDClusterPrezzi"))
        .CodPrezzo = CShort(R("CodPrezzo"))
        .TimeStamp = R("TimeStampCol")
      End With
      Return Item
    End Function

    ''' <summary>Inserts the customer and sets its new ID and timestamp.</summary>
    Public Sub AddItem(ByRef Item As ClienteFatt)
      ' The names are the 19 shared fields followed by @TimeStampCol and @IDClienteFatt, with
      ' values Nothing and -1, so names and values stay aligned one to one. The same two names are
      ' given to the constructor and read back below.
      Dim SP As New MSSqlServer.SqlDBStoredProc("uspInsClienteFatt", "@TimeStampCol", "@IDClienteFatt") With {
        .ParamNames = ParamNames.Concat({"@TimeStampCol", "@IDClienteFatt"}).ToArray,
        .ParamValues = ParamValues(Item).Concat(New Object() {Nothing, -1L}).ToArray}
      _MSSqlServer.ExecStoredProcedure(SP, _DBConn)
      ' Item is ByRef, so the caller's structure receives the new ID and timestamp.
      Item.ID = CInt(SP.IDFieldValue)
      Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    ''' <summary>Updates the customer if nobody changed it since it was read; sets the new timestamp.</summary>
    Public Sub UpdItem(ByRef Item As ClienteFatt)
      ' The order is ID, then the 19 fields, then the timestamp last read as
      ' @OriginalTimeStampCol, then an empty @TimeStampCol for the new one.
      Dim SP As New MSSqlServer.SqlDBStoredProc("uspUpdClienteFatt", "@TimeStampCol") With {
        .ParamNames = {"@IDClienteFatt"}.Concat(ParamNames).Concat({"@OriginalTimeStampCol", "@TimeStampCol"}).ToArray,
        .ParamValues = {CObj(Item.ID)}.Concat(ParamValues(Item)).Concat(New Object() {Item.TimeStamp, Nothing}).ToArray}
      _MSSqlServer.ExecStoredProcedure(SP, _DBConn)
      ' The new timestamp replaces the old one, so a second UpdItem on the same item compares
      ' against this write.
      Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' The fields must be listed in the same order as ParamValues, 19 in each, so adding a field
    ''' means changing both.
    ''' </summary>
    Private Shared ReadOnly ParamNames As String() = {
      "@RagioneSociale", "@Cognome", "@PartitaIVA", "@CodiceFiscale", "@Indirizzo", "@Citta", "@Provincia", "@CAP",
      "@IDNazione", "@IndirizzoEMail", "@Telefono", "@FatturaPA_CodTipo", "@FatturaPA_IDNazione", "@FatturaPA_Codice",
      "@FatturaPA_CodEsigibilitaIVA", "@FatturaPA_IndirizzoPEC", "@IDSchemaPagClienteFatt", "@IDClusterPrezzi", "@CodPrezzo"}

    Private Shared Function ParamValues(Item As ClienteFatt) As Object()
      With Item
        ' Enums go as numeric text through ToString("D"), e.g. a value of 2 gives "2". ID and
        ' TimeStamp are added by the callers.
        Return { .RagioneSociale, .Cognome, .PartitaIVA, .CodiceFiscale, .Indirizzo, .Citta, .Provincia, .CAP,
                 .IDNazione, .IndirizzoEMail, .Telefono, .FatturaPA_CodTipo.ToString("D"), .FatturaPA_IDNazione, .FatturaPA_Codice,
                 .FatturaPA_EsigibilitaIVA.ToString("D"), .FatturaPA_IndirizzoPEC, .IDSchemaPagClienteFatt, .IDClusterPrezzi, .CodPrezzo}
      End With
    End Function

    Public Sub New(DBParams As MSSqlServer.DBParams)
      ' Table and view are both ClientiFatt, and IDClienteFatt is the ID column and the list key.
      MyBase.New(DBParams, "ClientiFatt", "ClientiFatt", "IDClienteFatt", {"IDClienteFatt"})
    End Sub

  End Class

End Namespace
