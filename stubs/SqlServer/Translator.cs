// Stands in for SQL Server: turns the T-SQL that ScriptDom parsed into SQLite SQL. Tables are named
// with their catalog ("catalog"."table"; temporary tables live in "temp"), T-SQL built-ins that
// SQLite lacks become calls of the tsql_* functions, TOP becomes LIMIT, and '+' becomes tsql_add
// unless both sides are numbers. It also works out the T-SQL type of each output column where it can.
using System.Globalization;
using System.Text;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

/// <summary>One table source visible in a query: a table with its columns, or a derived table.</summary>
sealed class Source
{
    public string Alias;                 // name the query uses for it
    public List<(string Name, SqlType Type)> Columns = new();
    public string Catalog, Table;        // for base tables
    public SqlType ColumnType(string name) => Columns.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase)).Type;
    public bool Has(string name) => Columns.Any(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
}

/// <summary>The output columns of a translated query.</summary>
sealed class OutColumn
{
    public string Name;
    public SqlType Type;
}

sealed class Translator
{
    readonly Engine _engine;
    readonly Session _session;
    readonly Dictionary<string, string> _tableVariables;      // @t -> temp table name
    readonly Stack<List<Source>> _scopes = new();
    readonly HashSet<string> _ctes = new(StringComparer.OrdinalIgnoreCase);
    public Dictionary<string, (string Sql, SqlType Type)> Substitutions;   // inline function parameters -> SQL text and type
    public Func<FunctionDef, IList<ScalarExpression>, Func<int, ScalarExpression>, string> TableFunction;   // runs a multi-statement function: its table
    public Func<string, object> GlobalValue;                   // @@ROWCOUNT etc.

    public Translator(Engine engine, Session session, Dictionary<string, string> tableVariables)
    {
        _engine = engine; _session = session; _tableVariables = tableVariables;
    }

    static string Q(string id) => "\"" + id.Replace("\"", "\"\"") + "\"";
    static string Lit(string s) => "'" + s.Replace("'", "''") + "'";

    // ---------- names ----------

    /// <summary>The SQLite name of a table as T-SQL names it: catalog and table, temp tables in temp, synonyms and views resolved.</summary>
    public (string Sql, string Catalog, string Table) TableName(SchemaObjectName n)
    {
        string table = n.BaseIdentifier.Value;
        string db = n.DatabaseIdentifier?.Value;
        if (table.StartsWith("#")) return ("temp." + Q(table), "temp", table);
        if (db == null && _ctes.Contains(table)) return (Q(table), null, table);
        db ??= _session.Database;
        var syn = _engine.Synonym(db, table);
        if (syn != null) return TableName(syn);
        db = _engine.CatalogName(db);
        return (Q(db) + "." + Q(table), db, table);
    }

    public string TableVariable(string name)
    {
        if (!_tableVariables.TryGetValue(name.ToLowerInvariant(), out var t)) throw new SqlError(1087, $"Must declare the table variable \"{name}\".");
        return t;
    }

    // ---------- queries ----------

    public string Query(QueryExpression q, out List<OutColumn> cols, bool outer = false)
    {
        switch (q)
        {
            case QuerySpecification s:
                return QuerySpec(s, out cols, outer);
            case QueryParenthesisExpression p:
            {
                string inner = Query(p.QueryExpression, out cols, outer);
                string sql = inner;
                if (p.OrderByClause != null || p.OffsetClause != null)
                    sql = "SELECT * FROM (" + inner + ")" + OrderBy(p.OrderByClause, true) + Offset(p.OffsetClause);
                return sql;
            }
            case BinaryQueryExpression b:
            {
                // Only the last query of a UNION / EXCEPT / INTERSECT may have an ORDER BY (it orders them all).
                if (EndsInOrderBy(b.FirstQueryExpression))
                    throw new SqlError(156, $"Incorrect syntax near the keyword '{(b.BinaryQueryExpressionType == BinaryQueryExpressionType.Union ? "UNION" : b.BinaryQueryExpressionType.ToString().ToUpperInvariant())}'.", 15);
                string l = CompoundMember(b.FirstQueryExpression, out cols, outer);
                string r = CompoundMember(b.SecondQueryExpression, out var rc, false);
                // Each column has the type of highest precedence of its members (int over smallint).
                for (int i = 0; i < cols.Count && i < rc.Count; i++) cols[i].Type = Highest(new[] { cols[i].Type, rc[i].Type });
                string op = b.BinaryQueryExpressionType switch
                {
                    BinaryQueryExpressionType.Union => b.All ? " UNION ALL " : " UNION ",
                    BinaryQueryExpressionType.Except => " EXCEPT ",
                    _ => " INTERSECT "
                };
                return l + op + r + OrderBy(b.OrderByClause, true) + Offset(b.OffsetClause);
            }
            default:
                throw new SqlError(102, "Unsupported query form " + q.GetType().Name);
        }
    }

    static bool EndsInOrderBy(QueryExpression q) => q switch
    {
        QuerySpecification s => s.OrderByClause != null,
        BinaryQueryExpression b => b.OrderByClause != null || EndsInOrderBy(b.SecondQueryExpression),
        _ => false   // a parenthesized query may have its own
    };

    string CompoundMember(QueryExpression q, out List<OutColumn> cols, bool outer)
    {
        string sql = Query(q, out cols, outer);
        bool plain = q is QuerySpecification s && s.OrderByClause == null && s.TopRowFilter == null && s.OffsetClause == null
                     || q is BinaryQueryExpression;
        return plain ? sql : "SELECT * FROM (" + sql + ")";
    }

    string QuerySpec(QuerySpecification s, out List<OutColumn> cols, bool outer)
    {
        if (s.GroupByClause != null && (s.GroupByClause.GroupByOption == GroupByOption.Rollup || s.GroupByClause.GroupingSpecifications.Any(g => g is RollupGroupingSpecification)))
            return Rollup(s, out cols);
        var scope = new List<Source>();
        _scopes.Push(scope);
        var outerAliases = _selectAliases;
        _selectAliases = null;
        // A level of a rollup: its FROM, WHERE and GROUP BY see the rows' own values; rolled-up columns are NULL only in
        // its select list and HAVING (also inside their subqueries, where these columns are outer references).
        bool member = ReferenceEquals(s, _rollupMember);
        var outerRollupScope = _rollupScope;
        if (member) { _rollupScope = scope; _rollupMember = null; }
        try
        {
            var sb = new StringBuilder("SELECT ");
            if (s.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Append("DISTINCT ");
            string from = "";
            var rolled = _rolledUp;
            _rolledUp = null;
            try { if (s.FromClause != null) from = " FROM " + string.Join(", ", s.FromClause.TableReferences.Select(TableRef)); }
            finally { _rolledUp = rolled; }
            cols = new List<OutColumn>();
            var elems = new List<string>();
            var lift = FindLift(s);
            var outerElems = new List<string>();
            var outerSpec = _selectSpec;
            _selectSpec = s;
            int n = 0;
            foreach (var e in s.SelectElements)
            {
                switch (e)
                {
                    case SelectScalarExpression se:
                    {
                        string name = se.ColumnName?.Value ?? (se.Expression is ColumnReferenceExpression cr && cr.ColumnType == ColumnType.Regular ? cr.MultiPartIdentifier.Identifiers.Last().Value : "");
                        string outName = Q(name.Length == 0 ? "__c" + n : name);
                        if (lift == null) elems.Add(Expr(se.Expression) + " AS " + outName);
                        else if (!lift.Elements.Contains(se)) { elems.Add(Expr(se.Expression) + " AS " + Q("__v" + n)); outerElems.Add(Q("__v" + n) + " AS " + outName); }
                        else outerElems.Add(null);
                        cols.Add(new OutColumn { Name = name, Type = TypeOf(se.Expression) });
                        break;
                    }
                    case SelectStarExpression star:
                    {
                        string q = star.Qualifier == null ? null : star.Qualifier.Identifiers.Last().Value;
                        elems.Add(q == null ? "*" : Q(q) + ".*");
                        foreach (var src in scope.Where(x => q == null || x.Alias.Equals(q, StringComparison.OrdinalIgnoreCase)))
                            foreach (var c in src.Columns) cols.Add(new OutColumn { Name = c.Name, Type = c.Type });
                        break;
                    }
                    case SelectSetVariable sv:
                        throw new SqlError(141, "A SELECT statement that assigns a value to a variable must not be combined with data-retrieval operations.");
                    default:
                        throw new SqlError(102, "Unsupported select element " + e.GetType().Name);
                }
                n++;
            }
            _selectSpec = outerSpec;
            if (lift != null)
            {
                if (s.UniqueRowFilter == UniqueRowFilter.Distinct) sb.Length -= "DISTINCT ".Length;
                for (int k = 0; k < lift.Atoms.Count; k++)
                {
                    elems.Add(Expr(lift.Atoms[k]) + " AS " + Q("__a" + k));
                    lift.Columns[lift.Atoms[k]] = (k, TypeOf(lift.Atoms[k]));
                }
            }
            sb.Append(string.Join(", ", elems)).Append(from);
            if (member) _rolledUp = null;
            // WHERE, GROUP BY and HAVING are read before the select list: its aliases are no names there (SQLite would take them).
            _selectAliases = new HashSet<string>(s.SelectElements.OfType<SelectScalarExpression>().Where(e => e.ColumnName != null).Select(e => e.ColumnName.Value), StringComparer.OrdinalIgnoreCase);
            try
            {
                if (s.WhereClause != null) sb.Append(" WHERE ").Append(Bool(s.WhereClause.SearchCondition));
                if (s.GroupByClause != null)
                    sb.Append(" GROUP BY ").Append(string.Join(", ", s.GroupByClause.GroupingSpecifications.Select(g => g switch
                    {
                        ExpressionGroupingSpecification eg => Expr(eg.Expression),
                        _ => throw new SqlError(102, "Unsupported GROUP BY form " + g.GetType().Name)
                    })));
            }
            finally { _rolledUp = rolled; }
            if (s.HavingClause != null) sb.Append(" HAVING ").Append(Bool(s.HavingClause.SearchCondition));
            _selectAliases = null;
            if (lift != null) return Lifted(s, lift, sb.ToString(), outerElems);
            sb.Append(OrderBy(s.OrderByClause, false));
            sb.Append(Top(s.TopRowFilter, sb.ToString()));
            sb.Append(Offset(s.OffsetClause));
            return sb.ToString();
        }
        finally { _scopes.Pop(); _selectAliases = outerAliases; _rollupScope = outerRollupScope; }
    }

    // ---------- aggregates of a grouped query inside its subqueries ----------

    /// <summary>What a grouped query computes per group for the subqueries of its select list that use its aggregates.</summary>
    sealed class Lift
    {
        public readonly HashSet<SelectScalarExpression> Elements = new();                       // computed over the groups
        public readonly List<ScalarExpression> Atoms = new();                                    // computed per group, as __a#
        public readonly Dictionary<ScalarExpression, (int Index, SqlType Type)> Columns = new(ReferenceEqualityComparer.Instance);
    }

    static readonly HashSet<string> Aggregates = new(StringComparer.OrdinalIgnoreCase) { "COUNT", "COUNT_BIG", "SUM", "AVG", "MAX", "MIN", "GROUPING" };

    /// <summary>
    /// A select-list item whose subquery uses an aggregate of this query's own rows (SELECT (SELECT n FROM Z WHERE
    /// Z.k = MAX(t.k)) ... GROUP BY ...) can't be run by SQLite as written: the query then runs in two steps, the groups
    /// first with those aggregates and the item's other per-group parts as columns, then the items over them. Null when
    /// no item needs it.
    /// </summary>
    Lift FindLift(QuerySpecification s)
    {
        Lift lift = null;
        foreach (var se in s.SelectElements.OfType<SelectScalarExpression>())
        {
            var f = new LiftFinder(this);
            se.Expression.Accept(f);
            if (!f.OuterAggregate) continue;
            lift ??= new Lift();
            lift.Elements.Add(se);
            foreach (var a in f.Atoms) if (!lift.Atoms.Contains(a)) lift.Atoms.Add(a);
        }
        if (lift == null || s.OrderByClause == null) return lift;
        var names = new HashSet<string>(s.SelectElements.OfType<SelectScalarExpression>().Select(e => e.ColumnName?.Value ?? (e.Expression as ColumnReferenceExpression)?.MultiPartIdentifier?.Identifiers.Last().Value).Where(x => x != null), StringComparer.OrdinalIgnoreCase);
        foreach (var o in s.OrderByClause.OrderByElements)
        {
            var f = new LiftFinder(this);
            o.Expression.Accept(f);
            foreach (var a in f.Atoms)
                if (!(a is ColumnReferenceExpression c && c.MultiPartIdentifier.Identifiers.Count == 1 && names.Contains(c.MultiPartIdentifier.Identifiers[0].Value)) && !lift.Atoms.Contains(a))
                    lift.Atoms.Add(a);
        }
        return lift;
    }

    Dictionary<ScalarExpression, (int Index, SqlType Type)> _atoms;   // while reading the items of a lifted query: its per-group parts (__a#)

    string Lifted(QuerySpecification s, Lift lift, string inner, List<string> outerElems)
    {
        var savedAtoms = _atoms; var rolled = _rolledUp;
        _atoms = lift.Columns; _rolledUp = null;
        try
        {
            var items = s.SelectElements.Select((e, i) => outerElems[i] ?? Expr(((SelectScalarExpression)e).Expression) + " AS " + Q(((SelectScalarExpression)e).ColumnName?.Value ?? "__c" + i));
            string sql = "SELECT " + (s.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "") + string.Join(", ", items) + " FROM (" + inner + ") AS \"__l\""
                   + OrderBy(s.OrderByClause, false);
            return sql + Top(s.TopRowFilter, sql) + Offset(s.OffsetClause);
        }
        finally { _atoms = savedAtoms; _rolledUp = rolled; }
    }

    /// <summary>Finds in an expression the aggregates and columns of the query's own rows, also inside its subqueries.</summary>
    sealed class LiftFinder : TSqlFragmentVisitor
    {
        readonly Translator _t;
        readonly Stack<List<(string Alias, string Table, HashSet<string> Cols)>> _own = new();   // the sources of each subquery level
        public readonly List<ScalarExpression> Atoms = new();
        public bool OuterAggregate;

        public LiftFinder(Translator t) { _t = t; }

        public override void ExplicitVisit(QuerySpecification node)
        {
            var own = new List<(string, string, HashSet<string>)>();
            if (node.FromClause != null) foreach (var r in node.FromClause.TableReferences) Sources(r, own);
            _own.Push(own);
            base.ExplicitVisit(node);
            _own.Pop();
        }

        public override void ExplicitVisit(FunctionCall node)
        {
            if (node.OverClause == null && node.CallTarget == null && Aggregates.Contains(node.FunctionName.Value))
            {
                if (_own.Count == 0) { Atoms.Add(node); return; }
                var refs = new ColumnFinder();
                node.Accept(refs);
                if (refs.Found.Count > 0 && refs.Found.All(c => !Own(c))) { Atoms.Add(node); OuterAggregate = true; return; }
            }
            base.ExplicitVisit(node);
        }

        public override void ExplicitVisit(ColumnReferenceExpression node)
        {
            if (node.ColumnType == ColumnType.Regular && (_own.Count == 0 || !Own(node))) Atoms.Add(node);
        }

        /// <summary>True when a column names a source of the subquery (or of one inside it); unknown columns count as its own.</summary>
        bool Own(ColumnReferenceExpression c)
        {
            var ids = c.MultiPartIdentifier.Identifiers;
            string col = ids[^1].Value, q = ids.Count > 1 ? ids[^2].Value : null;
            return _own.Any(level => level.Any(x => q != null
                ? q.Equals(x.Alias, StringComparison.OrdinalIgnoreCase) || q.Equals(x.Table, StringComparison.OrdinalIgnoreCase)
                : x.Cols == null || x.Cols.Contains(col)));
        }

        void Sources(TableReference r, List<(string, string, HashSet<string>)> own)
        {
            switch (r)
            {
                case NamedTableReference nt:
                {
                    var (_, cat, table) = _t.TableName(nt.SchemaObject);
                    var def = cat == null ? null : _t._engine.TableDef(cat, table);
                    own.Add((nt.Alias?.Value ?? table, table, def == null ? null : new HashSet<string>(def.Columns.Select(x => x.Name), StringComparer.OrdinalIgnoreCase)));
                    break;
                }
                case JoinTableReference j: Sources(j.FirstTableReference, own); Sources(j.SecondTableReference, own); break;
                case JoinParenthesisTableReference p: Sources(p.Join, own); break;
                case TableReferenceWithAlias a: own.Add((a.Alias?.Value, null, null)); break;
            }
        }
    }

    static bool HasAggregate(QuerySpecification q)
    {
        var f = new AggregateFinder();
        foreach (var e in q.SelectElements) e.Accept(f);
        q.HavingClause?.Accept(f);
        return f.Found;
    }

    /// <summary>Finds an aggregate of the query itself (not of its subqueries).</summary>
    sealed class AggregateFinder : TSqlFragmentVisitor
    {
        public bool Found;
        public override void ExplicitVisit(QuerySpecification node) { }
        public override void ExplicitVisit(FunctionCall node)
        {
            if (node.OverClause == null && node.CallTarget == null && Aggregates.Contains(node.FunctionName.Value)) Found = true;
            else base.ExplicitVisit(node);
        }
    }

    sealed class ColumnFinder : TSqlFragmentVisitor
    {
        public readonly List<ColumnReferenceExpression> Found = new();
        public override void ExplicitVisit(ColumnReferenceExpression node) { if (node.ColumnType == ColumnType.Regular) Found.Add(node); }
    }

    /// <summary>TOP as LIMIT; TOP n PERCENT takes CEILING(n * rows / 100) rows of the query (its text without TOP).</summary>
    string Top(TopRowFilter top, string query)
    {
        if (top == null) return "";
        if (top.Percent)
        {
            if (top.Expression is IntegerLiteral il && il.Value == "100" || top.Expression is ParenthesisExpression { Expression: IntegerLiteral { Value: "100" } }) return "";
            return " LIMIT (SELECT CAST(tsql_ceiling(" + Expr(top.Expression) + " * COUNT(*) / 100.0) AS INTEGER) FROM (" + query + "))";
        }
        return " LIMIT " + Expr(top.Expression);
    }

    string Offset(OffsetClause o) => o == null ? "" : " LIMIT " + Expr(o.FetchExpression) + " OFFSET " + Expr(o.OffsetExpression);

    string OrderBy(OrderByClause o, bool compound)
    {
        if (o == null) return "";
        return " ORDER BY " + string.Join(", ", o.OrderByElements.Select(e =>
        {
            string x = compound && e.Expression is ColumnReferenceExpression c ? Q(c.MultiPartIdentifier.Identifiers.Last().Value) : Expr(e.Expression);
            // T-SQL sorts NULL first ascending and last descending, as SQLite does.
            return x + (e.SortOrder == SortOrder.Descending ? " DESC" : "");
        }));
    }

    /// <summary>
    /// GROUP BY ... WITH ROLLUP as the union of its grouping levels; GROUPING(col) is 1 on rows where col is rolled up.
    /// With ORDER BY, each level also computes every ORDER BY term (__o#) as a hidden column, as it computes its select
    /// list (GROUPING(), rolled-up columns, aggregates); the outer query orders by them. Visible columns are __v# inside.
    /// </summary>
    string Rollup(QuerySpecification s, out List<OutColumn> cols)
    {
        var groups = new List<ScalarExpression>();
        foreach (var g in s.GroupByClause.GroupingSpecifications)
        {
            if (g is ExpressionGroupingSpecification eg) groups.Add(eg.Expression);
            else if (g is RollupGroupingSpecification rg) groups.AddRange(rg.Arguments.Select(a => ((ExpressionGroupingSpecification)a).Expression));
        }
        bool ordered = s.OrderByClause != null;
        var names = s.SelectElements.Select(e => e is SelectScalarExpression se ? se.ColumnName?.Value ?? (se.Expression is ColumnReferenceExpression cr && cr.ColumnType == ColumnType.Regular ? cr.MultiPartIdentifier.Identifiers.Last().Value : "") : null).ToList();
        static IdentifierOrValueExpression Name(string n) => new() { Identifier = new Identifier { Value = n } };
        // Each ORDER BY term: a position or an output column's name orders by that column, anything else by a hidden column.
        var order = new List<string>();
        var hidden = new List<ScalarExpression>();
        if (ordered)
            foreach (var e in s.OrderByClause.OrderByElements)
            {
                int v = e.Expression is IntegerLiteral il ? int.Parse(il.Value, CultureInfo.InvariantCulture) - 1
                    : e.Expression is ColumnReferenceExpression { MultiPartIdentifier.Identifiers.Count: 1 } oc ? names.FindIndex(n => oc.MultiPartIdentifier.Identifiers[0].Value.Equals(n, StringComparison.OrdinalIgnoreCase)) : -1;
                if (v < 0) { v = hidden.Count; hidden.Add(e.Expression); order.Add(Q("__o" + v)); }
                else order.Add(Q("__v" + v));
                if (e.SortOrder == SortOrder.Descending) order[^1] += " DESC";
            }
        var parts = new List<string>();
        cols = null;
        var saved = _rolledUp;
        for (int level = groups.Count; level >= 0; level--)
        {
            var rolled = new HashSet<string>(groups.Skip(level).Select(ExprKey));
            _rolledUp = rolled;
            var copy = new QuerySpecification { UniqueRowFilter = s.UniqueRowFilter, FromClause = s.FromClause, WhereClause = s.WhereClause, HavingClause = s.HavingClause };
            for (int i = 0; i < s.SelectElements.Count; i++)
                copy.SelectElements.Add(ordered && s.SelectElements[i] is SelectScalarExpression se ? new SelectScalarExpression { Expression = se.Expression, ColumnName = Name("__v" + i) } : s.SelectElements[i]);
            for (int k = 0; k < hidden.Count; k++)
                copy.SelectElements.Add(new SelectScalarExpression { Expression = hidden[k], ColumnName = Name("__o" + k) });
            if (level > 0)
            {
                copy.GroupByClause = new GroupByClause();
                foreach (var g in groups.Take(level)) copy.GroupByClause.GroupingSpecifications.Add(new ExpressionGroupingSpecification { Expression = g });
            }
            else if (!HasAggregate(copy))
            {
                // The grand total is one row also when the select list holds no aggregate: all rows in one group.
                copy.GroupByClause = new GroupByClause();
                copy.GroupByClause.GroupingSpecifications.Add(new ExpressionGroupingSpecification { Expression = new StringLiteral { Value = "" } });
            }
            _rollupMember = copy;
            try { parts.Add(QuerySpec(copy, out var c, false)); cols ??= c; }
            finally { _rolledUp = saved; _rollupMember = null; }
        }
        string sql = string.Join(" UNION ALL ", parts);
        if (!ordered) return sql;
        cols = cols.Take(s.SelectElements.Count).ToList();
        for (int i = 0; i < cols.Count; i++) if (names[i] != null) cols[i].Name = names[i];
        var outer = cols.Select((c, i) => names[i] == null ? Q(c.Name) : Q("__v" + i) + " AS " + Q(names[i].Length == 0 ? "__c" + i : names[i]));
        return "SELECT " + string.Join(", ", outer) + " FROM (" + sql + ") ORDER BY " + string.Join(", ", order);
    }

    HashSet<string> _rolledUp;
    QuerySpecification _selectSpec;           // while reading a select list: its query

    /// <summary>
    /// The ORDER BY of the query whose select list is being read, for a window over its rows: a position or a bare
    /// name of the select list stands for that item's expression (the window sees no select-list names).
    /// </summary>
    string SelectOrderForWindow()
    {
        var o = _selectSpec?.OrderByClause;
        if (o == null) return "";
        var items = _selectSpec.SelectElements.OfType<SelectScalarExpression>().ToList();
        return "ORDER BY " + string.Join(", ", o.OrderByElements.Select(e =>
        {
            var item = e.Expression is IntegerLiteral il && int.TryParse(il.Value, out int n) && n >= 1 && n <= items.Count ? items[n - 1]
                : e.Expression is ColumnReferenceExpression { MultiPartIdentifier.Identifiers.Count: 1 } c
                    ? items.FirstOrDefault(x => x.ColumnName != null && x.ColumnName.Value.Equals(c.MultiPartIdentifier.Identifiers[0].Value, StringComparison.OrdinalIgnoreCase))
                    : null;
            string x = item != null && item.Expression is not IdentityFunctionCall ? Expr(item.Expression) : Expr(e.Expression);
            return x + (e.SortOrder == SortOrder.Descending ? " DESC" : "");
        }));
    }
    QuerySpecification _rollupMember;         // the level of a rollup about to be read
    List<Source> _rollupScope;                // the sources of the level being read

    /// <summary>True when a column names a source of a subquery inside the rollup level, not the level's own (grouped) rows.</summary>
    bool SubqueryColumn(IList<Identifier> ids)
    {
        if (_rollupScope == null || _scopes.Count == 0 || ReferenceEquals(_scopes.Peek(), _rollupScope)) return false;
        string col = ids[^1].Value, q = ids.Count > 1 ? ids[^2].Value : null;
        return _scopes.Peek().Where(x => !_rollupScope.Contains(x)).Any(x => q != null
            ? q.Equals(x.Alias, StringComparison.OrdinalIgnoreCase) || q.Equals(x.Table, StringComparison.OrdinalIgnoreCase)
            : x.Has(col));
    }
    HashSet<string> _selectAliases;           // while in WHERE / GROUP BY / HAVING: the select list's aliases

    /// <summary>How a grouped expression is known: a column by its name, anything else by its text.</summary>
    static string ExprKey(ScalarExpression e)
    {
        if (e is ColumnReferenceExpression c) return c.MultiPartIdentifier.Identifiers.Last().Value.ToLowerInvariant();
        if (e.ScriptTokenStream == null || e.FirstTokenIndex < 0) return null;
        var sb = new StringBuilder();
        for (int i = e.FirstTokenIndex; i <= e.LastTokenIndex; i++)
            if (e.ScriptTokenStream[i].TokenType != TSqlTokenType.WhiteSpace) sb.Append(e.ScriptTokenStream[i].Text);
        return sb.ToString().ToLowerInvariant();
    }

    // ---------- FROM ----------

    public string TableRef(TableReference t)
    {
        var scope = _scopes.Peek();
        switch (t)
        {
            case NamedTableReference nt:
            {
                string alias = nt.Alias?.Value;
                var view = nt.SchemaObject.DatabaseIdentifier == null && nt.SchemaObject.BaseIdentifier.Value.StartsWith("#") == false ? _engine.View(nt.SchemaObject.DatabaseIdentifier?.Value ?? _session.Database, nt.SchemaObject.BaseIdentifier.Value) : null;
                if (view != null)
                {
                    string inner = Query(view.QueryExpression, out var vc);
                    string a = alias ?? nt.SchemaObject.BaseIdentifier.Value;
                    scope.Add(new Source { Alias = a, Columns = vc.Select(c => (c.Name, c.Type)).ToList() });
                    return "(" + inner + ") AS " + Q(a);
                }
                var (sql, cat, table) = TableName(nt.SchemaObject);
                var src = new Source { Alias = alias ?? table, Catalog = cat, Table = table };
                var def = cat == null ? null : _engine.TableDef(cat, table);
                if (def != null) src.Columns = def.Columns.Select(c => (c.Name, c.Type)).ToList();
                scope.Add(src);
                return sql + (alias != null ? " AS " + Q(alias) : "");
            }
            case VariableTableReference vt:
            {
                string table = TableVariable(vt.Variable.Name);
                string alias = vt.Alias?.Value ?? vt.Variable.Name;
                var def = _engine.TableDef("temp", table);
                scope.Add(new Source { Alias = alias, Catalog = "temp", Table = table, Columns = def?.Columns.Select(c => (c.Name, c.Type)).ToList() ?? new() });
                return "temp." + Q(table) + " AS " + Q(alias);
            }
            case QueryDerivedTable dt:
            {
                string inner = Query(dt.QueryExpression, out var cols);
                var src = new Source { Alias = dt.Alias?.Value ?? "" };
                if (dt.Columns.Count > 0)
                {
                    for (int i = 0; i < dt.Columns.Count; i++) cols[i].Name = dt.Columns[i].Value;
                    inner = "SELECT * FROM (" + inner + ") AS __d(" + string.Join(", ", dt.Columns.Select(c => Q(c.Value))) + ")";
                }
                // Only named columns are checked for duplicates. An unnamed column of a derived
                // table passes, while SQL Server rejects it with error 8155.
                var twice = cols.Where(c => c.Name.Length > 0).GroupBy(c => c.Name, StringComparer.OrdinalIgnoreCase).FirstOrDefault(g => g.Count() > 1);
                if (twice != null) throw new SqlError(8156, $"The column '{twice.First().Name}' was specified multiple times for '{src.Alias}'.");
                src.Columns = cols.Select(c => (c.Name, c.Type)).ToList();
                scope.Add(src);
                return "(" + inner + ")" + (dt.Alias != null ? " AS " + Q(dt.Alias.Value) : "");
            }
            case QualifiedJoin qj:
            {
                string l = TableRef(qj.FirstTableReference), r = TableRef(qj.SecondTableReference);
                // A JOIN B JOIN C ON b-c ON a-b: the inner join is nested in the outer one.
                if (qj.SecondTableReference is QualifiedJoin or UnqualifiedJoin) r = "(" + r + ")";
                string kind = qj.QualifiedJoinType switch
                {
                    QualifiedJoinType.LeftOuter => " LEFT JOIN ",
                    QualifiedJoinType.RightOuter => " RIGHT JOIN ",
                    QualifiedJoinType.FullOuter => " FULL JOIN ",
                    _ => " JOIN "
                };
                return l + kind + r + " ON " + Bool(qj.SearchCondition);
            }
            // Only CROSS JOIN is taken among joins without ON; CROSS APPLY and OUTER APPLY reach
            // the 102 error below, though SQL Server runs them.
            case UnqualifiedJoin uj when uj.UnqualifiedJoinType == UnqualifiedJoinType.CrossJoin:
                return TableRef(uj.FirstTableReference) + " CROSS JOIN " + TableRef(uj.SecondTableReference);
            case JoinParenthesisTableReference jp:
                return "(" + TableRef(jp.Join) + ")";
            case SchemaObjectFunctionTableReference ft:
                return InlineFunction(ft);
            default:
                throw new SqlError(102, "Unsupported FROM form " + t.GetType().Name);
        }
    }

    string InlineFunction(SchemaObjectFunctionTableReference ft)
    {
        var f = _engine.Function(ft.SchemaObject.BaseIdentifier.Value) ?? throw new SqlError(208, $"Invalid object name '{ft.SchemaObject.BaseIdentifier.Value}'.");
        string alias = ft.Alias?.Value ?? f.Name;
        if (f.ReturnTable != null && TableFunction != null)
        {
            // A multi-statement function runs now, with the values of its arguments (variables, parameters, literals).
            string table = TableFunction(f, ft.Parameters, i => f.Parameters[i].Default);
            var def = _engine.TableDef("temp", table);
            _scopes.Peek().Add(new Source { Alias = alias, Catalog = "temp", Table = table, Columns = def.Columns.Select(c => (c.Name, c.Type)).ToList() });
            return "temp." + Q(table) + " AS " + Q(alias);
        }
        if (f.InlineQuery == null) throw new SqlError(102, $"Function {f.Name} is not an inline table-valued function.");
        // Each argument as the parameter's type; `default` takes the declared default.
        var subs = new Dictionary<string, (string, SqlType)>(StringComparer.OrdinalIgnoreCase);
        for (int i = 0; i < f.Parameters.Count; i++)
        {
            var (pname, ptype, pdefault) = f.Parameters[i];
            var arg = i < ft.Parameters.Count && ft.Parameters[i] is not DefaultLiteral ? ft.Parameters[i] : pdefault;
            subs[pname] = (arg == null ? "NULL" : ConvertSql(ptype, arg, null), ptype);
        }
        var saved = Substitutions;
        Substitutions = subs;
        string inner;
        List<OutColumn> cols;
        try { inner = Query(f.InlineQuery, out cols); }
        finally { Substitutions = saved; }
        _scopes.Peek().Add(new Source { Alias = alias, Columns = cols.Select(c => (c.Name, c.Type)).ToList() });
        return "(" + inner + ") AS " + Q(alias);
    }

    public void RegisterCtes(WithCtesAndXmlNamespaces with, StringBuilder sb)
    {
        if (with == null) return;
        var parts = new List<string>();
        foreach (var cte in with.CommonTableExpressions)
        {
            _scopes.Push(new List<Source>());
            string inner;
            try { inner = Query(cte.QueryExpression, out _); }
            finally { _scopes.Pop(); }
            _ctes.Add(cte.ExpressionName.Value);
            string cols = cte.Columns.Count > 0 ? "(" + string.Join(", ", cte.Columns.Select(c => Q(c.Value))) + ")" : "";
            parts.Add(Q(cte.ExpressionName.Value) + cols + " AS (" + inner + ")");
        }
        sb.Append("WITH ").Append(string.Join(", ", parts)).Append(' ');
    }

    // ---------- expressions ----------

    public string Expr(ScalarExpression e)
    {
        if (_atoms != null && e != null && _atoms.TryGetValue(e, out var atom)) return Q("__a" + atom.Index);
        // A grouping expression (not a plain column) that is rolled up on this level of a rollup.
        if (_rolledUp != null && e is not (ColumnReferenceExpression or Microsoft.SqlServer.TransactSql.ScriptDom.Literal or null) && _rolledUp.Contains(ExprKey(e))) return "NULL";
        switch (e)
        {
            case null: return "NULL";
            case ColumnReferenceExpression c: return Column(c);
            case IntegerLiteral il: return il.Value;
            case NumericLiteral nl: return nl.Value;
            case RealLiteral rl: return rl.Value;
            case MoneyLiteral ml: return ml.Value.TrimStart('$');
            case StringLiteral sl: return Lit(sl.Value);
            case NullLiteral: return "NULL";
            case BinaryLiteral bl: return "X'" + bl.Value.Substring(2) + "'";
            case VariableReference v:
                if (Substitutions != null && Substitutions.TryGetValue(v.Name, out var sub)) return sub.Sql;
                return v.Name.ToLowerInvariant();
            case GlobalVariableExpression g: return Global(g.Name);
            case ParenthesisExpression p: return "(" + Expr(p.Expression) + ")";
            case UnaryExpression u:
                return u.UnaryExpressionType switch
                {
                    UnaryExpressionType.Negative => "-" + Expr(u.Expression),
                    UnaryExpressionType.BitwiseNot => "~" + Expr(u.Expression),
                    _ => Expr(u.Expression)
                };
            case BinaryExpression b: return Binary(b);
            case FunctionCall f: return Function(f);
            case LeftFunctionCall lf: return "tsql_left(" + TextOf(lf.Parameters[0]) + ", " + Expr(lf.Parameters[1]) + ")";
            case RightFunctionCall rf: return "tsql_right(" + TextOf(rf.Parameters[0]) + ", " + Expr(rf.Parameters[1]) + ")";
            // TRY_CONVERT and TRY_CAST produce the same SQL as CONVERT and CAST, so a value that
            // fails to convert is handled as CONVERT handles it. In SQL Server the TRY_ forms give
            // NULL.
            case ConvertCall cc: return Convert(cc.DataType, cc.Parameter, cc.Style);
            case TryConvertCall tc: return Convert(tc.DataType, tc.Parameter, tc.Style);
            case CastCall ca: return Convert(ca.DataType, ca.Parameter, null);
            case TryCastCall tca: return Convert(tca.DataType, tca.Parameter, null);
            case SearchedCaseExpression sc:
            {
                var t = TypeOf(sc);
                return "CASE" + string.Concat(sc.WhenClauses.Select(w => " WHEN " + Bool(w.WhenExpression) + " THEN " + Branch(w.ThenExpression, t)))
                       + (sc.ElseExpression != null ? " ELSE " + Branch(sc.ElseExpression, t) : "") + " END";
            }
            case SimpleCaseExpression sc2:
            {
                var t = TypeOf(sc2);
                // CASE x WHEN v is x = v: each side read as a date or number as a comparison reads it.
                return "CASE " + Target(sc2.InputExpression, sc2.WhenClauses.Select(w => w.WhenExpression)) + string.Concat(sc2.WhenClauses.Select(w => " WHEN " + Side(sc2.InputExpression, w.WhenExpression) + " THEN " + Branch(w.ThenExpression, t)))
                       + (sc2.ElseExpression != null ? " ELSE " + Branch(sc2.ElseExpression, t) : "") + " END";
            }
            case CoalesceExpression co: { var t = TypeOf(co); return "COALESCE(" + string.Join(", ", co.Expressions.Select(x => Branch(x, t))) + ")"; }
            case NullIfExpression ni: return "NULLIF(" + Expr(ni.FirstExpression) + ", " + Expr(ni.SecondExpression) + ")";
            case IIfCall iif: return "CASE WHEN " + Bool(iif.Predicate) + " THEN " + Expr(iif.ThenExpression) + " ELSE " + Expr(iif.ElseExpression) + " END";
            case ScalarSubquery sq:
                if (sq.QueryExpression is QuerySpecification { ForClause: XmlForClause } xq) return ForXmlPath(xq);
                _scopes.Push(new List<Source>(_scopes.Count > 0 ? _scopes.Peek() : new List<Source>()));
                try { return "(" + Query(sq.QueryExpression, out _) + ")"; }
                finally { _scopes.Pop(); }
            case ParameterlessCall pc:
                return pc.ParameterlessCallType switch
                {
                    ParameterlessCallType.CurrentTimestamp => "tsql_getdate()",
                    _ => Lit(_session.User)
                };
            case DefaultLiteral: return "DEFAULT";
            case IdentityFunctionCall idf:   // SELECT ... INTO: the rows numbered in the statement's ORDER BY order
                return "(" + (idf.Seed == null ? "1" : Expr(idf.Seed)) + " + (row_number() OVER (" + SelectOrderForWindow() + ") - 1) * " + (idf.Increment == null ? "1" : Expr(idf.Increment)) + ")";
            default:
                throw new SqlError(102, "Unsupported expression " + e.GetType().Name);
        }
    }

    string Column(ColumnReferenceExpression c)
    {
        if (c.ColumnType == ColumnType.Wildcard) return "*";
        var ids = c.MultiPartIdentifier.Identifiers;
        if (_rolledUp != null && _rolledUp.Contains(ids.Last().Value.ToLowerInvariant()) && !SubqueryColumn(ids)) return "NULL";
        if (ids.Count == 1)
        {
            string name = ids[0].Value;
            // (also inside its subqueries, for a name that none of the subqueries' own sources has)
            if (_qualifyScope != null && _scopes.Contains(_qualifyScope)
                && _scopes.TakeWhile(sc => !ReferenceEquals(sc, _qualifyScope)).SelectMany(sc => sc).Where(x => !_qualifyScope.Contains(x)).All(x => x.Columns.Count > 0 && !x.Has(name)))
            {
                var having = _qualifyScope.Where(x => x.Has(name)).ToList();
                if (having.Count == 1 && !string.IsNullOrEmpty(having[0].Alias)) return Q(having[0].Alias) + "." + Q(name);
            }
            if (_selectAliases != null && _selectAliases.Contains(name) && _scopes.All(sc => sc.All(x => x.Columns.Count > 0 && !x.Has(name))))
                throw new SqlError(207, $"Invalid column name '{name}'.");
            // A bare name that is no column of the sources in scope may be an output alias (ORDER BY) - SQLite resolves those too.
            return Q(name);
        }
        return Q(ids[ids.Count - 2].Value) + "." + Q(ids.Last().Value);
    }

    string Global(string name) => name.ToUpperInvariant() switch
    {
        "@@IDENTITY" => "tsql_scope_identity()",
        _ => Literal(GlobalValue?.Invoke(name.ToUpperInvariant()))
    };

    public static string Literal(object v) => v switch
    {
        null => "NULL",
        string s => Lit(s),
        long or int or short => System.Convert.ToString(v, CultureInfo.InvariantCulture),
        double d => d.ToString("R", CultureInfo.InvariantCulture),
        _ => Lit(System.Convert.ToString(v, CultureInfo.InvariantCulture))
    };

    string Binary(BinaryExpression b)
    {
        string l = Expr(b.FirstExpression), r = Expr(b.SecondExpression);
        switch (b.BinaryExpressionType)
        {
            case BinaryExpressionType.Add:
                var tl = TypeOf(b.FirstExpression); var tr = TypeOf(b.SecondExpression);
                if (tl != null && tr != null && tl.IsNumeric && tr.IsNumeric) return "(" + l + " + " + r + ")";
                return "tsql_add(" + l + ", " + r + ")";
            case BinaryExpressionType.Subtract: return "(" + l + " - " + r + ")";
            case BinaryExpressionType.Multiply: return "(" + l + " * " + r + ")";
            // A division or modulo by zero is not checked here. SQLite gives NULL for it, while
            // SQL Server by default raises error 8134.
            case BinaryExpressionType.Divide: return "(" + l + " / " + r + ")";
            case BinaryExpressionType.Modulo: return "(" + l + " % " + r + ")";
            case BinaryExpressionType.BitwiseAnd: return "(" + l + " & " + r + ")";
            case BinaryExpressionType.BitwiseOr: return "(" + l + " | " + r + ")";
            default: return "((" + l + " | " + r + ") - (" + l + " & " + r + "))";
        }
    }

    string Convert(DataTypeReference dt, ScalarExpression v, ScalarExpression style) => ConvertSql(TypeRef(dt), v, style);

    /// <summary>The operand of a string function: a money or decimal value turned into text implicitly keeps its decimals (0.50), as CONVERT(varchar, x) does.</summary>
    string TextOf(ScalarExpression v) =>
        TypeOf(v) is { IsExact: true } t ? "tsql_convert('nvarchar(max)', " + Expr(v) + ", NULL, " + Lit(t.ToString()) + ")" : Expr(v);

    string ConvertSql(SqlType t, ScalarExpression v, ScalarExpression style)
    {
        var from = TypeOf(v);
        return "tsql_convert(" + Lit(t.ToString()) + ", " + Expr(v) + ", " + (style == null ? "NULL" : Expr(style)) + ", " + (from == null ? "0" : from.IsDate ? "1" : Lit(from.ToString())) + ")";
    }

    public static SqlType TypeRef(DataTypeReference dt)
    {
        string name = dt.Name.BaseIdentifier.Value;
        var ps = dt is ParameterizedDataTypeReference p ? p.Parameters : null;
        string text = name;
        if (ps != null && ps.Count > 0) text += "(" + string.Join(",", ps.Select(x => x is MaxLiteral ? "max" : x.Value)) + ")";
        return SqlType.Parse(text) ?? throw new SqlError(2715, $"Column, parameter, or variable: Cannot find data type {name}.");
    }

    string Function(FunctionCall f)
    {
        string name = f.FunctionName.Value.ToUpperInvariant();
        var a = f.Parameters;
        string A(int i) => i < a.Count ? Expr(a[i]) : "NULL";
        string T(int i) => i < a.Count ? TextOf(a[i]) : "NULL";
        string Part(int i) => Lit(a[i] is ColumnReferenceExpression c ? c.MultiPartIdentifier.Identifiers.Last().Value : ((Literal)a[i]).Value);
        if (f.CallTarget is MultiPartIdentifierCallTarget || _engine.Function(f.FunctionName.Value) != null && !BuiltIns.Contains(name))
        {
            // `default` takes the parameter's declared default.
            var udf = _engine.Function(f.FunctionName.Value);
            string Arg(ScalarExpression x, int i) => x is DefaultLiteral ? Expr(udf != null && i < udf.Parameters.Count ? udf.Parameters[i].Default : null) : Expr(x);
            return "tsql_udf(" + Lit(f.FunctionName.Value) + (a.Count > 0 ? ", " : "") + string.Join(", ", a.Select(Arg)) + ")";
        }
        string over = f.OverClause != null ? Over(f.OverClause) : "";
        // An aggregate reads the rows' own values, also of a rolled-up column.
        if (name is "COUNT" or "SUM" or "AVG" or "MAX" or "MIN" && _rolledUp != null && _scopes.Count > 0 && ReferenceEquals(_scopes.Peek(), _rollupScope))
        {
            var rolled = _rolledUp;
            _rolledUp = null;
            try { return Function(f); }
            finally { _rolledUp = rolled; }
        }
        switch (name)
        {
            case "ISNULL":
            {
                // ISNULL has its first argument's type: the replacement is converted to it ('' as a date is 1900-01-01, as a number 0).
                var t0 = TypeOf(a[0]); var t1 = TypeOf(a[1]);
                string b = A(1);
                if (t0 is { IsDate: true } && t1 is not { IsDate: true } || t0 is { IsNumeric: true } && t1 is { IsString: true }) b = "tsql_convert('" + t0 + "', " + b + ", NULL, 0)";
                return "IFNULL(" + A(0) + ", " + b + ")";
            }
            case "LEN": return "tsql_len(" + T(0) + ")";
            case "DATALENGTH": return "tsql_datalength(" + A(0) + ")";
            // A negative length is not checked. SQLite's substr then takes the characters before
            // the start, so substr('abcdef', 3, -2) is 'ab'. SQL Server's SUBSTRING rejects a
            // negative length with an error.
            case "SUBSTRING": return "substr(tsql_text(" + T(0) + "), " + A(1) + ", " + A(2) + ")";
            case "CHARINDEX": return "tsql_charindex(" + A(0) + ", " + A(1) + ", " + A(2) + ")";
            case "PATINDEX": return "tsql_patindex(" + A(0) + ", " + A(1) + ")";
            case "LTRIM": return "ltrim(tsql_text(" + T(0) + "), ' ')";
            case "RTRIM": return "rtrim(tsql_text(" + T(0) + "), ' ')";
            case "TRIM": return "trim(tsql_text(" + T(0) + "), ' ')";
            case "UPPER": case "LOWER": return name.ToLowerInvariant() + "(" + T(0) + ")";
            case "REPLACE": return "replace(tsql_text(" + T(0) + "), " + A(1) + ", " + A(2) + ")";
            case "REPLICATE": return "tsql_replicate(" + T(0) + ", " + A(1) + ")";
            case "CHAR": return "tsql_char(" + A(0) + ", 255)";
            case "NCHAR": return "tsql_char(" + A(0) + ", 65535)";
            case "SPACE": return "tsql_space(" + A(0) + ")";
            case "REVERSE": return "tsql_reverse(" + T(0) + ")";
            case "STR": return "tsql_str(" + A(0) + ", " + A(1) + ", " + A(2) + ")";
            // The start and length are not checked. SQL Server's STUFF gives NULL when the start
            // is below 1 or past the end of the text, or when the length is negative; the
            // concatenation here still returns text.
            case "STUFF": return "(substr(tsql_text(" + T(0) + "), 1, " + A(1) + " - 1) || " + T(3) + " || substr(tsql_text(" + T(0) + "), " + A(1) + " + " + A(2) + "))";
            case "CONCAT": return "(" + string.Join(" || ", a.Select(x => "IFNULL(tsql_text(" + TextOf(x) + "), '')")) + ")";
            // GETUTCDATE and SYSDATETIME produce the same call as GETDATE. In SQL Server the first
            // gives UTC time and the second a datetime2 value.
            case "GETDATE": case "SYSDATETIME": case "GETUTCDATE": case "CURRENT_TIMESTAMP": return "tsql_getdate()";
            case "YEAR": case "MONTH": case "DAY": return "tsql_datepart(" + Lit(name) + ", " + A(0) + ")";
            case "DATEPART": return "tsql_datepart(" + Part(0) + ", " + A(1) + ")";
            case "DATENAME": return "tsql_datename(" + Part(0) + ", " + A(1) + ")";
            case "DATEADD": return "tsql_dateadd(" + Part(0) + ", " + A(1) + ", " + A(2) + ")";
            case "DATEDIFF": return "tsql_datediff(" + Part(0) + ", " + A(1) + ", " + A(2) + ")";
            case "EOMONTH": return "tsql_eomonth(" + A(0) + ")";
            case "ISDATE": return "tsql_isdate(" + A(0) + ")";
            case "ISNUMERIC": return "tsql_isnumeric(" + A(0) + ")";
            case "FLOOR": return "tsql_floor(" + A(0) + ")";
            case "CEILING": return "tsql_ceiling(" + A(0) + ")";
            case "ROUND": return "tsql_round(" + A(0) + ", " + A(1) + ", " + A(2) + ")";
            case "POWER": return "tsql_power(" + A(0) + ", " + A(1) + ")";
            case "SQRT": return "tsql_sqrt(" + A(0) + ")";
            case "SIGN": return "tsql_sign(" + A(0) + ")";
            case "ABS": return "abs(" + A(0) + ")";
            case "NEWID": return "tsql_newid()";
            case "SCOPE_IDENTITY": return "tsql_scope_identity()";
            case "IDENT_CURRENT": return "tsql_ident_current(" + A(0) + ")";
            case "OBJECT_ID": return "tsql_object_id(" + A(0) + ")";
            // Any argument is ignored and the session's database is always named. In SQL Server,
            // DB_NAME(id) names the database with that id.
            case "DB_NAME": return Lit(_session.Database);
            // Arguments are ignored, and these four functions all give the session user. SQL
            // Server takes a user or login id for USER_NAME, SUSER_NAME and SUSER_SNAME, and tells
            // logins from database users.
            case "USER_NAME": case "SUSER_SNAME": case "SUSER_NAME": case "CURRENT_USER": return Lit(_session.User);
            case "GROUPING":
                return _rolledUp != null && _rolledUp.Contains(ExprKey(a[0])) ? "1" : "0";
            case "COUNT":
                if (a.Count == 1 && a[0] is ColumnReferenceExpression { ColumnType: ColumnType.Wildcard }) return "count(*)" + over;
                return "count(" + (f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "") + A(0) + ")" + over;
            case "SUM": case "AVG": case "MAX": case "MIN":
                // SQLite's avg gives a floating value for integers, so AVG over 1 and 2 gives 1.5.
                // SQL Server's AVG of int gives int, here 1. The SQL here adds no cast.
                return name.ToLowerInvariant() + "(" + (f.UniqueRowFilter == UniqueRowFilter.Distinct ? "DISTINCT " : "") + A(0) + ")" + over;
            // A missing OVER clause is not rejected here (over is then empty). SQL Server requires
            // OVER for these ranking functions.
            case "ROW_NUMBER": case "RANK": case "DENSE_RANK": return name.ToLowerInvariant() + "()" + over;
            case "COALESCE": return "COALESCE(" + string.Join(", ", a.Select(Expr)) + ")";
            default:
                // Any name not listed above ends here, including built-ins that SQL Server has,
                // such as STDEV, LOG or EXP.
                throw new SqlError(195, $"'{f.FunctionName.Value}' is not a recognized built-in function name.");
        }
    }

    static readonly HashSet<string> BuiltIns = new() { "ISNULL", "LEN", "LEFT", "RIGHT", "SUBSTRING", "CONVERT", "CAST", "GETDATE", "COUNT", "SUM", "MAX", "MIN", "AVG" };

    string Over(OverClause o)
    {
        var parts = new List<string>();
        if (o.Partitions.Count > 0) parts.Add("PARTITION BY " + string.Join(", ", o.Partitions.Select(Expr)));
        if (o.OrderByClause != null) parts.Add(OrderBy(o.OrderByClause, false).Trim());
        // Only PARTITION BY and ORDER BY are carried over. A ROWS or RANGE frame of the OVER
        // clause is dropped, while SQL Server applies it.
        return " OVER (" + string.Join(" ", parts) + ")";
    }

    /// <summary>(SELECT expr ... FOR XML PATH('')) as the concatenation of expr over the rows, in the query's order.</summary>
    string ForXmlPath(QuerySpecification q)
    {
        if (q.SelectElements.Count != 1 || q.SelectElements[0] is not SelectScalarExpression se)
            throw new SqlError(102, "Only FOR XML PATH('') over one expression is supported.");
        var copy = new QuerySpecification { FromClause = q.FromClause, WhereClause = q.WhereClause, GroupByClause = q.GroupByClause, HavingClause = q.HavingClause, OrderByClause = q.OrderByClause, TopRowFilter = q.TopRowFilter, UniqueRowFilter = q.UniqueRowFilter };
        copy.SelectElements.Add(new SelectScalarExpression { Expression = se.Expression, ColumnName = new IdentifierOrValueExpression { Identifier = new Identifier { Value = "__x" } } });
        _scopes.Push(new List<Source>(_scopes.Count > 0 ? _scopes.Peek() : new List<Source>()));
        // The values are joined as plain text. SQL Server's FOR XML PATH('') escapes characters
        // such as & and < in them; here they are left as they are.
        try { return "(SELECT group_concat(IFNULL(tsql_text(\"__x\"), ''), '') FROM (" + Query(copy, out _) + "))"; }
        finally { _scopes.Pop(); }
    }

    // ---------- predicates ----------

    public string Bool(BooleanExpression b)
    {
        switch (b)
        {
            case BooleanComparisonExpression c:
            {
                string op = c.ComparisonType switch
                {
                    BooleanComparisonType.Equals => " = ",
                    BooleanComparisonType.GreaterThan => " > ",
                    BooleanComparisonType.LessThan => " < ",
                    BooleanComparisonType.GreaterThanOrEqualTo => " >= ",
                    BooleanComparisonType.LessThanOrEqualTo => " <= ",
                    BooleanComparisonType.NotEqualToBrackets or BooleanComparisonType.NotEqualToExclamation => " <> ",
                    BooleanComparisonType.NotLessThan => " >= ",
                    BooleanComparisonType.NotGreaterThan => " <= ",
                    _ => throw new SqlError(102, "Unsupported comparison " + c.ComparisonType)
                };
                return Compare(c.FirstExpression, c.SecondExpression, op);
            }
            case BooleanBinaryExpression bb:
                return "(" + Bool(bb.FirstExpression) + (bb.BinaryExpressionType == BooleanBinaryExpressionType.And ? " AND " : " OR ") + Bool(bb.SecondExpression) + ")";
            case BooleanNotExpression n: return "NOT (" + Bool(n.Expression) + ")";
            case BooleanParenthesisExpression p: return "(" + Bool(p.Expression) + ")";
            case BooleanIsNullExpression isn: return Expr(isn.Expression) + (isn.IsNot ? " IS NOT NULL" : " IS NULL");
            case InPredicate ip:
            {
                string list;
                if (ip.Subquery != null)
                {
                    _scopes.Push(new List<Source>(_scopes.Count > 0 ? _scopes.Peek() : new List<Source>()));
                    try { list = Query(ip.Subquery.QueryExpression, out _); }
                    finally { _scopes.Pop(); }
                }
                else list = string.Join(", ", ip.Values.Select(v => Side(ip.Expression, v)));
                return Target(ip.Expression, ip.Values) + (ip.NotDefined ? " NOT IN (" : " IN (") + list + ")";
            }
            case LikePredicate lp:
            {
                string s = Expr(lp.FirstExpression), p = Expr(lp.SecondExpression);
                string esc = lp.EscapeExpression != null ? Expr(lp.EscapeExpression) : "NULL";
                return (lp.NotDefined ? "NOT " : "") + "tsql_like(" + s + ", " + p + ", " + esc + ")";
            }
            case ExistsPredicate ep:
            {
                _scopes.Push(new List<Source>(_scopes.Count > 0 ? _scopes.Peek() : new List<Source>()));
                try { return "EXISTS (" + Query(ep.Subquery.QueryExpression, out _) + ")"; }
                finally { _scopes.Pop(); }
            }
            case BooleanTernaryExpression t:
            {
                string x = Target(t.FirstExpression, new[] { t.SecondExpression, t.ThirdExpression });
                return "(" + x + (t.TernaryExpressionType == BooleanTernaryExpressionType.NotBetween ? " NOT BETWEEN " : " BETWEEN ")
                       + Side(t.FirstExpression, t.SecondExpression) + " AND " + Side(t.FirstExpression, t.ThirdExpression) + ")";
            }
            default:
                throw new SqlError(102, "Unsupported condition " + b.GetType().Name);
        }
    }

    /// <summary>A comparison; when one side is a date or a number and the other is text, the text is read as a date or number first.</summary>
    string Compare(ScalarExpression a, ScalarExpression b, string op)
    {
        var ta = TypeOf(a); var tb = TypeOf(b);
        string l = Expr(a), r = Expr(b);
        if (ta != null && ta.IsDate && (tb == null || !tb.IsDate)) r = "tsql_convert('datetime', " + r + ", NULL, 0)";
        else if (tb != null && tb.IsDate && (ta == null || !ta.IsDate)) l = "tsql_convert('datetime', " + l + ", NULL, 0)";
        // Text against a number: the text side is read as a number (data type precedence).
        else if (ta is { IsNumeric: true } && tb is { IsString: true }) r = "tsql_num(" + r + ")";
        else if (tb is { IsNumeric: true } && ta is { IsString: true }) l = "tsql_num(" + l + ")";
        // Text sides are compared as SQLite compares them. No trailing-space padding is applied
        // here, whereas SQL Server finds 'a' = 'a ' true.
        return l + op + r;
    }

    /// <summary>A value compared with the target (IN, BETWEEN): read as a date or a number when the target is one and the value is not.</summary>
    string Side(ScalarExpression target, ScalarExpression v)
    {
        var t = TypeOf(target); var tv = TypeOf(v);
        if (t != null && t.IsDate && tv is not { IsDate: true }) return "tsql_convert('datetime', " + Expr(v) + ", NULL, 0)";
        if (t is { IsNumeric: true } && tv is { IsString: true }) return "tsql_num(" + Expr(v) + ")";
        return Expr(v);
    }

    /// <summary>The target of IN / BETWEEN: text read as a number when it is compared with numbers.</summary>
    string Target(ScalarExpression target, IEnumerable<ScalarExpression> values) =>
        TypeOf(target) is { IsString: true } && values.Any(v => TypeOf(v) is { IsNumeric: true }) ? "tsql_num(" + Expr(target) + ")" : Expr(target);

    // ---------- UPDATE / DELETE helpers ----------

    /// <summary>Renders a FROM clause and keeps its sources in scope for the SET and WHERE parts that follow.</summary>
    public string FromClause(FromClause f)
    {
        _scopes.Push(new List<Source>());
        return string.Join(", ", f.TableReferences.Select(TableRef));
    }

    /// <summary>
    /// In the FROM's SET values and WHERE, a bare column name is written with the one FROM source that has it (the UPDATE
    /// target then also stands in SQLite's statement, so the bare name would be ambiguous there).
    /// </summary>
    public void QualifyBareNames() => _qualifyScope = _scopes.Peek();

    List<Source> _qualifyScope;

    /// <summary>Adds the UPDATE target that its FROM does not name to the FROM's sources.</summary>
    public void AddSource(TableDef def) =>
        _scopes.Peek().Add(new Source { Alias = def.Name, Catalog = def.Catalog, Table = def.Name, Columns = def.Columns.Select(c => (c.Name, c.Type)).ToList() });

    /// <summary>Puts the UPDATE/DELETE target table in scope, so its columns' types are known.</summary>
    public void PushTarget(TableDef def)
    {
        _scopes.Push(new List<Source> { new Source { Alias = def.Name, Catalog = def.Catalog, Table = def.Name, Columns = def.Columns.Select(c => (c.Name, c.Type)).ToList() } });
    }

    // ---------- types ----------

    /// <summary>The type of highest precedence (dates, float, decimal and money, integers, text); the first of equals; null when none is known.</summary>
    static SqlType Highest(IEnumerable<SqlType> types)
    {
        SqlType best = null;
        foreach (var t in types) if (t != null && (best == null || t.Precedence > best.Precedence)) best = t;
        return best;
    }

    /// <summary>A branch of CASE / COALESCE: text read as a number when the whole is a number.</summary>
    string Branch(ScalarExpression e, SqlType result) =>
        result is { IsNumeric: true } && TypeOf(e) is { IsString: true } ? "tsql_num(" + Expr(e) + ")" : Expr(e);

    /// <summary>The T-SQL type of an expression where it can be told from the query; null when not known.</summary>
    public SqlType TypeOf(ScalarExpression e)
    {
        if (_atoms != null && e != null && _atoms.TryGetValue(e, out var atom)) return atom.Type;
        switch (e)
        {
            case ColumnReferenceExpression c when c.ColumnType == ColumnType.Regular:
            {
                var ids = c.MultiPartIdentifier.Identifiers;
                string col = ids.Last().Value, q = ids.Count > 1 ? ids[ids.Count - 2].Value : null;
                foreach (var scope in _scopes)
                    foreach (var s in scope)
                        if ((q == null || s.Alias.Equals(q, StringComparison.OrdinalIgnoreCase) || (s.Table ?? "").Equals(q, StringComparison.OrdinalIgnoreCase)) && s.Has(col))
                            return s.ColumnType(col);
                return null;
            }
            // Every integer literal is typed int here. SQL Server types one outside the int range,
            // such as 3000000000, as numeric(10,0).
            case IntegerLiteral: return SqlType.Int;
            // The precision is fixed at 18, and only the scale is counted: 1.5 gives
            // decimal(18,1). SQL Server derives the precision from the digits, so 1.5 is
            // decimal(2,1).
            case NumericLiteral n: return new SqlType("decimal", 0, 18, n.Value.Contains('.') ? n.Value.Length - n.Value.IndexOf('.') - 1 : 0);
            case RealLiteral: return SqlType.Float;
            case MoneyLiteral: return SqlType.Money;
            // Every string literal is varchar here, including N'...' literals, which SQL Server
            // types as nvarchar.
            case StringLiteral: return SqlType.VarChar;
            case VariableReference v: return Substitutions != null && Substitutions.TryGetValue(v.Name, out var sub) ? sub.Type : _session.VariableType?.Invoke(v.Name);
            case ParenthesisExpression p: return TypeOf(p.Expression);
            case UnaryExpression u: return TypeOf(u.Expression);
            case BinaryExpression b:
            {
                var l = TypeOf(b.FirstExpression); var r = TypeOf(b.SecondExpression);
                if (l == null || r == null) return null;
                if (b.BinaryExpressionType == BinaryExpressionType.Add && (l.IsString || r.IsString) && !(l.IsNumeric || r.IsNumeric)) return SqlType.NVarChar;
                if (l.IsDate || r.IsDate) return SqlType.DateTime;
                // For exact types the scale is always the larger operand's scale. SQL Server adds
                // the scales when multiplying: 1.5 * 1.25 has scale 3 there, but gives
                // decimal(38,2) here.
                if (l.IsNumeric && r.IsNumeric) return l.IsFloat || r.IsFloat ? SqlType.Float : l.IsExact || r.IsExact ? (l.Name == "money" || r.Name == "money" ? SqlType.Money : new SqlType("decimal", 0, 38, Math.Max(l.Scale, r.Scale))) : (l.Name == "bigint" || r.Name == "bigint" ? SqlType.BigInt : SqlType.Int);
                return null;
            }
            case ConvertCall cc: return TypeRef(cc.DataType);
            case CastCall ca: return TypeRef(ca.DataType);
            case TryConvertCall tc: return TypeRef(tc.DataType);
            case IdentityFunctionCall idf: return TypeRef(idf.DataType);
            case LeftFunctionCall or RightFunctionCall: return SqlType.NVarChar;
            case SearchedCaseExpression sc: return Highest(sc.WhenClauses.Select(w => TypeOf(w.ThenExpression)).Append(TypeOf(sc.ElseExpression)));
            case SimpleCaseExpression sc2: return Highest(sc2.WhenClauses.Select(w => TypeOf(w.ThenExpression)).Append(TypeOf(sc2.ElseExpression)));
            case CoalesceExpression co: return Highest(co.Expressions.Select(TypeOf));
            case NullIfExpression ni: return TypeOf(ni.FirstExpression);
            // The THEN type wins whenever it is known. SQL Server gives IIF the type of higher
            // precedence of its two branches, as it does for CASE.
            case IIfCall iif: return TypeOf(iif.ThenExpression) ?? TypeOf(iif.ElseExpression);
            case ScalarSubquery sq when sq.QueryExpression is QuerySpecification qs && qs.SelectElements.Count == 1 && qs.SelectElements[0] is SelectScalarExpression se:
            {
                if (qs.ForClause != null) return SqlType.NVarChar;
                var scope = new List<Source>();
                _scopes.Push(scope);
                try
                {
                    if (qs.FromClause != null) foreach (var t in qs.FromClause.TableReferences) TableRef(t);
                    return TypeOf(se.Expression);
                }
                catch (SqlError) { return null; }
                finally { _scopes.Pop(); }
            }
            case ParameterlessCall pc when pc.ParameterlessCallType == ParameterlessCallType.CurrentTimestamp: return SqlType.DateTime;
            case FunctionCall f:
            {
                string n = f.FunctionName.Value.ToUpperInvariant();
                var udf = _engine.Function(f.FunctionName.Value);
                if (udf != null && !BuiltIns.Contains(n)) return udf.ReturnType;
                switch (n)
                {
                    case "ISNULL": return TypeOf(f.Parameters[0]) ?? TypeOf(f.Parameters[1]);
                    // The first argument whose type is known decides. SQL Server gives COALESCE
                    // the type of highest precedence among all arguments, as the
                    // CoalesceExpression case above does.
                    case "COALESCE": return f.Parameters.Select(TypeOf).FirstOrDefault(t => t != null);
                    // ROW_NUMBER, RANK and DENSE_RANK are typed int here; SQL Server returns
                    // bigint for them.
                    case "COUNT": case "LEN": case "DATALENGTH": case "CHARINDEX": case "PATINDEX": case "YEAR": case "MONTH": case "DAY": case "DATEPART": case "DATEDIFF":
                    case "ROW_NUMBER": case "RANK": case "DENSE_RANK": case "ISDATE": case "ISNUMERIC": case "GROUPING": case "SIGN":
                        return SqlType.Int;
                    case "SUM": case "MAX": case "MIN": case "ABS": case "ROUND": case "FLOOR": case "CEILING":
                    {
                        var t = f.Parameters.Count > 0 ? TypeOf(f.Parameters[0]) : null;
                        if (n == "SUM" && t != null && (t.Name is "tinyint" or "smallint" or "bit")) return SqlType.Int;
                        return t;
                    }
                    case "AVG": return TypeOf(f.Parameters[0]) is { IsInteger: false } at ? at : SqlType.Int;
                    // SYSDATETIME is typed datetime here, where SQL Server returns datetime2.
                    case "GETDATE": case "SYSDATETIME": case "GETUTCDATE": case "DATEADD": case "EOMONTH": return SqlType.DateTime;
                    // All of these are typed nvarchar. In SQL Server, NEWID gives
                    // uniqueidentifier, CHAR gives char(1), and most of the text functions keep
                    // varchar for varchar input.
                    case "SUBSTRING": case "LTRIM": case "RTRIM": case "TRIM": case "UPPER": case "LOWER": case "REPLACE": case "REPLICATE": case "SPACE":
                    case "REVERSE": case "STR": case "STUFF": case "CHAR": case "NCHAR": case "CONCAT": case "DATENAME": case "NEWID": case "DB_NAME": case "USER_NAME": case "SUSER_SNAME":
                        return SqlType.NVarChar;
                    // POWER is typed float here. In SQL Server it has the type of its first
                    // argument, so POWER(2, 3) is int 8.
                    case "POWER": case "SQRT": return SqlType.Float;
                    case "SCOPE_IDENTITY": case "IDENT_CURRENT": return new SqlType("numeric", 0, 38, 0);
                    case "OBJECT_ID": return SqlType.Int;
                }
                return null;
            }
            default: return null;
        }
    }
}
