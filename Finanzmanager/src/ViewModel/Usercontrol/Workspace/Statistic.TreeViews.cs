/*
 * Builds the category, user and tag check trees of the statistics workspace, reads their check
 * state back as ID lists, and gathers bookings for the chart. Each builder raises
 * _PreventEventCheckedChanged while it rebuilds and reads the still-checked IDs through
 * GetTrvSelectedIds before clearing, so the user's selection survives a rebuild.
 * TreeItemCheckChanged reacts to later check changes by queuing worker jobs. CalculateChartValues
 * resets both booking lists and dispatches on the Y-axis group, while AddValueBaseBooking adds one
 * booking to those lists under a lock.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Windows;
using System.Windows.Media;

namespace Finanzmanager.ViewModel.Usercontrol.Workspace
{
    public partial class Statistic : WorkspaceBase
    {
        #region Methods

        #region BuildTreeView

        /// <summary>
        /// When InitialSelectTreeItems is true every category and the root start checked; otherwise
        /// only categories checked before the rebuild are checked again.
        /// </summary>
        private void CreateCategoriesTreeView(bool InitialSelectTreeItems)
        {
            _PreventEventCheckedChanged = true;

            // This must run before Clear, or the previous selection is lost; negative IDs are not
            // collected here.
            var CategoriesWithID = GetTrvSelectedIds(TrvCategories, false);

            TrvCategories.Clear();
            // Tag "0" marks the root, which GetTrvSelectedIds never returns because only IDs other
            // than zero can qualify.
            var TreeItem           = new Control.TreeItem(lng.GetValue("Global", "ColumnCategory", "Kategorie")) { Tag = "0", IsExpanded = true, IsChecked = InitialSelectTreeItems };
            foreach (Model.Category Category in ProgramInfo.HierarchicalCategories)
            {
                var IsChecked = InitialSelectTreeItems || CategoriesWithID.Contains(Category.ID);
                var P         = new Control.TreeItem(Category.Name) { IsChecked = IsChecked, Tag = Category.ID.ToString(), IsExpanded = false, DataContext = Category };
                // Only category and subcategory items get the handler; the root is not bound in
                // this tree.
                P.BindEvent(this, "CheckedChanged", TreeItemCheckChanged, false);

                foreach (Model.Category C in Category.Children)
                {
                    IsChecked = InitialSelectTreeItems || CategoriesWithID.Contains(C.ID);
                    P.Children.Add(new Control.TreeItem(C.Name) { IsChecked = IsChecked, Tag = C.ID.ToString(), DataContext = C });
                    P.Children.Last().BindEvent(this, "CheckedChanged", TreeItemCheckChanged, false);
                }
                TreeItem.Children.Add(P);
            }

            // The root's state is derived only after all children exist, so it matches their mix
            // of checked and unchecked.
            TreeItem.VerifyCheckStateAccordingToChilds();
            TrvCategories.Add(TreeItem);

            _PreventEventCheckedChanged = false;
        }

        private void CreateUsersTreeView(bool InitialSelectTreeItems)
        {
            _PreventEventCheckedChanged = true;
            var UserWithID = GetTrvSelectedIds(TrvUsers, false);

            TrvUsers.Clear();
            var TreeItem    = new Control.TreeItem(lng.GetValue("Global", "ColumnUser", "Benutzer")) { Tag = "0", IsExpanded = true };
            // && binds tighter than ||, so the current user is always listed, and other users only
            // when they neither hide their data nor have a password.
            var ToShowUsers = ProgramInfo.ProgramUser.FindAll(lUser => ProgramInfo.CurrentUser.ID == lUser.ID || !lUser.HideMyData && string.IsNullOrEmpty(lUser.Password));

            foreach (Model.User User in ToShowUsers)
            {
                // Parsed as (InitialSelectTreeItems && current user) || previously checked; e.g.
                // with user 1 current and user 2 checked before, both end up checked.
                var IsChecked = InitialSelectTreeItems && User.ID == ProgramInfo.CurrentUser.ID
                                || UserWithID.Contains(User.ID);
                var P = new Control.TreeItem(User.Name) { IsChecked = IsChecked, Tag = User.ID.ToString(), DataContext = User };
                TreeItem.Children.Add(P);
                TreeItem?.Initialize();
            }

            TreeItem.VerifyCheckStateAccordingToChilds();
            // Unlike the category tree, here the handler is bound to the root after its state is
            // verified.
            TreeItem.BindEvent(this, "CheckedChanged", TreeItemCheckChanged, false);
            TrvUsers.Add(TreeItem);

            _PreventEventCheckedChanged = false;
        }

        private void CreateTagTreeView()
        {
            _PreventEventCheckedChanged = true;
            // Tags have no initial selection: a first build leaves every tag unchecked, and a
            // rebuild keeps only tags checked before.
            var UserWithID = GetTrvSelectedIds(TrvTags);

            TrvTags.Clear();
            var TreeItem = new Control.TreeItem(lng.GetValue("Global", "ColumnTags", "Tags")) { Tag = "0", IsExpanded = true };

            foreach (Model.Tag Tag in ProgramInfo.Tags)
            {
                var IsChecked = UserWithID.Contains(Tag.ID);
                var P         = new Control.TreeItem(Tag.Name) { IsChecked = IsChecked, Tag = Tag.ID.ToString(), DataContext = Tag };
                TreeItem.Children.Add(P);
                TreeItem?.Initialize();
            }

            TreeItem.VerifyCheckStateAccordingToChilds();
            TreeItem.BindEvent(this, "CheckedChanged", TreeItemCheckChanged, false);
            TrvTags.Add(TreeItem);

            _PreventEventCheckedChanged = false;
        }

        #endregion BuildTreeView

        /// <summary>
        /// Walks the items recursively, parents before their children, and keeps duplicates; e.g.
        /// checked items tagged "0", "5" and "-1" give [5] by default and [5, -1] when
        /// ConsiderIDsLowerZero is true.
        /// </summary>
        private List<int> GetTrvSelectedIds(CustomTypes.ObservableCollection<Control.TreeItem> ParentNode, bool ConsiderIDsLowerZero = false)
        {
            try
            {
                var TempCats = new List<int>();

                foreach (Control.TreeItem TreeItem in ParentNode)
                {
                    if (TreeItem.IsChecked == true && Utilities.Common.IsNumeric(TreeItem.Tag) && (Convert.ToInt32(TreeItem.Tag) > 0 || (ConsiderIDsLowerZero && Convert.ToInt32(TreeItem.Tag) < 0)))
                        TempCats.Add(Convert.ToInt32(TreeItem.Tag));

                    if (TreeItem.Children.Count > 0)
                        TempCats.AddRange(GetTrvSelectedIds(TreeItem.Children, ConsiderIDsLowerZero));
                }
                return TempCats;
            }
            catch (Exception E)
            {
                // After the warning the exception is rethrown wrapped, so callers still see the
                // failure.
                App.ShowMsgBox(lng.GetValue("Statistic", "GetSelectedIdsError", "Beim Ermitteln der markierten TreeView - Elemente ist ein Fehler aufgetreten."), MessageBoxButton.OK,
                               MessageBoxImage.Warning);
                throw new Exception("Function[GetTrvSelectedIds]", E);
            }
        }

        private void TreeItemCheckChanged(object sender, EventArgs e)
        {
            // Skips the events raised while a tree is being rebuilt.
            if (_PreventEventCheckedChanged)
                return;

            var TreeItem = (Control.TreeItem)sender;

            // Changes on direct children of the first bank account root item are ignored.
            if (TreeItem.Parent != null && TreeItem.Parent.Equals(TrvBankAccounts[0])) return;

            // The type test is exact, so items without a DataContext, such as roots, trigger no
            // job; a user change rebuilds the bank account tree, while an account, category or tag
            // change recomputes the booking basis.
            if (TreeItem.DataContext != null && TreeItem.DataContext.GetType() == typeof(Model.User))
                ExecuteWorker(EWorkerJob.CreateBankAccountTreeView, null);
            else if (TreeItem.DataContext != null && TreeItem.DataContext.GetType() == typeof(Model.BankAccount))
                ExecuteWorker(EWorkerJob.BookingBasis, null);
            else if (TreeItem.DataContext != null && TreeItem.DataContext.GetType() == typeof(Model.Category))
                ExecuteWorker(EWorkerJob.BookingBasis, null);
            else if (TreeItem.DataContext != null && TreeItem.DataContext.GetType() == typeof(Model.Tag))
                ExecuteWorker(EWorkerJob.BookingBasis, null);
        }

        private void CalculateChartValues()
        {
            // Both lists are reset first; a group matching no case leaves the view empty, though
            // titles are still recreated.
            ValueBaseBookings.Clear();

            ViewBaseBookings = new List<Model.Booking>();

            switch (SelectedYAxisValueGroup)
            {
                case VG_BANK_ACCOUNT_BALANCES:
                    CalculateBankAccounts();
                    break;

                case "Revenue/Expenditure":
                    CalculateBookings();
                    break;

                case VG_CATEGORIES:
                    CalculateCategories();
                    break;
            }
            CreateChartTitles();
            OnPropertyChanged("ViewBaseBookings");
        }

        private void AddValueBaseBooking(Model.Booking Booking)
        {
            // Colour and translated kind are written onto the passed booking itself, before the
            // lock is taken.
            Booking.Color = (Color)(Booking.Kind == Model.Booking.Revenue ? ProgramSetting.RevenueColor : ProgramSetting.ExpenditureColor);
            Booking.KindTranslated = Booking.Kind == Model.Booking.Revenue ? lng.GetValue("Global", "RevenueItem", "Einnahme") : lng.GetValue("Global", "ExpenditureItem", "Ausgabe");

            lock (ValueBaseBookings)
            {
                // Retries the whole update after a short pause when an exception is raised, and
                // rethrows once the retry count reaches Max.
                for (int i = 0, Max = 2; i < Max;)
                {
                    try
                    {
                        // Bookings are matched by Guid; because this add is guarded, a retry after
                        // a failure does not add the booking twice.
                        if (ValueBaseBookings.Where(lBooking => lBooking != null && lBooking.Guid.Equals(Booking.Guid)).FirstOrDefault() == null) ValueBaseBookings.Add(Booking);
                        // Returning here also leaves the loop and releases the lock.
                        if (ViewBaseBookings.Where(lBooking => lBooking.Guid.Equals(Booking.Guid)).FirstOrDefault() != null) return;

                        // E.g. with VT_REVENUE selected, an expenditure booking is kept in
                        // ValueBaseBookings but not shown in the view.
                        if (SelectedYAxisValueType == "Revenue/Expenditure")
                            ViewBaseBookings.Add(Booking);
                        else
                        {
                            if (SelectedYAxisValueType == VT_EXPENDITURE && Booking.Kind == Model.Booking.Expenditure)
                                ViewBaseBookings.Add(Booking);
                            else if (SelectedYAxisValueType == VT_REVENUE && Booking.Kind == Model.Booking.Revenue)
                                ViewBaseBookings.Add(Booking);
                        }
                        // A pass without exception ends the retry loop.
                        break;
                    }
                    catch (Exception)
                    {
                        // With Max 2, the first failure sets i to 1 and sleeps 240 ms; the second
                        // sets i to 2 and rethrows.
                        if (++i >= Max) throw;

                        Thread.Sleep(240);
                    }
                }
            }
        }

        #endregion Methods
    }
}
