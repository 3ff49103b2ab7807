using System.IO;
using System.Linq;

namespace kPacketRead
{
    public static class kPacketReader
    {
        /// <summary>
        /// The firmware type of a file, from its extension: one of packetCreator.supportedTypes
        /// ("fw", "fpga", "mf"), "fw" also for a .kfw firmware file (its CRC in its last two bytes).
        /// Null for any other file.
        /// </summary>
        public static string getFileType(string path)
        {
            string extension = Path.GetExtension(path).TrimStart('.').ToLower();
            if (extension == "kfw")
                return "fw";
            return KPacketModel.packetCreator.supportedTypes.FirstOrDefault(t => t.ToLower() == extension);
        }
    }
}
