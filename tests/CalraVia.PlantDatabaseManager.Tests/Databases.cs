using System;
using System.Data.SQLite;
using System.IO;

namespace CalraVia.PlantDatabaseManager.Tests
{
    /// <summary>Databases made from the shipped schema scripts with a test's own rows, in a folder of their own.</summary>
    public sealed class Databases : IDisposable
    {
        public readonly string Folder = Path.Combine(Path.GetTempPath(), "pdm" + Guid.NewGuid().ToString("N"));

        public Databases() { Directory.CreateDirectory(Folder); }

        /// <summary>Makes the database file from the script and the rows; gives its path.</summary>
        public string Make(string file, string script, string rows)
        {
            string path = Path.Combine(Folder, file);
            using (var connection = new SQLiteConnection("data source=" + path))
            {
                connection.Open();
                string sql = File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", script)) + rows;
                using (var command = new SQLiteCommand(sql, connection))
                    command.ExecuteNonQuery();
            }
            return path;
        }

        public void Dispose()
        {
            DatabaseManager.ReleaseInstance();
            SQLiteConnection.ClearAllPools();
            try { Directory.Delete(Folder, true); } catch (IOException) { }
        }
    }
}
