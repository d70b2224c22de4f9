/*
 * Code-behind for a waiting-box user control, whose constructor only loads its XAML-defined
 * content through InitializeComponent.
 */
using System.Windows;
using System.Windows.Controls;
using System.Windows.Media.Animation;

namespace PWDC.Controls
{
    /// <summary>
    /// Interaction logic for ctrlWaitingBox.xaml
    /// </summary>
    public partial class ctrlWaitingBox : UserControl
    {
        public ctrlWaitingBox()
        {
            InitializeComponent();
        }
    }
}
