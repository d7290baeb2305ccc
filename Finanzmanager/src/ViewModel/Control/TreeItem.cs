/*
 * Models one node of a checkable, expandable tree for WPF binding. Its settable properties raise
 * PropertyChanged, and those notifications are moved onto the application's UI dispatcher. Nodes
 * keep children in Children and point back through Parent. The cloning constructor, Initialize and
 * AddChild set those back links, and check propagation, ExpandReverse and parent-based searches
 * only work once the links exist. Setting IsChecked pushes a definite state down the subtree and
 * recomputes each ancestor as true, false or null from its children. Other methods sort children
 * by name, collect checked nodes, attach handlers across the subtree and find nodes by matching a
 * possibly dotted property path against a value through reflection.
 */
using Finanzmanager.Classes.Functions.Comparer;
using Finanzmanager.CustomTypes;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using System.Reflection;
using Finanzmanager.Utilities;
using System.Windows;
using System.Windows.Media;
using DevExpress.Xpf.Core;
using CoreSvgPalette = DevExpress.Xpf.Core.WpfSvgPalette;
using DevExpress.Xpf.Core.Native;
using System.Windows.Media.Imaging;
using Finanzmanager.Classes.Functions;
using Common = Finanzmanager.Utilities.Common;

namespace Finanzmanager.ViewModel.Control
{
    using System;
    using System.Collections.Generic;

    public class TreeItem : INotifyPropertyChanged
    {
        /// <summary>
        /// Konstruktor.
        /// </summary>
        public TreeItem(string Name, bool PreventToggleIsChecked = false)
        {
            this.Name = Name;
            // PreventToggleIsChecked is get-only, so the constructors are the only place it can be
            // set.
            this.PreventToggleIsChecked = PreventToggleIsChecked;
            // Children starts empty and Parent stays null until AddChild or Initialize links the
            // node.
            Children = new ObservableCollection<TreeItem>();
        }

        /// <summary>
        /// Konstruktor. Klont die Node und alle darunter liegenden Nodes.
        /// </summary>
        public TreeItem(TreeItem Node)
        {

            // Children is created before the null check, so even the error node built from a null
            // source has an empty, non-null child collection.
            Children = new ObservableCollection<TreeItem>();

            // A null source gives a node named with an error text instead of throwing, and
            // Initialize is not run for it.
            if (Node == null)
            {
                this.Name = "Error! Node ist nothing!";
                return;
            }

            // Copies each writable public property except Children, matching names
            // case-insensitively against the source's runtime type. Values go through the setters,
            // so notifications and setter side effects such as ExpandReverse and UpdateCheckState
            // run during the copy. Parent is among the copied properties, so the top clone refers
            // to the source's parent, while its children are relinked below.
            foreach (PropertyInfo pInfo in typeof(TreeItem).GetProperties())
            {
                if (pInfo.Name.ToUpper() == "Children".ToUpper() || !pInfo.CanWrite) { continue; }

                PropertyInfo[] ClassProperties = Node.GetType().GetProperties();

                foreach (PropertyInfo propertyInfo in ClassProperties)
                {
                    if (propertyInfo.Name.ToUpper() == pInfo.Name.ToUpper())
                    {
                        pInfo.SetValue(this, propertyInfo.GetValue(Node, null), null);
                        break;
                    }
                }
            }

            // The subtree is copied node by node through this same constructor, so the clone
            // shares no child TreeItem instances with the source; object-valued properties such as
            // DataContext are assigned by reference.
            foreach (TreeItem item in Node.Children)
            {
                Children.Add(new TreeItem(item));
            }

            // PreventToggleIsChecked is private, so the public-property loop cannot reach it and
            // it is copied here.
            PreventToggleIsChecked = Node.PreventToggleIsChecked;

            // Points every cloned descendant at its cloned parent; the top clone's Parent is left
            // as copied.
            Initialize();
        }

        /// <summary>
        /// Verknüpft alle Children (rekursiv) mit der Node.
        /// </summary>
        /// <remarks>
        /// Dies ist z.B. notwendig, wenn TreeIems aus Json importiert werden.
        /// </remarks>
        public void Initialize(TreeItem ParentNode)
        {
            // Each child's Parent is set to ParentNode, and the child then links its own children
            // by passing itself, so the whole subtree below ParentNode is relinked; ParentNode's
            // own Parent is left unchanged.
            foreach (TreeItem item in ParentNode.Children)
            {
                item.Parent = ParentNode;
                item.Initialize(item);
            }
        }

        /// <summary>
        /// Verknüpft alle Children (rekursiv) mit der Node.
        /// </summary>
        /// <remarks>
        /// Dies ist z.B. notwendig, wenn TreeIems aus Json importiert werden.
        /// </remarks>
        public void Initialize()
        {
            // Same walk rooted at this node; needed after Children is replaced or filled without
            // AddChild, because the Children setter does not set Parent.
            foreach (TreeItem item in this.Children)
            {
                item.Parent = this;
                item.Initialize(item);
            }
        }

        /// <summary>
        /// Keine Umschaltung des IsChecked zwischen Parent und TreeItem, wenn true.
        /// </summary>
        private bool PreventToggleIsChecked { get; }

        /// <summary>
        /// Off the UI thread, the notification is re-posted asynchronously with BeginInvoke and
        /// this call returns, so listeners see it later, in dispatcher order. Application.Current
        /// must exist for any notifying setter to work.
        /// </summary>
        private void OnPropertyChanged(String PropertyName)
        {

            //Wenn der Aufruf von einem anderen Thread erfolgt, muss der Aufruf im UI-Thread erfolgen um Fehler des Type: System.InvalidOperationException: 'Cannot perform this operation while dispatcher processing is suspended.'
            if (!System.Windows.Application.Current.Dispatcher.CheckAccess())
            {
                Application.Current.Dispatcher.BeginInvoke(new Action(() => this.OnPropertyChanged(PropertyName)));
                return;
            }

            if (PropertyChanged != null)
            {
                PropertyChanged(this, new PropertyChangedEventArgs(PropertyName));
            }

        }

        /// <summary>
        /// Fügt den Übergebenen TreeItem diesem (Parent) als Child hinzu, sortiert nach Name.
        /// </summary>
        /// <param name="Direction">Sortierrichtung.</param>
        /// <returns>Child.</returns>
        public TreeItem AddChild(TreeItem Child, ListSortDirection Direction = ListSortDirection.Ascending)
        {
            // Linear scan for the first child whose name does not compare below the new name under
            // ICString with the given direction; the new child goes in front of it, so it lands
            // before existing equal names. Example, with a comparer that ranks A, B, C ascending:
            // children A, C and new B stop at pos 1, giving A, B, C. The position is only
            // meaningful if the children are already ordered the same way.
            int pos = 0;
            var c = new ICString { Direction = Direction };
            while ((pos < this._Children.Count) && (c.Compare(this._Children[pos].Name, Child.Name) < 0))
                pos++;

            this._Children.Insert(pos, Child);

            // An existing Parent is kept, so a child taken from another node still points at its
            // former parent.
            if (Child.Parent == null)
            {
                Child.Parent = this;
            }

            //Wenn das Element ausgewählt ist, die Selektion weiter nach oben propagieren.
            if (Child.IsSelected)
            {
                // Expands the child and every ancestor up to the root, so a selected child is
                // visible after insertion.
                ExpandReverse(Child);
            }

            // Returns the same instance that was passed in.
            return Child;

        }

        /// <summary>
        /// Fügt den Übergebenen TreeItem der übergebenen Liste hinzu.
        /// </summary>
        /// <param name="Direction">Sortierrichtung.</param>
        public static void AddChild(TreeItem Child, ObservableCollection<TreeItem> Source, ListSortDirection Direction = ListSortDirection.Ascending)
        {
            // Same ordered insertion as the instance overload, but into any given collection: no
            // Parent is set and no expansion happens.
            int pos = 0;
            var c = new ICString { Direction = Direction };
            while ((pos < Source.Count) && (c.Compare(Source[pos].Name, Child.Name) < 0))
                pos++;

            Source.Insert(pos, Child);

        }

        /// <summary>
        /// Aufklappen der Node und Parent-Nodes nach oben (auch rekursiv).
        /// </summary>
        private void ExpandReverse(TreeItem Node)
        {
            // A null node ends the walk, which stops it above the root. The IsExpanded setter also
            // calls ExpandReverse, so ancestors are visited twice, but the IsExpanded test stops
            // open nodes from being set again and both walks end at the root.
            if (Node != null)
            {
                if (!Node.IsExpanded)
                {
                    Node.IsExpanded = true;
                }

                if (Node.Parent != null)
                {
                    ExpandReverse(Node.Parent);
                }
            }

        }

        /// <summary>
        /// Gibt eine Liste mit ausgewählten TreeItem zurück.
        /// </summary>
        /// <param name="isChecked">Prüfung ob IsChecked = true.</param>
        /// <param name="Parent">Schlüsselparameter. Leer beim 1. Aufruf. Dient der Rekursion.</param>
        /// <returns>Liste mit ausgewählten TreeItem.</returns>
        private static IEnumerable<TreeItem> GetSelectedNodes(bool CheckMode, bool ConsiderNothing, TreeItem ParentNode, ref List<TreeItem> NodeList)
        {
            // Pre-order: a node is tested before its children, so the list runs parents before
            // descendants and includes the starting node when it matches. A null IsChecked counts
            // only when ConsiderNothing is true.
            if (ParentNode.IsChecked == CheckMode || (ParentNode.IsChecked == null && ConsiderNothing)) { NodeList.Add(ParentNode); }

            foreach (TreeItem Child in ParentNode.Children)
            {
                GetSelectedNodes(CheckMode, ConsiderNothing, Child, ref NodeList);
            }

            // Returns the list that was passed in; the recursive calls ignore their return values
            // and rely on the shared list.
            return NodeList;
        }

        public static List<TreeItem> GetSelectedNodes(bool isChecked, TreeItem Parent, bool ConsiderNothing = false)
        {
            List<TreeItem> NewTreeItems = new List<TreeItem>();
            // ToList hands back a copy of the accumulated list.
            return GetSelectedNodes(isChecked, ConsiderNothing, Parent, ref NewTreeItems).ToList();
        }

        #region property notification

        public event PropertyChangedEventHandler PropertyChanged;

        #endregion

        #region properties

        #region public

        #region get-/settable

        /// <summary>
        /// Setting Parent only stores the reference; it neither adds this node to that parent's
        /// Children nor removes it from a previous parent.
        /// </summary>
        private TreeItem _Parent = null;
        /// <summary>
        /// [child,notify]
        /// </summary>
        public TreeItem Parent
        {
            get
            {
                return _Parent;
            }
            set
            {
                _Parent = value;
                OnPropertyChanged("Parent");
            }
        }

        private string _Tag = string.Empty;
        /// <summary>
        /// [child,notify]
        /// </summary>
        /// <remarks>
        /// Notes
        /// </remarks>
        public string Tag
        {
            get
            {
                return _Tag;
            }
            set
            {
                _Tag = value;
                OnPropertyChanged("Tag");
            }
        }

        private string _Icon = string.Empty;
        /// <summary>
        /// [child,notify]
        /// </summary>
        /// <remarks>
        /// Note icon
        /// </remarks>
        public string Icon
        {
            get
            {
                return _Icon;
            }
            set
            {
                _Icon = value;
                // ImageSource has no setter and is computed from Icon, so notifying it too makes
                // bindings re-read the image whenever Icon changes.
                OnPropertyChanged("Icon");
                //Trick 17 ;-)
                OnPropertyChanged("ImageSource");
            }
        }

        /// <summary>
        /// A new image object is built on each read; nothing is cached.
        /// </summary>
        public ImageSource ImageSource
        {

            get
            {
                if (String.IsNullOrEmpty(Icon))
                {
                    return null;
                }

                // Case-sensitive suffix test: an Icon ending in .svg is loaded as an absolute URI
                // through the DevExpress SVG helpers, so it must be absolute or the Uri
                // constructor throws. Every other Icon is loaded as a relative URI into a
                // BitmapImage.
                if (Icon.EndsWith(".svg"))
                {
                    var image = DevExpress.Xpf.Core.SvgImageHelper.CreateImage(new Uri(Icon, UriKind.Absolute));
                    return WpfSvgRenderer.CreateImageSource(image, 1, (CoreSvgPalette)null, (string)null, true, true);
                }

                else
                {
                    return new BitmapImage(new Uri(Icon, UriKind.Relative));
                }

            }

        }

        private string _Name = string.Empty;
        /// <summary>
        /// [child,notify]
        /// </summary>
        public string Name
        {
            get
            {
                return _Name;
            }
            set
            {
                // Changing Name does not reorder the parent's Children; ordering by name happens
                // only when AddChild or Sort runs.
                _Name = value;
                OnPropertyChanged("Name");
            }
        }

        private bool _IsRootNode = false;
        /// <summary>
        /// [child,notify]
        /// </summary>
        public bool IsRootNode
        {
            get
            {
                return _IsRootNode;
            }
            set
            {
                _IsRootNode = value;
                OnPropertyChanged("IsRootNode");
            }
        }

        private bool _IsCategory = false;
        /// <summary>
        /// [child,notify]
        /// </summary>
        /// <remarks>
        /// Kategorie über dersn Children der Pfad definiert wird.
        /// </remarks>
        public bool IsCategory
        {
            get
            {
                return _IsCategory;
            }
            set
            {
                // Sort reads this flag to handle categories in their own pass ahead of the other
                // children.
                _IsCategory = value;
                OnPropertyChanged("IsCategory");
            }
        }

        private bool _IsExpanded = false;
        /// <summary>
        /// [child,notify]
        /// </summary>
        public bool IsExpanded
        {
            get
            {
                return _IsExpanded;
            }
            set
            {
                _IsExpanded = value;
                // Opening a node also opens every ancestor; closing affects only this node.
                if (value)
                {
                    ExpandReverse(this);
                }
                OnPropertyChanged("IsExpanded");
            }
        }

        private ObservableCollection<TreeItem> _Children;
        /// <summary>
        /// [child,notify]
        /// </summary>
        public ObservableCollection<TreeItem> Children
        {
            get
            {
                // Created lazily, so Children never returns null.
                if (_Children == null)
                {
                    _Children = new ObservableCollection<TreeItem>();
                }

                return _Children;
            }
            set
            {
                // Replacing the collection leaves the new items' Parent untouched; Initialize
                // relinks them.
                _Children = value;
                OnPropertyChanged("Children");
            }
        }

        private int _SelectedPriority;
        /// <summary>
        /// [child,notify]
        /// </summary>
        public int SelectedPriority
        {
            get
            {
                return _SelectedPriority;
            }
            set
            {
                _SelectedPriority = value;
                OnPropertyChanged("SelectedPriority");
            }
        }

        private List<int> _AvailablePriorities;
        /// <summary>
        /// [child,notify]
        /// </summary>
        public List<int> AvailablePriorities
        {
            get
            {
                return _AvailablePriorities;
            }
            set
            {
                // The list instance is stored as given; later changes to its contents raise no
                // notification.
                _AvailablePriorities = value;
                OnPropertyChanged("AvailablePriorities");
            }
        }

        private System.Windows.Visibility _PriorityVisible = System.Windows.Visibility.Collapsed;
        /// <summary>
        /// [child,notify]
        /// </summary>
        public System.Windows.Visibility PriorityVisible
        {
            get
            {
                return _PriorityVisible;
            }
            set
            {
                _PriorityVisible = value;
                OnPropertyChanged("PriorityVisible");
            }
        }

        private bool _IsSelected = false;
        /// <summary>
        /// [child,notify,event(selectionChanged)]
        /// </summary>
        public bool IsSelected
        {
            get
            {
                return _IsSelected;
            }
            set
            {
                _IsSelected = value;
                OnPropertyChanged("IsSelected");

                // SelectionChanged fires on every assignment, even when the value is unchanged,
                // and before the expansion changes below.
                if (SelectionChanged != null)
                {
                    SelectionChanged(this, new EventArgs());
                }

                //Wenn das Element ausgewählt ist, die Selektion weiter nach oben propagieren.
                if (value)
                {
                    // Only expansion moves up the tree here; IsSelected of the ancestors is not
                    // changed.
                    ExpandReverse(this);
                }

                //Wenn das Element abgewählt ist, die Expansion aufheben.
                if (!value)
                {
                    // Deselecting collapses only this node through the IsExpanded setter;
                    // ancestors stay open.
                    this.IsExpanded = false;
                }
            }
        }

        private bool? _isChecked = false;
        /// <summary>
        /// [child,notify,event(checkedChanged)]
        /// </summary>
        public bool? IsChecked
        {
            get
            {
                return _isChecked;
            }
            set
            {
                // CheckedChanged below fires on every assignment, including ones UpdateCheckState
                // ignores because the value is unchanged. It fires only on this node, not on the
                // descendants or ancestors whose state changed as a result.
                this.UpdateCheckState(value, true, true);

                if (this.CheckedChanged != null)
                {
                    this.CheckedChanged(this, new EventArgs());
                }

            }
        }
        
        private object _DataContext;
        /// <summary>
        /// [child,notify]
        /// </summary>
        public object DataContext
        {
            get
            {
                return _DataContext;
            }
            set
            {
                _DataContext = value;
                OnPropertyChanged("DataContext");
            }
        }

        /// <summary>
        /// Wenn true, kann keine automatische Änderung des IsChecked von übergeordneten Nodes erfolgen. 
        /// </summary>
        public bool PreventChangingIsCheckedFromParent { get; set; }

        #endregion

        #endregion

        #region events

        /// <summary>
        /// Wird ausgelöst wenn IsSelected geändert wird.
        /// </summary>
        public event EventHandler SelectionChanged;

        /// <summary>
        /// Wird ausgelöst wenn IsChecked geändert wird.
        /// </summary>
        public event EventHandler CheckedChanged;

        #endregion

        #endregion

        /// <summary>
        /// Prüft ob Inhalt vorhanden ist.
        /// </summary>
        /// <remarks>
        /// Rekursiv
        /// </remarks>
        public void VerifyCheckStateAccordingToChilds()
        {
            // Both searches cover all descendants, not only direct children, and stop at the first
            // node holding a definite false or true; null states match neither.
            var NonCheckedChild = FindByProperty("IsChecked", false, this.Children, true);
            var CheckedChild = FindByProperty("IsChecked", true, this.Children, true);

            // Outcome: nothing definite below or only false found gives false, only true found
            // gives true, and both found gives null. A node without children therefore becomes
            // false. The result goes through the setter, so a definite value is pushed to all
            // descendants and the ancestors are recomputed.
            if ((NonCheckedChild == null && CheckedChild == null) || ( NonCheckedChild != null && CheckedChild == null))
            {
                this.IsChecked = false;
                return;
            }

            if (NonCheckedChild == null && CheckedChild != null)
            {
                this.IsChecked = true;
                return;
            }

            this.IsChecked = null;

        }

        private void UpdateCheckState(bool? State, bool UpdateParent, bool UpdateChildren)
        {
            // An unchanged state returns at once, which also stops the upward recomputation at the
            // first ancestor whose derived state is already right.
            if (State == this._isChecked) { return; }

            // UpdateParent is false only on calls coming down from a parent. A node with
            // PreventChangingIsCheckedFromParent therefore ignores pushed states and, because it
            // returns before recursing, shields its own subtree too. Direct sets and upward
            // recomputation still apply to it.
            if (!UpdateParent && this.PreventChangingIsCheckedFromParent)
            {
                return;
            }

            this._isChecked = State;

            // With PreventToggleIsChecked the node changes only its own state: nothing is pushed
            // to children and the parent is not recomputed.
            if (!this.PreventToggleIsChecked)
            {
                //Updaten der Children wenn erforderlich.
                if (UpdateChildren && State != null)
                {
                    // Only a definite true or false is pushed down. Children get UpdateParent
                    // false so they do not recompute this node while it changes, and
                    // UpdateChildren true so the value reaches the whole subtree.
                    ObservableCollectionForEach.ForEach(this.Children, (lChildren) => { lChildren.UpdateCheckState(State, false, true); });
                }

                //Updaten des Parent wenn erforderlich.
                if (UpdateParent && this.Parent != null)
                {

                    // The parent's state is derived from all its children: the first child's value
                    // is taken, and any later child that differs or is null turns it into null.
                    // Example: siblings true, true, true give true; true, false, true give null at
                    // the second child; a single null child gives null.
                    bool? newState = null;

                    for (int i = 0; i <= this.Parent.Children.Count - 1; i++)
                    {

                        bool? current = this.Parent.Children[i].IsChecked;
                        if (i == 0)
                        {
                            newState = current;
                        }
                        else if (newState != current || current == null)
                        {
                            newState = null;
                            break;
                        }
                    }
                    // UpdateChildren false keeps the derived state from being pushed back over the
                    // siblings, while UpdateParent true carries the recomputation on toward the
                    // root.
                    this.Parent.UpdateCheckState(newState, true, false);
                }
            }

            // Raised for every node whose stored state changed, including ancestors and
            // descendants reached through propagation.
            this.OnPropertyChanged("IsChecked");

            return;
        }

        /// <summary>
        /// Gibt einen TreeItem zurück der im Property Name und mit dem übergebenen Value gefunden wird.
        /// </summary>
        public TreeItem FindBy(string PropertyName, object Value)
        {

            // Starts the reflection search at this node with an empty current path and the full
            // path as the target; this node is checked first, then its descendants depth-first.
            return FindByInPropertyTreeItem(PropertyName, Value, this, "", PropertyName);
        }

        /// <summary>
        /// Prüft ob die Property Propertyname den übergebenen Wert enthält
        /// </summary>
        /// <param name="Propertyname">Name/Pfad der Property nach der gesucht werden soll</param>
        /// <param name="Value">Inhalt der Propertie</param>
        /// <returns>True, wenn gefunden, False wenn nicht gefunden</returns>
        public bool Contains(string Propertyname, object Value)
        {
            // True when any node in this subtree matches under the same rules as FindBy.
            if (this.FindBy(Propertyname, Value) != null)
            {
                return true;
            }
            return false;
        }

        /// <summary>
        /// Fügt alle Nodes (rekursiv) eine EventHandler für den übergebenen EventNamen hinzu.
        /// </summary>
        /// <remarks>
        /// Wird benötigt um PropertyChanged aus den Child-Nodes zu steuern. 
        /// DevExpress hat keine Möglichkeit zum Aktualisieren des Grids wenn ein untergeordnetes Feld aktualisiert wird.
        /// Deshalb ist es notwendig im untergeordneten Element auf das Change-Event zu lauschen und das das Parent-Element zu aktualisieren.
        /// Work-Around zum Feature: Refresh Banded Grid on subelement change
        /// </remarks>
        public void BindEvent(object Owner, string EventName, Action<object, EventArgs> Target, bool Recursive)
        {

            try
            {
                // Only public instance events of the runtime type are found; an unknown name
                // throws and is wrapped by the catch below.
                EventInfo eventInfo = this.GetType().GetEvent(EventName, BindingFlags.Public | BindingFlags.Instance);

                if (eventInfo == null) { throw new InvalidOperationException(String.Format("Could not resolve event name {0}", EventName)); }

                Type handlerType = eventInfo.EventHandlerType;

                MethodInfo methodInfo = Target.Method;
                // The method behind Target is rebound to Owner, so it must be an instance method
                // callable on Owner whose parameters fit the event's handler type; a method
                // declared on a type unrelated to Owner makes CreateDelegate throw.
                Delegate de = Delegate.CreateDelegate(handlerType, Owner, methodInfo);

                // No existing subscription is checked, so binding the same handler twice runs it
                // twice per event.
                eventInfo.AddEventHandler(this, de);


                if (Recursive)
                {
                    // Each descendant gets its own subscription with the same Owner and method.
                    ObservableCollectionForEach.ForEach(this.Children, (lChild) => { lChild.BindEvent(Owner, EventName, Target, Recursive); });
                }

            }
            catch (Exception ex)
            {
                // Any failure is rethrown as a plain Exception with the original as
                // InnerException; failures in descendants arrive wrapped once per recursion level.
                throw new Exception("Function [BindEvent] Class [TreeItem]", ex);
            }

        }

        /// <summary>
        /// Sortiert alle Nodes.
        /// </summary>
        /// <remarks>
        /// Rekursiv
        /// </remarks>
        public void Sort(bool SortCategoriesFirst = true, bool Recursive = true, ListSortDirection Direction = ListSortDirection.Ascending)
        {

            // Children never returns null through its getter, so this test always passes.
            if (Children != null)
            {
                if (Recursive)
                {
                    // Post-order: every child subtree is sorted before this node's own children
                    // are reordered.
                    ObservableCollectionForEach.ForEach(this.Children, (lChild) => { lChild.Sort(SortCategoriesFirst, Recursive, Direction); });
                }

                Sort(this, SortCategoriesFirst, Direction);
            }
        }

        private void Sort(TreeItem InitialNode, bool SortCategoriesFirst, ListSortDirection Direction)
        {
            var c = new ICString { Direction = Direction };

            // Zero or one child needs no reordering.
            if (InitialNode.Children == null || InitialNode.Children.Count <= 1) { return; }

            // Two passes: pass 0 moves only category children and pass 1 only non-category
            // children; with SortCategoriesFirst false, i jumps to 1 and the first pass is
            // skipped.
            for (int i = 0; i <= 1; i++)
            {

                if (!SortCategoriesFirst && i <= 0)
                {
                    i = 1;
                }

                for (int x = 0; x <= InitialNode.Children.Count - 1; x++)
                {
                    if (SortCategoriesFirst && !InitialNode.Children[x].IsCategory && i <= 0) { continue; }

                    if (InitialNode.Children[x].IsCategory && i > 0) { continue; }

                    // For child x, the scan takes the first other child y whose name x does not
                    // follow (comparison result below 1) and that belongs to the current pass's
                    // group, moves x to y's index and stops. Example with an ascending comparer
                    // and non-category children C, A: x=0 finds no such y; x=1 (A) hits y=0 (C),
                    // so Move(1, 0) yields A, C.
                    for (int y = 0; y <= InitialNode.Children.Count - 1; y++)
                    {
                        // Equals is not overridden, so this is a reference test and two children
                        // with the same name are still compared with each other.
                        if (!InitialNode.Children[y].Equals(InitialNode.Children[x]))
                        {
                            // Names are lower-cased first, so the order ignores case.
                            if (c.Compare(InitialNode.Children[x].Name.ToLower(), InitialNode.Children[y].Name.ToLower()) < 1)
                            {
                                if
                                (
                                    (SortCategoriesFirst && InitialNode.Children[y].IsCategory && i <= 0) ||
                                    (
                                        (SortCategoriesFirst && (i > 0 && InitialNode.Children[y].IsCategory == false))
                                        || (SortCategoriesFirst == false)
                                    )
                                )
                                {
                                    // Move shifts the items between the two indices, so later x
                                    // positions refer to the shifted order; the loop goes on
                                    // without restarting.
                                    InitialNode.Children.Move(x, y);
                                    break;
                                }
                            }
                        }
                    }
                }

            }

        }

        private TreeItem FindByInPropertyTreeItem(string PropertyName, object Value, TreeItem ObjectSearchIn = null, string CurrentPropertyPath = "", string InitialPropertyPath = "")
        {
            // Depth limit handed to CompareValue for comparing nested property values.
            const int MAXINNERLEVEL = 3;

            TreeItem FoundItem = null;

            // These defaults let a search start from only a path and a value.
            if (ObjectSearchIn == null) { ObjectSearchIn = this; }
            if (String.IsNullOrEmpty(InitialPropertyPath)) { InitialPropertyPath = PropertyName; }

            try
            {

                Type ObjInfo = ObjectSearchIn.GetType();

                // GetProperty is exact and case-sensitive and finds nothing for a dotted path, so
                // this step only matches a plain top-level property such as Name.
                PropertyInfo PropertyToFindInfo = (PropertyInfo)ObjInfo.GetProperty(PropertyName);
                if (PropertyToFindInfo != null)
                {
                    if (CompareValue(PropertyToFindInfo.GetValue(ObjectSearchIn, null), Value, MAXINNERLEVEL))
                    {
                        FoundItem = ObjectSearchIn;
                    }
                }

                if (FoundItem == null)
                {
                    // Split always returns at least one element, so this test always passes; its
                    // first segment, compared case-insensitively, picks the property to descend
                    // into.
                    if (PropertyName.Split('.')[0] != null)
                    {
                        PropertyInfo[] PropertyInfos = ObjectSearchIn.GetType().GetProperties();

                        foreach (PropertyInfo PropertyToSearchInInfo in PropertyInfos)
                        {
                            if (PropertyToSearchInInfo.Name.ToLower() == PropertyName.Split('.')[0].ToLower())
                            {
                                // Path is the chain of segments walked so far; descent continues
                                // only while the target path starts with it.
                                string Path = CurrentPropertyPath + (string.IsNullOrEmpty(CurrentPropertyPath) ? PropertyToSearchInInfo.Name : "." + PropertyToSearchInInfo.Name);
                                if (InitialPropertyPath.ToLower().StartsWith(Path.ToLower()))
                                {
                                    object PropertyToSearchIn = PropertyToSearchInInfo.GetValue(ObjectSearchIn, null);

                                    // A value of exact type TreeItem, such as Parent, is searched
                                    // with the rest of the path after the first dot; any other
                                    // value, including null, takes the else branch.
                                    if (PropertyToSearchIn != null && PropertyToSearchIn.GetType().Equals(typeof(TreeItem)))
                                    {

                                        // These equality checks match only when the current and
                                        // target paths are already equal, which the entry from
                                        // FindBy gives only for an empty path.
                                        if (CurrentPropertyPath.ToLower() == InitialPropertyPath.ToLower())
                                        {
                                            if (CompareValue(PropertyToSearchInInfo.GetValue(ObjectSearchIn, null), Value, MAXINNERLEVEL))
                                            {
                                                FoundItem = ObjectSearchIn;
                                                break;
                                            }
                                        }


                                        // A match inside a TreeItem-valued property returns the
                                        // node that owns the property, not the inner TreeItem.
                                        if (FoundItem != null) { continue; }
                                        if (FindByInPropertyObject(PropertyName.Substring(PropertyName.IndexOf('.') + 1), Value, PropertyToSearchIn, Path, InitialPropertyPath))
                                        {
                                            FoundItem = ObjectSearchIn;
                                            break;
                                        }
                                    }
                                    else
                                    {
                                        if (CurrentPropertyPath.ToLower() == InitialPropertyPath.ToLower())
                                        {
                                            if (CompareValue(PropertyToSearchInInfo.GetValue(ObjectSearchIn, null), Value, MAXINNERLEVEL))
                                            {
                                                FoundItem = ObjectSearchIn;
                                                break;
                                            }
                                        }
                                        if (FoundItem == null)
                                        {
                                            // Other values are searched with only the last path
                                            // segment. Example: FindBy("DataContext.Id", 5) finds
                                            // no property called "DataContext.Id" and descends
                                            // into DataContext with path "DataContext";
                                            // FindByInPropertyObject then builds "DataContext.Id",
                                            // which equals the target, and compares that Id value
                                            // with 5.
                                            if (FindByInPropertyObject(PropertyName.Split('.').Last(), Value, PropertyToSearchIn, Path, InitialPropertyPath))
                                            {
                                                FoundItem = ObjectSearchIn;
                                                break;
                                            }
                                        }
                                    }

                                }
                            }
                        }

                    }
                }

                //Die in der Node-Struktur untergeordneten Nodes auch nach Informationen durchsuchen. 
                if ((FoundItem == null) && ObjectSearchIn.Children.Count > 0)
                {
                    // Descendants are searched depth-first in Children order, and the first hit
                    // ends the loop.
                    foreach (TreeItem Item in ObjectSearchIn.Children)
                    {
                        // The argument expressions also assign empty strings to this call's own
                        // locals; neither is read afterwards, and the child search defaults its
                        // target path back to PropertyName.
                        FoundItem = ObjectSearchIn.FindByInPropertyTreeItem(PropertyName, Value, Item, CurrentPropertyPath = "", InitialPropertyPath = "");

                        if (FoundItem != null)
                        {
                            break;
                        }
                    }
                }

            }
            catch (Exception ex)
            {
                // Any reflection or comparison failure is rethrown with a message prefix and the
                // original as InnerException.
                throw new Exception(String.Format("Beim Durchsuchen der Properties ist ein Fehler aufgetreten.{0}{1}", Environment.NewLine, ex.Message), ex);
            }

            return FoundItem;
        }

        private bool FindByInPropertyObject(string PropertyName, object Value, object ObjectSearchIn, string CurrentPropertyPath, string InitialPropertyPath)
        {

            const int MAXINNERLEVEL = 3;

            try
            {

                // A null object gives false, which is how a null intermediate property ends the
                // search.
                if (ObjectSearchIn != null)
                {
                    PropertyInfo[] Infos = ObjectSearchIn.GetType().GetProperties();
                    foreach (PropertyInfo PropertyToFindInfo in Infos)
                    {
                        // A direct name match counts only when the path walked so far already
                        // equals the full target path.
                        if (PropertyToFindInfo.Name.ToLower() == PropertyName.ToLower())
                        {
                            if (CurrentPropertyPath.ToLower() == InitialPropertyPath.ToLower())
                            {
                                if (CompareValue(PropertyToFindInfo.GetValue(ObjectSearchIn, null), Value, MAXINNERLEVEL))
                                {
                                    return true;
                                }
                            }
                        }
                    }

                    if (PropertyName.Split('.')[0] != null)
                    {

                        PropertyInfo[] PropertyInfos = ObjectSearchIn.GetType().GetProperties();
                        foreach (PropertyInfo PropertyToSearchInInfo in PropertyInfos)
                        {
                            if (PropertyToSearchInInfo.Name.ToLower() == PropertyName.Split('.')[0].ToLower())
                            {
                                string Path = CurrentPropertyPath + (string.IsNullOrEmpty(CurrentPropertyPath) ? PropertyToSearchInInfo.Name : "." + PropertyToSearchInInfo.Name);
                                // When the property's full path equals the target, its value is
                                // compared directly; a two-segment path such as DataContext.Id is
                                // resolved here.
                                if (Path.ToLower() == InitialPropertyPath.ToLower())
                                {
                                    if (CompareValue(PropertyToSearchInInfo.GetValue(ObjectSearchIn, null), Value, MAXINNERLEVEL))
                                    {
                                        return true;
                                    }
                                }

                                // Otherwise, while the target still extends this path, the search
                                // descends into the value using the last path segment.
                                if (InitialPropertyPath.ToLower().StartsWith(Path.ToLower()))
                                {
                                    object PropertyToSearchIn = PropertyToSearchInInfo.GetValue(ObjectSearchIn, null);

                                    bool Found = FindByInPropertyObject(PropertyName.Split('.').Last(), Value, PropertyToSearchIn, Path, InitialPropertyPath);
                                    if (Found)
                                    {
                                        return true;
                                    }
                                }

                            }
                        }

                    }
                }

            }
            catch (Exception ex)
            {
                throw new Exception(String.Format("Beim Durchsuchen der Properties ist ein Fehler aufgetreten.{0}{1}", Environment.NewLine, ex.Message), ex);
            }

            return false;
        }

        private bool CompareValue(object Value1, object Value2, int MaxLevel, int CurrLevel = 0)
        {

            // Null equals only null.
            if (Value1 == null) { return Value2 == null; }

            // Values that Common.IsNumeric accepts are compared as doubles; if an int 5 and a long
            // 5 both pass, they match as 5.0. Unequal numbers fall through to the later checks
            // instead of returning false.
            if (Common.IsNumeric(Value1) && Common.IsNumeric(Value2))
            {
                if (Convert.ToDouble(Value1) == Convert.ToDouble(Value2))
                {
                    return true;
                }
            }

            // Strings and DateTimes compare by their ToString text, so a DateTime matches a string
            // in the current culture's default format.
            if (Value1.GetType() == typeof(System.String) || Value1.GetType() == typeof(System.DateTime))
            {
                return Value1.ToString() == Value2.ToString();
            }

            if(Value1.Equals(Value2))
            {
                return true;
            }

            // After Equals fails, two values of the same runtime type are compared property by
            // property, limited by MaxLevel.
            if (Value1.GetType().Equals(Value2.GetType()))
            {
                if (CompareValuesOfSameType(Value1, Value2, MaxLevel, CurrLevel))
                {
                    return true;
                }
            }

            return false;

        }

        private bool CompareValuesOfSameType(object Value1, object Value2, int MaxLevel, int CurrLevel)
        {

            try
            {

                // At the depth limit the values count as equal: with MAXINNERLEVEL 3, calls at
                // levels 0, 1 and 2 walk properties and a call at level 3 returns true without
                // looking.
                if (CurrLevel >= MaxLevel) { return true; }

                CurrLevel += 1;

                // A type without public properties counts as unequal, since Equals has already
                // failed.
                if (Value1.GetType().GetProperties().Count() > 0)
                {
                    foreach (System.Reflection.PropertyInfo propertyInfo in Value1.GetType().GetProperties())
                    {
                        // Properties whose two values have different runtime types are skipped,
                        // not counted as differences; a null value on either side throws here, and
                        // the catch turns that into false.
                        if (propertyInfo.GetValue(Value1, null).GetType().Equals(propertyInfo.GetValue(Value2, null).GetType()))
                        {

                            if (propertyInfo.GetValue(Value1, null) != null && propertyInfo.GetValue(Value1, null).GetType().IsArray)
                            {
                                // Array values are cast to object[] and compared element by
                                // element over the first array's length; an array of a value type
                                // or a shorter second array throws and ends in false.
                                var Arr1 = (object[])propertyInfo.GetValue(Value1, null);
                                var Arr2 = (object[])propertyInfo.GetValue(Value2, null);

                                for (int i = 0, loopTo1 = Arr1.Length - 1; i <= loopTo1; i++)
                                {
                                    if (!CompareValue(Arr1[i], Arr2[i], MaxLevel, CurrLevel))
                                    {
                                        return false;
                                    }
                                }

                            }
                            else if (!CompareValue(propertyInfo.GetValue(Value1, null), propertyInfo.GetValue(Value2, null), MaxLevel, CurrLevel))
                            {
                                return false;
                            }
                        }
                    }
                }
                else
                {
                    return false;
                }


                return true;
            }
            catch (Exception)
            {
                // Any exception during the walk means unequal.
                return false;
            }

        }

        private TreeItem FindByProperty(string Propertyname, object Value, TreeItem ObjectSearchIn, int Depth, int MaxDepth)
        {

            // Matches with Equals on the value from GetPropValue, without CompareValue's numeric
            // or text conversions, so a boxed int does not match a long. A null property value
            // never matches.
            if (GetPropValue(ObjectSearchIn, Propertyname) != null && GetPropValue(ObjectSearchIn, Propertyname).Equals(Value))
            {
                return ObjectSearchIn;
            }

            // The node is tested before the depth check, so a node at the limit is compared but
            // its children are not. Starting from the public overload at Depth 1 with MaxDepth 1,
            // a child is tested and its children at Depth 2 are tested too, while theirs are not.
            if(Depth > MaxDepth)
            {
                return null;
            }

            Depth += 1;

            foreach (TreeItem Child in ObjectSearchIn.Children)
            {
                TreeItem ReturnValue = this.FindByProperty(Propertyname, Value, Child, Depth, MaxDepth);

                if (ReturnValue != null)
                {
                    return ReturnValue;
                }

            }

            return null;

        }

        /// <summary>
        /// Gibt einen TreeItem zurück der im Property Name und mit dem übergebenen Value gefunden wird.
        /// </summary>
        public TreeItem FindByProperty(string Propertyname, object Value, bool Recursive)
        {

            // The starting node is tested first. Recursive false passes MaxDepth 1, and true
            // passes int.MaxValue so depth never stops the walk.
            if (GetPropValue(this, Propertyname) != null && GetPropValue(this, Propertyname).Equals(Value))
            {
                return this;
            }

            foreach (TreeItem Child in this.Children)
            {
                TreeItem ReturnValue = this.FindByProperty(Propertyname, Value, Child, 1, Recursive ? int.MaxValue : 1);

                if (ReturnValue != null)
                {
                    return ReturnValue;
                }

            }

            return null;

        }

        public static TreeItem FindByProperty(string Propertyname, object Value, System.Collections.ObjectModel.ObservableCollection<TreeItem> Items, bool Recursive = true)
        {
            // Each top-level item is searched with its whole subtree before the next item, so the
            // first hit in collection order wins.
            foreach (TreeItem Item in Items)
            {
                TreeItem ReturnValue = Item.FindByProperty(Propertyname, Value, Recursive);

                if (ReturnValue != null)
                {
                    return ReturnValue;
                }
            }

            return null;
        }

        public static TreeItem FindByProperty(string Propertyname, object Value, List<TreeItem> Items, bool Recursive = true)
        {
            // Same search as the collection overload, over a List.
            foreach (TreeItem Item in Items)
            {
                TreeItem ReturnValue = Item.FindByProperty(Propertyname, Value, Recursive);

                if (ReturnValue != null)
                {
                    return ReturnValue;
                }
            }

            return null;
        }

        private object GetPropValue(object Obj, string Name)
        {
            // Walks a dotted path one segment at a time with exact, case-sensitive names; a
            // missing property or a null along the way gives null. Example: "DataContext.Id" reads
            // DataContext, then Id on that object's runtime type.
            foreach (string part in Name.Split('.'))
            {

                if (Obj == null)
                {
                    return null;
                }

                Type type = Obj.GetType();
                PropertyInfo info = type.GetProperty(part);

                if (info == null)
                {
                    return null;
                }

                Obj = info.GetValue(Obj, null);
            }
            return Obj;
        }

    }
}
