/*
 * Shows document categories and their documents as a tree and lets the user add, open, rename and
 * delete them through a context menu built for each node on right click. Initialize loads both
 * lists on a background task and builds the tree on the UI thread. Every later change writes
 * through the data layer and then calls Reload, which reads both lists again and rebuilds the tree
 * synchronously. FocusedRow drives SelectedDocument, which the apply command and the double-click
 * behaviour depend on. A file is stored as its content or, when it lies inside a registered
 * virtual folder, as a path relative to that folder, which Open resolves again.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using System.Windows;
using Finanzmanager.Classes.Helper.View;
using Finanzmanager.Controller;
using Finanzmanager.DataAccess;
using Finanzmanager.Enums;
using Finanzmanager.Model;
using Finanzmanager.Utilities.CustomTypes;
using Finanzmanager.ViewModel.Control;
using Microsoft.Practices.Unity;
using Microsoft.Win32;

namespace Finanzmanager.ViewModel.Window
{
    /// <summary>
    /// View model of the document manager: a tree of document categories and their documents.
    /// Documents are stored in the database, or as a shortcut to a file inside a virtual folder.
    /// In selection mode the chosen document is handed back through SelectedDocument and
    /// GetDialogResult Apply.
    /// </summary>
    public class ManageDocuments : ViewModelBase
    {
        #region fields
        /// <summary>
        /// Prefix of every icon path; nodes and menu items append a relative path such as
        /// "common/folder.svg".
        /// </summary>
        private const string IconPath = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/";

        private ObservableCollection<TreeItem> _DocumentTreeView = new ObservableCollection<TreeItem>();
        private List<ContextMenuItem> _ActiveContextMenu = new List<ContextMenuItem>();
        private TreeItem _FocusedRow;
        private Document _SelectedDocument;
        private bool _IsSelectionMode;
        /// <summary>
        /// Document categories as last read; top-level entries have ParentID 0 or less and reach
        /// their sub categories through Children.
        /// </summary>
        private List<CategoryBase> _Categories = new List<CategoryBase>();
        /// <summary>
        /// All documents as last read; each is placed under the category whose ID matches its
        /// Category.
        /// </summary>
        private List<Document> _Documents = new List<Document>();
        #endregion
        #region events

        /// <summary>
        /// Raised on the UI thread once Initialize has loaded the tree.
        /// </summary>
        public event EventHandler Initialized;

        #endregion
        #region ctor
        public ManageDocuments(string name, IUnityContainer unityContainer) : base(name, unityContainer)
        {
            // Close stays the result until Apply or Cancel sets another, so the caller can tell a
            // window that was closed any other way.
            GetDialogResult = WindowResults.Close;
            CreateCommands();
        }
        #endregion
        #region properties

        public WindowResults GetDialogResult { get; private set; }

        public ObservableCollection<TreeItem> DocumentTreeView
        {
            get => _DocumentTreeView;
            set
            {
                _DocumentTreeView = value;
                OnPropertyChanged(nameof(DocumentTreeView));
            }
        }

        public List<ContextMenuItem> ActiveContextMenu
        {
            get => _ActiveContextMenu;
            set
            {
                _ActiveContextMenu = value;
                OnPropertyChanged(nameof(ActiveContextMenu));
            }
        }

        public TreeItem FocusedRow
        {
            get => _FocusedRow;
            set
            {
                _FocusedRow = value;
                OnPropertyChanged(nameof(FocusedRow));
                // Any node that does not hold a Document, including the root and every category,
                // clears SelectedDocument, which disables apply and double-click.
                SelectedDocument = value?.DataContext as Document;
            }
        }

        /// <summary>
        /// Document of the focused node; null while a category is focused.
        /// </summary>
        public Document SelectedDocument
        {
            get => _SelectedDocument;
            set
            {
                _SelectedDocument = value;
                OnPropertyChanged(nameof(SelectedDocument));
            }
        }

        /// <summary>
        /// The window was opened to pick a document (shows apply and cancel).
        /// </summary>
        public bool IsSelectionMode
        {
            get => _IsSelectionMode;
            set
            {
                _IsSelectionMode = value;
                OnPropertyChanged(nameof(IsSelectionMode));
            }
        }

        #endregion
        #region public methods

        /// <summary>
        /// Loads categories and documents in the background and focuses the document with the
        /// given id. With OpenDocument that document is opened. Initialized follows either way.
        /// </summary>
        public void Initialize(int DocumentID, bool SelectionMode, bool OpenDocument = false)
        {
            // Set before the load starts, so the view can show apply and cancel at once.
            IsSelectionMode = SelectionMode;

            // The lists are fetched off the UI thread; the continuation runs whether the load
            // succeeded or failed.
            Task.Factory.StartNew(() =>
            {
                using (Main main = IUContainer.Resolve<Main>())
                {
                    _Categories = main.DocumentCategory.GetAll();
                    _Documents = main.Document.GetAll();
                }
            }).ContinueWith(t =>
            {
                // Tree nodes are bound to the view, so building them is marshalled to the UI
                // thread with a blocking Invoke.
                System.Windows.Application.Current.Dispatcher.Invoke(delegate
                {
                    // On failure the inner exception is logged, and the tree is still built from
                    // whatever the fields hold at that point, at least the root node.
                    if (t.Exception != null)
                    {
                        App.GlobalExceptionHandler(Classes.Functions.Common.CreateNewException("Class [ManageDocuments] Function[Initialize]", t.Exception.InnerException), true);
                    }
                    InitializeTreeView();

                    // Document nodes are tagged with their UniqueKey, so a throwaway Document
                    // carrying only the ID supplies the key to search for; an ID of 0 or less
                    // skips the search.
                    TreeItem Node = DocumentID > 0 ? TreeItem.FindByProperty("Tag", new Document { ID = DocumentID }.UniqueKey, DocumentTreeView) : null;
                    // Only a node holding a Document is focused and, on request, opened.
                    if (Node != null && Node.DataContext is Document)
                    {
                        // Walks up to the root and expands every ancestor, so the focused node is
                        // visible.
                        for (TreeItem lParent = Node.Parent; lParent != null; lParent = lParent.Parent)
                        {
                            lParent.IsExpanded = true;
                        }
                        FocusedRow = Node;
                        if (OpenDocument)
                        {
                            Open(Node.DataContext as Document);
                        }
                    }

                    // Raised in every case, also when the ID was not found or the load failed.
                    Initialized?.Invoke(this, new EventArgs());
                });
            });
        }

        #endregion
        #region methods

        private void CreateCommands()
        {
            Commands.Clear();
            // Both command tables are emptied first, so each key is added once.
            AttachedCommands.Clear();

            Commands.Add("BtnApply", new Command("BtnApply", lng.GetValue("Global", "BtnApply", "Übernehmen"), new RelayCommand(CommandFired, o => SelectedDocument != null)));
            Commands.Add("BtnCancel", new Command("BtnCancel", lng.GetValue("Global", "BtnCancel", "Abbrechen"), new RelayCommand(CommandFired)));

            // Right-click is forwarded with the clicked TreeItem as argument, which the handler
            // then focuses.
            AttachedCommands.Add("TreeListViewMouseRightDown", new AttachedCommandBehavior.SimpleCommand { ExecuteDelegate = TreeListViewMouseRightDown });
            AttachedCommands.Add("RowDoubleClick", new AttachedCommandBehavior.SimpleCommand
            {
                CanExecuteDelegate = o => SelectedDocument != null,
                // Picking a document applies it; otherwise it is opened.
                ExecuteDelegate = o =>
                {
                    if (IsSelectionMode)
                    {
                        // Goes through CommandFired, so double-click and the button set the same
                        // dialog result and close the view the same way.
                        CommandFired("BtnApply");
                    }
                    else
                    {
                        Open(SelectedDocument);
                    }
                }
            });
        }

        private void CommandFired(object Parameter)
        {
            if (Parameter == null)
            {
                return;
            }

            switch (Parameter.ToString())
            {
                case "BtnApply":
                    // Does nothing while no document is selected.
                    if (SelectedDocument == null) return;
                    GetDialogResult = WindowResults.Apply;
                    // Setting CloseView asks the view to close; the caller reads GetDialogResult
                    // afterwards.
                    CloseView = true;
                    break;

                case "BtnCancel":
                    GetDialogResult = WindowResults.Cancel;
                    CloseView = true;
                    break;
            }
        }

        /// <summary>
        /// Builds the context menu for the right-clicked node: the root allows new categories and
        /// the virtual folders, categories their own actions and new documents, documents opening
        /// and deleting.
        /// </summary>
        private void TreeListViewMouseRightDown(object sender)
        {
            // Right-clicks on anything other than a tree node leave the current menu unchanged.
            if (!(sender is TreeItem)) return;

            TreeItem Node = (TreeItem)sender;
            // Focusing first updates SelectedDocument, so the menu acts on the clicked node even
            // if another row was selected.
            FocusedRow = Node;

            // Created once and placed in both the root menu and the category menu; every menu
            // command captures this Node.
            ContextMenuItem NewCategory = new ContextMenuItem(new RelayCommand(o => CreateNewCategory(Node))) { Header = lng.GetValue("ManageDocuments", "ContextMnuNewCat", "Kategorie anlegen"), Icon = IconPath + "action/folder_add.svg", Tag = "ContextMnuNewCat" };

            // The root is tested before IsCategory because the root also has IsCategory set.
            if (Node.IsRootNode)
            {
                ActiveContextMenu = new List<ContextMenuItem>
                {
                    NewCategory,
                    new ContextMenuItem(new RelayCommand(o => ShowVirtualFolders())) { Header = lng.GetValue("ManageDocuments", "ContextMnuVirtualFolders", "Virtuelle Ordner verwalten"), Icon = IconPath + "common/folder_network.svg", Tag = "ContextMnuVirtualFolders" }
                };
            }
            else if (Node.IsCategory)
            {
                ActiveContextMenu = new List<ContextMenuItem>
                {
                    NewCategory,
                    new ContextMenuItem(new RelayCommand(o => RenameCategory(Node))) { Header = lng.GetValue("ManageDocuments", "ContextMnuCatRename", "Kategorie umbenennen"), Icon = IconPath + "action/folder_edit.svg", Tag = "ContextMnuCatRename" },
                    new ContextMenuItem(new RelayCommand(o => DeleteCategory(Node))) { Header = lng.GetValue("ManageDocuments", "ContextMnuCatDelete", "Kategorie löschen"), Icon = IconPath + "action/folder_delete.svg", Tag = "ContextMnuCatDelete" },
                    new ContextMenuItem(new RelayCommand(o => AddDocuments(Node))) { Header = lng.GetValue("ManageDocuments", "ContextMnuNewItem", "Dokument hinzufügen"), Icon = IconPath + "action/document_add.svg", Tag = "ContextMnuNewItem" }
                };
            }
            else
            {
                // Any node that is neither the root nor a category is a document node.
                ActiveContextMenu = new List<ContextMenuItem>
                {
                    new ContextMenuItem(new RelayCommand(o => Open(Node.DataContext as Document))) { Header = lng.GetValue("ManageDocuments", "ContextMnuOpenItem", "Dokument öffnen"), Icon = IconPath + "common/document_text.svg", Tag = "ContextMnuOpenItem" },
                    new ContextMenuItem(new RelayCommand(o => DeleteDocument(Node))) { Header = lng.GetValue("ManageDocuments", "ContextMnuDeleteItem", "Dokument löschen"), Icon = IconPath + "action/document_delete.svg", Tag = "ContextMnuDeleteItem" }
                };
            }
        }

        /// <summary>
        /// Runs on the calling thread and reads only the in-memory lists, so they must be loaded
        /// before this is called.
        /// </summary>
        private void InitializeTreeView()
        {
            TreeItem RootNode = new TreeItem(lng.GetValue("Global", "DatabaseRootNode", "Datenbank"))
            {
                Tag = "",
                IsExpanded = true,
                IsRootNode = true,
                IsCategory = true,
                Icon = IconPath + "common/database.svg"
            };

            // Top-level categories are those with ParentID 0 or below; deeper ones are reached
            // through Children in CreateCategoryTreeNode.
            foreach (CategoryBase Category in _Categories.FindAll(lCategory => lCategory.ParentID <= 0))
            {
                RootNode.AddChild(CreateCategoryTreeNode(Category));
            }

            // Initialize and Sort run after all nodes are attached, so they see the whole tree.
            RootNode.Initialize(RootNode);
            RootNode.Sort();

            // Nodes are new objects on every rebuild, and only the root is set expanded here.
            DocumentTreeView = new ObservableCollection<TreeItem> { RootNode };
        }

        /// <summary>
        /// A category node with its documents and, recursively, its sub categories.
        /// </summary>
        private TreeItem CreateCategoryTreeNode(CategoryBase Category)
        {
            // Each node gets the UniqueKey of its object as Tag, which Initialize uses to find a
            // document again.
            TreeItem Node = new TreeItem(Category.Name) { DataContext = Category, Tag = Category.UniqueKey, IsCategory = true, Icon = IconPath + "common/folder.svg" };

            // Documents are attached before sub categories; a document without a Category appears
            // nowhere in the tree.
            foreach (Document Document in _Documents.FindAll(lDocument => lDocument.Category != null && lDocument.Category.ID == Category.ID))
            {
                Node.AddChild(new TreeItem(Document.Name) { DataContext = Document, Tag = Document.UniqueKey, Icon = IconPath + "common/document_text.svg" });
            }

            // Recursion follows Children with no depth limit.
            foreach (CategoryBase Child in Category.Children)
            {
                Node.AddChild(CreateCategoryTreeNode(Child));
            }

            return Node;
        }

        /// <summary>
        /// Reads both lists again and rebuilds the tree.
        /// </summary>
        private void Reload()
        {
            // Runs synchronously on the UI thread, unlike Initialize, so the tree is current when
            // the calling action returns.
            using (Main main = IUContainer.Resolve<Main>())
            {
                _Categories = main.DocumentCategory.GetAll();
                _Documents = main.Document.GetAll();
            }
            InitializeTreeView();
        }

        private string AskForName(string Title, string Message, string Value)
        {
            // The InputBox view model takes the title through its "name" parameter and is disposed
            // once the modal dialog has returned.
            using (InputBox Prompt = IUContainer.Resolve<InputBox>(new ParameterOverride("name", Title)))
            {
                Prompt.Message = Message;
                Prompt.Value = Value;

                // ShowDialog blocks until the box is closed, so the result and the value are read
                // afterwards.
                IUContainer.Resolve<WindowController>().ShowDialog(Prompt);

                // Returns null on cancel or on a blank value; otherwise it returns the value
                // trimmed, e.g. "  Steuern " gives "Steuern".
                return Prompt.GetDialogResult == WindowResults.Ok && !string.IsNullOrWhiteSpace(Prompt.Value) ? Prompt.Value.Trim() : null;
            }
        }

        private void CreateNewCategory(TreeItem Node)
        {
            string Name = AskForName(lng.GetValue("ManageDocuments", "CreateNewTitle", "Neue Kategorie"),
                                     lng.GetValue("ManageDocuments", "CreateNewCategory", "Bitte geben Sie den Namen der neuen Kategorie ein."), string.Empty);
            // Null means the user cancelled or left the name blank, so nothing is written.
            if (Name == null) return;

            try
            {
                // On the root node the new category gets no parent; on a category node that
                // category becomes its parent.
                if (!IUContainer.Resolve<Main>().DocumentCategory.Insert(new CategoryBase { Name = Name, Parent = Node.IsRootNode ? null : Node.DataContext as CategoryBase }))
                {
                    throw new Exception("Speichern lieferte nicht True!");
                }
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("Global", "SaveValuesError", "Leider ist beim Speichern ein Fehler aufgetreten."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex, true);
            }
            // Reload runs after a success and after a reported failure alike.
            Reload();
        }

        private void RenameCategory(TreeItem Node)
        {
            CategoryBase Category = Node.DataContext as CategoryBase;
            if (Category == null) return;

            string Name = AskForName(lng.GetValue("ManageDocuments", "RenameCategoryTitle", "Kategorie umbenennen"),
                                     lng.GetValue("ManageDocuments", "RenameCategory", "Bitte geben Sie die neue Bezeichnung ein."), Category.Name);
            if (Name == null) return;

            // The name is set on the in-memory object before Update; Reload then replaces that
            // object with what the database holds.
            Category.Name = Name;
            try
            {
                // Only exceptions are reported here, through the global handler and without a
                // message box.
                IUContainer.Resolve<Main>().DocumentCategory.Update(Category);
            }
            catch (Exception ex)
            {
                App.GlobalExceptionHandler(ex, true);
            }
            Reload();
        }

        /// <summary>
        /// Deleting a category deletes its sub categories and their documents as well.
        /// </summary>
        private void DeleteCategory(TreeItem Node)
        {
            CategoryBase Category = Node.DataContext as CategoryBase;
            if (Category == null) return;

            if (App.ShowMsgBox(Classes.Functions.Common.ReplaceString(lng.GetValue("ManageDocuments", "DeleteCategory", "Wollen Sie die Kategorie \"#Placeholder#\" wirklich löschen? Alle zugeordneten Dokumente werden ebenfalls gelöscht!"), "#Placeholder#", Category.Name),
                               MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes) return;

            try
            {
                // The data layer receives the whole category object; the confirmation above is the
                // only check before deletion.
                IUContainer.Resolve<Main>().DocumentCategory.Delete(Category);
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex, true);
            }
            Reload();
            // Content for the rest of the program is reloaded on an unawaited background task
            // after the tree has been rebuilt.
            Task.Factory.StartNew(() => { IUContainer.Resolve<ContentReader>().ReadAll(); });
        }

        /// <summary>
        /// Stores the chosen files under the category. A file inside a virtual folder is stored
        /// as a shortcut: its path relative to the folder, e.g. "\2020\a.pdf".
        /// </summary>
        private void AddDocuments(TreeItem Node)
        {
            CategoryBase Category = Node.DataContext as CategoryBase;
            // A node without a CategoryBase does nothing.
            if (Category == null) return;

            OpenFileDialog FileDialog = new OpenFileDialog { Multiselect = true, Title = lng.GetValue("ManageDocuments", "ContextMnuNewItem", "Dokument hinzufügen") };
            // ShowDialog returns bool?, so cancelling or closing the dialog (false or null) stops
            // here.
            if (FileDialog.ShowDialog() != true) return;

            try
            {
                using (Main main = IUContainer.Resolve<Main>())
                {
                    // Virtual folders are read once for all chosen files.
                    List<VirtualFolder> Folders = main.VirtualFolders.GetAll();

                    foreach (string FileName in FileDialog.FileNames)
                    {
                        FileInfo File = new FileInfo(FileName);
                        // The folder path is normalised to one trailing backslash before the
                        // case-insensitive prefix test, so "C:\Docs" and "C:\Docs\" both match
                        // "C:\Docs\2020\a.pdf", while "C:\DocsOld\a.pdf" matches neither. The
                        // first matching folder in list order wins.
                        VirtualFolder Folder = Folders.Find(lFolder => !string.IsNullOrEmpty(lFolder.Path) && File.FullName.StartsWith(lFolder.Path.TrimEnd('\\') + "\\", StringComparison.OrdinalIgnoreCase));

                        // For "a.pdf" the name is "a" and the type "pdf". A shortcut keeps the
                        // text after the folder path: path "C:\Docs" (7 characters) and file
                        // "C:\Docs\2020\a.pdf" give "\2020\a.pdf", stored as UTF-16 bytes. Any
                        // other file is stored with all its bytes.
                        Document Document = new Document
                        {
                            Name = Path.GetFileNameWithoutExtension(File.Name),
                            FileName = File.Name,
                            FileType = File.Extension.TrimStart('.'),
                            Lenght = File.Length,
                            Category = Category,
                            CreatedOn = DateTime.Now,
                            IsFileShortcut = Folder != null,
                            VirtualFolderId = Folder == null ? 0 : Folder.ID,
                            Content = Folder == null ? System.IO.File.ReadAllBytes(File.FullName) : Encoding.Unicode.GetBytes(File.FullName.Substring(Folder.Path.TrimEnd('\\').Length))
                        };

                        // The first failing insert ends the loop through the catch; files before
                        // it have already been passed to Insert.
                        if (!main.Document.Insert(Document))
                        {
                            throw new Exception("Speichern lieferte nicht True!");
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("Global", "SaveValuesError", "Leider ist beim Speichern ein Fehler aufgetreten."), MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex, true);
            }
            Reload();
        }

        /// <summary>
        /// Deleting a document also removes its links from the bookings.
        /// </summary>
        private void DeleteDocument(TreeItem Node)
        {
            // Only document nodes carry a Document; any other node is ignored.
            Document Document = Node.DataContext as Document;
            if (Document == null) return;

            if (App.ShowMsgBox(Classes.Functions.Common.ReplaceString(lng.GetValue("ManageDocuments", "DeleteItem", "Möchten Sie das Dokument \"#Placeholder#\" wirklich löschen?"), "#Placeholder#", Document.Name),
                               MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes) return;

            try
            {
                IUContainer.Resolve<Main>().Document.Delete(Document);
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, MessageBoxButton.OK, MessageBoxImage.Exclamation);
                App.GlobalExceptionHandler(ex, true);
            }
            Reload();
            // Same unawaited background content reload as after a category deletion.
            Task.Factory.StartNew(() => { IUContainer.Resolve<ContentReader>().ReadAll(); });
        }

        /// <summary>
        /// Opens the document with the program the system has for its type. Stored content is
        /// written to a temporary file first; a shortcut is resolved against its virtual folder,
        /// or the local mapping of that folder where one exists.
        /// </summary>
        private void Open(Document Document)
        {
            // A null document, as from a node without a Document, does nothing.
            if (Document == null) return;

            try
            {
                string FilePath;
                using (Main main = IUContainer.Resolve<Main>())
                {
                    // The stored bytes are read by ID only when the document is opened; missing
                    // content is treated as an error.
                    byte[] Content = main.Document.GetFileContent(Document.ID);
                    if (Content == null) throw new Exception("Document has no content!");

                    if (Document.IsFileShortcut)
                    {
                        // The bytes are decoded as UTF-16, the encoding AddDocuments used to store
                        // the relative path.
                        FilePath = Encoding.Unicode.GetString(Content);
                        // With a VirtualFolderId of 0 the decoded text is used unchanged as the
                        // full path.
                        if (Document.VirtualFolderId > 0)
                        {
                            string FolderPath = main.VirtualFolders.Get(Document.VirtualFolderId).Path;
                            // Each local mapping overrides the folder's stored path; if there are
                            // several, the last one enumerated wins.
                            foreach (dynamic LM in IUContainer.Resolve<MetaDatabase>().GetLocalVirtualFolderMapping(Document.VirtualFolderId))
                            {
                                FolderPath = LM.path;
                            }
                            // The leading separator is removed first because Path.Combine returns
                            // a rooted second part unchanged, so "\2020\a.pdf" would otherwise
                            // drop the folder.
                            FilePath = Path.Combine(FolderPath, Utilities.Common.RemoveLeadingSlash(FilePath));
                        }
                    }
                    else
                    {
                        // Stored content goes to a temporary file with the document's type as
                        // extension, or "tmp" when it has none, so the system can choose a program
                        // by extension.
                        FilePath = TempFile.GetTempfilename(string.IsNullOrEmpty(Document.FileType) ? "tmp" : Document.FileType, true, DateTime.Now.AddDays(1), "ManageDocuments");
                        File.WriteAllBytes(FilePath, Content);
                    }
                }

                // Process.Start on a file path lets the shell open it with the program associated
                // with its type.
                Process.Start(FilePath);
            }
            catch (Exception ex)
            {
                // Any failure, from missing content to a file that cannot be found, is shown with
                // the document name and the exception message.
                App.ShowMsgBox(Classes.Functions.Common.ReplaceString(lng.GetValue("ManageDocuments", "OpenError", "Das Dokument \"#Placeholder#\" konnte nicht geöffnet werden."), "#Placeholder#", Document.Name) + Environment.NewLine + ex.Message,
                               MessageBoxButton.OK, MessageBoxImage.Exclamation);
            }
        }

        private void ShowVirtualFolders()
        {
            // The folder manager is resolved with a null "folder" argument and disposed once the
            // modal dialog has closed.
            using (ManageVirtualFolders vmFolders = IUContainer.Resolve<ManageVirtualFolders>(new ParameterOverride("name", lng.GetValue("ManageDocuments", "ContextMnuVirtualFolders", "Virtuelle Ordner verwalten")),
                                                                                           new ParameterOverride("folder", new InjectionParameter(typeof(string), null))))
            {
                IUContainer.Resolve<WindowController>().ShowDialog(vmFolders);
            }
        }

        #endregion
    }
}
