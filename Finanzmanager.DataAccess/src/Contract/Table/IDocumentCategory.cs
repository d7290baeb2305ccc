using System.Collections.Generic;
using Finanzmanager.Model;


namespace Finanzmanager.DataAccess.Contract.Table
{
    /// <summary>
    /// Contract for the document category table, working on CategoryBase records; each write
    /// reports success as a bool rather than throwing.
    /// </summary>
    public interface IDocumentCategory : ITableBase
    {
        /// <summary>
        /// Returns every stored category as a list of CategoryBase, with no user or other filter
        /// taken.
        /// </summary>
        List<CategoryBase> GetAll();
        /// <summary>
        /// Updates the given Category
        /// </summary>
        /// <param name="Category">Category with updated values</param>
        /// <returns>true, if Category was updated successfully</returns>
        bool Update(CategoryBase Category);
        /// <summary>
        /// Deletes the given Category from the database
        /// </summary>
        /// <param name="Category">Category to delete</param>
        /// <returns>true, if Category was deleted successfully</returns>
        bool Delete(CategoryBase Category);
        /// <summary>
        /// Inserts the given Category to the database
        /// </summary>
        /// <param name="Category">Category to insert</param>
        /// <returns>true, if Category was inserted successfully</returns>
        bool Insert(CategoryBase Category);
    }
}
