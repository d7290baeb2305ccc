/*
 * Contract for document access, where file bytes are read and written apart from the other
 * document fields. Update writes the content as well unless UpdateFileContent is false.
 */
using System.Collections.Generic;

namespace Finanzmanager.DataAccess.Contract.Table
{
    public interface IDocument : Finanzmanager.DataAccess.Contract.ITableBase
    {
        List<Finanzmanager.Model.Document> GetAll();
        bool Update(Finanzmanager.Model.Document Document, bool UpdateFileContent = true);
        bool Insert(Finanzmanager.Model.Document Document);
        bool Delete(Finanzmanager.Model.Document Document);

        byte[] GetFileContent(int DocumentId);
        bool UpdateFileContent(int DocumentId, byte[] Content);
    }
}
