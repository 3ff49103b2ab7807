/*
 * Holds the connection dialog's visibility flag and the current connection for binding. Each
 * setter stores the value and raises a change notification, so bound controls update.
 */
using KMainCommonsAndControls.Common;
using KComm.Connections;

namespace KConfig3.VM.VmComponents
{
    class ConnectionDialogVM : ViewModelBase<ConnectionDialogVM>
    {
        private bool _isVisible;
        public bool IsVisible
        {
            get
            {
                return _isVisible;
            }

            set
            {
                _isVisible = value;
                // Raised on every set, even when the value is unchanged.
                NotifyPropertyChanged(x => x.IsVisible);
            }
        }

        private Connection _connection;
        public Connection Connection
        {
            get
            {
                return _connection;
            }
            set
            {
                _connection = value;
                NotifyPropertyChanged(x => x.Connection);
            }
        }

        public ConnectionDialogVM()
        {

        }
    }
}
