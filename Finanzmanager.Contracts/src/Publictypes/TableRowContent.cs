using System;
using System.Collections.Generic;

namespace Finanzmanager.Contracts.Publictypes
{
    /// <summary>
    /// Reihennamen
    /// </summary>
    public class TableRowContent
    {
        /// <summary>
        /// Reihennamen - Liste aller Einträge der Reihe
        /// </summary>
        public List<Content> RowContent { get; set; } = new List<Content>();

        /// <summary>
        /// Reiheninhalt
        /// </summary>
        public class Content
        {
            /// <summary>
            /// Wert - default = string.Empty
            /// </summary>
            public string Value
            {
                // The getter returns the stored string as-is, so "{Now}" is never visible here;
                // callers only ever see the already substituted timestamp.
                get
                {
                    return _Value;
                }
                set
                {
                    if (!string.IsNullOrEmpty(value))
                    {
                        // The exact token "{Now}" is replaced at assignment time by the local
                        // current time formatted with the current culture, so the stored text
                        // depends on when and where the value was set.
                        if (value == "{Now}")
                        {
                            _Value = DateTime.Now.ToString();
                        }
                        else
                        {
                            _Value = value;
                        }
                    }
                    else
                    {
                        // Null and empty both fall through unchanged, so Value can become null
                        // even though it starts as string.Empty.
                        _Value = value;
                    }
                }
            }
            private string _Value = string.Empty;
            /// <summary>
            /// Spaltenname - default = string.Empty
            /// </summary>
            public string ColumnName { get; set; } = string.Empty;
            /// <summary>
            /// Typ der Spalte - default = string.Empty
            /// </summary>
            public string Typ { get; set; } = string.Empty;
        }
    }
}
