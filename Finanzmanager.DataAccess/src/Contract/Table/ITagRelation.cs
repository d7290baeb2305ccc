using Finanzmanager.Model;
using System.Collections.Generic;


namespace Finanzmanager.DataAccess.Contract.Table
{
    /// <summary>
    /// Contract for the link table between tags and the items they label, where the item is a
    /// Booking or a RegularBooking told apart by EAssociatedItemType.
    /// </summary>
    public interface ITagRelation : ITableBase
    {
        /// <summary>
        /// Returns all relations of every associated item type; the overload below filters by type.
        /// </summary>
        List<TagRelation> GetAll();
        /// <summary>
        /// Gets all associated Tag-Relations to the given Type
        /// </summary>
        /// <param name="AssociatedItemType">Associated Type</param>
        /// <returns>List of Tag-Relations</returns>
        List<TagRelation> GetAll(TagRelation.EAssociatedItemType AssociatedItemType);
        /// <summary>
        /// Inserts a Tag-Relation into the database
        /// </summary>
        /// <param name="TagRelation">Tag-Relation to insert</param>
        /// <returns>true, if Tag-Relation was inserted succesdfully</returns>
        bool Insert(TagRelation TagRelation);
        /// <summary>
        /// Delete all Tag-Relations assoiciated to a booking
        /// </summary>
        /// <param name="Booking">Booking where the Tags should be deleted</param>
        /// <returns>true, if Tags were deleted successfully</returns>
        bool Delete(Booking Booking);
        /// <summary>
        /// Delete all Tag-Relations assoiciated to a tag
        /// </summary>
        /// <param name="tag">Tag where the relations should be deleted</param>
        /// <returns>true, if Tags were deleted successfully</returns>
        bool Delete(Tag tag);
        /// <summary>
        /// Deletes the Tag-Relation for the given associated item id and type
        /// </summary>
        /// <param name="AssociatedItemId">Id of the booking/regularbooking</param>
        /// <param name="AssociatedItemType">Type of the associated item</param>
        /// <returns>true if Tag-Relation was deleted successfully</returns>
        bool Delete(int AssociatedItemId, TagRelation.EAssociatedItemType AssociatedItemType);
        /// <summary>
        /// Deletes a given Tag-Relation
        /// </summary>
        /// <param name="TagRelation">Tag to delete</param>
        /// <returns>true if Tag-Relation was deleted successfully</returns>
        bool Delete(TagRelation TagRelation);
        /// <summary>
        /// Deletes all Tag-Relations from given Regular-Booking
        /// </summary>
        /// <param name="RegularBooking">Regular-Booking</param>
        /// <returns>true if Tag-Relation were deleted successfully</returns>
        bool Delete(RegularBooking RegularBooking);
    }
}
