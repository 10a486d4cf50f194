// Stand-in for Microsoft Access 2016 (Microsoft.Office.Interop.Access) and DAO (Microsoft.Office.Interop.Access.Dao):
// the database file is a SQLite file read through stubs/Jet: tables and their fields and indexes, records,
// query definitions (views) and relations (foreign keys). Forms, reports and modules are plain objects that
// answer late-bound names with plain values. See Core.cs for late binding and collections.
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using Microsoft.Office.Core;
using Microsoft.Office.Interop.Access.Dao;

namespace Microsoft.Office.Interop.Access
{
    public enum AcCloseSave { acSavePrompt = 0, acSaveYes = 1, acSaveNo = 2 }
    public enum AcObjectType { acDefault = -1, acTable = 0, acQuery = 1, acForm = 2, acReport = 3, acMacro = 4, acModule = 5 }
    public enum AcFormView { acNormal = 0, acDesign = 1, acPreview = 2, acFormDS = 3 }
    public enum AcFormOpenDataMode { acFormPropertySettings = -1, acFormAdd = 0, acFormEdit = 1, acFormReadOnly = 2 }
    public enum AcOpenDataMode { acAdd = 0, acEdit = 1, acReadOnly = 2 }
    public enum AcView { acViewNormal = 0, acViewDesign = 1, acViewPreview = 2 }
    public enum AcWindowMode { acWindowNormal = 0, acHidden = 1, acIcon = 2, acDialog = 3 }
    public enum AcQuitOption { acQuitPrompt = 0, acQuitSaveAll = 1, acQuitSaveNone = 2 }
    public enum AcCommand { acCmdCopy = 190, acCmdSave = 20 }

    [ProgId("Access.Application")]
    public class Application : OfficeObject
    {
        Database _db;
        public Application()
        {
            DoCmd = new DoCmd(this);
            Forms = new AccessObjects();
            Reports = new AccessObjects();
            Modules = new AccessObjects();
            CurrentProject = new CurrentProject();
        }

        public bool Visible { get; set; }
        public DoCmd DoCmd { get; private set; }
        /// <summary>Open forms, reports and modules (DoCmd.OpenForm / OpenReport / OpenModule add them).</summary>
        public AccessObjects Forms { get; private set; }
        public AccessObjects Reports { get; private set; }
        public AccessObjects Modules { get; private set; }
        public CurrentProject CurrentProject { get; private set; }

        /// <summary>
        /// Exclusive and bstrPassword are ignored.
        /// </summary>
        public void OpenCurrentDatabase(string filepath, bool Exclusive = false, string bstrPassword = "")
        {
            // As Access does, a second database is opened only after CloseCurrentDatabase.
            if (_db != null) throw new COMException("You already have the database open.");
            _db = new Database(filepath);
        }
        public Database CurrentDb() { return _db; }
        public void CloseCurrentDatabase()
        {
            if (_db != null) _db.Close();
            _db = null;
        }
        public void Quit(AcQuitOption Option = AcQuitOption.acQuitSaveAll) { CloseCurrentDatabase(); }
    }

    public class CurrentProject : OfficeObject
    {
        /// <summary>
        /// Each of these is a new empty collection, unlike Access, which lists the database's
        /// forms, reports, modules, macros and specifications.
        /// </summary>
        public object AllForms { get { return new OfficeCollection<object>(); } }
        public object AllReports { get { return new OfficeCollection<object>(); } }
        public object AllModules { get { return new OfficeCollection<object>(); } }
        public object AllMacros { get { return new OfficeCollection<object>(); } }
        public object ImportExportSpecifications { get { return new OfficeCollection<object>(); } }
    }

    /// <summary>A form, report or module opened by name: plain, its name is all it holds.</summary>
    public class AccessObject : OfficeObject
    {
        // Name stays late-bound, so that the form's controls and sections answer through the same object.
        public AccessObject(string name) { Key = name; Set("Name", name); }
        internal string Key;
    }

    public class AccessObjects : OfficeCollection<object>
    {
        protected override string NameOf(object item) { return ((AccessObject)item).Key; }
    }

    /// <summary>A form's button; what the scorers read of it (caption, events, ...) is answered late-bound.</summary>
    public class CommandButton : AccessObject
    {
        public CommandButton(string name) : base(name) { }
        /// <summary>
        /// SetFocus does nothing here.
        /// </summary>
        public void SetFocus() { }
    }

    public class DoCmd : OfficeObject
    {
        readonly Application _app;
        public DoCmd(Application app) { _app = app; }

        static void Open(AccessObjects list, object name)
        {
            string n = Convert.ToString(name);
            if (!list.Cast<object>().Any(o => string.Equals(((AccessObject)o).Key, n, StringComparison.OrdinalIgnoreCase)))
                list.Add(new AccessObject(n));
        }

        /// <summary>
        /// Only the name is recorded in Forms; the view, filter, where condition, modes and
        /// OpenArgs are ignored.
        /// </summary>
        public void OpenForm(object FormName, AcFormView View = AcFormView.acNormal, object FilterName = null, object WhereCondition = null,
            AcFormOpenDataMode DataMode = AcFormOpenDataMode.acFormPropertySettings, AcWindowMode WindowMode = AcWindowMode.acWindowNormal, object OpenArgs = null)
        { Open(_app.Forms, FormName); }
        public void OpenReport(object ReportName, AcView View = AcView.acViewNormal, object FilterName = null, object WhereCondition = null,
            AcWindowMode WindowMode = AcWindowMode.acWindowNormal, object OpenArgs = null)
        { Open(_app.Reports, ReportName); }
        public void OpenModule(object ModuleName = null, object ProcedureName = null) { Open(_app.Modules, ModuleName); }
        /// <summary>
        /// OpenTable and OpenQuery here, and RunCommand, SelectObject and SetWarnings below, do
        /// nothing.
        /// </summary>
        public void OpenTable(object TableName, object View = null, object DataMode = null) { }
        public void OpenQuery(object QueryName, object View = null, object DataMode = null) { }
        public void Close(AcObjectType ObjectType = AcObjectType.acDefault, object ObjectName = null, AcCloseSave Save = AcCloseSave.acSavePrompt)
        {
            // Only forms, reports and modules are tracked, so any other type, acDefault included,
            // closes nothing, where Access with no arguments closes the active window; a null
            // ObjectName removes every open object of the type.
            var list = ObjectType == AcObjectType.acForm ? _app.Forms : ObjectType == AcObjectType.acReport ? _app.Reports : ObjectType == AcObjectType.acModule ? _app.Modules : null;
            if (list == null) return;
            foreach (var o in list.Cast<object>().Where(o => ObjectName == null || string.Equals(((AccessObject)o).Key, Convert.ToString(ObjectName), StringComparison.OrdinalIgnoreCase)).ToList())
                list.Remove(o);
        }
        public void RunCommand(AcCommand Command) { }
        public void SelectObject(AcObjectType ObjectType, object ObjectName = null, object InDatabaseWindow = null) { }
        public void SetWarnings(object WarningsOn) { }
    }

}

namespace Microsoft.Office.Interop.Access.Dao
{
    public enum DataTypeEnum { dbBoolean = 1, dbByte = 2, dbInteger = 3, dbLong = 4, dbCurrency = 5, dbSingle = 6, dbDouble = 7, dbDate = 8, dbBinary = 9, dbText = 10, dbLongBinary = 11, dbMemo = 12, dbGUID = 15 }
    public enum RecordsetTypeEnum { dbOpenTable = 1, dbOpenDynaset = 2, dbOpenSnapshot = 4, dbOpenForwardOnly = 8 }

    /// <summary>DAO's collections count from 0.</summary>
    public class DaoCollection<T> : OfficeCollection<T> where T : class
    {
        public DaoCollection() { }
        public DaoCollection(IEnumerable<T> items) : base(items) { }
        [IndexerName("Item")]
        public override dynamic this[object index]
        {
            get
            {
                // A string that reads as a number is taken as a position, where DAO looks a string
                // up by name.
                if (index is string) { int n; if (!int.TryParse((string)index, out n)) return At(index); index = n; }
                return At(Convert.ToInt32(index) + 1);
            }
        }
        public void Refresh() { }
    }

    public class Database : OfficeObject
    {
        readonly Jet.JetConnection _cn;

        public Database(string file)
        {
            Name = file;
            _cn = new Jet.JetConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source=" + file);
            _cn.Open();
        }

        public string Name { get; private set; }

        internal DataTable Query(string sql, params object[] args)
        {
            using (var cmd = _cn.CreateCommand())
            {
                cmd.CommandText = sql;
                foreach (var a in args) { var p = cmd.CreateParameter(); p.Value = a; cmd.Parameters.Add(p); }
                // Filled by hand: DataTable.Load asks the reader for its schema, which SQLite cannot give for pragma functions.
                var t = new DataTable();
                using (var r = cmd.ExecuteReader())
                {
                    for (int i = 0; i < r.FieldCount; i++) t.Columns.Add(r.GetName(i), typeof(object));
                    var values = new object[r.FieldCount];
                    while (r.Read()) { r.GetValues(values); t.Rows.Add(values); }
                }
                return t;
            }
        }

        IEnumerable<DataRow> Master(string type)
        {
            // Tables and views whose names begin with MSys are left out, while DAO's TableDefs
            // also list Access's system tables.
            return Query("SELECT name, sql FROM sqlite_master WHERE type = ? AND name NOT LIKE 'sqlite_%' AND name NOT LIKE 'MSys%' ORDER BY rowid", type).Rows.Cast<DataRow>();
        }

        public DaoCollection<TableDef> TableDefs { get { return new DaoCollection<TableDef>(Master("table").Select(r => new TableDef(this, (string)r["name"]))); } }
        public DaoCollection<QueryDef> QueryDefs { get { return new DaoCollection<QueryDef>(Master("view").Select(r => new QueryDef(this, (string)r["name"], (string)r["sql"]))); } }
        public DaoCollection<Relation> Relations
        {
            get
            {
                var list = new List<Relation>();
                foreach (var t in Master("table"))
                    foreach (DataRow fk in Query("SELECT * FROM pragma_foreign_key_list(?)", (string)t["name"]).Rows)
                        list.Add(new Relation { Name = fk["table"] + (string)t["name"], Table = Convert.ToString(fk["table"]), ForeignTable = (string)t["name"],
                            Fields = new DaoCollection<Field>(new[] { new Field { Name = Convert.ToString(fk["to"]), ForeignName = Convert.ToString(fk["from"]) } }) });
                return new DaoCollection<Relation>(list);
            }
        }

        /// <summary>
        /// Type, Options and LockEdit are ignored, and the rows are copied into memory when it
        /// opens, so the recordset sees no later change to the table.
        /// </summary>
        public Recordset OpenRecordset(string Name, object Type = null, object Options = null, object LockEdit = null)
        {
            bool select = Name.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase);
            // A table opens as a table-type recordset, a select as a dynaset.
            return new Recordset(Query(select ? Name : "SELECT * FROM [" + Name + "]"), select);
        }

        public void Execute(string Query, object Options = null)
        {
            using (var cmd = _cn.CreateCommand()) { cmd.CommandText = Query; cmd.ExecuteNonQuery(); }
        }

        public void Close() { _cn.Close(); }
    }

    public class Field : OfficeObject
    {
        public string Name { get; set; }
        public object Type { get; set; }
        public object Size { get; set; }
        public object Required { get; set; }
        public object DefaultValue { get; set; }
        public object AllowZeroLength { get; set; }
        public object OrdinalPosition { get; set; }
        public object Value { get; set; }
        public object ForeignName { get; set; }
        public object Attributes { get; set; }
        public object SourceTable { get; set; }
        public Properties Properties { get { return new Properties(this); } }

        internal static int DaoType(string declared, out int size)
        {
            string t = (declared ?? "").ToUpperInvariant();
            size = 0;
            var m = System.Text.RegularExpressions.Regex.Match(t, @"\((\d+)\)");
            if (t.Contains("CHAR") || t.StartsWith("TEXT") && m.Success) { size = m.Success ? int.Parse(m.Groups[1].Value) : 255; return 10; }
            if (t.Contains("MEMO") || t.Contains("TEXT")) return 12;
            if (t.Contains("COUNTER") || t.Contains("AUTOINCREMENT") || t == "INTEGER" || t.Contains("LONG") || t == "INT") { size = 4; return 4; }
            if (t.Contains("SHORT") || t.Contains("SMALLINT")) { size = 2; return 3; }
            if (t.Contains("BYTE") || t.Contains("TINYINT")) { size = 1; return 2; }
            if (t.Contains("CURRENCY") || t.Contains("MONEY")) { size = 8; return 5; }
            if (t.Contains("SINGLE")) { size = 4; return 6; }
            if (t.Contains("DOUBLE") || t.Contains("FLOAT") || t.Contains("REAL") || t.Contains("NUMERIC") || t.Contains("DECIMAL")) { size = 8; return 7; }
            if (t.Contains("DATE") || t.Contains("TIME")) { size = 8; return 8; }
            if (t.Contains("BIT") || t.Contains("BOOL") || t.Contains("YESNO")) { size = 1; return 1; }
            if (t.Contains("BLOB") || t.Contains("BINARY") || t.Contains("IMAGE")) return 11;
            size = 4; return 4;
        }
    }

    /// <summary>A field's properties by name (Caption, Format, ...): what the field holds, else a plain value.</summary>
    public class Properties : OfficeCollection<Property>
    {
        readonly OfficeObject _owner;
        public Properties(OfficeObject owner) { _owner = owner; }
        public override dynamic this[object index]
        {
            get
            {
                string n = Convert.ToString(index);
                var p = _owner.GetType().GetProperty(n, System.Reflection.BindingFlags.Public | System.Reflection.BindingFlags.Instance | System.Reflection.BindingFlags.IgnoreCase);
                // An unknown name gives a property whose value is an empty string, where DAO
                // raises an error for a property the object lacks.
                return new Property { Name = n, Value = p != null && p.GetIndexParameters().Length == 0 ? p.GetValue(_owner, null) : "" };
            }
        }
    }

    public class Property : OfficeObject
    {
        public string Name { get; set; }
        public object Value { get; set; }
    }

    public class Index : OfficeObject
    {
        public string Name { get; set; }
        public object Primary { get; set; }
        public object Unique { get; set; }
        public DaoCollection<Field> Fields { get; set; }
    }

    public class TableDef : OfficeObject
    {
        readonly Database _db;
        public TableDef(Database db, string name) { _db = db; Name = name; }
        public string Name { get; private set; }
        public DaoCollection<Field> Fields
        {
            get
            {
                var cols = _db.Query("SELECT * FROM pragma_table_info(?)", Name).Rows.Cast<DataRow>();
                return new DaoCollection<Field>(cols.Select(c =>
                {
                    int size; int type = Field.DaoType(Convert.ToString(c["type"]), out size);
                    bool pkInt = Convert.ToInt32(c["pk"]) > 0 && type == 4;
                    // AllowZeroLength is always false here, whatever the column allows, while DAO
                    // reports the field's own setting.
                    return new Field { Name = (string)c["name"], Type = type, Size = size, Required = Convert.ToInt32(c["notnull"]) == 1,
                        DefaultValue = c["dflt_value"] == DBNull.Value ? "" : Convert.ToString(c["dflt_value"]).Trim('\''),
                        OrdinalPosition = Convert.ToInt32(c["cid"]), AllowZeroLength = false, Attributes = pkInt && Convert.ToString(c["type"]).ToUpperInvariant().Contains("COUNTER") ? 17 : 0,
                        SourceTable = Name };
                }));
            }
        }
        public DaoCollection<Index> Indexes
        {
            get
            {
                var list = new List<Index>();
                foreach (DataRow i in _db.Query("SELECT * FROM pragma_index_list(?)", Name).Rows)
                {
                    string iname = (string)i["name"];
                    bool pk = Convert.ToString(i["origin"]) == "pk";
                    var fields = _db.Query("SELECT * FROM pragma_index_info(?)", iname).Rows.Cast<DataRow>().Select(f => new Field { Name = Convert.ToString(f["name"]) });
                    list.Add(new Index { Name = pk ? "PrimaryKey" : iname, Primary = pk, Unique = Convert.ToInt32(i["unique"]) == 1, Fields = new DaoCollection<Field>(fields) });
                }
                // An INTEGER PRIMARY KEY column has no index entry in SQLite; Access calls its key PrimaryKey.
                if (!list.Any(x => (bool)x.Primary))
                {
                    var pkCols = _db.Query("SELECT name FROM pragma_table_info(?) WHERE pk > 0 ORDER BY pk", Name).Rows.Cast<DataRow>().Select(r => new Field { Name = (string)r[0] }).ToList();
                    if (pkCols.Count > 0) list.Insert(0, new Index { Name = "PrimaryKey", Primary = true, Unique = true, Fields = new DaoCollection<Field>(pkCols) });
                }
                return new DaoCollection<Index>(list);
            }
        }
        public int RecordCount { get { return Convert.ToInt32(_db.Query("SELECT COUNT(*) FROM [" + Name + "]").Rows[0][0]); } }
        public Recordset OpenRecordset(object Type = null, object Options = null) { return _db.OpenRecordset(Name); }
        public Properties Properties { get { return new Properties(this); } }
    }

    public class QueryDef : OfficeObject
    {
        readonly Database _db;
        public QueryDef(Database db, string name, string createSql)
        {
            _db = db; Name = name;
            var m = System.Text.RegularExpressions.Regex.Match(createSql ?? "", @"^\s*CREATE\s+VIEW\s+.+?\s+AS\s+(.*)$", System.Text.RegularExpressions.RegexOptions.IgnoreCase | System.Text.RegularExpressions.RegexOptions.Singleline);
            SQL = m.Success ? m.Groups[1].Value.Trim() : createSql;
        }
        public string Name { get; private set; }
        public string SQL { get; private set; }
        /// <summary>
        /// Every query that is not a select reports the same type, 48, where DAO gives each kind of
        /// action query its own.
        /// </summary>
        public int Type { get { return SQL.TrimStart().StartsWith("select", StringComparison.OrdinalIgnoreCase) ? 0 : 48; } }
        public DaoCollection<Field> Fields
        {
            get
            {
                var t = _db.Query("SELECT * FROM [" + Name + "] WHERE 0 = 1");
                return new DaoCollection<Field>(t.Columns.Cast<DataColumn>().Select(c => new Field { Name = c.ColumnName, OrdinalPosition = c.Ordinal }));
            }
        }
        /// <summary>
        /// Always empty, where DAO lists the query's declared parameters.
        /// </summary>
        public DaoCollection<Field> Parameters { get { return new DaoCollection<Field>(); } }
        public Recordset OpenRecordset(object Type = null, object Options = null) { return _db.OpenRecordset("SELECT * FROM [" + Name + "]"); }
        public Properties Properties { get { return new Properties(this); } }
    }

    public class Relation : OfficeObject
    {
        public string Name { get; set; }
        public string Table { get; set; }
        public string ForeignTable { get; set; }
        /// <summary>
        /// Always 0, where DAO reports the relation's own options.
        /// </summary>
        public object Attributes { get { return 0; } }
        public DaoCollection<Field> Fields { get; set; }
    }

    /// <summary>The rows a query returned, with DAO's cursor (EOF, BOF, Move...). As in DAO, a dynaset's
    /// RecordCount counts only the records visited so far (all of them after MoveLast).</summary>
    public class Recordset : OfficeObject, System.Collections.IEnumerable
    {
        readonly DataTable _t;
        readonly bool _dynaset;
        int _pos, _seen;
        public Recordset(DataTable t, bool dynaset = false) { _t = t; _dynaset = dynaset; _seen = Math.Min(1, t.Rows.Count); }

        public bool EOF { get { return _pos >= _t.Rows.Count; } }
        public bool BOF { get { return _pos < 0 || _t.Rows.Count == 0; } }
        public int RecordCount { get { return _dynaset ? _seen : _t.Rows.Count; } }
        public int AbsolutePosition { get { return _pos; } }
        void At(int pos) { _pos = pos; _seen = Math.Max(_seen, Math.Min(pos + 1, _t.Rows.Count)); }
        public void MoveFirst() { At(0); }
        public void MoveLast() { if (_t.Rows.Count == 0) throw new InvalidOperationException("No current record."); At(_t.Rows.Count - 1); }
        public void MoveNext() { At(_pos + 1); }
        public void MovePrevious() { At(_pos - 1); }
        public void Move(int Rows) { At(_pos + Rows); }
        /// <summary>
        /// Close does nothing and State stays 1, so the recordset still reads after Close, unlike
        /// DAO, where a closed recordset can no longer be used.
        /// </summary>
        public void Close() { }
        public int State { get { return 1; } }
        public object CursorLocation { get; set; }
        public Recordset OpenRecordset(object Type = null, object Options = null) { return new Recordset(_t, true); }

        public DaoCollection<Field> Fields
        {
            get
            {
                return new DaoCollection<Field>(_t.Columns.Cast<DataColumn>().Select(c => new Field
                {
                    Name = c.ColumnName, OrdinalPosition = c.Ordinal,
                    Value = EOF || _pos < 0 ? null : _t.Rows[_pos][c] == DBNull.Value ? null : _t.Rows[_pos][c]
                }));
            }
        }

        /// <summary>rs("name") or rs(0) is the field of the current record, as DAO's default member Fields gives it.</summary>
        [IndexerName("Item")]
        public object this[object index] { get { return Fields[index]; } }
        public System.Collections.IEnumerator GetEnumerator() { return Fields.GetEnumerator(); }
    }
}
