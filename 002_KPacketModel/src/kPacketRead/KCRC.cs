namespace kPacketRead
{
    /// <summary>
    /// CRC-16 with the CCITT polynomial 0x1021, most significant bit first, from the start value
    /// given to the constructor (0 gives the XMODEM form). initCrc starts a new computation.
    /// </summary>
    public class KCRC
    {
        private const ushort POLYNOMIAL = 0x1021;
        private static readonly ushort[] table = CreateTable();
        private readonly ushort initialValue;
        private ushort crc;

        public KCRC(ushort initialValue)
        {
            this.initialValue = initialValue;
            crc = initialValue;
        }

        public void initCrc()
        {
            crc = initialValue;
        }

        /// <summary>
        /// Adds the bytes to the running CRC and returns it.
        /// </summary>
        public ushort ComputeChecksum(byte[] bytes)
        {
            foreach (byte b in bytes)
                crc = (ushort)((crc << 8) ^ table[(crc >> 8) ^ b]);
            return crc;
        }

        private static ushort[] CreateTable()
        {
            var result = new ushort[256];
            for (int i = 0; i < 256; i++)
            {
                ushort value = (ushort)(i << 8);
                for (int bit = 0; bit < 8; bit++)
                    value = (value & 0x8000) != 0 ? (ushort)((value << 1) ^ POLYNOMIAL) : (ushort)(value << 1);
                result[i] = value;
            }
            return result;
        }
    }
}
