using System;
using Common = Finanzmanager.Classes.Functions.Common;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    /// <summary>
    /// Revenue and expenditure of one month, shown as one bar pair of the YearPage chart. The chart
    /// maps its points to MonthName, Revenue, Expenditure, the label texts and Tag.
    /// </summary>
    public class BarChartBooking
    {
        /// <summary>
        /// In stacked mode both series show the remaining amount, so it is labelled only once.
        /// </summary>
        private readonly bool _RenderAsStackedColumn;

        public BarChartBooking(bool renderAsStackedColumn)
        {
            _RenderAsStackedColumn = renderAsStackedColumn;
        }

        public int Year { get; set; }

        public byte Month { get; set; }

        public decimal Revenue { get; set; }

        public decimal Expenditure { get; set; }

        public decimal Remaining => Revenue - Expenditure;

        /// <summary>
        /// First day of the month; a double click on the bar opens the bookings of that month.
        /// </summary>
        public DateTime Tag { get; set; }

        public bool Use3CharMonthName { get; set; }

        /// <summary>
        /// Adds the year to the month name, for ranges over more than one year.
        /// </summary>
        public bool ShowLongMonthName { get; set; }

        /// <summary>
        /// For example "Mär" or "Mär 2024" with ShowLongMonthName.
        /// </summary>
        public string MonthName
        {
            get
            {
                string lMonthName = Use3CharMonthName ? Common.GetShortMonthName(Month) : Common.GetMonthName(Month);
                return ShowLongMonthName ? $"{lMonthName} {Year}" : lMonthName;
            }
        }

        public string RevenueLabelText => Utilities.Common.FormatCurrency(Revenue);

        public string ExpenditureLabelText => Utilities.Common.FormatCurrency(Expenditure);

        public string RemainingLabelText => Utilities.Common.FormatCurrency(Remaining);

        /// <summary>
        /// A month without an amount gets no label; in stacked mode the remaining amount is shown
        /// on the expenditure column only.
        /// </summary>
        public bool ShowRevenueLabel => !_RenderAsStackedColumn && Revenue != decimal.Zero;

        public bool ShowExpenditureLabel => _RenderAsStackedColumn ? Revenue != decimal.Zero || Expenditure != decimal.Zero : Expenditure != decimal.Zero;
    }
}
