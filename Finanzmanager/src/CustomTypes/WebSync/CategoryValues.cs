/*
 * Data object for one category's expenditure and revenue per user, bank account and date string;
 * Date defaults to empty.
 */
namespace Finanzmanager.CustomTypes.WebSync
{
    public class CategoryValues 
    {
        public int CategoryID { get; set; }

        public int UserID { get; set; }

        public int BankAccountID { get; set; }

        public string Date { get; set; } = string.Empty;

        public decimal Expenditure { get; set; }

        public decimal Revenue { get; set; }
    }
}
