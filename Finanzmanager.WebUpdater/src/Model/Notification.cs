/*
 * Describes one notice from the version file. The enum member names double as the XML element
 * names that Updater parses into Type, and it skips UnSet.
 */
namespace Finanzmanager.WebUpdater.Model
{
    using System.Security.Policy;

    public class Notification
    {
        public enum EType
        {
            UnSet = 0,
            Normal = 1,
            Important = 2
        }

        public EType Type { get; set; } = Notification.EType.Normal;
        
        public string Message { get; set; } = string.Empty;
    }
}
