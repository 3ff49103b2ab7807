' A model class of the editor's control library, bound by the driver details view (not part of this code base).
Namespace Global.WpfKConfigControls.DriverDetailsAndSettings.Model

    ''' <summary>
    ''' The revision's details and its serial and Ethernet settings, with the choices offered for each.
    ''' </summary>
    Public Class DriverDetailsAndSettingsModel
        ''' <summary>
        ''' Each of these events is raised by the setter of the property with the matching name. It
        ''' is raised on every assignment, even when the new value equals the old one.
        ''' </summary>
        Public Event SelectedDeviceTypeChangedEvent As EventHandler
        Public Event RevisionDateChangedEvent As EventHandler
        Public Event SelectedSerialBaudRateChangedEvent As EventHandler
        Public Event SelectedSerialDataBitChangedEvent As EventHandler
        Public Event SelectedSerialParitiesChangedEvent As EventHandler
        Public Event SelectedSerialStopBitChangedEvent As EventHandler
        Public Event EthernetIpAddressChangedEvent As EventHandler
        Public Event EthernetPortNumberChangedEvent As EventHandler
        Public Event SelectedEthernetProtocolChangedEvent As EventHandler
        ''' <summary>
        ''' This event and the next are raised only by the two button methods at the end of the
        ''' class, never by a property.
        ''' </summary>
        Public Event DriversTreeCommandEvent As EventHandler
        Public Event DriverParamSetEvent As EventHandler

        ''' <summary>
        ''' These plain properties raise no event, so a view bound to them sees a new value only if
        ''' it reads them again.
        ''' </summary>
        Public Property Vendor As String
        Public Property DeviceModel As String
        Public Property Revision As String
        Public Property DeviceTypes As List(Of String)
        ''' <summary>
        ''' MinDate and MaxDate are only offered to the view. The RevisionDate setter stores any
        ''' date without checking it against them.
        ''' </summary>
        Public Property MinDate As Date
        Public Property MaxDate As Date
        ''' <summary>
        ''' These lists are the choices shown for each setting. The matching Selected properties are
        ''' not checked against them and keep whatever value is assigned.
        ''' </summary>
        Public Property SerialBaudRates As List(Of Integer)
        Public Property SerialDataBits As List(Of Integer)
        Public Property SerialParities As List(Of String)
        Public Property SerialStopBits As List(Of Integer)
        Public Property EthernetProtocols As List(Of String)

        Private _selectedDeviceType As String
        Public Property SelectedDeviceType As String
            Get
                Return _selectedDeviceType
            End Get
            Set(value As String)
                ' The value is stored before the event is raised, so handlers already read the new
                ' device type.
                _selectedDeviceType = value
                RaiseEvent SelectedDeviceTypeChangedEvent(Me, New EventArgs)
            End Set
        End Property

        Private _revisionDate As Date
        Public Property RevisionDate As Date
            Get
                Return _revisionDate
            End Get
            Set(value As Date)
                _revisionDate = value
                RaiseEvent RevisionDateChangedEvent(Me, New EventArgs)
            End Set
        End Property

        Private _selectedSerialBaudRate As Integer
        Public Property SelectedSerialBaudRate As Integer
            Get
                Return _selectedSerialBaudRate
            End Get
            Set(value As Integer)
                ' The baud rate is stored as given; zero or a rate missing from SerialBaudRates is
                ' accepted.
                _selectedSerialBaudRate = value
                RaiseEvent SelectedSerialBaudRateChangedEvent(Me, New EventArgs)
            End Set
        End Property

        Private _selectedSerialDataBit As Integer
        Public Property SelectedSerialDataBit As Integer
            Get
                Return _selectedSerialDataBit
            End Get
            Set(value As Integer)
                _selectedSerialDataBit = value
                RaiseEvent SelectedSerialDataBitChangedEvent(Me, New EventArgs)
            End Set
        End Property

        Private _selectedSerialParities As String
        Public Property SelectedSerialParities As String
            Get
                Return _selectedSerialParities
            End Get
            Set(value As String)
                ' Despite the plural name, this holds the single chosen parity string.
                _selectedSerialParities = value
                RaiseEvent SelectedSerialParitiesChangedEvent(Me, New EventArgs)
            End Set
        End Property

        Private _selectedSerialStopBit As Integer
        Public Property SelectedSerialStopBit As Integer
            Get
                Return _selectedSerialStopBit
            End Get
            Set(value As Integer)
                _selectedSerialStopBit = value
                RaiseEvent SelectedSerialStopBitChangedEvent(Me, New EventArgs)
            End Set
        End Property

        ''' <summary>
        ''' The address may be Nothing; the setter stores it and raises the event either way.
        ''' </summary>
        Private _ethernetIpAddress As Net.IPAddress
        Public Property EthernetIpAddress As Net.IPAddress
            Get
                Return _ethernetIpAddress
            End Get
            Set(value As Net.IPAddress)
                _ethernetIpAddress = value
                RaiseEvent EthernetIpAddressChangedEvent(Me, New EventArgs)
            End Set
        End Property

        Private _ethernetPortNumber As Integer
        Public Property EthernetPortNumber As Integer
            Get
                Return _ethernetPortNumber
            End Get
            Set(value As Integer)
                ' The port number is not range-checked, so negative or too-large values are stored
                ' as given.
                _ethernetPortNumber = value
                RaiseEvent EthernetPortNumberChangedEvent(Me, New EventArgs)
            End Set
        End Property

        Private _selectedEthernetProtocol As String
        Public Property SelectedEthernetProtocol As String
            Get
                Return _selectedEthernetProtocol
            End Get
            Set(value As String)
                _selectedEthernetProtocol = value
                RaiseEvent SelectedEthernetProtocolChangedEvent(Me, New EventArgs)
            End Set
        End Property

        ''' <summary>
        ''' Opens the drivers tree to pick another revision (the view's drivers button).
        ''' </summary>
        Public Sub EditDriversTree()
            ' The model keeps no state for this action; all the work is done by the handlers of
            ' DriversTreeCommandEvent.
            RaiseEvent DriversTreeCommandEvent(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' Opens the revision's parameter set (the view's parameters button).
        ''' </summary>
        Public Sub EditDriverParamSet()
            ' Like the same method of DriverCommandInfoModel, this only raises DriverParamSetEvent
            ' for its handlers.
            RaiseEvent DriverParamSetEvent(Me, New EventArgs)
        End Sub
    End Class
End Namespace
