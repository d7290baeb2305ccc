/*
 * Names a tag that can be linked to items. The copy constructor and RefreshObject copy the ID and
 * Name and then clear the change list.
 */
using Finanzmanager.Model.Base;

namespace Finanzmanager.Model
{
    public class Tag : ModelBase
    {
        #region "Member"

        private string _Name = string.Empty;

        #endregion

        #region "Constructors"

      public Tag()
         : base()
      { }

      public Tag(Tag Tag)
            : base()
        {
            _OnInitialize = true;
            RefreshObject(Tag);
            _OnInitialize = false;
        }

        #endregion

        #region "Properties"

        /// <summary>
        /// Der Name des Tag.
        /// </summary>
        public string Name
        {
            get { return _Name; }
            set
            {
                _Name = value;
                OnPropertyChanged("Name");
            }
        }
        #endregion


        #region "Mothodes"

        public virtual void RefreshObject(Tag Tag)
        {
            ID = Tag.ID;
            Name = Tag.Name;
            // Clearing here drops every change recorded earlier on this object, not just the ones
            // made by this copy.
            IsChanged = false;
        }

        public override string GetRuleCompareValue()
        {
            return Name;
        }
        #endregion

        public override string ToString()
        {
            // Falls back to the type name from object.ToString when Name is null or empty.
            return string.IsNullOrEmpty(Name) ? base.ToString() : Name;
        }
    }
}
