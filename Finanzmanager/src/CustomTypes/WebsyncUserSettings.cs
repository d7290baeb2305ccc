using System;
using System.Globalization;

using Finanzmanager.Utilities;

namespace Finanzmanager.CustomTypes
{
    /// <summary>
    /// Culture-dependent formatting settings sent to the mobile client during sync.
    /// </summary>
    public class WebSyncUserSettings
    {
        /// <summary>
        /// Trennzeichen bei Tausender-Zahlen
        /// </summary>
        public string T_Delimiter
        {
            get
            {
                // Read from CurrentUICulture on every access, not stored.
                return System.Globalization.CultureInfo.CurrentUICulture.NumberFormat.NumberGroupSeparator;
            }
        }
        /// <summary>
        /// Trennzeichen bei Dezimalzahlen
        /// </summary>
        public string D_Delimiter
        {
            get
            {
                return System.Globalization.CultureInfo.CurrentUICulture.NumberFormat.CurrencyDecimalSeparator;
            }
        }
        /// <summary>
        ///     This property returns the number of seconds since 
        /// 	the epoch (1970-01-01T00:00:00Z).
        /// </summary>
        public int LastSync
        {
            get
            {
                // Unix time in whole seconds, recomputed on each read. For example, 86400 means
                // one day after the epoch.
                return (int)System.Math.Abs((DateTime.Now.ToUniversalTime() - new DateTime(1970, 1, 1, 0, 0, 0)).TotalSeconds);
            }
        }

        /// <summary>
        ///     Diese Eigenschaft gibt das Währungsformat der aktuellen Kultur an.
        /// </summary>
        public String CurrencyFormat
        {
            get
            {
                return this.GetCurrencyFormat();
            }
        }

        /// <summary>
        /// Ob die Gegenbuchungen berücksichtigt werden sollen
        /// </summary>
        public Boolean ConsiderOffsetBookings
        {
            get;
            set;
        }

        /// <summary>
        /// Builds a "#" placeholder pattern. A formatted amount of 1 that starts with a digit gives
        /// "# " plus the sign; otherwise the sign comes first, as in "$ #".
        /// </summary>
        private String GetCurrencyFormat()
        {
            try
            {
                //Beginnt die Formatierung von C mit einer Zahl ?
                if (Common.IsNumeric(String.Format("{0:c}", 1).Substring(0, 1)))
                    return "# " + this.GetHtmlCurrencySign(); //Wenn ja die Zahl in der Formatierung Voranstellen

                return this.GetHtmlCurrencySign() + " #";  //Ansonsten den String zuerst setzen
            }

            catch 
            {
                // If the check throws, the number-first pattern is used.
                return "# " + this.GetHtmlCurrencySign(); //Im Fehlerfall die Zahl in der Formatierung Voranstellen
            }
        }

        /// <summary>
        /// The euro and pound signs are returned as HTML entities. Any other symbol is returned as
        /// it stands.
        /// </summary>
        private String GetHtmlCurrencySign()
        {
            switch (CultureInfo.CurrentUICulture.NumberFormat.CurrencySymbol)
            {
                case "€":
                    return "&euro;";
                case "£":
                    return "&pound;";
                case "$":
                    return "$";
                default:
                    return CultureInfo.CurrentUICulture.NumberFormat.CurrencySymbol;
            }
        }
    }
}
