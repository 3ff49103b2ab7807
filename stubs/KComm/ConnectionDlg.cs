// Stand-in for the connection dialog (KCommDialogs.ConnectionDlg) of the device-link library: a
// plain dialog to choose the link kind and the device's address. OK makes the chosen TCP or UDP
// link to that address; serial and USB links are not part of this stand-in.
using System;
using System.Net;
using System.Windows.Forms;
using KComm.Connections;
using KComm.Protocols;

namespace KCommDialogs
{
    public class KEdit : TextBox
    {
        public string EditText
        {
            get { return Text; }
            set { Text = value; }
        }
    }

    public class ConnectionDlg : Form
    {
        /// <summary>The port used when the address names none.</summary>
        private const int DEFAULT_PORT = 50000;

        public Connection connect;
        public ProtocolName protocol;
        public bool onlyAdminIfSecure;
        public string ForcedTcpPort;
        public bool IsPingResultAsync;
        public bool DisposeByCanceling;
        public bool ShowErrors = true;

        public RadioButton rbnEthernetUdp = new RadioButton { Name = "rbnEthernetUdp", Text = "Ethernet UDP", AutoSize = true };
        public RadioButton rbnEthernetTcp = new RadioButton { Name = "rbnEthernetTcp", Text = "Ethernet TCP", AutoSize = true };
        public RadioButton rbnSerial = new RadioButton { Name = "rbnSerial", Text = "Serial", AutoSize = true };
        public RadioButton rbnUSB = new RadioButton { Name = "rbnUSB", Text = "USB", AutoSize = true };
        /// <summary>The device's address, "host" or "host:port".</summary>
        public KEdit tb_udpAddress = new KEdit { Name = "tb_udpAddress", Width = 200 };

        public ConnectionDlg()
        {
            Text = "Connection";
            FormBorderStyle = FormBorderStyle.FixedDialog;
            MinimizeBox = MaximizeBox = false;
            AutoSize = true;
            AutoSizeMode = AutoSizeMode.GrowAndShrink;
            var layout = new FlowLayoutPanel { FlowDirection = FlowDirection.TopDown, AutoSize = true, Padding = new Padding(12) };
            layout.Controls.AddRange(new Control[] { rbnEthernetUdp, rbnEthernetTcp, rbnSerial, rbnUSB, new Label { Text = "Address:", AutoSize = true }, tb_udpAddress });
            var ok = new Button { Name = "btnOK", Text = "OK" };
            var cancel = new Button { Name = "btnCancel", Text = "Cancel", DialogResult = DialogResult.Cancel };
            ok.Click += (s, e) => Connect();
            var buttons = new FlowLayoutPanel { AutoSize = true };
            buttons.Controls.AddRange(new Control[] { ok, cancel });
            layout.Controls.Add(buttons);
            Controls.Add(layout);
            AcceptButton = ok;
            CancelButton = cancel;
        }

        /// <summary>Which link kinds the user may choose.</summary>
        public void enableConnectionType(bool udp, bool tcp, bool serial, bool usb)
        {
            rbnEthernetUdp.Enabled = udp;
            rbnEthernetTcp.Enabled = tcp;
            rbnSerial.Enabled = serial;
            rbnUSB.Enabled = usb;
        }

        private void Connect()
        {
            try
            {
                string[] address = tb_udpAddress.EditText.Trim().Split(':');
                int port = address.Length > 1 ? int.Parse(address[1])
                    : !string.IsNullOrWhiteSpace(ForcedTcpPort) ? int.Parse(ForcedTcpPort) : DEFAULT_PORT;
                var endPoint = new IPEndPoint(Dns.GetHostAddresses(address[0])[0], port);
                if (rbnEthernetTcp.Checked)
                    connect = new ConnectionTCP(endPoint);
                else if (rbnEthernetUdp.Checked)
                    connect = new ConnectionUDP(endPoint);
                else
                    throw new NotSupportedException("Only Ethernet links can be made here.");
                DialogResult = DialogResult.OK;
            }
            catch (Exception ex)
            {
                if (ShowErrors)
                    MessageBox.Show(this, ex.Message, Text);
            }
        }
    }
}
