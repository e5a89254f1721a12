' Stores payment terms for an invoice header. InfoPagamento holds one row, and SetDefault fills it
' with the shared empty constants. AddItem sends the row to the uspInsFatturaPAPagamento
' procedure, copies the generated ID and timestamp back into the caller's structure, and logs the
' parameters. The constructor gives the base class the table, view and key column names it works
' with.
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports Sydadex.Anag
Imports Sydadex.Shared

Public Class FatturaPA_InfoPagamento
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' IDFatturaPA links the row to its header and is sent unchanged by AddItem. ID and TimeStamp
    ''' are filled in only after the insert has run.
    ''' </summary>
    Structure InfoPagamento
        Dim ID As Long
        Dim IDFatturaPA As Long
        Dim CodCondizione As Sydadex.Base.Enumerati.FatturaPA_InfoPagamento_Condizioni
        Dim Beneficiario As String
        Dim CodModalita As Sydadex.Base.Enumerati.FatturaPA_InfoPagamento_Modalita
        Dim DataRifTermini As Date
        Dim GGTermini As Int16
        Dim DataScadenza As Date
        Dim Importo As Decimal
        Dim IBAN As String
        Dim ABI As String
        Dim CAB As String
        Dim ScontoPagAnticipato As Decimal
        Dim DataLimitePagAnticipato As Date
        Dim PenalitaPagRitardato As Decimal
        Dim DataDecorrenzaPenale As Date
        Dim Codice As String
        Dim TimeStamp As Object
        ''' <summary>
        ''' Call before filling a new row, so that fields the caller leaves unset carry the shared
        ''' empty constants rather than the structure's zero defaults.
        ''' </summary>
        Sub SetDefault()
            ID = Nothing_ID
            IDFatturaPA = Nothing_ID
            CodCondizione = Sydadex.Base.Enumerati.FatturaPA_InfoPagamento_Condizioni.RD01_Pagamento_Completo
            Beneficiario = Nothing_String
            CodModalita = Sydadex.Base.Enumerati.FatturaPA_InfoPagamento_Modalita.MP01_Contanti
            DataRifTermini = Nothing_SqlMinDateTime
            GGTermini = 0
            DataScadenza = Nothing_SqlMinDateTime
            Importo = Nothing_Decimal
            IBAN = Nothing_String
            ABI = Nothing_String
            CAB = Nothing_String
            ScontoPagAnticipato = Nothing_Decimal
            DataLimitePagAnticipato = Nothing_SqlMinDateTime
            PenalitaPagRitardato = Nothing_Decimal
            DataDecorrenzaPenale = Nothing_SqlMinDateTime
            Codice = Nothing_String
            TimeStamp = Nothing_TimeStamp
        End Sub
    End Structure

    Public Sub AddItem(ByRef Item As InfoPagamento)
        ' The two names after the procedure name mark the output parameters. Their values are read
        ' back below through TimeStampFieldValue and IDFieldValue.
        Dim StoredProc As New SqlDBStoredProc("uspInsFatturaPAPagamento", "@TimeStampCol", "@IDFatturaPAPagamento")
        ' Names and values are paired by position, so a parameter added here needs its value at
        ' the same index in the next array.
        StoredProc.ParamNames = {"@IDFatturaPA", "@CodCondizione", "@Beneficiario", "@CodModalita", "@DataRifTermini", "@GGTermini", "@DataScadenza", "@Importo", "@IBAN", "@ABI", "@CAB", "@ScontoPagAnticipato", "@DataLimitePagAnticipato", "@PenalitaPagRitardato", "@DataDecorrenzaPenale", "@Codice", "@TimeStampCol", "@IDFatturaPAPagamento"}
        ' Enum codes go out as their numeric text through ToString("D"). The last two entries are
        ' placeholders for the output timestamp and ID.
        StoredProc.ParamValues = {Item.IDFatturaPA, Item.CodCondizione.ToString("D"), Item.Beneficiario, Item.CodModalita.ToString("D"), Item.DataRifTermini, Item.GGTermini, Item.DataScadenza, Item.Importo, Item.IBAN, Item.ABI, Item.CAB, Item.ScontoPagAnticipato, Item.DataLimitePagAnticipato, Item.PenalitaPagRitardato, Item.DataDecorrenzaPenale, Item.Codice, Nothing, Nothing_ID}
        _MSSqlServer.ExecStoredProcedure(StoredProc, _DBConn, ReturnValueType.None, 360)

        ' Item is ByRef because the structure is a value type; without it the caller would never
        ' see the generated ID and timestamp.
        Item.ID = CLng(StoredProc.IDFieldValue)
        Item.TimeStamp = StoredProc.TimeStampFieldValue

        ' Logged after the call, using the same name and value arrays that were sent to the
        ' procedure.
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.NLog, "FatturaPA_InfoPagamento AddItem", StoredProc.ParamNames, StoredProc.ParamValues, Nothing)
    End Sub

    ''' <summary>
    ''' Passes the table name, the view name, the ID column and a one-column key list to the base
    ''' class.
    ''' </summary>
    Public Sub New(DBParams As MSSqlServer.DBParams)
        MyBase.New(DBParams, "FatturaPA_Pagamento", "viewFatturaPA_Pagamento", "IDFatturaPAPagamento", {"IDFatturaPAPagamento"})
    End Sub

End Class
