// Stand-in for the host program's data layer Rallato.Persist / Rallato.Persist.Core: a Manager hands out
// Connections to the host database (MariaDB through the ODBC DSN "Rallato"), which map rows of the admin
// tables onto the record classes by column name.
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.Odbc;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml.Serialization;

namespace Rallato.Persist
{
    public class EntityCollection<T> : List<T>
    {
        public EntityCollection(IEnumerable<T> items) : base(items) { }
    }
}

namespace Rallato.Persist.Core
{
    public class Manager
    {
        readonly string _conStr;
        /// <summary>The host's current database: the DSN with the login it carries.</summary>
        public Manager() { _conStr = "DSN=Rallato"; }
        /// <summary>A user login, or with user "CONNECT" a full ODBC connection string.</summary>
        public Manager(string user, string password)
        {
            _conStr = user == "CONNECT" ? password : "DSN=Rallato;UID=" + user + ";PWD=" + password;
        }
        public Connection CreateConnection() { return new Connection(_conStr); }
    }

    public class SPParamTuple
    {
        public string Name; public object Value;
        public SPParamTuple(string name, object value) { Name = name; Value = value; }
    }

    /// <summary>Names the key column of a record's table; Auto when the database numbers new rows.</summary>
    [AttributeUsage(AttributeTargets.Class)]
    public class KeyAttribute : Attribute
    {
        public string Column; public bool Auto;
        public KeyAttribute(string column) { Column = column; }
    }

    public class Connection : IDisposable
    {
        readonly string _conStr;
        readonly OdbcConnection _db;
        internal Connection(string conStr) { _conStr = conStr; _db = new OdbcConnection(conStr); }

        public void Open() { _db.Open(); }
        public void Close() { _db.Close(); }
        public void Dispose() { _db.Dispose(); }
        public IDbCommand CreateCommand() { return _db.CreateCommand(); }

        public string GenerateBaseSelectStatementStringForAdhocQuery<T>() { return "select * from " + Persistent.Table(typeof(T)); }

        public T GetEntity<T>(object key)
        {
            return (T)Query(typeof(T), GenerateBaseSelectStatementStringForAdhocQuery<T>() + " where " + Persistent.KeyOf(typeof(T)).Column + " = ?", key).FirstOrDefault();
        }
        public EntityCollection<T> GetEntities<T>() { return ExecuteSQLQuerySelect<T>(GenerateBaseSelectStatementStringForAdhocQuery<T>()); }

        /// <summary>Runs a select with positional ? parameters, given in order.</summary>
        public EntityCollection<T> ExecuteSQLQuerySelect<T>(string sql, params SPParamTuple[] p)
        {
            return new EntityCollection<T>(Query(typeof(T), sql, p.Select(x => x.Value).ToArray()).Cast<T>());
        }

        /// <summary>
        /// Entity reads and writes run in a database session of their own, so they work whether this connection is
        /// closed, open, or busy with a reader of the caller's.
        /// </summary>
        internal T Session<T>(Func<OdbcConnection, T> work)
        {
            using (var db = new OdbcConnection(_conStr))
            {
                db.Open();
                return work(db);
            }
        }

        internal List<object> Query(Type t, string sql, params object[] args)
        {
            return Session(db =>
            {
                var list = new List<object>();
                using (var cmd = Command(db, sql, args))
                using (var r = cmd.ExecuteReader())
                    while (r.Read())
                    {
                        var o = (Persistent)Activator.CreateInstance(t);
                        o.Fill(r);
                        list.Add(o);
                    }
                return list;
            });
        }

        internal object Execute(string sql, bool scalar, params object[] args)
        {
            return Session(db =>
            {
                using (var cmd = Command(db, sql, args))
                    return scalar ? cmd.ExecuteScalar() : cmd.ExecuteNonQuery();
            });
        }

        internal static OdbcCommand Command(OdbcConnection db, string sql, object[] args)
        {
            var cmd = db.CreateCommand();
            cmd.CommandText = sql;
            foreach (var a in args)
                cmd.Parameters.Add(new OdbcParameter { Value = a == null ? DBNull.Value : a is Enum ? Convert.ToInt32(a) : a is bool ? ((bool)a ? 1 : 0) : a });
            return cmd;
        }
    }

    /// <summary>Base of the record classes: row mapping, XML form, and Save/Update/Delete by key.</summary>
    public class Persistent
    {
        internal static string Table(Type t) { return "admin." + t.Name; }
        internal static KeyAttribute KeyOf(Type t) { return (KeyAttribute)Attribute.GetCustomAttribute(t, typeof(KeyAttribute)); }

        static IEnumerable<FieldInfo> Columns(Type t)
        {
            return t.GetFields(BindingFlags.Public | BindingFlags.Instance).Where(f => f.FieldType.IsPrimitive || f.FieldType.IsEnum ||
                f.FieldType == typeof(string) || f.FieldType == typeof(decimal) || f.FieldType == typeof(DateTime) || f.FieldType == typeof(byte[]));
        }

        internal void Fill(IDataRecord r)
        {
            for (int i = 0; i < r.FieldCount; i++)
            {
                var f = GetType().GetField(r.GetName(i), BindingFlags.Public | BindingFlags.Instance | BindingFlags.IgnoreCase);
                if (f == null || r.IsDBNull(i)) continue;
                object v = r.GetValue(i);
                f.SetValue(this, f.FieldType.IsEnum ? Enum.ToObject(f.FieldType, Convert.ToInt64(v)) : f.FieldType == typeof(byte[]) ? v : Convert.ChangeType(v, f.FieldType));
            }
        }

        /// <summary>Loads this record from the first row matching the where clause (current database).</summary>
        protected void Load(string where, params object[] args)
        {
            var row = Find<Persistent>(null, GetType(), where, args).FirstOrDefault();
            if (row != null)
                foreach (var f in GetType().GetFields(BindingFlags.Public | BindingFlags.Instance)) f.SetValue(this, f.GetValue(row));
        }

        /// <summary>Rows of T matching the where clause, on the given connection or the current database.</summary>
        protected static EntityCollection<T> Find<T>(Connection c, string where, params object[] args) { return Find<T>(c, typeof(T), where, args); }
        protected static T One<T>(Connection c, string where, params object[] args) { return Find<T>(c, where, args).FirstOrDefault(); }
        static EntityCollection<T> Find<T>(Connection c, Type t, string where, object[] args)
        {
            c = c ?? new Manager().CreateConnection();
            return new EntityCollection<T>(c.Query(t, "select * from " + Table(t) + " where " + where, args).Cast<T>());
        }

        FieldInfo KeyField { get { return GetType().GetField(KeyOf(GetType()).Column); } }

        void Stamp()
        {
            var f = GetType().GetField("AutoModifiedTime");
            var now = DateTime.Now;
            if (f != null) f.SetValue(this, now.AddTicks(-(now.Ticks % TimeSpan.TicksPerSecond)));
        }

        public bool Save(Connection c)
        {
            c = c ?? new Manager().CreateConnection();
            Stamp();
            var auto = KeyOf(GetType()).Auto;
            var cols = Columns(GetType()).Where(f => !(auto && f.Name == KeyField.Name)).ToList();
            var key = c.Session(db =>
            {
                Connection.Command(db, "insert into " + Table(GetType()) + " (" + string.Join(", ", cols.Select(f => f.Name)) + ") values (" +
                    string.Join(", ", cols.Select(f => "?")) + ")", cols.Select(f => f.GetValue(this)).ToArray()).ExecuteNonQuery();
                return Connection.Command(db, "select LAST_INSERT_ID()", new object[0]).ExecuteScalar();
            });
            if (auto) KeyField.SetValue(this, Convert.ChangeType(key, KeyField.FieldType));
            return true;
        }

        public bool Update(Connection c)
        {
            c = c ?? new Manager().CreateConnection();
            Stamp();
            var cols = Columns(GetType()).Where(f => f.Name != KeyField.Name).ToList();
            var args = cols.Select(f => f.GetValue(this)).Concat(new[] { KeyField.GetValue(this) }).ToArray();
            return (int)c.Execute("update " + Table(GetType()) + " set " + string.Join(", ", cols.Select(f => f.Name + " = ?")) +
                " where " + KeyField.Name + " = ?", false, args) > 0;
        }

        public bool Delete()
        {
            return (int)new Manager().CreateConnection().Execute("delete from " + Table(GetType()) + " where " + KeyField.Name + " = ?", false, KeyField.GetValue(this)) > 0;
        }

        /// <summary>True when the stored row was changed (or removed) since this record was read or written.</summary>
        public bool DataIsStale(Connection c)
        {
            c = c ?? new Manager().CreateConnection();
            var stamp = c.Execute("select AutoModifiedTime from " + Table(GetType()) + " where " + KeyField.Name + " = ?", true, KeyField.GetValue(this));
            return !(stamp is DateTime) || (DateTime)stamp != (DateTime)GetType().GetField("AutoModifiedTime").GetValue(this);
        }

        public string GenerateXML()
        {
            var w = new StringWriter();
            new XmlSerializer(GetType()).Serialize(w, this);
            return w.ToString();
        }

        public static T FromXML<T>(string xml) { return (T)new XmlSerializer(typeof(T)).Deserialize(new StringReader(xml)); }
    }
}
