/*
 * Declares the virtual folder table contract: list all folders, fetch one by Id, and insert,
 * update or delete a folder, each write returning a success flag.
 */
using System.Collections.Generic;
using Finanzmanager.Model;


namespace Finanzmanager.DataAccess.Contract.Table
{
    public interface IVirtualFolder : ITableBase
    {
        List<VirtualFolder> GetAll();
        VirtualFolder Get(int Id);
        bool Insert(VirtualFolder VirtualFolder);
        bool Update(VirtualFolder VirtualFolder);
        bool Delete(VirtualFolder VirtualFolder);
    }
}
