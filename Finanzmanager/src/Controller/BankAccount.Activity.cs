using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Functions.Comparer;
using BankAccountBalance = Finanzmanager.CustomTypes.BankAccountBalance;
using Finanzmanager.Model;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Linq;

namespace Finanzmanager.Controller
{

    #region .:: Bankkontenactivity ::.
    /// <summary>
    /// Bankkontenactivity
    /// </summary>
    public partial class BankAccount : IDisposable
    {

        #region .:: Properties ::.
        /// <summary>
        /// IUnityContainer
        /// </summary>
        [Dependency]
        public IUnityContainer IUContainer
        {
            get;
            set;
        }

        #region .:: Repositories/Readonly ::.
        /// <summary>
        /// ProgramInfo
        /// </summary>
        private global::Finanzmanager.Repositories.ProgramInfo ProgramInfo
        {
            get
            {
                return this.IUContainer.Resolve<global::Finanzmanager.Repositories.ProgramInfo>();
            }
        }
        #endregion
        #endregion


        #region .:: Methode ::.
        /// <summary>
        /// Berechnet den kompletten Bilanzverlauf eines Bankkontos
        /// </summary>
        /// <param name="BankAccount">BankAccount</param>
        /// <param name="CurrentValues">Bereits berechnete werten</param>
        /// <param name="AllBookings">Alle Buchungen</param>
        /// <param name="ToConsiderYears">Zu berücksichtigende Jahre</param>
        /// <returns>Kompletten Bilanzverlauf</returns>
        public List<BankAccountBalance> GetValues(Finanzmanager.Model.BankAccount BankAccount, List<BankAccountBalance> CurrentValues, List<Booking> AllBookings, List<string> ToConsiderYears = null)
        {
            try
            {
                //Bilanzarray enthält errechnete Werte (Betrag/Jahr/Monat/Bilanz) einer joden Jahres/Monatskombinatuion
                //Rückgabewert des Moduls
                List<BankAccountBalance> lBankAccountBalance = new List<BankAccountBalance>();

                //Startbilanz auf Kontostart setzen
                decimal lBalance = BankAccount.StartBalance;

                //Jahre aufsortieren
                List<string> lYears = ToConsiderYears ?? new List<string>(this.ProgramInfo.YearsInDatabase);
                // The year strings are sorted ascending so lBalance is carried forward month by
                // month; when ToConsiderYears is passed, the caller's list itself is sorted in
                // place.
                lYears.Sort(new ICStringIgnoreCase() { SortDirection = System.ComponentModel.ListSortDirection.Ascending });

                //Jahre ausfiltern, welche kleiner gleich dem aktuellen Jahr sind
                foreach (string lYear in lYears.FindAll(item => Convert.ToInt32(item) <= Convert.ToInt32(this.ProgramInfo.SelectedYear)))
                {
                    // Zwischenspeicherung
                    List<BankAccountBalance> lCurBankAccountBalance = CurrentValues.FindAll(Value => Value.Year == Convert.ToInt32(lYear)
                                                                                                     && Value.BankAccountID == BankAccount.ID);

                    //Jahre ausschliessen, welche nicht dem aktuellen Jahr entsprechen und bereits im Verlaufspeicher vorhanden sind
                    if (int.Parse(lYear) != Convert.ToInt32(this.ProgramInfo.SelectedYear) && lCurBankAccountBalance.Count == 12)
                    {
                        // A past year with exactly 12 stored entries for this account is reused as
                        // is and no bookings are summed for it; the selected year is always
                        // recalculated.
                        lBankAccountBalance.AddRange(lCurBankAccountBalance);

                        // After AddRange of 12 entries the list is non-empty, so Last() is the
                        // last stored entry of this year, taken in stored order rather than by
                        // month.
                        BankAccountBalance lLatestBilanzEntry = lBankAccountBalance.Last();
                        if (lLatestBilanzEntry != null)
                        {
                            //Nur wenn das aktuelle Jahr noch nach dem letzten Buchungseintrag ist, wird der Vorwert gesetzt
                            if (lLatestBilanzEntry.Year >= BankAccount.StartDate.Year)
                            {
                                // Year and month are compared separately, so a stored year later
                                // than the start year still carries its balance forward only when
                                // its last entry's month is at or after the start month, e.g.
                                // start 2019-06 and last entry 2020-03 keeps the previous
                                // lBalance.
                                if (lLatestBilanzEntry.Month >= BankAccount.StartDate.Month)
                                {
                                    lBalance = lBankAccountBalance.Last().Balance;
                                }
                            }
                        }
                    }
                    else
                    {
                        //Monate ausfiltern, die gleich 12 sind
                        for (byte lMonth = 1; lMonth <= 12; lMonth++)
                        {
                            //Buchungen des Bankkontos im gerade ausgewählten Jahr und Monat
                            foreach (Booking lBooking in AllBookings.FindAll(lMBooking => lMBooking.BankAccount != null
                                                                                                       && lMBooking.User != null
                                                                                                       && lMBooking.BankAccount.ID == BankAccount.ID
                                                                                                       && lMBooking.User.ID == BankAccount.User.ID
                                                                                                       && lMBooking.Month == lMonth
                                                                                                       && lMBooking.Year.ToString() == lYear))
                            {
                                //Buchungen vor Kontostart nicht berücksichtigen
                                if (lBooking.Date >= BankAccount.StartDate)
                                {
                                    //Bilanz für Buchungszeitpunkt gleich Buchungszeitpunkt setzen
                                    //Prüfen ob es bereits einen Bilanzeintrag mit den aktuellen Parametern gibt
                                    BankAccountBalance lValue = lBankAccountBalance.Find(item => item.Year == lBooking.Year && item.Month == lBooking.Month);
                                    // The first booking of a month creates the entry with the
                                    // running balance before that booking, then every booking of
                                    // the month is added to both that entry and lBalance, so entry
                                    // and running balance stay equal, e.g. 100 + 20 - 5 gives 115
                                    // for both.
                                    if (lValue == null)
                                    {
                                        //Jahr/Monat/Bilanz speichern
                                        lValue = new BankAccountBalance()
                                        {
                                            Year = lBooking.Year,
                                            Month = lBooking.Month,
                                            User = BankAccount.User,
                                            BankAccountID = BankAccount.ID,
                                            Balance = lBalance
                                        };
                                        lBankAccountBalance.Add(lValue);
                                    }
                                    //Bilanzbetrag berechnen
                                    lValue.Balance += lBooking.AmountWithSign;
                                    // lBalance is the running balance carried into later months
                                    // and years; a month with no bookings takes it unchanged.
                                    lBalance += lBooking.AmountWithSign;
                                }
                            }
                            //Hat noch immer keinen Eintrag in der Bilanzlist für Ausgewählten Monat oder altes Jahr (Beide Fälle sind abgedeckt)
                            if (lBankAccountBalance.Count <= 0 || lBankAccountBalance.FindAll(item => item.Month == lMonth && item.Year == int.Parse(lYear) && item.BankAccountID == BankAccount.ID).Count <= 0)
                            {
                                // Balance + Jahr + Monat gefiltert
                                BankAccountBalance lBankAccountBalances = new BankAccountBalance()
                                {
                                    Year = int.Parse(lYear),
                                    Month = lMonth,
                                    User = BankAccount.User,
                                    BankAccountID = BankAccount.ID,
                                };

                                //Den Betrag in den Monaten vor Kontostart auf 0 setzen
                                if ((lMonth >= BankAccount.StartDate.Month && int.Parse(lYear) == BankAccount.StartDate.Year) || int.Parse(lYear) > BankAccount.StartDate.Year)
                                {
                                    // Months from the start month of the start year onward, and
                                    // every later year, show the running balance, e.g. start
                                    // 2020-04 gives 0 for 2020-01 to 2020-03 and the balance from
                                    // 2020-04.
                                    lBankAccountBalances.Balance = lBalance;
                                }
                                else
                                {
                                    // Months before the account opened are set to zero, but
                                    // lBalance keeps the start balance for the following months.
                                    lBankAccountBalances.Balance = 0;
                                }

                                // Each month of a calculated year ends with one entry for this
                                // account, so a calculated year holds 12 entries and can be reused
                                // on a later call.
                                lBankAccountBalance.Add(lBankAccountBalances);
                            }
                        }
                    }
                }

                // The list holds entries in year order and month order within a calculated year,
                // but within a month created by bookings the order follows the booking list.
                return lBankAccountBalance;
            }
            catch (Exception ex)
            {
                // Any exception, including a year string that is not a number, is wrapped with the
                // method name before being rethrown.
                throw Common.CreateNewException("Function [GetValues] Class [BankAccount]", ex);
            }
        }

        /// <summary>
        /// Bilanzberechnung des Bankkontos
        /// </summary>
        /// <param name="BankAccount">Bankkontoverknüpfung</param>
        /// <param name="CurrentValues">Bereits errechnete Werte</param>
        /// <param name="AllBookings">Alle Buchungen</param>
        /// <param name="ToConsiderYears">berücksichtigende Jahre</param>
        /// <returns>Bilanz</returns>
        public List<BankAccountBalance> GetBalance(Finanzmanager.Model.BankAccount BankAccount, List<BankAccountBalance> CurrentValues, List<Booking> AllBookings, List<string> ToConsiderYears = null)
        {
            try
            {
                ///Bilanzarray enthält errechnete Werte (Betrag/Jahr/Monat/Bilanz) einer joden Jahres/Monatskombinatuion
                ///Rückgabewert des Moduls
                List<BankAccountBalance> lBankAccountBalance = new List<BankAccountBalance>();

                ///Startbilanz auf Kontostart setzen
                decimal lBalance = BankAccount.StartBalance;

                //Jahre aufsortieren
                List<string> lYears = ToConsiderYears ?? new List<string>(this.ProgramInfo.YearsInDatabase);
                lYears.Sort(new ICStringIgnoreCase() { SortDirection = System.ComponentModel.ListSortDirection.Ascending });

                //Jahre ausfiltern, welche kleiner gleich dem aktuellen Jahr sind
                foreach (string lYear in lYears.FindAll(item => Convert.ToInt32(item) <= Convert.ToInt32(this.ProgramInfo.SelectedYear)))
                {
                    int lIYear;

                    //Zwischenspeicherung
                    List<BankAccountBalance> lCurBankAccBalance = CurrentValues.FindAll(Value => Value.Year == Convert.ToInt32(lYear) && Value.BankAccountID == BankAccount.ID);

                    //Jahre ausschliessen, welche nicht dem aktuellen Jahr entsprechen und bereits im Verlaufspeicher vorhanden sind
                    if (int.Parse(lYear) != Convert.ToInt32(this.ProgramInfo.SelectedYear) && lCurBankAccBalance.Count == 12)
                    {
                        lBankAccountBalance.AddRange(lCurBankAccBalance);
                        // Unlike GetValues, the carried balance is taken from the last stored
                        // entry whatever the account start date is.
                        lBalance = lBankAccountBalance.Last().Balance;
                    }
                    else
                    {
                        lIYear = Convert.ToInt32(lYear);
                        //Monate ausfiltern, die gleich 12 sind
                        for (byte Month = 1; Month <= 12; Month++)
                        {
                            //Monate ausfiltern, wo die Buchungen nicht dem gerade ausgewählten Jahr entsprechen, und nicht vom Typ SEPABuchung sind
                            foreach (Booking lBooking in AllBookings.FindAll(lMBooking => !lMBooking.IsOffsetBooking && lMBooking.BankAccount != null && lMBooking.BankAccount.ID == BankAccount.ID && lMBooking.User != null && lMBooking.User.ID == BankAccount.User.ID && lMBooking.Date.Month == Month && lMBooking.Date.Year == lIYear))
                            {
                                //Bilanz für Buchungszeitpunkt gleich Buchungszeitpunkt setzen
                                //Prüfen ob es bereits einen Bilanzeintrag mit den aktuellen Parametern gibt
                                BankAccountBalance lBankAccountBalances = lBankAccountBalance.Find(item => item.Year == lBooking.Year && item.Month == lBooking.Month);
                                // Bookings are grouped by their Year and Month properties although
                                // they were selected by Date, so both must agree for a booking to
                                // land in the month it was selected for.
                                if (lBankAccountBalances == null)
                                {
                                    ///Jahr/Monat/Bilanz speichern
                                    lBankAccountBalances = new BankAccountBalance()
                                    {
                                        Year = lBooking.Year,
                                        Month = lBooking.Month,
                                        User = BankAccount.User,
                                        BankAccountID = BankAccount.ID,
                                        Balance = lBalance
                                    };
                                    lBankAccountBalance.Add(lBankAccountBalances);
                                }
                                ///Bilanzbetrag berechnen
                                lBankAccountBalances.Balance += lBooking.AmountWithSign;
                                lBalance += lBooking.AmountWithSign;
                            }
                            ///Hat noch immer keinen Eintrag in der Bilanzlist für Ausgewählten Monat oder altes Jahr (Beide Fälle sind abgedeckt)
                            if (lBankAccountBalance.Count <= 0 || lBankAccountBalance.FindAll(item => item.Month == Month && item.Year == int.Parse(lYear) && item.BankAccountID == BankAccount.ID).Count <= 0)
                            {
                                // Months without bookings carry the running balance, including
                                // months before the account start, which shows the start balance
                                // there instead of zero.
                                BankAccountBalance lBankAccountBalances = new BankAccountBalance()
                                {
                                    Year = lIYear,
                                    Month = Month,
                                    User = BankAccount.User,
                                    BankAccountID = BankAccount.ID,
                                    Balance = lBalance,
                                };
                                lBankAccountBalance.Add(lBankAccountBalances);
                            }
                        }
                    }
                }
                return lBankAccountBalance;
            }
            catch (Exception ex)
            {
                // The wrapped message names the method BilanzBerechnen rather than GetBalance.
                throw Common.CreateNewException("Function [BilanzBerechnen] Class [BankAccount]", ex);
            }
        }
        #endregion
    }
    #endregion
}
