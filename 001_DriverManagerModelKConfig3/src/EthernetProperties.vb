Imports KConfigData

Public Class IPAddress
    ''' <summary>
    ''' Holds the four address bytes, with index 0 as the first dotted part; the Address1 to
    ''' Address4 properties and SetAddress all read or write this array.
    ''' </summary>
    Private _address(3) As Byte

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

    Public ReadOnly Property IsEmpty() As Boolean
        Get
            Return Address1 = 0 AndAlso Address2 = 0 AndAlso Address3 = 0 AndAlso Address4 = 0
        End Get
    End Property

    Public Sub New()
        Address1 = 0
        Address2 = 0
        Address3 = 0
        Address4 = 0
    End Sub

    ''' <summary>
    ''' A null or empty string leaves 0.0.0.0. Missing parts stay 0, so "192.168" gives 192.168.0.0.
    ''' A non-numeric part or a value above 255 makes Convert.ToByte throw.
    ''' </summary>
    Public Sub New(ByVal address As String)
        ' The parameterless constructor runs first, so any part the string does not supply is
        ' already 0.
        Me.New()

        If String.IsNullOrEmpty(address) Then Return

        Dim splittedArray As String() = address.Split("."c)

        For i As Integer = 0 To splittedArray.Length - 1
            ' Parts after the fourth get index 5 or higher, which SetAddress ignores, so
            ' "1.2.3.4.5" gives 1.2.3.4. Convert.ToByte still runs on those extra parts, though,
            ' so a non-numeric fifth part would still throw.
            SetAddress(i + 1, System.Convert.ToByte(splittedArray(i)))
        Next
    End Sub

    ''' <summary>
    ''' The index is 1-based: 1 sets the first byte. An index outside 1 to 4 is ignored.
    ''' </summary>
    Public Sub SetAddress(ByVal index As Integer, ByVal value As Byte)
        If index < 1 Or index > 4 Then Return

        _address(index - 1) = value
    End Sub

    ''' <summary>
    ''' Always writes four dotted parts, e.g. 192.168.1.10.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim str As String = String.Empty

        ' Each byte is written as a plain decimal number, with no leading zeros.
        For i As Integer = 0 To 3
            str += _address(i).ToString()

            If i < 3 Then str += "."
        Next

        Return str
    End Function
End Class
Public Class EthernetProperties
    Implements ICloneable


    Private _protocol As EthernetProtocol

    Public Property Protocol() As EthernetProtocol
        Get
            Return _protocol
        End Get
        Set(ByVal value As EthernetProtocol)
            _protocol = value
        End Set
    End Property
    Private _ipAddress As New IPAddress

    Public Property IpAddress() As IPAddress
        Get
            Return _ipAddress
        End Get
        Set(ByVal value As IPAddress)
            If value IsNot Nothing Then
                _ipAddress = value
            Else
                _ipAddress = New IPAddress
            End If
        End Set
    End Property
    Private _portNumber As UInteger = 0

    Public Property PortNumber() As UInteger
        Get
            Return _portNumber
        End Get
        Set(ByVal value As UInteger)
            _portNumber = value
        End Set
    End Property

#Region "Constructor"
    Public Sub New()
    End Sub
    Public Sub New(ByVal protocol As EthernetProtocol)
        Me.Protocol = protocol
    End Sub
#End Region
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim newObject As New EthernetProperties

        ' The protocol and port are value types, so the clone gets its own copies of them.
        newObject.Protocol = Me.Protocol
        ' The same IPAddress instance is assigned, so the clone and the original share its bytes.
        newObject.IpAddress = Me.IpAddress
        newObject.PortNumber = Me.PortNumber

        Return newObject
    End Function

    ''' <summary>
    ''' Protocol name, address and port joined by commas.
    ''' </summary>
    Public Overrides Function ToString() As String
        Dim answer As String = System.Enum.GetName(GetType(EthernetProtocol), Protocol) & "," & _
                               Me.IpAddress.ToString & "," & _
                               Me.PortNumber.ToString

        Return answer
    End Function
End Class
