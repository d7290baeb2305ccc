using System;
using System.Collections.Generic;
using System.Linq;
using System.Globalization;
using System.Windows;
using System.Windows.Controls;
using Finanzmanager.Model;
using Finanzmanager.Repositories;
using System.Xml.Linq;
using DevExpress.Xpf.Grid;
using Microsoft.Practices.Unity;
using System.IO;

namespace Finanzmanager.Controller
{
    public class AutoCompleteFilterEditor : IDisposable
    {
        public AutoCompleteFilterEditor()
        {

        }

        #region Dependency Injections
        [Microsoft.Practices.Unity.Dependency]
        public Microsoft.Practices.Unity.IUnityContainer IUContainer { get; set; }
        #endregion

        #region Private Properties
        /// <summary>
        /// Get the default size of the auto complete editor window
        /// </summary>
        private Size DefaultWindowSize
        {
            get
            {
                return new Size(400, 200);
            }
        }

        /// <summary>
        /// Get the current used user from program info
        /// </summary>
        private User CurrentUser
        {
            get
            {
                return IUContainer.Resolve<ProgramInfo>().CurrentUser;
            }
        }
        #endregion

        /// <summary>
        /// Get the auto complete layout file, if current active user has an own layout file, it was used
        /// </summary>
        public string AutoCompleteDataGridLayoutFile
        {
            get
            {
                // Resolves under the roaming APPDATA folder, and this folder is never created
                // here, so file operations fail if it is missing.
                string localAppDataFolder = System.IO.Path.Combine((System.Environment.GetEnvironmentVariable("APPDATA")), "SybeTro");
                // With no user or an ID of zero or less the prefix is empty, giving
                // "-AutoCompleteDataGridLayout.ms", shared by all such sessions; user 7 gets
                // "7-AutoCompleteDataGridLayout.ms".
                string file = System.IO.Path.Combine(localAppDataFolder, GetCurrentUserIdentification() + "-AutoCompleteDataGridLayout.ms");

                try
                {
                    // Seeds a per-user file from the shared base layout only once; an existing
                    // user file is never overwritten. This runs on every property read, so each
                    // method below may trigger the copy.
                    if (File.Exists(System.IO.Path.Combine(localAppDataFolder, "AutoCompleteDataGridLayout.ms")) && !File.Exists(file))
                    {
                        // make a copy from base auto complete layout file for the current user
                        File.Copy(System.IO.Path.Combine(localAppDataFolder, "AutoCompleteDataGridLayout.ms"), file);
                    }
                }
                catch (Exception)
                {
                    // do nothing
                    // the layout file will overwritten when the editor stores the layout
                }

                return file;
            }
        }

        /// <summary>
        /// Get the current used filter criteria from auto complete layout file
        /// </summary>
        public string GetCurrentFilterCriteria()
        {
            try
            {
                if (File.Exists(AutoCompleteDataGridLayoutFile))
                {
                    // read the current used filter string
                    try
                    {
                        // Only top-level property elements whose value attribute is "GridControl"
                        // are searched, and the first FilterString child found wins.
                        foreach (XElement property in XDocument.Load(AutoCompleteDataGridLayoutFile).Root.Elements("property"))
                        {
                            if (property.HasAttributes && property.Attribute("value") != null && string.Equals(property.Attribute("value").Value, "GridControl"))
                            {
                                foreach (XElement subProperty in property.Elements("property"))
                                {
                                    if (subProperty.HasAttributes && subProperty.Attribute("name") != null && string.Equals(subProperty.Attribute("name").Value, "FilterString"))
                                    {
                                        return !string.IsNullOrEmpty(subProperty.Value) ? subProperty.Value : string.Empty;
                                    }
                                }
                            }
                        }

                        return string.Empty;
                    }
                    catch (Exception)
                    {
                        // A missing or malformed layout file yields an empty filter instead of
                        // reaching the global handler.
                        return string.Empty;
                    }
                }
                else
                {
                    return string.Empty;
                }
            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(ex, true);
                return string.Empty;
            }
        }

        /// <summary>
        /// Save the on the editor modified layout to the user local layout database file
        /// and so the users settings could persisted between editor open/close.
        /// Note: Needs to make sure that the auto complete editor uses the same grid than
        ///       the auto complete combobox to work
        /// </summary>
        /// <param name="DataGrid">the grid control from auto complete report</param>
        public bool SaveAutoCompleteDataGridLayout(GridControl DataGrid)
        {
            // A null grid reports failure without touching the file.
            if (DataGrid == null) return false;

            try
            {
                FileStream FileStream = null;

                if (File.Exists(AutoCompleteDataGridLayoutFile))
                {
                    // Truncate empties the existing file first, which also drops the WindowSizeW
                    // and WindowSizeH attributes, so the window size must be saved again after the
                    // layout.
                    FileStream = new FileStream(AutoCompleteDataGridLayoutFile, FileMode.Truncate, FileAccess.Write, FileShare.Read);
                }
                else
                {
                    // CreateNew throws if the file appears between the existence check and this
                    // call; the exception goes to the global handler and false is returned.
                    FileStream = new FileStream(AutoCompleteDataGridLayoutFile, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.ReadWrite);
                }

                MemoryStream LayoutStream = new MemoryStream();
                DataGrid.SaveLayoutToStream(LayoutStream);
                LayoutStream.WriteTo(FileStream);
                // The file stream is closed only on success; if saving the layout throws, the
                // handle stays open until finalization.
                FileStream.Close();
                return true;
            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(ex, true);
                return false;
            }
        }

        /// <summary>
        /// Apply the stored auto complete layout to the given grid
        /// </summary>
        /// <param name="DataGrid">the grid control, normally from a popup editor (AutoFilterCloudTextBox)</param>
        public void ApplyAutoCompleteDataGridLayout(GridControl DataGrid)
        {
            try
            {
                if (File.Exists(AutoCompleteDataGridLayoutFile))
                {
                    FileStream FileStream = new FileStream(AutoCompleteDataGridLayoutFile, FileMode.Open, FileAccess.Read, FileShare.Read);
                    MemoryStream LayoutStream = new MemoryStream();
                    FileStream.CopyTo(LayoutStream);
                    // Rewinds after the copy; without it the grid would read from the end of the
                    // stream and restore nothing.
                    LayoutStream.Position = 0;
                    DataGrid.RestoreLayoutFromStream(LayoutStream);
                    FileStream.Close();
                }
            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(ex, true);
            }
        }

        /// <summary>
        /// Get the current window size from auto complete layout database file
        /// </summary>
        public Size GetAutoCompleteWindowSize()
        {
            try
            {
                if (File.Exists(AutoCompleteDataGridLayoutFile))
                {         
                    // read current user settings
                    try
                    {
                        // Starts from the 400 by 200 default so a missing attribute keeps its
                        // default dimension, e.g. only WindowSizeW="600" gives 600 by 200.
                        Size TempWindowsSize = DefaultWindowSize;
                        XDocument LayoutData = XDocument.Load(AutoCompleteDataGridLayoutFile);

                        if (LayoutData.Root.Attribute("WindowSizeW") != null)
                        {
                            // Invariant culture matches how the XML attribute stores the double,
                            // so "612.5" parses the same under a German locale.
                            TempWindowsSize.Width = double.Parse(LayoutData.Root.Attribute("WindowSizeW").Value, CultureInfo.InvariantCulture);
                        }

                        if (LayoutData.Root.Attribute("WindowSizeH") != null)
                        {
                            TempWindowsSize.Height = double.Parse(LayoutData.Root.Attribute("WindowSizeH").Value, CultureInfo.InvariantCulture);
                        }

                        return TempWindowsSize;
                    }
                    catch (Exception)
                    {
                        // Rethrown parse or load errors reach the outer handler, which reports
                        // them and returns the default size.
                        throw;
                    }

                }
                else
                {
                    return DefaultWindowSize;
                }
            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(ex, true);
                return DefaultWindowSize;
            }
        }

        /// <summary>
        /// Save the current size of auto complete editor window to layout database file
        /// </summary>
        public void SaveAutoCompleteWindowSize(double Width = -1, double Height = -1)
        {
            try
            {
                // if there is no layout file, exit the function because we have nothing to merge, the file is created in SaveAutoCompleteDataGridLayout
                if (!File.Exists(AutoCompleteDataGridLayoutFile)) return;

                // store size in database xml file
                try
                {
                    XDocument LayoutData = XDocument.Load(AutoCompleteDataGridLayoutFile);

                    // Zero or negative values, including the -1 default, mean that dimension is
                    // left unchanged.
                    if (Width > 0)
                    {
                        if (LayoutData.Root.Attribute("WindowSizeW") == null)
                        {
                            // The placeholder 0 is overwritten right away; it only creates the
                            // attribute so SetValue has a target.
                            LayoutData.Root.Add(new XAttribute("WindowSizeW", 0));
                        }

                        LayoutData.Root.Attribute("WindowSizeW").SetValue(Width);
                        // Saving after each dimension means a failure on the height still keeps
                        // the width already written.
                        LayoutData.Save(AutoCompleteDataGridLayoutFile);
                    }

                    if (Height > 0)
                    {
                        if (LayoutData.Root.Attribute("WindowSizeH") == null)
                        {
                            LayoutData.Root.Add(new XAttribute("WindowSizeH", 0));
                        }

                        LayoutData.Root.Attribute("WindowSizeH").SetValue(Height);
                        LayoutData.Save(AutoCompleteDataGridLayoutFile);
                    }
                }
                catch (Exception)
                {
                    // do nothing
                    // XElement can be not accessible if the autocomplete file layout not exists, this can occur on first program starts, window size event handler changed
                }

            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(ex, true);
            }
        }

        private string GetCurrentUserIdentification()
        {
            // An ID of zero or less counts as no user, so the layout file falls back to the
            // unprefixed shared name pattern.
            if (CurrentUser != null && CurrentUser.ID > 0)
            {
                return CurrentUser.ID.ToString();
            }
            else
            {
                return string.Empty;
            }
        }

        #region IDisposable Support
        private bool disposedValue = false;

        /// <summary>
        /// Holds no resources; only marks the instance as disposed, and later calls are no-ops.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {

            }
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
