using System.Linq;
using TimeZoneConverter;

namespace Finanzmanager.CustomTypes
{
    /// <summary>
    /// Time zone names for the web service, which expects Olson (IANA) names such as
    /// "Europe/Berlin".
    /// </summary>
    public static class TimeZone
    {
        /// <summary>
        /// Maps a Windows time zone id (e.g. "W. Europe Standard Time") to its Olson name. An id
        /// that already is an Olson name is returned as is; an unknown id gives the fallback.
        /// </summary>
        public static string TimeZoneIdToOlson(string WindowsId, string Fallback)
        {
            if (TZConvert.TryWindowsToIana(WindowsId, out string lOlson))
                return lOlson;

            return TZConvert.KnownIanaTimeZoneNames.Contains(WindowsId) ? WindowsId : Fallback;
        }
    }
}
