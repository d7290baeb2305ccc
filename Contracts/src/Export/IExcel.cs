/*
 * Declares an export of nested dictionaries to a file named by Dateiname, returning a bool. It
 * also declares three parameterless events, for failure, for success and for a month finished.
 */
using System.Collections.Generic;

namespace Contracts.Export {
    public interface IExcel {
        /// <summary>
        /// CSVForEachYear defaults to true when it is left out.
        /// </summary>
        bool ExportDataTable2Excel( string Dateiname, Dictionary<string, Dictionary<string, object>> Values, bool CSVForEachYear = true );

        event CreationFailedEventHandler CreationFailed;

        event CreationSuccessfulEventHandler CreationSuccessful;

        event MonthCreationSuccessfulEventHandler MonthCreationSuccessful;

        public delegate void CreationFailedEventHandler();

        public delegate void CreationSuccessfulEventHandler();

        public delegate void MonthCreationSuccessfulEventHandler();
    }
}
