using System;
using System.Collections.Generic;

namespace Telmevio.ArchiveXplorer
{
    class WatcherInfoComparer : IEqualityComparer<WatcherInfo>
    {
        public bool Equals(WatcherInfo x, WatcherInfo y)
        {
            if (ReferenceEquals(x, y)) return true;
            if (x == null || y == null) return false;
            // Case-insensitive, but the hash below is case-sensitive, so two names differing only
            // in case can land in different hash buckets and not be matched.
            return x.FullName.Equals(y.FullName, StringComparison.InvariantCultureIgnoreCase);

        }

        public int GetHashCode(WatcherInfo fi)
        {
            if (fi == null)
                return 0;

            int hashProductName = fi.FullName == null ? 0 : fi.FullName.GetHashCode();

            return hashProductName;
        }
    }
}
