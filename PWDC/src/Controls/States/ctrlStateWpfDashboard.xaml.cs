/*
 * Dashboard state view. Start applies the scan template with a null argument and, on success,
 * moves to SelectCommunication. Save stores the scan and refreshes the template list on the data
 * context. The active-device button opens the DeviceParameter state UI. Tag holds a column count
 * derived from the scroll viewer width.
 */
using System.Windows;
using System.Windows.Controls;

using PWDC.Classes.Data;
using PWDC.Classes.ViewModel;
using PWDC.Classes.States;
using PWID.Interfaces;
using PWDC.Classes;
using PWID.Enumerations;

namespace PWDC.Controls.States
{
    /// <summary>
    /// Interaktionslogik für ctrlStateWpfDashboard.xaml
    /// </summary>
    public partial class ctrlStateWpfDashboard : ctrlStateWpf
    {
        public ctrlStateWpfDashboard()
        {
            InitializeComponent();
            // One column until the first size change sets the real count.
            this.Tag = 1;
        }

        private void btStart_Click(object sender, RoutedEventArgs e)
        {
            if (Model.MyScanSetTemplate(null))
            {
                StateMachine.SetState(enumState.SelectCommunication);
            }
        }

        private void btSaveFavorite_Click(object sender, RoutedEventArgs e)
        {
            if (StateMachine.Model.MyScanSave())
            {
                ((clsStateDashboard)DataContext).TemplateList = clsDataFileTemplateViewModel.FactoryGetList(StateMachine, false);
            }
        }

        private void btActiveDevice_Click(object sender, RoutedEventArgs e)
        {
            StateMachine.MainUi.ShowStateUI(StateMachine.GetStateStackItem(enumState.DeviceParameter), false);
        }

        private void scrollItems_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            // Example: width 650.7 truncates to 650; with a visible 17-unit scrollbar that leaves
            // 633, and 633 / 210 gives 3 columns.
            double sourcewidth = (int)scrollItems.ActualWidth;

            if (scrollItems.ComputedVerticalScrollBarVisibility == System.Windows.Visibility.Visible)
            {
                sourcewidth -= System.Windows.SystemParameters.VerticalScrollBarWidth;
            }

            // Any width below 210 gives 0 and is raised to one column.
            int columns = (int)sourcewidth / 210;
            if (columns == 0)
            {
                columns = 1;
            }
            this.Tag = columns;
        }

    }
}
