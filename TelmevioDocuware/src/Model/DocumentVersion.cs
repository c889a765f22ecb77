/*
 * Represents a version number as Major and Minor plus a free comment. Increment changes the
 * instance in place, while NextMajor and NextMinor build a new instance and copy the comment.
 * Ordering, equality and hashing look only at Major and Minor, and every operator goes through
 * CompareTo with explicit null handling.
 */
using System;

namespace Telmevio.Docuware
{
    /// <summary>A version number "major.minor" with its comment.</summary>
    public class DocumentVersion : IComparable<DocumentVersion>
    {
        public enum Incrementation
        {
            Major,
            Minor
        }

        public DocumentVersion()
        {
        }

        public DocumentVersion(decimal major, decimal minor, string comment = null)
        {
            // The decimal casts truncate toward zero, so 2.9m becomes 2.
            Major = (int)major;
            Minor = (int)minor;
            Comment = comment;
        }

        public int Major { get; set; }
        public int Minor { get; set; }
        public string Comment { get; set; }

        public void Increment(Incrementation part)
        {
            if (part == Incrementation.Major)
            {
                Major++;
                // A major step restarts the minor count, so 1.4 becomes 2.0.
                Minor = 0;
            }
            else
                Minor++;
        }

        /// <summary>The next major version; keepMinor keeps the minor number instead of starting at 0.</summary>
        public DocumentVersion NextMajor(bool keepMinor)
        {
            return new DocumentVersion(Major + 1, keepMinor ? Minor : 0, Comment);
        }

        public DocumentVersion NextMinor()
        {
            return new DocumentVersion(Major, Minor + 1, Comment);
        }

        public int CompareTo(DocumentVersion other)
        {
            if (ReferenceEquals(other, null))
                return 1;
            // Major decides first, so 1.9 sorts before 2.0.
            return Major != other.Major ? Major.CompareTo(other.Major) : Minor.CompareTo(other.Minor);
        }

        public static bool operator ==(DocumentVersion a, DocumentVersion b)
        {
            // Two nulls are equal, and null never equals a non-null version.
            return ReferenceEquals(a, null) ? ReferenceEquals(b, null) : a.CompareTo(b) == 0;
        }

        public static bool operator !=(DocumentVersion a, DocumentVersion b)
        {
            return !(a == b);
        }

        public static bool operator <(DocumentVersion a, DocumentVersion b)
        {
            // Null sorts below any version, so null < 1.0 is true.
            return ReferenceEquals(a, null) ? !ReferenceEquals(b, null) : a.CompareTo(b) < 0;
        }

        public static bool operator >(DocumentVersion a, DocumentVersion b)
        {
            // A null left side is never greater, and 1.0 > null is true because CompareTo returns
            // 1 for null.
            return !ReferenceEquals(a, null) && a.CompareTo(b) > 0;
        }

        public override bool Equals(object obj)
        {
            return this == obj as DocumentVersion;
        }

        public override int GetHashCode()
        {
            // Equal versions give equal hashes whatever their comments; * binds before ^, so this
            // is (Major * 397) ^ Minor.
            return Major * 397 ^ Minor;
        }

        public override string ToString()
        {
            return Major + "." + Minor;
        }
    }
}
