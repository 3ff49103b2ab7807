' Builds small driver catalogues in temporary folders, as the program that uses the library would.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Module Catalogue
    Public Messages As New List(Of String)

    ''' <summary>A fresh catalogue file name in a new temporary folder (backslash before the name, as the model expects).</summary>
    Function NewCatalogue() As String
        Dim dir = Path.Combine(Path.GetTempPath(), "kcfg-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Messages.Clear()
        DriversGlobals.ShowMessage = Sub(first, second) Messages.Add(String.Join(" ", {first, second}.Where(Function(t) Not String.IsNullOrEmpty(t))))
        Drivers.DriversFileName = dir & "\" & Drivers.CONFIG_DRIVERS
        Drivers.SetOverwriteMode(Drivers.OVERWRITE_MODE_NA)
        Drivers.LoadDefault()
        Drivers.GetInstance().Vendors.Clear()
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, Drivers.DRIVERS_TREE), Path.Combine(dir, Drivers.DRIVERS_TREE))
        Return Drivers.DriversFileName
    End Function

    ''' <summary>Saves the catalogue and loads it back through its folder, as the program does on its next start.</summary>
    Sub SaveAndLoad(file As String)
        Drivers.Save(file)
        Directory.Delete(DriverUtl.GetConfigDriversDir(), True)
        Drivers.LoadDefault()
    End Sub

    Function Driver(vendor As String, device As String, revision As String, ParamArray commands As String()) As DriverFile
        Dim d As New DriverFile With {.Vendor = vendor, .Device = device, .Revision = revision, .RevisionDate = New Date(2024, 5, 1),
            .DeviceType = "Projector", .Commands = New List(Of Command), .Queries = New List(Of Query)}
        For Each c In commands
            d.Commands.Add(New Command(c, System.Text.Encoding.ASCII.GetBytes(c.ToUpper() & vbCr)))
        Next
        Return d
    End Function

    ''' <summary>The item at the path of names in a tree of DriverData.</summary>
    Function Find(items As List(Of DriverData), ParamArray path As String()) As DriverData
        Dim found As DriverData = Nothing
        For Each name In path
            found = items.First(Function(d) d.Name = name)
            items = found.Children
        Next
        Return found
    End Function

    Function ChildNames(item As DriverData) As String
        Return String.Join(",", item.Children.Select(Function(d) d.Name))
    End Function

    Function Names(drv As Drivers) As String
        Return String.Join(";", drv.GetSortedVendors().SelectMany(Function(v) v.Devices.SelectMany(Function(d) d.Revisions.OrderBy(Function(r) r.Name).Select(
            Function(r) v.Name & "/" & d.Name & "/" & r.Name & ":" & String.Join(",", r.Commands.Select(Function(c) c.GetName()))))))
    End Function
End Module
