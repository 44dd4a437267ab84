using System;
using System.Data;

namespace CalraVia.Data.Backoffice.Database
{
    /// <summary>A row of the typed DataSets: its properties read and write the columns of the same name.</summary>
    public abstract class TypedRow : DataRow
    {
        protected TypedRow(DataRowBuilder builder)
            : base(builder)
        {
        }

        /// <summary>The column's value, or the type's default when it is null.</summary>
        protected T Get<T>(string column)
        {
            object value = this[column];
            return value == DBNull.Value ? default(T) : (T)value;
        }

        protected void Set(string column, object value)
        {
            this[column] = value ?? DBNull.Value;
        }
    }
}
