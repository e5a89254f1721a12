' Stand-in for SQL Server (not the real server): interpreter of T-SQL statements, procedures,
' functions and DDL over SQLite.
Imports System.Text.RegularExpressions
Imports Microsoft.Data.Sqlite
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Friend Enum Flow
	Normal
	[Return]
End Enum

Friend Class ProcArg
	Public Name As String
	Public Value As Object
	Public OutVar As String
End Class

Partial Public Class SqlEngine

#Region "Running translated SQL"

	Private Function Bound(T As Translator, Sql As String, F As Frame) As SqliteCommand
		Dim C = Conn.CreateCommand()
		C.CommandText = Sql
		For I = 0 To T.Binds.Count - 1
			C.Parameters.AddWithValue("@p" & I, BindValue(T.Binds(I), F))
		Next
		Return C
	End Function

	Private Shared Function BindValue(Name As String, F As Frame) As Object
		Select Case Name.ToUpperInvariant()
			Case "@@ROWCOUNT" : Return F.S.RowCount
			Case "SCOPE_IDENTITY" : Return F.ScopeIdentity
			Case Else
				' Only @@ROWCOUNT and SCOPE_IDENTITY are served; any other global such as
				' @@IDENTITY or @@ERROR raises an error here, where SQL Server returns its value.
				If Name.StartsWith("@@") Then Throw New EngineException($"Global variable {Name} is not supported by the SQL Server stand-in.", 40000)
				Return F.Vars(Name).Value
		End Select
	End Function

	''' <summary>Value (SQLite form) and type of an expression.</summary>
	Friend Function Eval(Ex As ScalarExpression, F As Frame, ByRef T As TType) As Object
		Dim Tr As New Translator(Me, F)
		Dim V = Tr.X(Ex, New QScope)
		T = V.Type
		Using C = Bound(Tr, "SELECT " & V.Sql, F)
			Return If(C.ExecuteScalar(), DBNull.Value)
		End Using
	End Function

	Friend Function Eval(Ex As ScalarExpression, F As Frame) As Object
		Dim T As TType = Nothing
		Return Eval(Ex, F, T)
	End Function

	Private Function EvalBool(Bx As BooleanExpression, F As Frame) As Boolean
		Dim Tr As New Translator(Me, F)
		Dim S = Tr.B(Bx, New QScope)
		Using C = Bound(Tr, $"SELECT CASE WHEN {S} THEN 1 ELSE 0 END", F)
			Return CLng(C.ExecuteScalar()) = 1
		End Using
	End Function

	Private Sub SetVar(F As Frame, Name As String, V As Object)
		Dim Slot As VarSlot = Nothing
		If Not F.Vars.TryGetValue(Name, Slot) Then Throw New EngineException($"Must declare the scalar variable ""{Name}"".", 137, 15)
		Slot.Value = ToStore(V, Slot.Type)
	End Sub

#End Region

#Region "Statements"

	Friend Function ExecList(L As IList(Of TSqlStatement), F As Frame, Sql As String) As Flow
		For Each S In L
			Dim R = ExecStmt(S, F, Sql)
			If R <> Flow.Normal Then Return R
		Next
		Return Flow.Normal
	End Function

	Private Function ExecStmt(St As TSqlStatement, F As Frame, Sql As String) As Flow
		Select Case True
			Case TypeOf St Is SelectStatement : ExecSelect(DirectCast(St, SelectStatement), F)
			Case TypeOf St Is InsertStatement, TypeOf St Is UpdateStatement, TypeOf St Is DeleteStatement : ExecDml(St, F)
			Case TypeOf St Is DeclareVariableStatement
				For Each D In DirectCast(St, DeclareVariableStatement).Declarations
					F.Vars(D.VariableName.Value) = New VarSlot With {.Type = TType.FromRef(D.DataType)}
					If D.Value IsNot Nothing Then SetVar(F, D.VariableName.Value, Eval(D.Value, F))
				Next
			Case TypeOf St Is SetVariableStatement
				Dim Sv = DirectCast(St, SetVariableStatement)
				If Sv.Expression Is Nothing Then Throw New EngineException("This SET is not supported by the SQL Server stand-in.", 40000)
				Dim V = Eval(Sv.Expression, F)
				If Sv.AssignmentKind <> AssignmentKind.Equals Then
					Dim Old = F.Vars(Sv.Variable.Name)
					If IsDBNull(Old.Value) OrElse IsDBNull(V) Then
						V = DBNull.Value
					ElseIf Sv.AssignmentKind = AssignmentKind.AddEquals AndAlso Old.Type.IsText Then
						V = CStr(Old.Value) & Convert.ToString(V, Inv)
					ElseIf Sv.AssignmentKind = AssignmentKind.AddEquals Then
						V = ToDec(Old.Value, Old.Type) + ToDec(V, Old.Type)
					ElseIf Sv.AssignmentKind = AssignmentKind.SubtractEquals Then
						V = ToDec(Old.Value, Old.Type) - ToDec(V, Old.Type)
					Else
						' Only =, += and -= are handled; SQL Server also accepts *=, /=, %=, &=,
						' |= and ^=, which raise an error here.
						Throw New EngineException("This assignment is not supported by the SQL Server stand-in.", 40000)
					End If
				End If
				SetVar(F, Sv.Variable.Name, V)
				F.S.RowCount = 1
			Case TypeOf St Is IfStatement
				Dim I = DirectCast(St, IfStatement)
				If EvalBool(I.Predicate, F) Then Return ExecStmt(I.ThenStatement, F, Sql)
				If I.ElseStatement IsNot Nothing Then Return ExecStmt(I.ElseStatement, F, Sql)
			Case TypeOf St Is BeginEndBlockStatement
				Return ExecList(DirectCast(St, BeginEndBlockStatement).StatementList.Statements, F, Sql)
			Case TypeOf St Is ReturnStatement
				Dim R = DirectCast(St, ReturnStatement)
				F.ReturnValue = If(R.Expression Is Nothing, 0L, Eval(R.Expression, F))
				Return Flow.Return
			Case TypeOf St Is RaiseErrorStatement : RaiseError(DirectCast(St, RaiseErrorStatement), F)
			Case TypeOf St Is PredicateSetStatement
				Dim P = DirectCast(St, PredicateSetStatement)
				If (P.Options And SetOptions.NoCount) <> 0 Then F.S.NoCount = P.IsOn
			Case TypeOf St Is ExecuteStatement : ExecExecute(DirectCast(St, ExecuteStatement), F)
			Case TypeOf St Is PrintStatement, TypeOf St Is SetIdentityInsertStatement, TypeOf St Is TransactionStatement,
				 TypeOf St Is SetCommandStatement, TypeOf St Is UseStatement, TypeOf St Is SetTransactionIsolationLevelStatement
				' PRINT sends no message, and BEGIN, COMMIT and ROLLBACK TRANSACTION do nothing
				' here; the whole batch or procedure call is already one transaction from Guard.
				F.S.RowCount = 0
			Case TypeOf St Is CreateTableStatement : CreateTable(DirectCast(St, CreateTableStatement))
			Case TypeOf St Is ViewStatementBody : CreateView(DirectCast(St, ViewStatementBody))
			Case TypeOf St Is ProcedureStatementBody, TypeOf St Is FunctionStatementBody
				DefineModule(St, Sql.Substring(St.StartOffset, St.FragmentLength), True)
			Case Else
				Throw New EngineException($"The statement {St.GetType().Name} is not supported by the SQL Server stand-in.", 40000)
		End Select
		Return Flow.Normal
	End Function

	Private Sub ExecSelect(St As SelectStatement, F As Frame)
		Dim Tr As New Translator(Me, F)
		Dim R = Tr.SelectStmt(St)
		Dim Res As New EngineResult With {.Columns = New List(Of EngineColumn)}
		Using C = Bound(Tr, R.Sql, F), Rd = C.ExecuteReader()
			While Rd.Read()
				Dim Row(Rd.FieldCount - 1) As Object
				Rd.GetValues(Row)
				Res.Rows.Add(Row)
			End While
		End Using
		F.S.RowCount = Res.Rows.Count
		If R.Assign.Count > 0 Then
			If Res.Rows.Count > 0 Then
				Dim Last = Res.Rows(Res.Rows.Count - 1)
				For I = 0 To R.Assign.Count - 1
					SetVar(F, R.Assign(I), Last(I))
				Next
			End If
			Return
		End If
		For I = 0 To R.Cols.Count - 1
			Dim T = If(R.Cols(I).Type, TypeFromValues(Res.Rows, I))
			Res.Columns.Add(New EngineColumn With {.Name = R.Cols(I).Name, .Type = T.Kind, .Precision = T.Prec, .Scale = T.Scale})
			For Each Row In Res.Rows
				Row(I) = ToClr(Row(I), T)
			Next
		Next
		Res.RowCount = Res.Rows.Count
		F.S.Results.Add(Res)
	End Sub

	Private Sub ExecDml(St As TSqlStatement, F As Frame)
		Dim Tr As New Translator(Me, F)
		Dim Obj As ObjDef = Nothing, Sql As String
		If TypeOf St Is InsertStatement Then
			Sql = Tr.Insert(DirectCast(St, InsertStatement), Obj)
		ElseIf TypeOf St Is UpdateStatement Then
			Sql = Tr.Update(DirectCast(St, UpdateStatement))
		Else
			Sql = Tr.Delete(DirectCast(St, DeleteStatement))
		End If
		Dim N As Integer
		Using C = Bound(Tr, Sql, F)
			N = C.ExecuteNonQuery()
		End Using
		If Obj IsNot Nothing AndAlso Obj.IdentCol IsNot Nothing AndAlso N > 0 Then
			F.ScopeIdentity = Scalar("SELECT last_insert_rowid()")
		End If
		F.S.RowCount = N
		If Not F.S.NoCount Then F.S.Results.Add(New EngineResult With {.RowCount = N})
	End Sub

	Private Sub RaiseError(R As RaiseErrorStatement, F As Frame)
		Dim Msg = Convert.ToString(Eval(R.FirstParameter, F), Inv)
		Dim Sev = CInt(Eval(R.SecondParameter, F)), State = CInt(Eval(R.ThirdParameter, F))
		Dim Args = R.OptionalParameters.Select(Function(P) Eval(P, F)).ToList()
		Dim K As Integer = 0
		' Only the position of each %-specifier counts: width, precision, flags and the d, x or o
		' conversion are ignored, so '%5d' with 42 gives '42' and '%x' with 255 gives '255', where
		' SQL Server gives '   42' and 'ff'.
		Msg = Regex.Replace(Msg, "%%|%[-+ 0#]*(\d+|\*)?(\.\d+)?[hl]?([sdiuoxX])", Function(M)
																						   If M.Value = "%%" Then Return "%"
																						   If K >= Args.Count Then Return "(null)"
																						   Dim V = Args(K) : K += 1
																						   Return If(IsDBNull(V), "(null)", Convert.ToString(V, Inv))
																					   End Function)
		F.S.RowCount = 0
		' Severity 10 or lower is dropped here, while SQL Server sends it to the client as an
		' informational message.
		If Sev <= 10 Then Return
		' The error always ends and rolls back the whole call through Guard, whereas in SQL Server
		' a RAISERROR below severity 20 outside TRY lets the batch go on with the next statement.
		Throw New EngineException(Msg, 50000, CByte(Math.Min(25, Sev)), CByte(Math.Max(0, Math.Min(255, State))))
	End Sub

	Private Sub ExecExecute(St As ExecuteStatement, F As Frame)
		Dim Sp = St.ExecuteSpecification
		Dim Pr = TryCast(Sp.ExecutableEntity, ExecutableProcedureReference)
		If Pr Is Nothing OrElse Pr.ProcedureReference.ProcedureReference Is Nothing Then Throw New EngineException("This EXEC is not supported by the SQL Server stand-in.", 40000)
		Dim M = GetModule(Pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value, False)
		Dim Args As New List(Of ProcArg)
		For Each P In Pr.Parameters
			If TypeOf P.ParameterValue Is DefaultLiteral Then Continue For
			Dim OutVar = If(P.IsOutput, TryCast(P.ParameterValue, VariableReference)?.Name, Nothing)
			Args.Add(New ProcArg With {.Name = P.Variable?.Name, .Value = Eval(P.ParameterValue, F), .OutVar = OutVar})
		Next
		Dim CF = CallProc(M, Args, F.S)
		For I = 0 To Args.Count - 1
			Dim A = Args(I)
			If A.OutVar Is Nothing Then Continue For
			Dim Pd = If(A.Name Is Nothing, M.Params(I), M.Params.Find(Function(Z) Z.Name.Equals(A.Name, StringComparison.OrdinalIgnoreCase)))
			If Pd.IsOutput Then SetVar(F, Args(I).OutVar, CF.Vars(Pd.Name).Value)
		Next
		If Sp.Variable IsNot Nothing Then SetVar(F, Sp.Variable.Name, CF.ReturnValue)
	End Sub

	''' <summary>Runs a procedure with arguments bound by name (or position) and returns its frame.</summary>
	Friend Function CallProc(M As ModuleDef, Args As List(Of ProcArg), S As EngineSession) As Frame
		Dim CF As New Frame(S)
		Dim Given As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
		For Each P In M.Params
			CF.Vars(P.Name) = New VarSlot With {.Type = P.Type}
		Next
		For I = 0 To Args.Count - 1
			Dim A = Args(I)
			Dim P As ParamDef
			If String.IsNullOrEmpty(A.Name) Then
				If I >= M.Params.Count Then Throw New EngineException($"Procedure or function {M.Name} has too many arguments specified.", 8144)
				P = M.Params(I)
			Else
				Dim N = If(A.Name.StartsWith("@"), A.Name, "@" & A.Name)
				P = M.Params.Find(Function(Z) Z.Name.Equals(N, StringComparison.OrdinalIgnoreCase))
				If P Is Nothing Then Throw New EngineException($"{N} is not a parameter for procedure {M.Name}.", 8145)
			End If
			CF.Vars(P.Name).Value = ToStore(A.Value, P.Type)
			Given.Add(P.Name)
		Next
		For Each P In M.Params
			If Given.Contains(P.Name) Then Continue For
			If P.DefaultValue Is Nothing Then Throw New EngineException($"Procedure or function '{M.Name}' expects parameter '{P.Name}', which was not supplied.", 201)
			CF.Vars(P.Name).Value = ToStore(Eval(P.DefaultValue, CF), P.Type)
		Next
		Dim SaveNoCount = S.NoCount
		Try
			ExecList(M.Body.Statements, CF, Nothing)
		Finally
			S.NoCount = SaveNoCount
		End Try
		Return CF
	End Function

	Private Function CallFunction(M As ModuleDef, Args As Object()) As Object
		Dim CF As New Frame(CurrentSession)
		For I = 0 To M.Params.Count - 1
			Dim P = M.Params(I)
			CF.Vars(P.Name) = New VarSlot With {.Type = P.Type}
			If I < Args.Length Then
				CF.Vars(P.Name).Value = ToStore(Args(I), P.Type)
			ElseIf P.DefaultValue IsNot Nothing Then
				CF.Vars(P.Name).Value = ToStore(Eval(P.DefaultValue, CF), P.Type)
			Else
				Throw New EngineException($"An insufficient number of arguments were supplied for the procedure or function dbo.{M.Name}.", 313)
			End If
		Next
		ExecList(M.Body.Statements, CF, Nothing)
		Return ToStore(CF.ReturnValue, M.Returns)
	End Function

#End Region

#Region "DDL"

	Private Sub CreateTable(St As CreateTableStatement)
		Dim Name = St.SchemaObjectName.BaseIdentifier.Value
		If Objects.ContainsKey(Name) Then Throw New EngineException($"There is already an object named '{Name}' in the database.", 2714)
		Dim O As New ObjDef With {.Name = Name}
		Dim Lines As New List(Of String), Tail As New List(Of String)
		Dim Pk As List(Of String) = Nothing
		Dim Defaults As New Dictionary(Of String, ScalarExpression)(StringComparer.OrdinalIgnoreCase)
		Dim Seed As Long = 1
		Dim Def = St.Definition
		For Each Tc In Def.TableConstraints
			Dim Dc = TryCast(Tc, DefaultConstraintDefinition)
			If Dc IsNot Nothing Then Defaults(Dc.Column.Value) = Dc.Expression
		Next
		For Each Cd In Def.ColumnDefinitions
			If Cd.ComputedColumnExpression IsNot Nothing Then Throw New EngineException("Computed columns are not supported by the SQL Server stand-in.", 40000)
			Dim C As New ColDef(Cd.ColumnIdentifier.Value, TType.FromRef(Cd.DataType), Cd.IdentityOptions IsNot Nothing)
			' Only the identity seed is honoured; the increment is never read, so IDENTITY(1,5)
			' still steps by 1 here, unlike SQL Server.
			If C.Identity AndAlso Cd.IdentityOptions.IdentitySeed IsNot Nothing Then Seed = CLng(Eval(Cd.IdentityOptions.IdentitySeed, New Frame(CurrentSession)))
			O.Cols.Add(C)
			Dim Sb As New Text.StringBuilder(Q(C.Name) & " " & C.Type.SqliteType())
			If C.Identity Then Sb.Append(" PRIMARY KEY AUTOINCREMENT")
			' CHECK constraints, here and among the table constraints below, are passed over and
			' never enforced, unlike SQL Server.
			For Each K In Cd.Constraints
				Select Case True
					Case TypeOf K Is NullableConstraintDefinition
						If Not DirectCast(K, NullableConstraintDefinition).Nullable Then Sb.Append(" NOT NULL")
					Case TypeOf K Is UniqueConstraintDefinition
						If DirectCast(K, UniqueConstraintDefinition).IsPrimaryKey Then Pk = New List(Of String) From {C.Name} Else Tail.Add($"UNIQUE ({Q(C.Name)})")
					Case TypeOf K Is ForeignKeyConstraintDefinition
						Tail.Add(ForeignKey(DirectCast(K, ForeignKeyConstraintDefinition), {C.Name}))
				End Select
			Next
			Dim De = If(Cd.DefaultConstraint?.Expression, If(Defaults.ContainsKey(C.Name), Defaults(C.Name), Nothing))
			If De IsNot Nothing Then
				Dim Tr As New Translator(Me, New Frame(CurrentSession))
				Sb.Append(" DEFAULT (" & Translator.CoerceStore(Tr.X(De, New QScope), C.Type) & ")")
			End If
			Lines.Add(Sb.ToString())
		Next
		For Each Tc In Def.TableConstraints
			Select Case True
				Case TypeOf Tc Is UniqueConstraintDefinition
					Dim U = DirectCast(Tc, UniqueConstraintDefinition)
					Dim Cs = U.Columns.Select(Function(Z) Z.Column.MultiPartIdentifier.Identifiers.Last().Value).ToList()
					If U.IsPrimaryKey Then Pk = Cs Else Tail.Add("UNIQUE (" & String.Join(", ", Cs.Select(AddressOf Q)) & ")")
				Case TypeOf Tc Is ForeignKeyConstraintDefinition
					Dim Fk = DirectCast(Tc, ForeignKeyConstraintDefinition)
					Tail.Add(ForeignKey(Fk, Fk.Columns.Select(Function(Z) Z.Value)))
			End Select
		Next
		Dim Ic = O.IdentCol
		If Pk IsNot Nothing Then
			If Ic IsNot Nothing AndAlso Pk.Count = 1 AndAlso Pk(0).Equals(Ic.Name, StringComparison.OrdinalIgnoreCase) Then
			ElseIf Ic IsNot Nothing Then
				Tail.Insert(0, "UNIQUE (" & String.Join(", ", Pk.Select(AddressOf Q)) & ")")
			Else
				Tail.Insert(0, "PRIMARY KEY (" & String.Join(", ", Pk.Select(AddressOf Q)) & ")")
			End If
		End If
		Exec($"CREATE TABLE {Q(Name)} ({String.Join(", ", Lines.Concat(Tail))})")
		If Ic IsNot Nothing AndAlso Seed <> 1 Then Exec("INSERT INTO sqlite_sequence(name, seq) VALUES (@n, @v1)", {Name, Seed - 1})
		SaveObj(O)
	End Sub

	Private Shared Function ForeignKey(Fk As ForeignKeyConstraintDefinition, Cols As IEnumerable(Of String)) As String
		Dim Act = Function(A As DeleteUpdateAction) If(A = DeleteUpdateAction.Cascade, "CASCADE", If(A = DeleteUpdateAction.SetNull, "SET NULL", If(A = DeleteUpdateAction.SetDefault, "SET DEFAULT", "NO ACTION")))
		Return $"FOREIGN KEY ({String.Join(", ", Cols.Select(AddressOf Q))}) REFERENCES {Q(Fk.ReferenceTableName.BaseIdentifier.Value)}" &
			If(Fk.ReferencedTableColumns.Count > 0, " (" & String.Join(", ", Fk.ReferencedTableColumns.Select(Function(Z) Q(Z.Value))) & ")", "") &
			$" ON DELETE {Act(Fk.DeleteAction)} ON UPDATE {Act(Fk.UpdateAction)}"
	End Function

	Private Sub CreateView(St As ViewStatementBody)
		Dim Name = St.SchemaObjectName.BaseIdentifier.Value
		If TypeOf St Is CreateViewStatement AndAlso Objects.ContainsKey(Name) Then Throw New EngineException($"There is already an object named '{Name}' in the database.", 2714)
		Dim Tr As New Translator(Me, New Frame(CurrentSession))
		Dim R = Tr.SelectStmt(St.SelectStatement)
		If St.Columns IsNot Nothing AndAlso St.Columns.Count > 0 Then
			For I = 0 To Math.Min(St.Columns.Count, R.Cols.Count) - 1
				R.Cols(I).Name = St.Columns(I).Value
			Next
			R.Sql = "SELECT * FROM (" & R.Sql & ")"
		End If
		If R.Cols.Any(Function(C) C.Name = "") Then Throw New EngineException($"Create View or Function failed because no column name was specified for column {R.Cols.FindIndex(Function(C) C.Name = "") + 1}.", 4511)
		Exec($"DROP VIEW IF EXISTS {Q(Name)}")
		Dim ColList = If(St.Columns IsNot Nothing AndAlso St.Columns.Count > 0, "(" & String.Join(", ", R.Cols.Select(Function(C) Q(C.Name))) & ")", "")
		Exec($"CREATE VIEW {Q(Name)}{ColList} AS {R.Sql}")
		SaveObj(New ObjDef With {.Name = Name, .IsView = True, .Cols = R.Cols})
	End Sub

	Friend Sub DefineModule(St As TSqlStatement, Text As String, Persist As Boolean)
		Dim M As New ModuleDef
		Dim Params As IList(Of ProcedureParameter)
		Dim IsCreate As Boolean
		If TypeOf St Is ProcedureStatementBody Then
			Dim P = DirectCast(St, ProcedureStatementBody)
			M.Name = P.ProcedureReference.Name.BaseIdentifier.Value
			Params = P.Parameters
			M.Body = P.StatementList
			IsCreate = TypeOf St Is CreateProcedureStatement
		Else
			Dim Fb = DirectCast(St, FunctionStatementBody)
			Dim Rt = TryCast(Fb.ReturnType, ScalarFunctionReturnType)
			If Rt Is Nothing Then Throw New EngineException("Only scalar functions are supported by the SQL Server stand-in.", 40000)
			M.Name = Fb.Name.BaseIdentifier.Value
			M.IsFunction = True
			M.Returns = TType.FromRef(Rt.DataType)
			Params = Fb.Parameters
			M.Body = Fb.StatementList
			IsCreate = TypeOf St Is CreateFunctionStatement
		End If
		If M.Body Is Nothing Then Throw New EngineException("This module body is not supported by the SQL Server stand-in.", 40000)
		' An ALTER of a procedure or function that does not exist simply defines it here, whereas
		' SQL Server raises an error for it.
		If Persist AndAlso IsCreate AndAlso Modules.ContainsKey(M.Name) Then Throw New EngineException($"There is already an object named '{M.Name}' in the database.", 2714)
		For Each P In Params
			M.Params.Add(New ParamDef With {.Name = P.VariableName.Value, .Type = TType.FromRef(P.DataType), .DefaultValue = P.Value, .IsOutput = P.Modifier = ParameterModifier.Output})
		Next
		Modules(M.Name) = M
		If M.IsFunction Then
			Dim Fm = M
			Conn.CreateFunction(Of Object)(M.Name, Function(A As Object()) CallFunction(Fm, A), False)
		End If
		If Persist Then Exec("INSERT OR REPLACE INTO __code(name, body) VALUES (@n, @v1)", {M.Name, Text})
	End Sub

#End Region

End Class
