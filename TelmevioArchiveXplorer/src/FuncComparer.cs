/*
 * Adapts a Comparison delegate to IComparer, so ordering follows the delegate, while equality and
 * hashing ignore it and use the type's own Equals and GetHashCode.
 */
using System;
using System.Collections.Generic;

namespace Telmevio.ArchiveXplorer
{
  public class FuncComparer<T> : IComparer<T>, IEqualityComparer<T>
  {
    private readonly Comparison<T> _comparison;

    public FuncComparer( Comparison<T> comparison )
    {
      _comparison = comparison;
    }

    public int Compare( T x, T y )
    {
      return _comparison( x, y );
    }

    public bool Equals( T x, T y )
    {
      return x.Equals( y );
    }

    public int GetHashCode( T obj )
    {
      return obj.GetHashCode();
    }
  }
}
