// Stand-in for Microsoft ADO (the COM library "ADODB") over System.Data.SqlClient.
// Only the members that 002_CiscoSOAP and 003_InnovaphoneSOAP call. A Recordset reads its whole
// result at Open; Update writes the changed fields of the current row back to their base table,
// found by the base table and key column information of the result's schema, as ADO does.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Common;
using System.Data.SqlClient;
using System.Linq;

namespace ADODB
{
    public enum CursorTypeEnum { adOpenForwardOnly = 0, adOpenKeyset = 1, adOpenStatic = 3 }

    public enum LockTypeEnum { adLockReadOnly = 1, adLockOptimistic = 3 }

    public class Connection
    {
        internal SqlConnection Sql;

        /// <summary>The OLE DB form, e.g. "Provider=SQLOLEDB.1;User ID=u;Password='p';Initial Catalog=db;Data Source=srv".</summary>
        public string ConnectionString { get; set; } = "";

        /// <summary>1 (adStateOpen) or 0 (adStateClosed).</summary>
        public int State => Sql != null && Sql.State == ConnectionState.Open ? 1 : 0;

        public void Open()
        {
            var oleDb = new DbConnectionStringBuilder { ConnectionString = ConnectionString };
            var sql = new SqlConnectionStringBuilder();
            foreach (string key in oleDb.Keys)
                if (!key.Equals("Provider", StringComparison.OrdinalIgnoreCase)) sql[key] = oleDb[key];
            var c = new SqlConnection(sql.ConnectionString);
            c.Open();
            Sql = c;
        }

        public void Close()
        {
            if (Sql == null) throw new InvalidOperationException("Operation is not allowed when the object is closed.");
            Sql.Close();
            Sql = null;
        }

        public void Execute(string CommandText)
        {
            using (var cmd = new SqlCommand(CommandText, Sql)) cmd.ExecuteNonQuery();
        }
    }

    public class ConnectionClass : Connection { }

    public class Recordset
    {
        Connection conn;
        DataRow[] schema;
        List<object[]> rows;
        Dictionary<string, int> byName;
        object[] original;
        readonly HashSet<int> changed = new HashSet<int>();
        int pos;
        bool forwardOnly, readOnly;

        public Recordset() { Fields = new Fields(this); }

        public Fields Fields { get; }

        /// <summary>1 (adStateOpen) or 0 (adStateClosed).</summary>
        public int State => rows != null ? 1 : 0;

        public bool EOF => pos >= rows.Count;

        /// <summary>-1 for a forward-only cursor, as ADO gives; the number of rows otherwise.</summary>
        public int RecordCount => forwardOnly ? -1 : rows.Count;

        public void Open(object Source, object ActiveConnection, CursorTypeEnum CursorType = CursorTypeEnum.adOpenForwardOnly,
                         LockTypeEnum LockType = LockTypeEnum.adLockReadOnly, int Options = -1)
        {
            if (rows != null) throw new InvalidOperationException("Operation is not allowed when the object is open.");
            conn = (Connection)ActiveConnection;
            readOnly = LockType == LockTypeEnum.adLockReadOnly;
            var list = new List<object[]>();
            using (var cmd = new SqlCommand(Convert.ToString(Source), conn.Sql))
            // An updatable recordset asks for key information: base tables, base columns and key
            // columns, with hidden key columns added when the select list lacks them.
            using (var rd = cmd.ExecuteReader(readOnly ? CommandBehavior.Default : CommandBehavior.KeyInfo))
            {
                schema = rd.GetSchemaTable().Rows.Cast<DataRow>().ToArray();
                while (rd.Read())
                {
                    var values = new object[rd.FieldCount]; // GetValues leaves out hidden key columns
                    for (int i = 0; i < values.Length; i++) values[i] = rd.GetValue(i);
                    list.Add(values);
                }
            }
            byName = new Dictionary<string, int>(StringComparer.OrdinalIgnoreCase);
            for (int i = 0; i < schema.Length; i++)
                if (!Flag(schema[i], "IsHidden") && !byName.ContainsKey((string)schema[i]["ColumnName"]))
                    byName.Add((string)schema[i]["ColumnName"], i);
            forwardOnly = CursorType == CursorTypeEnum.adOpenForwardOnly;
            changed.Clear();
            pos = 0;
            rows = list;
        }

        public void MoveNext()
        {
            if (changed.Count > 0) Update(); // ADO saves a pending edit when the cursor moves on
            pos++;
        }

        public void Close()
        {
            if (rows == null) throw new InvalidOperationException("Operation is not allowed when the object is closed.");
            rows = null;
            changed.Clear();
        }

        /// <summary>Writes the changed fields of the current row, one UPDATE per base table, keyed by that table's key columns.</summary>
        public void Update()
        {
            if (changed.Count == 0) return;
            var row = rows[pos];
            foreach (var table in changed.GroupBy(i => Text(schema[i], "BaseTableName"), StringComparer.OrdinalIgnoreCase))
            {
                if (table.Key == null) throw new InvalidOperationException("Insufficient base table information for updating or refreshing.");
                var keys = Enumerable.Range(0, schema.Length).Where(i => Flag(schema[i], "IsKey")
                    && string.Equals(Text(schema[i], "BaseTableName"), table.Key, StringComparison.OrdinalIgnoreCase))
                    .GroupBy(BaseColumn, StringComparer.OrdinalIgnoreCase).Select(g => g.First()).ToList(); // a table joined twice: its first instance
                if (keys.Count == 0) throw new InvalidOperationException("Insufficient key column information for updating or refreshing.");
                using (var cmd = new SqlCommand { Connection = conn.Sql })
                {
                    string set = string.Join(", ", table.Select(i => Quote(BaseColumn(i)) + " = " + Param(cmd, i, row[i])));
                    string where = string.Join(" AND ", keys.Select(i => Quote(BaseColumn(i)) + " = " + Param(cmd, i, original[i])));
                    cmd.CommandText = "UPDATE " + Quote(table.Key) + " SET " + set + " WHERE " + where;
                    if (cmd.ExecuteNonQuery() == 0)
                        throw new InvalidOperationException("Row cannot be located for updating. Some values may have been changed since it was last read.");
                }
            }
            changed.Clear();
        }

        internal int Ordinal(object index)
        {
            if (index is string name)
            {
                if (byName.TryGetValue(name, out int i)) return i;
                throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal.");
            }
            return Convert.ToInt32(index);
        }

        internal object Get(int ordinal) => rows[pos][ordinal];

        internal void Set(int ordinal, object value)
        {
            if (readOnly) throw new InvalidOperationException("Current Recordset does not support updating. This may be a limitation of the provider, or of the selected locktype.");
            var type = schema[ordinal]["DataType"] as Type;
            if (value == null) value = DBNull.Value;
            else if (value != DBNull.Value && type != null && !type.IsInstanceOfType(value)) value = Convert.ChangeType(value, type);
            if (changed.Count == 0) original = (object[])rows[pos].Clone();
            rows[pos][ordinal] = value;
            changed.Add(ordinal);
        }

        string BaseColumn(int i) => Text(schema[i], "BaseColumnName") ?? (string)schema[i]["ColumnName"];

        string Param(SqlCommand cmd, int i, object value)
        {
            var p = new SqlParameter("@p" + cmd.Parameters.Count, value);
            if (value == DBNull.Value && schema[i]["ProviderType"] is int type) p.SqlDbType = (SqlDbType)type;
            cmd.Parameters.Add(p);
            return p.ParameterName;
        }

        static string Quote(string name) => "[" + name.Replace("]", "]]") + "]";

        static string Text(DataRow r, string column) =>
            r.Table.Columns.Contains(column) && r[column] is string s && s.Length > 0 ? s : null;

        static bool Flag(DataRow r, string column) => r.Table.Columns.Contains(column) && r[column] is bool b && b;
    }

    public class Fields
    {
        readonly Recordset rs;
        internal Fields(Recordset rs) { this.rs = rs; }

        /// <summary>A field by name (case-insensitive) or ordinal.</summary>
        public Field this[object Index] => new Field(rs, rs.Ordinal(Index));
    }

    public class Field
    {
        readonly Recordset rs;
        readonly int ordinal;
        internal Field(Recordset rs, int ordinal) { this.rs = rs; this.ordinal = ordinal; }

        public object Value
        {
            get => rs.Get(ordinal);
            set => rs.Set(ordinal, value);
        }
    }
}
