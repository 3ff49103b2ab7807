using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using System.Xml;
using System.IO;
using kPacketRead;
using Ionic.Zip;

namespace KPacketModel
{
    /// <summary>
    /// files, xmlfiles, crcs, types and sizes are parallel arrays. Index i describes the same file
    /// in each of them, and all state is static and shared by every call.
    /// </summary>
    public class packetCreator
    {
        // list of supported firmware types
        public static string[] supportedTypes = new string[] { "fw", "fpga", "mf" };
        // the model name
        public static string modelName = "";
        // the model names, in case it is a list
        public static string modelNames = "";
        // the file names, added using '?' as delimeter
        public static string fileNames = "";
        // the list of files
        public static string[] files;
        /// <summary>
        /// These are the names as written in the manifest, relative to the archive, possibly with a
        /// subfolder and '/'.
        /// </summary>
        public static string[] xmlfiles;
        // list of crcs
        public static string[] crcs;
        // types List
        public static string[] types;
        // size List
        public static string[] sizes;
        // model list
        public static string[] modelList;
        // packet size
        public static string packetSize = "150";
        // is model list for multiple models
        public static bool isList = false;
        // the version
        public static string version = "";
        // file name
        public static string fileName = "archive.zip";
        // output file
        public static string outputFile = "";
        // output dir
        public static string outputDir = "";
        // addtional parameters
        public static bool fs_format = false;
        // crc calculator
        public static KCRC kcrc = new KCRC(0);
        // password
        private static string _password = "123";

        public static string Password
        {
            get
            {
                return _password;
            }
            set { _password = value; }
        }

        /// <summary>
        /// Should the model be check by a exact match or as a sub of beginning.
        /// For Fenvitix case it will be true.
        /// </summary>
        public static bool IsModelNamePrecise { get; set; }

        /// <summary>
        /// Flag specifies whether after finishing fimrware burning in slave system the master system should send an “Load Done” command to slave board in order to release that from its boot loader.
        /// </summary>
        public static bool IsLoadDoneSend { get; set; }

        /// <summary>
        /// Advanced parameters for establishing and testing communication, flow control between boards, protocol headers, etc.
        /// <param name="Udp">Udp parameters</param>
        /// <param name="Tcp">Tcp parameters</param>
        /// <param name="Serial">Serial parameters</param>
        /// <param name="Usb">Usb parameters</param>
        /// <example>
        /// << AdvancedParams>
        ///   << Udp MaxRetries="25" WaitResponseTimeOut="800" SendResponseTimeOut="1500" LoadDonePreDelayMins="2" >
        ///     << CommunicationTest Header="0x08" Sendindex="0x01" Packetsize="10" Timeout="100" />
        ///     << MulticastSet Sendindex="0x00" Timeout="200" FailTimeOut="200" />
        ///   </Udp>
        ///   << Tcp MaxRetries="25" WaitResponseTimeOut="800" SendResponseTimeOut="1500" LoadDonePreDelayMins="2">
        ///     << CommunicationTest Header="0x08" Sendindex="0x01" Packetsize="10" Timeout="100" />
        ///     << MulticastSet Sendindex="0x00" Timeout="200" FailTimeOut="200" />
        ///   </Tcp>
        ///   << Serial MaxRetries="25" WaitResponseTimeOut="800" SendResponseTimeOut="1500" LoadDonePreDelayMins="2"/>
        ///   << Usb MaxRetries="25" WaitResponseTimeOut="800" SendResponseTimeOut="1500" LoadDonePreDelayMins="2"/>
        /// </ AdvancedParams>
        /// </example>
        /// </summary>
        public static AdvancedParamSet AdvancedParamSet { get; set; }

        /// <summary>
        /// Parameters used for each file erease and load to specific circuit or memory device during upgrade procedure 
        /// </summary>
        public static List<PacketFileParam> FileParamList { get; set; }

        /// <summary>
        /// Create a zip archive file from the list of files.
        /// </summary>
        /// <returns>True if success, false otherwise</returns>
        public static bool createZipFile()
        {
            return createZipFile(false);
        }

        /// <summary>
        /// Create a zip archive file from the list of files.
        /// </summary>
        /// <returns>True if success, false otherwise</returns>
        public static bool createZipFile(bool forWeb)
        {
            try
            {
                using (ZipFile zip = new ZipFile())
                {
                    // add the password support for web
                    if (!forWeb)
                    {
                        // add the password
                        zip.Password = Password;
                    }
                    List<string> subDirFiles = new List<string>();
                    Console.WriteLine("\r\nCompressing files");
                    // go through the files
                    for (int i = 0; i < files.Length; i++)
                    {
                        Console.WriteLine("- Compressing file " + files[i] + "...");
                        // A manifest name with '/' marks a file inside a subfolder. The whole
                        // folder is added once, under its own name, and the folders already added
                        // are tracked so repeats are skipped. Files without '/' go to the archive
                        // root.
                        if (xmlfiles[i].Contains("/")) {
                            string subDirName = xmlfiles[i].Substring(0, xmlfiles[i].IndexOf("/"));
                            if (files[i].Contains(subDirName))
                            {
                                // For files "C:\x\sub\a.bin" and xmlfiles "sub/a.bin", the folder
                                // added is "C:\x\sub".
                                string directoryName = Path.Combine(files[i].Substring(0, files[i].IndexOf(subDirName)), subDirName);
                                if(!subDirFiles.Contains(directoryName))
                                {
                                    zip.AddDirectory(directoryName, subDirName);
                                    subDirFiles.Add(directoryName);
                                }

                            }
                        }
                        else
                        {
                            zip.AddFile(files[i], ".");
                        }
                    }
                    // now add the xml file
                    zip.AddFile("info.xml");
                    // save the file
                    Console.WriteLine("\r\nCreating '" + fileName + "' file...");
                    // The web variant has no password and gets a "w" suffix, so "out.kpt" becomes
                    // "out.kptw".
                    zip.Save(fileName + (forWeb ? "w" : ""));
                    return true;
                }
            }
            catch (Exception)
            {
                // Any failure, including a missing file or arrays of different lengths, ends up
                // here with the same message.
                Console.WriteLine("The script file is not correct, or parameters are missing.");
                return false;
            }
        }

        /// <summary>
        /// Creates the XML info file
        /// </summary>
        public static void CreateXml()
        {
            Console.WriteLine("\r\nCreating XML info file");
            // The manifest is written to the current working directory, and any earlier info.xml
            // there is overwritten.
            TextWriter tw = new StreamWriter("info.xml");
            // write the xml data
            tw.WriteLine(getXml(false));
            // close
            tw.Close();
            tw.Dispose();
        }

        /// <summary>
        /// Save the current status to the script file
        /// </summary>
        /// <param name="file">The script file path</param>
        public static void SaveScript(string file)
        {
            TextWriter tw = new StreamWriter(file);
            // write the xml data
            tw.WriteLine(getXml(true));
            // close
            tw.Close();
        }

        /// <summary>
        /// Returns the info.xml string structure.
        /// </summary>
        /// <returns>The XML string</returns>
        public static string getXml(bool isScript)
        {
            string ret = "<Telvilor>\r\n";
            string fs = fs_format ? "yes" : "no";
            // isList chooses between modelList and the single modelName. Only one of them ends up
            // in the output.
            if (isList)
            {
                for (int i = 0; i < modelList.Length; i++)
                    ret += "  <Model name='" + modelList[i] + "' />\r\n";
            }
            else
            {
                ret += "  <Model name='" + modelName + "' />\r\n";
            }
            ret += "  <Version name='" + version + "' />\r\n";
            ret += "  <PacketSize name='" + packetSize + "' />\r\n";
            ret += "  <FSFormat name='" + fs + "' />\r\n";
            ret += "  <PreciseModelName name='" + (IsModelNamePrecise ? "yes" : "no") + "' />\r\n";
            ret += "  <IsLoadDoneSend name='" + (IsLoadDoneSend ? "yes" : "no") + "' />\r\n";
            // OutputDir and OutputFile exist only in scripts, never in the packaged manifest.
            if (isScript)
            {
                ret += "  <OutputDir name='" + outputDir + "' />\r\n";
                ret += "  <OutputFile name='" + outputFile + "' />\r\n";
            }
            ret += "  <FileList>\r\n";
            StringBuilder fileListContent = new StringBuilder();
            for (int i = 0; i < files.Length; i++)
            {
                if (isScript)
                {
                    string fileForScript = GetFileForScript(i);
                    // Script entries keep the full source path so the script can be reloaded. The
                    // short form with no type, size or crc is used only when no parameter applies.
                    if (HasParam(files[i])) {
                        fileListContent.Append("\t").Append("\t").Append("<File name='" + fileForScript + "' type='" + types[i] + "' size='" + sizes[i] + "' crc='" + crcs[i] + "'>\r\n");
                        fileListContent.Append(GetParamXml(fileForScript));
                        fileListContent.Append("\t").Append("\t").Append("</File>\r\n");
                    } else {
                        fileListContent.Append("    <File name='" + fileForScript + "'/>\r\n");
                    }
                }else{
                    // The manifest uses names relative to the archive, matching where
                    // createZipFile put the files.
                    if (HasParam(xmlfiles[i])) {
                        fileListContent.Append("\t").Append("\t").Append("<File name='" + xmlfiles[i] + "' type='" + types[i] + "' size='" + sizes[i] + "' crc='" + crcs[i] + "'>\r\n");
                        fileListContent.Append(GetParamXml(xmlfiles[i]));
                        fileListContent.Append("\t").Append("\t").Append("</File>\r\n");
                    }else{
                        fileListContent.Append("    <File name='" + xmlfiles[i] + "' type='" + types[i] + "' size='" + sizes[i] + "' crc='" + crcs[i] + "'/>\r\n");
                    }
                }
            }
            // The advanced parameters must come after FileList and before the closing root tag.
            ret += fileListContent.ToString();
            ret += "  </FileList>\r\n";
            //add the advanced params
            if (AdvancedParamSet != null)
            {
                ret += AdvancedParamSet.GetSerializedXml();
            }
            ret += "</Telvilor>\r\n";

            return ret;
        }

        /// <summary>
        /// Checks if a type is supported
        /// </summary>
        /// <param name="type">The type to check</param>
        /// <returns></returns>
        public static bool isValidType(string type)
        {
            for (int i = 0; i < supportedTypes.Length; i++)
            {
                if (supportedTypes[i].ToLower().Equals(type.ToLower()))
                    return true;
            }
            return false;
        }

        /// <summary>
        /// Returns the CRC of the file
        /// </summary>
        /// <param name="file">The file path to check</param>
        /// <returns>The CRC</returns>
        public static string getFileCrc(string file, ref long size)
        {
            string fileCrc = null;
            // check if exists
            if (System.IO.File.Exists(file))
            {
                // open the stream
                using (FileStream memory = System.IO.File.Open(file,
                FileMode.Open, FileAccess.Read))
                {
                    // the bytes
                    byte[] fileData = null;
                    // binary reader
                    BinaryReader reader = new BinaryReader(memory);
                    // read all the bytes
                    fileData = reader.ReadBytes((int)memory.Length);
                    size = memory.Length;
                    if (isFile(file, "kfw"))
                    {
                        // get the CRC from the last bytes only
                        fileCrc = fileData[(size - 2)].ToString("x2").ToLower();
                        fileCrc += fileData[(size - 1)].ToString("x2").ToLower();
                    }
                    else
                    {
                        // initialize the CRC computation
                        kcrc.initCrc();
                        // compute the file crc
                        fileCrc = kcrc.ComputeChecksum(fileData).ToString("x4").ToLower();
                    }
                    memory.Close();
                }
            }
            // This is null when the file does not exist, and size is then left unchanged.
            return fileCrc;
        }

        /// <summary>
        /// Returns if the file is a specific extension
        /// </summary>
        /// <param name="filename">The file</param>
        /// <param name="extension">the extension</param>
        /// <returns>true if yes, false otherwise</returns>
        public static bool isFile(string filename, string extension)
        {
            // The extension is compared after lowercasing only the file name, so pass it in
            // lowercase. A name with no dot is compared whole.
            return (filename.Substring((filename.LastIndexOf('.') + 1)).ToLower().Equals(extension) == true);
        }

        /// <summary>
        /// Load the script file
        /// </summary>
        /// <param name="file">The path to the script file</param>
        /// <returns>true if the load worked, false otherwise</returns>
        public static bool loadScript(string file)
        {
            try
            {
                FileParamList = new List<PacketFileParam>();
                modelNames = "";
                fileNames = "";
                int nFiles = 0;
                // With no resolver, external entities and DTD references in the script are not
                // fetched.
                XmlTextReader reader = new XmlTextReader(@file);
                reader.XmlResolver = null;
                while (reader.Read())
                {
                    // check the elements
                    switch (reader.Name)
                    {
                        case "Model":
                            // Names keep their order and duplicates. The first one becomes
                            // modelName below.
                            modelNames += reader.GetAttribute("name") + "?";
                            nFiles++;
                            break;
                        case "Version":
                            version = reader.GetAttribute("name");
                            break;
                        case "File":
                            // The closing </File> tag has the same name. This check keeps it from
                            // being counted as a second file.
                            if (reader.IsStartElement()) {
                                string fileType = reader.GetAttribute("type");
                                string fileName = reader.GetAttribute("name");
                                fileNames += fileName + "?";
                                // check sub elements
                                if (reader.ReadToDescendant("FileParam"))
                                {  
                                    // add new param
                                    FileParamList.Add(new PacketFileParam() 
                                    {
                                        FileName = fileName,
                                        FirmType = fileType,
                                        EraseStartBlock = reader.GetAttribute("EraseStartBlock"),
                                        EraseNumberOfBlocks = reader.GetAttribute("EraseNumberOfBlocks"),
                                        EraseMemoryDeviceNumber = reader.GetAttribute("EraseMemoryDeviceNumber"),
                                        LoadStartAddress = reader.GetAttribute("LoadStartAddress"),
                                        LoadSize = reader.GetAttribute("LoadSize"),
                                        LoadMemoryDeviceNumber = reader.GetAttribute("LoadMemoryDeviceNumber")
                                    });
                                }
                            }
                            break;
                        case "PacketSize":
                            packetSize = reader.GetAttribute("name");
                            break;
                        case "OutputFile":
                            outputFile = reader.GetAttribute("name");
                            break;
                        case "OutputDir":
                            outputDir = reader.GetAttribute("name");
                            break;
                        case "FSFormat":
                            fs_format = reader.GetAttribute("name") == "yes";
                            break;
                        case "PreciseModelName":
                            IsModelNamePrecise = reader.GetAttribute("name") == "yes";
                            break;
                        case "IsLoadDoneSend":
                            IsLoadDoneSend = reader.GetAttribute("name") == "yes";
                            break;
                    }
                }
                // trim trailing whitespace
                modelNames = modelNames.TrimEnd();
                // create the list
                modelNames = modelNames.Substring(0, modelNames.LastIndexOf('?'));
                modelList = modelNames.Split('?');
                // check the list
                isList = true;
                // get the model name
                modelName = modelList[0];
                // trim trailing whitespace
                fileNames = fileNames.TrimEnd();
                // create the list
                fileNames = fileNames.Substring(0, fileNames.LastIndexOf('?'));
                files = fileNames.Split('?');
                // close the reader
                reader.Close();
                
                //deserialize the advanced parameters
                AdvancedParamSet = AdvancedParamSet.DesrializeXml(file);

                return true;
            }
            catch (Exception)
            {
                return false;
            }
        }

        /// <summary>
        /// Creates a script template
        /// </summary>
        public static void createScriptTemplate()
        {
            // dummy data
            modelName = "_MODEL_NAME_";
            version = "_VERSION_";
            // The template sets only files, not xmlfiles, types, sizes or crcs, which fits the
            // script form that writes names only.
            modelList = "_MODEL1_ _MODEL2_".Split(' ');
            files = "_PATH1_ _PATH2_".Split(' ');
            outputFile = "_KPT_FILE_NAME_";
            outputDir = "_KPT_FILE_DIRECTORY_";
            // save
            SaveScript("template_script.xml");
        }

        /// <summary>
        /// Create a kpt file, for Fenvitix use case.
        /// </summary>
        /// <param name="modelName"></param>
        /// <param name="srcDirPath"></param>
        /// <param name="dstKptFilePath"></param>
        /// <param name="isWaitAndHandshakeAfterUploading"></param>
        /// <returns></returns>
        public static bool CreateFenvitixKpt(string modelName, string srcDirPath, string dstKptFilePath, bool isWaitAndHandshakeAfterUploading = true)
        {
            bool isSuccess = false;
            try
            {
                if(!string.IsNullOrWhiteSpace(modelName) && !string.IsNullOrWhiteSpace(srcDirPath) && Directory.Exists(srcDirPath) && !string.IsNullOrWhiteSpace(dstKptFilePath))
                {
                    string[] srcFilePaths = GetFenvitixFilesForKpt(srcDirPath);
                    if (srcFilePaths != null && srcFilePaths.Length > 0)
                    {
                        int nFilesCnt = srcFilePaths.Length;
                        // init all file collections
                        files = new string[nFilesCnt];
                        xmlfiles = new string[nFilesCnt];
                        types = new string[nFilesCnt];
                        crcs = new string[nFilesCnt];
                        sizes = new string[nFilesCnt];

                        fs_format = false;
                        packetCreator.modelName = modelName;
                        isList = false;
                        version = "FenvitixKptVersion";
                        packetSize = "150";
                        outputDir = Path.GetDirectoryName(dstKptFilePath);
                        outputFile = Path.GetFileName(dstKptFilePath);
                        // createZipFile saves to fileName, so the package is written to the full
                        // destination path.
                        fileName = dstKptFilePath;

                        FileParamList = new List<PacketFileParam>();

                        for (int i = 0; i < nFilesCnt; i++)
                        {
                            // The five arrays are filled at the same index, which keeps them
                            // parallel.
                            AddFile(i, srcFilePaths[i]);
                        }

                        // The same handshake flag is applied to all four transports.
                        SetFenvitixAdvancedParamSet(isWaitAndHandshakeAfterUploading);

                        CreateXml();
                        // The result is the zip's: false when the package could not be written.
                        isSuccess = createZipFile();
                    }
                }
            }
            catch (Exception) { }

            return isSuccess;
        }

        private static bool HasParam(string fileName) {
            // This is true when any parameter entry applies to the file by its erase or load rule.
            return FileParamList != null && FileParamList.Count() > 0 && FileParamList.Any(x => x.IsApplyEraseToFile(fileName) || x.IsApplyLoadToFile(fileName));
        }

        private static string GetParamXml(string fileName) {
            StringBuilder paramNode = new StringBuilder();
            paramNode.Append("\t").Append("\t").Append("\t").Append("<FileParam");
            // When several entries match, only the first is written. It is non-null here because
            // HasParam was checked before every call.
            PacketFileParam fileParam = FileParamList.FirstOrDefault(x => x.IsApplyEraseToFile(fileName) || x.IsApplyLoadToFile(fileName));
            if (fileParam.IsApplyEraseToFile(fileName))
            {
                paramNode.Append(
                    " EraseStartBlock='" + fileParam.EraseStartBlock + "'" +
                    " EraseNumberOfBlocks='" + fileParam.EraseNumberOfBlocks + "'" +
                    " EraseMemoryDeviceNumber='" + fileParam.EraseMemoryDeviceNumber + "'");
            }
            if (fileParam.IsApplyLoadToFile(fileName))
            {
                paramNode.Append(
                    " LoadStartAddress='" + fileParam.LoadStartAddress + "'" +
                    " LoadSize='" + fileParam.LoadSize + "'" +
                    " LoadMemoryDeviceNumber='" + fileParam.LoadMemoryDeviceNumber + "'");
            }
            paramNode.Append("/>\r\n");
            return paramNode.ToString();
        }

        /// <summary>
        /// Removes one of the files
        /// </summary>
        /// <param name="index">The file index</param>
        private void deleteIndex(int index)
        {
            // delete from the list
            files = deleteArrayIndex(files, index);
            // All five arrays must lose the same index to stay parallel.
            xmlfiles = deleteArrayIndex(xmlfiles, index);
            crcs = deleteArrayIndex(crcs, index);
            types = deleteArrayIndex(types, index);
            sizes = deleteArrayIndex(sizes, index);
        }

        /// <summary>
        /// remove one item from string array
        /// </summary>
        /// <param name="array">The array</param>
        /// <param name="index">The index to remove</param>
        private string[] deleteArrayIndex(string[] array, int index)
        {
            List<string> list = new List<string>(array);
            // This throws when index is outside the array.
            list.RemoveAt(index);
            return list.ToArray();
        }

        /// <summary>
        /// Adds a file to all the file collections
        /// </summary>
        /// <param name="index">The file index</param>
        /// <param name="file">The file path</param>
        private static void AddFile(int index, string file)
        {
            long size = 0;
            string fCrc = getFileCrc(file, ref size);
            sizes[index] = size.ToString();
            crcs[index] = fCrc;
            files[index] = file;
            string type = kPacketReader.getFileType(file);
            // Every added file gets its own parameter entry with only its type and LoadSize set,
            // equal to the file size in bytes.
            FileParamList.Add(new PacketFileParam()
            {
                FileName = file,
                FirmType = type,
                LoadSize = size.ToString()
            });
            types[index] = type;
            string xmlfile = Path.GetFileName(file);
            // replace any '&'
            xmlfile = xmlfile.Replace("&", "&amp;");
            xmlfiles[index] = xmlfile;
        }

        private static void SetFenvitixAdvancedParamSet(bool isWaitAndHandshakeAfterUploading)
        {
            AdvancedParamSet = new AdvancedParamSet();
            AdvancedParamSet.Init();

            AdvancedParamSet.UdpParam.IsWaitAndHandshakeAfterUploading = isWaitAndHandshakeAfterUploading;
            AdvancedParamSet.TcpParam.IsWaitAndHandshakeAfterUploading = isWaitAndHandshakeAfterUploading;
            AdvancedParamSet.SerialParam.IsWaitAndHandshakeAfterUploading = isWaitAndHandshakeAfterUploading;
            AdvancedParamSet.UsbParam.IsWaitAndHandshakeAfterUploading = isWaitAndHandshakeAfterUploading;
        }

        private static string[] GetFenvitixFilesForKpt(string srcDirPath)
        {
            string[] srcFiles = null;
            try
            {
                if (!string.IsNullOrWhiteSpace(srcDirPath) && Directory.Exists(srcDirPath))
                {
                    string[] dirFiles = Directory.GetFiles(srcDirPath);
                    if (dirFiles != null && dirFiles.Length > 0)
                    {
                        List<string> allSrcFiles = new List<string>();
                        foreach (string dirFile in dirFiles)
                        {
                            // The extension is compared on the lowercased path, so ".KPT" and
                            // ".Kptw" also count as packages.
                            if (Path.GetExtension(dirFile.ToLower()) == ".kpt" || 
                                Path.GetExtension(dirFile.ToLower()) == ".kptw")    // unzip kpt file contents
                            {
                                List<string> innerFiles = UnzipKptFile(dirFile);
                                if (innerFiles != null && innerFiles.Count > 0)
                                {
                                    // Unpacked contents go to the front of the list. They come
                                    // before loose files, and a package processed later goes ahead
                                    // of one processed earlier.
                                    allSrcFiles.InsertRange(0, innerFiles);
                                }
                            }
                            else
                            {
                                allSrcFiles.Add(dirFile);
                            }
                        }

                        srcFiles = allSrcFiles.ToArray();
                    }
                }
            }
            catch (Exception) { }

            return srcFiles;
        }

        private static List<string> UnzipKptFile(string srcFilePath)
        {
            List<string> innerFilesPath = new List<string>();
            string extractToDir = null;
            try
            {
                using (ZipFile zip = ZipFile.Read(srcFilePath))
                {
                    // The password follows the package being read: a ".kptw" package has none, any
                    // other opens with the fixed one.
                    zip.Password = Path.GetExtension(srcFilePath).ToLower() != ".kptw" ? "123" : string.Empty;
                    // The temporary folder goes one level above the source folder. For example,
                    // "C:\pk\src\a.kpt" extracts to "C:\pk\a_temp".
                    extractToDir = Path.Combine(Path.GetDirectoryName(Path.GetDirectoryName(srcFilePath)), Path.GetFileNameWithoutExtension(srcFilePath) + "_temp");
                    // The trailing separator keeps "C:\pk\a_temp2\x" from passing the prefix check
                    // meant for "C:\pk\a_temp".
                    string extractRoot = Path.GetFullPath(extractToDir).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
                    // Every entry is checked before anything is extracted. One entry that resolves
                    // outside the folder stops the whole package, and the catch below fails the
                    // build and leaves the source file undeleted.
                    foreach (ZipEntry entry in zip)
                    {
                        string entryPath = Path.GetFullPath(Path.Combine(extractToDir, entry.FileName));
                        if (!entryPath.StartsWith(extractRoot, StringComparison.OrdinalIgnoreCase))
                        {
                            throw new IOException("Archive entry '" + entry.FileName + "' is outside of the extraction directory.");
                        }
                    }
                    zip.ExtractAll(extractToDir, ExtractExistingFileAction.OverwriteSilently);
                    // Only top-level files are collected. Anything the package holds in subfolders
                    // is extracted, then deleted with the folder.
                    string[] zipFiles = Directory.GetFiles(extractToDir);
                    foreach (string zipFile in zipFiles)
                    {
                        // This is a substring test on the full path, so any file whose path
                        // contains "info.xml" is skipped, not only the manifest.
                        if (!zipFile.Contains("info.xml"))
                        {
                            string newFilePath = Path.Combine(Path.GetDirectoryName(srcFilePath), Path.GetFileName(zipFile));
                            // The copy does not overwrite. If a file with the same name already
                            // sits next to the package, this throws and the catch below fails the
                            // build.
                            File.Copy(zipFile, newFilePath);
                            innerFilesPath.Add(newFilePath);
                        }
                    }
                    Directory.Delete(extractToDir, true);
                }

                // The source package is removed after unpacking, so the source folder is changed
                // for good. A second run sees the loose files instead of the package.
                File.Delete(srcFilePath);
            }
            catch (Exception ex)
            {
                Console.WriteLine("Error :" + ex.Message);
                // The package stays, so the files copied from it and the temporary folder go, and
                // the failure is passed on: the build reports it instead of leaving the files out.
                innerFilesPath.ForEach(File.Delete);
                if (Directory.Exists(extractToDir)) Directory.Delete(extractToDir, true);
                throw;
            }

            return innerFilesPath;
        }

        private static string GetFileForScript(int index) {
            try{
                string fileForScript = files[index];
                if (xmlfiles[index].Contains("/")) {
                    string subDirName = xmlfiles[index].Substring(0, xmlfiles[index].IndexOf("/"));
                    if (files[index].Contains(subDirName))
                    {
                        // With files "C:\x\sub\a.bin" and xmlfiles "sub/a.bin", the result is
                        // "C:\x\sub/a.bin".
                        fileForScript = files[index].Substring(0, files[index].IndexOf(subDirName)) + xmlfiles[index];
                    }
                }
                // This returns null if the arrays are shorter than index.
                return fileForScript;
            }catch(Exception){
            }
            return null;
        }
    }
}
