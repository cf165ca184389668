// Stand-in for the maker's Zenvitor.Infrastructure.Extension library: sequence helpers (ForEach,
// Distinct by a key, fixed-size groups).
using System;
using System.Collections.Generic;
using System.Linq;

namespace Zenvitor.Infrastructure.Extension
{
    public static class EnumerableExtension
    {
        public static void ForEach<T>(this IEnumerable<T> source, Action<T> action)
        {
            foreach (var item in source)
                action(item);
        }

        /// <summary>The first item of each key, in order.</summary>
        public static IEnumerable<T> Distinct<T, TKey>(this IEnumerable<T> source, Func<T, TKey> keySelector, IEqualityComparer<TKey> comparer)
        {
            var seen = new HashSet<TKey>(comparer ?? EqualityComparer<TKey>.Default);
            return source.Where(item => seen.Add(keySelector(item)));
        }

        /// <summary>Consecutive groups of <paramref name="count"/> items; the last may be shorter.</summary>
        public static IEnumerable<T[]> GroupEvery<T>(this IEnumerable<T> source, int count)
        {
            var group = new List<T>(count);
            foreach (var item in source)
            {
                group.Add(item);
                if (group.Count == count)
                {
                    yield return group.ToArray();
                    group.Clear();
                }
            }
            if (group.Count > 0)
                yield return group.ToArray();
        }
    }
}
