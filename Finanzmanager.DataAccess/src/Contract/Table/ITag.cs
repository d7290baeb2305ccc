using System.Collections.Generic;
using Finanzmanager.Model;


namespace Finanzmanager.DataAccess.Contract.Table
{
    /// <summary>
    /// Contract for the tag table and for saving the tag links of bookings and recurring bookings.
    /// </summary>
    public interface ITag : ITableBase
    {
        /// <summary>
        /// Returns every stored tag as a list.
        /// </summary>
        List<Tag> GetAll();

        /// <summary>
        /// Gets the tag with the given Name or ID (If one of both is set)
        /// </summary>
        /// <param name="Name">Name of the Tag</param>
        /// <returns>Found Tag. Returns null when no Tag was found.</returns>
        Tag Get(Tag tag, bool useId = false);
        /// <summary>
        /// Looks a tag up by its name only; the overload above also takes a Tag and can match on
        /// its id when useId is true.
        /// </summary>
        Tag Get(string Name);
        
        /// <summary>
        /// Saves the relation between Tags and a Booking/RegularBooking
        /// </summary>
        /// <param name="AssociatedItemId">Id of the Booking/RegularBooking which is associated to the Tags</param>
        /// <param name="AssociatedItemType">Type of the associated item (Booking/RegularBooking)</param>
        /// <param name="Tags">All Tags which are associated</param>
        /// <returns>true, if Tag-Relation was inserted successfully</returns>
        bool SaveRelations(int AssociatedItemId, TagRelation.EAssociatedItemType AssociatedItemType, List<Tag> Tags);

        /// <summary>
        /// Inserts a Tag into the datebase and updates the Tag
        /// </summary>
        /// <param name="Tag">Tag to insert (And update)</param>
        /// <returns>true, if Tag was inserted successfully</returns>
        bool Insert(ref Tag Tag);
        /// <summary>
        /// Deletes a Tag
        /// </summary>
        /// <param name="Tag">Tag to delete</param>
        /// <returns>true, if Tag was deleted successfully</returns>
        bool Delete(Tag tag);
        /// <summary>
        /// Update a Tag
        /// </summary>
        /// <param name="Tag">Tag to update</param>
        /// <returns>true if Tag was updated successfully</returns>
        bool Update(Tag tag, string where);
    }
}
