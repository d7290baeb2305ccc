/*
 * Data object for one booking received during web sync, whose text fields arrive encrypted;
 * Decrypt turns them into plain text in place using the given Surrogate.
 */
using System;
using System.Collections.Generic;

using Finanzmanager.AES;

namespace Finanzmanager.CustomTypes.WebSync
{
    class Booking
    {
        public int Id { get; set; }
        public int User_Id { get; set; }
        public int Booking_User_Id { get; set; }
        public string Amount { get; set; }
        public string Category_Name { get; set; }
        public string Bank_Account_Name { get; set; }
        public DateTime Date { get; set; }
        public string Offset_Bank_Account_Name { get; set; }
        public int Category_Id { get; set; }
        public int Bank_Account_Id { get; set; }
        public int Offset_Bank_Account_Id { get; set; }
        public int Is_Offset_Booking { get; set; }
        public int Is_Expenditure { get; set; }
        public string Notice { get; set; }
        public string Purpose { get; set; }
        public IList<Tag> Tags { get; set; }


        public void Decrypt(String Surrogate)
        {
            // Only the string fields and the tag names are decrypted; IDs, flags and Date stay as
            // received. Tags must not be null, and calling Decrypt twice would run already
            // decrypted text through Decrypt again.
            OpenSSL openSSL = new Finanzmanager.AES.OpenSSL(Surrogate);

            this.Notice = openSSL.Decrypt(this.Notice);
            this.Amount = openSSL.Decrypt(this.Amount);
            this.Purpose = openSSL.Decrypt(this.Purpose);
            this.Category_Name = openSSL.Decrypt(this.Category_Name);
            this.Bank_Account_Name = openSSL.Decrypt(this.Bank_Account_Name);
            this.Offset_Bank_Account_Name = openSSL.Decrypt(this.Offset_Bank_Account_Name);

            // Each tag builds its own OpenSSL instance from the same Surrogate.
            foreach (Tag tag in this.Tags)
                tag.Decrypt(Surrogate);
        }
    }
}
