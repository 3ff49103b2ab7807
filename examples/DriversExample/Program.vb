' Does the host program's part for the driver library: sets the DriversGlobals callbacks to console
' prompts, loads the catalogue folder given on the command line, imports a driver file, saves, and
' prints the drivers tree.
Module Program
    Private Function Ask(question As String) As String
        Console.Write(question & " ")
        Return Console.ReadLine()
    End Function

    Private Sub PrintNodes(nodes As TreeNodeCollection, indent As String)
        For Each node As TreeNode In nodes
            Console.WriteLine(indent & node.Text)
            PrintNodes(node.Nodes, indent & "  ")
        Next
    End Sub

    Function Main(args As String()) As Integer
        If args.Length < 1 Then
            Console.WriteLine("usage: DriversExample <catalogue folder> [driver file]")
            Return 2
        End If
        DriversGlobals.ShowMessage = Sub(text, title) Console.WriteLine("message: " & text)
        DriversGlobals.ShowMessageDialog = Function(text) Ask(text & " [y/n]") = "y"
        DriversGlobals.GetDialogMessageResult = Function(title, text) Ask(text & " [y/n]") = "y"
        DriversGlobals.ShowInputBoxDialog = Function(title, text, avoid) Ask(title & ":")
        DriversGlobals.GetDuplicateCommandDlgResult =
            Function(d)
                Select Case Ask("Command " & d.Command & " already exists in " & d.Vendor & "\" & d.Device & "\" & d.Revision & ". Overwrite? [y/a(ll)/n/o(none)]")
                    Case "y" : Return DuplicateCommandConstants.OVERWRITE_YES
                    Case "a" : Return DuplicateCommandConstants.OVERWRITE_YES_ALL
                    Case "o" : Return DuplicateCommandConstants.OVERWRITE_NO_ALL
                    Case Else : Return DuplicateCommandConstants.OVERWRITE_NO
                End Select
            End Function

        IO.Directory.CreateDirectory(args(0))
        Drivers.DriversFileName = IO.Path.GetFullPath(args(0)) & "\" & Drivers.CONFIG_DRIVERS
        Dim drv = Drivers.GetInstance()
        If args.Length > 1 Then
            Console.WriteLine(If(drv.AddDriverFromFile(args(1)), "imported " & args(1), "not imported: " & args(1)))
        End If

        Drivers.Save(Drivers.DriversFileName)
        DriverUtl.SerializeConfigDrivers()
        Console.WriteLine("saved " & Drivers.DriversFileName)

        ' The tree shows the drivers that have serial or IR commands, as the saved structure marks them.
        Dim tree As New TreeView()
        Drivers.DriversTreeDlg.IsLatestRevisions = False
        Drivers.DriversTreeDlg.SetTreeView(tree, Nothing, True, DriverLevels.LEVEL_REVISION, True, True)
        PrintNodes(tree.Nodes, "")
        Return 0
    End Function
End Module
