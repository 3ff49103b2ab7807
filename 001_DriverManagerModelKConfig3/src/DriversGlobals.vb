''' <summary>
''' Helpers that turn driver command bytes into display strings (quoted text mixed with hex, hex
''' only, decimal only), compare byte arrays, and build the comma-separated query and
''' expected-result strings used in driver definitions. CommandDataStringInDec is the shared path:
''' it parses a command string with Drivers.MixList2Bytes, then renders the bytes as decimal or as
''' the mixed form. The stored remote-control conversion runs ConvertFromRcToProntoString through
''' three private steps: locate the data after the third comma, unpack the byte-coded values, then
''' scale them and put a four-word header in front. The delegate properties at the end hold dialog
''' callbacks that start as Nothing until something assigns them.
''' </summary>
Public Module DriversGlobals

    Public Const MAX_COMMAND_LENGTH As Integer = 400
    Public Const MAX_COMMAND_NAME_LENGTH As Integer = 15
    Public Const POOLING_INTERVAL As Integer = 30
    Public Const QUERY_TIME_OUT As Integer = 5

    ''' <summary>
    ''' Wraps the ASCII decoding of the bytes in double quotes, and returns Nothing for a null
    ''' array; bytes above 0x7F decode as "?" under ASCII encoding.
    ''' </summary>
    Public Function BytesVectorToString(ByVal bytesVector As Byte()) As String
        Dim answerStr As String

        If bytesVector Is Nothing Then
            Return Nothing
        End If
        answerStr = """" & System.Text.Encoding.ASCII.GetString(bytesVector) & """"

        Return answerStr

    End Function
    ''' <summary>
    ''' Groups printable bytes into quoted runs and writes every other byte as 0xHH. For
    ''' {0x41,0x42,0x0D} the result is "AB",0x0D (with the quotes). With addQuotes False there are
    ''' no quotes or commas, giving AB0x0D. An empty or null array returns an empty string.
    ''' </summary>
    Public Function BytesVectorToMix(ByVal bytesVector As Byte(), Optional ByVal addQuotes As Boolean = True) As String
        Dim answerStr As String = ""
        Dim currentStr As String = ""
        Dim isLastCharString As Boolean = False
        Dim i As Integer

        If bytesVector Is Nothing Then Return String.Empty

        For i = 0 To bytesVector.Length - 1

            currentStr = ""

            ' The double quote (0x22) is sent to hex so that a quoted run can never hold a quote
            ' that would end it early.
            If bytesVector(i) >= &H20 And bytesVector(i) <= &H7E And bytesVector(i) <> &H22 Then
                currentStr = Chr(bytesVector(i))
                If Not isLastCharString AndAlso addQuotes Then
                    currentStr = """" & currentStr
                End If
                isLastCharString = True

            Else
                ' Pads to two hex digits, so 0xA becomes 0x0A.
                currentStr = bytesVector(i).ToString("X")
                If currentStr.Length = 1 Then currentStr = "0" & currentStr
                currentStr = "0x" & currentStr
                ' A hex byte that follows a text run first closes that run with a quote and a
                ' comma.
                If isLastCharString AndAlso addQuotes Then
                    currentStr = currentStr.Insert(0, """,")
                End If
                If addQuotes Then
                    currentStr = currentStr & ","
                End If
                isLastCharString = False
            End If

            answerStr = answerStr & currentStr

        Next
        ' Closes a text run that is still open at the end of the array.
        If isLastCharString AndAlso addQuotes Then answerStr = answerStr & """"
        ' A hex byte always adds a trailing comma, and this strips the one left after the last
        ' element.
        If answerStr.Length > 0 Then
            If answerStr.Chars(answerStr.Length - 1) = "," Then
                answerStr = answerStr.Remove(answerStr.Length - 1)
            End If
        End If
        Return answerStr
    End Function

    ''' <summary>
    ''' Builds 0xHH tokens joined by commas; {0x0A,0xFF} gives 0x0A,0xFF. An empty array gives an
    ''' empty string and a null array gives Nothing.
    ''' </summary>
    Public Function BytesVectorToHex(ByVal bytesVector As Byte()) As String

        Dim answerStr As String = ""
        Dim currentStr As String
        Dim i As Integer

        If bytesVector Is Nothing Then
            Return Nothing
        End If

        For i = 0 To bytesVector.Length - 1
            currentStr = bytesVector(i).ToString("X")
            If currentStr.Length = 1 Then currentStr = "0" & currentStr
            answerStr = answerStr + "0x" & currentStr & " "
        Next

        answerStr = answerStr.Trim.Replace(" ", ",")

        Return answerStr

    End Function

    ''' <summary>
    ''' Writes the bytes as comma-separated decimals; {10,255} gives 10,255. For an empty array
    ''' answerStr stays Nothing, Trim throws, and the Catch returns Nothing, the same result as for
    ''' a null array.
    ''' </summary>
    Public Function BytesVectorToDecimal(ByVal bytesVector As Byte()) As String

        Dim answerStr As String = Nothing
        Dim currentStr As String
        Dim i As Integer

        Try

            If bytesVector IsNot Nothing Then
                For i = 0 To bytesVector.Length - 1
                    currentStr = bytesVector(i).ToString
                    answerStr = answerStr & currentStr & " "
                Next

                answerStr = answerStr.Trim.Replace(" ", ",")
            End If

        Catch ex As Exception
            answerStr = Nothing
        End Try

        Return answerStr

    End Function

    ''' <summary>
    ''' Two null arrays count as equal, while one null and one non-null do not; otherwise the
    ''' lengths and then each byte must match. Neither array is changed, even though both are passed
    ''' ByRef.
    ''' </summary>
    Public Function CompareByteVectors(ByRef vector1 As Byte(), ByRef vector2 As Byte()) As Boolean
        Dim i As Integer

        If vector1 Is Nothing Or vector2 Is Nothing Then
            If vector1 Is Nothing And vector2 Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If

        If vector1.Length <> vector2.Length Then
            Return False
        End If

        For i = 0 To vector1.Length - 1
            If vector1(i) <> vector2(i) Then
                Return False
            End If
        Next
        Return True

    End Function

    ''' <summary>
    ''' Treats the command as a Pronto code when its mixed string, with the quotes removed, splits
    ''' on spaces into tokens that are all four characters long, such as 0000 006D 0022. Empty input
    ''' and any exception both give False.
    ''' </summary>
    Public Function IsProntoCommand(ByVal driversCommandBytes As Byte()) As Boolean
        Try
            Dim prontoString$ = BytesVectorToMix(driversCommandBytes)
            If Not String.IsNullOrWhiteSpace(prontoString) Then
                prontoString = prontoString.Replace("""", "")
                Dim prontoParts$() = prontoString.Split({" "c})
                Return prontoParts.All(Function(x) x.Length = 4)
            End If
        Catch ex As Exception
        End Try

        Return False
    End Function

    ''' <summary>
    ''' Turns each value into four uppercase hex digits with a space between them, so 109 becomes
    ''' 006D.
    ''' </summary>
    Public Function ConvertFromRcToProntoString(ByVal bytes As Byte()) As String
        Dim prontoIntArray As UInt16() = ConvertFromRcToProntoUIntArray(bytes)
        Dim prontoStr$ = ""
        For Each number As UInt16 In prontoIntArray
            prontoStr += $"{number.ToString("X4")} "
        Next

        Return prontoStr.Trim()
    End Function

    ''' <summary>
    ''' Gets command string or bytes string and conver them to decimal without "dec"
    ''' </summary>
    ''' <param name="commandStr">command string or bytes string to conver</param>
    ''' <param name="isBytes">is needed to convert string to bytes or mixed</param>
    ''' <returns>decimal string</returns>
    Public Function CommandDataStringInDec(ByVal commandStr As String, Optional ByVal isBytes As Boolean = True) As String
        ' The parse mode is also passed on as the second argument of MixList2Bytes.
        Dim bytes As Byte() = CommandDataToBytes(commandStr, isBytes)
        Dim strDec$

        ' Byte-mode input, or a result of at most one byte, is written in decimal. Otherwise the
        ' mixed form is used, with its outer quotes removed.
        If isBytes OrElse bytes.Count <= 1 Then
            strDec = BytesVectorToDecimal(bytes)
        Else
            strDec = BytesVectorToMix(bytes)
            If strDec.StartsWith("""") Then strDec = strDec.Remove(0, 1)
            If strDec.EndsWith("""") Then strDec = strDec.Remove(strDec.Length - 1, 1)
        End If

        Return strDec
    End Function
    Public Function CommandDataToBytes(ByVal commandStr As String, Optional ByVal isCheckAsByte As Boolean = True) As Byte()
        Return Drivers.MixList2Bytes(commandStr, False, isCheckAsByte)
    End Function

    ''' <summary>
    ''' Output order is: zero-based start (Begin - 1), stop-type letter, stop value, format letters,
    ''' unit letter. Begin=3, BY_LENGTH, StopValue "2", NUMBER_AS_TEXT, SECONDS gives
    ''' 2,"L",2,"A","B","S".
    ''' </summary>
    Public Function GenerateQueryString(ByVal queryFormat As QueryFormat) As String
        Dim generatedString As String
        generatedString = (queryFormat.Begin - 1).ToString & ","
        Select Case queryFormat.StopF
            Case StopField.BY_CHAR
                generatedString = generatedString & """C"""
            Case StopField.BY_LENGTH
                generatedString = generatedString & """L"""
            Case StopField.END_OF_RES
                generatedString = generatedString & """E"""
        End Select

        ' An empty stop value is written back to queryFormat as "0" before it is appended.
        If queryFormat.StopValue = "" Then
            queryFormat.StopValue = "0"
        End If

        generatedString = generatedString & "," & queryFormat.StopValue & ","

        Select Case queryFormat.AnswerFormat
            Case AnswerFormat.TEXT
                generatedString = generatedString & """B"",""B"",""T"""

                ' TEXT returns at this point, so its string never carries a unit letter.
                Return generatedString
            Case AnswerFormat.NUMBER_AS_TEXT
                generatedString = generatedString & """A"",""B"""
            Case AnswerFormat.HEX_NUMBER_AS_TEXT
                generatedString = generatedString & """H"",""B"""
            Case AnswerFormat.NUMBER_BYTES_HIGHEST_FIRST
                generatedString = generatedString & """B"",""B"""
            Case AnswerFormat.NUMBER_BYTES_HIGHEST_LAST
                generatedString = generatedString & """B"",""L"""
        End Select

        Select Case queryFormat.ResponseUnits
            Case ResponseUnits.HOUR
                generatedString = generatedString & ",""H"""
            Case ResponseUnits.MINUTES
                generatedString = generatedString & ",""M"""
            Case ResponseUnits.SECONDS
                generatedString = generatedString & ",""S"""
        End Select

        Return generatedString
    End Function
    ''' <summary>
    ''' Emits one "n = value" line (CRLF-terminated) for each expected result whose status key and
    ''' command string are both non-empty, numbering from 1 in the order the results appear.
    ''' </summary>
    Public Function GetExpectedResultKdrString(ByVal currentQ As Query, ByVal usedresultids As List(Of Integer)) As String
        Dim expectedResultStr As String = ""
        Dim i As Integer = 1

        For Each er As ExceptedResult In currentQ.QueryExceptedResult
            'this part needed for queqy with answer format - text case
            If er._statusKey <> "" Then
                If er._commandString <> "" Then
                    If currentQ.QueryFormat.AnswerFormat = AnswerFormat.TEXT Then
                        Try
                            ' if text case's answers are in resultids list - change answers to response case
                            If usedresultids.Contains(i - 1) Then
                                expectedResultStr = expectedResultStr + i.ToString + " = " +
                                        CommandDataStringInDec(er._commandString) + vbCrLf
                            End If
                            i += 1
                        Catch ex As Exception
                        End Try
                    Else
                        Select Case er._ResultOperator._operator
                            Case ResultOperator.BETWEEN
                                Try
                                    ' Needs two comma-separated integers in either order; "40,10"
                                    ' becomes "<40,>10". A missing part or a value that is not a
                                    ' valid Int16 throws into the Catch, which skips the entry
                                    ' without advancing i.
                                    Dim minMaxValue$() = er._commandString.Split(",")
                                    Dim min% = Math.Min(Convert.ToInt16(minMaxValue(0)), Convert.ToInt16(minMaxValue(1)))
                                    Dim max% = Math.Max(Convert.ToInt16(minMaxValue(0)), Convert.ToInt16(minMaxValue(1)))
                                    expectedResultStr = expectedResultStr + i.ToString + " = " + """" + "<" + max.ToString + ",>" + min.ToString + """" + vbCrLf
                                    i += 1
                                Catch ex As Exception
                                End Try

                            Case Else
                                ' isBytes is False here, so a value of several bytes appears in
                                ' the mixed form and a single byte in decimal. It follows the
                                ' operator's short string inside quotes.
                                expectedResultStr = expectedResultStr + i.ToString + " = " + """" + er._ResultOperator.ToShortString + CommandDataStringInDec(er._commandString, False) + """" + vbCrLf
                                i += 1
                        End Select
                    End If
                End If
            End If
        Next

        Return expectedResultStr
    End Function

    ''' <summary>
    ''' Returns a fixed subfolder under Documents, or under the Desktop if Documents is missing.
    ''' Neither folder is created here. The result is an empty string when neither base exists or
    ''' when the lookup throws.
    ''' </summary>
    Public Function GetDefaultWorkingDirectory() As String
        'Initialize to the documents folder on the user's management computer
        Try
            Dim MyDocumentsPath As String = My.Computer.FileSystem.SpecialDirectories.MyDocuments
            If System.IO.Directory.Exists(MyDocumentsPath) Then
                Return MyDocumentsPath & "\Telvilor\Telvilor K-Config3"
            End If

            Dim desktop As String = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            If (System.IO.Directory.Exists(desktop)) Then
                Return desktop & "\Telvilor\Telvilor K-Config3"
            End If
        Catch ex As Exception

        End Try
        Return String.Empty
    End Function

    Private Function ConvertFromRcToProntoUIntArray(bytes As Byte()) As UInt16()
        ' If there are fewer than three commas, GetRowDataIndex returns 0, so reading starts at
        ' byte 1.
        Dim indexOfCommaStart As Integer = GetRowDataIndex(bytes)
        Dim commandDataStartIndex As Integer = indexOfCommaStart + 1
        ' Despite its name, this is a length: everything after the third comma except the last
        ' four bytes. With 20 bytes and the third comma at index 5, bytes 6 to 15 (10 bytes) are
        ' copied.
        Dim commandDataEndIndex As Integer = bytes.Count - commandDataStartIndex - 4
        Dim lineBytes As Byte() = New Byte(commandDataEndIndex - 1) {}
        Array.Copy(bytes, commandDataStartIndex, lineBytes, 0, commandDataEndIndex)
        Dim lineIntArray As UInt16() = DecryptDataReceived(lineBytes)
        Dim freqRatio As Double = 2.631578947368421
        Dim prontoFreq As UInt16 = 109
        For index = 0 To lineIntArray.Count - 1
            ' Each value is divided by freqRatio and then rounded to the nearest whole number by
            ' CUShort, so 263 becomes 100.
            lineIntArray(index) = CUShort(lineIntArray(index) / freqRatio)
        Next
        Dim prontoIntArray As UInt16() = New UInt16(lineIntArray.Length + 3) {}
        prontoIntArray(0) = 0
        prontoIntArray(1) = prontoFreq
        ' The pair count also goes through CUShort's banker's rounding, so 5 values give 2.
        prontoIntArray(2) = CUShort(lineIntArray.Count / 2)
        prontoIntArray(3) = 0
        For index As Integer = 0 To lineIntArray.Count - 1
            prontoIntArray(4 + index) = lineIntArray(index)
        Next

        Return prontoIntArray
    End Function
    ''' <summary>
    ''' Returns the index of the third comma byte (44). It returns 0 when there are fewer than three
    ''' commas, which is the same as a comma at index 0.
    ''' </summary>
    Private Function GetRowDataIndex(data As Byte()) As Integer
        Dim commaByte As Byte = 44
        Dim commaCounter As Integer = 0
        For index As Integer = 0 To data.Count() - 1
            If data(index) = commaByte Then
                commaCounter += 1
            End If

            If commaCounter = 3 Then
                Return index
            End If
        Next

        Return 0
    End Function
    ''' <summary>
    ''' A 0xFF byte marks a big-endian 16-bit value held in the next two bytes; any other byte is a
    ''' value on its own. {0x10,0xFF,0x01,0x2C} becomes {16,300}.
    ''' </summary>
    Private Function DecryptDataReceived(bytes As Byte()) As UInt16()
        Dim values As List(Of UInt16) = New List(Of UInt16)()
        For index As Integer = 0 To bytes.Count() - 1
            ' When 0xFF sits in the last two positions it is kept as the plain value 255, because
            ' there are not two bytes left to read.
            If bytes(index) = &HFF AndAlso index + 2 < bytes.Count() Then
                values.Add(CUShort(bytes(index + 1) * 256 + bytes(index + 2)))
                ' Changing the loop variable inside a VB For loop does take effect, so the two
                ' bytes just consumed are skipped.
                index += 2
            Else
                values.Add(CUShort(bytes(index)))
            End If
        Next

        Return values.ToArray()
    End Function

    ''' <summary>
    ''' Callbacks for dialogs and messages that this module's callers use. Each is Nothing until
    ''' assigned, and invoking one that is still unassigned throws a NullReferenceException.
    ''' </summary>
    Public Property GetDuplicateCommandDlgResult As Func(Of DuplicateCommandData, Integer)
    Public Property GetDriverManagerDlgGroupNameByCommand As Func(Of Drivers, DriverTreeNode, String, String)
    Public Property ShowMessage As Action(Of String, String)
    Public Property ShowMessageDialog As Func(Of String, Boolean)
    Public Property GetDialogMessageResult As Func(Of String, String, Boolean)
    Public Property GetOpenFileDialogResult As Func(Of String, String, String, String())
    Public Property ShowInputBoxDialog As Func(Of String, String, String, String)
    Public Property ShowListDialog As Func(Of List(Of String), String, String, String)
    Public Property GetEthernetPropertiesDialog As Func(Of EthernetProperties, EthernetProperties)
    Public Property ShowOpenFileDialog As Func(Of String, String, String)
    Public Property ShowSaveFileDialog As Func(Of String, String, String, String, String)
End Module
