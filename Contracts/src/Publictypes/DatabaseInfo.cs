/*
 * Wraps the single Version of a database, which IDatabase.GetDBInfos returns.
 */
using System;

namespace Contracts.Publictypes {
    public class DatabaseInfo {
        private Version _Version;

        public DatabaseInfo() {
            this.Version = new Version(0, 0, 0, 0);
        }

        public Version Version {
            get {
                return this._Version;
            }

            set {
                this._Version = value;
            }
        }
    }
}
