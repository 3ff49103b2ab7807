''' <summary>
''' Models one device driver, a class for one named driver command, helpers that rewrite command
''' names, and a structure grouping a driver file's parsed contents. Driver is a plain container:
''' its serial line settings, IR timing values, serial and IR command lists and query list are just
''' stored and returned. DriverCommandNameUtl turns " : " and spaces in command names into
''' underscores and back. It applies the forward rewrite either to a command-group tree, which it
''' then saves, or in place to a vendor/device/revision tree. During that in-place rewrite, a
''' command whose new name collides with another is dropped.
''' </summary>
Public Class Driver
    Private _fileName As String
    Public Property FileName() As String
        Get
            Return _fileName
        End Get
        Set(ByVal value As String)
            _fileName = value
        End Set
    End Property

    ''' <summary>
    ''' The version number is stored as a Double, not a string.
    ''' </summary>
    Private _fileVersion As Double
    Public Property FileVersion() As Double
        Get
            Return _fileVersion
        End Get
        Set(ByVal value As Double)
            _fileVersion = value
        End Set
    End Property


    Private _vendor As String
    Public Property Vendor() As String
        Get
            Return _vendor
        End Get
        Set(ByVal value As String)
            _vendor = value
        End Set
    End Property

    Private _device As String
    Public Property Device() As String
        Get
            Return _device
        End Get
        Set(ByVal value As String)
            _device = value
        End Set
    End Property

    Private _revision As String
    Public Property Revision() As String
        Get
            Return _revision
        End Get
        Set(ByVal value As String)
            _revision = value
        End Set
    End Property

    Private _driverDate As Date
    Public Property DriverDate() As Date
        Get
            Return _driverDate
        End Get
        Set(ByVal value As Date)
            _driverDate = value
        End Set
    End Property

    ''' <summary>
    ''' The four serial settings are typed by enums; until they are assigned, each holds that enum's
    ''' zero value.
    ''' </summary>
    Private _serialBaudRate As SerialBaudRates
    Public Property Serial_BaudRate() As SerialBaudRates
        Get
            Return _serialBaudRate
        End Get
        Set(ByVal value As SerialBaudRates)
            _serialBaudRate = value
        End Set
    End Property

    Private _serialDataBits As SerialDataBits
    Public Property Serial_DataBits() As SerialDataBits
        Get
            Return _serialDataBits
        End Get
        Set(ByVal value As SerialDataBits)
            _serialDataBits = value
        End Set
    End Property

    Private _serialParity As SerialParities
    Public Property Serial_Parity() As SerialParities
        Get
            Return _serialParity
        End Get
        Set(ByVal value As SerialParities)
            _serialParity = value
        End Set
    End Property

    Private _serialStopBits As SerialStopBits
    Public Property Serial_StopBits() As SerialStopBits
        Get
            Return _serialStopBits
        End Get
        Set(ByVal value As SerialStopBits)
            _serialStopBits = value
        End Set
    End Property

    ''' <summary>
    ''' The IR carrier and bit-timing values are stored as plain integers with no range checks, and
    ''' they default to 0.
    ''' </summary>
    Private _irCarrierFrequency As Integer
    Public Property IR_CarrierFrequency() As Integer
        Get
            Return _irCarrierFrequency
        End Get
        Set(ByVal value As Integer)
            _irCarrierFrequency = value
        End Set
    End Property

    Private _irCarrierDutyCycle As Integer
    Public Property IR_CarrierDutyCycle() As Integer
        Get
            Return _irCarrierDutyCycle
        End Get
        Set(ByVal value As Integer)
            _irCarrierDutyCycle = value
        End Set
    End Property

    Private _irTime0L As Integer
    Public Property IR_Time0L() As Integer
        Get
            Return _irTime0L
        End Get
        Set(ByVal value As Integer)
            _irTime0L = value
        End Set
    End Property

    Private _irTime0H As Integer
    Public Property IR_Time0H() As Integer
        Get
            Return _irTime0H
        End Get
        Set(ByVal value As Integer)
            _irTime0H = value
        End Set
    End Property

    Private _irTime1L As Integer
    Public Property IR_Time1L() As Integer
        Get
            Return _irTime1L
        End Get
        Set(ByVal value As Integer)
            _irTime1L = value
        End Set
    End Property

    Private _irTime1H As Integer
    Public Property IR_Time1H() As Integer
        Get
            Return _irTime1H
        End Get
        Set(ByVal value As Integer)
            _irTime1H = value
        End Set
    End Property

    ''' <summary>
    ''' Created up front, so the list is empty rather than Nothing unless the setter assigns
    ''' Nothing.
    ''' </summary>
    Private _serialCommands As New List(Of DriverCommand)
    Public Property SerialCommands() As List(Of DriverCommand)
        Get
            Return _serialCommands
        End Get
        Set(ByVal value As List(Of DriverCommand))
            _serialCommands = value
        End Set
    End Property

    Private _queries As New List(Of Query)
    Public Property Queries() As List(Of Query)
        Get
            Return _queries
        End Get
        Set(ByVal value As List(Of Query))
            _queries = value
        End Set
    End Property

    ''' <summary>
    ''' An auto-property with no initializer, so it is Nothing until it is assigned.
    ''' </summary>
    Public Property ParamSet As KConfigData.DriverParams.DriverParamSet

    ''' <summary>
    ''' Kept separate from SerialCommands even though both lists hold DriverCommand objects.
    ''' </summary>
    Private _irCommands As New List(Of DriverCommand)
    Public Property IRCommands() As List(Of DriverCommand)
        Get
            Return _irCommands
        End Get
        Set(ByVal value As List(Of DriverCommand))
            _irCommands = value
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Example: "V | D | R". A Nothing part becomes empty text, because & treats Nothing as an
        ' empty string.
        Return Vendor & " | " & Device & " | " & Revision
    End Function

End Class

Public Class DriverCommand
    Private _name As String = String.Empty
    Public Property Name() As String
        Get
            Return _name
        End Get
        Set(ByVal value As String)
            _name = value
        End Set
    End Property

    ''' <summary>
    ''' A new command is SERIAL with an empty name and empty data until it is set.
    ''' </summary>
    Private _type As CommandTypes = CommandTypes.SERIAL
    Public Property Type() As CommandTypes
        Get
            Return _type
        End Get
        Set(ByVal value As CommandTypes)
            _type = value
        End Set
    End Property

    Private _data As String = String.Empty
    Public Property Data() As String
        Get
            Return _data
        End Get
        Set(ByVal value As String)
            _data = value
        End Set
    End Property

End Class

''' <summary>
''' Utility class which contains methods for replacing of symbols in command names
''' </summary>
Public Class DriverCommandNameUtl

    ''' <summary>
    ''' Replaces nonvalid symbols in command name.
    ''' </summary>
    ''' <param name="commanName">Orinal command name which  has nonvalid symbols</param>
    ''' <returns> command name without nonvalid symbols</returns>
    ''' <remarks></remarks>
    Public Shared Function ReplacedNonvalidSymbolsInCommanName(ByVal commanName As String) As String
        ' Nothing, empty or whitespace-only input is returned unchanged.
        If Not String.IsNullOrWhiteSpace(commanName) Then
            ' " : " is replaced before single spaces so that the colon and its surrounding spaces
            ' collapse into one underscore. For example, "In : Out" becomes "In_Out" and "Power
            ' On" becomes "Power_On".
            commanName = commanName.Replace(" : ", "_")

            ' This pass runs before spaces are converted, so it only merges "_-_" sequences
            ' already present in the input.
            commanName = commanName.Replace("_-_", "_")
            commanName = commanName.Replace(" ", "_")

        End If
        Return commanName
    End Function

    ''' <summary>
    ''' Replaces symbol which was used as a replacement for  nonvalid symbol in command name.
    ''' </summary>
    ''' <param name="commanName">Command name with replacement symbols</param>
    ''' <returns>Command name without replacement symbols.</returns>
    ''' <remarks></remarks>
    Public Shared Function ReplacedSymbolsInCommanNameBack(ByVal commanName As String) As String
        If Not String.IsNullOrWhiteSpace(commanName) Then
            ' Double underscores are handled before single ones so that "__" is not split into two
            ' spaces. For example, "In__Out" becomes "In : Out" and "Power_On" becomes "Power On".
            commanName = commanName.Replace("__", " : ")

            commanName = commanName.Replace("_", " ")

        End If
        Return commanName
    End Function

    ''' <summary>
    ''' Replaces nonvalid symbol in command names and save xml file with command groups tree 
    ''' </summary>
    ''' <param name="cmdTreeXml">DOM for command group tree xml file.</param>
    ''' <param name="driversTreeFilePath">Path to command group tree xml file.</param>
    ''' <remarks></remarks>
    Public Shared Sub ReplacedNonValidSymbolsInCommanNameAndSave(ByVal cmdTreeXml As CommandsTreeXml, ByVal driversTreeFilePath As String)

        ' Renames every command in the passed tree in place, then writes the whole tree to the
        ' given path, so the caller's object is changed too.
        For Each cmdGroup As CommandsTreeXml.CommandGroup In cmdTreeXml.CommandGroups
            For Each cmd As CommandsTreeXml.CommandId In cmdGroup.Commands
                cmd.Name = ReplacedNonvalidSymbolsInCommanName(cmd.Name)
            Next
        Next

        CommandsTreeXml.CreateXml(driversTreeFilePath, cmdTreeXml)
    End Sub

    ''' <summary>
    ''' Replaces nonvalid symbol in command names.
    ''' </summary>
    ''' <param name="drivers">Drivers tree which has nonvalid symbols in a certain commands.</param>
    ''' <remarks></remarks>
    Public Shared Sub ReplacedNonvalidSymbolsInCommanName(ByVal drivers As DriverManagerModel.KConfig3.Drivers)

        ' A Nothing tree is a no-op.
        If Not drivers Is Nothing Then
            For Each drvVendor As Vendor In drivers.Vendors
                For Each drvDevice As Device In drvVendor.Devices
                    For Each drvRevision As Revision In drvDevice.Revisions


                        ' Walking from the last index down lets RemoveAt drop the current item
                        ' without shifting the items still to be visited. Any exception on one
                        ' command is caught and ignored, and the loop moves to the next index.
                        For indx As Integer = drvRevision.Commands.Count - 1 To 0 Step -1
                            Try
                                Dim oldCmdName As String
                                Dim cmd As Command = drvRevision.Commands(indx)
                                oldCmdName = cmd.GetName
                                oldCmdName = ReplacedNonvalidSymbolsInCommanName(oldCmdName)

                                ' The rename happens before the duplicate check, so the check sees
                                ' the new name.
                                cmd.SetName(oldCmdName)

                                Try

                                    ' The query runs when Count is called, so it counts matching
                                    ' names, including this command, as the list stands after the
                                    ' rename.
                                    Dim query = From x As Command In drvRevision.Commands _
                                                Where x.GetName = oldCmdName

                                    ' Example: for ["Power On", "Power_On"], index 1 keeps its
                                    ' name and sees only itself. Index 0 is then renamed to
                                    ' "Power_On", sees two matches, and is removed, so the later
                                    ' command survives.
                                    If query.Count > 1 Then

                                        drvRevision.Commands.RemoveAt(indx)

                                    End If

                                Catch ex As Exception

                                End Try
                            Catch ex As Exception
                            End Try


                        Next


                    Next
                Next
            Next
        End If
    End Sub


End Class

''' <summary>
''' A structure, so assigning one copies its fields, but the copy's list fields still refer to the
''' same List objects. Those lists are Nothing until assigned.
''' </summary>
Public Structure DriverFile
    Public Vendor As String
    Public Device As String
    Public Revision As String
    Public RevisionDate As Date
    Public DeviceType As String
    Public Commands As List(Of Command)
    Public SerParams As SerialParams
    Public EthParams As EthernetProperties
    Public Queries As List(Of Query)
    Public PowerOn As String
    Public PowerOff As String
    Public Groups As List(Of String)
    Public Property IsKTouch As Boolean
    Public Property ParamSet As KConfigData.DriverParams.DriverParamSet
End Structure
