Imports DriverManager
Imports KComm.Connections

Public Class TableQueryEditorTests
    Private Shared Function Revision() As Revision
        ' The vendor is registered on the shared Drivers instance. The revision is then looked up
        ' through a tree node with the same vendor, product and revision names.
        Drivers.GetInstance().AddVendor(Driver("Acme", "P1", "A", "Power On"))
        Return New DriverTreeNode("Acme", "P1", "A").GetRevision()
    End Function

    <Fact>
    Public Sub TableCommandIsCheckedStoredAndLoadsBack()
        Dim file = NewCatalogue()
        Dim rev = Revision()
        Dim table As New DriverTableDetailsManager With {.TableName = "Volume_Level", .CurrentRevision = rev}
        table.DriverTable_Init(New DriverTestCommandManager())
        table.RowsNumber = 3
        Dim rows = table.DriverTableItemList
        ' Each row's syntax is checked as soon as CommandData is set. "0xZZ" is not a hex byte, so
        ' only row 1 is in Error.
        rows(0).CommandData = """VOL 0"",0x0D"
        rows(1).CommandData = """VOL 5"",0xZZ"
        rows(2).CommandData = """VOL 9"",0x0D"
        Assert.Equal({CommandSyntaxState.Valid, CommandSyntaxState.Error, CommandSyntaxState.Valid}, rows.Select(Function(r) r.CommandSyntaxCurrentState).ToArray())
        ' One invalid row makes ApplyCommand store none of the rows, as the empty lookup below
        ' shows.
        table.ApplyCommand()
        Assert.Equal({"Table Items Error Table Item is not Valid"}, Messages)
        Assert.Empty(rev.GetTableCommands("Volume_Level", True))

        rows(1).CommandData = """VOL 5"",0x0D"
        ' Only row 1 gets a level here. The loaded levels come out as 0, 2, 2.
        rows(1).Level = 2
        table.ApplyCommand()
        SaveAndLoad(file)
        Dim loaded = New DriverTreeNode("Acme", "P1", "A").GetRevision().GetTableCommands("Volume_Level", True)
        ' Stored commands are named after the table plus the row index.
        Assert.Equal({"Volume_Level_0", "Volume_Level_1", "Volume_Level_2"}, loaded.Select(Function(c) c.GetName()))
        ' The quoted text becomes its ASCII bytes, and 0x0D becomes a carriage return.
        Assert.Equal("VOL 5" & vbCr, System.Text.Encoding.ASCII.GetString(loaded(1).Bytes))
        Assert.Equal({0, 2, 2}, loaded.Select(Function(c) c.CommandTableLevel))
    End Sub

    <Fact>
    Public Sub QuerySyntaxStatesAndDriverFileText()
        Dim file = NewCatalogue()
        Dim rev = Revision()
        Dim query As New Query("Power_Status")
        Dim editor As New DriverQueryDetailsManager With {.CurrentQuery = query}
        editor.QueryDetails_Init(New DriverTestCommandManager(), rev)
        ' The three syntax states are traced in turn: a bad hex byte gives SYNTAX_ERROR, empty
        ' text gives SYNTAX_NONE, and a valid command gives SYNTAX_OK.
        editor.CommandSyntax = """PWR?"",0xZZ"
        Assert.Equal(CommandSyntaxState.SYNTAX_ERROR, editor.CommandSyntaxCurrentState)
        editor.CommandSyntax = String.Empty
        Assert.Equal(CommandSyntaxState.SYNTAX_NONE, editor.CommandSyntaxCurrentState)
        editor.CommandSyntax = """PWR?"",0x0D"
        Assert.Equal(CommandSyntaxState.SYNTAX_OK, editor.CommandSyntaxCurrentState)
        ' The format, stop-field and operator lists are indexed by the enum values.
        editor.SelectedAnswFormat = editor.AnswFormatList(AnswerFormat.NUMBER_AS_TEXT)
        editor.IsParseReply = True
        editor.BeginValue = 5
        editor.SelectedStopField = editor.StopFieldList(StopField.END_OF_RES)
        editor.DriverQueryItemList(0).ResultName = "On"
        editor.DriverQueryItemList(0).OperatorStatus = editor.OperatorList(ResultOperator.GREATER_THAN)
        editor.DriverQueryItemList(0).CommandData = "0"
        ' Apply is refused while QueryReply is empty, and the query is not added to the revision.
        editor.Apply()
        Assert.Equal({"Query Reply Syntax cannot be Empty."}, Messages)
        Assert.Null(rev.GetQuery("Power_Status"))
        editor.QueryReply = """POWER="""
        editor.Apply()
        ' Once a reply is set, Apply registers the same Query instance under its name.
        Assert.Same(query, rev.GetQuery("Power_Status"))
        Dim drvFile = Path.Combine(Path.GetDirectoryName(file), "acme.drv")
        Assert.True(Drivers.GetInstance().WriteDriverFile(drvFile, "Acme", "P1", rev, Nothing))
        ' The driver file is written through Encryption, so it is read back through
        ' Encryption.LoadFile before its text is checked.
        Dim text = New StreamReader(Encryption.LoadFile(drvFile)).ReadToEnd()
        Assert.Equal("4,""E"",0x00,""A"",""B"",""H""", QueryDetails.GenerateQueryString(query.QueryFormat))
        Assert.Contains("QueryCommand=""PWR?"",0x0D;", text)
        Assert.Contains("QueryFormat=" & QueryDetails.GenerateQueryString(query.QueryFormat) & ";", text)
        Assert.Contains(QueryDetails.GetExpectedResultDRVString(query, query.QueryExceptedResult).TrimEnd(), text)

        ' A driver file whose query has both alerts keeps both, each with its own severity.
        Dim plain = Path.Combine(Path.GetDirectoryName(file), "alerts.drv")
        ' The alert lines are inserted before QueryWaitTimeInterval, and the edited text is saved
        ' with a plain WriteAllText.
        System.IO.File.WriteAllText(plain, text.Replace("QueryWaitTimeInterval=", "WARNING=90;" & vbCrLf & "CRITICAL=100;" & vbCrLf & "QueryWaitTimeInterval="))
        ' Clearing the vendors means the revision looked up afterwards can only come from the
        ' loaded file.
        Drivers.GetInstance().Vendors.Clear()
        Assert.True(Drivers.GetInstance().AddDriverFromFile(plain))
        ' The alerts come back in file order, each keeping its own severity and value.
        Assert.Equal({"WARNING 90", "CRITICAL 100"}, New DriverTreeNode("Acme", "P1", "A").GetRevision().Queries.Single().Alerts.Select(Function(a) a._sevirity.ToString() & " " & a._value))
    End Sub

    <Fact>
    Public Sub TestPanelSendsTheCommandToTheDevice()
        NewCatalogue()
        Dim rev = Revision()
        Dim device As New DeviceStandIn.Device()
        Dim test As New DriverTestCommandManager()
        Dim offered As New List(Of Connection)
        ' Each ConnectionChanged event is recorded, including a Nothing connection.
        AddHandler test.ConnectionChanged, Sub(c) offered.Add(c)
        Try
            ' No link and none chosen: nothing is sent.
            DriverViewUtl.GetConnectionDialog = Function(current) Nothing
            Dim table As New DriverTableDetailsManager With {.TableName = "Volume_Level", .CurrentRevision = rev}
            table.DriverTable_Init(test)
            table.RowsNumber = 2
            table.DriverTableItemList(1).CommandData = """VOL 7"",0x0D"
            table.SelectedDriverTableItem = table.DriverTableItemList(1)
            ' Selecting a table row makes the test panel visible.
            Assert.True(test.IsVisible)
            test.SendCommand()
            Assert.Null(test.Response)
            ' The send with no link raised ConnectionChanged once, with Nothing.
            Assert.Equal({CType(Nothing, Connection)}, offered)

            ' The connection dialog makes a link to the device; the table row and a query are sent.
            DriverViewUtl.GetConnectionDialog = Function(current) New ConnectionTCP(New Net.IPEndPoint(Net.IPAddress.Loopback, device.Port))
            test.SendCommand()
            Assert.Equal("""OK"",0x0D,0x0A", test.Response)
            Dim query As New DriverQueryDetailsManager With {.CurrentQuery = New Query("Volume")}
            query.QueryDetails_Init(test, rev)
            query.CommandSyntax = """VOL?"",0x0D"
            ' The query editor shares the same test panel, so this send uses the open link.
            test.SendCommand()
            Assert.Equal("""VOL=7"",0x0D,0x0A", test.Response)
            Assert.Equal({"VOL 7", "VOL?"}, device.Received)
            ' Only two connection events occur in total, so the third send raised no new
            ' ConnectionChanged.
            Assert.Equal(2, offered.Count)
        Finally
            ' The link is closed only if one was made.
            test.CurrentConnection?.Disconnect()
            device.Stop()
            ' GetConnectionDialog is a shared hook, so it is reset so that later tests do not
            ' inherit this stub.
            DriverViewUtl.GetConnectionDialog = Nothing
        End Try
    End Sub
End Class
