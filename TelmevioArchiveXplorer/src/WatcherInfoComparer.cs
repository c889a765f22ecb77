/*
 * Treats two WatcherInfo entries as equal when their FullName matches, ignoring case under the
 * invariant culture, with a matching hash, for the Except calls that compare folder listings.
 */
using System;
using System.Collections.Generic;

namespace Telmevio.ArchiveXplorer
{
    class WatcherInfoComparer : IEqualityComparer<WatcherInfo>
    {
        public bool Equals(WatcherInfo x, WatcherInfo y)
        {
            if (ReferenceEquals(x, y)) return true;
            // Null against non-null is unequal; two nulls already matched the reference check
            // above.
            if (x == null || y == null) return false;
            // Case-insensitive, as the hash below.
            return x.FullName.Equals(y.FullName, StringComparison.InvariantCultureIgnoreCase);

        }

        public int GetHashCode(WatcherInfo fi)
        {
            if (fi == null)
                return 0;

            return fi.FullName == null ? 0 : StringComparer.InvariantCultureIgnoreCase.GetHashCode(fi.FullName);
        }
    }
}
