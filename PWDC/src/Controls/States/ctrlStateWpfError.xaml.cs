/*
 * Shows the error list of the clsStateError state in gridError and lets the user delete an entry
 * by clicking its delete image. Row headers hold 1-based numbers. They are set as each row loads
 * and renumbered over the visible rows whenever the grid's items change.
 */
using System.Collections.Generic;
using System.Windows;
using System.Windows.Controls;
using System.Windows.Documents;
using System.Windows.Input;
using System.Windows.Media;
using PWDC.Classes.Data;
using PWDC.Classes.States;

namespace PWDC.Controls.States
{
  /// <summary>
  /// Interaction logic for ctrlStateWpfError.xaml
  /// </summary>
  public partial class ctrlStateWpfError : ctrlStateWpf
  {
    public ctrlStateWpfError()
    {
      InitializeComponent();
    }

    #region ctrlState methods
    protected override void SetDataContext()
    {
      base.SetDataContext();

      // Bindings in the view read from the state object directly.
      this.DataContext = State;
      gridError.ItemContainerGenerator.ItemsChanged += new System.Windows.Controls.Primitives.ItemsChangedEventHandler(gridError_ItemContainerGenerator_ItemsChanged);
    }


    #endregion

    private void gridError_MouseLeftButtonDown(object sender, MouseButtonEventArgs e)
    {
      try
      {
        // Maps the clicked element back to its row. Only a click on the Image named btDelete
        // inside a row removes that row's clsErrorItem from the state.
        DataGridRow myRow = ItemsControl.ContainerFromElement((DataGrid)sender, e.OriginalSource as DependencyObject) as DataGridRow;
        if ((myRow != null) && (e.OriginalSource is Image))
        {
          if (((Image)e.OriginalSource).Name == "btDelete")
          {
            ((clsStateError)State).RemoveError(myRow.Item as clsErrorItem);
          }
        }
      }
      catch
      { }
    }

    private void gridError_LoadingRow(object sender, DataGridRowEventArgs e)
    {
      // GetIndex is zero-based, so the first row shows 1.
      e.Row.Header = e.Row.GetIndex() + 1;
    }

    /// <summary>
    /// Counts only rows that are Visible, starting at 1, so hidden rows leave no gap in the
    /// numbering.
    /// </summary>
    private void gridError_ItemContainerGenerator_ItemsChanged(object sender, System.Windows.Controls.Primitives.ItemsChangedEventArgs e)
    {
      int myIndex = 0;
      var myRows = FindVisualChildren<DataGridRow>(gridError);
      foreach (DataGridRow myRow in myRows)
      {
        if (myRow.Visibility == Visibility.Visible)
        {
          myIndex = myIndex + 1;
          myRow.Header = myIndex;
        }
      }
    }

    /// <summary>
    /// Checks only the direct visual children of the given object, not deeper descendants. A null
    /// input gives an empty list.
    /// </summary>
    private static List<T> FindVisualChildren<T>(DependencyObject dependencyObject) where T : DependencyObject
    {
      List<T> myFoundObjectList = new List<T>();
      if (dependencyObject != null)
      {
        for (int i = 0; i < VisualTreeHelper.GetChildrenCount(dependencyObject); i++)
        {
          var childObject = VisualTreeHelper.GetChild(dependencyObject, i);
          if ((childObject != null) && (childObject is T))
          {
            myFoundObjectList.Add((T)childObject);
          }
        }
      }
      return myFoundObjectList;
    }
  }
}
