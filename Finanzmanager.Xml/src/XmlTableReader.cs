/*
 * Reads table definitions from an XML file or stream into XmlTable objects: each direct child of
 * the root with a Name attribute describes one table, with CreatePrimaryKey and PrimaryKey
 * attributes, Column children and an optional Rows block of default row content. GetTableSchema
 * returns the table whose Name matches case-insensitively; GetAllTableSchema returns every named
 * table whose SingleProtection is false. The path overloads open the file read-only and close it
 * afterward, while the stream overloads leave the stream open but move its position to the end.
 * Failures reach the caller as a new Exception carrying the inner one.
 */
using System.Xml.Linq;
using System.Collections.Generic;
using Finanzmanager.Contracts.Publictypes.Xml;
using System.IO;
using Finanzmanager.Contracts.Xml;
using System;

namespace Finanzmanager.Xml
{
    public class XmlTableReader : IXmlTableReader
    {
        public XmlTable GetTableSchema(string Document, string Table)
        {
            try
            {
                // The using block closes the file once Reader has built the result, also when it
                // throws.
                using (Stream fs = new FileStream(Document, FileMode.Open, FileAccess.Read))
                {
                    return Reader(fs, Table);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message, ex);
            }
        }

        /// <summary>
        /// The caller keeps ownership of the stream; it must support seeking because Reader rewinds
        /// it first.
        /// </summary>
        public XmlTable GetTableSchema(Stream Document, string Table)
        {
            try
            {
                return Reader(Document, Table);
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message, ex);
            }
        }


        public List<XmlTable> GetAllTableSchema(Stream Document)
        {
            try
            {
                return ReaderAll(Document);
            }
            catch (Exception e)
            {
                throw new Exception(e.Message, e);
            }
        }

        public List<XmlTable> GetAllTableSchema(string Document)
        {
            try
            {
                using (Stream fs = new FileStream(Document, FileMode.Open, FileAccess.Read))
                {
                    return ReaderAll(fs);
                }
            }
            catch (Exception ex)
            {
                throw new Exception(ex.Message, ex);
            }
        }





        private XmlTable Reader(Stream Document, string Table)
        {

            try
            {
                XmlTable result = new XmlTable();
                // Rewinds so a stream already read or positioned elsewhere is parsed from its
                // beginning.
                Document.Seek(0, SeekOrigin.Begin);
                foreach (XElement element in XDocument.Load(Document).Root.Elements())
                {
                    // Table names compare case-insensitively: a request for accounts matches
                    // Name="Accounts". The loop does not stop at a match, so with several matching
                    // elements the later ones overwrite the scalar fields and add their columns to
                    // the same result.
                    if (element.Attribute("Name") != null && !string.IsNullOrWhiteSpace(element.Attribute("Name").Value) && element.Attribute("Name").Value.ToLower() == Table.ToLower())
                    {
                        result.Name = element.Attribute("Name").Value;
                        // Convert.ToBoolean accepts only true or false in any casing; another
                        // value throws FormatException and a missing attribute throws before
                        // conversion, both ending in the wrapped exception.
                        result.CreatePrimaryKey = Convert.ToBoolean(element.Attribute("CreatePrimaryKey").Value);
                        result.PrimaryKey = element.Attribute("PrimaryKey").Value;



                        foreach (XElement subelement in element.Elements())
                        {
                            // The child names column and rows match case-insensitively, but the
                            // Row and Column elements inside rows are looked up by exact name.
                            if (subelement.Name.ToString().ToLower() == "column")
                            {
                                result.Columns.Add(new Contracts.Publictypes.TableColumn { Name = subelement.Attribute("Name").Value, Typ = subelement.Attribute("Typ").Value });
                            }
                            else if (subelement.Name.ToString().ToLower() == "rows" && subelement.Elements("Row") != null)
                            {
                                // Elements never returns null, so a rows element without Row
                                // children yields an empty DefaultContent list; a second rows
                                // element replaces the first one's list.
                                List<Contracts.Publictypes.TableRowContent> rowcontent = new List<Contracts.Publictypes.TableRowContent>();
                                foreach (XElement row in subelement.Elements("Row"))
                                {
                                    Contracts.Publictypes.TableRowContent content = new Contracts.Publictypes.TableRowContent();
                                    foreach (XElement column in row.Elements("Column"))
                                    {
                                        // Every Column inside a Row needs Typ, Value and Name
                                        // attributes; a missing one throws.
                                        content.RowContent.Add(new Contracts.Publictypes.TableRowContent.Content { Typ = column.Attribute("Typ").Value, Value = column.Attribute("Value").Value, ColumnName = column.Attribute("Name").Value });
                                    }
                                    rowcontent.Add(content);
                                }
                                result.DefaultContent = rowcontent;
                            }
                        }
                    }
                }

                // With no matching element this is a fresh XmlTable with no Name assigned.
                return result;
            }
            catch (Exception ex)
            {
                throw new Exception("Error while Reading TableSchema. Function [Reader]"+System.Environment.NewLine+ex.Message, ex);
            }
            finally
            {
                // Runs on success and failure alike, leaving the stream positioned at its end.
                Document.Seek(0, SeekOrigin.End);
            }
        }


        private List<XmlTable> ReaderAll(Stream Document)
        {

            try
            {
                List<XmlTable> result = new List<XmlTable>();
                XmlTable table = null;
                Document.Seek(0, SeekOrigin.Begin);
                foreach (XElement element in XDocument.Load(Document).Root.Elements())
                {
                    // A new table is created for each root child, but only those passing the check
                    // below are added, in document order.
                    table = new XmlTable();
                    // The Name check short-circuits first, so only named elements need a
                    // SingleProtection attribute; for them it must parse as a boolean, and true
                    // excludes the table.
                    if (element.Attribute("Name") != null && !string.IsNullOrWhiteSpace(element.Attribute("Name").Value) && !Convert.ToBoolean(element.Attribute("SingleProtection").Value))
                    {
                        table.Name = element.Attribute("Name").Value;
                        table.CreatePrimaryKey = Convert.ToBoolean(element.Attribute("CreatePrimaryKey").Value);
                        table.PrimaryKey = element.Attribute("PrimaryKey").Value;
                        foreach (XElement subelement in element.Elements())
                        {
                            if (subelement.Name.ToString().ToLower() == "column")
                            {
                                table.Columns.Add(new Contracts.Publictypes.TableColumn { Name = subelement.Attribute("Name").Value, Typ = subelement.Attribute("Typ").Value });
                            }
                            else if (subelement.Name.ToString().ToLower() == "rows" && subelement.Elements("Row") != null)
                            {
                                List<Contracts.Publictypes.TableRowContent> rowcontent = new List<Contracts.Publictypes.TableRowContent>();
                                foreach (XElement row in subelement.Elements("Row"))
                                {
                                    Contracts.Publictypes.TableRowContent content = new Contracts.Publictypes.TableRowContent();
                                    foreach (XElement column in row.Elements("Column"))
                                    {
                                        content.RowContent.Add(new Contracts.Publictypes.TableRowContent.Content { Typ = column.Attribute("Typ").Value, Value = column.Attribute("Value").Value, ColumnName = column.Attribute("Name").Value });
                                    }
                                    rowcontent.Add(content);
                                }
                                table.DefaultContent = rowcontent;
                            }
                        }
                        result.Add(table);

                    }
                }
                return result;
            }
            catch (Exception ex)
            {
                throw new Exception("Error while Reading TableSchema. Function [Reader]" + System.Environment.NewLine + ex.Message, ex);
            }
            finally
            {
                Document.Seek(0, SeekOrigin.End);
            }
        }
    }
}
