/*
 * Keeps a two-level booking category tree in step with the database and lets the user create,
 * rename and delete entries through commands bound to the view. The constructor registers the
 * commands and builds the tree. Every command reads the focused node. New and Edit prepare the
 * popup state (_EditCategory, _NewParent, CategoryName), which the Ok command hands to Save.
 * Delete works on the focused category directly. After each write, Refresh rebuilds the tree from
 * a fresh read of all categories and starts a background reload of content for the rest of the
 * program.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Linq;
using System.Threading.Tasks;
using System.Windows;
using Finanzmanager.Controller;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.Utilities.CustomTypes;
using Finanzmanager.ViewModel.Control;
using Microsoft.Practices.Unity;

namespace Finanzmanager.ViewModel.Window
{
    /// <summary>
    /// View model of the booking category tree: categories and their sub categories (two levels)
    /// are created and renamed through the input popup of the view, and deleted while no booking
    /// uses them.
    /// </summary>
    public class ManageCategories : ViewModelBase
    {
        #region fields
        /// <summary>
        /// Replaced as a whole by InitializeTreeView rather than edited in place, so the view
        /// rebinds through the property setter.
        /// </summary>
        private ObservableCollection<TreeItem> _CategoryTreeView = new ObservableCollection<TreeItem>();
        private TreeItem _FocusedRow;
        private bool _IsPopupOpen;
        private string _CategoryName = string.Empty;
        private string _ErrorText = string.Empty;

        /// <summary>
        /// Category renamed by the popup; null while the popup creates a new one.
        /// </summary>
        private Category _EditCategory;

        /// <summary>
        /// Parent of the category the popup creates; null for a top level category.
        /// </summary>
        private Category _NewParent;
        #endregion
        #region ctor
        public ManageCategories(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            CreateCommands();
            // The tree is filled synchronously here, so a database failure shows up as a message
            // box while the window is being created.
            InitializeTreeView();
        }
        #endregion
        #region properties

        /// <summary>
        /// One root node holding the top level categories and their sub categories.
        /// </summary>
        public ObservableCollection<TreeItem> CategoryTreeView
        {
            get => _CategoryTreeView;
            set
            {
                _CategoryTreeView = value;
                OnPropertyChanged(nameof(CategoryTreeView));
            }
        }

        public TreeItem FocusedRow
        {
            get => _FocusedRow;
            set
            {
                _FocusedRow = value;
                OnPropertyChanged(nameof(FocusedRow));
            }
        }

        public bool IsPopupOpen
        {
            get => _IsPopupOpen;
            set
            {
                _IsPopupOpen = value;
                OnPropertyChanged(nameof(IsPopupOpen));
            }
        }

        public string CategoryName
        {
            get => _CategoryName;
            set
            {
                // A null from the binding is stored as empty, so Save can call Trim without a null
                // check.
                _CategoryName = value ?? string.Empty;
                // Any edit of the name clears the notice left by a refused Save, so the popup
                // stops showing it once the user types.
                ErrorText = string.Empty;
                OnPropertyChanged(nameof(CategoryName));
            }
        }

        public string ErrorText
        {
            get => _ErrorText;
            set
            {
                _ErrorText = value;
                OnPropertyChanged(nameof(ErrorText));
            }
        }

        /// <summary>
        /// Null when nothing is focused, when the root node is focused, or when the node's
        /// DataContext is not a Category; Edit and Delete are enabled only while it is non-null.
        /// </summary>
        private Category FocusedCategory => FocusedRow != null && !FocusedRow.IsRootNode ? FocusedRow.DataContext as Category : null;

        #endregion
        #region methods

        private void CreateCommands()
        {
            Commands.Clear();
            // New needs only a focused row, so it also works on the root node, where it creates a
            // top-level category.
            Commands.Add("BtnNew", new Command("BtnNew", lng.GetValue("ManageCategories", "ContextMnuNew", "Kategorie anlegen"), new RelayCommand(CommandFired, o => FocusedRow != null)));
            Commands.Add("BtnEdit", new Command("BtnEdit", lng.GetValue("ManageCategories", "ContextMnuRename", "Kategorie umbenennen"), new RelayCommand(CommandFired, o => FocusedCategory != null)));
            Commands.Add("BtnDelete", new Command("BtnDelete", lng.GetValue("ManageCategories", "ContextMnuDelete", "Kategorie löschen"), new RelayCommand(CommandFired, o => FocusedCategory != null)));
            // Ok and Cancel can execute only while the popup is open.
            Commands.Add("BtnOk", new Command("BtnOk", lng.GetValue("Global", "BtnOk", "Ok"), new RelayCommand(CommandFired, o => IsPopupOpen)));
            Commands.Add("BtnCancel", new Command("BtnCancel", lng.GetValue("Global", "BtnCancel", "Abbrechen"), new RelayCommand(CommandFired, o => IsPopupOpen)));
        }

        private void CommandFired(object Parameter)
        {
            // Commands fire with their key as parameter; a null parameter is ignored.
            if (Parameter == null)
            {
                return;
            }

            switch (Parameter.ToString())
            {
                case "BtnNew":
                    // Only two levels exist: below a sub category the new one becomes its sibling.
                    _EditCategory = null;
                    // Example: with the root focused the parent is null, with top-level "Auto"
                    // focused it is "Auto", and with its child "Sprit" focused it is "Auto" again.
                    _NewParent = FocusedCategory == null ? null : (FocusedCategory.Parent ?? FocusedCategory);
                    // Clearing the name through the setter also clears any old error text.
                    CategoryName = string.Empty;
                    IsPopupOpen = true;
                    break;

                case "BtnEdit":
                    if (FocusedCategory == null) return;
                    _EditCategory = FocusedCategory;
                    CategoryName = _EditCategory.Name;
                    IsPopupOpen = true;
                    break;

                case "BtnOk":
                    // The popup stays open when Save refuses the name, so the user can correct it
                    // while the error text is shown.
                    if (Save())
                    {
                        IsPopupOpen = false;
                    }
                    break;

                case "BtnCancel":
                    IsPopupOpen = false;
                    break;

                case "BtnDelete":
                    Delete(FocusedCategory);
                    break;
            }
        }

        /// <summary>
        /// Writes the name of the popup; a blank name or one that its siblings already carry is
        /// refused with a notice in the popup.
        /// </summary>
        private bool Save()
        {
            // Surrounding spaces are dropped before both the empty check and the duplicate check,
            // so "  Auto " counts as "Auto".
            string lName = CategoryName.Trim();
            if (string.IsNullOrEmpty(lName))
            {
                ErrorText = lng.GetValue("ManageCategories", "NameEmpty", "Bitte geben Sie einen Namen ein.");
                return false;
            }

            try
            {
                using (Main main = IUContainer.Resolve<Main>())
                {
                    List<Category> lCategories = main.Category.GetAll();
                    // When renaming, the sibling set is the one under the category's current
                    // parent; when creating, it is the one under the parent chosen by BtnNew, with
                    // 0 standing for the top level.
                    int lParentID = _EditCategory != null ? _EditCategory.ParentID : (_NewParent == null ? 0 : _NewParent.ID);

                    // Parent IDs below 0 are folded to 0, so a top-level category stored with
                    // ParentID -1 and a new one compared with 0 count as siblings. The category
                    // being renamed is skipped, so changing only the case of its own name, e.g.
                    // "auto" to "Auto", passes. Names are compared ignoring case in the current
                    // culture.
                    if (lCategories.Exists(lCategory => Math.Max(lCategory.ParentID, 0) == Math.Max(lParentID, 0)
                                                        && (_EditCategory == null || lCategory.ID != _EditCategory.ID)
                                                        && string.Equals(lCategory.Name, lName, StringComparison.CurrentCultureIgnoreCase)))
                    {
                        ErrorText = lng.GetValue("ManageCategories", "NameExists", "Diese Kategorie existiert bereits.");
                        return false;
                    }

                    // The new name is set on the loaded object, and Update writes the row matching
                    // its ID; an insert takes the parent chosen by BtnNew.
                    if (_EditCategory != null)
                    {
                        _EditCategory.Name = lName;
                        if (!main.Category.Update(_EditCategory, string.Format("ID = {0}", _EditCategory.ID)))
                        {
                            throw new Exception("Update lieferte nicht True!");
                        }
                    }
                    else if (!main.Category.Insert(new Category { Name = lName, Parent = _NewParent }))
                    {
                        throw new Exception("Speichern lieferte nicht True!");
                    }
                }
            }
            catch (Exception ex)
            {
                // Errors are reported to the user and passed to the global handler; execution then
                // continues below.
                App.ShowMsgBox(lng.GetValue("Global", "SaveValuesError", "Leider ist beim Speichern ein Fehler aufgetreten."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(Classes.Functions.Common.CreateNewException("Function [Save] Class [ManageCategories]", ex), true);
            }

            // Refresh rebuilds the tree from the database, so the tree shows what was actually
            // stored.
            Refresh();
            return true;
        }

        /// <summary>
        /// A category is deleted only when it has no sub categories and no booking uses it.
        /// </summary>
        private void Delete(Category Category)
        {
            // A null argument, as when no category is focused, does nothing.
            if (Category == null) return;

            try
            {
                using (Main main = IUContainer.Resolve<Main>())
                {
                    // Both checks use freshly read data: any category whose ParentID equals this
                    // ID, or any booking that uses the ID, blocks the deletion.
                    if (main.Category.GetAll().Exists(lCategory => lCategory.ParentID == Category.ID)
                        || main.Booking.GetUsedCategoryIDs().Contains(Category.ID))
                    {
                        App.ShowMsgBox(Classes.Functions.Common.ReplaceString(lng.GetValue("ManageCategories", "CategoryInUse", "Die Kategorie \"#Placeholder#\" wird noch verwendet und kann nicht gelöscht werden."), "#Placeholder#", Category.Name),
                                       MessageBoxButton.OK, MessageBoxImage.Information);
                        // Returning inside the using block leaves the method, so Refresh below is
                        // skipped when nothing was deleted; the same holds for a declined
                        // confirmation.
                        return;
                    }

                    if (App.ShowMsgBox(Classes.Functions.Common.ReplaceString(lng.GetValue("ManageCategories", "DeleteItem", "Möchten Sie die Kategorie \"#Placeholder#\" wirklich löschen?"), "#Placeholder#", Category.Name),
                                       MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes)
                    {
                        return;
                    }

                    // The row is selected by an ID condition, e.g. "ID = 7".
                    if (!main.Category.Delete(string.Format("ID = {0}", Category.ID)))
                    {
                        throw new Exception("Löschen gab nicht True zurück.");
                    }
                }
            }
            catch (Exception ex)
            {
                // Unlike Save, the raw exception message is shown to the user here.
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(Classes.Functions.Common.CreateNewException("Function [Delete] Class [ManageCategories]", ex), true);
            }

            // Reached after a successful delete or after an error.
            Refresh();
        }

        /// <summary>
        /// Rebuilds the tree and has the reader load the categories for the rest of the program.
        /// </summary>
        private void Refresh()
        {
            // The tree is rebuilt on the calling thread, while ContentReader.ReadAll runs on a
            // background task that is not awaited, so this method returns before that reload ends.
            InitializeTreeView();
            Task.Factory.StartNew(() => { IUContainer.Resolve<ContentReader>().ReadAll(); });
        }

        private bool InitializeTreeView()
        {
            // Any failure while reading or building leaves the previous tree in place and returns
            // false.
            try
            {
                // The root node carries no Category, and IsRootNode makes FocusedCategory return
                // null for it.
                TreeItem RootNode = new TreeItem(lng.GetValue("ManageCategories", "RootNode", "Kategorien"))
                {
                    Tag = "",
                    IsExpanded = true,
                    IsRootNode = true,
                    IsCategory = true,
                    Icon = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/common/database.svg"
                };

                List<Category> lCategories;
                // The data context is released right after the read; the tree is built from the
                // in-memory list.
                using (Main main = IUContainer.Resolve<Main>())
                {
                    lCategories = main.Category.GetAll();
                }

                // Only categories without a Parent become first-level nodes, and only their direct
                // children are added below them, so the tree shows exactly two levels under the
                // root.
                foreach (Category Parent in lCategories.FindAll(lCategory => lCategory.Parent == null))
                {
                    TreeItem ParentNode = new TreeItem(Parent.Name) { DataContext = Parent, Tag = Parent.UniqueKey, IsCategory = true, Icon = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/common/folder.svg" };
                    RootNode.AddChild(ParentNode);

                    foreach (Category Child in lCategories.FindAll(lCategory => lCategory.Parent != null && lCategory.Parent.ID == Parent.ID))
                    {
                        ParentNode.AddChild(new TreeItem(Child.Name) { DataContext = Child, Tag = Child.UniqueKey, IsCategory = true, Icon = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/common/folder.svg" });
                    }
                }

                // Children are attached first, then the root is initialized and sorted, so both
                // steps see the complete tree.
                RootNode.Initialize(RootNode);
                RootNode.Sort();

                // A new collection is assigned instead of clearing the old one, so the setter
                // raises the change notice.
                CategoryTreeView = new ObservableCollection<TreeItem> { RootNode };
                // Focus returns to the root after every rebuild, so a following New creates a
                // top-level category unless the user picks another row.
                FocusedRow = RootNode;
                return true;
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("ManageCategories", "CreateTreeViewError", "Beim Erstellen des TreeViews ist ein Fehler aufgetreten.") + Environment.NewLine + ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(Classes.Functions.Common.CreateNewException("Class [ManageCategories] Function[InitializeTreeView]", ex), true);
                return false;
            }
        }

        #endregion
    }
}
