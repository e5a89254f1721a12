Imports System.Data
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.Collections.ObjectModel
Imports Sydadex.Anag
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Shared

''' <summary>
''' Reads, writes and flags rows of the Scontrino table and maps each row to the nested Scontrino
''' structure. Lookups build SQL text and run it as a scalar or reader query. When nothing is found
''' they fall back to -1, 1 or a 1900 date. AddItem, UpdItem and DelItem go through stored
''' procedures that carry the row version in TimeStampCol, so a caller should keep the TimeStamp
''' that a read or insert gave back and pass it to the next update or delete. DateToExport and
''' DateToExportContabilita list the days whose export flag is still 0, and the SetExportFlag
''' methods set that flag to 1 for an ID or a day.
''' </summary>
Public Class Scontrini
    Inherits AnagBaseItemWithInt64ID

    ''' <summary>
    ''' Takes the NumTransazione of the register's row with the latest Inizio and adds one. A
    ''' register with no rows starts at 1, and a last value of 41 gives 42.
    ''' </summary>
    Public Function GetNumTransazione(ByVal IDRegCassa As Integer) As Integer
        Dim SQLText As String = String.Format("SELECT TOP 1 NumTransazione FROM Scontrino WHERE IDRegCassa = {0} ORDER BY Inizio DESC", IDRegCassa)
        Dim lastValue As Object = _MSSqlServer.ExecuteScalar(SQLText, _DBConn)
        Dim retValue As Integer = If(lastValue Is Nothing OrElse IsDBNull(lastValue), 1, CInt(lastValue) + 1)
        ' Keeps the counter to six digits: a last value of 999999 gives 1000000, which wraps to 1.
        If retValue > 999999 Then retValue = 1
        Return retValue
    End Function

    ''' <summary>
    ''' Does the same as the ID-based overload, but finds the register by its point-of-sale and
    ''' register codes through viewScontrino.
    ''' </summary>
    Public Function GetNumTransazione(ByVal CodPV As String, ByVal CodRegCassa As String) As Integer
        Dim SQLText As String = "SELECT TOP 1 NumTransazione FROM viewScontrino WHERE CodPV = '{0}' AND CodRegCassa = '{1}' ORDER BY Inizio DESC"
        ' Doubles each single quote so that a quote inside a code stays part of the quoted SQL
        ' literal.
        SQLText = String.Format(SQLText, Replace(CodPV, "'", "''"), Replace(CodRegCassa, "'", "''"))
        Dim lastValue As Object = _MSSqlServer.ExecuteScalar(SQLText, _DBConn)
        Dim retValue As Integer = If(lastValue Is Nothing OrElse IsDBNull(lastValue), 1, CInt(lastValue) + 1)
        If retValue > 999999 Then retValue = 1
        Return retValue
    End Function

    ''' <summary>
    ''' Returns the row from viewScontrino, which also supplies the three code columns. When no row
    ''' matches, the structure keeps its SetDefault values, so ID stays -1.
    ''' </summary>
    Public Function GetItem(ByVal IDScontrino As Long) As Scontrino
        Dim SQLText As String = String.Format("SELECT * FROM viewScontrino WHERE IDScontrino = {0}", IDScontrino)
        Dim objReader As SqlDataReader = _MSSqlServer.ExecuteReader(SQLText, _DBConn, CommandBehavior.SingleResult, 360)

        ' Nothing on a structure gives a zero-filled value, and SetDefault then replaces those
        ' zeros with the usual defaults.
        Dim Item As Scontrino = Nothing
        Item.SetDefault()

        Try
            If objReader.Read Then

                Item.ID = objReader("IDScontrino")
                Item.CodTipo = objReader("CodTipo")
                Item.CodStato = objReader("CodStato")
                Item.IDPV = objReader("IDPV")
                Item.IDRegCassa = objReader("IDRegCassa")
                Item.IDOperatoreRegCassa = objReader("IDOperatoreRegCassa")
                ' ToString turns a DBNull into an empty string. The columns assigned without it
                ' are converted directly, so they need non-null values.
                Item.CodTessera = objReader("CodTessera").ToString
                Item.CodClienteFatt = objReader("CodClienteFatt").ToString
                Item.Inizio = objReader("Inizio")
                Item.Fine = objReader("Fine")
                Item.NumTransazione = objReader("NumTransazione")
                Item.NumFiscale = objReader("NumFiscale")
                Item.Totale = objReader("Totale")
                Item.Resto = objReader("Resto")
                Item.NumPezzi = objReader("NumPezzi")
                Item.Elaborato = objReader("Elaborato")
                ' The row version is kept as an Object so it can be passed unchanged to UpdItem or
                ' DelItem.
                Item.TimeStamp = objReader("TimeStampCol")
                Item.CodPV = objReader("CodPV").ToString
                Item.CodRegCassa = objReader("CodRegCassa").ToString
                Item.CodOperatoreRegCassa = objReader("CodOperatoreRegCassa").ToString

            End If
        Finally
            ' Closing the reader in Finally releases it even when a column conversion throws.
            objReader.Close()
        End Try

        Return Item
    End Function

    ''' <summary>
    ''' Matches any Inizio within the calendar day of Data, from midnight to 23:59:59.997, the last
    ''' value SQL Server datetime stores before the next day. Returns -1 when no row matches.
    ''' </summary>
    Public Function TPTouch_GetItemID(ByVal IDPV As Integer, ByVal IDRegCassa As Integer, ByVal NumTransazione As Integer, ByVal Data As DateTime) As Long
        Dim SQLText As String = String.Format("SELECT IDScontrino FROM Scontrino WHERE IDPV = {0} AND IDRegCassa = {1} AND NumTransazione = {2} AND Inizio BETWEEN '{3:yyyyMMdd}' AND '{4:yyyyMMdd} 23:59:59.997'", IDPV, IDRegCassa, NumTransazione, Data, Data)
        Dim lastValue As Object = _MSSqlServer.ExecuteScalar(SQLText, _DBConn)
        Return If(lastValue Is Nothing OrElse IsDBNull(lastValue), -1, CLng(lastValue))
    End Function

    ''' <summary>
    ''' Limits the search to rows whose Inizio is at or after midnight of the current day. A
    ''' transaction number reused on an earlier day therefore does not match.
    ''' </summary>
    Public Function GetItemID(ByVal IDPV As Integer, ByVal IDRegCassa As Integer, ByVal NumTransazione As Integer) As Long
        Dim SQLText As String = String.Format("SELECT IDScontrino FROM Scontrino WHERE IDPV = {0} AND IDRegCassa = {1} AND NumTransazione = {2} AND Inizio >= '{3:yyyyMMdd}'", IDPV, IDRegCassa, NumTransazione, Now)
        Dim lastValue As Object = _MSSqlServer.ExecuteScalar(SQLText, _DBConn)
        Return If(lastValue Is Nothing OrElse IsDBNull(lastValue), -1, CLng(lastValue))
    End Function

    ''' <summary>
    ''' Requires Inizio to equal DataOraInizio down to the millisecond. Returns -1 when there is no
    ''' match.
    ''' </summary>
    Public Function GetItemID(ByVal IDPV As Integer, ByVal IDRegCassa As Integer, ByVal NumTransazione As Integer, ByVal DataOraInizio As Date) As Long
        Dim SQLText As String = String.Format("SELECT IDScontrino FROM Scontrino WHERE IDPV = {0} AND IDRegCassa = {1} AND NumTransazione = {2} AND Inizio = '{3:yyyyMMdd HH:mm:ss.fff}'", IDPV, IDRegCassa, NumTransazione, DataOraInizio)
        Dim lastValue As Object = _MSSqlServer.ExecuteScalar(SQLText, _DBConn)
        Return If(lastValue Is Nothing OrElse IsDBNull(lastValue), -1, CLng(lastValue))
    End Function

    ''' <summary>
    ''' Inizio is compared only to the whole second, so a stored Inizio with a nonzero millisecond
    ''' part does not match.
    ''' </summary>
    Public Function GetItemID(ByVal IDPV As Integer, ByVal IDRegCassa As Integer, ByVal NumFiscale As Integer, ByVal NumTransazione As Integer, ByVal DataOraInizio As Date) As Long
        Dim SQLText As String

        ' Passing -1 as NumTransazione drops that condition, so the match relies on the fiscal
        ' number and the start time.
        If NumTransazione = -1 Then
            SQLText = String.Format("SELECT IDScontrino FROM Scontrino WHERE IDPV = {0} AND IDRegCassa = {1} AND NumFiscale = {2} AND Inizio = '{3:yyyyMMdd HH:mm:ss}'", IDPV, IDRegCassa, NumFiscale, DataOraInizio)
        Else
            SQLText = String.Format("SELECT IDScontrino FROM Scontrino WHERE IDPV = {0} AND IDRegCassa = {1} AND NumFiscale = {2} AND NumTransazione = {3} AND Inizio = '{4:yyyyMMdd HH:mm:ss}'", IDPV, IDRegCassa, NumFiscale, NumTransazione, DataOraInizio)
        End If

        Dim lastValue As Object = _MSSqlServer.ExecuteScalar(SQLText, _DBConn)
        Return If(lastValue Is Nothing OrElse IsDBNull(lastValue), -1, CLng(lastValue))
    End Function

    ''' <summary>
    ''' Returns the current row version as the query gives it, so a caller can compare it with the
    ''' TimeStamp it already holds.
    ''' </summary>
    Public Function GetItemTimeStamp(ByVal IDScontrino As Long) As Object
        Return _MSSqlServer.ExecuteScalar(String.Format("SELECT TimeStampCol FROM Scontrino WHERE IDScontrino = {0}", IDScontrino), _DBConn)
    End Function

    ''' <summary>
    ''' Sends the enums as numeric strings through ToString("D"), so a value of 1 becomes "1". The
    ''' last two parameters go in as placeholders, and the procedure's results are then copied into
    ''' Item; Item is ByRef so the caller sees the new ID and row version.
    ''' </summary>
    Public Sub AddItem(ByRef Item As Scontrino)
        Dim CmdSql As MSSqlServer.SqlDBStoredProc = New MSSqlServer.SqlDBStoredProc("uspInsScontrino", "@TimeStampCol", "@IDScontrino")
        ' Names and values pair up by position, so both arrays must keep the same order.
        CmdSql.ParamNames = {"@CodTipo", "@CodStato", "@IDPV", "@IDRegCassa", "@IDOperatoreRegCassa", "@CodTessera", "@CodClienteFatt", "@Inizio", "@Fine", "@NumTransazione", "@NumFiscale", "@Totale", "@Resto", "@NumPezzi", "@Elaborato", "@TimeStampCol", "@IDScontrino"}
        CmdSql.ParamValues = {Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.IDPV, Item.IDRegCassa, Item.IDOperatoreRegCassa, Item.CodTessera, Item.CodClienteFatt, Item.Inizio, Item.Fine, Item.NumTransazione, Item.NumFiscale, Item.Totale, Item.Resto, Item.NumPezzi, Item.Elaborato, Nothing, -1L}
        _MSSqlServer.ExecStoredProcedure(CmdSql, _DBConn, MSSqlServer.ReturnValueType.BothIDAndTimeStamp, 360)
        Item.ID = CmdSql.IDFieldValue
        Item.TimeStamp = CmdSql.TimeStampFieldValue
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.General, "Scontrini AddItem", CmdSql.ParamNames, CmdSql.ParamValues, Nothing)
    End Sub

    Public Sub UpdItem(ByRef Item As Scontrino)
        Dim CmdSql As MSSqlServer.SqlDBStoredProc = New MSSqlServer.SqlDBStoredProc("uspUpdScontrino", "@TimeStampCol")
        CmdSql.ParamNames = {"@IDScontrino", "@CodTipo", "@CodStato", "@IDPV", "@IDRegCassa", "@IDOperatoreRegCassa", "@CodTessera", "@CodClienteFatt", "@Inizio", "@Fine", "@NumTransazione", "@NumFiscale", "@Totale", "@Resto", "@NumPezzi", "@Elaborato", "@OriginalTimeStampCol", "@TimeStampCol"}
        CmdSql.ParamValues = {Item.ID, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.IDPV, Item.IDRegCassa, Item.IDOperatoreRegCassa, Item.CodTessera, Item.CodClienteFatt, Item.Inizio, Item.Fine, Item.NumTransazione, Item.NumFiscale, Item.Totale, Item.Resto, Item.NumPezzi, Item.Elaborato, Item.TimeStamp, Nothing}
        _MSSqlServer.ExecStoredProcedure(CmdSql, _DBConn, MSSqlServer.ReturnValueType.OnlyTimeStamp, 360)
        Item.TimeStamp = CmdSql.TimeStampFieldValue
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.General, "Scontrini UpdItem", CmdSql.ParamNames, CmdSql.ParamValues, Nothing)
    End Sub

    ''' <summary>
    ''' Sends only the key and the row version the caller holds. Item is not changed by the call.
    ''' </summary>
    Public Sub DelItem(ByRef Item As Scontrino)
        Dim CmdSql As MSSqlServer.SqlDBStoredProc = New MSSqlServer.SqlDBStoredProc("uspDelScontrino")
        CmdSql.ParamNames = {"@IDScontrino", "@TimeStampCol"}
        CmdSql.ParamValues = {Item.ID, Item.TimeStamp}
        _MSSqlServer.ExecStoredProcedure(CmdSql, _DBConn, MSSqlServer.ReturnValueType.OnlyTimeStamp, 360)
        Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.General, "Scontrini DelItem", CmdSql.ParamNames, CmdSql.ParamValues, Nothing)
    End Sub

    ''' <summary>
    ''' BETWEEN includes both bounds, and ISNULL turns the sum over no rows into 0.
    ''' </summary>
    Public Function ComputeTotal(ByVal Inizio As DateTime, ByVal Fine As DateTime, ByVal CodTipo As Enumerati.Scontrini_Tipo, ByVal CodStato As Enumerati.Scontrini_Stato) As Decimal
        Dim Sql As String = "SELECT ISNULL(SUM(Totale), 0) FROM Scontrino WHERE Inizio BETWEEN '{0}' AND '{1}' AND CodTipo = {2} AND CodStato = {3}"
        ' Formatting with the invariant culture keeps ':' as the time separator whatever the
        ' current culture, which gives text such as yyyyMMdd HH:mm:ss.
        Sql = String.Format(Sql, Inizio.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture).Replace(".", ":"), Fine.ToString("yyyyMMdd HH:mm:ss", CultureInfo.InvariantCulture).Replace(".", ":"), CodTipo.ToString("D"), CodStato.ToString("D"))
        Return _MSSqlServer.ExecuteScalar(Sql, _DBConn)
    End Function

    ''' <summary>
    ''' Always limits the sum to Definitivo and Valido rows. Filter is appended as-is after AND, so
    ''' it must be a valid condition on viewScontrino columns.
    ''' </summary>
    Public Function ComputeTotal(ByVal Filter As String) As Decimal
        Dim Sql As String = String.Format("SELECT ISNULL(SUM(Totale), 0) FROM viewScontrino WHERE CodTipo = {0:D} AND CodStato = {1:D}", Enumerati.Scontrini_Tipo.Definitivo, Enumerati.Scontrini_Stato.Valido)
        If Not String.IsNullOrEmpty(Filter) Then Sql = Sql & " AND " & Filter
        Return _MSSqlServer.ExecuteScalar(Sql, _DBConn)
    End Function

    ''' <summary>
    ''' Counts distinct non-empty detail codes among rows with CodTipo 1 and CodStato 1. Filter,
    ''' when given, narrows this to the headers it selects in viewScontrino.
    ''' </summary>
    Public Function ComputeArtNumber(ByVal Filter As String) As Integer
        Dim Sql As String = "SELECT COUNT(DISTINCT ScontrinoDettaglio.Codice) FROM ScontrinoDettaglio WHERE ScontrinoDettaglio.Codice <> '' AND ScontrinoDettaglio.CodTipo = 1 AND ScontrinoDettaglio.CodStato = 1"
        If Not String.IsNullOrEmpty(Filter) Then Sql = String.Format("{0} AND IDScontrino IN (SELECT IDScontrino FROM viewScontrino WHERE {1})", Sql, Filter)
        Return _MSSqlServer.ExecuteScalar(Sql, _DBConn)
    End Function

    ''' <summary>
    ''' Takes the latest Inizio among rows with CodTipo 9998. When the query gives Nothing, it
    ''' returns the same 1900 date that SetDefault uses.
    ''' </summary>
    Public Function GetDataUltimaChiusuraSerale() As Date
        Dim lastValue As Object = _MSSqlServer.ExecuteScalar("SELECT TOP 1 Inizio FROM Scontrino WHERE CodTipo = 9998 ORDER BY Inizio DESC", _DBConn)
        Return If(lastValue Is Nothing, New Date(1900, 1, 1), CDate(lastValue))
    End Function

    Public Sub SetExportFlag(ByVal IDScontrino As Long)
        _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE Scontrino SET FLEsportato = 1 WHERE IDScontrino = {0}", IDScontrino), _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Flags every row of that calendar day, across all points of sale, from midnight to 23:59:59.
    ''' </summary>
    Public Sub SetExportFlag(ByVal Data As Date)
        Dim CmdSql As String = String.Format("UPDATE Scontrino SET FLEsportato = 1 WHERE Inizio BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd} 23:59:59'", Data, Data)
        _MSSqlServer.ExecuteNonQuery(CmdSql, _DBConn, 30)
    End Sub

    Public Sub SetExportFlagContabilita(ByVal Data As Date)
        Dim CmdSql As String = String.Format("UPDATE Scontrino SET FLEsportatoC = 1 WHERE Inizio BETWEEN '{0:yyyyMMdd}' AND '{1:yyyyMMdd} 23:59:59'", Data, Data)
        _MSSqlServer.ExecuteNonQuery(CmdSql, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Works like the date-only overload, but limited to one point of sale.
    ''' </summary>
    Public Sub SetExportFlagContabilita(ByVal IDPV As Integer, ByVal Data As Date)
        Dim CmdSql As String = String.Format("UPDATE Scontrino SET FLEsportatoC = 1 WHERE IDPV = {0} AND Inizio BETWEEN '{1:yyyyMMdd}' AND '{2:yyyyMMdd} 23:59:59'", IDPV, Data, Data)
        _MSSqlServer.ExecuteNonQuery(CmdSql, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Lists the distinct days that still have unexported rows, as yyyyMMdd strings produced by
    ''' style 112. Because of that layout, sorting the text also sorts the days in time order.
    ''' </summary>
    Public Function DateToExport(ByVal IDPV As Integer) As String()
        ' Starts as an empty array whose upper bound is -1, so the first ReDim gives it one
        ' element.
        Dim newArray = New String() {}

        Dim SQLText As String = String.Format("WITH tmp AS (SELECT DISTINCT CONVERT(CHAR(8), Inizio, 112) AS Data FROM Scontrino WHERE IDPV = {0} AND FLEsportato = 0) SELECT Data FROM tmp ORDER BY Data", IDPV)
        Using objReader As SqlDataReader = _MSSqlServer.ExecuteReader(SQLText, _DBConn, CommandBehavior.SingleResult, 360)
            Do While objReader.Read

                ' Grows the array by one slot for each row read, copying its contents each time.
                ReDim Preserve newArray(newArray.GetUpperBound(0) + 1)
                newArray(newArray.GetUpperBound(0)) = objReader("Data").ToString

            Loop
        End Using

        Return newArray
    End Function

    Public Function DateToExportContabilita(ByVal IDPV As Integer) As Collection(Of Date)
        Dim retValue As Collection(Of Date) = New Collection(Of Date)
        ' Casts each yyyyMMdd day back to smalldatetime, so every returned Date is midnight of a
        ' day that still has FLEsportatoC = 0.
        Dim SQLText As String = String.Format("WITH tmp AS (SELECT DISTINCT CONVERT(CHAR(8), Inizio, 112) AS Data FROM Scontrino WHERE IDPV = {0} AND FLEsportatoC = 0) SELECT CAST([Data] AS smalldatetime) AS [Data] FROM tmp ORDER BY Data", IDPV)
        Using objReader As SqlDataReader = _MSSqlServer.ExecuteReader(SQLText, _DBConn, CommandBehavior.SingleResult, 360)
            Do While objReader.Read
                retValue.Add(CDate(objReader("Data")))
            Loop
        End Using
        Return retValue
    End Function

    ''' <summary>
    ''' Both branches set CodStato 2 and Elaborato 0 on the header row, and afterwards every detail
    ''' row is set to CodStato 2. The AnnullaTelematico branch also sets CodTipo 6.
    ''' </summary>
    Public Sub SetStatoAnullato(ByVal IDScontrino As Long, Optional AnnullaTelematico As Boolean = False)
        If AnnullaTelematico Then
            _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE Scontrino SET CodTipo = 6, CodStato = 2, Elaborato = 0 WHERE IDScontrino = {0}", IDScontrino), _DBConn, 30)
            ' Runs before the detail update below, so it removes only the detail rows that were
            ' already at CodStato 2. If it ran afterwards, it would delete every detail row.
            _MSSqlServer.ExecuteNonQuery(String.Format("DELETE FROM ScontrinoDettaglio WHERE IDScontrino = {0} AND CodStato = 2", IDScontrino), _DBConn, 30)
        Else
            _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE Scontrino SET CodStato = 2, Elaborato = 0 WHERE IDScontrino = {0}", IDScontrino), _DBConn, 30)
        End If
        _MSSqlServer.ExecuteNonQuery(String.Format("UPDATE ScontrinoDettaglio SET CodStato = 2 WHERE IDScontrino = {0}", IDScontrino), _DBConn, 30)
    End Sub

    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        ' Gives the base class the table name, the view name and the key column name.
        MyBase.New(DBParams, "Scontrino", "viewScontrino", "IDScontrino", {"IDScontrino"})
    End Sub

#Region "Types"

    ''' <summary>
    ''' Scontrino is a value type, so methods that fill it take it ByRef.
    ''' </summary>
    Public Structure Scontrino

        Public ID As Long
        Public CodTipo As Enumerati.Scontrini_Tipo
        Public CodStato As Enumerati.Scontrini_Stato
        Public IDPV As Integer
        Public IDRegCassa As Integer
        Public IDOperatoreRegCassa As Integer
        Public CodTessera As String
        Public CodClienteFatt As String
        Public Inizio As Date
        Public Fine As Date
        Public NumTransazione As Integer
        Public NumFiscale As Integer
        Public Totale As Decimal
        Public Resto As Decimal
        Public NumPezzi As Integer
        Public Elaborato As Boolean
        Public TimeStamp As Object

        ''' <summary>
        ''' These code columns are filled only by GetItem from the view; AddItem and UpdItem do not
        ''' send them.
        ''' </summary>
        Public CodPV As String
        Public CodRegCassa As String
        Public CodOperatoreRegCassa As String

        ''' <summary>
        ''' The -1 IDs and the 1900 dates mark fields that have not been read or assigned yet.
        ''' </summary>
        Public Sub SetDefault()
            ID = -1
            CodTipo = Enumerati.Scontrini_Tipo.Definitivo
            CodStato = Enumerati.Scontrini_Stato.Valido
            IDPV = -1
            IDRegCassa = -1
            IDOperatoreRegCassa = -1
            CodTessera = String.Empty
            CodClienteFatt = String.Empty
            Inizio = New Date(1900, 1, 1)
            Fine = New Date(1900, 1, 1)
            NumTransazione = 0
            NumFiscale = 0
            Totale = 0
            Resto = 0
            NumPezzi = 0
            Elaborato = False
            TimeStamp = Nothing
            CodPV = String.Empty
            CodRegCassa = String.Empty
            CodOperatoreRegCassa = String.Empty
        End Sub

    End Structure

#End Region

End Class
