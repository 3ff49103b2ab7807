' Loads, holds, edits and saves a catalogue of device drivers arranged as vendors, devices and
' revisions, and reads and writes single driver files in a key=value line format. One shared
' instance is created under a mutex and filled from a cached structure file or rebuilt from the
' full configuration; the static loaders replace that instance outright. An import runs through
' Encryption.LoadFile, then ParseStream and ParseLine fill the shared tmpDriver, and AddDriver
' merges it into Vendors by vendor name, ignoring case. Writing goes the other way through
' WriteDriverFile and the line builders. Saves run as tracked tasks, so later saves and finish
' requests wait for earlier ones, with completion events raised on the caller's synchronization
' context.
Imports System.IO
Imports System.Xml.Serialization
Imports KConfigData.DriverParams

Public Class Drivers

#Region "Class Data"

    ''' <summary>
    ''' File and folder names used to build paths. PopulateRevisionFromFile joins CONFIG_DRIVERS_DIR
    ''' and DRV_DIR under the folder of defaultFileName, giving ...\ConfigDriversDir\DrvDir.
    ''' CopyConfigDriversDir copies into a ConfigDriversDir subfolder of its target. DRIVERS_TREE
    ''' names the commands tree file that GetCommandsTreeXml keeps beside the drivers file.
    ''' </summary>
    Public Const DRIVERS_3 = "Drivers3.xml"
    Public Const CONFIG_DRIVERS = "ConfigDrivers.xml"
    Public Const DRIVERS_TREE = "driversTree.xml"
    Public Const CONFIG_DRIVERS_DIR = "ConfigDriversDir"
    Public Const CONFIG_DRIVERS_STRUCT = "ConfigDriversStruct.xml"
    Public Const DRV_DIR = "DrvDir"

    ''' <summary>
    ''' Shared path whose folder is the base for GetPath, LoadDefault, PopulateRevisionFromFile and
    ''' the commands tree. The DriversFileName setter and SetDefaultDriverFileName both write it,
    ''' and the parameterless SaveAsync saves to it. It must be set before the first GetInstance for
    ''' LoadDefault to use it.
    ''' </summary>
    Private Shared defaultFileName As String = "Drivers.xml"
    ''' <summary>
    ''' Overwrite modes are only stored and returned by this class. BrowseFiles and the download
    ''' handler reset the mode to OVERWRITE_MODE_NA before importing a batch, so a choice made for
    ''' one batch does not carry into the next.
    ''' </summary>
    Public Const OVERWRITE_MODE_NA As Integer = 0
    Public Const OVERWRITE_MODE_ALL As Integer = 1
    Public Const OVERWRITE_MODE_NONE As Integer = 2

    ''' <summary>
    ''' Query command and reply text is written with each ";" replaced by the two characters
    ''' backslash and t. A Visual Basic string literal has no escapes, so this is not a tab.
    ''' ParseStream turns them back into ";" after splitting a query block on ";". Example: "A;B" is
    ''' stored as "A\tB".
    ''' </summary>
    Private Const DELIMITER As String = ";"
    Private Const DELIMITER_REPLACER As String = "\t"
    ''' <summary>
    ''' A line equal to this word opens a query block in ParseStream, and GetQueryDriverLine writes
    ''' the same word as the first line of every block.
    ''' </summary>
    Public Const QUERY = "QUERY"

    Private Shared overwriteMode As Integer = OVERWRITE_MODE_NA
    ''' <summary>
    ''' Scratch record shared by every parse. AddDriverFromFile, DecryptDriverFile and
    ''' PopulateRevisionFromFile each replace it with a fresh DriverFile that has empty command and
    ''' query lists, then ParseLine and QueryParse write into it. Because it is shared and not
    ''' locked, two parses must not run at the same time.
    ''' </summary>
    Private Shared tmpDriver As DriverFile
    ''' <summary>
    ''' Guards only the create-or-reuse check in GetInstance; the save list, tmpDriver and Vendors
    ''' are read and written without it.
    ''' </summary>
    Private Shared _mu As New System.Threading.Mutex

    ''' <summary>
    ''' DriversSaved follows each successful Save or DoSaveAsync. SavingFinishedByRequest comes only
    ''' from RequestSavingFinished. DriverFilesDownload follows the import of a batch of downloaded
    ''' drivers.
    ''' </summary>
    Public Shared Event DriversSaved(sender As Object, e As EventArgs)
    Public Shared Event SavingFinishedByRequest(sender As Object, e As EventArgs)
    Public Shared Event DriverFilesDownload(sender As Object, e As EventArgs)

    Public Shared Property IsLoadingConfig As Boolean

    ''' <summary>
    ''' Root of the catalogue: each Vendor holds devices, each device holds revisions, and each
    ''' revision holds commands. OldEncryptLoad reads a whole Drivers object back through
    ''' XmlSerializer, so this public property is part of the stored form.
    ''' </summary>
    Public Property Vendors As List(Of Vendor)

    ''' <summary>
    ''' Reads and writes the same shared field as SetDefaultDriverFileName, so either can be used.
    ''' </summary>
    Public Shared Property DriversFileName As String
        Get
            Return defaultFileName
        End Get

        Set(value As String)
            defaultFileName = value
        End Set
    End Property

    ''' <summary>
    ''' Format number from the DRV-FILE-FORMAT line. ParseStream and ParseFile reset it to 0, and
    ''' ParseLine uses it to choose how IR-SIGNAL lines are read. The format line must therefore
    ''' come before those lines, and WriteDriverFile writes it first.
    ''' </summary>
    Private fileFormat As Byte = 0
    ''' <summary>
    ''' Name searched for by SameVendor2; AddVendor sets it right before the Find call that uses it.
    ''' </summary>
    Private testName As String
    Private currentDriverFileName As String = ""

    ''' <summary>
    ''' Tasks of saves not yet finished. The list is created by the first DoSaveAsync, and each
    ''' save's continuation removes its own entry. IsSaving treats Nothing as no save running.
    ''' </summary>
    Private Shared _saveTaskList As List(Of Task)
    ''' <summary>
    ''' Path of the cross-process marker file, set by IfNeedDelayReadingFile and removed by
    ''' IfNeedDeleteDelayFile.
    ''' </summary>
    Private Shared _delayPath As String


    ''' <summary>
    ''' Set up by the first GetInstance, and built again by any later GetInstance that finds it
    ''' cleared.
    ''' </summary>
    Public Shared Property DriversWebLoadUtl As DriversWebLoadUtl

    Public Shared Property DriversTreeDlg As DriversTreeDlg


#End Region

#Region "Properties"

    ''' <summary>
    ''' True when no instance exists yet, when Vendors is Nothing, or when it has no entries. The
    ''' first clause tests _singleton directly, so asking this before any load does not create the
    ''' instance. Once _singleton exists, GetInstance is called but only reuses it.
    ''' </summary>
    Public Shared ReadOnly Property IsEmpty As Boolean
        Get
            Return Not (_singleton IsNot Nothing AndAlso GetInstance().Vendors IsNot Nothing) OrElse
                GetInstance().Vendors.Count = 0
        End Get
    End Property

#End Region
#Region "Singleton Implementation"

    Shared _singleton As Drivers
    ''' <summary>
    ''' Returns the one shared instance, creating it on first use and then running LoadDefault,
    ''' which may swap _singleton for a loaded one; the caller gets whatever _singleton holds
    ''' afterwards. The mutex covers the whole load, so a second thread waits until it ends. A
    ''' nested GetInstance on the same thread passes, because a Mutex can be re-entered by its
    ''' owning thread. Later calls only rebuild the two helpers if they were cleared.
    ''' </summary>
    Public Shared Function GetInstance() As Drivers
        _mu.WaitOne()
        Try
            If _singleton Is Nothing Then
                ' Assigned before LoadDefault so that _singleton is not Nothing while loading
                ' runs. LoadDefault passes it to DriverUtl and may replace it.
                _singleton = New Drivers
                LoadDefault()

                InitDriversWebLoadUtl()
                InitDriversTreeDlg()
            Else
                ' Both helpers are public settable properties. When one has been set to Nothing,
                ' or InitDriversTreeDlg failed on an earlier call, it is built again here.
                If DriversWebLoadUtl Is Nothing Then
                    InitDriversWebLoadUtl()
                End If
                If DriversTreeDlg Is Nothing Then
                    InitDriversTreeDlg()
                End If
            End If
        Finally
            _mu.ReleaseMutex()
        End Try
        Return _singleton
    End Function

    Private Sub New()
        ' Private constructor to avoid creating instances from outside.
        Vendors = New List(Of Vendor)
        ' Runs for every instance, including the separate Drivers built in EncryptDriverFile.
        Encryption.Init()
    End Sub

#End Region

#Region "Static Methods"

    Public Shared Sub SetOverwriteMode(mode As Integer)
        overwriteMode = mode
    End Sub

    Public Shared Function GetOverwriteMode() As Integer
        Return overwriteMode
    End Function

    Public Shared Sub SetDefaultDriverFileName(fileName As String)
        defaultFileName = fileName
    End Sub

    ''' <summary>
    ''' Saves the current instance synchronously with the same encryption call as DoSaveAsync, but
    ''' it also writes when there are no vendors. DriversSaved is raised only after a successful
    ''' write. Any exception is shown through the ShowMessage callback when one is set, and is
    ''' dropped otherwise.
    ''' </summary>
    Public Shared Sub Save(fileName As String)
        Try
            Encryption.NewEncryptAndSerialize(fileName, GetInstance())
            RaiseEvent DriversSaved(GetInstance(), New EventArgs)
        Catch ex As Exception
            If DriversGlobals.ShowMessage IsNot Nothing Then
                DriversGlobals.ShowMessage.Invoke(ex.ToString(), [String].Empty)
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Queues a save behind any that are still running. When IsSaving is true, a background task
    ''' waits on a snapshot of the tracked tasks, and a continuation then calls DoSaveAsync.
    ''' TaskScheduler.FromCurrentSynchronizationContext throws InvalidOperationException on a thread
    ''' with no synchronization context. This must therefore be called from a thread that has one,
    ''' such as a UI thread; otherwise the exception ends in the empty Catch.
    ''' </summary>
    Public Shared Sub SaveAsync(ByVal fileName As String, Optional combineCommandsTreeXmlFilename As String = Nothing, Optional cmdTreeXml As CommandsTreeXml = Nothing)
        Try
            If IsSaving() Then
                Task.Factory.StartNew(
                    Sub()
                        ' ToArray takes the snapshot when the waiting task runs, so saves added
                        ' after that are not waited for.
                        Task.WaitAll(_saveTaskList.ToArray())
                    End Sub).ContinueWith(
                        Sub(x)
                            ' Runs on the caller's synchronization context, so DoSaveAsync and the
                            ' continuation it schedules see the same context.
                            DoSaveAsync(fileName, combineCommandsTreeXmlFilename, cmdTreeXml)
                        End Sub, TaskScheduler.FromCurrentSynchronizationContext())
            Else
                DoSaveAsync(fileName, combineCommandsTreeXmlFilename, cmdTreeXml)
            End If
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' True when any tracked task has not completed. Each tracked task is the continuation of a
    ''' save, so a save counts as running until its event and tree updates have also run.
    ''' </summary>
    Public Shared Function IsSaving() As Boolean
        If _saveTaskList IsNot Nothing AndAlso _saveTaskList.Count > 0 Then
            Return _saveTaskList.Any(Function(t) Not t.IsCompleted)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Raises SavingFinishedByRequest once every save tracked at that moment has completed, on the
    ''' caller's synchronization context. When nothing is running it raises the event at once. As
    ''' with SaveAsync, a synchronization context is needed when saves are pending.
    ''' </summary>
    Public Shared Sub RequestSavingFinished()
        If IsSaving() Then
            Task.Factory.StartNew(
                    Sub()
                        Task.WaitAll(_saveTaskList.ToArray())
                    End Sub).ContinueWith(
                        Sub(x As Task)
                            RaiseEvent SavingFinishedByRequest(GetInstance(), New EventArgs)
                        End Sub, TaskScheduler.FromCurrentSynchronizationContext())
        Else
            RaiseEvent SavingFinishedByRequest(GetInstance(), New EventArgs)
        End If
    End Sub

    ''' <summary>
    ''' Loads a catalogue stored in the older form. The file is decrypted into memory with one key;
    ''' if that fails, a second LoadFile call with other arguments fills a new stream. The result is
    ''' deserialized as a whole Drivers object that replaces _singleton, and only after
    ''' deserialization succeeds. A Nothing name or any failure returns False. The delay marker is
    ''' taken first and released on every exit.
    ''' </summary>
    Public Shared Function OldEncryptLoad(fileName As String) As Boolean
        IfNeedDelayReadingFile()

        Dim reader As XmlSerializer = New XmlSerializer(GetType(Drivers))
        If fileName Is Nothing Then
            IfNeedDeleteDelayFile()
            Return False
        End If

        Try
            Dim drv As MemoryStream

            drv = New MemoryStream
            If Encryption.LoadFile(fileName, "DRIVERS_KEY_PLACEHOLDER", drv) = False Then
                ' A fresh stream discards anything the failed first attempt may have written into
                ' the old one.
                drv = New MemoryStream
                If Encryption.LoadFile(fileName, "", drv, True) = False Then
                    Throw New Exception("Invalid DRIVERS file")
                End If
            End If

            _singleton = DirectCast(reader.Deserialize(drv), Drivers)
            drv.Close()

            IfNeedDeleteDelayFile()

            Return True
        Catch ex As Exception
            IfNeedDeleteDelayFile()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Loads the form written by Save and DoSaveAsync through Encryption.NewDecryptAndDeserialize.
    ''' A Nothing or missing file returns False before any decryption. An exception leaves
    ''' _singleton unchanged and returns False. The delay marker is released on every path.
    ''' </summary>
    Public Shared Function NewEncryptLoad(fileName As String) As Boolean
        IfNeedDelayReadingFile()

        If fileName Is Nothing OrElse File.Exists(fileName) = False Then
            IfNeedDeleteDelayFile()
            Return False
        End If

        Try
            _singleton = Encryption.NewDecryptAndDeserialize(fileName)

            IfNeedDeleteDelayFile()

            Return True
        Catch ex As Exception
            IfNeedDeleteDelayFile()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Fills _singleton at start-up from one of two sources. When the cached structure file and the
    ''' driver source folder both exist, the structure is read directly. Otherwise the full
    ''' configuration in the folder of defaultFileName is loaded, each driver is written into the
    ''' source folder, and the structure file is saved so the next start can take the short path.
    ''' The result is True only for a successful rebuild; the cached path returns False whatever
    ''' happens.
    ''' </summary>
    Public Shared Function LoadDefault() As Boolean
        Dim result = False

        ' A blank default name returns False and leaves _singleton as it is.
        If String.IsNullOrWhiteSpace(defaultFileName) Then
            Return result
        End If

        Dim folder = Path.GetDirectoryName(defaultFileName)

        Dim configDriversDir = DriverUtl.GetConfigDriversDir()
        ' Errors while creating the folder are dropped here, and later steps then find the folder
        ' missing.
        If Not Directory.Exists(configDriversDir) Then
            Try
                Directory.CreateDirectory(configDriversDir)

            Catch ex As Exception

            End Try
        End If

        Dim configDriversStructPath = DriverUtl.GetConfigDriversStructPath()
        Dim driversSourceDir = DriverUtl.GetConfigDriversDrvDir()
        ' Example: on a first run neither the structure file nor the source folder exists, so the
        ' full load runs. If only the structure file was deleted, the rebuild also runs and
        ' rewrites both.
        If Not File.Exists(configDriversStructPath) OrElse Not Directory.Exists(driversSourceDir) Then
            result = DriverUtl.LoadFullConfigDrivers(folder, configDriversDir)
            If result Then
                DriverUtl.PopulateDriverDir(_singleton, driversSourceDir)
                DriverUtl.SerializeConfigDrivers(_singleton, configDriversStructPath)
            End If
        Else
            ' This path never sets result, so LoadDefault returns False here.
            _singleton = DriverUtl.LoadConfigDriversStruct(configDriversStructPath)
        End If

        Return result

    End Function

    ''' <summary>
    ''' Copies the config drivers folder through DriverUtl.CopyAll into
    ''' &lt;dstDirPath&gt;\ConfigDriversDir. Nothing happens for a blank target or a missing source,
    ''' and any error is dropped.
    ''' </summary>
    Public Shared Sub CopyConfigDriversDir(dstDirPath As String)
        Try
            If Not String.IsNullOrWhiteSpace(dstDirPath) Then
                Dim configDriversDir = DriverUtl.GetConfigDriversDir()
                If Directory.Exists(configDriversDir) Then
                    If Not Directory.Exists(dstDirPath) Then
                        Directory.CreateDirectory(dstDirPath)
                    End If

                    Dim driversDirPath = Path.Combine(dstDirPath, CONFIG_DRIVERS_DIR)
                    DriverUtl.CopyAll(New DirectoryInfo(configDriversDir), New DirectoryInfo(driversDirPath))
                End If

            End If
        Catch ex As Exception

        End Try
    End Sub
#End Region


#Region "Bytes utilities"


    ''' <summary>
    ''' Turns a byte list in mixed notation into bytes. Tokens are split on commas and spaces; a
    ''' quoted token becomes the ASCII bytes of its text, and a number becomes one byte, in decimal
    ''' or one of the hex notations below. Example: "AB",0x0D,10 gives 65, 66, 13, 10. The result is
    ''' Nothing for empty input, a badly quoted token or an unreadable number. It is also Nothing
    ''' for a value outside 0..255 when checkAsByte is True.
    ''' </summary>
    Public Shared Function MixList2Bytes(ByVal bList As String,
                                         Optional ByVal numbersAreHex As Boolean = False,
                                         Optional checkAsByte As Boolean = True) _
        As Byte()
        If String.IsNullOrEmpty(bList) Then
            Return Nothing
        End If

        Dim byteList As New List(Of Byte)
        Dim tokens As String()
        Dim token As String

        If bList = "" Then
            Return Nothing
        End If

        ' One leading comma is dropped, so ",1,2" parses like "1,2".
        If bList(0) = "," Then
            bList = Right(bList, bList.Length - 1)
        End If

        Dim hexStr As String = String.Empty
        Dim numValue As Double
        ' Only hex mode trims, so surrounding spaces do not spoil the compact-run test below.
        If numbersAreHex Then
            bList = LTrim(RTrim(bList))
        End If

        ' Compact hex run: in hex mode, an even-length string of hex digits with no quotes or
        ' spaces is cut into two-digit tokens. Example: "0A1B2C" becomes "0A 1B 2C", whose tokens
        ' give 10, 27, 44. "0A,1" also has even length, but the comma is not a hex digit, so it
        ' goes through normal splitting.
        If numbersAreHex And bList.Length Mod 2 = 0 And Not bList.Contains("""") And Not bList.Contains(" ") Then
            Dim bIsNotHex As Boolean = False
            For i As Integer = 0 To bList.Length - 1
                ' Any character outside 0-9 and A-F, in either case, marks the string as not
                ' compact hex. The loop keeps going, but the flag stays set.
                If Not ((bList(i) >= "0" And bList(i) <= "9") Or
                        (bList(i).ToString().ToUpper() >= "A" And bList(i).ToString().ToUpper() <= "F")) Then
                    bIsNotHex = True
                End If

            Next

            If Not bIsNotHex Then
                For i As Integer = 0 To bList.Length - 1
                    hexStr += bList(i)
                    If i Mod 2 = 1 And i < bList.Length - 1 Then
                        hexStr += " "
                    End If
                Next
            End If
        End If


        ' Double and single quotes act as qualifiers, so commas and spaces inside a quoted token
        ' do not split it. Adjacent separators give empty tokens, which are skipped below.
        If String.IsNullOrEmpty(hexStr) Then
            tokens = SplitDelimitedLine2(bList, ", ".ToCharArray(), """'".ToCharArray())
        Else
            tokens = SplitDelimitedLine2(hexStr, ", ".ToCharArray(), """'".ToCharArray())
        End If


        Dim matchingQuote As String
        For Each token In tokens
            token = token.Trim()
            If token.Length = 0 Then
                Continue For
            End If

            ' Example: 'It''s' passes IsValidString, loses its outer quotes and has the doubled
            ' quote collapsed, giving the bytes of It's. A token such as 'It's' fails the check,
            ' and the whole list returns Nothing.
            If token(0) = """" Or token(0) = "'" Then
                matchingQuote = token(0)
                If IsValidString(token) Then
                    ' Remove the matching quotes.
                    token = Mid(token, 2, token.Length - 2)

                    ' Now replace any sets of two consecutive matchingQuote with a single matchingQuote.
                    token = token.Replace(matchingQuote & matchingQuote, matchingQuote)

                    byteList.AddRange(Text.ASCIIEncoding.ASCII.GetBytes(token))
                Else
                    Return Nothing
                End If
            Else
                ' Accepted hex forms, first match wins: 0x1F, h1F, 1Fh and $1F all become "&H01F",
                ' which CDbl reads as 31. In hex mode a bare token of one or two characters is hex
                ' too, so "1F" also gives 31. Any other token is read as decimal. "0x" alone
                ' becomes "&H0", which is 0.
                If token.ToUpper().StartsWith("0X") Then
                    token = "&H0" + Right(token, token.Length - 2)
                ElseIf token.ToUpper().StartsWith("H") Then
                    token = "&H0" + Right(token, token.Length - 1)
                ElseIf token.ToUpper().EndsWith("H") Then
                    token = "&H0" + Left(token, token.Length - 1)
                ElseIf token.StartsWith("$") Then
                    token = "&H0" + Right(token, token.Length - 1)
                ElseIf numbersAreHex AndAlso token.Length <= 2 Then
                    token = "&H0" + token
                End If

                Try
                    ' CDbl reads decimal text by the current culture. A token it cannot read makes
                    ' the whole list return Nothing.
                    numValue = CDbl(token)

                Catch ex As Exception
                    Return Nothing
                End Try

                ' Example: 300 returns Nothing when checkAsByte is True. Otherwise it is within
                ' Integer range and is added as the ASCII text "300", that is 51, 48, 48. Negative
                ' numbers take the same route, so -1 adds the bytes of "-1".
                If numValue < 0 Or numValue > 255 Then
                    If checkAsByte Then
                        Return Nothing
                    Else
                        If numValue < Integer.MinValue Or numValue > Integer.MaxValue Then
                            Return Nothing
                        End If
                        byteList.AddRange(Text.ASCIIEncoding.ASCII.GetBytes(CStr(numValue)))
                    End If
                Else
                    ' CByte rounds a fraction to the nearest even value at .5, so 2.5 gives 2 and
                    ' 3.5 gives 4.
                    byteList.Add(CByte(numValue))
                End If
            End If
        Next

        Return byteList.ToArray()
    End Function

    ''' <summary>
    ''' Extract revision and check if the revision is a prontoCommand
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function IsProntoCommand(driversCommandBytes As Byte()) As Boolean
        Return DriversGlobals.IsProntoCommand(driversCommandBytes)
    End Function

#End Region
#Region "File handling"
    ''' <summary>
    ''' The folder of defaultFileName. Example: "C:\x\Drivers.xml" gives "C:\x".
    ''' </summary>
    Public Function GetPath() As String
        Return Path.GetDirectoryName(defaultFileName)
    End Function

    ''' <summary>
    ''' Set by AddDriverFromFile only after an import passes its checks, so a failed import leaves
    ''' the previous name in place.
    ''' </summary>
    Public Sub SetCurrentDriverFileName(fileName As String)
        currentDriverFileName = fileName
    End Sub

    Public Function GetCurrentDriverFileName() As String
        Return currentDriverFileName
    End Function

    ''' <summary>
    ''' Merges the commands tree in the given file into the tree kept beside the drivers file, then
    ''' writes the result through CommandsTreeXml.CreateXml. Any failure, including a missing input
    ''' file, is dropped.
    ''' </summary>
    Public Sub CombineCommandsTreeXml(filename As String)
        Try
            Dim cmdTreeXml As New CommandsTreeXml()
            CommandsTreeXml.LoadXml(filename, cmdTreeXml)

            Dim cmdTree = Me.GetCommandsTreeXml()
            cmdTree.CombineTree(cmdTreeXml)
            CommandsTreeXml.CreateXml("", cmdTree)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Loads the commands tree from driversTree.xml in the folder of defaultFileName. If that file
    ''' is not there yet, the template is first copied from the application folder. File.Copy throws
    ''' if the template is missing too, and that exception reaches the caller.
    ''' </summary>
    Public Function GetCommandsTreeXml() As CommandsTreeXml
        Dim drvTreeFilename = Path.Combine(Me.GetPath(),
                                            DRIVERS_TREE)
        If Not File.Exists(drvTreeFilename) Then
            File.Copy(Path.Combine(My.Application.Info.DirectoryPath,
                                   DRIVERS_TREE), drvTreeFilename)
        End If

        Dim cmdTreeXml As New CommandsTreeXml()
        CommandsTreeXml.LoadXml(drvTreeFilename, cmdTreeXml)

        Return cmdTreeXml
    End Function

    ''' <summary>
    ''' Names of the commands in the SerialIR group with the given name, in stored order. An unknown
    ''' group gives an empty list, not Nothing.
    ''' </summary>
    Public Function GetCommandsListByGroup(groupname As String) As List(Of String)
        Dim retVal As New List(Of String)
        Dim cmdTree = GetCommandsTreeXml()
        Dim cmdGroup = cmdTree.GetGroupByName(groupname, CommandsTreeXml.CommandGroupTypes.SerialIR)
        If cmdGroup Is Nothing Then
            Return retVal
        End If

        For Each cmdId In cmdGroup.Commands
            retVal.Add(cmdId.Name)
        Next

        Return retVal
    End Function

    ''' <summary>
    ''' Lets the user pick .drv files through the host's open-file callback and imports each one.
    ''' When DriverUtl.GetDriverNameByFilePath returns a name for a file, that driver counts as
    ''' already present. Such a file is imported only if the message callback exists and returns
    ''' True; other files are imported directly. Returns False when no callback is set or nothing
    ''' usable was chosen, otherwise True even if some imports failed.
    ''' </summary>
    Public Function BrowseFiles() As Boolean
        If DriversGlobals.GetOpenFileDialogResult IsNot Nothing Then
            Dim currentDir = [Environment].CurrentDirectory
            Dim defaultExt = "drv"
            Dim filter = "Driver Files (*.drv)|*.drv"
            Dim files = DriversGlobals.GetOpenFileDialogResult(currentDir, defaultExt, filter)
            ' A list holding only blank entries counts as no choice.
            If files Is Nothing OrElse files.Count = 0 OrElse files.All(
                    Function(x) String.IsNullOrWhiteSpace(x)) Then
                Return False
            End If

            SetOverwriteMode(OVERWRITE_MODE_NA)
            For Each filePath As String In files
                Dim driverName As String = DriverUtl.GetDriverNameByFilePath(filePath)

                If Not String.IsNullOrWhiteSpace(driverName) Then
                    If DriversGlobals.GetDialogMessageResult IsNot Nothing AndAlso
                        DriversGlobals.GetDialogMessageResult([String].Empty, "Driver " + driverName + " already exists" & vbNewLine & "Do you want to overwrite it?") Then
                        AddDriverFromFile(filePath)
                    End If


                Else
                    AddDriverFromFile(filePath)
                End If
            Next
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Returns the shared scratch record, which holds whatever the most recent parse left in it.
    ''' </summary>
    Public Function GetTmpDriver() As DriverFile
        Return tmpDriver
    End Function

#End Region

#Region "Driver handling"
    ''' <summary>
    ''' Searches the folder and all subfolders for *.drv files and imports each through
    ''' AddDriverFromFile, which reports failures file by file.
    ''' </summary>
    Private Sub AddDriverFromDir(ByVal dirName As [String])
        Dim drvFiles As ObjectModel.ReadOnlyCollection(Of [String]) = My.Computer.FileSystem.GetFiles(dirName,
                                                                                                      FileIO.SearchOption.SearchAllSubDirectories,
                                                                                                      New String() {"*.drv"})

        For Each drvFile As String In drvFiles
            AddDriverFromFile(drvFile)
        Next
    End Sub

    ''' <summary>
    ''' Imports one encrypted driver file into the catalogue. Steps, in order: fresh tmpDriver,
    ''' decrypt and parse, check that vendor, device and revision are all non-blank, record the file
    ''' name, merge into Vendors, then have DriverUtl write the revision into the driver folder. A
    ''' file that cannot be read, cannot be parsed or is incomplete shows a message through
    ''' ShowMessage when set. It then returns False without touching Vendors.
    ''' </summary>
    Public Function AddDriverFromFile(fileName As String) As Boolean
        Dim result = False
        tmpDriver = New DriverFile()
        tmpDriver.Commands = New List(Of Command)
        tmpDriver.Queries = New List(Of Query)

        Dim s = Encryption.LoadFile(fileName)
        If s Is Nothing OrElse ParseStream(s) = False Then
            If DriversGlobals.ShowMessage IsNot Nothing Then
                DriversGlobals.ShowMessage.Invoke("File " + fileName + " is invalid", [String].Empty)
            End If
            Return result
        End If
        s.Close()

        ' All three names are required before merging; a file missing any of them stops here and
        ' Vendors is unchanged.
        If String.IsNullOrWhiteSpace(tmpDriver.Vendor) OrElse
            String.IsNullOrWhiteSpace(tmpDriver.Device) OrElse
            String.IsNullOrWhiteSpace(tmpDriver.Revision) Then

            If DriversGlobals.ShowMessage IsNot Nothing Then
                DriversGlobals.ShowMessage.Invoke("File " + fileName + " is invalid (device / revision)", [String].Empty)
            End If
            Return result
        End If

        SetCurrentDriverFileName(fileName)
        AddDriver()

        ' Runs after the merge and reads the same tmpDriver that was just merged.
        DriverUtl.WriteRevisionInDriverDir(tmpDriver)

        result = True
        Return result
    End Function

    ''' <summary>
    ''' Decrypts a .drv file and writes its parsed content to dstPath as plain XML of a DriverFile.
    ''' Only tmpDriver changes, not Vendors. False comes back when the file cannot be loaded or
    ''' parsed, or when any step throws.
    ''' </summary>
    Public Function DecryptDriverFile(srcPath As String, dstPath As String) As Boolean
        Try
            tmpDriver = New DriverFile()
            tmpDriver.Commands = New List(Of Command)
            tmpDriver.Queries = New List(Of Query)

            Dim s = Encryption.LoadFile(srcPath)
            If s IsNot Nothing AndAlso ParseStream(s) Then
                Using writer As New StreamWriter(dstPath)
                    Dim serializer = New XmlSerializer(GetType(DriverFile))
                    serializer.Serialize(writer, tmpDriver)

                    Return True
                End Using
            End If
        Catch ex As Exception

        End Try

        Return False
    End Function

    ''' <summary>
    ''' Reverse of DecryptDriverFile. It reads a DriverFile from XML and places it through AddVendor
    ''' in a Drivers separate from the shared instance, which gives it a vendor, device and
    ''' revision. The first revision is then written as an encrypted driver file. False is returned
    ''' when the XML yields no revision or any step throws.
    ''' </summary>
    Public Function EncryptDriverFile(srcPath As String, dstPath As String) As Boolean
        Try
            Using reader As New StreamReader(srcPath)
                Dim serializer = New XmlSerializer(GetType(DriverFile))
                Dim driverTemplate = DirectCast(serializer.Deserialize(reader), DriverFile)

                Dim newDrivers = New Drivers
                newDrivers.AddVendor(driverTemplate)

                If newDrivers.Vendors.Count > 0 AndAlso
                    newDrivers.Vendors(0).Devices.Count > 0 AndAlso
                    newDrivers.Vendors(0).Devices(0).Revisions.Count > 0 Then

                    DriverUtl.WriteRevisionToDriverFile(newDrivers.Vendors(0),
                                                        newDrivers.Vendors(0).Devices(0),
                                                        newDrivers.Vendors(0).Devices(0).Revisions(0), dstPath)

                    Return True
                End If
            End Using

        Catch ex As Exception

        End Try

        Return False
    End Function


    ''' <summary>
    ''' Fills a revision's commands, queries, power defaults and parameter set from its driver file
    ''' when needed. The file is &lt;folder of defaultFileName&gt;\ConfigDriversDir\DrvDir\&lt;name
    ''' from DriverUtl.GetDriverFileName&gt;. For a default of C:\x\Drivers.xml the folder is
    ''' C:\x\ConfigDriversDir\DrvDir. Nothing changes when the file is missing or cannot be parsed,
    ''' or when its device or revision name is blank. The vendor name in the file is not checked.
    ''' </summary>
    Public Sub PopulateRevisionFromFile(vendorName As String,
                                        deviceName As String,
                                        revision As Revision)
        If revision Is Nothing Then
            Return
        End If

        tmpDriver = New DriverFile()
        tmpDriver.Commands = New List(Of Command)
        tmpDriver.Queries = New List(Of Query)

        Dim drvDir = Path.Combine(Path.GetDirectoryName(defaultFileName),
                                    CONFIG_DRIVERS_DIR,
                                    DRV_DIR)
        Dim filePath = Path.Combine(drvDir,
                                    DriverUtl.GetDriverFileName(vendorName,
                                                                deviceName,
                                                                revision.Name))
        Dim s = Encryption.LoadFile(filePath)

        If s IsNot Nothing AndAlso ParseStream(s) Then
            If Not String.IsNullOrWhiteSpace(tmpDriver.Device) AndAlso
                Not String.IsNullOrWhiteSpace(tmpDriver.Revision) Then

                revision.Queries = tmpDriver.Queries
                revision.Commands = tmpDriver.Commands
                ' Power defaults are matched by description against the POWER_ON_CMD and
                ' POWER_OFF_CMD values read by ParseStream. Find gives Nothing when no description
                ' matches.
                revision.DefaultPowerOnCommand = revision.Commands.Find(Function(c) c.Description = tmpDriver.PowerOn)
                revision.DefaultPowerOffCommand = revision.Commands.Find(Function(c) c.Description = tmpDriver.PowerOff)
                If revision.Commands IsNot Nothing AndAlso revision.Commands.Count > 0 Then
                    ' Every command is stamped with the vendor, device type, device and revision
                    ' it now belongs to.
                    revision.Commands.ForEach(Sub(x)
                                                  x.SetVendorDeviceRevision(vendorName, revision.DeviceType, deviceName, revision.Name)
                                              End Sub)
                End If

                revision.ParamSet = tmpDriver.ParamSet
            End If
        End If

        If s IsNot Nothing Then
            s.Close()
        End If
    End Sub

    ''' <summary>
    ''' Checks the whole tree for repeated names among siblings: vendors in the catalogue, devices
    ''' of one vendor, revisions of one device, commands of one revision. Equal names under
    ''' different parents are not reported. Each ByRef list is created if Nothing and is only
    ''' appended to, so a name can appear several times. A list passed in that already has entries
    ''' makes the result False. The non-short-circuit And lets every level be checked after a
    ''' failure.
    ''' </summary>
    Public Function ValidateDrivers(ByRef dupVendors As List(Of String),
                                    ByRef dupDevices As List(Of String),
                                    ByRef dupRevisions As List(Of String),
                                    ByRef dupCommands As List(Of String)) As Boolean
        Dim myDevices As List(Of Device)
        Dim myRevisions As List(Of Revision)
        Dim myCommands As List(Of Command)

        Dim result As Boolean = True
        result = result And ValidateVendors(Vendors, dupVendors)

        For i As Integer = 0 To Vendors.Count - 1
            myDevices = Vendors(i).GetDevices()
            result = result And ValidateDevices(myDevices, dupDevices)
            For j As Integer = 0 To myDevices.Count - 1
                myRevisions = myDevices(j).GetRevisions()
                result = result And ValidateRevisions(myRevisions, dupRevisions)
                For k As Integer = 0 To myRevisions.Count - 1
                    myCommands = myRevisions(k).GetCommands
                    result = result And ValidateCommands(myCommands, dupCommands)
                Next
            Next
        Next
        Return result
    End Function

    ''' <summary>
    ''' Writes without a Driver, so the date, serial and Ethernet lines are left out.
    ''' </summary>
    Public Function WriteDriverFile(fileName As String, drvVendor As Vendor, drvDevice As Device, drvRevision As Revision) As Boolean
        Return WriteDriverFile(fileName, drvVendor, drvDevice, drvRevision, Nothing)
    End Function

    ''' <summary>
    ''' Passes the vendor and device names on to the string overload.
    ''' </summary>
    Public Function WriteDriverFile(fileName As String, drvVendor As Vendor, drvDevice As Device, drvRevision As Revision, d As Driver) As Boolean
        Return WriteDriverFile(fileName, drvVendor.GetName, drvDevice.GetName, drvRevision, d)
    End Function

    ''' <summary>
    ''' Builds the driver text in memory and saves it encrypted to fileName. The line order is what
    ''' the readers need: DRV-FILE-FORMAT first, so ParseLine reads IR-SIGNAL lines the newer way.
    ''' Each command is followed by its own Table, Group, Function and Color lines, because
    ''' ParseLine attaches those to the last command. Query blocks, power defaults and PARAM_SET
    ''' come after. Returns False when a name or the revision is Nothing, or when the save fails.
    ''' </summary>
    Public Function WriteDriverFile(fileName As String, drvVendor As String, drvDevice As String, drvRevision As Revision, d As Driver) As Boolean
        If drvVendor Is Nothing Or drvDevice Is Nothing Or drvRevision Is Nothing Then
            Return False
        End If

        ' This local shadows the fileFormat field; files written here always declare format 4.
        Dim fileFormat As String = "4"
        Dim vendorName As String = drvVendor
        Dim deviceName As String = drvDevice
        Dim revisionName As String = drvRevision.GetName()
        Dim bytes As Byte() = Nothing
        Dim commands As List(Of Command) = drvRevision.GetCommands
        Dim byBytes As Boolean = False

        Dim stream As New MemoryStream()
        Dim writer As New StreamWriter(stream)
        Dim line As String

        If Not byBytes Then
            writer.WriteLine("DRV-FILE-FORMAT=" + fileFormat)
            writer.WriteLine("DEV-MFG=" + vendorName)
            writer.WriteLine("DEV-TYPE=" + deviceName)
            writer.WriteLine("DRV-REV=" + revisionName)
            writer.WriteLine("DRV-REV-DEVICETYPE=" + drvRevision.DeviceType)

            Dim parity As Char
            If d IsNot Nothing Then
                writer.WriteLine("DRV-REV-DATE=" & d.DriverDate.ToString("yyyy-MM-dd"))

                ' Mirrors GetSerialParams: None, Odd and Even become N, O and E, and any other
                ' parity leaves the Char at its default value. Example: 9600 baud, 8 data bits, no
                ' parity and 1 stop bit give SERIAL-PARAMS=9600,8,N,1.
                Select Case d.Serial_Parity
                    Case KConfigData.SerialParities.None
                        parity = "N"c
                        Exit Select
                    Case KConfigData.SerialParities.Odd
                        parity = "O"c
                        Exit Select
                    Case KConfigData.SerialParities.Even
                        parity = "E"c
                        Exit Select
                    Case Else
                        parity = Nothing
                        Exit Select
                End Select
                writer.WriteLine("SERIAL-PARAMS=" & CInt(d.Serial_BaudRate) & "," & CInt(d.Serial_DataBits) & "," & parity & "," & CInt(d.Serial_StopBits))

                ' Written as protocol number, address text and port, the three fields
                ' GetEthernetParams reads back.
                If drvRevision.EthernetSettings IsNot Nothing Then
                    writer.WriteLine("ETHERNET-PARAMS=" & CInt(drvRevision.EthernetSettings.Protocol) & _
                                     "," & drvRevision.EthernetSettings.IpAddress.ToString() & "," & drvRevision.EthernetSettings.PortNumber)
                End If

            End If
        End If

        If commands IsNot Nothing Then
            For i As Integer = 0 To commands.Count - 1
                line = GetCommandDriverLine(commands(i))
                writer.WriteLine(line)
            Next
        End If

        If Not drvRevision.Queries Is Nothing Then
            For Each qry As Query In drvRevision.Queries
                ' In Visual Basic a Nothing string compares equal to "", so queries whose command
                ' is Nothing or empty are both left out.
                If qry.QueryCommand <> "" Then
                    line = Me.GetQueryDriverLine(qry)
                    writer.WriteLine(line)
                End If
            Next
        End If

        If Not drvRevision.DefaultPowerOffCommand Is Nothing Then
            ' The trailing ";" matters, because ParseStream takes the text after "=" up to but not
            ' including the last character. So POWER_OFF_CMD=Off; gives Off. The vbNewLine added
            ' to the power-on line makes WriteLine emit a blank line after it, which ParseLine
            ' accepts as an empty key.
            line = "POWER_OFF_CMD=" & drvRevision.DefaultPowerOffCommand.Description & ";"
            writer.WriteLine(line)
        End If

        If Not drvRevision.DefaultPowerOnCommand Is Nothing Then
            line = "POWER_ON_CMD=" & drvRevision.DefaultPowerOnCommand.Description & ";" + vbNewLine
            writer.WriteLine(line)
        End If

        If drvRevision.ParamSet IsNot Nothing Then
            ' The JSON sits on one line. ParseLine splits only at the first "=", so any "=" inside
            ' the JSON survives.
            Dim paramSetContent = Utl.SerializedObjectToJson(drvRevision.ParamSet)

            writer.WriteLine("PARAM_SET=" & paramSetContent)
        End If


        ' StreamWriter buffers its text, so without Flush the memory stream would lack the end of
        ' the file when it is saved.
        writer.Flush()
        Dim s = Text.Encoding.ASCII.GetString(stream.ToArray())
        If Encryption.SaveFile(fileName, "DRIVER_FILE_KEY_PLACEHOLDER", stream) = False Then
            writer.Close()
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Writes one file per revision into dirName, named &lt;DriverUtl.GetDriverFileName&gt;.drv and
    ''' joined with a plain backslash. The result of each write does not change the return value,
    ''' which is True once the loops end.
    ''' </summary>
    Public Function WriteAllDrivers(dirName As String) As Boolean
        Dim fileName As String
        Dim myDevices As List(Of Device)
        Dim myRevisions As List(Of Revision)

        For i As Integer = 0 To Vendors.Count - 1
            myDevices = Vendors(i).GetDevices
            If myDevices Is Nothing Then
                Exit For
            End If

            For j As Integer = 0 To myDevices.Count - 1
                myRevisions = myDevices(j).GetRevisions()
                If myRevisions Is Nothing Then
                    Exit For
                End If

                For k As Integer = 0 To myRevisions.Count - 1
                    fileName = dirName + "\" + DriverUtl.GetDriverFileName(Vendors(i), myDevices(j), myRevisions(k)) + ".drv"
                    If WriteDriverFile(fileName, Vendors(i), myDevices(j), myRevisions(k)) = False Then
                    End If
                Next
            Next
        Next

        Return True
    End Function

#End Region

    ''' <summary>
    ''' Instance shortcut that saves to defaultFileName and, when given, writes the commands tree
    ''' after the save.
    ''' </summary>
    Public Sub SaveAsync(Optional ByVal cmdTreeXml As CommandsTreeXml = Nothing)
        SaveAsync(defaultFileName, Nothing, cmdTreeXml)
    End Sub


    ''' <summary>
    ''' Sorts Vendors in place with the list's default comparer and returns the same list, so
    ''' callers and the stored catalogue both see the new order.
    ''' </summary>
    Public Function GetSortedVendors() As List(Of Vendor)
        Vendors.Sort()
        Return Vendors
    End Function

    ''' <summary>
    ''' Merges one DriverFile by vendor name, ignoring case through SameVendor2. An unknown vendor
    ''' becomes a new Vendor built from the data; a known one gets the device through AddDevice.
    ''' Data with a Nothing vendor is ignored, and any exception is dropped.
    ''' </summary>
    Public Sub AddVendor(ByVal data As DriverFile)
        Try
            If data.Vendor IsNot Nothing Then
                testName = data.Vendor
                Dim vnd As Vendor = Vendors.Find(AddressOf SameVendor2)

                If vnd Is Nothing Then
                    vnd = New Vendor(data)
                    Vendors.Add(vnd)
                Else
                    vnd.AddDevice(data)
                End If
            End If
        Catch ex As Exception

        End Try
    End Sub



    ''' <summary>
    ''' Compares every pair once, so a name is added once per later repeat. Example: names A, B, A,
    ''' A add A three times, for pairs 0-2, 0-3 and 2-3. The result is False whenever the list holds
    ''' any entry, including entries added by earlier calls that shared it.
    ''' </summary>
    Private Function ValidateVendors(ByVal pList As List(Of Vendor), ByRef dups As List(Of String)) As Boolean
        Dim l As List(Of Vendor) = pList
        If dups Is Nothing Then
            dups = New List(Of String)
        End If

        Dim i, j As Integer
        For i = 0 To l.Count - 1
            For j = i + 1 To l.Count - 1
                If l(i).GetName = l(j).GetName Then
                    dups.Add(l(i).GetName)
                End If
            Next
        Next

        If dups.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same pairwise check as ValidateVendors, applied to the devices of one vendor.
    ''' </summary>
    Private Function ValidateDevices(ByVal pList As List(Of Device), ByRef dups As List(Of String)) As Boolean
        Dim l As List(Of Device) = pList
        If dups Is Nothing Then
            dups = New List(Of String)
        End If

        Dim i, j As Integer
        For i = 0 To l.Count - 1
            For j = i + 1 To l.Count - 1
                If l(i).GetName = l(j).GetName Then
                    dups.Add(l(i).GetName)
                End If
            Next
        Next

        If dups.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same pairwise check, applied to the revisions of one device.
    ''' </summary>
    Private Function ValidateRevisions(ByVal pList As List(Of Revision), ByRef dups As List(Of String)) As Boolean
        Dim l As List(Of Revision) = pList
        If dups Is Nothing Then
            dups = New List(Of String)
        End If

        Dim i, j As Integer
        For i = 0 To l.Count - 1
            For j = i + 1 To l.Count - 1
                If l(i).GetName = l(j).GetName Then
                    dups.Add(l(i).GetName)
                End If
            Next
        Next

        If dups.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Same pairwise check, applied to the commands of one revision.
    ''' </summary>
    Private Function ValidateCommands(ByVal pList As List(Of Command), ByRef dups As List(Of String)) As Boolean
        Dim l As List(Of Command) = pList
        If dups Is Nothing Then
            dups = New List(Of String)
        End If

        Dim i, j As Integer
        For i = 0 To l.Count - 1
            For j = i + 1 To l.Count - 1
                If l(i).GetName = l(j).GetName Then
                    dups.Add(l(i).GetName)
                End If
            Next
        Next

        If dups.Count > 0 Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Builds one query block: a QUERY line, then name, command, reply, wait time, expected
    ''' results, an optional MaxLampHour, and QueryFormat last. QueryFormat must stay last, because
    ''' ParseStream collects block lines until it meets one containing QueryFormat. Each field ends
    ''' in ";" and a newline. A Nothing query gives an empty string.
    ''' </summary>
    Private Function GetQueryDriverLine(qry As Query) As String
        If qry Is Nothing Then
            Return String.Empty
        End If

        Dim queryName As String = "QueryName=" & _
                                  If(Not String.IsNullOrEmpty(qry.QueryName), qry.QueryName, String.Empty) & ";" & vbNewLine
        ' Example: a command "A;B" is written as QueryCommand=A\tB;, so the ";" split in
        ' ParseStream does not cut it.
        Dim queryCommand As String = "QueryCommand=" & _
                                  If(Not String.IsNullOrEmpty(qry.QueryCommand), qry.QueryCommand.Replace(DELIMITER, DELIMITER_REPLACER), String.Empty) & ";" & vbNewLine
        Dim reply As String = "QueryReply=" & _
                                  If(Not String.IsNullOrEmpty(qry.QueryReply), qry.QueryReply.Replace(DELIMITER, DELIMITER_REPLACER), String.Empty) & ";" & vbNewLine

        ' QueryParse reads this back with CInt, so the value has to stay a whole number.
        Dim wait As String = "QueryWaitTimeInterval=" & qry.MaxAllowedTimeInterval.ToString() & _
            ";" & vbNewLine

        ' The expected-result text is added exactly as QueryDetails returns it, with no ";" or
        ' newline added here.
        Dim expect = QueryDetails.GetExpectedResultDRVString(qry, qry.QueryExceptedResult)

        Dim queryFormatStr As String = "QueryFormat=" & QueryDetails.GenerateQueryString(qry.QueryFormat) & ";" & vbNewLine

        Dim maxLampHour As String = If(Not String.IsNullOrWhiteSpace(qry._maxLampHour),
                                        "MaxLampHour=" & qry._maxLampHour & ";" & vbNewLine,
                                        String.Empty)


        Return "QUERY" & vbNewLine &
                queryName &
                queryCommand &
                reply &
                wait &
                expect &
                maxLampHour &
                queryFormatStr

    End Function


    ''' <summary>
    ''' Builds a command line in the form PREFIX="description";bytes;. The prefix is IR-SIGNAL for
    ''' IR commands, else SERIAL-REPLY for replies, else MIX-CMD. The bytes are two-digit hex with
    ''' 0x, separated by commas. Example: an IR command "Power" with bytes 1 and 171 gives
    ''' IR-SIGNAL="Power";0x01,0xAB;, which ParseLine reads back with MixList2Bytes. Table, Group,
    ''' Function and Color lines follow on new lines.
    ''' </summary>
    Private Function GetCommandDriverLine(cmd As Command) As String
        Dim result As String = ""
        Dim prefix As String
        Dim tmpS As String = ""

        If cmd Is Nothing Then
            Return ""
        End If

        If cmd.IsIR Then
            prefix = "IR-SIGNAL"
        ElseIf cmd.IsSerialReply Then
            prefix = "SERIAL-REPLY"
        Else
            prefix = "MIX-CMD"
        End If

        result = prefix + "=""" + cmd.Description + """;"

        Dim bytes As Byte() = Nothing
        cmd.GetBytes(bytes)

        If bytes IsNot Nothing Then
            For i As Integer = 0 To bytes.Length - 1
                ' Format "X" gives upper-case hex without padding, so 10 becomes A and is then
                ' padded to 0A.
                tmpS = bytes(i).ToString("X")
                If tmpS.Length = 1 Then
                    tmpS = "0" + tmpS
                End If
                tmpS = "0x" + tmpS
                result += tmpS + ","
            Next
            ' Drops the final comma. A command with no bytes gives PREFIX="description";; with an
            ' empty byte part.
            If bytes.Length > 0 Then
                result = result.Substring(0, result.Length - 1)
            End If
        End If
        result += ";"
        ' Every extra line ends in ";", because ParseLine reads the value as the text between "="
        ' and the last character.
        If Not String.IsNullOrEmpty(cmd.CommandTable) Then
            result += vbNewLine & "Table=" & cmd.CommandTable & ";" & vbNewLine
            result += "TableIndex=" & cmd.CommandTableIndex.ToString() & ";" & vbNewLine
            result += "TableUse=" & cmd.CommandTableUse.ToString() & ";" & vbNewLine
            result += "TableLevel=" & cmd.CommandTableLevel.ToString() & ";" & vbNewLine
        End If
        If cmd.CommandGroup IsNot Nothing Then
            result += vbNewLine & "Group=" & cmd.CommandGroup & ";" & vbNewLine
        End If
        If cmd.CommandFunction IsNot Nothing Then
            result += vbNewLine & "Function=" & cmd.CommandFunction & ";" & vbNewLine
        End If
        ' A colour of 0 is not written, so such a command gets no Color line.
        If cmd.CommandColor <> 0 Then
            result += vbNewLine & "Color=" & cmd.CommandColor.ToString() & ";" & vbNewLine
        End If

        Return result
    End Function

    ''' <summary>
    ''' Starts one tracked save. A background task serializes the catalogue. A continuation on the
    ''' caller's synchronization context then reports a fault through ShowMessage or raises
    ''' DriversSaved, merges or writes the commands tree, and finally removes the task from
    ''' _saveTaskList.
    ''' </summary>
    Private Shared Sub DoSaveAsync(fileName As String, combineCommandsTreeXmlFilename As String, cmdTreeXml As CommandsTreeXml)
        ' GetSortedVendors sorts the shared Vendors list in place, on the caller's thread, before
        ' every save. Nothing is written when there are no vendors, but DriversSaved is still raised.
        GetInstance().GetSortedVendors()
        Dim t As Task = Nothing
        ' t receives the task returned by ContinueWith, so the tracked entry completes only after
        ' the event and the tree updates have run, not just the serialization.
        t = Task.Factory.StartNew(Sub()
                                          If GetInstance().Vendors.Count > 0 Then
                                              Encryption.NewEncryptAndSerialize(fileName, GetInstance())
                                          End If
                                      End Sub
                       ).ContinueWith(Sub(x)
                                          Try
                                              ' The fault arrives wrapped in an
                                              ' AggregateException, and its InnerException is the
                                              ' error thrown during serialization.
                                              If x.IsFaulted Then
                                                  If DriversGlobals.ShowMessage IsNot Nothing Then
                                                      DriversGlobals.ShowMessage.Invoke(x.Exception.InnerException.ToString(), [String].Empty)
                                                  End If
                                              Else
                                                  RaiseEvent DriversSaved(GetInstance(), New EventArgs)
                                              End If
                                          Catch ex As Exception

                                          End Try

                                          ' The tree work runs whether the save succeeded or
                                          ' failed.
                                          If Not String.IsNullOrWhiteSpace(combineCommandsTreeXmlFilename) Then
                                              GetInstance().CombineCommandsTreeXml(combineCommandsTreeXmlFilename)
                                          End If

                                          If cmdTreeXml IsNot Nothing Then
                                              CommandsTreeXml.CreateXml("", cmdTreeXml)
                                          End If

                                          _saveTaskList.Remove(t)
                                      End Sub,
                                      TaskScheduler.FromCurrentSynchronizationContext())
        ' The list is created here on first use, after the continuation has been scheduled.
        If _saveTaskList Is Nothing Then
            _saveTaskList = New List(Of Task)
        End If

        _saveTaskList.Add(t)
    End Sub

    ''' <summary>
    ''' Find predicate that matches tmpDriver.Vendor against a vendor name, ignoring case, so "abc"
    ''' and "ABC" end up in one Vendor.
    ''' </summary>
    Private Shared Function SameVendor(vnd As Vendor) As Boolean
        If tmpDriver.Vendor.ToLower() = vnd.GetName().ToLower() Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Merges tmpDriver into Vendors. A blank vendor name is stored as "Others". An unknown vendor
    ''' gets a new Vendor built from tmpDriver, and a known one receives the device through
    ''' AddDevice.
    ''' </summary>
    Private Sub AddDriver()
        If tmpDriver.Vendor = "" Then
            tmpDriver.Vendor = "Others"
        End If

        Dim vnd As Vendor = Vendors.Find(AddressOf SameVendor)

        If IsNothing(vnd) Then
            Vendors.Add(New Vendor(tmpDriver))
        Else
            vnd.AddDevice(tmpDriver)
        End If
    End Sub

    ''' <summary>
    ''' Reads a decrypted driver stream line by line into tmpDriver. A QUERY line starts a block
    ''' whose following lines are joined and handed to QueryParse. Lines naming POWER_ON or
    ''' POWER_OFF set the power defaults. Every line then goes to ParseLine, and unknown ones are
    ''' only logged. Any exception ends parsing and returns False, keeping whatever tmpDriver
    ''' already holds; disposing the StreamReader closes the stream.
    ''' </summary>
    Private Function ParseStream(s As Stream) As Boolean
        Try
            ' Reset for each stream, so one file's format number does not carry into the next.
            fileFormat = 0
            Using sr As New StreamReader(s)
                Dim line As String = sr.ReadLine()
                Dim words() As String
                Dim datatemp As String
                Do Until line Is Nothing
                    If line = QUERY Then
                        datatemp = ""
                        words = New String() {}
                        Do 'QueryFormat is last parameter
                            ' If the stream ends before a line containing QueryFormat, ReadLine
                            ' returns Nothing, the Contains call throws, and the whole parse
                            ' fails.
                            line = sr.ReadLine()
                            ' Lines are joined without a separator and split again after each
                            ' addition. Each field ends in ";", so the split gives one entry per
                            ' field plus a trailing empty one. Example: QueryName=Lamp; and
                            ' QueryCommand=x; give {"QueryName=Lamp", "QueryCommand=x", ""}.
                            datatemp += line
                            words = datatemp.Split(";")
                            If line.Contains("QueryFormat") Then
                                Exit Do
                            End If

                        Loop

                        For i As Integer = 0 To words.Count - 1
                            words(i) = words(i).Replace(DELIMITER_REPLACER, DELIMITER)
                        Next
                        QueryParse(words)
                    End If
                    'Insert Power on / Power off commands
                    If line.Contains("POWER_ON") Then
                        ' The value is the text after "=" without its last character, which is the
                        ' ";" written by WriteDriverFile. The line is then also passed to
                        ' ParseLine, which does not know POWER_ON_CMD or POWER_OFF_CMD and only
                        ' logs it. After a query block, the QueryFormat line still held in line
                        ' goes the same way.
                        tmpDriver.PowerOn = line.Substring(line.IndexOf("=") + 1,
                                                           line.Length - line.IndexOf("=") - 2)

                    ElseIf line.Contains("POWER_OFF") Then
                        tmpDriver.PowerOff = line.Substring(line.IndexOf("=") + 1,
                                                            line.Length - line.IndexOf("=") - 2)

                    End If

                    ' Unknown lines are logged to the console, and parsing carries on.
                    If Not ParseLine(line) Then
                        Console.WriteLine("Unknown line """ + line + """ in stream ")
                    End If

                    line = sr.ReadLine()
                Loop
                sr.Close()
            End Using
        Catch ex As Exception
            Console.WriteLine("The stream could not be parsed")
            Console.WriteLine(ex.Message)
            Return False
        End Try

        Return True

    End Function

    'put the content of every line to the request captions
    Private Sub QueryParse(ByVal params As String())
        ' First pass: paramCount is the number of fields before the first one containing "{", and
        ' paramCountMax is the number before the first one containing "}". Expected-result entries
        ' are the fields strictly between those two. Example: with "{" in field 1 and "}" in field
        ' 3, paramCount is 1 and paramCountMax is 3, so only field 2 is read.
        Dim paramCount As Integer = 0
        Dim paramCountMax As Integer = 0
        Dim paramsIsIgnored = False
        Dim paramsMaxIsIgnored = False
        Dim expectedIndex = 0


        For Each param As String In params
            If param.Contains("{") Then
                paramsIsIgnored = True

            ElseIf Not paramsIsIgnored Then
                paramCount += 1
            End If

            If param.Contains("}") Then
                paramsMaxIsIgnored = True
            ElseIf Not paramsMaxIsIgnored Then
                paramCountMax += 1
            End If


        Next

        If tmpDriver.Queries Is Nothing Then
            tmpDriver.Queries = New List(Of Query)
        End If
        ' Each block adds one Query, and every field below writes into that last one.
        tmpDriver.Queries.Add(New Query)

        For Each param As String In params
            ' Splits on every "=". Command and reply join all parts after the first again, so
            ' QueryCommand=A=B keeps A=B; the other fields take only the second part.
            Dim queryParts As String() = param.Split("=")

            Dim index = tmpDriver.Queries.Count - 1
            ' QueryType and QueryName both fill QueryName.
            Select Case queryParts(0)
                Case "QueryType"
                    tmpDriver.Queries(index).QueryName = queryParts(1)
                Case "QueryName"
                    tmpDriver.Queries(index).QueryName = queryParts(1)
                Case "QueryCommand"
                    tmpDriver.Queries(index).QueryCommand = _
                        queryParts.Skip(1).Aggregate(Function(i, j) i + "=" + j)

                Case "QueryReply"
                    tmpDriver.Queries(index).QueryReply = _
                    queryParts.Skip(1).Aggregate(Function(i, j) i + "=" + j)
                Case "QueryWaitTimeInterval"
                    ' CInt throws on text that is not a number, and that exception fails the whole
                    ' ParseStream.
                    tmpDriver.Queries(index).MaxAllowedTimeInterval = CInt(queryParts(1))
                Case "ExpectedResult"
                    expectedIndex = 0
                    ' Each entry is key,operator,value split on commas, and it needs more than two
                    ' parts. For a BETWEEN operator with at least four parts, the value is parts 2
                    ' and 3 joined by a comma; otherwise all parts from 2 on are joined. Example:
                    ' k,op,10,20,30 gives 10,20 for BETWEEN and 10,20,30 otherwise. An entry with
                    ' two parts or fewer still advances expectedIndex and leaves that slot as it
                    ' was.
                    For i As Integer = paramCount + 1 To paramCountMax - 1

                        Dim expectedResultData As String() = params(i).Split(",")

                        If expectedResultData.Length > 2 Then
                            tmpDriver.Queries(index).QueryExceptedResult(expectedIndex)._statusKey = expectedResultData(0)
                            tmpDriver.Queries(index).QueryExceptedResult(expectedIndex)._ResultOperator _
                            = New ResultOperators(expectedResultData(1))

                            If tmpDriver.Queries(index).QueryExceptedResult(expectedIndex)._ResultOperator._operator = ResultOperator.BETWEEN AndAlso expectedResultData.Length > 3 Then
                                tmpDriver.Queries(index).QueryExceptedResult(expectedIndex)._commandString = expectedResultData(2) & "," & expectedResultData(3)
                            Else
                                tmpDriver.Queries(index).QueryExceptedResult(expectedIndex)._commandString = expectedResultData.Skip(2).Aggregate(Function(x, j) x + "," + j)
                            End If
                        End If

                        expectedIndex += 1

                    Next
                Case "MaxLampHour"
                    tmpDriver.Queries(index)._maxLampHour = queryParts(1)

                ' Example: QueryFormat=4,"C",13,"A",x,"H" gives Begin 5, stop by character, stop
                ' value 13, a number-as-text answer and hour units. Begin is stored one greater
                ' than the number in the file. Any error, such as fewer than six parts or a
                ' non-numeric start, is dropped and leaves the format partly filled.
                Case "QueryFormat"
                    Try

                        Dim words As String() = param.Split("=")(1).Split(",")
                        tmpDriver.Queries(index).QueryFormat = New QueryFormat

                        tmpDriver.Queries(index).QueryFormat.Begin = Int32.Parse(words(0)) + 1
                        'query.QueryFormat.BeginF ignored
                        Select Case words(1)
                            ' Letters are compared with their double quotes, as they stand in the
                            ' file. An unrecognised stop kind leaves StopF at its default.
                            Case """C"""
                                tmpDriver.Queries(index).QueryFormat.StopF = StopField.BY_CHAR
                            Case """L"""
                                tmpDriver.Queries(index).QueryFormat.StopF = StopField.BY_LENGTH
                            Case """E"""
                                tmpDriver.Queries(index).QueryFormat.StopF = StopField.END_OF_RES
                        End Select
                        tmpDriver.Queries(index).QueryFormat.StopValue = words(2)
                        ' The first match wins. A and H in the fourth part decide alone. T in the
                        ' sixth part selects text only when the fourth part is neither of those.
                        ' The B variants need the fifth part to be B or L.
                        If words(3) = """A""" Then
                            tmpDriver.Queries(index).QueryFormat.AnswerFormat = AnswerFormat.NUMBER_AS_TEXT
                        ElseIf words(3) = """H""" Then
                            tmpDriver.Queries(index).QueryFormat.AnswerFormat = AnswerFormat.HEX_NUMBER_AS_TEXT
                        ElseIf words(5) = """T""" Then
                            tmpDriver.Queries(index).QueryFormat.AnswerFormat = AnswerFormat.TEXT
                        ElseIf words(3) = """B""" AndAlso words(4) = """B""" Then
                            tmpDriver.Queries(index).QueryFormat.AnswerFormat = AnswerFormat.NUMBER_BYTES_HIGHEST_FIRST
                        ElseIf words(3) = """B""" AndAlso words(4) = """L""" Then
                            tmpDriver.Queries(index).QueryFormat.AnswerFormat = AnswerFormat.NUMBER_BYTES_HIGHEST_LAST
                        End If
                        Select Case words(5)
                            Case """H"""
                                tmpDriver.Queries(index).QueryFormat.ResponseUnits = ResponseUnits.HOUR
                            Case """M"""
                                tmpDriver.Queries(index).QueryFormat.ResponseUnits = ResponseUnits.MINUTES
                            Case """S"""
                                tmpDriver.Queries(index).QueryFormat.ResponseUnits = ResponseUnits.SECONDS
                        End Select
                    Catch ex As Exception

                    End Try

                Case "WARNING"
                    Dim warningAlert As Alerts

                    warningAlert._sevirity = AlertsSevirity.WARNING
                    warningAlert._value = queryParts(1)

                    ' Alerts accumulate: each WARNING or CRITICAL field adds one entry, and the
                    ' list is created with the first.
                    If tmpDriver.Queries(index).Alerts Is Nothing Then
                        tmpDriver.Queries(index).Alerts = New List(Of Alerts)
                    End If
                    tmpDriver.Queries(index).Alerts.Add(warningAlert)

                Case "CRITICAL"
                    Dim criticalAlert As Alerts

                    criticalAlert._sevirity = AlertsSevirity.CRITICAL
                    criticalAlert._value = queryParts(1)

                    If tmpDriver.Queries(index).Alerts Is Nothing Then
                        tmpDriver.Queries(index).Alerts = New List(Of Alerts)
                    End If
                    tmpDriver.Queries(index).Alerts.Add(criticalAlert)
                Case "AlertEnabled"
                    ' CBool accepts True or False text, and numbers, where 0 is False. Any other
                    ' text throws and fails the parse.
                    tmpDriver.Queries(index)._isAlertsEnabled = CBool(queryParts(1))
            End Select
        Next

    End Sub

    ''' <summary>
    ''' Reads a plain, unencrypted driver file from a path through ParseLine alone, without
    ''' ParseStream's query-block and power handling. Returns False, with a console message, if the
    ''' file cannot be read or a line throws.
    ''' </summary>
    Private Function ParseFile(f As String) As Boolean

        Try
            fileFormat = 0
            Using sr As New StreamReader(f)
                Dim line As String = sr.ReadLine()

                Do Until line Is Nothing
                    If Not ParseLine(line) Then
                        Console.WriteLine("Unknown line """ + line + """ in file " + f)
                    End If
                    line = sr.ReadLine()
                Loop
                sr.Close()
            End Using
        Catch ex As Exception
            Console.WriteLine("The file " + f + " could not be read:")
            Console.WriteLine(ex.Message)
            Return False
        End Try

        Return True
    End Function

    ''' <summary>
    ''' Splits a line at its first "=" and stores the value by key. Header keys set tmpDriver
    ''' fields, and command keys append a Command. Group, Function, Color and Table keys change the
    ''' last command appended, so they must come after a command line; with no command yet the index
    ''' is -1 and the exception fails the parse. Returns False only for an unknown key. A blank
    ''' line, or one starting with "=", has an empty key and is accepted.
    ''' </summary>
    Private Function ParseLine(line As String) As Boolean
        Dim tokens As String()
        Dim commandBytes As String()
        Dim b As Byte()

        tokens = line.Split(New Char() {"="c}, 2)

        Select Case tokens(0)

            Case "Group"
                ' Example: Group=Volume; gives Volume, the text after "=" without the last
                ' character.
                tmpDriver.Commands(tmpDriver.Commands.Count - 1).CommandGroup = _
                    line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)

            Case "Function"
                tmpDriver.Commands(tmpDriver.Commands.Count - 1).CommandFunction = _
                    line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)

            Case "Color"
                Dim colorString = _
                    line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
                ' Int32.Parse throws on anything but an integer, which fails the whole parse.
                Dim colorValue = Int32.Parse(colorString)
                tmpDriver.Commands(tmpDriver.Commands.Count - 1).CommandColor = colorValue

            Case "Table"
                tmpDriver.Commands(tmpDriver.Commands.Count - 1).CommandTable = _
                    line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)

            Case "TableIndex"
                Dim strValue = _
                    line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
                Dim tableIndex = Int32.Parse(strValue)
                tmpDriver.Commands(tmpDriver.Commands.Count - 1).CommandTableIndex = tableIndex

            Case "TableUse"
                Dim strValue = _
                    line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
                ' Boolean.Parse accepts only True or False, in any case and with surrounding
                ' spaces; anything else fails the parse.
                Dim tableUse = Boolean.Parse(strValue)
                tmpDriver.Commands(tmpDriver.Commands.Count - 1).CommandTableUse = tableUse

            Case "TableLevel"
                Dim strValue = _
                    line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
                Dim tableLevel = Int32.Parse(strValue)
                tmpDriver.Commands(tmpDriver.Commands.Count - 1).CommandTableLevel = tableLevel

            Case "DRV-MFG-NAME"
                ' Older and newer key names fill the same field. The value is everything after the
                ' first "=", unchanged.
                tmpDriver.Vendor = tokens(1)

            Case "DEV-MFG"
                tmpDriver.Vendor = tokens(1)

            Case "DRV-DEV-TYPE"
                tmpDriver.Device = tokens(1)

            Case "DEV-TYPE"
                tmpDriver.Device = tokens(1)

            Case "DRV-REV"
                tmpDriver.Revision = tokens(1)

            Case "DEV-REV"
                tmpDriver.Revision = tokens(1)

            Case "DRV-SER-PARAMS"
                tmpDriver.SerParams = GetSerialParams(tokens(1))

            Case "SERIAL-PARAMS"
                tmpDriver.SerParams = GetSerialParams(tokens(1))

            Case "ETHERNET-PARAMS"
                tmpDriver.EthParams = GetEthernetParams(tokens(1))

            Case "DRV-SERCODE"
                ' The value is split at its first double quote: the text before it is the command
                ' name, and the rest goes to IntList2Bytes. A name of IRCODE marks an IR command.
                ' A value with no quote has no second part, and the index fails the parse.
                commandBytes = tokens(1).Split(New Char() {""""c}, 2)
                If commandBytes(0) = "IRCODE" Or tokens(0) = "DRV-IRCODE" Then
                    ' Passes the same flag pair that IR-SIGNAL lines use.
                    tmpDriver.Commands.Add(New Command(commandBytes(0), IntList2Bytes(commandBytes(1)), True, False))
                Else
                    tmpDriver.Commands.Add(New Command(commandBytes(0), IntList2Bytes(commandBytes(1))))
                End If

            Case "DRV-IRCODE"
                commandBytes = tokens(1).Split(New Char() {""""c}, 2)
                ' In this branch the key is DRV-IRCODE, so the second test is true and every such
                ' line becomes an IR command.
                If commandBytes(0) = "IRCODE" Or tokens(0) = "DRV-IRCODE" Then
                    tmpDriver.Commands.Add(New Command(commandBytes(0), IntList2Bytes(commandBytes(1)), True, False))
                Else
                    tmpDriver.Commands.Add(New Command(commandBytes(0), IntList2Bytes(commandBytes(1))))
                End If

            Case "IR-SIGNAL"
                ' Format 3 and later: split on ";" outside double quotes, strip the quotes from
                ' the name, and read the rest with MixList2Bytes. Example: "Power";0x01,0xAB;
                ' gives name Power and bytes 1, 171. Older files put a comma after the name and a
                ' decimal or 0x list. A list that cannot be read adds no command.
                If fileFormat >= 3 Then
                    commandBytes = SplitDelimitedLine(tokens(1), DELIMITER, """")
                    commandBytes(0) = StripQuotMarks(commandBytes(0))
                    b = MixList2Bytes(commandBytes(1))
                Else
                    commandBytes = tokens(1).Split(New Char() {","c}, 2, StringSplitOptions.RemoveEmptyEntries)
                    commandBytes(0) = StripQuotMarks(commandBytes(0))
                    b = IntList2Bytes(commandBytes(1))
                End If
                If b IsNot Nothing Then
                    tmpDriver.Commands.Add(New Command(commandBytes(0), b, True, False))
                End If

            Case "BYTES-CMD"
                ' Name up to the first comma, then a decimal or 0x list read by IntList2Bytes.
                commandBytes = tokens(1).Split(New Char() {","c}, 2, StringSplitOptions.RemoveEmptyEntries)
                commandBytes(0) = StripQuotMarks(commandBytes(0))
                b = IntList2Bytes(commandBytes(1))
                If b IsNot Nothing Then
                    tmpDriver.Commands.Add(New Command(commandBytes(0), b))
                End If


            Case "HEX-CMD"
                ' Like BYTES-CMD, but every item is read as hex, with or without 0x, through
                ' HexList2Bytes.
                commandBytes = tokens(1).Split(New Char() {","c}, 2, StringSplitOptions.RemoveEmptyEntries)
                commandBytes(0) = StripQuotMarks(commandBytes(0))
                b = HexList2Bytes(commandBytes(1))
                If b IsNot Nothing Then
                    tmpDriver.Commands.Add(New Command(commandBytes(0), b))
                End If


            Case "STR-CMD"
                ' Everything after the first comma is taken as ASCII exactly as written, quotes
                ' and trailing characters included.
                commandBytes = tokens(1).Split(New Char() {","c}, 2, StringSplitOptions.RemoveEmptyEntries)
                commandBytes(0) = StripQuotMarks(commandBytes(0))
                b = System.Text.Encoding.ASCII.GetBytes(commandBytes(1))
                If b IsNot Nothing Then
                    tmpDriver.Commands.Add(New Command(commandBytes(0), b))
                End If

            Case "MIX-CMD"
                ' NOTE: do not strip quotation marks here. That is what "MIX" extension to BYTES-CMD is all about
                commandBytes = SplitDelimitedLine(tokens(1), DELIMITER, """")
                commandBytes(0) = StripQuotMarks(commandBytes(0))
                b = MixList2Bytes(commandBytes(1))
                ' A byte list that MixList2Bytes rejects drops the command, yet ParseLine still
                ' returns True, so nothing is logged.
                If b IsNot Nothing Then
                    tmpDriver.Commands.Add(New Command(commandBytes(0), b))
                End If

            Case "SERIAL-REPLY"
                ' Uses the same split and byte reading as MIX-CMD and differs only in the flag
                ' pair passed to Command.
                commandBytes = SplitDelimitedLine(tokens(1), DELIMITER, """")
                commandBytes(0) = StripQuotMarks(commandBytes(0))
                b = MixList2Bytes(commandBytes(1))
                If b IsNot Nothing Then
                    tmpDriver.Commands.Add(New Command(commandBytes(0), b, False, True))
                End If

            Case "DRV-FILE-FORMAT"
                ' A value that is not a number from 0 to 255 leaves format 0, so later IR-SIGNAL
                ' lines are read the older way.
                If Not Byte.TryParse(tokens(1), fileFormat) Then
                    fileFormat = 0
                End If

            Case "DRV-REV-DATE"
                ' Expects year-month-day, the form WriteDriverFile writes.
                tmpDriver.RevisionDate = ParseDate(tokens(1))

            Case "DRV-REV-DEVICETYPE"
                tmpDriver.DeviceType = tokens(1)

            Case "PARAM_SET"
                ' Reads the one-line JSON that WriteDriverFile produces through
                ' Utl.SerializedObjectToJson.
                tmpDriver.ParamSet = Utl.DeserializedObjectToJson(Of DriverParamSet)(tokens(1))

            Case ""
                'Empty, do nothing
            Case Else
                Return False
        End Select

        Return True
    End Function

    ''' <summary>
    ''' Splits on "-" into at most three parts. Fewer than three parts gives DateTime.MinValue,
    ''' while non-numeric parts or an impossible day throw and fail the parse.
    ''' </summary>
    Private Function ParseDate(s As String) As DateTime
        Dim sTokens As String() = s.Split(New Char() {"-"c}, 3)
        If sTokens Is Nothing OrElse sTokens.Length <> 3 Then
            Return DateTime.MinValue
        End If

        Return New DateTime(CInt(sTokens(0)), CInt(sTokens(1)), CInt(sTokens(2)))
    End Function

    ''' <summary>
    ''' Reads a decimal list that may include 0x items. One leading comma and surrounding double
    ''' quotes are removed, then the text is split on commas if it has any, else on spaces. Val
    ''' reads the leading number of each item, so "" gives 0 and "12ab" gives 12. Example: "1, 0x1F,
    ''' 200" gives 1, 31, 200, and "1,,2" gives 1, 0, 2. A value above 255 makes CByte throw, and an
    ''' empty string fails at the first index.
    ''' </summary>
    Private Function IntList2Bytes(BList As [String]) As Byte()
        Dim BytesList As New List(Of Byte)()
        Dim BytesArray As String()
        Dim tmpB As String

        If BList(0) = "," Then
            BList = Right(BList, BList.Length - 1)
        End If

        BList = StripQuotMarks(BList)

        If BList.Contains(",") Then
            BytesArray = BList.Split(","c)
        Else
            BytesArray = BList.Split(" "c)
        End If
        For Each bItem As String In BytesArray
            tmpB = bItem
            tmpB = tmpB.Trim()
            If tmpB.StartsWith("0x") Then
                tmpB = "&H" + Right(tmpB, tmpB.Length - 2)
            End If
            BytesList.Add(CByte(Val(tmpB)))
        Next

        Return BytesList.ToArray()
    End Function

    ''' <summary>
    ''' Splits on the first character of delim wherever it lies outside a pair of the qualifier
    ''' character, and keeps the qualifiers in the parts. Empty parts between delimiters are kept,
    ''' but a trailing empty part is dropped. Example: with ";" and a double quote, "a;b";c; gives
    ''' "a;b", quotes included, and c.
    ''' </summary>
    Private Function SplitDelimitedLine(CurrentLine As String,
                                    delim As String,
                                    Qualifier As String) As String()

        Dim intPosition As Integer
        Dim Items As New List(Of String)()
        Dim QualifierCount As Boolean = True
        Dim commasIn As Integer = 0
        Dim LetterPosition As Char
        Dim Part As String = ""

        For intPosition = 1 To Len(CurrentLine)
            '--------------------------------------------
            'Read a letter in the line that is processed
            '--------------------------------------------
            LetterPosition = CChar(Mid(CurrentLine, intPosition, 1))
            Select Case LetterPosition
                Case CChar(Qualifier)
                    If QualifierCount = True Then
                        QualifierCount = False
                    Else
                        QualifierCount = True
                    End If
                    Part += CStr(LetterPosition)
                    '------------------------------------------
                    'Add the part because a delimiter was detected
                    '------------------------------------------
                Case CChar(delim)
                    If QualifierCount = True Then
                        Items.Add(Part)
                        Part = ""
                        commasIn += 1
                    Else
                        Part += CStr(LetterPosition)

                    End If
                Case Else
                    Part += CStr(LetterPosition)
            End Select
        Next
        'Add the last part
        If Part.Length > 0 Then
            Items.Add(Part)
        End If
        Return Items.ToArray()

    End Function

    ''' <summary>
    ''' Splits on any of several delimiter characters. An opening qualifier makes everything up to
    ''' its matching closing qualifier, found by FindEnclosingQuoteIndex, part of the token,
    ''' delimiters included. Example: "a, b",5 with comma and space as delimiters gives "a, b",
    ''' quotes included, and 5. Adjacent delimiters give empty tokens. When no closing qualifier is
    ''' found the index is -1, and the rest is split normally.
    ''' </summary>
    Private Shared Function SplitDelimitedLine2(line As String, delimiters As Char(),
                                                stringQualifiers As Char()) As String()
        If delimiters Is Nothing Then
            delimiters = New Char() {}
        End If

        If stringQualifiers Is Nothing Then
            stringQualifiers = New Char() {}
        End If

        Dim tokens As New List(Of String)()
        Dim linePart As String
        Dim readingParameter As Boolean = False, isDelimiter As Boolean,
            isStringQualifier As Boolean
        Dim c As Char
        Dim currentPartQuoteIndex As Integer

        linePart = [String].Empty
        currentPartQuoteIndex = -1
        For i As Integer = 0 To line.Length - 1
            c = line(i)
            isDelimiter = False
            For Each CurrentDelimiter As Char In delimiters
                If c = CurrentDelimiter Then
                    isDelimiter = True
                    Exit For
                End If
            Next
            isStringQualifier = False
            For Each CurrentDelimiter As Char In stringQualifiers
                If c = CurrentDelimiter Then
                    isStringQualifier = True
                    Exit For
                End If
            Next

            ' Recomputed for every character: true while i is still at or before the closing
            ' qualifier found for the current quoted part.
            readingParameter = currentPartQuoteIndex >= 0 And i <= currentPartQuoteIndex
            If readingParameter Then
                'We are reading a parameter 
                linePart += c
            Else
                If isDelimiter Then
                    'The current char is the delimiter
                    'So we will save the current part and initialize another one
                    tokens.Add(linePart)
                    linePart = [String].Empty
                ElseIf isStringQualifier Then
                    currentPartQuoteIndex = FindEnclosingQuoteIndex(line, i + 1, c)

                    linePart += c
                Else
                    linePart += c
                End If
            End If
        Next


        If linePart.Length > 0 Then
            'The last part is not ending with a delimiter and should be added
            tokens.Add(linePart)
        End If

        Return tokens.ToArray()

    End Function


    ''' <summary>
    ''' Checks a quoted token. It must have at least two characters and start and end with the same
    ''' quote mark, ' or ". Every inner quote of that kind must touch another one, and their total
    ''' count must be even. Example: 'It''s' passes and 'It's' fails on the lone quote. '' passes
    ''' and gives no bytes.
    ''' </summary>
    Private Shared Function IsValidString(str As String) As Boolean
        If str.Length <= 1 Then
            Return False
        End If

        Dim sep As String
        Dim countSep As Integer = 0
        Dim bPrevIsSep As Boolean
        Dim bNextIsSep As Boolean


        If str(0) <> """" And str(0) <> "'" Then
            Return False
        End If

        sep = str(0)

        If str(str.Length - 1) <> sep Then
            Return False
        End If


        For i As Integer = 1 To str.Length - 2
            If str(i) = sep Then
                countSep += 1

                bPrevIsSep = False
                bNextIsSep = False
                ' The i > 1 and i < Length - 2 limits keep the outer quotes from counting as
                ' partners of an inner one.
                If str(i - 1) = sep And i > 1 Then
                    bPrevIsSep = True
                End If
                If str(i + 1) = sep And i < str.Length - 2 Then
                    bNextIsSep = True
                End If


                If Not bPrevIsSep And Not bNextIsSep Then
                    Return False
                End If

            End If
        Next

        ' Example: in 'a'''' the three inner quotes each touch another, but their odd count makes
        ' the token invalid.
        If countSep Mod 2 = 1 Then
            Return False
        End If

        Return True
    End Function


    ''' <summary>
    ''' Returns the index of the first quote at or after startIndex that is not immediately followed
    ''' by another quote; a doubled quote is passed over as escaped. Example: for 'It''s' starting
    ''' at index 1, the pair at 3 and 4 is skipped and 6 is returned. -1 means no closing quote was
    ''' found.
    ''' </summary>
    Private Shared Function FindEnclosingQuoteIndex(str As String, startIndex As Integer, quote As Char) As Integer
        Dim result As Integer = -1
        Dim index As Integer = startIndex - 1
        Dim nextIndex As Integer = -1
        Dim found As Boolean = False
        Do Until found
            index = str.IndexOf(quote, index + 1)
            If index >= 0 Then
                nextIndex = str.IndexOf(quote, index + 1)
            End If

            If index < 0 Then
                result = -1
                found = True
            ElseIf nextIndex < 0 Or index < nextIndex - 1 Then
                result = index
                found = True
            ElseIf index = nextIndex - 1 Then
                index = nextIndex
            End If
        Loop

        Return result
    End Function


    ''' <summary>
    ''' Replaces each run of spaces outside quotes with one comma and copies quoted parts unchanged.
    ''' Example: 1  2 "a b" becomes 1,2,"a b".
    ''' </summary>
    Private Function ConvertSpacesToCommas(str As String) As String
        Dim result As String = ""
        Dim ignoreChar As Boolean = False
        Dim isFirstDelimiter As Boolean = True
        Dim endOfQuote As Integer = -1

        For i As Integer = 0 To str.Length - 1
            ignoreChar = Not (endOfQuote = -1 Or i > endOfQuote)
            If Not ignoreChar And str(i) = " "c Then
                If isFirstDelimiter Then
                    result += ","
                End If
                isFirstDelimiter = False
            Else
                If Not ignoreChar And (str(i) = """"c Or str(i) = "'"c) Then
                    endOfQuote = FindEnclosingQuoteIndex(str, i + 1, str(i))
                End If
                result += str(i)
                isFirstDelimiter = True
            End If
        Next

        Return result
    End Function


    ''' <summary>
    ''' Reads every item as hex, with or without 0x. One leading comma and surrounding double quotes
    ''' are removed, and items are split on commas if there are any, else on spaces. Example: "0A
    ''' 1B" gives 10, 27. As in IntList2Bytes, a value above 255 makes CByte throw.
    ''' </summary>
    Private Function HexList2Bytes(BList As [String]) As Byte()
        Dim BytesList As New List(Of Byte)()
        Dim BytesArray As [String]()

        If BList(0) = "," Then
            BList = Right(BList, BList.Length - 1)
        End If
        BList = StripQuotMarks(BList)

        If BList.Contains(",") Then
            BytesArray = BList.Split(","c)
        Else
            BytesArray = BList.Split(" "c)
        End If

        For Each bItem As [String] In BytesArray
            Dim tmpB As [String] = bItem
            tmpB = tmpB.Trim()
            If tmpB.StartsWith("0x") Then
                tmpB = "&H" + Right(tmpB, tmpB.Length - 2)
            Else
                tmpB = "&H" + tmpB
            End If
            BytesList.Add(CByte(Val(tmpB)))
        Next

        Return BytesList.ToArray()
    End Function

    ''' <summary>
    ''' Trims, then removes at most one double quote at the start and one at the end, each on its
    ''' own, so "abc gives abc. Single quotes are kept.
    ''' </summary>
    Private Function StripQuotMarks(inputStr As String) As [String]
        inputStr = inputStr.Trim()

        If inputStr.Length = 0 Then
            Return ""
        End If

        If inputStr(0) = """"c Then
            inputStr = Right(inputStr, inputStr.Length - 1)
        End If
        If inputStr.Length = 0 Then
            Return ""
        End If

        If inputStr(inputStr.Length - 1) = """"c Then
            inputStr = Left(inputStr, inputStr.Length - 1)
        End If

        Return inputStr
    End Function

    ''' <summary>
    ''' Renders bytes as mixed text. Printable ASCII from 32 to 126, other than the double quote, is
    ''' gathered into quoted runs. Other bytes become prefix, two hex digits and suffix, with
    ''' separator between items. Example: A, B, 13, A with prefix 0x, an empty suffix and a comma
    ''' give "AB",0x0D,"A". With forceASCII every byte goes into the quoted run.
    ''' </summary>
    Private Shared Function BytesVectorToMix(bytesVector As Byte(), forceASCII As Boolean, prefix As String,
                                      suffix As String, separator As String) As String

        Dim result As String = ""
        Dim tmpS As String = ""
        Dim quoted As Boolean = False

        If bytesVector Is Nothing Then
            Return Nothing
        End If

        For i As Integer = 0 To bytesVector.Length - 1
            tmpS = ""
            If forceASCII Or ((bytesVector(i) >= 32 And bytesVector(i) <= 126) And bytesVector(i) <> 34) Then
                tmpS = Chr(bytesVector(i))
                If Not quoted Then
                    tmpS = """" + tmpS
                End If
                quoted = True
            Else
                tmpS = bytesVector(i).ToString("X")
                If tmpS.Length = 1 Then
                    tmpS = "0" + tmpS
                End If
                tmpS = prefix + tmpS
                If quoted Then
                    tmpS = """" + separator + tmpS
                End If
                tmpS += suffix
                If i < bytesVector.Length - 1 Then
                    tmpS += separator
                End If
                quoted = False
            End If
            result += tmpS
        Next

        If quoted Then
            result += """"
        End If

        Return result
    End Function

    ''' <summary>
    ''' Example: 10 and 255 with prefix 0x and a comma separator give 0x0A,0xFF. Nothing gives
    ''' Nothing, and an empty array gives an empty string.
    ''' </summary>
    Private Shared Function BytesVectorToHex(bytesVector As Byte(), prefix As String, suffix As String, separator As String) As [String]
        Dim result As String = ""

        If bytesVector Is Nothing Then
            Return Nothing
        End If

        For i As Integer = 0 To bytesVector.Length - 1
            Dim tmpS = bytesVector(i).ToString("X")
            If tmpS.Length = 1 Then
                tmpS = "0" + tmpS
            End If
            result += prefix + tmpS + suffix
            If i < bytesVector.Length - 1 Then
                result += separator
            End If
        Next

        Return result
    End Function


    ''' <summary>
    ''' Example: 10 and 255 with empty prefix and suffix and a space separator give 10 255.
    ''' </summary>
    Private Shared Function BytesVectorToDecimal(bytesVector As Byte(), prefix As String, suffix As String, separator As String) As [String]
        Dim result As String = ""

        If bytesVector Is Nothing Then
            Return Nothing
        End If

        For i As Integer = 0 To bytesVector.Length - 1
            Dim tmpS = bytesVector(i).ToString()
            result += prefix + tmpS + suffix
            If i < bytesVector.Length - 1 Then
                result += separator
            End If
        Next

        Return result
    End Function

    ''' <summary>
    ''' Reads protocol,address,port as WriteDriverFile writes them. Val takes the leading number of
    ''' the protocol and the port. Fewer than three parts throws and fails the parse.
    ''' </summary>
    Private Function GetEthernetParams(ParamsStr As String) As EthernetProperties
        Dim retVal As New EthernetProperties()
        Dim sParams As String() = ParamsStr.Split(","c)
        retVal.Protocol = CType(CInt(Val(sParams(0))), KConfigData.EthernetProtocol)
        retVal.IpAddress = New IPAddress(sParams(1))
        retVal.PortNumber = CUInt(Val(sParams(2)))
        Return retVal
    End Function

    ''' <summary>
    ''' Reads baud,data bits,parity,stop bits, for example 9600,8,N,1. Parity letters N, E and O are
    ''' accepted in either case, and any other value leaves Parity at its default. Fewer than four
    ''' parts throws and fails the parse.
    ''' </summary>
    Private Function GetSerialParams(ParamsStr As String) As SerialParams
        Dim retVal As New SerialParams()
        Dim sparams As String() = ParamsStr.Split(","c)
        retVal.BaudRate = CInt(Val(sparams(0)))
        retVal.DataBits = CByte(Val(sparams(1)))
        Select Case sparams(2)
            Case "N", "n"
                retVal.Parity = KConfigData.SerialParities.None
                Exit Select
            Case "E", "e"
                retVal.Parity = KConfigData.SerialParities.Even
                Exit Select
            Case "O", "o"
                retVal.Parity = KConfigData.SerialParities.Odd
                Exit Select
        End Select

        retVal.StopBits = CByte(Val(sparams(3)))

        Return retVal
    End Function

    ''' <summary>
    ''' Looks up a command's bytes by exact vendor, device, revision and command name. An empty name
    ''' at any level, or a level with no match, returns Nothing. The loops do not stop at the first
    ''' match, so when siblings share a name the last one wins.
    ''' </summary>
    Private Function GetCommandBytes(vendorName As String, deviceName As String, revisionName As String,
                                     commandName As String) As Byte()
        Dim i As Integer

        Dim bytes As Byte() = Nothing
        Dim foundVendor As Vendor = Nothing
        Dim foundDevice As Device = Nothing
        Dim foundRevision As Revision = Nothing
        Dim foundCommand As Command = Nothing

        If vendorName = "" Then
            Return Nothing
        End If

        For i = 0 To Me.Vendors.Count - 1
            If Me.Vendors(i).GetName = vendorName Then
                foundVendor = Me.Vendors(i)
            End If
        Next

        If foundVendor Is Nothing Or deviceName = "" Then
            Return Nothing
        End If

        For i = 0 To foundVendor.GetDevices.Count - 1
            If foundVendor.GetDevices()(i).GetName = deviceName Then
                foundDevice = foundVendor.GetDevices()(i)
            End If
        Next

        If foundDevice Is Nothing Or revisionName = "" Then
            Return Nothing
        End If

        For i = 0 To foundDevice.GetRevisions().Count - 1
            If foundDevice.GetRevisions()(i).GetName = revisionName Then
                foundRevision = foundDevice.GetRevisions()(i)
            End If
        Next

        If foundRevision Is Nothing Or commandName = "" Then
            Return Nothing
        End If

        For i = 0 To foundRevision.GetCommands.Count - 1
            If foundRevision.GetCommands()(i).GetName = commandName Then
                foundCommand = foundRevision.GetCommands()(i)
            End If
        Next

        If foundCommand Is Nothing Then
            Return Nothing
        End If

        foundCommand.GetBytes(bytes)
        Return bytes


    End Function

    ''' <summary>
    ''' Collects every command in the catalogue whose bytes equal the given vector, as judged by
    ''' DriversGlobals.CompareByteVectors. As the overloads return, each level stamps the results:
    ''' the revision level sets the command and revision names, then the device level the device
    ''' name, then the vendor level the vendor name.
    ''' </summary>
    Private Function FindCommands(ByRef bytes As Byte()) As List(Of Command)
        Dim commands As New List(Of Command)
        If Vendors IsNot Nothing Then
            For i As Integer = 0 To Vendors.Count - 1
                commands.AddRange(FindCommands(bytes, Vendors(i)))
            Next

        End If

        Return commands

    End Function

    Private Function FindCommands(ByRef bytes As Byte(), ByRef pVendor As Vendor) As List(Of Command)
        Dim commands As New List(Of Command)
        Dim tmpDevices As List(Of Device)

        If pVendor IsNot Nothing Then

            tmpDevices = pVendor.GetDevices()

            For i As Integer = 0 To tmpDevices.Count - 1
                commands.AddRange(FindCommands(bytes, tmpDevices(i)))
            Next

        End If

        ' When pVendor is Nothing the list is empty, so this loop never reads pVendor.
        For i As Integer = 0 To commands.Count - 1
            commands(i).SetVendor(pVendor.GetName())
        Next

        Return commands

    End Function

    Private Function FindCommands(ByRef bytes As Byte(), ByRef pDevice As Device) As List(Of Command)
        Dim commands As New List(Of Command)
        Dim tmpRevisiones As List(Of Revision)

        If pDevice IsNot Nothing Then

            tmpRevisiones = pDevice.GetRevisions()

            For i As Integer = 0 To tmpRevisiones.Count - 1
                commands.AddRange(FindCommands(bytes, tmpRevisiones(i)))
            Next

        End If

        For i As Integer = 0 To commands.Count - 1
            commands(i).SetDevice(pDevice.GetName())
        Next

        Return commands

    End Function

    Private Function FindCommands(ByRef bytes As Byte(), ByRef pRevision As Revision) As List(Of Command)
        Dim commands As New List(Of Command)
        Dim tmpCommands As List(Of Command)
        Dim tmpBytes As Byte()

        If pRevision IsNot Nothing Then

            tmpCommands = pRevision.GetCommands
            tmpBytes = Nothing

            For i As Integer = 0 To tmpCommands.Count - 1
                ' GetBytes fills the ByRef variable on each pass, and the same variable is reused
                ' for every command.
                tmpCommands(i).GetBytes(tmpBytes)

                If DriversGlobals.CompareByteVectors(tmpBytes, bytes) Then
                    commands.Add(tmpCommands(i))
                End If
            Next

        End If

        For i As Integer = 0 To commands.Count - 1
            commands(i).SetCommand(commands(i).GetName())
            commands(i).SetRevision(pRevision.GetName())
        Next

        Return commands
    End Function

    ''' <summary>
    ''' Find predicate comparing testName, set by AddVendor, with a vendor name, ignoring case.
    ''' </summary>
    Private Function SameVendor2(other As Vendor) As Boolean
        If testName.ToLower() = other.GetName.ToLower() Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Uses a marker file named delay, in a fixed subfolder of the local application data folder,
    ''' so that loads do not overlap. The loop runs 21 times: while the marker exists it sleeps 100
    ''' ms, and when it is absent it creates it. The loop does not stop after creating it, so later
    ''' passes find that marker and sleep. A call that finds no marker waits about 2 seconds; one
    ''' that finds it every time waits about 2.1 seconds and goes on without creating it.
    ''' </summary>
    Private Shared Sub IfNeedDelayReadingFile()
        Dim driversAppPath As String = Path.Combine([Environment].GetFolderPath([Environment].SpecialFolder.LocalApplicationData),
                                                    "Telvilor Electronics", "KConfig")

        Try
            If Not Directory.Exists(driversAppPath) Then
                Directory.CreateDirectory(driversAppPath)
            End If

        Catch ex As Exception

        End Try

        If Directory.Exists(driversAppPath) Then
            ' Kept in a shared field so IfNeedDeleteDelayFile removes the same path.
            _delayPath = Path.Combine(driversAppPath, "delay")
            For k As Integer = 0 To 20
                If File.Exists(_delayPath) Then
                    Threading.Thread.Sleep(100)
                Else
                    Try
                        Dim writer = New IO.StreamWriter(_delayPath)
                        writer.WriteLine("")
                        writer.Close()
                        writer.Dispose()
                    Catch ex As Exception

                    End Try
                End If

            Next

        End If

    End Sub


    ''' <summary>
    ''' This deletes the marker named by the last IfNeedDelayReadingFile call. The loaders call it
    ''' whether the load succeeded or failed.
    ''' </summary>
    Private Shared Sub IfNeedDeleteDelayFile()
        If Not String.IsNullOrWhiteSpace(_delayPath) AndAlso IO.File.Exists(_delayPath) Then
            Try
                File.Delete(_delayPath)

            Catch ex As Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Creates the download helper and subscribes to its DriverFilesDownload. When a download ends
    ''' with files, each is imported through AddDriverFromFile and then deleted. The temporary
    ''' config drivers folder is then removed with its contents, and this class raises its own
    ''' DriverFilesDownload with the helper as sender. An empty or Nothing list raises nothing, and
    ''' an error on one file does not stop the others.
    ''' </summary>
    Private Shared Sub InitDriversWebLoadUtl()
        DriversWebLoadUtl = New KConfig3.DriversWebLoadUtl()
        AddHandler DriversWebLoadUtl.DriverFilesDownload,
            Sub(a, e)
                If DriversWebLoadUtl.DownloadDriverFileList IsNot Nothing AndAlso
                    DriversWebLoadUtl.DownloadDriverFileList.Count > 0 Then

                    Drivers.SetOverwriteMode(Drivers.OVERWRITE_MODE_NA)
                    For Each x In DriversWebLoadUtl.DownloadDriverFileList
                        Try
                            ' GetInstance here runs when a download ends, not while the helper is
                            ' being built inside the first GetInstance.
                            GetInstance().AddDriverFromFile(x)

                            Try
                                ' Clearing the attributes lets a read-only downloaded file be
                                ' deleted.
                                File.SetAttributes(x, FileAttributes.Normal)
                                File.Delete(x)
                            Catch ex As Exception

                            End Try

                        Catch ex As Exception

                        End Try

                    Next

                    Try
                        Directory.Delete(DriverUtl.GetConfigDriversDirTemp(), True)
                    Catch ex As Exception

                    End Try

                    RaiseEvent DriverFilesDownload(DriversWebLoadUtl, New EventArgs())
                End If
            End Sub
    End Sub

    ''' <summary>
    ''' Construction errors are dropped and leave DriversTreeDlg as it was; when that is Nothing,
    ''' the next GetInstance tries again.
    ''' </summary>
    Private Shared Sub InitDriversTreeDlg()

        Try
            DriversTreeDlg =
                    New DriversTreeDlg()

        Catch ex As Exception
            Dim tmpS = "111"
        End Try

    End Sub

End Class
