/*
 * A one-way WPF converter with the inverse rule of EmptyListToVisibilityConverter. The element
 * stays visible for null, non-collection or empty values and is collapsed once an IList or
 * ICollection holds at least one item; ConvertBack throws NotSupportedException.
 */
using System;
using System.Collections;
using System.Windows;
using System.Windows.Data;

namespace PWDC.Classes.ValueConverter
{
  public class FilledListToVisibilityConverter : IValueConverter
  {
    #region IValueConverter Members

    public Object Convert(Object value, Type targetType, Object parameter, System.Globalization.CultureInfo culture)
    {
      Visibility enmVisibility;

      enmVisibility = Visibility.Visible;

      if (value != null)
      {
        int nCount;

        //Default
        nCount = 0;

        if (value is IList)
        {
          nCount = ((IList)value).Count;
        }
        else if (value is ICollection)
        {
          nCount = ((ICollection)value).Count;
        }

        // For example, a list with three items gives Collapsed, and an empty list keeps Visible.
        if (nCount > 0)
        {
          enmVisibility = Visibility.Collapsed;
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
