''' <summary>
''' Holds a serial line configuration of baud rate, data bits, parity and stop bits, defaulting to
''' 9600 baud, 8 data bits, no parity and 1 stop bit. Instances can be copied through the
''' constructor or Clone and compared field by field. They can also be checked against the supported
''' combinations and printed in compact form.
''' </summary>
Public Class SerialParams
    Implements ICloneable

    Public BaudRate As Integer = SerialBaudRates.Baud_9600
    Public DataBits As Byte = SerialDataBits.DataBits_8
    Public Parity As SerialParities = SerialParities.None
    Public StopBits As Byte = SerialStopBits.StopBits_1

    Public Sub New()
    End Sub

    Public Sub New(copyFrom As SerialParams)
        BaudRate = copyFrom.BaudRate
        DataBits = copyFrom.DataBits
        Parity = copyFrom.Parity
        StopBits = copyFrom.StopBits
    End Sub
    Public Function Clone() As Object Implements System.ICloneable.Clone
        Dim sp As New SerialParams
        sp.BaudRate = BaudRate
        sp.DataBits = DataBits
        sp.Parity = Parity
        sp.StopBits = StopBits

        Return sp
    End Function
    ''' <summary>
    ''' Reports false when 7 data bits or 2 stop bits are set; any other combination counts as
    ''' supported.
    ''' </summary>
    Public Function IsSuppported() As Boolean
        Return DataBits <> SerialDataBits.DataBits_7 AndAlso StopBits <> 2
    End Function
    Public Overrides Function ToString() As String
        Dim sp As String = String.Empty
        If Parity = SerialParities.None Then
            sp = "N"

        ElseIf Parity = SerialParities.Odd Then
            sp = "O"

        ElseIf Parity = SerialParities.Even Then
            sp = "E"

        Else
            sp = "?"
        End If

        ' For example, the defaults print as 9600,8,N,1, and a parity other than none, odd or even
        ' prints as ?.
        Return BaudRate & "," & DataBits & "," & sp & "," & StopBits
    End Function
    Public Function IsEqual(serialParams As SerialParams) As Boolean
        Return Not serialParams Is Nothing AndAlso serialParams.BaudRate = BaudRate AndAlso serialParams.DataBits = DataBits AndAlso serialParams.Parity = Parity AndAlso serialParams.StopBits = StopBits
    End Function

End Class
