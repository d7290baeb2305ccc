/*
 * Backs a window for managing virtual folders. It builds a tree with a database root node, one
 * child per folder and that folder's documents beneath it, and lets the user create, edit, save,
 * cancel and delete folders and choose their path and local mapping. Button and attached commands
 * all route through CommandFired, which switches on the command parameter's text and acts on the
 * shared SelectedVirtualFolder. Save and delete reach the tree through VirtualFolderTreeView[0],
 * so they depend on the background tree build having posted its root node first.
 */
namespace Finanzmanager.ViewModel.Window
{
    #region Using Directives

    #region System

    using System;
    using System.Collections.Generic;
    using System.Collections.ObjectModel;
    using System.IO;
    using System.Text;
    using System.Threading.Tasks;
    using System.Windows;

    #endregion System


    #region DevExpress

    using DevExpress.Mvvm;
    using DevExpress.Mvvm.DataAnnotations;
    using DevExpress.Mvvm.POCO;

    #endregion DevExpress


    #region Unity

    using Microsoft.Practices.Unity;

    #endregion Unity


    #region Finanzmanager

    using AttachedCommandBehavior;
    using Controller;
    using DataAccess;
    using Model;
    using Model.Base;
    using Utilities;
    using Utilities.CustomTypes;
    using ViewModel.Control;
    using static Classes.Functions.Common;

    #endregion Finanzmanager
    #endregion Using Directives


    /// <summary>
    /// Implements ISupportServices so that GetService calls, such as the folder browser lookup in
    /// CommandFired, resolve through this view model's own service container.
    /// </summary>
    public class ManageVirtualFolders : ViewModelBase, ISupportServices
    {
        #region Properties

        #region private

        /// <summary>
        /// Stays null until the explicit ISupportServices.ServiceContainer getter first runs and
        /// creates it.
        /// </summary>
        IServiceContainer _ServiceContainer;

        TreeItem _FocusedRow;
        VirtualFolder _SelectedVirtualFolder;
        /// <summary>
        /// After InitializeTreeView finishes, this holds exactly one item, the database root node,
        /// and every folder node hangs below it.
        /// </summary>
        ObservableCollection<TreeItem> _VirtualFolderTreeView = new ObservableCollection<TreeItem>();

        #endregion private


        #region public


        /// <summary>
        /// Set to true when the constructor receives a folder path.
        /// </summary>
        public bool CloseOnSave { get; set; }


        public VirtualFolder SelectedVirtualFolder
        {
            get => _SelectedVirtualFolder;

            set
            {
                _SelectedVirtualFolder = value;
                OnPropertyChanged(nameof(SelectedVirtualFolder));
            }
        }

        public TreeItem FocusedRow
        {
            get => _FocusedRow;
            set
            {
                _FocusedRow = value;
                OnPropertyChanged(nameof(FocusedRow));

                // Only folder rows change the selection. Root, category and document rows (a
                // document row's DataContext is a Document) leave the previous
                // SelectedVirtualFolder in place.
                if (value != null && !value.IsCategory && !value.IsRootNode && value.DataContext is VirtualFolder folder) SelectedVirtualFolder = folder;
            }
        }

        public ObservableCollection<TreeItem> VirtualFolderTreeView
        {
            get => _VirtualFolderTreeView;
            set
            {
                _VirtualFolderTreeView = value;
                OnPropertyChanged(nameof(VirtualFolderTreeView));
            }
        }


        #endregion public


        #region Helper Properties


        /// <summary>
        /// Save needs a changed folder with a non-empty Name and Path. A blank folder from BtnNew
        /// stays unsaveable until SelectFolder fills in Path and a name is entered.
        /// </summary>
        private bool CanSave => SelectedVirtualFolder != null && SelectedVirtualFolder.IsChanged && !string.IsNullOrEmpty(SelectedVirtualFolder.Name) && !string.IsNullOrEmpty(SelectedVirtualFolder.Path);
        private bool CanCancel => SelectedVirtualFolder != null && SelectedVirtualFolder.IsChanged;

        #endregion Helper Properties


        #region Interface

        /// <summary>
        /// Created lazily on first access and then reused for the life of this view model.
        /// </summary>
        IServiceContainer ISupportServices.ServiceContainer => _ServiceContainer ?? (_ServiceContainer = new ServiceContainer(this));

        #endregion Interface

        #endregion Properties


        #region Constructors and Destructors

        /// <summary>
        /// With folder "C:\Data\Scans", the preset folder gets that Path and the Name "Scans", the
        /// last segment taken from DirectoryInfo.Name. The tree is built on a thread-pool task, so
        /// the constructor returns before VirtualFolderTreeView is filled.
        /// </summary>
        public ManageVirtualFolders(string name, IUnityContainer unityContainer, string folder = null) : base(name, unityContainer)
        {
            if (!string.IsNullOrEmpty(folder))
            {
                CloseOnSave = true;
                SelectedVirtualFolder = new VirtualFolder { Path = folder, Name = new DirectoryInfo(folder).Name };
            }


            CreateCommands();
            Task.Factory.StartNew(() => InitializeTreeView());
        }

        #endregion Constructors and Destructors


        #region Commands


        /// <summary>
        /// CommandFired switches on the text of the parameter it receives, so a bound command
        /// parameter must read exactly like one of its case labels, such as "BtnSave", or the call
        /// does nothing.
        /// </summary>
        void CreateCommands()
        {
            // Clearing first lets this method rebuild both collections from scratch instead of
            // stacking entries on earlier ones.
            Commands.Clear();
            AttachedCommands.Clear();

            Commands.Add("BtnNew", new Utilities.CustomTypes.Command("BtnNew", lng.GetValue("ManageVirtualFolders", "Create", "Neu"), new RelayCommand(CommandFired)));

            Commands.Add("BtnSave", new Utilities.CustomTypes.Command("BtnSave", lng.GetValue("Global", "BtnSave", "Speichern"), new RelayCommand(CommandFired, o => CanSave)));

            Commands.Add("BtnCancel", new Utilities.CustomTypes.Command("BtnCancel", lng.GetValue("Global", "BtnCancel", "Abbrechen"), new RelayCommand(CommandFired, o => CanCancel)));

            Commands.Add("BtnDelete", new Utilities.CustomTypes.Command("BtnDelete", lng.GetValue("ManageVirtualFolders", "Delete", "Löschen"), new RelayCommand(CommandFired, o => SelectedVirtualFolder != null)));

            AttachedCommands.Add("TreeListViewMouseRightDown", new SimpleCommand { ExecuteDelegate = TreeListViewMouseRightDown, CanExecuteDelegate = o => VirtualFolderTreeView != null });

            AttachedCommands.Add("SelectFolder", new SimpleCommand { ExecuteDelegate = CommandFired, CanExecuteDelegate = o => SelectedVirtualFolder != null });
            AttachedCommands.Add("SelectLocalMapping", new SimpleCommand { ExecuteDelegate = CommandFired, CanExecuteDelegate = o => SelectedVirtualFolder != null && !string.IsNullOrEmpty(SelectedVirtualFolder.Path) });
            AttachedCommands.Add("DeleteLocalMapping", new SimpleCommand { ExecuteDelegate = CommandFired, CanExecuteDelegate = o => SelectedVirtualFolder != null && !string.IsNullOrEmpty(SelectedVirtualFolder.LocalMapping) });
        }


        /// <summary>
        /// A null parameter returns at once, and text that matches no case label falls through the
        /// switch with no effect.
        /// </summary>
        void CommandFired(object o)
        {
            if (o == null) return;

            switch (o.ToString())
            {
                case "BtnNew":

                    // If unsaved edits exist, the user is asked whether to discard them. Answering
                    // No returns and keeps the current folder selected.
                    if (SelectedVirtualFolder != null && SelectedVirtualFolder.IsChanged && App.ShowMsgBox(lng.GetValue("ManageVirtualFolders", "SaveChangesBeforehand", "Die Änderungen wurden noch nicht gespeichert. Möchten Sie sie verwerfen?"), MessageBoxButton.YesNo, MessageBoxImage.Question) == MessageBoxResult.No) return;

                    SelectedVirtualFolder = new VirtualFolder();
                    break;

                case "BtnSave":

                    if (SelectedVirtualFolder == null || !SelectedVirtualFolder.IsChanged) break;

                    using (var main = IUContainer.Resolve<Main>())
                    {
                        // Read before the insert or update, so the mapping step below acts on the
                        // change the user made to LocalMapping.
                        bool LocalMappingChanged = SelectedVirtualFolder.IsPropertyChanged(nameof(SelectedVirtualFolder.LocalMapping));

                        // An ID of zero or less means the folder has not been stored yet and is
                        // inserted; otherwise it is updated. If either call returns false, a
                        // warning is shown and the break leaves both the mapping and the tree
                        // untouched.
                        if (!(SelectedVirtualFolder.ID <= 0 ? main.VirtualFolders.Insert(SelectedVirtualFolder) : main.VirtualFolders.Update(SelectedVirtualFolder)))
                        {
                            App.ShowMsgBox(lng.GetValue("Global", "SaveValuesError", "Leider ist beim Speichern ein Fehler aufgetreten."), MessageBoxButton.OK, MessageBoxImage.Warning);
                            break;
                        }

                        // Für die Aktualisierung auf dem Client
                        if (LocalMappingChanged)
                        {
                            // A non-empty mapping is written to the local meta database. An empty
                            // one, as set by DeleteLocalMapping, removes the stored entry for this
                            // folder ID.
                            if (!string.IsNullOrEmpty(SelectedVirtualFolder.LocalMapping))
                            {
                                // For a new folder, this runs after Insert, so the mapping is
                                // written under the ID the folder gets when it is saved.
                                if (!IUContainer.Resolve<MetaDatabase>().UpdateLocalVirtualFolderMapping(SelectedVirtualFolder.ID, SelectedVirtualFolder.LocalMapping))
                                    App.ShowMsgBox(lng.GetValue("ManageVirtualFolders", "ErrorWritingLocalMapping", "Die lokale Zuordnung konnte nicht gespeichert werden."), MessageBoxButton.OK, MessageBoxImage.Warning);
                            }
                            else
                            {
                                if (!IUContainer.Resolve<MetaDatabase>().DeleteLocalVirtualFolderMapping(SelectedVirtualFolder.ID))
                                    App.ShowMsgBox(lng.GetValue("ManageVirtualFolders", "ErrorDeletingLocalMapping", "Die lokale Zuordnung konnte nicht gelöscht werden."), MessageBoxButton.OK, MessageBoxImage.Warning);
                            }
                        }

                        // Looks up the folder's node by UniqueKey anywhere in the tree. When one
                        // is found, its label and DataContext are refreshed; otherwise a new
                        // folder node is added under the root.
                        var Result = TreeItem.FindByProperty("DataContext.UniqueKey", SelectedVirtualFolder.UniqueKey, VirtualFolderTreeView);
                        if (Result != null)
                        {
                            // Der Node ist in der Treeview schon vorhanden. Workaround statt "UpdateNodeData"
                            Result.Name = SelectedVirtualFolder.Name;
                            Result.DataContext = SelectedVirtualFolder;
                        }
                        else
                            VirtualFolderTreeView[0].AddChild(new TreeItem(SelectedVirtualFolder.Name) { DataContext = SelectedVirtualFolder, Icon = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/common/folder_network.svg" });
                    }

                    // Re-sorts the root's children so that a new or renamed folder moves into its
                    // ordered position, then expands the root so the folder is visible.
                    VirtualFolderTreeView[0].Sort(); // Die Project-Categories sortieren
                    VirtualFolderTreeView[0].IsExpanded = true;

                    break;

                case "BtnCancel":

                    using (var main = IUContainer.Resolve<Main>())
                    {
                        // A folder that was never saved has nothing to reload, so it is simply
                        // deselected.
                        if (SelectedVirtualFolder.ID <= 0) // Neu
                        {
                            SelectedVirtualFolder = null;
                            break;
                        }

                        // Aus DB Laden
                        var Folder = main.VirtualFolders.Get(SelectedVirtualFolder.ID);
                        // Only Name and Path are copied back from the database. Clearing IsChanged
                        // then disables both Save and Cancel.
                        SelectedVirtualFolder.Name = Folder.Name;
                        SelectedVirtualFolder.Path = Folder.Path;
                        SelectedVirtualFolder.IsChanged = false;
                    }
                    break;

                case "BtnDelete":
                    // Nothing is deleted unless the user answers Yes.
                    if (App.ShowMsgBox(lng.GetValue("ManageVirtualFolders", "DeleteVirtualFolder", "Möchten Sie den virtuellen Ordner wirklich löschen?"), MessageBoxButton.YesNo, MessageBoxImage.Question) != MessageBoxResult.Yes) break;

                    using (var main = IUContainer.Resolve<Main>())
                    {
                        // Each document in this folder is detached by setting its VirtualFolderId
                        // to 0. Its stored content, read as UTF-16 text holding a path inside the
                        // folder, is rewritten as a full path under the folder's Path. For
                        // example, Path "D:\Archive" with content "\Scans\a.pdf" becomes
                        // "D:\Archive\Scans\a.pdf".
                        foreach (Document doc in main.Document.GetAll())
                        {
                            if (doc.VirtualFolderId == SelectedVirtualFolder.ID)
                            {
                                doc.VirtualFolderId = 0;

                                byte[] FileByte = IUContainer.Resolve<Main>().Document.GetFileContent(doc.ID);
                                string FileReal = Encoding.Unicode.GetString(FileByte);
                                // Path.Combine returns its second argument unchanged when that
                                // argument is rooted, so a stored path that still began with a
                                // slash would lose the folder prefix.
                                FileReal = Path.Combine(SelectedVirtualFolder.Path, Utilities.Common.RemoveLeadingSlash(FileReal));

                                // Throwing here ends the loop. Documents handled earlier keep
                                // their new content, and this folder is not deleted.
                                if (!main.Document.UpdateFileContent(doc.ID, Encoding.Unicode.GetBytes(FileReal))) throw new Exception("Unable to update document content!");
                                main.Document.Update(doc, false);
                            }
                        }

                        // Runs only after every document that pointed at this folder has been
                        // reassigned.
                        main.VirtualFolders.Delete(SelectedVirtualFolder);

                        var Result = TreeItem.FindByProperty("DataContext.UniqueKey", SelectedVirtualFolder.UniqueKey, VirtualFolderTreeView); // Den Node entfernen
                        if (Result != null) VirtualFolderTreeView[0].Children.Remove(Result);

                        // When the root is left with at most one child, the selection is cleared.
                        if (VirtualFolderTreeView[0].Children.Count <= 1) SelectedVirtualFolder = null; // Workaround statt TreeView.Reload
                    }

                    break;

                case "SelectFolder":
                    // The key must match the name under which the view registered its folder
                    // browser service.
                    var FolderBrowserService = this.GetService<IFolderBrowserDialogService>("DXFolderBrowserDialogService");

                    #region StartPath

                    FolderBrowserService.StartPath = SelectedVirtualFolder != null && !string.IsNullOrWhiteSpace(SelectedVirtualFolder.Path) ? SelectedVirtualFolder.Path : ""; // Doch den Startpath auf den aktuell eingestellten setzen
                    #endregion StartPath


                    // Loaded once before the dialog loop, so each retry is checked against the
                    // same list of existing folders.
                    List<VirtualFolder> Folders = null;
                    using (var main = IUContainer.Resolve<Main>())
                    {
                        Folders = main.VirtualFolders.GetAll();
                    }


                    bool sfok = false;
                    // Keeps reopening the dialog until the user picks a path that no existing
                    // folder uses, or cancels. Paths are compared case-insensitively, so "c:\docs"
                    // is rejected when "C:\Docs" already exists.
                    while (!sfok)
                    {
                        if (FolderBrowserService.ShowDialog())
                        {
                            // Mehrfachzuordnungen sind nicht erlaubt
                            if (Folders == null || Folders.FindLast(v => v.Path.ToLower().Equals(FolderBrowserService.ResultPath.ToLower())) == null)
                            {
                                SelectedVirtualFolder.Path = FolderBrowserService.ResultPath;
                                sfok = true;
                            }
                            else
                                App.ShowMsgBox(lng.GetValue("ManageVirtualFolders", "SelectedFolderExists", "Dieser Ordner ist bereits als virtueller Ordner angelegt."), MessageBoxButton.OK, MessageBoxImage.Warning);
                        }
                        else
                            sfok = true;
                    }
                    break;

                case "SelectLocalMapping":
                    // Ein lokales Mapping für einen bereits bestehenden Ordner bzw. für ein virtuellen Ordner ist nicht erlaubt.
                    // Es muss eindeutig sein, um den Pfad im Dateizugriff ändern zu können
                    var FolderBrowserServiceM = this.GetService<IFolderBrowserDialogService>("DXFolderBrowserDialogService");

                    FolderBrowserServiceM.StartPath = SelectedVirtualFolder != null && !string.IsNullOrWhiteSpace(SelectedVirtualFolder.Path) ? SelectedVirtualFolder.Path : ""; // Doch den Startpath auf den aktuell eingestellten setzen

                    // The mapping is set only when the dialog returns true. It reaches storage
                    // only through a later BtnSave.
                    if (FolderBrowserServiceM.ShowDialog()) SelectedVirtualFolder.LocalMapping = FolderBrowserServiceM.ResultPath;
                    break;

                case "DeleteLocalMapping":
                    // The empty value marks the mapping as changed, so the next BtnSave takes the
                    // delete branch for the stored mapping.
                    SelectedVirtualFolder.LocalMapping = "";
                    break;
            }
        }


        #region Baumansicht

        /// <summary>
        /// Runs on a background task. Folders and documents are loaded and the node hierarchy is
        /// built off the UI thread, and only the final change to the bound collection is marshalled
        /// through the dispatcher. On an exception, it shows a warning, passes the error to the
        /// global handler and returns false.
        /// </summary>
        bool InitializeTreeView()
        {
            try
            {
                TreeItem MasterNode = new TreeItem(lng.GetValue("Global", "DatabaseRootNode", "Datenbank"))
                {
                    Tag = "",
                    IsExpanded = true,
                    IsRootNode = true,
                    IsCategory = true,
                    Icon = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/common/database.svg"
                };

                using (var main = IUContainer.Resolve<Main>())
                {
                    // All documents are fetched once and then filtered per folder in memory,
                    // instead of querying the database for each folder.
                    List<Document> Documents = main.Document.GetAll();

                    // Wird aktuell nicht auf dem Server benutzt. Kann ignoriert werden
                    var LocalMappings = IUContainer.Resolve<MetaDatabase>().GetLocalVirtualFolderMapping();
                    foreach (VirtualFolder Folder in main.VirtualFolders.GetAll())
                    {
                        // Wenn es ein lokales Mapping gibt, dann die Description zuordnen
                        foreach (dynamic LM in LocalMappings)
                        {
                            // Both IDs are compared as strings because LM is dynamic. IsChanged is
                            // then reset so that a mapping loaded from storage does not count as a
                            // user edit and enable Save or Cancel.
                            if (LM.id.ToString() == Folder.ID.ToString())
                            {
                                Folder.LocalMapping = LM.path;
                                Folder.IsChanged = false;
                            }
                        }


                        TreeItem Parent = new TreeItem(Folder.Name) { DataContext = Folder, Icon = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/common/folder_network.svg" };
                        MasterNode.AddChild(Parent);

                        foreach (Document document in Documents.FindAll(item => item.VirtualFolderId.Equals(Folder.ID)))
                        {
                            Parent.AddChild(new TreeItem(document.Name) { DataContext = document, Icon = "pack://application:,,,/Finanzmanager;component/Resources/Images/svg/common/document_text.svg" });
                        }
                    }
                }

                // The node levels are built before sorting, and the whole tree is complete before
                // it is handed to the UI.
                MasterNode.Initialize(MasterNode); // Die einzelnen NodeLevels erstellen
                MasterNode.Sort();

                // The bound ObservableCollection is replaced on the UI thread through
                // Dispatcher.Invoke, and this background thread waits until that is done.
                System.Windows.Application.Current.Dispatcher.Invoke(delegate
                {
                    VirtualFolderTreeView.Clear();
                    VirtualFolderTreeView.Add(MasterNode);
                });
                return true;
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(lng.GetValue("ManageVirtualFolders", "CreateTreeViewError", "Beim Erstellen des TreeViews ist ein Fehler aufgetreten.") + Environment.NewLine + ex.Message, MessageBoxButton.OK, MessageBoxImage.Warning);
                App.GlobalExceptionHandler(CreateNewException("Class [ManageVirtualFolders] Function[InitializeTreeView]", ex), true);
                return false;
            }
        }

        #endregion Baumansicht



        #region AttachedCommands

        /// <summary>
        /// Right-clicking the root or a category node clears the selection. Folder and document
        /// nodes leave it unchanged. A parameter that is not a TreeItem makes the cast throw.
        /// </summary>
        void TreeListViewMouseRightDown(object o)
        {
            if (o == null) return;

            TreeItem Node = (TreeItem)o;
            if (Node.IsRootNode || Node.IsCategory) SelectedVirtualFolder = null;
        }


        #endregion AttachedCommands


        #endregion Commands
    }
}
