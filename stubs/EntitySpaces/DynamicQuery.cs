// Stand-in for EntitySpaces.DynamicQuery (a library of another maker): queries built from columns and comparisons,
// turned into parameterised SQL.
using System.Collections.Generic;
using System.Linq;

namespace EntitySpaces.DynamicQuery
{
    /// <summary>A query on one table, with an optional alias, its selected columns, conditions and grouping.</summary>
    public class esDynamicQuery
    {
        private readonly List<esQueryItem> _select = new List<esQueryItem>();
        private readonly List<esComparison> _where = new List<esComparison>();
        private readonly List<esQueryItem> _groupBy = new List<esQueryItem>();

        protected esDynamicQuery(string table, string alias)
        {
            Table = table;
            Alias = string.IsNullOrEmpty(alias) ? table : alias;
        }

        public string Table { get; }
        public string Alias { get; }

        protected esQueryItem Column(string name) { return new esQueryItem(this, name); }

        public esDynamicQuery Select(params esQueryItem[] items) { _select.AddRange(items); return this; }
        public esDynamicQuery Where(params esComparison[] comparisons) { _where.AddRange(comparisons); return this; }
        public esDynamicQuery GroupBy(params esQueryItem[] items) { _groupBy.AddRange(items); return this; }

        /// <summary>The SQL of the query; its values go to args, named @p0, @p1, ...</summary>
        public string ToSql(List<object> args)
        {
            string sql = "SELECT " + (_select.Count == 0 ? Alias + ".*" : string.Join(", ", _select.Select(s => s.Sql)))
                + " FROM " + Table + " " + Alias;
            if (_where.Count > 0)
                sql += " WHERE " + string.Join(" AND ", _where.Select(w => w.ToSql(args)));
            if (_groupBy.Count > 0)
                sql += " GROUP BY " + string.Join(", ", _groupBy.Select(g => g.Sql));
            return sql;
        }
    }

    /// <summary>A column of a query; compared with a value or tested against a sub-query.</summary>
    public class esQueryItem
    {
        private readonly esDynamicQuery _query;
        private readonly string _column;

        internal esQueryItem(esDynamicQuery query, string column) { _query = query; _column = column; }

        internal string Sql { get { return _query.Alias + "." + _column; } }

        public static esComparison operator ==(esQueryItem item, object value)
        {
            return new esComparison(args => value == null ? item.Sql + " IS NULL" : item.Sql + " = " + Add(args, value));
        }

        public static esComparison operator !=(esQueryItem item, object value)
        {
            return new esComparison(args => value == null ? item.Sql + " IS NOT NULL" : item.Sql + " <> " + Add(args, value));
        }

        public esComparison In(esDynamicQuery subQuery)
        {
            return new esComparison(args => Sql + " IN (" + subQuery.ToSql(args) + ")");
        }

        private static string Add(List<object> args, object value)
        {
            args.Add(value);
            return "@p" + (args.Count - 1);
        }

        public override bool Equals(object obj) { return ReferenceEquals(this, obj); }
        public override int GetHashCode() { return Sql.GetHashCode(); }
    }

    /// <summary>A condition of a query; two of them join with &amp;&amp; or ||.</summary>
    public class esComparison
    {
        private readonly System.Func<List<object>, string> _sql;

        internal esComparison(System.Func<List<object>, string> sql) { _sql = sql; }

        internal string ToSql(List<object> args) { return _sql(args); }

        public static esComparison operator &(esComparison a, esComparison b)
        {
            return new esComparison(args => "(" + a.ToSql(args) + " AND " + b.ToSql(args) + ")");
        }

        public static esComparison operator |(esComparison a, esComparison b)
        {
            return new esComparison(args => "(" + a.ToSql(args) + " OR " + b.ToSql(args) + ")");
        }

        public static bool operator true(esComparison c) { return false; }
        public static bool operator false(esComparison c) { return false; }
    }
}
