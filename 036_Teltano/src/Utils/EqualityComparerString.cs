/*
 * Lets a list of strings act as a composite key for grouping. GroupKey upper-cases each column
 * with the invariant culture, and KeyComparer matches columns position by position, ignoring case.
 */
using System;
using System.Collections.Generic;

namespace Teltano.Utils
{
    public class EqualityComparerString   {
        public class GroupKey
        {
            public List<string> Columns { get; } = new List<string>();

            public GroupKey(params string[] columns)
            {
                foreach (string column in columns)
                {
                    Columns.Add(column.ToUpperInvariant());
                }
            }
        }

        public class KeyComparer : IEqualityComparer<GroupKey>
        {
            bool IEqualityComparer<GroupKey>.Equals(GroupKey x, GroupKey y)
            {
                // Walks only x's columns, so a y with fewer columns makes the indexer throw and
                // extra columns in y are ignored.
                for (int i = 0; i < x.Columns.Count; i++)
                {
                    if (!x.Columns[i].Equals(y.Columns[i], StringComparison.OrdinalIgnoreCase))
                        return false;
                }

                return true;
            }

            int IEqualityComparer<GroupKey>.GetHashCode(GroupKey obj)
            {
                unchecked
                {
                    // Reads the first column, so a key needs at least one; each later column's
                    // hash is folded in by multiplying by 397 and XOR-ing.
                    int hash = obj.Columns[0].GetHashCode();

                    for (int i = 1; i < obj.Columns.Count; i++)
                    {
                        string field = obj.Columns[i];
                        hash = (hash * 397) ^ (field != null ? field.GetHashCode() : 0);
                    }
                    return hash;
                }
            }
        }
    }
}
