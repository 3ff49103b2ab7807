' Models driver commands and the XML tree that names and groups them. Command holds one command's
' bytes, reply bytes, driver identity, table placement and serial or IR flags, with a deep copy
' and a field-by-field comparison. Param and Value keep an indexed list of named values, each with
' text and a byte. CommandsTreeXml is loaded from XML by LoadXml, changed through its Add methods
' or merged from another tree by CombineTree, and written back by CreateXml. Every Add method
' looks a name up before adding it, so names stay unique within their scope, and fields marked
' XmlIgnore live only in memory.
#Region "Imports"

Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports DriverManagerModel.KConfig3.KOMDrivers.FDriversOM
Imports DriverManagerModel.KConfig3.KCP
Imports DriverManagerModel.KConfig3.Symbols
Imports DriverManagerModel.KConfig3.KOMDrivers
Imports DriverManagerModel.KConfig3.TestingProject
Imports DriverManagerModel.KConfig3.SourcesLocator_Class
Imports DriverManagerModel.KConfig3.PortsInfo
Imports System.Text
Imports System.Text.RegularExpressions

#End Region

''' <summary>
''' One driver command: its raw bytes, optional reply bytes, driver vendor, device, revision and
''' command name, table position, port, serial parameters and delay.
''' </summary>
Public Class Command

#Region "Members"

    ''' <summary>
    ''' Written to XML as the element "Name", and it is the text that ToString, GetName and the name
    ''' filter use.
    ''' </summary>
    <Xml.Serialization.XmlElement("Name")>
    Public Description As String = String.Empty
    ''' <summary>
    ''' Not saved, so every command read back from XML has this set to False.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()>
    Public isDriverCommand As Boolean
    <Xml.Serialization.XmlElement("drvVendor")>
    Public DriverVendor As String
    <Xml.Serialization.XmlElement("drvDevice")>
    Public DriverDevice As String
    <Xml.Serialization.XmlElement("drvRevision")>
    Public DriverRevision As String
    <Xml.Serialization.XmlElement("drvCommand")>
    Public DriverCommand As String
    Public Port As PortsInfo.PortGroupId
    ''' <summary>
    ''' The command payload; a null array and an empty array both count as empty for IsEmpty and for
    ''' the BytesToString setter.
    ''' </summary>
    Public Property Bytes As Byte()
    Public CommandGroup As String
    Public CommandFunction As String
    Public CommandTable As String
    Public CommandTableIndex As Integer
    Public CommandTableLevel As Integer
    Public CommandTableUse As Boolean = True
    Public CommandColor As Integer = 0
    <Xml.Serialization.XmlElement("SerParams")>
    Public SerialParameters As SerialParams
    Public IsIR As Boolean = False
    Public IsSerialReply As Boolean = False
    Public Delay As Double
    ''' <summary>
    ''' Copied into a new array by CopyFrom and compared by content in IsCommandsEqual, in the same
    ''' way as Bytes.
    ''' </summary>
    Public ResponseBytes As Byte()
    ''' <summary>
    ''' Neither CopyFrom nor IsCommandsEqual touches this flag, so a copy starts as False whatever
    ''' the source holds.
    ''' </summary>
    Public IsExistInKdr As Boolean = False

#End Region
    ''' <summary>
    ''' Text form of Bytes in the mixed display format that GetBytesDisplayAsMix also returns; it
    ''' reads as Nothing when Bytes is null.
    ''' </summary>
    Public Property BytesToString As String
        Get
            If Bytes IsNot Nothing Then
                Return DriversGlobals.BytesVectorToMix(Bytes, True)
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            ' Only fills Bytes while it is still null or empty, so assigning the text never
            ' replaces a payload that is already there.
            If Bytes Is Nothing OrElse Bytes.Count = 0 Then
                Bytes = Drivers.MixList2Bytes(value, False, True)
            End If
        End Set
    End Property

    Public Sub New()
        Description = ""
        isDriverCommand = False
    End Sub


    Public Sub New(ByVal Desc As String)
        Me.New()
        Description = Desc
    End Sub

    ''' <summary>
    ''' The string becomes bytes under ASCII encoding, so each character outside ASCII turns into
    ''' "?" in the payload.
    ''' </summary>
    Public Sub New(ByVal Desc As String, ByVal CmdStr As String)
        Me.New(Desc)
        Me.Bytes = System.Text.Encoding.ASCII.GetBytes(CmdStr)
    End Sub

    Public Sub New(ByVal Desc As String, ByVal CmdArr As Byte())
        Me.New()
        Description = Desc
        Bytes = CmdArr
    End Sub

    ''' <summary>
    ''' isreply defaults to False, so a caller that passes three arguments gets a plain command
    ''' rather than a serial reply.
    ''' </summary>
    Public Sub New(ByVal Desc As String, ByVal CmdArr As Byte(), ByVal IR As Boolean, Optional ByVal isreply As Boolean = False)
        Me.New()
        Description = Desc
        Bytes = CmdArr
        IsIR = IR
        IsSerialReply = isreply
    End Sub

    Public Sub New(ByVal C As Command)
        Me.New()
        Me.CopyFrom(C)
    End Sub

    ''' <summary>
    ''' Copies every field that IsCommandsEqual compares, so after a.CopyFrom(b),
    ''' a.IsCommandsEqual(b) holds. A null source leaves this command unchanged.
    ''' </summary>
    Public Sub CopyFrom(ByVal c As Command)
        If c Is Nothing Then
            Exit Sub
        End If
        Me.Description = c.Description
        Me.isDriverCommand = c.isDriverCommand
        Me.DriverVendor = c.DriverVendor
        Me.DriverDevice = c.DriverDevice
        Me.DriverRevision = c.DriverRevision
        Me.DriverCommand = c.DriverCommand
        Me.CommandColor = c.CommandColor
        Me.CommandGroup = c.CommandGroup
        Me.CommandFunction = c.CommandFunction
        Me.CommandTable = c.CommandTable
        Me.CommandTableIndex = c.CommandTableIndex
        Me.CommandTableLevel = c.CommandTableLevel
        Me.CommandTableUse = c.CommandTableUse
        Me.Port = c.Port
        ' SerialParams is a reference type, and the reference is assigned here, so the copy and
        ' the source share one parameter object.
        Me.SerialParameters = c.SerialParameters
        Me.IsIR = c.IsIR
        Me.IsSerialReply = c.IsSerialReply
        Me.Delay = c.Delay
        ' The byte arrays get fresh copies, so later edits to the source's arrays do not show up
        ' in the copy.
        If c.Bytes IsNot Nothing Then
            Me.Bytes = New Byte(c.Bytes.Length - 1) {}
            Array.Copy(c.Bytes, Me.Bytes, c.Bytes.Length)
        Else
            Me.Bytes = Nothing
        End If
        If c.ResponseBytes IsNot Nothing Then
            Me.ResponseBytes = New Byte(c.ResponseBytes.Length - 1) {}
            Array.Copy(c.ResponseBytes, Me.ResponseBytes, c.ResponseBytes.Length)
        Else
            Me.ResponseBytes = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Field-by-field equality that stops at the first mismatch. VB string "=" treats Nothing and
    ''' "" as equal, so a null Description matches an empty one. Delay is compared exactly as a
    ''' Double. IsExistInKdr and DeviceType are left out.
    ''' </summary>
    Public Function IsCommandsEqual(ByVal cmd As Command) As Boolean
        Return cmd IsNot Nothing AndAlso
            Me.Description = cmd.Description AndAlso
            Me.isDriverCommand = cmd.isDriverCommand AndAlso
            Me.DriverVendor = cmd.DriverVendor AndAlso
            Me.DriverDevice = cmd.DriverDevice AndAlso
            Me.DriverRevision = cmd.DriverRevision AndAlso
            Me.DriverCommand = cmd.DriverCommand AndAlso
            Me.CommandColor = cmd.CommandColor AndAlso
            Me.CommandGroup = cmd.CommandGroup AndAlso
            Me.CommandFunction = cmd.CommandFunction AndAlso
            Me.CommandTable = cmd.CommandTable AndAlso
            Me.CommandTableIndex = cmd.CommandTableIndex AndAlso
            Me.CommandTableLevel = cmd.CommandTableLevel AndAlso
            Me.CommandTableUse = cmd.CommandTableUse AndAlso
            Me.Port = cmd.Port AndAlso
            Me.IsSerialParametersEqual(Me.SerialParameters, cmd.SerialParameters) AndAlso
            Me.IsIR = cmd.IsIR AndAlso
            Me.IsSerialReply = cmd.IsSerialReply AndAlso
            Me.Delay = cmd.Delay AndAlso
            IsEqualBytes(Me.Bytes, cmd.Bytes) AndAlso
            IsEqualBytes(Me.ResponseBytes, cmd.ResponseBytes)
    End Function

    ''' <summary>
    ''' Two null arrays are equal, and one null array never equals a non-null one; otherwise the
    ''' contents are compared in order.
    ''' </summary>
    Private Function IsEqualBytes(ByVal bytes1 As Byte(), ByVal bytes2 As Byte()) As Boolean

        If bytes1 Is Nothing AndAlso bytes2 Is Nothing Then
            Return True
        ElseIf (bytes1 Is Nothing AndAlso bytes2 IsNot Nothing) Or (bytes1 IsNot Nothing AndAlso bytes2 Is Nothing) Then
            Return False
        End If

        ' Arrays of different length cannot match, so this returns before the element-by-element
        ' walk.
        If bytes1.Length <> bytes2.Length Then
            Return False
        End If

        Return bytes1.SequenceEqual(bytes2)
    End Function

    ''' <summary>
    ''' Applies the same null rules as IsEqualBytes, then leaves the comparison of two present
    ''' objects to SerialParams.IsEqual.
    ''' </summary>
    Private Function IsSerialParametersEqual(ByVal serialParameters1 As SerialParams, ByVal serialParameters2 As SerialParams) As Boolean

        If serialParameters1 Is Nothing AndAlso serialParameters2 Is Nothing Then
            Return True
        ElseIf (serialParameters1 IsNot Nothing AndAlso serialParameters2 Is Nothing) Or (serialParameters1 Is Nothing AndAlso serialParameters2 IsNot Nothing) Then
            Return False
        End If

        Return serialParameters1.IsEqual(serialParameters2)

    End Function

    Public Sub ClearBytes()
        Bytes = Nothing
    End Sub

    Public Sub SetBytes(ByVal CmdArr As Byte())
        Bytes = CmdArr
    End Sub

    ''' <summary>
    ''' Hands back the stored array itself, not a copy, together with its length; a null payload
    ''' gives -1, so 0 means an empty but present array.
    ''' </summary>
    Public Function GetBytes(ByRef CmdArr As Byte()) As Integer
        If Bytes IsNot Nothing Then
            CmdArr = Bytes
            Return Bytes.Length
        Else
            CmdArr = Nothing
            Return -1
        End If
    End Function

    Public Function GetBytesDisplayAsHex() As String
        Return (DriversGlobals.BytesVectorToHex(Bytes))
    End Function
    Public Function GetBytesDisplayAsDecimal() As String
        Return (DriversGlobals.BytesVectorToDecimal(Bytes))
    End Function

    Public Function GetBytesDisplayAsMix() As String
        Return (DriversGlobals.BytesVectorToMix(Bytes, True))
    End Function

    ''' <summary>
    ''' True for both a null payload and a zero-length one.
    ''' </summary>
    Public Function IsEmpty() As Boolean
        Return Bytes Is Nothing OrElse Bytes.Length = 0
    End Function

    Public Sub SetIR(ByVal ir As Boolean)
        IsIR = ir
    End Sub
    Public Function GetIR() As Boolean
        Return IsIR
    End Function

    Public Sub SetName(ByVal S As String)
        Description = S
    End Sub
    Public Function GetName() As String
        Return Description
    End Function

    Public Sub SetVendor(ByVal s As String)
        DriverVendor = s
    End Sub
    Public Function GetVendor() As String
        Return DriverVendor
    End Function

    Public Sub SetDevice(ByVal s As String)
        DriverDevice = s
    End Sub
    Public Function GetDevice() As String
        Return DriverDevice
    End Function

    Public Sub SetRevision(ByVal s As String)
        DriverRevision = s
    End Sub
    Public Function GetRevision() As String
        Return DriverRevision
    End Function

    Public Sub SetCommand(ByVal s As String)
        DriverCommand = s
    End Sub
    Public Function GetCommand() As String
        Return DriverCommand
    End Function

    ''' <summary>
    ''' The type argument goes into the DeviceType property, not into DriverDevice, which takes
    ''' deviceName.
    ''' </summary>
    Public Sub SetVendorDeviceRevision(vendorName As String, type As String, deviceName As String, revisionName As String)
        DriverVendor = vendorName
        DeviceType = type
        DriverDevice = deviceName
        DriverRevision = revisionName
    End Sub

    ''' <summary>
    ''' A null filter becomes "", and every string contains "", so any command with a name that is
    ''' not blank matches. A blank name never matches. The test ignores case: "Power On" with filter
    ''' "ON" compares "power on" with "on" and matches.
    ''' </summary>
    Public Function IsFilterNameCondition(filterName As String) As Boolean
        If filterName Is Nothing Then
            filterName = String.Empty
        End If

        Return Not String.IsNullOrWhiteSpace(GetName()) AndAlso GetName.ToLower.Contains(filterName.ToLower)
    End Function

    Public Overrides Function ToString() As String
        Return Me.Description
    End Function

    ''' <summary>
    ''' An auto-property that CopyFrom does not copy and IsCommandsEqual does not compare.
    ''' </summary>
    Public Property DeviceType As String
End Class

''' <summary>
''' An indexed list of Value entries, each with a name, a text value and a byte, plus a separate
''' byte array.
''' </summary>
Public Class Param

#Region "Members"

    <Xml.Serialization.XmlElement("values")>
    Public _values() As Value
    Public _paramByte As Byte()

#End Region

#Region "Ctor"

    Public Sub New()
    End Sub

#End Region

#Region "Properties,Methods"
    ' Param Byte : used for storing the param as a byte.
    Public Property ParamByte As Byte()
        Get
            ' Assigning to the property name sets the getter's implicit return value, so the
            ' getter returns _paramByte.
            ParamByte = _paramByte
        End Get
        Set(value As Byte())
            _paramByte = value
        End Set
    End Property

    ''' <summary>
    ''' ReDim takes an upper bound, so Init(n) makes n + 1 entries; Init(2) gives indices 0, 1 and
    ''' 2, each with empty name and text and byte 0. Calling it again replaces every existing entry.
    ''' </summary>
    Public Sub Init(ByVal Valueslength As Integer)

        ReDim _values(Valueslength)

        For i = 0 To Valueslength
            Dim v As New Value
            v.Name = String.Empty
            v.ez = String.Empty
            v.ValueByte = 0   ' default 0 
            _values(i) = v
        Next
    End Sub

    ''' <summary>
    ''' The setters need Init to have run first and an index within its bounds; otherwise the array
    ''' access throws.
    ''' </summary>
    Public Sub SetValueName(ByVal ValueName As String, ByVal index As Integer)
        _values(index).Name = ValueName
    End Sub

    Public Sub SetValue(ByVal Value As String, ByVal index As Integer)
        _values(index).ez = Value
    End Sub

    ''' <summary>
    ''' Declared without a return type, so it returns Object: the name when the array exists, and
    ''' the Boolean False before Init.
    ''' </summary>
    Public Function GetValueName(ByVal index As Integer)
        If _values IsNot Nothing Then
            Return _values(index).Name
        End If
        Return False
    End Function

    ''' <summary>
    ''' Before Init, the Boolean False is converted to the declared String type, so the caller gets
    ''' the text "False".
    ''' </summary>
    Public Function GetValue(ByVal index As Integer) As String
        If _values IsNot Nothing Then
            Return _values(index).ez
        End If
        Return False
    End Function

    Public Sub SetByteValue(ByVal ByteValue As Byte, ByVal index As Integer)
        _values(index).ValueByte = ByteValue
    End Sub

    ''' <summary>
    ''' The byte is turned into decimal text, so a stored 65 comes back as "65"; before Init the
    ''' result is "False".
    ''' </summary>
    Public Function GetByteValue(ByVal index As Integer) As String
        If _values IsNot Nothing Then
            Return _values(index).ValueByte

        End If
        Return False
    End Function

#End Region
End Class


''' <summary>
''' One named entry of a Param: ez holds its text value and ValueByte its byte form.
''' </summary>
Public Class Value
#Region "Members"

    Private _name As String
    Private _value As String
    Private _byte As Byte


#End Region

#Region "Properties"

    Public Property ez As String
        Get
            Return _value
        End Get
        Set(value As String)
            _value = value
        End Set
    End Property

    Public Property Name As String
        Get
            Return _name
        End Get
        Set(value As String)
            _name = value
        End Set
    End Property

    Public Property ValueByte As Byte
        Get
            Return _byte
        End Get
        Set(value As Byte)
            _byte = value
        End Set
    End Property
#End Region

End Class


#Region "New version Driver Manager"

''' <summary>
''' The XML-serialized command tree: named serial and IR groups, a list of table command groups, a
''' list of query command groups, and device types that refer to groups by name.
''' </summary>
Public Class CommandsTreeXml
#Region "Constructor"

    ''' <summary>
    ''' XmlSerializer needs this parameterless constructor. A Version element in the file, when
    ''' present, overwrites the 1 set here during loading. The lists are not created here, so they
    ''' are only present after deserialization fills them.
    ''' </summary>
    Public Sub New()
        Me.Version = 1
    End Sub

    ''' <summary>
    ''' SerialIR selects the named groups in CommandGroups. Tables and Queries select the first
    ''' group in TableCommands or QueryCommands, which Add and lookup methods reach under the name
    ''' "Shared".
    ''' </summary>
    Public Enum CommandGroupTypes
        SerialIR
        Tables
        Queries
    End Enum

#End Region

#Region "Members"

    ''' <summary>
    ''' Not saved; LoadXml sets it to the path that was read, and CreateXml writes back to it when
    ''' no other path is given.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()>
    Public FileName = String.Empty
    Public Version As Integer
    ''' <summary>
    ''' Command names are unique across all of these groups together, because AddCommand searches
    ''' every group before adding.
    ''' </summary>
    Public CommandGroups As List(Of CommandGroup)
    ''' <summary>
    ''' Add and lookup by name only use the first group in this list and in QueryCommands.
    ''' </summary>
    Public TableCommands As List(Of CommandGroup)
    Public QueryCommands As List(Of CommandGroup)
    Public DeviceTypes As List(Of DeviceType)

#End Region

    ''' <summary>
    ''' Merges another tree into this one. A group, command or device type that already exists is
    ''' kept, and only missing ones are added. An exception ends the merge at that point without
    ''' telling the caller, and whatever was merged before it stays.
    ''' </summary>
    Public Sub CombineTree(ByVal xml As CommandsTreeXml)

        Try

            For Each c In xml.CommandGroups
                AddGroup(c.Name)
                For Each cmd In c.Commands
                    ' AddGroup stores the name with underscores in place of spaces, so the command
                    ' must name its group the same way. A command name that already exists in any
                    ' group is skipped.
                    AddCommand(cmd.Name, c.Name.Replace(" ", "_"))
                Next
            Next

            ' Table and query commands go into this tree's first table or query group. If that
            ' list is empty, AddCommand returns False and the command is dropped.
            For Each t In xml.TableCommands
                For Each ttt In t.Commands
                    AddCommand(ttt.Name, CommandGroupTypes.Tables)
                Next
            Next

            For Each q In xml.QueryCommands
                For Each qqq In q.Commands
                    AddCommand(qqq.Name, CommandGroupTypes.Queries)
                Next
            Next

            ' A device type that is new here is added as the same object the other tree holds. One
            ' that exists gets only the group names it lacks.
            For Each dev In xml.DeviceTypes
                Dim d = GetDeviceTypeByName(dev.Name)
                If d Is Nothing Then
                    DeviceTypes.Add(dev)
                Else
                    For Each g In dev.Groups
                        If Not d.Groups.Contains(g) Then
                            d.Groups.Add(g)
                        End If
                    Next
                End If

            Next

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' FileMode.Open throws when the file does not exist. The Finally block closes the stream on
    ''' both success and failure.
    ''' </summary>
    Public Shared Sub LoadXml(ByVal filename As String, ByRef xml As CommandsTreeXml)
        Dim serializer = New Xml.Serialization.XmlSerializer(GetType(CommandsTreeXml))
        Dim fStream = New FileStream(filename, FileMode.Open)
        Try
            xml = CType(serializer.Deserialize(fStream), CommandsTreeXml)
            ' FileName is not part of the XML, so it is set here after reading.
            xml.FileName = filename
        Finally
            fStream.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Serializes the whole tree into memory and then writes those bytes to the file, replacing
    ''' anything already there.
    ''' </summary>
    Public Shared Sub CreateXml(filename As String, ByVal xml As CommandsTreeXml)

        ' An empty path means saving back to the file the tree was loaded from.
        If String.IsNullOrEmpty(filename) Then
            filename = xml.FileName
        End If

        Dim serializer = New Xml.Serialization.XmlSerializer(GetType(CommandsTreeXml))
        Dim memStream = New MemoryStream()
        Dim strWriter = New StreamWriter(memStream)
        serializer.Serialize(strWriter, xml)
        File.WriteAllBytes(filename, memStream.ToArray())
        strWriter.Close()

    End Sub

    ''' <summary>
    ''' Follows the device type's group names, in their order, to the matching serial and IR groups;
    ''' names with no matching group are skipped.
    ''' </summary>
    Public Function GetGroups(devicetype As DeviceType) As List(Of CommandGroup)
        Dim result As New List(Of CommandGroup)

        For Each g In devicetype.Groups
            For Each grp In CommandGroups
                If grp.Name.Equals(g) Then
                    result.Add(grp)
                End If
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Collects commands from the serial and IR groups only; table and query commands are not
    ''' included.
    ''' </summary>
    Public Function GetFullListOfCommands() As List(Of CommandId)
        Dim result = New List(Of CommandId)

        For Each grp In CommandGroups
            For Each cmdId In grp.Commands
                result.Add(cmdId)
            Next
        Next

        Return result
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match on the stored name. Callers that start from a display name
    ''' replace spaces with underscores first, as the AddGroup methods do.
    ''' </summary>
    Public Function GetGroupByName(name As String, Optional type As CommandGroupTypes = CommandGroupTypes.SerialIR) As CommandGroup
        If type = CommandGroupTypes.SerialIR Then
            For Each g In CommandGroups
                If g.Name.Equals(name) Then
                    Return g
                End If
            Next

            Return Nothing
        Else
            ' The table and query lists have no named lookup: "Shared" returns the first group of
            ' that type, and any other name returns Nothing.
            If name.Equals("Shared") Then
                Return GetCommandGroupsByType(type)
            Else
                Return Nothing
            End If
        End If
    End Function

    Public Function GetDeviceTypeByName(name As String) As DeviceType
        For Each d In DeviceTypes
            If d.Name.Equals(name) Then
                Return d
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Refuses an empty name, "Generic" and a name already present. A new type is erasable and
    ''' starts out linked to every serial and IR group that exists at that moment.
    ''' </summary>
    Public Function AddDeviceType(devicetype As String) As Boolean

        If String.IsNullOrEmpty(devicetype) OrElse devicetype.Equals("Generic") OrElse GetDeviceTypeByName(devicetype) IsNot Nothing Then
            Return False
        Else
            Try
                Dim dev = New DeviceType
                dev.Name = devicetype
                dev.Erasable = True

                Dim i As Integer = 0
                For Each g In Me.CommandGroups
                    dev.Groups.Add(g.Name)

                Next

                DeviceTypes.Add(dev)
            Catch ex As Exception
                Return False
            End Try
            Return True
        End If

    End Function

    ''' <summary>
    ''' Spaces become underscores, as in the overload below, so the name survives saving in
    ''' DeviceType.Groups as one name.
    ''' </summary>
    Public Function AddGroup(ByVal group As String) As Boolean

        If String.IsNullOrEmpty(group) Then
            Return False
        ElseIf GetGroupByName(group.Replace(" ", "_")) IsNot Nothing Then
            Return False
        Else
            Try
                Dim g = New CommandGroup
                g.Name = group.Replace(" ", "_")
                g.Erasable = True

                CommandGroups.Add(g)
            Catch ex As Exception

            End Try
            Return True
        End If
    End Function

    ''' <summary>
    ''' Returns False for an empty argument, a group name that is already taken, or a device type
    ''' that does not exist, and in those cases adds nothing.
    ''' </summary>
    Public Function AddGroup(group As String, devicetype As String) As Boolean

        If String.IsNullOrEmpty(group) Or String.IsNullOrEmpty(devicetype) Then
            Return False
        Else
            group = group.Replace(" ", "_")
            If GetGroupByName(group) IsNot Nothing Then
                Return False
            Else
                ' The device type is looked up before the group is created, so a missing type
                ' leaves CommandGroups unchanged.
                Dim dev = GetDeviceTypeByName(devicetype)
                If dev Is Nothing Then
                    Return False
                Else
                    Try
                        Dim g = New CommandGroup
                        g.Name = group
                        g.Erasable = True

                        CommandGroups.Add(g)

                        If Not devicetype Is Nothing Then
                            dev.Groups.Add(g.Name)
                        End If
                    Catch ex As Exception

                    End Try
                End If
                Return True
            End If

        End If
    End Function

    Public Function AddCommand(ByVal command As String, ByVal group As String) As Boolean
        Return AddCommand(command, group, CommandGroupTypes.SerialIR)
    End Function

    ''' <summary>
    ''' Exact, case-sensitive match. SerialIR searches every group, while Tables and Queries search
    ''' only the first group of their list and return Nothing when that list is empty.
    ''' </summary>
    Public Function GetCommandByName(name As String, Optional type As CommandGroupTypes = CommandGroupTypes.SerialIR) As CommandId
        Dim commandIds = New List(Of CommandId)()

        Select Case type
            Case CommandGroupTypes.SerialIR
                commandIds = GetFullListOfCommands()
            Case CommandGroupTypes.Tables
                If TableCommands.Count = 0 Then
                    Return Nothing
                Else
                    commandIds = TableCommands(0).Commands
                End If
            Case CommandGroupTypes.Queries
                If QueryCommands.Count = 0 Then
                    Return Nothing
                Else
                    commandIds = QueryCommands(0).Commands
                End If
        End Select

        For Each c In commandIds
            If c.Name.Equals(name) Then
                Return c
            End If
        Next

        Return Nothing

    End Function

    Public Function GetCommandGroupByCommandName(name As String) As String
        For Each g In CommandGroups
            For Each c In g.Commands
                If c.Name.Equals(name) Then
                    Return g.Name
                End If
            Next
        Next

        Return String.Empty
    End Function

    ''' <summary>
    ''' For Tables and Queries an empty list gives Nothing, but a name that is not found gives
    ''' String.Empty. Unlike GetCommandByName, this searches every group in the list.
    ''' </summary>
    Public Function GetCommandGroupByCommandName(name As String, type As CommandGroupTypes) As String
        Select Case type
            Case CommandGroupTypes.SerialIR
                Return GetCommandGroupByCommandName(name)
            Case CommandGroupTypes.Tables
                If TableCommands.Count = 0 Then
                    Return Nothing
                Else
                    Return GetCommandGroupByCommandNameAndGroupList(name, TableCommands)
                End If
            Case CommandGroupTypes.Queries
                If QueryCommands.Count = 0 Then
                    Return Nothing
                Else
                    Return GetCommandGroupByCommandNameAndGroupList(name, QueryCommands)
                End If

        End Select

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the name of the first group in list order that holds the command, or String.Empty
    ''' when no group does.
    ''' </summary>
    Private Function GetCommandGroupByCommandNameAndGroupList(name As String, groupList As List(Of CommandGroup)) As String
        If Not groupList Is Nothing AndAlso groupList.Count > 0 Then
            For Each g As CommandGroup In groupList
                For Each c In g.Commands
                    If c.Name.Equals(name) Then
                        Return g.Name
                    End If
                Next
            Next
        End If

        Return String.Empty
    End Function

    ''' <summary>
    ''' Returns the first group of the table or query list, which is the "Shared" group; SerialIR
    ''' has no single group and gets Nothing.
    ''' </summary>
    Public Function GetCommandGroupsByType(type As CommandGroupTypes) As CommandGroup
        Select Case type
            Case CommandGroupTypes.Tables
                If TableCommands.Count = 0 Then
                    Return Nothing
                Else
                    Return TableCommands(0)
                End If
            Case CommandGroupTypes.Queries
                If QueryCommands.Count = 0 Then
                    Return Nothing
                Else
                    Return QueryCommands(0)
                End If
            Case Else
                Return Nothing
        End Select
    End Function

    Public Function AddCommand(command As String, type As CommandGroupTypes) As Boolean
        Return AddCommand(command, "Shared", type)
    End Function

    ''' <summary>
    ''' Refuses an empty name or a name already present for that type. For SerialIR the group comes
    ''' from its name, and for Tables and Queries from the first group of the list. The method also
    ''' returns True when adding the command throws, because the exception is caught.
    ''' </summary>
    Public Function AddCommand(ByVal command As String, ByVal group As String, ByVal type As CommandGroupTypes) As Boolean
        If String.IsNullOrEmpty(command) Then
            Return False
        ElseIf GetCommandByName(command, type) IsNot Nothing Then
            Return False
        Else
            ' For SerialIR this lookup returns Nothing and is replaced on the next line by the
            ' lookup of the named group.
            Dim cmdGrp = GetCommandGroupsByType(type)
            If type = CommandGroupTypes.SerialIR Then
                cmdGrp = GetGroupByName(group)
            End If

            If cmdGrp Is Nothing Then
                Return False
            Else
                Try
                    Dim c = New CommandId
                    c.Name = command
                    c.Erasable = True
                    cmdGrp.Commands.Add(c)
                Catch ex As Exception

                End Try

                Return True
            End If
        End If
    End Function
#Region "Nested type: CommandId"

    ''' <summary>
    ''' A command entry in the tree. Only Name and Erasable are saved, as XML attributes.
    ''' </summary>
    Public Class CommandId
        <Xml.Serialization.XmlAttribute("Name")>
        Public Name As String = String.Empty

        <Xml.Serialization.XmlAttribute("Erasable")>
        Public Erasable As Boolean = True

        ''' <summary>
        ''' These links to the command's IR, serial, serial-reply and query definitions exist only
        ''' in memory and are empty after loading.
        ''' </summary>
        <Xml.Serialization.XmlIgnore()>
        Public CommandInfoIR As Command = Nothing
        <Xml.Serialization.XmlIgnore()>
        Public CommandInfoSerial As Command = Nothing
        <Xml.Serialization.XmlIgnore()>
        Public CommandInfoSerialReply As Command = Nothing
        <Xml.Serialization.XmlIgnore()>
        Public CommandInfoQuery As Query = Nothing

    End Class

#End Region

#Region "Nested type: CommandGroup"

    ''' <summary>
    ''' A named list of command entries. The Has flags are not saved, and the constructor creates an
    ''' empty Commands list so that a new group can take entries at once.
    ''' </summary>
    Public Class CommandGroup
        <Xml.Serialization.XmlAttribute("Name")>
        Public Name As String = String.Empty

        <Xml.Serialization.XmlAttribute("Erasable")>
        Public Erasable As Boolean = True

        <Xml.Serialization.XmlIgnore()>
        Public HasIR As Boolean = False
        <Xml.Serialization.XmlIgnore()>
        Public HasSerial As Boolean = False
        <Xml.Serialization.XmlIgnore()>
        Public HasSerialReply As Boolean = False
        <Xml.Serialization.XmlIgnore()>
        Public HasQuery As Boolean = False
        <Xml.Serialization.XmlIgnore()>
        Public HasTable As Boolean = False

        Public Commands As List(Of CommandId)

        Public Sub New()
            Commands = New List(Of CommandId)()
        End Sub
    End Class

#End Region

#Region "Nested type: DeviceType"

    ''' <summary>
    ''' A device type names its groups as a list of strings, which is saved in the Groups XML
    ''' attribute.
    ''' </summary>
    Public Class DeviceType
        <Xml.Serialization.XmlAttribute("Name")>
        Public Name As String = String.Empty

        ''' <summary>
        ''' Defaults to False, unlike groups and commands; AddDeviceType sets it to True for types
        ''' that users add.
        ''' </summary>
        <Xml.Serialization.XmlAttribute("Erasable")>
        Public Erasable As Boolean = False

        <Xml.Serialization.XmlAttribute("Groups")>
        Public Groups As List(Of String)

        Public Sub New()
            Groups = New List(Of String)()
        End Sub
    End Class
#End Region
End Class
#End Region
