' Stand-in for SQL Server (not the real server): translation of T-SQL (ScriptDom AST) to SQLite
' SQL, with the SQL Server type of every expression.
Imports Microsoft.SqlServer.TransactSql.ScriptDom

''' <summary>A translated expression: SQLite text, SQL Server type (Nothing = unknown), and the
''' value when it is a string literal.</summary>
Friend Class TExpr
	Public Sql As String
	Public Type As TType
	Public Lit As String
	Public IsNull As Boolean
	Public ColName As String
	Public Sub New(Sql As String, Type As TType)
		Me.Sql = Sql : Me.Type = Type
	End Sub
End Class

''' <summary>A table source in scope: its exposed name, its columns (Nothing = any) and its table.</summary>
Friend Class Src
	Public Name As String
	Public Cols As List(Of ColDef)
	Public Table As String
End Class

Friend Class QScope
	Public Srcs As New List(Of Src)
	Public Parent As QScope
	Public Aliases As List(Of ColDef)
	Public InOrderBy As Boolean
End Class

Friend Class QResult
	Public Sql As String
	Public Cols As New List(Of ColDef)
	Public Assign As New List(Of String)
End Class

''' <summary>Translates one statement; Binds(i) names what parameter @p{i} takes (a variable or
''' a special such as @@ROWCOUNT), read at execution time.</summary>
Friend Class Translator
	Private ReadOnly E As SqlEngine
	Private ReadOnly F As Frame
	Public ReadOnly Binds As New List(Of String)
	Private ReadOnly Ctes As New Dictionary(Of String, List(Of ColDef))(StringComparer.OrdinalIgnoreCase)

	Public Sub New(E As SqlEngine, F As Frame)
		Me.E = E : Me.F = F
	End Sub

	Private Shared Function NotSup(What As String) As EngineException
		Return New EngineException($"{What} is not supported by the SQL Server stand-in.", 40000)
	End Function

	Private Function Bind(Name As String) As String
		Dim I = Binds.FindIndex(Function(B) B.Equals(Name, StringComparison.OrdinalIgnoreCase))
		If I < 0 Then Binds.Add(Name) : I = Binds.Count - 1
		Return "@p" & I
	End Function

#Region "Coercions"

	Private Shared Function IsTextish(X As TExpr) As Boolean
		Return X.Type Is Nothing OrElse X.Type.IsText
	End Function

	''' <summary>The SQL of X used where type T is expected (date literals and date texts are converted).</summary>
	Public Shared Function Coerce(X As TExpr, T As TType) As String
		If T Is Nothing OrElse X.IsNull OrElse Not T.IsDate Then Return X.Sql
		If X.Lit IsNot Nothing Then
			Dim N = NormDate(X.Lit, T.Kind)
			If N Is Nothing Then Throw ConvErr(X.Lit, T)
			Return SqlLit(N)
		End If
		If X.Type Is Nothing OrElse X.Type.IsText OrElse (X.Type.IsDate AndAlso X.Type.Kind <> T.Kind AndAlso T.Kind <> SqlColType.DateTime) Then
			Return $"__cv({X.Sql}, {CInt(T.Kind)})"
		End If
		Return X.Sql
	End Function

	''' <summary>The SQL of X stored into a column or variable of type T.</summary>
	Public Shared Function CoerceStore(X As TExpr, T As TType) As String
		If T Is Nothing OrElse X.IsNull Then Return X.Sql
		If T.IsDate Then
			If X.Type IsNot Nothing AndAlso X.Type.IsDate AndAlso X.Type.Kind <> T.Kind Then Return $"__cv({X.Sql}, {CInt(T.Kind)})"
			Return Coerce(X, T)
		End If
		If T.Kind = SqlColType.Decimal AndAlso X.Type IsNot Nothing AndAlso Not (X.Type.Kind = SqlColType.Decimal AndAlso X.Type.Scale <= T.Scale) AndAlso Not X.Type.IsInt Then
			Return $"__cv({X.Sql}, {CInt(SqlColType.Decimal)}, {T.Scale})"
		End If
		If T.IsInt AndAlso T.Kind <> SqlColType.Bit AndAlso X.Type IsNot Nothing AndAlso (X.Type.Kind = SqlColType.Decimal OrElse X.Type.Kind = SqlColType.Float) Then Return $"CAST({X.Sql} AS INTEGER)"
		If T.Kind = SqlColType.Bit AndAlso X.Type IsNot Nothing AndAlso X.Type.Kind <> SqlColType.Bit Then Return $"(CASE WHEN {X.Sql} IS NULL THEN NULL WHEN {X.Sql} <> 0 THEN 1 ELSE 0 END)"
		Return X.Sql
	End Function

	Private Shared Function Wider(A As TType, B As TType) As TType
		If A Is Nothing Then Return B
		If B Is Nothing Then Return A
		Return If(B.Rank() > A.Rank(), B, A)
	End Function

	Private Shared Function ArithType(A As TType, B As TType, Op As BinaryExpressionType) As TType
		If A Is Nothing OrElse B Is Nothing Then Return If(A, B)
		If A.IsText AndAlso Not B.IsText Then Return B
		If B.IsText AndAlso Not A.IsText Then Return A
		If A.Kind = SqlColType.Float OrElse B.Kind = SqlColType.Float Then Return TType.Flt
		If A.Kind = SqlColType.Decimal OrElse B.Kind = SqlColType.Decimal Then
			Dim S1 = If(A.Kind = SqlColType.Decimal, A.Scale, 0), S2 = If(B.Kind = SqlColType.Decimal, B.Scale, 0)
			Select Case Op
				' The product's scale is capped at 12 here, unlike SQL Server, which gives s1 + s2
				' with precision p1 + p2 + 1 and reduces only past 38. For example, decimal(10,8)
				' * decimal(10,8) has scale 16 there but 12 here.
				Case BinaryExpressionType.Multiply : Return New TType(SqlColType.Decimal, 38, Math.Min(S1 + S2, 12))
				' The quotient's scale is max(6, S1) here, a simpler rule than SQL Server's, whose
				' scale max(6, s1 + p2 + 1) also counts the divisor's precision before any
				' reduction.
				Case BinaryExpressionType.Divide : Return New TType(SqlColType.Decimal, 38, Math.Max(6, S1))
				Case Else : Return New TType(SqlColType.Decimal, 38, Math.Max(S1, S2))
			End Select
		End If
		Dim W = Wider(A, B)
		Return If(W.Rank() < TType.Int.Rank(), TType.Int, W)
	End Function

	''' <summary>Text form of a value (CAST/CONVERT to a string type).</summary>
	Private Function ToText(X As TExpr, Style As String, Len As Integer) As String
		Dim S As String
		If X.Type Is Nothing OrElse X.Type.IsText Then
			S = X.Sql
		ElseIf X.Type.IsDate Then
			' A date becomes text only under style 112. A plain CAST passes a Nothing Style, which
			' differs from "112" and so also throws, while SQL Server converts dates to text under
			' CAST and under every valid style.
			If Style <> "112" Then Throw NotSup("This date style")
			S = $"__fmtdate({X.Sql})"
		ElseIf X.Type.Kind = SqlColType.Decimal Then
			S = $"printf('%.{X.Type.Scale}f', {X.Sql})"
		Else
			S = $"CAST({X.Sql} AS TEXT)"
		End If
		Return If(Len > 0, $"substr({S}, 1, {Len})", S)
	End Function

	Private Function CastTo(X As TExpr, T As TType, Style As String) As TExpr
		Dim S As String
		If T.IsText Then
			S = ToText(X, Style, T.Len)
		ElseIf T.IsDate Then
			If X.Lit Is Nothing AndAlso X.Type IsNot Nothing AndAlso Not X.Type.IsText AndAlso Not X.Type.IsDate Then
				S = $"__cv({X.Sql}, {CInt(T.Kind)})"
			ElseIf X.Type IsNot Nothing AndAlso X.Type.IsDate AndAlso X.Type.Kind <> T.Kind Then
				S = $"__cv({X.Sql}, {CInt(T.Kind)})"
			Else
				S = Coerce(X, T)
			End If
		ElseIf T.Kind = SqlColType.Bit Then
			S = $"(CASE WHEN {X.Sql} IS NULL THEN NULL WHEN {X.Sql} <> 0 THEN 1 ELSE 0 END)"
		ElseIf T.IsInt Then
			S = If(IsTextish(X), $"__cv({X.Sql}, {CInt(T.Kind)})", $"CAST({X.Sql} AS INTEGER)")
		ElseIf T.Kind = SqlColType.Decimal Then
			S = $"__cv({X.Sql}, {CInt(T.Kind)}, {T.Scale})"
		ElseIf T.Kind = SqlColType.Float Then
			S = $"CAST({X.Sql} AS REAL)"
		Else
			S = $"CAST({X.Sql} AS BLOB)"
		End If
		Return New TExpr(S, T)
	End Function

#End Region

#Region "Expressions"

	Public Function X(Ex As ScalarExpression, S As QScope) As TExpr
		Select Case True
			Case TypeOf Ex Is ColumnReferenceExpression
				Dim C = DirectCast(Ex, ColumnReferenceExpression)
				If C.ColumnType = ColumnType.Wildcard Then Return New TExpr("*", Nothing)
				Return Col(C.MultiPartIdentifier.Identifiers, S)
			Case TypeOf Ex Is IntegerLiteral
				Dim V = DirectCast(Ex, IntegerLiteral).Value, L As Long
				' Literals above Integer.MaxValue are typed bigint in this stub, unlike SQL
				' Server, which types an integer literal too large for int as numeric (decimal)
				' with scale 0.
				Return New TExpr(V, If(Long.TryParse(V, L) AndAlso L <= Integer.MaxValue, TType.Int, TType.Big))
			Case TypeOf Ex Is NumericLiteral
				Dim V = DirectCast(Ex, NumericLiteral).Value
				Dim Sc = If(V.Contains("."), V.Length - V.IndexOf("."c) - 1, 0)
				Return New TExpr(If(V.StartsWith("."), "0" & V, V), New TType(SqlColType.Decimal, Math.Max(V.Count(AddressOf Char.IsDigit), Sc + 1), Sc))
			Case TypeOf Ex Is RealLiteral
				Return New TExpr(DirectCast(Ex, RealLiteral).Value, TType.Flt)
			Case TypeOf Ex Is MoneyLiteral
				Return New TExpr(DirectCast(Ex, MoneyLiteral).Value.TrimStart("$"c), New TType(SqlColType.Decimal, 19, 4))
			Case TypeOf Ex Is StringLiteral
				Dim V = DirectCast(Ex, StringLiteral).Value
				' Every string literal is typed nvarchar here, whether or not it has the N prefix,
				' unlike SQL Server, where a literal without N, such as 'abc', is varchar.
				Return New TExpr(SqlLit(V), New TType(SqlColType.NVarChar) With {.Len = V.Length}) With {.Lit = V}
			Case TypeOf Ex Is NullLiteral
				Return New TExpr("NULL", Nothing) With {.IsNull = True}
			Case TypeOf Ex Is BinaryLiteral
				Dim V = DirectCast(Ex, BinaryLiteral).Value.Substring(2)
				Return New TExpr($"X'{If(V.Length Mod 2 = 1, "0" & V, V)}'", New TType(SqlColType.VarBinary))
			Case TypeOf Ex Is VariableReference
				Dim N = DirectCast(Ex, VariableReference).Name
				Dim Slot As VarSlot = Nothing
				If Not F.Vars.TryGetValue(N, Slot) Then Throw New EngineException($"Must declare the scalar variable ""{N}"".", 137, 15)
				Return New TExpr(Bind(N), Slot.Type)
			Case TypeOf Ex Is GlobalVariableExpression
				' Every @@ name is bound and typed int in this stub, unlike SQL Server, where
				' some, such as @@VERSION or @@SERVERNAME, return nvarchar.
				Return New TExpr(Bind(DirectCast(Ex, GlobalVariableExpression).Name.ToUpperInvariant()), TType.Int)
			Case TypeOf Ex Is ParenthesisExpression
				Dim I = X(DirectCast(Ex, ParenthesisExpression).Expression, S)
				Return New TExpr("(" & I.Sql & ")", I.Type) With {.Lit = I.Lit, .IsNull = I.IsNull}
			Case TypeOf Ex Is UnaryExpression
				Dim U = DirectCast(Ex, UnaryExpression), I = X(U.Expression, S)
				Select Case U.UnaryExpressionType
					Case UnaryExpressionType.Negative : Return New TExpr("-" & I.Sql, I.Type)
					Case UnaryExpressionType.BitwiseNot : Return New TExpr("~" & I.Sql, I.Type)
					Case Else : Return I
				End Select
			Case TypeOf Ex Is BinaryExpression
				Return Arith(DirectCast(Ex, BinaryExpression), S)
			Case TypeOf Ex Is FunctionCall
				Return Fn(DirectCast(Ex, FunctionCall), S)
			Case TypeOf Ex Is CastCall
				Dim C = DirectCast(Ex, CastCall)
				Return CastTo(X(C.Parameter, S), TType.FromRef(C.DataType), Nothing)
			Case TypeOf Ex Is TryCastCall
				Dim C = DirectCast(Ex, TryCastCall), T = TType.FromRef(C.DataType)
				If Not (T.IsInt OrElse T.Kind = SqlColType.Decimal) Then Throw NotSup("TRY_CAST to this type")
				Return New TExpr($"__trycv({X(C.Parameter, S).Sql}, {CInt(T.Kind)}, {T.Scale})", T)
			Case TypeOf Ex Is ConvertCall
				Dim C = DirectCast(Ex, ConvertCall)
				Return CastTo(X(C.Parameter, S), TType.FromRef(C.DataType), If(C.Style Is Nothing, Nothing, X(C.Style, S).Sql))
			Case TypeOf Ex Is LeftFunctionCall
				Dim P = DirectCast(Ex, LeftFunctionCall).Parameters
				Return New TExpr($"substr({X(P(0), S).Sql}, 1, {X(P(1), S).Sql})", TType.Text)
			Case TypeOf Ex Is RightFunctionCall
				Dim P = DirectCast(Ex, RightFunctionCall).Parameters
				Dim A = X(P(0), S).Sql, N = X(P(1), S).Sql
				Return New TExpr($"(CASE WHEN {N} <= 0 THEN '' ELSE substr({A}, -({N})) END)", TType.Text)
			Case TypeOf Ex Is SearchedCaseExpression
				Dim C = DirectCast(Ex, SearchedCaseExpression)
				Dim Thens = C.WhenClauses.Select(Function(W) X(W.ThenExpression, S)).ToList()
				Dim Els = If(C.ElseExpression Is Nothing, Nothing, X(C.ElseExpression, S))
				Dim T = CaseType(Thens, Els)
				Dim Sb As New Text.StringBuilder("(CASE")
				For I = 0 To Thens.Count - 1
					Sb.Append($" WHEN {B(C.WhenClauses(I).WhenExpression, S)} THEN {Coerce(Thens(I), T)}")
				Next
				If Els IsNot Nothing Then Sb.Append(" ELSE " & Coerce(Els, T))
				Return New TExpr(Sb.Append(" END)").ToString(), T)
			Case TypeOf Ex Is SimpleCaseExpression
				Dim C = DirectCast(Ex, SimpleCaseExpression)
				Dim Inp = X(C.InputExpression, S)
				Dim Thens = C.WhenClauses.Select(Function(W) X(W.ThenExpression, S)).ToList()
				Dim Els = If(C.ElseExpression Is Nothing, Nothing, X(C.ElseExpression, S))
				Dim T = CaseType(Thens, Els)
				Dim Sb As New Text.StringBuilder("(CASE " & Inp.Sql & If(Inp.Type IsNot Nothing AndAlso Inp.Type.IsText, " COLLATE NOCASE", ""))
				For I = 0 To Thens.Count - 1
					Sb.Append($" WHEN {Coerce(X(C.WhenClauses(I).WhenExpression, S), Inp.Type)} THEN {Coerce(Thens(I), T)}")
				Next
				If Els IsNot Nothing Then Sb.Append(" ELSE " & Coerce(Els, T))
				Return New TExpr(Sb.Append(" END)").ToString(), T)
			Case TypeOf Ex Is CoalesceExpression
				Dim L = DirectCast(Ex, CoalesceExpression).Expressions.Select(Function(A) X(A, S)).ToList()
				Dim T As TType = Nothing
				For Each A In L : T = Wider(T, A.Type) : Next
				Return New TExpr("coalesce(" & String.Join(", ", L.Select(Function(A) Coerce(A, T))) & ")", T)
			Case TypeOf Ex Is NullIfExpression
				Dim N = DirectCast(Ex, NullIfExpression)
				Dim A = X(N.FirstExpression, S)
				Return New TExpr($"nullif({A.Sql}, {Coerce(X(N.SecondExpression, S), A.Type)})", A.Type)
			Case TypeOf Ex Is IIfCall
				Dim C = DirectCast(Ex, IIfCall)
				Dim A = X(C.ThenExpression, S), Bx = X(C.ElseExpression, S), T = CaseType({A}.ToList(), Bx)
				Return New TExpr($"(CASE WHEN {B(C.Predicate, S)} THEN {Coerce(A, T)} ELSE {Coerce(Bx, T)} END)", T)
			Case TypeOf Ex Is ScalarSubquery
				Dim R = Query(DirectCast(Ex, ScalarSubquery).QueryExpression, S)
				Return New TExpr("(" & R.Sql & ")", If(R.Cols.Count > 0, R.Cols(0).Type, Nothing))
			Case TypeOf Ex Is ParameterlessCall
				If DirectCast(Ex, ParameterlessCall).ParameterlessCallType = ParameterlessCallType.CurrentTimestamp Then Return New TExpr("__now()", TType.DT)
				' Any parameterless call other than CURRENT_TIMESTAMP yields the fixed text 'dbo'
				' here, unlike SQL Server, where CURRENT_USER, SESSION_USER and SYSTEM_USER return
				' the actual user or login name.
				Return New TExpr("'dbo'", TType.Text)
			Case Else
				Throw NotSup("The expression " & Ex.GetType().Name)
		End Select
	End Function

	Private Shared Function CaseType(Thens As List(Of TExpr), Els As TExpr) As TType
		Dim T As TType = Nothing
		For Each A In Thens : T = Wider(T, A.Type) : Next
		If Els IsNot Nothing Then T = Wider(T, Els.Type)
		Return T
	End Function

	Private Function Col(Ids As IList(Of Identifier), S As QScope) As TExpr
		Dim Name = Ids(Ids.Count - 1).Value, Qual = If(Ids.Count >= 2, Ids(Ids.Count - 2).Value, Nothing)
		If Qual Is Nothing AndAlso S.InOrderBy AndAlso S.Aliases IsNot Nothing Then
			Dim A = S.Aliases.Find(Function(C) C.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
			If A IsNot Nothing Then Return New TExpr(Q(A.Name), A.Type) With {.ColName = A.Name}
		End If
		Dim Sc = S
		While Sc IsNot Nothing
			For Each Sr In Sc.Srcs
				If Qual IsNot Nothing AndAlso Not Sr.Name.Equals(Qual, StringComparison.OrdinalIgnoreCase) Then Continue For
				If Sr.Cols Is Nothing Then Return New TExpr(Q(Sr.Name) & "." & Q(Name), Nothing) With {.ColName = Name}
				Dim C = Sr.Cols.Find(Function(K) K.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
				If C IsNot Nothing Then Return New TExpr(Q(Sr.Name) & "." & Q(C.Name), C.Type) With {.ColName = C.Name}
			Next
			Sc = Sc.Parent
		End While
		' Select-list aliases are matched here after every source misses, so a WHERE, GROUP BY or
		' HAVING that names an alias still resolves in this stub. SQL Server instead raises error
		' 207 for an alias used outside ORDER BY.
		If Qual Is Nothing AndAlso S.Aliases IsNot Nothing Then
			Dim A = S.Aliases.Find(Function(C) C.Name.Equals(Name, StringComparison.OrdinalIgnoreCase))
			If A IsNot Nothing Then Return New TExpr(Q(A.Name), A.Type) With {.ColName = A.Name}
		End If
		If Qual IsNot Nothing Then Throw New EngineException($"The multi-part identifier ""{Qual}.{Name}"" could not be bound.", 4104)
		Throw New EngineException($"Invalid column name '{Name}'.", 207)
	End Function

	Private Function Arith(Bx As BinaryExpression, S As QScope) As TExpr
		Dim L = X(Bx.FirstExpression, S), R = X(Bx.SecondExpression, S)
		Dim Op = Bx.BinaryExpressionType
		Dim LDate = L.Type IsNot Nothing AndAlso L.Type.IsDate, RDate = R.Type IsNot Nothing AndAlso R.Type.IsDate
		Select Case Op
			Case BinaryExpressionType.Add
				If IsTextish(L) AndAlso IsTextish(R) AndAlso (L.Type IsNot Nothing OrElse R.Type IsNot Nothing) Then
					Return New TExpr($"({L.Sql} || {R.Sql})", TType.Text)
				End If
				If LDate AndAlso Not RDate Then Return New TExpr($"__dateadd({R.Sql}, {L.Sql})", L.Type)
				If RDate AndAlso Not LDate Then Return New TExpr($"__dateadd({L.Sql}, {R.Sql})", R.Type)
				Return New TExpr($"({L.Sql} + {R.Sql})", ArithType(L.Type, R.Type, Op))
			Case BinaryExpressionType.Subtract
				If LDate AndAlso Not RDate Then Return New TExpr($"__dateadd(-({R.Sql}), {L.Sql})", L.Type)
				Return New TExpr($"({L.Sql} - {R.Sql})", ArithType(L.Type, R.Type, Op))
			Case BinaryExpressionType.Multiply : Return New TExpr($"({L.Sql} * {R.Sql})", ArithType(L.Type, R.Type, Op))
			Case BinaryExpressionType.Divide
				Return New TExpr($"({L.Sql} / {R.Sql})", ArithType(L.Type, R.Type, Op))
			Case BinaryExpressionType.Modulo : Return New TExpr($"({L.Sql} % {R.Sql})", ArithType(L.Type, R.Type, Op))
			Case BinaryExpressionType.BitwiseAnd : Return New TExpr($"({L.Sql} & {R.Sql})", ArithType(L.Type, R.Type, Op))
			Case BinaryExpressionType.BitwiseOr : Return New TExpr($"({L.Sql} | {R.Sql})", ArithType(L.Type, R.Type, Op))
			Case Else : Return New TExpr($"(({L.Sql} | {R.Sql}) - ({L.Sql} & {R.Sql}))", ArithType(L.Type, R.Type, Op))
		End Select
	End Function

	Private Function Over(Fc As FunctionCall, S As QScope) As String
		If Fc.OverClause Is Nothing Then Return ""
		Dim O = Fc.OverClause, Parts As New List(Of String)
		If O.Partitions IsNot Nothing AndAlso O.Partitions.Count > 0 Then Parts.Add("PARTITION BY " & String.Join(", ", O.Partitions.Select(Function(P) X(P, S).Sql)))
		If O.OrderByClause IsNot Nothing Then Parts.Add(OrderBy(O.OrderByClause, S))
		Return " OVER (" & String.Join(" ", Parts) & ")"
	End Function

	Private Function Fn(Fc As FunctionCall, S As QScope) As TExpr
		Dim Name = Fc.FunctionName.Value
		Dim M As ModuleDef = Nothing
		If Fc.CallTarget IsNot Nothing OrElse (E.Modules.TryGetValue(Name, M) AndAlso M.IsFunction) Then
			M = E.GetModule(Name, True)
			Dim Args As New List(Of String)
			For I = 0 To Fc.Parameters.Count - 1
				Args.Add(Coerce(X(Fc.Parameters(I), S), If(I < M.Params.Count, M.Params(I).Type, Nothing)))
			Next
			Return New TExpr(M.Name & "(" & String.Join(", ", Args) & ")", M.Returns)
		End If
		Dim U = Name.ToUpperInvariant()
		Dim P = Fc.Parameters
		Dim A As Func(Of Integer, TExpr) = Function(I) X(P(I), S)
		Dim Dist = If(Fc.UniqueRowFilter = UniqueRowFilter.Distinct, "DISTINCT ", "")
		Select Case U
			Case "COUNT" : Return New TExpr($"COUNT({Dist}{A(0).Sql}){Over(Fc, S)}", TType.Int)
			Case "SUM", "AVG", "MIN", "MAX"
				Dim V = A(0), T = V.Type
				If T IsNot Nothing AndAlso (U = "SUM" OrElse U = "AVG") Then
					If T.IsInt Then
						T = If(T.Kind = SqlColType.BigInt, TType.Big, TType.Int)
					ElseIf T.Kind = SqlColType.Decimal Then
						T = New TType(SqlColType.Decimal, 38, If(U = "AVG", Math.Max(6, CInt(T.Scale)), T.Scale))
					End If
				End If
				Dim Sql = $"{U}({Dist}{V.Sql}){Over(Fc, S)}"
				If U = "AVG" AndAlso T IsNot Nothing AndAlso T.IsInt Then Sql = $"CAST({Sql} AS INTEGER)"
				Return New TExpr(Sql, T)
			Case "STRING_AGG"
				' Only the first two arguments are read and any WITHIN GROUP ordering is ignored,
				' so the concatenation follows SQLite's row order. SQL Server honours that
				' ordering.
				Return New TExpr($"group_concat({A(0).Sql}, {A(1).Sql})", TType.Text)
			Case "ROW_NUMBER" : Return New TExpr("ROW_NUMBER()" & Over(Fc, S), TType.Big)
			Case "ISNULL"
				Dim L = A(0), R = A(1)
				Return New TExpr($"IFNULL({L.Sql}, {Coerce(R, L.Type)})", If(L.Type, R.Type))
			Case "GETDATE" : Return New TExpr("__now()", TType.DT)
			Case "CONCAT"
				Return New TExpr("(" & String.Join(" || ", P.Select(Function(Z) $"IFNULL({ToText(X(Z, S), Nothing, 0)}, '')")) & ")", TType.Text)
			Case "ABS" : Dim V = A(0) : Return New TExpr($"abs({V.Sql})", V.Type)
			Case "ROUND"
				Dim V = A(0)
				If V.Type IsNot Nothing AndAlso V.Type.IsInt Then Return New TExpr($"CAST(round({V.Sql}, {A(1).Sql}) AS INTEGER)", V.Type)
				If V.Type IsNot Nothing AndAlso V.Type.Kind = SqlColType.Decimal Then Return New TExpr($"__cv({V.Sql}, {CInt(SqlColType.Decimal)}, {A(1).Sql})", V.Type)
				Return New TExpr($"round({V.Sql}, {A(1).Sql})", V.Type)
			Case "SCOPE_IDENTITY" : Return New TExpr(Bind("SCOPE_IDENTITY"), TType.Ident)
			Case Else : Throw NotSup("The function " & Name)
		End Select
	End Function

#End Region

#Region "Predicates"

	Public Function B(Bx As BooleanExpression, S As QScope) As String
		Select Case True
			Case TypeOf Bx Is BooleanComparisonExpression
				Dim C = DirectCast(Bx, BooleanComparisonExpression)
				Dim L = X(C.FirstExpression, S), R = X(C.SecondExpression, S)
				Dim Op As String
				Select Case C.ComparisonType
					Case BooleanComparisonType.Equals : Op = "="
					Case BooleanComparisonType.GreaterThan : Op = ">"
					Case BooleanComparisonType.LessThan : Op = "<"
					Case BooleanComparisonType.GreaterThanOrEqualTo, BooleanComparisonType.NotLessThan : Op = ">="
					Case BooleanComparisonType.LessThanOrEqualTo, BooleanComparisonType.NotGreaterThan : Op = "<="
					Case BooleanComparisonType.NotEqualToBrackets, BooleanComparisonType.NotEqualToExclamation : Op = "<>"
					Case Else : Throw NotSup("This comparison")
				End Select
				Return Compare(L, Op, R)
			Case TypeOf Bx Is BooleanBinaryExpression
				Dim C = DirectCast(Bx, BooleanBinaryExpression)
				Return $"({B(C.FirstExpression, S)} {If(C.BinaryExpressionType = BooleanBinaryExpressionType.And, "AND", "OR")} {B(C.SecondExpression, S)})"
			Case TypeOf Bx Is BooleanNotExpression
				Return $"NOT ({B(DirectCast(Bx, BooleanNotExpression).Expression, S)})"
			Case TypeOf Bx Is BooleanParenthesisExpression
				Return $"({B(DirectCast(Bx, BooleanParenthesisExpression).Expression, S)})"
			Case TypeOf Bx Is BooleanIsNullExpression
				Dim C = DirectCast(Bx, BooleanIsNullExpression)
				Return $"{X(C.Expression, S).Sql} IS {If(C.IsNot, "NOT ", "")}NULL"
			Case TypeOf Bx Is InPredicate
				Dim C = DirectCast(Bx, InPredicate)
				Dim L = X(C.Expression, S)
				Dim Nt = If(C.NotDefined, " NOT", "")
				If C.Subquery IsNot Nothing Then Return $"{L.Sql}{Nt} IN ({Query(C.Subquery.QueryExpression, S).Sql})"
				Dim Vals = C.Values.Select(Function(V) X(V, S)).ToList()
				Dim Ci = If(L.Type IsNot Nothing AndAlso L.Type.IsText AndAlso L.ColName Is Nothing, " COLLATE NOCASE", "")
				Return $"{L.Sql}{Ci}{Nt} IN ({String.Join(", ", Vals.Select(Function(V) Coerce(V, L.Type)))})"
			Case TypeOf Bx Is LikePredicate
				Dim C = DirectCast(Bx, LikePredicate)
				' The pattern passes straight to SQLite LIKE, which knows only % and _, unlike SQL
				' Server's LIKE, which also accepts [abc] and [^abc] character sets.
				Return $"{X(C.FirstExpression, S).Sql}{If(C.NotDefined, " NOT", "")} LIKE {X(C.SecondExpression, S).Sql}" &
					If(C.EscapeExpression Is Nothing, "", " ESCAPE " & X(C.EscapeExpression, S).Sql)
			Case TypeOf Bx Is BooleanTernaryExpression
				Dim C = DirectCast(Bx, BooleanTernaryExpression)
				Dim L = X(C.FirstExpression, S), Lo = X(C.SecondExpression, S), Hi = X(C.ThirdExpression, S)
				Dim T = If(L.Type IsNot Nothing AndAlso L.Type.IsDate, L.Type, If(Lo.Type IsNot Nothing AndAlso Lo.Type.IsDate, Lo.Type, Nothing))
				Dim Ci = If(L.Type IsNot Nothing AndAlso L.Type.IsText AndAlso Lo.Type IsNot Nothing AndAlso Lo.Type.IsText, " COLLATE NOCASE", "")
				Return $"{Coerce(L, T)}{Ci}{If(C.TernaryExpressionType = BooleanTernaryExpressionType.NotBetween, " NOT", "")} BETWEEN {Coerce(Lo, T)} AND {Coerce(Hi, T)}"
			Case TypeOf Bx Is ExistsPredicate
				Return $"EXISTS ({Query(DirectCast(Bx, ExistsPredicate).Subquery.QueryExpression, S).Sql})"
			Case Else
				Throw NotSup("The predicate " & Bx.GetType().Name)
		End Select
	End Function

	Private Shared Function Compare(L As TExpr, Op As String, R As TExpr) As String
		Dim LD = L.Type IsNot Nothing AndAlso L.Type.IsDate, RD = R.Type IsNot Nothing AndAlso R.Type.IsDate
		If LD AndAlso Not RD Then Return $"{L.Sql} {Op} {Coerce(R, L.Type)}"
		If RD AndAlso Not LD Then Return $"{Coerce(L, R.Type)} {Op} {R.Sql}"
		Dim Ci = If(L.Type IsNot Nothing AndAlso R.Type IsNot Nothing AndAlso L.Type.IsText AndAlso R.Type.IsText, " COLLATE NOCASE", "")
		' Trailing spaces count in this comparison, so 'a' = 'a ' is false. SQL Server pads the
		' shorter string and finds the two equal. NOCASE is added only when both sides are known
		' text, and it folds only ASCII letters.
		Return $"{L.Sql} {Op} {R.Sql}{Ci}"
	End Function

#End Region

#Region "Queries"

	Public Function SelectStmt(St As SelectStatement) As QResult
		If St.Into IsNot Nothing Then Throw NotSup("SELECT INTO")
		Dim Pre = WithClause(St.WithCtesAndXmlNamespaces)
		Dim R = Query(St.QueryExpression, Nothing)
		R.Sql = Pre & R.Sql
		Return R
	End Function

	Public Function WithClause(W As WithCtesAndXmlNamespaces) As String
		If W Is Nothing Then Return ""
		Dim Parts As New List(Of String)
		For Each C In W.CommonTableExpressions
			Dim R = Query(C.QueryExpression, Nothing)
			Dim Cols = R.Cols
			If C.Columns IsNot Nothing AndAlso C.Columns.Count > 0 Then
				Cols = C.Columns.Select(Function(I, K) New ColDef(I.Value, If(K < R.Cols.Count, R.Cols(K).Type, Nothing))).ToList()
			End If
			Ctes(C.ExpressionName.Value) = Cols
			Parts.Add(Q(C.ExpressionName.Value) & "(" & String.Join(", ", Cols.Select(Function(K, I) Q(If(K.Name = "", "c" & I, K.Name)))) & ") AS (" & R.Sql & ")")
		Next
		Return "WITH " & String.Join(", ", Parts) & " "
	End Function

	Public Function Query(Qe As QueryExpression, Parent As QScope, Optional Targets As List(Of ColDef) = Nothing) As QResult
		Select Case True
			Case TypeOf Qe Is QuerySpecification
				Return Spec(DirectCast(Qe, QuerySpecification), Parent, Targets)
			Case TypeOf Qe Is QueryParenthesisExpression
				Dim R = Query(DirectCast(Qe, QueryParenthesisExpression).QueryExpression, Parent, Targets)
				If Qe.OrderByClause IsNot Nothing Then R.Sql = "SELECT * FROM (" & R.Sql & ")" & TailOrder(Qe, R)
				Return R
			Case TypeOf Qe Is BinaryQueryExpression
				Dim Bq = DirectCast(Qe, BinaryQueryExpression)
				Dim A = Query(Bq.FirstQueryExpression, Parent, Targets), Bb = Query(Bq.SecondQueryExpression, Parent, Targets)
				Dim Op = If(Bq.BinaryQueryExpressionType = BinaryQueryExpressionType.Union, "UNION", If(Bq.BinaryQueryExpressionType = BinaryQueryExpressionType.Except, "EXCEPT", "INTERSECT"))
				For I = 0 To Math.Min(A.Cols.Count, Bb.Cols.Count) - 1
					A.Cols(I).Type = Wider(A.Cols(I).Type, Bb.Cols(I).Type)
				Next
				A.Sql = A.Sql & " " & Op & If(Bq.All, " ALL ", " ") & Bb.Sql & TailOrder(Qe, A)
				Return A
			Case Else
				Throw NotSup("This query form")
		End Select
	End Function

	Private Function TailOrder(Qe As QueryExpression, R As QResult) As String
		If Qe.OrderByClause Is Nothing Then Return ""
		Dim S As New QScope With {.Aliases = R.Cols, .InOrderBy = True}
		Return " " & OrderBy(Qe.OrderByClause, S)
	End Function

	Private Function OrderBy(O As OrderByClause, S As QScope) As String
		Return "ORDER BY " & String.Join(", ", O.OrderByElements.Select(Function(El)
																		   Dim V = X(El.Expression, S)
																		   Return V.Sql & If(El.SortOrder = SortOrder.Descending, " DESC", "")
																	   End Function))
	End Function

	Private Function Spec(Qs As QuerySpecification, Parent As QScope, Targets As List(Of ColDef)) As QResult
		Dim S As New QScope With {.Parent = Parent}
		Dim FromSql = ""
		If Qs.FromClause IsNot Nothing Then FromSql = " FROM " & String.Join(", ", Qs.FromClause.TableReferences.Select(Function(T) TableRef(T, S)))
		Dim R As New QResult, Items As New List(Of String)
		For Each El In Qs.SelectElements
			Select Case True
				Case TypeOf El Is SelectStarExpression
					Dim Qual = DirectCast(El, SelectStarExpression).Qualifier
					Dim QN = If(Qual Is Nothing, Nothing, Qual.Identifiers.Last().Value)
					For Each Sr In S.Srcs.Where(Function(Z) QN Is Nothing OrElse Z.Name.Equals(QN, StringComparison.OrdinalIgnoreCase))
						If Sr.Cols Is Nothing Then Throw NotSup("SELECT * over this source")
						For Each C In Sr.Cols
							Dim V As New TExpr(Q(Sr.Name) & "." & Q(C.Name), C.Type)
							Items.Add(Target(V, R.Cols.Count, Targets) & " AS " & Q(C.Name))
							R.Cols.Add(New ColDef(C.Name, C.Type))
						Next
					Next
				Case TypeOf El Is SelectScalarExpression
					Dim Se = DirectCast(El, SelectScalarExpression)
					Dim V = X(Se.Expression, S)
					Dim Name = If(Se.ColumnName IsNot Nothing, Se.ColumnName.Value, If(V.ColName, ""))
					Items.Add(Target(V, R.Cols.Count, Targets) & If(Name <> "", " AS " & Q(Name), ""))
					R.Cols.Add(New ColDef(Name, V.Type))
				Case TypeOf El Is SelectSetVariable
					Dim Sv = DirectCast(El, SelectSetVariable)
					Dim Slot As VarSlot = Nothing
					If Not F.Vars.TryGetValue(Sv.Variable.Name, Slot) Then Throw New EngineException($"Must declare the scalar variable ""{Sv.Variable.Name}"".", 137, 15)
					Items.Add(CoerceStore(X(Sv.Expression, S), Slot.Type))
					R.Assign.Add(Sv.Variable.Name)
			End Select
		Next
		S.Aliases = R.Cols
		Dim Sb As New Text.StringBuilder("SELECT ")
		If Qs.UniqueRowFilter = UniqueRowFilter.Distinct Then Sb.Append("DISTINCT ")
		Sb.Append(String.Join(", ", Items)).Append(FromSql)
		If Qs.WhereClause IsNot Nothing Then Sb.Append(" WHERE " & B(Qs.WhereClause.SearchCondition, S))
		If Qs.GroupByClause IsNot Nothing Then
			Sb.Append(" GROUP BY " & String.Join(", ", Qs.GroupByClause.GroupingSpecifications.Select(Function(G)
																										 Dim Eg = TryCast(G, ExpressionGroupingSpecification)
																										 If Eg Is Nothing Then Throw NotSup("This GROUP BY")
																										 Return X(Eg.Expression, S).Sql
																									 End Function)))
		End If
		If Qs.HavingClause IsNot Nothing Then Sb.Append(" HAVING " & B(Qs.HavingClause.SearchCondition, S))
		If Qs.OrderByClause IsNot Nothing Then
			S.InOrderBy = True
			Sb.Append(" " & OrderBy(Qs.OrderByClause, S))
			S.InOrderBy = False
		End If
		If Qs.TopRowFilter IsNot Nothing Then
			If Qs.TopRowFilter.Percent Then Throw NotSup("TOP PERCENT")
			' TOP becomes LIMIT and its WITH TIES flag is never read, so tied rows past the limit
			' are dropped. SQL Server returns those rows.
			Sb.Append(" LIMIT " & X(Qs.TopRowFilter.Expression, S).Sql)
		ElseIf Qs.OffsetClause IsNot Nothing Then
			Sb.Append(" LIMIT " & If(Qs.OffsetClause.FetchExpression Is Nothing, "-1", X(Qs.OffsetClause.FetchExpression, S).Sql) & " OFFSET " & X(Qs.OffsetClause.OffsetExpression, S).Sql)
		End If
		R.Sql = Sb.ToString()
		Return R
	End Function

	Private Shared Function Target(V As TExpr, I As Integer, Targets As List(Of ColDef)) As String
		If Targets Is Nothing OrElse I >= Targets.Count Then Return V.Sql
		Return CoerceStore(V, Targets(I).Type)
	End Function

	Public Function TableRef(T As TableReference, S As QScope) As String
		Select Case True
			Case TypeOf T Is NamedTableReference
				Dim N = DirectCast(T, NamedTableReference)
				Dim Name = N.SchemaObject.BaseIdentifier.Value, Al = N.Alias?.Value
				Dim Cols As List(Of ColDef) = Nothing
				If Not Ctes.TryGetValue(Name, Cols) Then
					Dim O = E.GetObj(Name)
					Name = O.Name : Cols = O.Cols
				End If
				S.Srcs.Add(New Src With {.Name = If(Al, Name), .Cols = Cols, .Table = Name})
				Return Q(Name) & If(Al Is Nothing, "", " AS " & Q(Al))
			Case TypeOf T Is QueryDerivedTable
				Dim D = DirectCast(T, QueryDerivedTable)
				Dim R = Query(D.QueryExpression, S.Parent)
				Dim Cols = R.Cols
				If D.Columns IsNot Nothing AndAlso D.Columns.Count > 0 Then Throw NotSup("A derived table column list")
				S.Srcs.Add(New Src With {.Name = D.Alias.Value, .Cols = Cols})
				Return "(" & R.Sql & ") AS " & Q(D.Alias.Value)
			Case TypeOf T Is QualifiedJoin
				Dim J = DirectCast(T, QualifiedJoin)
				Dim A = TableRef(J.FirstTableReference, S), Bb = TableRef(J.SecondTableReference, S)
				Dim K = If(J.QualifiedJoinType = QualifiedJoinType.Inner, " JOIN ", If(J.QualifiedJoinType = QualifiedJoinType.LeftOuter, " LEFT JOIN ",
						If(J.QualifiedJoinType = QualifiedJoinType.RightOuter, " RIGHT JOIN ", " FULL JOIN ")))
				Return A & K & Bb & " ON " & B(J.SearchCondition, S)
			Case TypeOf T Is UnqualifiedJoin
				Dim J = DirectCast(T, UnqualifiedJoin)
				If J.UnqualifiedJoinType <> UnqualifiedJoinType.CrossJoin Then Throw NotSup("APPLY")
				Return TableRef(J.FirstTableReference, S) & " CROSS JOIN " & TableRef(J.SecondTableReference, S)
			Case TypeOf T Is JoinParenthesisTableReference
				Return "(" & TableRef(DirectCast(T, JoinParenthesisTableReference).Join, S) & ")"
			Case TypeOf T Is GlobalFunctionTableReference OrElse TypeOf T Is SchemaObjectFunctionTableReference
				Dim G = TryCast(T, GlobalFunctionTableReference)
				Dim Name = If(G IsNot Nothing, G.Name.Value, DirectCast(T, SchemaObjectFunctionTableReference).SchemaObject.BaseIdentifier.Value)
				Dim Ps = If(G IsNot Nothing, G.Parameters, DirectCast(T, SchemaObjectFunctionTableReference).Parameters)
				Dim Al = DirectCast(T, TableReferenceWithAlias).Alias?.Value
				If Not Name.Equals("STRING_SPLIT", StringComparison.OrdinalIgnoreCase) Then Throw NotSup("The table function " & Name)
				Dim Str = X(Ps(0), S).Sql, Sep = X(Ps(1), S).Sql
				Al = If(Al, "STRING_SPLIT")
				S.Srcs.Add(New Src With {.Name = Al, .Cols = New List(Of ColDef) From {New ColDef("value", TType.Text)}})
				Return $"(SELECT CAST(value AS TEXT) AS value FROM json_each('[""' || replace(replace(replace({Str}, '\', '\\'), '""', '\""'), {Sep}, '"",""') || '""]')) AS {Q(Al)}"
			Case Else
				Throw NotSup("The table source " & T.GetType().Name)
		End Select
	End Function

#End Region

#Region "DML"

	''' <summary>INSERT: SQL and the target table.</summary>
	Public Function Insert(St As InsertStatement, ByRef Obj As ObjDef) As String
		Dim Sp = St.InsertSpecification
		If Sp.OutputClause IsNot Nothing OrElse Sp.OutputIntoClause IsNot Nothing Then Throw NotSup("OUTPUT")
		Dim Pre = WithClause(St.WithCtesAndXmlNamespaces)
		Dim Tn = TryCast(Sp.Target, NamedTableReference)
		If Tn Is Nothing Then Throw NotSup("This INSERT target")
		Obj = E.GetObj(Tn.SchemaObject.BaseIdentifier.Value)
		Dim O = Obj
		Dim Cols As List(Of ColDef)
		If Sp.Columns IsNot Nothing AndAlso Sp.Columns.Count > 0 Then
			Cols = Sp.Columns.Select(Function(C)
										 Dim N = C.MultiPartIdentifier.Identifiers.Last().Value
										 Dim D = O.Col(N)
										 If D Is Nothing Then Throw New EngineException($"Invalid column name '{N}'.", 207)
										 Return D
									 End Function).ToList()
		Else
			Cols = O.Cols.Where(Function(C) Not C.Identity AndAlso C.Type.Kind <> SqlColType.RowVersion).ToList()
		End If
		Dim Rv = O.RvCol
		Dim Names = String.Join(", ", Cols.Select(Function(C) Q(C.Name)).Concat(If(Rv Is Nothing, {}, {Q(Rv.Name)})))
		Dim Head = $"INSERT INTO {Q(O.Name)} ({Names}) "
		Dim Vs = TryCast(Sp.InsertSource, ValuesInsertSource)
		If Vs IsNot Nothing Then
			If Vs.IsDefaultValues Then Return If(Rv Is Nothing, $"INSERT INTO {Q(O.Name)} DEFAULT VALUES", $"INSERT INTO {Q(O.Name)} ({Q(Rv.Name)}) VALUES (__rvnext())")
			Dim S As New QScope
			Dim Rows = Vs.RowValues.Select(Function(Rw)
											   ' The same message and number are raised whether a
											   ' row has more or fewer values than the column list,
											   ' unlike SQL Server, which reports each direction
											   ' with its own message.
											   If Rw.ColumnValues.Count <> Cols.Count Then Throw New EngineException("There are fewer columns in the INSERT statement than values specified in the VALUES clause.", 109, 15)
											   Dim Vals = Rw.ColumnValues.Select(Function(V, I)
																					 If TypeOf V Is DefaultLiteral Then Throw NotSup("DEFAULT in VALUES")
																					 Return CoerceStore(X(V, S), Cols(I).Type)
																				 End Function).ToList()
											   If Rv IsNot Nothing Then Vals.Add("__rvnext()")
											   Return "(" & String.Join(", ", Vals) & ")"
										   End Function)
			Return Head & "VALUES " & String.Join(", ", Rows)
		End If
		Dim Ss = TryCast(Sp.InsertSource, SelectInsertSource)
		If Ss Is Nothing Then Throw NotSup("INSERT ... EXEC")
		Dim R = Query(Ss.Select, Nothing, Cols)
		Return Pre & Head & If(Rv Is Nothing, R.Sql, "SELECT *, __rvnext() FROM (" & R.Sql & ")")
	End Function

	Public Function Update(St As UpdateStatement) As String
		Dim Sp = St.UpdateSpecification
		If Sp.OutputClause IsNot Nothing OrElse Sp.TopRowFilter IsNot Nothing Then Throw NotSup("UPDATE with OUTPUT or TOP")
		Dim Pre = WithClause(St.WithCtesAndXmlNamespaces)
		Dim Tn = TryCast(Sp.Target, NamedTableReference)
		If Tn Is Nothing Then Throw NotSup("This UPDATE target")
		Dim TName = Tn.SchemaObject.BaseIdentifier.Value
		Dim S As New QScope
		Dim FromSql As String = Nothing, Match As Src = Nothing, O As ObjDef
		If Sp.FromClause IsNot Nothing Then
			FromSql = String.Join(", ", Sp.FromClause.TableReferences.Select(Function(T) TableRef(T, S)))
			Match = S.Srcs.Find(Function(Z) Z.Name.Equals(TName, StringComparison.OrdinalIgnoreCase) AndAlso Z.Table IsNot Nothing)
		End If
		If Match IsNot Nothing Then
			O = E.GetObj(Match.Table)
		Else
			O = E.GetObj(TName)
			S.Srcs.Insert(0, New Src With {.Name = O.Name, .Cols = O.Cols, .Table = O.Name})
		End If
		Dim Sets As New List(Of String)
		For Each Sc In Sp.SetClauses
			Dim A = TryCast(Sc, AssignmentSetClause)
			If A Is Nothing OrElse A.Variable IsNot Nothing OrElse A.Column Is Nothing Then Throw NotSup("This SET clause")
			Dim CN = A.Column.MultiPartIdentifier.Identifiers.Last().Value
			Dim C = O.Col(CN)
			If C Is Nothing Then Throw New EngineException($"Invalid column name '{CN}'.", 207)
			Dim V = X(A.NewValue, S)
			Select Case A.AssignmentKind
				Case AssignmentKind.Equals
				Case AssignmentKind.AddEquals
					V = New TExpr(If(C.Type.IsText, $"({Q(C.Name)} || {V.Sql})", $"({Q(C.Name)} + {V.Sql})"), C.Type)
				Case AssignmentKind.SubtractEquals : V = New TExpr($"({Q(C.Name)} - {V.Sql})", C.Type)
				Case Else : Throw NotSup("This assignment")
			End Select
			Sets.Add(Q(C.Name) & " = " & CoerceStore(V, C.Type))
		Next
		If O.RvCol IsNot Nothing Then Sets.Add(Q(O.RvCol.Name) & " = __rvnext()")
		Dim Where = If(Sp.WhereClause Is Nothing, Nothing, B(Sp.WhereClause.SearchCondition, S))
		If Sp.WhereClause IsNot Nothing AndAlso Sp.WhereClause.Cursor IsNot Nothing Then Throw NotSup("WHERE CURRENT OF")
		Dim Sql As String
		If Match IsNot Nothing Then
			Sql = $"UPDATE {Q(O.Name)} AS ""__u"" SET {String.Join(", ", Sets)} FROM {FromSql} WHERE ""__u"".rowid = {Q(Match.Name)}.rowid" & If(Where Is Nothing, "", " AND " & Where)
		Else
			Sql = $"UPDATE {Q(O.Name)} SET {String.Join(", ", Sets)}" & If(FromSql Is Nothing, "", " FROM " & FromSql) & If(Where Is Nothing, "", " WHERE " & Where)
		End If
		Return Pre & Sql
	End Function

	Public Function Delete(St As DeleteStatement) As String
		Dim Sp = St.DeleteSpecification
		If Sp.OutputClause IsNot Nothing OrElse Sp.TopRowFilter IsNot Nothing Then Throw NotSup("DELETE with OUTPUT or TOP")
		Dim Pre = WithClause(St.WithCtesAndXmlNamespaces)
		Dim Tn = TryCast(Sp.Target, NamedTableReference)
		If Tn Is Nothing Then Throw NotSup("This DELETE target")
		Dim TName = Tn.SchemaObject.BaseIdentifier.Value
		If Sp.FromClause Is Nothing Then
			Dim O = E.GetObj(TName)
			Dim S As New QScope
			S.Srcs.Add(New Src With {.Name = O.Name, .Cols = O.Cols, .Table = O.Name})
			Return Pre & $"DELETE FROM {Q(O.Name)}" & If(Sp.WhereClause Is Nothing, "", " WHERE " & B(Sp.WhereClause.SearchCondition, S))
		End If
		Dim Fs As New QScope
		Dim FromSql = String.Join(", ", Sp.FromClause.TableReferences.Select(Function(T) TableRef(T, Fs)))
		Dim Where = If(Sp.WhereClause Is Nothing, "", " WHERE " & B(Sp.WhereClause.SearchCondition, Fs))
		Dim M = Fs.Srcs.Find(Function(Z) Z.Name.Equals(TName, StringComparison.OrdinalIgnoreCase) AndAlso Z.Table IsNot Nothing)
		If M IsNot Nothing Then Return Pre & $"DELETE FROM {Q(M.Table)} WHERE rowid IN (SELECT {Q(M.Name)}.rowid FROM {FromSql}{Where})"
		Throw NotSup("This DELETE ... FROM")
	End Function

#End Region

End Class
