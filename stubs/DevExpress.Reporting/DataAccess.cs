// Stand-in for DevExpress.DataAccess (SQL data source description; DevExpress reporting is not served here).
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace DevExpress.DataAccess.ConnectionParameters
{
    public class XmlFileConnectionParameters
    {
        public string FileName { get; set; }
    }
}

namespace DevExpress.DataAccess.Sql
{
    public class SqlDataSource : Component
    {
        public SqlDataSource(IContainer container)
        {
            container?.Add(this);
        }

        public string Name { get; set; }
        public string ConnectionName { get; set; }
        public ConnectionParameters.XmlFileConnectionParameters ConnectionParameters { get; set; }
        public SqlQueryCollection Queries { get; } = new SqlQueryCollection();
        public string ResultSchemaSerializable { get; set; }
    }

    public class SqlQueryCollection : Collection<SqlQuery>
    {
        public void AddRange(IEnumerable<SqlQuery> queries) { foreach (var q in queries) Add(q); }
    }

    public abstract class SqlQuery
    {
        public string Name { get; set; }
    }

    public class SelectQuery : SqlQuery
    {
        public List<Column> Columns { get; } = new List<Column>();
        public List<Table> Tables { get; } = new List<Table>();
    }

    public class Table
    {
        public string Name { get; set; }
    }

    public class Column
    {
        public ColumnExpression Expression { get; set; }
    }

    public class ColumnExpression
    {
        public string ColumnName { get; set; }
        public Table Table { get; set; }
    }
}
