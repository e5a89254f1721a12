' Maps rows of viewScontrinoDettaglio to the ScontrinoDettaglio structure and back, keyed by the
' pair IDScontrino and NumRiga. GetItem reads one row with a SQL query on the view. AddItem,
' UpdItem and DelItem call uspInsScontrinoDettaglio, uspUpdScontrinoDettaglio and
' uspDelScontrinoDettaglio with parameter arrays built from the structure. The TimeStamp value
' runs through all of them: GetItem loads it, UpdItem and DelItem send it, and AddItem and UpdItem
' replace it with the value read back after the call. Each write is logged only after its
' procedure returns.
Option Explicit On

Imports Sydadex.DB.SqlServer
Imports Sydadex.Base.Enumerati

Public Class ScontriniDettaglio
	Inherits DocBaseRiga

#Region " Field "
	''' <summary>
	''' A value type, so a plain Dim leaves IDs at 0 and strings at Nothing; GetItem calls
	''' SetDefault before filling it for this reason.
	''' </summary>
	Public Structure ScontrinoDettaglio
		Public IDScontrino As Long
		Public NumRiga As Integer
		Public CodTipo As ScontrinoDettaglio_Tipo
		Public CodStato As ScontrinoDettaglio_Stato
		Public Codice As String
		Public Descrizione As String
		Public Importo As Decimal
		Public AliquotaIVA As Decimal
		Public Quantita As Integer
		Public Peso As Decimal
           Public IDRepartoCassa As Integer
           Public IDRepStatPV As Long
           Public CodTipoInput As ScontrinoDettaglio_TipoInput
		Public CodTipoPrezzo As ScontrinoDettaglio_TipoPrezzo
		Public CodTipoOfferta As OffertaDettaglio_Tipo
		''' <summary>
		''' Read from the column and sent as the parameter named FLOffertaFid, not IsOffertaFid.
		''' </summary>
		Public IsOffertaFid As Boolean
		Public Punti As Integer
		Public IDRaccoltaFid As Integer
		Public FLFidelityImported As Boolean
           Public InfoDC As String
           ''' <summary>
           ''' Held as Object and only passed back to the database, never inspected here.
           ''' </summary>
           Public TimeStamp As Object

           ''' <summary>
           ''' Puts -1 in the ID fields so an unfilled item differs from a real row. For example,
           ''' GetItem on a missing key returns IDScontrino = -1.
           ''' </summary>
           Public Sub SetDefault()
               IDScontrino = -1
               NumRiga = 0
               CodTipo = ScontrinoDettaglio_Tipo.Prodotto
               CodStato = ScontrinoDettaglio_Stato.Normale
               Codice = String.Empty
               Descrizione = String.Empty
               Importo = Decimal.Zero
               AliquotaIVA = Decimal.Zero
               Quantita = 0
               Peso = Decimal.Zero
               IDRepartoCassa = -1
               IDRepStatPV = -1
               CodTipoInput = ScontrinoDettaglio_TipoInput.Tastiera
               CodTipoPrezzo = ScontrinoDettaglio_TipoPrezzo.APeso
               CodTipoOfferta = OffertaDettaglio_Tipo.Nessuna
               IsOffertaFid = False
               Punti = 0
               IDRaccoltaFid = -1
               FLFidelityImported = False
               InfoDC = String.Empty
               TimeStamp = Nothing
           End Sub
       End Structure
#End Region 'Structure

#Region " Property "

#End Region 'Property

#Region " Function Read "
	Public Function GetTableSchema() As DataTable
		Return _MSSqlServer.GetTableSchema("viewScontrinoDettaglio", _DBConn, Nothing)
	End Function

       Public Function GetItem(IDScontrino As Long, NumRiga As Integer) As ScontrinoDettaglio
           ' Both keys are numeric types, so formatting gives plain numbers. For example, 15 and 3
           ' give WHERE IDScontrino = 15 AND NumRiga = 3.
           Dim strSQL As String = String.Format("SELECT * FROM viewScontrinoDettaglio WHERE IDScontrino = {0} AND NumRiga = {1}", IDScontrino, NumRiga)
           Dim rd As SqlClient.SqlDataReader = _MSSqlServer.ExecuteReader(strSQL, _DBConn, CommandBehavior.SingleResult, 360)

           Dim retItem As ScontrinoDettaglio
           retItem.SetDefault()
           ' When no row matches, the SetDefault values are returned instead of an error.
           If rd.Read Then
               retItem.IDScontrino = rd("IDScontrino")
               retItem.NumRiga = rd("NumRiga")
               retItem.CodTipo = rd("CodTipo")
               retItem.CodStato = rd("CodStato")
               ' Text columns go through ToString, so a NULL comes back as an empty string. The
               ' other columns are assigned directly and rely on implicit conversion to the field
               ' types.
               retItem.Codice = rd("Codice").ToString
               retItem.Descrizione = rd("Descrizione").ToString
               retItem.Importo = rd("Importo")
               retItem.AliquotaIVA = rd("AliquotaIVA")
               retItem.Quantita = rd("Quantita")
               retItem.Peso = rd("Peso")
               retItem.IDRepartoCassa = rd("IDRepartoCassa")
               retItem.IDRepStatPV = rd("IDRepStatPV")
               retItem.CodTipoInput = rd("CodTipoInput")
               retItem.CodTipoPrezzo = rd("CodTipoPrezzo")
               retItem.CodTipoOfferta = rd("CodTipoOfferta")
               retItem.IsOffertaFid = rd("FLOffertaFid")
               retItem.Punti = rd("Punti")
               retItem.IDRaccoltaFid = rd("IDRaccoltaFid")
               retItem.FLFidelityImported = rd("FLFidelityImported")
               retItem.InfoDC = rd("InfoDC").ToString
               ' The view exposes the timestamp as TimeStampCol, the same name the procedure
               ' parameters use.
               retItem.TimeStamp = rd("TimeStampCol")
           End If
           rd.Close()

           GetItem = retItem
       End Function
#End Region

#Region " Function Update "
       ''' <summary>
       ''' ByRef lets the refreshed TimeStamp reach the caller's variable; with ByVal only a copy of
       ''' the structure would get it.
       ''' </summary>
       Public Sub AddItem(ByRef Item As ScontrinoDettaglio)
           Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspInsScontrinoDettaglio", "@TimeStampCol", Nothing)
           SQLSP.ParamNames = {"@IDScontrino",
                               "@NumRiga",
                               "@CodTipo",
                               "@CodStato",
                               "@Codice",
                               "@Descrizione",
                               "@Importo",
                               "@AliquotaIVA",
                               "@Quantita",
                               "@Peso",
                               "@IDRepartoCassa",
                               "@IDRepStatPV",
                               "@CodTipoInput",
                               "@CodTipoPrezzo",
                               "@CodTipoOfferta",
                               "@FLOffertaFid",
                               "@Punti",
                               "@IDRaccoltaFid",
                               "@FLFidelityImported",
                               "@InfoDC",
                               "@TimeStampCol"}

           ' Values must stay in the same order as ParamNames, 21 of each. Enums are sent with
           ' ToString("D"), their numeric value as text, so a member with value 2 becomes "2". The
           ' last entry is Nothing because the timestamp is read back from TimeStampFieldValue
           ' afterwards.
           SQLSP.ParamValues = {Item.IDScontrino, Item.NumRiga, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.Codice, Item.Descrizione, Item.Importo, Item.AliquotaIVA, Item.Quantita, Item.Peso, Item.IDRepartoCassa, Item.IDRepStatPV, Item.CodTipoInput.ToString("D"), Item.CodTipoPrezzo.ToString("D"), Item.CodTipoOfferta.ToString("D"), Item.IsOffertaFid, Item.Punti, Item.IDRaccoltaFid, Item.FLFidelityImported, Item.InfoDC, Nothing}

           _MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
           ' Runs only after the procedure returns. If the call throws, Item keeps its old
           ' TimeStamp and no log line is written.
           Item.TimeStamp = SQLSP.TimeStampFieldValue
           [Shared].Log.WriteSPLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Default, "ScontriniDettaglio AddItem", SQLSP.ParamNames, SQLSP.ParamValues, Nothing)
       End Sub

	Public Sub UpdItem(ByRef Item As ScontrinoDettaglio)
		Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspUpdScontrinoDettaglio", "@TimeStampCol", Nothing)
		SQLSP.ParamNames = {"@IDScontrino",
							"@NumRiga",
							"@CodTipo",
							"@CodStato",
							"@Codice",
							"@Descrizione",
							"@Importo",
							"@AliquotaIVA",
							"@Quantita",
							"@Peso",
							"@IDRepartoCassa",
							"@IDRepStatPV",
							"@CodTipoInput",
							"@CodTipoPrezzo",
							"@CodTipoOfferta",
							"@FLOffertaFid",
							"@Punti",
							"@IDRaccoltaFid",
							"@FLFidelityImported",
							"@InfoDC",
							"@OriginalTimeStampCol",
							"@TimeStampCol"}

		' Same order as the 22 names. The current TimeStamp goes to @OriginalTimeStampCol, while
		' @TimeStampCol is left as Nothing and the new value is read back afterwards.
		SQLSP.ParamValues = {Item.IDScontrino, Item.NumRiga, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.Codice, Item.Descrizione, Item.Importo, Item.AliquotaIVA, Item.Quantita, Item.Peso, Item.IDRepartoCassa, Item.IDRepStatPV, Item.CodTipoInput.ToString("D"), Item.CodTipoPrezzo.ToString("D"), Item.CodTipoOfferta.ToString("D"), Item.IsOffertaFid, Item.Punti, Item.IDRaccoltaFid, Item.FLFidelityImported, Item.InfoDC, Item.TimeStamp, Nothing}

		_MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
		Item.TimeStamp = SQLSP.TimeStampFieldValue
           [Shared].Log.WriteSPLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Default, "ScontriniDettaglio UpdItem", SQLSP.ParamNames, SQLSP.ParamValues, Nothing)
       End Sub

	Public Sub DelItem(ByRef Item As ScontrinoDettaglio)
		' No timestamp name is given here, so nothing is read back and Item stays unchanged
		' despite ByRef. The stored TimeStamp is sent as an ordinary parameter.
		Dim SQLSP As New MSSqlServer.SqlDBStoredProc("uspDelScontrinoDettaglio", Nothing, Nothing)
		SQLSP.ParamNames = {"@IDScontrino",
							"@NumRiga",
                               "@TimeStampCol"}

		SQLSP.ParamValues = {Item.IDScontrino, Item.NumRiga, Item.TimeStamp}

		_MSSqlServer.ExecStoredProcedure(SQLSP, _DBConn, MSSqlServer.ReturnValueType.None, 360)
           [Shared].Log.WriteSPLog([Shared].Log.LevelType.Info, [Shared].Log.LoggerType.Default, "ScontriniDettaglio DelItem", SQLSP.ParamNames, SQLSP.ParamValues, Nothing)
       End Sub
#End Region

#Region " Method "
#End Region 'Method

#Region " Constructor "
	Public Sub New(DBParams As MSSqlServer.DBParams)
           ' The key column list IDScontrino, NumRiga matches the pair used by GetItem and by the
           ' procedures.
           MyBase.New(DBParams, "ScontrinoDettaglio", "viewScontrinoDettaglio", "IDScontrino", {"IDScontrino", "NumRiga"})
       End Sub
#End Region 'Constructor

End Class
