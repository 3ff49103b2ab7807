''' <summary>
''' Named constants used across the driver manager for result status, comparison operators, answer
''' decoding, units, byte order, field termination, network protocol and command kind; nothing here
''' carries logic.
''' </summary>
Public Enum Status
    OK = 0
    WARNING = 1
    ERR = 2
    NOTICE = 3
End Enum
Public Enum ResultOperator
    EQUALT_TO = 0
    NOT_EQUAL_TO = 1
    GREATER_THAN = 2
    LESS_THAN = 3
    GREATER_THAN_OR_EQUALT_TO = 4
    LESS_THAN_OR_EQUALT_TO = 5
    BETWEEN = 6
End Enum
Public Enum AnswerFormat
    TEXT
    NUMBER_AS_TEXT
    HEX_NUMBER_AS_TEXT
    NUMBER_BYTES_HIGHEST_FIRST
    NUMBER_BYTES_HIGHEST_LAST
    OLD
    BINARY_HEX
    ASCII
    ASCII_BASE_16
	BIT
End Enum
Public Enum ResponseUnits
    HOUR
    MINUTES
    SECONDS
    OLD
    USE_LOOKUP_TABLE
    NONE
End Enum
Public Enum EndainType
    BIG_ENDIAN
    LITTLE_ENDIAN
End Enum
Public Enum StopField
    END_OF_RES
    BY_CHAR
    BY_LENGTH
End Enum
''' <summary>
''' Undefined is pinned to -1, so UDP takes 0 and TCP takes 1 by implicit numbering.
''' </summary>
Public Enum EthernetProtocol
    Undefined = -1
    UDP
    TCP
End Enum
Public Enum CommandTypes
    UNDEFINED
    SERIAL
    IR
    RELAY
    USER
End Enum
