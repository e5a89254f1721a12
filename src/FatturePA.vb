' Reads and writes invoice headers, the parents whose IDFatturaPA the line and payment classes
' refer to. FatturaPA holds every header column, from the totals to the Trasmittente, Cedente and
' Committente blocks. GetItem loads one header from viewFatturaPA_Testata. AddItem and UpdItem
' send it to insert and update procedures and keep the returned ID and timestamp in the caller's
' structure, while GetItemID finds a header by type, number and date. UpdInfoGestionale changes
' only IDPV, IDFornitore, IDSchemaPagForn, CodStato and Nota with a direct UPDATE, outside the
' full update.
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Shared

Public Class FatturePA
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' Fields map one to one onto view columns of the same name, except Pagato, which GetItem reads
    ''' from CodPagato.
    ''' </summary>
    Structure FatturaPA
        Dim ID As Long
        Dim CodStato As Sydadex.Base.Enumerati.FatturePA_Stato
        Dim CodTipo As Sydadex.Base.Enumerati.FatturePA_Tipo
        Dim Data As Date
        Dim Numero As String
        Dim Divisa As String
        Dim MaggiorazioneVal As Decimal
        Dim MaggiorazionePerc As Decimal
        Dim ScontoVal As Decimal
        Dim ScontoPerc As String
        Dim ImponibileTotale As Decimal
        Dim ImpostaTotale As Decimal
        Dim ImportoTotale As Decimal
        Dim Arrotondamento As Decimal
        Dim Causale As String
        Dim FLArt73 As Boolean
        Dim Trasmittente_IDPaese As Int32
        Dim Trasmittente_IDCodice As String
        Dim Trasmittente_Telefono As String
        Dim Trasmittente_EMail As String
        Dim ProgressivoInvio As String
        Dim Destinatario_Codice As String
        Dim Destinatario_IndirizzoPEC As String
        Dim IDFornitore As Int32
        Dim IDSchemaPagForn As Int32
        Dim Cedente_IDPaese As Int32
        Dim Cedente_IDCodice As String
        Dim Cedente_CodiceFiscale As String
        Dim Cedente_Denominazione As String
        Dim Cedente_Nome As String
        Dim Cedente_Cognome As String
        Dim Cedente_Titolo As String
        Dim Cedente_SedeIndirizzo As String
        Dim Cedente_SedeCAP As String
        Dim Cedente_SedeComune As String
        Dim Cedente_SedeProvincia As String
        Dim Cedente_SedeIDNazione As Int32
        Dim IDPV As Int32
        Dim Committente_IDPaese As Int32
        Dim Committente_IDCodice As String
        Dim Committente_CodiceFiscale As String
        Dim Committente_Denominazione As String
        Dim Committente_Nome As String
        Dim Committente_Cognome As String
        Dim Committente_Titolo As String
        Dim Committente_SedeIndirizzo As String
        Dim Committente_SedeCAP As String
        Dim Committente_SedeComune As String
        Dim Committente_SedeProvincia As String
        Dim Committente_SedeIDNazione As Int32
        ''' <summary>
        ''' Nota is not among the AddItem or UpdItem parameters; only UpdInfoGestionale writes it.
        ''' </summary>
        Dim Nota As String
        Dim TimeStamp As Object
        ''' <summary>
        ''' Declared Int16 but given an enum value in SetDefault and the raw CodPagato column in
        ''' GetItem. Neither AddItem nor UpdItem sends it, so this class only ever reads it.
        ''' </summary>
        Dim Pagato As Int16
        ''' <summary>
        ''' GetItem calls this first, so when no row matches, the returned structure keeps these
        ''' values, including ID = Nothing_ID, which is how a caller can tell the invoice was not
        ''' found.
        ''' </summary>
        Sub SetDefault()
            ID = Nothing_ID
            CodStato = 999 'Status sconosciuto
            CodTipo = Sydadex.Base.Enumerati.FatturePA_Tipo.FatturaPA 'Fattura PA
            Data = Nothing_SqlMinDateTime
            Numero = Nothing_String
            Divisa = "EUR" 'Euro
            MaggiorazioneVal = Nothing_Decimal
            MaggiorazionePerc = Nothing_Decimal
            ScontoVal = Nothing_Decimal
            ScontoPerc = Nothing_String
            ImponibileTotale = Nothing_Decimal
            ImpostaTotale = Nothing_Decimal
            ImportoTotale = Nothing_Decimal
            Arrotondamento = Nothing_Decimal
            Causale = Nothing_String
            FLArt73 = False
            Trasmittente_IDPaese = Nothing_ID
            Trasmittente_IDCodice = Nothing_String
            Trasmittente_Telefono = Nothing_String
            Trasmittente_EMail = Nothing_String
            ProgressivoInvio = Nothing_String
            Destinatario_Codice = Nothing_String
            Destinatario_IndirizzoPEC = Nothing_String
            IDFornitore = Nothing_ID
            IDSchemaPagForn = Nothing_ID
            Cedente_IDPaese = Nothing_ID
            Cedente_IDCodice = Nothing_String
            Cedente_CodiceFiscale = Nothing_String
            Cedente_Denominazione = Nothing_String
            Cedente_Nome = Nothing_String
            Cedente_Cognome = Nothing_String
            Cedente_Titolo = Nothing_String
            Cedente_SedeIndirizzo = Nothing_String
            Cedente_SedeCAP = Nothing_String
            Cedente_SedeComune = Nothing_String
            Cedente_SedeProvincia = Nothing_String
            Cedente_SedeIDNazione = Nothing_ID
            IDPV = Nothing_ID
            Committente_IDPaese = Nothing_ID
            Committente_IDCodice = Nothing_String
            Committente_CodiceFiscale = Nothing_String
            Committente_Denominazione = Nothing_String
            Committente_Nome = Nothing_String
            Committente_Cognome = Nothing_String
            Committente_Titolo = Nothing_String
            Committente_SedeIndirizzo = Nothing_String
            Committente_SedeCAP = Nothing_String
            Committente_SedeComune = Nothing_String
            Committente_SedeProvincia = Nothing_String
            Committente_SedeIDNazione = Nothing_ID
            Nota = Nothing_String
            TimeStamp = Nothing_TimeStamp
            Pagato = Sydadex.Base.Enumerati.FatturaPA_Pagamento.NonPagata
        End Sub
    End Structure

    ''' <summary>
    ''' Returns the header's ID, or Nothing_ID when the query yields no value or a DBNull.
    ''' </summary>
    Overloads Function GetItemID(ByVal CodTipo As Sydadex.Base.Enumerati.FatturePA_Tipo, ByVal Numero As String, ByVal Data As Date) As Long
        ' {0:D} writes the enum as its number, and each single quote in Numero is doubled, so A'1
        ' becomes 'A''1'. The date is written as eight digits with no separators, a form SQL
        ' Server reads the same under any language setting, and the time part of Data is left out
        ' of the literal.
        Dim SQL As String = String.Format("SELECT IDFatturaPA FROM FatturaPA_Testata WHERE CodTipo = {0:D} AND Numero = '{1}' AND Data = '{2:yyyyMMdd}'", CodTipo, Replace(Numero, "'", "''"), Data)
        Dim Result As Object = _MSSqlServer.ExecuteScalar(SQL, _DBConn)
        ' Nothing and DBNull are both treated as not found, so neither reaches CLng.
        If Result IsNot Nothing AndAlso Not IsDBNull(Result) Then Return CLng(Result)
        Return Nothing_ID
    End Function

    Function GetItem(ByVal IDFatturaPA As Long) As FatturaPA
        Dim SQL As String = String.Format("SELECT * FROM viewFatturaPA_Testata WHERE IDFatturaPA = {0}", IDFatturaPA)
        ' The flags ask the reader for at most one row and one result set.
        Dim DR As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleRow Or CommandBehavior.SingleResult, 360)
        Dim Item As New FatturaPA
        Item.SetDefault()
        ' When no row is read, the SetDefault values stay in place.
        If DR.Read Then
            ' Non-string columns are assigned through implicit conversion, so each must hold a
            ' value in the view, since a DBNull cannot convert to a number, date or Boolean. Text
            ' columns go through ToString, which turns DBNull into an empty string.
            Item.ID = DR.Item("IDFatturaPA")
            Item.CodStato = DR.Item("CodStato")
            Item.CodTipo = DR.Item("CodTipo")
            Item.Data = DR.Item("Data")
            Item.Numero = DR.Item("Numero").ToString
            Item.Divisa = DR.Item("Divisa").ToString
            Item.MaggiorazioneVal = DR.Item("MaggiorazioneVal")
            Item.MaggiorazionePerc = DR.Item("MaggiorazionePerc")
            Item.ScontoVal = DR.Item("ScontoVal")
            Item.ScontoPerc = DR.Item("ScontoPerc").ToString
            Item.ImponibileTotale = DR.Item("ImponibileTotale")
            Item.ImpostaTotale = DR.Item("ImpostaTotale")
            Item.ImportoTotale = DR.Item("ImportoTotale")
            Item.Arrotondamento = DR.Item("Arrotondamento")
            Item.Causale = DR.Item("Causale").ToString
            Item.FLArt73 = DR.Item("FLArt73")
            Item.Trasmittente_IDPaese = DR.Item("Trasmittente_IDPaese")
            Item.Trasmittente_IDCodice = DR.Item("Trasmittente_IDCodice").ToString
            Item.Trasmittente_Telefono = DR.Item("Trasmittente_Telefono").ToString
            Item.Trasmittente_EMail = DR.Item("Trasmittente_EMail").ToString
            Item.ProgressivoInvio = DR.Item("ProgressivoInvio").ToString
            Item.Destinatario_Codice = DR.Item("Destinatario_Codice").ToString
            Item.Destinatario_IndirizzoPEC = DR.Item("Destinatario_IndirizzoPEC").ToString
            Item.IDFornitore = DR.Item("IDFornitore")
            Item.IDSchemaPagForn = DR.Item("IDSchemaPagForn")
            Item.Cedente_IDPaese = DR.Item("Cedente_IDPaese")
            Item.Cedente_IDCodice = DR.Item("Cedente_IDCodice").ToString
            Item.Cedente_CodiceFiscale = DR.Item("Cedente_CodiceFiscale").ToString
            Item.Cedente_Denominazione = DR.Item("Cedente_Denominazione").ToString
            Item.Cedente_Nome = DR.Item("Cedente_Nome").ToString
            Item.Cedente_Cognome = DR.Item("Cedente_Cognome").ToString
            Item.Cedente_Titolo = DR.Item("Cedente_Titolo").ToString
            Item.Cedente_SedeIndirizzo = DR.Item("Cedente_SedeIndirizzo").ToString
            Item.Cedente_SedeCAP = DR.Item("Cedente_SedeCAP").ToString
            Item.Cedente_SedeComune = DR.Item("Cedente_SedeComune").ToString
            Item.Cedente_SedeProvincia = DR.Item("Cedente_SedeProvincia").ToString
            Item.Cedente_SedeIDNazione = DR.Item("Cedente_SedeIDNazione")
            Item.IDPV = DR.Item("IDPV")
            Item.Committente_IDPaese = DR.Item("Committente_IDPaese")
            Item.Committente_IDCodice = DR.Item("Committente_IDCodice").ToString
            Item.Committente_CodiceFiscale = DR.Item("Committente_CodiceFiscale").ToString
            Item.Committente_Denominazione = DR.Item("Committente_Denominazione").ToString
            Item.Committente_Nome = DR.Item("Committente_Nome").ToString
            Item.Committente_Cognome = DR.Item("Committente_Cognome").ToString
            Item.Committente_Titolo = DR.Item("Committente_Titolo").ToString
            Item.Committente_SedeIndirizzo = DR.Item("Committente_SedeIndirizzo").ToString
            Item.Committente_SedeCAP = DR.Item("Committente_SedeCAP").ToString
            Item.Committente_SedeComune = DR.Item("Committente_SedeComune").ToString
            Item.Committente_SedeProvincia = DR.Item("Committente_SedeProvincia").ToString
            Item.Committente_SedeIDNazione = DR.Item("Committente_SedeIDNazione")
            Item.Nota = DR.Item("Nota").ToString
            ' Kept as an Object so UpdItem can send it back unchanged as @OriginalTimeStampCol.
            Item.TimeStamp = DR.Item("TimeStampCol")
            ' The source column is CodPagato, the one name that differs from its field.
            Item.Pagato = DR.Item("CodPagato")
        End If
        ' Closing here releases the reader on the shared _DBConn before the structure is returned.
        DR.Close()
        Return Item
    End Function

    Public Sub AddItem(ByRef Item As FatturaPA)
        Dim StoredProc As New SqlDBStoredProc("uspInsFatturaPATestata", "@TimeStampCol", "@IDFatturaPA")
        ' The name and value arrays are paired by position and must grow together. The last two
        ' names are the outputs declared in the constructor call above.
        StoredProc.ParamNames = {"@CodStato", "@CodTipo", "@Data", "@Numero", "@Divisa", "@MaggiorazioneVal", "@MaggiorazionePerc", "@ScontoVal", "@ScontoPerc", "@ImponibileTotale", "@ImpostaTotale", "@ImportoTotale", "@Arrotondamento", "@Causale", "@FLArt73", "@Trasmittente_IDPaese", "@Trasmittente_IDCodice", "@Trasmittente_Telefono", "@Trasmittente_EMail", "@ProgressivoInvio", "@Destinatario_Codice", "@Destinatario_IndirizzoPEC", "@IDFornitore", "@IDSchemaPagForn", "@Cedente_IDPaese", "@Cedente_IDCodice", "@Cedente_CodiceFiscale", "@Cedente_Denominazione", "@Cedente_Nome", "@Cedente_Cognome", "@Cedente_Titolo", "@Cedente_SedeIndirizzo", "@Cedente_SedeCAP", "@Cedente_SedeComune", "@Cedente_SedeProvincia", "@Cedente_SedeIDNazione", "@IDPV", "@Committente_IDPaese", "@Committente_IDCodice", "@Committente_CodiceFiscale", "@Committente_Denominazione", "@Committente_Nome", "@Committente_Cognome", "@Committente_Titolo", "@Committente_SedeIndirizzo", "@Committente_SedeCAP", "@Committente_SedeComune", "@Committente_SedeProvincia", "@Committente_SedeIDNazione", "@TimeStampCol", "@IDFatturaPA"}
        ' CodStato and CodTipo go out as numeric text through ToString("D"). Nothing and
        ' Nothing_ID are placeholders for the timestamp and ID outputs.
        StoredProc.ParamValues = {Item.CodStato.ToString("D"), Item.CodTipo.ToString("D"), Item.Data, Item.Numero, Item.Divisa, Item.MaggiorazioneVal, Item.MaggiorazionePerc, Item.ScontoVal, Item.ScontoPerc, Item.ImponibileTotale, Item.ImpostaTotale, Item.ImportoTotale, Item.Arrotondamento, Item.Causale, Item.FLArt73, Item.Trasmittente_IDPaese, Item.Trasmittente_IDCodice, Item.Trasmittente_Telefono, Item.Trasmittente_EMail, Item.ProgressivoInvio, Item.Destinatario_Codice, Item.Destinatario_IndirizzoPEC, Item.IDFornitore, Item.IDSchemaPagForn, Item.Cedente_IDPaese, Item.Cedente_IDCodice, Item.Cedente_CodiceFiscale, Item.Cedente_Denominazione, Item.Cedente_Nome, Item.Cedente_Cognome, Item.Cedente_Titolo, Item.Cedente_SedeIndirizzo, Item.Cedente_SedeCAP, Item.Cedente_SedeComune, Item.Cedente_SedeProvincia, Item.Cedente_SedeIDNazione, Item.IDPV, Item.Committente_IDPaese, Item.Committente_IDCodice, Item.Committente_CodiceFiscale, Item.Committente_Denominazione, Item.Committente_Nome, Item.Committente_Cognome, Item.Committente_Titolo, Item.Committente_SedeIndirizzo, Item.Committente_SedeCAP, Item.Committente_SedeComune, Item.Committente_SedeProvincia, Item.Committente_SedeIDNazione, Nothing, Nothing_ID}
        _MSSqlServer.ExecStoredProcedure(StoredProc, _DBConn, ReturnValueType.None, 360)

        ' Written into the caller's structure through ByRef, which is needed because FatturaPA is
        ' a value type.
        Item.ID = CLng(StoredProc.IDFieldValue)
        Item.TimeStamp = StoredProc.TimeStampFieldValue

        ' Logged after execution, using the same arrays that were sent to the procedure.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.NLog, "FatturePA AddItem", StoredProc.ParamNames, StoredProc.ParamValues, Nothing)
    End Sub

    ''' <summary>
    ''' Uses the same field list as AddItem but is keyed by Item.ID, so Item must already carry the
    ''' ID and TimeStamp set by GetItem, AddItem or an earlier UpdItem.
    ''' </summary>
    Public Sub UpdItem(ByRef Item As FatturaPA)
        Dim StoredProc As New SqlDBStoredProc("uspUpdFatturaPATestata", "@TimeStampCol", Nothing)
        StoredProc.ParamNames = {"@IDFatturaPA", "@CodStato", "@CodTipo", "@Data", "@Numero", "@Divisa", "@MaggiorazioneVal", "@MaggiorazionePerc", "@ScontoVal", "@ScontoPerc", "@ImponibileTotale", "@ImpostaTotale", "@ImportoTotale", "@Arrotondamento", "@Causale", "@FLArt73", "@Trasmittente_IDPaese", "@Trasmittente_IDCodice", "@Trasmittente_Telefono", "@Trasmittente_EMail", "@ProgressivoInvio", "@Destinatario_Codice", "@Destinatario_IndirizzoPEC", "@IDFornitore", "@IDSchemaPagForn", "@Cedente_IDPaese", "@Cedente_IDCodice", "@Cedente_CodiceFiscale", "@Cedente_Denominazione", "@Cedente_Nome", "@Cedente_Cognome", "@Cedente_Titolo", "@Cedente_SedeIndirizzo", "@Cedente_SedeCAP", "@Cedente_SedeComune", "@Cedente_SedeProvincia", "@Cedente_SedeIDNazione", "@IDPV", "@Committente_IDPaese", "@Committente_IDCodice", "@Committente_CodiceFiscale", "@Committente_Denominazione", "@Committente_Nome", "@Committente_Cognome", "@Committente_Titolo", "@Committente_SedeIndirizzo", "@Committente_SedeCAP", "@Committente_SedeComune", "@Committente_SedeProvincia", "@Committente_SedeIDNazione", "@OriginalTimeStampCol", "@TimeStampCol"}
        ' Item.TimeStamp goes out as @OriginalTimeStampCol, while @TimeStampCol gets a Nothing
        ' placeholder for the output.
        StoredProc.ParamValues = {Item.ID, Item.CodStato.ToString("D"), Item.CodTipo.ToString("D"), Item.Data, Item.Numero, Item.Divisa, Item.MaggiorazioneVal, Item.MaggiorazionePerc, Item.ScontoVal, Item.ScontoPerc, Item.ImponibileTotale, Item.ImpostaTotale, Item.ImportoTotale, Item.Arrotondamento, Item.Causale, Item.FLArt73, Item.Trasmittente_IDPaese, Item.Trasmittente_IDCodice, Item.Trasmittente_Telefono, Item.Trasmittente_EMail, Item.ProgressivoInvio, Item.Destinatario_Codice, Item.Destinatario_IndirizzoPEC, Item.IDFornitore, Item.IDSchemaPagForn, Item.Cedente_IDPaese, Item.Cedente_IDCodice, Item.Cedente_CodiceFiscale, Item.Cedente_Denominazione, Item.Cedente_Nome, Item.Cedente_Cognome, Item.Cedente_Titolo, Item.Cedente_SedeIndirizzo, Item.Cedente_SedeCAP, Item.Cedente_SedeComune, Item.Cedente_SedeProvincia, Item.Cedente_SedeIDNazione, Item.IDPV, Item.Committente_IDPaese, Item.Committente_IDCodice, Item.Committente_CodiceFiscale, Item.Committente_Denominazione, Item.Committente_Nome, Item.Committente_Cognome, Item.Committente_Titolo, Item.Committente_SedeIndirizzo, Item.Committente_SedeCAP, Item.Committente_SedeComune, Item.Committente_SedeProvincia, Item.Committente_SedeIDNazione, Item.TimeStamp, Nothing}
        _MSSqlServer.ExecStoredProcedure(StoredProc, _DBConn, ReturnValueType.None, 360)

        ' Replacing the timestamp means a second UpdItem on the same structure sends the newest
        ' value rather than the one it started with.
        Item.TimeStamp = StoredProc.TimeStampFieldValue

        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.NLog, "FatturePA UpdItem", StoredProc.ParamNames, StoredProc.ParamValues, Nothing)
    End Sub

    ''' <summary>
    ''' Sets only five columns by name and writes no log entry. It passes 30 as the last argument
    ''' where the other calls pass 360. Nota must not be Nothing, because Replace is called on it
    ''' directly.
    ''' </summary>
    Public Sub UpdInfoGestionale(ByVal IDFatturaPA As Long, ByVal IDPV As Int32, ByVal IDFornitore As Int32, ByVal IDSchemaPagForn As Int32, ByVal CodStato As Sydadex.Base.Enumerati.FatturePA_Stato, ByVal Nota As String)
        ' Numbers are formatted straight into the text and CodStato is written as its number
        ' through {3:D). Only Nota is quoted, with single quotes doubled, so l'ordine becomes
        ' 'l''ordine'.
        Dim SQL As String = String.Format("UPDATE FatturaPA_Testata SET IDPV = {0}, IDFornitore = {1}, IDSchemaPagForn = {2}, CodStato = {3:D}, Nota = '{4}' WHERE IDFatturaPA = {5}", IDPV, IDFornitore, IDSchemaPagForn, CodStato, Nota.Replace("'", "''"), IDFatturaPA)
        ' No FatturaPA structure held by a caller changes, so it must be reloaded with GetItem to
        ' reflect these values.
        _MSSqlServer.ExecuteNonQuery(SQL, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Passes the table FatturaPA_Testata, the view viewFatturaPA_Testata and the single key
    ''' IDFatturaPA. GetItem and GetItemID also query these same names directly in their SQL.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)
        MyBase.New(DBParams, "FatturaPA_Testata", "viewFatturaPA_Testata", "IDFatturaPA", {"IDFatturaPA"})
    End Sub

End Class
