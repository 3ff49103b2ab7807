' Holds one revision of a device driver: its commands, queries, serial and Ethernet settings and
' parameter set, built either empty or from a DriverFile. Queries, Commands and ParamSet load
' lazily: after SetVendorAndDeviceName arms the flag, the first read that finds its collection
' missing or empty calls Drivers.GetInstance().PopulateRevisionFromFile with the stored vendor and
' device names. AddCommands and AddQueries merge incoming items into the existing lists and settle
' conflicting duplicates through the global overwrite mode or a dialog callback. Revisions sort
' newest first, then by name.
Imports KConfigData.DriverParams


Public Class Revision
    Implements IComparable

    ''' <summary>
    ''' Shared, so one handler sees additions on every instance; AddCommands raises it once per
    ''' incoming command, before matching.
    ''' </summary>
    Public Shared Event AddingCommand(sender As Object, e As EventArgs)
    Private _queries As List(Of Query)
    Private _commands As List(Of Command)
    Private _paramSet As DriverParamSet
    ''' <summary>
    ''' Armed by SetVendorAndDeviceName or UpdateHasToPopulateFromFile and cleared by
    ''' PopulateRevisionFromFile before it loads.
    ''' </summary>
    Private _hasToPopulateFromFile As Boolean
    Private _vendorName As String
    Private _deviceName As String

    Public Property Queries As List(Of Query)
        Get
            ' PopulateRevisionFromFile clears the flag, so a revision whose file really has no
            ' queries does not reload on every later read.
            If _hasToPopulateFromFile AndAlso (_queries Is Nothing OrElse _queries.Count = 0) Then
                PopulateRevisionFromFile()
            End If
            Return _queries
        End Get
        Set(value As List(Of Query))
            _queries = value
        End Set
    End Property

    Public Property Commands As List(Of Command)
        Get
            If _hasToPopulateFromFile AndAlso (_commands Is Nothing OrElse _commands.Count = 0) Then
                PopulateRevisionFromFile()
            End If
            Return _commands
        End Get
        Set(value As List(Of Command))
            _commands = value
        End Set
    End Property

    Property Name As String
    ''' <summary>
    ''' Both constructors replace this value, first with Today and then, when loading, with the
    ''' file's revision date.
    ''' </summary>
    Property CreationDate As DateTime = #1/1/2006#
    Property SerialSettings As SerialParams = New SerialParams
    Property EthernetSettings As EthernetProperties = New EthernetProperties

    Property [DefaultPowerOnCommand] As Command
    Property [DefaultPowerOffCommand] As Command


    Property DeviceType As String
    Property ConnectionInterfaces As ConnectionInterfaces 'object holding connecitonn interfaces i.e. SetBite
    Property IsKTouch As Boolean    'property ised as a filter to show only KTouch drivers
    Property IsCustom As Boolean
    Property HasIRCommands As Boolean
    Property HasSerialCommands As Boolean

    Public Property ParamSet As DriverParamSet
        Get
            ' The set counts as empty when it is Nothing, has no list, or its list has zero
            ' entries.
            If _hasToPopulateFromFile AndAlso (_paramSet Is Nothing OrElse _paramSet.DriverParamList Is Nothing OrElse _paramSet.DriverParamList.Count = 0) Then
                PopulateRevisionFromFile()
            End If
            Return _paramSet
        End Get
        Set(value As DriverParamSet)
            _paramSet = value
        End Set
    End Property

    ''' <summary>
    ''' The flag is still False here, so the property reads and writes below never start a file load
    ''' during construction.
    ''' </summary>
    Public Sub New()
        DeviceType = "Generic"
        ConnectionInterfaces = New ConnectionInterfaces()
        Name = ""
        CreationDate = Today
        Commands = New List(Of Command)()
        Queries = New List(Of Query)()
        ParamSet = New DriverParamSet()
    End Sub

    'Constructor to initialize from driver file
    Public Sub New(data As DriverFile)
        ' Runs the plain constructor first so Commands exists before AddCommands calls
        ' Commands.Find on it.
        Me.New()
        If data.Queries Is Nothing Then
            Queries = New List(Of Query)
        Else
            ' The list is assigned, not copied, so this revision and the DriverFile share one List
            ' object.
            Queries = data.Queries
        End If
        Name = data.Revision
        CreationDate = data.RevisionDate
        Dim sp = data.SerParams
        If (sp Is Nothing) Then sp = New SerialParams
        ' Serial settings are cloned, unlike the Ethernet settings below, which are held by
        ' reference.
        SerialSettings = CType(sp.Clone(), SerialParams)

        EthernetSettings = data.EthParams
        If EthernetSettings Is Nothing Then
            EthernetSettings = New EthernetProperties
        End If
        DeviceType = data.DeviceType
        IsKTouch = data.IsKTouch

        ' Commands is empty at this point, so every file command is added; repeats within the same
        ' file go through the duplicate handling.
        AddCommands(data)
        ' Matches on Description; Find returns the first match or Nothing when no command has that
        ' description.
        DefaultPowerOnCommand = Commands.Find(Function(c) c.Description = data.PowerOn)
        DefaultPowerOffCommand = Commands.Find(Function(c) c.Description = data.PowerOff)
        ParamSet = data.ParamSet
    End Sub

    ''' <summary>
    ''' Makes a shallow copy: the lists are new, but they hold the same Command and Query objects,
    ''' and the settings objects are shared. Reading Me.Commands may first start the lazy load on
    ''' this revision.
    ''' </summary>
    Public Function Clone() As Revision
        Dim clonedRevision = New Revision()
        clonedRevision.Name = Name
        clonedRevision.Commands.AddRange(Me.Commands)
        clonedRevision.CreationDate = CreationDate
        clonedRevision.SerialSettings = SerialSettings
        clonedRevision.EthernetSettings = EthernetSettings
        clonedRevision.DeviceType = DeviceType
        clonedRevision.DefaultPowerOnCommand = DefaultPowerOnCommand
        clonedRevision.DefaultPowerOffCommand = DefaultPowerOffCommand
        Try
            If Queries IsNot Nothing Then
                clonedRevision.Queries = New List(Of Query)
                clonedRevision.Queries.AddRange(Queries)
            End If

        Catch ex As Exception

        End Try
        ' The flag is copied last, so the clone's own Commands and Queries getters used above
        ' cannot start a load while copying.
        clonedRevision.UpdateHasToPopulateFromFile(_hasToPopulateFromFile)
        Return clonedRevision
    End Function

    ''' <summary>
    ''' The date comparison is negated to sort newest first: if this revision is older, CompareTo
    ''' gives a negative value, which becomes positive, so it sorts after the newer one. Equal dates
    ''' fall back to a string comparison of names. Any argument that is not a Revision, Nothing
    ''' included, throws.
    ''' </summary>
    Public Function CompareTo(obj As Object) As Integer Implements IComparable.CompareTo
        If TypeOf obj Is Revision Then
            Dim rev As Revision = CType(obj, Revision)
            Dim ret As Integer = CreationDate.CompareTo(rev.CreationDate)
            ret = -ret
            If ret = 0 Then
                ret = Name.CompareTo(rev.Name)
            End If
            Return ret
        End If
        Throw New ArgumentException("object is not a Revision")
    End Function


    ''' <summary>
    ''' Uses exact, case-sensitive name matching; it returns False and adds nothing when the name is
    ''' already present.
    ''' </summary>
    Public Function AddQuery(queryname As String) As Boolean
        For Each q As Query In Queries
            If q.QueryName.Equals(queryname) Then
                Return False
            End If
        Next
        Queries.Add(New Query(queryname))
        Return True
    End Function


    ''' <summary>
    ''' A query with a new name is added as the same object. A query with the same name and
    ''' identical content is skipped. A query with the same name and different content goes through
    ''' the overwrite decision below.
    ''' </summary>
    Public Sub AddQueries(data As DriverFile)
        If data.Queries Is Nothing Then
            Return
        End If

        For Each dataQuery In data.Queries
            ' The name is passed through the shared field that GetQuery receives as its argument.
            _testName = dataQuery.QueryName
            Dim existingQuery = GetQuery(_testName)
            If existingQuery Is Nothing Then
                Queries.Add(dataQuery)
            Else
                If dataQuery.QueryName.Equals(existingQuery.QueryName) Then
                    If dataQuery.SameAs(existingQuery) = False Then
                        System.Console.WriteLine("Duplicate Query name " & dataQuery.QueryName & " In driver " & Name)
                        Dim dialogresult As Integer
                        Dim command_override_as As Boolean
                        Dim do_query As Boolean = False
                        ' Sets the decision rule: mode ALL overwrites without asking, mode NONE
                        ' keeps the existing query, and any other mode asks.
                        command_override_as = True
                        If (Drivers.GetOverwriteMode() = Drivers.OVERWRITE_MODE_ALL) Then
                            command_override_as = False
                            do_query = True
                        ElseIf (Drivers.GetOverwriteMode() = Drivers.OVERWRITE_MODE_NONE) Then
                            command_override_as = False
                            do_query = False
                        End If

                        If (command_override_as) Then
                            ' While a config is loading, the answer is forced to YES_ALL. That
                            ' switches the global mode to ALL, so later duplicates overwrite
                            ' silently.
                            If Drivers.IsLoadingConfig Then
                                dialogresult = KConfigData.DuplicateCommandConstants.OVERWRITE_YES_ALL
                            Else
                                If DriversGlobals.GetDuplicateCommandDlgResult IsNot Nothing Then
                                    Dim data1 As New DuplicateCommandData(True, Drivers.GetInstance().GetCurrentDriverFileName(), data.Vendor, data.Device, data.Revision, dataQuery.QueryName)
                                    Dim result As Integer = DriversGlobals.GetDuplicateCommandDlgResult.Invoke(data1)
                                    ' If the callback is missing or returns zero or less,
                                    ' dialogresult keeps its default of 0.
                                    If result > 0 Then
                                        dialogresult = result
                                    End If
                                End If
                            End If
                            If dialogresult = KConfigData.DuplicateCommandConstants.OVERWRITE_YES Then
                                do_query = True
                            ElseIf dialogresult = KConfigData.DuplicateCommandConstants.OVERWRITE_YES_ALL Then
                                do_query = True
                                Drivers.SetOverwriteMode(Drivers.OVERWRITE_MODE_ALL)
                            ElseIf dialogresult = KConfigData.DuplicateCommandConstants.OVERWRITE_NO Then
                                do_query = False
                            ElseIf dialogresult = KConfigData.DuplicateCommandConstants.OVERWRITE_NO_ALL Then
                                do_query = False
                                Drivers.SetOverwriteMode(Drivers.OVERWRITE_MODE_NONE)
                            End If
                        End If
                        If do_query Then
                            ' Updates the existing query in place rather than replacing it in the
                            ' list.
                            existingQuery.CopyFrom(dataQuery)
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    Public Sub AddCommands(data As DriverFile)
        If (data.Commands Is Nothing) Then
            Return
        End If
        For Each dataCommand In data.Commands
            RaiseEvent AddingCommand(Me, New EventArgs)

            ' The match key goes through Shared fields because List.Find takes a one-argument
            ' predicate; SameCommand reads them back.
            _testName = dataCommand.GetName
            _testIsIR = dataCommand.IsIR
            _testIsReply = dataCommand.IsSerialReply

            Dim existingCommand = Commands.Find(AddressOf SameCommand)
            ' The incoming command group is copied onto a matching command even when the rest of
            ' that command is left unchanged.
            If dataCommand.CommandGroup IsNot Nothing And existingCommand IsNot Nothing Then
                existingCommand.CommandGroup = dataCommand.CommandGroup
            End If

            If (existingCommand Is Nothing) Then
                Commands.Add(dataCommand)
            Else
                ' Commands that match by key and are equal in content are ignored; only differing
                ' ones reach the overwrite decision.
                If (dataCommand.IsCommandsEqual(existingCommand) = False) Then
                    Debug.Print("Duplicate Command name " & dataCommand.GetName & " In driver " & Name)
                    Dim dialogresult As Integer
                    Dim command_override_as As Boolean
                    Dim do_command As Boolean = False
                    command_override_as = True
                    If (Drivers.GetOverwriteMode() = Drivers.OVERWRITE_MODE_ALL) Then
                        command_override_as = False
                        do_command = True
                    ElseIf (Drivers.GetOverwriteMode() = Drivers.OVERWRITE_MODE_NONE) Then
                        command_override_as = False
                        do_command = False
                    End If

                    If (command_override_as) Then
                        ' Same rule as for queries: a config load forces YES_ALL and so sets the
                        ' global mode to ALL.
                        If Drivers.IsLoadingConfig Then
                            dialogresult = KConfigData.DuplicateCommandConstants.OVERWRITE_YES_ALL
                        Else
                            If DriversGlobals.GetDuplicateCommandDlgResult IsNot Nothing Then
                                Dim data1 As New DuplicateCommandData(False, Drivers.GetInstance().GetCurrentDriverFileName(), data.Vendor, data.Device, data.Revision, dataCommand.GetName())
                                Dim result As Integer = DriversGlobals.GetDuplicateCommandDlgResult.Invoke(data1)
                                If result > 0 Then
                                    dialogresult = result
                                End If
                            End If
                        End If
                        If dialogresult = KConfigData.DuplicateCommandConstants.OVERWRITE_YES Then
                            do_command = True
                        ElseIf dialogresult = KConfigData.DuplicateCommandConstants.OVERWRITE_YES_ALL Then
                            do_command = True
                            Drivers.SetOverwriteMode(Drivers.OVERWRITE_MODE_ALL)
                        ElseIf dialogresult = KConfigData.DuplicateCommandConstants.OVERWRITE_NO Then
                            do_command = False
                        ElseIf dialogresult = KConfigData.DuplicateCommandConstants.OVERWRITE_NO_ALL Then
                            do_command = False
                            Drivers.SetOverwriteMode(Drivers.OVERWRITE_MODE_NONE)
                        End If
                    End If
                    If do_command Then
                        ' Copies in place, so references such as DefaultPowerOnCommand that point
                        ' at the existing object see the new content.
                        existingCommand.CopyFrom(dataCommand)
                    End If
                End If
            End If
        Next
    End Sub

    Public Sub SetName(name As String)
        Me.Name = name
    End Sub

    Public Function GetName() As String
        Return Name
    End Function

    ''' <summary>
    ''' Scratch keys shared by all instances, set just before each Find or GetQuery call that
    ''' depends on them.
    ''' </summary>
    Private Shared _testName As String
    Private Shared _testIsIR As Boolean
    Private Shared _testIsReply As Boolean

    ''' <summary>
    ''' A command matches only if its name is equal ignoring case and both its IR flag and its
    ''' serial-reply flag are equal. The same name can therefore exist once as IR, once as reply and
    ''' once as a plain command.
    ''' </summary>
    Public Function SameCommand(Cmd As Command) As Boolean
        If _testName.ToLower = Cmd.GetName.ToLower Then
            If _testIsIR = Cmd.IsIR AndAlso
                        _testIsReply = Cmd.IsSerialReply Then
                Return True
            End If
        End If
        Return False
    End Function

    Public Function GetCommands() As List(Of Command)
        Return Commands
    End Function

    Public Function GetIRCommands() As List(Of Command)
        Dim list = New List(Of Command)

        For Each command In Commands
            If command.IsIR Then
                list.Add(command)
            End If
        Next
        Return list
    End Function


    Public Function GetSerialReplyCommands() As List(Of Command)
        Dim list = New List(Of Command)

        For Each command In Commands
            If command.IsSerialReply Then
                list.Add(command)
            End If
        Next
        Return list
    End Function


    ''' <summary>
    ''' A command is included when its CommandTable compares equal (case-sensitive) and either
    ''' allcommands is True or the command is flagged for table use.
    ''' </summary>
    Public Function GetTableCommands(table As String, Optional allcommands As Boolean = False) As List(Of Command)
        Dim list = New List(Of Command)

        For Each command In Commands
            If String.Compare(command.CommandTable, table) = 0 And (allcommands Or command.CommandTableUse) Then
                list.Add(command)
            End If
        Next
        Return list
    End Function

    Public Sub RemoveTable(tablename As String)
        Dim tlist As List(Of Command)
        ' Passes True so entries not flagged for table use are removed too. It collects them into
        ' a separate list first, because removing from Commands while enumerating it would throw.
        tlist = GetTableCommands(tablename, True)
        For Each cmd In tlist
            Commands.Remove(cmd)
        Next
        Return
    End Sub
    Public Sub RemoveQuery(queryname As String)
        ' Removes only the first match and returns at once, since continuing the For Each after
        ' Remove would throw.
        For Each q In Queries
            If q.QueryName.Equals(queryname) Then
                Queries.Remove(q)
                Return
            End If
        Next
    End Sub
    Public Function GetQuery(queryname As String) As Query
        For Each q In Queries
            If q.QueryName.Equals(queryname) Then
                Return q
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Answers from the cached flags set by UpdateHasCommandsOfType, not from the current Commands
    ''' list.
    ''' </summary>
    Public Function HasCommandsOfType(typeIR As Boolean, typeSerial As Boolean) As Boolean
        If typeIR AndAlso HasIRCommands Then
            Return True
        End If
        If typeSerial AndAlso HasSerialCommands Then
            Return True
        End If
        Return False
    End Function


    ''' <summary>
    ''' A name matches on exact Description, or on lowercase equality when case-insensitive matching
    ''' is requested. For the kind, isIr picks IR commands, isReply picks serial replies, and both
    ''' False picks commands that are neither. Any exception, such as a command with no Description
    ''' during a case-insensitive search, is swallowed and gives Nothing.
    ''' </summary>
    Public Function GetCommandByName(name As String, isIr As Boolean, isReply As Boolean, Optional isCaseSensetive As Boolean = True) As Command

        Try
            For Each command In Commands
                If command.Description = name OrElse (Not isCaseSensetive AndAlso
                     command.Description.ToLower() = name.ToLower()) Then
                    If (isIr And command.IsIR) OrElse (isReply And command.IsSerialReply) OrElse (isIr = False And isReply = False And command.IsIR = False And command.IsSerialReply = False) Then
                        Return command
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Each command's GetBytes is handed tbytes, and the two arrays are compared element by
    ''' element. The first command with equal length and equal bytes is returned; a Nothing input
    ''' matches nothing.
    ''' </summary>
    Public Function GetCommandByBytes(bytes As Byte()) As Command
        Dim tbytes As Byte() = {}
        Dim mismatch As Boolean = False

        For Each command In Commands
            command.GetBytes(tbytes)
            If Not bytes Is Nothing And Not tbytes Is Nothing Then
                If bytes.Length = tbytes.Length Then
                    mismatch = False
                    For i = 0 To bytes.Length - 1
                        If Not bytes(i) = tbytes(i) Then
                            mismatch = True
                        End If
                    Next

                    If Not mismatch Then
                        Return command
                    End If
                End If
            End If
        Next
        Return Nothing
    End Function

    Public Overrides Function ToString() As String
        Return Name
    End Function

    Public Sub AddQuery(currentQuery As Query)
        Queries.Add(currentQuery)
    End Sub

    Public Sub UpdateHasToPopulateFromFile(hasToPopulateFromFile As Boolean)
        _hasToPopulateFromFile = hasToPopulateFromFile
    End Sub

    ''' <summary>
    ''' Stores the names the lazy loader passes to Drivers and arms the load for the next empty
    ''' read.
    ''' </summary>
    Public Sub SetVendorAndDeviceName(vendorName As String, deviceName As String)
        _vendorName = vendorName
        _deviceName = deviceName
        _hasToPopulateFromFile = True
    End Sub

    ''' <summary>
    ''' Reads _commands directly, so no file load is started. Any command that is not IR counts as
    ''' serial. With no commands, both flags keep their previous values.
    ''' </summary>
    Public Sub UpdateHasCommandsOfType()
        If _commands IsNot Nothing AndAlso _commands.Count > 0 Then
            HasIRCommands = _commands.Any(Function(x) x.GetIR())
            HasSerialCommands = _commands.Any(Function(x) Not x.GetIR())
        End If
    End Sub

    Public Function GetVendorName() As String
        Return _vendorName
    End Function

    Public Function GetDeviceName() As String
        Return _deviceName
    End Function

    ''' <summary>
    ''' The name must be non-blank and contain filterName ignoring case, so an empty filterName
    ''' accepts any non-blank name. The type matches when both it and filterType are blank, or when
    ''' DeviceType contains filterType. Example: Name "Rev2", DeviceType "Projector", filter ("rev",
    ''' "proj") gives True; with a blank DeviceType and filterType "proj" it gives False.
    ''' </summary>
    Public Function IsFilterNameCondition(filterName As String, filterType As String) As Boolean
        If filterName Is Nothing Then
            filterName = String.Empty
        End If
        If filterType Is Nothing Then
            filterType = String.Empty
        End If
        If Not String.IsNullOrWhiteSpace(Me.Name) AndAlso Me.Name.ToLower().Contains(filterName.ToLower()) AndAlso (
                        ((String.IsNullOrWhiteSpace(Me.DeviceType)) AndAlso
                        (String.IsNullOrWhiteSpace(filterType))) OrElse
                        (Me.DeviceType IsNot Nothing AndAlso Me.DeviceType.ToLower().Contains(filterType.ToLower()))) Then
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' Clearing the flag before the call keeps property reads made during the load from calling
    ''' this method again. If the load throws, the exception is swallowed and the flag stays off, so
    ''' no retry happens.
    ''' </summary>
    Private Sub PopulateRevisionFromFile()
        Try
            _hasToPopulateFromFile = False
            Drivers.GetInstance().PopulateRevisionFromFile(_vendorName, _deviceName, Me)
        Catch ex As Exception

        End Try
    End Sub
End Class
