''' <summary>
''' Holds one device command: a raw byte payload plus the data used to describe, group and send it,
''' such as port, serial parameters, IR and reply flags, a delay, expected response bytes and the
''' driver vendor, device, revision and command names. The class is XML-serializable, with several
''' fields written under shorter element names and isDriverCommand left out. Bytes can come from a
''' constructor, SetBytes or the BytesToString setter. CopyFrom and IsCommandsEqual walk the same
''' field list, so a new field must be added to both to be cloned and compared.
''' </summary>
Public Class Command
    ''' <summary>
    ''' Serialized as the element "Name", so renaming the field keeps existing XML readable but
    ''' changing this attribute does not.
    ''' </summary>
    <Xml.Serialization.XmlElement("Name")> _
    Public Description As String = String.Empty
    Public Port As PortsInfo.PortGroupId
    Public CommandGroup As String
    Public CommandFunction As String
    Public CommandTable As String
    Public CommandTableIndex As Integer
    Public CommandTableLevel As Integer
    Public CommandTableUse As Boolean = True

    <Xml.Serialization.XmlElement("SerParams")> _
    Public SerialParameters As SerialParams
    Public IsIR As Boolean = False
    Public IsSerialReply As Boolean = False
    Public Delay As Double  'in mS
    ''' <summary>
    ''' Reply pattern for this command; CopyFrom and IsCommandsEqual treat it exactly like Bytes.
    ''' </summary>
    Public ResponseBytes As Byte()
    Public IsExistInKdr As Boolean = False

    <Xml.Serialization.XmlElement("drvVendor")> _
    Public DriverVendor As String
    <Xml.Serialization.XmlElement("drvDevice")> _
    Public DriverDevice As String
    <Xml.Serialization.XmlElement("drvRevision")> _
    Public DriverRevision As String
    <Xml.Serialization.XmlElement("drvCommand")> _
    Public DriverCommand As String

    ''' <summary>
    ''' Not written to XML; after deserialization the parameterless constructor leaves it False.
    ''' </summary>
    <Xml.Serialization.XmlIgnore()> _
    Public isDriverCommand As Boolean

    Public Property Bytes As Byte()
    ''' <summary>
    ''' Text view of Bytes in the mixed format of BytesVectorToMix; the getter gives Nothing when
    ''' there is no payload.
    ''' </summary>
    Public Property BytesToString As String
        Get
            If Bytes IsNot Nothing Then
                Return BytesVectorToMix(Bytes)
            Else
                Return Nothing
            End If
        End Get
        Set(value As String)
            ' Parses the text only while there is no payload yet, either Nothing or a zero-length
            ' array, so assigning a string to a command that already has bytes is silently
            ' ignored.
            If Bytes Is Nothing OrElse (Bytes IsNot Nothing AndAlso Bytes.Count = 0) Then
                Bytes = Drivers.MixList2Bytes(value, False, True)
            End If
        End Set
    End Property


    'start  command parameters data
    Public Property DeviceType As String
    Public CommandColor As Integer = 0
    'end  command parameters data
    Public Sub New()
        ' Base constructor; every other overload chains here first, so Description is never
        ' Nothing unless a caller sets it so.
        Description = ""
        isDriverCommand = False
    End Sub
    Public Sub New(ByVal Desc As String)
        MyClass.New()
        Description = Desc
    End Sub
    Public Sub New(ByVal Desc As String, ByVal CmdStr As String)
        MyClass.New(Desc)
        ' Each character becomes one ASCII byte, so "ON" gives the two bytes 79 and 78; characters
        ' outside ASCII become "?".
        Bytes = System.Text.Encoding.ASCII.GetBytes(CmdStr)
    End Sub
    Public Sub New(ByVal Desc As String, ByVal CmdArr As Byte())
        MyClass.New()
        Description = Desc
        ' Keeps the caller's array itself, so later changes to that array show up in this command.
        Bytes = CmdArr
    End Sub
    Public Sub New(ByVal Desc As String, ByVal CmdArr As Byte(), ByVal IR As Boolean, Optional isreply As Boolean = False)
        MyClass.New()
        Description = Desc
        Bytes = CmdArr
        IsIR = IR
        IsSerialReply = isreply
    End Sub
    ''' <summary>
    ''' Clone constructor; a Nothing argument yields a blank command because CopyFrom returns early.
    ''' </summary>
    Public Sub New(ByVal C As Command)
        MyClass.New()
        CopyFrom(C)
    End Sub
    Public Sub CopyFrom(ByVal c As Command)
        If (c Is Nothing) Then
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
        Me.SerialParameters = c.SerialParameters

        Me.IsIR = c.IsIR
        Me.IsSerialReply = c.IsSerialReply
        Me.Delay = c.Delay
        ' Allocates a new array and copies into it so the two commands never share a payload; for
        ' a 3-byte source, CmdArr(2) gives indices 0 to 2.
        If c.Bytes IsNot Nothing Then
            Dim CmdArr(c.Bytes.Length - 1) As Byte
            Me.Bytes = CmdArr
            System.Array.Copy(c.Bytes, Me.Bytes, c.Bytes.Length)
        Else
            Me.Bytes = Nothing
        End If

        ' Same deep copy as Bytes, applied to the expected reply.
        If c.ResponseBytes IsNot Nothing Then
            Dim RsponseCmdArr(c.ResponseBytes.Length - 1) As Byte
            Me.ResponseBytes = RsponseCmdArr
            System.Array.Copy(c.ResponseBytes, Me.ResponseBytes, c.ResponseBytes.Length)
        Else
            Me.ResponseBytes = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Returns True only when every copied field matches; VB string comparison treats Nothing and
    ''' "" as equal, and Delay is compared exactly as a Double.
    ''' </summary>
    Public Function IsCommandsEqual(ByVal cmd As Command) As Boolean
        If cmd Is Nothing OrElse
            Me.Description <> cmd.Description OrElse
            Me.isDriverCommand <> cmd.isDriverCommand OrElse
            Me.DriverVendor <> cmd.DriverVendor OrElse
            Me.DriverDevice <> cmd.DriverDevice OrElse
            Me.DriverRevision <> cmd.DriverRevision OrElse
            Me.DriverCommand <> cmd.DriverCommand OrElse
            Me.CommandColor <> cmd.CommandColor OrElse
            Me.CommandGroup <> cmd.CommandGroup OrElse
            Me.CommandFunction <> cmd.CommandFunction OrElse
            Me.CommandTable <> cmd.CommandTable OrElse
            Me.CommandTableIndex <> cmd.CommandTableIndex OrElse
            Me.CommandTableLevel <> cmd.CommandTableLevel OrElse
            Me.CommandTableUse <> cmd.CommandTableUse OrElse
            Me.Port <> cmd.Port OrElse
            Not IsSerialParametersEqual(Me.SerialParameters, cmd.SerialParameters) OrElse
            Me.IsIR <> cmd.IsIR OrElse
            Me.IsSerialReply <> cmd.IsSerialReply OrElse
            Me.Delay <> cmd.Delay OrElse
            Not IsEqualBytes(Me.Bytes, cmd.Bytes) OrElse
            Not IsEqualBytes(Me.ResponseBytes, cmd.ResponseBytes) Then
            Return False
        End If

        Return True
    End Function
    ''' <summary>
    ''' Two Nothing arrays are equal, but Nothing and an empty array are not; the length check
    ''' rejects unequal sizes before the element-by-element SequenceEqual.
    ''' </summary>
    Private Function IsEqualBytes(ByVal bytes1 As Byte(), ByVal bytes2 As Byte()) As Boolean
        If bytes1 Is Nothing AndAlso bytes2 Is Nothing Then
            Return True
        End If

        If bytes1 Is Nothing AndAlso bytes2 IsNot Nothing OrElse
            bytes1 IsNot Nothing AndAlso bytes2 Is Nothing Then
            Return False
        End If
        If bytes1.Length <> bytes2.Length Then
            Return False
        End If

        Return bytes1.SequenceEqual(bytes2)
    End Function
    ''' <summary>
    ''' Same null rules as IsEqualBytes, then delegates to SerialParams.IsEqual when both are
    ''' present.
    ''' </summary>
    Private Function IsSerialParametersEqual(ByVal serialParameters1 As SerialParams, ByVal serialParameters2 As SerialParams) As Boolean
        If serialParameters1 Is Nothing AndAlso serialParameters2 Is Nothing Then
            Return True
        End If
        If serialParameters1 Is Nothing AndAlso serialParameters2 IsNot Nothing OrElse serialParameters1 IsNot Nothing AndAlso serialParameters2 Is Nothing Then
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
    Public Function GetBytes(ByRef CmdArr As Byte()) As Integer
        ' ERROR CONDITION IF RETURN -1 NO COMMAND SAVE IN BIGBUGGER
        If (Bytes IsNot Nothing) Then
            ' Hands out the stored array itself, not a copy; an empty payload returns 0 rather
            ' than -1.
            CmdArr = Bytes
            Return Bytes.Length
        End If
        CmdArr = Nothing
        Return -1 'no command exist!!!
    End Function
    Public Function GetBytesDisplayAsHex() As String
        Return BytesVectorToHex(Bytes)
    End Function
    Public Function GetBytesDisplayAsDecimal() As String
        Return BytesVectorToDecimal(Bytes)
    End Function
    Public Function GetBytesDisplayAsMix() As String
        Return BytesVectorToMix(Bytes)
    End Function
    ''' <summary>
    ''' Unlike GetBytes, treats a zero-length payload the same as no payload.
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
        Me.DriverVendor = s
    End Sub
    Public Function GetVendor() As String
        Return DriverVendor
    End Function
    Public Sub SetDevice(ByVal s As String)
        Me.DriverDevice = s
    End Sub
    Public Function GetDevice() As String
        Return DriverDevice
    End Function
    Public Sub SetRevision(ByVal s As String)
        Me.DriverRevision = s
    End Sub
    Public Function GetRevision() As String
        Return DriverRevision
    End Function
    Public Sub SetCommand(ByVal s As String)
        Me.DriverCommand = s
    End Sub
    Public Function GetCommand() As String
        Return Me.DriverCommand
    End Function
    ''' <summary>
    ''' The only method here that sets DeviceType; note that the type comes second, before the
    ''' device name.
    ''' </summary>
    Public Sub SetVendorDeviceRevision(ByVal vendorName As String, ByVal type As String, ByVal deviceName As String, ByVal revisionName As String)
        Me.DriverVendor = vendorName
        Me.DeviceType = type
        Me.DriverDevice = deviceName
        Me.DriverRevision = revisionName
    End Sub
    ''' <summary>
    ''' Case-insensitive substring match on the description; a Nothing or empty filter matches every
    ''' command with a non-blank name, and blank names never match. For example, "Power On" with
    ''' filter "pow" gives True.
    ''' </summary>
    Public Function IsFilterNameCondition(ByVal filterName As String) As Boolean
        If filterName Is Nothing Then
            filterName = String.Empty
        End If
        Return Not String.IsNullOrWhiteSpace(Me.GetName()) AndAlso Me.GetName().ToLower().Contains(filterName.ToLower())
    End Function
    Public Overrides Function ToString() As String
        Return Description
    End Function
End Class
