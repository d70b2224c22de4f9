/*
 * Lets the user pick a device from gridDeviceList in the clsStateSelectDevice state and confirm it
 * by double-click or Enter. Both paths run the command of the state's action named
 * btUseSelectedDevice. A double-click first sets the clicked row's clsTopologyNodeItem as
 * SelectedNode. Enter uses the existing selection and does nothing without one.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Input;
using PWDC.Classes.States;
using PWDC.Classes.Actions;
using PWDC.Classes.Data;
using PWDC.Interfaces;

namespace PWDC.Controls.States
{
  /// <summary>
  /// Interaction logic for ctrlStateWpfSelectDevice.xaml
  /// </summary>
  public partial class ctrlStateWpfSelectDevice : ctrlStateWpf
  {
    public ctrlStateWpfSelectDevice()
    {
      InitializeComponent();
      AddTranslateControl(gridDeviceList);

    }

    private void gridDeviceList_Loaded(object sender, RoutedEventArgs e)
    {
      DataGrid myGrid = sender as DataGrid;
      // Moves keyboard focus into the grid once it has loaded.
      myGrid.MoveFocus(new TraversalRequest(FocusNavigationDirection.Next));
    }

    private void gridDeviceList_MouseDoubleClick(object sender, MouseButtonEventArgs e)
    {
      // The sender must be a DataGridRow; any other sender is ignored.
      DataGridRow myRow = sender as DataGridRow;
      if (myRow != null)
      {
        clsStateSelectDevice myState = State as clsStateSelectDevice;
        if (myState != null)
        {
          foreach(clsAction myAction in myState.ActionList)
          {
            // Every action with this name is executed, not only the first one found.
            if (myAction.Name == "btUseSelectedDevice")
            {
              //set selected item
              myState.SelectedNode = myRow.Item as clsTopologyNodeItem;
              myAction.Command.Execute(null);
            }
          }
        }
      }
    }

    private void gridDeviceList_PreviewKeyDown(object sender, KeyEventArgs e)
    {
      switch (e.Key)
      {
        // Tab is swallowed, so it does not move focus out of the grid.
        case Key.Tab:
            e.Handled = true;
            break;

        case Key.Enter:
          e.Handled = true;
          clsStateSelectDevice myState = State as clsStateSelectDevice;
          if (myState != null)
          {
            if (myState.SelectedNode != null)
            {
              foreach (clsAction myAction in myState.ActionList)
              {
                if (myAction.Name == "btUseSelectedDevice")
                {
                  myAction.Command.Execute(null);
                }
              }
            }
          }
          break;
      }
    }


  }
}
