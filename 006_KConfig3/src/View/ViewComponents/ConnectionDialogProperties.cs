/*
 * Attached properties that let a view open a connection dialog from a bound boolean. When
 * IsDialogVisible turns true, the callback builds a dialog seeded with the attached Connection,
 * fills in its address and connection-type controls, and shows it modally. After the dialog
 * closes, its connection is written back to the Connection property and the flag is reset to
 * false, so the next true opens it again.
 */
using System;
using System.Windows;
using KComm;
using KComm.Connections;
using KComm.Parameters;
using KComm.Protocols;
using KCommDialogs;

namespace KConfig3.View.ViewComponents
{
    class ConnectionDialogProperties
    {
        public static bool GetIsDialogVisible(DependencyObject obj)
        {
            return (bool)obj.GetValue(IsDialogVisibleProperty);
        }

        public static void SetIsDialogVisible(DependencyObject obj, bool value)
        {
            obj.SetValue(IsDialogVisibleProperty, value);
        }   

        public static readonly DependencyProperty IsDialogVisibleProperty =
            DependencyProperty.RegisterAttached(
            "IsDialogVisible", typeof(bool), typeof(ConnectionDialogProperties),
            new PropertyMetadata(false, new PropertyChangedCallback(OnIsDialogVisibleChanged)));

        private static void OnIsDialogVisibleChanged(DependencyObject sender, DependencyPropertyChangedEventArgs e)
        {
            // Only a change to true opens the dialog; the reset to false later in this method
            // re-enters the callback but falls through here.
            if (e.NewValue != null && e.NewValue.GetType() == typeof(bool) && Convert.ToBoolean(e.NewValue))
            {
                // The protocol and TCP port are fixed here; the starting connection comes from the
                // sender's attached Connection and may be null.
                ConnectionDlg dlg = new ConnectionDlg()
                {
                    connect = ConnectionDialogProperties.GetConnection(sender),
                    protocol = ProtocolName.KNP,
                    onlyAdminIfSecure = true,
                    ForcedTcpPort = "50000",
                    StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen,
                    IsPingResultAsync = true,
                    DisposeByCanceling = true
                    
                };

                dlg.enableConnectionType(true, true, true, true);
                PopulateConnectionDlg(dlg);
                // Blocks until the dialog closes, so the lines below read its final connection.
                dlg.ShowDialog();
                // SetCurrentValue changes the value without replacing a binding, so a two-way
                // binding still carries the result back to the view model.
                sender.SetCurrentValue(ConnectionProperty, dlg.connect);
                sender.SetCurrentValue(IsDialogVisibleProperty, false);
                dlg.ShowErrors = false;
            }
        }

        private static void PopulateConnectionDlg(ConnectionDlg dlg)
        {
            if (dlg != null && dlg.connect != null)
            {
                System.Net.IPEndPoint uepAdd = null;

                // Exact type comparison: a subclass of either connection type leaves the address
                // field untouched.
                if (dlg.connect.GetType() == typeof(ConnectionUDP))
                {
                    uepAdd = ((ConnectionUDP)dlg.connect).iep;
                }
                else if (dlg.connect.GetType() == typeof(ConnectionTCP))
                {
                    uepAdd = ((ConnectionTCP)dlg.connect).iep;
                }

                if (uepAdd != null && uepAdd.Address != null)
                {
                    dlg.tb_udpAddress.EditText = uepAdd.Address.ToString();
                }

                if (dlg.connect.getConnectionParams() != null)
                {
                    // One button is checked when the type matches one of the four; any other type
                    // leaves all four unchecked.
                    dlg.rbnEthernetUdp.Checked = dlg.connect.getConnectionParams().connection_type == CONNECTION_TYPE.UDP_ETHERNET;
                    dlg.rbnEthernetTcp.Checked = dlg.connect.getConnectionParams().connection_type == CONNECTION_TYPE.TCP_ETHERNET;
                    dlg.rbnSerial.Checked = dlg.connect.getConnectionParams().connection_type == CONNECTION_TYPE.SERIAL;
                    dlg.rbnUSB.Checked = dlg.connect.getConnectionParams().connection_type == CONNECTION_TYPE.FTDI;
                }
            }
        }

        public static Connection GetConnection(DependencyObject obj)
        {
            return (Connection)obj.GetValue(ConnectionProperty);
        }

        public static void SetConnection(DependencyObject obj, Connection value)
        {
            obj.SetValue(ConnectionProperty, value);
        }

        /// <summary>
        /// Has no default value and no change callback; it only carries the connection into and out
        /// of the dialog.
        /// </summary>
        public static readonly DependencyProperty ConnectionProperty =
            DependencyProperty.RegisterAttached(
            "Connection", typeof(Connection), typeof(ConnectionDialogProperties), new PropertyMetadata());        
    }
}
