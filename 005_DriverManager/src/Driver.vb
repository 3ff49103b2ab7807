''' <summary>
''' Non-Device Specific driver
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
    ''' Stored as a Double with no range check; it stays 0 until assigned.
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

    ''' <summary>
    ''' Holds DateTime.MinValue until assigned.
    ''' </summary>
    Private _driverDate As DateTime
    Public Property DriverDate() As DateTime
        Get
            Return _driverDate
        End Get
        Set(ByVal value As DateTime)
            _driverDate = value
        End Set
    End Property

    ''' <summary>
    ''' Each of the four serial settings holds an enum value. Until set, each one holds the numeric
    ''' value 0 of its enum.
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
    ''' The IR settings are plain integers with no range checks, and all of them start at 0.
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
    ''' Created empty along with the object, so commands can be added to a new Driver without first
    ''' assigning a list. The setter replaces the whole list reference and accepts Nothing.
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


    ''' <summary>
    ''' Follows the same initialization and replacement rules as SerialCommands.
    ''' </summary>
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
    ''' IR commands also use DriverCommand, so only the list a command sits in and its own Type
    ''' distinguish IR entries from serial ones.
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

    ''' <summary>
    ''' Joins the three parts with " | ", and a Nothing part becomes empty text. For example, Vendor
    ''' "V", Device "D" and no Revision give "V | D | ".
    ''' </summary>
    Public Overrides Function ToString() As String
        Return Me.Vendor & " | " & Me.Device & " | " & Me.Revision
    End Function
End Class
''' <summary>
''' Class representing driver command
''' </summary>
Public Class DriverCommand
    ''' <summary>
    ''' Name and Data start as empty strings rather than Nothing, so string operations on a new
    ''' command do not throw.
    ''' </summary>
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
    ''' A new command reports SERIAL until Type is set, even when it is added to IRCommands.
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

    ''' <summary>
    ''' Data is free text, and this class enforces no format on it.
    ''' </summary>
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
