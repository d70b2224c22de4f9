/*
 * Start view: registers its label for translation and ends the state when applying the scan
 * template with a null argument succeeds.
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
    /// Interaktionslogik für ctrlStateWpfStart.xaml
    /// </summary>
    public partial class ctrlStateWpfStart : ctrlStateWpf
    {
        public ctrlStateWpfStart()
        {
            InitializeComponent();
            AddTranslateControl(lblSearchNewDevice);
        }

        private void btStart_Click(object sender, RoutedEventArgs e)
        {
            // On failure the view stays in this state.
            if (Model.MyScanSetTemplate(null))
            {
                OnStateDone(e);
            }
        }
    }
}
