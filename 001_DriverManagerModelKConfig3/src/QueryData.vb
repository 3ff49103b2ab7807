''' <summary>
''' Describes how to cut a value out of a device's reply and decode it, and how that description is
''' written into a driver string. QueryFormat holds the start position, stop rule, answer format,
''' byte order and units. ParseResponseToBytes cuts the reply, and ParseResponseToInt decodes that
''' slice into a whole number of hours. ResultOperators and CommandStatus convert between enum
''' values and the labels used in driver strings. QueryDetails builds the expected-result line and
''' the query string from a QueryFormat and ExceptedResult entries.
''' </summary>
Public Class QueryFormat
    ''' <summary>
    ''' One-based start position in the reply. The getter maps a stored 0 to 1 and the setter
    ''' ignores zero or negative values, so Begin stays at least 1.
    ''' </summary>
    Public Property Begin() As Int32
        Get
            If _begin = 0 Then
                _begin = 1
            End If
            Return _begin
        End Get
        Set(value As Int32)
            If value > 0 Then
                _begin = value
            End If
        End Set
    End Property

    Public Property StopF() As StopField
        Get
            Return _stopF
        End Get
        Set(value As StopField)
            _stopF = value
        End Set
    End Property

    ''' <summary>
    ''' Read according to StopF: for BY_LENGTH it is the byte count, and for BY_CHAR its first byte
    ''' is the terminator. GenerateQueryString writes it into the query string unchanged.
    ''' </summary>
    Public Property StopValue() As String

        Get
            Return _stopValue
        End Get
        Set(value As String)
            _stopValue = value
        End Set
    End Property

    ''' <summary>
    ''' Only TEXT through NUMBER_BYTES_HIGHEST_LAST (0 to 4) are kept. Larger or negative values
    ''' become TEXT both when set and when read, so OLD, BINARY_HEX, ASCII, ASCII_BASE_16 and BIT
    ''' fall back to TEXT.
    ''' </summary>
    Public Property AnswerFormat() As AnswerFormat
        Get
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

    Public Property EndianType() As EndainType
        Get
            Return _endianType
        End Get
        Set(value As EndainType)
            _endianType = value
        End Set
    End Property

    ''' <summary>
    ''' Only HOUR, MINUTES and SECONDS are kept. Setting 3 or above is ignored and the previous unit
    ''' stays, while a negative value becomes HOUR; the getter still maps anything above 2 back to
    ''' HOUR.
    ''' </summary>
    Public Property ResponseUnits() As ResponseUnits
        Get
            If _responseUnits > 2 Then
                _responseUnits = ResponseUnits.HOUR
            End If
            If CInt(_responseUnits) < 0 Then
                _responseUnits = ResponseUnits.HOUR
            End If
            Return _responseUnits
        End Get
        Set(value As ResponseUnits)
            If CInt(value) < 0 Then
                value = ResponseUnits.HOUR
            End If
            If CInt(value) < 3 Then
                _responseUnits = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' The defaults start at the first byte, read to the end of the reply, and use plain text,
    ''' big-endian order and hours; the stop value is the text "0".
    ''' </summary>
    Dim _begin As Int32 = 1
    Private _stopF As StopField = StopField.END_OF_RES
    Private _stopValue As String = CStr(0)
    Private _answerFormat As AnswerFormat = AnswerFormat.TEXT
    Private _endianType As EndainType = EndainType.BIG_ENDIAN
    Private _responseUnits As ResponseUnits = ResponseUnits.HOUR
    Public _kdrString As String
    Public _bitNum As String = "0"

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Copies through the source's getters, so the copy gets normalized values; for example, a
    ''' stored Begin of 0 arrives as 1. _kdrString is not copied.
    ''' </summary>
    Public Sub New(ByVal queryformat As QueryFormat)
        _begin = queryformat.Begin
        _stopF = queryformat.StopF
        _stopValue = queryformat.StopValue
        _answerFormat = queryformat.AnswerFormat
        _endianType = queryformat.EndianType
        _responseUnits = queryformat.ResponseUnits
        _bitNum = queryformat._bitNum
    End Sub
    ''' <summary>
    ''' Compares each field against the other instance's normalized getter values, leaving out
    ''' _kdrString. A Nothing argument raises an exception on the first getter call.
    ''' </summary>
    Public Function SameAs(ByVal queryformat As QueryFormat) As Boolean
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
    ''' Takes a response byte array and parses it according to this query format's parameters.
    ''' </summary>
    ''' <param name="input">The input byte array.</param>
    ''' <returns>The parsed byte array.</returns>
    Public Function ParseResponseToBytes(ByVal input As Byte()) As Byte()
        ' An absent or empty reply yields Nothing rather than an empty array.
        If input Is Nothing OrElse input.Length = 0 Then Return Nothing
        Try
            'get answer format relevant part from buffer
            Dim sIndex As Integer = Math.Max(_begin - 1, 0)
            Dim iLength As Integer = input.Length - sIndex
            ' BY_LENGTH replaces the length with the numeric value of StopValue, decoded by the
            ' same helpers used for driver strings. A length that runs past the end of the reply
            ' makes Array.Copy throw, and the method then returns Nothing.
            If _stopF = StopField.BY_LENGTH Then
                iLength = Convert.ToInt32(BytesVectorToDecimal(Drivers.MixList2Bytes(_stopValue, False, True)))
            ElseIf _stopF = StopField.BY_CHAR Then
                Dim _strByte() As Byte = Drivers.MixList2Bytes(_stopValue, False, True)
                iLength = Array.IndexOf(input, _strByte(0), sIndex) - sIndex
            End If
            'Copy of bytes from original array
            Dim answerBuffer(iLength - 1) As Byte
            ' answerBuffer was declared with upper bound iLength - 1, so it holds exactly iLength
            ' bytes; a stop byte found right at the start gives an empty array.
            Array.Copy(input, sIndex, answerBuffer, 0, iLength)
            Return answerBuffer
        Catch ex As Exception
        End Try

        ' Reached only after an exception in the search, conversion or copy was caught above.
        Return Nothing
    End Function

    ''' <summary>
    ''' Takes a response byte array and parses it according to this query format's parameters.
    ''' The parsing always yields an integer.
    ''' </summary>
    ''' <param name="input">The input byte array.</param>
    ''' <returns>The integer result of the parsing if the parsing was successful; Nothing if a problem occured.</returns>
    Public Function ParseResponseToInt(ByVal input As Byte()) As Integer?
        ' Reuses the slice from ParseResponseToBytes, so Begin and the stop rule apply before
        ' decoding; a missing or empty slice yields Nothing.
        Dim answerBuffer() As Byte = ParseResponseToBytes(input)
        If answerBuffer Is Nothing OrElse answerBuffer.Length = 0 Then Return Nothing
        Try
            'get units multiplier
            Dim units As Integer = 1
            If _responseUnits = ResponseUnits.SECONDS Then
                units = 3600 'convert to hours
            ElseIf _responseUnits = ResponseUnits.MINUTES Then
                units = 60 'convert to hours
            End If
            'parse respose
            Dim value As Integer = 0
            ' TEXT matches none of these branches and so yields 0. NUMBER_AS_TEXT reads decimal
            ' ASCII digits, so "123" gives 123, while HEX_NUMBER_AS_TEXT reads "1F" as 31.
            If _answerFormat = AnswerFormat.NUMBER_AS_TEXT Then
                value = Convert.ToInt32(Text.Encoding.ASCII.GetString(answerBuffer))
            ElseIf _answerFormat = AnswerFormat.HEX_NUMBER_AS_TEXT Then
                value = Integer.Parse(Text.Encoding.ASCII.GetString(answerBuffer), Globalization.NumberStyles.HexNumber)
            ElseIf _answerFormat = AnswerFormat.NUMBER_BYTES_HIGHEST_FIRST Then
                ' Bytes are right-aligned in a four-byte buffer and read big-endian: {1, 2}
                ' becomes 00 00 01 02, i.e. 258. With more than four bytes, only the first four
                ' are used.
                Dim number32bit(3) As Byte
                Array.Copy(answerBuffer, 0, number32bit, Math.Max(0, (4 - answerBuffer.Length)), Math.Min(4, answerBuffer.Length))
                ' BitConverter uses the machine's byte order, so the buffer is reversed on
                ' little-endian hosts to read it as big-endian.
                If BitConverter.IsLittleEndian Then Array.Reverse(number32bit)
                value = BitConverter.ToInt32(number32bit, 0)
            ElseIf _answerFormat = AnswerFormat.NUMBER_BYTES_HIGHEST_LAST Then
                Dim number32bit(3) As Byte
                ' Bytes are placed from index 0 and read little-endian: {2, 1} becomes 02 01
                ' 00 00, i.e. 258. Longer input keeps only its first four bytes.
                Array.Copy(answerBuffer, 0, number32bit, 0, Math.Min(4, answerBuffer.Length))
                ' Mirrors the step above: the buffer is reversed only on big-endian hosts, so it
                ' is always read little-endian.
                If Not BitConverter.IsLittleEndian Then Array.Reverse(number32bit)
                value = BitConverter.ToInt32(number32bit, 0)
            End If
            ' The division gives a Double that is rounded back to Integer. For example, 7200
            ' seconds gives 2 hours, and 5400 seconds (1.5) is stored as 2.
            value = value / units
            Return value
        Catch ex As Exception
        End Try
        ' Reached when decoding fails, such as digit text that is not a valid Int32.
        Return Nothing
    End Function

End Class

''' <summary>
''' Wraps a ResultOperator and converts it to and from the labels stored in driver strings. Passing
''' ToString output back to the string constructor yields the same operator.
''' </summary>
Public Class ResultOperators
    Public _operator As ResultOperator = ResultOperator.EQUALT_TO

    Public Sub New()
        _operator = ResultOperator.EQUALT_TO
    End Sub

    Public Sub New(ByVal Status_ As ResultOperator)
        _operator = Status_
    End Sub

    ''' <summary>
    ''' Expects the exact labels produced by ToString; any other text leaves the default EQUALT_TO.
    ''' </summary>
    Public Sub New(ByVal opertor As String)
        Select Case opertor
            Case "= Equal To"
                _operator = ResultOperator.EQUALT_TO
            Case "</> Not Equal To"
                _operator = ResultOperator.NOT_EQUAL_TO
            Case "> Greater Than"
                _operator = ResultOperator.GREATER_THAN
            Case "< Less Than"
                _operator = ResultOperator.LESS_THAN
            Case ">= Greater Than or Equal To"
                _operator = ResultOperator.GREATER_THAN_OR_EQUALT_TO
            Case "<= Less Than or Equal To"
                _operator = ResultOperator.LESS_THAN_OR_EQUALT_TO
            Case ">< Between"
                _operator = ResultOperator.BETWEEN
        End Select
    End Sub

    Public Overrides Function ToString() As String
        Select Case _operator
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

    ''' <summary>
    ''' Gives compact symbols; BETWEEN returns the same label as ToString.
    ''' </summary>
    Public Function ToShortString() As String
        Select Case _operator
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
                Return ">< Between"
            Case Else
                Return ""
        End Select
    End Function
End Class

''' <summary>
''' Wraps a Status and maps it to and from the upper-case names used in driver strings.
''' </summary>
Public Class CommandStatus
    Public _status As Status = Status.OK

    Public Sub New()
        _status = Status.OK
    End Sub

    Public Sub New(ByVal Status_ As Status)
        _status = Status_
    End Sub

    ''' <summary>
    ''' Unrecognized names, including lower-case spellings, leave the default OK.
    ''' </summary>
    Public Sub New(ByVal Status_ As String)
        Select Case Status_
            Case "ERROR"
                _status = Status.ERR
            Case "NOTICE"
                _status = Status.NOTICE
            Case "OK"
                _status = Status.OK
            Case "WARNING"
                _status = Status.WARNING
        End Select
    End Sub

    ''' <summary>
    ''' Returns the same text as ToString; a value outside the named Status members gives "Ok".
    ''' </summary>
    Public Function ShortName() As String
        Select Case _status
            Case Status.ERR
                Return "ERROR"
            Case Status.NOTICE
                Return "NOTICE"
            Case Status.OK
                Return "OK"
            Case Status.WARNING
                Return "WARNING"
            Case Else
                Return "Ok"
        End Select
    End Function

    Public Overrides Function ToString() As String
        Select Case _status
            Case Status.ERR
                Return "ERROR"
            Case Status.NOTICE
                Return "NOTICE"
            Case Status.OK
                Return "OK"
            Case Status.WARNING
                Return "WARNING"
            Case Else
                Return "Ok"
        End Select
    End Function
End Class

Public Class QueryDetails
    ''' <summary>
    ''' Builds one line of the form ExpectedResult;{;key,operator,value;...}; followed by CRLF.
    ''' Entries with an empty or Nothing key or command string are skipped, and a missing operator
    ''' is set to EQUALT_TO in the caller's array. For example, key OK, operator EQUALT_TO and
    ''' command 5 with a non-text format give ExpectedResult;{;OK,= Equal To,5;}; plus CRLF.
    ''' </summary>
    Public Shared Function GetExpectedResultDRVString(ByVal currentQ As Query, ByVal exResult() As ExceptedResult) As String
        Dim countExResultPair As Int32 = 0
        Dim resultExpectations As String = "ExpectedResult;{;"
        Dim strResultOperator As String = ""
        For i As Int32 = 0 To exResult.Length - 1

            If exResult(i)._statusKey <> "" Then
                If exResult(i)._commandString <> "" Then
                    If exResult(i)._ResultOperator Is Nothing Then
                        exResult(i)._ResultOperator = New ResultOperators
                    End If
                    ' Only with a TEXT answer format is the command string rewritten through
                    ' CommandDataStringInDec; other formats write it as entered.
                    If currentQ.QueryFormat.AnswerFormat <> AnswerFormat.TEXT Then

                        strResultOperator = strResultOperator & exResult(i)._statusKey & "," & exResult(i)._ResultOperator.ToString _
                        & "," & exResult(i)._commandString & ";"
                    Else
                        strResultOperator = strResultOperator & exResult(i)._statusKey & "," & exResult(i)._ResultOperator.ToString _
          & "," & CommandDataStringInDec(exResult(i)._commandString, True) & ";"

                    End If

                End If

            End If
        Next
        ' When no entry qualifies, the whole line is omitted and an empty string is returned.
        If strResultOperator <> "" Then
            resultExpectations = resultExpectations & strResultOperator & "}" & ";" & vbCrLf

        Else

            Return String.Empty
        End If


        Return resultExpectations
    End Function
    ''' <summary>
    ''' Turns the command string into bytes through Drivers.MixList2Bytes. In byte mode, or when at
    ''' most one byte results, it returns the decimal form from BytesVectorToDecimal. Otherwise it
    ''' returns the BytesVectorToMix text with one surrounding double quote stripped from each end.
    ''' </summary>
    Public Shared Function CommandDataStringInDec(ByVal commandStr As String, Optional ByVal isBytes As Boolean = True) As String
        Dim bytes() As Byte = CommandDataToBytes(commandStr, isBytes)
        If (isBytes) OrElse bytes.Count() <= 1 Then
            Return BytesVectorToDecimal(bytes)
        Else
            Dim res As String = BytesVectorToMix(bytes, True)
            If res.StartsWith("""") Then
                res = res.Remove(0, 1)
            End If
            If res.EndsWith("""") Then
                res = res.Remove(res.Length - 1, 1)
            End If
            Return res
        End If
    End Function
    Public Shared Function CommandDataToBytes(ByVal commandStr As String, Optional ByVal isCheckAsByte As Boolean = True) As Byte()
        Return Drivers.MixList2Bytes(commandStr, False, isCheckAsByte)
    End Function
    ''' <summary>
    ''' Generates query string based on query parts.
    ''' </summary>
    ''' <param name="_queryFormat">Query Format</param>
    ''' <returns>generate query string from query part</returns>
    ''' <remarks> query string as start = 0,"L",4,"H","B","B"</remarks>
    Public Shared Function GenerateQueryString(ByVal _queryFormat As QueryFormat) As String

        Dim strQuery As String
        ' Begin is written zero-based. For example, Begin 1, BY_LENGTH, StopValue 4,
        ' HEX_NUMBER_AS_TEXT and HOUR give 0,"L",4,"H","B","H".
        strQuery = (_queryFormat.Begin - 1).ToString() & ","
        Select Case _queryFormat.StopF
            Case StopField.BY_CHAR
                strQuery = strQuery & """C"""
            Case StopField.BY_LENGTH
                strQuery = strQuery & """L"""
            Case StopField.END_OF_RES
                strQuery = strQuery & """E"""
        End Select
        ' An empty or Nothing StopValue is set to "0" on the caller's QueryFormat itself, not only
        ' in the output.
        If _queryFormat.StopValue = "" Then
            _queryFormat.StopValue = "0"
        End If
        strQuery = strQuery & "," & CStr(_queryFormat.StopValue) & ","
        Select Case _queryFormat.AnswerFormat
            Case AnswerFormat.TEXT
                ' TEXT returns at once with a fixed "B","B","T" tail, so no units letter is
                ' appended.
                Return strQuery & """B"",""B"",""T"""
            Case AnswerFormat.NUMBER_AS_TEXT
                strQuery = strQuery & """A"",""B"""
            Case AnswerFormat.HEX_NUMBER_AS_TEXT
                strQuery = strQuery & """H"",""B"""
            Case AnswerFormat.NUMBER_BYTES_HIGHEST_FIRST
                ' The first letter gives the encoding ("A" decimal text, "H" hex text, "B" bytes),
                ' and the second gives byte order ("B" highest first, "L" highest last).
                strQuery = strQuery & """B"",""B"""
            Case AnswerFormat.NUMBER_BYTES_HIGHEST_LAST
                strQuery = strQuery & """B"",""L"""
        End Select

        ' The getter yields only HOUR, MINUTES or SECONDS, so every non-TEXT query ends with a
        ' units letter.
        Select Case _queryFormat.ResponseUnits
            Case ResponseUnits.HOUR
                strQuery = strQuery & ",""H"""
            Case ResponseUnits.MINUTES
                strQuery = strQuery & ",""M"""
            Case ResponseUnits.SECONDS
                strQuery = strQuery & ",""S"""
        End Select
        Return strQuery
    End Function
End Class
