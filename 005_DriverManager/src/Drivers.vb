' Keeps one in-memory tree of vendors, devices, revisions and commands, loads and saves it as an
' encrypted serialized file, and imports and exports single line-based .drv driver files.
' GetInstance builds the shared instance under a mutex and fills it through LoadDefault, and the
' load methods replace _singleton wholesale. An import decrypts a .drv file, parses it into the
' shared tmpDriver through ParseStream, ParseLine, QueryParse and the byte-list converters, and
' then merges it into Vendors by vendor name. WriteDriverFile and its line builders produce the
' same text format in the other direction. Asynchronous saves run on background tasks tracked in
' _saveTaskList, and their follow-up work and events are posted back to the caller's
' synchronization context.
Imports System.Text
Imports System.Windows.Forms
Imports System.Xml.Serialization
Imports KConfigData
Imports System.Threading.Tasks

Public Class Drivers
	Public Const DRIVERS_3 As String = "Drivers3.xml"
	Public Const CONFIG_DRIVERS As String = "ConfigDrivers.xml"
    Public Const DRIVERS_TREE As String = "driversTree.xml"
	''' <summary>
	''' Name of the cache folder that CopyConfigDriversDir creates under its destination and that
	''' PopulateRevisionFromFile looks for beside the main drivers file; DRV_DIR is the subfolder
	''' inside it that holds the per-revision .drv files.
	''' </summary>
	Public Const CONFIG_DRIVERS_DIR As String = "ConfigDriversDir"
	Public Const CONFIG_DRIVERS_STRUCT As String = "ConfigDriversStruct.xml"
	Public Const DRV_DIR As String = "DrvDir"
	''' <summary>
	''' Save raises DriversSaved only after serialization succeeds. The asynchronous path raises it
	''' from its continuation even when serialization threw or was skipped because there were no
	''' vendors.
	''' </summary>
	Public Shared Event DriversSaved(ByVal sender As Object, ByVal e As EventArgs)
	Public Shared Event SavingFinishedByRequest(ByVal sender As Object, ByVal e As EventArgs)
	Public Shared Event DriverFilesDownload(ByVal sender As Object, ByVal e As EventArgs)

	Public Shared Property IsLoadingConfig As Boolean

	''' <summary>
	''' Values for overwriteMode. BrowseFolders, BrowseFiles and the download handler reset it to
	''' OVERWRITE_MODE_NA before adding files, and apart from GetOverwriteMode nothing in this class
	''' reads it.
	''' </summary>
	Public Const OVERWRITE_MODE_NA As Integer = 0
	Public Const OVERWRITE_MODE_ALL As Integer = 1
	Public Const OVERWRITE_MODE_NONE As Integer = 2

	''' <summary>
	''' Semicolons in query command and reply text are written as the two characters backslash and
	''' t, because Visual Basic strings have no escapes. ParseStream splits a query block on ';' and
	''' puts them back afterwards, so PWR?;STS is stored as PWR?\tSTS.
	''' </summary>
	Private Const DELIMITER As String = ";"
	Private Const DELIMITER_REPLACER As String = "\t"

	''' <summary>
	''' Path of the main drivers file. GetPath, PopulateRevisionFromFile, LoadDefault and the
	''' parameterless SaveAsync all derive their folder or target from it, and GetPath needs a
	''' backslash in it.
	''' </summary>
	Private Shared defaultFileName As String = "Drivers.xml"
	Private Shared overwriteMode As Integer = OVERWRITE_MODE_NA
	''' <summary>
	''' Serialises first-time construction in GetInstance. A Mutex can be re-acquired by the thread
	''' that already owns it, so a nested GetInstance call on that thread would not block.
	''' </summary>
	Private Shared _mu As Threading.Mutex = New Threading.Mutex()
	Public Const QUERY As String = "QUERY"
	''' <summary>
	''' Scratch DriverFile shared by all instances. AddDriverFromFile, DecryptDriverFile and
	''' PopulateRevisionFromFile each replace it before parsing, and ParseLine and QueryParse fill
	''' the current one.
	''' </summary>
	Private Shared tmpDriver As DriverFile

	''' <summary>
	''' Format number taken from the DRV-FILE-FORMAT line. ParseFile and ParseStream reset it to 0,
	''' so a file without that line counts as old format, which changes how IR-SIGNAL lines are
	''' read.
	''' </summary>
	Private fileFormat As Byte
	''' <summary>
	''' Name that SameVendor2 compares against. AddVendor sets it just before List.Find, because the
	''' Find predicate receives only the candidate vendor.
	''' </summary>
	Private testName As String
	Private currentDriverFileName As String = ""
	Private Shared _delayPath As String
    ''' <summary>
    ''' Save tasks that have not finished yet. The list is created on the first DoSaveAsync, each
    ''' entry removes itself from its own continuation, and IsSaving and the wait-then-continue
    ''' paths read it.
    ''' </summary>
    Private Shared _saveTaskList As List(Of Task)

	Public Property Vendors As List(Of Vendor)
	Public Shared Property DriversFileName As String
		Get 
			Return defaultFileName
	    End Get
		Set(value As String)
			defaultFileName = value
		End Set
	End Property

	Public Shared Property DriversWebLoadUtl As DriversWebLoadUtl
	Public Shared Property DriversTreeDlg As DriversTreeDlg

	''' <summary>
	''' Checks _singleton first, so asking whether the tree is empty never triggers the lazy load in
	''' GetInstance. It is True when no instance exists, Vendors is Nothing, or there are no
	''' vendors.
	''' </summary>
	Public Shared ReadOnly Property IsEmpty As Boolean
		Get
			Return _singleton Is Nothing OrElse GetInstance().Vendors Is Nothing OrElse GetInstance().Vendors.Count = 0
		End Get
	End Property

	Private Shared _singleton As Drivers

	''' <summary>
	''' The constructor is private, so outside code obtains the tree through GetInstance.
	''' Encryption.Init runs on every construction, including the temporary tree that
	''' EncryptDriverFile builds.
	''' </summary>
	Private Sub New()
		Me.Vendors = New List(Of Vendor)
		Encryption.Init()
	End Sub

	''' <summary>
	''' Under _mu, the first call creates an empty instance and then calls LoadDefault, which may
	''' replace _singleton with a tree read from disk. The caller therefore gets whatever _singleton
	''' holds after loading. Later calls only recreate the web-load helper or the tree dialog if
	''' either was cleared. The Finally block releases the mutex even when loading throws.
	''' </summary>
	Public Shared Function GetInstance() As Drivers
		_mu.WaitOne()
		Try
			If _singleton Is Nothing Then
				_singleton = New Drivers
				' LoadDefault runs after _singleton has been assigned, so any GetInstance call
				' reached from it sees an instance and does not start construction again.
				LoadDefault()
                InitDriversWebLoadUtl()
                InitDriversTreeDlg()
			Else
				If (DriversWebLoadUtl Is Nothing) Then
					InitDriversWebLoadUtl()
				End If
				If (DriversTreeDlg Is Nothing) Then
					InitDriversTreeDlg()
				End If
			End If
		Finally
			_mu.ReleaseMutex()
		End Try
        Return _singleton
    End Function

	Public Shared Sub SetOverwriteMode(mode As Integer)
		overwriteMode = mode
		Return
	End Sub

	Public Shared Function GetOverwriteMode() As Integer
		Return overwriteMode
	End Function

	Public Shared Sub SetDefaultDriverFileName(fileName As String)
		defaultFileName = fileName
		Return
	End Sub

	''' <summary>
	''' Synchronous save: serializes the current tree with Encryption.NewEncryptAndSerialize and
	''' raises DriversSaved only on success. A failure is shown in a message dialog instead of being
	''' thrown.
	''' </summary>
	Public Shared Sub Save(fileName As String)
		Try
			Encryption.NewEncryptAndSerialize(fileName, GetInstance())
			RaiseEvent DriversSaved(GetInstance(), New EventArgs)
		Catch ex As Exception
			KMain.MessageDialog.ShowDialog(ex.ToString, False)
		End Try
	End Sub

	''' <summary>
	''' When earlier saves are still running, a background task waits for all of them, and the new
	''' save is then started on the caller's synchronization context, so a save does not start while
	''' an earlier one is pending. TaskScheduler.FromCurrentSynchronizationContext throws when the
	''' calling thread has no context, so callers need one, such as a WinForms UI thread. In that
	''' case the empty Catch drops the request.
	''' </summary>
	Public Shared Sub SaveAsync(fileName As String, Optional combineCommandsTreeXmlFilename As string=Nothing, Optional ByVal cmdTreeXml As CommandsTreeXml =Nothing)
		Try
			If IsSaving() Then
				' ToArray runs inside the background task, so it takes a snapshot of the list
				' then; saves added after that moment are not waited for.
				Task.Factory.StartNew(Sub() Task.WaitAll(_saveTaskList.ToArray())) _
                .ContinueWith(Sub(x) DoSaveAsync(fileName, combineCommandsTreeXmlFilename, cmdTreeXml), Threading.Tasks.TaskScheduler.FromCurrentSynchronizationContext())
            Else
				DoSaveAsync(fileName, combineCommandsTreeXmlFilename, cmdTreeXml)
            End If
        Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' True only while at least one tracked task has not completed. A Nothing or empty list means
	''' no save was started or every save has already removed itself.
	''' </summary>
	Public Shared Function IsSaving() As Boolean
		If _saveTaskList IsNot Nothing AndAlso _saveTaskList.Count > 0 AndAlso _saveTaskList.Any(Function(t) t.IsCompleted = False) Then
			Return True
		End If
		Return False
	End Function

	''' <summary>
	''' Notifies the caller through SavingFinishedByRequest once all pending saves are done. The
	''' event is raised at once when nothing is saving; otherwise it is raised on the caller's
	''' synchronization context after a background wait on the current tasks.
	''' </summary>
	Public Shared Sub RequestSavingFinished()
		If IsSaving() Then 
			Task.Factory.StartNew(Sub() Task.WaitAll(_saveTaskList.ToArray())) _
			.ContinueWith(Sub(x) RaiseEvent SavingFinishedByRequest(GetInstance(), New EventArgs), Threading.Tasks.TaskScheduler.FromCurrentSynchronizationContext())
		Else
			RaiseEvent SavingFinishedByRequest(GetInstance(), New EventArgs)
		End If
	End Sub

	''' <summary>
	''' Loads the tree from a file in the XML-serialized format. The file is decrypted into memory
	''' with a fixed key and, if that fails, retried with the other LoadFile arguments shown; the
	''' result is then deserialized straight into _singleton. Returns False on a Nothing name or on
	''' any failure, and _singleton is left unchanged in that case. Every exit removes the delay
	''' marker taken at the start.
	''' </summary>
	Public Shared Function OldEncryptLoad(fileName As String) As Boolean
		' The marker is taken before any early return, so each IfNeedDeleteDelayFile call below
		' has one to release.
		IfNeedDelayReadingFile()

		Dim ser As New XmlSerializer(GetType(Drivers))
		If fileName Is Nothing Then
			IfNeedDeleteDelayFile
			Return False
		End If
		Try
			Dim memStream As New IO.MemoryStream()
			If Not Encryption.LoadFile(fileName, "KRAMERRCDRD", memStream, False) Then
				' The retry uses a fresh MemoryStream, so bytes written by the failed first
				' attempt are not mixed into the second.
				memStream = New IO.MemoryStream()
				If Not Encryption.LoadFile(fileName, "", memStream, True) Then
					Throw New Exception("Invalid DRIVERS file")
				End If
			End If

			_singleton = CType(ser.Deserialize(memStream), Drivers)

			memStream.Close()

			IfNeedDeleteDelayFile

			Return True
		Catch ex As Exception
			IfNeedDeleteDelayFile
            Return False
        End Try
        
	End Function

	''' <summary>
	''' Follows the same marker and result rules as OldEncryptLoad. A missing file is rejected
	''' before decryption, and Encryption.NewDecryptAndDeserialize returns the whole tree, which
	''' replaces _singleton only on success.
	''' </summary>
	Public Shared Function NewEncryptLoad(fileName As String) As Boolean
		IfNeedDelayReadingFile()

		If fileName Is Nothing OrElse Not IO.File.Exists(fileName) Then
			IfNeedDeleteDelayFile
			Return False
		End If
		Try
			_singleton = Encryption.NewDecryptAndDeserialize(fileName)
			IfNeedDeleteDelayFile
            Return True
		Catch ex As Exception
			IfNeedDeleteDelayFile
            Return False
        End Try
        
	End Function


    ''' <summary>
    ''' Builds the per-driver cache next to the main drivers file. When the structure file or the
    ''' DrvDir folder is missing, the full configuration is loaded from the main file's folder, each
    ''' revision is written out as its own .drv file, and the structure file is regenerated.
    ''' Otherwise only the lighter structure file is loaded, and PopulateRevisionFromFile can then
    ''' fill each revision from DrvDir. Returns True only when the full load ran and succeeded, so a
    ''' successful structure-file load still returns False.
    ''' </summary>
    Public Shared Function LoadDefault() As Boolean
        Dim ret As Boolean = False
        If Not String.IsNullOrWhiteSpace(defaultFileName) Then
			Dim path As String = IO.Path.GetDirectoryName(defaultFileName)
			Dim configDriversDir As String = DriverUtl.GetConfigDriversDir()
			If Not IO.Directory.Exists(configDriversDir) Then 
				' A failure to create the cache folder is swallowed, so loading still goes on to
				' the existence checks below.
				Try
					IO.Directory.CreateDirectory(configDriversDir)
				Catch ex As Exception
				End Try
			End If
			Dim configDriversStructPath As String = DriverUtl.GetConfigDriversStructPath()
			Dim configDriversDrvDir As String = DriverUtl.GetConfigDriversDrvDir()

            If Not IO.File.Exists(configDriversStructPath) OrElse Not IO.Directory.Exists(configDriversDrvDir) Then
            	ret = DriverUtl.LoadFullConfigDrivers(path, configDriversDir)
            	If ret Then
                    ' Both caches are written from the freshly loaded _singleton, the drv files
                    ' first and the structure file second.
                    DriverUtl.PopulateDriverDir(_singleton, configDriversDrvDir)
                    DriverUtl.SerializeConfigDrivers(_singleton, configDriversStructPath)
            	End If
            Else
                _singleton = DriverUtl.LoadConfigDriversStruct(configDriversStructPath)
            End If
		End If
        Return ret
    End Function

    ''' <summary>
    ''' Copies the whole cache folder into dstDirPath\ConfigDriversDir and creates dstDirPath if
    ''' needed. A blank destination or a missing source does nothing, and every error is swallowed.
    ''' </summary>
    Public Shared Sub CopyConfigDriversDir(dstDirPath As String)
        Try
            If Not String.IsNullOrWhiteSpace(dstDirPath) Then
                Dim srcDirPath As String = DriverUtl.GetConfigDriversDir()
                If IO.Directory.Exists(srcDirPath) Then
                    If Not IO.Directory.Exists(dstDirPath) Then
                        IO.Directory.CreateDirectory(dstDirPath)
                    End If
                    Dim dstPath As String = IO.Path.Combine(dstDirPath, CONFIG_DRIVERS_DIR)
                    DriverUtl.CopyAll(New IO.DirectoryInfo(srcDirPath), New IO.DirectoryInfo(dstPath))
                End If
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Parses a mixed byte list whose tokens are separated by commas or spaces: quoted text becomes
    ''' its ASCII bytes, and each number becomes one byte. For example, 0x41,'BC',13 gives 65, 66,
    ''' 67, 13. Returns Nothing for null or empty input, a malformed quoted string, a number that
    ''' cannot be converted, or, when checkAsByte is True, any value outside 0..255.
    ''' </summary>
    Public Shared Function MixList2Bytes(ByVal bList As String, Optional ByVal numbersAreHex As Boolean = False, Optional ByVal checkAsByte As Boolean = True) As Byte()
		If (String.IsNullOrEmpty(bList)) Then
			Return Nothing
		Else
			Dim ds As New List(Of Byte)

			' No values to parse out of bList
			If bList = "" Then
				Return Nothing
			End If

			' Strip a leading comma
			If bList(0) = "," Then
				bList = Microsoft.VisualBasic.Right(bList, bList.Length - 1)
			End If

			Dim newBList As String = [String].Empty

			' Hex mode first tries to read an unbroken run of hex digits as packed bytes. After
			' trimming, an even-length string with no quotes or spaces and made only of 0-9 and
			' A-F in either case is regrouped into pairs, so 0A1bFF becomes 0A 1b FF. Anything
			' else is left for the normal token parsing below.
			If numbersAreHex Then
				bList = Microsoft.VisualBasic.LTrim(Microsoft.VisualBasic.RTrim(bList))

				If numbersAreHex And bList.Length Mod 2 = 0 And Not bList.Contains("""") And Not bList.Contains(" ") Then
					Dim isNotValid As [Boolean] = False

					For i As Integer = 0 To bList.Length - 1
					Dim isStandard As Boolean = bList(i) >= "0"c And bList(i) <= "9"c
					Dim isHex As Boolean =  bList(i).ToString().ToUpper() >= "A"c And bList(i).ToString().ToUpper() <= "F"c
					If Not (isStandard OrElse isHex) Then
						isNotValid = True
					End If
					Next

					If Not isNotValid Then
						For i As Integer = 0 To bList.Length - 1
							newBList &= bList(i)

							' A space after each odd index except the last splits the digits into
							' two-character tokens.
							If i Mod 2 = 1 And i < bList.Length - 1 Then
								newBList &= " "
							End If
						Next
					End If
				End If
			End If

			' Create array of list elements by splitting bList string
            Dim elM() As String
            ' newBList stays empty unless the packed-hex regrouping succeeded; in that case the
            ' regrouped text is split instead of the original.
            If String.IsNullOrEmpty(newBList)
				elM = SplitDelimitedLine2(bList, {","c, " "c}, {ControlChars.Quote, "'"c})
			Else
				elM = SplitDelimitedLine2(newBList, {","c, " "c}, {ControlChars.Quote, "'"c})
			End If
			
			' Parse elements of aray into ds
			For Each s As String In elM
				s = s.Trim()

				If s.Length <> 0 Then  ' If this test fails, then it's a space after a final comma, and should be ignored
                    Dim strDelim As String
                    If s(0) = ControlChars.Quote Or s(0) = "'"c Then
                        ' This is a string, not a list of numbers, so handle it differently
                        strDelim = s(0)

                        ' IsValidString requires matching outer quotes and allows only doubled
                        ' inner quotes. So 'it''s' passes and becomes it's once the outer quotes
                        ' are cut and the pair collapsed, while an unbalanced token such as 'ab
                        ' makes the whole list Nothing.
                        If IsValidString(s) Then
                            s = Mid(s, 2, s.Length - 2)

                            ' Replace internal quotes ("") or (' ') with a single quote
                            ' Comment the line below out if you want to include the quotes in the string.
                            s = s.Replace(strDelim & strDelim, strDelim)

                            ds.AddRange(System.Text.Encoding.ASCII.GetBytes(s) )
						Else
							Return Nothing
						End If
                    Else
                        ' Numeric prefixes and suffixes are rewritten as Visual Basic hex literals
                        ' so CDbl can read them: 0x1F, h1F, 1Fh and $1F all become &H01F, which is
                        ' 31. In hex mode a bare token of one or two characters, such as 1F, is
                        ' read as hex too; longer bare tokens stay decimal.
                        If s.ToUpper().StartsWith("0X")
                            s = "&H0" & Right(s, s.Length - 2)
						ElseIf s.ToUpper().StartsWith("H")
                            s = "&H0" & Right(s, s.Length - 1)
						ElseIf s.ToUpper().EndsWith("H")
                            s = "&H0" & Left(s, s.Length - 1)
						ElseIf s.StartsWith("$")
                            s = "&H0" & Right(s, s.Length - 1)
						ElseIf numbersAreHex AndAlso s.Length <= 2
                            s = "&H0" & s
                        End If

                        Dim v As Double
						Try
                            ' CDbl accepts &H literals under the Visual Basic conversion rules. A
                            ' token it cannot convert makes the whole result Nothing; the token is
                            ' not just skipped.
                            v = CDbl(s)
						Catch x As Exception
							Return Nothing
						End Try
                        ' Out-of-range values are kept only when checkAsByte is False, and then as
                        ' the decimal digits of the number in ASCII rather than as a binary value.
                        ' For example, 300 adds the three bytes for '3', '0' and '0'. Values
                        ' beyond the Integer range are still rejected.
                        If v < 0 Or v > 255 Then
							If checkAsByte Then
								Return Nothing
							End If

							If v < Integer.MinValue OrElse v > Integer.MaxValue
								Return Nothing
							End If
							ds.AddRange(Encoding.ASCII.GetBytes(CStr(v)))
						Else
							ds.Add(CByte(v))
						End If
					End If
				End If
			Next

			Return ds.ToArray()
		End If
	End Function

	Public Shared Function IsProntoCommand(ByVal driversCommandBytes() as Byte) As Boolean
		Return DriversGlobals.IsProntoCommand(driversCommandBytes)
	End Function

	''' <summary>
	''' Returns the part of defaultFileName before its last backslash, so dir\Drivers.xml gives dir.
	''' A name with no backslash makes LastIndexOf return -1, and Substring then throws.
	''' </summary>
	Public Function GetPath() As String
		Return defaultFileName.Substring(0, defaultFileName.LastIndexOf("\"))
	End Function

	Public Sub SetCurrentDriverFileName(fileName As String)
		currentDriverFileName = fileName
	End Sub

	Public Function GetCurrentDriverFileName()
		Return currentDriverFileName
	End Function

	''' <summary>
	''' Loads the tree XML at filename, merges it into the default tree from GetCommandsTreeXml
	''' through CombineTree, and writes the merged tree with CreateXml. Any failure is swallowed.
	''' </summary>
	Public Sub CombineCommandsTreeXml(filename As string)
		Try
			Dim cmdXml As New CommandsTreeXml()

			CommandsTreeXml.LoadXml(filename, cmdXml)

			Dim cmdTreeXml As CommandsTreeXml = GetCommandsTreeXml()

			cmdTreeXml.CombineTree(cmdXml)

			CommandsTreeXml.CreateXml("", cmdTreeXml)
		Catch ex As Exception

		End Try
	End Sub

	''' <summary>
	''' Makes sure the commands tree file exists next to the main drivers file, the first time by
	''' copying the template of the same name from the application folder, and then loads it into a
	''' new CommandsTreeXml. If the template is missing, File.Copy throws to the caller.
	''' </summary>
	Public Function GetCommandsTreeXml() As CommandsTreeXml
		Dim defaultXmlPath = IO.Path.Combine(GetPath(), DRIVERS_TREE)
		If (Not IO.File.Exists(defaultXmlPath)) Then
			System.IO.File.Copy(System.IO.Path.Combine(My.Application.Info.DirectoryPath, DRIVERS_TREE), defaultXmlPath)
		End If

        Dim cmdXml As New CommandsTreeXml()

		CommandsTreeXml.LoadXml(defaultXmlPath, cmdXml)

		Return cmdXml
	End Function

    ''' <summary>
    ''' Returns the names of the commands in the SerialIR group with the given name, in the group's
    ''' order, or an empty list when there is no such group.
    ''' </summary>
    Public Function GetCommandsListByGroup(ByVal groupname As String) As Collections.Generic.List(Of String)
        Dim driverCommandList As New List(Of String)
        Dim cmdTreeXml As CommandsTreeXml = GetCommandsTreeXml()

        Dim grp = cmdTreeXml.GetGroupByName(groupname, CommandsTreeXml.CommandGroupTypes.SerialIR)
        If grp Is Nothing Then
	        Return driverCommandList
        End If

        For Each command As CommandsTreeXml.CommandId In grp.Commands
            driverCommandList.Add(command.Name)
        Next

        Return driverCommandList
    End Function

    ''' <summary>
    ''' Lets the user pick a folder and imports every *.drv file under it, subfolders included,
    ''' through AddDriverFromFile. Returns False only when the dialog is cancelled. Unlike
    ''' BrowseFiles, it asks no overwrite question per file.
    ''' </summary>
    Public Function BrowseFolders() As Boolean
		Dim browseFolder As New FolderBrowserDialog
		browseFolder.Description = "Select a folder containing drivers (*.DRV)"
		browseFolder.ShowNewFolderButton = False
		browseFolder.SelectedPath = IO.Directory.GetCurrentDirectory()
		Dim dirName As String
		If browseFolder.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then
			dirName = Nothing
			Return False
		End If
		dirName = browseFolder.SelectedPath

		Drivers.SetOverwriteMode(OVERWRITE_MODE_NA)

		AddDriverFromDir(dirName)

		Return True
	End Function

	''' <summary>
	''' Imports one or more .drv files chosen by the user. For each file, a non-blank name from
	''' DriverUtl.GetDriverNameByFilePath is treated as meaning the driver already exists, and the
	''' user must confirm before it is added again. A declined file is skipped and the remaining
	''' files are still processed.
	''' </summary>
	Public Function BrowseFiles() As Boolean
		Dim openFile As New OpenFileDialog
		openFile.InitialDirectory = Environment.CurrentDirectory
		openFile.DefaultExt = "drv"
		openFile.Filter = "Driver Files (*.drv)|*.drv"
		openFile.FilterIndex = 0
		openFile.Multiselect = True
		Dim fileNames As String
		Dim driverName As String
		Dim shouldContinue As Boolean
		If openFile.ShowDialog() = System.Windows.Forms.DialogResult.Cancel Then
			fileNames = Nothing
			Return False
		End If

		Drivers.SetOverwriteMode(OVERWRITE_MODE_NA)

		Dim i As Integer
		For i = 0 To openFile.FileNames.Length - 1
			fileNames = openFile.FileNames(i)

			driverName = DriverUtl.GetDriverNameByFilePath(fileNames)

			If Not String.IsNullOrWhiteSpace(driverName) Then
				shouldContinue = KMain.MessageDialog.ShowDialog("Driver " + driverName + " already exists" + ControlChars.CrLf + _
																		"Do you want to overwrite it?", True) = DialogResult.OK
				If shouldContinue Then
					AddDriverFromFile(fileNames)
				End If
			Else
				AddDriverFromFile(fileNames)
			End If
		Next
		Return True
	End Function

	''' <summary>
	''' Returns the DriverFile filled by the most recent parse on any instance.
	''' </summary>
	Public Function GetTmpDriver() As DriverFile
		Return tmpDriver
	End Function

	Private Sub AddDriverFromDir(dirName As String)

		Dim files As Collections.ObjectModel.ReadOnlyCollection(Of String)
		Dim filePath As String

		' Searches all subdirectories for *.drv and imports the files one at a time in the order
		' the file system returns them.
		files = My.Computer.FileSystem.GetFiles(dirName, FileIO.SearchOption.SearchAllSubDirectories, "*.drv")
		For Each filePath In files
			AddDriverFromFile(filePath)
		Next

	End Sub

	''' <summary>
	''' Parses one .drv file into a fresh tmpDriver and merges it into Vendors. A file that cannot
	''' be decrypted or parsed, or that lacks a device or revision name, is reported in a message
	''' dialog and not added. On success the file name becomes the current one, and the file is
	''' copied into the cache folder, where PopulateRevisionFromFile reads it.
	''' </summary>
	Public Sub AddDriverFromFile(fileName As string)
		tmpDriver = New DriverFile
		' The lists are created first because ParseLine appends to Commands without checking for
		' Nothing.
		tmpDriver.Commands = New List(Of Command)
		tmpDriver.Queries = New List(Of Query)

		Dim fileStream As IO.MemoryStream = Encryption.LoadFile(fileName)
		If fileStream Is Nothing OrElse Not ParseStream(fileStream) Then
			KMain.MessageDialog.ShowDialog("File " + fileName + " is invalid", False)
			Return
		Else
            fileStream.Close()
		End If

		' In Visual Basic a Nothing string compares equal to "", so a file without a DEV-TYPE or
		' DRV-REV line also fails this test.
		If Not tmpDriver.Device = "" And Not tmpDriver.Revision = "" Then
			SetCurrentDriverFileName(fileName)

			AddDriver()
			DriverUtl.CopyFileToConfigDriversDrvDir(fileName)
		Else
			KMain.MessageDialog.ShowDialog("File " + fileName + " is invalid (device / revision)", False)
		End If
	End Sub

    ''' <summary>
    ''' Turns an encrypted .drv file into readable XML. The file is decrypted and parsed into
    ''' tmpDriver just as an import would be, and tmpDriver is then written to dstPath with
    ''' XmlSerializer. Returns False if decryption, parsing or writing fails. Nothing is added to
    ''' Vendors.
    ''' </summary>
    Public Function DecryptDriverFile(srcPath As String, dstPath As String) As Boolean
        Try
            tmpDriver = New DriverFile
            tmpDriver.Commands = New List(Of Command)
            tmpDriver.Queries = New List(Of Query)


            Dim fileStream As IO.MemoryStream = Encryption.LoadFile(srcPath)
            If fileStream IsNot Nothing AndAlso ParseStream(fileStream) Then
                Using stream As New IO.StreamWriter(dstPath)
                    Dim ser As New XmlSerializer(GetType(DriverFile))
                    ser.Serialize(stream, tmpDriver)

                    Return True
                End Using
            End If
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Reverse of DecryptDriverFile: reads a DriverFile from XML and places it in a temporary
    ''' Drivers tree through AddVendor to obtain Vendor, Device and Revision objects. That single
    ''' revision is then written as an encrypted .drv file by DriverUtl.WriteRevisionToDriverFile. A
    ''' DriverFile without a vendor name produces no vendor, so the method returns False.
    ''' </summary>
    Public Function EncryptDriverFile(srcPath As String, dstPath As String) As Boolean
        Try
            Using stream As New IO.StreamReader(srcPath)
                Dim ser As New XmlSerializer(GetType(DriverFile))
                Dim drvFile As DriverFile = CType(ser.Deserialize(stream), DriverFile)

                Dim newDrivers As New Drivers
                newDrivers.AddVendor(drvFile)
                If newDrivers.Vendors.Count > 0 AndAlso newDrivers.Vendors(0).Devices.Count > 0 AndAlso newDrivers.Vendors(0).Devices(0).Revisions.Count > 0 Then
                    DriverUtl.WriteRevisionToDriverFile(newDrivers.Vendors(0), newDrivers.Vendors(0).Devices(0), newDrivers.Vendors(0).Devices(0).Revisions(0), dstPath)

                    Return True
                End If

            End Using
            
        Catch ex As Exception
        End Try

        Return False
    End Function

	''' <summary>
	''' Fills one revision's commands and queries from its cached .drv file; a Nothing revision does
	''' nothing. The file sits in &lt;folder of the main drivers file&gt;\ConfigDriversDir\DrvDir,
	''' under the name DriverUtl builds from the vendor, device and revision names.
	''' </summary>
	Public Sub PopulateRevisionFromFile(vendorName As String, deviceName As String, revision As Revision)
		If revision Is Nothing Then
			Return
		End If
		Dim configDriversDir As String = IO.Path.Combine(IO.Path.GetDirectoryName(defaultFileName), CONFIG_DRIVERS_DIR, DRV_DIR)
		Dim filePath As String = IO.Path.Combine(configDriversDir, DriverUtl.GetDriverFileName(vendorName, deviceName, revision.Name))

		tmpDriver = New DriverFile
		tmpDriver.Commands = New List(Of Command)
		tmpDriver.Queries = New List(Of Query)


		Dim fileStream As IO.MemoryStream = Encryption.LoadFile(filePath)
		If fileStream IsNot Nothing AndAlso ParseStream(fileStream) Then
			' The revision is changed only when the file parses and names both a device and a
			' revision; otherwise it keeps the commands and queries it already had.
			If Not String.IsNullOrWhiteSpace(tmpDriver.Device) AndAlso Not String.IsNullOrWhiteSpace(tmpDriver.Revision) Then
				revision.Queries = tmpDriver.Queries
				revision.Commands = tmpDriver.Commands
				If revision.Commands IsNot Nothing AndAlso revision.Commands.Count > 0 Then
					' Commands read from the file carry no placement, so each one is stamped with
					' the vendor, device type, device and revision names.
					revision.Commands.ForEach(Sub (x) x.SetVendorDeviceRevision(vendorName, revision.DeviceType, deviceName, revision.Name))
				End If
			End If
		End If
		If fileStream IsNot Nothing Then
			fileStream.Close()
		End If
	End Sub


	''' <summary>
	''' Checks each level of the tree for repeated names and collects them into the four ByRef
	''' lists, creating any list that is Nothing. The non-short-circuit And makes every level run
	''' even after a failure. Devices are compared only within one vendor, revisions within one
	''' device, and commands within one revision. Returns True only when all four lists end up
	''' empty, so lists that arrive with entries already make it fail.
	''' </summary>
	Public Function ValidateDrivers(ByRef dupVendors As List(Of String), ByRef dupDevices As List(Of String), ByRef dupRevisions As List(Of String), ByRef dupCommands As List(Of String)) As Boolean
		Dim success As Boolean = True
		Dim deviceList As List(Of Device),
			revisionList As List(Of Revision),
			commandList As List(Of Command)

		success = success And ValidateVendors(Vendors, dupVendors)

		Dim iVendor As Integer
		For iVendor = 0 To Vendors.Count - 1
			deviceList = Vendors(iVendor).GetDevices()
			success = success And ValidateDevices(deviceList, dupDevices)

			Dim iDevice As Integer
			For iDevice = 0 To deviceList.Count - 1
				revisionList = deviceList(iDevice).GetRevisions()
				success = success And ValidateRevisions(revisionList, dupRevisions)

				Dim iRevision As Integer
				For iRevision = 0 To revisionList.Count - 1
					commandList = revisionList(iRevision).GetCommands()
					success = success And ValidateCommands(commandList, dupCommands)
				Next
			Next
		Next

		Return success
	End Function

	''' <summary>
	''' Without a Driver, the date, serial and Ethernet lines are left out.
	''' </summary>
	Public Function WriteDriverFile(fileName As String, drvVendor As Vendor, drvDevice As Device, drvRevision As Revision) As Boolean
		Return WriteDriverFile(fileName, drvVendor, drvDevice, drvRevision, Nothing)
	End Function

	Public Function WriteDriverFile(fileName As String, drvVendor As Vendor, drvDevice As Device, drvRevision As Revision, d As Driver) As Boolean
		Return WriteDriverFile(fileName, drvVendor.GetName(), drvDevice.GetName(), drvRevision, d)
	End Function

	''' <summary>
	''' Writes one revision as an encrypted .drv text file: the header lines, then one entry per
	''' command, then the queries, then the default power commands. The format number written is 4,
	''' so on import ParseLine reads IR-SIGNAL entries with the mixed-list parser. Returns False
	''' when the vendor name, device name or revision is Nothing, or when Encryption.SaveFile fails.
	''' </summary>
	Public Function WriteDriverFile(fileName As String, drvVendor As String, drvDevice As String, drvRevision As Revision, d As Driver) As Boolean
		If drvVendor Is Nothing Or drvDevice Is Nothing Or drvRevision Is Nothing Then
			Return False
		End If

		Dim fileFormat As String = "4"
		Dim vendorName As String = drvVendor
		Dim deviceName As String = drvDevice
		Dim revisionName As String = drvRevision.GetName()
		Dim bytes() As Byte = Nothing
		Dim commands As List(Of Command) = drvRevision.GetCommands()

		Dim line As String
		Dim isError As Boolean = False

		Dim ms As New IO.MemoryStream()
		Dim s As New IO.StreamWriter(ms)

		If isError = False Then
			s.WriteLine("DRV-FILE-FORMAT=" + fileFormat)
			s.WriteLine("DEV-MFG=" + vendorName)
			s.WriteLine("DEV-TYPE=" + deviceName)
			s.WriteLine("DRV-REV=" + revisionName)
			s.WriteLine("DRV-REV-DEVICETYPE=" + drvRevision.DeviceType)

			If d IsNot Nothing Then
				' The date is written as yyyy-MM-dd, the form ParseDate splits back into year,
				' month and day.
				s.WriteLine("DRV-REV-DATE=" + d.DriverDate().ToString("yyyy-MM-dd"))

				' Parity is reduced to the letter GetSerialParams reads back (N, O or E). Any
				' other value writes a null character, which GetSerialParams does not match, so
				' the parser's default is kept. A finished line reads, for example,
				' SERIAL-PARAMS=9600,8,N,1.
				Dim parity As Char
				Select Case d.Serial_Parity
					Case SerialParities.[None]
						parity = "N"c
						Exit Select
					Case SerialParities.Odd
						parity = "O"c
						Exit Select
					Case SerialParities.Even
						parity = "E"c
						Exit Select
					Case Else
						parity = ControlChars.NullChar
						Exit Select
				End Select
				s.WriteLine("SERIAL-PARAMS=" + CInt(d.Serial_BaudRate).ToString() + "," + CInt(d.Serial_DataBits).ToString() + "," + parity.ToString() + "," + CInt(d.Serial_StopBits).ToString())
				' Ethernet settings are written only when a Driver is given and the revision has
				' them, as protocol number, IP address and port.
				If drvRevision.EthernetSettings IsNot Nothing Then
					s.WriteLine("ETHERNET-PARAMS=" + CInt(drvRevision.EthernetSettings.Protocol).ToString() + "," + drvRevision.EthernetSettings.IpAddress.ToString() + "," + drvRevision.EthernetSettings.PortNumber.ToString())
				End If
			End If

			If commands IsNot Nothing Then
				For i As Integer = 0 To commands.Count - 1
					line = GetCommandDriverLine(commands(i))

					s.WriteLine(line)
				Next
			End If

			If drvRevision.Queries IsNot Nothing Then
				For Each qry As Query In drvRevision.Queries
					' Queries with an empty command text are not written.
					If qry.QueryCommand <> "" Then
                        line = GetQueryDriverLine(qry)
                        s.WriteLine(line)
                    End If
				Next
			End If

			' The power entries keep only the command description, followed by a semicolon.
			' ParseStream reads back the text between the first = and the last character into
			' PowerOff and PowerOn.
			If drvRevision.DefaultPowerOffCommand IsNot Nothing
				line = "POWER_OFF_CMD=" + drvRevision.DefaultPowerOffCommand.Description + ";"
				s.WriteLine(line)
			End If

			If drvRevision.DefaultPowerOnCommand IsNot Nothing
				line = "POWER_ON_CMD=" + drvRevision.DefaultPowerOnCommand.Description + ";" + vbCrLf
				s.WriteLine(line)
			End If
		End If

		' Flush pushes the writer's buffer into ms before it is passed to Encryption.SaveFile;
		' without it, the end of the text could still be held in the StreamWriter.
		s.Flush()

		If Not Encryption.SaveFile(fileName, "KRAMERRCDRV", ms) Then
			s.Close()

			Return False
		End If

		Return True
	End Function

	''' <summary>
	''' Writes each revision in the tree to dirName\&lt;name&gt;.drv, with the name built by
	''' DriverUtl from the vendor, device and revision. The value returned is True whenever the
	''' loops complete.
	''' </summary>
	Public Function WriteAllDrivers(dirName As String) As Boolean
		Dim fileName As String
		Dim success As Boolean

		Dim deviceList As List(Of Device)
		Dim revisionList As List(Of Revision)

		Dim iVendor As Integer
		For iVendor = 0 To Vendors.Count - 1
			deviceList = Vendors(iVendor).GetDevices()
			If deviceList Is Nothing Then
				Exit For
			End If

			Dim iDevice As Integer
			For iDevice = 0 To deviceList.Count - 1
				revisionList = deviceList(iDevice).GetRevisions()
				If revisionList Is Nothing Then
					Exit For
				End If

				Dim iRevision As Integer
				For iRevision = 0 To revisionList.Count - 1
					fileName = dirName + "\" + DriverUtl.GetDriverFileName(Vendors(iVendor), deviceList(iDevice), revisionList(iRevision)) + ".drv"
					success = WriteDriverFile(fileName, Vendors(iVendor), deviceList(iDevice), revisionList(iRevision))
				Next
			Next
		Next

		Return True
	End Function

	''' <summary>
	''' Instance shortcut that saves to defaultFileName without merging a tree file.
	''' </summary>
	Public Sub SaveAsync(Optional cmdTreeXml As CommandsTreeXml = Nothing)
		SaveAsync(defaultFileName, Nothing, cmdTreeXml)
    End Sub

    ''' <summary>
    ''' Sorts the live Vendors list in place, using Vendor's own ordering, and returns that same
    ''' list, not a copy.
    ''' </summary>
    Public Function GetSortedVendors() As List(Of Vendor)
		Vendors.Sort()
		Return Vendors
	End Function

	''' <summary>
	''' Merges one parsed DriverFile by vendor name, ignoring case. An existing vendor receives the
	''' file through AddDevice; otherwise a new Vendor is built from it. A file without a vendor
	''' name is ignored, and exceptions are swallowed.
	''' </summary>
	Public Sub AddVendor(data As DriverFile)

		Dim foundVendor As Vendor
		Try
			If data.Vendor IsNot Nothing Then
				testName = data.Vendor
				foundVendor = Vendors.Find(AddressOf SameVendor2)

				If Not IsNothing(foundVendor) Then
					foundVendor.AddDevice(data)
				Else
					foundVendor = New Vendor(data)
					Vendors.Add(foundVendor)
				End If
			End If
		Catch ex As Exception
		End Try

	End Sub
	''' <summary>
	''' Compares every pair once, since c starts after r. For the names A, A, A the pairs (0,1),
	''' (0,2) and (1,2) each add A, so A appears three times. Returns False whenever dups holds
	''' anything, including entries added by earlier calls.
	''' </summary>
	Private Function ValidateVendors(ByVal pList As List(Of Vendor), ByRef dups As List(Of String)) As Boolean
		Dim list As List(Of Vendor)
		list = pList

		Dim r As Integer
		Dim c As Integer

		If (dups Is Nothing) Then
			dups = New List(Of String)
		End If

		For r = 0 To list.Count - 1
			For c = r + 1 To list.Count - 1
				If list(r).GetName() = list(c).GetName() Then
					dups.Add(list(r).GetName())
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
		Dim list As List(Of Device)
		list = pList

		Dim r As Integer
		Dim c As Integer

		If (dups Is Nothing) Then
			dups = New List(Of String)
		End If

		For r = 0 To list.Count - 1
			For c = r + 1 To list.Count - 1
				If list(r).GetName() = list(c).GetName() Then
					dups.Add(list(r).GetName())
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
	''' Same pairwise check as ValidateVendors, applied to the revisions of one device.
	''' </summary>
	Private Function ValidateRevisions(ByVal pList As List(Of Revision), ByRef dups As List(Of String)) As Boolean
		Dim list As List(Of Revision)
		list = pList

		Dim r As Integer
		Dim c As Integer

		If (dups Is Nothing) Then
			dups = New List(Of String)
		End If

		For r = 0 To list.Count - 1
			For c = r + 1 To list.Count - 1
				If list(r).GetName() = list(c).GetName() Then
					dups.Add(list(r).GetName())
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
	''' Same pairwise check as ValidateVendors, applied to the commands of one revision.
	''' </summary>
	Private Function ValidateCommands(ByVal pList As List(Of Command), ByRef dups As List(Of String)) As Boolean
		Dim list As List(Of Command)
		list = pList

		Dim r As Integer
		Dim c As Integer

		If (dups Is Nothing) Then
			dups = New List(Of String)
		End If

		For r = 0 To list.Count - 1
			For c = r + 1 To list.Count - 1
				If list(r).GetName() = list(c).GetName() Then
					dups.Add(list(r).GetName())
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
	''' Builds one query block: a QUERY line followed by name, command, reply, wait interval,
	''' expected results, optional lamp hours and format. Each entry ends with ';' and a line break,
	''' and the later WriteLine adds another; ParseStream's concatenation ignores the resulting
	''' blank lines. A Nothing query gives an empty string.
	''' </summary>
	Private Function GetQueryDriverLine(qry As Query) As String
		If qry Is Nothing Then
			Return String.Empty
		End If

		Dim queryName As String = "QueryName=" + If(Not String.IsNullOrEmpty(qry.QueryName), qry.QueryName, String.Empty) + ";" + vbCrLf,
			queryCommand As String = "QueryCommand=" + If(Not String.IsNullOrEmpty(qry.QueryCommand), qry.QueryCommand.Replace(DELIMITER, DELIMITER_REPLACER), String.Empty) + ";" + vbCrLf,
			queryReply As String = "QueryReply=" + If(Not String.IsNullOrEmpty(qry.QueryReply), qry.QueryReply.Replace(DELIMITER, DELIMITER_REPLACER), String.Empty) + ";" + vbCrLf,
			queryWaitTimeInterval As String = "QueryWaitTimeInterval=" + qry.MaxAllowedTimeInterval.ToString() + ";" + vbCrLf,
			expectedResult As String = QueryDetailsControl.getExpectedResultDRVString(qry, qry.QueryExceptedResult),
			queryFormat As String = "QueryFormat=" + QueryDetailsControl.generateQueryString(qry.QueryFormat) + ";" + vbCrLf,
			lampHour As String = If(Not String.IsNullOrWhiteSpace(qry._maxLampHour),"MaxLampHour="+ qry._maxLampHour + ";" + vbCrLf, string.Empty)

		' QueryFormat comes last because ParseStream stops collecting a query block at the first
		' line containing QueryFormat.
		Return "QUERY" + vbCrLf + queryName + queryCommand + queryReply + queryWaitTimeInterval + expectedResult + lampHour + queryFormat 
	End Function

	''' <summary>
	''' Builds the text for one command: the type keyword, the quoted description, and then its
	''' bytes as two-digit hex 0x values joined by commas. Bytes 1 and 255 named Vol give
	''' MIX-CMD="Vol";0x01,0xFF; and a command with no bytes gives MIX-CMD="Vol";;. Optional table,
	''' group, function and colour entries follow on their own lines, and ParseLine reads them back
	''' onto the last command.
	''' </summary>
	Private Function GetCommandDriverLine(cmd As Command) As String
		Dim line As String = ""
		Dim num As String = ""
		Dim bytes() As Byte = Nothing

		If cmd Is Nothing Then
			Return ""
		End If

		Dim cmdType As String
		' IR takes precedence when both flags are set. Anything that is neither IR nor a serial
		' reply is written as MIX-CMD, which ParseLine reads back as an ordinary command.
		If cmd.IsIR Then
			cmdType = "IR-SIGNAL"
		ElseIf cmd.IsSerialReply Then
			cmdType = "SERIAL-REPLY"
		Else
			cmdType = "MIX-CMD"
		End If

		line = cmdType + "=""" + cmd.Description + """;"

		cmd.GetBytes(bytes)
		If bytes IsNot Nothing Then
			For i As Integer = 0 To bytes.Length - 1
				num = bytes(i).ToString("X")
				If num.Length = 1 Then
					num = "0" + num
				End If
				num = "0x" + num
				line = line + num + ","
			Next
			' Drops the trailing comma left by the loop; when there are no bytes, nothing was
			' appended and nothing is cut.
			If bytes.Length > 0 Then
				line = line.Substring(0, line.Length - 1)
			End If
		End If
		line &= ";"

		If Not String.IsNullOrEmpty(cmd.CommandTable) Then
			line = line + vbCrLf + "Table=" + cmd.CommandTable + ";" + vbCrLf
			line = line + "TableIndex=" + cmd.CommandTableIndex.ToString() + ";" + vbCrLf
			line = line + "TableUse=" + cmd.CommandTableUse.ToString() + ";" + vbCrLf
			line = line + "TableLevel=" + cmd.CommandTableLevel.ToString() + ";" + vbCrLf
		End If

		If cmd.CommandGroup IsNot Nothing Then
			line = line + vbCrLf + "Group=" + cmd.CommandGroup + ";" + vbCrLf
		End If

		If cmd.CommandFunction IsNot Nothing Then
			line = line + vbCrLf + "Function=" + cmd.CommandFunction + ";" + vbCrLf
		End If

		If cmd.CommandColor <> 0 Then
			line = line + vbCrLf + "Color=" + cmd.CommandColor.ToString() + ";" + vbCrLf
		End If

		Return line
	End Function

    ''' <summary>
    ''' Turns the ';'-separated pieces of one query block into a new Query appended to
    ''' tmpDriver.Queries. Each piece is a key=value pair; QueryCommand and QueryReply rejoin
    ''' everything after the first =, so values that contain = survive. The pieces between the one
    ''' holding { and the one holding } are the expected results, read by position in the
    ''' ExpectedResult case.
    ''' </summary>
    Private Sub QueryParse(ByVal params() As String)
		Dim alertVar As Alerts
        Dim commandsCount As Int32 = 0,
            countCommandInQueries As Integer = 0,
            startCountCommand As Boolean = False,
            startCountCommandInQueries As Boolean = False,
            countReplyForDifferentResult As Integer = 0
		Dim expectedVar() As String
        ' The first pass counts the pieces before the first one containing { (commandsCount) and
        ' before the first one containing } (countCommandInQueries). For the pieces A, B{, r1, r2,
        ' } the counts are 1 and 4, so the expected-result loop reads indexes 2 and 3.
        For Each param As String In params
            If param.Contains("{") Then
                startCountCommand = True
            Else
                If Not startCountCommand Then
                    commandsCount = commandsCount + 1
                End If
            End If
            If param.Contains("}") Then
                startCountCommandInQueries = True
            Else
                If Not startCountCommandInQueries Then
                    countCommandInQueries = countCommandInQueries + 1
                End If
            End If
        Next

		If tmpDriver.Queries Is Nothing Then
			tmpDriver.Queries = New List(Of Query)
		End If

        ' The query is added before the second pass, so each case can address it as the last
        ' entry, at index iCount.
        Dim newQuery As Query = New Query()
        tmpDriver.Queries.Add(newQuery)
		For Each param As String In params
			Dim tmpArray() As String = param.Split("=")
			Dim iCount As Integer = tmpDriver.Queries.Count - 1
            Select Case tmpArray(0)
                Case "QueryType"
                    tmpDriver.Queries(iCount).QueryName = tmpArray(1)
                Case "QueryName"
                    tmpDriver.Queries(iCount).QueryName = tmpArray(1)
                Case "QueryCommand"
                    tmpDriver.Queries(iCount).QueryCommand = tmpArray.Skip(1).Aggregate(Function(i, j) i & "=" & j)
                Case "QueryReply"
                    tmpDriver.Queries(iCount).QueryReply = tmpArray.Skip(1).Aggregate(Function(i, j) i & "=" & j)
                Case "QueryWaitTimeInterval"
                    tmpDriver.Queries(iCount).MaxAllowedTimeInterval = CType(tmpArray(1), Int32)
                Case "ExpectedResult"
                    countReplyForDifferentResult = 0
					' Every piece in the range advances the result index, including a piece with
					' fewer than three comma parts that is skipped, so results keep their
					' positions. QueryExceptedResult is indexed directly and is not grown here.
					For i As Integer = commandsCount + 1 To countCommandInQueries - 1
						expectedVar = params(i).Split(",")
						If expectedVar.Length > 2 Then
                            tmpDriver.Queries(iCount).QueryExceptedResult(countReplyForDifferentResult)._statusKey = expectedVar(0)
                            tmpDriver.Queries(iCount).QueryExceptedResult(countReplyForDifferentResult)._ResultOperator = New ResultOperators(expectedVar(1))
                            ' A BETWEEN operator takes exactly the two bounds in parts 2 and 3.
                            ' Other operators rejoin all remaining parts with commas, so values
                            ' that contain commas are kept.
                            If tmpDriver.Queries(iCount).QueryExceptedResult(countReplyForDifferentResult)._ResultOperator._operator = ResultOperator.BETWEEN AndAlso expectedVar.Length > 3 Then
                                tmpDriver.Queries(iCount).QueryExceptedResult(countReplyForDifferentResult)._commandString = expectedVar(2) + "," + expectedVar(3)
                            Else
                                tmpDriver.Queries(iCount).QueryExceptedResult(countReplyForDifferentResult)._commandString = expectedVar.Skip(2).Aggregate(Function(x, j) x & "," & j)
                            End If
                        End If
                        countReplyForDifferentResult = countReplyForDifferentResult + 1
                    Next
                Case "MaxLampHour"
                    tmpDriver.Queries(iCount)._maxLampHour = tmpArray(1)
                ' The format piece is a comma list. The first number, plus one, becomes Begin; the
                ' next field picks the stop rule from a quoted C, L or E; the third is the stop
                ' value; later quoted letters pick the answer format and the response units. Any
                ' parse error is ignored and leaves the format partly filled.
                Case "QueryFormat"
                    Try
                        Dim s_I As String = param.Split("=")(1)
                        Dim s() As String = s_I.Split(",")
                        tmpDriver.Queries(iCount).QueryFormat = New QueryFormat()
                        tmpDriver.Queries(iCount).QueryFormat.[Begin] = Integer.Parse(s(0)) + 1
                        Select Case s(1)
                            Case """C"""
                                tmpDriver.Queries(iCount).QueryFormat.StopF = StopField.BY_CHAR
                                Exit Select
                            Case """L"""
                                tmpDriver.Queries(iCount).QueryFormat.StopF = StopField.BY_LENGTH
                                Exit Select
                            Case """E"""
                                tmpDriver.Queries(iCount).QueryFormat.StopF = StopField.END_OF_RES
                                Exit Select
                        End Select
                        tmpDriver.Queries(iCount).QueryFormat.StopValue = s(2)
                        If (s(3) = """A""") Then
                            tmpDriver.Queries(iCount).QueryFormat.AnswerFormat = AnswerFormat.NUMBER_AS_TEXT
                        ElseIf (s(3) = """H""") Then
                            tmpDriver.Queries(iCount).QueryFormat.AnswerFormat = AnswerFormat.HEX_NUMBER_AS_TEXT
                        ElseIf (s(5) = """T""") Then
                            tmpDriver.Queries(iCount).QueryFormat.AnswerFormat = AnswerFormat.TEXT
                        ElseIf (s(3) = """B""" AndAlso s(4) = """B""") Then
                            tmpDriver.Queries(iCount).QueryFormat.AnswerFormat = AnswerFormat.NUMBER_BYTES_HIGHEST_FIRST
                        ElseIf (s(3) = """B""" AndAlso s(4) = """L""") Then
                            tmpDriver.Queries(iCount).QueryFormat.AnswerFormat = AnswerFormat.NUMBER_BYTES_HIGHEST_LAST
                        End If
                        Select Case s(5)
                            Case """H"""
                                tmpDriver.Queries(iCount).QueryFormat.ResponseUnits = ResponseUnits.HOUR
                                Exit Select
                            Case """M"""
                                tmpDriver.Queries(iCount).QueryFormat.ResponseUnits = ResponseUnits.MINUTES
                                Exit Select
                            Case """S"""
                                tmpDriver.Queries(iCount).QueryFormat.ResponseUnits = ResponseUnits.SECONDS
                                Exit Select
                        End Select
                    Catch ex As Exception
                    End Try
                Case "WARNING"
                    ' WARNING and CRITICAL pieces each append one alert to the query, and the list
                    ' is created on first use.
                    alertVar._sevirity = AlertsSevirity.WARNING
                    alertVar._value = tmpArray(1)
                    If (tmpDriver.Queries(iCount).Alerts Is Nothing) Then
                        tmpDriver.Queries(iCount).Alerts = New List(Of Alerts)
                    End If
                    tmpDriver.Queries(iCount).Alerts.Add(alertVar)
                Case "CRITICAL"
                    alertVar._sevirity = AlertsSevirity.CRITICAL
                    alertVar._value = tmpArray(1)
                    If (tmpDriver.Queries(iCount).Alerts Is Nothing) Then
                        tmpDriver.Queries(iCount).Alerts = New List(Of Alerts)
                    End If
                    tmpDriver.Queries(iCount).Alerts.Add(alertVar)
                Case "AlertEnabled"
                    ' CType converts the text under the Visual Basic rules. Text that cannot be
                    ' converted throws out of QueryParse into ParseStream's Catch, so the whole
                    ' stream counts as not parsed; the same holds for the Int32 conversion of the
                    ' wait interval.
                    tmpDriver.Queries(iCount)._isAlertsEnabled = CType(tmpArray(1), Boolean)
            End Select
        Next
    End Sub

	''' <summary>
	''' Reads a plain-text driver file line by line through ParseLine, logs unrecognised lines to
	''' the console and goes on. Unlike ParseStream, it has no QUERY block or power-command
	''' handling. Returns False when the file cannot be opened or a line handler throws.
	''' </summary>
	Private Function ParseFile(f As String) As Boolean
		Dim fileReader As IO.StreamReader
		Dim currentLine As String

		Try
			' Reset for each file, so a format number left by an earlier file does not change how
			' this file's IR-SIGNAL lines are read.
			fileFormat = 0
			fileReader = New IO.StreamReader(f)

			Using fileReader
				currentLine = fileReader.ReadLine()
				Do While Not currentLine Is Nothing
					If Not ParseLine(currentLine) Then
						Console.WriteLine("Unknown line """ & currentLine & """ in file " & f)
					End If
					currentLine = fileReader.ReadLine()
				Loop
				fileReader.Close()
			End Using
		Catch ex As Exception
			Console.WriteLine("The file " & f & " could not be read:")
			Console.WriteLine(ex.Message)
			Return False
		End Try

		Return True
	End Function

    ''' <summary>
    ''' Reads a decrypted .drv stream into tmpDriver. Most lines go to ParseLine. A line that is
    ''' exactly QUERY starts a query block: the following lines are concatenated until one contains
    ''' QueryFormat, then split on ';', unescaped and passed to QueryParse. Any exception, including
    ''' a bad value inside one line, stops parsing and returns False, so the caller treats the whole
    ''' file as invalid.
    ''' </summary>
    Private Function ParseStream(s As IO.Stream) As Boolean
        Dim fileReader As IO.StreamReader
        Dim currentLine As String

        Try
            fileFormat = 0
            fileReader = New IO.StreamReader(s)

            Using fileReader
                currentLine = fileReader.ReadLine()
                Do While Not currentLine Is Nothing
					If (currentLine = QUERY) Then
						Dim data As String = ""
                        Dim tmpArr(-1) As String
						' If the stream ends before a QueryFormat line, currentLine becomes
						' Nothing, and the Contains call throws into the Catch.
						While True
							currentLine = fileReader.ReadLine()
							data = data + currentLine
                            tmpArr = data.Split(";")
							If currentLine.Contains("QueryFormat") Then
								Exit While 
							End If
                        End While

                        For j As Int32 = 0 To tmpArr.Count() - 1
                            tmpArr(j) = tmpArr(j).Replace(DELIMITER_REPLACER, DELIMITER) ' Replace custom delimeter back to ';
                        Next
                        QueryParse(tmpArr)
                    End If
					
                    ' Power lines are read here rather than in ParseLine. The value is the text
                    ' between the first = and the last character, so POWER_ON_CMD=Power On; gives
                    ' Power On. The line still goes on to ParseLine below.
                    If currentLine.Contains("POWER_ON") Then
                        tmpDriver.PowerOn = currentLine.Substring(currentLine.IndexOf("=") + 1, currentLine.Length - currentLine.IndexOf("=") - 2)
                    ElseIf currentLine.Contains("POWER_OFF") Then
                        tmpDriver.PowerOff = currentLine.Substring(currentLine.IndexOf("=") + 1, currentLine.Length - currentLine.IndexOf("=") - 2)
                    End If
                    If Not ParseLine(currentLine) Then
                        Console.WriteLine("Unknown line """ & currentLine & """ in stream ")
                    End If
                    currentLine = fileReader.ReadLine()
                Loop
                fileReader.Close()
            End Using
        Catch ex As Exception
            Console.WriteLine("The stream could not be parsed")
            Console.WriteLine(ex.Message)
            Return False
        End Try

        Return True
    End Function

	''' <summary>
	''' Handles one key=value line, splitting only at the first = so that values may contain =.
	''' Returns False for unknown keys so that callers can log them; blank lines are accepted. Keys
	''' such as Group, Table and Color change the most recently added command and drop the value's
	''' last character, the ';' that GetCommandDriverLine writes, so Group=Audio; sets the group to
	''' Audio. Such a line before any command throws an index error.
	''' </summary>
	Private Function ParseLine(line As String) As Boolean
		Dim param() As String
		Dim params() As String
	
		param = line.Split(New Char() {"="c}, 2)
		
		Select Case param(0)
			Case "Group"
				Dim value As String = line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
				tmpDriver.Commands((tmpDriver.Commands.Count - 1)).CommandGroup = value
			Case "Function"
				Dim value As String = line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
				tmpDriver.Commands((tmpDriver.Commands.Count - 1)).CommandFunction = value
			Case "Color"
				Dim value As String = line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
				tmpDriver.Commands((tmpDriver.Commands.Count - 1)).CommandColor = Integer.Parse(value)
			Case "Table"
				Dim value As String = line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
				tmpDriver.Commands((tmpDriver.Commands.Count - 1)).CommandTable = value
			Case "TableIndex"
				Dim value As String = line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
				tmpDriver.Commands((tmpDriver.Commands.Count - 1)).CommandTableIndex = Integer.Parse(value)
			Case "TableUse"
				Dim value As String = line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
				tmpDriver.Commands((tmpDriver.Commands.Count - 1)).CommandTableUse = Boolean.Parse(value)
			Case "TableLevel"
				Dim value As String = line.Substring(line.IndexOf("=") + 1, line.Length - line.IndexOf("=") - 2)
				tmpDriver.Commands((tmpDriver.Commands.Count - 1)).CommandTableLevel = Integer.Parse(value)
			' Older and newer key spellings map to the same fields, so files of either style load.
			Case "DRV-MFG-NAME", "DEV-MFG"
				tmpDriver.Vendor = param(1)

			Case "DRV-DEV-TYPE", "DEV-TYPE"
				tmpDriver.Device = param(1)

			Case "DRV-REV", "DEV-REV"
				tmpDriver.Revision = param(1)

			Case "DRV-SER-PARAMS", "SERIAL-PARAMS" ' Serial line communication parameters
				tmpDriver.SerParams = GetSerialParams(param(1))

			Case "ETHERNET-PARAMS" ' Network line communication parameters
				tmpDriver.EthParams = GetEthernetParams(param(1))

			' The value is split at its first double quote, and the text before it decides the
			' kind. IRCODE there, or the DRV-IRCODE key, makes an IR command; anything else makes
			' a serial command. The text after the quote is read as an integer byte list.
			Case "DRV-SERCODE", "DRV-IRCODE"
				Dim tmpArr(-1) As String
                tmpArr = param(1).Split(New Char() {""""c}, 2)
                If tmpArr(0) = "IRCODE" OrElse param(0) = "DRV-IRCODE" Then
                    tmpDriver.Commands.Add(New Command(tmpArr(0), IntList2Bytes(tmpArr(1)), True, False))
                Else
                    tmpDriver.Commands.Add(New Command(tmpArr(0), IntList2Bytes(tmpArr(1))))
                End If

				
			Case "IR-SIGNAL"
				' Files of format 3 and later store IR-SIGNAL the way MIX-CMD is stored, as a
				' quoted name and a mixed byte list separated by ';'. Older files use name,byte
				' list, read as integers. A list that MixList2Bytes rejects is dropped without a
				' message.
				If fileFormat >= 3 Then
					params = SplitDelimitedLine(param(1), ";", """")
					params(0) = StripQuotMarks(params(0))
					Dim byteVect As Byte() = MixList2Bytes(params(1))
					If Not byteVect Is Nothing Then
						tmpDriver.Commands.Add(New Command(params(0), byteVect, True, False))
					End If
				Else
					Dim tmpArr(-1) As String
					tmpArr = param(1).Split(",", 2, StringSplitOptions.RemoveEmptyEntries)
					tmpArr(0) = StripQuotMarks(tmpArr(0))
					Dim byteVect As Byte() = IntList2Bytes(tmpArr(1))
					If Not byteVect Is Nothing Then
                        tmpDriver.Commands.Add(New Command(tmpArr(0), byteVect, True, False))
					End If
				End If
			' BYTES-CMD, HEX-CMD and STR-CMD all take name,data; the data is read as decimal or 0x
			' numbers, as bare hex, and as raw ASCII text respectively.
			Case "BYTES-CMD"
				Dim tmpArr(-1) As String
				tmpArr = param(1).Split(",", 2, StringSplitOptions.RemoveEmptyEntries)
				tmpArr(0) = StripQuotMarks(tmpArr(0))
				Dim byteVect As Byte() = IntList2Bytes(tmpArr(1))
				If Not byteVect Is Nothing Then
					tmpDriver.Commands.Add(New Command(tmpArr(0), byteVect))
				End If
			Case "HEX-CMD"
				Dim tmpArr(-1) As String
				tmpArr = param(1).Split(",", 2, StringSplitOptions.RemoveEmptyEntries)
				tmpArr(0) = StripQuotMarks(tmpArr(0))
				Dim byteVect() As Byte
				byteVect = HexList2Bytes(tmpArr(1))
				If Not byteVect Is Nothing Then
					tmpDriver.Commands.Add(New Command(tmpArr(0), byteVect))
				End If
			Case "STR-CMD"
				Dim tmpArr(-1) As String
				tmpArr = param(1).Split(",", 2, StringSplitOptions.RemoveEmptyEntries)
				tmpArr(0) = StripQuotMarks(tmpArr(0))
				Dim byteVect() As Byte
				byteVect = System.Text.Encoding.ASCII.GetBytes(tmpArr(1))
				If Not byteVect Is Nothing Then
					tmpDriver.Commands.Add(New Command(tmpArr(0), byteVect))
				End If
			Case "MIX-CMD"
				' params(0) is the quoted name and params(1) is the list between the two ';'. For
				' MIX-CMD="Vol";0x01,0xFF; that gives Vol and the bytes 1 and 255. A missing list
				' makes the params(1) access throw, which fails the whole file.
				params = SplitDelimitedLine(param(1), ";", """")
				params(0) = StripQuotMarks(params(0))
                Dim byteVect As Byte() = MixList2Bytes(params(1))
                If Not byteVect Is Nothing Then
                    tmpDriver.Commands.Add(New Command(params(0), byteVect))
                End If
			Case "SERIAL-REPLY"
				' Same layout as MIX-CMD, but the command is flagged as a serial reply.
				params = SplitDelimitedLine(param(1), ";", """")
				params(0) = StripQuotMarks(params(0))
	            Dim byteVect As Byte() = MixList2Bytes(params(1))
				If Not byteVect Is Nothing Then
		            tmpDriver.Commands.Add(New Command(params(0), byteVect, False, True))
			    End If
			Case "DRV-FILE-FORMAT"
				' A format number that cannot be parsed falls back to 0, the old format.
				If Not Byte.TryParse(param(1), fileFormat) Then
					fileFormat = 0
				End If
			Case "DRV-REV-DATE"
				tmpDriver.RevisionDate = ParseDate(param(1))
			Case "DRV-REV-DEVICETYPE"
				tmpDriver.DeviceType = param(1)
			Case ""
			Case Else
				Return False
		End Select

		Return True
	End Function

	''' <summary>
	''' Reads yyyy-MM-dd. A value that does not split into three parts gives DateTime.MinValue;
	''' non-numeric parts or an impossible date throw.
	''' </summary>
	Private Function ParseDate(s As String) As DateTime
		Dim ds() As String
		ds = s.Split(New Char() {"-"c}, 3)

		If ds Is Nothing Or ds.Length <> 3 Then
			Return DateTime.MinValue
		End If

		Dim dt As New DateTime(ds(0), ds(1), ds(2))
		Return dt
	End Function

	''' <summary>
	''' Parses a comma-separated list, or a space-separated one when there is no comma, of decimal
	''' or 0x-prefixed numbers into bytes. Before that it strips one leading comma and the
	''' surrounding double quotes. Val reads the leading number of each token, so 0x1F becomes
	''' &amp;H1F, which is 31, and a token with no number becomes 0. A value above 255 throws from
	''' CByte, and an empty input throws at BList(0).
	''' </summary>
	Private Function IntList2Bytes(BList As String) As Byte()

		Dim ds As New List(Of Byte)

		If BList(0) = "," Then
			BList = Microsoft.VisualBasic.Right(BList, BList.Length - 1)
		End If

		Dim tl() As String
		BList = StripQuotMarks(BList)
		If BList.Contains(",") Then
			tl = BList.Split(","c)
		Else
			tl = BList.Split(" "c)
		End If

		For Each s As String In tl
			s = s.Trim()
			If s.StartsWith("0x") Then
				s = "&H" & Microsoft.VisualBasic.Right(s, s.Length - 2)
			End If
			ds.Add(CByte(Val(s)))
		Next

		Return ds.ToArray()

	End Function

	''' <summary>
	''' Splits on a single delimiter character, except inside qualifier-quoted parts, and keeps the
	''' qualifier characters. InQual is True while outside quotes, and each qualifier flips it. For
	''' "Power; On";0x01; the result is "Power; On", quotes included, and 0x01. A trailing empty
	''' part is not added, but empty parts between two delimiters are.
	''' </summary>
	Private Function SplitDelimitedLine(CurrentLine As String, Delimiter As String, Qualifier As String) As String()
		Dim LineChars As [Char]
		Dim InQual As Boolean = True
		Dim DelimCount As Integer = 0
		Dim NextString As String = ""
		Dim ListOfSubStrings As New List(Of String)

		For i As Integer = 1 To Microsoft.VisualBasic.Len(CurrentLine)

			LineChars = Microsoft.VisualBasic.Mid(CurrentLine, i, 1)
			Select Case LineChars
				' If the next character is a qualifier, then invert the state of InQual
				Case Qualifier
					If InQual Then
						InQual = False
					Else
						InQual = True
					End If
					' Always keep any Qualifier characters
					NextString &= LineChars

					' If the next character is a delimiter, then check for InQual first
				Case Delimiter
					If InQual Then
						ListOfSubStrings.Add(NextString)
						NextString = ""
						DelimCount += 1
					Else
						' If we are in a Qualified string, then keep the delimiter
						NextString &= LineChars
					End If

					' If it is not a qualifier nor a delimiter, then just add the character to the current string to be returned
				Case Else
					NextString &= LineChars
			End Select
		Next

		If NextString.Length > 0 Then ListOfSubStrings.Add(NextString)

		Return ListOfSubStrings.ToArray()
	End Function

	''' <summary>
	''' Splits on any of several delimiter characters, keeping quoted spans whole and keeping their
	''' quote characters. For 1, "a,b",2 the result is 1, an empty part, "a,b" and 2. The empty part
	''' between the comma and the space is later dropped by MixList2Bytes' length check. Nothing
	''' arrays count as "no delimiters" or "no qualifiers".
	''' </summary>
	Private Shared Function SplitDelimitedLine2(line As String, delimiters As Char(), stringQualifiers As Char()) As String()
		If delimiters Is Nothing Then
            delimiters = new Char(-1){}
        End If
        If stringQualifiers Is Nothing Then
            stringQualifiers = new Char(-1){}
        End If

		Dim sublist As New List(Of String)
		Dim inString As Boolean = False
		Dim stringHead As String = String.Empty
		Dim qpIndex As Integer = -1

		For i As Integer = 0 To line.Length - 1
			Dim cur As Char = line(i)
			Dim isDelimiter As Boolean = False
			For Each cd As Char In delimiters
				If cur = cd Then
					isDelimiter = True
					Exit For
				End If
			Next

			Dim isStringQualifier As Boolean = False
			For Each cs As Char In stringQualifiers
				If cur = cs Then
					isStringQualifier = True
					Exit For
				End If
			Next

			' A character belongs to the open quoted span while i has not passed qpIndex, the
			' closing quote found when the span opened; delimiters inside the span are kept. When
			' no closing quote exists, qpIndex is -1 and the rest of the line is split normally.
			inString = (qpIndex >= 0) And (i <= qpIndex)
			If inString Then
				stringHead &= cur
			ElseIf isDelimiter Then
				sublist.Add(stringHead)
				stringHead = String.Empty
			ElseIf isStringQualifier Then
				qpIndex = FindEnclosingQuoteIndex(line, i + 1, cur)
				stringHead &= cur
			Else
				stringHead &= cur
			End If
		Next

		If stringHead.Length > 0 Then
			sublist.Add(stringHead)
		End If

		Return sublist.ToArray()
	End Function
    
    ''' <summary>
    ''' True only for text of at least two characters that starts and ends with the same quote
    ''' character, ' or ", and whose inner quotes of that kind come only as doubled pairs. So
    ''' 'it''s' is valid, while 'it's' and 'ab are not.
    ''' </summary>
    Private Shared Function IsValidString(str As String) As Boolean
		If str.Length <= 1 Then
			Return False
		ElseIf str(0) <> ControlChars.Quote AndAlso str(0) <> "'"c Then
			Return False
		End If

        Dim quote As Char = str(0)

		If str(str.Length - 1) <> quote Then
			Return False
		Else
			Dim quoteCount As Integer = 0,
				prevName As Boolean,
				nextCont As Boolean
			For i As Integer = 1 To str.Length - 2
				If str(i) = quote Then
					quoteCount = quoteCount + 1
					prevName = False
					nextCont = False

					' An inner quote counts as escaped when its neighbour on either side is the
					' same quote; the index checks exclude the outer quotes as neighbours. A lone
					' inner quote ends the check with False.
					If str(i-1) = quote AndAlso i > 1 Then
						prevName = True
                    End If
                    
					If str(i+1) = quote AndAlso i < str.Length - 2 Then
                        nextCont = True
                    End If
					If Not prevName AndAlso Not nextCont Then
						return False
                    End If
                    
                End If
            Next

            ' Doubled pairs always give an even count, so an odd count means a run of three inner
            ' quotes, such as 'a'''b', which leaves one quote unpaired.
            If quoteCount Mod 2 = 1 Then
                Return False
            End If
        End If
        Return True
    
    End Function

    ''' <summary>
    ''' Finds the closing quote for a span whose opening quote is just before startIndex, skipping
    ''' doubled quotes as escapes. For "a""b",5 with startIndex 1, the quotes at 2 and 3 are
    ''' adjacent and skipped, and the quote at 5 has no partner right after it, so 5 is returned.
    ''' Returns -1 when no closing quote exists.
    ''' </summary>
    Private Shared Function FindEnclosingQuoteIndex(str As String, startIndex As Integer, quote As Char) As Integer
        Dim qpIndex As Integer = -1
        Dim pairBegin As Integer = -1,
            pairEnd As Integer = -1,
            searching As Boolean = False
        
        pairBegin = startIndex - 1
        pairEnd = -1

        Do Until searching
            pairBegin = str.IndexOf(quote, pairBegin + 1)
            If pairBegin >= 0 Then
                pairEnd = str.IndexOf(quote, pairBegin + 1)
            End If
            If pairBegin < 0 Then
                qpIndex = -1
                searching = True
            ElseIf (pairEnd < 0) Or (pairBegin < pairEnd-1) Then
                qpIndex = pairBegin
			    searching = True
 		    ElseIf pairBegin = pairEnd-1 Then
				pairBegin = pairEnd
            End If
        Loop

		Return qpIndex
    End Function

    ''' <summary>
    ''' Replaces each run of spaces outside quotes with one comma and copies everything else, quoted
    ''' spans included, unchanged. So 01  02 "a b" becomes 01,02,"a b". A quoted span's extent comes
    ''' from FindEnclosingQuoteIndex, so doubled quotes stay inside it.
    ''' </summary>
    Private Function ConvertSpacesToCommas(str As String) As String

        Dim retStr As String = ""
        Dim inQuotes As Boolean = False
        Dim firstSpace As Boolean = True
        Dim closeQuoteIndex As Integer = -1

		For i As Integer = 0 to str.Length - 1
			inQuotes = ((closeQuoteIndex <> -1) And (i <= closeQuoteIndex))

            If (Not inQuotes And str(i) = " ") Then
                If (firstSpace) Then
                    retStr = retStr & ","
                End If
                firstSpace = False
            Else
                If (Not inQuotes And (str(i) = ControlChars.Quote Or str(i) = "'"c)) Then

                    closeQuoteIndex = FindEnclosingQuoteIndex(str, i + 1, str(i))

                End If
                retStr &= str(i)
                firstSpace = True
            End If
        Next

        Return retStr

    End Function

    ''' <summary>
    ''' Same as IntList2Bytes, but every token is hex: 0x1F and 1F both give 31, and 1F,0A yields 31
    ''' and 10. An empty token becomes &amp;H, which Val reads as 0.
    ''' </summary>
    Private Function HexList2Bytes(BList As String) As Byte()

		Dim ds As New List(Of Byte)

		If BList(0) = "," Then
			BList = Microsoft.VisualBasic.Right(BList, BList.Length - 1)
		End If

		Dim tl() As String
		BList = StripQuotMarks(BList)
		If BList.Contains(",") Then
			tl = BList.Split(","c)
		Else
			tl = BList.Split(" "c)
		End If

		For Each s As String In tl

			s = s.Trim()
			If s.StartsWith("0x") Then
                s = "&H" & Microsoft.VisualBasic.Right(s, s.Length - 2)
            Else
                s = "&H" & s
            End If
            ds.Add(CByte(Val(s)))

		Next

		Return ds.ToArray()

	End Function

    ''' <summary>
    ''' Trims the text and removes one leading and one trailing double quote if present; a lone
    ''' quote becomes an empty string. Single quotes are left alone.
    ''' </summary>
    Private Function StripQuotMarks(Str As String) As String

        Str = Str.Trim()

        If Str.Length = 0 Then
            Return ""
        End If

        If Str(0) = ControlChars.Quote Then
            Str = Microsoft.VisualBasic.Right(Str, Str.Length - 1)
		End If

        If Str.Length = 0 Then
            Return ""
        End If

        If Str(Str.Length - 1) = ControlChars.Quote Then
            Str = Microsoft.VisualBasic.Left(Str, Str.Length - 1)
        End If

        Return Str

    End Function

    ''' <summary>
    ''' Renders bytes as a mixed list. Runs of printable bytes become quoted text, and the other
    ''' bytes become prefix + two-digit hex + suffix, separated by the delimiter. With prefix 0x, an
    ''' empty suffix and delimiter ',', the bytes 65, 66, 13 give "AB",0x0D, and 13, 65 give
    ''' 0x0D,"A". A quoted run still open at the end gets its closing quote.
    ''' </summary>
    Private Shared Function BytesVectorToMix(ByVal bytesVector() As Byte, ByVal forceASCII As Boolean, prefix As String, suffix As String, delimiter As String) As String
		If bytesVector Is Nothing Then
			Return Nothing
		End If

		Dim bList As String = ""
		Dim num As String = ""
		Dim inQuotes As Boolean = False

		For i As Integer = 0 To bytesVector.Length - 1
			num = ""

			' And binds more tightly than Or, so forceASCII alone sends every byte to the text
			' branch. Otherwise only ASCII 32-126 other than the double quote is written as text.
			If forceASCII Or bytesVector(i) >= Asc(" ") And bytesVector(i) <= 126 And bytesVector(i) <> Asc(""""c) Then
				num = Microsoft.VisualBasic.Chr(bytesVector(i))
				If Not inQuotes Then
					num = """" & num
				End If

				inQuotes = True
			Else
				num = bytesVector(i).ToString("X")

				If num.Length = 1 Then
					num = "0" & num
				End If
				num = prefix & num
				If inQuotes Then
					num = """" & delimiter & num
				End If
				num &= suffix

				If i < bytesVector.Length - 1 Then
					num = num & delimiter
				End If

				inQuotes = False
			End If

			bList = bList & num
		Next

		If inQuotes Then
			bList = bList & ControlChars.Quote
		End If

		Return bList
	End Function

	''' <summary>
	''' Joins each byte as prefix + two-digit upper-case hex + suffix, with the delimiter only
	''' between items, so prefix 0x and delimiter ',' turn 1 and 255 into 0x01,0xFF. Nothing gives
	''' Nothing, and an empty array gives an empty string.
	''' </summary>
	Private Shared Function BytesVectorToHex(bytesVector() As Byte, prefix As String, suffix As String, delimiter As String) As String
		If bytesVector Is Nothing Then
			Return Nothing
		End If

		Dim bList As String = ""
		Dim num As String

		For i As Integer = 0 To bytesVector.Length - 1
			num = bytesVector(i).ToString("X")
			If num.Length = 1 Then
				num = "0" & num
			End If

			bList = bList & prefix & num & suffix

			If i < bytesVector.Length - 1 Then
				bList = bList & delimiter
			End If

		Next

		Return bList
	End Function

	''' <summary>
	''' Same layout as BytesVectorToHex, but with plain decimal numbers without padding, so 1 and
	''' 255 with delimiter ',' give 1,255.
	''' </summary>
	Private Shared Function BytesVectorToDecimal(bytesVector() As Byte, prefix As String, suffix As String, delimiter As String) As String
		If bytesVector Is Nothing Then
			Return Nothing
		End If

		Dim bList As String = ""
		Dim num As String

		For i As Integer = 0 To bytesVector.Length - 1
	num = bytesVector(i).ToString()

			bList = bList & prefix & num & suffix

			If i < bytesVector.Length - 1 Then
				bList = bList & delimiter
			End If

		Next

		Return bList

	End Function

    ''' <summary>
    ''' Reads protocol,address,port as written by WriteDriverFile. Val turns a non-numeric protocol
    ''' or port into 0, and fewer than three fields throw, which fails the file in ParseStream.
    ''' </summary>
    Private Function GetEthernetParams(ParamsStr As String) As EthernetProperties
        Dim params() As String = ParamsStr.Split(",")
        Dim ethProp As New EthernetProperties
        ethProp.Protocol = CType(Val(params(0)), EthernetProtocol)
        ethProp.IpAddress = new IPAddress(params(1))
        ethProp.PortNumber = CType(Val(params(2)), UInteger)
        Return ethProp
    End Function

	''' <summary>
	''' Reads baud,data bits,parity letter,stop bits. Parity letters match in either case, and any
	''' other value leaves the parity SerialParams starts with. Fewer than four fields throw, which
	''' fails the whole file in ParseStream.
	''' </summary>
	Private Function GetSerialParams(ParamsStr As String) As SerialParams

        Dim params() As String = ParamsStr.Split(",")
		Dim serialParams As New SerialParams()

		' Get baud rate
		serialParams.BaudRate = CInt(Val(params(0)))

		' Get data bits
		serialParams.DataBits = CType(Val(params(1)), Byte)

		' Get Parity
		Select Case params(2)
			Case "N", "n"
				serialParams.Parity = SerialParities.None
			Case "E", "e"
				serialParams.Parity = SerialParities.Even
			Case "O", "o"
				serialParams.Parity = SerialParities.Odd
		End Select

		' Get stop bits
		serialParams.StopBits = CType(Val(params(3)), Byte)

		Return serialParams

    End Function

    ''' <summary>
    ''' Looks up a command by exact vendor, device, revision and command names, one level at a time,
    ''' and returns its bytes. An empty name at any level, or a name that is not found, returns
    ''' Nothing. If several entries share a name, the last one wins, because the loops do not stop
    ''' at the first match.
    ''' </summary>
    Private Function GetCommandBytes(vendorName As String, deviceName As String, revisionName As String, _
                                     commandName As String) As Byte()
        Dim bytes() As Byte = Nothing
        Dim cmd As Command
        Dim dev As Device
        Dim rev As Revision
        Dim vnd As Vendor = Nothing
        dev = Nothing
        rev = Nothing
        cmd = Nothing
		
        Dim iVendor As Integer, iDevice As Integer, iRevision As Integer, iCommand As Integer
		
		If vendorName = "" Then
			Return Nothing
		End If
        
		For iVendor = 0 To Vendors.Count - 1
			If Vendors(iVendor).GetName() = vendorName Then
				vnd = Vendors(iVendor)
			End If
		Next
		If vnd Is Nothing Or deviceName = "" Then
			Return Nothing
		End If
		
        For iDevice = 0 To vnd.GetDevices().Count - 1
			If vnd.GetDevices()(iDevice).GetName() = deviceName Then
				dev = vnd.GetDevices()(iDevice)
			End If
		Next

		If dev Is Nothing Or revisionName = "" Then
			Return Nothing
		End If

        For iRevision = 0 To dev.GetRevisions.Count - 1 
            If dev.GetRevisions()(iRevision).GetName() = revisionName Then
                rev = dev.GetRevisions()(iRevision)
            End If
        Next
		If rev Is Nothing Or commandName = "" Then
			Return Nothing
		End If

        For iCommand = 0 To rev.GetCommands().Count - 1 
            If rev.GetCommands()(iCommand).GetName() = commandName Then
                cmd = rev.GetCommands()(iCommand)
            End If
        Next
        If cmd Is Nothing Then
            Return Nothing
        End If

        cmd.GetBytes(bytes)
        Return bytes

    End Function

    ''' <summary>
    ''' Collects every command in the tree whose byte vector equals bytes, as judged by
    ''' DriversGlobals.CompareByteVectors. The nested overloads each stamp their own level's name on
    ''' the matches as results come back up: the revision overload sets the command and revision
    ''' names, the device overload the device, the vendor overload the vendor. The stamps are
    ''' written into the command objects of the live tree.
    ''' </summary>
    Private Function FindCommands(ByRef bytes() As Byte) As List(Of Command)

        Dim listCommands As New List(Of Command)

        If Vendors Is Nothing Then
            Return listCommands
        End If

        For iVendor As Integer = 0 To Vendors.Count() - 1
            listCommands.AddRange(FindCommands(bytes, Vendors(iVendor)))
        Next

        Return listCommands

    End Function

	Private Function FindCommands(ByRef bytes() As Byte, ByRef pVendor As Vendor) As List(Of Command)
		Dim listCommands As New List(Of Command)
		If Not pVendor Is Nothing Then
			Dim listDevices As List(Of Device)
			listDevices = pVendor.GetDevices()

			For iDevice As Integer = 0 To listDevices.Count() - 1
				listCommands.AddRange(FindCommands(bytes, listDevices(iDevice)))
			Next
		End If

		' When pVendor is Nothing the list is empty, so GetName is never called on it; the same
		' holds for the device and revision overloads below.
		For i As Integer = 0 To listCommands.Count() - 1
			listCommands(i).SetVendor(pVendor.GetName())
		Next

		Return listCommands
	End Function

	Private Function FindCommands(ByRef bytes() As Byte, ByRef pDevice As Device) As List(Of Command)
		Dim listCommands As New List(Of Command)
		If Not pDevice Is Nothing Then
			Dim listRevisions As List(Of Revision)
			listRevisions = pDevice.GetRevisions()

			For iRevision As Integer = 0 To listRevisions.Count() - 1
				listCommands.AddRange(FindCommands(bytes, listRevisions(iRevision)))
			Next
		End If

		For i As Integer = 0 To listCommands.Count() - 1
			listCommands(i).SetDevice(pDevice.GetName())
		Next

		Return listCommands
	End Function

	Private Function FindCommands(ByRef bytes() As Byte, ByRef pRevision As Revision) As List(Of Command)
		Dim listCommands As New List(Of Command)

		If Not pRevision Is Nothing Then
			Dim listCmd As List(Of Command)
			listCmd = pRevision.GetCommands
			Dim byteVect() As Byte = Nothing

			For i As Integer = 0 To listCmd.Count - 1
				' GetBytes fills byteVect by reference for each command before the comparison.
				listCmd(i).GetBytes(byteVect)

				If DriversGlobals.CompareByteVectors(byteVect, bytes) Then
					listCommands.Add(listCmd(i))
				End If
			Next
		End If

		For i As Integer = 0 To listCommands.Count() - 1
			listCommands(i).SetCommand(listCommands(i).GetName())
			listCommands(i).SetRevision(pRevision.GetName())
		Next

		Return listCommands
	End Function

	''' <summary>
	''' Case-insensitive comparison of a candidate vendor's name with testName.
	''' </summary>
	Private Function SameVendor2(other As Vendor) As Boolean
		If testName.ToLower() = other.GetName().ToLower() Then
			Return True
		Else
			Return False
		End If
	End Function


	''' <summary>
	''' Uses a marker file in a fixed folder under the per-user LocalApplicationData as a lock
	''' around reading a drivers file. Each of 21 passes either sleeps 100 ms while the marker
	''' exists or creates it. Later passes then find the marker and sleep, so a call takes about two
	''' seconds and leaves the marker for IfNeedDeleteDelayFile. Folder and file errors are
	''' swallowed, and reading then goes ahead without a marker.
	''' </summary>
	Private Shared Sub IfNeedDelayReadingFile()
		Dim configDir = IO.Path.Combine(System.Environment.GetFolderPath(System.Environment.SpecialFolder.LocalApplicationData), "Telvilor Electronics", "KConfig")
		Try
			If Not IO.Directory.Exists(configDir) Then
				IO.Directory.CreateDirectory(configDir)
			End If
		Catch ex As Exception
		End Try

		If IO.Directory.Exists(configDir) Then
			_delayPath = IO.Path.Combine(configDir, "delay")
			For i As Integer = 0 To 20
				If IO.File.Exists(_delayPath) Then
					Threading.Thread.Sleep(100)
				Else
					Try
						Dim stream = New IO.StreamWriter(_delayPath)
						stream.WriteLine("")
						stream.Close()
						stream.Dispose()
					Catch ex As Exception
					End Try
				End If
            Next
        End If
	End Sub

	''' <summary>
	''' Removes the marker only when IfNeedDelayReadingFile set a path and the file still exists;
	''' delete failures are ignored.
	''' </summary>
	Private Shared Sub IfNeedDeleteDelayFile()
		If Not String.IsNullOrWhiteSpace(_delayPath) AndAlso IO.File.Exists(_delayPath) Then
			Try
				IO.File.Delete(_delayPath)
			Catch ex As Exception
			End Try
		End If
	End Sub

	''' <summary>
	''' Creates the web download helper and subscribes to its DriverFilesDownload event, so
	''' downloaded files are imported by the handler below.
	''' </summary>
	Private Shared Sub InitDriversWebLoadUtl()
		DriversWebLoadUtl = New DriversWebLoadUtl
		AddHandler DriversWebLoadUtl.DriverFilesDownload, AddressOf DriversWebLoadUtl_DriverFilesDownloadEventHandler
	End Sub

	Private Shared Sub InitDriversTreeDlg()
		Drivers.DriversTreeDlg = New DriversTreeDlg
	End Sub


	''' <summary>
	''' Starts one save. The tree is serialized on a thread-pool task when it has vendors; a
	''' continuation on the caller's synchronization context then raises DriversSaved, merges the
	''' optional tree file, writes the optional command tree, and removes itself from _saveTaskList.
	''' t is that continuation, so IsSaving stays True until all of this has finished. On a
	''' single-threaded context such as WinForms, the continuation cannot run before this method
	''' returns, so t is added to the list before its own Remove.
	''' </summary>
	Private Shared Sub DoSaveAsync(fileName As String, combineCommandsTreeXmlFilename As string, cmdTreeXml As CommandsTreeXml)
		' GetSortedVendors sorts the live list in place, on the caller's thread, before every save.
		GetInstance().GetSortedVendors()
		Dim t As Task = Task.Factory.StartNew(Sub()
			            If GetInstance().Vendors.Count > 0 Then
				            Try
				                ' Serialization errors are swallowed, so DriversSaved is still
				                ' raised when nothing was written.
				                Encryption.NewEncryptAndSerialize(fileName, GetInstance())
				            Catch ex As Exception
				            End Try
				        End If
                    End Sub).ContinueWith(Sub(t2)
                            Try
                                RaiseEvent DriversSaved(GetInstance(), New EventArgs)
                            Catch ex As Exception
							End Try
                    			If Not String.IsNullOrWhiteSpace(combineCommandsTreeXmlFilename) Then
                    				GetInstance().CombineCommandsTreeXml(combineCommandsTreeXmlFilename)
                    			End If
                    			If cmdTreeXml IsNot Nothing Then
                    				CommandsTreeXml.CreateXml("", cmdTreeXml)
                    			End If

                    			_saveTaskList.Remove(t)
                        End Sub, TaskScheduler.FromCurrentSynchronizationContext())
		If _saveTaskList Is Nothing Then
			_saveTaskList = New List(Of Task)
        End If
        _saveTaskList.Add(t)
   End Sub

    ''' <summary>
    ''' Case-insensitive comparison of a candidate vendor's name with tmpDriver's vendor; used as
    ''' the List.Find predicate in AddDriver.
    ''' </summary>
    Private Shared Function SameVendor(vnd As Vendor) As Boolean
        If tmpDriver.Vendor.ToLower() = vnd.GetName().ToLower() Then
            Return True
        Else
            Return False
        End If
    End Function


	''' <summary>
	''' Merges tmpDriver into Vendors by vendor name, ignoring case, and files a driver without a
	''' vendor name under Others. A new vendor is built from the whole DriverFile; an existing
	''' vendor receives it through AddDevice.
	''' </summary>
	Private Sub AddDriver()
		Dim foundVendor As Vendor

		If tmpDriver.Vendor = "" Then
			tmpDriver.Vendor = "Others"
        End If
        
		foundVendor = Vendors.Find(AddressOf SameVendor)

		If IsNothing(foundVendor) Then
            Vendors.Add(New Vendor(tmpDriver))
            Return
        End If

        foundVendor.AddDevice(tmpDriver)
    End Sub

    ''' <summary>
    ''' Imports every file the web helper downloaded and then deletes it, first setting its
    ''' attributes to Normal so that a read-only file can be removed. Afterwards it removes the
    ''' temporary download folder and raises DriverFilesDownload with the helper as sender. A
    ''' failure on one file does not stop the others. With no downloaded files, it returns without
    ''' raising the event.
    ''' </summary>
    Private Shared Sub DriversWebLoadUtl_DriverFilesDownloadEventHandler(ByVal sender As Object, ByVal e As EventArgs)
        If DriversWebLoadUtl.DownloadDriverFileList Is Nothing OrElse DriversWebLoadUtl.DownloadDriverFileList.Count <= 0 Then
            Return
        End If

        SetOverwriteMode(OVERWRITE_MODE_NA)
        For Each fileName As String In DriversWebLoadUtl.DownloadDriverFileList
            Try
                GetInstance().AddDriverFromFile(fileName)
                Try
                    IO.File.SetAttributes(fileName, System.IO.FileAttributes.Normal)
                    IO.File.Delete(fileName)
                Catch ex As Exception
                End Try
            Catch ex As Exception
            End Try
        Next
        Try
            IO.Directory.Delete(DriverUtl.GetConfigDriversDirTemp(), True)
        Catch ex As Exception
        End Try
        RaiseEvent DriverFilesDownload(DriversWebLoadUtl, New EventArgs())
    End Sub

End Class
