/*
 * Extension that swaps the first list element equal to a given object for that object at the same
 * index. A null or empty list, a wrong type or no match returns false.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;

namespace Finanzmanager
{
    public static class CollectionReplaceItem
    {
        public static bool ReplaceItem<t>(this IList<t> enumerable, Object Item)
        {
            if (enumerable == null || enumerable.Count() <= 0)
            {
                return false;
            }

            if (!(Item is t))
            {
                return false;
            };
            int index = enumerable.IndexOf((t)Item);
            if (index < 0)
            {
                return false;
            }
            // Remove drops the same first match that IndexOf found, so Insert puts the object back
            // at that position.
            enumerable.Remove((t)Item);
            enumerable.Insert(index, (t)Item);
            return true;
        }
    }
}
