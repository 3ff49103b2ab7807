' Holds an XML-serializable tree of command names: serial/IR command groups, table and query
' command groups, and device types that refer to serial/IR groups by name. LoadXml reads a file
' into a tree and remembers its path, and CreateXml writes a tree back, reusing that path when
' none is given. The Add methods reject empty or duplicate names and mark new items as erasable.
' CombineTree merges another tree into this one through those same Add methods. Lookups scan the
' lists in order and compare names with case-sensitive Equals.
Imports System.IO
Imports System.Xml.Serialization

Public Class CommandsTreeXml
    ''' <summary>
    ''' Not serialized. LoadXml sets it so that CreateXml can be called with an empty filename to
    ''' save back to the file that was loaded.
    ''' </summary>
    <XmlIgnore()> Public FileName = String.Empty
    Public Version As Integer = 1
    ''' <summary>
    ''' None of the four lists is created here. They are filled by deserialization, and the methods
    ''' below use them without null checks, so a tree made with New needs them assigned first.
    ''' </summary>
    Public CommandGroups As List(Of CommandGroup)
    Public TableCommands As List(Of CommandGroup)
    Public QueryCommands As List(Of CommandGroup)
    Public DeviceTypes As List(Of DeviceType)


    ''' <summary>
    ''' Merges another tree into this one. Incoming groups go through AddGroup, so a group that
    ''' already exists keeps its commands and only gains new ones. Example: incoming group "Power
    ''' On" holding "PWR" is matched as "Power_On", and "PWR" is skipped if any serial/IR group
    ''' already has it. Every table or query command lands in the first local table or query group.
    ''' A device type with a new name is added as the same object. An existing one only gains
    ''' missing group names. An exception ends the merge quietly, and whatever was merged up to that
    ''' point stays.
    ''' </summary>
    Public Sub CombineTree(ByVal xml As CommandsTreeXml)
        Try
            For Each groupXML As CommandGroup In xml.CommandGroups
                AddGroup(groupXML.Name)
                For Each commandXML As CommandId In groupXML.Commands
                    ' AddGroup stored the group with spaces replaced, and AddCommand does no
                    ' replacing itself, so the name must be converted here to find that group.
                    AddCommand(commandXML.Name, groupXML.Name.Replace(" ", "_"))
                Next
            Next
            For Each groupXML As CommandGroup In xml.TableCommands
                For Each commandXML As CommandId In groupXML.Commands
                    AddCommand(commandXML.Name, CommandsTreeXml.CommandGroupTypes.Tables)
                Next
            Next
            For Each groupXML As CommandGroup In xml.QueryCommands
                For Each commandXML As CommandId In groupXML.Commands
                    AddCommand(commandXML.Name, CommandsTreeXml.CommandGroupTypes.Queries)
                Next
            Next
            For Each devPresetXML As DeviceType In xml.DeviceTypes
                Dim deviceTypePreset = GetDeviceTypeByName(devPresetXML.Name)
                If deviceTypePreset Is Nothing Then
                    ' The incoming instance is added itself, so both trees now hold the same
                    ' DeviceType object.
                    DeviceTypes.Add(devPresetXML)
                Else
                    For Each grpStr As String In devPresetXML.Groups
                        If Not deviceTypePreset.Groups.Contains(grpStr) Then deviceTypePreset.Groups.Add(grpStr)
                    Next
                End If
            Next
        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The result replaces the caller's reference through ByRef. FileMode.Open throws for a missing
    ''' file before Try is entered. The Finally block closes the stream even when Deserialize fails,
    ''' and in that case xml is left as it was.
    ''' </summary>
    Public Shared Sub LoadXml(ByVal filename As String, ByRef xml As CommandsTreeXml)
        Dim x As New XmlSerializer(GetType(CommandsTreeXml))
        Dim s As New FileStream(filename, FileMode.Open)
        Try
            xml = x.Deserialize(s)
            xml.FileName = filename
        Finally
            s.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Serializes into a MemoryStream first, then writes the bytes with one WriteAllBytes call.
    ''' That call replaces any existing file at the path.
    ''' </summary>
    Public Shared Sub CreateXml(ByVal filename As String, ByVal xml As CommandsTreeXml)
        If String.IsNullOrEmpty(filename) Then filename = xml.FileName
        Dim x As New XmlSerializer(GetType(CommandsTreeXml))
        Dim stream As New MemoryStream
        Dim writer = New StreamWriter(stream)
        x.Serialize(writer, xml)
        System.IO.File.WriteAllBytes(filename, stream.ToArray)
        writer.Close()
    End Sub
    ''' <summary>
    ''' Result order follows the device's Groups list. A name with no matching serial/IR group is
    ''' skipped.
    ''' </summary>
    Public Function GetGroups(ByVal devicetype As DeviceType) As List(Of CommandGroup)
        Dim retList As New List(Of CommandGroup)
        For Each grpName In devicetype.Groups
            For Each grp In Me.CommandGroups
                If grp.Name.Equals(grpName) Then
                    retList.Add(grp)
                End If
            Next
        Next
        Return retList
    End Function
    ''' <summary>
    ''' Flattens only the serial/IR groups. Table and query commands are not included.
    ''' </summary>
    Public Function GetFullListOfCommands() As List(Of CommandId)
        Dim retList As New List(Of CommandId)
        For Each group In CommandGroups
            For Each com In group.Commands
                retList.Add(com)
            Next
        Next
        Return retList
    End Function
    ''' <summary>
    ''' For SerialIR this is an exact, case-sensitive match with no space replacement. For Tables or
    ''' Queries, only the name "Shared" matches, and it returns the first group of that kind
    ''' whatever its stored name.
    ''' </summary>
    Public Function GetGroupByName(ByVal name As String, Optional type As CommandGroupTypes = CommandGroupTypes.SerialIR) As CommandGroup
        Select Case type
            Case CommandGroupTypes.SerialIR
                For Each grp In CommandGroups
                    If grp.Name.Equals(name) Then
                        Return grp
                    End If
                Next
                Return Nothing
            Case Else
                If name.Equals("Shared") Then
                    Return GetCommandGroupsByType(type)
                End If
                Return Nothing
        End Select
    End Function
    Public Function GetDeviceTypeByName(ByVal name As String) As DeviceType
        For Each dev In DeviceTypes
            If dev.Name.Equals(name) Then
                Return dev
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Rejects empty names, "Generic" and names already in use. The new device type gets the name
    ''' of every group that exists now. Groups added later reach it only through AddGroup(group,
    ''' devicetype).
    ''' </summary>
    Public Function AddDeviceType(ByVal devicetype As String) As Boolean
        If String.IsNullOrEmpty(devicetype) Then Return False
        If devicetype.Equals("Generic") Then Return False
        If Not GetDeviceTypeByName(devicetype) Is Nothing Then Return False
        Try
            Dim newDevicetype As New DeviceType
            newDevicetype.Name = devicetype
            newDevicetype.Erasable = True
            Dim cnt As Integer = 0
            For Each grp In CommandGroups
                newDevicetype.Groups.Add(grp.Name)
            Next
            DeviceTypes.Add(newDevicetype)

        Catch ex As Exception
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Spaces become underscores before the duplicate check, so "Power On" and "Power_On" count as
    ''' the same group.
    ''' </summary>
    Public Function AddGroup(ByVal group As String) As Boolean
        If String.IsNullOrEmpty(group) Then Return False
        group = group.Replace(" ", "_")
        If Not GetGroupByName(group) Is Nothing Then Return False
        Try
            Dim newGroup As New CommandGroup
            newGroup.Name = group
            newGroup.Erasable = True
            CommandGroups.Add(newGroup)
        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' The device type is looked up before the group is created, so an unknown device type leaves
    ''' CommandGroups unchanged.
    ''' </summary>
    Public Function AddGroup(ByVal group As String, ByVal devicetype As String) As Boolean
        If String.IsNullOrEmpty(group) Or String.IsNullOrEmpty(devicetype) Then Return False
        group = group.Replace(" ", "_")
        If Not GetGroupByName(group) Is Nothing Then Return False
        Dim devtype = GetDeviceTypeByName(devicetype)
        If devtype Is Nothing Then Return False
        Try
            Dim newGroup As New CommandGroup
            newGroup.Name = group
            newGroup.Erasable = True
            CommandGroups.Add(newGroup)
            If Not devicetype Is Nothing Then
                devtype.Groups.Add(newGroup.Name)
            End If
        Catch ex As Exception
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Targets a named serial/IR group. The group name is used as given, with no space replacement.
    ''' </summary>
    Public Function AddCommand(ByVal command As String, ByVal group As String) As Boolean
        Return AddCommand(command, group, CommandsTreeXml.CommandGroupTypes.SerialIR)
    End Function
    Public Enum CommandGroupTypes
        SerialIR
        Tables
        Queries
    End Enum
    ''' <summary>
    ''' SerialIR searches every serial/IR group. Tables and Queries search only the first group of
    ''' their list and return Nothing when that list is empty.
    ''' </summary>
    Public Function GetCommandByName(ByVal name As String, Optional type As CommandGroupTypes = CommandGroupTypes.SerialIR) As CommandId
        Dim commands As New List(Of CommandId)
        Select Case type
            Case CommandGroupTypes.SerialIR
                commands = GetFullListOfCommands()
            Case CommandGroupTypes.Tables
                If TableCommands.Count = 0 Then
                    Return Nothing
                Else
                    commands = TableCommands(0).Commands
                End If
            Case CommandGroupTypes.Queries
                If QueryCommands.Count = 0 Then
                    Return Nothing
                Else
                    commands = QueryCommands(0).Commands
                End If
        End Select
        For Each comm In commands
            If comm.Name.Equals(name) Then
                Return comm
            End If
        Next
        Return Nothing
    End Function
    ''' <summary>
    ''' Returns the first serial/IR group holding the command, or String.Empty when none does.
    ''' </summary>
    Public Function GetCommandGroupByCommandName(ByVal name As String) As String
        For Each group In CommandGroups
            For Each com In group.Commands
                If com.Name.Equals(name) Then
                    Return group.Name
                End If
            Next
        Next
        Return String.Empty
    End Function
    ''' <summary>
    ''' An empty table or query list returns Nothing, but no match returns String.Empty. Callers
    ''' that need to cover both should test with String.IsNullOrEmpty.
    ''' </summary>
    Public Function GetCommandGroupByCommandName(ByVal name As String, ByVal type As CommandGroupTypes) As String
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
            Case Else
                Return String.Empty
        End Select
    End Function
    ''' <summary>
    ''' Unlike GetCommandByName, this searches every group in the list, not just the first.
    ''' </summary>
    Private Function GetCommandGroupByCommandNameAndGroupList(ByVal name As String, ByVal groupList As List(Of CommandGroup)) As String
        If Not groupList Is Nothing AndAlso groupList.Count > 0 Then
            For Each group In groupList
                For Each com In group.Commands
                    If com.Name.Equals(name) Then
                        Return group.Name
                    End If
                Next
            Next
        End If
        Return String.Empty
    End Function
    ''' <summary>
    ''' The first entry of TableCommands or QueryCommands acts as the single shared group for that
    ''' kind. SerialIR and any other value give Nothing.
    ''' </summary>
    Public Function GetCommandGroupsByType(ByVal type As CommandGroupTypes) As CommandGroup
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
    ''' <summary>
    ''' Sends the command to the shared table or query group through the "Shared" name handled by
    ''' GetGroupByName.
    ''' </summary>
    Public Function AddCommand(ByVal command As String, ByVal type As CommandGroupTypes) As Boolean
        Return AddCommand(command, "Shared", type)
    End Function


    ''' <summary>
    ''' Uniqueness is checked across the whole kind before a group is chosen. For SerialIR that
    ''' means all groups, so AddCommand("Vol", "Audio") fails if "Vol" is already in "Video". For
    ''' Tables and Queries the group argument is ignored and the first group of that kind receives
    ''' the command.
    ''' </summary>
    Public Function AddCommand(ByVal command As String, ByVal group As String, ByVal type As CommandGroupTypes) As Boolean
        If String.IsNullOrEmpty(command) Then Return False
        If Not GetCommandByName(command, type) Is Nothing Then Return False
        Dim grp = GetCommandGroupsByType(type)
        If type = CommandGroupTypes.SerialIR Then
            grp = GetGroupByName(group)
        End If
        If grp Is Nothing Then Return False
        Try
            Dim newCom As New CommandId
            newCom.Name = command
            newCom.Erasable = True
            grp.Commands.Add(newCom)
        Catch ex As Exception

        End Try
        Return True
    End Function
    ''' <summary>
    ''' Only Name and Erasable are written, as attributes. The CommandInfo fields are runtime data
    ''' that are lost on save and reload.
    ''' </summary>
    Public Class CommandId
        <XmlAttribute("Name")> Public Name As String = String.Empty
        <XmlAttribute("Erasable")> Public Erasable As Boolean = True
        <XmlIgnore()> Public CommandInfoIR As KConfigData.Command = Nothing
        <XmlIgnore()> Public CommandInfoSerial As KConfigData.Command = Nothing
        <XmlIgnore()> Public CommandInfoSerialReply As KConfigData.Command = Nothing
        <XmlIgnore()> Public CommandInfoQuery As KConfigData.Query = Nothing
    End Class

    ''' <summary>
    ''' The Has flags are runtime-only and start False after every load. Only Name, Erasable and
    ''' Commands are saved.
    ''' </summary>
    Public Class CommandGroup
        <XmlAttribute("Name")> Public Name As String = String.Empty
        <XmlAttribute("Erasable")> Public Erasable As Boolean = True
        <XmlIgnore()> Public HasIR As Boolean = False
        <XmlIgnore()> Public HasSerial As Boolean = False
        <XmlIgnore()> Public HasSerialReply As Boolean = False
        <XmlIgnore()> Public HasQuery As Boolean = False
        <XmlIgnore()> Public HasTable As Boolean = False
        Public Commands As New List(Of CommandId)
    End Class

    Public Class DeviceType
        <XmlAttribute("Name")> Public Name As String = String.Empty
        <XmlAttribute("Erasable")> Public Erasable As Boolean = False
        ''' <summary>
        ''' XmlSerializer writes a list of strings held in an attribute as one space-separated
        ''' value. A group name containing a space would therefore split into two names on reload,
        ''' which is why the Add methods replace spaces with underscores.
        ''' </summary>
        <XmlAttribute("Groups")> Public Groups As New List(Of String)
    End Class
End Class
