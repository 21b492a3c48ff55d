// Stand-in for Loyc.Essentials (Loyc, Loyc.Collections): the two list extension methods the station calls.
using System.Collections.Generic;

namespace Loyc.Collections.MutableListExtensionMethods
{
    public static class ICollectionExt
    {
        public static void AddRange<T>(this ICollection<T> list, IEnumerable<T> items)
        {
            foreach (var item in items)
                list.Add(item);
        }
    }

    public static class LinqToLists
    {
        /// <summary>The last item of the list, or defaultValue when it is empty.</summary>
        public static T LastOrDefault<T>(this IList<T> list, T defaultValue) =>
            list.Count == 0 ? defaultValue : list[list.Count - 1];
    }
}
