/*
 * Holds one balance figure for a bank account in a given month and year, together with the related
 * user and account objects; the copy constructor duplicates an existing entry.
 */
using Finanzmanager.Model;

namespace Finanzmanager.CustomTypes
{
    public class BankAccountBalance
    {
        //Default-Konstruktor
        public BankAccountBalance () { }

        //Kopier-Konstruktor
        public BankAccountBalance (BankAccountBalance BankAccountBalance)
        {
            // Copies year, account ID, balance, month and user; BankAccount is not assigned here,
            // so the copy starts with it null.
            this.Year = BankAccountBalance.Year;
            this.BankAccountID = BankAccountBalance.BankAccountID;

            this.Balance = BankAccountBalance.Balance;
            this.Month = BankAccountBalance.Month;
            
            this.User = BankAccountBalance.User;

        }

        public int BankAccountID { get; set; }
        public byte Month     { get; set; }
        public int Year      { get; set; }

        public decimal Balance  { get; set; }

        public User User    { get; set; }


        public BankAccount BankAccount { get; set; }

    }
}
