using Finanzmanager.Model;
using System;
using System.Collections.Generic;
using System.ComponentModel;

namespace Finanzmanager.Classes.Functions.Comparer
{
    /// <summary>
    ///     Vergleicht <see cref="Booking"/> Objekte
    /// </summary>
    public class ICBooking : IComparer<Booking>
    {
        /// <summary>
        ///     Richtung der Sortierung
        /// </summary>
        public ListSortDirection Direction { get; set; }

        /// <summary>
        ///     <see cref="Booking"/> welche sortiert werden soll
        /// </summary>
        public enum SortedBy
        {
            /// <summary>
            /// Only members with their own case in Compare change the sort key; any other member,
            /// such as Date, orders by Date.
            /// </summary>
            ID,
            Kind,
            Amount,
            Date,
            Category,
            Monat,
            Jahr,
            Notice,
            Type,
            Purpose,
        }

        /// <summary>
        /// Vergleicht <see cref="Booking"/> Objekte.
        /// Ist beim Sortieren nach Kategorie eine Kategorie <i>null</i>, wird <i>0</i> zurück gegeben
        /// </summary>
        /// <param name="x">Erste Buchung</param>
        /// <param name="y">Zweite Buchung</param>
        /// <returns>
        ///     (0) = Gleich
        ///     (-1) = Nach oben
        ///     (+1) = Nach unten
        /// </returns>
        public int Compare(Booking x, Booking y)
        {
            decimal DezX;
            int IntX;

            // Direction defaults to Ascending, the first ListSortDirection value, and SortBy
            // defaults to Date. Descending negates the ascending result, so ties stay 0.
            switch (this.SortBy)
            {
                // Kind, Notice and Purpose must be non-null on both bookings. ToLower makes these
                // orders ignore case, so "Miete" and "miete" tie.
                case SortedBy.Kind:
                    if (Direction == ListSortDirection.Descending)
                        return -string.Compare(x.Kind.ToLower(), y.Kind.ToLower());
                    else
                        return string.Compare(x.Kind.ToLower(), y.Kind.ToLower());
                case SortedBy.Amount:
                    if (Direction == ListSortDirection.Descending)
                    {
                        DezX = x.Amount;
                        return -DezX.CompareTo(y.Amount);
                    }
                    else
                    {
                        DezX = x.Amount;
                        return DezX.CompareTo(y.Amount);
                    }
                case SortedBy.ID:
                    if (Direction == ListSortDirection.Descending)
                    {
                        IntX = x.ID;
                        return -IntX.CompareTo(y.ID);
                    }
                    else
                    {
                        IntX = x.ID;
                        return IntX.CompareTo(y.ID);
                    }
                // If either booking has no category, the pair counts as equal in both directions.
                // Such bookings then tie with every other booking, so their place after a sort
                // does not follow the category name.
                case SortedBy.Category:
                    if (x.Category != null && y.Category != null)
                    {
                        if (Direction == ListSortDirection.Descending)
                            return -x.Category.Name.ToLower().CompareTo(y.Category.Name.ToLower());
                        else
                            return x.Category.Name.ToLower().CompareTo(y.Category.Name.ToLower());
                    }

                    return 0;
                // Monat and Jahr compare only Month or only Year. Under Monat, March 2020 and
                // March 2021 tie with 0.
                case SortedBy.Monat:
                    if (Direction == ListSortDirection.Descending)
                    {
                        byte ByteX = x.Month;
                        return -ByteX.CompareTo(y.Month);
                    }
                    else
                    {
                        byte ByteX = x.Month;
                        return ByteX.CompareTo(y.Month);
                    }
                case SortedBy.Jahr:
                    if (Direction == ListSortDirection.Descending)
                    {
                        IntX = x.Year;
                        return -IntX.CompareTo(y.Year);
                    }
                    else
                    {
                        IntX = x.Year;
                        return IntX.CompareTo(y.Year);
                    }
                case SortedBy.Notice:
                    if (Direction == ListSortDirection.Descending)
                        return -x.Notice.ToLower().CompareTo(y.Notice.ToLower());
                    else
                        return x.Notice.ToLower().CompareTo(y.Notice.ToLower());
                case SortedBy.Purpose:
                    if (Direction == ListSortDirection.Descending)
                        return -x.Purpose.ToLower().CompareTo(y.Purpose.ToLower());
                    else
                        return x.Purpose.ToLower().CompareTo(y.Purpose.ToLower());
                // Date and any member without its own case arrive here.
                default:
                    if (Direction == ListSortDirection.Descending)
                        return -(x.Date).CompareTo(y.Date);
                    else
                        return (x.Date).CompareTo(y.Date);
            }
        }

        /// <summary>
        ///     Was soll sortiert werden
        /// </summary>
        public SortedBy SortBy { get; set; } = SortedBy.Date;
    }

    /// <summary>
    ///     Vergleicht <see cref="Category"/> Objekte
    /// </summary>
    public class ICCategory : IComparer<Category>
    {
        /// <summary>
        ///     Richtung der Sortierung
        /// </summary>
        public ListSortDirection Direction { get; set; }

        /// <summary>
        ///     <see cref="Category"/> welche sortiert werden soll
        /// </summary>
        public enum SortedBy
        {
            Id,
            Name,
            Owner,
        }

        /// <summary>
        /// Vergleicht <see cref="Category"/> Objekte.
        /// </summary>
        /// <param name="x">Erste Category</param>
        /// <param name="y">Zweite Category</param>
        /// <returns>
        ///     (0) = Gleich
        ///     (-1) = Nach oben
        ///     (+1) = Nach unten
        /// </returns>
        public int Compare(Category x, Category y)
        {
            // Each comparison also sorts x's children by name, ascending, but never y's. The
            // nested comparer does the same for each child it receives as x. A category that only
            // ever arrives as y keeps its child order.
            if (x.Children.Count > 1)
                x.Children.Sort(new ICCategory() { SortBy = SortedBy.Name });

            // Owner and Id both order by ID. Names use culture-sensitive string.Compare, which is
            // case-sensitive here, and a null name orders before any text.
            if (SortBy == SortedBy.Name)
            {
                if (Direction == ListSortDirection.Descending)
                    return -string.Compare(x.Name, y.Name);
                else
                    return string.Compare(x.Name, y.Name);
            }
            else
            {
                if (Direction == ListSortDirection.Descending)
                    return -(x.ID).CompareTo(y.ID);
                else
                    return (x.ID).CompareTo(y.ID);
            }
        }

        /// <summary>
        ///     Was soll sortiert werden
        /// </summary>
        public SortedBy SortBy { get; set; } = SortedBy.Name;
    }

    /// <summary>
    ///     Vergleicht <see cref="CategoryBase"/> Objekte
    /// </summary>
    public class ICCategoryBase : IComparer<CategoryBase>
    {
        /// <summary>
        ///     Richtung der Sortierung
        /// </summary>
        public ListSortDirection Direction { get; set; }

        /// <summary>
        ///     <see cref="CategoryBase"/> welche sortiert werden soll
        /// </summary>
        public enum SortedBy
        {
            Id,
            Name,
            Owner,
        }

        /// <summary>
        /// Vergleicht <see cref="CategoryBase"/> Objekte.
        /// </summary>
        /// <param name="x">Erste Category</param>
        /// <param name="y">Zweite Category</param>
        /// <returns>
        ///     (0) = Gleich
        ///     (-1) = Nach oben
        ///     (+1) = Nach unten
        /// </returns>
        public int Compare(CategoryBase x, CategoryBase y)
        {
            // This has the same side effect as ICCategory: x's children are sorted by name
            // ascending, and y's are left as they are.
            if (x.Children.Count > 1)
                x.Children.Sort(new ICCategoryBase() { SortBy = SortedBy.Name });

            // Owner and Id both order by ID. A null name orders first.
            if (SortBy == SortedBy.Name)
            {
                if (Direction == ListSortDirection.Descending)
                    return -string.Compare(x.Name, y.Name);
                else
                    return string.Compare(x.Name, y.Name);
            }
            else
            {
                if (Direction == ListSortDirection.Descending)
                    return -(x.ID).CompareTo(y.ID);
                else
                    return (x.ID).CompareTo(y.ID);
            }
        }

        /// <summary>
        ///     Was soll sortiert werden
        /// </summary>
        public SortedBy SortBy { get; set; } = SortedBy.Name;
    }

    /// <summary>
    ///     Vergleicht <typeparam name="T"/> Objekte
    /// </summary>
    public class ICComparison<T> : IComparer<T>
    {
        private readonly Comparison<T> Comparison;

        /// <summary>
        ///     Vergleicht <typeparam name="T"/> Objekte
        /// </summary>
        /// <param name="comparison">Zu vergleichen</param>
        public ICComparison(Comparison<T> comparison)
        {
            this.Comparison = comparison;
        }

        /// <summary>
        /// Vergleicht <typeparam name="T"/> Objekte.
        /// Gibt <code>0</code> wenn comparison null ist
        /// </summary>
        /// <param name="x">erste <typeparam name="T"/></param>
        /// <param name="y">zweite <typeparam name="T"/></param>
        /// <returns>
        ///     (0) = Gleich
        ///     (-1) = Nach oben
        ///     (+1) = Nach unten
        /// </returns>
        public int Compare(T x, T y)
        {
            // A null comparison counts every pair as equal, so ICMultiComparer falls through to
            // its next comparer. (int)Math.Truncate(decimal.Zero) is 0.
            if (Comparison == null)
                return (int)Math.Truncate(decimal.Zero);

            return Comparison(x, y);
        }
    }

    /// <summary>
    ///     Vergleicht mehrere <typeparam name="T"/> Objekte
    /// </summary>
    public class ICMultiComparer<T> : IComparer<T>
    {
        /// <summary>
        /// Comparers run in array order and the first non-zero result decides. Example with [by
        /// Year, by Month] on 2021/3 and 2021/5: Year gives 0, Month gives -1, so the result is -1.
        /// </summary>
        private readonly IComparer<T>[] Comparer;

        /// <summary>
        ///     Vergleicht mehrere <typeparam name="T"/> Objekte
        /// </summary>
        /// <param name="comparer">Zu vergleichende Objekte</param>
        public ICMultiComparer(params Comparison<T>[] comparer)
            : this(new List<Comparison<T>>(comparer).ConvertAll((Comparison<T> c) => new ICComparison<T>(c)).ToArray())
        {
        }

        /// <summary>
        ///     Vergleicht mehrere <typeparam name="T"/> Objekte
        /// </summary>
        /// <param name="comparer">Zu vergleichende Objekte</param>
        public ICMultiComparer(params IComparer<T>[] comparer)
        {
            // A null array becomes empty, and Compare then returns 0 for every pair. The
            // Comparison overload hands its array to List, which throws ArgumentNullException on
            // null.
            this.Comparer = comparer ?? new IComparer<T>[0];
        }

        /// <summary>
        /// Vergleicht mehrere <typeparam name="T"/>
        /// </summary>
        /// <param name="x">erste <typeparam name="T"/></param>
        /// <param name="y">zweite <typeparam name="T"/></param>
        /// <returns>
        ///     (0) = Gleich
        ///     (-1) = Nach oben
        ///     (+1) = Nach unten
        /// </returns>
        public int Compare(T x, T y)
        {
            var result = (int)Math.Truncate(decimal.Zero);
            // The loop stops at the first non-zero result. Null entries count as 0 and pass on to
            // the next comparer.
            for (int i = (int)Math.Truncate(decimal.Zero); i < this.Comparer.Length && result == 0; i++)
                result = this.Comparer[i] == null ? (int)Math.Truncate(decimal.Zero) : this.Comparer[i].Compare(x, y);

            return result;
        }
    }

    /// <summary>
    ///     Vergleicht string Datum
    /// </summary>
    public class ICDateString : IComparer<string>
    {
        /// <summary>
        ///     Sortier Richtung
        /// </summary>
        public ListSortDirection SortDirection { get; set; } = ListSortDirection.Descending;

        /// <summary>
        /// Vergleicht string Datum
        /// </summary>
        /// <param name="x">Fist</param>
        /// <param name="y">sec</param>
        /// <returns>
        ///     (0) = Gleich
        ///     (-1) = Nach oben
        ///     (+1) = Nach unten
        /// </returns>
        public int Compare(string x, string y)
        {
            // Both strings go through DateTime.Parse with the current culture, so each must be a
            // readable date; null or unparseable text throws. The default here is Descending,
            // newest first.
            if (this.SortDirection == ListSortDirection.Descending)
                return -DateTime.Compare(DateTime.Parse(x), DateTime.Parse(y));
            else
                return DateTime.Compare(DateTime.Parse(x), DateTime.Parse(y));
        }
    }

    /// <summary>
    ///     Vergleicht Eine <see cref="string"/>/<see cref="string"/>List
    /// </summary>
    public class ICString : IComparer<string>
    {
        /// <summary>
        ///     Richtung der Sortierung
        /// </summary>
        public ListSortDirection Direction { get; set; }

        /// <summary>
        /// Vergleicht <see cref="string"/> Objekte.
        /// </summary>
        /// <param name="x">Erster string</param>
        /// <param name="y">Zweiter string</param>
        /// <returns>
        ///     (0) = Gleich
        ///     (-1) = Nach oben
        ///     (+1) = Nach unten
        /// </returns>
        public int Compare(string x, string y)
        {
            // Null and empty both become "", so they tie with each other and sort before any
            // non-empty text. This comparison is culture-sensitive and case-sensitive.
            x = string.IsNullOrEmpty(x) ? "" : x;
            y = string.IsNullOrEmpty(y) ? "" : y;

            // Direction defaults to Ascending, unlike ICDateString and ICStringIgnoreCase.
            if (Direction == ListSortDirection.Descending)
                return -x.CompareTo(y);
            else
                return x.CompareTo(y);
        }
    }

    /// <summary>
    ///     Vergleicht eine String/String Liste, Ignoriert Groß Kleinschreibung
    /// </summary>
    public class ICStringIgnoreCase : IComparer<string>
    {
        /// <summary>
        ///     Sortier Richtung
        /// </summary>
        public ListSortDirection SortDirection { get; set; } = ListSortDirection.Descending;

        /// <summary>
        /// Vergleicht eine String/String Liste, Ignoriert Groß Kleinschreibung
        /// </summary>
        /// <param name="x">Fist</param>
        /// <param name="y">sec</param>
        /// <returns>
        ///     (0) = Gleich
        ///     (-1) = Nach oben
        ///     (+1) = Nach unten
        /// </returns>
        public int Compare(string x, string y)
        {
            // Both sides are lower-cased and trimmed first, so " Miete" and "miete" tie. Null
            // input throws. The default direction is Descending.
            if (this.SortDirection == ListSortDirection.Descending)
                return -string.Compare(x.ToLower().Trim(), y.ToLower().Trim());
            else
                return string.Compare(x.ToLower().Trim(), y.ToLower().Trim());
        }
    }

    /// <summary>
    ///     Vergleicht String/String list, Ignoriert Groß Kleinschrift
    /// </summary>
    public class IEStringIgnoreCase : IEqualityComparer<string>
    {
        /// <summary>
        ///     Vergleicht String/String list, Ignoriert Groß Kleinschrift
        /// </summary>
        /// <param name="x">Eisn</param>
        /// <param name="y">Zwei</param>
        /// <returns>True wenn gleich; fasle wenn nicht</returns>
        public bool Equals(string x, string y)
        {
            // Equals and GetHashCode must normalise the same way (ToLower, then Trim) so that
            // strings equal here also hash alike, as HashSet and Dictionary require. Null throws
            // in both.
            return string.Equals(x.ToLower().Trim(), y.ToLower().Trim());
        }

        /// <summary>
        ///     Erstellt einen Herswert
        /// </summary>
        /// <param name="obj">Werte</param>
        /// <returns>Int von heh hash</returns>
        public int GetHashCode(string obj)
        {
            return obj.ToLower().Trim().GetHashCode();
        }
    }
}
