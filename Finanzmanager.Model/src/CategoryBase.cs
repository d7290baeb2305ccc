/*
 * Base type for categories: a name, a parent link with its numeric ParentID, child categories and
 * a utilization count. The Parent setter keeps ParentID in step with Parent. FullName appends the
 * parent's name when both a parent and a positive ParentID are present.
 */
using Finanzmanager.Model.Base;
using System;
using System.Collections.Generic;

namespace Finanzmanager.Model {
    public class CategoryBase : ModelBase {
        #region Default Values

        /// <summary>
        /// Has no initializer, so Name reads null until it is set; the setter turns null into an
        /// empty string.
        /// </summary>
        private string _Name;
        private int _ParentID;
        private int _Utilization;
        private List<CategoryBase> _Children = new List<CategoryBase>();
        private CategoryBase _Parent;

        #endregion //Default Values

        #region Constructors

        public CategoryBase() { }

        public CategoryBase(CategoryBase Category) {
            _OnInitialize = true;
            ID = Category.ID;
            Name = Category.Name;
            // Parent is copied before ParentID, so the source's ParentID is what ends up stored,
            // even where it differs from the parent's ID.
            Parent = Category.Parent;
            ParentID = Category.ParentID;
            Category.Children.ForEach(lCategory => Children.Add(lCategory));
            _OnInitialize = false;
        }

        #endregion //Constructors

        public string Name {
            get { return _Name; }
            set {
                if (value == null) { value = string.Empty; }
                _Name = value;
                OnPropertyChanged(nameof(Name));
            }
        }

        public CategoryBase Parent {
            get { return _Parent; }
            set {
                // Writes _ParentID directly, so only Parent is notified, not ParentID.
                if (this.Parent != null && !Parent.Equals(value) || value != null && this.Parent == null) {
                    _Parent = value;
                    _ParentID = Convert.ToInt32(value == null ? 0 : value.ID);
                    OnPropertyChanged(nameof(Parent));
                }
            }
        }

        public int ParentID {
            get { return _ParentID; }
            set {
                _ParentID = value;
                OnPropertyChanged(nameof(ParentID));
            }
        }

        public List<CategoryBase> Children {
            get { return _Children; }
            set {
                _Children = value;
                OnPropertyChanged(nameof(Children));
            }
        }

        public virtual string FullName {
            get {
                // Both a positive ParentID and a Parent are needed. A category named Fuel under a
                // parent named Car reads Fuel (Car).
                if (ParentID <= 0 || Parent == null) { return Name; }
                return $"{Name} ({Parent.Name})";
            }
        }

        public int Utilization {
            get { return _Utilization; }
            set {
                _Utilization = value;
                OnPropertyChanged(nameof(Utilization));
            }
        }

        public override string ToString() {
            return $"{ID}#{Name}";
        }
    }

}
