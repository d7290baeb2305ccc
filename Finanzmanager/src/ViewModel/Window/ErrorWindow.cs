/*
 * View model for an error window that turns an exception into an XML report and exposes it for
 * binding. The constructor registers the close command, passes the exception through
 * ConvertException, and assigns the result to ExceptionXml. The ExceptionXml setter converts the
 * report into an XmlDocument and wraps it in a fresh XmlDataProvider. ConvertException also saves
 * the report to a file under the APPDATA folder before returning it; on null input or any failure
 * an empty XDocument is used instead. When the view requests closing, both backing fields are
 * dropped.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using System.Runtime.CompilerServices;
using System.Windows;
using System.Windows.Data;
using System.Windows.Input;
using System.Xml;
using System.Xml.Linq;
using Finanzmanager.Utilities.CustomTypes;
using Microsoft.Practices.Unity;

namespace Finanzmanager.ViewModel.Window
{
    public class ErrorWindow : ViewModelBase
    {
        public XmlDataProvider XmlDataProvider
        {
            get
            {
                return _XmlDataProvider;
            }
            set
            {
                this._XmlDataProvider = value;
                this.OnPropertyChanged("XmlDataProvider");
            }
        }

        public XDocument ExceptionXml
        {
            get
            {
                return this._ExceptionXml;
            }
            set
            {
                this._ExceptionXml = value;
                // Each assignment builds a new provider rather than refilling the old one, and the
                // XmlDataProvider setter raises its own change notification before ExceptionXml's
                // notification below.
                this.XmlDataProvider = new XmlDataProvider()
                {
                    Document = this.XDocumentToXmlDocument(value)
                };
                // InitialLoad starts the provider's first load of the assigned Document here in
                // the setter.
                this.XmlDataProvider.InitialLoad();
                this.OnPropertyChanged("ExceptionXml");
            }
        }

        public ErrorWindow(string name, Exception exception, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            // Commands are created before the exception is converted, so the close button exists
            // even if ConvertException shows its failure message box.
            this.CreateCommands();
            this.ExceptionXml = this.ConvertException(exception);
            this.RequestClose += this.ErrorWindow_RequestClose;
        }

        private void CreateCommands()
        {
            this.Commands.Clear();
            // The close command has no CanExecute predicate (null is passed), and executing it
            // only sets CloseView to true.
            this.Commands.Add("BtnClose", new Command("BtnClose", lng.GetValue("Global", "BtnClose", "Beenden"), new RelayCommand((object o) =>
            {
                this.CloseView = new bool?(true);
            }, null, false)));
        }

        private XDocument ConvertException(Exception Exception)
        {
            // A null exception yields a document without a root, which XDocumentToXmlDocument
            // turns into an empty XmlDocument; nothing is saved to disk in this case.
            if (Exception == null)
            {
                return new XDocument();
            }
            XDocument result;
            try
            {
                // The skeleton fixes the root and its four sections, Common, Application,
                // Exception and Miscellaneous, which the following steps look up by name and fill.
                XDocument xdocument = new XDocument(XDocument.Parse("<?xml version='1.0' encoding='utf-8' standalone='yes'?><FinanzmanagerV8-Exception><Common><Version>1.0.0.0</Version><Date>" + DateTime.Now.ToString() + "</Date></Common><Application/><Exception/><Miscellaneous/></FinanzmanagerV8-Exception>"));
                XElement xelement = xdocument.Root.Element("Application");
                xelement.Add(XElement.Parse(string.Format("<Title>{0}</Title>", App.AppAssemblyName.Name)));
                xelement.Add(XElement.Parse(string.Format("<Version>{0}</Version>", App.AppAssemblyName.Version)));
                // Title, version, OS and runtime values are placed into parsed markup, while
                // StartupPath goes through the XElement constructor, which escapes its content.
                xelement.Add(new XElement("StartupPath", App.ApplicationStartupPath));
                xelement.Add(XElement.Parse(string.Format("<OS>{0}</OS>", Environment.OSVersion)));
                xelement.Add(XElement.Parse(string.Format("<NET-Framework>{0}</NET-Framework>", Environment.Version)));
                XElement xelement2 = xdocument.Root.Element("Exception");
                xelement2.Add(new XElement("Message", Exception.Message));
                xelement2.Add(new XElement("ExceptionType", this.GetExceptionType(Exception)));
                // stackFrame stays null when the trace has no frames, and that skips the whole
                // block of location details below.
                StackFrame stackFrame = null;
                StackTrace stackTrace = new StackTrace(Exception, true);
                // If the outer exception carries no frames but wraps an inner one, the inner
                // exception's trace supplies the location and the StackTrace element.
                if (stackTrace.FrameCount <= 0 && Exception.InnerException != null)
                {
                    stackTrace = new StackTrace(Exception.InnerException, true);
                }
                int num = 0;
                // Walks frames from the top and stops at the first one whose method is declared in
                // the executing assembly; if none matches, stackFrame is left at the last frame
                // examined. With a framework frame at index 0 and an application frame at index 1,
                // the loop breaks at index 1.
                while (num <= stackTrace.FrameCount - 1)
                {
                    stackFrame = stackTrace.GetFrame(num);
                    MethodBase method = stackFrame.GetMethod();
                    if (!(method == null) && !(method.DeclaringType == null) && method.DeclaringType.Assembly.Equals(Assembly.GetExecutingAssembly()))
                    {
                        break;
                    }
                    num++;
                }
                if (stackTrace != null && stackFrame != null)
                {
                    xelement2.Add(new XElement("Function", stackFrame.GetMethod().ToString()));
                    xelement2.Add(new XElement("Source-File", stackFrame.GetFileName()));
                    xelement2.Add(new XElement("Line", stackFrame.GetFileLineNumber()));
                    xelement2.Add(new XElement("Class", stackFrame.GetMethod().DeclaringType.ToString()));
                    // The assembly's display name starts with the simple name followed by a comma,
                    // so splitting at commas and taking element 0 keeps just the simple name.
                    xelement2.Add(new XElement("Assembly", stackFrame.GetMethod().DeclaringType.Assembly.ToString().Split(new char[]
                    {
                        ','
                    })[0]));
                    xelement2.Add(new XElement("Thread-User", Environment.UserDomainName + "\\" + Environment.UserName));
                    // GetTotalMemory(true) forces a collection before measuring.
                    xelement2.Add(new XElement("Memory", GC.GetTotalMemory(true)));
                    xelement2.Add(new XElement("AppDomain", AppDomain.CurrentDomain.FriendlyName));
                    xelement2.Add(new XElement("StackTrace", stackTrace.ToString()));
                }
                XElement xelement3 = xdocument.Root.Element("Miscellaneous");
                // A missing help link or inner exception is written as an empty string, so these
                // elements are always present.
                xelement3.Add(new XElement("Helplink", (Exception.HelpLink != null) ? Exception.HelpLink : ""));
                xelement3.Add(new XElement("InnerException", (Exception.InnerException != null) ? Exception.InnerException.ToString() : ""));
                // When there is an inner exception, Message, Source and TargetSite describe the
                // inner exception rather than the outer one.
                string content = (Exception.InnerException != null) ? Exception.InnerException.Message : Exception.Message;
                xelement3.Add(new XElement("Message", content));
                string content2 = (Exception.InnerException != null) ? Exception.InnerException.Source.ToString() : ((Exception.Source != null) ? Exception.Source.ToString() : "");
                xelement3.Add(new XElement("Source", content2));
                string content3 = (Exception.InnerException != null) ? Exception.InnerException.TargetSite.ToString() : ((Exception.TargetSite != null) ? Exception.TargetSite.ToString() : "");
                xelement3.Add(new XElement("TargetSite", content3));
                XElement xelement4 = XElement.Parse("<Data/>");
                xelement3.Add(xelement4);
                if (Exception.Data != null)
                {
                    foreach (object obj in Exception.Data)
                    {
                        DictionaryEntry dictionaryEntry = (DictionaryEntry)obj;
                        XElement xelement5 = XElement.Parse("<KeyValuePair/>");
                        xelement4.Add(xelement5);
                        // Every Data entry gets a KeyValuePair element, but Key and Value children
                        // are added only when both are non-null, so an entry with a null value
                        // appears as an empty KeyValuePair.
                        if (dictionaryEntry.Key != null && dictionaryEntry.Value != null)
                        {
                            xelement5.Add(new XElement("Key", dictionaryEntry.Key.ToString()));
                            xelement5.Add(new XElement("Value", dictionaryEntry.Value.ToString()));
                        }
                    }
                }
                // The report is written under a fixed name in a subfolder of the APPDATA
                // directory, replacing any earlier file; an error here is caught below like any
                // other and discards the built document.
                xdocument.Save(Path.Combine(Environment.GetEnvironmentVariable("APPDATA").ToString(), "SybeTro\\Exception.xml"));
                result = xdocument;
            }
            catch (Exception ex)
            {
                // Any error while building or saving shows a message box with its text and falls
                // back to an empty document, so the constructor still completes.
                App.ShowMsgBox("Fehler beim Umwandeln der Fehlermeldung!" + Environment.NewLine + ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                result = new XDocument();
            }
            return result;
        }

        /// <summary>
        /// Builds a nested element tree naming the exception's types: an element named after the
        /// base type containing one named after the exact type, plus an InnerException element
        /// holding the same structure for the inner exception, recursively. For an
        /// InvalidOperationException wrapping an IOException this gives System.SystemException
        /// containing System.InvalidOperationException and InnerException, which holds
        /// System.SystemException containing System.IO.IOException.
        /// </summary>
        private XElement GetExceptionType(Exception Exception)
        {
            XElement xelement = null;
            if (Exception.GetType().BaseType != null)
            {
                xelement = new XElement(Exception.GetType().BaseType.ToString());
            }
            if (xelement != null)
            {
                xelement.Add(new XElement(Exception.GetType().ToString()));
            }
            else
            {
                xelement = new XElement(Exception.GetType().ToString());
            }
            if (Exception.InnerException != null)
            {
                // The recursive result is serialised and reparsed inside the InnerException
                // wrapper, so the nesting depth follows the chain of inner exceptions.
                xelement.Add(XElement.Parse("<InnerException>" + this.GetExceptionType(Exception.InnerException).ToString() + "</InnerException>"));
            }
            return xelement;
        }

        private XmlDocument XDocumentToXmlDocument(XDocument XDocument)
        {
            XmlDocument result;
            using (XmlReader xmlReader = XDocument.CreateReader())
            {
                XmlDocument xmlDocument = new XmlDocument();
                // A document without a root is not loaded, and an empty XmlDocument is returned in
                // that case.
                if (XDocument.Root != null)
                {
                    xmlDocument.Load(xmlReader);
                }
                result = xmlDocument;
            }
            return result;
        }

        private void ErrorWindow_RequestClose(object sender, EventArgs e)
        {
            // The backing fields are cleared directly, so no change notification is raised while
            // the window closes.
            this._XmlDataProvider = null;
            this._ExceptionXml = null;
        }

        private XDocument _ExceptionXml;

        private XmlDataProvider _XmlDataProvider;
    }
}
