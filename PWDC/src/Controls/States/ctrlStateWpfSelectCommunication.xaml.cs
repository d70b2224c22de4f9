/*
 * Communication selection view. Radio buttons mirror and set the state's sort type, and Tag holds
 * the column count derived from the scroll width. A clicked item button passes its bound
 * communication item to the model, and the state ends only if the model accepts it.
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
    /// Interaktionslogik für ctrlStateWpfSelectCommunication.xaml
    /// </summary>
    public partial class ctrlStateWpfSelectCommunication : ctrlStateWpf
    {
        public ctrlStateWpfSelectCommunication()
        {
            InitializeComponent();

            AddTranslateControl(rdSortInterface);
            AddTranslateControl(rdSortVendor);

            // One column until the first size change.
            this.Tag = 1;
        }

        private void scrollItems_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            double sourcewidth = (int)scrollItems.ActualWidth;

            if (scrollItems.ComputedVerticalScrollBarVisibility == System.Windows.Visibility.Visible)
            {
                sourcewidth -= System.Windows.SystemParameters.VerticalScrollBarWidth;
            }

            // For example, 1000 wide with no scrollbar gives 4 columns.
            int columns = (int)sourcewidth / 210;
            if (columns == 0)
            {
                columns = 1;
            }
            this.Tag = columns;
        }

        /// <summary>
        /// The sort radio buttons show the state's sort type; checking one sets it.
        /// </summary>
        protected override void OnInitialized()
        {
            // After base initialization, any sort type other than Vendor checks the interface
            // button.
            base.OnInitialized();
            (((clsStateSelectCommunication)State).SortType == (int)clsSortValue.enumSortType.Vendor ? rdSortVendor : rdSortInterface).IsChecked = true;
        }

        /// <summary>
        /// Any sender other than the vendor button maps to Protocol.
        /// </summary>
        private void rdSort_Checked(object sender, RoutedEventArgs e)
        {
            ((clsStateSelectCommunication)State).SortType = (int)(sender == rdSortVendor ? clsSortValue.enumSortType.Vendor : clsSortValue.enumSortType.Protocol);
        }

        private void Button_Click(object sender, RoutedEventArgs e)
        {
            Button btn = sender as Button;
            if (btn != null)
            {
                clsCatalogueItemCommunication item = btn.DataContext as clsCatalogueItemCommunication;
                if (item != null)
                {
                    // If the model rejects the item, the view stays in this state.
                    if (Model.SetCommunicationItem(item))
                    {
                        OnStateDone(e);
                    }
                }
            }
        }
    }
}
