Public Enum SerialDataBits
    ''' <summary>
    ''' Later members count up from 7, so each value equals its bit count.
    ''' </summary>
    DataBits_7 = 7
    DataBits_8
    DataBits_9
End Enum

''' <summary>
''' Enum describing Parity used in serial port
''' </summary>
Public Enum SerialParities
    None = 0
    Odd = 1
    Even = 2
End Enum

''' <summary>
''' Enum describing Stop bits used in serial port
''' </summary>
Public Enum SerialStopBits
    StopBits_1 = 1
    StopBits_2
End Enum
