using System;
using System.IO;
using kPacketRead;

namespace KPacketModel
{
    /// <summary>
    /// Creates a packet from a script: KPacketModel script.xml [--web]
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (args.Length < 1)
            {
                Console.WriteLine("usage: KPacketModel <script.xml> [--web]");
                return 2;
            }
            string script = Path.GetFullPath(args[0]);
            if (!packetCreator.loadScript(script))
            {
                Console.WriteLine("The script file is not correct, or parameters are missing.");
                return 1;
            }
            // Names in the script are relative to its folder; a '/' in a relative name is a subfolder
            // that the packet keeps. A full name keeps what follows its last '\' (a saved script
            // writes "C:\x\sub/a.bin").
            string scriptDir = Path.GetDirectoryName(script);
            int count = packetCreator.files.Length;
            packetCreator.xmlfiles = new string[count];
            packetCreator.types = new string[count];
            packetCreator.sizes = new string[count];
            packetCreator.crcs = new string[count];
            for (int i = 0; i < count; i++)
            {
                string name = packetCreator.files[i];
                packetCreator.files[i] = Path.Combine(scriptDir, name);
                packetCreator.xmlfiles[i] = !Path.IsPathRooted(name) ? name
                    : name.Contains("\\") ? name.Substring(name.LastIndexOf('\\') + 1) : Path.GetFileName(name);
                long size = 0;
                packetCreator.crcs[i] = packetCreator.getFileCrc(packetCreator.files[i], ref size);
                if (packetCreator.crcs[i] == null)
                {
                    Console.WriteLine("- File not found: " + name);
                    Console.WriteLine("The script file is not correct, or parameters are missing.");
                    return 1;
                }
                packetCreator.sizes[i] = size.ToString();
                packetCreator.types[i] = kPacketReader.getFileType(packetCreator.files[i]);
                if (packetCreator.types[i] == null)
                {
                    Console.WriteLine("- File type not supported: " + name);
                    Console.WriteLine("The script file is not correct, or parameters are missing.");
                    return 1;
                }
            }
            string outputDir = Path.Combine(scriptDir, packetCreator.outputDir ?? "");
            Directory.CreateDirectory(outputDir);
            packetCreator.fileName = Path.Combine(outputDir, packetCreator.outputFile);
            // info.xml is written to, and zipped from, the working folder.
            Environment.CurrentDirectory = outputDir;
            packetCreator.CreateXml();
            return packetCreator.createZipFile(args.Length > 1 && args[1] == "--web") ? 0 : 1;
        }
    }
}
