''' <summary>
''' Identifies device ports by group and type, and addresses a single port as a triple of machine,
''' group and port number. PortAddress defaults each part to -1. Two addresses are equal when all
''' three parts match, and the hash comes from the same text form, so equal addresses can be used as
''' one dictionary key.
''' </summary>
Public Module PortsInfo

    Public Enum PortGroupId
        None = 0
        IR = 1
        RS232 = 2
        RS485 = 3
        Relay = 4
        Ethernet = 5
        ADIO = 6
    End Enum

    'always good to make an alias of the same value using the type name
    Public Enum PortType
        Unknown = 0
        IR = 1
        RS232 = 2
        RS485 = 3
        Relay = 4
        Ethernet = 5
        ADIO = 6
    End Enum

    Public Class PortAddress
        Implements ICloneable

        Public Property Id() As Integer = -1
        Public Property GroupId() As Integer = -1
        Public Property MachineId() As Integer = -1

        Public Function Clone() As Object Implements System.ICloneable.Clone
            Dim pa As New PortAddress
            pa.Id = Id
            pa.GroupId = GroupId
            pa.MachineId = MachineId

            Return pa
        End Function

        Public Overrides Function Equals(ByVal o As Object) As Boolean
            If o Is Nothing Then Return False
            If Not TypeOf o Is PortAddress Then Return False

            Dim t As PortAddress = DirectCast(o, PortAddress)
            ' Equality needs all three parts, and GetHashCode is built from the same three values,
            ' so equal addresses always hash alike.
            If t.MachineId = MachineId And t.GroupId = GroupId And t.Id = Id Then
                Return True
            Else
                Return False
            End If
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function

        Public Overrides Function ToString() As String
            ' The text form is MachineId:GroupId:Id. For example, machine 2, group 3, port 5 gives
            ' "2:3:5", and a default instance gives "-1:-1:-1".
            Return MachineId & ":" & GroupId & ":" & Id
        End Function


        Public Sub New()
        End Sub
        Public Sub New(machineId As Integer, groupId As Integer, id As Integer)
            Me.MachineId = machineId
            Me.GroupId = groupId
            Me.Id = id
        End Sub

    End Class

End Module
