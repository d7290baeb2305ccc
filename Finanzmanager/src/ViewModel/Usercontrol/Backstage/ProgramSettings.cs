/*
 * Backstage settings page view model that exposes program settings for binding and stores every
 * change in the shared ProgramSetting repository before writing it to an XML path and attribute
 * through WriteValueToXml. Some setters do more work. A language change reloads translations and
 * replaces the main window's view model. A colour change refreshes the current month's bookings. A
 * change to a regular-booking option reruns regular bookings in the background and then reloads
 * all content. Repository change events are re-raised here, and repository updates mark the
 * autocomplete booking list as stale; that list is rebuilt only when the filter editor opens.
 */
using DevExpress.Xpf.Core;
using DevExpress.Xpf.Core.Native;
using Finanzmanager.Classes.Functions;
using Finanzmanager.Controller;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Repositories;
using Finanzmanager.ViewModel.Window;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Threading.Tasks;
using System.Windows;
using System.Windows.Media;
using ProgramSetting = Finanzmanager.Repositories.ProgramSetting;
using RegularBooking = Finanzmanager.Controller.RegularBooking;

namespace Finanzmanager.ViewModel.Usercontrol.Backstage
{
    /// <summary>
    /// Most properties have no backing field and pass straight through to ProgramSetting, so their
    /// values live in the repository rather than in this instance.
    /// </summary>
    public class ProgramSettings : WorkspaceBase
    {
        #region Constructor

        /// <summary>
        /// Both handlers are attached here. Repository property changes are relayed to bindings
        /// under the same name, and a repository update marks the autocomplete cache for reload.
        /// </summary>
        public ProgramSettings(string name, bool preRender, IUnityContainer unityContainer = null) : base(name, preRender, unityContainer)
        {
            ProgramSetting.PropertyChanged += ProgramSettings_Changed;
            ProgramInfo.RepositoryUpdated += ProgramInfo_Changed;
        }

        #endregion Constructor

        #region Properites

        /// <summary>
        /// Resolves the reader again on every get, so the language list is re-read each time a
        /// binding asks for it.
        /// </summary>
        public Dictionary<string, string> AvLanguages => IUContainer.Resolve<ReadLanguageFile>().GetContainingLanguages();

        public string Language
        {
            get => ProgramSetting.Language;
            set
            {
                // The new value must be stored in the repository before Read, which loads the
                // translations for the language held there.
                ProgramSetting.Language = value;
                WriteValueToXml("Finanzmanager/Settings/Language", "Value", value);

                // load the new language and change the display name property and MainWindow title
                IUContainer.Resolve<ReadLanguageFile>().Read();
                // These notifications are raised only after the language file is re-read, so
                // bindings on lng and lngDict pick up the new translations.
                OnPropertyChanged("lng");
                OnPropertyChanged("lngDict");
                OnPropertyChanged("Language");
                // The title is looked up again in the new language; the third argument is the
                // fallback text used when the key is missing.
                Title = lng.GetValue("MainWindow", "MnuOptionsTitle", "Einstellungen");
                OnPropertyChanged("SvgLanguageIcon");

                // the main window view model must be recreated
                var mv = IUContainer.Resolve<MainWindow>(new ParameterOverrides
                {
                    {"name", App.ProductName}
                });
                // The old main view model is detached from the application's closing handler and
                // disposed before it is replaced, so it cannot raise CloseApplication afterwards.
                if (Application.Current.MainWindow.DataContext != null)
                {
                    ((MainWindow)Application.Current.MainWindow.DataContext).CloseApplication -=
                        ((App)Application.Current).MainWindowClosing;
                    ((IDisposable)Application.Current.MainWindow.DataContext).Dispose();
                }

                // The new view model is assigned first and then subscribed, so only one closing
                // handler stays attached across language switches.
                Application.Current.MainWindow.DataContext = mv;
                mv.CloseApplication += ((App)Application.Current).MainWindowClosing;
                // All content is reloaded on a background task that is not awaited, so the setter
                // returns before the new view model has its data.
                Task.Factory.StartNew(() => IUContainer.Resolve<ContentReader>().ReadAll());
            }
        }

        /// <summary>
        /// The flag file name comes from the language code with hyphens turned into underscores;
        /// for example, "de-DE" resolves to de_DE_flag.svg in the common svg folder.
        /// </summary>
        public ImageSource SvgLanguageIcon => WpfSvgRenderer.CreateImageSource(new Uri(string.Format(
            "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/common/{0}_flag.svg",
            ProgramSetting.Language.Replace("-", "_")), UriKind.Absolute));

        public Color RevenueColor
        {
            get => (Color)ProgramSetting.RevenueColor;
            set
            {
                // Recolouring runs before the XML write, so open month bookings update even if
                // persisting comes later.
                ProgramSetting.RevenueColor = value;
                ChangeColor();
                WriteValueToXml("Finanzmanager/Settings/ListView/Colors/Revenue", "Value",
                                value.ToString());
            }
        }

        public Color ExpenditureColor
        {
            get => (Color)ProgramSetting.ExpenditureColor;
            set
            {
                ProgramSetting.ExpenditureColor = value;
                ChangeColor();
                WriteValueToXml("Finanzmanager/Settings/ListView/Colors/Expenditure", "Value",
                                value.ToString());
            }
        }

        public bool AnimateCharts
        {
            get => ProgramSetting.AnimateCharts;
            set
            {
                ProgramSetting.AnimateCharts = value;
                WriteValueToXml("Finanzmanager/Settings/Chart/Animation", "IsEnabled", value.ToString());
            }
        }

        public double ChartValueFontSize
        {
            get => ProgramSetting.ChartValueFontSize;
            set
            {
                ProgramSetting.ChartValueFontSize = value;
                WriteValueToXml("Finanzmanager/Settings/Chart/ValueFontSize", "Value", value.ToString());
            }
        }

        public bool ExpandAllCategoriesInTreeView
        {
            get => ProgramSetting.ExpandAllCategoriesInTreeView;
            set
            {
                ProgramSetting.ExpandAllCategoriesInTreeView = value;
                WriteValueToXml("Finanzmanager/Settings/TreeView", "ExpandAllCategories",
                                value.ToString());
            }
        }

        public bool ConsiderPreviousMonthProfit
        {
            get => ProgramSetting.ConsiderPreviousMonthProfit;
            set
            {
                ProgramSetting.ConsiderPreviousMonthProfit = value;
                WriteValueToXml("Finanzmanager/Settings/BankAccount", "ConsiderPreviousMonthProfit",
                                value.ToString());
            }
        }

        /// <summary>
        /// Set to true while a regular-booking rerun is in progress; the view can bind to it to
        /// disable the regular-booking options until the reload has finished.
        /// </summary>
        private bool _BlockRegularBookingOptions = false;
        public bool BlockRegularBookingOptions
        {
            get => _BlockRegularBookingOptions;
            set
            {
                _BlockRegularBookingOptions = value;
                OnPropertyChanged("BlockRegularBookingOptions");
            }
        }

        public bool ExactDaysBooking
        {
            get => ProgramSetting.ExactDaysBooking;
            set
            {
                ProgramSetting.ExactDaysBooking = value;
                // ExactDaysBooking and BookFullRangeOfRegularBooking exclude each other. Turning
                // this one on clears the other in the repository, while turning it off leaves the
                // other unchanged.
                if (value) ProgramSetting.BookFullRangeOfRegularBooking = false;
                WriteValueToXml("Finanzmanager/Settings/RegularRecords", "ExactDaysBooking", value.ToString());
                // Regular bookings for the current user are rerun under the new rule on a worker
                // thread. The continuation runs whether or not that work throws, so ReadAll and
                // the unblock always follow.
                Task.Factory.StartNew(() =>
                {
                    BlockRegularBookingOptions = true;
                    IUContainer.Resolve<RegularBooking>().CheckAndWriteRegular(ProgramInfo.CurrentUser);
                }).ContinueWith(o =>
                {
                    IUContainer.Resolve<ContentReader>().ReadAll();
                    BlockRegularBookingOptions = false;
                });
                // Both properties are notified at once, before the background task ends, because
                // this setter may also have changed the other option.
                OnPropertyChanged("ExactDaysBooking");
                OnPropertyChanged("BookFullRangeOfRegularBooking");
            }
        }

        public bool BookFullRangeOfRegularBooking
        {
            get => ProgramSetting.BookFullRangeOfRegularBooking;
            set
            {
                ProgramSetting.BookFullRangeOfRegularBooking = value;
                // Mirror of ExactDaysBooking: turning this on clears exact-days booking, and the
                // same background rerun and reload follow.
                if (value) ProgramSetting.ExactDaysBooking = false;
                WriteValueToXml("Finanzmanager/Settings/RegularRecords", "BookFullRange", value.ToString());
                Task.Factory.StartNew(() =>
                {
                    BlockRegularBookingOptions = true;
                    IUContainer.Resolve<RegularBooking>().CheckAndWriteRegular(ProgramInfo.CurrentUser);
                }).ContinueWith(o =>
                {
                    IUContainer.Resolve<ContentReader>().ReadAll();
                    BlockRegularBookingOptions = false;
                });
                OnPropertyChanged("ExactDaysBooking");
                OnPropertyChanged("BookFullRangeOfRegularBooking");
            }
        }

        public bool ConsiderOffsetBookings
        {
            get => ProgramSetting.ConsiderOffsetBookings;
            set
            {
                ProgramSetting.ConsiderOffsetBookings = value;
                WriteValueToXml("Finanzmanager/Settings/Common", "ConsiderOffsetBookings", value.ToString());
            }
        }

        public bool ShowBalancePerBooking
        {
            get => ProgramSetting.ShowBalancePerBooking;
            set
            {
                ProgramSetting.ShowBalancePerBooking = value;
                WriteValueToXml("Finanzmanager/Settings/Common", "ShowBalancePerBooking", value.ToString());
            }
        }

        public bool ShowBalanceForBalanceBankAccount
        {
            get => ProgramSetting.ShowBalanceForBalanceBankAccount;
            set
            {
                ProgramSetting.ShowBalanceForBalanceBankAccount = value;
                WriteValueToXml("Finanzmanager/Settings/Common", "ShowBalanceForBalanceBankAccount", value.ToString());
            }
        }

        public bool ShowDetailedTooltip
        {
            get => ProgramSetting.ShowDetailedTooltip;
            set
            {
                ProgramSetting.ShowDetailedTooltip = value;
                WriteValueToXml("Finanzmanager/Settings/View/Bookings", "ShowDetailedTooltip", value.ToString());
            }
        }

        public bool DisableAutoBackup
        {
            get => ProgramSetting.DisableAutoBackup;
            set
            {
                ProgramSetting.DisableAutoBackup = value;
                WriteValueToXml("Finanzmanager/Settings/Backup/DisableAutoBackup", "Value",
                                value.ToString());
            }
        }

        public bool RememberHighlightedBookingsInBookingsView
        {
            get => ProgramSetting.RememberHighlightedBookingsInBookingsView;
            set
            {
                ProgramSetting.RememberHighlightedBookingsInBookingsView = value;
                WriteValueToXml("Finanzmanager/Settings/View/Bookings", "RememberHighlightedBookings", value.ToString());
            }
        }

        /// <summary>
        /// A new dictionary is built on every get, mapping translated display text to the enum
        /// value. Because the keys are translations, two identical translated strings would make
        /// the initializer throw on the duplicate key.
        /// </summary>
        public Dictionary<string, ProgramSetting.EDocumentStorageLocation> AvDocumentStorageLocation =>
            new Dictionary<string, ProgramSetting.EDocumentStorageLocation>
            {
                {
                    lng.GetValue("ProgramSettings", "CmbAsk", "Immer fragen"),
                     ProgramSetting.EDocumentStorageLocation.Ask
                },
                {
                    lng.GetValue("ProgramSettings", "CmbFilelink", "Dateiverknüpfung"),
                    ProgramSetting.EDocumentStorageLocation.Filelink
                },
                {
                    lng.GetValue("ProgramSettings", "CmbDatabase", "Datenbank"),
                    ProgramSetting.EDocumentStorageLocation.Database
                }
            };

        public ProgramSetting.EDocumentStorageLocation DocumentStorageLocation
        {
            get => ProgramSetting.DocumentStorageLocation;
            set
            {
                ProgramSetting.DocumentStorageLocation = value;
                WriteValueToXml("Finanzmanager/Settings/Common", "DocumentStorageLocation",
                                value.ToString());
            }
        }

        public bool ShowGroupPanel
        {
            get => ProgramSetting.ShowGroupPanel;
            set
            {
                // This option needs a licence. Without a valid licence the note is shown and the
                // value is forced to false, and that false is still stored and written.
                if (ShowSpecialFunctionsNote()) value = false;
                ProgramSetting.ShowGroupPanel = value;
                WriteValueToXml("Finanzmanager/Settings/Premium/ShowGroupPanel", "Value", value.ToString());
            }
        }

        public bool ShowDashboard
        {
            get => ProgramSetting.ShowDashboard;
            set
            {
                if (ShowSpecialFunctionsNote()) value = false;
                ProgramSetting.ShowDashboard = value;
                WriteValueToXml("Finanzmanager/Settings/Premium/ShowDashboard", "Value", value.ToString());
            }
        }

        public bool OrderCategoriesByUtilization
        {
            get => ProgramSetting.OrderCategoriesByUtilization;
            set
            {
                if (ShowSpecialFunctionsNote()) value = false;
                ProgramSetting.OrderCategoriesByUtilization = value;
                WriteValueToXml("Finanzmanager/Settings/Common", "OrderCategoriesByUtilization",
                                value.ToString());
            }
        }

        /// <summary>
        /// Returns true whenever the licence is not valid, whatever the user answers. It only tries
        /// to open the product page on Yes, and a failure to open that page is caught and reported
        /// in a message box instead of being thrown.
        /// </summary>
        private bool ShowSpecialFunctionsNote()
        {
            if (!ProgramSetting.HasValidLicense)
            {
                if (App.ShowMsgBox(lng.GetValue("Global", "SpecialFunctionsNote",
                                                "Diese und weitere Funktionen stehen Ihnen nach dem Kauf einer Lizenz zur Verfügung. Möchten Sie hierüber mehr erfahren?"),
                                   MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                    try
                    {
                        Common.OpenUrl("https://www.vendor.example/produkt/haushaltsbuch-sonderfunktionen/");
                    }
                    catch
                    {
                        App.ShowMsgBox("Could not open 'https://www.vendor.example/produkt/haushaltsbuch-sonderfunktionen/'");
                    }

                return true;
            }
            return false;
        }

        /// <summary>
        /// A dirty flag for the autocomplete list. ProgramInfo_Changed sets it, and the rebuild in
        /// IsAutoCompleteFilterOpen clears it.
        /// </summary>
        private bool _ReloadBookings4AutoComplete = false;
        public bool ReloadBookings4AutoComplete
        {
            get => _ReloadBookings4AutoComplete;
            set
            {
                _ReloadBookings4AutoComplete = value;
                OnPropertyChanged("ReloadBookings4AutoComplete");
            }
        }

        /// <summary>
        /// Write-only and fed by the view. The list is rebuilt only when the filter opens while the
        /// flag is set; closing the filter, or opening it with a clean flag, does nothing.
        /// </summary>
        public bool IsAutoCompleteFilterOpen
        {
            set
            {
                if (_ReloadBookings4AutoComplete && value)
                    Task.Factory.StartNew(() =>
                    {
                        // Builds a fresh list from all of the current user's bookings, skipping
                        // any that Common.IsInAutoCompleteList reports as already present, then
                        // publishes it and clears the flag from the worker thread.
                        var rc = new List<Booking>();
                        foreach (var b in IUContainer.Resolve<Main>().Booking.GetAll(ProgramInfo.CurrentUser, false))
                            if (!Common.IsInAutoCompleteList(b, rc))
                                rc.Add(b);
                        AutoCompleteBookings = rc;
                        ReloadBookings4AutoComplete = false;
                    });
            }
        }

        /// <summary>
        /// Null until the first rebuild, because the flag starts false and is set only by a
        /// repository update.
        /// </summary>
        private List<Booking> _AutoCompleteBookings = null;
        public List<Booking> AutoCompleteBookings
        {
            get => _AutoCompleteBookings;
            set
            {
                _AutoCompleteBookings = value;
                OnPropertyChanged("AutoCompleteBookings");
            }
        }

        public double AutoCompleteWindowSizeW
        {
            get => IUContainer.Resolve<AutoCompleteFilterEditor>().GetAutoCompleteWindowSize().Width;
            set
            {
                // Each dimension is saved on its own, with -1 passed for the dimension that is not
                // being changed.
                IUContainer.Resolve<AutoCompleteFilterEditor>().SaveAutoCompleteWindowSize(value, -1d);
                OnPropertyChanged("AutoCompleteWindowSizeW");
            }
        }

        public double AutoCompleteWindowSizeH
        {
            get => IUContainer.Resolve<AutoCompleteFilterEditor>().GetAutoCompleteWindowSize().Height;
            set
            {
                IUContainer.Resolve<AutoCompleteFilterEditor>().SaveAutoCompleteWindowSize(-1d, value);
                OnPropertyChanged("AutoCompleteWindowSizeH");
            }
        }

        #endregion Properites

        #region Methods

        /// <summary>
        /// Reassigns the current colour set and translated booking kinds to each month booking. It
        /// then assigns a new list to ProgramInfo.MonthBookings, so the property receives a
        /// different list reference even though the items are the same. The method always returns
        /// true, and callers ignore the result.
        /// </summary>
        private bool ChangeColor()
        {
            var lBk = new List<Booking>();
            foreach (var b in ProgramInfo.MonthBookings)
            {
                b.BookingColors = ProgramSetting.BookingColors;
                b.TranslatedKinds = ProgramInfo.TranslatedBookingKinds;
                lBk.Add(b);
            }

            ProgramInfo.MonthBookings = lBk;

            return true;
        }

        /// <summary>
        /// Relays the repository's property name unchanged, which works because the wrapper
        /// properties here use the same names as the repository properties.
        /// </summary>
        private void ProgramSettings_Changed(object sender, PropertyChangedEventArgs e)
        {
            OnPropertyChanged(e.PropertyName);
        }

        /// <summary>
        /// Only sets the field and raises no notification; the expensive rebuild waits until the
        /// autocomplete filter next opens.
        /// </summary>
        private void ProgramInfo_Changed(object sender, EventArgs e)
        {
            _ReloadBookings4AutoComplete = true;
        }

        #endregion Methods

        #region Overrides

        /// <summary>
        /// Switching to this view needs no extra work, so the override is empty.
        /// </summary>
        public override void isSwitchToView()
        {
        }

        #endregion Overrides
    }
}
