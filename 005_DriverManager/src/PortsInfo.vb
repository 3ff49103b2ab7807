''' <summary>
''' Defines port kinds and port groups, plus a PortAddress value that identifies a port by machine,
''' group and id. PortAddress compares and hashes by those three numbers, so equal addresses behave
''' as the same dictionary key. Clone copies the three numbers into a new instance.
''' </summary>
Public Module PortsInfo

    Public Enum PortType
        Unknown = 0
        IR = 1
        RS232 = 2
        RS485 = 3
        Relay = 4
        Ethernet = 5
        ADIO = 6
    End Enum


    ''' <summary>
    ''' PortGroupId uses the same numbers as PortType for 1 to 6, with 0 named None instead of
    ''' Unknown, so the two convert by value.
    ''' </summary>
    Public Enum PortGroupId
        None = 0
        IR = 1
        RS232 = 2
        RS485 = 3
        Relay = 4
        Ethernet = 5
        ADIO = 6
    End Enum

    Public Class PortAddress
        Implements ICloneable
        ''' <summary>
        ''' -1 marks a number not yet set; the parameterless constructor leaves all three at -1.
        ''' </summary>
        Private _id As Integer = -1
        Private _groupId As Integer = -1
        Private _machineId As Integer = -1

        Public Function Clone() As Object Implements ICloneable.Clone
            Dim c As New PortAddress()
            c.Id = Id
            c.GroupId = GroupId
            c.MachineId = MachineId
            Return c
        End Function
        Public Overrides Function Equals(o As Object) As Boolean

            If o Is Nothing OrElse
             Not TypeOf o Is PortAddress Then
                Return False
            End If

            Dim p As PortAddress = CType(o, PortAddress)

            If p.MachineId = Me.MachineId And
             p.GroupId = Me.GroupId And
             p.Id = Me.Id Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Shifts group and id into separate bit ranges before the Xor; for example, machine 1,
            ' group 2, id 3 gives 1 Xor 2048 Xor 3145728 = 3147777.
            Return Me.MachineId Xor (Me.GroupId << 10) Xor (Me.Id << 20)
        End Function

        Public Overrides Function ToString() As String
            ' Formats as machine:group:id, for example 1:2:3.
            Return Me.MachineId & ":" &
             Me.GroupId & ":" &
             Me.Id

        End Function

        Public Property Id() As Integer
            Get
                Return _id
            End Get
            Set(value As Integer)
                _id = value
            End Set
        End Property
        Public Property GroupId() As Integer
            Get
                Return _groupId
            End Get
            Set(value As Integer)
                _groupId = value
            End Set
        End Property
        Public Property MachineId() As Integer
            Get
                Return _machineId
            End Get
            Set(value As Integer)
                _machineId = value
            End Set
        End Property


        Public Sub New()
        End Sub

        Public Sub New(machineId As Integer, groupId As Integer, id As Integer)
            Me.MachineId = machineId
            Me.GroupId = groupId
            Me.Id = id
        End Sub
    End Class
End Module
