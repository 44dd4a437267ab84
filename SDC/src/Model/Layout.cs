/*
 * Holds the columns of one step's layout, keyed by each column's Id, with StepParser.ParseLayout
 * filling it through AddColumn. Columns can be read back by id, by their Order value or by
 * splitter type. The list-returning lookups work on a fresh copy of the stored values, so changing
 * a returned list does not change the layout.
 */
using System.Collections.Generic;
using System.Linq;

namespace CalraVia.SDC.Model
{
    /// <summary>
    /// layout of a step, containing informations about column number and column types
    /// </summary>
    internal class Layout
    {
        private readonly Dictionary<int, Column> _dictColumns;

        internal Layout()
        {
            _dictColumns = new Dictionary<int, Column>();
        }

        internal void AddColumn(Column column)
        {
            // Dictionary.Add throws ArgumentException on a repeated Id, so two columns with the
            // same id cannot both be added.
            _dictColumns.Add(column.Id, column);
        }

        /// <summary>
        /// get number of columns
        /// </summary>
        /// <returns></returns>
        internal int GetNumberOfColumns()
        {
            return _dictColumns.Count;
        }
        /// <summary>
        /// get the column in a certain position (0, 1, 2)
        /// </summary>
        /// <param name="pos"></param>
        /// <returns></returns>
        internal Column GetColumnByPosition(int pos)
        {
            // Scans a copy of all columns for the first one whose Order equals pos, and returns
            // null when none matches.
            return GetAllColumns().Find(c => c.Order == pos);
        }

        internal Column GetColumnById(int id)
        {
            if (!_dictColumns.ContainsKey(id))
            {
                return null;
            }

            return _dictColumns[id];
        }

        internal List<Column> GetAllColumns()
        {
            var copy = new List<Column>(_dictColumns.Values);
            return copy;
        }

        internal List<SplitterColumn> GetSplitterColumns()
        {
            // Filters by runtime type, so only SplitterColumn instances are returned; an empty
            // list means the layout has no splitter.
            IEnumerable<SplitterColumn> splitterColumns = from Column splitterColumn in _dictColumns.Values.ToList()
                                                          where splitterColumn is SplitterColumn
                                                              select splitterColumn as SplitterColumn;
            return splitterColumns.ToList();

        }
    }
}
