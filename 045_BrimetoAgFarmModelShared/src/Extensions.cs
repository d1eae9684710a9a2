/*
 * Small stateless helpers used across the shared farm model. They cut strings to a length, look up
 * or create entries in dictionaries and collections, merge dictionaries, and floor a time span to
 * whole minute steps. Each method works only on its arguments and on the collection it is given.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace Brimeto.Ag.FarmModel.Shared
{
    /// <summary>
    /// Collection of generic extensions
    /// </summary>
    public static class Extensions
    {
        #region String extensions

        public static string Truncate(this string value, int maxLength)
        {
            // Null and empty input come back unchanged; otherwise at most the first maxLength
            // characters are kept.
            if (string.IsNullOrEmpty(value)) return value;
            return value.Length <= maxLength ? value : value.Substring(0, maxLength);
        }

        #endregion

        #region IDictionary extensions

        /// <summary>
        /// The constructor runs only on a miss and receives the key, so a value such as a new list
        /// for key 7 is built once and stored, and later calls with 7 return that same instance.
        /// </summary>
        public static TValue GetOrAdd<TKey, TValue>(this IDictionary<TKey, TValue> dictionary, TKey key, Func<TKey, TValue> constructor)
        {
            TValue value;
            if (dictionary.TryGetValue(key, out value))
                return value;

            value = constructor(key);
            dictionary.Add(key, value);

            return value;
        }

        #endregion

        #region ICollection extensions

        public static T GetOrAdd<T>(this ICollection<T> collection, T obj) where T : class
        {
            // The search is linear and uses obj.Equals, so obj must not be null. When an equal
            // element is already present it is returned instead of obj, which lets callers share
            // one instance.
            var obj2 = collection.FirstOrDefault(obj.Equals);
            if (obj2 != null)
                return obj2;

            collection.Add(obj);

            return obj;
        }

        #endregion

        #region Dictionary<Key,Value> extensions

        public static void AddRange<T, U>(this IDictionary<T, U> collection, IDictionary<T, U> objs, bool ignoreDuplicates = true)
        {
            foreach (var pair in objs)
            {
                // The first value for a key wins. With ignoreDuplicates false, the exception
                // leaves every pair added before it in place.
                if (!collection.ContainsKey(pair.Key))
                    collection.Add(pair.Key, pair.Value);
                else if (!ignoreDuplicates)
                    throw new ArgumentException("An element with the same key already exists.");

                // otherwise ignore duplicates
            }
        }

        #endregion

        #region TimeSpan extension

        public static TimeSpan RoundTo(this TimeSpan timeSpan, int n)
        {
            // Floors to a multiple of n minutes: 37 minutes with n of 15 gives Math.Floor(2.47) =
            // 2 steps, which is 30 minutes.
            return TimeSpan.FromMinutes(n*Math.Floor(timeSpan.TotalMinutes/n));
        }

        public static string Left(this string str, int count)
        {
            var s = str;
            if (s.Length > count)
                s = s.Substring(0, count);
            return s;
        }

        public static string SubstringOrGet(this string str, int start, int length)
        {
            if (str == null)
                return null;
            // Example of the cutting branch: "abcdef" with start 2 and length 3 gives "cde".
            if (str.Substring(start).Length > length)
                str = str.Substring(start, length);
            return str;
        }

        #endregion
    }
}
