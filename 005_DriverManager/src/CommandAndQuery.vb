''' <summary>
''' Settings for cutting a device reply and turning it into a number. Begin is 1-based and StopF
''' picks how the end of the wanted part is found.
''' </summary>
Public Class QueryFormat
    Private _begin As Integer = 1
    Private _stopF As StopField = StopField.END_OF_RES
    Private _stopValue As String = 0 'Integer representation of the stop value.
    Private _answerFormat As AnswerFormat = AnswerFormat.TEXT
    Private _endianType As EndainType = EndainType.BIG_ENDIAN
    Private _responseUnits As ResponseUnits = ResponseUnits.HOUR
    Public _kdrString As String 'Will contain a string to search in the answer if the AnswerFormat is TEXT
    Public _bitNum As String = "0"
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Copies every setting except _kdrString, so the copy starts with that field unset.
    ''' </summary>
    Public Sub New(queryformat As QueryFormat)
        _begin = queryformat.Begin
        _stopF = queryformat.StopF
        _stopValue = queryformat.StopValue
        _answerFormat = queryformat.AnswerFormat
        _endianType = queryformat.EndianType
        _responseUnits = queryformat.ResponseUnits
        _bitNum = queryformat._bitNum
    End Sub

    ''' <summary>
    ''' Compares the same fields the copy constructor copies, so _kdrString is ignored.
    ''' </summary>
    Public Function SameAs(queryformat As QueryFormat) As Boolean
        If _begin <> queryformat.Begin Then Return False
        If _stopF <> queryformat.StopF Then Return False
        If _stopValue <> queryformat.StopValue Then Return False
        If _answerFormat <> queryformat.AnswerFormat Then Return False
        If _endianType <> queryformat.EndianType Then Return False
        If _responseUnits <> queryformat.ResponseUnits Then Return False
        If _bitNum <> queryformat._bitNum Then Return False
        Return True
    End Function

    ''' <summary>
    ''' This function will parse given input byte array, checking the begin position, 
    ''' stop character and return the relevant portion of the answer.
    ''' </summary>
    ''' <param name="input">Byte array to be parsed</param>
    ''' <returns>Byte array after parsing, cut according to the begin position and the stop field.
    ''' In case of failure to parse the answer, will return nothing.</returns>
    ''' <remarks></remarks>
    Public Function ParseResponseToBytes(input As Byte()) As Byte()
        If input Is Nothing OrElse input.Length = 0 Then Return Nothing
        Try
            ' Begin 3 becomes offset 2, and a Begin of 0 still starts at offset 0.
            Dim Start As Integer = Math.Max(_begin - 1, 0) 'Get Data.Begin as an offet (starting from 0) and make sure it won't be less than zero
            ' With END_OF_RES this length runs to the end of the input.
            Dim length = input.Length - Start
            If _stopF = StopField.BY_LENGTH Then 'Derive the answer length from the stop field.
                length = Convert.ToInt32(DriversGlobals.BytesVectorToDecimal(Drivers.MixList2Bytes(_stopValue, False, True)))
            ElseIf _stopF = StopField.BY_CHAR Then
                'No need to look for \r\n chars. We set the Receiver Lib to return them automatically per line
                Dim bar As Byte() = Drivers.MixList2Bytes(_stopValue, False, True)
                ' The length counts the bytes from Start up to the first stop byte, and the stop
                ' byte itself is left out. For "AB12" then CR, with Begin 3 and CR as the stop,
                ' the result is 4 - 2 = 2 bytes, "12". If the stop byte is absent, IndexOf gives
                ' -1, the length goes negative and the catch returns Nothing.
                length = Array.IndexOf(input, bar(0), Start) - Start '(aka -1 (cutting the \r)(aka -start) )
            End If
            ' A length of 0 gives an empty array, not Nothing.
            Dim output(length - 1) As Byte
            ' A length longer than the bytes left after Start makes Array.Copy throw, which ends
            ' in Nothing.
            Array.Copy(input, Start, output, 0, length)
            Return output
        Catch ex As Exception
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Parses the input as bytes and checks that the value that appears in a specific point in the answer
    ''' </summary>
    ''' <param name="input">The byte array to be parsed, checked and returned as text</param>
    ''' <returns>The integer representing the answer in case of success, nothing in case of failure.
    ''' The value must be matched to the Units.
    ''' The function will also cut any portion of the answer that is irrelevant.</returns>
    Public Function ParseResponseToInt(input As Byte()) As Integer?
        Dim output As Byte() = ParseResponseToBytes(input)
        If output Is Nothing OrElse output.Length = 0 Then Return Nothing
        Try
            ' Multi is a divisor that turns the reply into hours, for example 7200 seconds becomes
            ' 2.
            Dim Multi As Integer = 1
            If Me._responseUnits = ResponseUnits.SECONDS Then Multi = 3600
            If Me._responseUnits = ResponseUnits.MINUTES Then Multi = 60
            Dim result As Integer = 0
            ' For TEXT no branch runs, so the result stays 0 and 0 is returned rather than
            ' Nothing.
            If Me._answerFormat = AnswerFormat.NUMBER_AS_TEXT Then
                result = Convert.ToInt32(System.Text.Encoding.ASCII.GetString(output))
            ElseIf Me._answerFormat = AnswerFormat.HEX_NUMBER_AS_TEXT Then
                ' Hex text, so "1F" gives 31. Text that is not a number throws and ends in
                ' Nothing.
                result = Integer.Parse(System.Text.Encoding.ASCII.GetString(output), System.Globalization.NumberStyles.HexNumber)
            ElseIf Me._answerFormat = AnswerFormat.NUMBER_BYTES_HIGHEST_FIRST Then
                Dim temp As Byte() = New Byte(3) {}
                ' Shorter replies are right-aligned so the missing high bytes are zero. For
                ' example, {01,02} becomes {00,00,01,02}, which is 258. Only the first 4 bytes are
                ' used.
                Array.Copy(output, 0, temp, Math.Max(0, 4 - output.Length), Math.Min(4, output.Length))
                ' BitConverter reads in machine order, so reversing on a little-endian PC makes it
                ' read the bytes high first.
                If BitConverter.IsLittleEndian Then Array.Reverse(temp) 'Should revesre the array if the Gui Pc is Little Endian
                result = BitConverter.ToInt32(temp, 0)
            ElseIf Me._answerFormat = AnswerFormat.NUMBER_BYTES_HIGHEST_LAST Then
                Dim temp As Byte() = New Byte(3) {}
                ' The bytes land from index 0, so for short replies the low byte comes first. For
                ' example, {02,01} is read as 258.
                Array.Copy(output, 0, temp, 0, Math.Min(4, output.Length))
                If BitConverter.IsLittleEndian = False Then Array.Reverse(temp) 'Should not revesre the array if the Gui Pc is Big Endian
                result = BitConverter.ToInt32(temp, 0)
            End If
            ' "/" divides as Double, and the assignment rounds half to even. For example, 90
            ' minutes gives 1.5, which becomes 2, and 150 minutes gives 2.5, which also becomes 2.
            result = result / Multi
            Return result
        Catch ex As Exception
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' The getter turns a stored 0 into 1. The setter ignores values of 0 or less and keeps the
    ''' previous Begin.
    ''' </summary>
    Public Property Begin As Integer
        Get
            'if already set, no action will be taken
            If _begin = 0 Then
                _begin = 1
            End If
            Return _begin
        End Get
        Set(value As Integer)
            If value > 0 Then
                _begin = value
            End If
        End Set
    End Property
    Public Property StopF As StopField
        Get
            Return _stopF
        End Get
        Set(value As StopField)
            _stopF = value
        End Set
    End Property
    Public Property StopValue As String
        Get
            Return _stopValue
        End Get
        Set(value As String)
            _stopValue = value
        End Set
    End Property
    Public Property AnswerFormat As AnswerFormat
        Get
            ' Values outside 0 to 4 are read as TEXT, and the setter applies the same limit.
            If _answerFormat > 4 Then
                _answerFormat = AnswerFormat.TEXT
            End If
            If _answerFormat < 0 Then
                _answerFormat = AnswerFormat.TEXT
            End If
            Return _answerFormat
        End Get
        Set(value As AnswerFormat)
            If value > 4 Then
                value = AnswerFormat.TEXT
            End If
            If value < 0 Then
                value = AnswerFormat.TEXT
            End If
            _answerFormat = value
        End Set
    End Property
    Public Property EndianType As EndainType
        Get
            Return _endianType
        End Get
        Set(value As EndainType)
            _endianType = value
        End Set
    End Property
    Public Property ResponseUnits As ResponseUnits
        Get
            ' Values outside 0 to 2 are read as HOUR.
            If _responseUnits > 2 Then
                _responseUnits = ResponseUnits.HOUR
            End If
            If _responseUnits < 0 Then
                _responseUnits = ResponseUnits.HOUR
            End If
            Return _responseUnits
        End Get
        Set(value As ResponseUnits)
            ' A negative value becomes HOUR. Values of 3 or more are ignored and the previous
            ' units stay.
            If value < 0 Then
                value = ResponseUnits.HOUR
            End If
            If value < 3 Then
                _responseUnits = value
            End If
        End Set
    End Property
End Class

Public Class ResultOperators
    Public _operator As ResultOperator = ResultOperator.EQUALT_TO
    Public Sub New()
        Me._operator = ResultOperator.EQUALT_TO
    End Sub
    Public Sub New(Status_ As ResultOperator)
        Me._operator = Status_
    End Sub
    ''' <summary>
    ''' Accepts only the exact texts ToString produces. Any other string leaves the operator at
    ''' EQUALT_TO.
    ''' </summary>
    Public Sub New(opertor As String)
        Select Case opertor
            Case "= Equal To"
                Me._operator = ResultOperator.EQUALT_TO
            Case "</> Not Equal To"
                Me._operator = ResultOperator.NOT_EQUAL_TO
            Case "> Greater Than"
                Me._operator = ResultOperator.GREATER_THAN
            Case "< Less Than"
                Me._operator = ResultOperator.LESS_THAN
            Case ">= Greater Than or Equal To"
                Me._operator = ResultOperator.GREATER_THAN_OR_EQUALT_TO
            Case "<= Less Than or Equal To"
                Me._operator = ResultOperator.LESS_THAN_OR_EQUALT_TO
            Case ">< Between"
                Me._operator = ResultOperator.BETWEEN
        End Select
    End Sub
    ''' <summary>
    ''' These texts must stay identical to the ones the string constructor matches, or stored
    ''' operators will not read back.
    ''' </summary>
    Public Overrides Function ToString() As String
        Select Case Me._operator
            Case ResultOperator.EQUALT_TO
                Return "= Equal To"
            Case ResultOperator.NOT_EQUAL_TO
                Return "</> Not Equal To"
            Case ResultOperator.GREATER_THAN
                Return "> Greater Than"
            Case ResultOperator.LESS_THAN
                Return "< Less Than"
            Case ResultOperator.GREATER_THAN_OR_EQUALT_TO
                Return ">= Greater Than or Equal To"
            Case ResultOperator.LESS_THAN_OR_EQUALT_TO
                Return "<= Less Than or Equal To"
            Case ResultOperator.BETWEEN
                Return ">< Between"
            Case Else
                Return ""
        End Select
    End Function
    Public Function ToShortString() As String
        Select Case Me._operator
            Case ResultOperator.EQUALT_TO
                Return "="
            Case ResultOperator.NOT_EQUAL_TO
                Return "!="
            Case ResultOperator.GREATER_THAN
                Return ">"
            Case ResultOperator.LESS_THAN
                Return "<"
            Case ResultOperator.GREATER_THAN_OR_EQUALT_TO
                Return ">="
            Case ResultOperator.LESS_THAN_OR_EQUALT_TO
                Return "<="
            Case ResultOperator.BETWEEN
                ' BETWEEN has no short symbol, so the long text is returned.
                Return ">< Between"
            Case Else
                Return ""
        End Select
    End Function

End Class

Public Class CommandStatus
    Public _status As Status = Status.OK
    Public Sub New()
        Me._status = Status.OK
    End Sub
    Public Sub New(Status_ As Status)
        Me._status = Status_
    End Sub
    ''' <summary>
    ''' "ERROR" maps to Status.ERR. Any other unknown text leaves the status at OK.
    ''' </summary>
    Public Sub New(Status_ As String)
        Select Case Status_
            Case "ERROR"
                Me._status = Status.ERR
            Case "NOTICE"
                Me._status = Status.NOTICE
            Case "OK"
                Me._status = Status.OK
            Case "WARNING"
                Me._status = Status.WARNING
        End Select
    End Sub
    ''' <summary>
    ''' Returns a short string describing the current result ppossible outcomes.
    ''' </summary>
    ''' <returns>A string describing general outcome from the command result.
    ''' Will return:
    ''' OK - In case of Status.OK
    ''' ERROR - In cases of Status.ERR
    ''' NOTICE - In cases of Status.NOTICE
    ''' WARNING - In cases of Status.WARNING
    ''' In any other case will return Ok
    ''' </returns>
    Public Function ShortName() As String
        Select Case Me._status
            Case DriverManager.Status.ERR
                Return "ERROR"
            Case DriverManager.Status.NOTICE
                Return "NOTICE"
            Case DriverManager.Status.OK
                Return "OK"
            Case DriverManager.Status.WARNING
                Return "WARNING"
            ' Unlisted values give "Ok" in mixed case, which differs from the "OK" returned for
            ' Status.OK.
            Case Else
                Return "Ok"
        End Select
    End Function
    ''' <summary>
    ''' Returns a short string describing the current result ppossible outcomes.
    ''' </summary>
    ''' <returns>A string describing general outcome from the command result.
    ''' Will return:
    ''' OK - In case of Status.OK
    ''' ERROR - In cases of Status.ERR
    ''' NOTICE - In cases of Status.NOTICE
    ''' WARNING - In cases of Status.WARNING
    ''' In any other case will return Ok
    ''' </returns>
    Public Overrides Function ToString() As String
        Select Case Me._status
            Case DriverManager.Status.ERR
                Return "ERROR"
            Case DriverManager.Status.NOTICE
                Return "NOTICE"
            Case DriverManager.Status.OK
                Return "OK"
            Case DriverManager.Status.WARNING
                Return "WARNING"
            Case Else
                Return "Ok"
        End Select
    End Function
End Class
