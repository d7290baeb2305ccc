/*
 * Builds the data behind a CSV export window: a tree of years and months in which the current user
 * has bookings, a tree of checkable categories, and one export command. The constructor fills both
 * trees in background tasks and registers the command. Pressing the command asks for a target file
 * and starts a BackgroundWorker. The worker works out the date range from ExportType, collects the
 * checked categories from TrvCategories, expands split bookings into their parts, then filters,
 * sorts by date and writes one GetCsvLine line per booking. If a file was created it is opened
 * afterwards; any exception ends in a message box.
 */
using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Functions.Converter;
using Finanzmanager.CustomTypes;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Utilities.CustomTypes;
using Finanzmanager.ViewModel.Control;
using Microsoft.Practices.Unity;
using Microsoft.Win32;
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;

namespace Finanzmanager.ViewModel.Window
{
    using System.Collections.Generic;

    public class Export : ViewModelBase
    {
        #region Fields

        /// <summary>
        /// Runs BGW_DoWork. Its IsBusy state also gates the export command, so a second export
        /// cannot start while one is running.
        /// </summary>
        private readonly BackgroundWorker BGW;
        /// <summary>
        /// Month grouping is the default. In BGW_DoWork it groups bookings by calendar year,
        /// keeping date order.
        /// </summary>
        private EGrouping _ExportGrouping = EGrouping.Month;

        // @formatter:off
        public enum EExportType
        {
            /// <summary>
            /// All spans from year 1 to the last day of the highest year in the database.
            /// CurrentMonth spans today's calendar month. TimeRange uses ExportFrom and
            /// ExportUntil.
            /// </summary>
            All,
            CurrentMonth,
            TimeRange,
        }

        public enum EGrouping
        {
            /// <summary>
            /// Category groups bookings by their Category object, and Month groups them by booking
            /// year. Inside each group the date order is kept.
            /// </summary>
            Category,
            Month,
        }

        // @formatter:on

        private EExportType _ExportRange;
        /// <summary>
        /// Set to the current calendar year by the constructor. BGW_DoWork reads these two fields
        /// only when ExportType is TimeRange.
        /// </summary>
        private DateTime _ExportFrom;
        private DateTime _ExportUntil;
        private readonly List<Booking> YearContent = new List<Booking>();

        #endregion

        #region Constructors

        public Export(string name, IUnityContainer unityContainer)
            : base(name, unityContainer)
        {
            // BGW_DoWork adds the current user's ID here before filtering. Only bookings whose
            // user ID is in this list are exported.
            Export4Users = new List<int>();

            // The default custom range is the whole current year, from January 1 to December 31.
            _ExportFrom = new DateTime(DateTime.Now.Year, 1, 1);
            _ExportUntil = new DateTime(DateTime.Now.Year, 12, 31);
            TrvCategories = new Finanzmanager.CustomTypes.ObservableCollection<TreeItem>();
            // Starts with a single placeholder node, which CreateTrvMonths removes when it clears
            // the collection.
            TrvMonths = new System.Collections.ObjectModel.ObservableCollection<TreeItem> {
                new TreeItem(lng.GetValue("Global", "TrvCreateListNode", "Erstelle Liste..."), false)
            };

            BGW = new BackgroundWorker();
            BGW.DoWork += BGW_DoWork;

            CreateCommands();

            // Both trees are built in separate tasks, so the constructor returns before they are
            // filled. CreateTrvMonths also queries bookings once per month for each year, which
            // makes it the slower of the two.
            Task.Factory.StartNew(() =>
                                  {
                                      CreateTrvMonths();
                                      return;
                                  });
            Task.Factory.StartNew(() =>
                                  {
                                      CreateTrvCategories();
                                      return;
                                  });
        }

        #endregion

        #region Properties

        public DateTime ExportFrom
        {
            get { return _ExportFrom; }
            set
            {
                _ExportFrom = value;
                OnPropertyChanged("ExportFrom");
            }
        }

        public DateTime ExportUntil
        {
            get { return _ExportUntil; }
            set
            {
                _ExportUntil = value;
                OnPropertyChanged("ExportUntil");
            }
        }

        public EExportType ExportType
        {
            get { return _ExportRange; }
            set
            {
                _ExportRange = value;
                OnPropertyChanged("ExportType");
            }
        }

        public EGrouping ExportGrouping
        {
            get { return _ExportGrouping; }
            set
            {
                _ExportGrouping = value;
                OnPropertyChanged("ExportGrouping");
            }
        }

        public Finanzmanager.CustomTypes.ObservableCollection<TreeItem> TrvCategories { get; set; }

        public System.Collections.ObjectModel.ObservableCollection<TreeItem> TrvMonths { get; set; }

        private List<int> Export4Users { get; set; }

        /// <summary>
        /// Set by CommandFired from the save dialog and read by BGW_DoWork for creating, checking
        /// and opening the file.
        /// </summary>
        private string ExportFile { get; set; } = string.Empty;

        #endregion

        #region Functions

        /// <summary>
        /// Builds seven semicolon-separated fields: date, account name, signed amount, purpose, two
        /// category columns and the notice. No trailing separator follows the notice. For a booking
        /// without account or category and with notice "x\ny", the result looks like
        /// "date;;amount;purpose;;;x y".
        /// </summary>
        private string GetCsvLine(Booking Booking)
        {
            string Text = Booking.Date.ToShortDateString() + ";";
            Text += Convert.ToString(Booking.BankAccount != null ? Booking.BankAccount.Name + ";" : ";");
            Text += Booking.AmountWithSign + ";";
            // Only CRLF pairs in the purpose become spaces; a lone CR or LF stays in the text.
            Text += Booking.Purpose.Replace("\r\n", " ") + ";";

            // For a subcategory, the parent name goes in the first column and its own name in the
            // second. A top-level category fills only the first column, and no category leaves
            // both columns empty.
            if (Booking.Category != null && Booking.Category.Parent != null)
            {
                Text += Booking.Category.Parent.Name + ";" + Booking.Category.Name + ";";
            }
            else if (Booking.Category != null)
            {
                Text += Booking.Category.Name + ";;";
            }
            else
            {
                Text += ";;";
            }

            // Splits the notice on CR, LF or CRLF so the notice stays on one CSV line.
            List<string> NoticeParts = Booking.Notice.Split(new[] { "\r", "\n", "\r\n" }, StringSplitOptions.None).ToList();
            if (NoticeParts != null && NoticeParts.Count > 0)
            {
                NoticeParts.ForEach(

                                    Part =>
                                    {
                                        // Parts are joined with a space, and none is added after
                                        // the part whose first index is the last one.
                                        Text += NoticeParts.IndexOf(Part) == NoticeParts.Count() - 1 ? Part : Part + " ";
                                        return;
                                    });
            }

            return Text;
        }

        /// <summary>
        /// Rebuilds the month tree under one expanded root node. It adds one node per year in
        /// ProgramInfo.YearsInDatabase, and only the selected year is expanded. Each year gets a
        /// child node for every month in which the current user has at least one booking.
        /// </summary>
        private void CreateTrvMonths()
        {
            TrvMonths.Clear();
            TrvMonths.Add(
                          new TreeItem(lng.GetValue("Global", "DatabaseRootNode", "Datenbank"), false)
                          {
                              IsExpanded = true
                          });

            foreach (string Year in ProgramInfo.YearsInDatabase)
            {
                TrvMonths[0].Children.Add(
                                          new TreeItem(Year, false)
                                          {
                                              IsExpanded = Year == ProgramInfo.SelectedYear
                                          });

                for (byte Month = 1; Month <= 12; Month++)
                {
                    // Asks the Main view model's booking access for each month 1 to 12. Months are
                    // passed and stored in Tag as plain strings, so March is "3".
                    if (IUContainer.Resolve<Main>().Booking.MonthHasBooking(Month.ToString(), Year, ProgramInfo.CurrentUser.ID))
                    {
                        TrvMonths[0].Children.Last().Children.Add(
                                                                   new TreeItem(Common.GetMonthName(Month), false)
                                                                   {
                                                                       IsExpanded = false,
                                                                       Tag = Month.ToString()
                                                                   });
                    }
                }
            }
            // Initialize runs once the whole hierarchy exists under the root.
            TrvMonths[0].Initialize();
        }

        /// <summary>
        /// Rebuilds a two-level category tree under a checked root node. Every root category and
        /// every subcategory starts checked, carries its Category as DataContext and its ID as a
        /// string Tag. BGW_DoWork later reads DataContext back to learn which categories are
        /// included.
        /// </summary>
        private void CreateTrvCategories()
        {
            TrvCategories.Clear();
            TrvCategories.Add(
                              new TreeItem(lng.GetValue("Global", "ColumnCategory", "Kategorien"), false)
                              {
                                  IsRootNode = true,
                                  IsExpanded = true,
                                  IsChecked = true
                              });

            foreach (Category RootCategory in ProgramInfo.HierarchicalCategories)
            {
                TrvCategories[0].Children.Add(
                                              new TreeItem(RootCategory.Name, false)
                                              {
                                                  IsChecked = true,
                                                  IsExpanded = false,
                                                  DataContext = RootCategory,
                                                  Tag = RootCategory.ID.ToString()
                                              });

                foreach (Category SubCategory in RootCategory.Children)
                {
                    TrvCategories[0].Children.Last().Children.Add(
                                                                  new TreeItem(SubCategory.Name, false)
                                                                  {
                                                                      IsChecked = true,
                                                                      DataContext = SubCategory,
                                                                      Tag = SubCategory.ID.ToString()
                                                                  });
                }
                // Each root-category node is initialized after its subcategory nodes are added.
                TrvCategories[0].Children.Last().Initialize();
            }
        }

        #endregion

        #region Commands

        private void CreateCommands()
        {
            Commands.Clear();
            // Registers the single export command. Its can-execute check returns false while the
            // worker is busy, which disables the button during an export.
            Commands.Add(
                         "BtnExport",
                         new Command("BtnExport",
                                     lng.GetValue("Export", "BtnExport", "Export ..."),
                                     new RelayCommand(CommandFired,
                                                      o => BGW == null || !BGW.IsBusy,
                                                      false)
                                     )
                        );
        }

        #endregion

        /// <summary>
        /// Handles commands by their parameter text; only "BtnExport" does anything. A null
        /// parameter, or a busy worker, returns without effect.
        /// </summary>
        private void CommandFired(object Parameter)
        {
            if (Parameter == null)
            {
                return;
            }

            if (Parameter.ToString() == "BtnExport")
            {
                if (BGW == null || BGW.IsBusy)
                {
                    return;
                }

                // Both flags are set again on every run, before the worker starts.
                BGW.WorkerReportsProgress = true;
                BGW.WorkerSupportsCancellation = true;

                SaveFileDialog SaveDlg = new SaveFileDialog
                {
                    Filter = "CSV (Trennzeichen - getrennt) (*.csv)|*.csv"
                };

                // Cancelling the dialog leaves ExportFile unchanged and starts no export.
                if (SaveDlg.ShowDialog() == true)
                {
                    ExportFile = SaveDlg.FileName;

                    // The file is created later with FileMode.CreateNew, which throws if the file
                    // exists. An overwrite confirmed in the dialog therefore needs this delete
                    // first.
                    if (File.Exists(ExportFile))
                    {
                        File.Delete(ExportFile);
                    }

                    BGW.RunWorkerAsync();
                }
            }
        }

        /// <summary>
        /// Runs on the worker thread. It reads the view model's settings and trees, writes the CSV,
        /// and opens the file. Failures are caught and reported, not rethrown.
        /// </summary>
        private void BGW_DoWork(object sender, DoWorkEventArgs e)
        {
            try
            {
                // Adds the current user's ID on each run before filtering.
                Export4Users.Add(ProgramInfo.CurrentUser.ID);

                DateTime ExportFrom = new DateTime();
                DateTime ExportUntil = new DateTime();

                // For CurrentMonth, DaysInMonth supplies the last day, so a February in a non-leap
                // year spans the 1st to the 28th.
                if (ExportType == EExportType.CurrentMonth)
                {
                    ExportFrom = new DateTime(DateTime.Now.Year, DateTime.Now.Month, 1);
                    ExportUntil = new DateTime(
                                               DateTime.Now.Year,
                                               DateTime.Now.Month,
                                               DateTime.DaysInMonth(DateTime.Now.Year, DateTime.Now.Month));
                }
                else if (ExportType == EExportType.TimeRange)
                {
                    ExportFrom = this.ExportFrom;
                    ExportUntil = this.ExportUntil;
                }
                else
                {
                    ExportFrom = new DateTime(1, 1, 1);
                    // Max compares the year strings as text. This matches numeric order while
                    // every year has four digits. It throws if YearsInDatabase is empty, and the
                    // catch below then reports the error.
                    ExportUntil = new DateTime(Convert.ToInt32(ProgramInfo.YearsInDatabase.Max()), 12, 31);
                }

                List<Category> Categories = new List<Category>();
                // Only the two category levels below the root node are read. An unchecked root
                // category skips its children entirely. A partly checked one (neither true nor
                // false) is not added itself, but its checked children still are.
                TrvCategories[0].Children.ForEach(

                                                  lCategory =>
                                                  {
                                                      if (lCategory.IsChecked == false)
                                                      {
                                                          return;
                                                      }

                                                      if (lCategory.IsChecked == true)
                                                      {
                                                          Categories.Add((Category) lCategory.DataContext);
                                                      }

                                                      lCategory.Children.ToList()
                                                              .ForEach(

                                                                       lChild =>
                                                                       {
                                                                           if (lChild.IsChecked == true)
                                                                           {
                                                                               Categories.Add((Category) lChild.DataContext);
                                                                           }
                                                                       });
                                                  });

                // Loads the bookings through the Main view model's booking access, passing false.
                List<Booking> Bookings = IUContainer.Resolve<Main>().Booking.GetAll(false);

                // SplitBookings getrennt.
                List<Booking> SplitBookings = Bookings.FindAll(lBooking => lBooking.IsSplitBooking);
                foreach (Booking SplitBooking in SplitBookings)
                {
                    // Bookings mit den SplitBookings auffüllen.
                    Bookings.AddRange(SplitBookingToBookings.ToBookings(SplitBooking));
                }

                // Split bookings are removed only after all their parts were added. Each split is
                // then represented by its parts alone. The added parts sit at the end of the list
                // until the later sort by date.
                SplitBookings.ForEach(lBooking => Bookings.Remove(lBooking));

                List<Booking> FilteredBookings = new List<Booking>();
                // A booking is kept if it has a user in Export4Users and a date inside the range,
                // comparing date parts only with both ends inclusive. Its category must be among
                // the checked ones, or it must have no category, since uncategorized bookings
                // always pass.
                foreach (Booking lTmpBooking in from Booking lBooking in Bookings
                                                where lBooking.User != null 
                                                && Export4Users.Contains(lBooking.User.ID) 
                                                && lBooking.Date.Date >= ExportFrom.Date 
                                                && lBooking.Date.Date <= ExportUntil.Date 
                                                && (lBooking.Category == null || Categories.Find(lCategory => lCategory.ID == lBooking.Category.ID) != null) 
                                                select lBooking)
                {
                    FilteredBookings.Add(lTmpBooking);
                }

                // Both branches sort by date first and then group. Since groups are formed in
                // order of first appearance, the output stays in date order within and across
                // groups.
                if (ExportGrouping == EGrouping.Month)
                {
                    FileStream CsvFile = null;
                    StreamWriter CsvExport = null;
                    foreach (var lGroup in from Booking lBooking in
                                               from Booking lBooking in FilteredBookings
                                               orderby lBooking.Date
                                               select lBooking
                                           group lBooking by lBooking.Date.Year into g
                                           select new
                                           {
                                               Items = g,
                                               Key = g.Key
                                           }               into b
                                           select new
                                           {
                                               Booking = b,
                                               Group = b.Items.ToArray()
                                           }
                                           into gr
                                           select new
                                               {
                                                   Year = gr.Booking.Key,
                                                   Group = gr.Group
                                               })
                    {
                        // The file is opened only when the first group arrives. If no booking
                        // passes the filter, no file is created at all.
                        if (CsvFile == null)
                        {
                            CsvFile = new FileStream(ExportFile, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.Read);
                        }

                        if (CsvExport == null)
                        {
                            // Encoding.Default writes the text in the platform's default encoding.
                            // No header line is written, only booking lines.
                            CsvExport = new StreamWriter(CsvFile, Encoding.Default);
                        }

                        foreach (Booking lBooking in lGroup.Group)
                        {
                            CsvExport.WriteLine(GetCsvLine(lBooking));
                        }
                        CsvExport.Flush();
                    }

                    // Flushing and closing the FileStream also ends the writer's output, since the
                    // writer was flushed after each group.
                    if (CsvFile != null)
                    {
                        CsvFile.Flush();
                    }

                    if (CsvFile != null)
                    {
                        CsvFile.Close();
                    }
                }
                else
                {
                    FileStream CsvFile = null;
                    StreamWriter CsvExport = null;
                    // Grouping by Category uses the Category objects as keys. All uncategorized
                    // bookings share one group with a null key. Groups appear in the order of each
                    // category's earliest booking.
                    foreach (var lGroup in from Booking lBooking in
                                               from Booking lBooking in FilteredBookings
                                               orderby lBooking.Date
                                               select lBooking
                                           group lBooking by lBooking.Category into g
                                           select new
                                           {
                                               Items = g,
                                               Key = g.Key
                                           }               into b
                                           select new
                                           {
                                               Booking = b,
                                               Group = b.Items.ToArray()
                                           }
                                           into gr
                                           select new
                                               {
                                                   Category = gr.Booking.Key,
                                                   Group = gr.Group
                                               })
                    {
                        if (CsvFile == null)
                        {
                            CsvFile = new FileStream(ExportFile, FileMode.CreateNew, FileAccess.ReadWrite, FileShare.Read);
                        }

                        if (CsvExport == null)
                        {
                            CsvExport = new StreamWriter(CsvFile, Encoding.Default);
                        }

                        foreach (Booking lBooking in lGroup.Group)
                        {
                            CsvExport.WriteLine(GetCsvLine(lBooking));
                        }
                        CsvExport.Flush();
                    }

                    if (CsvFile != null)
                    {
                        CsvFile.Flush();
                    }

                    if (CsvFile != null)
                    {
                        CsvFile.Close();
                    }
                }

                // The file exists only if at least one booking was written, so an empty result
                // opens nothing.
                if (File.Exists(ExportFile))
                {
                    // Starts a process with the CSV file name as its target, so the export opens
                    // right after it is written.
                    new Process { StartInfo = new ProcessStartInfo { FileName = ExportFile } }.Start();
                }
            }
            catch (Exception ex)
            {
                // Any exception from date handling, loading, filtering or file access ends here.
                // The localized message is shown with the exception text appended.
                App.ShowMsgBox(
                               lng.GetValue("Export", "ExportError", "Beim Ermitteln der Einnahmen und Ausgaben ist ein Fehler aufgetreten.") + Environment.NewLine + ex.Message,
                               MessageBoxButton.OK,
                               MessageBoxImage.Exclamation);
                return;
            }
        }
    }
}
