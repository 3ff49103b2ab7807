' Holds one revision of a driver: its commands, queries, connection settings and device type,
' merged from DriverFile data or loaded on demand. After SetVendorAndDeviceName, the first read of
' Commands or Queries while that list is missing or empty calls back to Drivers to fill this
' revision from its file, once. AddCommands and AddQueries merge incoming items by key. When an
' existing item has the same key but different content, the shared overwrite mode in Drivers or a
' DuplicateCommandDlg decides whether it is overwritten, and a choice made for all is kept for
' later conflicts. Revisions sort newest first.
Imports System.Collections.Generic

Public Class Revision
    Implements IComparable

    ''' <summary>
    ''' Reading Queries triggers a file load only while the lazy-load flag is set and the list is
    ''' Nothing or empty. The populate call clears the flag first, so a file that yields no queries
    ''' is not reloaded on every read.
    ''' </summary>
    Public Property Queries() As List(Of Query)
        Get
            If _hasToPopulateFromFile AndAlso (_queries Is Nothing OrElse _queries.Count = 0) Then
                PopulateRevisionFromFile()
            End If
            Return _queries
        End Get
        Set(ByVal value As List(Of Query))
            _queries = value
        End Set
    End Property

    ''' <summary>
    ''' Commands uses the same lazy-load rule and the same single flag as Queries, so whichever of
    ''' the two is read first loads the whole revision.
    ''' </summary>
    Public Property Commands() As List(Of Command)
        Get
            If _hasToPopulateFromFile AndAlso (_commands Is Nothing OrElse _commands.Count = 0) Then
                PopulateRevisionFromFile()
            End If
            Return _commands
        End Get
        Set(ByVal value As List(Of Command))
            _commands = value
        End Set
    End Property

#Region "Properties"

    Public Property Name As String
    Public Property CreationDate As DateTime
    Public Property SerialSettings As SerialParams
    Public Property EthernetSettings As EthernetProperties
    Public Property DefaultPowerOnCommand As Command
    Public Property DefaultPowerOffCommand As Command
    Public Property DeviceType As String
    Public Property ConnectionInterfaces As ConnectionInterfaces
    Public Property IsKTouch As Boolean
    Public Property IsCustom As Boolean

    ''' <summary>
    ''' Cached type flags read by HasCommandsOfType. They stay False until UpdateHasCommandsOfType
    ''' runs on a non-empty command list.
    ''' </summary>
    Public Property HasIRCommands As Boolean
    Public Property HasSerialCommands As Boolean

#End Region

#Region "Private Members"

    Private _queries As List(Of Query)
    Private _commands As List(Of Command)

    'These are flags to populate from File only once
    Private _hasToPopulateFromFile As Boolean
    ''' <summary>
    ''' The vendor and device names identify the file to load from; they are stored as Object and
    ''' returned through CStr.
    ''' </summary>
    Private _vendorName As Object
    Private _deviceName As Object

    ''' <summary>
    ''' Match keys for SameCommand. List.Find passes only the candidate command, so AddCommands
    ''' stores the sought name, IR flag and reply flag here before each Find; being Shared, these
    ''' three values are common to every Revision.
    ''' </summary>
    Private Shared _testName As String
    Private Shared _testIsIR As Boolean
    Private Shared _testIsReply As Boolean

#End Region

#Region "Constructors"

    ''' <summary>
    ''' Commands starts as an empty list, but Queries stays Nothing until the DriverFile constructor
    ''' or Clone assigns it.
    ''' </summary>
    Sub New()
        Me.CreationDate = New DateTime(2006, 1, 1)
        Me.SerialSettings = New SerialParams
        Me.EthernetSettings = New EthernetProperties
        Me.DeviceType = "Generic"
        Me.ConnectionInterfaces = New ConnectionInterfaces
        Me.Name = ""
        Me.CreationDate = Today
        Me.Commands = New List(Of Command)
    End Sub

    ''' <summary>
    ''' Queries takes the file's list object itself, not a copy, so later additions to this
    ''' revision's queries also appear in Data.Queries. Commands are merged through AddCommands into
    ''' the empty list from New(), so the duplicate handling there applies even within one file.
    ''' </summary>
    Sub New(ByVal Data As DriverFile)
        Me.New()
        If Data.Queries Is Nothing Then
            Me.Queries = New List(Of Query)
        Else
            Me.Queries = Data.Queries
        End If
        Me.Name = Data.Revision
        Me.CreationDate = Data.RevisionDate
        Dim ser As SerialParams = Data.SerParams
        If ser Is Nothing Then ser = New SerialParams
        ' The serial settings are cloned, while EthernetSettings shares the file's object. A
        ' missing settings object falls back to a new default instance.
        Me.SerialSettings = ser.Clone
        Me.EthernetSettings = Data.EthParams
        If Me.EthernetSettings Is Nothing Then Me.EthernetSettings = New EthernetProperties
        Me.DeviceType = Data.DeviceType
        Me.IsKTouch = Data.IsKTouch
        AddCommands(Data)
    End Sub

    ''' <summary>
    ''' Copies into new lists but keeps the same Command and Query objects and shares the settings
    ''' objects, so editing a command through either revision changes both. Reading Me.Commands and
    ''' Me.Queries here may trigger the lazy load on the source. DeviceType, ConnectionInterfaces,
    ''' IsKTouch and IsCustom keep the values New() gives them, and the clone carries the source's
    ''' pending-load flag.
    ''' </summary>
    Function Clone() As Revision
        Dim Rev As Revision = New Revision()
        Rev.Name = Me.Name
        Rev.Commands.AddRange(Me.Commands)
        Rev.CreationDate = Me.CreationDate
        Rev.SerialSettings = Me.SerialSettings
        Rev.EthernetSettings = Me.EthernetSettings
        Rev.DefaultPowerOnCommand = Me.DefaultPowerOnCommand
        Rev.DefaultPowerOffCommand = Me.DefaultPowerOffCommand
        If Me.Queries IsNot Nothing Then
            Rev.Queries = New List(Of Query)
            Rev.Queries.AddRange(Me.Queries)
        End If
        Rev.UpdateHasToPopulateFromFile(Me._hasToPopulateFromFile)
        Return Rev
    End Function

#End Region

    Public Function CompareTo(ByVal obj As Object) As Integer Implements System.IComparable.CompareTo
        If (TypeOf (obj) Is Revision) Then
            Dim objRev As Revision = obj
            ' Negating the date comparison sorts newest first: a later revision compares as
            ' negative against an older one, so List.Sort puts it ahead. Equal dates fall back to
            ' comparing names.
            Dim result As Integer = 0 - Me.CreationDate.CompareTo(objRev.CreationDate)
            If result = 0 Then
                result = Me.Name.CompareTo(objRev.Name)
            End If
            Return result
        Else
            Throw New ArgumentException(("object is not a Revision"))
        End If
    End Function

#Region "Add Methods"

    ''' <summary>
    ''' The name match is case-sensitive. Returns False without adding when the name already exists,
    ''' and True after appending a new Query.
    ''' </summary>
    Public Function AddQuery(ByVal queryname As String) As Boolean
        For Each q As Query In Me.Queries
            If q.QueryName.Equals(queryname) Then
                Return False
            End If
        Next
        Me.Queries.Add(New Query(queryname))
        Return True
    End Function

    Public Sub AddQueries(ByVal Data As DriverFile)
        If Data.Queries Is Nothing Then
            Exit Sub
        End If
        ' GetQuery matches names case-sensitively, so queries named Status and status are kept as
        ' two separate queries.
        For Each fileQuery As Query In Data.Queries
            _testName = fileQuery.QueryName
            Dim existingQuery As Query = GetQuery(_testName)
            If existingQuery Is Nothing Then
                Me.Queries.Add(fileQuery)
            Else
                ' A conflict arises only when the existing query's content differs (SameAs returns
                ' False); identical queries are skipped without any prompt.
                If fileQuery.QueryName.Equals(existingQuery.QueryName) AndAlso (Not fileQuery.SameAs(existingQuery)) Then
                    Console.WriteLine("Duplicate Query name " + fileQuery.QueryName + " In driver " + Me.Name)
                    Dim Match As Boolean = False
                    Dim IsFormAlreadyOpenned As Boolean = True

                    'Check if the Overwrite Mode is set
                    If Drivers.GetOverwriteMode = Drivers.OverwriteMode.OVERWRITE_ALL_YES Then
                        IsFormAlreadyOpenned = False
                        Match = True
                    ElseIf Drivers.GetOverwriteMode = Drivers.OverwriteMode.OVERWRITE_ALL_NO Then
                        IsFormAlreadyOpenned = False
                        Match = False
                    End If

                    If IsFormAlreadyOpenned Then
                        Dim result As Integer
                        ' While Drivers is loading a configuration, no dialog is shown and the
                        ' result counts as YES_ALL. That also stores ALL_YES, so every later
                        ' conflict overwrites until the mode is changed.
                        If Drivers.IsLoadingConfig() Then
                            result = DuplicateCommandDlg.OVERWRITE_YES_ALL
                        Else
                            Dim DupDlg As New DuplicateCommandDlg
                            DupDlg.isQuery = True
                            With DupDlg
                                .SetFileName(Drivers.GetInstance().GetCurrentDriverFileName())
                                .SetVendor(Data.Vendor)
                                .SetDevice(Data.Device)
                                .SetRevision(Data.Revision)
                                .SetCommand(fileQuery.QueryName)
                                result = .ShowDialog()
                            End With
                        End If

                        ' Any dialog result other than the four overwrite codes leaves Match
                        ' False, so the existing query is kept.
                        If (result = DuplicateCommandDlg.OVERWRITE_YES) Then
                            Match = True
                        ElseIf (result = DuplicateCommandDlg.OVERWRITE_YES_ALL) Then
                            Match = True
                            Drivers.SetOverwriteMode(Drivers.OverwriteMode.OVERWRITE_ALL_YES)
                        ElseIf (result = DuplicateCommandDlg.OVERWRITE_NO) Then
                            Match = False
                        ElseIf (result = DuplicateCommandDlg.OVERWRITE_NO_ALL) Then
                            Match = False
                            Drivers.SetOverwriteMode(Drivers.OverwriteMode.OVERWRITE_ALL_NO)
                        End If
                    End If

                    If Match Then
                        existingQuery.CopyFrom(fileQuery)
                    End If
                End If
            End If
        Next
    End Sub

    Public Sub AddCommands(ByVal Data As DriverFile)

        If Data.Commands Is Nothing Then
            Exit Sub
        End If

        ' Each incoming command is matched on name ignoring case, IR flag and serial-reply flag.
        ' For example, an IR command named Power matches an existing IR POWER but not a serial
        ' Power.
        For Each Cmd As Command In Data.Commands
            _testName = Cmd.GetName()
            _testIsIR = Cmd.IsIR()
            _testIsReply = Cmd.IsSerialReply()
            Dim currCommand As Command = Commands.Find(AddressOf SameCommand)

            ' A non-null CommandGroup from the file is copied onto the matched command before any
            ' equality check, so the group changes even when the rest of the command is kept.
            If Not Cmd.CommandGroup Is Nothing And Not currCommand Is Nothing Then
                currCommand.CommandGroup = Cmd.CommandGroup
            End If

            If currCommand Is Nothing Then
                ' An unmatched command is appended as the same object the DriverFile holds.
                Commands.Add(Cmd)
            Else
                ' Equal commands need nothing more; differing ones go through the same
                ' overwrite-mode and dialog decision as queries.
                If Not Cmd.IsCommandsEqual(currCommand) Then
                    Console.WriteLine("Duplicate Command name " + Cmd.GetName() + " In driver " + Me.Name)
                    Dim Match As Boolean = False
                    Dim IsFormAlreadyOpenned As Boolean = True

                    'Check if the Overwrite Mode is set
                    If Drivers.GetOverwriteMode = Drivers.OverwriteMode.OVERWRITE_ALL_YES Then
                        IsFormAlreadyOpenned = False
                        Match = True
                    ElseIf Drivers.GetOverwriteMode = Drivers.OverwriteMode.OVERWRITE_ALL_NO Then
                        IsFormAlreadyOpenned = False
                        Match = False
                    End If

                    If IsFormAlreadyOpenned Then
                        Dim result As Integer
                        If Drivers.IsLoadingConfig() Then
                            result = DuplicateCommandDlg.OVERWRITE_YES_ALL
                        Else
                            Dim DupDlg As New DuplicateCommandDlg
                            DupDlg.isQuery = False
                            With DupDlg
                                .SetFileName(Drivers.GetInstance().GetCurrentDriverFileName())
                                .SetVendor(Data.Vendor)
                                .SetDevice(Data.Device)
                                .SetRevision(Data.Revision)
                                .SetCommand(Cmd.GetName())
                                result = .ShowDialog()
                            End With
                        End If
                        If (result = DuplicateCommandDlg.OVERWRITE_YES) Then
                            Match = True
                        ElseIf (result = DuplicateCommandDlg.OVERWRITE_YES_ALL) Then
                            Match = True
                            Drivers.SetOverwriteMode(Drivers.OverwriteMode.OVERWRITE_ALL_YES)
                        ElseIf (result = DuplicateCommandDlg.OVERWRITE_NO) Then
                            Match = False
                        ElseIf (result = DuplicateCommandDlg.OVERWRITE_NO_ALL) Then
                            Match = False
                            Drivers.SetOverwriteMode(Drivers.OverwriteMode.OVERWRITE_ALL_NO)
                        End If
                    End If

                    If Match Then
                        currCommand.CopyFrom(Cmd)
                    End If
                End If
            End If
        Next
    End Sub

#End Region

#Region "Get/Set Functions"

    Public Sub SetName(ByVal name As String)
        Me.Name = name
    End Sub

    Public Function GetName() As String
        Return Me.Name
    End Function

    ''' <summary>
    ''' Predicate for List.Find; it compares against the shared _test fields set by AddCommands
    ''' rather than against a parameter.
    ''' </summary>
    Public Function SameCommand(ByVal Cmd As Command) As Boolean
        If _testName.ToLower = Cmd.GetName.ToLower AndAlso _testIsIR = Cmd.IsIR() AndAlso _testIsReply = Cmd.IsSerialReply() Then
            Return True
        End If
        Return False
    End Function

    Public Function GetCommands() As List(Of Command)
        Return Me.Commands
    End Function

    Public Function GetIRCommands() As List(Of Command)
        ' Returns a new list, so removing items from it leaves Commands unchanged.
        Dim IRCmd As List(Of Command) = New List(Of Command)
        For Each Cmd As Command In Me.Commands
            If Cmd.IsIR Then
                IRCmd.Add(Cmd)
            End If
        Next
        Return IRCmd
    End Function

    Public Function GetSerialReplyCommands() As List(Of Command)
        Dim SerialCmd As List(Of Command) = New List(Of Command)
        For Each Cmd As Command In Me.Commands
            If Cmd.IsSerialReply Then
                SerialCmd.Add(Cmd)
            End If
        Next
        Return SerialCmd
    End Function

    Public Function GetTableCommands(ByVal table As String, Optional ByVal allcommands As Boolean = False) As List(Of Command)
        Dim Cmds As List(Of Command) = New List(Of Command)
        For Each Cmd As Command In Me.Commands
            ' String.Compare is case-sensitive here, so the table name must match exactly.
            ' Commands whose CommandTableUse is False are included only when allcommands is True.
            If String.Compare(Cmd.CommandTable, table) = 0 And (allcommands Or Cmd.CommandTableUse) Then
                Cmds.Add(Cmd)
            End If
        Next
        Return Cmds
    End Function

    Public Sub RemoveTable(ByVal tablename As String)
        ' Passing True collects every command of the table whatever its CommandTableUse. Removal
        ' runs over this separate list, so Commands is not changed while it is being enumerated.
        Dim Cmds As List(Of Command) = GetTableCommands(tablename, True)
        For Each Cmd As Command In Cmds
            Me.Commands.Remove(Cmd)
        Next
    End Sub

    Public Sub RemoveQuery(ByVal queryname As String)
        For Each q As Query In Me.Queries
            ' Removes only the first query with this exact name. Leaving at once avoids continuing
            ' a For Each over a list that was just modified, which would throw.
            If q.QueryName.Equals(queryname) Then
                Me.Queries.Remove(q)
                Exit Sub
            End If
        Next
    End Sub

    Public Function GetQuery(ByVal queryname As String) As Query
        For Each q As Query In Me.Queries
            If q.QueryName.Equals(queryname) Then
                Return q
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Reads the cached flags, not the command list, so the result reflects the last
    ''' UpdateHasCommandsOfType call.
    ''' </summary>
    Public Function HasCommandsOfType(ByVal typeIR As Boolean, ByVal typeSerial As Boolean) As Boolean
        If typeIR AndAlso HasIRCommands Then
            Return True
        ElseIf typeSerial AndAlso HasSerialCommands Then
            Return True
        End If
        Return False
    End Function

    Public Function GetCommandByName(ByVal name As String, isIr As Boolean, isReply As Boolean,
                                          Optional ByVal isCaseSensetive As Boolean = True) As Command
        For Each command As Command In Me.Commands
            ' Matches on Description, not GetName: exactly by default, or ignoring case when
            ' isCaseSensetive is False.
            If (command.Description = name OrElse (Not isCaseSensetive AndAlso command.Description.ToLower = name.ToLower)) Then
                ' And binds tighter than OrElse. A command qualifies when an IR search finds an IR
                ' command, when a reply search finds a serial-reply command, or when all four
                ' flags are False. So isIr = False with isReply = False returns only a command
                ' that is neither IR nor a serial reply.
                If (isIr And command.IsIR OrElse isReply And command.IsSerialReply) OrElse
                        (Not (isIr Or isReply Or command.IsIR Or command.IsSerialReply)) Then
                    Return command
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Function GetCommandByBytes(ByVal bytes() As Byte) As Command

        Dim ConvertBytes() As Byte = {}
        Dim match As Boolean = False
        For Each ComparedCommand As Command In Commands
            ' ConvertBytes holds the bytes GetBytes produced for this command; commands of a
            ' different length than the input are passed over.
            ComparedCommand.GetBytes(ConvertBytes)
            Dim i As Integer
            If (Not bytes Is Nothing) And (Not ConvertBytes Is Nothing) Then
                If bytes.Length = ConvertBytes.Length Then
                    ' match flags a difference: it turns True on any unequal byte, so Not match
                    ' means every byte agreed and that first command is returned. For example,
                    ' input {1,2} matches a command yielding {1,2} but not one yielding {1,3} or
                    ' {1,2,0}.
                    match = False
                    For i = 0 To bytes.Length - 1
                        If bytes(i) <> ConvertBytes(i) Then
                            match = True
                        End If
                    Next
                    If Not match Then ' if at least one is diff then not the same cmd
                        Return ComparedCommand
                    End If
                End If
            End If
        Next
        Return Nothing

    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Public Sub AddQuery(ByVal currentQuery As Query)
        ' Appends without the duplicate-name check that AddQuery(String) performs.
        Queries.Add(currentQuery)
    End Sub

    Public Sub UpdateHasToPopulateFromFile(ByVal hasToPopulateFromFile As Boolean)
        _hasToPopulateFromFile = hasToPopulateFromFile
    End Sub

    Public Sub SetVendorAndDeviceName(ByVal vendorName As String, deviceName As String)
        ' Recording the names turns on the lazy load, so the next read of an empty Commands or
        ' Queries pulls this revision from its file.
        Me._vendorName = vendorName
        Me._deviceName = deviceName
        _hasToPopulateFromFile = True
    End Sub

    Public Sub UpdateHasCommandsOfType()
        ' Reads _commands directly, so it never triggers a file load; with no commands the flags
        ' keep their previous values. Any command whose GetIR is False counts as serial.
        If _commands IsNot Nothing AndAlso _commands.Count > 0 Then
            HasIRCommands = _commands.Any(Function(x) x.GetIR)
            HasSerialCommands = _commands.Any(Function(x) Not x.GetIR)
        End If
    End Sub

    Public Function GetVendorName() As String
        Return CStr(_vendorName)
    End Function

    Public Function GetDeviceName() As String
        Return CStr(_deviceName)
    End Function

#End Region

    ''' <summary>
    ''' For filter in DM 
    ''' </summary>
    ''' <param name="filterName">Current search (filter) text in driver tree field. 
    ''' Should be lowered before call this function. Appeared highliting text should be always lowered.</param>
    ''' <param name="filterType">A type of current revision's device. Usial driver has only one device type. 
    ''' So the only one condition could be applied: "Search in Device Types" field is empty.</param>
    Public Function IsFilterNameCondition(ByVal filterName As String, ByVal filterType As String) As Boolean
        If filterName Is Nothing Then
            filterName = String.Empty
        End If
        If filterType Is Nothing Then
            filterType = String.Empty
        End If
        ' Name must be non-blank and contain the filter text ignoring case.
        If (Not String.IsNullOrWhiteSpace(Name)) AndAlso Name.ToLower.Contains(filterName.ToLower) Then
            ' AndAlso binds tighter than OrElse. The type test passes when DeviceType and
            ' filterType are both blank, or when DeviceType contains filterType ignoring case. An
            ' empty filterType is contained in any non-blank DeviceType, so Projector passes with
            ' an empty filter.
            If String.IsNullOrWhiteSpace(DeviceType) AndAlso String.IsNullOrWhiteSpace(filterType) OrElse
                DeviceType.ToLower.Contains(filterType.ToLower) Then
                Return True
            End If
        End If
        Return False
    End Function

    Private Sub PopulateRevisionFromFile()
        Try
            ' The flag is cleared before the call so property reads made while populating do not
            ' start another load. Any exception is swallowed, and since the flag is already
            ' cleared no retry follows.
            _hasToPopulateFromFile = False
            Drivers.GetInstance().PopulateRevisionFromFile(CStr(_vendorName), CStr(_deviceName), Me)
        Catch ex As Exception
        End Try
    End Sub

End Class
