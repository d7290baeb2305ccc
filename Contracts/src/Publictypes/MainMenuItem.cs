/*
 * Describes one node of a main menu tree as plain settable data. A node holds its header, icon,
 * name, lngKey and Tag strings, a WPF Visibility, check and block flags, an item type and optional
 * binding settings. Items nest through SubItems, so a menu is a list of root items that each hold
 * their children. IXmlMenuReader returns such lists. The constructor makes all strings empty and
 * SubItems an empty list, so a new item has no children and no binding.
 */
using System.Collections.Generic;
using System.Windows;

namespace Contracts.Publictypes {
    public class MainMenuItem {
        private bool _isToplevelItem;
        private string _Header;
        private string _Icon;
        private string _Name;
        private string _lngKey;
        private string _Tag;
        private List<MainMenuItem> _SubItems;
        private MainMenuItem.ItemTyp _Typ;
        private Visibility _Visibility;
        private bool _isCheckable;
        private bool _isChecked;
        private bool _isBlockable;
        private bool _EnableBinding;
        private string _BindingSource;
        private string _BindingPath;
        private string _BindingProperty;

        /// <summary>
        /// Visibility starts as Visible and all four bool flags start false.
        /// </summary>
        public MainMenuItem() {
            this.isToplevelItem = false;
            this.Header = string.Empty;
            this.Icon = string.Empty;
            this.Name = string.Empty;
            this.lngKey = string.Empty;
            this.Tag = string.Empty;
            this.SubItems = new List<MainMenuItem>();
            this.Visibility = Visibility.Visible;
            this.isCheckable = false;
            this.isChecked = false;
            this.isBlockable = false;
            this.EnableBinding = false;
            this.BindingSource = string.Empty;
            this.BindingPath = string.Empty;
            this.BindingProperty = string.Empty;
        }

        public bool isToplevelItem {
            get {
                return this._isToplevelItem;
            }

            set {
                this._isToplevelItem = value;
            }
        }

        public string Header {
            get {
                return this._Header;
            }

            set {
                this._Header = value;
            }
        }

        public string Icon {
            get {
                return this._Icon;
            }

            set {
                this._Icon = value;
            }
        }

        public string Name {
            get {
                return this._Name;
            }

            set {
                this._Name = value;
            }
        }

        public string lngKey {
            get {
                return this._lngKey;
            }

            set {
                this._lngKey = value;
            }
        }

        public string Tag {
            get {
                return this._Tag;
            }

            set {
                this._Tag = value;
            }
        }

        /// <summary>
        /// The setter stores any list, including null. HasSubitems reads Count, so a null list
        /// makes that property throw a NullReferenceException.
        /// </summary>
        public List<MainMenuItem> SubItems {
            get {
                return this._SubItems;
            }

            set {
                this._SubItems = value;
            }
        }

        /// <summary>
        /// True when SubItems has at least one entry. For example, one child gives Count 1 and
        /// true, and an empty list gives false.
        /// </summary>
        public bool HasSubitems {
            get {
                if (SubItems.Count > 0) {
                    return true;
                }
                return false;
            }
        }

        /// <summary>
        /// The constructor never sets _Typ, so a new item has the enum default 0, which is
        /// Separator.
        /// </summary>
        public MainMenuItem.ItemTyp Typ {
            get {
                return this._Typ;
            }

            set {
                this._Typ = value;
            }
        }

        public Visibility Visibility {
            get {
                return this._Visibility;
            }

            set {
                this._Visibility = value;
            }
        }

        public bool isCheckable {
            get {
                return this._isCheckable;
            }

            set {
                this._isCheckable = value;
            }
        }

        public bool isChecked {
            get {
                return this._isChecked;
            }

            set {
                this._isChecked = value;
            }
        }

        public bool isBlockable {
            get {
                return this._isBlockable;
            }

            set {
                this._isBlockable = value;
            }
        }

        /// <summary>
        /// Flag stored next to BindingSource, BindingPath and BindingProperty. Nothing here checks
        /// that those strings are filled when it is true.
        /// </summary>
        public bool EnableBinding {
            get {
                return this._EnableBinding;
            }

            set {
                this._EnableBinding = value;
            }
        }

        public string BindingSource {
            get {
                return this._BindingSource;
            }

            set {
                this._BindingSource = value;
            }
        }

        public string BindingPath {
            get {
                return this._BindingPath;
            }

            set {
                this._BindingPath = value;
            }
        }

        public string BindingProperty {
            get {
                return this._BindingProperty;
            }

            set {
                this._BindingProperty = value;
            }
        }

        /// <summary>
        /// Members take the values 0 to 3 in declaration order, so Separator is 0 and is the
        /// default of any unset ItemTyp.
        /// </summary>
        public enum ItemTyp {
            Separator,
            Normal,
            MenuItem,
            MenuOverride,
        }
    }
}
