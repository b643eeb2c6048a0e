/*
 * Orders two objects by the value of one property, read by name through TypeDescriptor, in
 * ascending or descending order. Null values come first when ascending. IComparable values are
 * compared directly. Other values that are not equal are ordered by their ToString text.
 */
namespace GaldaTix.MapMarket.Market
{
  using System;
  using System.Collections.Generic;
  using System.ComponentModel;

  public class PropertyComparer<T> : IComparer<T>
  {
    public PropertyComparer( PropertyDescriptor property, ListSortDirection direction )
    {
      this.property = property;
      this.direction = direction;
    }

    #region IComparer<T> Member

    public int Compare( T a, T b )
    {
      // The property is looked up by name on each object's own descriptors on every call, ignoring
      // case; each compared object must expose it, or Find returns null and GetValue fails.
      object valueA = GetPropertyValue( a, property.Name );
      object valueB = GetPropertyValue( b, property.Name );
      return direction == ListSortDirection.Ascending ? CompareAscending( valueA, valueB ) : CompareDescending( valueA, valueB );
    }
    public bool Equals( T a, T b )
    {
      return a.Equals( b );
    }

    public int GetHashCode( T obj )
    {
      return obj.GetHashCode();
    }

    #endregion

    #region Private methods

    private static int CompareAscending( object aValue, object bValue )
    {
      if ( aValue == null && bValue == null )
        return 0;
      if ( aValue == null )
        return -1;
      if ( bValue == null )
        return 1;

      // CompareTo receives bValue as an object, so both values should be of the same type.
      if ( aValue is IComparable )
        return ((IComparable)aValue).CompareTo( bValue );

      if ( aValue.Equals( bValue ) )
        return 0;

      // Text fallback, for example values whose strings are "10" and "9" order as "10" before "9".
      return aValue.ToString().CompareTo( bValue.ToString() );
    }

    private static int CompareDescending( object aValue, object bValue )
    {
      // Negating reverses the whole order, so null values come last when descending.
      return CompareAscending( aValue, bValue ) * ( -1 );
    }

    private static object GetPropertyValue( T value, string property )
    {
      return TypeDescriptor.GetProperties( value ).Find( property, true ).GetValue( value );
    }

    #endregion

    #region Private members

    private readonly ListSortDirection direction;
    private readonly PropertyDescriptor property;

    #endregion
  }
}
