' Stand-in for SQL Server (part of stubs/SqlServer): rewrites a parsed T-SQL fragment into SQLite SQL, token by token,
' replacing only the constructs where SQLite differs, and infers the SQL Server type of expressions.
Imports System.Text
Imports System.Text.RegularExpressions
Imports Microsoft.SqlServer.TransactSql.ScriptDom

Public Class Translator
    ReadOnly E As Engine, Toks As IList(Of TSqlParserToken)
    ReadOnly Rw As New Dictionary(Of Integer, List(Of TSqlFragment)), Active As New HashSet(Of TSqlFragment), DateLits As New HashSet(Of TSqlFragment), NumLits As New HashSet(Of TSqlFragment)
    ReadOnly Aliases As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ReadOnly Derived As New Dictionary(Of String, List(Of (Query As QueryExpression, Cols As IList(Of Identifier))))(StringComparer.OrdinalIgnoreCase)
    Public SetVarMode As Boolean
    ReadOnly Rounded As New HashSet(Of TSqlFragment), Resolving As New HashSet(Of QueryExpression)
    ReadOnly OrderBinds As New Dictionary(Of TSqlFragment, ScalarExpression), OuterAggs As New HashSet(Of TSqlFragment)
    Dim Depth As Integer
    Shared ReadOnly SqliteOnlyKeywords As String() = {"limit", "notnull", "autoincrement", "deferrable", "returning", "glob", "regexp", "offset", "nothing"}
    Shared ReadOnly GuidRx As New Regex("^\{?[0-9a-fA-F]{8}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{4}-[0-9a-fA-F]{12}\}?$")

    Class Walker : Inherits TSqlFragmentVisitor
        ReadOnly F As Action(Of TSqlFragment)
        Sub New(f As Action(Of TSqlFragment))
            Me.F = f
        End Sub
        Public Overrides Sub Visit(node As TSqlFragment)
            F(node)
        End Sub
    End Class

    Sub New(engine As Engine, root As TSqlFragment)
        E = engine : Toks = root.ScriptTokenStream
        root.Accept(New Walker(AddressOf CollectTableNames))
        root.Accept(New Walker(AddressOf MarkRewrites))
    End Sub

    Sub CollectTableNames(n As TSqlFragment)
        Select Case True
            Case TypeOf n Is NamedTableReference
                Dim t = CType(n, NamedTableReference), name = t.SchemaObject.BaseIdentifier.Value
                If t.SchemaObject.SchemaIdentifier IsNot Nothing AndAlso t.SchemaObject.SchemaIdentifier.Value.ToLowerInvariant() = "information_schema" Then name = "information_schema_" & name
                Aliases(If(t.Alias?.Value, name)) = name
                If Not Aliases.ContainsKey(name) Then Aliases(name) = name
            Case TypeOf n Is QueryDerivedTable
                Dim d = CType(n, QueryDerivedTable)
                If d.Alias IsNot Nothing Then AddDerived(d.Alias.Value, d.QueryExpression, d.Columns)
            Case TypeOf n Is CommonTableExpression
                Dim c = CType(n, CommonTableExpression)
                AddDerived(c.ExpressionName.Value, c.QueryExpression, c.Columns)
        End Select
    End Sub

    ' Derived tables and CTEs by name; nested ones may share a name (outer first).
    Sub AddDerived(name As String, q As QueryExpression, cols As IList(Of Identifier))
        If Not Derived.ContainsKey(name) Then Derived(name) = New List(Of (Query As QueryExpression, Cols As IList(Of Identifier)))
        Derived(name).Add((q, cols))
    End Sub

    Sub Reg(n As TSqlFragment)
        Dim l As List(Of TSqlFragment) = Nothing
        If Not Rw.TryGetValue(n.FirstTokenIndex, l) Then l = New List(Of TSqlFragment) : Rw(n.FirstTokenIndex) = l
        l.Add(n)
    End Sub

    ' A literal compared with (or set to) a date or a number is converted to that type, as SQL Server converts it.
    Sub TypedWith(a As ScalarExpression, ParamArray others As ScalarExpression())
        Dim t = Base(InferType(a))
        For Each o In others
            If IsDate(t) AndAlso TypeOf o Is Literal Then DateLits.Add(o)
            If IsNum(t) AndAlso TypeOf o Is StringLiteral Then NumLits.Add(o)
        Next
    End Sub

    Sub MarkRewrites(n As TSqlFragment)
        Select Case True
            Case TypeOf n Is StringLiteral, TypeOf n Is BinaryLiteral, TypeOf n Is LeftFunctionCall, TypeOf n Is RightFunctionCall,
                 TypeOf n Is ConvertCall, TypeOf n Is CastCall, TypeOf n Is TryConvertCall, TypeOf n Is TryCastCall, TypeOf n Is TopRowFilter,
                 TypeOf n Is WithCtesAndXmlNamespaces, TypeOf n Is GlobalVariableExpression, TypeOf n Is ParameterlessCall,
                 TypeOf n Is VariableReference, TypeOf n Is SelectSetVariable, TypeOf n Is InsertSpecification,
                 TypeOf n Is UpdateSpecification, TypeOf n Is DeleteSpecification
                Reg(n)
            Case TypeOf n Is IntegerLiteral, TypeOf n Is NumericLiteral
                If DateLits.Contains(n) Then Reg(n)
            Case TypeOf n Is FunctionCall
                Dim f = CType(n, FunctionCall)
                If f.CallTarget IsNot Nothing OrElse {"isnull", "dateadd", "datediff", "datepart", "datename", "scope_identity", "ident_current", "count_big"}.Contains(f.FunctionName.Value.ToLowerInvariant()) Then Reg(n)
            Case TypeOf n Is BinaryExpression
                If CType(n, BinaryExpression).BinaryExpressionType = BinaryExpressionType.Add OrElse CType(n, BinaryExpression).BinaryExpressionType = BinaryExpressionType.Subtract Then Reg(n)
            Case TypeOf n Is QuerySpecification
                If CType(n, QuerySpecification).TopRowFilter IsNot Nothing Then Reg(n)
            Case TypeOf n Is SchemaObjectName
                If CType(n, SchemaObjectName).SchemaIdentifier IsNot Nothing OrElse CType(n, SchemaObjectName).DatabaseIdentifier IsNot Nothing Then Reg(n)
            Case TypeOf n Is NamedTableReference
                If CType(n, NamedTableReference).TableHints.Count > 0 Then Reg(n)
            Case TypeOf n Is LikePredicate
                If TypeOf CType(n, LikePredicate).SecondExpression Is StringLiteral AndAlso CType(CType(n, LikePredicate).SecondExpression, StringLiteral).Value.Contains("["c) Then Throw Engine.Unsupported(n, "LIKE with [..] patterns")
            Case TypeOf n Is UnqualifiedJoin
                If CType(n, UnqualifiedJoin).UnqualifiedJoinType <> UnqualifiedJoinType.CrossJoin Then Throw Engine.Unsupported(n, "CROSS/OUTER APPLY")
            Case TypeOf n Is ColumnReferenceExpression
                If If(CType(n, ColumnReferenceExpression).MultiPartIdentifier?.Count, 0) > 2 Then Reg(n)
            Case TypeOf n Is BooleanComparisonExpression
                Dim b = CType(n, BooleanComparisonExpression), ta = Base(InferType(b.FirstExpression)), tb = Base(InferType(b.SecondExpression))
                TypedWith(b.FirstExpression, b.SecondExpression) : TypedWith(b.SecondExpression, b.FirstExpression)
                If (IsStr(ta) OrElse IsStr(tb)) AndAlso Not {ta, tb}.Any(Function(t) IsDate(t) OrElse t = "uniqueidentifier") AndAlso
                    TypeOf b.FirstExpression IsNot ColumnReferenceExpression AndAlso TypeOf b.SecondExpression IsNot ColumnReferenceExpression Then Reg(n)
                For Each x In {b.FirstExpression, b.SecondExpression}
                    If TypeOf x Is ColumnReferenceExpression AndAlso {"money", "smallmoney", "decimal", "numeric"}.Contains(Base(InferType(x))) Then Rounded.Add(x) : Reg(x)
                Next
            Case TypeOf n Is BooleanTernaryExpression
                Dim b = CType(n, BooleanTernaryExpression)
                TypedWith(b.FirstExpression, b.SecondExpression, b.ThirdExpression)
            Case TypeOf n Is InPredicate
                Dim p = CType(n, InPredicate)
                TypedWith(p.Expression, p.Values.ToArray())
            Case TypeOf n Is AssignmentSetClause
                Dim a = CType(n, AssignmentSetClause)
                If a.Column IsNot Nothing Then TypedWith(a.Column, a.NewValue)
            Case TypeOf n Is WhereClause
                ' an aggregate in a WHERE (not in a query of its own) is one of an outer query, which SQL Server evaluates there;
                ' SQLite takes it so only from a select list, so it goes out as (SELECT agg(..)).
                Dim inner As New List(Of TSqlFragment), aggs As New List(Of TSqlFragment)
                n.Accept(New Walker(Sub(x)
                                        If TypeOf x Is QuerySpecification Then inner.Add(x)
                                        If TypeOf x Is FunctionCall AndAlso {"max", "min", "sum", "avg", "count", "count_big"}.Contains(CType(x, FunctionCall).FunctionName.Value.ToLowerInvariant()) Then aggs.Add(x)
                                    End Sub))
                For Each a In aggs.Where(Function(f) Not inner.Any(Function(q) q.FirstTokenIndex <= f.FirstTokenIndex AndAlso f.LastTokenIndex <= q.LastTokenIndex))
                    If OuterAggs.Add(a) Then Reg(a)
                Next
        End Select
        If TypeOf n Is QueryExpression AndAlso CType(n, QueryExpression).OrderByClause IsNot Nothing Then BindOrderBy(CType(n, QueryExpression))
        Dim ins = TryCast(n, InsertSpecification)
        If ins IsNot Nothing AndAlso TypeOf ins.InsertSource Is ValuesInsertSource AndAlso TypeOf ins.Target Is NamedTableReference Then
            Dim table = CType(ins.Target, NamedTableReference).SchemaObject.BaseIdentifier.Value
            For Each rv In CType(ins.InsertSource, ValuesInsertSource).RowValues
                For i = 0 To Math.Min(rv.ColumnValues.Count, ins.Columns.Count) - 1
                    If IsDate(Base(E.Db.ColumnType(E.Conn, table, ins.Columns(i).MultiPartIdentifier.Identifiers.Last().Value))) AndAlso TypeOf rv.ColumnValues(i) Is Literal Then DateLits.Add(rv.ColumnValues(i))
                Next
            Next
        End If
    End Sub

    ' SQL Server binds a bare ORDER BY name to the output column of that name (its alias, or an unaliased column's own name)
    ' before the FROM tables; SQLite matches aliases only, so such a name goes out as that column's expression.
    Sub BindOrderBy(q As QueryExpression)
        Dim spec = FirstSpec(q)
        If spec Is Nothing Then Return
        For Each el In q.OrderByClause.OrderByElements
            Dim c = TryCast(el.Expression, ColumnReferenceExpression)
            If c?.MultiPartIdentifier Is Nothing OrElse c.MultiPartIdentifier.Count <> 1 Then Continue For
            Dim name = c.MultiPartIdentifier.Identifiers(0).Value
            Dim hits = spec.SelectElements.OfType(Of SelectScalarExpression)().Where(Function(s) String.Equals(If(s.ColumnName?.Value, TryCast(s.Expression, ColumnReferenceExpression)?.MultiPartIdentifier?.Identifiers.Last().Value), name, StringComparison.OrdinalIgnoreCase)).ToList()
            If hits.Select(Function(s) Raw(s.Expression).ToLowerInvariant()).Distinct().Count() > 1 Then Throw New SqlError(209, "Ambiguous column name '" & name & "'.")
            If hits.Count > 0 AndAlso hits(0).ColumnName Is Nothing Then OrderBinds(c) = hits(0).Expression : Reg(c)
        Next
    End Sub

    '---------------------------------------------------------------- emitting
    Public Function Emit(f As TSqlFragment) As String
        Return EmitRange(f.FirstTokenIndex, f.LastTokenIndex)
    End Function

    Public Function EmitRange(a As Integer, b As Integer) As String
        Dim sb As New StringBuilder, i = a
        While i <= b
            Dim best As TSqlFragment = Nothing, l As List(Of TSqlFragment) = Nothing
            If Rw.TryGetValue(i, l) Then
                For Each n In l
                    If Not Active.Contains(n) AndAlso n.LastTokenIndex <= b AndAlso (best Is Nothing OrElse n.LastTokenIndex > best.LastTokenIndex) Then best = n
                Next
            End If
            If best Is Nothing Then
                Dim t = Toks(i)
                ' T-SQL lexes "1LEFT" (and '1'AND, whose literal is written as 1) as 1 LEFT; SQLite needs the space.
                If sb.Length > 0 AndAlso Char.IsDigit(sb(sb.Length - 1)) AndAlso t.Text.Length > 0 AndAlso Char.IsLetter(t.Text(0)) Then sb.Append(" ")
                sb.Append(If(t.TokenType = TSqlTokenType.Identifier AndAlso SqliteOnlyKeywords.Contains(t.Text.ToLowerInvariant()), Engine.Q(t.Text), t.Text)) : i += 1
            Else
                Active.Add(best)
                sb.Append(Rewrite(best))
                Active.Remove(best)
                i = best.LastTokenIndex + 1
            End If
        End While
        Return sb.ToString()
    End Function

    Function Raw(f As TSqlFragment) As String
        Return TokensOf(f)
    End Function
    Public Shared Function TokensOf(f As TSqlFragment) As String
        Return String.Join("", Enumerable.Range(f.FirstTokenIndex, Math.Max(0, f.LastTokenIndex - f.FirstTokenIndex + 1)).Select(Function(i) f.ScriptTokenStream(i).Text))
    End Function

    Function Lit(s As String) As String
        Return "'" & s.Replace("'", "''") & "'"
    End Function

    Function Rewrite(n As TSqlFragment) As String
        Select Case True
            Case TypeOf n Is StringLiteral
                Dim v = CType(n, StringLiteral).Value
                Dim x As Double
                If DateLits.Contains(n) AndAlso Funcs.ToDate(v).HasValue Then
                    v = Engine.Iso(Funcs.ToDate(v).Value)
                ElseIf NumLits.Contains(n) AndAlso (v.Trim() = "" OrElse Double.TryParse(v, Globalization.NumberStyles.Float, Globalization.CultureInfo.InvariantCulture, x)) Then
                    Return Funcs.ToStr(x)   ' '' is 0
                ElseIf GuidRx.IsMatch(v) Then
                    v = v.Trim("{}".ToCharArray()).ToUpperInvariant()
                End If
                Return Lit(v)
            Case TypeOf n Is IntegerLiteral, TypeOf n Is NumericLiteral
                Return Lit(Engine.Iso(New Date(1900, 1, 1).AddDays(Double.Parse(CType(n, Literal).Value, Globalization.CultureInfo.InvariantCulture))))
            Case TypeOf n Is BinaryLiteral
                Dim v = CType(n, BinaryLiteral).Value
                Return "X'" & If(v.Length > 2, v.Substring(2), "") & If(v.Length Mod 2 = 1, "0", "") & "'"
            Case TypeOf n Is FunctionCall
                Dim f = CType(n, FunctionCall), name = f.FunctionName.Value.ToLowerInvariant()
                Select Case name
                    Case "isnull" : name = "ifnull"
                    Case "scope_identity", "ident_current" : Return "last_insert_rowid()"
                    Case "count_big" : name = "count"
                    Case "dateadd", "datediff", "datepart", "datename"
                        Return name & "(" & Lit(Raw(f.Parameters(0)).Trim()) & ", " & String.Join(", ", f.Parameters.Skip(1).Select(Function(p) Emit(p))) & ")"
                End Select
                Return If(OuterAggs.Contains(n), "(SELECT ", "") & name & EmitRange(f.FunctionName.LastTokenIndex + 1, f.LastTokenIndex) & If(OuterAggs.Contains(n), ")", "")
            Case TypeOf n Is LeftFunctionCall
                Return "tleft(" & String.Join(", ", CType(n, LeftFunctionCall).Parameters.Select(Function(p) Emit(p))) & ")"
            Case TypeOf n Is RightFunctionCall
                Return "tright(" & String.Join(", ", CType(n, RightFunctionCall).Parameters.Select(Function(p) Emit(p))) & ")"
            Case TypeOf n Is ConvertCall
                Dim c = CType(n, ConvertCall)
                Return "tconvert(" & Lit(TypeText(c.DataType)) & ", " & Emit(c.Parameter) & ", " & If(c.Style Is Nothing, "NULL", Emit(c.Style)) & ", " & Lit(If(InferType(c.Parameter), "")) & ")"
            Case TypeOf n Is TryConvertCall
                Dim c = CType(n, TryConvertCall)
                Return "tconvert(" & Lit(TypeText(c.DataType)) & ", " & Emit(c.Parameter) & ", " & If(c.Style Is Nothing, "NULL", Emit(c.Style)) & ", " & Lit(If(InferType(c.Parameter), "")) & ")"
            Case TypeOf n Is CastCall
                Dim c = CType(n, CastCall)
                Return "tconvert(" & Lit(TypeText(c.DataType)) & ", " & Emit(c.Parameter) & ", NULL, " & Lit(If(InferType(c.Parameter), "")) & ")"
            Case TypeOf n Is TryCastCall
                Dim c = CType(n, TryCastCall)
                Return "tconvert(" & Lit(TypeText(c.DataType)) & ", " & Emit(c.Parameter) & ", NULL, " & Lit(If(InferType(c.Parameter), "")) & ")"
            Case TypeOf n Is BinaryExpression
                Dim b = CType(n, BinaryExpression), ta = Base(InferType(b.FirstExpression)), tb = Base(InferType(b.SecondExpression))
                If b.BinaryExpressionType = BinaryExpressionType.Subtract Then
                    If IsDate(ta) AndAlso IsNum(tb) Then Return "dateadd('day', -(" & Emit(b.SecondExpression) & "), " & Emit(b.FirstExpression) & ")"
                    Return Emit(n)
                End If
                If IsStr(ta) OrElse IsStr(tb) Then Return "(" & Emit(b.FirstExpression) & " || " & Emit(b.SecondExpression) & ")"
                If IsDate(ta) AndAlso IsNum(tb) Then Return "dateadd('day', " & Emit(b.SecondExpression) & ", " & Emit(b.FirstExpression) & ")"
                If IsNum(ta) AndAlso IsDate(tb) Then Return "dateadd('day', " & Emit(b.FirstExpression) & ", " & Emit(b.SecondExpression) & ")"
                If IsNum(ta) AndAlso IsNum(tb) Then Return Emit(n)
                Return "tadd(" & Emit(b.FirstExpression) & ", " & Emit(b.SecondExpression) & ")"
            Case TypeOf n Is QuerySpecification
                Dim q = CType(n, QuerySpecification)
                If q.TopRowFilter.Percent OrElse q.TopRowFilter.WithTies Then Throw Engine.Unsupported(q.TopRowFilter, "TOP PERCENT / WITH TIES")
                Return Emit(n) & " LIMIT " & Emit(q.TopRowFilter.Expression)
            Case TypeOf n Is TopRowFilter
                Return ""
            Case TypeOf n Is WithCtesAndXmlNamespaces
                Return "WITH RECURSIVE" & EmitRange(n.FirstTokenIndex + 1, n.LastTokenIndex)
            Case TypeOf n Is SchemaObjectName
                Dim s = CType(n, SchemaObjectName), sch = If(s.SchemaIdentifier?.Value, "").ToLowerInvariant()
                If sch = "information_schema" OrElse sch = "sys" Then Return Engine.Q(sch & "_" & s.BaseIdentifier.Value.ToLowerInvariant())
                Return Raw(s.BaseIdentifier)
            Case TypeOf n Is NamedTableReference
                Dim t = CType(n, NamedTableReference)
                Return Emit(t.SchemaObject) & If(t.Alias Is Nothing, "", " " & Raw(t.Alias))
            Case TypeOf n Is ColumnReferenceExpression
                If OrderBinds.ContainsKey(n) Then Return Emit(OrderBinds(n))
                Dim ids = CType(n, ColumnReferenceExpression).MultiPartIdentifier.Identifiers
                Dim col = If(ids.Count > 2, Engine.Q(ids(ids.Count - 2).Value) & "." & Engine.Q(ids.Last().Value), Emit(n))
                If Not Rounded.Contains(n) Then Return col
                Dim t = InferType(CType(n, ColumnReferenceExpression)), a = Args(t)
                ' money and decimal compare at their scale, as SQL Server stores them exactly
                Return "round(" & col & ", " & If(Base(t).Contains("money"), "4", If(a.Length > 1, a(1), "0")) & ")"
            Case TypeOf n Is GlobalVariableExpression
                Select Case CType(n, GlobalVariableExpression).Name.ToLowerInvariant()
                    Case "@@identity" : Return "last_insert_rowid()"
                    Case "@@rowcount" : Return "changes()"
                    Case "@@trancount" : Return E.TranCount.ToString()
                    Case "@@error", "@@spid" : Return "0"
                    Case "@@datefirst" : Return E.DateFirst.ToString()
                    Case "@@version" : Return "'Microsoft SQL Server 2019 (SQL Server stand-in on SQLite)'"
                    Case "@@servername" : Return "'" & Environment.MachineName & "'"
                End Select
                Throw Engine.Unsupported(n)
            Case TypeOf n Is ParameterlessCall
                If CType(n, ParameterlessCall).ParameterlessCallType = ParameterlessCallType.CurrentTimestamp Then Return "getdate()"
                Return "'dbo'"
            Case TypeOf n Is VariableReference
                Dim v = CType(n, VariableReference).Name.ToLowerInvariant()
                Return If(SetVarMode, "getvar('" & v & "')", v)
            Case TypeOf n Is SelectSetVariable
                Dim s = CType(n, SelectSetVariable), v = s.Variable.Name.ToLowerInvariant()
                If s.AssignmentKind <> AssignmentKind.Equals Then Throw Engine.Unsupported(n, "compound assignment")
                Return "setvar('" & v & "', " & Emit(s.Expression) & ")"
            Case TypeOf n Is InsertSpecification
                Dim ins = CType(n, InsertSpecification)
                If ins.OutputClause IsNot Nothing OrElse ins.OutputIntoClause IsNot Nothing Then Throw Engine.Unsupported(n, "OUTPUT")
                If ins.TopRowFilter IsNot Nothing Then Throw Engine.Unsupported(n, "INSERT TOP")
                Return "INSERT INTO " & EmitRange(ins.Target.FirstTokenIndex, ins.LastTokenIndex)
            Case TypeOf n Is BooleanComparisonExpression
                Dim b = CType(n, BooleanComparisonExpression)
                Return "(" & Emit(b.FirstExpression) & ") COLLATE TCI" & EmitRange(b.FirstExpression.LastTokenIndex + 1, b.SecondExpression.FirstTokenIndex - 1) & Emit(b.SecondExpression)
            Case TypeOf n Is UpdateSpecification : Return Update(n)
            Case TypeOf n Is DeleteSpecification : Return Delete(n)
        End Select
        Throw Engine.Unsupported(n)
    End Function

    ''' <summary>Finds the FROM-clause table that is the target of UPDATE/DELETE (by alias or name).</summary>
    Function TargetIn(target As TableReference, from As FromClause, ByRef real As String, ByRef ref As String) As Boolean
        Dim t = TryCast(target, NamedTableReference)
        If t Is Nothing Then Throw Engine.Unsupported(target, "this UPDATE/DELETE target")
        Dim name = t.SchemaObject.BaseIdentifier.Value
        real = If(Aliases.ContainsKey(name), Aliases(name), name) : ref = name
        If from Is Nothing Then Return False
        Dim found As NamedTableReference = Nothing
        from.Accept(New Walker(Sub(x)
                                   Dim nt = TryCast(x, NamedTableReference)
                                   If nt IsNot Nothing AndAlso found Is Nothing AndAlso (String.Equals(nt.Alias?.Value, name, StringComparison.OrdinalIgnoreCase) OrElse
                                       (nt.Alias Is Nothing AndAlso String.Equals(nt.SchemaObject.BaseIdentifier.Value, name, StringComparison.OrdinalIgnoreCase))) Then found = nt
                               End Sub))
        If found Is Nothing Then Return False
        real = found.SchemaObject.BaseIdentifier.Value : ref = If(found.Alias?.Value, real)
        Return True
    End Function

    Function Update(n As TSqlFragment) As String
        Dim u = CType(n, UpdateSpecification)
        If u.TopRowFilter IsNot Nothing OrElse u.OutputClause IsNot Nothing OrElse u.OutputIntoClause IsNot Nothing Then Throw Engine.Unsupported(n, "UPDATE TOP/OUTPUT")
        Dim sets = u.SetClauses.Select(Function(s)
                                           Dim a = TryCast(s, AssignmentSetClause)
                                           If a Is Nothing OrElse a.Column Is Nothing OrElse a.AssignmentKind <> AssignmentKind.Equals Then Throw Engine.Unsupported(s, "this SET clause")
                                           Return a
                                       End Function).ToList()
        Dim where = If(u.WhereClause Is Nothing, "", " " & Emit(u.WhereClause))
        Dim real As String = Nothing, ref As String = Nothing
        If Not TargetIn(u.Target, u.FromClause, real, ref) Then
            Return "UPDATE " & Engine.Q(real) & " SET " & String.Join(", ", sets.Select(Function(a) Engine.Q(a.Column.MultiPartIdentifier.Identifiers.Last().Value) & " = " & Emit(a.NewValue))) &
                If(u.FromClause Is Nothing, "", " " & Emit(u.FromClause)) & where
        End If
        Return "UPDATE " & Engine.Q(real) & " SET " & String.Join(", ", sets.Select(Function(a, i) Engine.Q(a.Column.MultiPartIdentifier.Identifiers.Last().Value) & " = __s.v" & i)) &
            " FROM (SELECT " & Engine.Q(ref) & ".rowid AS __rid, " & String.Join(", ", sets.Select(Function(a, i) Emit(a.NewValue) & " AS v" & i)) & " " & Emit(u.FromClause) & where &
            ") AS __s WHERE " & Engine.Q(real) & ".rowid = __s.__rid"
    End Function

    Function Delete(n As TSqlFragment) As String
        Dim d = CType(n, DeleteSpecification)
        If d.TopRowFilter IsNot Nothing OrElse d.OutputClause IsNot Nothing OrElse d.OutputIntoClause IsNot Nothing Then Throw Engine.Unsupported(n, "DELETE TOP/OUTPUT")
        Dim where = If(d.WhereClause Is Nothing, "", " " & Emit(d.WhereClause))
        Dim real As String = Nothing, ref As String = Nothing
        If Not TargetIn(d.Target, d.FromClause, real, ref) AndAlso d.FromClause Is Nothing Then Return "DELETE FROM " & Engine.Q(real) & where
        If TargetIn(d.Target, d.FromClause, real, ref) Then
            Return "DELETE FROM " & Engine.Q(real) & " WHERE rowid IN (SELECT " & Engine.Q(ref) & ".rowid " & Emit(d.FromClause) & where & ")"
        End If
        Return "DELETE FROM " & Engine.Q(real) & " WHERE rowid IN (SELECT " & Engine.Q(real) & ".rowid FROM " & Engine.Q(real) & ", " & EmitRange(d.FromClause.FirstTokenIndex + 1, d.FromClause.LastTokenIndex) & where & ")"
    End Function

    '---------------------------------------------------------------- types
    Public Shared Function TypeText(t As DataTypeReference) As String
        If t Is Nothing Then Return ""
        Dim p = If(TryCast(t, ParameterizedDataTypeReference)?.Parameters, Nothing)
        Return t.Name.BaseIdentifier.Value.ToLowerInvariant() & If(p Is Nothing OrElse p.Count = 0, "", "(" & String.Join(",", p.Select(Function(x) If(TypeOf x Is MaxLiteral, "max", x.Value))) & ")")
    End Function
    Public Shared Function Base(t As String) As String
        If t Is Nothing Then Return ""
        Dim i = t.IndexOf("("c)
        Return If(i < 0, t, t.Substring(0, i)).Replace("identity", "").Trim().ToLowerInvariant()
    End Function
    Public Shared Function Args(t As String) As String()
        If t Is Nothing OrElse Not t.Contains("("c) Then Return New String() {}
        Return t.Substring(t.IndexOf("("c) + 1).TrimEnd(")"c, " "c).Split(","c).Select(Function(x) x.Trim().ToLowerInvariant()).ToArray()
    End Function
    Public Shared Function IsStr(b As String) As Boolean
        Return {"char", "varchar", "nchar", "nvarchar", "text", "ntext", "sysname"}.Contains(b)
    End Function
    Public Shared Function IsDate(b As String) As Boolean
        Return {"datetime", "smalldatetime", "date", "datetime2"}.Contains(b)
    End Function
    Public Shared Function IsNum(b As String) As Boolean
        Return {"int", "integer", "bigint", "smallint", "tinyint", "bit", "float", "real", "money", "smallmoney", "decimal", "numeric"}.Contains(b)
    End Function
    Public Shared Function CollationFor(b As String) As String
        If IsStr(b) Then Return " COLLATE TCI"
        If IsDate(b) Then Return " COLLATE TDATE"
        If b = "uniqueidentifier" Then Return " COLLATE TGUID"
        Return ""
    End Function

    Public Shared Function FirstSpec(q As QueryExpression) As QuerySpecification
        While q IsNot Nothing AndAlso TypeOf q IsNot QuerySpecification
            If TypeOf q Is BinaryQueryExpression Then
                q = CType(q, BinaryQueryExpression).FirstQueryExpression
            ElseIf TypeOf q Is QueryParenthesisExpression Then
                q = CType(q, QueryParenthesisExpression).QueryExpression
            Else
                Return Nothing
            End If
        End While
        Return CType(q, QuerySpecification)
    End Function

    ''' <summary>Each query specification of a query: every side of a UNION/EXCEPT/INTERSECT.</summary>
    Public Shared Function Specs(q As QueryExpression) As List(Of QuerySpecification)
        Dim b = TryCast(q, BinaryQueryExpression), p = TryCast(q, QueryParenthesisExpression)
        If b IsNot Nothing Then Return Specs(b.FirstQueryExpression).Concat(Specs(b.SecondQueryExpression)).ToList()
        If p IsNot Nothing Then Return Specs(p.QueryExpression)
        Return If(TypeOf q Is QuerySpecification, New List(Of QuerySpecification) From {CType(q, QuerySpecification)}, New List(Of QuerySpecification))
    End Function

    ''' <summary>The type of a query's i-th column: the one of highest precedence over the sides of a UNION, as SQL Server gives it.</summary>
    Public Function ColType(q As QueryExpression, i As Integer) As String
        Return Wider(Specs(q).Select(Function(s) If(i < s.SelectElements.Count, InferType(TryCast(s.SelectElements(i), SelectScalarExpression)?.Expression), Nothing)).ToList())
    End Function

    ''' <summary>The tables and derived tables a query reads, its joins taken apart.</summary>
    Shared Function Sources(spec As QuerySpecification) As List(Of TableReference)
        Dim r As New List(Of TableReference)
        Dim addSources As Action(Of TableReference) = Sub(t)
                                                          If TypeOf t Is JoinTableReference Then
                                                              addSources(CType(t, JoinTableReference).FirstTableReference) : addSources(CType(t, JoinTableReference).SecondTableReference)
                                                          ElseIf TypeOf t Is JoinParenthesisTableReference Then
                                                              addSources(CType(t, JoinParenthesisTableReference).Join)
                                                          Else
                                                              r.Add(t)
                                                          End If
                                                      End Sub
        For Each t In If(spec.FromClause?.TableReferences, New List(Of TableReference))
            addSources(t)
        Next
        Return r
    End Function

    ''' <summary>The type of each column of a select list with * in it, the * expanded over its sources; Nothing where unknown.</summary>
    Public Function SelectTypes(spec As QuerySpecification) As List(Of String)
        Dim r As New List(Of String)
        For Each el In spec.SelectElements
            Dim st = TryCast(el, SelectStarExpression)
            If st Is Nothing Then r.Add(InferType(TryCast(el, SelectScalarExpression)?.Expression)) : Continue For
            For Each src In Sources(spec)
                Dim nt = TryCast(src, NamedTableReference), dt = TryCast(src, QueryDerivedTable), cols As IEnumerable(Of String) = Nothing
                Dim name = If(nt IsNot Nothing, If(nt.Alias?.Value, nt.SchemaObject.BaseIdentifier.Value), dt?.Alias?.Value)
                If st.Qualifier IsNot Nothing AndAlso Not String.Equals(st.Qualifier.Identifiers.Last().Value, name, StringComparison.OrdinalIgnoreCase) Then Continue For
                Dim key = If(dt IsNot Nothing, name, nt?.SchemaObject.BaseIdentifier.Value)
                If key IsNot Nothing AndAlso Derived.ContainsKey(key) Then
                    Dim given = If(dt IsNot Nothing, dt.Columns, Derived(key)(0).Cols), els = FirstSpec(If(dt?.QueryExpression, Derived(key)(0).Query))?.SelectElements
                    If given IsNot Nothing AndAlso given.Count > 0 Then
                        cols = given.Select(Function(c) c.Value)
                    ElseIf els IsNot Nothing AndAlso els.All(Function(x) TypeOf x Is SelectScalarExpression) Then
                        cols = els.Cast(Of SelectScalarExpression)().Select(Function(x) If(x.ColumnName?.Value, TryCast(x.Expression, ColumnReferenceExpression)?.MultiPartIdentifier?.Identifiers.Last().Value))
                    Else
                        ' a * in it gives the columns of its own sources
                        Dim q = If(dt?.QueryExpression, Derived(key)(0).Query)
                        If FirstSpec(q) Is Nothing OrElse Not Resolving.Add(q) Then Return Nothing
                        Try
                            Dim inner = SelectTypes(FirstSpec(q))
                            If inner Is Nothing Then Return Nothing
                            r.AddRange(inner)
                        Finally
                            Resolving.Remove(q)
                        End Try
                        Continue For
                    End If
                    r.AddRange(cols.Select(Function(c) If(c Is Nothing, Nothing, ColumnOf(key, c))).ToList())
                ElseIf nt IsNot Nothing Then
                    Using c = E.Conn.CreateCommand()
                        c.CommandText = "SELECT type FROM pragma_table_info(@t)"
                        c.Parameters.AddWithValue("@t", If(Aliases.ContainsKey(name), Aliases(name), key))
                        Using rd = c.ExecuteReader()
                            While rd.Read() : r.Add(If(rd.GetString(0) = "", Nothing, rd.GetString(0).ToLowerInvariant())) : End While
                        End Using
                    End Using
                Else
                    Return Nothing
                End If
            Next
        Next
        Return r
    End Function

    Function ColumnOf(source As String, col As String) As String
        Dim ds As List(Of (Query As QueryExpression, Cols As IList(Of Identifier))) = Nothing, seen = False
        ' a derived table's columns are looked up inside it (never again in itself), where a name may be that of the table it reads
        If Derived.TryGetValue(source, ds) Then
            For Each d In ds
                If Not Resolving.Add(d.Query) Then Continue For
                seen = True
                Try
                    Dim spec = FirstSpec(d.Query)
                    If spec Is Nothing Then Continue For
                    Dim idx = If(d.Cols Is Nothing, -1, d.Cols.ToList().FindIndex(Function(c) String.Equals(c.Value, col, StringComparison.OrdinalIgnoreCase)))
                    For i = 0 To spec.SelectElements.Count - 1
                        Dim star = TryCast(spec.SelectElements(i), SelectStarExpression)
                        If star IsNot Nothing AndAlso idx < 0 Then
                            ' a * gives the columns of its sources, typed as there
                            For Each src In Sources(spec)
                                Dim nt = TryCast(src, NamedTableReference), dt = TryCast(src, QueryDerivedTable)
                                If star.Qualifier IsNot Nothing AndAlso Not String.Equals(star.Qualifier.Identifiers.Last().Value, If(nt?.Alias?.Value, If(nt?.SchemaObject.BaseIdentifier.Value, dt?.Alias?.Value)), StringComparison.OrdinalIgnoreCase) Then Continue For
                                Dim t = If(nt IsNot Nothing OrElse dt?.Alias IsNot Nothing, ColumnOf(If(nt?.SchemaObject.BaseIdentifier.Value, dt.Alias.Value), col), Nothing)
                                If t IsNot Nothing Then Return t
                            Next
                        End If
                        Dim s = TryCast(spec.SelectElements(i), SelectScalarExpression)
                        If s Is Nothing Then Continue For
                        Dim name = If(s.ColumnName?.Value, TryCast(s.Expression, ColumnReferenceExpression)?.MultiPartIdentifier?.Identifiers.Last().Value)
                        If i = idx OrElse (idx < 0 AndAlso String.Equals(name, col, StringComparison.OrdinalIgnoreCase)) Then Return ColType(d.Query, i)
                    Next
                Finally
                    Resolving.Remove(d.Query)
                End Try
            Next
            If seen Then Return Nothing
        End If
        Dim table As String = Nothing
        If Aliases.TryGetValue(source, table) Then Return E.Db.ColumnType(E.Conn, table, col)
        Return Nothing
    End Function

    Shared ReadOnly Precedence As String() = {"datetime2", "datetime", "smalldatetime", "date", "float", "real", "decimal", "numeric", "money", "smallmoney", "bigint", "int", "integer", "smallint", "tinyint", "bit", "ntext", "text", "uniqueidentifier", "nvarchar", "nchar", "varchar", "char"}
    ''' <summary>The type of a CASE/COALESCE/IIF over these result types: the known one of highest precedence.</summary>
    Shared Function Wider(ts As IList(Of String)) As String
        For Each k In Precedence
            Dim t = ts.FirstOrDefault(Function(x) x IsNot Nothing AndAlso Base(x) = k)
            If t IsNot Nothing Then Return t
        Next
        Return ts.FirstOrDefault(Function(x) x IsNot Nothing)
    End Function

    ''' <summary>The SQL Server type of an expression (e.g. "nvarchar(50)"), or Nothing when unknown.</summary>
    Public Function InferType(x As ScalarExpression) As String
        If x Is Nothing OrElse Depth > 30 Then Return Nothing
        Depth += 1
        Try
            Select Case True
                Case TypeOf x Is ColumnReferenceExpression
                    Dim ids = CType(x, ColumnReferenceExpression).MultiPartIdentifier?.Identifiers
                    If ids Is Nothing Then Return Nothing
                    Dim col = ids.Last().Value
                    If ids.Count >= 2 Then Return ColumnOf(ids(ids.Count - 2).Value, col)
                    For Each s In Derived.Keys.Concat(Aliases.Keys).ToList()
                        Dim t = ColumnOf(s, col)
                        If t IsNot Nothing Then Return t
                    Next
                    Return Nothing
                Case TypeOf x Is StringLiteral : Return If(CType(x, StringLiteral).IsNational, "nvarchar", "varchar")
                Case TypeOf x Is IntegerLiteral : Return "int"
                Case TypeOf x Is NumericLiteral : Return "decimal(38," & Math.Max(0, CType(x, NumericLiteral).Value.Length - CType(x, NumericLiteral).Value.IndexOf("."c) - 1) & ")"
                Case TypeOf x Is RealLiteral : Return "float"
                Case TypeOf x Is MoneyLiteral : Return "money"
                Case TypeOf x Is VariableReference
                    Dim t As String = Nothing
                    E.VarTypes.TryGetValue(CType(x, VariableReference).Name.ToLowerInvariant(), t)
                    Return t
                Case TypeOf x Is CastCall : Return TypeText(CType(x, CastCall).DataType)
                Case TypeOf x Is ConvertCall : Return TypeText(CType(x, ConvertCall).DataType)
                Case TypeOf x Is TryCastCall : Return TypeText(CType(x, TryCastCall).DataType)
                Case TypeOf x Is TryConvertCall : Return TypeText(CType(x, TryConvertCall).DataType)
                Case TypeOf x Is LeftFunctionCall, TypeOf x Is RightFunctionCall : Return "varchar"
                Case TypeOf x Is ParenthesisExpression : Return InferType(CType(x, ParenthesisExpression).Expression)
                Case TypeOf x Is UnaryExpression : Return InferType(CType(x, UnaryExpression).Expression)
                Case TypeOf x Is ScalarSubquery : Return ColType(CType(x, ScalarSubquery).QueryExpression, 0)
                Case TypeOf x Is CoalesceExpression
                    Return Wider(CType(x, CoalesceExpression).Expressions.Select(AddressOf InferType).ToList())
                Case TypeOf x Is NullIfExpression : Return InferType(CType(x, NullIfExpression).FirstExpression)
                Case TypeOf x Is IIfCall : Return Wider({InferType(CType(x, IIfCall).ThenExpression), InferType(CType(x, IIfCall).ElseExpression)})
                Case TypeOf x Is SearchedCaseExpression
                    Dim c = CType(x, SearchedCaseExpression)
                    Return Wider(c.WhenClauses.Select(Function(w) InferType(w.ThenExpression)).Append(InferType(c.ElseExpression)).ToList())
                Case TypeOf x Is SimpleCaseExpression
                    Dim c = CType(x, SimpleCaseExpression)
                    Return Wider(c.WhenClauses.Select(Function(w) InferType(w.ThenExpression)).Append(InferType(c.ElseExpression)).ToList())
                Case TypeOf x Is ParameterlessCall
                    Return If(CType(x, ParameterlessCall).ParameterlessCallType = ParameterlessCallType.CurrentTimestamp, "datetime", "nvarchar")
                Case TypeOf x Is GlobalVariableExpression
                    Return If(CType(x, GlobalVariableExpression).Name.ToLowerInvariant() = "@@identity", "numeric(38,0)", "int")
                Case TypeOf x Is BinaryExpression
                    Dim b = CType(x, BinaryExpression), ta = InferType(b.FirstExpression), tb = InferType(b.SecondExpression)
                    Dim ba = Base(ta), bb = Base(tb)
                    If IsStr(ba) OrElse IsStr(bb) Then Return If(ba = "nvarchar" OrElse bb = "nvarchar" OrElse ba = "ntext", "nvarchar", "varchar")
                    If IsDate(ba) Then Return ta
                    If IsDate(bb) Then Return tb
                    For Each k In {"float", "real", "decimal", "numeric", "money", "smallmoney", "bigint", "int", "smallint", "tinyint", "bit"}
                        If ba = k Then Return ta
                        If bb = k Then Return tb
                    Next
                    Return If(ta, tb)
                Case TypeOf x Is FunctionCall
                    Dim f = CType(x, FunctionCall), p = f.Parameters
                    Select Case f.FunctionName.Value.ToLowerInvariant()
                        Case "getdate", "sysdatetime", "getutcdate", "dateadd" : Return "datetime"
                        Case "newid" : Return "uniqueidentifier"
                        Case "count", "len", "datediff", "datepart", "year", "month", "day", "charindex", "isnumeric", "isdate", "datalength" : Return "int"
                        Case "count_big", "rank", "row_number", "dense_rank", "ntile" : Return "bigint"
                        Case "max", "min", "abs", "round", "floor", "ceiling" : Return If(p.Count > 0, InferType(p(0)), Nothing)
                        Case "isnull" : Return If(p.Count > 1, If(InferType(p(0)), InferType(p(1))), Nothing)
                        Case "sum", "avg"
                            Dim t = If(p.Count > 0, InferType(p(0)), Nothing), b = Base(t)
                            If b = "tinyint" OrElse b = "smallint" Then Return "int"
                            If b = "real" Then Return "float"
                            Return If(b = "decimal" OrElse b = "numeric", "decimal(38," & If(Args(t).Length > 1, Args(t)(1), "0") & ")", t)
                        Case "power", "sqrt", "square", "log", "exp", "rand", "pi" : Return "float"
                        Case "scope_identity", "ident_current" : Return "numeric(38,0)"
                        Case "upper", "lower", "ltrim", "rtrim", "trim", "substring", "replace", "reverse", "stuff"
                            Dim t = If(p.Count > 0, Base(InferType(p(0))), "")
                            Return If(t = "nvarchar" OrElse t = "nchar" OrElse t = "ntext", "nvarchar", "varchar")
                        Case "datename", "space", "replicate", "str", "char", "db_name", "user_name", "suser_sname", "host_name" : Return "nvarchar"
                    End Select
                    Return Nothing
            End Select
            Return Nothing
        Finally
            Depth -= 1
        End Try
    End Function
End Class
