using System.Collections.Generic;

namespace Finanzmanager.Contracts.Publictypes.Database
{
    /// <summary>
    /// Updatevorgang
    /// </summary>
    public class UpdateValue
    {
        /// <summary>
        /// Zu Suchende Tabellenzeile bei ColumnnameWhere - default = string.Empty
        /// </summary>
        public string Where = string.Empty;
        /// <summary>
        /// Liste der Werte, die aktualisert werden sollen - default = neue Instanz
        /// </summary>
        public List<Value> Content = new List<Value>();

        /// <summary>
        /// One column assignment within an update; NewValue is untyped, so conversion to the
        /// column's SQL type is left to the implementation.
        /// </summary>
        public class Value
        {
            /// <summary>
            /// Neuer Wert
            /// </summary>
            public object NewValue { get; set; }
            /// <summary>
            /// Spaltenname
            /// </summary>
            public string Column { get; set; }
        }
    }
}
