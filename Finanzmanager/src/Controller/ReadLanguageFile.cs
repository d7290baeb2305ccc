/*
 * Loads the translation dictionary for the configured language into the language repository and
 * lists the languages a language file offers. Read() takes the language from the ProgramSetting
 * controller and the file Resources\language.xml under the startup path. It then passes both to
 * Read(path, language), which fills ILngRepository through an IXmlLanguageReader resolved from the
 * injected container.
 */
using Finanzmanager.Contracts.Repository;
using Finanzmanager.Contracts.Xml;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Windows;

namespace Finanzmanager.Controller
{
    public class ReadLanguageFile
    {
        #region Defines
        [Dependency]
        public IUnityContainer IUContainer { get; set; }

        public string File { get { return Path.Combine(App.ApplicationStartupPath, @"Resources\language.xml"); } }
        #endregion // Defines

        public bool Read()
        {
            // An exception from GetLanguage is raised outside the inner try, so it leaves this
            // method instead of showing the message box.
            if (!Read(File, IUContainer.Resolve<ProgramSetting>().GetLanguage()))
            {
                App.ShowMsgBox("Fehler beim Laden der Sprachdatei." + Environment.NewLine +
                               "Error while loading language file.", MessageBoxButton.OK, MessageBoxImage.Warning);
                return false;
            }
            return true;
        }

        /// <summary>
        /// Reads the Language xml file and saves it into ILngRepository.
        /// </summary>
        public bool Read(string Path, string language)
        {
            try
            {
                // A missing file becomes an exception so that it reaches the same error box as any
                // reader failure.
                if (!System.IO.File.Exists(Path))
                {
                    throw new Exception(string.Format("The language file is missing under [{0}]", Path));
                }

                var repo = IUContainer.Resolve<ILngRepository>();

                using (var XMLReaderLng = IUContainer.Resolve<IXmlLanguageReader>())
                {
                    XMLReaderLng.ReadCompleted += LoadCompleted;

                    XMLReaderLng.SourceFile = Path;
                    // An empty language uses the reader's parameterless overload.
                    if (string.IsNullOrEmpty(language))
                    {
                        repo.Dictionary = XMLReaderLng.GetTranslatedDictionaryFromXML();
                    }                        
                    else
                    {
                        repo.Dictionary = XMLReaderLng.GetTranslatedDictionaryFromXML(language);
                    }

                    XMLReaderLng.ReadCompleted -= LoadCompleted;
                }

                // Succeeds only when the dictionary ended up with at least one entry.
                return repo.Dictionary.Count > 0;
            }
            catch (Exception ex)
            {
                App.ShowMsgBox("Error reading language file." + ex.Message, MessageBoxButton.OK, MessageBoxImage.Error);
                return false;
            }
        }

        /// <summary>
        /// Returns all Languages containing in this XML File. Languages tags without Full name will be 
        /// skipped.
        /// </summary>
        public Dictionary<string, string> GetContainingLanguages(string File = "")
        {
            var lngTags = new Dictionary<string, string>();
            using (var XMLReaderLng = IUContainer.Resolve<IXmlLanguageReader>())
            {                
                XMLReaderLng.SourceFile = Convert.ToString(string.IsNullOrEmpty(File) ? this.File : File);
                // Maps each tag to its culture's display name; GetCultureInfo throws for an
                // unknown tag and Add throws on a repeated one, and neither is caught here.
                XMLReaderLng.GetContainingLanguages().ForEach(Tag => lngTags.Add(Tag, CultureInfo.GetCultureInfo(Tag).DisplayName));
                return lngTags;
            }
        }

        /// <summary>
        /// Attached to ReadCompleted only while Read runs, and does nothing.
        /// </summary>
        private void LoadCompleted(object o, EventArgs e)
        {

        }
    }
}
