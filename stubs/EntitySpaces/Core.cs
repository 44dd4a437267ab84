// Stand-in for EntitySpaces.Core (a library of another maker): entities and collections that load rows from the
// connection of EntitySpaces.Interfaces.esConfigSettings through System.Data.SQLite.
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data.SQLite;
using EntitySpaces.DynamicQuery;
using EntitySpaces.Interfaces;

namespace EntitySpaces.Core
{
    /// <summary>Runs a query on the connection in use and gives each row as its columns by name.</summary>
    internal static class esDataProvider
    {
        public static List<Dictionary<string, object>> Fill(string sql, IList<object> args)
        {
            var rows = new List<Dictionary<string, object>>();
            if (esConfigSettings.DefaultConnection == null)
                throw new InvalidOperationException("No connection is set");
            using (var connection = new SQLiteConnection(esConfigSettings.DefaultConnection.ConnectionString))
            {
                connection.Open();
                using (var command = new SQLiteCommand(sql, connection))
                {
                    for (int i = 0; i < args.Count; i++)
                        command.Parameters.AddWithValue("@p" + i, args[i] ?? DBNull.Value);
                    using (var reader = command.ExecuteReader())
                    {
                        while (reader.Read())
                        {
                            // The first column of a name wins, so a query lists the columns that it means first.
                            var row = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
                            for (int i = 0; i < reader.FieldCount; i++)
                                if (!row.ContainsKey(reader.GetName(i)))
                                    row[reader.GetName(i)] = reader.GetValue(i);
                            rows.Add(row);
                        }
                    }
                }
            }
            return rows;
        }

        public static List<Dictionary<string, object>> Fill(esDynamicQuery query)
        {
            var args = new List<object>();
            string sql = query.ToSql(args);
            return Fill(sql, args);
        }
    }

    /// <summary>One row of a table.</summary>
    public abstract class esEntity
    {
        private Dictionary<string, object> _row;

        internal void SetRow(Dictionary<string, object> row) { _row = row; }

        /// <summary>The value of a column of the loaded row, null where the row lacks it.</summary>
        public object GetColumn(string name)
        {
            object value;
            if (_row != null && _row.TryGetValue(name, out value) && value != DBNull.Value)
                return value;
            return null;
        }

        protected int? GetInt(string name)
        {
            object value = GetColumn(name);
            return value == null ? (int?)null : Convert.ToInt32(value);
        }

        protected string GetString(string name)
        {
            object value = GetColumn(name);
            return value == null ? null : Convert.ToString(value);
        }

        /// <summary>Loads the first row of the query; false when there is none.</summary>
        public bool Load(esDynamicQuery query) { return Load(esDataProvider.Fill(query)); }

        protected bool Load(string sql, params object[] args) { return Load(esDataProvider.Fill(sql, args)); }

        private bool Load(List<Dictionary<string, object>> rows)
        {
            _row = rows.Count > 0 ? rows[0] : null;
            return _row != null;
        }
    }

    /// <summary>The rows of a table that a query loads.</summary>
    public abstract class esEntityCollection<T> : IEnumerable<T> where T : esEntity, new()
    {
        private readonly List<T> _items = new List<T>();
        private readonly string _table;

        protected esEntityCollection(string table) { _table = table; }

        public T this[int index] { get { return _items[index]; } }
        public int Count { get { return _items.Count; } }

        public bool LoadAll() { return Load("SELECT * FROM " + _table); }

        public bool Load(esDynamicQuery query) { return Load(esDataProvider.Fill(query)); }

        /// <summary>Loads the rows of the SQL; false when there is none.</summary>
        protected bool Load(string sql, params object[] args) { return Load(esDataProvider.Fill(sql, args)); }

        private bool Load(List<Dictionary<string, object>> rows)
        {
            _items.Clear();
            foreach (var row in rows)
            {
                var entity = new T();
                entity.SetRow(row);
                _items.Add(entity);
            }
            return _items.Count > 0;
        }

        public IEnumerator<T> GetEnumerator() { return _items.GetEnumerator(); }
        IEnumerator IEnumerable.GetEnumerator() { return _items.GetEnumerator(); }
    }
}
