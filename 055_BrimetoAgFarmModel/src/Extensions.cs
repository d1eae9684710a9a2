using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;

namespace Brimeto.Ag.FarmModel.Extensions
{
    public static class PropertyExtensions
    {
        /// <summary>
        /// The value under key as T (converted when it is another number or text type);
        /// defaultValue when missing, null or not convertible.
        /// </summary>
        public static T GetValue<T>(this IDictionary<string, object> properties, string key, T defaultValue = default(T))
        {
            T value;
            return properties.TryGetValue(key, out value) ? value : defaultValue;
        }

        public static bool TryGetValue<T>(this IDictionary<string, object> properties, string key, out T value)
        {
            value = default(T);
            object obj;
            if (properties == null || !properties.TryGetValue(key, out obj) || obj == null)
                return false;
            if (obj is T)
            {
                value = (T)obj;
                return true;
            }
            try
            {
                var type = Nullable.GetUnderlyingType(typeof(T)) ?? typeof(T);
                value = (T)Convert.ChangeType(obj, type, CultureInfo.InvariantCulture);
                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }
    }

    public static class SummaryExtensions
    {
        /// <summary>
        /// The summary's products chosen by filter: CoverageMaterials gives those applied in some
        /// session of a task.
        /// </summary>
        public static IEnumerable<Product> Products(this Summary summary, ProductFilter filter)
        {
            var used = new HashSet<Product>(summary.Tasks.SelectMany(t => t.Sessions).SelectMany(s => s.Products)
                                                 .Select(u => u.Product).Where(p => p != null));
            return summary.Products.Where(used.Contains);
        }
    }

    /// <summary>
    /// A dictionary whose Dispose disposes, for each entry, the object the given function picks
    /// from it.
    /// </summary>
    public class DisposableDictionary<TKey, TValue> : Dictionary<TKey, TValue>, IDisposable
    {
        private readonly Func<KeyValuePair<TKey, TValue>, IDisposable> _selector;

        public DisposableDictionary(Func<KeyValuePair<TKey, TValue>, IDisposable> selector)
        {
            _selector = selector;
        }

        public void Dispose()
        {
            foreach (var pair in this)
                _selector(pair)?.Dispose();
        }
    }
}
