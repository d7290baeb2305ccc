/*
 * Keeps the settings XML file in line with a template embedded in the assembly. XmlContentCheck
 * makes sure the folder, the file and the root node exist. It moves values from the old
 * "Einstellungen" layout to the new "Settings" paths, deletes the old node, and then merges the
 * file with the template. The merge adds attributes and elements that the template has and the
 * file lacks, removes those the template does not have, copies the template's version information
 * and saves the result. CreateBackup keeps one ".bak" copy next to the file. Both the file path
 * and the XML helper are resolved from IUContainer on every access.
 */
using System;
using System.IO;
using System.Xml.Linq;
using System.Reflection;
using System.Linq;

using Microsoft.Practices.Unity;

using Finanzmanager.Repositories;
using Finanzmanager.Contracts.Xml;
using Finanzmanager.Classes.Functions;

namespace Finanzmanager.Controller
{
    /// <summary>
    /// Verwaltung der Settings-XML-Datei
    /// </summary>
    public class SettingsXml : IDisposable
    {
        #region Properties
        /// <summary>
        /// Unity Container
        /// </summary>
        [Dependency]
        public IUnityContainer IUContainer { get; set; }
        /// <summary>
        /// Die zu verwendende Settings-XML-Datei
        /// </summary>
        private String XmlSettingsFile
        {
            // Resolved from the container each time it is read, so a change to the registered
            // ProgramSetting applies immediately.
            get { return IUContainer.Resolve<ProgramSetting>().XmlSettingsFile; }
        }
        /// <summary>
        /// Wenn Wahr liegt eine alte Settings-XML-Datei vor
        /// </summary>
        private Boolean IsOldXml { get { return !XmlClass.NodeExists(XmlSettingsFile, "Finanzmanager/Infos/Xml"); } }
        /// <summary>
        /// Instanz der Xml-Klasse
        /// </summary>
        private IXml XmlClass { get { return IUContainer.Resolve<IXml>(); } }
        #endregion

        #region Functions
        /// <summary>
        /// Prüft die aktuell ausgelesene Settings-XML-Datei
        /// </summary>
        public Boolean XmlContentCheck()
        {
            try
            {
                // CheckFolder returns true or throws, so a failure here reaches the catch below
                // and makes this method return false.
                if (!CheckFolder(Path.Combine(Convert.ToString(Environment.GetEnvironmentVariable("APPDATA")), "SybeTro"))) { return false; }

                if (!File.Exists(XmlSettingsFile) && !CreateXmlFile(XmlSettingsFile)) { throw new Exception("[Check file] Couldn't create xml"); }

                // A file that exists but has no "Finanzmanager" root is deleted and recreated
                // empty.
                if (!XmlClass.NodeExists(XmlSettingsFile, "Finanzmanager") && !CreateXmlFile(XmlSettingsFile)) { throw new Exception("[Check root] Couldn't create xml"); }

                if (IsOldXml && !RestoreOldValues(XmlSettingsFile)) { throw new Exception("Couldn't restore old values"); }

                if (XmlClass.NodeExists(XmlSettingsFile, "Finanzmanager/Einstellungen")) { XmlClass.DeleteNode(XmlSettingsFile, "Finanzmanager/Einstellungen"); }

                // The merge runs last so that it works on the migrated file, which no longer
                // contains the old node.
                if (!Compare(XmlSettingsFile)) { throw new Exception("Couldn't compare xmls"); }

                return true;
            }
            catch (Exception ex)
            {
                // Every failure is reported to the global handler and turned into false rather
                // than thrown to the caller.
                App.GlobalExceptionHandler(Common.CreateNewException("Function [XmlContentCheck]", ex), true);
                return false;
            }
        }

        /// <summary>
        /// Erstellt eine Sicherungskopie der Settings-XML-Datei
        /// </summary>
        public void CreateBackup()
        {
            try
            {
                FileInfo SourceXml = new FileInfo(XmlSettingsFile);
                // The backup is named after the file with ".bak" appended and placed in the same
                // folder. For example, Settings.xml becomes Settings.xml.bak.
                FileInfo TargetXml = new FileInfo(Path.Combine(SourceXml.Directory.FullName, string.Format("{0}.bak", SourceXml.Name)));

                if (File.Exists(TargetXml.FullName))
                {
                    // Only one backup generation is kept, so each call replaces the previous copy.
                    File.Delete(TargetXml.FullName);
                }
                SourceXml.CopyTo(TargetXml.FullName, true);
            }
            catch
            {
                // Any failure, such as a missing source file, is ignored, and the caller gets no
                // sign that no backup was made.
                return;
            }
        }

        /// <summary>
        /// Prüft ob ein Ordner existiert, ansonsten wird der Ordner erstellt
        /// </summary>
        /// <param name="Folder">Der zu prüfende Ordner</param>
        /// <returns>Wahr, bei Erfolg, Ansonsten eine Exception</returns>
        private Boolean CheckFolder(String Folder)
        {
            try
            {
                if (!Directory.Exists(Folder)) { Directory.CreateDirectory(Folder); }
                // A second existence check catches a folder that CreateDirectory did not leave in
                // place.
                if (!Directory.Exists(Folder)) { throw new Exception($"Folder cannot be created or found <{Folder}>"); }

                return true;
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [CheckFolder]", ex);
            }
        }

        /// <summary>
        /// Erstellt die Settings-XML-Datei
        /// </summary>
        /// <param name="XmlFile">Die zu verwendende Settings-XML-Datei</param>
        /// <returns>Wahr, bei Erfolg, Ansonsten eine Exception</returns>
        private Boolean CreateXmlFile(String XmlFile)
        {
            try
            {
                // An existing file is deleted first, so every earlier content is lost and only a
                // new document with a "Finanzmanager" root remains.
                if (File.Exists(XmlFile)) { File.Delete(XmlFile); }

                return XmlClass.CreateDocument(XmlFile, "Finanzmanager");
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [CreateXmlFile]", ex);
            }
        }

        /// <summary>
        /// Stellt die alten Werte der Settings-XML-Datei wieder her.
        /// </summary>
        /// <param name="XmlFile">Die zu verwendende Settings-XML-Datei</param>
        /// <returns>Wahr, bei Erfolg, Ansonsten eine Exception</returns>
        private Boolean RestoreOldValues(String XmlFile)
        {
            if (String.IsNullOrEmpty(XmlFile)) { return false; }
            // Checked again here so the method still returns true without copying anything when
            // the file is already in the new layout.
            if (!IsOldXml) { return true; }

            String BaseKey = "Finanzmanager/Einstellungen";

            try
            {
                #region DB
                // Each line reads an attribute from the old layout and writes it to its place in
                // the new one. The old node stays until XmlContentCheck deletes it.
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/Database", "Path", XmlClass.ReadValue(XmlFile, BaseKey + "/Datenbank", "Path"));
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/Database", "Key", XmlClass.ReadValue(XmlFile, BaseKey + "/Datenbank", "Key"));
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/Database", "Name", XmlClass.ReadValue(XmlFile, BaseKey + "/Datenbank", "Name"));
                #endregion
                #region Backup
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/Backup/Backuppath", "Value", XmlClass.ReadValue(XmlFile, BaseKey + "/Backup/Backuppath", "Value"));
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/Backup/BackupByClose", "Value", XmlClass.ReadValue(XmlFile, BaseKey + "/Backup/BackupByClose", "Value"));
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/Backup/BackupCounter", "Value", XmlClass.ReadValue(XmlFile, BaseKey + "/Backup/BackupCounter", "Value"));
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/Backup/BackupCounterMax", "Value", XmlClass.ReadValue(XmlFile, BaseKey + "/Backup/BackupCounterMax", "Value"));
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/Backup/BackupName", "Value", XmlClass.ReadValue(XmlFile, BaseKey + "/Backup/BackupName", "Value"));
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/Backup/BackupIntervall", "Value", XmlClass.ReadValue(XmlFile, BaseKey + "/Backup/BackupIntervall", "Value"));
                #endregion
                #region ListView
                // In the old layout both list colours are attributes of a single node. The new
                // layout gives each colour its own element with a "Value" attribute.
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/ListView/Colors/Revenue", "Value", XmlClass.ReadValue(XmlFile, BaseKey + "/ListviewEinAus", "Einnahmen"));
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/ListView/Colors/Expenditure", "Value", XmlClass.ReadValue(XmlFile, BaseKey + "/ListviewEinAus", "Ausgaben"));
                #endregion

                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/BankAccount", "ConsiderPreviousMonthProfit", XmlClass.ReadValue(XmlFile, BaseKey + "/Konten", "ÜbertragVormonatBerücksichtigen"));
                XmlClass.WriteValue(XmlFile, "Finanzmanager/Settings/RegularRecords", "ExactDaysBooking", XmlClass.ReadValue(XmlFile, BaseKey + "/ExactDaysBooking", "Value"));

                return true;
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [RestoreOldValues]", ex);
            }
        }

        /// <summary>
        /// Setzt die XML-Versionsinformationen
        /// </summary>
        /// <param name="SourceElement">Das Quell-Element</param>
        /// <param name="TargetElement">Das Ziel-Element</param>
        private void SetXmlVersion(XElement SourceElement, XElement TargetElement)
        {
            // Both the template and the target must contain Infos/Xml with Version and LastEdit
            // attributes. If any of them is missing, this throws NullReferenceException.
            String SourceVersion = SourceElement.Element("Infos").Element("Xml").Attribute("Version").Value;
            String SourceModifiction = SourceElement.Element("Infos").Element("Xml").Attribute("LastEdit").Value;

            TargetElement.Element("Infos").Element("Xml").Attribute("Version").Value = SourceVersion;
            TargetElement.Element("Infos").Element("Xml").Attribute("LastEdit").Value = SourceModifiction;
        }
        #endregion

        #region Compare, XElements
        /// <summary>
        /// Vergleich der Settings-XML-Datei mit der extern gespeichsichten XML-Datei
        /// </summary>
        /// <param name="XmlFile">Die zu verwendende Settings-XML-Datei</param>
        /// <returns>Wahr, bei Erfolg, Ansonsten eine Exception</returns>
        private Boolean Compare(String XmlFile)
        {
            try
            {
                XDocument SourceDoc = null;
                XDocument TargetDoc = null;

                Assembly ass = Assembly.GetExecutingAssembly();
                // Null is returned when the embedded resource is not found, and that case is
                // turned into an exception on the next line.
                Stream Stream = ass.GetManifestResourceStream("Finanzmanager.Resources.Schemata.Settings.xml");

                if (Stream == null) { throw new Exception("Error: Settings.xml not in Executing Assembly!"); }
                SourceDoc = XDocument.Load(Stream);
                TargetDoc = XDocument.Load(XmlFile);


                // The merge changes TargetDoc.Root itself and returns that same element, so Result
                // and TargetDoc.Root are one object.
                XElement Result = Compare(SourceDoc.Root, TargetDoc.Root);
                if (Result == null) { throw new Exception("[Compare: Two XElements] returned element empty"); }

                // Runs after the merge, so the target's version attributes exist by now. Because
                // Result is TargetDoc.Root, the saved file carries the template's version.
                SetXmlVersion(SourceDoc.Root, TargetDoc.Root);
                Result.Save(XmlFile);

                return true;
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [Compare (String)]", ex);
            }
        }

        /// <summary>
        /// Vergleich XML-Datenen (im RAM) der Settings-XML-Datei und der extern gespeichsichten XML-Datei
        /// </summary>
        /// <param name="SourceElement">Das Quell-Element (Intern)</param>
        /// <param name="TargetElement">Das Ziel-Element (Extern)</param>
        /// <returns>Das zusammengeführte Element, bei Erfolg, Ansonsten eine Exception</returns>
        private XElement Compare(XElement SourceElement, XElement TargetElement)
        {
            try
            {
                #region Check Attributes
                #region Add new attribute from source to target.
                // Adds template attributes the target lacks, together with the template's value.
                // Attributes already in the target keep their own value.
                foreach (XAttribute SourceAttribute in SourceElement.Attributes())
                {
                    if (TargetElement.Attributes().Where(lAttribute => lAttribute.Name == SourceAttribute.Name.ToString()).SingleOrDefault() == null)
                    {

                        TargetElement.Add(new XAttribute(SourceAttribute.Name, SourceAttribute.Value));
                    }
                }
                #endregion

                #region Remove old attributes from target
                // ToList takes a copy so attributes can be removed while iterating.
                foreach (XAttribute TargetAttribute in TargetElement.Attributes().ToList())
                {
                    if (SourceElement.Attributes().Where(lAttribute => lAttribute.Name == TargetAttribute.Name.ToString()).SingleOrDefault() == null)
                    {
                        TargetAttribute.Remove();
                    }
                }
                #endregion
                #endregion

                #region Check Nodes
                //Comapre Children
                foreach (XElement SourceChild in SourceElement.Elements())
                {
                    // Descendants searches the whole subtree, not just direct children, so the
                    // first element of that name at any depth is taken as the counterpart.
                    XElement TargetChild = TargetElement.Descendants(SourceChild.Name).FirstOrDefault();

                    if (TargetChild == null)
                    {
                        TargetChild = new XElement(SourceChild.Name);
                        // A new element gets the template's text only when that text is not blank.
                        // Existing elements keep their values.
                        if (!String.IsNullOrWhiteSpace(SourceChild.Value)) { TargetChild.Value = SourceChild.Value; }

                        TargetElement.Add(TargetChild);
                    }

                    // Recursion applies the same attribute and child rules at every level of the
                    // template.
                    TargetChild = Compare(SourceChild, TargetChild);
                }
                #endregion

                #region Remove old elements from target
                // Runs after the children are merged, so elements added just now are kept and only
                // names absent from the template are removed.
                TargetElement = RemoveOldElements(SourceElement, TargetElement);

                #endregion

                return TargetElement;
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [Compare (XElement, XElement)]", ex);
            }
        }

        /// <summary>
        /// Entfernt veraltete Elemente aus dem Taregt-Element bzw. der extern gespeichsichten XML-Datei.
        /// </summary>
        /// <param name="SourceElement">Das Quell-Element (Intern)</param>
        /// <param name="TargetElement">Das Ziel-Element (Extern)</param>
        /// <returns>Das bereingte Element</returns>
        private XElement RemoveOldElements(XElement SourceElement, XElement TargetElement)
        {
            try
            {
                // ToList takes a copy so children can be removed during the loop.
                foreach (XElement TargetChild in TargetElement.Elements().ToList())
                {
                    // Template children must have unique names at each level. Two children with
                    // the same name make SingleOrDefault throw, and that exception is rethrown
                    // wrapped.
                    if (SourceElement.Elements().Where(lElement => lElement.Name == TargetChild.Name.ToString()).SingleOrDefault() == null)
                    {
                        TargetChild.Remove();
                    }
                }

                return TargetElement;
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [RemoveOldElements]", ex);
            }
        }
        #endregion

        #region IDispose
        private bool disposedValue = false;

        protected virtual void Dispose(bool disposing)
        {
            // Only records that disposal happened. The class holds no resources to release.
            disposedValue = true;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
