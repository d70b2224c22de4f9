/*
 * Placeholder content hosted when the state machine has no current state. It loads its layout and
 * registers its single label for translation.
 */
using System.Windows;
using System.Windows.Controls;
using PWDC.Classes;
using PWUtil.Language;

namespace PWDC.Controls
{
    /// <summary>
    /// Interaktionslogik für ctrlWpfNoState.xaml
    /// </summary>
    public partial class ctrlWpfNoState : ctrlBaseWpf
    {
        #region construction and initialization

        public ctrlWpfNoState()
        {
            InitializeComponent();

            AddTranslateControl(lblNoState);
            
        }

        #endregion
    }
}
