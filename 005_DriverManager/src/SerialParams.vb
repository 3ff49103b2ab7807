''' <summary>
''' Holds the settings of a serial link, which default to 9600 baud, 8 data bits, no parity and 1
''' stop bit. The copy constructor and Clone copy all four fields one by one, and IsEqual compares
''' the same four fields. ToString formats them in the usual compact form, such as "9600,8,N,1".
''' IsSuppported rejects some combinations.
''' </summary>
Public Class SerialParams
    Implements ICloneable
    Public BaudRate As Integer = 9600
    Public DataBits As Byte = 8
    Public Parity As SerialParities = SerialParities.None
    Public StopBits As Byte = 1

    Public Sub New()

    End Sub
    Public Sub New(copyFrom As SerialParams)
        BaudRate = copyFrom.BaudRate
        DataBits = copyFrom.DataBits
        Parity = copyFrom.Parity
        StopBits = copyFrom.StopBits
    End Sub

    Public Function Clone() As Object Implements System.ICloneable.Clone
        Return New SerialParams With {.BaudRate = Me.BaudRate, .DataBits = Me.DataBits, .Parity = Me.Parity, .StopBits = Me.StopBits}
    End Function

    Public Function IsSuppported() As Boolean
        ' Only 7 data bits or 2 stop bits are rejected, so any other value passes, including ones
        ' that are not valid serial settings.
        If DataBits = 7 Then Return False
        If StopBits = 2 Then Return False
        Return True
    End Function

    Public Overrides Function ToString() As String
        Dim p As String = String.Empty
        If Parity = SerialParities.None Then
            p = "N"
        ElseIf Parity = SerialParities.Odd Then
            p = "O"
        ElseIf Parity = SerialParities.Even Then
            p = "E"
        Else
            p = "?"
        End If
        Return BaudRate & "," & DataBits & "," & p & "," & StopBits
    End Function

    Public Function IsEqual(serialParams As SerialParams) As Boolean
        ' A Nothing argument gives False instead of throwing.
        If serialParams Is Nothing Then Return False
        If Not serialParams.BaudRate = Me.BaudRate Then Return False
        If Not serialParams.DataBits = Me.DataBits Then Return False
        If Not serialParams.Parity = Me.Parity Then Return False
        If Not serialParams.StopBits = Me.StopBits Then Return False
        Return True
    End Function
End Class
