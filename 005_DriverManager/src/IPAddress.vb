''' <summary>
''' Holds an IPv4 address as four octets in dotted order, with Address1 being the first octet.
''' </summary>
Public Class IPAddress

#Region "Properties"

    ''' <summary>
    ''' Backing store for the four octet properties; it stays Nothing until the parameterless
    ''' constructor sizes it, so every constructor must chain to that one first.
    ''' </summary>
    Private _address() As Byte

    Public Property Address1() As Byte
        Get
            Return _address(0)
        End Get
        Set(ByVal value As Byte)
            _address(0) = value
        End Set
    End Property

    Public Property Address2() As Byte
        Get
            Return _address(1)
        End Get
        Set(ByVal value As Byte)
            _address(1) = value
        End Set
    End Property

    Public Property Address3() As Byte
        Get
            Return _address(2)
        End Get
        Set(ByVal value As Byte)
            _address(2) = value
        End Set
    End Property

    Public Property Address4() As Byte
        Get
            Return _address(3)
        End Get
        Set(ByVal value As Byte)
            _address(3) = value
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
        ' Allocates the four elements, indexes 0 to 3. This must run before any property setter
        ' touches the array.
        ReDim _address(3)
        Address1 = 0
        Address2 = 0
        Address3 = 0
        Address4 = 0
    End Sub

    Public Sub New(address As String)
        Me.New()
        ' A null or empty string leaves the address at 0.0.0.0.
        If String.IsNullOrEmpty(address) Then Return
        For index = 0 To address.Split("."c).Length - 1
            SetAddress(index + 1, Convert.ToByte(address.Split("."c)(index)))
        Next
    End Sub

#End Region

#Region "Methods"

    ''' <summary>
    ''' The index is one-based, so 1 sets Address1. Values outside 1 to 4 are ignored.
    ''' </summary>
    Public Sub SetAddress(index As Integer, value As Byte)
        If index < 1 Or index > 4 Then Return
        _address(index - 1) = value
    End Sub

    Public Overrides Function ToString() As String
        Dim str As String = String.Empty
        For index = 0 To 3
            str += _address(index).ToString
            If index < 3 Then str += "."
        Next
        Return str
    End Function

#End Region

End Class

Public Class EthernetProperties
    Implements ICloneable

#Region "Properties"

    Private _protocol As EthernetProtocol = EthernetProtocol.UDP

    Property Protocol() As EthernetProtocol
        Get
            Return _protocol
        End Get
        Set(ByVal value As EthernetProtocol)
            _protocol = value
        End Set
    End Property

    Private _ipAddress As New IPAddress()

    Property IpAddress() As IPAddress
        Get
            Return _ipAddress
        End Get
        Set(ByVal value As IPAddress)
            If Not value Is Nothing Then
                _ipAddress = value
            Else
                _ipAddress = New IPAddress()
            End If
        End Set
    End Property

    Private _portNumber As UInt32 = 0
    Property PortNumber() As UInt32
        Get
            Return _portNumber
        End Get
        Set(ByVal value As UInt32)
            _portNumber = value
        End Set
    End Property

#End Region

#Region "Constructors"

    Public Sub New()
    End Sub

    Public Sub New(protocol As EthernetProtocol)
        ' Me. is required because Visual Basic ignores case, so plain "protocol" would name the
        ' parameter rather than the property.
        Me.Protocol = protocol
    End Sub

#End Region

#Region "Methods"

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim cloned As New EthernetProperties()
        cloned.Protocol = Protocol
        ' The clone refers to the same IPAddress object, so changing an octet through one shows in
        ' the other.
        cloned.IpAddress = IpAddress
        cloned.PortNumber = PortNumber
        Return cloned
    End Function

    Public Overrides Function ToString() As String
        Return [Enum].GetName(GetType(EthernetProtocol), Protocol) + "," + IpAddress.ToString + "," + PortNumber.ToString
    End Function

#End Region

End Class
