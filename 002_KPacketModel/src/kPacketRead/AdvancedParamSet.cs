using System.IO;
using System.Linq;
using System.Text;
using System.Xml;
using System.Xml.Linq;
using System.Xml.Serialization;

namespace kPacketRead
{
    /// <summary>
    /// The &lt;AdvancedParams&gt; block of a script and of info.xml: per transport the retries and
    /// time-outs, and for UDP and TCP the communication test and multicast settings.
    /// </summary>
    [XmlRoot("AdvancedParams")]
    public class AdvancedParamSet
    {
        [XmlElement("Udp")] public TransportParam UdpParam { get; set; }
        [XmlElement("Tcp")] public TransportParam TcpParam { get; set; }
        [XmlElement("Serial")] public TransportParam SerialParam { get; set; }
        [XmlElement("Usb")] public TransportParam UsbParam { get; set; }

        /// <summary>
        /// Sets every transport to the usual values: 25 retries, 800 ms to wait for a response,
        /// 1500 ms to send one, 2 minutes before "Load Done", and for UDP and TCP the communication
        /// test and multicast settings.
        /// </summary>
        public void Init()
        {
            UdpParam = TransportParam.Create(true);
            TcpParam = TransportParam.Create(true);
            SerialParam = TransportParam.Create(false);
            UsbParam = TransportParam.Create(false);
        }

        /// <summary>
        /// The block as written into info.xml and scripts.
        /// </summary>
        public string GetSerializedXml()
        {
            var settings = new XmlWriterSettings { OmitXmlDeclaration = true, Indent = true, IndentChars = "  ", NewLineChars = "\r\n" };
            var text = new StringBuilder();
            using (var writer = XmlWriter.Create(text, settings))
            {
                var noNamespaces = new XmlSerializerNamespaces();
                noNamespaces.Add("", "");
                new XmlSerializer(typeof(AdvancedParamSet)).Serialize(writer, this, noNamespaces);
            }
            return text.ToString() + "\r\n";
        }

        /// <summary>
        /// Reads the block from a script or info.xml file; null when the file has none.
        /// </summary>
        public static AdvancedParamSet DesrializeXml(string file)
        {
            var block = XDocument.Load(file).Descendants("AdvancedParams").FirstOrDefault();
            if (block == null)
                return null;
            using (var reader = block.CreateReader())
                return (AdvancedParamSet)new XmlSerializer(typeof(AdvancedParamSet)).Deserialize(reader);
        }
    }

    public class TransportParam
    {
        [XmlAttribute] public int MaxRetries { get; set; }
        [XmlAttribute] public int WaitResponseTimeOut { get; set; }
        [XmlAttribute] public int SendResponseTimeOut { get; set; }
        [XmlAttribute] public int LoadDonePreDelayMins { get; set; }
        /// <summary>
        /// Whether, after uploading, the loader waits for the device and handshakes with it again.
        /// </summary>
        [XmlAttribute] public bool IsWaitAndHandshakeAfterUploading { get; set; }
        public CommunicationTestParam CommunicationTest { get; set; }
        public MulticastSetParam MulticastSet { get; set; }

        internal static TransportParam Create(bool isNetwork)
        {
            return new TransportParam
            {
                MaxRetries = 25,
                WaitResponseTimeOut = 800,
                SendResponseTimeOut = 1500,
                LoadDonePreDelayMins = 2,
                CommunicationTest = isNetwork ? new CommunicationTestParam { Header = "0x08", Sendindex = "0x01", Packetsize = 10, Timeout = 100 } : null,
                MulticastSet = isNetwork ? new MulticastSetParam { Sendindex = "0x00", Timeout = 200, FailTimeOut = 200 } : null
            };
        }
    }

    public class CommunicationTestParam
    {
        [XmlAttribute] public string Header { get; set; }
        [XmlAttribute] public string Sendindex { get; set; }
        [XmlAttribute] public int Packetsize { get; set; }
        [XmlAttribute] public int Timeout { get; set; }
    }

    public class MulticastSetParam
    {
        [XmlAttribute] public string Sendindex { get; set; }
        [XmlAttribute] public int Timeout { get; set; }
        [XmlAttribute] public int FailTimeOut { get; set; }
    }
}
