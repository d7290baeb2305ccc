/*
 * Loads a translation XML file from SourceFile into nested dictionaries: the outer key is each
 * Region element's Name attribute, the inner key is each tag element's name, and the value is the
 * trimmed text of that tag's child named after the requested language. The parameterless overload
 * takes the language from DefaultLanguage. GetContainingLanguages reads the Value attributes under
 * Contains elements of the same file. Both readers reload the file on every call and wrap parse
 * failures in an exception naming the file.
 */
using Finanzmanager.Contracts.Xml;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Xml;


namespace Finanzmanager.Xml
{
    public class XmlLanguageReader : IXmlLanguageReader, IDisposable
    {
        private bool disposedValue;


        #region Eigenschaften

        /// <summary>
        /// Must be set before reading; an empty string makes both readers return null without
        /// loading anything.
        /// </summary>
        public string SourceFile { get; set; }

        public string DefaultLanguage
        {
            get
            {
                // Only the first two letters of the culture name count, lowercased: de-AT or de-CH
                // give de-DE, while any other language, e.g. fr-FR, gives en-US.
                if (CultureInfo.InstalledUICulture.Name.Substring(0, 2).ToLower() == "de")
                {
                    return "de-DE";
                }
                else
                {
                    return "en-US";
                }
            }
        }

        #endregion


        #region Functions

        /// <summary>
        /// Gets all tags with the system language
        /// </summary>
        /// <returns></returns>
        public Dictionary<string, Dictionary<string, string>> GetTranslatedDictionaryFromXML()
        {
            // Errors from the language overload, including its wrapped file errors, are rethrown
            // to the caller.
            try
            {
                return GetTranslatedDictionaryFromXML(DefaultLanguage);
            }
            catch (Exception ex)
            {
                throw ex;
            }
        }

        /// <summary>
        /// Gets all tags for the given language
        /// </summary>
        /// <param name="language">Example: de-DE; En-US</param>
        /// <returns></returns>
        public Dictionary<string, Dictionary<string, string>> GetTranslatedDictionaryFromXML(string language)
        {
            XmlDocument doc = new XmlDocument();
            XmlElement el;
            if (SourceFile == "")
            {
                return null;
            }

            Dictionary<string, Dictionary<string, string>> dic_View = new Dictionary<string, Dictionary<string, string>>();

            string tmpValue = string.Empty;
            string tmpViewName = string.Empty;
            try
            {
                doc.Load(SourceFile);
                // Without a language root element el stays null, so the SelectNodes call below
                // throws and ends in the wrapped exception.
                el = (XmlElement)doc.SelectSingleNode("language"); //selecting the root element language


                //iterate through the 'Region' tags
                foreach (XmlElement xnViewList in el.SelectNodes("Region"))
                {
                    // Each child of a Region counts as one translatable tag; the foreach casts
                    // every child node to XmlElement, so a comment or text node here throws.
                    foreach (XmlElement xnTag in xnViewList.ChildNodes)
                    {
                        // Reset per tag so a tag lacking the requested language stores an empty
                        // string instead of the previous tag's text.
                        tmpValue = string.Empty;
                        //iterate through the 'de or en' tags
                        foreach (XmlElement xnTextValue in xnTag.ChildNodes)
                        {
                            // Case-insensitive name match, so de-DE matches a DE-de child; the
                            // break makes the first matching child win.
                            if (language.ToLower() == xnTextValue.Name.ToLower())
                            {
                                //get text value concering the configured language
                                tmpValue = xnTextValue.InnerText.Trim();
                                break;
                            }
                        }

                        // Regions sharing a Name merge into one inner dictionary, and a repeated
                        // tag name overwrites the earlier value, so the last occurrence in
                        // document order wins.
                        if (dic_View.ContainsKey(xnViewList.GetAttribute("Name").ToString()))
                        {
                            //view exists
                            if (dic_View[xnViewList.GetAttribute("Name").ToString()].ContainsKey(xnTag.Name))
                            {
                                //tag exists
                                dic_View[xnViewList.GetAttribute("Name").ToString()][xnTag.Name] = tmpValue;
                                continue;
                            }
                            else
                            {
                                dic_View[xnViewList.GetAttribute("Name").ToString()].Add(xnTag.Name, tmpValue);
                                continue;
                            }
                        }
                        else
                        {
                            dic_View.Add(xnViewList.GetAttribute("Name").ToString(), new Dictionary<string, string> { { xnTag.Name, tmpValue } });
                            continue;
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // Only the caught exception's message is kept, prefixed with the file path.
                throw new Exception(string.Format("Error - {0}: {1}", SourceFile, ex.Message));
            }

            // Raised only after a successful parse; an empty SourceFile or a thrown error skips
            // it.
            if (ReadCompleted != null)
            {
                ReadCompleted(this, new EventArgs());
            }

            return dic_View;
        }



        /// <summary>
        /// Lists all containing Languages. Example: en-US; de-DE
        /// </summary>
        /// <returns></returns>
        public List<string> GetContainingLanguages()
        {
            XmlDocument doc = new XmlDocument();
            XmlElement el;
            List<string> containingLanguages = new List<string>();
            if (SourceFile == "")
            {
                return null;
            }

            try
            {
                doc.Load(SourceFile);
                el = (XmlElement)doc.SelectSingleNode("language"); //selecting the root element language

                //iterate through the 'Contains' tags
                foreach (XmlElement xnViewList in el.SelectNodes("Contains"))
                {
                    //iterate through sub elements 'Value'
                    foreach (XmlElement xnChilds in xnViewList.ChildNodes)
                    {
                        // Each child of a Contains element needs a Value attribute, else this
                        // throws and is wrapped; entries keep document order and duplicates stay.
                        containingLanguages.Add(xnChilds.Attributes["Value"].Value); //get text value and add to list
                    }
                }

                return containingLanguages;

            }
            catch (Exception ex)
            {
                throw new Exception(string.Format("Error - {0}: {1}", SourceFile, ex.Message));
            }

        }

        #endregion

        #region IDisposable Support

        protected virtual void Dispose(bool disposing)
        {
            // Only sets the flag once; repeated calls do nothing further.
            if (!disposedValue)
            {
                disposedValue = true;
            }
        }

        public void Dispose()
        {
            Dispose(true);
        }
        #endregion
        #region Events

        public event EventHandler ReadCompleted;

        #endregion
    }
}
