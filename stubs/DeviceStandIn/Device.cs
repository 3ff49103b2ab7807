// Stand-in for a controlled device (a projector, a switcher, an IR learner), which is not in this
// code base. It listens on a loopback TCP port and answers each line it gets (ended by CR or LF):
//   NAME VALUE  sets NAME and answers "OK"          e.g. "VOL 10"  -> "OK"
//   NAME?       answers "NAME=VALUE" ("0" if unset)  e.g. "VOL?"    -> "VOL=10"
//   #IRCP       answers "READY", waits for the IR code that it was given, then sends it as
//               "~01@IRCP OK <code>"; with no code it answers "~01@IRCP ERR 002"
// Start: DeviceStandIn [port] [IR code]; it prints the port it listens on.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

namespace DeviceStandIn
{
    public class Device
    {
        private readonly TcpListener listener;
        private readonly Dictionary<string, string> values = new Dictionary<string, string>();
        /// <summary>The IR code that the device sends for #IRCP; null: it answers an error.</summary>
        public string IrCode { get; set; }
        public int Port { get { return ((IPEndPoint)listener.LocalEndpoint).Port; } }
        /// <summary>Every line received, in order.</summary>
        public List<string> Received { get; } = new List<string>();

        public Device(int port = 0)
        {
            listener = new TcpListener(IPAddress.Loopback, port);
            listener.Start();
            new Thread(Serve) { IsBackground = true }.Start();
        }

        public void Stop()
        {
            listener.Stop();
        }

        private void Serve()
        {
            try
            {
                while (true)
                {
                    var client = listener.AcceptTcpClient();
                    new Thread(() => Talk(client)) { IsBackground = true }.Start();
                }
            }
            catch (SocketException) { }
            catch (ObjectDisposedException) { }
        }

        private void Talk(TcpClient client)
        {
            using (client)
            {
                var stream = client.GetStream();
                var line = new StringBuilder();
                int b;
                try
                {
                    while ((b = stream.ReadByte()) >= 0)
                    {
                        if (b != '\r' && b != '\n')
                        {
                            line.Append((char)b);
                            continue;
                        }
                        if (line.Length == 0)
                            continue;
                        foreach (var reply in Answer(line.ToString()))
                        {
                            var bytes = Encoding.ASCII.GetBytes(reply + "\r\n");
                            stream.Write(bytes, 0, bytes.Length);
                            Thread.Sleep(200);
                        }
                        line.Clear();
                    }
                }
                catch (IOException) { }
            }
        }

        private IEnumerable<string> Answer(string line)
        {
            lock (Received)
                Received.Add(line);
            if (line == "#IRCP")
            {
                yield return "READY";
                yield return IrCode != null ? "~01@IRCP OK " + IrCode : "~01@IRCP ERR 002";
                yield break;
            }
            if (line.EndsWith("?"))
            {
                string name = line.TrimEnd('?').Trim();
                string value;
                lock (values)
                    if (!values.TryGetValue(name, out value))
                        value = "0";
                yield return name + "=" + value;
                yield break;
            }
            int space = line.IndexOf(' ');
            lock (values)
                values[space < 0 ? line : line.Substring(0, space)] = space < 0 ? "" : line.Substring(space + 1).Trim();
            yield return "OK";
        }

        static void Main(string[] args)
        {
            var device = new Device(args.Length > 0 ? int.Parse(args[0]) : 0) { IrCode = args.Length > 1 ? args[1] : null };
            Console.WriteLine("Device stand-in listening on 127.0.0.1:" + device.Port);
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
