/*
 * Declares a check of a database against a required Version, given its path, password and
 * connection string.
 */
using System;

namespace Contracts.Database {
    public interface IDatabaseUpdater {
        bool CheckDatabase( Version RequiredVersion, string Path, string Password, string ConnectionString );
    }
}
