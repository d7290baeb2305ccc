/*
 * Joins one tag to one item by ID, where AssociatedItemType tells which kind of item
 * AssociatedItemID refers to: a booking, a regular booking or a booking template. A new instance
 * starts with both IDs at 0 and the type NotSet, and every setter records the change through
 * OnPropertyChanged.
 */
using Finanzmanager.Model.Base;

namespace Finanzmanager.Model
{
    public class TagRelation : ModelBase
    {
        public enum EAssociatedItemType
        {
            /// <summary>
            /// NotSet is 0, the default of the backing field, so a relation whose type was never
            /// assigned reads as NotSet.
            /// </summary>
            NotSet = 0,
            Booking = 1,
            RegularBooking = 2,
            BookingTemplate = 3
        }

        #region "Member"

        private int _TagID;
        private int _AssociatedItemID;
        private EAssociatedItemType _AssociatedItemType;

        #endregion

        #region "Constructors"

      public TagRelation()
         : base()
      {}

      #endregion

        #region "Properties"
        /// <summary>
        /// Die Id des verknpften Items (Typ ist abhängig von der Property AssociatedItemType)
        /// </summary>
        public int AssociatedItemID
        {
            get { return _AssociatedItemID; }
            set
            {
                _AssociatedItemID = value;
                OnPropertyChanged("AssociatedItemID");
            }
        }

        /// <summary>
        /// Die ID des Tags welcher verknüpft ist.
        /// </summary>
        public int TagID
        {
            get { return _TagID; }
            set
            {
                _TagID = value;
                OnPropertyChanged("TagID");
            }
        }

        public EAssociatedItemType AssociatedItemType
        {
            get { return _AssociatedItemType; }
            set
            {
                _AssociatedItemType = value;
                OnPropertyChanged("AssociatedItemType");
            }
        }


        #endregion
    }
}
