/*
 * Device-driver selection view. Tag holds the column count computed from the scroll width, and
 * clicking an item button stores its bound catalogue match item in the model and ends the state.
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
    /// Interaktionslogik für ctrlStateWpfSelectDtm.xaml
    /// </summary>
    public partial class ctrlStateWpfSelectDtm : ctrlStateWpf
    {
        public ctrlStateWpfSelectDtm()
        {
            InitializeComponent();
            this.Tag = 1;
        }

        private void scrollItems_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            double sourcewidth = (int)scrollItems.ActualWidth;

            if (scrollItems.ComputedVerticalScrollBarVisibility == System.Windows.Visibility.Visible)
            {
                sourcewidth -= System.Windows.SystemParameters.VerticalScrollBarWidth;
            }

            // For example, a width of 209 gives 0 and is raised to 1.
            int columns = (int)sourcewidth / 210;
            if (columns == 0)
            {
                columns = 1;
            }
            this.Tag = columns;
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                // Buttons whose data context is not a match item are ignored.
                clsCatalogueMatchItem item = btn.DataContext as clsCatalogueMatchItem;
                if (item != null)
                {
                    // No result is checked, so the state always ends once an item is stored.
                    this.Model.SetSelectedDeviceCatalogMatchItem(item);
                    this.OnStateDone(e);
                }
            }
        }

    }
}
