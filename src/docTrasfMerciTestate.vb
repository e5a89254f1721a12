' Stores and retrieves goods-transfer document headers in the DocTrasfMerciTestata table, each
' carried in memory as a DocTrasfMerciTestata structure. Lookups and flag updates run SQL text
' built with String.Format. Loading reads the viewDocTrasfMerciTestata view, which also supplies
' CodPVSorg, CodPVDest and IDDocVendTestataImport. Inserts, updates and deletes go through stored
' procedures, and the TimeStamp value is handed from one call to the next: AddItem and UpdItem
' store the value returned by the procedure, and UpdItem and DelItem send back the value held in
' the structure. Update and delete therefore need a structure that was last filled by GetItem,
' AddItem or UpdItem.
Imports System.Data.SqlClient
Imports Sydadex.Base
Imports Sydadex.DB.SqlServer
Imports Sydadex.Anag
Imports Sydadex.Anag.Articoli
Imports Sydadex.Shared

Public Class DocTrasfMerciTestate
    Inherits DocBaseTestata

    ''' <summary>
    ''' Finds a header by source point, number, suffix and day and returns its key, or -1 when no
    ''' row or a NULL comes back. The date is formatted as yyyyMMdd, so only the calendar day is
    ''' compared, not the time. Quotes in the suffix are doubled, so A'B is sent as 'A''B'.
    ''' </summary>
    Public Overloads Function GetItemID(ByVal IDPVSorg As Integer, ByVal Numero As Integer, ByVal Suffisso As String, ByVal Data As Date) As Long
        Dim Res As Object

        Dim SQL As String = _
            String.Format("SELECT IDDocTrasfMerciTestata FROM DocTrasfMerciTestata WHERE IDPVSorg = {0} AND Numero = {1} AND Suffisso = '{2}' AND Data = '{3:yyyyMMdd}'", _
                          IDPVSorg, _
                          Numero, _
                          Replace(Suffisso, "'", "''"), _
                          Data)
        Res = _MSSqlServer.ExecuteScalar(SQL, _DBConn)

        If (Res IsNot Nothing) AndAlso (Not IsDBNull(Res)) Then
            Return CLng(Res)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' Same lookup as the overload above, but without a suffix condition, so a header with any
    ''' suffix can match.
    ''' </summary>
    Public Overloads Function GetItemID(ByVal IDPVSorg As Integer, ByVal Numero As Integer, ByVal Data As Date) As Long
        Dim Res As Object

        Dim SQL As String = _
            String.Format("SELECT IDDocTrasfMerciTestata FROM DocTrasfMerciTestata WHERE IDPVSorg = {0} AND Numero = {1} AND Data = '{2:yyyyMMdd}'", _
                          IDPVSorg, _
                          Numero, _
                          Data)
        Res = _MSSqlServer.ExecuteScalar(SQL, _DBConn)

        If (Res IsNot Nothing) AndAlso (Not IsDBNull(Res)) Then
            Return CLng(Res)
        Else
            Return -1
        End If
    End Function

    ''' <summary>
    ''' The fields after the comment are filled only by GetItem from the view. AddItem and UpdItem
    ''' never send them.
    ''' </summary>
    Public Structure DocTrasfMerciTestata
        Public ID As Long
        Public IDPVSorg As Integer
        Public IDPVDest As Integer
        Public CodStato As Enumerati.DocTrasfMerciTestate_Stato
        Public Numero As Integer
        Public Suffisso As String
        Public Data As Date
        Public Imponibile As Decimal
        Public Imposta As Decimal
        Public NumColli As Integer
        Public IsDocRif As Boolean
        Public WSID As String
        Public Nota As String
        ''' <summary>
        ''' Holds the TimeStampCol value exactly as read or as returned by a procedure. Nothing
        ''' means no value has been loaded yet.
        ''' </summary>
        Public TimeStamp As Object

        ' campi aggiuntivi che non fanno parte della tabella principale
        Public CodPVSorg As String
        Public CodPVDest As String
        Public IDDocVendTestataImport As Long

        ''' <summary>
        ''' The value -1 marks a key or number as unset. CheckItem rejects -1 for either point, and
        ''' AddItem reads the number back when Numero is -1. Data keeps the current time as well as
        ''' the date.
        ''' </summary>
        Public Sub SetDefault()
            Me.ID = -1
            Me.IDPVSorg = -1
            Me.IDPVDest = -1
            Me.CodStato = 999 ' inesistente di proposito
            Me.Numero = -1
            Me.Suffisso = String.Empty
            Me.Data = Now()
            Me.Imponibile = 0
            Me.Imposta = 0
            Me.NumColli = 0
            Me.IsDocRif = False
            Me.WSID = String.Empty
            Me.Nota = String.Empty
            Me.TimeStamp = Nothing
            Me.CodPVSorg = String.Empty
            Me.CodPVDest = String.Empty
            Me.IDDocVendTestataImport = -1
        End Sub
    End Structure

    ''' <summary>
    ''' Returns the header with the given key, or the SetDefault values (ID = -1) when the view has
    ''' no such row, so callers can test ID to tell the two apart.
    ''' </summary>
    Public Overloads Function GetItem(ByVal IDDocTrasfMerciTestata As Long) As DocTrasfMerciTestata
        Dim DR As SqlDataReader
        Dim Res As DocTrasfMerciTestata

        Dim SQL As String = _
            String.Format("SELECT * FROM viewDocTrasfMerciTestata WHERE IDDocTrasfMerciTestata = {0}", _
                            IDDocTrasfMerciTestata)
        DR = _MSSqlServer.ExecuteReader(SQL, _DBConn, CommandBehavior.SingleRow Or CommandBehavior.SingleResult, 360)

        Res = New DocTrasfMerciTestata
        Res.SetDefault()
        Try
            ' Text columns use ToString, so a NULL becomes an empty string. The numeric, date and
            ' flag columns go through CLng, CInt, CShort, CDate, CDec and CBool, which need
            ' non-NULL values.
            If DR.Read Then
                Res.ID = CLng(DR("IDDocTrasfMerciTestata"))
                Res.IDPVSorg = CInt(DR("IDPVSorg"))
                Res.IDPVDest = CInt(DR("IDPVDest"))
                Res.CodStato = CShort(DR("CodStato"))
                Res.Numero = CInt(DR("Numero"))
                Res.Suffisso = DR("Suffisso").ToString
                Res.Data = CDate(DR("Data"))
                Res.Imponibile = CDec(DR("Imponibile"))
                Res.Imposta = CDec(DR("Imposta"))
                Res.NumColli = CInt(DR("NumColli"))
                Res.IsDocRif = CBool(DR("FLIsDocRif"))
                Res.WSID = DR("WSID").ToString
                Res.Nota = DR("Nota").ToString
                Res.TimeStamp = DR("TimeStampCol")
                Res.CodPVSorg = DR("CodPVSorg").ToString
                Res.CodPVDest = DR("CodPVDest").ToString
                Res.IDDocVendTestataImport = CLng(DR("IDDocVendTestataImport"))
            End If
        Finally
            ' Runs in Finally so the reader is released even when a conversion above throws.
            DR.Close()
        End Try

        Return Res
    End Function

    ''' <summary>
    ''' Inserts the header, then writes the new key and timestamp back into the caller's structure,
    ''' which is why it is ByRef. ParamNames and ParamValues are parallel arrays, so their order
    ''' must match. The trailing Nothing and -1L fill the two output parameters that were named when
    ''' SP was built. CodStato is sent as its numeric text, so a value of 2 goes out as "2".
    ''' </summary>
    Public Overloads Sub AddItem(ByRef Item As DocTrasfMerciTestata)
        Dim SP As MSSqlServer.SqlDBStoredProc

        SP = New MSSqlServer.SqlDBStoredProc("uspInsDocTrasfMerciTestata", "@TimeStampCol", "@IDDocTrasfMerciTestata")
        SP.ParamNames = New String() {"@IDPVSorg", _
                                      "@IDPVDest", _
                                      "@CodStato", _
                                      "@Numero", _
                                      "@Suffisso", _
                                      "@Data", _
                                      "@Imponibile", _
                                      "@Imposta", _
                                      "@NumColli", _
                                      "@FLIsDocRif", _
                                      "@WSID", _
                                      "@Nota", _
                                      "@TimeStampCol", _
                                      "@IDDocTrasfMerciTestata"}
        SP.ParamValues = New Object() {Item.IDPVSorg, _
                                       Item.IDPVDest, _
                                       Item.CodStato.ToString("D"), _
                                       Item.Numero, _
                                       Item.Suffisso, _
                                       Item.Data, _
                                       Item.Imponibile, _
                                       Item.Imposta, _
                                       Item.NumColli, _
                                       Item.IsDocRif, _
                                       Item.WSID, _
                                       Item.Nota, _
                                       Nothing, _
                                       -1L}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, , 360)

        ' Copies back the values of the output parameters named in the SqlDBStoredProc
        ' constructor: the key and the timestamp.
        Item.ID = SP.IDFieldValue
        Item.TimeStamp = SP.TimeStampFieldValue

        [Shared].Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Default, "DocTrasfMerciTestate AddItem", SP.ParamNames, SP.ParamValues)

        ' If the caller left Numero at -1, as SetDefault and GetItemTemplate do, the number stored
        ' for the new row is reread by key.
        If Item.Numero = -1 Then
            Item.Numero = GetNumero(Item.ID)
        End If

    End Sub

    Public Overloads Sub UpdItem(ByRef Item As DocTrasfMerciTestata)
        Dim SP As MSSqlServer.SqlDBStoredProc

        SP = New MSSqlServer.SqlDBStoredProc("uspUpdDocTrasfMerciTestata", "@TimeStampCol")
        SP.ParamNames = New String() {"@IDDocTrasfMerciTestata", _
                                      "@IDPVSorg", _
                                      "@IDPVDest", _
                                      "@CodStato", _
                                      "@Numero", _
                                      "@Suffisso", _
                                      "@Data", _
                                      "@Imponibile", _
                                      "@Imposta", _
                                      "@NumColli", _
                                      "@FLIsDocRif", _
                                      "@Nota", _
                                      "@OriginalTimeStampCol", _
                                      "@TimeStampCol"}
        SP.ParamValues = New Object() {Item.ID, _
                                       Item.IDPVSorg, _
                                       Item.IDPVDest, _
                                       Item.CodStato.ToString("D"), _
                                       Item.Numero, _
                                       Item.Suffisso, _
                                       Item.Data, _
                                       Item.Imponibile, _
                                       Item.Imposta, _
                                       Item.NumColli, _
                                       Item.IsDocRif, _
                                       Item.Nota, _
                                       Item.TimeStamp, _
                                       Nothing}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, , 360)

        [Shared].Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Default, "DocTrasfMerciTestate UpdItem", SP.ParamNames, SP.ParamValues)

        ' Storing the returned value lets a later UpdItem or DelItem on the same structure send
        ' the current timestamp.
        Item.TimeStamp = SP.TimeStampFieldValue
    End Sub

    ''' <summary>
    ''' Sends only the key and the held timestamp. Nothing is read back, so the structure is passed
    ''' ByVal.
    ''' </summary>
    Public Overloads Sub DelItem(ByVal Item As DocTrasfMerciTestata)
        Dim SP As MSSqlServer.SqlDBStoredProc

        SP = New MSSqlServer.SqlDBStoredProc("uspDelDocTrasfMerciTestata")
        SP.ParamNames = New String() {"@IDDocTrasfMerciTestata", _
                                      "@TimeStampCol"}
        SP.ParamValues = New Object() {Item.ID, Item.TimeStamp}

        _MSSqlServer.ExecStoredProcedure(SP, _DBConn, , 360)

        [Shared].Log.WriteSPLog(Log.LevelType.Info, Log.LoggerType.Default, "DocTrasfMerciTestate DelItem", SP.ParamNames, SP.ParamValues)
    End Sub

    ''' <summary>
    ''' Builds a starting point for a new header from an existing one. Points, suffix, amounts,
    ''' NumColli and WSID are kept, while status, number, reference flag, note and timestamp are
    ''' reset and the date becomes today at midnight. ID still holds the template's key, but AddItem
    ''' does not send ID and overwrites it. A missing template yields the GetItem defaults with
    ''' these resets applied.
    ''' </summary>
    Public Overloads Function GetItemTemplate(ByVal IDDocTestataTemplate As Long) As DocTrasfMerciTestata
        Dim Res As DocTrasfMerciTestata

        Res = GetItem(IDDocTestataTemplate)
        With Res
            .CodStato = 999
            .Numero = -1
            .Data = Now.Date
            .IsDocRif = False
            ' azzero nota
            .Nota = String.Empty
            ' azzera timestamp
            .TimeStamp = Nothing
        End With

        Return Res
    End Function

    ''' <summary>
    ''' Checks run in order and the first failure is returned. For example, IDPVSorg = 5 and
    ''' IDPVDest = 5 passes the date and -1 checks and returns InvalidIDPVs. A date of 1/1/1900
    ''' counts as missing. Item is not modified here.
    ''' </summary>
    Public Overloads Function CheckItem(ByRef Item As DocTrasfMerciTestata) As Enumerati.DocTrasfMerciTestate_CheckItemResult
        ' controlla la data
        If Item.Data = #1/1/1900# Then
            Return Enumerati.DocTrasfMerciTestate_CheckItemResult.InvalidData
        End If

        ' controlla che ci siano punti vendita
        If Item.IDPVSorg = -1 Then
            Return Enumerati.DocTrasfMerciTestate_CheckItemResult.InvalidIDPVSorg
        End If
        If Item.IDPVDest = -1 Then
            Return Enumerati.DocTrasfMerciTestate_CheckItemResult.InvalidIDPVDest
        End If
        If Item.IDPVSorg = Item.IDPVDest Then
            Return Enumerati.DocTrasfMerciTestate_CheckItemResult.InvalidIDPVs
        End If
        ' controlla che i due P.V. non siano entrambi magazzini esterni
        Using DBPVendite As New PuntiVendita(_DBParams)
            ' Because of AndAlso, the destination is queried only when the source is an external
            ' warehouse. Using disposes DBPVendite even on the early Return.
            If DBPVendite.IsMagEsterno(Item.IDPVSorg) AndAlso DBPVendite.IsMagEsterno(Item.IDPVDest) Then
                Return Enumerati.DocTrasfMerciTestate_CheckItemResult.NoMagEsterni
            End If
        End Using

        Return Enumerati.DocTrasfMerciTestate_CheckItemResult.OK
    End Function

    ''' <summary>
    ''' Sets the reference flag only when it is still 0, so the call returns True just once per
    ''' header. A repeat call, or an unknown key, returns False because no row changes.
    ''' </summary>
    Public Function CheckDocRif(ByVal IDDocTrasfMerciTestata As Long) As Boolean
        Dim SQL As String

        SQL = String.Format("UPDATE DocTrasfMerciTestata SET FLIsDocRif = 1 WHERE IDDocTrasfMerciTestata = {0} AND FLIsDocRif = 0", _
                            IDDocTrasfMerciTestata)
        Return _MSSqlServer.ExecuteNonQuery(SQL, _DBConn, 30) > 0
    End Function

    ''' <summary>
    ''' Marks each header as exported with a separate UPDATE per key. A Nothing or empty array does
    ''' nothing, and a duplicate key is simply updated twice. If a later statement throws, the keys
    ''' already processed stay flagged.
    ''' </summary>
    Public Overloads Sub SetExportFlag(ByVal IDsDocTrasfMerciTestata() As Long)
        Dim SQL As String

        If (IDsDocTrasfMerciTestata Is Nothing) OrElse (IDsDocTrasfMerciTestata.Length = 0) Then Exit Sub

        ' Each loop pass fills {0} with one ID.
        SQL = "UPDATE DocTrasfMerciTestata SET FLEsportato = 1 WHERE IDDocTrasfMerciTestata = {0}"
        For I As Integer = 0 To IDsDocTrasfMerciTestata.GetUpperBound(0)
            _MSSqlServer.ExecuteNonQuery(String.Format(SQL, IDsDocTrasfMerciTestata(I)), _DBConn, 30)
        Next
    End Sub

    ''' <summary>
    ''' Single-key form of the export flag update.
    ''' </summary>
    Public Overloads Sub SetExportFlag(ByVal IDDocTrasfMerciTestata As Long)
        Dim SQL As String

        SQL = String.Format("UPDATE DocTrasfMerciTestata SET FLEsportato = 1 WHERE IDDocTrasfMerciTestata = {0}", _
                            IDDocTrasfMerciTestata)
        _MSSqlServer.ExecuteNonQuery(SQL, _DBConn, 30)
    End Sub

    ''' <summary>
    ''' Converts a DataRow into a structure. Negative keys and numbers are normalised to -1, so a
    ''' row with Numero = -7 is treated like an unnumbered one, and AddItem will read its number
    ''' back. Suffix and note are trimmed. WSID and the view-only fields keep their defaults, and
    ''' TimeStamp is Nothing.
    ''' </summary>
    Public Overloads Function DataRow2Item(ByVal ItemRow As DataRow) As DocTrasfMerciTestata
        Dim Res As DocTrasfMerciTestata

        Res = New DocTrasfMerciTestata
        Res.SetDefault()
        Res.ID = CLng(ItemRow("IDDocTrasfMerciTestata"))
        If Res.ID < 0 Then Res.ID = -1
        Res.IDPVSorg = CInt(ItemRow("IDPVSorg"))
        Res.IDPVDest = CInt(ItemRow("IDPVDest"))
        Res.CodStato = CShort(ItemRow("CodStato"))
        Res.Numero = CInt(ItemRow("Numero"))
        If Res.Numero < 0 Then Res.Numero = -1
        Res.Suffisso = ItemRow("Suffisso").ToString.Trim
        Res.Data = CDate(ItemRow("Data"))
        Res.Imponibile = CDec(ItemRow("Imponibile"))
        Res.Imposta = CDec(ItemRow("Imposta"))
        Res.IsDocRif = CBool(ItemRow("FLIsDocRif"))
        Res.NumColli = CInt(ItemRow("NumColli"))
        Res.Nota = ItemRow("Nota").ToString.Trim
        Res.TimeStamp = Nothing

        Return Res
    End Function

    ''' <summary>
    ''' Passes the table, view, key column, number column, WSID column and key-column list to
    ''' DocBaseTestata.
    ''' </summary>
    Public Sub New(ByVal DBParams As MSSqlServer.DBParams)
        MyBase.New(DBParams, "DocTrasfMerciTestata", "viewDocTrasfMerciTestata", _
                   "IDDocTrasfMerciTestata", _
                   "Numero", _
                   "WSID", _
                   New String() {"IDDocTrasfMerciTestata"})
    End Sub

End Class
