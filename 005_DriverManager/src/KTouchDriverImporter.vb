' Imports a driver description from an XML file into the in-memory driver tree and writes it to
' the drivers directory. Each Code element becomes a KTouchDriverData. That object makes its name
' unique against the existing command names, rewrites its text into a comma-separated mix of
' quoted text and 0x bytes, and converts that text to bytes. ImportDriver then registers the
' vendor if it is new, adds a uniquely named device, builds revision A from the commands that
' could be created, and writes that revision out. One name list is shared through the whole
' import, so later Code entries are checked against earlier ones too.
Imports System.Xml.Linq
Public Class KTouchDriverImporter

    ''' <summary>
    ''' Holds one imported command: a cleaned unique name, the rewritten command text and the bytes
    ''' built from it. All of the work happens in the constructor.
    ''' </summary>
    Private Class KTouchDriverData

#Region "Properties"

        Public Property Name As String
        Public Property Command As String
        Public Property Bytes As Byte()

#End Region

#Region "Constructors"

        ''' <summary>
        ''' Any exception is swallowed, leaving whatever fields were set so far. Bytes stays Nothing
        ''' when the text is blank or conversion fails. The name is added to the shared list before
        ''' the text is parsed, so a later entry with the same name still gets an extra underscore
        ''' even if this one fails.
        ''' </summary>
        Public Sub New(commandName As String, commandText As String, commandNameList As List(Of String))
            Try
                Me.Name = GetUniqueName(commandName, commandNameList)
                If commandNameList IsNot Nothing Then commandNameList.Add(Me.Name)
                Me.Command = commandText
                If Not String.IsNullOrWhiteSpace(Me.Command) Then
                    UpdateCommand()
                    Bytes = Drivers.MixList2Bytes(Me.Command, False, True)
                End If
            Catch ex As Exception
            End Try
        End Sub

#End Region

#Region "Methods"

        ''' <summary>
        ''' Rewrites Command in place. Text starting with \x is split on that marker, and each piece
        ''' becomes a 0x byte from its first two characters plus any remaining text as a quoted
        ''' string. For example, \x02PWR\x03 gives 0x02,"PWR",0x03, and a one-character piece is
        ''' padded, so \x7 gives 0x07. Other text is wrapped in quotes, and a trailing \x0d or
        ''' \x0d\x0a is moved out as 0x0D or 0x0D,0x0A.
        ''' </summary>
        Private Sub UpdateCommand()
            If Command.StartsWith("\x") OrElse Command.StartsWith("\X") Then
                Dim indicator As String = If(Command.StartsWith("\x"), "\x", "\X")
                ' The split uses whichever case the text starts with, so a later marker in the
                ' other case stays inside a piece.
                Dim splitStrings As String() = Me.Command.Split({indicator}, StringSplitOptions.None)
                Me.Command = String.Empty
                For index = 0 To splitStrings.Length - 1
                    If Not String.IsNullOrWhiteSpace(splitStrings(index)) Then
                        Try
                            If splitStrings(index).Length >= 2 Then
                                Me.Command += ("0x" & splitStrings(index).Chars(0) & splitStrings(index).Chars(1))
                            ElseIf splitStrings(index).Length >= 1 Then
                                Me.Command += ("0x0" & splitStrings(index).Chars(0))
                            End If
                            If splitStrings(index).Length > 2 Then Me.Command += ",""" & splitStrings(index).Substring(2) & """"
                            ' A comma follows every piece except the last array element. When that
                            ' last piece is blank, as for text ending in the marker, the result
                            ' keeps a trailing comma.
                            If index < splitStrings.Length - 1 Then Me.Command += ","
                        Catch ex As Exception
                        End Try
                    End If
                Next
            Else
                Dim newCommand As String = """"
                'ends with return
                If Me.Command.ToLower.EndsWith("\x0d") Then
                    Dim lineReturn As String = String.Empty
                    If Me.Command.EndsWith("\x0D") Then
                        lineReturn = "\x0D"
                    End If
                    If Me.Command.EndsWith("\X0D") Then
                        lineReturn = "\X0D"
                    End If
                    If Me.Command.EndsWith("\x0d") Then
                        lineReturn = "\x0d"
                    End If
                    newCommand += ReplaceLastOccurrence(Me.Command, lineReturn, String.Empty) & """,0x0D"
                ElseIf Me.Command.ToLower.EndsWith("\x0d\x0a") Then
                    Dim lineReturn As String = String.Empty
                    If Me.Command.EndsWith("\x0D\x0A") Then
                        lineReturn = "\x0D\x0A"
                    End If
                    If Me.Command.EndsWith("\X0D\X0A") Then
                        lineReturn = "\X0D\X0A"
                    End If
                    If Me.Command.EndsWith("\x0d\x0a") Then
                        lineReturn = "\x0d\x0a"
                    End If
                    newCommand += ReplaceLastOccurrence(Me.Command, lineReturn, String.Empty) & """,0x0D,0x0A"
                Else
                    newCommand += Me.Command & """"
                End If
                ' For commands starting with y\x20 in any case, every \x20 in the quoted result
                ' becomes a literal space.
                If Me.Command.ToLower.StartsWith("y\x20") Then newCommand = newCommand.Replace("\x20", " ")

                Me.Command = newCommand
            End If
        End Sub

        ''' <summary>
        ''' Replaces only the last occurrence of find; source is returned unchanged when find is
        ''' absent.
        ''' </summary>
        Private Function ReplaceLastOccurrence(source As String, find As String, replace As String) As String
            Dim place As Integer = source.LastIndexOf(find)
            If place = -1 Then Return source
            Dim result As String = source.Remove(place, find.Length).Insert(place, replace)
            Return result
        End Function

        ''' <summary>
        ''' Spaces become underscores, + becomes Plus and - becomes Minus. Underscores are then
        ''' appended until the name is not in the list, so Vol + becomes Vol_Plus, or Vol_Plus_ if
        ''' that is taken. Null or blank names are returned unchanged and are not checked for
        ''' duplicates.
        ''' </summary>
        Private Function GetUniqueName(baseName As String, commandNameList As List(Of String)) As String
            GetUniqueName = baseName
            If Not String.IsNullOrWhiteSpace(GetUniqueName) Then
                GetUniqueName = GetUniqueName.Replace(" ", "_")
                GetUniqueName = GetUniqueName.Replace("+", "Plus")
                GetUniqueName = GetUniqueName.Replace("-", "Minus")
                If Not commandNameList Is Nothing AndAlso commandNameList.Count > 0 Then
                    While commandNameList.Any(Function(x) x = GetUniqueName)
                        GetUniqueName &= "_"
                    End While
                End If
            End If
        End Function

#End Region

    End Class

#Region "Methods"

    ''' <summary>
    ''' Asks the user for an .xml file and imports it; returns Nothing when the dialog is cancelled.
    ''' </summary>
    Public Function ImportDriver() As Tuple(Of String, String)
        Dim fileDialog As New OpenFileDialog()
        fileDialog.DefaultExt = "xml"
        fileDialog.Filter = "Driver Files (*.xml)|*.xml"
        If fileDialog.ShowDialog() = DialogResult.OK Then
            Dim strfileName As String = fileDialog.FileName
            Return ImportDriver(strfileName)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Returns the vendor and final device name, or Nothing when anything throws, such as a missing
    ''' Device root or a missing vendor or name attribute. Steps already done before a failure, such
    ''' as adding the vendor or device, are not undone.
    ''' </summary>
    Public Function ImportDriver(fileName As String) As Tuple(Of String, String)
        Try
            ' Existing command names from all command groups seed the shared list, so imported
            ' names do not clash with them.
            Dim driverDeviceCommandList As List(Of String) = (From c In Drivers.GetInstance.GetCommandsTreeXml.CommandGroups
                                                              From r In c.Commands
                                                              Select r.Name).ToList()
            ' ToList runs each KTouchDriverData constructor in document order, so earlier Code
            ' entries claim a name first.
            Dim driverDataList As List(Of KTouchDriverData) = (From r In XDocument.Load(fileName).Descendants("Code")
                                                               Select New KTouchDriverData(r.Attribute("name").Value, r.Value, driverDeviceCommandList)).ToList
            Dim vendorName As String = XDocument.Load(fileName).Element("Device").Attribute("vendor").Value
            Dim deviceName As String = XDocument.Load(fileName).Element("Device").Attribute("name").Value
            Dim devicetype As String = "Generic"
            Try
                ' The type attribute is optional; when it is absent the Value access throws and
                ' Generic is kept.
                devicetype = XDocument.Load(fileName).Element("Device").Attribute("type").Value
            Catch ex As Exception
            End Try
            '-------------- Loading device
            Dim driverNode As New DriverTreeNode(vendorName)
            ' The device name is made unique against the vendor's existing devices before the node
            ' is pointed at it.
            deviceName = GetUniqueDeviceName(driverNode, deviceName)
            driverNode.strDevice = deviceName
            '-------------- adding device
            If driverNode.GetVendor() Is Nothing Then
                'add new Manufacturer
                Dim v As New DriverFile
                ' A vendor entry is registered only when the node cannot find one; the following
                ' GetVendor call relies on AddVendor having made it findable.
                v.Vendor = vendorName
                Drivers.GetInstance.AddVendor(v)
            End If
            Dim curVendor As Vendor = driverNode.GetVendor()
            Dim d As New DriverFile
            d.Device = deviceName
            d.DeviceType = devicetype
            d.IsKTouch = True
            curVendor.AddDevice(d)
            '-------------- adding revision
            Dim revisionFile As New DriverFile()
            revisionFile.DeviceType = devicetype
            revisionFile.Revision = "A"
            revisionFile.IsKTouch = True
            ' Commands whose creation failed come back as Nothing and are dropped, so the revision
            ' can hold fewer commands than the file has Code elements.
            revisionFile.Commands = (From r In driverDataList Select cmd = CreateNewCommand(r.Name, r.Bytes) Where Not cmd Is Nothing).ToList
            Dim newRev As Revision = driverNode.GetDevice.AddRevision(revisionFile)
            '------------------ write new device in driver directory
            Dim newDevice As Device = driverNode.GetDevice()
            Dim newVendor As Vendor = driverNode.GetVendor()
            DriverUtl.WriteRevisionInDriverDir(newVendor, newDevice, newRev, DriverUtl.GetConfigDriversDrvDir)
            Return New Tuple(Of String, String)(vendorName, deviceName)
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Appends underscores until no device of the vendor has that Name, so Projector becomes
    ''' Projector_ when Projector exists. With no vendor or no devices, the name is returned as
    ''' given.
    ''' </summary>
    Private Function GetUniqueDeviceName(driverNode As DriverTreeNode, deviceName As String) As String
        If Not driverNode Is Nothing AndAlso Not driverNode.GetVendor Is Nothing AndAlso Not driverNode.GetVendor.Devices Is Nothing AndAlso driverNode.GetVendor.Devices.Count > 0 Then
            GetUniqueDeviceName = deviceName
            While driverNode.GetVendor.Devices.Any(Function(x) x.Name = GetUniqueDeviceName)
                GetUniqueDeviceName &= "_"
            End While
        Else
            Return deviceName
        End If
    End Function

    ''' <summary>
    ''' Wraps the name and bytes in a Command, marking it as IR and not a serial reply when the
    ''' bytes are a Pronto code; any exception yields Nothing.
    ''' </summary>
    Private Function CreateNewCommand(name As String, bytes As Byte()) As Command
        Try
            Dim newCommandtobeAdded As New Command(name, bytes)
            If DriversGlobals.IsProntoCommand(newCommandtobeAdded.Bytes) Then
                newCommandtobeAdded.IsIR = True
                newCommandtobeAdded.IsSerialReply = False
            End If
            Return newCommandtobeAdded
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
#End Region

End Class
