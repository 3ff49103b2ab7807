''' <summary>
''' Enumerations and plain structures that describe device commands: how a response is cut out of a
''' reply (StopField), how it is decoded (AnswerFormat, EndainType, ResponseUnits), how it is
''' checked against expected values (ResultOperator, Status, ExceptedResult), and the serial
''' settings a command uses. QueryFormat keeps only AnswerFormat values 0 to 4 and ResponseUnits
''' values 0 to 2, so the later members of those two enums are not retained there.
''' </summary>
Public Enum StopField
    END_OF_RES = 0
    BY_CHAR = 1
    BY_LENGTH = 2
End Enum

Public Enum AnswerFormat
    TEXT = 0
    NUMBER_AS_TEXT = 1
    HEX_NUMBER_AS_TEXT = 2
    NUMBER_BYTES_HIGHEST_FIRST = 3
    NUMBER_BYTES_HIGHEST_LAST = 4
    OLD = 5 'old TEXT + BINARY
    BINARY_HEX = 6
    ASCII = 7
    ASCII_BASE_16 = 8
    BIT = 9
End Enum

Public Enum EndainType
    BIG_ENDIAN
    LITTLE_ENDIAN
End Enum

Public Enum ResponseUnits
    HOUR = 0
    MINUTES = 1
    SECONDS = 2
    OLD = 3
    USE_LOOKUP_TABLE = 4
    NONE = 5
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

Public Enum Status
    OK = 0
    WARNING = 1
    [ERR] = 2
    NOTICE = 3
End Enum

Public Enum AlertsSevirity
    WARNING = 0
    CRITICAL = 1
    [ERR] = 2
End Enum

Public Structure Alerts
    Public _sevirity As AlertsSevirity
    Public _value As String
End Structure

''' <summary>
''' Each entry becomes one key,operator,value item of the expected-result line built by
''' QueryDetails.GetExpectedResultDRVString, which skips the entry when its key or command string is
''' empty.
''' </summary>
Public Structure ExceptedResult
    Public _CommandStatus As CommandStatus
    Public _ResultOperator As ResultOperators
    Public _statusKey As String
    Public _commandString As String
End Structure


Public Enum CommandTypes
    UNDEFINED = 0
    SERIAL = 1
    IR = 2
    RELAY = 3
    USER = 4
End Enum

Public Enum SerialBaudRates As Integer
    Baud_1200 = 1200
    Baud_2400 = 2400
    Baud_4800 = 4800
    Baud_9600 = 9600
    Baud_19200 = 19200
    Baud_38400 = 38400
    Baud_57600 = 57600
    Baud_115200 = 115200
End Enum

Public Enum SerialDataBits
    FIVE_LEGACY = 5
    DataBits_7 = 7
    DataBits_8 = 8
    DataBits_9 = 9
End Enum

Public Enum SerialStopBits
    StopBits_1 = 1
    ''' <summary>
    ''' Takes the value 2 implicitly, and SerialParams.IsSuppported reports false for that value.
    ''' </summary>
    StopBits_2
End Enum

Public Enum DownloadStatus
    NotStarted = 0
    DowloadingNow = 1
    DowloadingSuccess = 2
    DownloadingFailed = 3
End Enum
