/*
 * State control with a cancel button. Its constructor loads the layout and registers the button
 * for translation, adding nothing else to ctrlStateWpf.
 */
using PWDC.Classes.States;

namespace PWDC.Controls.States
{
    /// <summary>
    /// Interaktionslogik für ctrlStateWpfWaitDialog.xaml
    /// </summary>
    public partial class ctrlStateWpfWaitDialog : ctrlStateWpf
    {
 
        #region construction and initialization

        public ctrlStateWpfWaitDialog()
            : base()
        {
            InitializeComponent();

            AddTranslateControl(btCancel);
            
        }

       

        #endregion
    }
}
