/*
 * Holds the update notes read from the version file. Updater fills the three string lists by
 * matching these property names to XML element names, and it appends notices to Notifications.
 */
namespace Finanzmanager.WebUpdater.Model
{
    using System.Collections.Generic;

    public class Changelog
    {
        public List<string> New { get; set; } = new List<string>();

        public List<string> Bugfixes { get; set; } = new List<string>();

        public List<string> Improvements { get; set; } = new List<string>();

        public Changelog()
        {
            this.Notifications = new List<Notification>();
            this.New = new List<string>();
            this.Bugfixes = new List<string>();
            this.Improvements = new List<string>();
        }

        /// <summary>
        /// This list has no inline initializer, so it exists only because the constructor creates
        /// it; GetNotificationInfo adds to it and never clears it.
        /// </summary>
        public List<Notification> Notifications { get; set; }
    }
}
