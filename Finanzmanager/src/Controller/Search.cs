/*
 * Runs a keyword search over the bookings of one or more users on a BackgroundWorker and reports
 * the hits through SearchCompleted. RunSearch stores the options in Parameter and starts the
 * worker. BGW_DoWork then collects the users, loads each user's bookings in the date range and
 * narrows them by category and bank account. It reads the selected property paths by reflection,
 * tests them against the keyword as a regular expression, and also checks split entries. Hits go
 * into the shared FoundBookings list, which BGW_RunWorkerCompleted hands to subscribers.
 * IUContainer must be injected before a search runs, because every helper resolves its services
 * from it.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using System.Reflection;

using Microsoft.Practices.Unity;

using Finanzmanager.DataAccess;
using Finanzmanager.Contracts.Xml;
using Finanzmanager.Repositories;
using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes;
using Finanzmanager.Utilities;

using Finanzmanager.Model;

namespace Finanzmanager.Controller
{
    public class Search
    {
        /// <summary>
        /// Subscribers receive the FoundBookings list wrapped in the event arguments, so they see
        /// the same list instance that the next search clears and refills.
        /// </summary>
        public delegate void SearchCompletedEventHandler(object sender, Finanzmanager.CustomTypes.EventArgs e);
        /// <summary>
        /// Eventhandler, wird bei Beendigung der Suche ausgelöst
        /// </summary>
        public event SearchCompletedEventHandler SearchCompleted;
        /// <summary>
        /// Unity Container
        /// </summary>
        [Dependency]
        public IUnityContainer IUContainer { get; set; }
        /// <summary>
        /// Suchparameter
        /// </summary>
        public CustomTypes.SearchOptions Parameter { get; private set; }
        /// <summary>
        /// Ist der Worker beschäftigt
        /// </summary>
        public Boolean IsBusy { get { return (BGW != null && BGW.IsBusy); } }
        /// <summary>
        /// Worker
        /// </summary>
        private System.ComponentModel.BackgroundWorker BGW { get; }
        /// <summary>
        /// Liste der Buchungen die bei der Suche Gefunden worden sind
        /// </summary>
        private List<Booking> FoundBookings { get; set; }

        #region Construtor, Destructor
        /// <summary>
        /// Konstruktor
        /// </summary>
        public Search()
            : base()
        {
            // The worker is created once per instance. Every run therefore goes through BGW_DoWork
            // on a pool thread and then BGW_RunWorkerCompleted.
            BGW = new System.ComponentModel.BackgroundWorker { WorkerSupportsCancellation = true };
            BGW.DoWork += new System.ComponentModel.DoWorkEventHandler(BGW_DoWork);
            BGW.RunWorkerCompleted += new System.ComponentModel.RunWorkerCompletedEventHandler(BGW_RunWorkerCompleted);

            // Created once and reused, so callers never see a null list, even before the first
            // search has finished.
            FoundBookings = new List<Booking>();
        }
        #endregion

        #region Functions
        /// <summary>
        /// Starten der Suche
        /// </summary>
        /// <param name="SearchParameter">Suchparameter, aktuell wird Keyword und Datum ausgewertet</param>
        public void RunSearch(CustomTypes.SearchOptions SearchParameter)
        {
            try
            {
                // A request made while a search is still running is dropped silently, and
                // Parameter keeps the options of the running search.
                if (BGW.IsBusy) { return; }

                // A null argument throws here, before the worker starts, so the catch below
                // reports it and no search runs.
                Parameter = SearchParameter ?? throw new NullReferenceException("Parameter not set!");

                BGW.RunWorkerAsync();
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Exclamation);
                // Errors are shown to the user first and then passed to the global handler. No
                // SearchCompleted is raised for a search that never started.
                App.GlobalExceptionHandler(Finanzmanager.Classes.Functions.Common.CreateNewException("Class [Controller.Search] Sub [RunSearch]", ex), true);
            }
        }
        #endregion

        #region Events

        private void BGW_DoWork(object sender, System.ComponentModel.DoWorkEventArgs e)
        {
            try
            {
                #region Time
                System.Diagnostics.Stopwatch ResolveTime = new System.Diagnostics.Stopwatch();
                ResolveTime.Start();
                #endregion

                #region Paramters
                // The list is emptied at the start of every run, so the results of consecutive
                // searches never mix.
                FoundBookings.Clear();
                // The property paths are built once per run and shared by every booking and split
                // entry checked below.
                List<String> ConsiderPropertynames = GetConsiderPropertyNames();
                #endregion

                #region Incoming data
                // The current user is always included and comes last, so that user's hits end up
                // at the end of FoundBookings.
                List<User> QueryUser = GetToIncludeUser(Parameter.IncludeAllAllowedUser);
                foreach (User QUser in QueryUser)
                {
                    List<Booking> QBookings = GetBookingsOfUser(QUser);

                    #region Filter Parameters
                    // An empty category filter means all categories pass. Once the filter is set,
                    // bookings without a category are dropped.
                    if (Parameter.ConsiderCategories.Count > 0)
                    {
                        QBookings = QBookings.FindAll(lBooking => lBooking.Category != null && Parameter.ConsiderCategories.Contains(lBooking.Category.ID));
                    }

                    // Works the same way as the category filter: an empty list keeps everything,
                    // and bookings without a bank account fail a non-empty filter.
                    if (Parameter.ConsiderBankAccounts.Count > 0)
                    {
                        QBookings = QBookings.FindAll(lBooking => lBooking.BankAccount != null && Parameter.ConsiderBankAccounts.Contains(lBooking.BankAccount.ID));
                    }
                    #endregion

                    #region Find the Bookings
                    List<Int32> MatchIds = new List<Int32>();

                    Parallel.ForEach(QBookings, lBooking =>
                    {
                        // Here true means no match. It switches to false at the first property
                        // path whose value matches the keyword.
                        Boolean decision = true;
                        try
                        {
                            foreach (String Name in ConsiderPropertynames)
                            {
                                // A path such as "Category.FullName" is resolved step by step. A
                                // missing link yields null, and null never matches.
                                var PropertyValue = GetPropertyValue(lBooking, Name);
                                if (IsPropertyValueMatching(PropertyValue))
                                {
                                    decision = false;
                                    break;
                                }
                            }
                        }
                        catch (Exception) { }

                        if (!decision)
                        {
                            if (!MatchIds.Contains(lBooking.ID)) { lock(MatchIds) { MatchIds.Add(lBooking.ID); } }
                        }
                    });


                    //Auch nach Splitbuchungen suchen
                    Parallel.ForEach(QBookings.FindAll(Booking => Booking.IsSplitBooking), lBooking =>
                    {
                        // Only split bookings are checked here, against the same property paths
                        // read from each of their split entries instead of the booking itself.
                        Boolean decision = true;
                        try
                        {
                            foreach (SplitBookingEntry QBSplit in lBooking.SplitEntries)
                            {
                                foreach (String PropertyName in ConsiderPropertynames)
                                {
                                    var PropertyValue = GetPropertyValue(QBSplit, PropertyName);
                                    if (IsPropertyValueMatching(PropertyValue))
                                    {
                                        decision = false;
                                        break;
                                    }
                                }
                            }
                        }
                        catch (Exception) { }

                        if (!decision)
                        {
                            lock (MatchIds) { MatchIds.Add(lBooking.ID); }
                        }
                    });
                    #endregion

                    #region Add Bookings

                    // Hits are appended per user, newest first. Across several users the list is
                    // grouped by user rather than sorted by date overall.
                    QBookings.Where(lBooking => MatchIds.Contains(lBooking.ID)).OrderByDescending(lBooking => lBooking.Date).ForEach(lBooking => FoundBookings.Add(lBooking));

                    #endregion
                }
                // Result only records success. BGW_RunWorkerCompleted does not read it.
                e.Result = true;
                

                ResolveTime.Stop();
                
                #endregion
            }
            catch (Exception)
            {
                // Any failure ends the run early. FoundBookings then holds whatever had been
                // collected up to that point.
                e.Result = false;
            }
        }

        private void BGW_RunWorkerCompleted(object sender, System.ComponentModel.RunWorkerCompletedEventArgs e)
        {
            // Raised after both successful and failed runs, always passing FoundBookings.
            SearchCompleted?.Invoke(this, new CustomTypes.EventArgs(FoundBookings));
        }


        #endregion

        #region Helper

        /// <summary>
        /// Turns one resolved value into text and tests it against the keyword. Null values never
        /// match. Collection markers from GetPropertyValue are expanded element by element.
        /// </summary>
        private Boolean IsPropertyValueMatching(Object PropertyValue)
        {
            Boolean result = false;

            if (PropertyValue == null) { return result; }

            // This Hashtable is the marker GetPropertyValue returns for collections. "Source"
            // holds the collection and "SubKey" holds the property to read from each item.
            if (PropertyValue is System.Collections.Hashtable && ((System.Collections.Hashtable)PropertyValue).ContainsKey("Function") && ((System.Collections.Hashtable)PropertyValue)["Function"].ToString() == "GetPropertyValue")
            {
                Object TmpSource = ((System.Collections.Hashtable)PropertyValue)["Source"];

                foreach (Object tObj in (System.Collections.ICollection)TmpSource)
                {
                    Object tmpPropertyValue = GetPropertyValue(tObj, ((System.Collections.Hashtable)PropertyValue)["SubKey"].ToString(), null);
                    // Recursion lets each item's value go through the same null, numeric and text
                    // rules. The first matching item ends the search with true.
                    if (IsPropertyValueMatching(tmpPropertyValue)) { return true; }
                }
            }
            else
            {
                if (Finanzmanager.Utilities.Common.IsNumeric(PropertyValue))
                {
                    // Numbers are formatted with two decimals in the current culture before
                    // matching. For example, 12.5 becomes "12.50", or "12,50" where a comma is the
                    // decimal separator.
                    if (IsMatch(String.Format("{0:0.00}", PropertyValue), Parameter.KeywordInternal))
                    {
                        return true;
                    }
                }
                else
                {
                    // Everything else, including dates, is matched through its ToString text, so
                    // the culture's date format decides what a keyword can hit.
                    if (IsMatch(PropertyValue.ToString(), Parameter.KeywordInternal))
                    {
                        return true;
                    }
                }
            }

            return result;
        }

        /// <summary>
        /// Liefert die zu berücksichtigenen Benutzer
        /// </summary>
        /// <param name="IncludeAllAllowed">Wenn true, werden alle Benutzer die freigegebene Daten haben eingebunden</param>
        /// <returns>Liste der zu berücksichtigenen Benutzer</returns>
        private List<User> GetToIncludeUser(Boolean IncludeAllAllowed)
        {
            ProgramInfo ProgramInfo = IUContainer.Resolve<ProgramInfo>();

            List<User> QueryUser = new List<User>();

            if (IncludeAllAllowed) { QueryUser.AddRange(ProgramInfo.ProgramUser.FindAll(item => !item.HideMyData && !item.ID.Equals(ProgramInfo.CurrentUser.ID)).ToList()); }

            QueryUser.Add(ProgramInfo.CurrentUser);

            return QueryUser;
        }

        /// <summary>
        /// Liefert die Buchungen eines Benutzers
        /// </summary>
        /// <param name="User">Der zu berücksichtigenden Benutzer</param>
        /// <returns>Die Buchungen des Benutzers</returns>
        private List<Booking> GetBookingsOfUser(User User)
        {
            ProgramInfo ProgramInfo = IUContainer.Resolve<ProgramInfo>();
            Repositories.ProgramSetting ProgramSetting = IUContainer.Resolve<Repositories.ProgramSetting>();
            Main Main = IUContainer.Resolve<Main>();

            List<Booking> Bookings = new List<Booking>(Main.Booking.GetAll(User, false, false));

            #region Time
            if (!Parameter.IgnoreFormUntil)
            {
                // Both bounds are inclusive and compared as OLE automation dates, so the time of
                // day counts as well. IgnoreFormUntil skips the date filter entirely.
                Bookings = Bookings.FindAll(lBooking => lBooking.Date.ToOADate() >= Parameter.From.ToOADate() && lBooking.Date.ToOADate() <= Parameter.Until.ToOADate());
            }
            #endregion

            // Every loaded booking gets the current booking colours and translated kind names
            // before it is searched or returned.
            Bookings.ForEach(lBooking => { lBooking.BookingColors = ProgramSetting.BookingColors; lBooking.TranslatedKinds = ProgramInfo.TranslatedBookingKinds; });


            return Bookings;
        }

        /// <summary>
        /// Vergleich ob der eingegeben Wert in dem übergebenen Text vorhanden ist
        /// </summary>
        /// <param name="Text">Zu vergleichenden Text</param>
        /// <param name="MatchValue">Der zu erhaltene Wert</param>
        /// <param name="IgnoreCase">Wenn Wahr, wird die Groß-/Kleinschreibung ignoriert</param>
        /// <returns>Wahr, wenn der in Text vorhandenen der MatchValue ist</returns>
        private Boolean IsMatch(String Text, String MatchValue, Boolean IgnoreCase = true)
        {
            RegexOptions TmpOptions = (IgnoreCase ? RegexOptions.IgnoreCase : RegexOptions.None);
            // MatchValue is used as a regular expression pattern, not as plain text. It matches
            // anywhere in Text unless the pattern is anchored, and an invalid pattern throws
            // ArgumentException.
            return Regex.IsMatch(Text, MatchValue, TmpOptions);
        }

        /// <summary>
        /// Konvertiert Suchzeichen ? und * zu ihren entsprechenden Regex-Zeichen
        /// </summary>
        private string ConvertWildcardToRegex(string wildcard)
        {
            // Replace:
            //   * with .*
            //   ? with .
            return Regex.Replace(wildcard, @"(?<![\p{L}\d])\*(?![\p{L}\d])", ".*").Replace("?", ".");
        }

        /// <summary>
        /// Liefert die Namen der Eigenschaften die beim Suchen berücksichigt werden müssen
        /// </summary>
        /// <returns>Liste der zu berücksichten Eigenschaften</returns>
        private List<String> GetConsiderPropertyNames()
        {
            // The order of this list sets the order in which paths are tested. Testing stops at
            // the first match, so later paths are not read for that booking.
            List<String> NamesProperties = new List<string>();

            if (Parameter.IncludeAmount) { NamesProperties.Add("Amount"); }
            if (Parameter.IncludeCategory) { NamesProperties.Add("Category.FullName"); }
            if (Parameter.IncludeDate) { NamesProperties.Add("Date"); }
            if (Parameter.IncludeKind) { NamesProperties.Add("KindTranslated"); }
            if (Parameter.IncludeNotice) { NamesProperties.Add("Notice"); }
            if (Parameter.IncludePurpose) { NamesProperties.Add("Purpose"); }

            if (Parameter.IncludeBankAccount) { NamesProperties.Add("BankAccount.Name"); }

            // Tags is read as a collection, so GetPropertyValue returns a marker and "Name" is
            // then read from each tag.
            if (Parameter.IncludeTags) { NamesProperties.Add("Tags.Name"); }
            
            return NamesProperties;
        }

        /// <summary>
        /// Liefert den Wert des angegeben Parameter
        /// </summary>
        /// <param name="Obj">Das zu überprüfende Object</param>
        /// <param name="Name">Der zu überprüfende Wert, Unterwerte bitte mit "." Anhängen</param>
        /// <param name="DefaultValue">Standartwert, wird zurückgegeben, wenn der Parameter nicht gefunden wird</param>
        /// <returns>Wert des Parameters, oder DefaultValue</returns>
        private object GetPropertyValue(Object Obj, String Name, Object DefaultValue = null)
        {
            // Walks the path one segment at a time. For "Category.FullName" it reads Category from
            // the booking and then FullName from that category.
            foreach (String tName in Name.Split('.'))
            {
                if (Obj == null) { return (DefaultValue ?? null); }

                Type type = Obj.GetType();

                // When a collection is reached, the walk stops and returns a marker holding the
                // collection and the current segment. For "Tags.Name" the SubKey is "Name".
                if (Obj is System.Collections.ICollection)
                {
                    return new System.Collections.Hashtable
                    {
                        { "Function", "GetPropertyValue" },
                        { "Source", Obj},
                        { "SubKey", tName}
                    };
                }

                PropertyInfo info = type.GetProperty(tName);
                // An unknown property name does not throw. It returns DefaultValue, which is null
                // in every call shown here.
                if (info == null) { return (DefaultValue ?? null); }

                Obj = info.GetValue(Obj, null);
            }

            return Obj;
        }
        #endregion
    }
}
