using System;

namespace kPacketRead
{
    /// <summary>
    /// How one file of a packet is erased and loaded on the device: the erase blocks and the load
    /// address and size, each on its memory device. The values are kept as the script writes them.
    /// </summary>
    public class PacketFileParam
    {
        public string FileName { get; set; }
        public string FirmType { get; set; }
        public string EraseStartBlock { get; set; }
        public string EraseNumberOfBlocks { get; set; }
        public string EraseMemoryDeviceNumber { get; set; }
        public string LoadStartAddress { get; set; }
        public string LoadSize { get; set; }
        public string LoadMemoryDeviceNumber { get; set; }

        /// <summary>
        /// True when these parameters are for that file and say which blocks to erase.
        /// </summary>
        public bool IsApplyEraseToFile(string fileName)
        {
            return IsForFile(fileName) && !string.IsNullOrWhiteSpace(EraseStartBlock) && !string.IsNullOrWhiteSpace(EraseNumberOfBlocks);
        }

        /// <summary>
        /// True when these parameters are for that file and say where or how much to load.
        /// </summary>
        public bool IsApplyLoadToFile(string fileName)
        {
            return IsForFile(fileName) && (!string.IsNullOrWhiteSpace(LoadStartAddress) || !string.IsNullOrWhiteSpace(LoadSize));
        }

        /// <summary>
        /// The same file, by its path or by the name under which the packet holds it: "sub/a.bin"
        /// is the file "C:\x\sub\a.bin".
        /// </summary>
        private bool IsForFile(string fileName)
        {
            if (string.IsNullOrWhiteSpace(FileName) || string.IsNullOrWhiteSpace(fileName))
                return false;
            string own = FileName.Replace('\\', '/');
            string other = fileName.Replace('\\', '/');
            return own.Equals(other, StringComparison.OrdinalIgnoreCase) ||
                   own.EndsWith("/" + other, StringComparison.OrdinalIgnoreCase) ||
                   other.EndsWith("/" + own, StringComparison.OrdinalIgnoreCase);
        }
    }
}
