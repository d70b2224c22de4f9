/*
 * Base for view models: raises PropertyChanged with the given name when a handler is attached.
 */
using System.ComponentModel;

namespace PWDC.Classes.ViewModel
{
    public class clsViewModelBase: INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
        }
    }
}
