/*
 * Raises PropertyChanged for a named property. The handler is read once into a local, so it cannot
 * turn null between the check and the call.
 */
using System.ComponentModel;

namespace HelpSystem
{
    public class PropertyNotifyBase : INotifyPropertyChanged
    {
        public event PropertyChangedEventHandler PropertyChanged;

        protected void OnPropertyChanged(string name)
        {
            PropertyChangedEventHandler handler = PropertyChanged;
            if (handler != null)
            {
                handler(this, new PropertyChangedEventArgs(name));
            }
        }
    }
}
