/*
 * Declares one check of a database reached through a connection string, with a bool result.
 */
namespace Contracts.Database {
    public interface IDatabaseChecker {
        bool CheckDatabase( string ConnectionString );
    }
}
