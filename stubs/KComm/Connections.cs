// Stand-in for the device-link library (KComm), which is not in this code base: the members that
// the project's code calls. The TCP and UDP links send bytes to the device's end point and read
// its reply within the time-out; serial and USB links are not part of this stand-in.
using System;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using KComm.Parameters;

namespace KComm.Parameters
{
    public enum CONNECTION_TYPE
    {
        SERIAL = 1,
        UDP_ETHERNET = 2,
        TCP_ETHERNET = 3,
        FTDI = 4
    }

    public class ConnectionParams
    {
        public CONNECTION_TYPE connection_type;
    }
}

namespace KComm.Protocols
{
    public enum ProtocolName
    {
        KNP
    }
}

namespace KComm.Connections
{
    public static class Types
    {
        public enum connection_type_e
        {
            ct_none = 0
        }
    }

    /// <summary>
    /// A link to a device. A reply ends with a line end; while IsDistrictReturn is set, a reply
    /// is read on until it holds the marker that the caller waits for.
    /// </summary>
    public abstract class Connection
    {
        /// <summary>How long a reply is waited for, in milliseconds.</summary>
        public int ResponseTimeout = 1000;
        public bool IsDistrictReturn { get; set; }
        public abstract bool isConnected { get; }
        protected abstract CONNECTION_TYPE Type { get; }

        public ConnectionParams getConnectionParams()
        {
            return new ConnectionParams { connection_type = Type };
        }

        public abstract void Disconnect();

        protected abstract void Send(byte[] bytes);

        /// <summary>
        /// The bytes that arrive before the deadline, or none.
        /// </summary>
        protected abstract byte[] Receive(DateTime deadline);

        /// <summary>
        /// Sends the text and returns the device's reply, or Nothing when none came in time.
        /// </summary>
        public string SendWaitResponse(string command)
        {
            byte[] reply = SendWaitResponseBuffer(Encoding.ASCII.GetBytes(command), null, ResponseTimeout / 1000.0);
            return reply.Length == 0 ? null : Encoding.ASCII.GetString(reply);
        }

        /// <summary>
        /// Sends the bytes (none: only listens) and returns the reply, read until a line end and,
        /// while IsDistrictReturn is set, until the reply holds the marker, or until the time-out
        /// in seconds.
        /// </summary>
        public byte[] SendWaitResponseBuffer(byte[] bytes, string marker, double timeoutSeconds)
        {
            if (bytes != null && bytes.Length > 0)
                Send(bytes);
            var deadline = DateTime.Now.AddSeconds(timeoutSeconds);
            var reply = new MemoryStream();
            while (DateTime.Now < deadline)
            {
                byte[] part = Receive(deadline);
                reply.Write(part, 0, part.Length);
                string text = Encoding.ASCII.GetString(reply.ToArray());
                bool complete = text.EndsWith("\r") || text.EndsWith("\n");
                if (complete && (!IsDistrictReturn || marker == null || text.Contains(marker)))
                    break;
            }
            return reply.ToArray();
        }
    }

    public class ConnectionTCP : Connection
    {
        public IPEndPoint iep;
        private readonly TcpClient client = new TcpClient();

        public ConnectionTCP(IPEndPoint iep)
        {
            this.iep = iep;
            client.Connect(iep);
        }

        public override bool isConnected { get { return client.Connected; } }
        protected override CONNECTION_TYPE Type { get { return CONNECTION_TYPE.TCP_ETHERNET; } }

        public override void Disconnect()
        {
            client.Close();
        }

        protected override void Send(byte[] bytes)
        {
            client.GetStream().Write(bytes, 0, bytes.Length);
        }

        protected override byte[] Receive(DateTime deadline)
        {
            var buffer = new byte[4096];
            client.ReceiveTimeout = Math.Max(1, (int)(deadline - DateTime.Now).TotalMilliseconds);
            try
            {
                int read = client.GetStream().Read(buffer, 0, buffer.Length);
                if (read == 0)
                    client.Close();
                Array.Resize(ref buffer, read);
                return buffer;
            }
            catch (IOException)
            {
                return new byte[0];
            }
        }
    }

    public class ConnectionUDP : Connection
    {
        public IPEndPoint iep;
        private readonly UdpClient client;

        public ConnectionUDP(IPEndPoint iep)
        {
            this.iep = iep;
            client = new UdpClient(iep.AddressFamily);
            client.Connect(iep);
        }

        public override bool isConnected { get { return client.Client != null; } }
        protected override CONNECTION_TYPE Type { get { return CONNECTION_TYPE.UDP_ETHERNET; } }

        public override void Disconnect()
        {
            client.Close();
        }

        protected override void Send(byte[] bytes)
        {
            client.Send(bytes, bytes.Length);
        }

        protected override byte[] Receive(DateTime deadline)
        {
            client.Client.ReceiveTimeout = Math.Max(1, (int)(deadline - DateTime.Now).TotalMilliseconds);
            try
            {
                IPEndPoint from = null;
                return client.Receive(ref from);
            }
            catch (SocketException)
            {
                return new byte[0];
            }
        }
    }
}
