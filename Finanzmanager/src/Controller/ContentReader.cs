using Finanzmanager.Classes.Functions;
using BankAccountBalance = Finanzmanager.CustomTypes.BankAccountBalance;
using Finanzmanager.DataAccess;
using Finanzmanager.Repositories;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;

namespace Finanzmanager.Controller
{
    /// <summary>
    /// Reads the data of the current user from the database into ProgramInfo. It runs at start and
    /// after every write; one instance is shared by the whole program (App.InitializeContainer), so
    /// IsBusy tells every caller whether a read is running. Reads run one after another, and the
    /// views learn of a finished read through ProgramInfo.RepositoryUpdated.
    /// </summary>
    public class ContentReader
    {
        private readonly object _ReadLock = new object();
        private int _RunningReads;

        [Dependency]
        public IUnityContainer IUContainer { get; set; }

        private ProgramInfo ProgramInfo => IUContainer.Resolve<ProgramInfo>();
        private Main Main => IUContainer.Resolve<Main>();

        /// <summary>
        /// True while a read is running or waiting.
        /// </summary>
        public bool IsBusy => _RunningReads > 0;

        /// <summary>
        /// Reads years, categories, tags, bank accounts with their monthly balances, regular
        /// bookings, templates, the bookings of the selected month (with the previews of the
        /// regular bookings still to come) and the auto-completion list. At start the current
        /// month is selected and the regular bookings that fell due since the last run are written
        /// first.
        /// </summary>
        public void ReadAll()
        {
            Interlocked.Increment(ref _RunningReads);
            try
            {
                lock (_ReadLock)
                {
                    Model.User lUser = ProgramInfo.CurrentUser;
                    ProgramInfo.ReadProgress = 10;

                    if (ProgramInfo.IsApplicationOnStartup)
                    {
                        ProgramInfo.SelectedMonth = (byte)DateTime.Now.Month;
                        IUContainer.Resolve<RegularBooking>().CheckAndWriteRegular(lUser);
                    }

                    List<Model.Booking> lAllBookings = Main.Booking.GetAll(lUser) ?? new List<Model.Booking>();
                    ProgramInfo.YearsInDatabase = Main.Booking.GetAllYears();
                    ProgramInfo.Categories = Main.Category.GetAll();
                    ProgramInfo.Tags = Main.Tags.GetAll();
                    ProgramInfo.RegularBookings = Main.RegularBooking.GetAll(lUser);
                    ProgramInfo.BookingTemplates = Main.BookingTemplate.GetAll(lUser);
                    ProgramInfo.ReadProgress = 30;

                    // The pseudo account "Bilanz" (negative ID, as in the web sync) stands for all
                    // accounts of the user and starts with the month of the first booking.
                    List<Model.BankAccount> lBankAccounts = Main.BankAccount.GetAll(lUser.ID);
                    DateTime lFirstBooking = lAllBookings.Count > 0 ? lAllBookings.Min(lBooking => lBooking.Date) : DateTime.Now;
                    lBankAccounts.Add(new Model.BankAccount { ID = -2, User = lUser, Name = "Bilanz", IsBalance = true, StartDate = new DateTime(lFirstBooking.Year, lFirstBooking.Month, 1) });

                    // The selected year is counted even before it holds a booking, so its months
                    // carry the balance forward.
                    List<string> lYears = new List<string>(ProgramInfo.YearsInDatabase);
                    if (!lYears.Contains(ProgramInfo.SelectedYear)) lYears.Add(ProgramInfo.SelectedYear);

                    List<BankAccountBalance> lBalances = new List<BankAccountBalance>();
                    using (BankAccount lCalculator = IUContainer.Resolve<BankAccount>())
                    {
                        foreach (Model.BankAccount lBankAccount in lBankAccounts)
                            lBalances.AddRange(lBankAccount.IsBalance ? lCalculator.GetBalance(lBankAccount, new List<BankAccountBalance>(), lAllBookings, new List<string>(lYears))
                                                                      : lCalculator.GetValues(lBankAccount, new List<BankAccountBalance>(), lAllBookings, new List<string>(lYears)));
                    }
                    ProgramInfo.BankAccounts = lBankAccounts;
                    ProgramInfo.BankAccountBalances = lBalances;
                    ProgramInfo.ReadProgress = 60;

                    List<Model.Booking> lMonthBookings = Main.Booking.GetMonthContent(ProgramInfo.SelectedYear, ProgramInfo.SelectedMonth, lUser, lAllBookings);
                    lMonthBookings.AddRange(IUContainer.Resolve<RegularBooking>().GetPreviewBookings(new DateTime(Convert.ToInt32(ProgramInfo.SelectedYear), ProgramInfo.SelectedMonth, 1), 0, lMonthBookings));
                    lMonthBookings.ForEach(lBooking =>
                    {
                        lBooking.BookingColors = IUContainer.Resolve<Repositories.ProgramSetting>().BookingColors;
                        lBooking.TranslatedKinds = ProgramInfo.TranslatedBookingKinds;
                    });
                    ProgramInfo.MonthBookings = lMonthBookings;
                    ProgramInfo.ReadProgress = 80;

                    RefreshAutoCompleteContent(lAllBookings);
                }

                ProgramInfo.ReportThatRepositoryIsUpdated();
            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(Common.CreateNewException("Function [ReadAll] Class [ContentReader]", ex), true);
            }
            finally
            {
                ProgramInfo.ReadProgress = 0;
                Interlocked.Decrement(ref _RunningReads);
            }
        }

        /// <summary>
        /// Sets the bookings offered by the purpose auto-completion: each booking once, a booking
        /// counting as known when purpose, category and bank account match an earlier one
        /// (Common.IsInAutoCompleteList).
        /// </summary>
        public void RefreshAutoCompleteContent(List<Model.Booking> Bookings)
        {
            List<Model.Booking> lAutoComplete = new List<Model.Booking>();
            Dictionary<double, List<Model.Booking>> lSamePurpose = new Dictionary<double, List<Model.Booking>>();

            foreach (Model.Booking lBooking in Bookings)
            {
                double lPurpose = lBooking.GetCustomHashCode("Purpose", true);
                if (!lSamePurpose.ContainsKey(lPurpose)) lSamePurpose.Add(lPurpose, new List<Model.Booking>());

                if (Common.IsInAutoCompleteList(lBooking, lSamePurpose[lPurpose])) continue;

                lSamePurpose[lPurpose].Add(lBooking);
                lAutoComplete.Add(lBooking);
            }

            ProgramInfo.AutoCompleteBookings = lAutoComplete;
        }
    }
}
