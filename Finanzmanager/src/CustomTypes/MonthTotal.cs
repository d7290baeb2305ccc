/*
 * Aggregates one month's revenue and expenditure totals and derives the other expenditure and the
 * remaining amount, optionally adding a carry-over from the previous month.
 */
namespace Finanzmanager.CustomTypes
{
    public class MonthTotal
    {
        private decimal _CarryOverPrvMonth;

        public MonthTotal(){}

        public decimal Revenue { get; set; }

        public decimal Expenditure { get; set; }

        public decimal RegularExpenditure { get; set; }

        public decimal RegularRevenue { get; set; }

        /// <summary>
        /// Example: Expenditure 800 with RegularExpenditure 500 gives 300.
        /// </summary>
        public decimal OtherExpenditure { get { return this.Expenditure - this.RegularExpenditure; } }

        public decimal Remaining
        {
            get
            {
                // With Revenue 1000, Expenditure 800 and a carry-over of 150, Remaining is 350
                // when ConsiderCarryOver is set and 200 otherwise.
                if (this.ConsiderCarryOver)
                {
                    return (this.Revenue - this.Expenditure) + this._CarryOverPrvMonth;
                }

                else
                {
                    return this.Revenue - this.Expenditure;
                }
            }
        }

        /// <summary>
        /// Write-only; the value only takes effect through Remaining and is 0 until set.
        /// </summary>
        public decimal CarryOverPrvMonth
        {
            set
            {
                this._CarryOverPrvMonth = value;
            }
        }

        public bool ConsiderCarryOver { get; set; }
    }
}
