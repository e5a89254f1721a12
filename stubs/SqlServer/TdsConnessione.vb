' Stand-in for SQL Server (not the real server): one TDS client connection.
Imports System.IO
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>Serves one client: pre-login, login, SQL batches, RPC calls and attentions.</summary>
Friend Class TdsConnessione
	Implements IDisposable

	Private ReadOnly _Client As TcpClient
	Private ReadOnly _Stream As NetworkStream
	Private ReadOnly _Sessione As EngineSession
	Private _PacketSize As Integer = 4096
	Private _PacketId As Integer
	Private _Chiusa As Integer

	Private Shared ReadOnly _Token As New Regex("'(?:[^']|'')*'|\[[^\]]*\]|--[^\n]*|/\*[\s\S]*?\*/|@@?\w+")

	Public Sub New(Client As TcpClient, Sessione As EngineSession)
		_Client = Client
		_Stream = Client.GetStream()
		_Sessione = Sessione
	End Sub

#Region "Ciclo"
	Public Sub Esegui()
		Try
			Do
				Dim tipo As Byte
				Dim dati = LeggiMessaggio(tipo)
				Using ms As New MemoryStream, w As New BinaryWriter(ms)
					Try
						Select Case tipo
							Case &H12 : PreLogin(w)
							Case &H10 : Login(dati, w)
							Case 1 : Batch(dati, w)
							Case 3 : Rpc(dati, w)
							Case 6 : Done(w, &HFD, &H20, 0, 0)
							Case Else : Throw New EngineException("TDS packet type " & tipo & " is not supported by the SQL Server stand-in")
						End Select
					Catch ex As Exception
						ms.SetLength(0)
						Errore(w, ex)
					End Try
					Invia(ms.ToArray())
				End Using
			Loop
		Catch
			' client gone or connection closed
		Finally
			Dispose()
		End Try
	End Sub

	Private Function LeggiMessaggio(ByRef Tipo As Byte) As Byte()
		Using ms As New MemoryStream
			Dim h(7) As Byte
			Do
				_Stream.ReadExactly(h, 0, 8)
				Tipo = h(0)
				Dim n = (CInt(h(2)) << 8 Or h(3)) - 8
				Dim b(n - 1) As Byte
				_Stream.ReadExactly(b, 0, n)
				ms.Write(b, 0, n)
			Loop Until (h(1) And 1) <> 0
			Return ms.ToArray()
		End Using
	End Function

	''' <summary>Sends a reply as packets of the negotiated size, EOM on the last.</summary>
	Private Sub Invia(Dati As Byte())
		Dim pos = 0
		Do
			Dim n = Math.Min(_PacketSize - 8, Dati.Length - pos)
			Dim p(n + 7) As Byte
			p(0) = 4
			p(1) = If(pos + n >= Dati.Length, 1, 0)
			p(2) = CByte((n + 8) >> 8)
			p(3) = CByte((n + 8) And &HFF)
			p(5) = 51
			p(6) = CByte(_PacketId And &HFF)
			_PacketId += 1
			Array.Copy(Dati, pos, p, 8, n)
			_Stream.Write(p, 0, p.Length)
			pos += n
		Loop While pos < Dati.Length
	End Sub
#End Region

#Region "Richieste"
	''' <summary>
	''' Encryption is announced as not supported and no TLS handshake follows, unlike real SQL
	''' Server, so a client that requires encryption cannot connect.
	''' </summary>
	Private Sub PreLogin(w As BinaryWriter)
		' VERSION, ENCRYPTION = NOT_SUP, INSTOPT, THREADID, MARS
		w.Write(New Byte() {0, 0, 26, 0, 6, 1, 0, 32, 0, 1, 2, 0, 33, 0, 1, 3, 0, 34, 0, 4, 4, 0, 38, 0, 1, &HFF,
							15, 0, 7, &HD0, 0, 0, 2, 0, 0, 0, 0, 0, 0})
	End Sub

	''' <summary>
	''' The user name and password in the login record are never read, so every login succeeds,
	''' whereas real SQL Server authenticates it and rejects an unknown database.
	''' </summary>
	Private Sub Login(d As Byte(), w As BinaryWriter)
		Dim richiesta = BitConverter.ToInt32(d, 8)
		Dim database = Encoding.Unicode.GetString(d, BitConverter.ToUInt16(d, 68), BitConverter.ToUInt16(d, 70) * 2)
		If database = "" Then database = "master"
		EnvChange(w, 1, BVar(database), BVar("master"))
		EnvChange(w, 7, New Byte() {5}.Concat(Collazione).ToArray(), New Byte() {0})
		ConLunghezza(w, &HAD, Sub(b)
								  b.Write(CByte(1))
								  b.Write(New Byte() {&H74, 0, 0, 4})
								  b.Write(BVar("SQL Server stand-in"))
								  b.Write(New Byte() {15, 0, 7, &HD0})
							  End Sub)
		_PacketSize = If(richiesta < 512 OrElse richiesta > 32767, 4096, richiesta)
		EnvChange(w, 4, BVar(_PacketSize.ToString()), BVar("4096"))
		Done(w, &HFD, 0, 0, 0)
	End Sub

	Private Sub Batch(d As Byte(), w As BinaryWriter)
		' The ALL_HEADERS block is skipped unread, so a transaction descriptor sent by the client
		' has no effect, unlike on real SQL Server.
		Dim h = BitConverter.ToInt32(d, 0)
		Risultati(w, _Sessione.ExecuteBatch(Encoding.Unicode.GetString(d, h, d.Length - h)), &HFD)
		Done(w, &HFD, 0, 0, 0)
	End Sub

	''' <summary>A stored procedure by name (sp_executesql runs its text with the values in place).</summary>
	Private Sub Rpc(d As Byte(), w As BinaryWriter)
		Dim r As New BinaryReader(New MemoryStream(d))
		r.BaseStream.Position = BitConverter.ToInt32(d, 0)
		Dim n = r.ReadUInt16()
		' Only procedure ID 10 is recognised, and any other well-known ID, such as sp_prepare,
		' becomes the name ?, which real SQL Server would execute.
		Dim nome = If(n = &HFFFF, If(r.ReadUInt16() = 10, "sp_executesql", "?"), Encoding.Unicode.GetString(r.ReadBytes(n * 2)))
		nome = nome.Replace("[", "").Replace("]", "")
		If nome.StartsWith("dbo.", StringComparison.OrdinalIgnoreCase) Then nome = nome.Substring(4)
		r.ReadUInt16()
		Dim parametri As New List(Of EngineParam), tipi As New List(Of TdsTipo)
		While r.BaseStream.Position < d.Length AndAlso d(CInt(r.BaseStream.Position)) < &HFE
			Dim p As New EngineParam With {.Name = Encoding.Unicode.GetString(r.ReadBytes(r.ReadByte() * 2))}
			p.IsOutput = (r.ReadByte() And 1) <> 0
			Dim t = LeggiTipo(r)
			p.Value = LeggiValore(r, t)
			parametri.Add(p)
			tipi.Add(t)
		End While
		If nome.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) Then
			Dim valori = parametri.Skip(2).ToDictionary(Function(p) p.Name, Function(p) p.Value, StringComparer.OrdinalIgnoreCase)
			' Values are pasted into the text as literals and the parameter definitions are
			' ignored, whereas real SQL Server binds them as typed parameters.
			Dim sql = _Token.Replace(CStr(parametri(0).Value), Function(m) If(valori.ContainsKey(m.Value), Letterale(valori(m.Value)), m.Value))
			Risultati(w, _Sessione.ExecuteBatch(sql), &HFF)
			w.Write(CByte(&H79))
			w.Write(0I)
		Else
			Dim pr = _Sessione.ExecuteProc(nome, parametri)
			Risultati(w, pr.Results, &HFF)
			w.Write(CByte(&H79))
			w.Write(pr.ReturnValue)
			For i = 0 To parametri.Count - 1
				If Not parametri(i).IsOutput Then Continue For
				Dim v As Object = Nothing
				If Not pr.Outputs.TryGetValue(parametri(i).Name, v) Then v = parametri(i).Value
				w.Write(CByte(&HAC))
				w.Write(CUShort(i))
				w.Write(BVar(parametri(i).Name))
				w.Write(CByte(1))
				w.Write(0I)
				w.Write(CUShort(1))
				ScriviTipo(w, tipi(i))
				ScriviValore(w, tipi(i), v)
			Next
		End If
		Done(w, &HFE, 0, 0, 0)
	End Sub
#End Region

#Region "Token"
	''' <summary>Result sets (COLMETADATA, ROW, DONE) and row counts, each closed by a DONE of the given token with MORE.</summary>
	Private Sub Risultati(w As BinaryWriter, Lista As List(Of EngineResult), TokenDone As Byte)
		For Each ris In Lista
			If ris.Columns Is Nothing Then
				If ris.RowCount >= 0 Then Done(w, TokenDone, &H11, &HC3, ris.RowCount)
				Continue For
			End If
			Dim tipi = ris.Columns.Select(Function(c, i) DaColonna(c, ris.Rows, i)).ToArray()
			w.Write(CByte(&H81))
			w.Write(CUShort(tipi.Length))
			For i = 0 To tipi.Length - 1
				w.Write(tipi(i).UserType)
				w.Write(CUShort(1))
				ScriviTipo(w, tipi(i))
				w.Write(BVar(If(ris.Columns(i).Name, "")))
			Next
			For Each riga In ris.Rows
				w.Write(CByte(&HD1))
				For i = 0 To tipi.Length - 1
					ScriviValore(w, tipi(i), riga(i))
				Next
			Next
			Done(w, TokenDone, &H11, &HC1, ris.Rows.Count)
		Next
	End Sub

	Private Shared Sub Done(w As BinaryWriter, Token As Byte, Stato As Integer, Comando As Integer, Conteggio As Long)
		w.Write(Token)
		w.Write(CUShort(Stato))
		w.Write(CUShort(Comando))
		w.Write(Conteggio)
	End Sub

	''' <summary>ERROR token and a final DONE with the error flag.</summary>
	Private Shared Sub Errore(w As BinaryWriter, ex As Exception)
		Dim ee = TryCast(ex, EngineException)
		Dim testo = If(ex.Message.Length > 4000, ex.Message.Substring(0, 4000), ex.Message)
		ConLunghezza(w, &HAA, Sub(b)
								  b.Write(If(ee Is Nothing, 50000, ee.Number))
								  b.Write(If(ee Is Nothing, CByte(1), ee.State))
								  b.Write(If(ee Is Nothing, CByte(16), ee.Severity))
								  b.Write(CUShort(testo.Length))
								  b.Write(Encoding.Unicode.GetBytes(testo))
								  b.Write(BVar("STANDIN"))
								  b.Write(BVar(""))
								  b.Write(1I)
							  End Sub)
		Done(w, &HFD, 2, 0, 0)
	End Sub

	Private Shared Sub EnvChange(w As BinaryWriter, Tipo As Byte, Nuovo As Byte(), Vecchio As Byte())
		ConLunghezza(w, &HE3, Sub(b)
								  b.Write(Tipo)
								  b.Write(Nuovo)
								  b.Write(Vecchio)
							  End Sub)
	End Sub

	Private Shared Sub ConLunghezza(w As BinaryWriter, Token As Byte, Corpo As Action(Of BinaryWriter))
		Using ms As New MemoryStream, b As New BinaryWriter(ms)
			Corpo(b)
			b.Flush()
			w.Write(Token)
			w.Write(CUShort(ms.Length))
			w.Write(ms.ToArray())
		End Using
	End Sub

	''' <summary>B_VARCHAR: length in characters, then UCS-2.</summary>
	Private Shared Function BVar(s As String) As Byte()
		Return {CByte(s.Length)}.Concat(Encoding.Unicode.GetBytes(s)).ToArray()
	End Function

	''' <summary>A T-SQL literal for a value of sp_executesql.</summary>
	Private Shared Function Letterale(v As Object) As String
		If v Is Nothing OrElse IsDBNull(v) Then Return "NULL"
		If TypeOf v Is String Then Return "N'" & CStr(v).Replace("'", "''") & "'"
		If TypeOf v Is Boolean Then Return If(CBool(v), "1", "0")
		If TypeOf v Is DateTime Then Return "'" & CDate(v).ToString("yyyy-MM-dd HH:mm:ss.fff", Globalization.CultureInfo.InvariantCulture) & "'"
		If TypeOf v Is Byte() Then Return "0x" & Convert.ToHexString(CType(v, Byte()))
		Dim s = Convert.ToString(v, Globalization.CultureInfo.InvariantCulture)
		Return If(s.StartsWith("-"), "(" & s & ")", s)
	End Function
#End Region

	Public Sub Dispose() Implements IDisposable.Dispose
		If Threading.Interlocked.Exchange(_Chiusa, 1) = 1 Then Return
		_Client.Close()
		_Sessione.Dispose()
	End Sub

End Class
