using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace CalraVia.Data.Backoffice.Database
{
    /// <summary>
    /// A table of the typed DataSets: its rows are of type TRow (DataTable.Select and NewRow give TRow),
    /// its columns are those that the subclass adds. Required columns allow no null.
    /// </summary>
    public abstract class TypedTable<TRow> : DataTable, IEnumerable<TRow> where TRow : DataRow
    {
        private readonly Func<DataRowBuilder, TRow> _newRow;

        protected TypedTable(string tableName, Func<DataRowBuilder, TRow> newRow)
            : base(tableName)
        {
            _newRow = newRow;
        }

        protected void Column(string name, Type type, bool required, object defaultValue = null)
        {
            DataColumn column = Columns.Add(name, type);
            column.AllowDBNull = !required;
            if (defaultValue != null)
                column.DefaultValue = defaultValue;
        }

        protected void Key(params string[] names)
        {
            PrimaryKey = names.Select(n => Columns[n]).ToArray();
        }

        public DataColumn IdColumn
        {
            get { return Columns["Id"]; }
        }

        /// <summary>The rows that are not deleted.</summary>
        internal IEnumerable<TRow> Current
        {
            get { return this.Where(r => r.RowState != DataRowState.Deleted && r.RowState != DataRowState.Detached); }
        }

        protected override Type GetRowType()
        {
            return typeof(TRow);
        }

        protected override DataRow NewRowFromBuilder(DataRowBuilder builder)
        {
            return _newRow(builder);
        }

        public IEnumerator<TRow> GetEnumerator()
        {
            return Rows.Cast<TRow>().GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator()
        {
            return GetEnumerator();
        }
    }
}
