/*
 * Backs a window that manages stored account entries arranged in a tree of categories. Load must
 * run first: it obtains the master password, either by letting the user set one or by checking an
 * entered one against the stored value, then reads all categories and accounts and builds
 * AccountTreeView with one root node, whose category nodes hold subcategory and account nodes.
 * Selecting an account row puts a converted, editable copy into SelectedAccount. BtnSave converts
 * that copy back with the master password, writes it through Main and rebuilds its tree row, and
 * BtnCancel reloads the copy from Accounts. Right-click context menus, chosen by node type,
 * create, rename and delete categories and create or delete entries.
 */
using Finanzmanager.Classes.Functions;
using Finanzmanager.Classes.Functions.Comparer;
using Finanzmanager.Classes.Helper.View;
using Finanzmanager.Contracts.AES;
using Finanzmanager.DataAccess;
using Finanzmanager.Enums;
using Finanzmanager.Model;
using Finanzmanager.Utilities.CustomTypes;
using Finanzmanager.ViewModel.Control;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel;
using System.Linq;
using System.Windows;
using System.Windows.Controls;
using static Finanzmanager.Classes.Functions.Common;
using Microsoft.Practices.Unity;

namespace Finanzmanager.ViewModel.Window
{
    public class ManageAccounts : ViewModelBase
    {
        #region -- PRIVATE --
        /// <summary>
        /// Key for every IAES conversion in this view. It stays empty until Load sets it, so the
        /// account fields are only readable after Load has succeeded.
        /// </summary>
        private string MasterPasswort { get; set; } = "";

        /// <summary>
        /// Holds an editable copy with readable fields, never an element of _Accounts, so edits do
        /// not touch the stored list until BtnSave runs.
        /// </summary>
        private Account _SelectedAccount;
        private List<CategoryBase> _Categories;
        private TreeItem _FocusedRow;

        /// <summary>
        /// Index 0 is expected to be the single root node that InitializeTreeView adds, and many
        /// methods below reach the tree through AccountTreeView[0].
        /// </summary>
        private ObservableCollection<TreeItem> _AccountTreeView = new ObservableCollection<TreeItem>();
        /// <summary>
        /// Entries here keep their fields in the stored IAES form. Only SelectedAccount holds the
        /// converted copy.
        /// </summary>
        private List<Account> _Accounts = new List<Account>();
        /// <summary>
        /// Replaced on each right-click by TreeListViewMouseRightDown with the menu that matches
        /// the clicked node type.
        /// </summary>
        private List<ContextMenuItem> _ActiveContextMenu = new List<ContextMenuItem>();
        #endregion

        #region -- PUBLIC --
        /// <summary>
        /// The icon list must exist before CreateIconList fills it. The tree and the master
        /// password are not touched here and stay empty until Load is called.
        /// </summary>
        public ManageAccounts(string name, Microsoft.Practices.Unity.IUnityContainer unityContainer) : base(name, unityContainer)
        {
            ComboBoxIconList = new ObservableCollection<ComboBoxIcon>();

            CreateCommands();
            CreateIconList();
        }

        public ObservableCollection<ComboBoxIcon> ComboBoxIconList { get; set; }

        public List<ContextMenuItem> ActiveContextMenu
        {
            get => _ActiveContextMenu;
            set
            {
                _ActiveContextMenu = value;
                OnPropertyChanged(nameof(ActiveContextMenu));
            }
        }

        public ObservableCollection<TreeItem> AccountTreeView
        {
            get => _AccountTreeView;
            set
            {
                _AccountTreeView = value;
                OnPropertyChanged(nameof(AccountTreeView));
            }
        }

        public List<Account> Accounts
        {
            get => _Accounts;
            set
            {
                _Accounts = value;
                OnPropertyChanged(nameof(Accounts));
            }
        }

        /// <summary>
        /// Sets or clears the entry shown in the edit area, converting the stored field values into
        /// readable text.
        /// </summary>
        public Account SelectedAccount
        {
            get => _SelectedAccount;
            set
            {
                // A non-null value is never stored as given. A new Account is built whose five
                // text fields are converted with IAES.ConvertAESToString and MasterPasswort, and
                // whose IsChanged starts at false. Because it is a separate object, BtnCancel can
                // discard edits by reading the untouched entry from Accounts again.
                if (value != null)
                {
                    _SelectedAccount = new Account
                    {
                        ID = value.ID,
                        Name = value.Name,
                        Icon = value.Icon,
                        Category = value.Category,
                        Benutzer = IUContainer.Resolve<IAES>().ConvertAESToString(value.Benutzer, MasterPasswort),
                        EMail = IUContainer.Resolve<IAES>().ConvertAESToString(value.EMail, MasterPasswort),
                        Notiz = IUContainer.Resolve<IAES>().ConvertAESToString(value.Notiz, MasterPasswort),
                        Passwort = IUContainer.Resolve<IAES>().ConvertAESToString(value.Passwort, MasterPasswort),
                        Webseite = IUContainer.Resolve<IAES>().ConvertAESToString(value.Webseite, MasterPasswort),
                        IsChanged = false
                    };
                }
                else
                {
                    // Null passes straight through and clears the selection, as DeleteAccount and
                    // DeleteCategory do.
                    _SelectedAccount = value;
                }

                OnPropertyChanged(nameof(SelectedAccount));
            }
        }

        /// <summary>
        /// Tree row that has focus. Focusing a row also selects the matching account, but only for
        /// account rows.
        /// </summary>
        public TreeItem FocusedRow
        {
            get => _FocusedRow;
            set
            {
                _FocusedRow = value;

                OnPropertyChanged(nameof(FocusedRow));

                // Category rows and the root leave SelectedAccount as it was, so clicking a
                // category does not drop an open edit. For an account row the entry is found by
                // UniqueKey, which is the row's Tag; if no entry matches, SelectedAccount becomes
                // null.
                if (value != null)
                {
                    if (!value.IsCategory)
                    {
                        if (!value.IsRootNode)
                        {
                            SelectedAccount = Accounts.Find(lAccount => lAccount.UniqueKey == value.Tag);
                        }
                    }
                }
            }
        }

        public List<CategoryBase> Categories
        {
            get => _Categories;
            set
            {
                _Categories = value;
                OnPropertyChanged(nameof(Categories));
            }
        }
        #endregion

        #region -- LOCAL PROPERTIES --
        /// <summary>
        /// Enables both BtnCancel and, through an identical inline check, BtnSave: both buttons are
        /// only active while a selected account has unsaved changes.
        /// </summary>
        private bool CanSave { get => SelectedAccount != null && SelectedAccount.IsChanged; }

        #endregion

        #region -- FUNCTIONS --

        /// <summary>
        /// Fills the icon choices for accounts. Id is the value stored in Account.Icon, and the
        /// list order is the display order, so Id 54 comes last even though 55 and 56 come before
        /// it. Ids 1, 5, 11, 18 and 23 are not listed; GetIconPath maps them onto listed ones.
        /// </summary>
        private void CreateIconList()
        {
            // Clearing first keeps the list free of duplicates if this method runs again.
            ComboBoxIconList.Clear();

            string Path = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/manage_accounts/";

            ComboBoxIconList.Add(new ComboBoxIcon { Id = 0, Icon = Path + "window_equalizer.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 4, Icon = Path + "share.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 2, Icon = Path + "window_network.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 3, Icon = Path + "speech_balloon.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 6, Icon = Path + "central_bank.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 7, Icon = Path + "registry.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 8, Icon = Path + "book2.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 9, Icon = Path + "book_open.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 10, Icon = Path + "book_bookmark.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 12, Icon = Path + "box_closed.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 13, Icon = Path + "briefcase.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 14, Icon = Path + "bug.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 15, Icon = Path + "cake_slice.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 16, Icon = Path + "calendar_1.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 17, Icon = Path + "id_card.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 19, Icon = Path + "chart_column.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 20, Icon = Path + "clipboard.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 21, Icon = Path + "painters_palette2.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 22, Icon = Path + "document_text.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 24, Icon = Path + "shield.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 25, Icon = Path + "symbol_dollar.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 26, Icon = Path + "symbol_euro.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 27, Icon = Path + "knife_fork.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 28, Icon = Path + "database.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 29, Icon = Path + "folder.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 30, Icon = Path + "folder_open.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 31, Icon = Path + "mdb.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 32, Icon = Path + "xlsx.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 33, Icon = Path + "txt.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 34, Icon = Path + "pdf.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 35, Icon = Path + "file.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 36, Icon = Path + "envelope2.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 37, Icon = Path + "rss.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 38, Icon = Path + "film.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 39, Icon = Path + "earth.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 40, Icon = Path + "home.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 41, Icon = Path + "photo_landscape.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 42, Icon = Path + "information.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 43, Icon = Path + "key.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 44, Icon = Path + "smartcard.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 45, Icon = Path + "lifebelt.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 46, Icon = Path + "mail.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 47, Icon = Path + "monitor.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 48, Icon = Path + "music.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 49, Icon = Path + "paperclip.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 50, Icon = Path + "gift.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 51, Icon = Path + "piece2.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 52, Icon = Path + "server_network.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 53, Icon = Path + "market_stand.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 55, Icon = Path + "user.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 56, Icon = Path + "wrench.svg" });
            ComboBoxIconList.Add(new ComboBoxIcon { Id = 54, Icon = Path + "question.svg" });

            OnPropertyChanged(nameof(ComboBoxIconList));
        }

        /// <summary>
        /// Registers the two button commands under their names and the right-click behaviour for
        /// the tree. Both button commands share CommandFired, which tells them apart by the command
        /// parameter.
        /// </summary>
        private void CreateCommands()
        {
            Commands.Clear();
            AttachedCommands.Clear();

            Commands.Add("BtnSave", new Command
            (
                "BtnSave",
                lng.GetValue("Global", "BtnSave", "Speichern"),
                new RelayCommand(CommandFired, o => SelectedAccount != null && SelectedAccount.IsChanged)
            ));

            Commands.Add("BtnCancel", new Command
            (
                "BtnCancel",
                lng.GetValue("Global", "BtnCancel", "Abbrechen"),
                new RelayCommand(CommandFired, o => CanSave)
            ));

            // Right-click handler for the tree list. CanExecute only checks that AccountTreeView
            // is set; the node type is checked inside TreeListViewMouseRightDown.
            AttachedCommands.Add("TreeListViewMouseRightDown", new AttachedCommandBehavior.SimpleCommand
            {
                ExecuteDelegate = o => TreeListViewMouseRightDown(o),
                CanExecuteDelegate = delegate (object o)
                {
                    if (AccountTreeView != null)
                        return true;

                    return false;
                }
            });
        }

        /// <summary>
        /// Handles both buttons. The parameter text selects the branch; null returns at once and
        /// any other text falls through the switch and does nothing.
        /// </summary>
        private void CommandFired(object Parameter)
        {
            if (Parameter == null) return;

            switch (Parameter.ToString())
            {
                case "BtnSave":
                    {
                        try
                        {
                            // Name and category are required. A missing one shows a message and
                            // leaves the copy unsaved and still marked as changed.
                            if (string.IsNullOrWhiteSpace(SelectedAccount.Name) || SelectedAccount.Category == null)
                            {
                                App.ShowMsgBox(lng.GetValue("ManageAccounts", "NotFilledRequieredFields",
                                   "Es wurde entweder keine Kategorie ausgewählt oder das Feld ''Bezeichnung'' ist leer!"),
                                   MessageBoxButton.OK, MessageBoxImage.Exclamation);
                                return;
                            }

                            // Builds the stored form of the entry: a copy of SelectedAccount whose
                            // five text fields are converted with ConvertStringToAES and
                            // MasterPasswort. SelectedAccount keeps its readable values for the
                            // edit area.
                            Account Account = new Account(SelectedAccount)
                            {
                                EMail = IUContainer.Resolve<IAES>().ConvertStringToAES(SelectedAccount.EMail, MasterPasswort),
                                Notiz = IUContainer.Resolve<IAES>().ConvertStringToAES(SelectedAccount.Notiz, MasterPasswort),
                                Benutzer = IUContainer.Resolve<IAES>().ConvertStringToAES(SelectedAccount.Benutzer, MasterPasswort),
                                Passwort = IUContainer.Resolve<IAES>().ConvertStringToAES(SelectedAccount.Passwort, MasterPasswort),
                                Webseite = IUContainer.Resolve<IAES>().ConvertStringToAES(SelectedAccount.Webseite, MasterPasswort)
                            };

                            // An ID above zero means the entry already exists and is updated; an
                            // ID of 0 or less, as for an entry from CreateNewAccount, is inserted.
                            // Either call returning false ends the save with no message and no
                            // change to the list or tree.
                            if (Account.ID > 0)
                            {
                                if (!IUContainer.Resolve<Main>().Account.Update(Account)) return;
                            }
                            else
                            {
                                if (!IUContainer.Resolve<Main>().Account.Insert(Account)) return;
                            }

                            // Takes over the ID and IsChanged values the copy holds after the
                            // write. If the insert set an ID on the copy, a later save of the same
                            // selection therefore goes to Update and not to a second Insert.
                            SelectedAccount.ID = Account.ID;
                            SelectedAccount.IsChanged = Account.IsChanged;

                            // Replaces any entry with the same ID so Accounts holds each ID at
                            // most once. The added object is the converted copy, which keeps the
                            // list in stored form.
                            Account ExistingAccount = Accounts.Find(lAccount => lAccount.ID == Account.ID);
                            if (ExistingAccount != null)
                                Accounts.Remove(ExistingAccount);

                            Accounts.Add(Account);

                            // A fresh row is built for the saved entry; InsertTreeItem first
                            // removes any row with the same Tag, so saving an existing entry
                            // again, or saving it under another category, moves the row rather
                            // than duplicating it.
                            var TreeAccount = new TreeItem(SelectedAccount.Name, false) { Tag = SelectedAccount.UniqueKey };

                            // Uses the icon whose Id equals the account's Icon value; if no Id
                            // matches, the row keeps the icon it was created with.
                            ComboBoxIconList.ToList().ForEach(IconInfo =>
                            {
                                if (IconInfo.Id == SelectedAccount.Icon)
                                    TreeAccount.Icon = IconInfo.Icon;
                            });

                            InsertTreeItem(TreeAccount, SelectedAccount.Category, this.AccountTreeView);

                            // Sorting the root reorders the tree after the insert, and focusing
                            // the new row feeds it back through FocusedRow so the selection
                            // follows the saved entry.
                            this.AccountTreeView[0].Sort();
                            FocusedRow = TreeAccount;
                        }
                        catch (System.Exception ex)
                        {
                            // Any exception during the save shows a general message and is passed
                            // on to the global handler; the edit stays open.
                            App.ShowMsgBox(lng.GetValue("Global", "SaveValuesError", "Leider ist beim Speichern ein Fehler aufgetreten."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                            App.GlobalExceptionHandler(Common.CreateNewException("Class [ViewModelAccountManager] Function[CommandFired - BtnSave]", ex));
                        }
                        break;
                    }
                case "BtnCancel":
                    {
                        // Discards edits by passing the stored entry with the same ID back through
                        // the SelectedAccount setter, which rebuilds a readable copy. If no entry
                        // has that ID, the selection becomes null.
                        SelectedAccount = Accounts.Find(lAccount => lAccount.ID == SelectedAccount.ID);
                        break;
                    }
            }
        }

        /// <summary>
        /// Loads every category into Categories. It returns false instead of throwing, after the
        /// exception has been sent to the global handler, and InitializeTreeView turns a false
        /// result into an error.
        /// </summary>
        private bool ReadAllCategories()
        {
            try
            {
                Categories = IUContainer.Resolve<Main>().AccountCategory.GetAll();

                return true;
            }
            catch (System.Exception ex)
            {
                App.GlobalExceptionHandler(Common.CreateNewException("Class [ManageAccounts] Function[KategorienAuslesen]", ex));
                return false;
            }
        }

        /// <summary>
        /// Context menu action that asks for a name and creates a category below the clicked node.
        /// On the root node the new category has no parent; on a category node that category
        /// becomes its parent.
        /// </summary>
        private void CreateNewCategory(object sender)
        {
            if (sender is null) return;

            TreeItem TreeItem = sender as TreeItem;
            if (TreeItem is null) return;

            using (InputBox Prompt = IUContainer.Resolve<InputBox>(new Microsoft.Practices.Unity.ParameterOverride
                   ("name", lng.GetValue("ManageAccounts", "CreateNewTitle", "Neuen Eintrag anlegen"))))
            {
                Prompt.Message = lng.GetValue("ManageAccounts", "CreateNewCategory", "Bitte geben Sie den Namen der neuen Kategorie ein.");

                IUContainer.Resolve<WindowController>().ShowDialog(Prompt);

                // Any dialog result other than Ok cancels without creating anything.
                if (Prompt.GetDialogResult != WindowResults.Ok) return;

                CategoryBase Category = new CategoryBase { Name = Prompt.Value };

                if (!TreeItem.IsRootNode)
                {
                    // The parent is looked up by the node's Tag, which holds the category
                    // UniqueKey. It is linked into the parent's Children before the insert so that
                    // later tree builds through CreateCategoryTreeNode find it.
                    Category.Parent = Categories.Find(lCategory => lCategory.UniqueKey == TreeItem.Tag);

                    if (Category.Parent != null)
                        Category.Parent.Children.Add(Category);
                }

                if (!IUContainer.Resolve<Main>().AccountCategory.Insert(Category)) return;

                // The list is sorted and then replaced with a new List instance, because Add alone
                // changes no property and would raise no change notification for Categories.
                Categories.Add(Category);
                Categories.Sort(new ICCategoryBase());
                Categories = new List<CategoryBase>(Categories);

                // After the insert, ParentID decides where the node goes: under the parent
                // category's node, found by its UniqueKey, or directly under the root.
                // CreateCategoryTreeNode also adds accounts, but a new category has none yet.
                if (Category.ParentID > 0)
                    InsertTreeItem(CreateCategoryTreeNode(Category, TreeItem), Category.Parent, this.AccountTreeView);
                else
                    this.AccountTreeView[0].Children.Add(CreateCategoryTreeNode(Category, TreeItem));

                // Initialize and Sort run on the whole root so the new node is set up and placed
                // like the nodes built by InitializeTreeView.
                this.AccountTreeView[0].Initialize(this.AccountTreeView[0]);
                this.AccountTreeView[0].Sort();
            }
        }

        /// <summary>
        /// Context menu action that renames the clicked category. The root node cannot be renamed.
        /// </summary>
        private void RenameCategory(object sender)
        {
            if (sender is null) return;

            TreeItem Node = sender as TreeItem;
            if (Node is null) return;

            if (Node.IsRootNode) return;

            using (InputBox Prompt = IUContainer.Resolve<InputBox>(new Microsoft.Practices.Unity.ParameterOverride
                  ("name", lng.GetValue("ManageAccounts", "RenameCategoryTitle", "Kategorie umbenennen"))))
            {
                Prompt.Message = lng.GetValue("ManageAccounts", "RenameCategory", "Bitte geben Sie die neue Bezeichnung ein.");
                // The current name is filled in as the starting value of the prompt.
                Prompt.Value = Node.Name;

                IUContainer.Resolve<WindowController>().ShowDialog(Prompt);

                if (Prompt.GetDialogResult != WindowResults.Ok) return;

                CategoryBase Category = Categories.Find(lCategory => lCategory.UniqueKey == Node.Tag);

                // A node whose Tag matches no category ends the rename silently.
                if (Category is null) return;

                Category.Name = Prompt.Value;

                if (!IUContainer.Resolve<Main>().AccountCategory.Update(Category)) return;

                // A new list instance raises the Categories notification so views bound to it show
                // the new name.
                Categories = new List<CategoryBase>(Categories);

                Node.Name = Category.Name;

                // If the open entry belongs to the renamed category, both the edited copy and the
                // matching entry in Accounts get the renamed Category object, so the edit area and
                // a later BtnCancel show the new name.
                if (SelectedAccount != null && SelectedAccount.Category != null)
                {
                    if (SelectedAccount.Category.UniqueKey == Node.Tag)
                    {
                        SelectedAccount.Category = Category;

                        Account CurrentAccount = Accounts.Find(lAccount => lAccount.ID == SelectedAccount.ID);

                        if (CurrentAccount != null)
                            CurrentAccount.Category = Category;
                    }
                }

                // Only the root is sorted again, because the new name can change the order of the
                // node among its siblings.
                this.AccountTreeView[0].Sort();
            }
        }

        /// <summary>
        /// Context menu action that deletes the clicked category after the user confirms. The root
        /// node is never deleted.
        /// </summary>
        private void DeleteCategory(object sender)
        {
            try
            {
                if (sender is null) return;

                TreeItem Node = sender as TreeItem;
                if (Node is null) return;

                if (Node.IsRootNode) return;

                CategoryBase Category = Categories.Find(lCategory => lCategory.UniqueKey == Node.Tag);
                // A node without a matching category is reported through the catch below as a
                // message and to the global handler, not ignored.
                if (Category is null) throw new System.Exception("Category not found!");

                // The confirmation text has #Placeholder# replaced with the category name, and
                // only a Yes answer continues.
                if (App.ShowMsgBox(lng.GetValue("ManageAccounts", "DeleteCategory", "Wollen Sie die Kategorie ''#Placeholder#'' wirklich löschen? Alle zugeordneten Einträge werden ebenfalls gelöscht!")
                    .ReplaceString("#Placeholder#", Category.Name), MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
                {
                    using (Main Main = IUContainer.Resolve<Main>())
                    {
                        if (!Main.AccountCategory.Delete(Category)) return;

                        // Only the category's node is removed from the tree; nodes below it go
                        // with it. Categories and Accounts are then reloaded from the database
                        // rather than edited in memory, so they reflect whatever the delete
                        // removed there.
                        DeleteTreeItem(Category.UniqueKey, this.AccountTreeView);

                        Categories = Main.AccountCategory.GetAll();
                        Accounts = Main.Account.GetAll();

                        // If the edited account has no category, or its category is no longer
                        // among the reloaded categories, the selection is cleared.
                        if (SelectedAccount != null && (SelectedAccount.Category == null || !Categories.Exists(lCategory => lCategory.ID == SelectedAccount.Category.ID)))
                            SelectedAccount = null;
                    }
                }
            }
            catch (System.Exception ex)
            {
                // Unlike the save error path, the raw exception message is shown here.
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex);
            }
        }

        /// <summary>
        /// Loads every account, in stored form, into Accounts. It returns false instead of
        /// throwing, after reporting the exception to the global handler.
        /// </summary>
        private bool ReadAllAccounts()
        {
            try
            {
                Accounts = IUContainer.Resolve<Main>().Account.GetAll();

                return true;
            }
            catch (System.Exception ex)
            {
                App.GlobalExceptionHandler(Common.CreateNewException("Class [ManageAccounts] Function[ReadAllAccounts]", ex));
                return false;
            }
        }

        /// <summary>
        /// Context menu action that starts a new entry under the clicked category. Nothing is
        /// written here: the new Account has ID 0 and is only inserted when BtnSave runs.
        /// </summary>
        private void CreateNewAccount(object sender)
        {
            if (sender is null) return;

            TreeItem ParentNode = sender as TreeItem;
            if (ParentNode is null) return;

            using (InputBox InputBox = IUContainer.Resolve<InputBox>(new Microsoft.Practices.Unity.ParameterOverride
                   ("name", lng.GetValue("ManageAccounts", "CreateNewTitle", "Neuen Eintrag anlegen"))))
            {
                InputBox.Message = lng.GetValue("ManageAccounts", "CreateNewMessage",
                                    "Bitte geben Sie einen Namen ein. Dieser wird anschließend unter der gewählten Kategorie angezeigt.");

                IUContainer.Resolve<WindowController>().ShowDialog(InputBox);

                if (InputBox.GetDialogResult != WindowResults.Ok) return;

                // The category is found by the node's Tag. The new object goes through the
                // SelectedAccount setter, so the stored value is a converted copy, and the name is
                // set on that copy afterwards.
                SelectedAccount = new Account
                {
                    Category = Categories.Find(lCategory => lCategory.UniqueKey == ParentNode.Tag)
                };
                SelectedAccount.Name = InputBox.Value;
            }
        }

        /// <summary>
        /// Context menu action that deletes the clicked entry after a Yes answer. The entry is
        /// found by the row's Tag, so a row without a matching account does nothing.
        /// </summary>
        private void DeleteAccount(object sender)
        {
            if (sender is null) return;

            TreeItem TreeItem = sender as TreeItem;
            if (TreeItem is null) return;

            Account Account = Accounts.Find(lAccount => lAccount.UniqueKey == TreeItem.Tag);
            if (Account is null) return;

            if (App.ShowMsgBox(lng.GetValue("ManageAccounts", "DeleteItem", "Möchten Sie den Eintrag ''#Placeholder#'' wirklich löschen?")
                .ReplaceString("#Placeholder#", Account.Name), MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.Yes)
            {
                // A false result from the delete leaves the list, the tree and the selection as
                // they were.
                if (!IUContainer.Resolve<Main>().Account.Delete(Account)) return;

                // The selection is cleared even if another entry was open, then the row and the
                // list entry for the deleted account are removed.
                SelectedAccount = null;

                DeleteTreeItem(Account.UniqueKey, this.AccountTreeView);

                this.Accounts.Remove(Account);
            }
        }

        /// <summary>
        /// Rebuilds the whole tree from the database. Both read methods report false instead of
        /// throwing; these throws send a failure to the single catch below, which shows it to the
        /// user and returns false to Load.
        /// </summary>
        private bool InitializeTreeView()
        {
            try
            {
                AccountTreeView.Clear();

                if (!ReadAllCategories()) throw new System.Exception("Error [ReadAllCategories]");
                if (!ReadAllAccounts()) throw new System.Exception("Error [ReadAllAccounts]");

                // The root node has an empty Tag and is marked both as a category and as the root.
                // IsRootNode is what blocks rename and delete on it and gives it the short context
                // menu.
                TreeItem RootNode = new TreeItem(lng.GetValue("Global", "DatabaseRootNode", "Datenbank"), false)
                {
                    IsExpanded = true,
                    IsRootNode = true,
                    IsCategory = true,
                    Tag = "",
                    Icon = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/common/database.svg"
                };

                // Only top-level categories, with ParentID 0 or below, are added here; each nested
                // category arrives through the recursion over Children in CreateCategoryTreeNode.
                foreach (CategoryBase Category in Categories.FindAll(lCategory => lCategory.ParentID <= 0))
                {
                    TreeItem TreeCategory = CreateCategoryTreeNode(Category, RootNode);

                    if (TreeCategory != null)
                    {
                        TreeCategory.Parent = RootNode;
                        RootNode.Children.Add(TreeCategory);
                    }
                }

                // Initialize and Sort run once on the finished root, after all nodes are attached.
                RootNode.Initialize(RootNode);
                RootNode.Sort();

                AccountTreeView.Add(RootNode);

                return true;
            }
            catch (System.Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("ManageAccounts", "CreateTreeViewError", "Beim Erstellen des TreeViews ist ein Fehler aufgetreten.") + System.Environment.NewLine +
                ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);

                App.GlobalExceptionHandler(Common.CreateNewException("Class [ManageAccounts] Function[InitializeTreeView]", ex));
                return false;
            }
        }

        /// <summary>
        /// Builds the node for one category and, recursively, for all its subcategories. The node's
        /// Tag is the category UniqueKey, and each account row's Tag is the account UniqueKey,
        /// which the lookups by Tag elsewhere rely on.
        /// </summary>
        private TreeItem CreateCategoryTreeNode(CategoryBase Category, TreeItem ParentNode, bool IncludeAccounts = true)
        {
            TreeItem TreeItem = new TreeItem(Category.Name, false)
            {
                IsCategory = true,
                IsExpanded = false,
                Parent = ParentNode,
                Tag = Category.UniqueKey,
                Icon = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/common/folder.svg"
            };

            if (IncludeAccounts)
            {
                // Accounts are matched to the category by Category.ID; entries without a category
                // never appear in the tree.
                foreach (Account Account in Accounts.FindAll(lAccount => lAccount.Category != null && lAccount.Category.ID == Category.ID))
                {
                    TreeItem.Children.Add(new TreeItem(Account.Name, false)
                    {
                        Parent = TreeItem,
                        IsCategory = false,
                        IsExpanded = false,
                        Tag = Account.UniqueKey,
                        Icon = GetIconPath(Account.Icon)
                    });
                }
            }

            // Each subcategory is inserted at index 0, so subcategories end up ahead of the
            // accounts and in reverse order of Children. For Children [A, B] and one account X the
            // result is [B, A, X], until a later Sort reorders it.
            foreach (CategoryBase Child in Category.Children)
                TreeItem.Children.Insert(0, CreateCategoryTreeNode(Child, TreeItem, IncludeAccounts));

            return TreeItem;
        }

        /// <summary>
        /// Maps a stored icon Id to an image path. Ids missing from ComboBoxIconList are first
        /// remapped: 5 becomes 4, 23 becomes 21, and 1, 11 and 18 become 54. For example, Id 23 is
        /// looked up as 21 and gives painters_palette2.svg.
        /// </summary>
        private string GetIconPath(int Id)
        {
            // Fallback for an Id that matches no entry, such as 99, and for any exception below.
            string Return = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/manage_accounts/question.svg";

            try
            {
                switch (Id)
                {
                    case 5:
                        Id = 4;
                        break;
                    case 23:
                        Id = 21;
                        break;
                    case 1:
                    case 11:
                    case 18:
                    case 54:
                        Id = 54;
                        break;
                }

                ComboBoxIcon lIcon = ComboBoxIconList.ToList().Find(IconInfo => IconInfo.Id == Id);

                if (lIcon != null)
                    Return = lIcon.Icon;
            }
            catch (System.Exception ex)
            {
                // The exception goes to the global handler with the extra flag set to false, and
                // the default path is still returned.
                App.GlobalExceptionHandler(ex, false);
            }

            return Return;
        }

        /// <summary>
        /// Places a row under the node of the given category. Any existing row with the same Tag is
        /// removed first, so calling this for a row that already exists moves it instead of adding
        /// a second copy. If no node carries the category's UniqueKey, the row ends up removed and
        /// not re-added.
        /// </summary>
        private void InsertTreeItem(TreeItem NewTreeItem, CategoryBase Category, ObservableCollection<TreeItem> TreeNodes)
        {
            DeleteTreeItem(NewTreeItem.Tag, TreeNodes);

            TreeItem ParentNode = TreeItem.FindByProperty("Tag", Category.UniqueKey, TreeNodes);

            if (ParentNode != null)
            {
                NewTreeItem.Parent = ParentNode;
                ParentNode.Children.Add(NewTreeItem);
            }
        }

        /// <summary>
        /// Removes every node whose Tag equals UniqueKey, at any depth of the tree.
        /// </summary>
        private void DeleteTreeItem(string UniqueKey, ObservableCollection<TreeItem> TreeItems)
        {
            List<TreeItem> RemoveItems = new List<TreeItem>();

            // Matches are only collected while the loop runs and removed after it, because
            // removing from TreeItems during the foreach would break the enumeration. Every node
            // is searched, including ones about to be removed.
            foreach (TreeItem TreeItem in TreeItems)
            {
                if (TreeItem.Tag == UniqueKey)
                    RemoveItems.Add(TreeItem);

                DeleteTreeItem(UniqueKey, TreeItem.Children);
            }

            RemoveItems.ForEach(lTreeItem => { TreeItems.Remove(lTreeItem); });
        }

        /// <summary>
        /// Chooses the context menu for the node that was right-clicked. The root offers only a new
        /// category, a category node offers new, rename and delete of categories plus a new entry,
        /// and an account row offers only its delete. Any sender that is not a TreeItem leaves the
        /// current menu unchanged.
        /// </summary>
        private void TreeListViewMouseRightDown(object sender)
        {
            if (sender is null || !(sender is TreeItem)) return;

            TreeItem TreeItem = (TreeItem)sender;

            string Path = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/";

            // All three lists are built on every right-click, and only the one that matches the
            // node is assigned.
            var MnuRootNode = new List<ContextMenuItem>
            {
                new ContextMenuItem(new RelayCommand(CreateNewCategory)) { Header = lng.GetValue("ManageAccounts", "ContextMnuNewCat", "Kategorie anlegen"), Icon = Path + "action/folder_add.svg", Tag = "ContextMnuNewCat" }
            };

            var MnuCategoryNode = new List<ContextMenuItem>
            {
                new ContextMenuItem(new RelayCommand(CreateNewCategory)) { Header = lng.GetValue("ManageAccounts", "ContextMnuNewCat", "Kategorie anlegen"), Icon = Path + "action/folder_add.svg", Tag = "ContextMnuNewCat" },
                new ContextMenuItem(new RelayCommand(RenameCategory)) { Header = lng.GetValue("ManageAccounts", "ContextMnuCatRename", "Kategorie umbenennen"), Icon = Path + "action/folder_edit.svg", Tag = "ContextMnuCatRename" },
                new ContextMenuItem(new RelayCommand(DeleteCategory)) { Header = lng.GetValue("ManageAccounts", "ContextMnuCatDelete", "Kategorie löschen"), Icon = Path + "action/folder_delete.svg", Tag = "ContextMnuCatDelete" },
                new ContextMenuItem(new RelayCommand(CreateNewAccount)) { Header = lng.GetValue("ManageAccounts", "ContextMnuNewItem", "Neuer Eintrag"), Icon = Path + "action/document_add.svg", Tag = "ContextMnuNewItem" }
            };

            var MnuNewItem = new List<ContextMenuItem>
            {
                new ContextMenuItem(new RelayCommand(DeleteAccount)) { Header = lng.GetValue("ManageAccounts", "ContextMnuDeleteItem", "Eintrag löschen"), Icon = Path + "action/document_delete.svg", Tag = "ContextMnuDeleteItem" }
            };

            if (TreeItem.IsRootNode)
            {
                ActiveContextMenu = MnuRootNode;
            }
            else
            {
                if (TreeItem.IsCategory)
                {
                    ActiveContextMenu = MnuCategoryNode;
                }
                else
                {
                    ActiveContextMenu = MnuNewItem;
                }
            }
        }

        /// <summary>
        /// Initialisiert die Maske und gibt zurück ob geladen werden konnte
        /// </summary>
        /// <returns> >true< = geladen, >false< = nicht geladen</returns>
        public bool Load()
        {
            try
            {
                int CountTry = 0;

                while (true)
                {
                    // An empty stored value means no master password has been set yet. This branch
                    // asks for a new one with a confirmation field; the other branch asks for the
                    // existing one.
                    if (string.IsNullOrEmpty(DatabaseInfo.Database.MasterPW_Accounts))
                    {
                        using (PasswordBox Prompt = IUContainer.Resolve<PasswordBox>(new Microsoft.Practices.Unity.ParameterOverride
                               ("name", lng.GetValue("ManageAccounts", "SetMasterPasswordTitle", "Masterpasswort festlegen"))))
                        {
                            Prompt.Message = lng.GetValue("ManageAccounts", "SetMasterPassword", "Eine neue Datenbank wurde erstellt. Bitte legen Sie das Masterpasswortan." + System.Environment.NewLine + "Dieses Passwort wird immer beim Öffnen abgefragt." + System.Environment.NewLine + "Sollte es verloren gehen, sind alle Daten für immer verloren!");
                            Prompt.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");
                            Prompt.LblPWReplyContent = lng.GetValue("Global", "LblPWReplyContent", "Passwort wiederholen:");
                            Prompt.DisallowSpecialChars = true;
                            Prompt.ErrorMSGPasswordNotMatch = lng.GetValue("Global", "PWNotMatch", "Passwörter stimmen nicht überein.");

                            IUContainer.Resolve<WindowController>().ShowDialog(Prompt);

                            if (Prompt.GetDialogResult == WindowResults.Apply)
                            {
                                // An empty password is refused, and continue shows the
                                // set-password dialog again because the stored value is still
                                // empty.
                                if (string.IsNullOrEmpty(Prompt.Password))
                                {
                                    App.ShowMsgBox(lng.GetValue("ManageAccounts", "NoMasterPWSet", "Es wurde kein Passwort eingegeben! Dies ist nicht zulässig."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                                    continue;
                                }

                                // The password is converted with itself as the key. Later checks
                                // convert this value back with the entered password and compare
                                // the result to it: a stored value made from "abc" gives back
                                // "abc" only when "abc" is entered.
                                string lPassword = IUContainer.Resolve<IAES>().ConvertStringToAES(Prompt.Password, Prompt.Password);

                                // The master password is only taken over after the value was
                                // written to the database; a failed write ends Load with false.
                                if (IUContainer.Resolve<Contracts.Database.IDatabase>().WriteDatabaseInfoValue(DatabaseInfo.Password, DatabaseInfo.File, "MasterPW-Accounts", lPassword))
                                {
                                    MasterPasswort = Prompt.Password;
                                    DatabaseInfo.Database.MasterPW_Accounts = lPassword;
                                }
                                else
                                {
                                    return false;
                                }
                            }
                            else
                            {
                                return false;
                            }
                        }

                        // After a new password has been set there is nothing left to check, so the
                        // loop ends and the tree is built.
                        break;
                    }
                    else
                    {
                        try
                        {
                            using (PasswordBox Prompt = IUContainer.Resolve<PasswordBox>(new Microsoft.Practices.Unity.ParameterOverride
                                   ("name", lng.GetValue("ManageAccounts", "EnterMasterPWTitle", "Masterpasswort eingeben"))))
                            {
                                Prompt.LblPWContent = lng.GetValue("Global", "LblPWContent", "Passwort:");
                                Prompt.PasswordBox2Visible = Visibility.Collapsed;
                                Prompt.Message = lng.GetValue("ManageAccounts", "EnterMasterPW", "Bitte geben Sie das Masterpasswort ein.");

                                IUContainer.Resolve<WindowController>().ShowDialog(Prompt);

                                if (Prompt.GetDialogResult == WindowResults.Apply)
                                {
                                    // The entered password is checked by decrypting the stored
                                    // value with it. An empty result, or one that differs from the
                                    // entered password, is treated as a wrong password. A matching
                                    // result is taken as the master password for all later
                                    // encryption and decryption in this view.
                                    MasterPasswort = IUContainer.Resolve<IAES>().ConvertAESToString(DatabaseInfo.Database.MasterPW_Accounts, Prompt.Password);

                                    if (string.IsNullOrEmpty(MasterPasswort) || MasterPasswort != Prompt.Password)
                                    {
                                        App.ShowMsgBox(lng.GetValue("Global", "TypedPwFalse", "Das eingegebene Passwort war nicht korrekt."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                                        // The counter never resets. From the third wrong entry on,
                                        // every further wrong entry offers a reset of the password
                                        // data.
                                        CountTry++;

                                        if (CountTry >= 3)
                                        {
                                            string Message = lng.GetValue("ManageAccounts", "DeleteDatabaseQuestion", "Leider war auch dieses Passwort nicht korrekt." + System.Environment.NewLine +
                                                                       "Sie haben nun die Möglichkeit die Passwort-Datenbank zurückzusetzen." +
                                                                       "Hierbei gehen alle Passwörter verloren und der Vorgang kann nicht rückgängig gemacht werden!");

                                            using (MultipleChoiceBox MsgBox = IUContainer.Resolve<MultipleChoiceBox>(new Microsoft.Practices.Unity.ParameterOverride
                                                   ("name", lng.GetValue("ManageAccounts", "DeleteDatabaseTitle", "Datenbank zurücksetzen"))))
                                            {
                                                MsgBox.Question = Message;
                                                MsgBox.Buttons.Add(new List<Control.MultipleChoiceButton>
                                            {
                                                new Control.MultipleChoiceButton("BtnDeleteAll", lng.GetValue("ManageAccounts", "BtnDeleteAll", "Alle Passwörter löschen")),
                                                new Control.MultipleChoiceButton("BtnAbort", lng.GetValue("Global", "BtnCancel", "Abbrechen"))
                                            });
                                                MsgBox.ButtonOrientation = Orientation.Horizontal;

                                                IUContainer.Resolve<WindowController>().ShowDialog(MsgBox);

                                                // Only an explicit BtnDeleteAll deletes all accounts
                                                // and categories and clears the stored value. The
                                                // loop then continues into the set-password branch,
                                                // because the stored value is now empty. Closing the
                                                // dialog or choosing BtnAbort only leads back to the
                                                // password prompt.
                                                if (MsgBox.ChoosedButtonTag != null && MsgBox.ChoosedButtonTag.ToString() == "BtnDeleteAll")
                                                {
                                                    using (Main Main = IUContainer.Resolve<Main>())
                                                    {
                                                        Main.Account.DeleteAll();
                                                        Main.AccountCategory.DeleteAll();
                                                    }

                                                    using (Contracts.Database.IDatabase lDatabase = IUContainer.Resolve<Contracts.Database.IDatabase>())
                                                    {
                                                        lDatabase.WriteDatabaseInfoValue(DatabaseInfo.Password, DatabaseInfo.File, "MasterPW-Accounts", "");
                                                        DatabaseInfo.Database.MasterPW_Accounts = "";
                                                    }
                                                }
                                            }
                                        }

                                        // After a wrong entry, with or without a reset, the loop
                                        // asks again; only cancelling the dialog ends Load.
                                        continue;
                                    }
                                    else
                                    {
                                        break;
                                    }
                                }
                                else
                                {
                                    return false;
                                }
                            }
                        }
                        catch (System.Exception ex)
                        {
                            // Any exception while checking or resetting the password ends Load
                            // with false after a message and a report to the global handler.
                            App.ShowMsgBox(lng.GetValue("ManageAccounts", "ReadMasterPWError", "Beim Auslesen des Masterpasswortes ist ein Fehler aufgetreten."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                            App.GlobalExceptionHandler(ex);
                            return false;
                        }
                    }
                }

                // Reached only once the master password is known, so every conversion during the
                // tree build and later edits uses it. The result of Load is the result of the tree
                // build.
                return InitializeTreeView();
            }
            catch (System.Exception ex)
            {
                // Catches failures outside the password branches, such as resolving the dialogs or
                // reading DatabaseInfo, shows the raw message and returns false.
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(Common.CreateNewException("Class [ManageAccounts] Function[Load]", ex));
                return false;
            }
        }
        #endregion
    }
}
