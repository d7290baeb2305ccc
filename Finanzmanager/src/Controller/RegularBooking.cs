/*
 * Turns recurring booking templates into stored bookings and keeps those bookings in step when a
 * template is edited or deleted. CheckAndWriteRegular expands each template, year by year, into
 * candidate dates through GetMissingItemsForYear. Those dates are filtered by
 * IsDateValidForBooking and matched against existing bookings and link rows. The missing bookings
 * are then inserted with one link row each, primary side first and offset side second, so the
 * offset rows can point at their counterparts. CompareTwoRegular and ChangeIntervalType ask the
 * user for a range, then split or rewrite the templates, delete the bookings that range covers and
 * call CheckAndWriteRegular to rebuild them. Repositories and dialogs are resolved from the
 * injected Unity container on each use, and the only cached state is the reverse-book date.
 */
using Finanzmanager.Classes.Functions;
using Finanzmanager.DataAccess;
using Finanzmanager.Model;
using Finanzmanager.ViewModel.Control;
using Microsoft.Practices.Unity;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;

namespace Finanzmanager.Controller
{
    /// <summary>
    /// The only booking data kept between calls is the lazily read reverse-book date. IUContainer
    /// must be injected before any member runs, because every property and method resolves its
    /// collaborators from it.
    /// </summary>
    public class RegularBooking : IDisposable
    {
        #region Internal Properties
        /// <summary>
        /// Set by Unity property injection when this class is resolved from the container. An
        /// instance created with new has no container, and every member that resolves through it
        /// fails.
        /// </summary>
        [Dependency]
        public IUnityContainer IUContainer { get; set; }
        /// <summary>
        /// Resolved again on each access. It supplies dialog texts by section and key, with the
        /// third argument used as the fallback text.
        /// </summary>
        private Contracts.Repository.ILngRepository lng
        {
            get
            {
                return IUContainer.Resolve<Contracts.Repository.ILngRepository>();
            }
        }
        /// <summary>
        /// Resolved on each access. It supplies the current user that CompareTwoRegular passes to
        /// CheckAndWriteRegular and that GetPreviewBookings uses to load templates.
        /// </summary>
        private Repositories.ProgramInfo ProgramInfo
        {
            get { return IUContainer.Resolve<Finanzmanager.Repositories.ProgramInfo>(); }
        }
        /// <summary>
        /// Resolved on each access. It supplies the ExactDaysBooking and
        /// BookFullRangeOfRegularBooking switches that CheckAndWriteRegular and
        /// IsDateValidForBooking read.
        /// </summary>
        private Repositories.ProgramSetting ProgramSetting
        {
            get { return IUContainer.Resolve<Finanzmanager.Repositories.ProgramSetting>(); }
        }
        /// <summary>
        /// Cache for ReverseBookDate. Null means the value has not been read from the database yet.
        /// </summary>
        private DateTime? reverseBookDate = null;
        private DateTime ReverseBookDate
        {
            get
            {
                // The value is read once per instance, on first use. A change to the stored date
                // after that is not seen by the same instance.
                if (reverseBookDate == null)
                {
                    // The DatabaseInfo object is disposed straight after the single read, so no
                    // connection is kept for the cached value.
                    using (DatabaseInfo DI = IUContainer.Resolve<Finanzmanager.DataAccess.DatabaseInfo>())
                    {
                        reverseBookDate = DI.Database.ReverseBookDate;
                    }
                }
                return (DateTime)reverseBookDate;
            }
        }
        #endregion

        #region Public Methodes
        /// <summary>
        /// Generates and stores every missing booking for the user's active templates. It returns
        /// true on success. Any failure is wrapped and rethrown, so false is never returned. A
        /// non-empty BookingSource replaces the full booking load as the base for duplicate checks
        /// and pairing. Null or an empty list loads all bookings with GetAll(true).
        /// </summary>
        public bool CheckAndWriteRegular(Finanzmanager.Model.User User, List<Finanzmanager.Model.Booking> BookingSource = null)
        {
            try
            {
                // Year content is cached by year, so a year spanned by several templates is loaded
                // from CurrentBookings only once per call.
                Dictionary<int, List<Finanzmanager.Model.Booking>> BookingYearsContent = new Dictionary<int, List<Finanzmanager.Model.Booking>>();
                List<Finanzmanager.Model.Booking> CurrentBookings = null;
                List<Model.RegularBookingBooking> CurrentRegularBookingBookings = null;
                // Primary-side bookings. They are inserted first, because the offset bookings look
                // up their IDs afterwards.
                List<Finanzmanager.Model.Booking> BookingsToInsert = new List<Finanzmanager.Model.Booking>();
                // Offset-side bookings are kept apart until the primaries are inserted, so each
                // one can carry the ID of its counterpart before its own insert.
                List<Finanzmanager.Model.Booking> BookingsQuesWithOffest = new List<Finanzmanager.Model.Booking>();
                List<Model.RegularBookingBooking> MissingRegularBookingBookings = new List<Model.RegularBookingBooking>();

                // Templates tied to a disabled bank account are dropped here, so none of their
                // bookings are generated or removed in this call.
                List<Finanzmanager.Model.RegularBooking> RegularBookings = IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.GetAll(User);
                RegularBookings = RegularBookings.FindAll(lRegularBooking => { return lRegularBooking.RefersToDisabledBankAccount == false; });
                // CurrentBookings is captured before the future-booking removal below runs.
                CurrentBookings = BookingSource != null && BookingSource.Count > 0 ? BookingSource : IUContainer.Resolve<Finanzmanager.DataAccess.Main>().Booking.GetAll(true);

                // With ExactDaysBooking on, stored bookings of these templates dated after today
                // are deleted. They are regenerated later only if IsDateValidForBooking accepts
                // their dates.
                if (ProgramSetting.ExactDaysBooking)
                {
                    RemoveFutureRegularBookings(RegularBookings, true);
                }
                // With the full range switched off, bookings from the first day of next month
                // onward are deleted. When both switches are set, both deletions run one after the
                // other.
                if (ProgramSetting.BookFullRangeOfRegularBooking == false)
                {
                    RemoveFutureRegularBookings(RegularBookings, false);
                }

                // Link rows are loaded after the deletions above, so rows removed there are not
                // used for the duplicate checks.
                CurrentRegularBookingBookings = IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBookingBooking.GetAll();

                foreach (Finanzmanager.Model.RegularBooking RB in RegularBookings)
                {
                    // An open-ended template is generated through the current year until the end
                    // of November and through next year in December. For example, in December 2024
                    // LastYear is 2025, and in November 2024 it is 2024. A closed template runs to
                    // its EndDate year.
                    int LastYear = RB.IsOpenEnd ? DateTime.Now.Month <= 11 ? DateTime.Now.Year : DateTime.Now.AddYears(1).Year : RB.EndDate.Year;

                    // Every year from the template's start is checked, not only recent years. An
                    // open template starting in 2019, run in June 2024, makes six
                    // GetMissingItemsForYear calls, for 2019 through 2024.
                    for (int Year = RB.StartDate.Year; Year <= LastYear; Year++)
                    {
                        if (!BookingYearsContent.ContainsKey(Year))
                        {
                            // The year content is built from CurrentBookings, which is passed in
                            // as the source, so a BookingSource supplied by the caller also drives
                            // duplicate detection.
                            BookingYearsContent.Add(Year, IUContainer.Resolve<Finanzmanager.DataAccess.Main>().Booking.GetYearContent(Year.ToString(), User, CurrentBookings));
                        }

                        // Only dates with no matching booking or link row in this year's content
                        // are added.
                        BookingsToInsert.AddRange(GetMissingItemsForYear(RB, BookingYearsContent[Year], CurrentRegularBookingBookings, Year.ToString()));

                        // An offset template produces a mirrored booking on the other account. The
                        // mirror is checked against the same year content on its own, so a missing
                        // counter-booking is found even when the primary booking exists.
                        if (RB.IsOffsetBooking && RB.OffsetBankAccount != null)
                        {
                            // The mirrored copy swaps the two accounts and flips the kind.
                            // Expenditure becomes Revenue, and any other kind becomes Expenditure.
                            Model.RegularBooking Offset = new Model.RegularBooking(RB)
                            {
                                BankAccount = RB.OffsetBankAccount,
                                OffsetBankAccount = RB.BankAccount,
                                Kind = RB.Kind == Finanzmanager.Model.Booking.Expenditure ? Finanzmanager.Model.Booking.Revenue : Finanzmanager.Model.Booking.Expenditure
                            };

                            BookingsQuesWithOffest.AddRange(GetMissingItemsForYear(Offset, BookingYearsContent[Year], CurrentRegularBookingBookings, Year.ToString()));
                        }
                    }
                }

                // The list is passed by ref. The ID lookups in the pairing step read lBooking.ID
                // from this same list, so they depend on the insert filling in the new IDs.
                IUContainer.Resolve<Finanzmanager.DataAccess.Main>().Booking.Insert(0, ref BookingsToInsert);
                // One link row is built from each newly inserted booking. Duplicate detection in
                // later runs uses these rows.
                BookingsToInsert.ForEach(lBooking => { MissingRegularBookingBookings.Add(new Model.RegularBookingBooking(lBooking)); });
                IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBookingBooking.Insert(MissingRegularBookingBookings);
                // The list is cleared so that it can hold only the offset links. Without the
                // clear, the primary links would be inserted a second time.
                MissingRegularBookingBookings.Clear();

                #region Set OffsetBookingID
                // Each offset booking is paired with the booking of the same template, the
                // opposite kind and the same calendar day. The new primaries are searched first,
                // then the existing bookings. If no match is found, OffsetBookingID stays as the
                // Booking constructor left it.
                foreach (Finanzmanager.Model.Booking MissingOffset in BookingsQuesWithOffest)
                {
                    // For example, template 7 books an Expenditure on 1 March. Its mirror is a
                    // Revenue on 1 March. The match is the booking with RegularBookingID 7, kind
                    // Expenditure and the same day, and its ID becomes the mirror's
                    // OffsetBookingID.
                    Finanzmanager.Model.Booking KindMatch = BookingsToInsert.Find(lBooking => lBooking.RegularBookingID == MissingOffset.RegularBookingID && lBooking.Kind != MissingOffset.Kind && SameDate(lBooking.Date, MissingOffset.Date) == true);

                    // A primary that already existed before this run is not in BookingsToInsert,
                    // so the search falls back to the bookings loaded at the start.
                    if (KindMatch == null)
                    {
                        KindMatch = CurrentBookings.Find(lBooking => lBooking.RegularBookingID == MissingOffset.RegularBookingID && lBooking.Kind != MissingOffset.Kind && SameDate(lBooking.Date, MissingOffset.Date) == true);
                    }

                    if (KindMatch != null)
                    {
                        MissingOffset.OffsetBookingID = KindMatch.ID;
                    }
                }
                #endregion
                // Offset bookings are inserted only now, after every OffsetBookingID that could be
                // resolved has been set.
                IUContainer.Resolve<Finanzmanager.DataAccess.Main>().Booking.Insert(0, ref BookingsQuesWithOffest);
                BookingsQuesWithOffest.ForEach(lBooking => { MissingRegularBookingBookings.Add(new Model.RegularBookingBooking(lBooking)); });
                IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBookingBooking.Insert(MissingRegularBookingBookings);

                return true;
            }
            catch (Exception ex)
            {
                // Every failure leaves this method as a wrapped exception that names the function
                // and the class.
                throw Common.CreateNewException("Function [CheckAndWriteRegular] Class [RegularBooking]", ex);
            }
        }
        /// <summary>
        /// Applies an edited template for a range the user chooses, then regenerates all bookings.
        /// It returns false when the user cancels the range dialog or a template write reports
        /// failure. Otherwise the final CheckAndWriteRegular call runs for ProgramInfo.CurrentUser
        /// and true is returned.
        /// </summary>
        public bool CompareTwoRegular(Finanzmanager.Model.RegularBooking Original, Finanzmanager.Model.RegularBooking Edit)
        {
            try
            {
                // A switch between the interval form and the date-list form is handled entirely by
                // ChangeIntervalType. Its result is not used here, and control still reaches the
                // final regeneration.
                if (Original.IsIntervall != Edit.IsIntervall)
                {
                    ChangeIntervalType(Original, Edit);
                }
                else
                {
                    // Date-list template: IntervallDate holds date strings separated by '#'.
                    if (Edit.IsIntervall == false)
                    {
                        // Dates in the original list that are missing from the edited list are
                        // collected for booking deletion. For example, original "A#B#C" and edited
                        // "A#C" give toRemove = [B].
                        List<string> eDates = Edit.IntervallDate.Split('#').ToList();
                        List<string> toRemove = new List<string>();
                        Original.IntervallDate.Split('#').ForEach(lDate =>
                        {
                            if (eDates.Contains(lDate) == false)
                            {
                                toRemove.Add(lDate);
                            }
                        });

                        // Nothing is deleted when no date was removed. Added dates are picked up
                        // by the regeneration at the end.
                        if (toRemove.Count > 0)
                        {
                            // The filter starts with the template condition and then ORs one
                            // same-day condition per removed date, for example
                            // RegularBookingID='5' AND (date(#DATECOLUMN#)=date(d1) OR
                            // date(#DATECOLUMN#)=date(d2)).
                            string Sql = string.Format("RegularBookingID='{0}' AND (", Edit.ID);
                            toRemove.ForEach(lDate =>
                            {
                                Sql += string.Format("date(#DATECOLUMN#)=date('{0}') OR ", Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(Convert.ToDateTime(lDate)));
                            });

                            // Cuts the trailing " OR " (four characters) and closes the
                            // parenthesis that was opened after AND.
                            Sql = Sql.Substring(0, Sql.Length - 4) + ")";
                            // The placeholder is replaced with the Date column inside the helper,
                            // which also removes the link rows of the deleted bookings.
                            RemoveBookingsAndRegluarBookingBookings(Sql, "#DATECOLUMN#");
                        }

                        // An edit that empties the date list deletes the template, then all its
                        // bookings, then its link rows. If the template delete reports failure,
                        // false is returned and the bookings stay.
                        if (string.IsNullOrEmpty(Edit.IntervallDate) == true)
                        {
                            using (DataAccess.Main Data = IUContainer.Resolve<Finanzmanager.DataAccess.Main>())
                            {
                                if (Data.RegularBooking.Delete(string.Format("ID={0}", Edit.ID)) == false)
                                {
                                    return false;
                                }

                                Data.Booking.Delete(string.Format("RegularBookingID='{0}'", Edit.ID));
                                // This delete uses a separately resolved Main, not the Data
                                // instance of the using block.
                                IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBookingBooking.Delete(string.Format("RegularBookingID='{0}'", Edit.ID));
                            }
                        }
                        else
                        {
                            // A non-empty list only updates the template. Bookings on newly added
                            // dates are created by the final regeneration.
                            if (IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.Update(Edit) == false)
                            {
                                return false;
                            }
                        }

                    }
                    else
                    {
                        // The "only save" choice is offered only when the start date is unchanged,
                        // because a moved start changes which dates belong to the series.
                        bool IsOnlySave = !WasStartDateChanged(Original, Edit);
                        (Enums.IntervallChangeRange? IChangeRange, object CustomDate) = MsgBoxRegularRange(IsOnlySave);
                        // Null means the dialog was cancelled or closed, or the custom-date dialog
                        // was not confirmed. Nothing has been written at this point.
                        if (IChangeRange == null)
                        {
                            return false;

                        }
                        else
                        {
                            // Tells whether Edit is inserted as a new template beside the updated
                            // Original. ForAll turns it off, and so do some TodayForFuture and
                            // CustomDate cases.
                            bool IsAdditionalRegular = true;
                            string Sql = string.Empty;

                            switch (IChangeRange)
                            {
                                // Edit keeps the changes up to today and Original continues after
                                // today. All of Original's bookings up to today are deleted and
                                // are rebuilt from Edit when the data is regenerated.
                                case Enums.IntervallChangeRange.TodayToPast:
                                    {
                                        Sql = string.Format("date(#DATECOLUMN#)<=date('{0}') And RegularBookingID='{1}'", Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(DateTime.Now), Original.ID);
                                        // Original moves to the first step after the last
                                        // occurrence before now. For example, a monthly template
                                        // from 10 January with now on 20 April gives a last
                                        // occurrence of 10 April, so Original starts on 10 May.
                                        Original.StartDate = GetNextIntervallStep(Original, false);
                                        // Edit becomes closed and ends today, so it is still
                                        // inserted as an extra template if its start is not after
                                        // today.
                                        Edit.EndDate = DateTime.Now;
                                        Edit.IsOpenEnd = false;
                                        break;
                                    }
                                // Edit turns into a date-list template that holds only today's
                                // date. The rest of the series moves to a copy that starts at the
                                // next step, and Original is cut off yesterday.
                                case Enums.IntervallChangeRange.Today:
                                    {
                                        Sql = string.Format("date(#DATECOLUMN#)=date('{0}') And RegularBookingID='{1}'", Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(DateTime.Now), Original.ID);
                                        Edit.IsIntervall = false;
                                        Edit.IntervallDate = DateTime.Now.ToShortDateString();
                                        Edit.IsOpenEnd = false;
                                        // The copy keeps Original's values, including its ID,
                                        // which Insert(OldBooking) receives. The original row
                                        // itself is updated later through Update(Original).
                                        Model.RegularBooking OldBooking = new Model.RegularBooking(Original);
                                        OldBooking.StartDate = GetNextIntervallStep(Original, false);
                                        // The copy is saved only if it starts before its EndDate
                                        // and is either open-ended or spans more than six days.
                                        // For example, a next step on 10 May with EndDate 14 May
                                        // spans four days, so no copy is saved.
                                        if (OldBooking.StartDate < OldBooking.EndDate)
                                        {
                                            if (OldBooking.IsOpenEnd == true || OldBooking.EndDate.Subtract(OldBooking.StartDate).TotalDays > 6)
                                            {
                                                if (IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.Insert(OldBooking) == false)
                                                {
                                                    return false;
                                                }
                                            }
                                        }
                                        // Original now ends yesterday, so today's occurrence
                                        // belongs only to the one-date Edit.
                                        Original.EndDate = DateTime.Now.Subtract(new TimeSpan(1, 0, 0, 0));
                                        Original.IsOpenEnd = false;
                                        break;
                                    }
                                // The changes apply from today on. Bookings of this template dated
                                // today or later are deleted, and Edit's start is moved so that it
                                // never lies before today.
                                case Enums.IntervallChangeRange.TodayForFuture:
                                    {
                                        Sql = string.Format("date(#DATECOLUMN#)>=date('{0}') And RegularBookingID='{1}'", Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(DateTime.Now), Original.ID);

                                        // The ToShortDateString round trip compares the two dates
                                        // by calendar day and ignores the time of day.
                                        if (DateTime.Parse(Edit.StartDate.ToShortDateString()) == DateTime.Parse(Original.StartDate.ToShortDateString()))
                                        {
                                            // When the start date was kept and lies today or
                                            // earlier, it moves to the next step, or to today if
                                            // an occurrence falls on today. For example, monthly
                                            // from 10 January with now on 10 April 14:00 gives 10
                                            // April, because the loop counts 10 April 00:00 as
                                            // before now.
                                            if (Edit.StartDate.Date <= DateTime.Now.Date)
                                            {
                                                Edit.StartDate = GetNextIntervallStep(Edit, true);
                                            }
                                        }

                                        // A start still in the past is raised to today's date.
                                        if (DateTime.Parse(Edit.StartDate.ToShortDateString()) < DateTime.Parse(DateTime.Now.ToShortDateString()))
                                        {
                                            Edit.StartDate = DateTime.Parse(DateTime.Now.ToShortDateString());
                                        }

                                        // If the edited start is not after the original start,
                                        // Original simply takes Edit's values and no split
                                        // happens. Otherwise Original is cut off yesterday and
                                        // Edit is inserted as a new template.
                                        if (DateTime.Parse(Edit.StartDate.ToShortDateString()) <= DateTime.Parse(Original.StartDate.ToShortDateString()))
                                        {
                                            Original.RefreshObject(Edit);
                                            IsAdditionalRegular = false;
                                        }
                                        else
                                        {
                                            // Original ends yesterday, so the split templates do
                                            // not both cover today.
                                            Original.EndDate = DateTime.Now.Subtract(new TimeSpan(1, 0, 0, 0));
                                            Original.IsOpenEnd = false;
                                        }
                                        break;
                                    }
                                // The edit applies to the whole series. Every booking of the
                                // template is deleted and then regenerated from the edited values.
                                case Enums.IntervallChangeRange.ForAll:
                                    {
                                        Sql = string.Format("RegularBookingID='{0}'", Original.ID);
                                        IsAdditionalRegular = false;
                                        // Original now refers to the Edit object, so the update
                                        // below saves Edit's values. The filter above was built
                                        // from the old Original.ID before this assignment.
                                        Original = Edit;
                                        break;
                                    }
                                // Splits the series at the date the user picked. Original ends the
                                // day before that date, Edit starts on it, and bookings from that
                                // date on are deleted.
                                case Enums.IntervallChangeRange.CustomDate:
                                    {
                                        // MsgBoxRegularRange returns the picked DateTime as the
                                        // second element when the range is CustomDate.
                                        DateTime SelectedDate = (DateTime)CustomDate;

                                        Sql = string.Format("date(#DATECOLUMN#)>=date('{0}') And RegularBookingID='{1}'", Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(SelectedDate), Original.ID);
                                        // For example, a pick of 1 June gives Original.EndDate 31
                                        // May and Edit.StartDate 1 June, and the filter removes
                                        // bookings dated 1 June or later.
                                        Original.EndDate = DateTime.Parse(SelectedDate.AddDays(-1).ToShortDateString());
                                        Original.IsOpenEnd = false;
                                        Edit.StartDate = DateTime.Parse(SelectedDate.ToShortDateString());
                                        // A closed Edit whose end lies before the picked date
                                        // would cover no dates, so it is not inserted.
                                        if (Edit.IsOpenEnd == false)
                                        {
                                            if (DateTime.Parse(Edit.StartDate.ToShortDateString()) > DateTime.Parse(Edit.EndDate.ToShortDateString()))
                                            {
                                                IsAdditionalRegular = false;
                                            }
                                        }

                                        break;
                                    }
                                // Saves the template only. This branch deletes no bookings and
                                // returns before the final regeneration.
                                case Enums.IntervallChangeRange.OnlySave:
                                    {
                                        return IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.Update(Edit);
                                    }
                            }


                            // Original is written before Edit is inserted and before bookings are
                            // deleted. A failed update returns false with no further changes.
                            if (IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.Update(Original) == false)
                            {
                                return false;
                            }
                            // Skipped for ForAll and for some TodayForFuture and CustomDate cases,
                            // where Original already holds the edited values or Edit would be
                            // empty.
                            if (IsAdditionalRegular == true)
                            {
                                // Edit is inserted only if it can still produce dates: an interval
                                // that is open-ended or ends on or after its start, or a date list
                                // that is not empty.
                                if (Edit.IsIntervall == true || (Edit.IsIntervall == false && string.IsNullOrEmpty(Edit.IntervallDate) == false))
                                {
                                    if ((Edit.IsIntervall == true && (Edit.IsOpenEnd == true || Edit.EndDate.Date >= Edit.StartDate.Date)) || (Edit.IsIntervall == false && string.IsNullOrEmpty(Edit.IntervallDate) == false))
                                    {
                                        // NewID starts as Edit.ID and is overwritten by the
                                        // insert. Edit.ID then points at the new row, which
                                        // callers holding Edit will see.
                                        int NewID = Edit.ID;
                                        if (IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.Insert(Edit, ref NewID) == false)
                                        {
                                            return false;
                                        }
                                        Edit.ID = NewID;
                                    }
                                }

                            }
                            // Bookings are deleted after the template writes. The regeneration
                            // that follows rebuilds them from the templates as they are now
                            // stored.
                            RemoveBookingsAndRegluarBookingBookings(Sql, "#DATECOLUMN#");
                        }
                    }
                }

                // Rebuilds all bookings for the current user, including the ones the range filters
                // removed.
                CheckAndWriteRegular(ProgramInfo.CurrentUser);
                return true;
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [CompareTwoRegular] Class [RegularBooking]", ex);
            }
        }
        /// <summary>
        /// Stores a new template and writes the generated ID back into ToWrite.ID. No bookings are
        /// created here. They appear only once CheckAndWriteRegular runs.
        /// </summary>
        public bool WriteNewRegular(Finanzmanager.Model.RegularBooking ToWrite)
        {
            try
            {
                int newBookingID = 0;

                // A zero or negative ID counts as a failed insert, even when Insert itself returns
                // true.
                if (IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.Insert(ToWrite, ref newBookingID) == false || newBookingID <= 0)
                {
                    throw new Exception("Couldn't insert ToWrite");
                }
                ToWrite.ID = newBookingID;
                return true;
            }
            catch
            {
                throw;
            }
        }
        /// <summary>
        /// Computes the bookings that templates would create from Start through the last day of the
        /// month MaxMonths after Start. Nothing is written. Program settings and existing year
        /// content are ignored, so only the template ranges, the reverse-book date and
        /// ToIgnoreBookings filter the result.
        /// </summary>
        public List<Model.Booking> GetPreviewBookings(DateTime Start, int MaxMonths, List<Model.Booking> ToIgnoreBookings = null)
        {
            try
            {
                List<Model.Booking> ResultPreview = new List<Model.Booking>();
                // The templates come from ProgramInfo.CurrentUser, and templates on disabled
                // accounts are excluded, as in CheckAndWriteRegular.
                List<Finanzmanager.Model.RegularBooking> RegularBookings = IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.GetAll(ProgramInfo.CurrentUser);
                RegularBookings = RegularBookings.FindAll(lRegularBooking => { return lRegularBooking.RefersToDisabledBankAccount == false; });
                List<Model.RegularBookingBooking> CurrentRegularBookingBookings = IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBookingBooking.GetAll();

                // Null or no templates give an empty list.
                if (RegularBookings != null && RegularBookings.Count > 0)
                {
                    string CurrentBookingYear = string.Empty;

                    // Loops month by month but does work only when the year changes, so each
                    // calendar year in the range is expanded once. For example, Start on 15
                    // November 2024 with MaxMonths 3 covers November through February, processes
                    // 2024 and 2025, and ends on 28 February 2025.
                    for (int k = 0; k <= MaxMonths; k++)
                    {
                        DateTime Current = Start.AddMonths(k);
                        // Recomputed on every pass with the same result: the last day of the final
                        // month.
                        DateTime CurrentMaxMonth = Start.AddMonths(MaxMonths);
                        CurrentMaxMonth = new DateTime(CurrentMaxMonth.Year, CurrentMaxMonth.Month, DateTime.DaysInMonth(CurrentMaxMonth.Year, CurrentMaxMonth.Month));
                        // CurrentBookingYear starts empty, so the first month always triggers the
                        // expansion of its year.
                        if (string.Equals(Current.Year.ToString(), CurrentBookingYear) == false)
                        {
                            CurrentBookingYear = Current.Year.ToString();

                            foreach (Finanzmanager.Model.RegularBooking RB in RegularBookings)
                            {
                                // An empty year content means GetMissingItemsForYear filters out
                                // no existing bookings. Every valid date of the year is returned
                                // and filtered below.
                                List<Finanzmanager.Model.Booking> MissingBookings = GetMissingItemsForYear(RB, new List<Finanzmanager.Model.Booking>(), CurrentRegularBookingBookings, Current.Year.ToString(), true);

                                // Offset mirrors are added to the preview in the same way as in
                                // CheckAndWriteRegular.
                                if (RB.IsOffsetBooking == true && RB.OffsetBankAccount != null)
                                {
                                    Model.RegularBooking Offset = new Model.RegularBooking(RB)
                                    {
                                        BankAccount = RB.OffsetBankAccount,
                                        OffsetBankAccount = RB.BankAccount,
                                        Kind = RB.Kind == Finanzmanager.Model.Booking.Expenditure ? Finanzmanager.Model.Booking.Revenue : Finanzmanager.Model.Booking.Expenditure
                                    };

                                    MissingBookings.AddRange(GetMissingItemsForYear(Offset, new List<Finanzmanager.Model.Booking>(), CurrentRegularBookingBookings, Current.Year.ToString(), true));
                                }

                                foreach (Finanzmanager.Model.Booking Missing in MissingBookings)
                                {
                                    // The bounds are inclusive. Dates earlier in Start's month
                                    // than Start's day are dropped, while the whole final month is
                                    // kept.
                                    if (Missing.Date.Date < Start.Date || Missing.Date.Date > CurrentMaxMonth.Date)
                                    {
                                        continue; // skip because out of range!
                                    }

                                    // Without an ignore list, every date in range is returned.
                                    if (ToIgnoreBookings != null)
                                    {
                                        bool MissingFound = false;
                                        // A candidate is suppressed if an ignore booking of the
                                        // same kind and template falls on the same day, or if that
                                        // booking's link row has the candidate's day as its target
                                        // date. The second case covers a booking that was moved
                                        // off its original date.
                                        foreach (Finanzmanager.Model.Booking iBooking in ToIgnoreBookings.FindAll(x => x.Kind == Missing.Kind && x.RegularBookingID.Equals(Missing.RegularBookingID)))
                                        {
                                            if (Missing.Date.ToShortDateString().Equals(iBooking.Date.ToShortDateString()))
                                            {
                                                MissingFound = true;
                                                break;
                                            }

                                            // The link rows come from the full list loaded at the
                                            // start, matched on BookingID and target day.
                                            if (CurrentRegularBookingBookings.Find(lRegularBookingBooking => lRegularBookingBooking.BookingID.Equals(iBooking.ID) && lRegularBookingBooking.TargetDate.ToShortDateString().Equals(Missing.Date.ToShortDateString())) != null)
                                            {
                                                MissingFound = true;
                                                break;
                                            }
                                        }

                                        if (MissingFound == true)
                                        {
                                            continue; // skip because it already exists!
                                        }
                                    }

                                    // Results are collected in year order and template order, not
                                    // sorted by date.
                                    ResultPreview.Add(Missing);
                                }
                            }
                        }
                    }
                }

                return ResultPreview;
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [GetPreviewBookings] Class [RegularBooking]", ex);
            }
        }
        /// <summary>
        /// Asks whether to delete a single booking, or the template alone, or the whole series, and
        /// then acts on the answer. With ShowDeleteSingleQuestion set, the first button marks the
        /// booking deleted. Otherwise it deletes only the template of the booking. Errors during
        /// deletion are shown and reported, not rethrown. True is returned in every case that gets
        /// past the dialog without an exception.
        /// </summary>
        public bool DeleteRegular(Model.Booking ToDelete, bool ShowDeleteSingleQuestion)
        {
            try
            {
                // The dialog title comes from the language repository. An empty string is passed
                // as its fallback.
                ViewModel.Window.MultipleChoiceBox MCE = IUContainer.Resolve<ViewModel.Window.MultipleChoiceBox>(new ParameterOverride("name", lng.GetValue("ManageCurrent", "DeleteSeriesQuestionTitle", "")));
                MCE.Question = lng.GetValue("ManageCurrent", ShowDeleteSingleQuestion == true ? "DeleteSingleBookingQuestion" : "DeleteSeriesQuestion", "");

                // The button tags are the strings compared below. The visible texts come from the
                // language repository.
                MCE.Buttons.Add(new List<MultipleChoiceButton>() {
                    new MultipleChoiceButton("BtnDeleteSingle", lng.GetValue("ManageCurrent", ShowDeleteSingleQuestion == true ? "BtnDeleteSingleBooking" : "BtnDeleteTemplate", "")),
                    new MultipleChoiceButton("BtnDeleteAll", lng.GetValue("ManageCurrent", "BtnDeleteAll", "Alle Buchungen löschen")),
                    new MultipleChoiceButton("BtnAbort", lng.GetValue("Global", "BtnCancel", "Abbrechen"))
                });

                MCE.ButtonOrientation = System.Windows.Controls.Orientation.Horizontal;
                IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(MCE);

                // A null tag (window closed) or the abort tag deletes nothing and skips the
                // background reload.
                if ((MCE.ChoosedButtonTag != null) && ((MCE.ChoosedButtonTag.ToString() == "BtnAbort") == false))
                {
                    try
                    {
                        // The helpers called in this block resolve their own Main instances.
                        using (DataAccess.Main Data = IUContainer.Resolve<Finanzmanager.DataAccess.Main>())
                        {
                            // The single button marks the booking itself as deleted when the
                            // single question was shown. Otherwise it deletes the template of the
                            // booking and keeps its bookings.
                            if (MCE.ChoosedButtonTag.ToString() == "BtnDeleteSingle")
                            {
                                if (ShowDeleteSingleQuestion == true)
                                {
                                    DeleteRegularTemplateOrSingleBooking(ToDelete.ID, false);
                                }
                                else
                                {
                                    // The argument is the template ID of the booking passed in.
                                    DeleteRegularTemplateOrSingleBooking(ToDelete.RegularBookingID, true);
                                }
                            }
                            else if (MCE.ChoosedButtonTag.ToString() == "BtnDeleteAll")
                            {
                                // Deletes the bookings, the link rows and the template for the
                                // booking's template ID.
                                DeleteRegularCompletely(ToDelete.RegularBookingID);
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        App.ShowMsgBox(ex.Message, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                        App.GlobalExceptionHandler(Common.CreateNewException("Class [RegularBooking] Function[DeleteRegular]", ex), true);
                    }
                    finally
                    {
                        // The reload is started on the thread pool and not awaited, so this method
                        // returns before ContentReader.ReadAll finishes. It runs even after a
                        // failed deletion.
                        Task.Factory.StartNew(new Action(() =>
                        {
                            IUContainer.Resolve<ContentReader>().ReadAll();
                        }));
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [DeleteRegular] Class [RegularBooking]", ex);
            }
        }
        /// <summary>
        /// Same dialog as the single overload, shown once, with the chosen action applied to every
        /// booking in ToDelete. An exception stops the loop, so the bookings after the failing one
        /// are not processed.
        /// </summary>
        public bool DeleteRegular(List<Model.Booking> ToDelete, bool ShowDeleteSingleQuestion)
        {
            try
            {
                ViewModel.Window.MultipleChoiceBox MCE = IUContainer.Resolve<ViewModel.Window.MultipleChoiceBox>(new ParameterOverride("name", lng.GetValue("ManageCurrent", "DeleteSeriesQuestionTitle", "")));
                MCE.Question = lng.GetValue("ManageCurrent", ShowDeleteSingleQuestion == true ? "DeleteSingleBookingQuestion" : "DeleteSeriesQuestion", "");

                MCE.Buttons.Add(new List<MultipleChoiceButton>() {
                    new MultipleChoiceButton("BtnDeleteSingle", lng.GetValue("ManageCurrent", ShowDeleteSingleQuestion == true ? "BtnDeleteSingleBooking" : "BtnDeleteTemplate", "")),
                    new MultipleChoiceButton("BtnDeleteAll", lng.GetValue("ManageCurrent", "BtnDeleteAll", "Alle Buchungen löschen")),
                    new MultipleChoiceButton("BtnAbort", lng.GetValue("Global", "BtnCancel", "Abbrechen"))
                });

                MCE.ButtonOrientation = System.Windows.Controls.Orientation.Horizontal;
                IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(MCE);

                if ((MCE.ChoosedButtonTag != null) && ((MCE.ChoosedButtonTag.ToString() == "BtnAbort") == false))
                {
                    try
                    {
                        using (DataAccess.Main Data = IUContainer.Resolve<Finanzmanager.DataAccess.Main>())
                        {
                            // Bookings that share a template cause repeated deletions for the same
                            // RegularBookingID. The later calls apply the same filters again.
                            foreach (Model.Booking booking in ToDelete)
                            {
                                if (MCE.ChoosedButtonTag.ToString() == "BtnDeleteSingle")
                                {
                                    if (ShowDeleteSingleQuestion == true)
                                    {
                                        DeleteRegularTemplateOrSingleBooking(booking.ID, false);
                                    }
                                    else
                                    {
                                        DeleteRegularTemplateOrSingleBooking(booking.RegularBookingID, true);
                                    }
                                }
                                else if (MCE.ChoosedButtonTag.ToString() == "BtnDeleteAll")
                                {
                                    DeleteRegularCompletely(booking.RegularBookingID);
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        App.ShowMsgBox(ex.Message, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                        App.GlobalExceptionHandler(Common.CreateNewException("Class [RegularBooking] Function[DeleteRegular]", ex), true);
                    }
                    finally
                    {
                        Task.Factory.StartNew(new Action(() =>
                        {
                            IUContainer.Resolve<ContentReader>().ReadAll();
                        }));
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [DeleteRegular] Class [RegularBooking]", ex);
            }
        }

        /// <summary>
        /// Deletes in this order: bookings, link rows, template. All three filters use the template
        /// ID. Failures are wrapped in a plain Exception that names the function.
        /// </summary>
        private bool DeleteRegularCompletely(int RegularBookingID)
        {
            try
            {
                using (DataAccess.Main DataMain = IUContainer.Resolve<Finanzmanager.DataAccess.Main>())
                {
                    // Unlike the other filters in this class, these start with "Where".
                    DataMain.Booking.Delete(string.Format("Where RegularBookingID='{0}'", RegularBookingID));
                    DataMain.RegularBookingBooking.Delete(string.Format("Where RegularBookingID='{0}'", RegularBookingID));
                    DataMain.RegularBooking.Delete(string.Format("Where ID={0}", RegularBookingID));

                    return true;
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Function [DeleteRegularCompletely]", ex);
            }
        }
        /// <summary>
        /// With DeleteRegularTemplate false, the ID is a booking ID. The Booking row is kept, its
        /// link row is flagged and the deletion is journalled. With true, the ID is a template ID
        /// and only the template row is deleted, so its existing bookings and link rows remain.
        /// </summary>
        private bool DeleteRegularTemplateOrSingleBooking(int ToDeleteID, bool DeleteRegularTemplate)
        {
            try
            {
                using (DataAccess.Main DataMain = IUContainer.Resolve<Finanzmanager.DataAccess.Main>())
                {
                    if (DeleteRegularTemplate == false)
                    {
                        // Every link row whose BookingID matches gets BookingHasBeenDeleted set to
                        // true. An update that reports failure stops the method before the journal
                        // entry.
                        if (((DataAccess.Contract.ITableBase)DataMain.RegularBookingBooking).UpdateColumn("BookingHasBeenDeleted", true, string.Format("Where BookingID={0}", ToDeleteID)) == false)
                        {
                            throw new Exception("Unable to update booking data within in pivot table!");
                        }

                        // The journal entry records the booking ID with action "delete" for the
                        // "booking" table.
                        IUContainer.Resolve<MetaDatabase>().UpdateJournal(new Dictionary<string, string>()
                        {
                            { "id" ,ToDeleteID.ToString()},
                            { "action" ,"delete"}
                        }, "booking");
                    }
                    else
                    {
                        // Bookings and link rows of the template are left untouched here.
                        DataMain.RegularBooking.Delete(string.Format("Where ID={0}", ToDeleteID));
                    }

                    return true;
                }
            }
            catch (Exception ex)
            {
                throw new Exception("Function [DeleteRegularTemplateOrSingleBooking]", ex);
            }
        }

        /// <summary>
        /// Returns the last occurrence of an interval template before now. A template that starts
        /// today or later returns its StartDate. For example, weekly from Friday 1 March with now
        /// on 20 March 10:00 steps through 1, 8 and 15 March and returns 15 March, because 22 March
        /// is not before now.
        /// </summary>
        private DateTime GetLastBookDayBeforToday(Finanzmanager.Model.RegularBooking Booking)
        {
            // Both sides go through ToShortDateString, so this compares calendar days and ignores
            // times.
            if (DateTime.Parse(Booking.StartDate.ToShortDateString()) >= DateTime.Parse(DateTime.Now.ToShortDateString()))
            {
                return Booking.StartDate;
            }
            // Stepping starts at StartDate and chains each step from the previous one.
            DateTime Start = Booking.StartDate;
            // This default is never returned. A StartDate before today's date is always before
            // now, so the loop body runs at least once.
            DateTime LastDT = new DateTime();
            // Now includes the time of day, so an occurrence at 00:00 today counts as before now
            // and can be returned.
            while (Start < DateTime.Now)
            {
                LastDT = Start;

                // An interval type not listed below throws.
                switch (Booking.Intervall)
                {
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.Wöchentlich:
                        Start = Start.AddDays(7);
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.Jede_2_Woche:
                        Start = Start.AddDays(2 * 7);
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.Jede_3_Woche:
                        Start = Start.AddDays(3 * 7);
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.Monatlich:
                        Start = Start.AddMonths(1);
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.MitteMonat:
                        // Goes to the 15th of the following month whatever day Start had.
                        Start = new DateTime(Start.AddMonths(1).Year, Start.AddMonths(1).Month, 15);
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.EndeMonat:
                        // Goes to the last day of the following month. For example, 31 January
                        // gives 29 February 2024, then 31 March.
                        Start = new DateTime(Start.AddMonths(1).Year, Start.AddMonths(1).Month, DateTime.DaysInMonth(Start.AddMonths(1).Year, Start.AddMonths(1).Month));
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_2_Monat:
                        // Month steps chain from the previous value, so a clamped day carries
                        // forward. For example, monthly from 31 January gives 29 February and then
                        // 29 March. GetMissingItemsForYear computes each date from StartDate
                        // instead.
                        Start = Start.AddMonths(2);
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_3_Monat:
                        Start = Start.AddMonths(3);
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_4_Monat:
                        Start = Start.AddMonths(4);
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_5_Monat:
                        Start = Start.AddMonths(5);
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.Halbjährlich:
                        Start = Start.AddMonths(6);
                        break;
                    case Finanzmanager.Model.RegularBooking.IntervallTypes.Jährlich:
                        Start = Start.AddYears(1);
                        break;
                    default:
                        throw new Exception(string.Format("Type is not valid IntervallType: <{0}>", Booking.Intervall));
                }
            }

            return LastDT;
        }
        /// <summary>
        /// Returns one interval step after the last occurrence before now. With ConsiderToday, an
        /// occurrence on today's date is returned as it is. For example, monthly from 10 January
        /// with now on 20 April returns 10 May.
        /// </summary>
        private DateTime GetNextIntervallStep(Finanzmanager.Model.RegularBooking Booking, bool ConsiderToday)
        {
            // For a template starting today or later, Last is StartDate, so the result is one step
            // after the start.
            DateTime Last = GetLastBookDayBeforToday(Booking);

            // Used by the TodayForFuture edit, so that an occurrence today stays inside the edited
            // template.
            if (ConsiderToday == true)
            {
                if (Last.Date.Equals(DateTime.Now.Date))
                {
                    return Last;
                }
            }

            // The steps match GetLastBookDayBeforToday, and an unknown type throws in the same
            // way.
            switch (Booking.Intervall)
            {
                case Finanzmanager.Model.RegularBooking.IntervallTypes.Wöchentlich:
                    return Last.AddDays(7);
                case Finanzmanager.Model.RegularBooking.IntervallTypes.Jede_2_Woche:
                    return Last.AddDays(2 * 7);
                case Finanzmanager.Model.RegularBooking.IntervallTypes.Jede_3_Woche:
                    return Last.AddDays(3 * 7);
                case Finanzmanager.Model.RegularBooking.IntervallTypes.Monatlich:
                    return Last.AddMonths(1);
                case Finanzmanager.Model.RegularBooking.IntervallTypes.MitteMonat:
                    return new DateTime(Last.AddMonths(1).Year, Last.AddMonths(1).Month, 15);
                case Finanzmanager.Model.RegularBooking.IntervallTypes.EndeMonat:
                    return new DateTime(Last.AddMonths(1).Year, Last.AddMonths(1).Month, DateTime.DaysInMonth(Last.AddMonths(1).Year, Last.AddMonths(1).Month));
                case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_2_Monat:
                    return Last.AddMonths(2);
                case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_3_Monat:
                    return Last.AddMonths(3);
                case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_4_Monat:
                    return Last.AddMonths(4);
                case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_5_Monat:
                    return Last.AddMonths(5);
                case Finanzmanager.Model.RegularBooking.IntervallTypes.Halbjährlich:
                    return Last.AddMonths(6);
                case Finanzmanager.Model.RegularBooking.IntervallTypes.Jährlich:
                    return Last.AddYears(1);
                default:
                    throw new Exception(string.Format("Type is not valid IntervallType: <{0}>", Booking.Intervall));
            }
        }

        /// <summary>
        /// Lists the dates of TargetYear that the template should book and that no booking or link
        /// row already covers. The method works in two phases: it collects candidate dates, then
        /// filters out the ones already booked. The bookings it returns are built but not stored.
        /// IgnoreProgramSettings skips the settings limits in IsDateValidForBooking. Errors are
        /// shown in a message box and then rethrown wrapped.
        /// </summary>
        private List<Finanzmanager.Model.Booking> GetMissingItemsForYear(Model.RegularBooking RegularBooking, List<Finanzmanager.Model.Booking> YearContent, List<Model.RegularBookingBooking> RegularBookingBookings, string TargetYear, bool IgnoreProgramSettings = false)
        {
            try
            {
                List<Finanzmanager.Model.Booking> Result = new List<Finanzmanager.Model.Booking>();
                List<DateTime> DTs = new List<DateTime>();
                List<Finanzmanager.Model.Booking> SameKindInBookings;

                // Interval templates generate their dates from StartDate. Date-list templates take
                // the dates written in IntervallDate.
                if (RegularBooking.IsIntervall == true)
                {
                    DateTime Current = RegularBooking.StartDate;

                    // These checks run only for interval templates. The date-list branch parses
                    // TargetYear without them.
                    if (string.IsNullOrEmpty(TargetYear))
                    {
                        throw new Exception("TargetYear is empty or nothing!");
                    }
                    if (Utilities.Common.IsDate(RegularBooking.StartDate) == false)
                    {
                        throw new Exception(string.Format("StartDate is not a date, {0}!", RegularBooking.StartDate));
                    }
                    if (Utilities.Common.IsNumeric(TargetYear) == false)
                    {
                        throw new Exception(string.Format("TargetYear is not numeric, {0}!", TargetYear));
                    }

                    // The first occurrence, StartDate itself, is only added in its own year. Later
                    // years start from the steps below.
                    if (Current.Year == int.Parse(TargetYear))
                    {
                        // The mid-month and month-end types snap the first occurrence to the 15th
                        // or the last day of the start month and keep the time of day.
                        switch (RegularBooking.Intervall)
                        {
                            case Finanzmanager.Model.RegularBooking.IntervallTypes.MitteMonat:
                                Current = new DateTime(Current.Year, Current.Month, 15, Current.Hour, Current.Minute, Current.Second);
                                break;
                            case Finanzmanager.Model.RegularBooking.IntervallTypes.EndeMonat:
                                Current = new DateTime(Current.Year, Current.Month, DateTime.DaysInMonth(Current.Year, Current.Month), Current.Hour, Current.Minute, Current.Second);
                                break;
                        }

                        // Each candidate is checked against the settings, the template's range and
                        // the reverse-book date before it is kept.
                        if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                        {
                            DTs.Add(Current);
                        }
                    }

                    // Each loop runs until Current passes TargetYear. The last computed date falls
                    // in the next year and is dropped by the year check. Weekly steps chain from
                    // StartDate, so every week since the start is walked through even for a late
                    // target year.
                    switch (RegularBooking.Intervall)
                    {
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.Wöchentlich:
                            // For example, weekly from 29 December 2023 with target 2024 produces
                            // 5 January, 12 January and so on, through the last Friday of 2024.
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                Current = Current.AddDays(7);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.Jede_2_Woche:
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                Current = Current.AddDays(2 * 7);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.Jede_3_Woche:
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                Current = Current.AddDays(3 * 7);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        // Month-based types compute each date as StartDate plus n months instead
                        // of chaining. This avoids day drift: monthly from 31 January gives 29
                        // February 2024, then 31 March.
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.Monatlich:
                            int i = 0;
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                i++;
                                // i counts months from StartDate, so the first step is one month
                                // after the start.
                                Current = RegularBooking.StartDate.AddMonths(i);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        // Every later month is snapped to the 15th. If the start day is after the
                        // 15th, the snapped first occurrence lies before StartDate and is
                        // rejected. For example, a start on 20 March yields 15 April as its first
                        // date.
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.MitteMonat:
                            int x = 0;
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                x++;
                                // The offset is applied to StartDate before snapping, so the month
                                // sequence follows the start month.
                                Current = RegularBooking.StartDate.AddMonths(x);
                                Current = new DateTime(Current.Year, Current.Month, 15, Current.Hour, Current.Minute, Current.Second);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.EndeMonat:
                            // The last day of a month is never before the start day, so the
                            // snapped first occurrence always passes the start check.
                            int x0 = 0;
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                x0++;
                                Current = RegularBooking.StartDate.AddMonths(x0);
                                // DaysInMonth gives 28, 29, 30 or 31, following the month and leap
                                // years.
                                Current = new DateTime(Current.Year, Current.Month, DateTime.DaysInMonth(Current.Year, Current.Month), Current.Hour, Current.Minute, Current.Second);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        // The two- to six-month variants step the offset by 2, 3, 4, 5 or 6
                        // months. For example, every second month from 15 January gives 15 March,
                        // 15 May, and so on.
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_2_Monat:
                            int Two = 0;
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                Two = Two + 2;
                                Current = RegularBooking.StartDate.AddMonths(Two);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_3_Monat:
                            int Three = 0;
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                Three = Three + 3;
                                Current = RegularBooking.StartDate.AddMonths(Three);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_4_Monat:
                            int Four = 0;
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                Four = Four + 4;
                                Current = RegularBooking.StartDate.AddMonths(Four);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.Jeden_5_Monat:
                            int Five = 0;
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                Five = Five + 5;
                                Current = RegularBooking.StartDate.AddMonths(Five);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.Halbjährlich:
                            int Six = 0;
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                Six = Six + 6;
                                Current = RegularBooking.StartDate.AddMonths(Six);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                        // Each year is computed from StartDate. A start on 29 February gives 28
                        // February in common years and 29 February again in leap years.
                        case Finanzmanager.Model.RegularBooking.IntervallTypes.Jährlich:
                            int annual = 0;
                            while (Current.Year <= int.Parse(TargetYear))
                            {
                                annual++;
                                // annual counts whole years from StartDate.
                                Current = RegularBooking.StartDate.AddYears(annual);
                                if (Current.Year == int.Parse(TargetYear))
                                {
                                    if (IsDateValidForBooking(RegularBooking, Current, IgnoreProgramSettings) == true)
                                    {
                                        DTs.Add(Current);
                                    }
                                }
                            }
                            break;
                    }
                }
                else
                {
                    // Date-list branch. Blank entries, such as one left by a trailing '#', are
                    // skipped, and only dates in TargetYear are considered.
                    foreach (string Date in RegularBooking.IntervallDate.Split('#').ToList())
                    {
                        if (string.IsNullOrWhiteSpace(Date) == false)
                        {
                            // A non-date entry throws and aborts the whole expansion for this
                            // template and year.
                            if (Utilities.Common.IsDate(Date) == false)
                            {
                                throw new Exception(string.Format("Intervall: Datum is not a date, {0}!", Date));
                            }

                            // DateTime.Parse uses the current culture, as the IsDate check before
                            // it presumably does.
                            DateTime newDate = DateTime.Parse(Date);
                            if (newDate.Year == int.Parse(TargetYear))
                            {
                                if (IsDateValidForBooking(RegularBooking, newDate, IgnoreProgramSettings) == true)
                                {
                                    DTs.Add(newDate);
                                }
                            }
                        }
                    }
                }

                // Existing bookings of the same template and kind. Offset mirrors have the
                // opposite kind, so they are never mistaken for primaries.
                SameKindInBookings = YearContent.FindAll(lBooking => { return lBooking.RegularBookingID == RegularBooking.RegularBookingID && lBooking.Kind == RegularBooking.Kind; });
                // Each candidate date becomes a new booking only if none of these bookings covers
                // it.
                foreach (DateTime DT in DTs)
                {
                    bool NewBooking = true;
                    // A date counts as booked when a booking lies on the same day. It also counts
                    // when that booking's link row names the day as its TargetDate, which covers
                    // bookings that were moved.
                    foreach (Finanzmanager.Model.Booking Booking in SameKindInBookings)
                    {
                        if (SameDate(Booking.Date, DT.Date) == true && Booking.Kind == RegularBooking.Kind)
                        {
                            NewBooking = false;
                            break;
                        }
                        // Only the first link row with the booking's ID is checked.
                        if (RegularBookingBookings.Find(lRegularBookingBooking => { return lRegularBookingBooking.BookingID == Booking.ID; }) is Model.RegularBookingBooking MissingBooking)
                        {
                            if (SameDate(MissingBooking.TargetDate, DT.Date) == true && Booking.Kind == RegularBooking.Kind)
                            {
                                NewBooking = false;
                                break;
                            }
                        }
                    }

                    // A new booking is built from the template with this date and returned for the
                    // caller to insert.
                    if (NewBooking == true)
                    {
                        // The template's time of day stays in Date, because candidates carry the
                        // time of StartDate.
                        Result.Add(new Finanzmanager.Model.Booking(RegularBooking) { Date = DT });
                    }
                }

                return Result;
            }
            catch (Exception ex)
            {
                // The message is shown before the exception is wrapped and rethrown, so the caller
                // still receives the failure.
                App.ShowMsgBox(ex.Message, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                throw Common.CreateNewException("Function [GetMissingItemsForYear] Class [RegularBooking]", ex);
            }
        }
        /// <summary>
        /// Tells whether a generated date may be booked. The checks run in order: the settings
        /// limits (unless ignored), the template's own range for interval templates, then the
        /// reverse-book date. The first failing check returns false.
        /// </summary>
        private bool IsDateValidForBooking(Model.RegularBooking Booking, DateTime TargetDate, bool IgnoreProgramSettings)
        {
            try
            {
                // GetPreviewBookings passes true here, so previews show future dates that regular
                // generation would hold back.
                if (IgnoreProgramSettings == false)
                {
                    if (ProgramSetting.BookFullRangeOfRegularBooking == false)
                    {
                        // Without the full-range setting, dates after the current month are
                        // rejected. For example, with now on 10 May 2024, 31 May is accepted and 1
                        // June is rejected.
                        if ((TargetDate.Year > DateTime.Now.Year) || (TargetDate.Year >= DateTime.Now.Year && TargetDate.Month > DateTime.Now.Month))
                        {
                            return false;
                        }
                    }
                    // With ExactDaysBooking, only dates up to today are accepted.
                    if (ProgramSetting.ExactDaysBooking == true)
                    {
                        // TargetDate carries the template's time of day. A date today with a time
                        // after midnight is therefore later than Now.Date and is rejected.
                        if (TargetDate > DateTime.Now.Date)
                        {
                            return false;
                        }
                    }
                }

                // Date-list templates are not limited by StartDate or EndDate. Their listed dates
                // only face the other checks.
                if (Booking.IsIntervall == true)
                {
                    // EndDate is ignored for open-ended templates. The start comparison includes
                    // the time of day.
                    if (TargetDate < Booking.StartDate || (TargetDate > Booking.EndDate && Booking.IsOpenEnd == false))
                    {
                        return false;
                    }
                }
                // For templates without ReverseBook, dates in months before the ReverseBookDate
                // month are rejected. For example, with ReverseBookDate on 15 March 2024, 28
                // February is rejected and 1 March is accepted.
                if (Booking.ReverseBook == false)
                {
                    // The first call loads and caches ReverseBookDate for this instance.
                    if (TargetDate.Year < ReverseBookDate.Year || (TargetDate.Year == ReverseBookDate.Year && TargetDate.Month < ReverseBookDate.Month))
                    {
                        return false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                App.ShowMsgBox(ex.Message, System.Windows.MessageBoxButton.OK, System.Windows.MessageBoxImage.Warning);
                throw Common.CreateNewException("Function [IsDateValidForBooking] Class [RegularBooking]", ex);
            }
        }

        /// <summary>
        /// Handles an edit that switches a template between interval form and date-list form. After
        /// a range choice, it trims or splits Original and Edit, saves Original or deletes it if it
        /// has no dates left, may insert Edit as a new template, and deletes the affected bookings.
        /// It returns false on cancel or when a template write reports failure.
        /// </summary>
        private bool ChangeIntervalType(Finanzmanager.Model.RegularBooking Original, Finanzmanager.Model.RegularBooking Edit)
        {
            try
            {
                // Tells whether Edit is inserted as a new template. Only ForAll clears it, because
                // Original then already holds Edit.
                bool ListenForAll = true;
                string Sql = string.Empty;
                (Enums.IntervallChangeRange? IChangeRange, object CustomDate) = MsgBoxRegularRange(false);

                // A cancelled dialog returns before any change is made.
                if (IChangeRange == null)
                {
                    return false;
                }



                // Edit is now an interval and Original is a date list. Original's date list is
                // trimmed to the dates it keeps, and Edit loses its dates.
                if (Edit.IsIntervall == true)
                {
                    switch (IChangeRange)
                    {
                        // Edit ends today and covers the past. Original keeps only its listed
                        // dates after today.
                        case Enums.IntervallChangeRange.TodayToPast:
                            {
                                Sql = string.Format("date(#DATECOLUMN#)<=date('{0}') And RegularBookingID='{1}'", Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(DateTime.Now), Original.ID);
                                Edit.EndDate = DateTime.Now;
                                Edit.IntervallDate = string.Empty;
                                Original = EditRangeOfRegular(Original, Range.gt, DateTime.Now.ToShortDateString());

                                break;
                            }
                        // Edit covers only today, starting and ending now. Original keeps every
                        // listed date except today's.
                        case Enums.IntervallChangeRange.Today:
                            {
                                Sql = string.Format("date(#DATECOLUMN#)=date('{0}') And RegularBookingID='{1}'", Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(DateTime.Now), Original.ID);
                                Edit.EndDate = DateTime.Now;
                                Edit.StartDate = DateTime.Now;
                                Edit.IntervallDate = string.Empty;
                                Original = EditRangeOfRegular(Original, Range.neq, DateTime.Now.ToShortDateString());

                                break;
                            }
                        // Edit starts no earlier than today. Original keeps only its listed dates
                        // before today.
                        case Enums.IntervallChangeRange.TodayForFuture:
                            {
                                Sql = string.Format("date(#DATECOLUMN#)>=('{0}') And RegularBookingID='{1}'", Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(DateTime.Now), Original.ID);

                                if (DateTime.Parse(Edit.StartDate.ToShortDateString()) < DateTime.Parse(DateTime.Now.ToShortDateString()))
                                {
                                    Edit.StartDate = DateTime.Now;
                                }
                                Edit.IntervallDate = string.Empty;
                                Original = EditRangeOfRegular(Original, Range.lt, DateTime.Now.ToShortDateString());

                                break;
                            }
                        // Original is replaced by Edit and every booking of the template is
                        // deleted.
                        case Enums.IntervallChangeRange.ForAll:
                            {
                                ListenForAll = false;
                                Sql = string.Format("RegularBookingID='{0}'", Original.ID);
                                Edit.IntervallDate = string.Empty;
                                Original = Edit;

                                break;
                            }
                    }
                }
                else
                {
                    // Edit is now a date list and Original is an interval. Original's range is
                    // cut, and Edit's date list is trimmed.
                    switch (IChangeRange)
                    {
                        // Original starts again tomorrow, and Edit keeps only its listed dates up
                        // to today.
                        case Enums.IntervallChangeRange.TodayToPast:
                            {
                                Sql = string.Format("date(#DATECOLUMN#)<=date('{0}') And RegularBookingID='{1}'", Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(DateTime.Now), Original.ID);
                                Original.StartDate = DateTime.Now.AddDays(1);
                                Edit = EditRangeOfRegular(Edit, Range.lte, DateTime.Now.ToShortDateString());

                                break;
                            }
                        // All bookings of the template are deleted, because the series is split
                        // into three parts: a copy up to yesterday, today as a single date in
                        // Edit, and Original from its next step on.
                        case Enums.IntervallChangeRange.Today:
                            {
                                Sql = string.Format("RegularBookingID='{0}'", Original.ID);
                                Model.RegularBooking newRB = new Model.RegularBooking(Original);
                                newRB.EndDate = DateTime.Now.Subtract(new TimeSpan(1, 0, 0, 0));
                                // The copy is saved only if its start lies before yesterday's date
                                // and time. A series that starts today or yesterday gets no copy.
                                if (newRB.StartDate < newRB.EndDate)
                                {
                                    if (IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.Insert(newRB) == false)
                                    {
                                        return false;
                                    }
                                }

                                // Original continues one step after its last occurrence before
                                // now.
                                Original.StartDate = GetNextIntervallStep(Original, false);
                                Edit.IsIntervall = false;
                                Edit.IntervallDate = DateTime.Now.ToShortDateString();
                                break;
                            }
                        // Original ends yesterday, and Edit keeps only its listed dates from today
                        // on.
                        case Enums.IntervallChangeRange.TodayForFuture:
                            {
                                Sql = string.Format("date(#DATECOLUMN#)>=date('{0}') And RegularBookingID='{1}'", Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(DateTime.Now), Original.ID);
                                Original.EndDate = DateTime.Now.Subtract(new TimeSpan(1, 0, 0, 0));
                                Edit = EditRangeOfRegular(Edit, Range.gte, DateTime.Now.ToShortDateString());
                                break;
                            }
                        // Original takes Edit's values and is updated in place, so no new template
                        // is inserted.
                        case Enums.IntervallChangeRange.ForAll:
                            {
                                ListenForAll = false;
                                Sql = string.Format("RegularBookingID='{0}'", Original.ID);
                                Original = Edit;

                                break;
                            }
                    }
                }



                // A date-list Original with no dates left is deleted with its bookings and link
                // rows. For example, trimming to the dates before today deletes it when every
                // listed date lies after today.
                if (Original.IsIntervall == false && string.IsNullOrEmpty(Original.IntervallDate) == true)
                {
                    using (DataAccess.Main DataMain = IUContainer.Resolve<Finanzmanager.DataAccess.Main>())
                    {
                        if (DataMain.RegularBooking.Delete(string.Format("ID={0}", Original.ID)) == false)
                        {
                            return false;
                        }

                        DataMain.Booking.Delete(string.Format("RegularBookingID='{0}'", Original.ID));
                        IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBookingBooking.Delete(string.Format("RegularBookingID='{0}'", Original.ID));
                    }
                }
                else
                {
                    // Any other Original is updated with its trimmed list or its shortened range.
                    if (IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.Update(Original) == false)
                    {
                        return false;
                    }
                }

                // Edit is inserted only if it can still produce dates. It then gets the new row's
                // ID.
                if (ListenForAll == true)
                {
                    if (Edit.IsIntervall == true || (Edit.IsIntervall == false && string.IsNullOrEmpty(Edit.IntervallDate) == false))
                    {
                        // Interval Edits need an EndDate on or after StartDate. Date-list Edits
                        // need a non-empty list.
                        if ((Edit.IsIntervall == true && Edit.EndDate.Date >= Edit.StartDate.Date) || (Edit.IsIntervall == false && string.IsNullOrEmpty(Edit.IntervallDate) == false))
                        {
                            int NewID = Edit.ID;
                            if (IUContainer.Resolve<Finanzmanager.DataAccess.Main>().RegularBooking.Insert(Edit, ref NewID) == false)
                            {
                                return false;
                            }
                            Edit.ID = NewID;
                        }
                    }
                }
                // Bookings are deleted last. The caller's final CheckAndWriteRegular rebuilds them
                // from the stored templates.
                return RemoveBookingsAndRegluarBookingBookings(Sql, "#DATECOLUMN#");
            }
            catch (Exception ex)
            {
                throw Common.CreateNewException("Function [ChangeIntervallTyp] Class [RegularBooking]", ex);
            }
        }
        /// <summary>
        /// Deletes the bookings that match Query and the link rows that point at them.
        /// DateColumnPlaceholder is replaced with the Date column first. Link rows are looked up
        /// before the bookings are deleted, because their IDs cannot be found afterwards. There is
        /// no catch, so failures reach the caller. Otherwise true is returned.
        /// </summary>
        private bool RemoveBookingsAndRegluarBookingBookings(string Query, string DateColumnPlaceholder)
        {
            using (DataAccess.Main Data = IUContainer.Resolve<Finanzmanager.DataAccess.Main>())
            {
                // The same replaced filter is used to select bookings and to delete them, so both
                // steps act on the same rows.
                List<Finanzmanager.Model.Booking> FoundBookings = Data.Booking.GetAll(Query.Replace(DateColumnPlaceholder, "Date"));
                string IDs = string.Empty;
                FoundBookings.ForEach(lBooking => IDs += (string.IsNullOrEmpty(IDs) == true ? "" : ",") + lBooking.ID.ToString());
                // For example, found bookings 12 and 15 give the filter "BookingID IN (12,15)".
                List<Model.RegularBookingBooking> RegularBookingBookings = Data.RegularBookingBooking.GetAll("BookingID IN (" + IDs + ")");

                // Bookings are deleted before their link rows. The link rows were already loaded
                // above.
                Data.Booking.Delete(Query.Replace(DateColumnPlaceholder, "Date"));

                // If no link row points at the deleted bookings, the second delete is skipped.
                if (RegularBookingBookings.Count > 0)
                {
                    IDs = string.Empty;
                    // The ID list is rebuilt from the link rows, so only bookings that have a link
                    // row are named.
                    RegularBookingBookings.ForEach(lRegularBookingBoooking => { IDs += (string.IsNullOrEmpty(IDs) == true ? "" : ",") + lRegularBookingBoooking.BookingID.ToString(); });
                    Data.RegularBookingBooking.Delete("BookingID IN (" + IDs + ")");
                }

                return true;
            }
        }

        /// <summary>
        /// Keeps only those entries of the '#'-separated IntervallDate that compare to RangeDate as
        /// Range requires. Both sides are reduced to their calendar day. The object passed in is
        /// changed and returned. For example, "A#B#C" with gt and RangeDate B becomes "C". An empty
        /// IntervallDate splits into one empty entry, which DateTime.Parse rejects.
        /// </summary>
        private Finanzmanager.Model.RegularBooking EditRangeOfRegular(Finanzmanager.Model.RegularBooking RegularBooking, Range Range, string RangeDate)
        {
            List<string> NewDates = new List<string>();

            // Each entry is parsed with the current culture, so the stored strings must match it.
            foreach (string lDate in RegularBooking.IntervallDate.Split('#').ToList())
            {
                // The test is always "entry <op> RangeDate", so lt keeps the dates before
                // RangeDate.
                switch (Range)
                {
                    case Range.lte:
                        {
                            if (DateTime.Parse(DateTime.Parse(lDate).ToShortDateString()) <= DateTime.Parse(DateTime.Parse(RangeDate).ToShortDateString()))
                            {
                                NewDates.Add(lDate);
                            }

                            break;
                        }
                    case Range.eq:
                        {
                            if (DateTime.Parse(DateTime.Parse(lDate).ToShortDateString()) == DateTime.Parse(DateTime.Parse(RangeDate).ToShortDateString()))
                            {
                                NewDates.Add(lDate);
                            }

                            break;
                        }
                    case Range.gte:
                        {
                            if (DateTime.Parse(DateTime.Parse(lDate).ToShortDateString()) >= DateTime.Parse(DateTime.Parse(RangeDate).ToShortDateString()))
                            {
                                NewDates.Add(lDate);
                            }

                            break;
                        }
                    case Range.gt:
                        {
                            if (DateTime.Parse(DateTime.Parse(lDate).ToShortDateString()) > DateTime.Parse(DateTime.Parse(RangeDate).ToShortDateString()))
                            {
                                NewDates.Add(lDate);
                            }

                            break;
                        }
                    case Range.lt:
                        {
                            if (DateTime.Parse(DateTime.Parse(lDate).ToShortDateString()) < DateTime.Parse(DateTime.Parse(RangeDate).ToShortDateString()))
                            {
                                NewDates.Add(lDate);
                            }

                            break;
                        }
                    case Range.neq:
                        {
                            if (DateTime.Parse(DateTime.Parse(lDate).ToShortDateString()) != DateTime.Parse(DateTime.Parse(RangeDate).ToShortDateString()))
                            {
                                NewDates.Add(lDate);
                            }
                            break;
                        }
                }
            }

            // The kept dates are joined again with '#'. Their original text is kept, not
            // reformatted.
            RegularBooking.IntervallDate = string.Empty;
            NewDates.ForEach(lDate => RegularBooking.IntervallDate += lDate + "#");
            // Removes the trailing '#'. If no date is kept, IntervallDate is an empty string.
            if (RegularBooking.IntervallDate.Length > 0)
            {
                RegularBooking.IntervallDate = RegularBooking.IntervallDate.Substring(0, RegularBooking.IntervallDate.Length - 1);
            }

            return RegularBooking;
        }
        /// <summary>
        /// Deletes the stored future bookings and link rows of the given templates. FromToday true
        /// removes dates after today. False removes dates from the first day of next month.
        /// Failures are reported to the global handler and return false, and CheckAndWriteRegular
        /// continues either way.
        /// </summary>
        private bool RemoveFutureRegularBookings(List<Finanzmanager.Model.RegularBooking> RegularBookings, bool FromToday)
        {
            try
            {
                // An empty or null list returns early, because the ID clause below would otherwise
                // be just " AND".
                if ((RegularBookings == null || RegularBookings.Count <= 0))
                {
                    return true; // Nothing to do!
                }

                // For example, templates 3 and 8 give " AND (RegularBookingID='3' OR
                // RegularBookingID='8')" once the last " OR " has been cut.
                string idSql = " AND (";
                RegularBookings.ForEach(lRegularBooking => idSql += $"RegularBookingID='{lRegularBooking.ID}' OR ");
                idSql = idSql.Substring(0, idSql.Length - 4) + ")";

                // Strictly after today: today's bookings stay.
                string dateSql = $"date(#DATECOLUMN#) > date('{Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(DateTime.Now)}')";
                // For example, with now on 10 May 2024 the cut-off becomes the first of the next
                // month, 1 June 2024 inclusive, so all of May stays.
                if (FromToday == false)
                {
                    dateSql = $"date(#DATECOLUMN#) >= date('{Finanzmanager.DataAccess.Controller.ControllerBase.GetDateForSql(new DateTime(DateTime.Now.AddMonths(1).Year, DateTime.Now.AddMonths(1).Month, 1))}')";
                }

                return RemoveBookingsAndRegluarBookingBookings(dateSql + idSql, "#DATECOLUMN#");
            }
            catch (Exception e)
            {
                App.GlobalExceptionHandler(Common.CreateNewException("Function [RemoveFutureRegularBookings]", e), true);
                return false;
            }
        }
        /// <summary>
        /// Shows the range dialog and returns the chosen range with a payload. CustomDate returns
        /// the picked date. Any other range returns the range itself as the payload. Cancel, a
        /// closed window, or a custom date that was not confirmed returns (null, null).
        /// </summary>
        private (Finanzmanager.Enums.IntervallChangeRange?, object) MsgBoxRegularRange(bool OnlySaveAvailable)
        {
            // Set only by the date dialog below and read after the range dialog closes.
            DateTime? customDate = null;
            // This callback is the CustomDate button's command and opens a date picker. customDate
            // is filled only when the picker returns true.
            Action<object> callback = (Parameter) =>
            {
                ViewModel.Window.SelectDate SDT = IUContainer.Resolve<ViewModel.Window.SelectDate>(new ParameterOverride("name", lng.GetValue("Global", "TxtSelectDate", "SelectDate")));
                SDT.Caption = lng.GetValue("ManageCurrent", "TxtCustomDateCaption", "CustomDateCaption");
                IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(SDT);
                // A null result from the picker, for example a closed window, leaves customDate
                // null.
                if (SDT.ViewDialogResult != null)
                {
                    if ((bool)SDT.ViewDialogResult == true)
                    {
                        customDate = SDT.SelectedDate;
                    }
                }
            };

            ViewModel.Window.MultipleChoiceBox MCE = IUContainer.Resolve<ViewModel.Window.MultipleChoiceBox>(new ParameterOverride("name", lng.GetValue("ManageCurrent", "Title", "Zeitraum festlegen")));
            // The "only save" button and its question text are added only when the start date is
            // unchanged.
            if (OnlySaveAvailable == true)
            {
                MCE.Buttons.Add(new List<MultipleChoiceButton>() { new MultipleChoiceButton(Enums.IntervallChangeRange.OnlySave, lng.GetValue("ManageCurrent", "BtnOnlySave", "Nur Speichern")) { Margin = new System.Windows.Thickness(5, 2, 5, 2), MinHeight = 30 } });
                MCE.Question = lng.GetValue("ManageCurrent", "Question2", "Sie ändern einen wiederkehrenden Eintrag. Für welchen Zeitraum sollen diese Änderungen übernommen werden?");
            }
            else
            {
                MCE.Question = lng.GetValue("ManageCurrent", "Question1", "Sie ändern einen wiederkehrenden Eintrag. Für welchen Zeitraum sollen diese Änderungen übernommen werden?");
            }
            // The buttons are added as lists, one list per call. The tags are enum values, which
            // the checks below test by type.
            MCE.Buttons.Add(new List<MultipleChoiceButton>() { new MultipleChoiceButton(Enums.IntervallChangeRange.CustomDate, lng.GetValue("ManageCurrent", "BtnCustomDate", "BtnCustomDate")) { Margin = new System.Windows.Thickness(5, 2, 5, 2), MinHeight = 30, IndividualCommand = callback } });
            MCE.Buttons.Add(new List<MultipleChoiceButton>() { new MultipleChoiceButton(Enums.IntervallChangeRange.ForAll, lng.GetValue("ManageCurrent", "BtnAll", "Für den gesamten Zeitraum")) { Margin = new System.Windows.Thickness(5, 2, 5, 2), MinHeight = 30 } });
            MCE.Buttons.Add(new List<MultipleChoiceButton>() { new MultipleChoiceButton(Enums.IntervallChangeRange.TodayToPast, lng.GetValue("ManageCurrent", "BtnPastToToday", "Vergangenheit bis Heute")) { Margin = new System.Windows.Thickness(5, 2, 0, 2), MinHeight = 30 }, new MultipleChoiceButton(Enums.IntervallChangeRange.Today, lng.GetValue("ManageCurrent", "BtnToday", "nur für Heute")) { Margin = new System.Windows.Thickness(5, 2, 0, 2), MinHeight = 30 }, new MultipleChoiceButton(Enums.IntervallChangeRange.TodayForFuture, lng.GetValue("ManageCurrent", "BtnTodayToFuture", "ab Heute für die Zukunft")) { Margin = new System.Windows.Thickness(5, 2, 5, 2), MinHeight = 30 } });
            MCE.Buttons.Add(new List<MultipleChoiceButton>() { new MultipleChoiceButton(Enums.WindowResults.Cancel, lng.GetValue("Global", "BtnCancel", "Abbrechen")) { MinWidth = 135, Margin = new System.Windows.Thickness(5, 2, 5, 2), MinHeight = 30 } });
            MCE.ButtonOrientation = System.Windows.Controls.Orientation.Horizontal;
            IUContainer.Resolve<Classes.Helper.View.WindowController>().ShowDialog(MCE);

            // Goes on only when some button was chosen and that button was not the Cancel tag.
            if (MCE.ChoosedButtonTag != null && (MCE.ChoosedButtonTag is Enums.WindowResults == false || (Enums.WindowResults)MCE.ChoosedButtonTag != Enums.WindowResults.Cancel))
            {
                // Tags of any other type fall through to (null, null).
                if (MCE.ChoosedButtonTag is Enums.IntervallChangeRange)
                {
                    if ((Enums.IntervallChangeRange)MCE.ChoosedButtonTag == Enums.IntervallChangeRange.CustomDate)
                    {
                        // If CustomDate was clicked but no date was confirmed, the result is
                        // (null, null), and callers treat it as a cancel.
                        if (customDate != null)
                        {
                            return (Finanzmanager.Enums.IntervallChangeRange.CustomDate, customDate.Value);
                        }
                    }
                    else
                    {
                        // The second element is the range itself, boxed. Callers read the second
                        // element only for CustomDate.
                        return ((Enums.IntervallChangeRange?)MCE.ChoosedButtonTag, (Enums.IntervallChangeRange)MCE.ChoosedButtonTag);
                    }
                }
            }

            // Any null result makes CompareTwoRegular and ChangeIntervalType return false without
            // changes.
            return (null, null);
        }
        /// <summary>
        /// Compares only the calendar days of the two start dates.
        /// </summary>
        private bool WasStartDateChanged(Model.RegularBooking Original, Model.RegularBooking Edit)
        {
            // A null argument counts as unchanged, which makes CompareTwoRegular offer the "only
            // save" choice.
            if (Original == null || Edit == null)
            {
                return false;
            }

            return DateTime.Compare(Original.StartDate.Date, Edit.StartDate.Date) != 0;
        }
        /// <summary>
        /// Comparison modes for EditRangeOfRegular. Each is applied as "entry date &lt;op&gt; range
        /// date".
        /// </summary>
        private enum Range : int
        {
            gte = 0,
            eq = 1,
            lte = 2,
            gt = 3,
            lt = 4,
            neq = 5
        }
        /// <summary>
        /// Same calendar day, ignoring the time of day and the DateTime kind.
        /// </summary>
        private bool SameDate(DateTime date1, DateTime date2)
        {
            return date1.Year.Equals(date2.Year) && date1.Month.Equals(date2.Month) && date1.Day.Equals(date2.Day);
        }

        #endregion

        #region IDisposable Support
        private bool disposedValue = false; // Dient zur Erkennung redundanter Aufrufe.

        /// <summary>
        /// Only records that disposal happened. This class holds no disposable resources of its
        /// own, and the injected container is not disposed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposedValue)
            {
                disposedValue = true;
            }
        }

        // Dieser Code wird hinzugefügt, um das Dispose-Muster richtig zu implementieren.
        public void Dispose()
        {
            // Ändern Sie diesen Code nicht. Fügen Sie Bereinigungscode in Dispose(bool disposing) weiter oben ein.
            Dispose(true);
            // This class has no finalizer, so this call matters only for a derived type that adds
            // one.
            GC.SuppressFinalize(this);
        }
        #endregion
    }
}
