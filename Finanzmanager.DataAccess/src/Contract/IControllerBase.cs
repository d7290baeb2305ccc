/*
 * Declares what a table controller exposes: a table manager for database calls, the database info
 * and a Unity container.
 */
using Finanzmanager.Contracts.Database;
using Microsoft.Practices.Unity;

namespace Finanzmanager.DataAccess.Contract
{
    interface IControllerBase
    {
        ITable TableManager { get; }
        DatabaseInfo DatabaseInfo { get; }
        IUnityContainer IUnityContainer { get; }
    }
}
