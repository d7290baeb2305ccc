/*
 * Base contract for every table controller: update one column or several columns on the rows
 * matched by a where clause.
 */
using System.Collections.Generic;

namespace Finanzmanager.DataAccess.Contract
{
    public interface ITableBase
    {
        bool UpdateColumn(string ColumnName, object NewValue, string Where);
        bool UpdateColumns(Dictionary<string, object> KeyValueCollection, string Where);
    }
}
