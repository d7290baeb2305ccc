/*
 * Static helpers used across the application, not one workflow: display formatting for the
 * currency symbol and month names, process control for restarting and opening URLs, a recursive
 * directory copy, a check whether a booking matches one in a list by comparing custom hash codes,
 * case-insensitive replacement, exception wrapping and a two-level category lookup. The methods
 * are independent of one another, except that CopyDirectory calls itself for subfolders. The
 * shared state is the public static version field and the settable split-booking label, and any
 * caller can overwrite either.
 */
using Finanzmanager.Model;
using Finanzmanager.Model.Base;
using Finanzmanager.ViewModel;
using Finanzmanager.ViewModel.Control;
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows;
using System.Windows.Markup;

namespace Finanzmanager.Classes.Functions
{
    public static class Common
    {
        #region Regex Const
        public const string DatenbankPwZeichen = @"[';§\$\^°µ~\|#€]";
        public const string BenutzerPwZeichen = @"['§°\^´`]";
        #endregion

        #region Webclient Const
        public const string UpdateVersionFile = "https://www.vendor.example/downloads/finanzmanager/newest/Version.xml";
        public const string UpdateCounterFile = "https://www.vendor.example/downloads/finanzmanager/updatecounter.php";
        public const string WebApplicationUrl = "https://www.mobile.vendor.example/";
        public const string WebLicenseUrl = "https://www.vendor.example/license/";
        public const string WebAppExpectedSyncVersion = "4.0.1.0";
        #endregion

        #region Variables
        public static System.Version CurrentDatabaseVersion = new System.Version(6,7,0,0); 
        #endregion

        #region Properties
        public static string CurrencySigns
        {
            get
            {
                // Passing false for useUserOverride yields the culture's default symbol and
                // ignores any symbol customized in the user's regional settings.
                string currency = new CultureInfo(System.Globalization.CultureInfo.CurrentCulture.Name, false).NumberFormat.CurrencySymbol;

                // The spaces let callers put the symbol straight between an amount and text, e.g.
                // "€" becomes " € ".
                return string.Format(" {0} ", currency);
            }
        }
        #endregion

        /// <summary>
        /// Get localized month name
        /// </summary>
        public static string GetMonthName(byte Number)
        {
            // Only the month is formatted, so the year does not matter; a Number outside 1 to 12
            // makes the constructor throw ArgumentOutOfRangeException. Under de-DE, 3 gives
            // "März".
            DateTime date = new DateTime(2010, Number, 1);

            return string.Format("{0:MMMM}", date);
        }
        /// <summary>
        /// Get localized short month name
        /// </summary>
        public static string GetShortMonthName(byte Number)
        {
            DateTime date = new DateTime(2010, Number, 1);

            return string.Format("{0:MMM}", date);
        }

        #region SplitEntry Labels
        /// <summary>
        /// Split booking entry datagrid label
        /// </summary>
        public static string SplitBookingCategoryLabel { get; set; }
        #endregion

        /// <summary>
        /// Restart Finanzmanager
        /// </summary>
        public static void RestartApplication()
        {
            // cmd waits about three seconds and then starts the main assembly's path, quoted to
            // allow spaces, so this process has time to end before the new instance starts.
            string args = string.Format("/c timeout 3 && \"{0}\"", System.Windows.Application.ResourceAssembly.Location);
            System.Diagnostics.ProcessStartInfo startInfo = new ProcessStartInfo()
            {
                Arguments = args,
                FileName = "cmd",
                WindowStyle = ProcessWindowStyle.Hidden
            };
            System.Diagnostics.Process.Start(startInfo);
            // Ends the current process right away with code 0; the hidden cmd relaunches the
            // application on its own.
            Environment.Exit(0);
        }
        /// <summary>
        /// Copy source with all directories and files to destination
        /// </summary>
        public static bool CopyDirectory(string Source, string Destination)
        {
            // The catch only rethrows, so the method returns true or the exception reaches the
            // caller. The Destination folder itself must already exist, because files are copied
            // into it before any folder is created.
            try
            {
                //Copy Files
                foreach (var FilesInDirectory in new DirectoryInfo(Source).GetFiles())
                {
                    File.Copy(FilesInDirectory.FullName, Path.Combine(Destination, FilesInDirectory.Name), true);

                    if (!File.Exists(Path.Combine(Destination, FilesInDirectory.Name)))
                        throw new Exception(string.Format("File '{0}' not copied!", Path.Combine(Destination, FilesInDirectory.Name)));
                }

                //Copy SubDirectories
                foreach (var DirectoriesInDirectory in new DirectoryInfo(Source).GetDirectories())
                {
                    // Each subfolder is created on demand and then filled by a recursive call, so
                    // the tree is copied depth-first.
                    if(!Directory.Exists(Path.Combine(Destination, DirectoriesInDirectory.Name)))
                        Directory.CreateDirectory(Path.Combine(Destination, DirectoriesInDirectory.Name));

                    if (!Directory.Exists(Path.Combine(Destination, DirectoriesInDirectory.Name)))
                        throw new Exception(string.Format("Directory '{0}' not created!", DirectoriesInDirectory.FullName));

                    if (!CopyDirectory(DirectoriesInDirectory.FullName, Path.Combine(Destination, DirectoriesInDirectory.Name)))
                        return false;
                }

                return true;
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Open a website
        /// </summary>
        public static void OpenUrl(string Url)
        {
            // With shell execution, the URL given as the file name is opened by its registered
            // handler, such as the default browser.
            Process process = new Process()
            {
                StartInfo = new ProcessStartInfo()
                {
                    FileName = Url
                }
            };
            process.Start();
        }

        #region Import/AutoComplete
        /// <summary>
        /// Control if booking is in current bookings defined by properties Purpose,CategoryFullName, BankAccountName
        /// </summary>
        public static bool IsInAutoCompleteList(Booking Booking, List<Booking> CurrentObjects)
        {
            try
            {
                // A missing booking or list, or an empty list, counts as not found; exceptions
                // while hashing are swallowed and also give false.
                if (Booking == null || CurrentObjects == null || CurrentObjects.Count() <= 0)
                    return false;

                // Two stages: candidates must share the Purpose hash, and then the combined hash
                // over category name and ID plus account name and ID must match too.
                List<string> properties = new List<string> { "Category.FullName" , "Category.ID" , "BankAccount.Name", "BankAccount.ID" };
                double hashPurpose = Booking.GetCustomHashCode("Purpose", true);
                double hashObject = Booking.GetCustomHashCode(properties, true);

                foreach (var booking in CurrentObjects.FindAll(lcBooking => hashPurpose.Equals(lcBooking.GetCustomHashCode("Purpose", true))))
                {
                    if (hashObject.Equals(booking.GetCustomHashCode(properties, true)))
                        return true;
                }
            }
            catch (Exception)
            {
            }

            return false;
        }
        #endregion

        #region Replace
        /// <summary>
        /// Replace text ignoring case
        /// </summary>
        public static string ReplaceString(this string Text, string ValueToReplace, string ReplaceValue)
        {
            // ValueToReplace is used unescaped as a regex pattern, so characters such as '.' keep
            // their regex meaning. Example: "MIETE Mai".ReplaceString("miete", "Rent") gives "Rent
            // Mai".
            return Regex.Replace(Text, "(" + ValueToReplace + ")", ReplaceValue, RegexOptions.IgnoreCase);
        }
        #endregion

        #region Exceptions
        /// <summary>
        /// Create new exception with a custom message prepended
        /// </summary>
        public static Exception CreateNewException(string CustomMessage, Exception e)
        {
            // The message is CustomMessage, a line break, then e.Message; the inner exception is
            // e's own inner exception if it has one, otherwise e itself.
            return new Exception(string.Format("{0}{1}{2}", CustomMessage, Environment.NewLine, e.Message), e.InnerException == null ? e : e.InnerException);
        }
        #endregion

        #region Find
        /// <summary>
        /// Find a category by ID
        /// </summary>
        public static Category FindCategory(int ToFindID, List<Category> FindList)
        {
            try
            {
                // Searches only two levels, top-level categories and their direct children, in
                // list order, and the first match wins. A deeper ID, a missing ID or an exception
                // such as a null list returns null.
                foreach (var lc_Categorie in FindList)
                {
                    if (lc_Categorie.ID == ToFindID)
                        return lc_Categorie;

                    if (lc_Categorie.Children.Count > 0)
                    {
                        foreach (var lc_CategorieSub in lc_Categorie.Children)
                        {
                            if (lc_CategorieSub.ID == ToFindID)
                                return lc_CategorieSub;
                        }
                    }
                }

                return null;
            }
            catch (Exception)
            {
                return null;
            }
        }
        #endregion
    }
}
