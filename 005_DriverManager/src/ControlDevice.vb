' Represents one control device described by a DeviceXml document and answers questions about what
' it can do. An instance is filled either from a DeviceXml already in memory or by deserializing a
' file path. Both constructors copy the model, ports, panels and feature flags into private fields
' and keep the source DeviceXml. The read-only properties work their answers out from those fields
' on each call: port questions match port names against PortTypeName, and keypad, LED, knob and
' label questions use the panel whose type is FrontPanel. The shared CreateXml method writes a
' DeviceXml back to disk.
Imports System.IO
Imports System.Xml.Serialization

Public Class ControlDevice
    Dim _fileName As String = String.Empty
    ''' <summary>
    ''' Port names indexed by the numeric value of a PortsInfo.PortType, so an enum value outside 0
    ''' to 6 throws IndexOutOfRangeException wherever it is used as an index. The field is public
    ''' and can be replaced, which is why HasADIO checks its length.
    ''' </summary>
    Public PortTypeName() As String = {"Unknown", "IR", "RS232", "RS485", "Relay", "Ethernet", "ADIO"}
    ''' <summary>
    ''' These defaults only last when the parameterless constructor is used; the other two
    ''' constructors overwrite every one of them from the XML.
    ''' </summary>
    Dim _protocol As DeviceProtocol = DeviceProtocol.KScript
    Dim _hasAdvancedFeatures As Boolean = True
    Dim _hasKnetFunc As Boolean = True
    Dim _hasScheduling As Boolean = True
    Dim _hasActionLimit As Boolean = False
    Dim _noBlink As Boolean = False
    Dim _deviceXml As DeviceXml

    ''' <summary>
    ''' returns the xml of the control device
    ''' </summary>
    ''' <remarks></remarks>
    Public Property DeviceXml As DeviceXml
        Get
            Return _deviceXml
        End Get
        Set(ByVal value As DeviceXml)
            _deviceXml = value
        End Set
    End Property

    ''' <summary>
    ''' ports defined in cdc file save format
    ''' </summary>
    ''' <remarks></remarks>
    <XmlElement("CDPorts")> Public Property Ports As DeviceXml.Port()
        Get
            Return _ports
        End Get
        Set(ByVal value As DeviceXml.Port())
            _ports = value
        End Set
    End Property

    Dim _model As String
    Dim _icon As String
    Dim _portsImage As String
    Dim _ports() As DeviceXml.Port
    Dim _panels() As DeviceXml.Panel
    Dim _slaveType As DeviceSlaveType

    ''' <summary>
    ''' The device file name
    ''' </summary>
    ''' <remarks></remarks>
    Public Property FileName As String
        Get
            Return _fileName
        End Get
        Set(ByVal value As String)
            _fileName = value
        End Set
    End Property

    Public Property SlaveType As DeviceSlaveType
        Get
            Return _slaveType
        End Get
        Set(ByVal value As DeviceSlaveType)
            _slaveType = value
        End Set
    End Property
    Public Property Protocol As DeviceProtocol
        Get
            Return _protocol
        End Get
        Set(ByVal value As DeviceProtocol)
            _protocol = value
        End Set
    End Property
    Public Property Panels As DeviceXml.Panel()
        Get
            Return _panels
        End Get
        Set(ByVal value() As DeviceXml.Panel)
            _panels = value
        End Set
    End Property
    ''' <summary>
    ''' Returns the first panel whose PanelType is exactly "FrontPanel" (case-sensitive), or Nothing
    ''' when there are no panels or none match. Every keypad, LED, knob and label property below
    ''' calls this, so each access scans the panel array again.
    ''' </summary>
    Public ReadOnly Property FrontPanel As DeviceXml.Panel
        Get
            If _panels Is Nothing Then
                Return Nothing
            End If

            For Each m In _panels
                If m.PanelType.Equals("FrontPanel") Then
                    Return m
                End If
            Next

            Return Nothing
        End Get
    End Property
    ''' <summary>
    ''' Same lookup as FrontPanel but for the panel typed "PowerAmp"; HasPowerAmp is true only when
    ''' this finds one.
    ''' </summary>
    Public ReadOnly Property PowerAmp As DeviceXml.Panel
        Get
            If _panels Is Nothing Then
                Return Nothing
            End If

            For Each m In _panels
                If m.PanelType.Equals("PowerAmp") Then
                    Return m
                End If
            Next
            Return Nothing
        End Get
    End Property

    Public ReadOnly Property HasPowerAmp As Boolean
        Get
            Return PowerAmp IsNot Nothing
        End Get
    End Property

    Dim _hasExternalRAM As Boolean
    Public Property HasExternalRAM As Boolean
        Get
            Return _hasExternalRAM
        End Get
        Set(ByVal value As Boolean)
            _hasExternalRAM = value
        End Set
    End Property

    Dim _hasIRIn As Boolean
    Public Property HasIRIn As Boolean
        Get
            Return _hasIRIn
        End Get
        Set(ByVal value As Boolean)
            _hasIRIn = value
        End Set
    End Property

    Dim _numIRIn As Integer
    Public Property NumIRIn As Integer
        Get
            Return _numIRIn
        End Get
        Set(ByVal value As Integer)
            _numIRIn = value
        End Set
    End Property

    Dim _numEDID As Integer
    Public Property NumEDID As Integer
        Get
            Return _numEDID
        End Get
        Set(ByVal value As Integer)
            _numEDID = value
        End Set
    End Property


    Public Property HasAdvancedFeatures As Boolean
        Get
            Return _hasAdvancedFeatures
        End Get
        Set(ByVal value As Boolean)
            _hasAdvancedFeatures = value
        End Set
    End Property
    Public Property HasKnetFunc As Boolean
        Get
            Return _hasKnetFunc
        End Get
        Set(ByVal value As Boolean)
            _hasKnetFunc = value
        End Set
    End Property
    Public Property HasScheduling As Boolean
        Get
            Return _hasScheduling
        End Get
        Set(ByVal value As Boolean)
            _hasScheduling = value
        End Set
    End Property
    Public Property HasActionLimit As Boolean
        Get
            Return _hasActionLimit
        End Get
        Set(ByVal value As Boolean)
            _hasActionLimit = value
        End Set
    End Property
    Public Property NoBlink As Boolean
        Get
            Return _noBlink
        End Get
        Set(ByVal value As Boolean)
            _noBlink = value
        End Set
    End Property

    Public Property Model As String
        Get
            Return _model
        End Get
        Set(ByVal value As String)
            _model = value
        End Set
    End Property
    Public Property Icon As String
        Get
            Return _icon
        End Get
        Set(ByVal value As String)
            _icon = value
        End Set
    End Property
    Public Property PortsImage As String
        Get
            Return _portsImage
        End Get
        Set(ByVal value As String)
            _portsImage = value
        End Set
    End Property
    Public ReadOnly Property IsSlave As Boolean
        Get
            ' SlaveAndControl counts as both slave and controller. Unknown and ControlOnlyNoSlave
            ' are never slaves, and IRInSlave and VirtualDevice are never controllers.
            Return _slaveType = DeviceSlaveType.SlaveOnly Or _
                _slaveType = DeviceSlaveType.SlaveAndControl Or _
                _slaveType = DeviceSlaveType.IRInSlave Or _
                _slaveType = DeviceSlaveType.VirtualDevice
        End Get
    End Property

    Public ReadOnly Property IsController As Boolean
        Get
            Return _slaveType = DeviceSlaveType.ControlOnly Or _
                _slaveType = DeviceSlaveType.SlaveAndControl Or _
                _slaveType = DeviceSlaveType.ControlOnlyNoSlave
        End Get
    End Property

    ''' <summary>
    ''' Default property, so device(pt) counts the ports named PortTypeName(pt). For example, ports
    ''' named "IR", "IR", "RS232" give 2 for the type whose value indexes "IR" and 0 for one with no
    ''' matching port.
    ''' </summary>
    Default Public ReadOnly Property PortCountByType(ByVal pt As PortsInfo.PortType) As Integer
        Get
            Dim cnt = 0

            If _ports Is Nothing Then Return 0

            For Each p In _ports
                If p.Name = PortTypeName(pt) Then
                    cnt += 1
                End If
            Next
            Return cnt
        End Get
    End Property

    Public ReadOnly Property HasEthernet As Boolean
        Get
            ' The loop keeps going after a match; the result is true if any port is named
            ' "Ethernet".
            Dim i = False
            If _ports Is Nothing Then Return i

            For Each p In _ports
                If p.Name = PortTypeName(PortsInfo.PortType.Ethernet) Then
                    i = True
                End If
            Next
            Return i
        End Get
    End Property

    Public ReadOnly Property HasADIO As Boolean
        Get
            ' Guards the ADIO index so a shorter replacement PortTypeName array gives False
            ' instead of an index exception.
            If PortTypeName.Length < 7 Then Return False

            Dim i = False
            If _ports Is Nothing Then Return i

            For Each p In _ports
                If p.Name = PortTypeName(PortsInfo.PortType.ADIO) Then
                    i = True
                End If
            Next
            Return i
        End Get
    End Property

    Public ReadOnly Property HasVisibleFrontPanel As Boolean
        Get
            If FrontPanel Is Nothing Then Return False

            Return True
        End Get
    End Property

    ''' <summary>
    ''' Counts every front-panel button, configurable or not. Zero when there is no front panel or
    ''' it has no button array.
    ''' </summary>
    Public ReadOnly Property KeypadButtonsCount As Integer
        Get
            If FrontPanel Is Nothing Then Return 0

            If FrontPanel.Buttons Is Nothing Then Return 0

            Return FrontPanel.Buttons.Length
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any front-panel button is configurable; an empty button array gives False.
    ''' </summary>
    Public ReadOnly Property KeypadActive As Boolean
        Get
            If FrontPanel Is Nothing Then Return False

            If FrontPanel.Buttons Is Nothing Then Return False
            Dim active As Boolean = False
            For Each btn In FrontPanel.Buttons
                If btn.Configurable Then
                    Return True
                End If
            Next
            Return active
        End Get
    End Property

    ''' <summary>
    ''' Only the first LED is examined: the result is true when that LED's ParentType is "Knob",
    ''' whatever the other LEDs are.
    ''' </summary>
    Public ReadOnly Property HasLeds As Boolean
        Get
            If FrontPanel Is Nothing Then Return False

            If FrontPanel.Leds Is Nothing Then Return False

            If FrontPanel.Leds.Length > 0 Then
                If FrontPanel.Leds(0).ParentType = "Knob" Then Return True
            End If

            Return False
        End Get
    End Property

    Public ReadOnly Property KeypadLightActive As Boolean
        Get
            ' Lighting only counts on an active keypad. After that, any button whose RGBEn is
            ' FiveColors, NoColor or FullRGB is enough; NoLight and Unknown never qualify.
            If Not KeypadActive Then Return False

            If FrontPanel Is Nothing Then Return False

            If FrontPanel.Buttons Is Nothing Then Return False
            Dim active As Boolean = False
            For Each btn In FrontPanel.Buttons
                If btn.RGBEn = DeviceRGBType.FiveColors Or btn.RGBEn = DeviceRGBType.NoColor Or btn.RGBEn = DeviceRGBType.FullRGB Then
                    Return True
                End If
            Next
            Return active
        End Get
    End Property
    Public ReadOnly Property HasSwitcher As Boolean
        Get
            ' True if any front-panel button is marked as a switcher.
            If FrontPanel Is Nothing Then Return False

            If FrontPanel.Buttons Is Nothing Then Return False
            Dim active As Boolean = False
            For Each btn In FrontPanel.Buttons
                If btn.Switcher Then
                    Return True
                End If
            Next
            Return active
        End Get
    End Property

    Public ReadOnly Property LabelsCount As Integer
        Get
            If FrontPanel Is Nothing Then Return 0

            If FrontPanel.Labels Is Nothing Then Return 0

            Return FrontPanel.Labels.Length
        End Get
    End Property
    Public ReadOnly Property VolumeKnobsCount As Integer
        Get
            If FrontPanel Is Nothing Then Return 0

            If FrontPanel.Knobs Is Nothing Then Return 0

            Return FrontPanel.Knobs.Length
        End Get
    End Property
    Public ReadOnly Property LedsCount As Integer
        Get
            If FrontPanel Is Nothing Then Return 0

            If FrontPanel.Leds Is Nothing Then Return 0

            Return FrontPanel.Leds.Length
        End Get
    End Property


    Public Overrides Function ToString() As String
        ' Returns Nothing when the instance was built with the parameterless constructor and Model
        ' was never set.
        Return _model
    End Function

    Public Enum DeviceGroupLabelsType
        Unknown
        Plain
        Backlit
        Lcd
    End Enum

    Public Enum DeviceSlaveType
        Unknown
        SlaveOnly
        ControlOnly
        SlaveAndControl
        ControlOnlyNoSlave
        IRInSlave
        VirtualDevice
    End Enum
    Public Enum ControlLock
        Unlocked
        KLock
        IRuleLock
    End Enum
    Public Enum DeviceVolumeKnobType
        Unknown
        None
        Analog
        Digital
    End Enum
    Public Enum DeviceProtocol
        KScript
        KMacro
        Unknown
    End Enum
    Public Enum DeviceRGBType
        Unknown
        FullRGB
        NoLight
        NoColor
        FiveColors
    End Enum

    Public Sub New()
    End Sub
    ''' <summary>
    ''' Copies the values out of an already-loaded DeviceXml. Unlike the file constructor, it leaves
    ''' FileName empty and PortsImage unset.
    ''' </summary>
    Public Sub New(ByVal xml As DeviceXml)
        _model = xml.Model
        _ports = xml.Ports
        _panels = xml.Panels
        ' The integer is cast straight to the enum, so a number with no matching member is kept as
        ' that raw value. IsSlave and IsController then both report False.
        _slaveType = CType(xml.MasterSlaveType, DeviceSlaveType)
        _icon = xml.IconFileName
        _protocol = CType(xml.Protocol, DeviceProtocol)
        ' HasIRIn in the XML is a count: for example, 2 sets HasIRIn to True and NumIRIn to 2, and
        ' 0 sets HasIRIn to False and NumIRIn to 0.
        _hasIRIn = xml.HasIRIn <> 0
        _hasExternalRAM = xml.HasExternalRAM
        _numIRIn = xml.HasIRIn
        _numEDID = xml.EdidPorts
        _hasAdvancedFeatures = xml.HasAdvancedFeatures
        _hasKnetFunc = xml.HasKnetFunc
        _hasScheduling = xml.HasScheduling
        _hasActionLimit = xml.HasActionLimit
        _noBlink = xml.NoBlink

        _deviceXml = xml

    End Sub
    ''' <summary>
    ''' Loads the device description from an XML file at the given path, then fills the same fields
    ''' as the DeviceXml constructor, plus PortsImage.
    ''' </summary>
    Public Sub New(ByVal filename As String)
        ' Keeps only the part after the last backslash, so "C:\drivers\abc.cdc" becomes "abc.cdc".
        ' A path with no backslash gives -1 + 1 = 0 and the whole string is kept.
        _fileName = filename.Substring(filename.LastIndexOf("\") + 1)
        Dim mySerializer As XmlSerializer = _
               New XmlSerializer(GetType(DeviceXml))
        ' To read the file, create a FileStream.
        Dim myFileStream As FileStream = _
           New FileStream(filename, FileMode.Open)
        ' Call the Deserialize method and cast to the object type.
        Dim dvs As DeviceXml
        ' Finally closes the stream even when the XML does not match DeviceXml. The
        ' deserialization exception still propagates, so no half-filled object is returned.
        Try
            dvs = (CType(mySerializer.Deserialize _
               (myFileStream), DeviceXml))
        Finally
            myFileStream.Close()
        End Try
        _deviceXml = dvs
        _model = dvs.Model
        _ports = dvs.Ports
        _panels = dvs.Panels

        _slaveType = CType(dvs.MasterSlaveType, DeviceSlaveType)
        _icon = dvs.IconFileName
        _protocol = CType(dvs.Protocol, DeviceProtocol)
        _portsImage = dvs.PortsImageFileName

        _hasExternalRAM = dvs.HasExternalRAM
        ' The count-to-flag rule here is the same as in the DeviceXml constructor: HasIRIn is True
        ' for any nonzero count.
        _hasIRIn = dvs.HasIRIn <> 0
        _numIRIn = dvs.HasIRIn
        _numEDID = dvs.EdidPorts
        _hasAdvancedFeatures = dvs.HasAdvancedFeatures
        _hasKnetFunc = dvs.HasKnetFunc
        _hasActionLimit = dvs.HasActionLimit
        _hasScheduling = dvs.HasScheduling
        _noBlink = dvs.NoBlink

        myFileStream.Close()

    End Sub

    ''' <summary>
    ''' Writes a DeviceXml to the given path, creating or overwriting the file.
    ''' </summary>
    Public Shared Sub CreateXml(ByVal filename As String, ByVal xml As DeviceXml)

        Dim mySerializer As XmlSerializer = _
               New XmlSerializer(GetType(DeviceXml))
        ' The document is built completely in memory first. If serialization throws, the write
        ' below is never reached and any existing file stays as it was.
        Dim ms As New MemoryStream
        Dim sw As New StreamWriter(ms)
        mySerializer.Serialize(sw, xml)
        ' WriteAllBytes replaces the whole file with the buffered bytes in one call.
        File.WriteAllBytes(filename, ms.ToArray)

        sw.Close()

    End Sub

End Class
