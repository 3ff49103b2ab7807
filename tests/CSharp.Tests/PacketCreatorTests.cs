/*
 * Tests the packet builder end to end. Each test gets a temp folder holding a 3000-byte file and a
 * 9-byte file in a subfolder, and writes an XML script naming them. It then runs Program.Main or
 * the static packetCreator members, and opens the resulting zip to check its entries, encryption
 * and info.xml manifest. Parallel runs are disabled for the assembly because the tests change
 * console output, the current directory and state held statically in packetCreator.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using Ionic.Zip;
using kPacketRead;
using KPacketModel;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace CSharp.Tests
{
    public class PacketCreatorTests : IDisposable
    {
        /// <summary>
        /// xUnit builds a new instance for each test, so each test gets its own unique folder.
        /// </summary>
        readonly string dir = Path.Combine(Path.GetTempPath(), "kpt-" + Guid.NewGuid().ToString("N"));
        /// <summary>
        /// The current directory and console writer are kept so Dispose can restore them.
        /// </summary>
        readonly string cwd = Environment.CurrentDirectory;
        readonly TextWriter console = Console.Out;
        readonly StringWriter output = new StringWriter();

        public PacketCreatorTests()
        {
            Directory.CreateDirectory(Path.Combine(dir, "sub"));
            // Byte i is i*7 truncated to 8 bits, for example i=40 gives 280, stored as 24; the
            // 3000 length reappears in size and LoadSize checks.
            File.WriteAllBytes(Path.Combine(dir, "main.fw"), Enumerable.Range(0, 3000).Select(i => (byte)(i * 7)).ToArray());
            File.WriteAllText(Path.Combine(dir, "sub", "logic.fpga"), "123456789");
            Console.SetOut(output);
        }

        public void Dispose()
        {
            Console.SetOut(console);
            Environment.CurrentDirectory = cwd;
            Directory.Delete(dir, true);
        }

        /// <summary>
        /// Overwrites script.xml in the test folder, with each name becoming a File element, and
        /// uses an output folder and file name relative to the script.
        /// </summary>
        string Script(params string[] files)
        {
            var path = Path.Combine(dir, "script.xml");
            File.WriteAllText(path, "<Telvilor><Model name='VS-88' /><Version name='1.0' /><OutputDir name='out' /><OutputFile name='fw.kpt' /><FileList>" +
                string.Concat(files.Select(f => "<File name='" + f + "'/>")) + "</FileList></Telvilor>");
            return path;
        }

        [Fact]
        public void ScriptBecomesPasswordProtectedPacketWithManifest()
        {
            // Exit code 0 means success, and the packet is expected under out beside the script.
            Assert.Equal(0, Program.Main(new[] { Script("main.fw", "sub/logic.fpga") }));
            using (var zip = ZipFile.Read(Path.Combine(dir, "out", "fw.kpt")))
            {
                // Directory entries are dropped and names sorted, so the order of zip entries does
                // not matter.
                Assert.Equal(new[] { "info.xml", "main.fw", "sub/logic.fpga" }, zip.Entries.Where(e => !e.IsDirectory).Select(e => e.FileName).OrderBy(n => n));
                Assert.True(zip["main.fw"].UsesEncryption);
                // The password must be set before encrypted entries such as info.xml can be read.
                zip.Password = "123";
                var info = XDocument.Load(zip["info.xml"].OpenReader());
                var manifest = info.Descendants("File").ToDictionary(f => (string)f.Attribute("name"));
                Assert.Equal("31c3", (string)manifest["sub/logic.fpga"].Attribute("crc"));
                Assert.Equal("fpga", (string)manifest["sub/logic.fpga"].Attribute("type"));
                // Each manifest entry is extracted and its checksum recomputed with a KCRC seeded
                // 0, formatted as four lowercase hex digits, and its byte count compared.
                foreach (var entry in manifest)
                {
                    var bytes = new MemoryStream();
                    zip[entry.Key].Extract(bytes);
                    var crc = new KCRC(0);
                    Assert.Equal((string)entry.Value.Attribute("crc"), crc.ComputeChecksum(bytes.ToArray()).ToString("x4"));
                    Assert.Equal((string)entry.Value.Attribute("size"), bytes.Length.ToString());
                }
            }
        }

        [Fact]
        public void WebPacketHasNoPasswordAndItsOwnName()
        {
            // The --web flag is expected to write an unencrypted .kptw and no .kpt.
            Assert.Equal(0, Program.Main(new[] { Script("main.fw"), "--web" }));
            using (var zip = ZipFile.Read(Path.Combine(dir, "out", "fw.kptw")))
                Assert.False(zip["main.fw"].UsesEncryption);
            Assert.False(File.Exists(Path.Combine(dir, "out", "fw.kpt")));
        }

        [Fact]
        public void SavedScriptAndTemplateLoadBack()
        {
            Assert.True(packetCreator.loadScript(Script("main.fw", "sub/logic.fpga")));
            // These values differ from the ones set after saving, so the reload must restore them
            // from the saved file.
            packetCreator.packetSize = "200";
            packetCreator.IsLoadDoneSend = true;
            packetCreator.files = new[] { Path.Combine(dir, "main.fw"), Path.Combine(dir, "sub", "logic.fpga") };
            packetCreator.xmlfiles = new[] { "main.fw", "sub/logic.fpga" };
            packetCreator.types = new[] { "fw", "fpga" };
            packetCreator.sizes = new[] { "3000", "9" };
            packetCreator.crcs = new[] { "1", "2" };
            packetCreator.FileParamList.Add(new PacketFileParam { FileName = "sub/logic.fpga", EraseStartBlock = "4", EraseNumberOfBlocks = "2" });
            packetCreator.AdvancedParamSet = new AdvancedParamSet();
            packetCreator.AdvancedParamSet.Init();
            packetCreator.AdvancedParamSet.TcpParam.IsWaitAndHandshakeAfterUploading = true;
            var saved = Path.Combine(dir, "saved.xml");
            packetCreator.SaveScript(saved);

            // Changed so that the asserts below prove loadScript restored the saved values.
            packetCreator.packetSize = "1";
            packetCreator.IsLoadDoneSend = false;
            Assert.True(packetCreator.loadScript(saved));
            Assert.Equal("200", packetCreator.packetSize);
            Assert.True(packetCreator.IsLoadDoneSend);
            Assert.Equal(new[] { "VS-88" }, packetCreator.modelList);
            Assert.Equal("1.0|out|fw.kpt", packetCreator.version + "|" + packetCreator.outputDir + "|" + packetCreator.outputFile);
            // Loaded paths are expected to be joined to the script's folder, with the slash from
            // the XML kept.
            Assert.Equal(new[] { Path.Combine(dir, "main.fw"), Path.Combine(dir, "sub/logic.fpga") }, packetCreator.files);
            var param = packetCreator.FileParamList.Single();
            // The file's type is expected to come back as the parameter's FirmType.
            Assert.Equal("4|2|fpga", param.EraseStartBlock + "|" + param.EraseNumberOfBlocks + "|" + param.FirmType);
            Assert.True(param.IsApplyEraseToFile("sub/logic.fpga"));
            Assert.False(param.IsApplyLoadToFile("sub/logic.fpga"));
            Assert.True(packetCreator.AdvancedParamSet.TcpParam.IsWaitAndHandshakeAfterUploading);
            // This value was never set, so it must survive Init and the save and load round trip.
            Assert.Equal("0x08", packetCreator.AdvancedParamSet.UdpParam.CommunicationTest.Header);

            // createScriptTemplate writes into the current directory, and Dispose restores the old
            // one.
            Environment.CurrentDirectory = dir;
            packetCreator.createScriptTemplate();
            Assert.True(packetCreator.loadScript(Path.Combine(dir, "template_script.xml")));
            Assert.Equal(new[] { "_MODEL1_", "_MODEL2_" }, packetCreator.modelList);
            Assert.Equal(new[] { "_PATH1_", "_PATH2_" }, packetCreator.files);
        }

        [Fact]
        public void FolderWithPacketBecomesNewPacket()
        {
            // A packet is built first, then moved into src as old.kpt to serve as input.
            Assert.Equal(0, Program.Main(new[] { Script("main.fw") }));
            var src = Path.Combine(dir, "src");
            Directory.CreateDirectory(src);
            File.Move(Path.Combine(dir, "out", "fw.kpt"), Path.Combine(src, "old.kpt"));
            File.WriteAllText(Path.Combine(src, "extra.mf"), "mf");
            var dst = Path.Combine(dir, "new.kpt");
            // A build to a .kptw before this one leaves the password of the package as it is.
            Assert.True(packetCreator.CreateFenvitixKpt("FX-1", Path.Combine(dir, "sub"), Path.Combine(dir, "web.kptw")));
            // The old packet is expected to be unpacked into src and removed, while extra.mf
            // stays.
            Assert.True(packetCreator.CreateFenvitixKpt("FX-1", src, dst));
            Assert.Equal(new[] { "extra.mf", "main.fw" }, Directory.GetFiles(src).Select(Path.GetFileName).OrderBy(n => n));
            using (var zip = ZipFile.Read(dst))
            {
                zip.Password = "123";
                var info = XDocument.Load(zip["info.xml"].OpenReader());
                Assert.Equal("FX-1", (string)info.Root.Element("Model").Attribute("name"));
                // The new package is expected to keep the first file's size as LoadSize and to
                // carry a Usb handshake flag set to true.
                Assert.Equal("3000", (string)info.Descendants("FileParam").First().Attribute("LoadSize"));
                Assert.Equal("true", (string)info.Descendants("Usb").Single().Attribute("IsWaitAndHandshakeAfterUploading"));
            }
        }

        /// <summary>
        /// Covers a listed file that does not exist, and a script that lists itself.
        /// </summary>
        [Theory]
        [InlineData("sub/gone.fw")]
        [InlineData("script.xml")]
        public void IncorrectScriptMakesNoPacket(string file)
        {
            Assert.Equal(1, Program.Main(new[] { Script("main.fw", file) }));
            Assert.Contains("The script file is not correct, or parameters are missing.", output.ToString());
            Assert.False(File.Exists(Path.Combine(dir, "out", "fw.kpt")));
        }

        [Fact]
        public void FolderPacketThatCannotBeWrittenReportsFailure()
        {
            // The destination's folder does not exist, so the build must return false and leave no
            // file.
            var dst = Path.Combine(dir, "no-such-folder", "new.kpt");
            Assert.False(packetCreator.CreateFenvitixKpt("FX-1", Path.Combine(dir, "sub"), dst));
            Assert.False(File.Exists(dst));

            // A package that holds a file already beside it: the build fails and the folder stays as it was.
            File.WriteAllText(Path.Combine(dir, "extra.mf"), "mf");
            Assert.Equal(0, Program.Main(new[] { Script("main.fw", "extra.mf") }));
            var src = Path.Combine(dir, "src");
            Directory.CreateDirectory(src);
            File.Move(Path.Combine(dir, "out", "fw.kpt"), Path.Combine(src, "old.kpt"));
            File.WriteAllText(Path.Combine(src, "main.fw"), "loose");
            // src must stay as it was: the loose file keeps its text, old.kpt remains, and no
            // old_temp folder is left in the test folder.
            Assert.False(packetCreator.CreateFenvitixKpt("FX-1", src, Path.Combine(dir, "new.kpt")));
            Assert.Equal(new[] { "main.fw", "old.kpt" }, Directory.GetFiles(src).Select(Path.GetFileName).OrderBy(n => n));
            Assert.Equal("loose", File.ReadAllText(Path.Combine(src, "main.fw")));
            Assert.False(Directory.Exists(Path.Combine(dir, "old_temp")));
        }
    }
}
