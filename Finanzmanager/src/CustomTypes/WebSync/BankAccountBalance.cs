/*
 * Data object for a bank account's balance, expenditure and revenue on a date, keyed by user and
 * account; Date defaults to empty.
 */
namespace Finanzmanager.CustomTypes.WebSync
{
    public class BankAccountBalance 
    { 
        public int UserID { get; set; }

        public int BankAccountID { get; set; }

        public string Date { get; set; } = string.Empty;

        public decimal Balance { get; set; }

        public decimal Expenditure { get; set; }

        public decimal Revenue { get; set; }
    }
}
