/*
 * Declares reading table schemas from an XML document given as a string or a Stream. A caller gets
 * either one table selected by name or a list of all tables. XmlTable repeats the shape of
 * ITable.Table: a name, a primary key with a create flag, columns, and default rows of string
 * cells. The two are separate types with no shared base, so one cannot be passed where the other
 * is expected.
 */
using System.Collections.Generic;
using System.IO;

namespace Contracts.Xml {
    public interface IXmlTableReader {
        /// <summary>
        /// Returns a single schema for the table named by Table; the next overload does the same
        /// from a Stream.
        /// </summary>
        IXmlTableReader.XmlTable GetTableSchema( string Document, string Table );

        IXmlTableReader.XmlTable GetTableSchema( Stream Document, string Table );

        /// <summary>
        /// Returns every table schema in the document as a list.
        /// </summary>
        List<IXmlTableReader.XmlTable> GetAllTableSchema( Stream Document );

        List<IXmlTableReader.XmlTable> GetAllTableSchema( string Document );

        /// <summary>
        /// Defaults match ITable.Table: an empty Name, PrimaryKey "ID", CreatePrimaryKey true, and
        /// empty column and row lists.
        /// </summary>
        public class XmlTable {
            private string _Name;
            private string _PrimaryKey;
            private bool _CreatePrimaryKey;
            private List<IXmlTableReader.XmlTable.XmlColumn> _Spalten;
            private List<IXmlTableReader.XmlTable.XmlRowContent> _DefaultContent;

            public XmlTable() {
                this.Name = string.Empty;
                this.PrimaryKey = "ID";
                this.CreatePrimaryKey = true;
                this.Spalten = new List<IXmlTableReader.XmlTable.XmlColumn>();
                this.DefaultContent = new List<IXmlTableReader.XmlTable.XmlRowContent>();
            }

            public string Name {
                get { return this._Name; }
                set { this._Name = value; }
            }

            public string PrimaryKey {
                get { return this._PrimaryKey; }
                set { this._PrimaryKey = value; }
            }

            public bool CreatePrimaryKey {
                get { return this._CreatePrimaryKey; }
                set { this._CreatePrimaryKey = value; }
            }

            public List<IXmlTableReader.XmlTable.XmlColumn> Spalten {
                get { return this._Spalten; }
                set { this._Spalten = value; }
            }

            public List<IXmlTableReader.XmlTable.XmlRowContent> DefaultContent {
                get { return this._DefaultContent; }
                set { this._DefaultContent = value; }
            }

            public class XmlColumn {
                private string _Name;
                private string _Typ;

                /// <summary>
                /// The constructor sets nothing, so Name and Typ start as null. ITable.Table.Column
                /// starts both empty instead.
                /// </summary>
                public XmlColumn() {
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
            /// One default row. Its cell list is exposed as RowContent, while the matching class in
            /// ITable names it Contents.
            /// </summary>
            public class XmlRowContent {
                private List<IXmlTableReader.XmlTable.XmlRowContent.Content> _RowContent;

                public XmlRowContent() {
                    this.RowContent = new List<IXmlTableReader.XmlTable.XmlRowContent.Content>();
                }

                public List<IXmlTableReader.XmlTable.XmlRowContent.Content> RowContent {
                    get { return this._RowContent; }
                    set { this._RowContent = value; }
                }

                /// <summary>
                /// One cell with column name, value and type strings that all start empty. Value is
                /// stored in the field _Content.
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
    }
}
