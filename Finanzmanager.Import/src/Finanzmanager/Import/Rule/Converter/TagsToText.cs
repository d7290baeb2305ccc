/*
 * Bridges a tag list and editable text. Convert joins each tag's string form with ", ", and
 * ConvertBack splits on commas, trims, and drops empty pieces.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Windows.Data;

namespace Finanzmanager.Import.Rule.Converter
{
    /// <summary>
    /// Tags (List&lt;object&gt;) as comma separated text and back; empty text gives no tags (null).
    /// </summary>
    public class TagsToText : IValueConverter
    {
        public object Convert (object value, Type targetType, object parameter, CultureInfo culture)
        {
            var lTags = value as List<object>;
            // Only a List<object> is joined. Any other value, even a List<string>, shows as empty
            // text.
            return lTags == null ? string.Empty : string.Join (", ", lTags);
        }

        public object ConvertBack (object value, Type targetType, object parameter, CultureInfo culture)
        {
            // For example, " a, ,b," becomes ["a", "b"], because blank pieces are dropped after
            // trimming.
            var lTags = (value as string ?? string.Empty).Split (',').Select (lTag => lTag.Trim ()).Where (lTag => lTag.Length > 0).Cast<object> ().ToList ();
            return lTags.Count > 0 ? lTags : null;
        }
    }
}
