/*
 * A collection of FMXColumn objects keyed by FMXColumn.Key, so it holds at most one column per
 * key. A later column with the same key is refused, and GetOrAdd hands back the one already
 * stored, so callers share one instance per key.
 */
using System.Collections;
using System.Collections.Generic;

namespace Brimeto.Ag.FarmModel.FMX
{
    public class FMXColumnSet : ICollection<FMXColumn>, IEnumerable<FMXColumn>, IEnumerable
    {
        private Dictionary<string, FMXColumn> _values = new Dictionary<string, FMXColumn>();

        public bool TryGetValue(string key, out FMXColumn value)
        {
            return this._values.TryGetValue(key, out value);
        }

        /// <summary>
        /// Returns the stored column when the key is present and discards the argument, so callers
        /// must use the returned instance.
        /// </summary>
        public FMXColumn GetOrAdd(FMXColumn column)
        {
            FMXColumn fmxColumn;
            if (this.TryGetValue(column.Key, out fmxColumn))
                return fmxColumn;
            this.Add(column);
            return column;
        }

        /// <summary>
        /// A duplicate key returns false and keeps the first column in place rather than throwing.
        /// </summary>
        public bool Add(FMXColumn column)
        {
            if (this.Contains(column))
                return false;
            this._values.Add(column.Key, column);
            return true;
        }

        void ICollection<FMXColumn>.Add(FMXColumn item) => this.Add(item);

        public void Clear()
        {
            this._values.Clear();
        }

        public bool Contains(string key) => this._values.ContainsKey(key);

        public bool Contains(FMXColumn item) => this.Contains(item.Key);

        public void CopyTo(FMXColumn[] array, int arrayIndex)
        {
            this._values.Values.CopyTo(array, arrayIndex);
        }

        public int Count => this._values.Count;   

        public bool IsReadOnly => false;

        /// <summary>
        /// Removal goes by key, so a different instance with the same key also removes the stored
        /// column.
        /// </summary>
        public bool Remove(FMXColumn item) => this._values.Remove(item.Key);

        public IEnumerator<FMXColumn> GetEnumerator()
        {
            return (IEnumerator<FMXColumn>)this._values.Values.GetEnumerator();
        }

        IEnumerator IEnumerable.GetEnumerator() => (IEnumerator)this._values.Values.GetEnumerator();
    }
}
