' Reads and writes inventory headers for a point of sale. Lookups build SQL text with
' String.Format against the Inventario table or viewInventario, while inserts, updates and deletes
' go through stored procedures that return the new ID and the row timestamp. SetDefault fills the
' Inventario structure with sentinel values (-1 IDs, 1/1/1900 dates), and CheckItem later treats
' those values as missing. A caller checks an item with CheckItem and CheckDataInventario before
' AddItem or UpdItem, and must keep the TimeStamp that each write returns for the next UpdItem or
' DelItem on that item.
Imports Sydadex.Base.Enumerati
Imports Sydadex.Shared 
Imports Sydadex.Shared.Log
Imports Sydadex.DB
Imports Sydadex.DB.SqlServer.MSSqlServer
Imports System.Data.Sql
Imports System.Data.SqlClient


Public Class Inventari
    Inherits Sydadex.Anag.AnagBaseItemWithInt64ID

    ''' <summary>
    ''' One inventory header. CodPV, DescrPV, NumArt and ValoreTotale come only from viewInventario
    ''' in GetItem, and AddItem and UpdItem never send them.
    ''' </summary>
    Public Structure Inventario
        Public ID As Int64
        Public IDPV As Integer
        Public CodTipo As Inventario_Tipo
        Public CodStato As Inventario_Stato
        Public Numero As Integer
        Public Data As Date
        Public IDUtenteAtt As Integer
        Public DataAtt As Date
        Public Nota As String
        Public TimeStamp As Object
        Public CodPV As String
        Public DescrPV As String
        Public NumArt As Integer
        Public ValoreTotale As Decimal

        ''' <summary>
        ''' IDPV -1 and Data 1/1/1900 mean not chosen, as CheckItem tests. ID -1 marks an item not
        ''' yet stored, which CheckUniqueItem relies on.
        ''' </summary>
        Public Sub SetDefault()

            ID = -1
            IDPV = -1
            CodTipo = Inventario_Tipo.Totalinv
            CodStato = Inventario_Stato.Elaborazione
            Numero = -1
            Data = #1/1/1900#
            IDUtenteAtt = -1
            DataAtt = #1/1/1900#
            Nota = System.String.Empty
            TimeStamp = Nothing

            CodPV = System.String.Empty
            DescrPV = System.String.Empty
            NumArt = 0
            ValoreTotale = 0

        End Sub
    End Structure

    Public Enum CheckItemResult
        OK
        TipoObbligatorio
        DataObbligatoria
        PuntoVenditaObbligatorio
        DocumentoDuplicato
    End Enum

    ''' <summary>
    ''' True when no other inventory has the same IDPV, Numero and Data. For ItemID 42, IDPV 3 and
    ''' Numero 7 the filter reads IDInventario &lt;&gt; 42 AND IDPV = 3 AND Numero = 7 AND Data =
    ''' followed by the date as a quoted yyyyMMdd literal. With ItemID -1 that first clause is left
    ''' out, because a new item has no row of its own to exclude.
    ''' </summary>
    Private Function CheckUniqueItem(ItemID As Int64, IDPV As Integer, Numero As Integer, Data As Date) As Boolean

        Dim Condizione As String

        Condizione = String.Format("{0}IDPV = {1} AND Numero = {2} AND Data = '{3:yyyyMMdd}'",
                            If(ItemID = -1, String.Empty, String.Format("IDInventario <> {0} AND ", ItemID)),
                            IDPV, Numero, Data)

        Return Me.Count(Condizione) = 0

    End Function

    Public Function GetNumero(IDInventario As Int64) As Integer

        Dim SQL As String

        SQL = String.Format("SELECT Numero FROM Inventario WHERE IDInventario = {0}", IDInventario)

        Return CInt(_MSSqlServer.ExecuteScalar(SQL, _DBConn))

    End Function

    ''' <summary>
    ''' Finds an inventory by point of sale, number and date. It returns -1, the same sentinel
    ''' SetDefault uses for an unsaved ID, when no row matches or the value is NULL.
    ''' </summary>
    Public Function GetItemID(IDPV As Integer, Numero As Integer, Data As Date) As Int64

        Dim SQL As String
        Dim Obj As Object

        SQL = String.Format("SELECT IDInventario FROM Inventario WHERE IDPV = {0} AND Numero = '{1}' AND Data = '{2:yyyyMMdd}'",
                                IDPV, Numero, Data)

        Obj = _MSSqlServer.ExecuteScalar(SQL, _DBConn)

        If Obj IsNot Nothing AndAlso Not IsDBNull(Obj) Then

            Return CLng(Obj)

        End If

        Return -1

    End Function

    ''' <summary>
    ''' Reads from viewInventario, so the joined fields such as CodPV and ValoreTotale are filled
    ''' too. When no row matches, the item keeps its SetDefault values and ID stays -1.
    ''' </summary>
    Public Function GetItem(IDInventario As Int64) As Inventario

        Dim SQL As String
        Dim Riga As SqlDataReader
        Dim Item As Inventario

        SQL = String.Format("SELECT * FROM viewInventario WHERE IDInventario = {0}", IDInventario)

        Riga = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleResult)

        Item = New Inventario
        Item.SetDefault()

        If Riga.Read Then

            Item.ID = CLng(Riga("IDInventario"))
            Item.IDPV = CInt(Riga("IDPV"))
            Item.CodStato = CType(CShort(Riga("CodStato")), Inventario_Stato)
            Item.CodTipo = CType(CShort(Riga("CodTipo")), Inventario_Tipo)
            Item.Numero = CInt(Riga("Numero"))
            Item.Data = CDate(Riga("Data"))
            Item.IDUtenteAtt = CInt(Riga("IDUtenteAtt"))
            Item.DataAtt = CDate(Riga("DataAtt"))
            Item.Nota = Riga("Nota").ToString
            Item.TimeStamp = Riga("TimeStampCol")

            Item.CodPV = Riga("CodPV").ToString
            Item.DescrPV = Riga("DescrPV").ToString
            Item.NumArt = CInt(Riga("NumArt"))
            Item.ValoreTotale = CDec(Riga("ValoreTotale"))

        End If

        Riga.Close()

        Return Item

    End Function

    ''' <summary>
    ''' Inserts the item and writes the generated ID and timestamp back into the caller's structure,
    ''' which is why Item is ByRef. Nothing and -1 fill the two output parameters named in the
    ''' SqlDBStoredProc constructor, and ToString("D") sends each enum as its numeric text.
    ''' </summary>
    Public Sub AddItem(ByRef Item As Inventario)

        Dim SP As New SqlDBStoredProc("uspInsInventario", "@TimeStampCol", "@IDInventario")

        SP.ParamNames = {"@IDPV", "@CodTipo", "@CodStato", "@Numero", "@Data", "@IDUtenteAtt", "@DataAtt", "@Nota", "@TimeStampCol", "@IDInventario"}
        SP.ParamValues = {Item.IDPV, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.Numero, Item.Data, Item.IDUtenteAtt, Item.DataAtt, Item.Nota, Nothing, -1L}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn)

        Item.ID = CLng(SP.IDFieldValue)
        Item.TimeStamp = SP.TimeStampFieldValue

        ' A Numero of -1 is sent unchanged. The number then stored in the row is read back, so the
        ' caller sees that value instead of the sentinel.
        If Item.Numero = -1 Then

            Item.Numero = GetNumero(Item.ID)

        End If

        Log.WriteSPLog(LevelType.DEBUG, LoggerType.File, "AddItem Inventari", SP.ParamNames, SP.ParamValues)

    End Sub

    Public Sub UpdItem(ByRef Item As Inventario)

        Dim SP As New SqlDBStoredProc("uspUpdInventario", "@TimeStampCol")

        SP.ParamNames = {"@IDInventario", "@IDPV", "@CodTipo", "@CodStato", "@Numero", "@Data", "@IDUtenteAtt", "@DataAtt", "@Nota", "@OriginalTimeStampCol", "@TimeStampCol"}
        SP.ParamValues = {Item.ID, Item.IDPV, Item.CodTipo.ToString("D"), Item.CodStato.ToString("D"), Item.Numero, Item.Data, Item.IDUtenteAtt, Item.DataAtt, Item.Nota, Item.TimeStamp, Nothing}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn)

        Item.TimeStamp = SP.TimeStampFieldValue

        Log.WriteSPLog(LevelType.DEBUG, LoggerType.File, "UpdItem Inventari", SP.ParamNames, SP.ParamValues)

    End Sub

    Public Sub DelItem(ByRef Item As Inventario)

        Dim SP As New SqlDBStoredProc("uspDelInventario")

        SP.ParamNames = {"@IDInventario", "@TimeStampCol"}
        SP.ParamValues = {Item.ID, Item.TimeStamp}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn)

        Log.WriteSPLog(LevelType.DEBUG, LoggerType.File, "DelItem Inventari", SP.ParamNames, SP.ParamValues)

    End Sub

    ''' <summary>
    ''' The checks run in a fixed order (type, date, point of sale, uniqueness) and the first
    ''' failure is returned. The database is queried only after the field checks pass. An item fresh
    ''' from SetDefault stops at the type or the date check, since Data is still 1/1/1900.
    ''' </summary>
    Public Function CheckItem(ByRef Item As Inventario) As Inventari.CheckItemResult

        If Item.CodTipo = 0 Then

            Return CheckItemResult.TipoObbligatorio

        End If

        If Item.Data = #1/1/1900# Then

            Return CheckItemResult.DataObbligatoria

        End If

        If Item.IDPV = -1 Then

            Return CheckItemResult.PuntoVenditaObbligatorio

        End If

        If Not CheckUniqueItem(Item.ID, Item.IDPV, Item.Numero, Item.Data) Then

            Return CheckItemResult.DocumentoDuplicato

        End If

        Return CheckItemResult.OK

    End Function

    ''' <summary>
    ''' Passes ReturnValueCol and 60 * 60 = 3600 as extra arguments, which the other stored
    ''' procedure calls in this class leave out.
    ''' </summary>
    Public Sub Attualizza(IDInventario As Int64)

        Dim SP As New SqlDBStoredProc("uspAttualizzaInventario")

        SP.ParamNames = {"@IDInventario"}
        SP.ParamValues = {IDInventario}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, ReturnValueType.ReturnValueCol, 60 * 60)

    End Sub

    Public Enum CheckDataInvResult
        InvTotAttDataSup
        InvTotSimile
        OK
    End Enum

    ''' <summary>
    ''' The blocking test runs first and for every Tipo, so it wins over the warning. The warning
    ''' test runs only when Tipo is a total inventory.
    ''' </summary>
    Public Function CheckDataInventario(IDPV As Integer, Tipo As Inventario_Tipo, Data As Date) As CheckDataInvResult

        Dim Condizione As String

        'Se esiste un inventario Totale Attivo con data successiva blocco
        Condizione = String.Format("IDPV = {0} And CodTipo = {1:D} AND CodStato = {2:D} AND Data > '{3:yyyyMMdd}'",
                                    IDPV, Inventario_Tipo.Totalinv,
                                    Inventario_Stato.Attivo, Data)

        ' The comparison Data > is strict. An active total on the same day as Data does not block,
        ' but one dated the next day does.
        If Me.Count(Condizione) > 0 Then

            Return CheckDataInvResult.InvTotAttDataSup

        End If

        If Tipo = Inventario_Tipo.Totalinv Then

            'Se esiste un inventario Totale "attualizzato" con data + o - 14 gg rispetto a quello in oggetto, emetto warning

            Condizione = String.Format("IDPV = {0} AND CodTipo = {1:D} AND CodStato = {2:D} AND Data >= '{3:yyyyMMdd}' AND Data <= '{4:yyyyMMdd}'",
                                       IDPV, Inventario_Tipo.Totalinv,
                                       Inventario_Stato.Elaborazione, Data.AddDays(-14), Data.AddDays(14))

            ' The filter matches any total in Elaborazione state dated from 14 days before Data
            ' to 14 days after. With Data on 20 March, dates from 6 March to 3 April count.
            If Me.Count(Condizione) > 0 Then

                Return CheckDataInvResult.InvTotSimile

            End If

        End If

        Return CheckDataInvResult.OK

    End Function

    ''' <summary>
    ''' Marks the inventory as exported with a direct UPDATE, without the stored procedure, log
    ''' entry or timestamp that UpdItem uses.
    ''' </summary>
    Public Sub SetExportFlag(IDInventario As Int64)

        Dim SQL As String

        SQL = String.Format("UPDATE Inventario SET FLEsportato = 1 WHERE IDInventario = {0}", IDInventario)

        _MSSqlServer.ExecuteNonQuery(SQL, _DBConn)

    End Sub


    Public Sub UpdValAcq(IDInventario As Int64)

        Dim SP As New SqlDBStoredProc("uspAggiornaValAcqInventario")

        SP.ParamNames = {"@IDInventario"}
        SP.ParamValues = {IDInventario}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn)

    End Sub

    ''' <summary>
    ''' Gives the base class the table for writes, the view for reads, and IDInventario as both the
    ''' ID column and the key.
    ''' </summary>
    Public Sub New(DBParams As DBParams)
        MyBase.New(DBParams, "Inventario", "viewInventario", "IDInventario", {"IDInventario"})
    End Sub

End Class
