// Stands in for SQL Server: the catalogs (one in-memory SQLite database attached per catalog), the
// tables' T-SQL column types, and the interpreter that runs a T-SQL batch statement by statement:
// variables, IF/WHILE/BEGIN..END, TRY/CATCH, transactions, procedures and functions, synonyms and
// views, with each query handed to SQLite through the translator.
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Microsoft.Data.Sqlite;
using Microsoft.SqlServer.TransactSql.ScriptDom;

namespace SqlServerStandIn;

/// <summary>
/// A column as the engine keeps it beside SQLite's own schema. Type decides how values written to
/// the column are converted (ConvertTo). Default is the DEFAULT expression, which Insert writes out
/// itself for omitted columns; this is also how a default added by ALTER TABLE takes effect, since
/// SQLite keeps no new default.
/// </summary>
sealed class ColumnDef { public string Name; public SqlType Type; public ScalarExpression Default; }

/// <summary>
/// One table's metadata, kept in _tables under Key(catalog, name). The identity counter lives here
/// and not in SQLite, and NextIdentity advances it.
/// </summary>
sealed class TableDef
{
    public string Catalog, Name;
    public List<ColumnDef> Columns = new();
    /// <summary>
    /// Name of the identity column, or null. Insert leaves this column out of the value list and
    /// fills it with tsql_nextid, unless the statement names the column itself.
    /// </summary>
    public string IdentityColumn;
    public long IdentitySeed = 1, IdentityIncrement = 1;
    /// <summary>
    /// Null until a value is issued. The first NextIdentity gives the seed, and each later call
    /// adds the increment: seed 10 and increment 5 give 10, 15, 20. TRUNCATE TABLE sets it back to
    /// null, so numbering restarts at the seed.
    /// </summary>
    public long? IdentityCurrent;
    public int UndoId;                              // its undo triggers' number once made (0: none yet)
    /// <summary>
    /// Matches regardless of case, as T-SQL names do, and gives null for an unknown name. Callers
    /// turn that null into their own error (207, 1752) or a fallback.
    /// </summary>
    public ColumnDef Column(string name) => Columns.FirstOrDefault(c => c.Name.Equals(name, StringComparison.OrdinalIgnoreCase));
}

/// <summary>
/// A user function. DefineFunction always sets Body from the statement list, and sets exactly one
/// of ReturnType, InlineQuery or ReturnTable by the RETURNS form. CallFunction treats a null Body
/// as a table-valued function.
/// </summary>
sealed class FunctionDef
{
    public string Name;
    /// <summary>
    /// In declaration order. Default is the parameter's "= value" expression, or null.
    /// </summary>
    public List<(string Name, SqlType Type, ScalarExpression Default)> Parameters = new();
    public SqlType ReturnType;
    public StatementList Body;
    public QueryExpression InlineQuery;
    public DeclareTableVariableBody ReturnTable;     // a multi-statement table-valued function's RETURNS @t TABLE (...)
}

sealed class ProcedureDef
{
    public string Name;
    /// <summary>
    /// Output marks an OUTPUT parameter. ExecuteProc copies a value back only when the caller's
    /// argument is also marked OUTPUT and is a plain variable.
    /// </summary>
    public List<(string Name, SqlType Type, ScalarExpression Default, bool Output)> Parameters = new();
    public StatementList Body;
}

/// <summary>One client connection's state.</summary>
sealed class Session
{
    public int Id;
    /// <summary>
    /// Database is the current catalog, which USE changes. EndSession restores LoginDatabase into
    /// it.
    /// </summary>
    public string Database, LoginDatabase, User = "dbo";
    /// <summary>
    /// Set by NextIdentity while this session is Current.
    /// </summary>
    public long? LastIdentity;
    /// <summary>
    /// The nesting depth of BEGIN TRAN. Commit lowers it by one and clears Undo only at zero.
    /// Rollback sets it to zero at any depth.
    /// </summary>
    public int TranCount;
    /// <summary>
    /// CreateTable adds only names starting with "#". SelectInto adds any table it makes in the
    /// temp catalog. DropTempsSince and EndSession drop from this list.
    /// </summary>
    public readonly List<string> TempTables = new();
    /// <summary>
    /// Maps a variable name to its declared type, or null when unknown. It is swapped in while a
    /// procedure or function body runs and put back afterwards.
    /// </summary>
    public Func<string, SqlType> VariableType;
    /// <summary>
    /// Set by each CATCH block that runs. A THROW without arguments rethrows it.
    /// </summary>
    public SqlError LastError;
    /// <summary>
    /// Appended to by NoteUndo (through the triggers) and by NoteCreate. NonQuery trims the entries
    /// of a failed statement. RollbackTran undoes the entries newest first, and both commit at
    /// depth zero and rollback clear the list.
    /// </summary>
    public readonly List<UndoEntry> Undo = new();   // what undoes the open transaction's work, oldest first
}

/// <summary>One change of a transaction: a row written (its rowids before and after, its values before), or a table made.</summary>
sealed class UndoEntry
{
    public char Op;                 // I(nsert), U(pdate), D(elete) of a row; C(reate) of a table
    public int Target;              // the table's undo triggers' number (rows)
    /// <summary>
    /// NoteUndo stores a NULL rowid as 0. An insert therefore has OldRowid 0, and a delete has
    /// NewRowid 0.
    /// </summary>
    public long OldRowid, NewRowid;
    /// <summary>
    /// The row's values before the change, in the column order captured when the table's triggers
    /// were made. For an insert the array is empty, because the insert trigger passes no values.
    /// </summary>
    public object[] Values;
    public string Catalog, Table;   // the table made (C)
}

/// <summary>
/// Rows keep the order they were read in. Values are as the SQLite reader gives them; DBNull
/// becomes null.
/// </summary>
sealed class ResultSet
{
    public List<OutColumn> Columns = new();
    public List<object[]> Rows = new();
}

sealed class ExecResult
{
    public ResultSet Set;          // a result set, or null for a statement that only counts rows
    /// <summary>
    /// -1 means no count was set.
    /// </summary>
    public long RowCount = -1;
    /// <summary>
    /// Tagged by statement kind here: 0xC1 for SELECT, 0xC3 for INSERT and SELECT INTO, 0xC5 for
    /// UPDATE, 0xC4 for DELETE.
    /// </summary>
    public byte CurCmd;
}

/// <summary>
/// Type can be null, for example for an sp_executesql value with no matching declaration;
/// Assignable then stores the value without converting it.
/// </summary>
sealed class Variable { public SqlType Type; public object Value; }

/// <summary>The state of one running batch, procedure or function body.</summary>
sealed class Context
{
    public Session S;
    /// <summary>
    /// Every entry is also bound to each SQLite command as a parameter under its lowercased name
    /// (Command).
    /// </summary>
    public Dictionary<string, Variable> Vars = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Maps a table variable to the temp table made for it. RunTableFunction also adds a
    /// "#"-prefixed name for each function result, so the batch that read it drops that table at
    /// its end.
    /// </summary>
    public Dictionary<string, string> TableVars = new(StringComparer.OrdinalIgnoreCase);
    public List<ExecResult> Results;
    public long RowCount;
    /// <summary>
    /// Returned stops every statement loop. Breaking and Continuing are set by BREAK and CONTINUE,
    /// end the enclosing BEGIN..END, and are cleared by the nearest WHILE.
    /// </summary>
    public bool Returned, Breaking, Continuing;
    public object ReturnValue;
}

/// <summary>
/// Holds every catalog object and runs batches for all sessions over one SQLite connection. The
/// transaction methods and EndSession take Lock themselves; the batch methods take no lock. Current
/// tells the SQL-called callbacks (NextIdentity, NoteUndo, CallFunction) which session is running.
/// </summary>
sealed class Engine
{
    /// <summary>
    /// Each catalog is a separate in-memory database ATTACHed to this connection under its own
    /// name. tempdb maps to SQLite's temp schema.
    /// </summary>
    public readonly SqliteConnection Db;
    /// <summary>
    /// Maps a catalog name, in any case, to the spelling first seen, which is also its attached
    /// schema name.
    /// </summary>
    readonly Dictionary<string, string> _catalogs = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, TableDef> _tables = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, SchemaObjectName> _synonyms = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, SelectStatement> _views = new(StringComparer.OrdinalIgnoreCase);
    /// <summary>
    /// Functions and procedures are keyed by bare name, with no catalog or schema. A second
    /// definition of the same name in any catalog replaces the first.
    /// </summary>
    readonly Dictionary<string, FunctionDef> _functions = new(StringComparer.OrdinalIgnoreCase);
    readonly Dictionary<string, ProcedureDef> _procedures = new(StringComparer.OrdinalIgnoreCase);
    public readonly object Lock = new();
    /// <summary>
    /// Execute sets this, and ExecuteProc restores it after a nested Execute. Code reached from
    /// inside SQLite (triggers, registered functions) has no other way to find the session.
    /// </summary>
    public Session Current;
    /// <summary>
    /// _tempSeq numbers the "__tvN" tables. _objectSeq starts the ids that OBJECT_ID hands out, so
    /// the first is 1001. _undoSeq numbers the sets of undo triggers.
    /// </summary>
    int _tempSeq, _objectSeq = 1000, _undoSeq;
    /// <summary>
    /// For each trigger set, the table's qualified SQL and its column names as captured by
    /// Undoable. Undo writes old values back through these.
    /// </summary>
    readonly Dictionary<int, (string Sql, string[] Cols)> _undoTargets = new();
    /// <summary>
    /// True during a rollback, so the triggers that fire on the undo's own writes add no new
    /// entries.
    /// </summary>
    bool _undoing;
    /// <summary>
    /// Keeps one id per object key, so repeated OBJECT_ID calls agree, even after the object is
    /// dropped and made again.
    /// </summary>
    readonly Dictionary<string, int> _objectIds = new(StringComparer.OrdinalIgnoreCase);

    public Engine()
    {
        Db = new SqliteConnection("Data Source=:memory:");
        // An in-memory SQLite database lives only while its connection is open, so this connection
        // stays open for the engine's life.
        Db.Open();
        // A double-quoted name is always a name (SQLite would take an unknown one for a string): unknown columns fail.
        SQLitePCL.raw.sqlite3_db_config(Db.Handle, SQLitePCL.raw.SQLITE_DBCONFIG_DQS_DML, 0, out _);
        SQLitePCL.raw.sqlite3_db_config(Db.Handle, SQLitePCL.raw.SQLITE_DBCONFIG_DQS_DDL, 0, out _);
        // The engine is passed along with the connection, so the functions registered here can
        // call back into it.
        Functions.Register(Db, this);
        // LIKE then matches ASCII letters regardless of case.
        Exec("PRAGMA case_sensitive_like = OFF");
    }

    /// <summary>
    /// Runs engine housekeeping SQL with no variables bound and no undo trimming on failure, unlike
    /// NonQuery.
    /// </summary>
    void Exec(string sql) { using var c = Db.CreateCommand(); c.CommandText = sql; c.ExecuteNonQuery(); }

    /// <summary>
    /// Doubles embedded quotes: a"b becomes "a""b".
    /// </summary>
    static string Q(string id) => "\"" + id.Replace("\"", "\"\"") + "\"";

    // ---------- catalog objects ----------

    /// <summary>The catalog's name as first created; a new catalog is attached as an empty in-memory database.</summary>
    public string CatalogName(string db)
    {
        // tempdb is SQLite's built-in temp schema, so it is never attached or recorded.
        if (db.Equals("tempdb", StringComparison.OrdinalIgnoreCase)) return "temp";
        if (_catalogs.TryGetValue(db, out var name)) return name;
        // A name seen for the first time is attached at once as an empty database, whether it
        // comes from USE, CREATE DATABASE, a view or synonym definition, or LoadScripts. So no
        // catalog is ever reported as missing here.
        Exec("ATTACH DATABASE ':memory:' AS " + Q(db));
        _catalogs[db] = db;
        return db;
    }

    /// <summary>
    /// Builds "catalog.name", for example "Sales.Orders". The same form keys _tables, _views,
    /// _synonyms and _objectIds, and is what NextIdentity receives.
    /// </summary>
    static string Key(string cat, string name) => cat + "." + name;
    public TableDef TableDef(string cat, string name) => _tables.TryGetValue(Key(cat, name), out var t) ? t : null;
    public SchemaObjectName Synonym(string db, string name) => _synonyms.TryGetValue(Key(db, name), out var s) ? s : null;
    /// <summary>
    /// View first maps db to its stored spelling through CatalogKnown; Synonym uses db as given.
    /// </summary>
    public SelectStatement View(string db, string name) => _views.TryGetValue(Key(CatalogKnown(db), name), out var v) ? v : null;
    public FunctionDef Function(string name) => _functions.TryGetValue(name, out var f) ? f : null;
    /// <summary>
    /// Unlike CatalogName, this never attaches anything: an unknown name comes back unchanged.
    /// </summary>
    string CatalogKnown(string db) => _catalogs.TryGetValue(db, out var n) ? n : db;

    public object NextIdentity(string table)
    {
        // table must be a Key string ("catalog.name") of a table that exists; an unknown key
        // throws KeyNotFoundException.
        var t = _tables[table];
        t.IdentityCurrent = t.IdentityCurrent == null ? t.IdentitySeed : t.IdentityCurrent + t.IdentityIncrement;
        // The value is credited to whichever session is Current, and it stays there after the
        // statement ends.
        if (Current != null) Current.LastIdentity = t.IdentityCurrent;
        return t.IdentityCurrent;
    }

    public object IdentCurrent(string name)
    {
        var t = Resolve(name, out _);
        // Null both when no such table exists and when no identity value has been issued yet.
        return t?.IdentityCurrent;
    }

    /// <summary>An object's id when a table, view or synonym of that name exists (dbo.X, [X], tempdb..#t), else null.</summary>
    public object ObjectId(string name)
    {
        var t = Resolve(name, out string key);
        // A view or synonym yields a key with no table, so it still gets an id here, while
        // IdentCurrent gives null for it.
        if (t == null && key == null) return null;
        // Ids are handed out lazily in order of first request, and are returned as long to match
        // SQLite's 64-bit integers.
        if (!_objectIds.TryGetValue(key, out int id)) _objectIds[key] = id = ++_objectSeq;
        return (long)id;
    }

    TableDef Resolve(string name, out string key)
    {
        key = null;
        if (name == null) return null;
        // Brackets are stripped, then the last part is the object. "tempdb..#t" splits into
        // ["tempdb", "", "#t"], and "[Sales].dbo.[Orders]" gives db Sales and object Orders. With
        // fewer than three parts, or an empty third-from-last part, the session's database (or
        // master) is used.
        var parts = name.Replace("[", "").Replace("]", "").Split('.');
        string obj = parts[^1], db = parts.Length >= 3 && parts[^3].Length > 0 ? parts[^3] : Current?.Database ?? "master";
        // Every "#" name lives in the temp schema, whatever catalog was written.
        if (obj.StartsWith("#")) db = "temp";
        else db = CatalogKnown(db);
        var t = TableDef(db, obj);
        if (t != null) { key = Key(db, obj); return t; }
        if (_views.ContainsKey(Key(db, obj)) || _synonyms.ContainsKey(Key(db, obj))) key = Key(db, obj);
        return null;
    }

    // ---------- running a batch ----------

    static readonly TSql160Parser Parser = new(true);

    public static TSqlScript Parse(string sql)
    {
        // The parser is created with quoted identifiers on, so a double-quoted name is a name.
        var script = (TSqlScript)Parser.Parse(new StringReader(sql), out IList<ParseError> errors);
        if (errors.Count > 0)
            throw new SqlError(errors[0].Number == 46010 ? 102 : 102, $"Incorrect syntax near line {errors[0].Line}: {errors[0].Message}", 15);
        return script;
    }

    /// <summary>
    /// Runs a batch (all its GO-separated parts) with the given parameter values; results go to the list. A scoped batch
    /// (sp_executesql, EXEC of a string) drops the local #tables it made when it ends. Gives the batch's variables as they end.
    /// </summary>
    public Dictionary<string, Variable> Execute(Session s, string sql, Dictionary<string, (SqlType Type, object Value)> parameters, List<ExecResult> results, bool scoped = false)
    {
        // For a scoped run, the session's #tables are listed before anything runs, so
        // DropTempsSince can remove only the ones this batch made.
        var before = scoped ? s.TempTables.ToList() : null;
        // The whole text is parsed before any statement runs, so a syntax error in any
        // GO-separated part runs nothing.
        var script = Parse(sql);
        // One Context serves all the GO-separated batches, so a variable declared in one batch
        // stays visible in later ones here.
        var c = new Context { S = s, Results = results };
        if (parameters != null)
            foreach (var p in parameters) c.Vars[p.Key] = new Variable { Type = p.Value.Type, Value = Store(p.Value.Value) };
        Current = s;
        // This is not put back when the batch ends; nested runs (procedures, functions) save and
        // restore it around themselves.
        s.VariableType = n => c.Vars.TryGetValue(n, out var v) ? v.Type : null;
        try
        {
            foreach (var batch in script.Batches)
                foreach (var st in batch.Statements)
                {
                    Run(st, c);
                    // RETURN stops this batch's statements.
                    if (c.Returned) break;
                }
        }
        finally
        {
            // Runs even when a statement throws, so table variables' temp tables never outlive the
            // batch.
            foreach (var t in c.TableVars.Values) DropTemp(t);
            if (before != null) DropTempsSince(s, before);
        }
        // The caller can read the final values, for example of parameters.
        return c.Vars;
    }

    /// <summary>Drops the local #tables (not ##) the session made since the list was taken.</summary>
    void DropTempsSince(Session s, List<string> before)
    {
        // Only "#" tables go; "##" global tables survive the scoped batch. ToList copies the names
        // first because the loop removes from TempTables.
        foreach (var t in s.TempTables.Except(before).Where(t => !t.StartsWith("##")).ToList())
        {
            DropTemp(t);
            s.TempTables.Remove(t);
        }
    }

    /// <summary>A value as the engine keeps it (the types SQLite stores; dates as text).</summary>
    public static object Store(object v) => v switch
    {
        null or DBNull => null,
        bool b => b ? 1L : 0L,
        byte or sbyte or short or ushort or int or uint or long => System.Convert.ToInt64(v, CultureInfo.InvariantCulture),
        float or double => System.Convert.ToDouble(v, CultureInfo.InvariantCulture),
        decimal m => m == Math.Truncate(m) && Math.Abs(m) < 1e15m ? (object)(long)m : (double)m,
        DateTime d => SqlConvert.DateText(d),
        Guid g => g.ToString().ToUpperInvariant(),
        char ch => ch.ToString(),
        _ => v
    };

    void Run(TSqlStatement st, Context c)
    {
        switch (st)
        {
            case SelectStatement sel: Select(sel, c); break;
            case InsertStatement ins: Insert(ins, c); break;
            case UpdateStatement upd: Update(upd, c); break;
            case DeleteStatement del: Delete(del, c); break;
            case DeclareVariableStatement dv:
                foreach (var d in dv.Declarations)
                {
                    var t = Translator.TypeRef(d.DataType);
                    // A DECLARE with no initializer leaves the variable null. An initializer is
                    // evaluated through SQLite and converted to the declared type.
                    c.Vars[d.VariableName.Value] = new Variable { Type = t, Value = d.Value == null ? null : Assignable(Scalar(d.Value, c), t) };
                }
                break;
            case DeclareTableVariableStatement dtv:
            {
                // Each table variable gets a fresh temp table "__tvN". The "__tv" prefix is what
                // makes Undoable and NoteCreate leave it out of transactions.
                string name = "__tv" + Interlocked.Increment(ref _tempSeq);
                CreateTable(dtv.Body.Definition, "temp", name, c);
                c.TableVars[dtv.Body.VariableName.Value] = name;
                break;
            }
            case SetVariableStatement sv:
            {
                // Assigning to an undeclared variable is error 137, as in T-SQL.
                if (!c.Vars.TryGetValue(sv.Variable.Name, out var v)) throw new SqlError(137, $"Must declare the scalar variable \"{sv.Variable.Name}\".");
                object val = Scalar(sv.Expression, c);
                // SET @x += 2 with @x = 5 computes Compound(AddEquals, 5, 2) before the result is
                // converted to @x's type.
                if (sv.AssignmentKind != AssignmentKind.Equals) val = Compound(sv.AssignmentKind, v.Value, val);
                v.Value = Assignable(val, v.Type);
                break;
            }
            case IfStatement ifs:
                // The predicate runs in SQLite (Condition), so a NULL outcome counts as false and
                // the ELSE branch runs.
                if (Condition(ifs.Predicate, c)) Run(ifs.ThenStatement, c);
                else if (ifs.ElseStatement != null) Run(ifs.ElseStatement, c);
                break;
            case WhileStatement ws:
                // The predicate is evaluated again before each pass. A RETURN inside the body ends
                // the loop.
                while (!c.Returned && Condition(ws.Predicate, c))
                {
                    Run(ws.Statement, c);
                    // BREAK leaves the loop and is cleared here, so outer loops keep running.
                    // CONTINUE is cleared before the next test.
                    if (c.Breaking) { c.Breaking = false; break; }
                    c.Continuing = false;
                }
                break;
            case BeginEndBlockStatement be:
                foreach (var x in be.StatementList.Statements)
                {
                    Run(x, c);
                    // The flag that stopped the block is left set, for the enclosing WHILE or
                    // statement loop to act on.
                    if (c.Returned || c.Breaking || c.Continuing) break;
                }
                break;
            case BreakStatement: c.Breaking = true; break;
            case ContinueStatement: c.Continuing = true; break;
            case ReturnStatement rs:
                // A bare RETURN leaves ReturnValue null.
                c.ReturnValue = rs.Expression == null ? null : Scalar(rs.Expression, c);
                c.Returned = true;
                break;
            case TryCatchStatement tc:
                try
                {
                    foreach (var x in tc.TryStatements.Statements) { Run(x, c); if (c.Returned || c.Breaking) break; }
                }
                catch (Exception ex) when (ex is SqlError or SqliteException)
                {
                    c.S.LastError = ToSqlError(ex);
                    foreach (var x in tc.CatchStatements.Statements) { Run(x, c); if (c.Returned || c.Breaking) break; }
                }
                break;
            case RaiseErrorStatement re:
            {
                // A null message is treated as empty text.
                string msg = SqlConvert.ToText(Scalar(re.FirstParameter, c)) ?? "";
                var args = re.OptionalParameters.Select(p => Scalar(p, c)).ToArray();
                int i = 0;
                // Each placeholder such as %d, %s or %5.2f takes the next argument's text, in
                // order. RAISERROR('Row %d of %s', 16, 1, 5, 'T') gives "Row 5 of T". Placeholders
                // beyond the arguments stay as written.
                msg = Regex.Replace(msg, "%[-+ 0#]*\\d*(?:\\.\\d+)?[disuxXo]", m => i < args.Length ? SqlConvert.ToText(args[i++]) : m.Value);
                // Severity defaults to 16 when the expression gives null.
                int sev = (int)System.Convert.ToInt64(Scalar(re.SecondParameter, c) ?? 16L, CultureInfo.InvariantCulture);
                // Severity 11 and above throws, capped at 25. Severity 10 and below raises nothing
                // and sends nothing back, just like PRINT.
                if (sev > 10) throw new SqlError(50000, msg, (byte)Math.Min(sev, 25));
                break;
            }
            case ThrowStatement th:
                // With no arguments, THROW rethrows the error the latest CATCH saw, or a new 50000
                // error if no CATCH has run in this session.
                if (th.ErrorNumber == null) throw c.S.LastError ?? new SqlError(50000, "THROW without an error.");
                // The state argument is not read.
                throw new SqlError((int)System.Convert.ToInt64(Scalar(th.ErrorNumber, c), CultureInfo.InvariantCulture), SqlConvert.ToText(Scalar(th.Message, c)));
            case PrintStatement: break;
            case BeginTransactionStatement: BeginTran(c.S); break;
            case CommitTransactionStatement: CommitTran(c.S); break;
            case RollbackTransactionStatement: RollbackTran(c.S); break;
            // SAVE TRANSACTION records nothing, so every rollback goes back to depth zero.
            case SaveTransactionStatement: break;
            // An unknown database name is attached as a new empty catalog instead of failing.
            case UseStatement us: c.S.Database = CatalogName(us.DatabaseName.Value); break;
            case CreateDatabaseStatement cd: CatalogName(cd.DatabaseName.Value); break;
            case CreateTableStatement ct:
            {
                // TableName gives the SQL to use in statements, the catalog key and the bare table
                // name.
                var (_, cat, table) = new Translator(this, c.S, c.TableVars).TableName(ct.SchemaObjectName);
                CreateTable(ct.Definition, cat, table, c);
                break;
            }
            case DropTableStatement dt:
                foreach (var o in dt.Objects)
                {
                    var (sql, cat, table) = new Translator(this, c.S, c.TableVars).TableName(o);
                    if (TableDef(cat, table) == null)
                    {
                        // DROP TABLE IF EXISTS skips a missing table. Otherwise a missing table is
                        // error 3701, and the tables before it in the list have already been
                        // dropped.
                        if (dt.IsIfExists) continue;
                        throw new SqlError(3701, $"Cannot drop the table '{table}', because it does not exist or you do not have permission.");
                    }
                    // A drop adds no undo entry.
                    NonQuery("DROP TABLE " + sql, c);
                    _tables.Remove(Key(cat, table));
                    c.S.TempTables.Remove(table);
                }
                break;
            case TruncateTableStatement tt:
            {
                var (sql, cat, table) = new Translator(this, c.S, c.TableVars).TableName(tt.TableName);
                var def = TableDef(cat, table);
                // TRUNCATE runs as a DELETE so that, inside a transaction, the triggers note every
                // row and a rollback can restore them.
                if (def != null) Undoable(def, c);
                NonQuery("DELETE FROM " + sql, c);
                // The identity restarts at the seed after TRUNCATE.
                if (def != null) def.IdentityCurrent = null;
                break;
            }
            case AlterTableAddTableElementStatement at:
            {
                var (sql, cat, table) = new Translator(this, c.S, c.TableVars).TableName(at.SchemaObjectName);
                var def = TableDef(cat, table) ?? throw new SqlError(4902, $"Cannot find the object \"{table}\".");
                // The triggers pass OLD values for the columns listed when they were made. Once
                // the columns change, Undoable makes new triggers at the next transactional write,
                // with the new list.
                DropUndoTriggers(def);
                foreach (var col in at.Definition.ColumnDefinitions)
                {
                    // ColumnSql also appends the ColumnDef to def, so the metadata grows along
                    // with the SQLite table.
                    NonQuery("ALTER TABLE " + sql + " ADD COLUMN " + ColumnSql(col, def, c), c);
                }
                // ADD CONSTRAINT ... DEFAULT (x) FOR col: SQLite keeps no new default, so INSERT supplies it.
                foreach (var dc in at.Definition.TableConstraints.OfType<DefaultConstraintDefinition>())
                    (def.Column(dc.Column.Value) ?? throw new SqlError(1752, $"Column '{dc.Column.Value}' in table '{table}' is invalid for creating a default constraint.")).Default = dc.Expression;
                break;
            }
            // CREATE INDEX makes nothing.
            case CreateIndexStatement: break;
            case CreateViewStatement cv:
            {
                string db = CatalogName(cv.SchemaObjectName.DatabaseIdentifier?.Value ?? c.S.Database);
                // The view is kept as its parsed SELECT, keyed by catalog and base name; the
                // schema is not part of the key. Redefining a view replaces it.
                _views[Key(db, cv.SchemaObjectName.BaseIdentifier.Value)] = cv.SelectStatement;
                break;
            }
            case CreateSynonymStatement cs:
            {
                string db = CatalogName(cs.Name.DatabaseIdentifier?.Value ?? c.S.Database);
                // The target name is stored as written and resolved only when the synonym is used.
                _synonyms[Key(db, cs.Name.BaseIdentifier.Value)] = cs.ForName;
                break;
            }
            // CREATE, CREATE OR ALTER and ALTER all go through DefineFunction, which replaces any
            // function of that name; CREATE of an existing name gives no error.
            case CreateFunctionStatement cf: DefineFunction(cf.Name, cf.Parameters, cf.ReturnType, cf.StatementList); break;
            case CreateOrAlterFunctionStatement caf: DefineFunction(caf.Name, caf.Parameters, caf.ReturnType, caf.StatementList); break;
            case AlterFunctionStatement af: DefineFunction(af.Name, af.Parameters, af.ReturnType, af.StatementList); break;
            // As with functions, all three forms replace a procedure of the same name.
            case CreateProcedureStatement cp: DefineProcedure(cp.ProcedureReference, cp.Parameters, cp.StatementList); break;
            case CreateOrAlterProcedureStatement cap: DefineProcedure(cap.ProcedureReference, cap.Parameters, cap.StatementList); break;
            case AlterProcedureStatement ap: DefineProcedure(ap.ProcedureReference, ap.Parameters, ap.StatementList); break;
            case ExecuteStatement ex: ExecuteProc(ex, c); break;
            // These SET options are accepted and have no effect here.
            case PredicateSetStatement or SetOnOffStatement or SetIdentityInsertStatement or SetTransactionIsolationLevelStatement or SetRowCountStatement or SetCommandStatement:
                break;
            default:
                // Any other statement type is error 102 naming the ScriptDom class.
                throw new SqlError(102, "Statement not supported by the SQL Server stand-in: " + st.GetType().Name);
        }
    }

    /// <summary>
    /// += uses Functions.Add. -= and *= compute as double: 7 -= 2 gives 5.0. Any other kind yields
    /// the right-hand value unchanged. A null on either side of -= or *= gives null.
    /// </summary>
    static object Compound(AssignmentKind k, object a, object b) => k switch
    {
        AssignmentKind.AddEquals => Functions.Add(a, b),
        AssignmentKind.SubtractEquals => a == null || b == null ? null : System.Convert.ToDouble(a, CultureInfo.InvariantCulture) - System.Convert.ToDouble(b, CultureInfo.InvariantCulture),
        AssignmentKind.MultiplyEquals => a == null || b == null ? null : System.Convert.ToDouble(a, CultureInfo.InvariantCulture) * System.Convert.ToDouble(b, CultureInfo.InvariantCulture),
        _ => b
    };

    /// <summary>A value converted to a variable's or column's type on assignment.</summary>
    static object Assignable(object v, SqlType t) => t == null ? v : SqlConvert.Convert(v, t, null, false);

    // ---------- SQL to SQLite ----------

    Translator NewTranslator(Context c) => new(this, c.S, c.TableVars)
    {
        TableFunction = (f, args, defaults) => RunTableFunction(f, args, defaults, c),
        GlobalValue = name => name switch
        {
            "@@ROWCOUNT" => c.RowCount,
            "@@TRANCOUNT" => (long)c.S.TranCount,
            "@@ERROR" => 0L,
            "@@SPID" => (long)c.S.Id,
            "@@VERSION" => "Microsoft SQL Server (stand-in on SQLite)",
            "@@SERVERNAME" => "localhost",
            "@@FETCH_STATUS" => -1L,
            _ => throw new SqlError(137, $"Must declare the scalar variable \"{name}\".")
        }
    };

    SqliteCommand Command(string sql, Context c)
    {
        // SqlError.TakePending is called before each command runs. ToSqlError prefers a pending
        // error, so this keeps one from an earlier command from being reported for this one.
        SqlError.TakePending();
        var cmd = Db.CreateCommand();
        cmd.CommandText = sql;
        // Every variable of the context is bound, whether the SQL uses it or not. A null value is
        // bound as DBNull.
        foreach (var v in c.Vars) cmd.Parameters.AddWithValue(v.Key.ToLowerInvariant(), v.Value.Value ?? DBNull.Value);
        return cmd;
    }

    long NonQuery(string sql, Context c)
    {
        using var cmd = Command(sql, c);
        // The entries the triggers add during this statement start at this index.
        int noted = c.S.Undo.Count;
        try { return cmd.ExecuteNonQuery(); }
        catch (SqliteException ex)
        {
            // SQLite took the failed statement back: so do the notes of its rows.
            c.S.Undo.RemoveRange(noted, c.S.Undo.Count - noted);
            throw ToSqlError(ex);
        }
    }

    /// <summary>Runs a query and reads all its rows, with the T-SQL types of its columns.</summary>
    ResultSet Query(string sql, Context c, List<OutColumn> known)
    {
        using var cmd = Command(sql, c);
        var rs = new ResultSet();
        try
        {
            // All rows are read into memory before the reader closes.
            using var r = cmd.ExecuteReader();
            int n = r.FieldCount;
            var decl = new string[n];
            bool first = true;
            while (r.Read())
            {
                // Declared types are read from the first row.
                if (first) { for (int i = 0; i < n; i++) decl[i] = r.GetDataTypeName(i); first = false; }
                var row = new object[n];
                for (int i = 0; i < n; i++) row[i] = r.IsDBNull(i) ? null : r.GetValue(i);
                rs.Rows.Add(row);
            }
            // With no rows the declared types are tried again; a column whose type cannot be read
            // gets null and is typed by the fallbacks below.
            if (first) for (int i = 0; i < n; i++) { try { decl[i] = r.GetDataTypeName(i); } catch { decl[i] = null; } }
            // When the caller's column list has one entry per result column, entries are matched
            // by position; otherwise they are matched by name.
            bool aligned = known != null && known.Count == n;
            for (int i = 0; i < n; i++)
            {
                string name = r.GetName(i);
                // Names starting "__c" stand for unnamed columns and go out empty.
                if (name.StartsWith("__c")) name = "";
                // A storage class name (INTEGER, TEXT, ...) or a missing type says nothing about
                // the T-SQL type. A declared name such as "nvarchar(50)" is parsed.
                SqlType t = IsStorageName(decl[i]) ? null : SqlType.Parse(decl[i]);
                var k = known == null ? null : aligned ? known[i].Type : known.FirstOrDefault(x => x.Name.Equals(name, StringComparison.OrdinalIgnoreCase))?.Type;
                // SQLite declares a compound query's column by one member; the query's own type (int over smallint) wins.
                if (t == null || t.IsNumeric && k is { IsNumeric: true } && k.Precedence > t.Precedence) t = k;
                // With neither a declared nor a known type, the type comes from the values
                // themselves (FromValues).
                t ??= FromValues(rs.Rows, i);
                // Fit downgrades to nvarchar when a value does not suit the type.
                rs.Columns.Add(new OutColumn { Name = name, Type = Fit(t, rs.Rows, i) });
            }
        }
        catch (SqliteException ex) { throw ToSqlError(ex); }
        return rs;
    }

    static bool IsStorageName(string d) => d is null or "INTEGER" or "REAL" or "TEXT" or "BLOB" or "NUMERIC" or "";

    static SqlType FromValues(List<object[]> rows, int i)
    {
        // Nulls are ignored. Values 1 and 2 give bigint, 1 and 2.5 give float, and a column of
        // only nulls, or with no rows, gives nvarchar.
        var vals = rows.Select(r => r[i]).Where(v => v != null).ToList();
        if (vals.Count == 0) return SqlType.NVarChar;
        if (vals.All(v => v is long)) return SqlType.BigInt;
        if (vals.All(v => v is long or double)) return SqlType.Float;
        if (vals.All(v => v is byte[])) return SqlType.VarBinary;
        // Only when every value is text that reads as a date does the column become datetime; a
        // single other value makes it nvarchar.
        if (vals.All(v => v is string s && SqlConvert.IsDateText(s))) return SqlType.DateTime;
        return SqlType.NVarChar;
    }

    /// <summary>A declared type that some value does not fit (text in a number column) falls back to text.</summary>
    static SqlType Fit(SqlType t, List<object[]> rows, int i)
    {
        foreach (var row in rows)
        {
            var v = row[i];
            if (v == null) continue;
            // A numeric column holding "abc" becomes nvarchar. Numeric text such as "12.5" keeps
            // the numeric type.
            if (t.IsNumeric && v is string s && !double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, out _)) return SqlType.NVarChar;
            // A date column may hold date text or numbers; anything else turns it into nvarchar.
            if (t.IsDate && (v is not string ds || SqlConvert.AsDate(ds) == null) && v is not long && v is not double) return SqlType.NVarChar;
            // A binary column holding anything other than a byte array becomes nvarchar.
            if (t.IsBinary && v is not byte[]) return SqlType.NVarChar;
        }
        return t;
    }

    object Scalar(ScalarExpression e, Context c)
    {
        // The expression is evaluated through SQLite as a one-column SELECT, with the context's
        // variables bound as parameters.
        string sql = "SELECT " + NewTranslator(c).Expr(e);
        var rs = Query(sql, c, null);
        // Only the first column of the first row counts; no rows gives null.
        return rs.Rows.Count == 0 ? null : rs.Rows[0][0];
    }

    bool Condition(BooleanExpression b, Context c)
    {
        // A predicate that is NULL falls into ELSE 0, so it reads as false.
        string sql = "SELECT CASE WHEN " + NewTranslator(c).Bool(b) + " THEN 1 ELSE 0 END";
        var rs = Query(sql, c, null);
        return rs.Rows.Count > 0 && rs.Rows[0][0] is long l && l == 1;
    }

    // ---------- statements ----------

    void Select(SelectStatement sel, Context c)
    {
        var tr = NewTranslator(c);
        var qs = sel.QueryExpression as QuerySpecification;
        // SELECT @a = x ... produces no result set. The query runs with the targets' expressions
        // as plain columns, and the variables are assigned from the result.
        if (qs != null && qs.SelectElements.Any(e => e is SelectSetVariable))
        {
            var parts = new List<string>();
            var targets = new List<SelectSetVariable>();
            var sb = new StringBuilder();
            // The WITH clause's CTEs are written ahead of the query text.
            tr.RegisterCtes(sel.WithCtesAndXmlNamespaces, sb);
            // The copy keeps every clause except the select list, which is rebuilt below from the
            // targets' expressions in the same order.
            var copy = new QuerySpecification { FromClause = qs.FromClause, WhereClause = qs.WhereClause, GroupByClause = qs.GroupByClause, HavingClause = qs.HavingClause, OrderByClause = qs.OrderByClause, TopRowFilter = qs.TopRowFilter, UniqueRowFilter = qs.UniqueRowFilter };
            foreach (SelectSetVariable sv in qs.SelectElements)
            {
                targets.Add(sv);
                copy.SelectElements.Add(new SelectScalarExpression { Expression = sv.Expression });
            }
            sb.Append(tr.Query(copy, out var cols));
            var rs = Query(sb.ToString(), c, cols);
            // With no rows the variables keep their values. Otherwise the last row wins: SELECT @n
            // = id over ids 1, 2, 3 leaves @n = 3.
            if (rs.Rows.Count > 0)
            {
                var last = rs.Rows[^1];
                for (int i = 0; i < targets.Count; i++)
                {
                    if (!c.Vars.TryGetValue(targets[i].Variable.Name, out var v)) throw new SqlError(137, $"Must declare the scalar variable \"{targets[i].Variable.Name}\".");
                    object val = last[i];
                    if (targets[i].AssignmentKind != AssignmentKind.Equals) val = Compound(targets[i].AssignmentKind, v.Value, val);
                    v.Value = Assignable(val, v.Type);
                }
            }
            // @@ROWCOUNT is the number of rows read, not the number of assignments.
            c.RowCount = rs.Rows.Count;
            return;
        }
        var text = new StringBuilder();
        tr.RegisterCtes(sel.WithCtesAndXmlNamespaces, text);
        List<OutColumn> outCols;
        // Only SELECT INTO with DISTINCT or GROUP BY and an IDENTITY() column takes the numbering
        // path below; otherwise identityAt is -1.
        int identityAt = sel.Into != null && qs != null && (qs.UniqueRowFilter == UniqueRowFilter.Distinct || qs.GroupByClause != null)
            ? qs.SelectElements.ToList().FindIndex(e => e is SelectScalarExpression { Expression: IdentityFunctionCall }) : -1;
        if (identityAt >= 0)
        {
            // IDENTITY() numbers the rows that DISTINCT / GROUP BY leave: the query without it first, numbered around it.
            var copy = new QuerySpecification { UniqueRowFilter = qs.UniqueRowFilter, FromClause = qs.FromClause, WhereClause = qs.WhereClause, GroupByClause = qs.GroupByClause, HavingClause = qs.HavingClause, OrderByClause = qs.OrderByClause, TopRowFilter = qs.TopRowFilter };
            // The query is copied without the IDENTITY() element at identityAt, and every other
            // element keeps its place.
            foreach (var e in qs.SelectElements) if (copy.SelectElements.Count != identityAt || e is not SelectScalarExpression { Expression: IdentityFunctionCall }) copy.SelectElements.Add(e);
            string inner = tr.Query(copy, out outCols, true);
            var idSel = (SelectScalarExpression)qs.SelectElements[identityAt];
            var f = (IdentityFunctionCall)idSel.Expression;
            var items = outCols.Select(x => Q(x.Name)).ToList();
            // Numbering is seed + (row_number - 1) * increment over the rows the inner query
            // leaves. IDENTITY(int, 100, 10) gives 100, 110, 120. A missing seed or increment
            // counts as 1.
            items.Insert(identityAt, "(" + (f.Seed == null ? "1" : tr.Expr(f.Seed)) + " + (row_number() OVER () - 1) * " + (f.Increment == null ? "1" : tr.Expr(f.Increment)) + ") AS " + Q(idSel.ColumnName.Value));
            // The identity column is inserted into the output columns at its original position,
            // with the IDENTITY() call's data type.
            outCols.Insert(identityAt, new OutColumn { Name = idSel.ColumnName.Value, Type = Translator.TypeRef(f.DataType) });
            text.Append("SELECT " + string.Join(", ", items) + " FROM (" + inner + ")");
        }
        else text.Append(tr.Query(sel.QueryExpression, out outCols, true));
        if (sel.Into != null)
        {
            SelectInto(sel.Into, text.ToString(), outCols, sel.QueryExpression as QuerySpecification, c);
            return;
        }
        var set = Query(text.ToString(), c, outCols);
        // @@ROWCOUNT and the result's count are the rows returned.
        c.RowCount = set.Rows.Count;
        c.Results.Add(new ExecResult { Set = set, RowCount = set.Rows.Count, CurCmd = 0xC1 });
    }

    void SelectInto(SchemaObjectName into, string query, List<OutColumn> outCols, QuerySpecification spec, Context c)
    {
        var tr = NewTranslator(c);
        var (sql, cat, table) = tr.TableName(into);
        // Outside temp an existing table is error 2714 here; in temp the existing name is left for
        // SQLite's CREATE TABLE to reject.
        if (cat != "temp" && TableDef(cat, table) != null) throw new SqlError(2714, $"There is already an object named '{table}' in the database.");
        // LIMIT 0 gives the result's column names and types without reading rows; Query types them
        // from the declared and known types.
        var shape = Query("SELECT * FROM (" + query + ") LIMIT 0", c, outCols);
        var def = new TableDef { Catalog = cat, Name = table };
        var names = new HashSet<string>(StringComparer.OrdinalIgnoreCase);
        foreach (var col in shape.Columns)
        {
            // Each column needs a name, unique regardless of case; an empty or repeated name is
            // error 1038 and nothing is made.
            string n = col.Name.Length == 0 || !names.Add(col.Name) ? throw new SqlError(1038, "An object or column name is missing or empty. For SELECT INTO statements, verify each column has a name.") : col.Name;
            def.Columns.Add(new ColumnDef { Name = n, Type = col.Type ?? SqlType.NVarChar });
        }
        NonQuery("CREATE TABLE " + sql + " (" + string.Join(", ", def.Columns.Select(x => Q(x.Name) + " " + DeclType(x.Type))) + ")", c);
        _tables[Key(cat, table)] = def;
        // Any table made in temp by SELECT INTO goes on the session's list, "##" names included.
        if (cat == "temp") c.S.TempTables.Add(table);
        // Noted before the rows go in, so a rollback drops the new table.
        NoteCreate(cat, table, c);
        // The query runs a second time here to fill the table; @@ROWCOUNT is the number of rows
        // written.
        c.RowCount = NonQuery("INSERT INTO " + sql + " SELECT * FROM (" + query + ")", c);
        // IDENTITY(type, seed, increment) AS col makes col the new table's identity, numbered on from the rows written.
        var idf = spec?.SelectElements.OfType<SelectScalarExpression>().FirstOrDefault(e => e.Expression is IdentityFunctionCall && e.ColumnName != null);
        if (idf != null)
        {
            var f = (IdentityFunctionCall)idf.Expression;
            def.IdentityColumn = idf.ColumnName.Value;
            // Seed and increment may be any expression, evaluated once.
            if (f.Seed != null) def.IdentitySeed = System.Convert.ToInt64(Scalar(f.Seed, c), CultureInfo.InvariantCulture);
            if (f.Increment != null) def.IdentityIncrement = System.Convert.ToInt64(Scalar(f.Increment, c), CultureInfo.InvariantCulture);
            // The counter continues from the last number written: 3 rows with seed 100 and
            // increment 10 leave 120, so the next insert gets 130. With no rows it stays null, and
            // the next insert starts at the seed.
            if (c.RowCount > 0) def.IdentityCurrent = def.IdentitySeed + (c.RowCount - 1) * def.IdentityIncrement;
        }
        // Only a count goes back, with no result set.
        c.Results.Add(new ExecResult { RowCount = c.RowCount, CurCmd = 0xC3 });
    }

    // SQLite type names take no (max): such a type is kept as "name max".
    static string DeclType(SqlType t) => (t.Length == -1 ? t.Name + " max" : t.ToString().ToLowerInvariant()) + (t.IsString ? " COLLATE TSQL" : "");

    /// <summary>
    /// Adds the column's ColumnDef to def as well as returning its SQL, so it must be called once
    /// per column.
    /// </summary>
    string ColumnSql(ColumnDefinition col, TableDef def, Context c)
    {
        var t = Translator.TypeRef(col.DataType);
        def.Columns.Add(new ColumnDef { Name = col.ColumnIdentifier.Value, Type = t });
        var sb = new StringBuilder(Q(col.ColumnIdentifier.Value) + " " + DeclType(t));
        if (col.IdentityOptions != null)
        {
            def.IdentityColumn = col.ColumnIdentifier.Value;
            // Seed and increment must be literals here; they are parsed as long.
            if (col.IdentityOptions.IdentitySeed != null) def.IdentitySeed = long.Parse(((Literal)col.IdentityOptions.IdentitySeed).Value, CultureInfo.InvariantCulture);
            if (col.IdentityOptions.IdentityIncrement != null) def.IdentityIncrement = long.Parse(((Literal)col.IdentityOptions.IdentityIncrement).Value, CultureInfo.InvariantCulture);
        }
        foreach (var k in col.Constraints)
        {
            // Only NOT NULL and a single-column PRIMARY KEY or UNIQUE carry over to SQLite. Other
            // column constraints are not written, and keys with a column list are added by
            // CreateTable.
            if (k is NullableConstraintDefinition nc && !nc.Nullable) sb.Append(" NOT NULL");
            if (k is UniqueConstraintDefinition u && u.Columns.Count == 0) sb.Append(u.IsPrimaryKey ? " PRIMARY KEY" : " UNIQUE");
        }
        if (col.DefaultConstraint != null)
        {
            // The default goes both into SQLite's DEFAULT and into the ColumnDef, which Insert
            // uses for omitted columns.
            sb.Append(" DEFAULT (").Append(NewTranslator(c).Expr(col.DefaultConstraint.Expression)).Append(')');
            def.Columns[^1].Default = col.DefaultConstraint.Expression;
        }
        return sb.ToString();
    }

    void CreateTable(TableDefinition d, string cat, string table, Context c)
    {
        // Any existing table of that name, temp ones included, is error 2714.
        if (TableDef(cat, table) != null) throw new SqlError(2714, $"There is already an object named '{table}' in the database.");
        var def = new TableDef { Catalog = cat, Name = table };
        var parts = d.ColumnDefinitions.Select(col => ColumnSql(col, def, c)).ToList();
        // A key with a column list is the table's, also when it is written after a column without a comma.
        foreach (var k in d.TableConstraints.Concat(d.ColumnDefinitions.SelectMany(x => x.Constraints)))
            if (k is UniqueConstraintDefinition u && u.Columns.Count > 0)
                parts.Add((u.IsPrimaryKey ? "PRIMARY KEY (" : "UNIQUE (") + string.Join(", ", u.Columns.Select(x => Q(x.Column.MultiPartIdentifier.Identifiers.Last().Value))) + ")");
        // Temp tables use SQLite's temp schema; others are qualified by their attached catalog.
        string prefix = cat == "temp" ? "temp." : Q(cat) + ".";
        NonQuery("CREATE TABLE " + prefix + Q(table) + " (" + string.Join(", ", parts) + ")", c);
        _tables[Key(cat, table)] = def;
        // Only "#" tables are recorded for the session; "__tv" tables are dropped by their owning
        // batch or function.
        if (cat == "temp" && table.StartsWith("#")) c.S.TempTables.Add(table);
        NoteCreate(cat, table, c);
    }

    void DropTemp(string table)
    {
        // A failure to drop is ignored; the metadata goes regardless.
        try { Exec("DROP TABLE IF EXISTS temp." + Q(table)); } catch (SqliteException) { }
        _tables.Remove(Key("temp", table));
    }

    /// <summary>Drops the session's local temporary tables and rolls back its open transaction.</summary>
    public void EndSession(Session s)
    {
        lock (Lock)
        {
            // Rolling back first lets the undo still reach the session's temp tables before they
            // are dropped.
            if (s.TranCount > 0) RollbackTran(s);
            foreach (var t in s.TempTables.ToList()) DropTemp(t);
            s.TempTables.Clear();
            s.Database = s.LoginDatabase;
        }
    }

    // INSERT / UPDATE / DELETE

    (TableDef Def, string Sql) Target(TableReference target, Translator tr, Context c)
    {
        switch (target)
        {
            case NamedTableReference nt:
            {
                var (sql, cat, table) = tr.TableName(nt.SchemaObject);
                // A name that resolves to no catalog, or to an unknown table, is error 208.
                var def = cat == null ? null : TableDef(cat, table);
                if (def == null) throw new SqlError(208, $"Invalid object name '{nt.SchemaObject.BaseIdentifier.Value}'.");
                return (def, sql);
            }
            case VariableTableReference vt:
            {
                // A table variable resolves to its "__tvN" table in temp.
                string t = tr.TableVariable(vt.Variable.Name);
                return (TableDef("temp", t), "temp." + Q(t));
            }
            default: throw new SqlError(102, "Unsupported target " + target.GetType().Name);
        }
    }

    string ConvertTo(ColumnDef col, string valueSql) =>
        col?.Type != null && (col.Type.IsNumeric || col.Type.IsDate) ? "tsql_convert('" + col.Type + "', " + valueSql + ", NULL, 0)" : valueSql;

    void Insert(InsertStatement ins, Context c)
    {
        var spec = ins.InsertSpecification;
        var tr = NewTranslator(c);
        var (def, sql) = Target(spec.Target, tr, c);
        // Inside a transaction, the table's undo triggers are made before the first write.
        Undoable(def, c);
        // An explicit column list is resolved by name, with error 207 for an unknown column.
        // Without a list, every column except the identity is expected, in table order.
        var cols = spec.Columns.Count > 0
            ? spec.Columns.Select(x => def.Column(x.MultiPartIdentifier.Identifiers.Last().Value) ?? throw new SqlError(207, $"Invalid column name '{x.MultiPartIdentifier.Identifiers.Last().Value}'.")).ToList()
            : def.Columns.Where(x => !x.Name.Equals(def.IdentityColumn, StringComparison.OrdinalIgnoreCase)).ToList();
        // The identity is generated unless the statement names the column; a named identity takes
        // the given value.
        bool addIdentity = def.IdentityColumn != null && !cols.Any(x => x.Name.Equals(def.IdentityColumn, StringComparison.OrdinalIgnoreCase));
        // The table's key is quoted as an SQL string for tsql_nextid, which calls NextIdentity
        // once per row written.
        string identity = "tsql_nextid('" + Key(def.Catalog, def.Name).Replace("'", "''") + "')";
        // Values the statement leaves to the table: the identity, and the defaults of omitted columns.
        var extra = new List<(string Name, string Value)>();
        if (addIdentity) extra.Add((def.IdentityColumn, identity));
        // An omitted column with a default gets its default expression, converted like any value;
        // omitted columns with no default are left to SQLite.
        foreach (var d in def.Columns.Where(x => x.Default != null && !cols.Contains(x) && !x.Name.Equals(def.IdentityColumn, StringComparison.OrdinalIgnoreCase)))
            extra.Add((d.Name, ConvertTo(d, tr.Expr(d.Default))));
        var names = cols.Select(x => Q(x.Name)).Concat(extra.Select(x => Q(x.Name))).ToList();
        string extraValues = string.Join(", ", extra.Select(x => x.Value));
        string text;
        switch (spec.InsertSource)
        {
            case ValuesInsertSource vs when vs.IsDefaultValues:
                // DEFAULT VALUES with identity or defaults becomes an explicit VALUES of those;
                // otherwise SQLite's own DEFAULT VALUES runs.
                text = "INSERT INTO " + sql + (extra.Count > 0 ? " (" + string.Join(", ", names) + ") VALUES (" + extraValues + ")" : " DEFAULT VALUES");
                break;
            case ValuesInsertSource vs:
                text = "INSERT INTO " + sql + " (" + string.Join(", ", names) + ") VALUES " + string.Join(", ", vs.RowValues.Select(rv =>
                {
                    // Any mismatch between the value count and the column count is error 110, in
                    // either direction.
                    if (rv.ColumnValues.Count != cols.Count) throw new SqlError(110, "There are fewer columns in the INSERT statement than values specified in the VALUES clause. The number of values in the VALUES clause must match the number of columns specified in the INSERT statement.");
                    // The DEFAULT keyword takes the column's default expression, or NULL when the
                    // column has none.
                    var vals = rv.ColumnValues.Select((v, i) => v is DefaultLiteral ? (cols[i].Default != null ? ConvertTo(cols[i], tr.Expr(cols[i].Default)) : "NULL") : ConvertTo(cols[i], tr.Expr(v))).ToList();
                    // The identity and default values are appended to every row, so each row calls
                    // tsql_nextid on its own.
                    if (extra.Count > 0) vals.Add(extraValues);
                    return "(" + string.Join(", ", vals) + ")";
                }));
                break;
            case SelectInsertSource ss:
            {
                var sb = new StringBuilder();
                string q = tr.Query(ss.Select, out var qc);
                // The source query is wrapped so the extra values follow its columns, matching the
                // order of names.
                string src = extra.Count > 0 ? "SELECT *, " + extraValues + " FROM (" + q + ")" : q;
                text = "INSERT INTO " + sql + " (" + string.Join(", ", names) + ") " + src;
                break;
            }
            default:
                throw new SqlError(102, "Unsupported INSERT source " + spec.InsertSource.GetType().Name);
        }
        c.RowCount = NonQuery(text, c);
        // When the statement wrote the identity itself, the counter is raised to the column's
        // maximum: with the counter at 5, an insert of id 12 makes the next generated id 13
        // (increment 1). A lower maximum leaves the counter as it is.
        if (def.IdentityColumn != null && !addIdentity)
        {
            using var cmd = Command("SELECT MAX(" + Q(def.IdentityColumn) + ") FROM " + sql, c);
            if (cmd.ExecuteScalar() is long max && (def.IdentityCurrent == null || max > def.IdentityCurrent)) def.IdentityCurrent = max;
        }
        // Only the count goes back.
        c.Results.Add(new ExecResult { RowCount = c.RowCount, CurCmd = 0xC3 });
    }

    /// <summary>The FROM reference that names the same table as the UPDATE/DELETE target: by alias, else by table name.</summary>
    static string TargetInstance(TableReference target, FromClause from)
    {
        // Gives null when there is no FROM or the target is not a named table.
        if (from == null || target is not NamedTableReference nt) return null;
        string name = nt.SchemaObject.BaseIdentifier.Value;
        var refs = new List<(string Alias, string Table)>();
        void Walk(TableReference t)
        {
            switch (t)
            {
                // Only named tables, joins and parenthesized joins are walked; derived tables and
                // other references are skipped.
                case NamedTableReference n: refs.Add((n.Alias?.Value, n.SchemaObject.BaseIdentifier.Value)); break;
                case QualifiedJoin q: Walk(q.FirstTableReference); Walk(q.SecondTableReference); break;
                case UnqualifiedJoin u: Walk(u.FirstTableReference); Walk(u.SecondTableReference); break;
                case JoinParenthesisTableReference p: Walk(p.Join); break;
            }
        }
        foreach (var t in from.TableReferences) Walk(t);
        // An alias match wins. In UPDATE x ... FROM t AS x, "x" is the target instance.
        var byAlias = refs.FirstOrDefault(r => name.Equals(r.Alias, StringComparison.OrdinalIgnoreCase));
        if (byAlias.Table != null) return byAlias.Alias;
        var byName = refs.Where(r => name.Equals(r.Table, StringComparison.OrdinalIgnoreCase)).ToList();
        // Unaliased by-name matching needs exactly one reference. FROM t JOIN t AS t2 gives "t",
        // and two unaliased t give null, which makes Update and Delete treat the target as not
        // named in FROM.
        return byName.Count == 1 ? byName[0].Alias ?? byName[0].Table : null;
    }

    /// <summary>The real table an UPDATE/DELETE names, when its target is an alias of the FROM clause.</summary>
    static TableReference RealTarget(TableReference target, FromClause from)
    {
        // A schema-qualified target is never an alias, so it is returned as written.
        if (from == null || target is not NamedTableReference nt || nt.SchemaObject.SchemaIdentifier != null) return target;
        string name = nt.SchemaObject.BaseIdentifier.Value;
        TableReference found = null;
        void Walk(TableReference t)
        {
            switch (t)
            {
                // UPDATE x ... FROM Orders AS x resolves to the Orders reference. The last alias
                // match found in the walk is the one returned.
                case NamedTableReference n when name.Equals(n.Alias?.Value, StringComparison.OrdinalIgnoreCase): found = n; break;
                case QualifiedJoin q: Walk(q.FirstTableReference); Walk(q.SecondTableReference); break;
                case UnqualifiedJoin u: Walk(u.FirstTableReference); Walk(u.SecondTableReference); break;
                case JoinParenthesisTableReference p: Walk(p.Join); break;
            }
        }
        foreach (var t in from.TableReferences) Walk(t);
        return found ?? target;
    }

    void Update(UpdateStatement upd, Context c)
    {
        var spec = upd.UpdateSpecification;
        var tr = NewTranslator(c);
        // The real table, not the alias, decides the table written and its column list.
        var realTarget = RealTarget(spec.Target, spec.FromClause);
        var (def, sql) = Target(realTarget, tr, c);
        Undoable(def, c);
        string instance = TargetInstance(spec.Target, spec.FromClause);
        // A separate translator reads the FROM clause, so names in SET and WHERE resolve against
        // its sources.
        var fromTr = NewTranslator(c);
        string from = spec.FromClause == null ? null : fromTr.FromClause(spec.FromClause);
        // Without FROM, the target is the only source. With FROM but no target instance, the
        // target is added as a source. Otherwise bare column names are qualified.
        if (from == null) tr.PushTarget(def);
        else if (instance == null) fromTr.AddSource(def);   // the target, not named in the FROM, is joined by its name
        else fromTr.QualifyBareNames();
        var sets = new List<string>();
        foreach (var sc in spec.SetClauses)
        {
            // Only column = value forms are handled; anything else is error 102.
            if (sc is not AssignmentSetClause a || a.Column == null) throw new SqlError(102, "Only column assignments are supported in UPDATE.");
            string col = a.Column.MultiPartIdentifier.Identifiers.Last().Value;
            var cd = def.Column(col) ?? throw new SqlError(207, $"Invalid column name '{col}'.");
            string val = from != null ? fromTr.Expr(a.NewValue) : tr.Expr(a.NewValue);
            // += adds to the current column value through tsql_add; the other compound kinds are
            // written as plain assignments.
            if (a.AssignmentKind == AssignmentKind.AddEquals) val = "tsql_add(" + Q(col) + ", " + val + ")";
            sets.Add(Q(col) + " = " + ConvertTo(cd, val));
        }
        string text;
        if (from == null)
        {
            text = "UPDATE " + sql + " SET " + string.Join(", ", sets) + (spec.WhereClause != null ? " WHERE " + tr.Bool(spec.WhereClause.SearchCondition) : "");
        }
        else
        {
            string where = spec.WhereClause != null ? fromTr.Bool(spec.WhereClause.SearchCondition) : "1=1";
            // The target is aliased "__t" and tied by rowid to its own instance in FROM. UPDATE t
            // SET a = u.b FROM t JOIN u ON t.id = u.id becomes UPDATE t AS "__t" SET ... FROM t
            // JOIN u ... WHERE "__t".rowid = "t".rowid AND (1=1).
            text = instance != null
                ? "UPDATE " + sql + " AS \"__t\" SET " + string.Join(", ", sets) + " FROM " + from + " WHERE \"__t\".rowid = " + Q(instance) + ".rowid AND (" + where + ")"
                : "UPDATE " + sql + " SET " + string.Join(", ", sets) + " FROM " + from + " WHERE " + where;
        }
        c.RowCount = NonQuery(text, c);
        c.Results.Add(new ExecResult { RowCount = c.RowCount, CurCmd = 0xC5 });
    }

    void Delete(DeleteStatement del, Context c)
    {
        var spec = del.DeleteSpecification;
        var tr = NewTranslator(c);
        var realTarget = RealTarget(spec.Target, spec.FromClause);
        var (def, sql) = Target(realTarget, tr, c);
        // Undo triggers come before the delete, so each deleted row's values are noted.
        Undoable(def, c);
        string text;
        if (spec.FromClause == null)
        {
            tr.PushTarget(def);
            text = "DELETE FROM " + sql + (spec.WhereClause != null ? " WHERE " + tr.Bool(spec.WhereClause.SearchCondition) : "");
        }
        else
        {
            string instance = TargetInstance(spec.Target, spec.FromClause);
            var fromTr = NewTranslator(c);
            string from = fromTr.FromClause(spec.FromClause);
            string where = spec.WhereClause != null ? fromTr.Bool(spec.WhereClause.SearchCondition) : "1=1";
            // With the target in FROM, the rows deleted are exactly the rowids of the target
            // instance that the join and WHERE keep.
            text = instance != null
                ? "DELETE FROM " + sql + " WHERE rowid IN (SELECT " + Q(instance) + ".rowid FROM " + from + " WHERE " + where + ")"
                : "DELETE FROM " + sql + " WHERE EXISTS (SELECT 1 FROM " + from + " WHERE " + where + ")";
        }
        c.RowCount = NonQuery(text, c);
        c.Results.Add(new ExecResult { RowCount = c.RowCount, CurCmd = 0xC4 });
    }

    // ---------- transactions ----------
    // A session's transaction holds only its own work: its undo list notes the rows its statements write (through
    // triggers made on a table when a transaction first writes it) and the tables it makes; a rollback undoes those,
    // newest first, and leaves what other sessions did meanwhile.

    public void BeginTran(Session s)
    {
        // Nothing opens in SQLite: statements take effect at once, and the undo list is what a
        // rollback reverses.
        lock (Lock) s.TranCount++;
    }

    public void CommitTran(Session s)
    {
        lock (Lock)
        {
            if (s.TranCount == 0) throw new SqlError(3902, "The COMMIT TRANSACTION request has no corresponding BEGIN TRANSACTION.");
            // Only the outermost COMMIT forgets the undo list. BEGIN, BEGIN, COMMIT leaves depth 1
            // with every entry kept.
            if (--s.TranCount == 0) s.Undo.Clear();
        }
    }

    public void RollbackTran(Session s)
    {
        lock (Lock)
        {
            if (s.TranCount == 0) throw new SqlError(3903, "The ROLLBACK TRANSACTION request has no corresponding BEGIN TRANSACTION.");
            // Depth drops to zero at any nesting, as a T-SQL ROLLBACK does.
            s.TranCount = 0;
            _undoing = true;
            // Maps (trigger set, original rowid) to the rowid a re-inserted row actually got, so
            // later, older entries for that row find it.
            var moved = new Dictionary<(int, long), long>();
            try
            {
                // Newest first, so each row passes back through its states in reverse order.
                for (int i = s.Undo.Count - 1; i >= 0; i--)
                    try { Undo(s, s.Undo[i], moved); } catch (SqliteException) { }   // a table dropped since: nothing to undo
            }
            finally { _undoing = false; s.Undo.Clear(); }
        }
    }

    /// <summary>Undoes one change. A deleted row comes back under its rowid, or under a new one (noted in moved) when
    /// another session's row has taken it since.</summary>
    void Undo(Session s, UndoEntry e, Dictionary<(int, long), long> moved)
    {
        if (e.Op == 'C')
        {
            // Undoing a table creation drops it, whichever catalog it was made in, and forgets its
            // metadata and its temp-list entry.
            if (e.Catalog == "temp") DropTemp(e.Table);
            else { Exec("DROP TABLE IF EXISTS " + Q(e.Catalog) + "." + Q(e.Table)); _tables.Remove(Key(e.Catalog, e.Table)); }
            s.TempTables.Remove(e.Table);
            return;
        }
        var (sql, cols) = _undoTargets[e.Target];
        // A delete refers to the row where it was; an insert or update refers to where the row is
        // now.
        long rowid = e.Op == 'D' ? e.OldRowid : e.NewRowid;
        // A row updated and then deleted at rowid 7 is re-inserted first. If 7 is taken meanwhile,
        // it goes to, say, 9, and moved[(t, 7)] = 9, so the older update entry then restores its
        // values at 9.
        if (moved.TryGetValue((e.Target, rowid), out var m)) rowid = m;
        using var cmd = Db.CreateCommand();
        cmd.Parameters.AddWithValue("$r", rowid);
        // Inserts carry no values; deletes and updates bind the old values as $v0, $v1, and so on.
        for (int i = 0; e.Op != 'I' && i < cols.Length; i++) cmd.Parameters.AddWithValue("$v" + i, e.Values[i] ?? DBNull.Value);
        string values = string.Concat(cols.Select((_, i) => ", $v" + i)), names = string.Concat(cols.Select(x => ", " + Q(x)));
        if (e.Op == 'D')
        {
            cmd.CommandText = "SELECT COUNT(*) FROM " + sql + " WHERE rowid = $r";
            // Checks whether another row holds the old rowid now.
            bool taken = (long)cmd.ExecuteScalar() > 0;
            cmd.CommandText = taken
                ? "INSERT INTO " + sql + " (" + names.Substring(2) + ") VALUES (" + values.Substring(2) + "); SELECT last_insert_rowid()"
                : "INSERT INTO " + sql + " (rowid" + names + ") VALUES ($r" + values + "); SELECT $r";
            // Either SQLite's new rowid or $r is recorded, so later entries can follow the row.
            moved[(e.Target, e.OldRowid)] = (long)cmd.ExecuteScalar();
            return;
        }
        // An insert is undone by deleting its row, and an update by writing every old value back
        // at its current rowid.
        cmd.CommandText = e.Op == 'I'
            ? "DELETE FROM " + sql + " WHERE rowid = $r"
            : "UPDATE " + sql + " SET " + string.Join(", ", cols.Select((x, i) => Q(x) + " = $v" + i)) + " WHERE rowid = $r";
        cmd.ExecuteNonQuery();
    }

    /// <summary>Before a statement of an open transaction writes the table: the triggers that note its row changes (made once; not for table variables, which no rollback touches).</summary>
    void Undoable(TableDef def, Context c)
    {
        // Nothing is made outside a transaction, for a table that already has triggers, or for a
        // table variable.
        if (c.S.TranCount == 0 || def.UndoId != 0 || def.Name.StartsWith("__tv")) return;
        int id = ++_undoSeq;
        string sql = (def.Catalog == "temp" ? "temp." : Q(def.Catalog) + ".") + Q(def.Name);
        // The column list is captured now; ALTER TABLE drops the triggers so that a fresh list is
        // taken later.
        var cols = def.Columns.Select(x => x.Name).ToArray();
        // A function takes at most 127 arguments: a wide row's values go in parts.
        string Olds(string head)
        {
            var parts = new List<string>();
            // The loop runs at least once, also for a table with no columns. With 250 columns it
            // writes tsql_undo with 4 + 100 arguments, then two tsql_undo_more calls with 100 and
            // 50 values, which NoteUndo appends to the same entry.
            for (int i = 0; i == 0 || i < cols.Length; i += 100)
            {
                var vals = cols.Skip(i).Take(100).Select(x => "OLD." + Q(x));
                parts.Add(i == 0 ? "SELECT " + head + string.Concat(vals.Select(v => ", " + v)) + ")" : "SELECT tsql_undo_more(" + string.Join(", ", vals) + ")");
            }
            return string.Join("; ", parts);
        }
        // TEMP triggers live in SQLite's temp schema and can watch tables of any attached catalog.
        // They are AFTER triggers, so they fire only for rows actually written.
        Exec($"CREATE TEMP TRIGGER \"__undo{id}i\" AFTER INSERT ON {sql} BEGIN SELECT tsql_undo('I', {id}, NULL, NEW.rowid); END");
        // An update notes the old and new rowid plus every OLD value, in column order.
        Exec($"CREATE TEMP TRIGGER \"__undo{id}u\" AFTER UPDATE ON {sql} BEGIN {Olds($"tsql_undo('U', {id}, OLD.rowid, NEW.rowid")}; END");
        Exec($"CREATE TEMP TRIGGER \"__undo{id}d\" AFTER DELETE ON {sql} BEGIN {Olds($"tsql_undo('D', {id}, OLD.rowid, NULL")}; END");
        _undoTargets[id] = (sql, cols);
        // A nonzero UndoId keeps these triggers for every later transaction on the table, until
        // DropUndoTriggers.
        def.UndoId = id;
    }

    /// <summary>The table's undo triggers go when its columns change; the next transaction that writes it makes new ones.</summary>
    void DropUndoTriggers(TableDef def)
    {
        if (def.UndoId == 0) return;
        // Drops the three triggers named with the suffixes i, u and d.
        foreach (var k in "iud") Exec($"DROP TRIGGER IF EXISTS temp.\"__undo{def.UndoId}{k}\"");
        def.UndoId = 0;
    }

    /// <summary>Called by the undo triggers: a row's change, noted in the running session's open transaction.</summary>
    public object NoteUndo(object[] a, bool more)
    {
        var s = Current;
        // Nothing is noted during a rollback, with no Current session, or outside a transaction. A
        // trigger's change is credited to Current, whichever session's statement fired it.
        if (_undoing || s == null || s.TranCount == 0) return null;
        object V(object v) => v is DBNull ? null : v;
        // A tsql_undo_more call extends the entry the preceding tsql_undo call added.
        if (more) { var last = s.Undo[^1]; last.Values = last.Values.Concat(a.Select(V)).ToArray(); return null; }
        // The argument order is the one the triggers pass: op letter, trigger set number, old
        // rowid, new rowid, then the row's values. DBNull becomes null.
        s.Undo.Add(new UndoEntry { Op = ((string)a[0])[0], Target = (int)(long)a[1], OldRowid = a[2] is long o ? o : 0, NewRowid = a[3] is long n ? n : 0, Values = a.Skip(4).Select(V).ToArray() });
        return null;
    }

    /// <summary>A table made inside an open transaction goes again at its rollback.</summary>
    static void NoteCreate(string cat, string table, Context c)
    {
        // "__tv" tables are left out, since their owning batch or function drops them.
        if (c.S.TranCount > 0 && !table.StartsWith("__tv")) c.S.Undo.Add(new UndoEntry { Op = 'C', Catalog = cat, Table = table });
    }

    // ---------- functions and procedures ----------

    void DefineFunction(SchemaObjectName name, IList<ProcedureParameter> ps, FunctionReturnType ret, StatementList body)
    {
        // The function is keyed by its base name only; catalog and schema are dropped.
        var f = new FunctionDef { Name = name.BaseIdentifier.Value, Body = body };
        foreach (var p in ps) f.Parameters.Add((p.VariableName.Value, Translator.TypeRef(p.DataType), p.Value));
        switch (ret)
        {
            // A scalar function keeps its return type, an inline one keeps its query, and a
            // multi-statement one keeps its RETURNS table; anything else is error 102.
            case ScalarFunctionReturnType s: f.ReturnType = Translator.TypeRef(s.DataType); break;
            case SelectFunctionReturnType sel: f.InlineQuery = sel.SelectStatement.QueryExpression; break;
            case TableValuedFunctionReturnType tv: f.ReturnTable = tv.DeclareTableVariableBody; break;
            default: throw new SqlError(102, "Only scalar and table-valued functions are supported.");
        }
        _functions[f.Name] = f;
    }

    void DefineProcedure(ProcedureReference name, IList<ProcedureParameter> ps, StatementList body)
    {
        // Like functions, procedures are keyed by base name alone, and a new definition replaces
        // the old.
        var p = new ProcedureDef { Name = name.Name.BaseIdentifier.Value, Body = body };
        foreach (var x in ps) p.Parameters.Add((x.VariableName.Value, Translator.TypeRef(x.DataType), x.Value, x.Modifier == ParameterModifier.Output));
        _procedures[p.Name] = p;
    }

    /// <summary>
    /// Runs a multi-statement table-valued function with its arguments' values (taken when the query is read) into a
    /// temporary table, dropped when the batch ends; the table's name.
    /// </summary>
    string RunTableFunction(FunctionDef f, IList<ScalarExpression> args, Func<int, ScalarExpression> defaults, Context outer)
    {
        // The body runs in a fresh context of the same session, and its result sets are discarded.
        var c = new Context { S = outer.S, Results = new List<ExecResult>() };
        for (int i = 0; i < f.Parameters.Count; i++)
        {
            // A missing argument or DEFAULT takes the parameter's default; when that is null too,
            // the parameter is null.
            var arg = i < args.Count && args[i] is not DefaultLiteral ? args[i] : defaults(i);
            // Arguments are evaluated in the caller's context, then converted to the parameter
            // types.
            c.Vars[f.Parameters[i].Name] = new Variable { Type = f.Parameters[i].Type, Value = Assignable(arg == null ? null : Scalar(arg, outer), f.Parameters[i].Type) };
        }
        string table = "__tv" + Interlocked.Increment(ref _tempSeq);
        CreateTable(f.ReturnTable.Definition, "temp", table, c);
        // Recording the table in the caller's TableVars under "#" + name makes the caller's batch
        // drop it when it ends.
        outer.TableVars["#" + table] = table;
        c.TableVars[f.ReturnTable.VariableName.Value] = table;
        var saved = c.S.VariableType;
        // While the body runs, variable types come from the function's own parameters and
        // variables.
        c.S.VariableType = n => c.Vars.TryGetValue(n, out var v) ? v.Type : null;
        try
        {
            foreach (var st in f.Body.Statements) { Run(st, c); if (c.Returned) break; }
        }
        finally
        {
            c.S.VariableType = saved;
            // The body's own table variables go now; the result table stays for the query that
            // reads it.
            foreach (var t in c.TableVars.Values) if (t != table) DropTemp(t);
        }
        return table;
    }

    /// <summary>Runs a scalar T-SQL function called from a query.</summary>
    public object CallFunction(string name, object[] args)
    {
        // An unknown name is error 4121.
        var f = Function(name) ?? throw new SqlError(4121, $"Cannot find either column \"dbo\" or the user-defined function or aggregate \"dbo.{name}\", or the name is ambiguous.");
        if (f.Body == null) throw new SqlError(4121, $"{name} is a table-valued function.");
        // The function runs in the Current session with fresh variables, and its result sets are
        // discarded.
        var c = new Context { S = Current, Results = new List<ExecResult>() };
        for (int i = 0; i < f.Parameters.Count; i++)
            c.Vars[f.Parameters[i].Name] = new Variable { Type = f.Parameters[i].Type, Value = Assignable(i < args.Length ? args[i] : null, f.Parameters[i].Type) };
        var saved = Current.VariableType;
        Current.VariableType = n => c.Vars.TryGetValue(n, out var v) ? v.Type : null;
        try
        {
            foreach (var st in f.Body.Statements) { Run(st, c); if (c.Returned) break; }
        }
        finally { Current.VariableType = saved; }
        // A body that ends without RETURN gives null, converted to the return type.
        return Assignable(c.ReturnValue, f.ReturnType);
    }

    void ExecuteProc(ExecuteStatement ex, Context c)
    {
        var spec = ex.ExecuteSpecification;
        switch (spec.ExecutableEntity)
        {
            case ExecutableProcedureReference pr:
            {
                string name = pr.ProcedureReference.ProcedureReference.Name.BaseIdentifier.Value;
                if (name.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
                {
                    // The first argument is the statement text, and the optional second is the
                    // parameter declarations; the values start at the third argument.
                    string text = SqlConvert.ToText(Scalar(pr.Parameters[0].ParameterValue, c));
                    var vars = new Dictionary<string, (SqlType, object)>(StringComparer.OrdinalIgnoreCase);
                    var decls = pr.Parameters.Count > 1 ? ParamDecls(SqlConvert.ToText(Scalar(pr.Parameters[1].ParameterValue, c))) : new();
                    for (int i = 2; i < pr.Parameters.Count; i++)
                    {
                        var p = pr.Parameters[i];
                        // A named value (@p = x) keeps its name; an unnamed one takes the name of
                        // the declaration at the same position.
                        string pname = p.Variable?.Name ?? decls[i - 2].Name;
                        // With no matching declaration the type is null and the value goes in
                        // unconverted.
                        var t = decls.FirstOrDefault(d => d.Name.Equals(pname, StringComparison.OrdinalIgnoreCase)).Type;
                        vars[pname] = (t, Assignable(Scalar(p.ParameterValue, c), t));
                    }
                    // The text runs as its own scoped batch: new variables, #tables dropped at its
                    // end, and result sets added to the caller's list.
                    Execute(c.S, text, vars, c.Results, scoped: true);
                    // The nested Execute set Current; it is restored to the caller's session.
                    Current = c.S;
                    return;
                }
                // An unknown procedure is error 2812.
                if (!_procedures.TryGetValue(name, out var proc)) throw new SqlError(2812, $"Could not find stored procedure '{name}'.");
                // Fresh variables, but the same result list, so the procedure's result sets reach
                // the caller.
                var pc = new Context { S = c.S, Results = c.Results };
                var outputs = new List<(string Param, string Var)>();
                for (int i = 0; i < proc.Parameters.Count; i++)
                {
                    var decl = proc.Parameters[i];
                    // A named argument matches by name, else an unnamed argument in the same
                    // position. In EXEC p 1, @b = 2 for parameters @a, @b, @a gets 1 and @b gets
                    // 2.
                    var arg = pr.Parameters.FirstOrDefault(a => decl.Name.Equals(a.Variable?.Name, StringComparison.OrdinalIgnoreCase))
                              ?? (i < pr.Parameters.Count && pr.Parameters[i].Variable == null ? pr.Parameters[i] : null);
                    // A parameter with no argument and no default is error 201.
                    object v = arg != null ? Scalar(arg.ParameterValue, c) : decl.Default != null ? Scalar(decl.Default, c) : throw new SqlError(201, $"Procedure or function '{name}' expects parameter '{decl.Name}', which was not supplied.");
                    pc.Vars[decl.Name] = new Variable { Type = decl.Type, Value = Assignable(v, decl.Type) };
                    if (arg != null && arg.IsOutput && arg.ParameterValue is VariableReference vr) outputs.Add((decl.Name, vr.Name));
                }
                var saved = c.S.VariableType;
                c.S.VariableType = n => pc.Vars.TryGetValue(n, out var v) ? v.Type : null;
                // #tables the procedure makes are dropped when it ends, also on error.
                var temps = c.S.TempTables.ToList();
                try
                {
                    foreach (var st in proc.Body.Statements) { Run(st, pc); if (pc.Returned) break; }
                }
                finally { c.S.VariableType = saved; foreach (var t in pc.TableVars.Values) DropTemp(t); DropTempsSince(c.S, temps); }
                // Output values are copied back only after the body finishes without error,
                // converted to the caller's variable types.
                foreach (var (p, v) in outputs) c.Vars[v].Value = Assignable(pc.Vars[p].Value, c.Vars[v].Type);
                // EXEC @rv = p stores the procedure's RETURN value, or 0 when there was none.
                if (spec.Variable != null && c.Vars.TryGetValue(spec.Variable.Name, out var rv)) rv.Value = pc.ReturnValue ?? 0L;
                // After EXEC, @@ROWCOUNT is the procedure's last count.
                c.RowCount = pc.RowCount;
                break;
            }
            case ExecutableStringList sl:
            {
                // EXEC('...' + @x) joins its pieces' text, with a null piece adding nothing, and
                // runs the result as a scoped batch without parameters.
                string text = string.Concat(sl.Strings.Select(s => SqlConvert.ToText(Scalar(s, c))));
                Execute(c.S, text, null, c.Results, scoped: true);
                Current = c.S;
                break;
            }
            default: throw new SqlError(102, "Unsupported EXECUTE form.");
        }
    }

    /// <summary>The parameter list of sp_executesql ("@a int, @b varchar(10) OUTPUT").</summary>
    public static List<(string Name, SqlType Type)> ParamDecls(string text)
    {
        var list = new List<(string, SqlType)>();
        // Null or blank text gives an empty list.
        if (string.IsNullOrWhiteSpace(text)) return list;
        // "@a int, @b varchar(10) OUTPUT" gives (@a, int) and (@b, varchar(10)); OUTPUT and any
        // other word without "@" is skipped.
        foreach (Match m in Regex.Matches(text, @"(@[\w#$@]+)\s+(\w+(?:\s*\(\s*(?:max|\d+)\s*(?:,\s*\d+\s*)?\))?)", RegexOptions.IgnoreCase))
            list.Add((m.Groups[1].Value, SqlType.Parse(m.Groups[2].Value)));
        return list;
    }

    // ---------- errors ----------

    /// <summary>An SQLite failure as the SQL Server error the client expects.</summary>
    public static SqlError ToSqlError(Exception ex)
    {
        if (ex is SqlError se) return se;
        // An error already pending wins over the SQLite message.
        var pending = SqlError.TakePending();
        if (pending != null) return pending;
        string m = ex is SqliteException sq ? sq.Message : ex.Message;
        Match x;
        // "no such table: main.Orders" becomes error 208, "Invalid object name 'Orders'.", with
        // any schema prefix dropped.
        if ((x = Regex.Match(m, @"no such table: (?:[^.'\s]+\.)?([^'\s]+)")).Success) return new SqlError(208, $"Invalid object name '{x.Groups[1].Value.Trim('\'', '"')}'.");
        if ((x = Regex.Match(m, @"no such column: ([^'\s]+)")).Success) return new SqlError(207, $"Invalid column name '{x.Groups[1].Value.Split('.').Last().Trim('"')}'.");
        // Any UNIQUE failure is reported as a primary key violation, error 2627 with severity 14,
        // named after the table.
        if ((x = Regex.Match(m, @"UNIQUE constraint failed: ([^.\s]+)\.")).Success) return new SqlError(2627, $"Violation of PRIMARY KEY constraint 'PK_{x.Groups[1].Value}'. Cannot insert duplicate key in object 'dbo.{x.Groups[1].Value}'.", 14);
        // The table and column are taken from "NOT NULL constraint failed: T.col", after an
        // optional schema prefix.
        if ((x = Regex.Match(m, @"NOT NULL constraint failed: (?:\w+\.)?(\w+)\.(\w+)")).Success) return new SqlError(515, $"Cannot insert the value NULL into column '{x.Groups[2].Value}', table '{x.Groups[1].Value}'; column does not allow nulls. INSERT fails.");
        // An SQL variable with no bound parameter is reported as undeclared, error 137.
        if ((x = Regex.Match(m, @"Must add values for the following parameters: (@\w+)")).Success) return new SqlError(137, $"Must declare the scalar variable \"{x.Groups[1].Value}\".", 15);
        if ((x = Regex.Match(m, @"no such function: (\w+)")).Success) return new SqlError(195, $"'{x.Groups[1].Value}' is not a recognized built-in function name.", 15);
        // Anything else becomes error 50000 with SQLite's "SQLite Error n: '...'" wrapper stripped
        // from the message.
        return new SqlError(50000, Regex.Replace(m, @"^SQLite Error \d+: '(.*)'\.?$", "$1"));
    }

    /// <summary>Loads the database scripts (*.sql, in name order) of the folder.</summary>
    public void LoadScripts(string folder)
    {
        // Every script runs in one session, starting in master, so a USE in one file carries over
        // to the next.
        var s = new Session { Id = 0, Database = CatalogName("master"), LoginDatabase = "master" };
        // schema.sql creates the catalogs first; the other scripts (functions, further catalogs) follow.
        foreach (var f in Directory.GetFiles(folder, "*.sql").OrderBy(x => Path.GetFileName(x) != "schema.sql").ThenBy(x => x, StringComparer.Ordinal))
        {
            // Results are discarded, and the first failing script stops the load with its file
            // name in the message.
            try { Execute(s, File.ReadAllText(f), null, new List<ExecResult>()); }
            catch (SqlError e) { throw new InvalidOperationException($"{Path.GetFileName(f)}: {e.Message}", e); }
        }
    }
}
