using System.Xml;
using Finanzmanager.Contracts.Xml;
using System;
using System.Xml.XPath;

namespace Finanzmanager.Xml
{
    /// <summary>
    /// Each method opens the file at the given path, acts on it and saves it again when something
    /// changed. Failures are reported through the return value and never thrown to the caller.
    /// </summary>
    public class XML : IXml
    {
        #region Konstruktor

        public XML()
        {
        }

        #endregion

        #region Funktionen

        /// <summary>
        /// Erstellt ein neues XML-Dokument
        /// </summary>
        /// <param name="Document">XML Dokument</param>
        /// <param name="Root">Root Element</param>
        /// <returns></returns>
        public bool CreateDocument(string Document, string Root)
        {
            XmlDocument doc = new XmlDocument();
            XmlDeclaration xmldec = doc.CreateXmlDeclaration("1.0", "utf-8", null);
            XmlElement xmlelm = doc.CreateElement(Root);

            try
            {
                // The document is still empty here, so DocumentElement is null, and InsertBefore
                // with a null reference node appends the declaration. It has to come before the
                // root element.
                doc.InsertBefore(xmldec, doc.DocumentElement);
                doc.AppendChild(xmlelm);
                // Save overwrites an existing file of the same name without asking.
                doc.Save(Document);
                return true;
            }
            catch (System.Exception)
            {
                return false;
            }
        }



        /// <summary>
        /// Liefert den Wert des angefragten Tags
        /// </summary>
        /// <param name="Document">XML Dokument</param>
        /// <param name="XPath">XPath zum Tag</param>
        /// <param name="Name">Name des Attributs</param>
        /// <returns></returns>
        public string ReadValue(string Document, string XPath, string Name)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.Load(Document);

                XmlElement e = (XmlElement)doc.SelectSingleNode(XPath);
                // An element with no attributes returns "", the same value as a missing element or
                // attribute.
                if (e != null && e.HasAttributes)
                {
                    return e.GetAttribute(Name);
                }
            }
            catch (Exception)
            {
                // A failed load or a bad XPath gives the literal "ERROR". Callers cannot tell this
                // apart from an attribute whose value is "ERROR".
                return "ERROR";
            }
            return "";
        }

        /// <summary>
        /// Schreibt in das angegebene Attribut
        /// </summary>
        /// <param name="Document">XML Dokument</param>
        /// <param name="XPath">XPath zum Tag</param>
        /// <param name="Name">Name des Attributs</param>
        /// <param name="Value">Der Wert der geschrieben wird</param>
        /// <returns></returns>
        public bool WriteValue(string Document, string XPath, string Name, string Value)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.Load(Document);
                // If the XPath selects an attribute or a text node, the cast throws, and the
                // method returns false like any other failure.
                XmlElement e = (XmlElement)doc.SelectSingleNode(XPath);
                if (e == null)
                {
                    return false;
                }
                // SetAttribute creates the attribute when it is absent and overwrites it
                // otherwise. The whole file is then rewritten.
                e.SetAttribute(Name, Value);
                doc.Save(Document);

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Prüft ob der angefragte Knoten vorhanden ist
        /// </summary>
        /// <param name="Document">XML Dokument</param>
        /// <param name="XPath">XPath zum Tag</param>
        /// <returns></returns>
        public bool NodeExists(string Document, string XPath)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.Load(Document);
                return doc.SelectSingleNode(XPath) != null;
            }
            catch (Exception)
            {
                return false;
            }
        }


        /// <summary>
        /// Erstellt einen neuen Knoten
        /// </summary>
        /// <param name="Document">XML Dokument</param>
        /// <param name="XPath">XPath zum Tag</param>
        /// <param name="Name">Name des Attributs</param>
        /// <returns></returns>
        public bool CreateNode(string Document, string XPath, string Name)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.Load(Document);

                XmlElement SubElement = doc.CreateElement(Name);
                // When the XPath matches nothing, y is null, and the call throws, so the method
                // returns false without saving.
                XmlElement y = (XmlElement)doc.SelectSingleNode(XPath);
                // A new element is added every time, so repeated calls create sibling duplicates
                // with the same name.
                y.AppendChild(SubElement);

                doc.Save(Document);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }




        /// <summary>
        /// Löscht den angegebenen Knoten
        /// </summary>
        /// <param name="Document"></param>
        /// <param name="Parent"></param>
        /// <returns></returns>
        public bool DeleteNode(string Document, string Parent)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.Load(Document);
                XPathNavigator nav = doc.CreateNavigator();
                nav.MoveToRoot();
                // Only the first match is deleted, together with its subtree. If nothing matches,
                // the null navigator throws, and the method returns false.
                nav.SelectSingleNode(Parent).DeleteSelf();
                doc.Save(Document);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }


        /// <summary>
        /// Prüft ob ein Attribut vorhanden ist
        /// </summary>
        /// <param name="Document"></param>
        /// <param name="XPath"></param>
        /// <param name="Name"></param>
        /// <returns></returns>
        public bool AttributeExists(string Document, string XPath, string Name)
        {
            XmlDocument doc = new XmlDocument();
            try
            {
                doc.Load(Document);
                XmlElement e = (XmlElement)doc.SelectSingleNode(XPath);
                if (e != null && e.HasAttribute(Name))
                {
                    return true;
                }
            }
            catch (Exception)
            {
            }
            // Load errors and a missing element both give false, the same answer as an existing
            // element without the attribute.
            return false;
        }

        #endregion
    }
}
