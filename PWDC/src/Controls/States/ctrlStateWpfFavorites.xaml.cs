/*
 * Favorites list view. It registers its label, buttons and empty-list label for translation, and
 * it recomputes Tag as the number of 210-wide columns that fit the scroll viewer.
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
    /// Interaktionslogik für ctrlStateWpfFavorites.xaml
    /// </summary>
    public partial class ctrlStateWpfFavorites : ctrlStateWpf
    {
        public ctrlStateWpfFavorites()
        {
            InitializeComponent();
            AddTranslateControl(lblFavorites);
            AddTranslateControl(btEdit);
            AddTranslateControl(btImport);
            AddTranslateControl(lblNoFavorites);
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

            // Widths under 210, after the scrollbar is removed, fall back to one column.
            int columns = (int)sourcewidth / 210;
            if (columns == 0)
            {
                columns = 1;
            }
            this.Tag = columns;
        }
    }
}
