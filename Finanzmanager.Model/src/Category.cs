/*
 * Specializes CategoryBase with a Category-typed Parent and Children that hide the base members.
 * It adds expenditure and revenue totals, plus label texts that pair the name with a formatted
 * amount. Setters call OnPropertyChanged, and FullName and GetRuleCompareValue replace the base
 * versions.
 */
using System;
using System.Collections.Generic;
using Finanzmanager.Utilities;

namespace Finanzmanager.Model {
    public class Category : CategoryBase {
        #region Default Values

        private List<Category> _Children = new List<Category>();
        private Category _Parent;
        private decimal _Expenditure;
        private decimal _Revenue;

        #endregion //Default Values

        #region Constructors

        public Category() : base() { }
        /// <summary>
        /// The base constructor copies ID, name and the base-typed parent and children; this
        /// constructor copies the totals and the Category-typed parent and children. Children
        /// receives the same Category objects, not copies.
        /// </summary>
        public Category(Category defaultContent) : base(defaultContent) {
            _OnInitialize = true;
            Expenditure = defaultContent.Expenditure;
            Revenue = defaultContent.Revenue;
            Parent = defaultContent.Parent;
            defaultContent.Children.ForEach(lCategory => Children.Add(lCategory));
            _OnInitialize = false;
        }

        #endregion //Constructors

        public new Category Parent {
            get { return _Parent; }
            set {
                // Assigns only on a real change: from a non-null parent to a value it does not
                // equal, or from null to non-null. Unlike the base setter, it writes ParentID
                // through its property, so ParentID is notified too. A parent with ID 4 sets
                // ParentID to 4, and null sets it to 0.
                if (this.Parent != null && !Parent.Equals(value) || value != null && this.Parent == null) {
                    _Parent = value;
                    ParentID = Convert.ToInt32(value == null ? 0 : value.ID);
                    OnPropertyChanged(nameof(Parent));
                }
            }
        }

        public new List<Category> Children {
            get { return _Children; }
            set {
                _Children = value;
                OnPropertyChanged(nameof(Children));
            }
        }

        public bool isChild {
            get {
                if (ParentID <= 0 || Parent == null) { return false; }
                return true;
            }
        }

        public decimal Expenditure {
            get { return _Expenditure; }
            set {
                _Expenditure = value;
                OnPropertyChanged(nameof(Expenditure));
            }
        }

        public decimal Revenue {
            get { return _Revenue; }
            set {
                _Revenue = value;
                OnPropertyChanged(nameof(Revenue));
            }
        }

        public string RevenueLabelText => $"{Name}, {Common.FormatCurrency(Revenue)}";
        public string ExpenditureLabelText => $"{Name}, {Common.FormatCurrency(Expenditure)}";

        #region Utility Functions & Methods

        public override string FullName {
            get {
                if (Parent == null) { return Name; }
                return $"{Name} ({Parent.Name})";
            }
        }

        public override string GetRuleCompareValue() {
            return Name;
        }
        #endregion
    }
}
