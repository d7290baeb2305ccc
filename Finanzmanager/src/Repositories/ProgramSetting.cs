/*
 * Holds the application's user settings as bindable properties and raises PropertyChanged for each
 * change. When a setter runs on another thread, the notification is marshalled onto the WPF UI
 * dispatcher. Most setters store the value and notify, while a subset notify only when the value
 * actually differs. The dashboard, group panel, filter editor and category-ordering options are
 * read through HasValidLicense, so their getters return false while no license is set, and
 * changing the license re-raises their notifications. Colors are kept as Media.Color but exposed
 * as Object and parsed from text, and the settings file path is read from a
 * Controller.ProgramSetting resolved from the injected Unity container.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Windows;
using System.Windows.Media;
using Finanzmanager.Model;
using Microsoft.Practices.Unity;
using System.Windows.Automation;
using System.ComponentModel;
using Finanzmanager.Controller;
using System.Runtime.CompilerServices;

namespace Finanzmanager.Repositories
{
    /// <summary>
    /// Both Repositories.ProgramSetting and Controller.ProgramSetting exist as distinct types;
    /// XmlSettingsFile reaches the latter only through the container.
    /// </summary>
    public class ProgramSetting : INotifyPropertyChanged
    {
        #region Private Felder

        /// <summary>
        /// These initializers are the values before anything is assigned. Auto search, chart
        /// animation, offset bookings, the expanded category tree, balance per booking and the
        /// dashboard start enabled, and the chart value font size starts at 10.
        /// </summary>
        string _BackupPath = String.Empty;
        bool _AutoSearch = true;
        private bool _AnimateCharts = true;
        private double _ChartValueFontSize = 10;
        /// <summary>
        /// Until a setter runs, both color fields hold default(Color) with all four channels zero,
        /// which is fully transparent black.
        /// </summary>
        private System.Windows.Media.Color _ExpenditureColor;
        private System.Windows.Media.Color _RevenueColor;
        private string _Language = String.Empty;
        private bool _ConsiderOffsetBookings = true;
        private int _Backupintervall;
        private bool _BackupByClose;
        private decimal _BackupMaxCounter;
        private bool _BackupCompress;
        private bool _DisableAutoBackup;
        private double _WindowSizeH;
        private double _WindowSizeW;
        private bool _InitialAutoHide;
        private bool _ExactDaysBooking;
        private bool _ConsiderPreviousMonthProfit;
        private bool _BookFullRangeOfRegularBooking;
        private bool _BookingTemplatesSearchPanelActive;
        private bool _RememberHighlightedBookingsInBookingsView;

        /// <summary>
        /// Unassigned enum fields start at 0, which is EWorkspace.Default and
        /// EDocumentStorageLocation.Ask.
        /// </summary>
        private ProgramSetting.EWorkspace _DefaultWorkspace;
        private ProgramSetting.EDocumentStorageLocation _DocumentStorageLocation;
        private bool _ExpandAllCategoriesInTreeView = true;
        private bool _ShowBalancePerBooking = true;
        private bool _ShowDetailedTooltip;
        private bool _ShowBalanceForBalanceBankAccount = false;
        /// <summary>
        /// False by default, so every license-gated getter below reports false until
        /// HasValidLicense is set to true.
        /// </summary>
        private bool _HasValidLicense = false;
        private bool _ShowGroupPanel = false;
        private bool _ShowDashboard = true;
        private bool _AllowFilterEditor = false;
        private bool _OrderCategoriesByUtilization = false;
        private string _WebAppUser = string.Empty;
        private string _WebAppPassword = string.Empty;

        #endregion Private Felder
        #region Events

        public event PropertyChangedEventHandler PropertyChanged;
        /// <summary>
        /// Requires Application.Current to exist. Off the UI thread, the call re-enters itself
        /// through BeginInvoke, which queues it and returns at once, so subscribers get the event
        /// later on the UI thread, after the setter has returned. On the UI thread, handlers run
        /// synchronously.
        /// </summary>
        private void OnPropertyChanged(string PropertyName)
        {
            // In case we're not on the UI Thread have it performed on the UI Thread
            if (!Application.Current.Dispatcher.CheckAccess())
                Application.Current.Dispatcher.BeginInvoke((System.Action)(() => { OnPropertyChanged(PropertyName); }));
            else
                PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(PropertyName));
      }
      #endregion Events

      #region xml

      #region Dependency Injection Container

      /// <summary>
      /// Filled by Unity property injection when the instance is built or built up through the
      /// container; XmlSettingsFile dereferences it, so it must be set before that getter is read.
      /// </summary>
      [Microsoft.Practices.Unity.Dependency]
      public IUnityContainer IUContainer { get; set; }

      public string XmlSettingsFile
      {
         get
         {
            // Resolves on every read instead of caching, so the path comes from whatever
            // Controller.ProgramSetting the container supplies at that moment.
            var s = IUContainer.Resolve<Controller.ProgramSetting>();
            return s.XmlSettingsFile;
         }
      }

      #endregion Dependency Injection Container

      /// <summary>
      /// Stream zum lesen des Tabellenschemas
      /// </summary>
      public Stream XmlTableSchemaStream { get; set; }

      /// <summary>
      /// Wert für den Exit-Code. Normalerweise 0. Kann aber z.B. beim prüfen auf ein aktualisiertes Setup verändert werden.
      /// </summary>
      public int ApplicationExitCode { get; set; }

      public bool AutoSearch
      {
         get { return _AutoSearch; }
         set
         {
            _AutoSearch = value;
            OnPropertyChanged("AutoSearch");
         }
      }

      public string Language
      {
         get { return _Language; }
         set
         {
            _Language = value;
            OnPropertyChanged("Language");
         }
      }

      public string BackupPath
      {
         get { return _BackupPath; }
         set
         {
            _BackupPath = value;
            OnPropertyChanged("BackupPath");
         }
      }

      /// <summary>
      /// Plain auto-property without change notification, so bindings are not told when it is
      /// assigned.
      /// </summary>
      public string Backupname { get; set; } = String.Empty;

      public bool AnimateCharts
      {
         get { return _AnimateCharts; }
         set
         {
            _AnimateCharts = value;
            OnPropertyChanged("AnimateCharts");
         }
      }
      public bool ExpandAllCategoriesInTreeView
      {
         get { return _ExpandAllCategoriesInTreeView; }
         set
         {
            _ExpandAllCategoriesInTreeView = value;
            OnPropertyChanged("ExpandAllCategoriesInTreeView");
         }
      }

      public bool ConsiderPreviousMonthProfit
      {
         get { return _ConsiderPreviousMonthProfit; }
         set
         {
            _ConsiderPreviousMonthProfit = value;
            OnPropertyChanged("ConsiderPreviousMonthProfit");
         }
      }

      public bool InitialAutoHide
      {
         get { return _InitialAutoHide; }
         set
         {
            _InitialAutoHide = value;
            OnPropertyChanged("InitialAutoHide");
         }
      }

      public bool ExactDaysBooking
      {
         get { return _ExactDaysBooking; }
         set
         {
            _ExactDaysBooking = value;
            OnPropertyChanged("ExactDaysBooking");
         }
      }

      public bool BookFullRangeOfRegularBooking
      {
         get { return _BookFullRangeOfRegularBooking; }
         set
         {
            _BookFullRangeOfRegularBooking = value;
            OnPropertyChanged("BookFullRangeOfRegularBooking");
         }
      }

      /// <summary>
      /// Größe der Diagramm-Werte
      /// </summary>
      public double ChartValueFontSize
      {
         get { return _ChartValueFontSize; }
         set
         {
            _ChartValueFontSize = value;
            OnPropertyChanged("ChartValueFontSize");
         }
      }

      public bool ConsiderOffsetBookings
      {
         get { return _ConsiderOffsetBookings; }
         set
         {
            _ConsiderOffsetBookings = value;
            OnPropertyChanged("ConsiderOffsetBookings");
         }
      }

      public bool BookingTemplatesSearchPanelActive
      {
         get { return _BookingTemplatesSearchPanelActive; }
         set
         {
            // Several setters from here on compare with the stored value first and raise
            // PropertyChanged only on a real change, so assigning the same value again does
            // nothing. For double, Equals treats NaN as equal to NaN, so repeated NaN assignments
            // are ignored too.
            if (!value.Equals(_BookingTemplatesSearchPanelActive))
            {
               _BookingTemplatesSearchPanelActive = value;
               OnPropertyChanged("BookingTemplatesSearchPanelActive");
            }
         }
      }

      public double WindowSizeH
      {
         get { return _WindowSizeH; }
         set
         {
            if (!value.Equals(_WindowSizeH))
            {
               _WindowSizeH = value;
               OnPropertyChanged("WindowSizeH");
            }
         }
      }

      public double WindowSizeW
      {
         get { return _WindowSizeW; }
         set
         {
            if (!value.Equals(_WindowSizeW))
            {
               _WindowSizeW = value;
               OnPropertyChanged("WindowSizeW");
            }
         }
      }


      public EDocumentStorageLocation DocumentStorageLocation
      {
         get { return _DocumentStorageLocation; }
         set
         {
            if (!value.Equals(_DocumentStorageLocation))
            {
               _DocumentStorageLocation = value;
               OnPropertyChanged("DocumentStorageLocation");
            }
         }
      }

      public EWorkspace DefaultWorkspace
      {
         get { return _DefaultWorkspace; }
         set
         {
            if (!value.Equals(_DefaultWorkspace))
            {
               _DefaultWorkspace = value;
               OnPropertyChanged("DefaultWorkspace");
            }
         }
      }

      public bool ShowBalancePerBooking
      {
         get { return _ShowBalancePerBooking; }
         set
         {
            if (!value.Equals(_ShowBalancePerBooking))
            {
               _ShowBalancePerBooking = value;
               OnPropertyChanged("ShowBalancePerBooking");
            }
         }
      }
      public bool ShowBalanceForBalanceBankAccount
      {
         get { return _ShowBalanceForBalanceBankAccount; }
         set
         {
            if (!value.Equals(_ShowBalanceForBalanceBankAccount))
            {
               _ShowBalanceForBalanceBankAccount = value;
               OnPropertyChanged("ShowBalanceForBalanceBankAccount");
            }
         }
      }

      /// <summary>
      /// Unlike the guarded setters above, this one and the plain setters that follow notify on
      /// every assignment, even when the value is unchanged.
      /// </summary>
      public bool ShowDetailedTooltip
      {
         get { return _ShowDetailedTooltip; }
         set
         {
            _ShowDetailedTooltip = value;
            OnPropertyChanged("ShowDetailedTooltip");
         }
      }

      public bool RememberHighlightedBookingsInBookingsView
      {
         get { return _RememberHighlightedBookingsInBookingsView; }
         set
         {
            _RememberHighlightedBookingsInBookingsView = value;
            OnPropertyChanged("RememberHighlightedBookingsInBookingsView");
         }
      }

      // 24.11.2016 Farben einer public Eigenschaft vom Typ System.Windows.Media.Color
      // zuweisen führt zu Laufzeitfehlern, schlägt aber nicht immer auf ?
      // Wird die Color-Eigenschaft als Object (sic!) definiert, so geht es ?!? Grr
      public Object ExpenditureColor
      {
         // Returns the stored Color boxed as Object, so the result is never null.
         get { return _ExpenditureColor; }
         set
         {
            // The value is turned into text and parsed by ColorConverter, so names such as "Red"
            // and hex strings such as "#FFFF0000" are accepted. A Color assigned directly
            // round-trips because its ToString yields the #AARRGGBB form. A null value or
            // unparsable text throws inside the try and falls back to black, and PropertyChanged
            // is raised either way.
            try
            {
               _ExpenditureColor = (Color)ColorConverter.ConvertFromString(value.ToString());
            }
            catch (Exception)
            {
               _ExpenditureColor = System.Windows.Media.Colors.Black;
            }
            OnPropertyChanged("ExpenditureColor");
         }
      }
      public Object RevenueColor
      {
         get { return _RevenueColor; }
         set
         {
            try
            {
               // Same text conversion and black fallback as ExpenditureColor.
               _RevenueColor = (Color)ColorConverter.ConvertFromString(value.ToString());
            }
            catch (Exception)
            {
               _RevenueColor = System.Windows.Media.Colors.Black;
            }

            OnPropertyChanged("RevenueColor");
         }
      }

      public Dictionary<String, Color> BookingColors
      {
         get
         {
            // A new dictionary is built on each read, so callers can modify it without touching
            // the settings. Because the getters box the stored Color fields, the checks pass, and
            // the result holds two entries keyed by Booking.Revenue and Booking.Expenditure.
            var result = new Dictionary<string, Color>();
            if (RevenueColor != null && ExpenditureColor != null && RevenueColor is Color && ExpenditureColor is Color)
            {
               result.Add(Booking.Revenue, (Color)RevenueColor);
               result.Add(Booking.Expenditure, (Color)ExpenditureColor);
            }
            return result;
         }
      }

      public bool HasValidLicense
      {
         get
         {
            return _HasValidLicense;
         }
         set
         {
            // Returning early on an unchanged value means SetPremiumFeatureState runs only when
            // the license state flips.
            if (_HasValidLicense.Equals(value)) return;
            _HasValidLicense = value;
            OnPropertyChanged("HasValidLicense");
            // Called after this property's own notification, so listeners of the gated properties
            // re-read them with the new license value.
            SetPremiumFeatureState();
         }
      }
      public bool ShowDashboard
      {
         get
         {
            // The stored choice survives while unlicensed. With _ShowDashboard true and no
            // license, the getter returns false; once HasValidLicense becomes true, it returns
            // true again without another assignment.
            return _ShowDashboard && HasValidLicense;
         }
         set
         {
            // The guard compares against the raw field, not the gated getter. Setting true while
            // unlicensed still stores true and notifies, though the getter keeps returning false.
            if (_ShowDashboard.Equals(value)) return;
            _ShowDashboard = value;
            OnPropertyChanged("ShowDashboard");
         }
      }

      public bool ShowGroupPanel
      {
         get
         {
            return _ShowGroupPanel && HasValidLicense;
         }
         set
         {
            if (_ShowGroupPanel.Equals(value)) return;
            _ShowGroupPanel = value;
            OnPropertyChanged("ShowGroupPanel");
         }
      }
      public bool AllowGrouping
      {
         get
         {
            // Derived solely from the license; there is no field or setter behind it.
            return HasValidLicense;
         }
      }

      public bool AllowFilterEditor
      {
         get
         {
            return _AllowFilterEditor && HasValidLicense;
         }
         set
         {
            if (_AllowFilterEditor.Equals(value)) return;
            _AllowFilterEditor = value;
            OnPropertyChanged("AllowFilterEditor");
         }
      }
      public bool OrderCategoriesByUtilization
      {
         get
         {
            return _OrderCategoriesByUtilization && HasValidLicense;
         }
         set
         {
            // Unlike the other gated setters, this one has no equality guard and notifies on every
            // assignment.
            _OrderCategoriesByUtilization = value;
            OnPropertyChanged("OrderCategoriesByUtilization");
         }
      }


      /// <summary>
      /// The three gated getters depend on HasValidLicense, so their events are raised explicitly
      /// here. AllowFilterEditor is handled differently: its stored flag is overwritten with the
      /// license value, which notifies through its own setter only if the flag changes. For
      /// example, turning the license on sets the flag to true, and turning it off sets it back to
      /// false, so an earlier user choice is not kept for this option.
      /// </summary>
      private void SetPremiumFeatureState()
      {
         OnPropertyChanged("ShowGroupPanel");
         OnPropertyChanged("ShowDashboard");
         OnPropertyChanged("OrderCategoriesByUtilization");

         AllowFilterEditor = HasValidLicense;
      }

      /// <summary>
      /// Stored and notified without any range check, so zero or negative values are kept as given.
      /// </summary>
      public int Backupintervall
      {
         get { return _Backupintervall; }
         set
         {
            _Backupintervall = value;
            OnPropertyChanged("Backupintervall");
         }
      }
      public bool BackupByClose
      {
         get { return _BackupByClose; }
         set
         {
            _BackupByClose = value;
            OnPropertyChanged("BackupByClose");
         }
      }
      /// <summary>
      /// Held as decimal and, like the other backup values, not validated here.
      /// </summary>
      public decimal BackupMaxCounter
      {
         get { return _BackupMaxCounter; }
         set
         {
            _BackupMaxCounter = value;
            OnPropertyChanged("BackupMaxCounter");
         }
      }
      public bool BackupCompress
      {
         get { return _BackupCompress; }
         set
         {
            _BackupCompress = value;
            OnPropertyChanged("BackupCompress");
         }
      }
      public bool DisableAutoBackup
      {
         get { return _DisableAutoBackup; }
         set
         {
            _DisableAutoBackup = value;
            OnPropertyChanged("DisableAutoBackup");
         }
      }
      public string WebAppUser
      {
         get { return _WebAppUser; }
         set
         {
            _WebAppUser = value;
            OnPropertyChanged("WebAppUser");
         }
      }
      public string WebAppPassword
      {
         get { return _WebAppPassword; }
         set
         {
            _WebAppPassword = value;
            OnPropertyChanged("WebAppPassword");
         }
      }
      #endregion xml

      /// <summary>
      /// Explicit numbers fix each member's integer value independently of declaration order.
      /// </summary>
      public enum EDocumentStorageLocation
      {
         Ask = 0,
         Filelink = 1,
         Database = 2,
      }

      public enum EWorkspace
      {
         Default = 0,
         Bookings = 1,
         Statistic = 2,
         YearPage = 3,
      }
   }
}
