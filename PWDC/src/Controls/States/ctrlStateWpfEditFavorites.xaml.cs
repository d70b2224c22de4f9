/*
 * Favorites editing view, which is also used for importing favorites. It registers its label and
 * select-all button for translation and keeps its column count in Tag. Import mode is detected
 * from the state type and switches the language section.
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
    /// Interaktionslogik für ctrlStateWpfEditFavorites.xaml
    /// </summary>
    public partial class ctrlStateWpfEditFavorites : ctrlStateWpf
    {
        public ctrlStateWpfEditFavorites()
        {
            InitializeComponent();

            AddTranslateControl(lblEditFavorites);
            AddTranslateControl(btSelectAll);
            this.Tag = 1;
        }

        protected override void OnInitialized()
        {
            if (State is clsStateImportFavorites)
            {
                // Set before base.OnInitialized runs, so the base initialization works with the
                // import section name.
                LanguageSectionName = "ctrlStateWpfImportFavorites";
            }
            base.OnInitialized();
        }

        private void scrollItems_SizeChanged(object sender, SizeChangedEventArgs e)
        {
            double sourcewidth = (int)scrollItems.ActualWidth;

            if (scrollItems.ComputedVerticalScrollBarVisibility == System.Windows.Visibility.Visible)
            {
                sourcewidth -= System.Windows.SystemParameters.VerticalScrollBarWidth;
            }

            // Integer division by 210 per column; for example, 400 wide gives 1 column and 420
            // gives 2.
            int columns = (int)sourcewidth / 210;
            if (columns == 0)
            {
                columns = 1;
            }
            this.Tag = columns;
        }


    }
}
