/*
 * A one-way WPF converter that shows an element only for a non-empty list. A null value, an empty
 * IList or ICollection, or any other type yields Collapsed, and ConvertBack throws
 * NotSupportedException.
 */
using System;
using System.Collections;
using System.Windows;
using System.Windows.Data;

namespace PWDC.Classes.ValueConverter
{
  public class EmptyListToVisibilityConverter : IValueConverter
  {
    #region IValueConverter Members

    public Object Convert(Object value, Type targetType, Object parameter, System.Globalization.CultureInfo culture)
    {
      Visibility enmVisibility;

      enmVisibility = Visibility.Collapsed;

      if (value != null)
      {
        int nCount;

        //Default
        nCount = 0;

        // IList is tested first, then any other ICollection gives its Count; all other types keep
        // a count of 0.
        if (value is IList)
        {
          nCount = ((IList)value).Count;
        }
        else if (value is ICollection)
        {
          nCount = ((ICollection)value).Count;
        }

        if (nCount > 0)
        {
          enmVisibility = Visibility.Visible;
        }
      }

      return enmVisibility;
    }

    public Object ConvertBack(Object value, Type targetType, Object parameter, System.Globalization.CultureInfo culture)
    {
      throw new NotSupportedException();
    }


    #endregion
  }



}
