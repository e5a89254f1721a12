' Reads, writes and validates sales document header rows in the DocVendTestata table. Reads that
' need joined codes and descriptions go through the viewDocVendTestata view, while insert, update,
' delete and two table reports go through stored procedures. Records travel as the nested
' DocVendTestata structure: GetItem or DataRow2Item fill it after SetDefault, and CheckItem and
' CheckInfoTrasmFatturaPA vet it. AddItem or UpdItem then send it back and write the new ID,
' Numero and TimeStamp into the caller's copy, so a record must carry the TimeStamp from its
' latest read or write before it is updated or deleted. Flag and state changes, including the
' FatturaPA transmission states, run as single UPDATE statements on _DBConn, with text values
' escaped by SqlText or by doubling apostrophes.
Option Strict On
Option Explicit On


Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Shared

''' <summary>
''' Takes table-level behaviour from DocBaseTestata, including the MyBase.ItemList call and the
''' GetNumero call used below. The constructor at the end binds it to DocVendTestata,
''' viewDocVendTestata and the IDDocVendTestata key.
''' </summary>
Public Class DocVendTestate
	Inherits DocBaseTestata

       ''' <summary>
       ''' Escapes a value for a single-quoted SQL literal. Nothing becomes an empty string and each
       ''' apostrophe is doubled, so l'ordine becomes l''ordine. Callers still add the surrounding
       ''' quotes themselves.
       ''' </summary>
       Private Shared Function SqlText(ByVal Value As String) As String
           Return If(Value, String.Empty).Replace("'", "''")
       End Function

       ''' <summary>
       ''' Returns True when no header at the same IDPV already uses Numero in the same numbering
       ''' series since the start of the current calendar year. CheckItem calls it only when
       ''' NumDocRequired is True. The year boundary comes from Now, not from the document's own
       ''' Data, so the comparison always runs against the rows of the current year.
       ''' </summary>
       Private Function CheckUniqueItem(ByVal IDPV As Integer, ByVal CodTipo As Enumerati.DocVendTestata_Tipo, ByVal Numero As Long) As Boolean
           Dim sSQL As String = Nothing
           With Me
               Select Case CodTipo
                   ' Pre-bills, delivery notes, quotes, credit notes and return notes are numbered
                   ' per type. Only rows with the same CodTipo count.
                   Case Enumerati.DocVendTestata_Tipo.PreConto, Enumerati.DocVendTestata_Tipo.DDT, Enumerati.DocVendTestata_Tipo.Preventivo,
                        Enumerati.DocVendTestata_Tipo.NoteCredito, Enumerati.DocVendTestata_Tipo.NoteDiReso
                       ' The yyyy format of Now followed by 0101 gives a yyyyMMdd string for the
                       ' first day of the current year, which is compared against Data. {1:D}
                       ' writes the enum as its number rather than its name.
                       sSQL = String.Format("SELECT COUNT(*) FROM DocVendTestata WHERE IDPV = {0} AND CodTipo = {1:D} AND Numero = {2} AND Data >= '{3:yyyy}0101'", IDPV, CodTipo, Numero, Now)
                   ' Both invoice types share one numbering series. A FatturaImmediata numbered 5
                   ' collides with an existing FatturaAccompagnatoria numbered 5 at the same IDPV,
                   ' so the IN list covers both codes.
                   Case Enumerati.DocVendTestata_Tipo.FatturaAccompagnatoria, Enumerati.DocVendTestata_Tipo.FatturaImmediata
                       sSQL = "Select COUNT(*) FROM DocVendTestata " &
                              String.Format("WHERE IDPV = {0} AND CodTipo In ({1:D}, {2:D}) AND Numero = {3} And Data >= '{4:yyyy}0101'", IDPV, Enumerati.DocVendTestata_Tipo.FatturaAccompagnatoria, Enumerati.DocVendTestata_Tipo.FatturaImmediata, Numero, Now)
               End Select
           End With
           ' A count of zero means the number is free; any positive count makes CheckItem report
           ' DocDuplicato.
           Return CInt(_MSSqlServer.ExecuteScalar(sSQL, _DBConn)) = 0
       End Function

#Region " GetItem "

       ''' <summary>
       ''' Finds an invoice header by the point of sale's PartitaIVAPV and CodiceFiscalePV instead
       ''' of by its ID, matching Numero, Suffisso and the exact day of Data. It returns 0 when
       ''' nothing matches, unlike the other two overloads, which return -1.
       ''' </summary>
       Public Overloads Function GetItemID(ByVal PartitaIVA As String, ByVal CodiceFiscale As String, ByVal Numero As Long, ByVal Suffisso As String, ByVal Data As Date) As Long
           ' Rows with a negative ID qualify only with the FatturaDiff code of
           ' DocRifatTestate.Tipo, and rows with a positive ID qualify only as
           ' FatturaAccompagnatoria or FatturaImmediata. Data is written as yyyyMMdd, so any time
           ' of day in the argument is ignored.
           Dim sSQL As String = "SELECT IDDocVendTestata FROM viewDocVendTestata " &
                                String.Format("WHERE ((IDDocVendTestata < 0 AND CodTipo = {0:D}) OR ", DocRifatTestate.Tipo.FatturaDiff) &
                                String.Format("(IDDocVendTestata > 0 AND CodTipo in ({0:D},{1:D}))) AND ", Enumerati.DocVendTestata_Tipo.FatturaAccompagnatoria, Enumerati.DocVendTestata_Tipo.FatturaImmediata) &
                                String.Format("PartitaIVAPV = '{0}' AND CodiceFiscalePV = '{1}' AND ", SqlText(PartitaIVA), SqlText(CodiceFiscale)) &
                                String.Format("Numero = {0} AND Suffisso = '{1}' AND Data = '{2:yyyyMMdd}'", Numero, SqlText(Suffisso), Data)

           Dim oVal As Object = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)
           ' An empty result reaches this test as Nothing; a found ID is widened to Long.
           If Not oVal Is Nothing Then
               Return CLng(oVal)
           Else
               Return 0
           End If
       End Function

       ''' <summary>
       ''' Looks up a header by point of sale, type, number, suffix and day. It returns -1 for no
       ''' match, the same value that marks an unsaved ID elsewhere in this class.
       ''' </summary>
       Public Overloads Function GetItemID(ByVal IDPV As Integer, ByVal CodTipo As Enumerati.DocVendTestata_Tipo, ByVal Numero As Long, ByVal Suffisso As String, ByVal Data As Date) As Long
           Dim sSQL As String = "SELECT IDDocVendTestata FROM DocVendTestata " &
                                String.Format("WHERE IDPV = {0} AND CodTipo = {1:D} AND ", IDPV, CodTipo) &
                                String.Format("Numero = {0} AND Suffisso = '{1}' AND Data = '{2:yyyyMMdd}'", Numero, SqlText(Suffisso), Data)

           Dim oVal As Object = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)
           If Not oVal Is Nothing Then
               Return CLng(oVal)
           Else
               Return -1
           End If
       End Function

       ''' <summary>
       ''' Does the same lookup as the previous overload without the Suffisso condition, so
       ''' documents that differ only in Suffisso are not told apart.
       ''' </summary>
       Public Overloads Function GetItemID(ByVal IDPV As Integer, ByVal CodTipo As Enumerati.DocVendTestata_Tipo, ByVal Numero As Long, ByVal Data As Date) As Long
           Dim sSQL As String = String.Format("SELECT IDDocVendTestata FROM DocVendTestata WHERE IDPV = {0} AND CodTipo = {1:D} AND Numero = {2} AND Data = '{3:yyyyMMdd}'", IDPV, CodTipo, Numero, Data)

           Dim oVal As Object = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)
           If Not oVal Is Nothing Then
               Return CLng(oVal)
           Else
               Return -1
           End If
       End Function

       ''' <summary>
       ''' Reads only CodStato for one header and converts it through Short before the enum cast.
       ''' When no row is found it returns Nothing, which for an enum is the member with value 0.
       ''' </summary>
       Public Function GetItemStato(ByVal IDDocVendTestata As Long) As Enumerati.DocVendTestata_Stato

           Dim sSQL As String = String.Format("SELECT CodStato FROM DocVendTestata WHERE IDDocVendTestata = {0}", IDDocVendTestata)

           Dim oVal As Object = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)
           If Not oVal Is Nothing Then
               Return CType(CShort(oVal), Enumerati.DocVendTestata_Stato)
           Else
               Return Nothing
           End If

       End Function

       ''' <summary>
       ''' Loads one full header from the view. This includes DescrStato localized for CodLingua and
       ''' the joined codes and descriptions that AddItem and UpdItem never send. When the ID does
       ''' not exist the record keeps its SetDefault values, so ID stays -1 and callers can test for
       ''' that.
       ''' </summary>
       Public Function GetItem(ByVal IDDocVendTestata As Long, Optional ByVal CodLingua As Enumerati.Lingua = Enumerati.Lingua.Italiano) As DocVendTestata

           ' DescrStato is computed in SQL by ufnGetLocDescrInfoComune from the language number
           ' and the row's CodStato; ItemList builds the same expression.
           Dim sFields As String = String.Format("dbo.ufnGetLocDescrInfoComune({0:D}, 55, CodStato) As DescrStato",
                                                 CodLingua)
           Dim sSQL As String = String.Format("SELECT *, {0} FROM viewDocVendTestata WHERE IDDocVendTestata = {1}", sFields, IDDocVendTestata)
           ' The command asks for a single result set and a single row, with a 360-second timeout,
           ' since the key selects at most one header.
           Dim oReader As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(sSQL,
                                                                               _DBConn,
                                                                               CommandBehavior.SingleResult Or CommandBehavior.SingleRow,
                                                                               360)

           ' DocVendTestata is a Structure, so With works on this local value and the caller
           ' receives a copy of it.
           Dim oItemRow As DocVendTestata
           With oItemRow
               ' SetDefault runs first so that IDsDocRif exists and every unset ID holds -1 even
               ' when Read finds no row.
               .SetDefault()
               If oReader.Read Then

                   .ID = CLng(oReader.Item("IDDocVendTestata"))

                   .IDPV = CInt(oReader.Item("IDPV"))
                   .IDClienteFatt = CInt(oReader.Item("IDClienteFatt"))
                   ' Code columns are read as Short and then cast to the enum. This and the CInt,
                   ' CDec, CDate and CBool conversions below throw on a DBNull, so the view has to
                   ' supply non-null values for these columns.
                   .FatturaPA_CodStatoTrasm = CType(CShort(oReader.Item("FatturaPA_CodStatoTrasm")), Enumerati.FatturaPA_StatoTrasm)
                   .FatturaPA_NoteTrasm = oReader.Item("FatturaPA_NoteTrasm").ToString.Trim
                   .FatturaPA_ProgressivoInvio = oReader.Item("FatturaPA_ProgressivoInvio").ToString.Trim
                   .FatturaPA_ProgressivoPortale = oReader.Item("FatturaPA_ProgressivoPortale").ToString.Trim
                   .FatturaPA_IdentificativoSDI = oReader.Item("FatturaPA_IdentificativoSDI").ToString.Trim
                   .FatturaPA_Causale = oReader.Item("FatturaPA_Causale").ToString.Trim
                   .Cliente_Nominativo = oReader.Item("Cliente_Nominativo").ToString.Trim
                   .Cliente_Cognome = oReader.Item("Cliente_Cognome").ToString.Trim
                   .Cliente_PartitaIVA = oReader.Item("Cliente_PartitaIVA").ToString.Trim
                   .Cliente_CodiceFiscale = oReader.Item("Cliente_CodiceFiscale").ToString.Trim
                   .Cliente_Indirizzo = oReader.Item("Cliente_Indirizzo").ToString.Trim
                   .Cliente_Citta = oReader.Item("Cliente_Citta").ToString.Trim
                   .Cliente_Provincia = oReader.Item("Cliente_Provincia").ToString.Trim
                   .Cliente_CAP = oReader.Item("Cliente_CAP").ToString.Trim
                   .Cliente_IDNazione = CInt(oReader.Item("Cliente_IDNazione"))
                   .Cliente_IndirizzoEMail = oReader.Item("Cliente_IndirizzoEMail").ToString.Trim
                   .Cliente_Telefono = oReader.Item("Cliente_Telefono").ToString.Trim
                   .Cliente_NotaAllergie = oReader.Item("Cliente_NotaAllergie").ToString.Trim
                   .Cliente_Nota = oReader.Item("Cliente_Nota").ToString.Trim
                   .Cliente_FatturaPA_CodTipo = CType(CShort(oReader.Item("Cliente_FatturaPA_CodTipo")), Enumerati.ClienteFatt_FatturaPA_Tipo)
                   .Cliente_FatturaPA_IDNazione = CInt(oReader.Item("Cliente_FatturaPA_IDNazione"))
                   .Cliente_FatturaPA_Codice = oReader.Item("Cliente_FatturaPA_Codice").ToString.Trim
                   .Cliente_FatturaPA_CodEsigibilitaIVA = CType(CShort(oReader.Item("Cliente_FatturaPA_CodEsigibilitaIVA")), Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA)
                   .Cliente_FatturaPA_IndirizzoPEC = oReader.Item("Cliente_FatturaPA_IndirizzoPEC").ToString.Trim
                   .ClienteDest_Descrizione = oReader.Item("ClienteDest_Descrizione").ToString.Trim
                   .ClienteDest_Nominativo = oReader.Item("ClienteDest_Nominativo").ToString.Trim
                   .ClienteDest_Indirizzo = oReader.Item("ClienteDest_Indirizzo").ToString.Trim
                   .ClienteDest_Citta = oReader.Item("ClienteDest_Citta").ToString.Trim
                   .ClienteDest_Provincia = oReader.Item("ClienteDest_Provincia").ToString.Trim
                   .ClienteDest_CAP = oReader.Item("ClienteDest_CAP").ToString.Trim
                   .ClienteDest_IDNazione = CInt(oReader.Item("ClienteDest_IDNazione"))
                   .ClienteDest_IndirizzoEMail = oReader.Item("ClienteDest_IndirizzoEMail").ToString.Trim
                   .ClienteDest_Telefono = oReader.Item("ClienteDest_Telefono").ToString.Trim
                   .IDVettore = CInt(oReader.Item("IDVettore"))
                   .IDClienteFattDest = CInt(oReader.Item("IDClienteFattDest"))
                   .IDSchemaPagClienteFatt = CInt(oReader.Item("IDSchemaPagClienteFatt"))
                   .IDPVRitiro = CInt(oReader.Item("IDPVRitiro"))
                   .CodTipo = CType(CShort(oReader.Item("CodTipo")), Enumerati.DocVendTestata_Tipo)
                   .CodStato = CType(CShort(oReader.Item("CodStato")), Enumerati.DocVendTestata_Stato)
                   .CodAspettoBeni = CType(CShort(oReader.Item("CodAspettoBeni")), Enumerati.DocVendTestata_AspettoBeni)
                   .CodTipoPorto = CType(CShort(oReader.Item("CodTipoPorto")), Enumerati.DocVendTestata_Porto)
                   .CodTipoTrasporto = CType(CShort(oReader.Item("CodTipoTrasporto")), Enumerati.DocVendTestata_TipoTrasporto)
                   .DataTrasporto = CDate(oReader.Item("DataTrasporto"))
                   .CausaleTrasporto = oReader.Item("CausaleTrasporto").ToString.Trim
                   .Numero = CLng(oReader.Item("Numero"))
                   .Suffisso = oReader.Item("Suffisso").ToString.Trim
                   .Data = CDate(oReader.Item("Data"))
                   .DataCons = CDate(oReader.Item("DataConsegna"))
                   .SubTotCostoAggVal = CDec(oReader.Item("SubTotCostoAggVal"))
                   .SubTotCostoAggPerc = CDec(oReader.Item("SubTotCostoAggPerc"))
                   .SubTotScontoVal = CDec(oReader.Item("SubTotScontoVal"))
                   .SubTotScontoPerc = CDec(oReader.Item("SubTotScontoPerc"))
                   .ValCostiScontiSubTot = CDec(oReader.Item("ValCostiScontiSubTot"))
                   .SpeseTrasportoVal = CDec(oReader.Item("SpeseTrasportoVal"))
                   .SpeseTrasportoPerc = CDec(oReader.Item("SpeseTrasportoPerc"))
                   .SpeseTrasportoIVA = CDec(oReader.Item("SpeseTrasportoIVA"))
                   .SpeseTrasportoCodIVA = oReader.Item("SpeseTrasportoCodIVA").ToString.Trim
                   .Imponibile = CDec(oReader.Item("Imponibile"))
                   .Imposta = CDec(oReader.Item("Imposta"))
                   .Acconto = CDec(oReader.Item("Acconto"))
                   .Peso = CDec(oReader.Item("Peso"))
                   .NumColli = CInt(oReader.Item("NumColli"))
                   .IsDocRif = CBool(oReader.Item("FLIsDocRif"))
                   .Esportato = CBool(oReader.Item("FLEsportato"))
                   .ECommEsportato = CBool(oReader.Item("ECommEsportato"))
                   .ECommIDOrdine = oReader.Item("ECommIDOrdine").ToString
                   .ECommIDCarrello = oReader.Item("ECommIDCarrello").ToString
                   .ECommTrackingCode = oReader.Item("ECommTrackingCode").ToString
                   .IDPrioritaOrdini = CInt(oReader.Item("IDPrioritaOrdini"))
                   .CodTipoRitiroOrdine = CType(CShort(oReader.Item("CodTipoRitiroOrdine")), Enumerati.DocVendTestata_TipoRitiroOrdine)
                   .RichiestaFattura = CBool(oReader.Item("FLRichiestaFattura"))
                   .WSID = oReader.Item("WSID").ToString
                   .Nota = oReader.Item("Nota").ToString
                   ' TimeStampCol is kept as an untyped object. UpdItem passes it back unchanged
                   ' as @OriginalTimeStampCol, and DelItem passes it as @TimeStampCol.
                   .TimeStamp = oReader.Item("TimeStampCol")
                   .DescrStato = oReader.Item("DescrStato").ToString
                   ' CodPagato lands in the Short field Pagato; this class reads and resets it but
                   ' never sends it to the database.
                   .Pagato = CShort(oReader.Item("CodPagato"))
                   .CodPV = oReader.Item("CodPV").ToString
                   .CodClienteFatt = oReader.Item("CodClienteFatt").ToString
                   .DescrClienteFatt = oReader.Item("DescrClienteFatt").ToString
                   .CodVettore = oReader.Item("CodVettore").ToString
                   .CodClienteFattModPag = oReader.Item("CodClienteFattModPag").ToString
                   .IDDocVendTestataImport = CLng(oReader.Item("IDDocVendTestataImport"))

                   ' IDsDocRif arrives as one pipe-separated string of IDs; for example, "12|15"
                   ' adds 12 and 15 to the list. An empty value leaves the list empty, while a
                   ' non-numeric or empty piece makes Int64.Parse throw.
                   Dim sIDsDocRif As String = oReader.Item("IDsDocRif").ToString.Trim
                   If Not String.IsNullOrEmpty(sIDsDocRif) Then
                       Dim iIDsDocVendRif() As String = sIDsDocRif.Split(New Char() {"|"c})
                       For Each sIDDocVendRif As String In iIDsDocVendRif
                           .IDsDocRif.Add(Int64.Parse(sIDDocVendRif))
                       Next
                   End If
                   .DescrTipo = oReader.Item("DescrTipo").ToString
                   .Cliente_SiglaNazione = oReader.Item("Cliente_SiglaNazione").ToString.Trim
                   .FatturaPA_DescrStatoTrasm = oReader.Item("FatturaPA_DescrStatoTrasm").ToString.Trim
                   .Cliente_FatturaPA_SiglaNazione = oReader.Item("Cliente_FatturaPA_SiglaNazione").ToString.Trim
                   .CodPVRitiro = oReader.Item("CodPVRitiro").ToString.Trim
                   .DescrPVRitiro = oReader.Item("DescrPVRitiro").ToString.Trim
                   .IsDocEComm = CBool(oReader.Item("FLIsDocEComm"))
                   .PrezziNettoIVA = CBool(oReader.Item("Cliente_FLPrezziNettoIVA"))
               End If
               ' The reader is closed after the optional Read, whether or not a row was found, and
               ' before the structure is returned.
               oReader.Close()

           End With
           Return oItemRow

       End Function

       ''' <summary>
       ''' Builds a new unsaved header by copying an existing one. Customer, destination, carrier,
       ''' payment scheme and the amounts other than Acconto are kept. Identity, numbering, dates,
       ''' FatturaPA transmission data, export flags, notes and links to other documents are reset,
       ''' so AddItem will create a fresh row.
       ''' </summary>
       Public Function GetItemTemplate(ByVal IDDocVendTestataTemplate As Long) As DocVendTestata
           Dim oItemRow As DocVendTestata = Me.GetItem(IDDocVendTestataTemplate, Enumerati.Lingua.Italiano)
           With oItemRow
               ' ID -1 and Numero -1 mark the copy as new; because Numero is -1, AddItem asks
               ' GetNumero for a number after the insert.
               .ID = -1
               ' Only a PreConto copy restarts in state PreOrdine; other types keep the template's
               ' CodStato and its description.
               If .CodTipo = Enumerati.DocVendTestata_Tipo.PreConto Then
                   .CodStato = Enumerati.DocVendTestata_Stato.PreOrdine
                   .DescrStato = String.Empty
               End If
               .FatturaPA_CodStatoTrasm = Enumerati.FatturaPA_StatoTrasm.DaInviare
               .FatturaPA_DescrStatoTrasm = String.Empty
               .FatturaPA_NoteTrasm = String.Empty
               .FatturaPA_ProgressivoInvio = String.Empty
               .FatturaPA_ProgressivoPortale = String.Empty
               .FatturaPA_IdentificativoSDI = String.Empty
               ' DataTrasporto goes back to the sentinel date that SetDefault uses. Data and
               ' DataCons move to today, which satisfies CheckItem's rule that a PreConto's
               ' DataCons must not be before Data.
               .DataTrasporto = #1/1/1900#
               .Numero = -1
               .Data = Now.Date
               .DataCons = Now.Date
               .Acconto = 0
               .IsDocRif = False
               .Esportato = False
               .ECommEsportato = False
               .ECommIDOrdine = String.Empty
               .ECommIDCarrello = String.Empty
               .ECommTrackingCode = String.Empty
               .RichiestaFattura = False
               .Nota = String.Empty
               ' Clearing TimeStamp means the copy carries no row version from the template row.
               .TimeStamp = Nothing
               .Pagato = 0
               .IDDocVendTestataImport = -1
               ' A fresh empty list, so the copy lists none of the template's referenced
               ' documents.
               .IDsDocRif = New Collections.ObjectModel.Collection(Of Long)
               .IsDocEComm = False
           End With
           Return oItemRow
       End Function

#End Region

#Region " AddItem "

       ''' <summary>
       ''' Inserts the header through uspInsDocVendTestata. It writes the generated ID, the new
       ''' TimeStamp and, when needed, the assigned Numero back into the caller's structure, which
       ''' is why Item is ByRef. No validation happens here; CheckItem is a separate call.
       ''' </summary>
       Public Sub AddItem(ByRef Item As DocVendTestata)

           With Me

               ' ParamNames and ParamValues are parallel arrays: the value at each index goes to
               ' the name at the same index, so adding a column means inserting into both lists at
               ' the same position. Enums are sent as numeric strings via ToString("D"). The
               ' constructor names @TimeStampCol and @IDDocVendTestata, whose results are read
               ' back after execution, and the Nothing and -1 at the end of the values are their
               ' initial entries.
               Dim oSP As New SqlDBStoredProc("uspInsDocVendTestata", "@TimeStampCol", "@IDDocVendTestata") With {
                   .ParamNames = New String() {"@IDPV", "@IDClienteFatt", "@FatturaPA_CodStatoTrasm", "@FatturaPA_Causale", "@Cliente_Nominativo",
                                              "@Cliente_Cognome", "@Cliente_PartitaIVA", "@Cliente_CodiceFiscale",
                                              "@Cliente_Indirizzo", "@Cliente_Citta", "@Cliente_Provincia", "@Cliente_CAP",
                                              "@Cliente_IDNazione", "@Cliente_IndirizzoEMail", "@Cliente_Telefono", "@Cliente_NotaAllergie",
                                              "@Cliente_Nota", "@Cliente_FatturaPA_CodTipo", "@Cliente_FatturaPA_IDNazione",
                                              "@Cliente_FatturaPA_Codice", "@Cliente_FatturaPA_CodEsigibilitaIVA", "@Cliente_FatturaPA_IndirizzoPEC",
                                              "@ClienteDest_Nominativo", "@ClienteDest_Indirizzo",
                                              "@ClienteDest_Citta", "@ClienteDest_Provincia", "@ClienteDest_CAP", "@ClienteDest_IDNazione",
                                              "@ClienteDest_IndirizzoEMail", "@ClienteDest_Telefono", "@IDVettore",
                                              "@IDClienteFattDest", "@IDSchemaPagClienteFatt", "@IDPVRitiro",
                                              "@CodTipo", "@CodStato", "@CodAspettoBeni", "@CodTipoPorto", "@CodTipoTrasporto",
                                              "@DataTrasporto", "@CausaleTrasporto",
                                              "@Numero", "@Suffisso", "@Data", "@DataConsegna", "@SubTotCostoAggVal", "@SubTotCostoAggPerc",
                                              "@SubTotScontoVal", "@SubTotScontoPerc",
                                              "@ValCostiScontiSubTot", "@SpeseTrasportoVal", "@SpeseTrasportoPerc", "@SpeseTrasportoIVA",
                                              "@SpeseTrasportoCodIVA", "@Imponibile",
                                              "@Imposta", "@Acconto", "@Peso", "@NumColli", "@FLIsDocRif", "@FLEsportato", "@ECommEsportato",
                                              "@ECommIDOrdine", "@ECommIDCarrello", "@ECommTrackingCode", "@IDPrioritaOrdini", "@CodTipoRitiroOrdine",
                                              "@FLRichiestaFattura", "@WSID", "@Nota", "@TimeStampCol", "@IDDocVendTestata"
                                      },
                   .ParamValues = New Object() {
                                              Item.IDPV, Item.IDClienteFatt, Item.FatturaPA_CodStatoTrasm.ToString("D"), Item.FatturaPA_Causale, Item.Cliente_Nominativo,
                                              Item.Cliente_Cognome, Item.Cliente_PartitaIVA, Item.Cliente_CodiceFiscale, Item.Cliente_Indirizzo,
                                              Item.Cliente_Citta, Item.Cliente_Provincia, Item.Cliente_CAP, Item.Cliente_IDNazione,
                                              Item.Cliente_IndirizzoEMail, Item.Cliente_Telefono, Item.Cliente_NotaAllergie, Item.Cliente_Nota,
                                              Item.Cliente_FatturaPA_CodTipo.ToString("D"), Item.Cliente_FatturaPA_IDNazione,
                                              Item.Cliente_FatturaPA_Codice, Item.Cliente_FatturaPA_CodEsigibilitaIVA.ToString("D"), Item.Cliente_FatturaPA_IndirizzoPEC,
                                              Item.ClienteDest_Nominativo, Item.ClienteDest_Indirizzo,
                                              Item.ClienteDest_Citta, Item.ClienteDest_Provincia, Item.ClienteDest_CAP, Item.ClienteDest_IDNazione,
                                              Item.ClienteDest_IndirizzoEMail, Item.ClienteDest_Telefono, Item.IDVettore,
                                              Item.IDClienteFattDest, Item.IDSchemaPagClienteFatt, Item.IDPVRitiro,
                                              Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"),
                                              Item.CodAspettoBeni.ToString("D"), Item.CodTipoPorto.ToString("D"),
                                              Item.CodTipoTrasporto.ToString("D"),
                                              Item.DataTrasporto, Item.CausaleTrasporto, Item.Numero, Item.Suffisso, Item.Data, Item.DataCons,
                                              Item.SubTotCostoAggVal, Item.SubTotCostoAggPerc,
                                              Item.SubTotScontoVal, Item.SubTotScontoPerc, Item.ValCostiScontiSubTot, Item.SpeseTrasportoVal,
                                              Item.SpeseTrasportoPerc, Item.SpeseTrasportoIVA, Item.SpeseTrasportoCodIVA, Item.Imponibile, Item.Imposta,
                                              Item.Acconto, Item.Peso, Item.NumColli, Item.IsDocRif, Item.Esportato, Item.ECommEsportato,
                                              Item.ECommIDOrdine, Item.ECommIDCarrello, Item.ECommTrackingCode, Item.IDPrioritaOrdini, Item.CodTipoRitiroOrdine.ToString("D"),
                                              Item.RichiestaFattura, Item.WSID, Item.Nota, Nothing, -1
                                      }
                                     }

               ' Runs with a 360-second timeout. If the call throws, the lines below do not run
               ' and Item keeps its old ID, Numero and TimeStamp.
               _MSSqlServer.ExecStoredProcedure(oSP, _DBConn, , 360)
               ' The generated key and the new row version are taken from the procedure object
               ' after execution.
               Item.ID = CLng(oSP.IDFieldValue)
               Item.TimeStamp = oSP.TimeStampFieldValue

               ' The log entry is written only after a successful insert and records the parameter
               ' names and values.
               Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "DocVendTestate AddItem", oSP.ParamNames, oSP.ParamValues, Nothing)

               ' Numero -1 means the caller left the number unassigned, so it is filled with what
               ' GetNumero returns for the newly created ID; a caller-supplied number is kept as
               ' sent.
               If Item.Numero = -1 Then Item.Numero = Me.GetNumero(Item.ID)

           End With

       End Sub

#End Region

#Region " UpdItem "

       Public Sub UpdItem(ByRef Item As DocVendTestata)

           With Me

               ' Uses the same parallel-array layout as AddItem, with @IDDocVendTestata first as
               ' an input and no @WSID entry. Only @TimeStampCol is named for read-back.
               Dim oSP As New SqlDBStoredProc("uspUpdDocVendTestata", "@TimeStampCol", Nothing) With {
                   .ParamNames = New String() {"@IDDocVendTestata", "@IDPV", "@IDClienteFatt", "@FatturaPA_CodStatoTrasm", "@FatturaPA_Causale", "@Cliente_Nominativo",
                                              "@Cliente_Cognome",
                                              "@Cliente_PartitaIVA", "@Cliente_CodiceFiscale", "@Cliente_Indirizzo", "@Cliente_Citta",
                                              "@Cliente_Provincia", "@Cliente_CAP", "@Cliente_IDNazione",
                                              "@Cliente_IndirizzoEMail", "@Cliente_Telefono", "@Cliente_NotaAllergie", "@Cliente_Nota",
                                              "@Cliente_FatturaPA_CodTipo", "@Cliente_FatturaPA_IDNazione", "@Cliente_FatturaPA_Codice", "@Cliente_FatturaPA_CodEsigibilitaIVA", "@Cliente_FatturaPA_IndirizzoPEC",
                                              "@ClienteDest_Nominativo", "@ClienteDest_Indirizzo",
                                              "@ClienteDest_Citta", "@ClienteDest_Provincia", "@ClienteDest_CAP", "@ClienteDest_IDNazione",
                                              "@ClienteDest_IndirizzoEMail", "@ClienteDest_Telefono",
                                              "@IDVettore", "@IDClienteFattDest", "@IDSchemaPagClienteFatt", "@IDPVRitiro", "@CodTipo",
                                              "@CodStato", "@CodAspettoBeni", "@CodTipoPorto", "@CodTipoTrasporto",
                                              "@DataTrasporto", "@CausaleTrasporto",
                                              "@Numero", "@Suffisso", "@Data", "@DataConsegna", "@SubTotCostoAggVal", "@SubTotCostoAggPerc",
                                              "@SubTotScontoVal", "@SubTotScontoPerc",
                                              "@ValCostiScontiSubTot", "@SpeseTrasportoVal", "@SpeseTrasportoPerc", "@SpeseTrasportoIVA",
                                              "@SpeseTrasportoCodIVA", "@Imponibile",
                                              "@Imposta", "@Acconto", "@Peso", "@NumColli", "@FLIsDocRif", "@FLEsportato", "@ECommEsportato",
                                              "@ECommIDOrdine", "@ECommIDCarrello", "@ECommTrackingCode", "@IDPrioritaOrdini", "@CodTipoRitiroOrdine",
                                              "@FLRichiestaFattura", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"
                                      },
                   .ParamValues = New Object() {
                                              Item.ID, Item.IDPV, Item.IDClienteFatt, Item.FatturaPA_CodStatoTrasm.ToString("D"), Item.FatturaPA_Causale, Item.Cliente_Nominativo,
                                              Item.Cliente_Cognome, Item.Cliente_PartitaIVA, Item.Cliente_CodiceFiscale, Item.Cliente_Indirizzo,
                                              Item.Cliente_Citta, Item.Cliente_Provincia, Item.Cliente_CAP, Item.Cliente_IDNazione,
                                              Item.Cliente_IndirizzoEMail, Item.Cliente_Telefono, Item.Cliente_NotaAllergie, Item.Cliente_Nota,
                                              Item.Cliente_FatturaPA_CodTipo.ToString("D"), Item.Cliente_FatturaPA_IDNazione, Item.Cliente_FatturaPA_Codice, Item.Cliente_FatturaPA_CodEsigibilitaIVA.ToString("D"), Item.Cliente_FatturaPA_IndirizzoPEC,
                                              Item.ClienteDest_Nominativo, Item.ClienteDest_Indirizzo,
                                              Item.ClienteDest_Citta, Item.ClienteDest_Provincia, Item.ClienteDest_CAP, Item.ClienteDest_IDNazione,
                                              Item.ClienteDest_IndirizzoEMail, Item.ClienteDest_Telefono,
                                              Item.IDVettore, Item.IDClienteFattDest, Item.IDSchemaPagClienteFatt,
                                              Item.IDPVRitiro, Item.CodTipo.ToString("D"),
                                              Item.CodStato.ToString("D"), Item.CodAspettoBeni.ToString("D"),
                                              Item.CodTipoPorto.ToString("D"), Item.CodTipoTrasporto.ToString("D"),
                                              Item.DataTrasporto, Item.CausaleTrasporto,
                                              Item.Numero, Item.Suffisso, Item.Data, Item.DataCons, Item.SubTotCostoAggVal, Item.SubTotCostoAggPerc,
                                              Item.SubTotScontoVal, Item.SubTotScontoPerc,
                                              Item.ValCostiScontiSubTot, Item.SpeseTrasportoVal, Item.SpeseTrasportoPerc, Item.SpeseTrasportoIVA,
                                              Item.SpeseTrasportoCodIVA, Item.Imponibile,
                                              Item.Imposta, Item.Acconto, Item.Peso, Item.NumColli, Item.IsDocRif, Item.Esportato, Item.ECommEsportato,
                                              Item.ECommIDOrdine, Item.ECommIDCarrello, Item.ECommTrackingCode, Item.IDPrioritaOrdini, Item.CodTipoRitiroOrdine.ToString("D"),
                                              Item.RichiestaFattura, Item.Nota, Item.TimeStamp, Nothing
                                      }
                                     }

               _MSSqlServer.ExecStoredProcedure(oSP, _DBConn, , 360)

               Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "DocVendTestate UpdItem", oSP.ParamNames, oSP.ParamValues, Nothing)
               Item.TimeStamp = oSP.TimeStampFieldValue

           End With

       End Sub

#End Region

#Region " DelItem "

       ''' <summary>
       ''' Deletes a header through uspDelDocVendTestata, passing its ID and the TimeStamp it was
       ''' read with. Nothing is read back, so Item is taken ByVal.
       ''' </summary>
       Public Sub DelItem(ByVal Item As DocVendTestata)

           Dim oSP As SqlDBStoredProc
           With Me
               oSP = New SqlDBStoredProc("uspDelDocVendTestata", Nothing, Nothing) With {
                   .ParamNames = New String() {"@IDDocVendTestata", "@TimeStampCol"},
                   .ParamValues = New Object() {Item.ID, Item.TimeStamp}
               }
               ' Uses the same 360-second timeout as insert and update; the log line runs only
               ' when the procedure call did not throw.
               _MSSqlServer.ExecStoredProcedure(oSP, _DBConn, , 360)
               Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.DB, "DocVendTestate DelItem", oSP.ParamNames, oSP.ParamValues, Nothing)
           End With

       End Sub

#End Region

#Region " ItemList "

       ''' <summary>
       ''' Returns a DataTable of headers from the base ItemList, with DescrStato localized for
       ''' CodLingua and a computed Totale column added when the needed columns are present. Filter
       ''' and Sort are passed to the base call as given.
       ''' </summary>
       Public Function ItemList(Optional ByVal Fields() As String = Nothing, Optional ByVal Filter As String = Nothing, Optional ByVal Sort As String = Nothing, Optional ByVal CodLingua As Enumerati.Lingua = Enumerati.Lingua.Italiano, Optional ByVal DataTableName As String = Nothing) As DataTable

           Dim sFields As String = String.Format("dbo.ufnGetLocDescrInfoComune({0:D}, 55, CodStato) As DescrStato", CodLingua)
           ' A missing or empty field list selects all view columns plus DescrStato. When the
           ' caller names fields, an entry equal to "DescrStato" is replaced in place by the SQL
           ' expression, which changes the caller's array; other entries pass through unchanged.
           If Fields Is Nothing OrElse Fields.Length = 0 Then
               Fields = New String() {"*", sFields}
           Else
               ' Array.IndexOf finds only the first exact, case-sensitive match, so a second
               ' DescrStato entry or one with different casing stays a plain column name.
               Dim iColPos As Integer = Array.IndexOf(Of String)(Fields, "DescrStato")
               If iColPos <> -1 Then Fields(iColPos) = sFields
           End If

           Dim oDT As DataTable = MyBase.ItemList(Fields, Filter, Sort, Nothing, DataTableName)
           ' Totale is an ADO.NET expression column computed per row as Imponibile + Imposta; for
           ' example, 100.00 and 22.00 give 122.00. It is added only when both source columns were
           ' selected, because an expression naming a missing column cannot be created.
           If oDT.Columns.Contains("Imponibile") AndAlso oDT.Columns.Contains("Imposta") Then
               oDT.Columns.Add(New DataColumn("Totale", GetType(Decimal), "Imponibile + Imposta"))
           End If
           Return oDT

       End Function

#End Region

#Region " Check Item "

       ''' <summary>
       ''' Validates a header before saving and returns the first problem found, or Nessuno. The
       ''' checks run in a fixed order, so fixing one error can reveal the next. NumDocRequired
       ''' turns on both the missing-number and the duplicate-number checks, and
       ''' HasDestinazioniMerce turns on the destination check. The two optional customer IDs, when
       ''' left at -1, turn off the matching PreConto customer checks.
       ''' </summary>
       Public Function CheckItem(ByRef Item As DocVendTestata, ByVal NumDocRequired As Boolean, ByVal HasDestinazioniMerce As Boolean, Optional ByVal IDClienteFattGenerico As Integer = -1, Optional ByVal IDClienteFattEComm As Integer = -1) As Enumerati.DocVendTestata_CheckItemResult

           With Item

               'Verifica CodTipo valorizzato
               If .CodTipo = Enumerati.DocVendTestata_Tipo.NonValido Then
                   Return Enumerati.DocVendTestata_CheckItemResult.CodTipoNonValido
               End If

               'Verifica data valorizzato
               If .Data = #1/1/1900# Then
                   ' Data equal to the sentinel date counts as unset; SetDefault puts today there,
                   ' so only a record explicitly given that date fails here.
                   Return Enumerati.DocVendTestata_CheckItemResult.DataNonImpostato
               End If

               'Verifica IDPV valorizzato
               If .IDPV = -1 Then
                   ' -1 is the unset marker that SetDefault gives every ID field.
                   Return Enumerati.DocVendTestata_CheckItemResult.PVNonImpostato
               End If

               'Verifica IDClienteFatt valorizzato
               If .IDClienteFatt = -1 Then
                   Return Enumerati.DocVendTestata_CheckItemResult.CliFattNonImpostato
               End If

               'Verifica cliente dest valorizzato
               If (.CodTipo = Enumerati.DocVendTestata_Tipo.PreConto) OrElse
                  (.CodTipo = Enumerati.DocVendTestata_Tipo.DDT) OrElse
                  (.CodTipo = Enumerati.DocVendTestata_Tipo.FatturaAccompagnatoria) OrElse
                  (.CodTipo = Enumerati.DocVendTestata_Tipo.NoteDiReso) Then
                   ' A destination is demanded only for PreConto, DDT, FatturaAccompagnatoria and
                   ' NoteDiReso, and only when the caller passes HasDestinazioniMerce as True.
                   If HasDestinazioniMerce AndAlso .IDClienteFattDest = -1 Then
                       Return Enumerati.DocVendTestata_CheckItemResult.CliDestNonImpostato
                   End If
               End If

               ' With NumDocRequired False an unset Numero passes here, and AddItem fills it in
               ' after the insert.
               If NumDocRequired AndAlso .Numero = -1 Then
                   Return Enumerati.DocVendTestata_CheckItemResult.NumDocNonImpostato
               End If
               ' This is the only check that queries the database, and it runs after all the
               ' in-memory tests above it.
               If NumDocRequired AndAlso Not CheckUniqueItem(.IDPV, .CodTipo, .Numero) Then
                   Return Enumerati.DocVendTestata_CheckItemResult.DocDuplicato
               End If

               'IDSchemaPagClienteFatt può essere = -1 se CodTipo = Preventivo o PreConto o NotaCredito, NotaDiReso
               If (.CodTipo <> Enumerati.DocVendTestata_Tipo.PreConto) AndAlso
                  (.CodTipo <> Enumerati.DocVendTestata_Tipo.Preventivo) AndAlso
                  (.CodTipo <> Enumerati.DocVendTestata_Tipo.NoteDiReso) AndAlso
                  (.CodTipo <> Enumerati.DocVendTestata_Tipo.NoteCredito) AndAlso
                  .IDSchemaPagClienteFatt = -1 Then
                   ' Reached for every other type with no payment scheme, for example a DDT or
                   ' either invoice type.
                   Return Enumerati.DocVendTestata_CheckItemResult.IDSchemaPagClienteFattNonImpostato
               End If

               'Verifica DataCons >= Data x Preordini
               If .CodTipo = Enumerati.DocVendTestata_Tipo.PreConto And .DataCons < .Data Then
                   ' Only PreConto is checked: a DataCons equal to Data passes, and one a day
                   ' earlier fails.
                   Return Enumerati.DocVendTestata_CheckItemResult.DataConsegnaNonValida
               End If

               'Verifica IDClienteFatt x Preconti
               If .CodTipo = Enumerati.DocVendTestata_Tipo.PreConto Then
                   ' A PreConto billed to the customer passed as IDClienteFattGenerico must carry
                   ' a Cliente_Nominativo; an empty or Nothing name fails. Passing -1 skips this
                   ' test.
                   If IDClienteFattGenerico <> -1 AndAlso
                      .IDClienteFatt = IDClienteFattGenerico AndAlso
                      String.IsNullOrEmpty(.Cliente_Nominativo) Then
                       Return Enumerati.DocVendTestata_CheckItemResult.PreContoClienteGeneric
                   End If
                   ' Applies the same rule to the customer passed as IDClienteFattEComm, and both
                   ' cases return the same PreContoClienteGeneric code.
                   If IDClienteFattEComm <> -1 AndAlso
                      .IDClienteFatt = IDClienteFattEComm AndAlso
                      String.IsNullOrEmpty(.Cliente_Nominativo) Then
                       Return Enumerati.DocVendTestata_CheckItemResult.PreContoClienteGeneric
                   End If
               End If

               'Verifica importi inseriti superiori alla capacità del DB
               If Convert.ToDouble(.Imponibile) > 9999999999999.99 Then
                   ' The comparison is done in Double. For example, an Imponibile of
                   ' 10000000000000.00 is above 9999999999999.99 and returns
                   ' ImponibileTotaleSuperiore, while 9999999999999.99 itself passes.
                   Return Enumerati.DocVendTestata_CheckItemResult.ImponibileTotaleSuperiore
               End If
               If Convert.ToDouble(.Imposta) > 9999999.99 Then
                   ' Imposta has a much smaller ceiling: 10000000.00 fails, while 9999999.99
                   ' passes.
                   Return Enumerati.DocVendTestata_CheckItemResult.ImpostaTotaleSuperiore
               End If

               ' Nessuno means every check above passed.
               Return Enumerati.DocVendTestata_CheckItemResult.Nessuno

           End With

       End Function

#End Region

#Region " CheckDocRif "

       ''' <summary>
       ''' Imposta la flag IsDocRif e, per i preconti in stato PreOrdine o Ordine, imposta il CodStato a OrdineEvaso
       ''' </summary>
       Public Function CheckDocRif(ByVal IDDocVendTestata As Long) As Boolean

           ' The FLIsDocRif = 0 condition makes the update happen once. The first call changes one
           ' row and returns True, while a repeat call or an unknown ID changes nothing and
           ' returns False. The CASE ELSE branch keeps CodStato for every row it does not move.
           Dim sSQL As String = "UPDATE DocVendTestata SET FLIsDocRif = 1, " &
                                String.Format("CodStato = (CASE WHEN CodTipo = {0:D} AND CodStato IN ({1:D},{2:D}) THEN {3:D} ELSE CodStato END) ", Enumerati.DocVendTestata_Tipo.PreConto, Enumerati.DocVendTestata_Stato.PreOrdine, Enumerati.DocVendTestata_Stato.Ordine, Enumerati.DocVendTestata_Stato.OrdineEvaso) &
                                      String.Format("WHERE IDDocVendTestata = {0} AND FLIsDocRif = 0", IDDocVendTestata)

           Return _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30) > 0
       End Function

       ''' <summary>
       ''' Sends the referenced document IDs to uspCheckDocVendRifConsistence as two comma-separated
       ''' lists. IDs at or above 999000000000000000 go to the DocTrasfMerciTestata list with that
       ''' offset removed. A Nothing or empty collection returns without any database call.
       ''' </summary>
       Public Sub CheckDocRifConsistence(ByVal IDsDocVendRif As Collections.ObjectModel.Collection(Of Long))

           If IDsDocVendRif Is Nothing OrElse IDsDocVendRif.Count = 0 Then
               Exit Sub
           End If

           Dim iIDsDocVendTestata As New Collections.ObjectModel.Collection(Of Long)
           Dim iIDsDocTrasfMerciTestata As New Collections.ObjectModel.Collection(Of Long)
           For iPos As Integer = 0 To IDsDocVendRif.Count - 1
               Dim iID As Long = IDsDocVendRif.Item(iPos)
               ' For example, the input {7, 999000000000000042} yields "7" for the sales list and
               ' "42" for the other. A side with no IDs is sent as an empty string.
               If iID < 999000000000000000 Then
                   iIDsDocVendTestata.Add(iID)
               Else
                   iIDsDocTrasfMerciTestata.Add(iID - 999000000000000000)
               End If
           Next

           Dim oSP As New SqlDBStoredProc("uspCheckDocVendRifConsistence", Nothing, Nothing) With {
               .ParamNames = New String() {"@IDsDocVendTestate", "@IDsDocTrasfMerciTestata"},
               .ParamValues = New Object() {String.Join(",", iIDsDocVendTestata), String.Join(",", iIDsDocTrasfMerciTestata)}
           }
           _MSSqlServer.ExecStoredProcedure(oSP, _DBConn, , 360)

       End Sub

#End Region

#Region " Update Stato Item "

       ''' <summary>
       ''' Sets FLEsportato to 1 without checking its current value; FatturaPA_ImpostaDaTrasmettere
       ''' is the method here that sets it back to 0.
       ''' </summary>
       Public Sub SetFlagEsportato(ByVal IDDocVendTestata As Long)
           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET FLEsportato = 1 WHERE IDDocVendTestata = {0}", IDDocVendTestata)
           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)
       End Sub

       ''' <summary>
       ''' Sets FLExpClienteFatt to 1 for one header. No field of the structure holds this column,
       ''' so GetItem does not load it.
       ''' </summary>
       Public Sub SetFlagExpClienteFatt(ByVal IDDocVendTestata As Long)
           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET FLExpClienteFatt = 1 WHERE IDDocVendTestata = {0}", IDDocVendTestata)
           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)
       End Sub

       ''' <summary>
       ''' Applies one CodStato to each ID in the array, with a separate UPDATE and log line per ID.
       ''' If one statement throws, the earlier IDs have already been updated. An empty array runs
       ''' no statement because GetUpperBound(0) is -1.
       ''' </summary>
       Public Sub SetItemStato(ByVal IDDocVendTestate() As Long, ByVal CodStato As Enumerati.DocVendTestata_Stato)
           For iPos As Integer = 0 To IDDocVendTestate.GetUpperBound(0)
               Dim iIDDocVendTestata As Long = IDDocVendTestate(iPos)
               Dim sSQL As String = String.Format("UPDATE DocVendTestata SET CodStato = {0:D} WHERE IDDocVendTestata = {1}", CodStato, iIDDocVendTestata)
               _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

               ' The log line follows the update for the same ID and shows the state as its
               ' number.
               Log.WriteLog(Log.LevelType.Info, Log.LoggerType.DB, String.Format("SetStato IDDocVendTestata:{0} CodStato:{1:D}", iIDDocVendTestata, CodStato), Nothing, Nothing)

           Next
       End Sub

#End Region

#Region " Documenti Elettronici "
       ''' <summary>
       ''' Sets FLEsportaInfoFatturaPA to 0 for one header, the opposite of the three SDI outcome
       ''' methods below, which set it to 1.
       ''' </summary>
       Public Sub SetEsportaInfoFatturaPAFlag(ByVal IDDocVendTestata As Long)
           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET FLEsportaInfoFatturaPA = 0 WHERE IDDocVendTestata = {0}", IDDocVendTestata)
           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)
       End Sub
       ''' <summary>
       ''' Sets ECommEsportato to 1; FatturaPA_ImpostaDaTrasmettere does not touch this flag.
       ''' </summary>
       Public Sub SetECommExportFlag(ByVal IDDocVendTestata As Long)
           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET ECommEsportato = 1 WHERE IDDocVendTestata = {0}", IDDocVendTestata)
           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)
       End Sub
#End Region

#Region " Proprietà Item "

       ''' <summary>
       ''' Reads IDDocVendTestataImport from the view and converts it directly with CLng, so it
       ''' relies on the row existing and the column being non-null.
       ''' </summary>
       Public Function GetIDDocImport(ByVal IDDocVendTestata As Long) As Long
           Dim sSQL As String = String.Format("SELECT IDDocVendTestataImport FROM viewDocVendTestata WHERE IDDocVendTestata = {0} ", IDDocVendTestata)
           Return CLng(_MSSqlServer.ExecuteScalar(sSQL, _DBConn))
       End Function

       ''' <summary>
       ''' Returns True when at least one DocVendRighe row carries the given IDScontrino.
       ''' </summary>
       Public Function ScontrinoGiaFatturato(ByVal IDScontrino As Long) As Boolean
           Dim sSQL As String = String.Format("SELECT COUNT(*) FROM DocVendRighe WHERE IDScontrino = {0}", IDScontrino)
           Return CInt(_MSSqlServer.ExecuteScalar(sSQL, _DBConn)) > 0
       End Function

#End Region

#Region " DataRow2Item "

       ''' <summary>
       ''' Builds a header structure from a DataRow, such as one from ItemList, reading only a
       ''' subset of the columns. Everything else, including TimeStamp, WSID, the descriptions and
       ''' all FatturaPA data, keeps its SetDefault value. The row must contain every column read
       ''' here, or the Item lookup throws.
       ''' </summary>
       Public Function DataRow2Item(ByVal ItemRow As DataRow) As DocVendTestata
           Dim oItem As DocVendTestata

           With oItem

               .SetDefault()
               .ID = CLng(ItemRow.Item("IDDocVendTestata"))
               ' Any negative ID becomes -1, the unsaved marker, so a row with a negative key,
               ' like the FatturaDiff rows the first GetItemID matches, is treated as unsaved.
               If .ID < 0 Then .ID = -1
               .IDPV = CInt(ItemRow.Item("IDPV"))
               .IDClienteFatt = CInt(ItemRow.Item("IDClienteFatt"))
               .Cliente_Nominativo = ItemRow.Item("Cliente_Nominativo").ToString.Trim
               .Cliente_PartitaIVA = ItemRow.Item("Cliente_PartitaIVA").ToString.Trim
               .Cliente_CodiceFiscale = ItemRow.Item("Cliente_CodiceFiscale").ToString.Trim
               .Cliente_Indirizzo = ItemRow.Item("Cliente_Indirizzo").ToString.Trim
               .Cliente_Citta = ItemRow.Item("Cliente_Citta").ToString.Trim
               .Cliente_Provincia = ItemRow.Item("Cliente_Provincia").ToString.Trim
               .Cliente_CAP = ItemRow.Item("Cliente_CAP").ToString.Trim
               .Cliente_IndirizzoEMail = ItemRow.Item("Cliente_IndirizzoEMail").ToString.Trim
               .Cliente_Telefono = ItemRow.Item("Cliente_Telefono").ToString.Trim
               .ClienteDest_Nominativo = ItemRow.Item("ClienteDest_Nominativo").ToString.Trim
               .ClienteDest_Indirizzo = ItemRow.Item("ClienteDest_Indirizzo").ToString.Trim
               .ClienteDest_Citta = ItemRow.Item("ClienteDest_Citta").ToString.Trim
               .ClienteDest_Provincia = ItemRow.Item("ClienteDest_Provincia").ToString.Trim
               .ClienteDest_CAP = ItemRow.Item("ClienteDest_CAP").ToString.Trim
               .ClienteDest_IndirizzoEMail = ItemRow.Item("ClienteDest_IndirizzoEMail").ToString.Trim
               .ClienteDest_Telefono = ItemRow.Item("ClienteDest_Telefono").ToString.Trim
               .IDVettore = CInt(ItemRow.Item("IDVettore"))
               .IDClienteFattDest = CInt(ItemRow.Item("IDClienteFattDest"))
               .IDSchemaPagClienteFatt = CInt(ItemRow.Item("IDSchemaPagClienteFatt"))
               .CodTipo = CType(CShort(ItemRow.Item("CodTipo")), Enumerati.DocVendTestata_Tipo)
               .CodAspettoBeni = CType(CShort(ItemRow.Item("CodAspettoBeni")), Enumerati.DocVendTestata_AspettoBeni)
               .CodTipoPorto = CType(CShort(ItemRow.Item("CodTipoPorto")), Enumerati.DocVendTestata_Porto)
               .CodTipoTrasporto = CType(CShort(ItemRow.Item("CodTipoTrasporto")), Enumerati.DocVendTestata_TipoTrasporto)
               .DataTrasporto = CDate(ItemRow.Item("DataTrasporto"))
               .CausaleTrasporto = ItemRow.Item("CausaleTrasporto").ToString.Trim
               .Numero = CLng(ItemRow.Item("Numero"))
               ' Negative numbers collapse to -1 in the same way, so AddItem would ask GetNumero
               ' for a number.
               If .Numero < 0 Then .Numero = -1
               .Suffisso = ItemRow.Item("Suffisso").ToString
               .Data = CDate(ItemRow.Item("Data"))
               .DataCons = CDate(ItemRow.Item("DataConsegna"))
               .CodStato = CType(CShort(ItemRow.Item("CodStato")), Enumerati.DocVendTestata_Stato)
               .SubTotCostoAggVal = CDec(ItemRow.Item("SubTotCostoAggVal"))
               .SubTotCostoAggPerc = CDec(ItemRow.Item("SubTotCostoAggPerc"))
               .SubTotScontoVal = CDec(ItemRow.Item("SubTotScontoVal"))
               .SubTotScontoPerc = CDec(ItemRow.Item("SubTotScontoPerc"))
               .SpeseTrasportoVal = CDec(ItemRow.Item("SpeseTrasportoVal"))
               .SpeseTrasportoPerc = CDec(ItemRow.Item("SpeseTrasportoPerc"))
               .SpeseTrasportoIVA = CDec(ItemRow.Item("SpeseTrasportoIVA"))
               .Imponibile = CDec(ItemRow.Item("Imponibile"))
               .Imposta = CDec(ItemRow.Item("Imposta"))
               .Acconto = CDec(ItemRow.Item("Acconto"))
               .Peso = CDec(ItemRow.Item("Peso"))
               .NumColli = CInt(ItemRow.Item("NumColli"))
               .IsDocRif = CBool(ItemRow.Item("FLIsDocRif"))
               .Esportato = CBool(ItemRow.Item("FLEsportato"))
               .Pagato = CShort(ItemRow.Item("CodPagato"))
               .ECommEsportato = CBool(ItemRow.Item("ECommEsportato"))
               .ECommIDOrdine = ItemRow.Item("ECommIDOrdine").ToString.Trim
               .ECommIDCarrello = ItemRow.Item("ECommIDCarrello").ToString.Trim
               .ECommTrackingCode = ItemRow.Item("ECommTrackingCode").ToString.Trim
               .Nota = ItemRow.Item("Nota").ToString.Trim

           End With

           Return oItem

       End Function

       ''' <summary>
       ''' Returns the table produced by uspGetDocVendCastellettoIVA, with the header ID as its only
       ''' parameter.
       ''' </summary>
       Public Function GetCastellettoIVA(ByVal IDDocVendTestata As Long) As DataTable

           Dim oSP As New SqlDBStoredProc("uspGetDocVendCastellettoIVA", Nothing, Nothing) With {
               .ParamNames = New String() {"@IDDocVendTestata"},
               .ParamValues = New Object() {IDDocVendTestata}
           }

           Return _MSSqlServer.GetDataTable(oSP, _DBConn, Nothing, Nothing, True, Nothing)

       End Function

       ''' <summary>
       ''' Returns the table produced by uspGetElencoDocVendRif for one header ID, next to the
       ''' pipe-separated IDsDocRif that GetItem reads from the view.
       ''' </summary>
       Public Function ItemListDocRif(ByVal IDDocVendTestata As Long) As DataTable

           Dim oSP As New SqlDBStoredProc("uspGetElencoDocVendRif", Nothing, Nothing) With {
               .ParamNames = New String() {"@IDDocVendTestata"},
               .ParamValues = New Object() {IDDocVendTestata}
           }

           Return _MSSqlServer.GetDataTable(oSP, _DBConn, Nothing, Nothing, True, Nothing)

       End Function

#End Region

#Region " Fattura Elettronica "

       ''' <summary>
       ''' Puts a header back into the DaTrasmettere state. Notes, ProgressivoInvio,
       ''' ProgressivoPortale and IdentificativoSDI are emptied, and FLEsportato returns to 0 so
       ''' that SetFlagEsportato can mark it again.
       ''' </summary>
       Public Sub FatturaPA_ImpostaDaTrasmettere(ByVal IDDocVendTestata As Long)

           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_CodStatoTrasm = {0:D}, ", Enumerati.FatturaPA_StatoTrasm.DaTrasmettere) &
                                "FatturaPA_NoteTrasm = '', FatturaPA_ProgressivoInvio = '', FatturaPA_ProgressivoPortale = '', FatturaPA_IdentificativoSDI = '', FLEsportato = 0 " &
                                String.Format("WHERE IDDocVendTestata = {0}", IDDocVendTestata)

           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

       End Sub

       ''' <summary>
       ''' Records a send attempt: the given state, the ProgressivoInvio escaped with SqlText, and
       ''' an emptied note. The other FatturaPA columns stay as they were.
       ''' </summary>
       Public Sub FatturaPA_SetInfoTrasmissione(ByVal IDDocVendTestata As Long,
                                                 ByVal CodStatoTrasm As Enumerati.FatturaPA_StatoTrasm,
                                                 ByVal ProgressivoInvio As String)

           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_CodStatoTrasm = {0:D}, FatturaPA_ProgressivoInvio = '{1}', FatturaPA_NoteTrasm = '' WHERE IDDocVendTestata = {2}", CodStatoTrasm, SqlText(ProgressivoInvio), IDDocVendTestata)

           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

       End Sub

       ''' <summary>
       ''' Moves the header to ErroreSDI with a note. A Nothing or empty description is replaced by
       ''' a fixed text, so the stored note is never blank.
       ''' </summary>
       Public Sub FatturaPA_SetErroreValidazione(ByVal IDDocVendTestata As Long, Optional ByVal DescrErrore As String = Nothing)

           If String.IsNullOrEmpty(DescrErrore) Then
               DescrErrore = "Errore Validazione File XML"
           End If

           ' Unlike the SDI outcome methods, this leaves FLEsportaInfoFatturaPA and
           ' FatturaPA_IdentificativoSDI untouched.
           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_CodStatoTrasm = {0:D}, FatturaPA_NoteTrasm = '{1}' WHERE IDDocVendTestata = {2}", Enumerati.FatturaPA_StatoTrasm.ErroreSDI, DescrErrore.Replace("'", "''"), IDDocVendTestata)

           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

       End Sub

       ''' <summary>
       ''' Finds the header whose FatturaPA_ProgressivoPortale equals the given text. It returns 0
       ''' both for an empty result and for a NULL value.
       ''' </summary>
       Public Function FatturaPA_GetItemID(ByVal ProgressivoPortale As String) As Long

           Dim sSQL As String = String.Format("SELECT IDDocVendTestata FROM viewDocVendTestata WHERE FatturaPA_ProgressivoPortale = '{0}'", SqlText(ProgressivoPortale))

           Dim oVal As Object = _MSSqlServer.ExecuteScalar(sSQL, _DBConn)
           If Not oVal Is Nothing AndAlso Not IsDBNull(oVal) Then
               Return CLng(oVal)
           Else
               Return 0
           End If

       End Function

       Public Sub FatturaPA_SetInfoPortale(ByVal IDDocVendTestata As Long, ByVal ProgressivoPortale As String)

           ' The placeholders appear out of order, {1} before {0}, but arguments still map by
           ' number: the ID fills {0} and the escaped text fills {1}.
           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_ProgressivoPortale = '{1}' WHERE IDDocVendTestata = {0}", IDDocVendTestata, SqlText(ProgressivoPortale))
           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

       End Sub

       ''' <summary>
       ''' Records an ErroreSDI outcome with the SDI identifier and notes and sets
       ''' FLEsportaInfoFatturaPA to 1. NoteTrasm is escaped with Replace called on it directly, so
       ''' it must not be Nothing; IdentificativoSDI goes through SqlText, which accepts Nothing.
       ''' </summary>
       Public Sub FatturaPA_SetErroreSDI(ByVal IDDocVendTestata As Long,
                                          ByVal IdentificativoSDI As String,
                                          ByVal NoteTrasm As String)

           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3}, FLEsportaInfoFatturaPA = 1 WHERE IDDocVendTestata = {0}",
                                             IDDocVendTestata, SqlText(IdentificativoSDI), NoteTrasm.Replace("'", "''"), Enumerati.FatturaPA_StatoTrasm.ErroreSDI.ToString("D"))
           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

       End Sub

       ''' <summary>
       ''' Performs the same update as FatturaPA_SetErroreSDI with WarningSDI as the state. The
       ''' state is passed already formatted with ToString("D"), so {3} receives a number.
       ''' </summary>
       Public Sub FatturaPA_SetWarningSDI(ByVal IDDocVendTestata As Long,
                                          ByVal IdentificativoSDI As String,
                                          ByVal NoteTrasm As String)

           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3}, FLEsportaInfoFatturaPA = 1 WHERE IDDocVendTestata = {0}",
                                             IDDocVendTestata, SqlText(IdentificativoSDI), NoteTrasm.Replace("'", "''"), Enumerati.FatturaPA_StatoTrasm.WarningSDI.ToString("D"))
           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

       End Sub

       ''' <summary>
       ''' Performs the same update with TrasmessoOK as the state. It also raises
       ''' FLEsportaInfoFatturaPA to 1 and overwrites any previous notes.
       ''' </summary>
       Public Sub FatturaPA_SetTrasmOK(ByVal IDDocVendTestata As Long,
                                        ByVal IdentificativoSDI As String,
                                        ByVal NoteTrasm As String)

           Dim sSQL As String = String.Format("UPDATE DocVendTestata SET FatturaPA_IdentificativoSDI = '{1}', FatturaPA_NoteTrasm = '{2}', FatturaPA_CodStatoTrasm = {3}, FLEsportaInfoFatturaPA = 1 WHERE IDDocVendTestata = {0}",
                                             IDDocVendTestata, SqlText(IdentificativoSDI), NoteTrasm.Replace("'", "''"), Enumerati.FatturaPA_StatoTrasm.TrasmessoOK.ToString("D"))
           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

       End Sub

       ''' <summary>
       ''' Overwrites the transmission state and the stored customer details in one UPDATE.
       ''' Cliente_PartitaIVA, Cliente_CodiceFiscale and FatturaPA_ProgressivoInvio are not part of
       ''' it.
       ''' </summary>
       Public Sub FatturaPA_UpdateInfo(ByVal IDDocVendTestata As Long, ByVal FatturaPA_CodStatoTrasm As Enumerati.FatturaPA_StatoTrasm, ByVal FatturaPA_ProgressivoPortale As String, ByVal FatturaPA_IdentificativoSDI As String, ByVal FatturaPA_NoteTrasm As String,
                                        ByVal Cliente_Nominativo As String, ByVal Cliente_Cognome As String,
                                        ByVal Cliente_Indirizzo As String, ByVal Cliente_Citta As String, ByVal Cliente_Provincia As String, ByVal Cliente_CAP As String, ByVal Cliente_IDNazione As Integer, ByVal Cliente_IndirizzoEMail As String, ByVal Cliente_Telefono As String,
                                        ByVal Cliente_FatturaPA_CodTipo As Enumerati.ClienteFatt_FatturaPA_Tipo, ByVal Cliente_FatturaPA_IDNazione As Integer, ByVal Cliente_FatturaPA_Codice As String, ByVal Cliente_FatturaPA_CodEsigibilitaIVA As Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA, ByVal Cliente_FatturaPA_IndirizzoPEC As String)

           Dim sSQL As String = "UPDATE DocVendTestata SET FatturaPA_CodStatoTrasm = {1}, FatturaPA_ProgressivoPortale = '{2}', FatturaPA_IdentificativoSDI = '{3}', FatturaPA_NoteTrasm = '{4}', Cliente_Nominativo = '{5}', Cliente_Cognome = '{6}', Cliente_Indirizzo = '{7}', Cliente_Citta = '{8}', Cliente_Provincia = '{9}', Cliente_CAP = '{10}', Cliente_IDNazione = {11}, Cliente_IndirizzoEMail = '{12}', Cliente_Telefono = '{13}', Cliente_FatturaPA_CodTipo = {14}, Cliente_FatturaPA_IDNazione = {15}, Cliente_FatturaPA_Codice = '{16}', Cliente_FatturaPA_CodEsigibilitaIVA = {17}, Cliente_FatturaPA_IndirizzoPEC = '{18}' WHERE IDDocVendTestata = {0}"
           ' Each text argument is escaped and then trimmed, so every string parameter must be
           ' non-Nothing; for example, " d'angolo " goes into the statement as d''angolo. Integers
           ' are inserted as they are, and enums as their numeric codes.
           sSQL = String.Format(sSQL, IDDocVendTestata, FatturaPA_CodStatoTrasm.ToString("D"), FatturaPA_ProgressivoPortale.Replace("'", "''").Trim, FatturaPA_IdentificativoSDI.Replace("'", "''").Trim, FatturaPA_NoteTrasm.Replace("'", "''").Trim,
                                Cliente_Nominativo.Replace("'", "''").Trim, Cliente_Cognome.Replace("'", "''").Trim, Cliente_Indirizzo.Replace("'", "''").Trim, Cliente_Citta.Replace("'", "''").Trim, Cliente_Provincia.Replace("'", "''").Trim, Cliente_CAP.Replace("'", "''").Trim, Cliente_IDNazione, Cliente_IndirizzoEMail.Replace("'", "''").Trim, Cliente_Telefono.Replace("'", "''").Trim, Cliente_FatturaPA_CodTipo.ToString("D"), Cliente_FatturaPA_IDNazione, Cliente_FatturaPA_Codice.Replace("'", "''").Trim, Cliente_FatturaPA_CodEsigibilitaIVA.ToString("D"), Cliente_FatturaPA_IndirizzoPEC.Replace("'", "''").Trim)

           _MSSqlServer.ExecuteNonQuery(sSQL, _DBConn, 30)

       End Sub

       ''' <summary>
       ''' Checks a header, and optionally its lines, against what FatturaPA export needs, and
       ''' returns the first failure in a fixed order or Nessuno. Passing Nothing for Righe skips
       ''' both line checks, while an empty table fails at once with Righe0.
       ''' </summary>
       Public Function CheckInfoTrasmFatturaPA(ByVal Item As DocVendTestata, Optional ByVal Righe As DataTable = Nothing) As Enumerati.DocVendTestata_CheckInfoFatturaPAResult

           With Item

               'Verifica righe
               If Righe IsNot Nothing AndAlso Righe.Rows.Count = 0 Then
                   Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.Righe0
               End If

               'Non è permessa l'esportazione dei documenti con data successiva a quella corrente
               If .Data > Now.Date Then
                   ' Only a Data after today fails; a document dated today passes.
                   Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.DataDocSuperioreUguale2Corrente
               End If

               'Cliente NON assegnato -> 1
               If .Cliente_FatturaPA_IDNazione = -1 Then
                   ' -1 is the unset marker that SetDefault gives Cliente_FatturaPA_IDNazione.
                   Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.IDNazioneNonValido
               End If

               'Codice Fatturazione elettronica
               If String.IsNullOrEmpty(.Cliente_FatturaPA_Codice) Then
                   ' An empty code fails before the type is examined, so ConSoloPECFatture and
                   ' PrivatoNoCFDigitale also need some code.
                   Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.CodDestinatarioNonImpostato
               End If
               ' The length rules depend on the type: CodicePA needs 7 characters after trimming
               ' and CodiceAOO needs 6. For example, a 7-character code passes as CodicePA but
               ' fails as CodiceAOO. The last two cases accept any non-empty code.
               Select Case .Cliente_FatturaPA_CodTipo
                   Case Enumerati.ClienteFatt_FatturaPA_Tipo.NonImpostato
                       Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.CodTipoNonValido
                   Case Enumerati.ClienteFatt_FatturaPA_Tipo.CodicePA
                       If .Cliente_FatturaPA_Codice.Trim.Length <> 7 Then
                           Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.CodDestinatarioNonValido
                       End If
                   Case Enumerati.ClienteFatt_FatturaPA_Tipo.CodiceAOO
                       If .Cliente_FatturaPA_Codice.Trim.Length <> 6 Then
                           Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.CodDestinatarioNonValido
                       End If
                   Case Enumerati.ClienteFatt_FatturaPA_Tipo.ConSoloPECFatture
                   Case Enumerati.ClienteFatt_FatturaPA_Tipo.PrivatoNoCFDigitale
               End Select

               'Clienti 20 - Stato Italia (IT)
               If .Cliente_FatturaPA_SiglaNazione.Equals("IT") Then
                   ' Cliente_FatturaPA_SiglaNazione must equal "IT" exactly, including case, for
                   ' these rules to apply. Every type except ConSoloPECFatture and
                   ' PrivatoNoCFDigitale then needs a Cliente_PartitaIVA that
                   ' Stringhe.IsVatNumberOK accepts.
                   If (.Cliente_FatturaPA_CodTipo <> Enumerati.ClienteFatt_FatturaPA_Tipo.ConSoloPECFatture) AndAlso (.Cliente_FatturaPA_CodTipo <> Enumerati.ClienteFatt_FatturaPA_Tipo.PrivatoNoCFDigitale) AndAlso (Stringhe.IsVatNumberOK(.Cliente_PartitaIVA) = False) Then
                       Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.PIVANonValido
                   End If
                   ' ConSoloPECFatture is the reverse case: any non-empty Cliente_PartitaIVA fails
                   ' with PIVADefinito.
                   If (.Cliente_FatturaPA_CodTipo = Enumerati.ClienteFatt_FatturaPA_Tipo.ConSoloPECFatture) AndAlso (String.IsNullOrEmpty(.Cliente_PartitaIVA) = False) Then
                       Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.PIVADefinito
                   End If
                   ' The Cliente_CodiceFiscale check applies to every IT customer, whatever the
                   ' type.
                   If Stringhe.IsFiscalCodeOK(.Cliente_CodiceFiscale) = False Then
                       Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.CFNonValido
                   End If
               End If

               'Clienti 21 - Tutte le Nazioni - Indirizzo obbligatorio se IDNazione <> -1
               If String.IsNullOrEmpty(.Cliente_Indirizzo.Trim) OrElse
                                       String.IsNullOrEmpty(.Cliente_CAP.Trim) OrElse
                                       String.IsNullOrEmpty(.Cliente_Citta.Trim) OrElse
                                       .Cliente_IDNazione = -1 Then
                   ' For every country, Cliente_Indirizzo, Cliente_CAP and Cliente_Citta must be
                   ' non-blank after trimming, and Cliente_IDNazione must be set.
                   Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.IndirizzoIncompleto
               End If

               'Clienti 22 - Stato Italia (IT) - Se IDNazione -> indicare la Provincia
               If .Cliente_FatturaPA_SiglaNazione.Equals("IT") Then
                   ' Only IT customers also need a non-blank Cliente_Provincia.
                   If String.IsNullOrEmpty(.Cliente_Provincia.Trim) Then
                       Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.IndirizzoIncompleto
                   End If
               End If

               'Verifica iva 0% - Natura
               If Righe IsNot Nothing Then
                   ' Lines with AliquotaIVA equal to 0 are taken in NumRiga order, so the first
                   ' offending line decides the result. Righe therefore needs AliquotaIVA, NumRiga
                   ' and FatturaPA_CodNatura columns.
                   Dim RowsCastIVA0() As DataRow = Righe.Select("AliquotaIVA = 0", "NumRiga")
                   If RowsCastIVA0.Length > 0 Then
                       For Each RowCastIVA0 As DataRow In RowsCastIVA0
                           ' The code is read as Short and cast to the enum; any value not listed
                           ' in the Case below passes.
                           Dim CodNatura As Enumerati.AliquoteIVA_FatturaPA_Natura = CType(CShort(RowCastIVA0.Item("FatturaPA_CodNatura")), Enumerati.AliquoteIVA_FatturaPA_Natura)
                           Select Case CodNatura
                               Case Enumerati.AliquoteIVA_FatturaPA_Natura.NonImpostato, Enumerati.AliquoteIVA_FatturaPA_Natura.NonSoggette, Enumerati.AliquoteIVA_FatturaPA_Natura.NonImponibili, Enumerati.AliquoteIVA_FatturaPA_Natura.InversioneContabile
                                   'nel caso in cui la IVA 0% non ha valorizzata un codice Natura valido mando segnalazione di errore
                                   Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.IVA0SenzaNaturaValida
                           End Select
                       Next
                   End If
               End If

           End With

           ' Reached only when every header and line check has passed.
           Return Enumerati.DocVendTestata_CheckInfoFatturaPAResult.Nessuno

       End Function


#End Region

#Region " Construction "

       Public Sub New(ByVal DBParams As MSSqlServer.DBParams)

           ' Passes the base class the connection parameters, the table DocVendTestata, the view
           ' viewDocVendTestata, the key IDDocVendTestata, the column names Numero and WSID, and a
           ' one-element key array.
           MyBase.New(DBParams,
                      "DocVendTestata",
                      "viewDocVendTestata",
                      "IDDocVendTestata",
                      "Numero",
                      "WSID",
                      New String() {"IDDocVendTestata"}
                      )

       End Sub

#End Region

#Region " Struttura Item "

       ''' <summary>
       ''' A value type holding one header as flat public fields. Copies are independent except for
       ''' IDsDocRif, whose list is shared between copies. Fields from DescrStato onward, plus
       ''' ClienteDest_Descrizione, FatturaPA_NoteTrasm, FatturaPA_ProgressivoInvio,
       ''' FatturaPA_ProgressivoPortale and FatturaPA_IdentificativoSDI, are filled by GetItem but
       ''' never sent by AddItem or UpdItem.
       ''' </summary>
       Public Structure DocVendTestata
           ''' <summary>
           ''' -1 until AddItem stores the generated key; DataRow2Item also maps any negative ID to
           ''' -1.
           ''' </summary>
           Public ID As Long
           Public IDPV As Integer
           Public IDClienteFatt As Integer
           Public FatturaPA_CodStatoTrasm As Enumerati.FatturaPA_StatoTrasm
           Public FatturaPA_NoteTrasm As String
           Public FatturaPA_ProgressivoInvio As String
           Public FatturaPA_ProgressivoPortale As String
           Public FatturaPA_IdentificativoSDI As String
           Public FatturaPA_Causale As String
           Public Cliente_Nominativo As String
           Public Cliente_Cognome As String
           Public Cliente_PartitaIVA As String
           Public Cliente_CodiceFiscale As String
           Public Cliente_Indirizzo As String
           Public Cliente_Citta As String
           Public Cliente_Provincia As String
           Public Cliente_CAP As String
           Public Cliente_IDNazione As Integer
           Public Cliente_IndirizzoEMail As String
           Public Cliente_NotaAllergie As String
           Public Cliente_Nota As String
           Public Cliente_Telefono As String
           Public Cliente_FatturaPA_CodTipo As Enumerati.ClienteFatt_FatturaPA_Tipo
           Public Cliente_FatturaPA_IDNazione As Integer
           Public Cliente_FatturaPA_Codice As String
           Public Cliente_FatturaPA_CodEsigibilitaIVA As Enumerati.ClienteFatt_FatturaPA_EsigibilitaIVA
           Public Cliente_FatturaPA_IndirizzoPEC As String
           Public ClienteDest_Descrizione As String
           Public ClienteDest_Nominativo As String
           Public ClienteDest_Indirizzo As String
           Public ClienteDest_Citta As String
           Public ClienteDest_Provincia As String
           Public ClienteDest_CAP As String
           Public ClienteDest_IDNazione As Integer
           Public ClienteDest_IndirizzoEMail As String
           Public ClienteDest_Telefono As String
           Public IDVettore As Integer
           Public IDClienteFattDest As Integer
           Public IDSchemaPagClienteFatt As Integer
           Public IDPVRitiro As Integer
           Public CodTipo As Enumerati.DocVendTestata_Tipo
           Public CodAspettoBeni As Enumerati.DocVendTestata_AspettoBeni
           Public CodTipoPorto As Enumerati.DocVendTestata_Porto
           Public CodTipoTrasporto As Enumerati.DocVendTestata_TipoTrasporto
           Public DataTrasporto As Date
           Public CausaleTrasporto As String
           ''' <summary>
           ''' -1 means not yet numbered, in which case AddItem fills it from GetNumero after the
           ''' insert.
           ''' </summary>
           Public Numero As Long
           Public Suffisso As String
           Public Data As Date
           Public DataCons As Date
           Public CodStato As Enumerati.DocVendTestata_Stato
           Public SubTotCostoAggVal As Decimal
           Public SubTotCostoAggPerc As Decimal
           Public SubTotScontoVal As Decimal
           Public SubTotScontoPerc As Decimal
           Public ValCostiScontiSubTot As Decimal
           Public SpeseTrasportoVal As Decimal
           Public SpeseTrasportoPerc As Decimal
           Public SpeseTrasportoIVA As Decimal
           Public SpeseTrasportoCodIVA As String
           Public Imponibile As Decimal
           Public Imposta As Decimal
           Public Acconto As Decimal
           Public Peso As Decimal
           Public NumColli As Integer
           Public IsDocRif As Boolean
           Public Esportato As Boolean
           Public ECommEsportato As Boolean
           Public ECommIDOrdine As String
           Public ECommIDCarrello As String
           Public ECommTrackingCode As String
           Public IDPrioritaOrdini As Integer
           Public CodTipoRitiroOrdine As Enumerati.DocVendTestata_TipoRitiroOrdine
           Public RichiestaFattura As Boolean
           Public WSID As String
           Public Nota As String
           ''' <summary>
           ''' Row version from the database, held as Object and passed back unchanged; it is
           ''' Nothing on a new or template record.
           ''' </summary>
           Public TimeStamp As Object
           Public DescrStato As String
           Public Pagato As Short
           Public CodPV As String
           Public CodClienteFatt As String
           Public DescrClienteFatt As String
           Public CodVettore As String
           Public CodClienteFattModPag As String
           Public IDDocVendTestataImport As Long
           ''' <summary>
           ''' Referenced header IDs that GetItem parses from a pipe-separated column. SetDefault
           ''' creates the list, so it is Nothing on a structure that was never initialized.
           ''' </summary>
           Public IDsDocRif As Collections.ObjectModel.Collection(Of Long)
           Public DescrTipo As String
           Public Cliente_SiglaNazione As String
           Public FatturaPA_DescrStatoTrasm As String
           Public Cliente_FatturaPA_SiglaNazione As String
           Public CodPVRitiro As String
           Public DescrPVRitiro As String
           Public IsDocEComm As Boolean
           Public PrezziNettoIVA As Boolean

           ''' <summary>
           ''' Resets every field to its unset value. Code creating a structure calls it before use,
           ''' since a bare Dim leaves the strings and IDsDocRif as Nothing and the Trim or Add
           ''' calls on them would throw.
           ''' </summary>
           Public Sub SetDefault()
               ID = -1
               IDPV = -1
               IDClienteFatt = -1
               FatturaPA_CodStatoTrasm = Enumerati.FatturaPA_StatoTrasm.DaInviare
               FatturaPA_NoteTrasm = String.Empty
               FatturaPA_ProgressivoInvio = String.Empty
               FatturaPA_ProgressivoPortale = String.Empty
               FatturaPA_IdentificativoSDI = String.Empty
               FatturaPA_Causale = String.Empty
               Cliente_Nominativo = String.Empty
               Cliente_Cognome = String.Empty
               Cliente_PartitaIVA = String.Empty
               Cliente_CodiceFiscale = String.Empty
               Cliente_Indirizzo = String.Empty
               Cliente_Citta = String.Empty
               Cliente_Provincia = String.Empty
               Cliente_CAP = String.Empty
               Cliente_IDNazione = -1
               Cliente_IndirizzoEMail = String.Empty
               Cliente_Telefono = String.Empty
               ClienteDest_Descrizione = String.Empty
               ClienteDest_Nominativo = String.Empty
               ClienteDest_Indirizzo = String.Empty
               ClienteDest_Citta = String.Empty
               ClienteDest_Provincia = String.Empty
               ClienteDest_CAP = String.Empty
               ClienteDest_IDNazione = -1
               ClienteDest_IndirizzoEMail = String.Empty
               ClienteDest_Telefono = String.Empty
               Cliente_NotaAllergie = String.Empty
               Cliente_Nota = String.Empty
               ' The default FatturaPA type is CodicePA, so CheckInfoTrasmFatturaPA applies the
               ' 7-character rule to an untouched record.
               Cliente_FatturaPA_CodTipo = Enumerati.ClienteFatt_FatturaPA_Tipo.CodicePA
               Cliente_FatturaPA_IDNazione = -1
               Cliente_FatturaPA_Codice = String.Empty
               ' Nothing on an enum field is its zero member; the same holds for CodStato below.
               Cliente_FatturaPA_CodEsigibilitaIVA = Nothing
               Cliente_FatturaPA_IndirizzoPEC = String.Empty
               IDVettore = -1
               IDClienteFattDest = -1
               IDSchemaPagClienteFatt = -1
               IDPVRitiro = -1
               CodTipo = Enumerati.DocVendTestata_Tipo.NonValido
               CodAspettoBeni = Enumerati.DocVendTestata_AspettoBeni.Scatola
               CodTipoPorto = Enumerati.DocVendTestata_Porto.Franco
               CodTipoTrasporto = Enumerati.DocVendTestata_TipoTrasporto.Mittente
               ' CheckItem treats this sentinel date as an unset Data; here it marks that there is
               ' no transport date.
               DataTrasporto = #1/1/1900#
               CausaleTrasporto = String.Empty
               Numero = -1
               Suffisso = String.Empty
               ' Data and DataCons default to today's date without a time part, which satisfies
               ' CheckItem's DataCons rule for PreConto.
               Data = Now.Date
               DataCons = Now.Date
               CodStato = Nothing
               SubTotCostoAggVal = 0
               SubTotCostoAggPerc = 0
               SubTotScontoVal = 0
               SubTotScontoPerc = 0
               ValCostiScontiSubTot = 0
               SpeseTrasportoVal = 0
               SpeseTrasportoPerc = 0
               SpeseTrasportoIVA = 0
               SpeseTrasportoCodIVA = String.Empty
               Imponibile = 0
               Imposta = 0
               Acconto = 0
               Peso = 0
               ' NumColli starts at 1 rather than 0.
               NumColli = 1
               IsDocRif = False
               IDPrioritaOrdini = -1
               CodTipoRitiroOrdine = Enumerati.DocVendTestata_TipoRitiroOrdine.Consegna
               RichiestaFattura = False
               WSID = String.Empty
               Nota = String.Empty
               ECommEsportato = False
               ECommIDOrdine = String.Empty
               ECommIDCarrello = String.Empty
               ECommTrackingCode = String.Empty
               TimeStamp = Nothing
               DescrStato = String.Empty
               CodPV = String.Empty
               CodClienteFatt = String.Empty
               DescrClienteFatt = String.Empty
               CodVettore = String.Empty
               CodClienteFattModPag = String.Empty
               IDDocVendTestataImport = -1
               ' A new list on each call, so structures reset through SetDefault never share a
               ' referenced-ID list.
               IDsDocRif = New Collections.ObjectModel.Collection(Of Long)
               DescrTipo = String.Empty
               Cliente_SiglaNazione = String.Empty
               FatturaPA_DescrStatoTrasm = String.Empty
               Cliente_FatturaPA_SiglaNazione = String.Empty
               CodPVRitiro = String.Empty
               DescrPVRitiro = String.Empty
               IsDocEComm = False
               PrezziNettoIVA = False
           End Sub
       End Structure

#End Region

   End Class
