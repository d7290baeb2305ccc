/*
 * Extension that runs an action on each element of any sequence in enumeration order, passing each
 * value through object before the action gets it.
 */
using System.Collections.Generic;

namespace Finanzmanager
{
    public static class ObservableCollectionForEach
    {
        public static void ForEach<T>(this IEnumerable<T> enumerable, System.Action<T> action)
        {
            foreach (var value in enumerable)
            {
                object temp = value;
                action((T)temp);
            }
        }
    }
}
