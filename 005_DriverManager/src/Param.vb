''' <summary>
''' Keeps a list of named entries, each with a text value and a byte value, together with a separate
''' raw byte array in ParamByte. Init must run before any setter, since it allocates and fills the
''' entries. The setters and getters then address them by index, and an index past the end throws.
''' Index 0 through the given count are all valid, so Init(3) creates four entries, each with an
''' empty name and value and a byte of 0. The getters check only that Init has run, and the entries
''' are serialized under the element "values".
''' </summary>
Public Class Param
    <Xml.Serialization.XmlElement("values")> _
    Public _values As Value()
    Public _paramByte As Byte()
    Public Property ParamByte() As Byte()
        Get
            Return _paramByte
        End Get
        Set(ByVal Value As Byte())
            _paramByte = Value
        End Set
    End Property

    Public Sub Init(ByVal Valueslength As Integer)
        Dim i As Integer
        ReDim _values(Valueslength)
        For i = 0 To Valueslength
            Dim val As New Value
            val.Name = String.Empty
            val.hi = String.Empty
            val.ValueByte = 0
            _values(i) = val
        Next
    End Sub

    Public Sub SetValueName(ByVal ValueName As String, ByVal index As Integer)
        _values(index).Name = ValueName
    End Sub

    Public Sub SetValue(ByVal Value As String, ByVal index As Integer)
        _values(index).hi = Value
    End Sub

    Public Function GetValueName(ByVal index As Integer)
        If _values IsNot Nothing Then
            Return _values(index).Name
        End If
        Return False
    End Function
    Public Function GetValue(ByVal index As Integer) As String
        If _values IsNot Nothing Then
            Return _values(index).hi
        End If
        Return False
    End Function
    Public Sub SetByteValue(ByVal ByteValue As Byte, ByVal index As Integer)
        _values(index).ValueByte = ByteValue
    End Sub
    Public Function GetByteValue(ByVal index As Integer) As String
        If _values IsNot Nothing Then
            Return _values(index).ValueByte
        End If
        Return False
    End Function

End Class
Public Class Value
    Private _name As String
    Private _value As String
    Private _byte As Byte
    Public Property hi() As String
        Get
            Return _value
        End Get

        Set(ByVal Value As String)
            _value = Value
        End Set
    End Property
    Public Property Name() As String
        Get
            Return _name
        End Get

        Set(ByVal Value As String)
            _name = Value
        End Set
    End Property
    Public Property ValueByte() As Byte
        Get
            Return _byte
        End Get

        Set(ByVal Value As Byte)
            _byte = Value
        End Set
    End Property
End Class
