/*
 * Declares table operations that each take a connection string, plus the data classes they use.
 * Table carries a name, primary key settings, a column list and default rows; each default row is
 * a RowContent made of Content cells holding column name, value and type as strings. UpdateValues
 * pairs a Where text with Values entries of column and new value for UpdateLine. The nested
 * classes hold data only: every member is a plain getter and setter or a public field.
 */
using System.Collections.Generic;
using System.Data;

namespace Contracts.Database {
    public interface ITable {
        bool CreateTable( string ConnectionString, Table Table );

        bool DeleteTable( string ConnectionString, Table Table );

        /// <summary>
        /// Two overloads that both return a DataSet: this one describes the table with a Table
        /// object, the next one takes a query string.
        /// </summary>
        DataSet ReadTable( string ConnectionString, Table Table );

        DataSet ReadTable( string ConnectionString, string Query );

        /// <summary>
        /// Rows to insert come as a DataTable, while UpdateLine takes a list of UpdateValues.
        /// </summary>
        bool InsertLine( string ConnectionString, Table Table, DataTable Values );

        bool UpdateLine( string ConnectionString, Table Table, List<UpdateValues> Values );

        bool TableExists( string ConnectionString, Table Table );

        bool ColumnExists( string ConnectionString, Table Table );

        bool AddColumn( string ConnectionString, Table Table );

        bool DeleteLine( string ConnectionString, Table Table, string Where );

        /// <summary>
        /// Mutable table description. Setters store whatever they receive, including null, with no
        /// checks.
        /// </summary>
        public class Table {
            private string _Name;
            private string _PrimaryKey;
            private bool _CreatePrimaryKey;
            private List<ITable.Table.Column> _Spalten;
            private List<ITable.Table.RowContent> _DefaultContent;

            /// <summary>
            /// Defaults are an empty name, PrimaryKey "ID" with CreatePrimaryKey true, and empty
            /// lists, so columns and rows can be added right after construction.
            /// </summary>
            public Table() {
                this.Name = string.Empty;
                this.PrimaryKey = "ID";
                this.CreatePrimaryKey = true;
                this.Spalten = new List<ITable.Table.Column>();
                this.DefaultContent = new List<ITable.Table.RowContent>();
            }

            public string Name {
                get { return this._Name; }
                set { this._Name = value; }
            }

            public string PrimaryKey {
                get { return this._PrimaryKey; }
                set { this._PrimaryKey = value; }
            }

            /// <summary>
            /// This flag is stored apart from PrimaryKey; nothing in this class ties the two
            /// together.
            /// </summary>
            public bool CreatePrimaryKey {
                get { return this._CreatePrimaryKey; }
                set { this._CreatePrimaryKey = value; }
            }

            public List<ITable.Table.Column> Spalten {
                get { return this._Spalten; }
                set { this._Spalten = value; }
            }

            public List<ITable.Table.RowContent> DefaultContent {
                get { return this._DefaultContent; }
                set { this._DefaultContent = value; }
            }

            /// <summary>
            /// One column as a name and a type text, both empty after construction.
            /// </summary>
            public class Column {
                private string _Name;
                private string _Typ;

                public Column() {
                    this.Name = string.Empty;
                    this.Typ = string.Empty;
                }

                public string Name {
                    get { return this._Name; }
                    set { this._Name = value; }
                }

                public string Typ {
                    get { return this._Typ; }
                    set { this._Typ = value; }
                }
            }

            /// <summary>
            /// One default row as a list of Content cells, which starts empty.
            /// </summary>
            public class RowContent {
                private List<ITable.Table.RowContent.Content> _RowContent;

                public RowContent() {
                    this.Contents = new List<ITable.Table.RowContent.Content>();
                }

                /// <summary>
                /// Exposed as Contents but stored in the field _RowContent.
                /// </summary>
                public List<ITable.Table.RowContent.Content> Contents {
                    get { return this._RowContent; }
                    set { this._RowContent = value; }
                }

                /// <summary>
                /// One cell of a default row: column name, value and type, all strings that start
                /// empty.
                /// </summary>
                public class Content {
                    private string _ColumnName;

                    private string _Content;

                    private string _Typ;

                    public Content() {
                        this.ColumnName = string.Empty;
                        this.Value = string.Empty;
                        this.Typ = string.Empty;
                    }

                    public string ColumnName {
                        get { return this._ColumnName; }
                        set { this._ColumnName = value; }
                    }

                    /// <summary>
                    /// Value reads and writes the field _Content, not a field named after the
                    /// property.
                    /// </summary>
                    public string Value {
                        get { return this._Content; }
                        set { this._Content = value; }
                    }

                    public string Typ {
                        get { return this._Typ; }
                        set { this._Typ = value; }
                    }
                }
            }
        }

        /// <summary>
        /// Uses public fields rather than properties. Where starts empty and Content starts as an
        /// empty list.
        /// </summary>
        public class UpdateValues {
            public string Where;
            public List<ITable.UpdateValues.Values> Content;

            public UpdateValues() {
                this.Where = string.Empty;
                this.Content = new List<ITable.UpdateValues.Values>();
            }

            /// <summary>
            /// The constructor sets nothing, so NewValue and Column start as null. The other
            /// classes here start their strings empty instead.
            /// </summary>
            public class Values {
                private object _NewValue;

                private string _Column;

                public Values() {
                }

                /// <summary>
                /// Typed as object, so a value of any type passes through; Content.Value above is a
                /// string only.
                /// </summary>
                public object NewValue {
                    get { return this._NewValue; }
                    set { this._NewValue = value; }
                }

                public string Column {
                    get { return this._Column; }
                    set { this._Column = value; }
                }
            }
        }
    }
}
