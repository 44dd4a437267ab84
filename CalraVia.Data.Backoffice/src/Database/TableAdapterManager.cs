/*
 * Opens the SQLite database, running the embedded schema script when the database file is new, and
 * moves rows between it and DataTables. Fill loads a table from a select command. UpdateAll writes
 * every pending change of a DataSet through Write in a single transaction. Each call opens and
 * disposes its own connection.
 */
using System.Data;
using System.Data.SQLite;
using System.IO;
using System.Linq;

namespace CalraVia.Data.Backoffice.Database.MagratheaDBDataSet_noRelTableAdapters
{
    /// <summary>
    /// Reads and writes the tables of the typed DataSets in the SQLite database of
    /// DbSettings.MagratheaConnectionString. A database file that does not exist yet is made from
    /// the shipped schema (MagratheaDB.sql).
    /// </summary>
    public class TableAdapterManager
    {
        internal static string Schema
        {
            get
            {
                // Reads the embedded resource anew on each access; Open needs it only for a new
                // file.
                using (Stream stream = typeof(TableAdapterManager).Assembly.GetManifestResourceStream("MagratheaDB.sql"))
                using (StreamReader reader = new StreamReader(stream))
                    return reader.ReadToEnd();
            }
        }

        internal static SQLiteConnection Open()
        {
            SQLiteConnectionStringBuilder builder = new SQLiteConnectionStringBuilder(DbSettings.MagratheaConnectionString);
            string file = builder.DataSource;
            // Checked before the connection opens, because opening creates the file. An empty data
            // source counts as existing, so neither a folder nor the schema is made for it.
            bool isNew = !string.IsNullOrEmpty(file) && !System.IO.File.Exists(file);
            if (isNew)
                Directory.CreateDirectory(Path.GetDirectoryName(Path.GetFullPath(file)));

            SQLiteConnection connection = new SQLiteConnection(builder.ConnectionString);
            connection.Open();
            // The schema runs only on the connection that created the file, so an existing
            // database is not rebuilt.
            if (isNew)
            {
                using (SQLiteCommand command = new SQLiteCommand(Schema, connection))
                    command.ExecuteNonQuery();
            }
            // The caller owns the open connection and must dispose it, as Fill and UpdateAll do.
            return connection;
        }

        /// <summary>Fills the table with the rows that the select command reads.</summary>
        public static void Fill(DataTable table, string selectCommand, bool clearBeforeFill)
        {
            using (SQLiteConnection connection = Open())
            using (SQLiteDataAdapter adapter = new SQLiteDataAdapter(selectCommand, connection))
            {
                if (clearBeforeFill)
                    table.Clear();
                adapter.Fill(table);
            }
        }

        /// <summary>
        /// Writes the changes of every table to the database in one transaction (deletions, then changes,
        /// then additions) and accepts them.
        /// </summary>
        public static void UpdateAll(DataSet dataSet)
        {
            using (SQLiteConnection connection = Open())
            using (SQLiteTransaction transaction = connection.BeginTransaction())
            {
                // All deletions in every table go first, then modifications, then additions.
                // ToList fixes each batch before any of its rows is written.
                foreach (DataRowState state in new[] { DataRowState.Deleted, DataRowState.Modified, DataRowState.Added })
                    foreach (DataTable table in dataSet.Tables)
                        foreach (DataRow row in table.Rows.Cast<DataRow>().Where(r => r.RowState == state).ToList())
                            Write(connection, row);
                transaction.Commit();
            }
            // Changes are accepted only after the commit. If a Write throws, the transaction is
            // disposed uncommitted and rolled back, and the rows keep their states so the update
            // can be run again.
            dataSet.AcceptChanges();
        }

        private static void Write(SQLiteConnection connection, DataRow row)
        {
            DataTable table = row.Table;
            DataColumn[] columns = table.Columns.Cast<DataColumn>().ToArray();
            DataColumn[] keys = table.PrimaryKey;
            // For DeviceFirmware this gives [DeviceId] = @k0 AND [FirmwareId] = @k1.
            string where = string.Join(" AND ", keys.Select((k, i) => "[" + k.ColumnName + "] = @k" + i));

            using (SQLiteCommand command = connection.CreateCommand())
            {
                if (row.RowState == DataRowState.Deleted)
                    command.CommandText = "DELETE FROM [" + table.TableName + "] WHERE " + where;
                else if (row.RowState == DataRowState.Modified)
                    command.CommandText = "UPDATE [" + table.TableName + "] SET "
                        + string.Join(", ", columns.Select((c, i) => "[" + c.ColumnName + "] = @v" + i)) + " WHERE " + where;
                else
                    command.CommandText = "INSERT INTO [" + table.TableName + "] ("
                        + string.Join(", ", columns.Select(c => "[" + c.ColumnName + "]")) + ") VALUES ("
                        + string.Join(", ", columns.Select((c, i) => "@v" + i)) + ")";

                // Key values come from each row's Original version, since a deleted row has no
                // current values and a changed key must still match the row as stored.
                if (row.RowState != DataRowState.Added)
                    for (int i = 0; i < keys.Length; i++)
                        command.Parameters.AddWithValue("@k" + i, row[keys[i], DataRowVersion.Original]);
                // UPDATE sets every column, keys included, and INSERT lists every column, both
                // from the current values.
                if (row.RowState != DataRowState.Deleted)
                    for (int i = 0; i < columns.Length; i++)
                        command.Parameters.AddWithValue("@v" + i, row[columns[i]]);
                command.ExecuteNonQuery();
            }
        }
    }
}
