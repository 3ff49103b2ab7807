Imports KMain
Imports KMain.KControls
Imports System.Text
Imports System.Text.RegularExpressions

Public Module DriversGlobals

    Public Const MAX_COMMAND_LENGTH As Integer = 400

    Public Const POOLING_INTERVAL As Integer = 30  'seconds

    Public Const QUERY_TIME_OUT As Integer = 5   'seconds


    ''' <summary>
    ''' Decodes the bytes as ASCII and wraps the text in double quotes. Bytes above 127 come out as
    ''' question marks. Nothing in gives Nothing out, not an empty string.
    ''' </summary>
    Public Function BytesVectorToString(bytesVector As Byte()) As String
        If (bytesVector Is Nothing) Then
            Return Nothing

        End If
        Dim fullString As String = """" & Encoding.ASCII.GetString(bytesVector) & """"

        Return fullString
    End Function

    ''' <summary>
    ''' Renders bytes as quoted runs of text mixed with 0xHH codes, separated by commas, so
    ''' {&amp;H41,&amp;H42,&amp;H0D,&amp;H43} becomes "AB",0x0D,"C". Unlike the other converters
    ''' here, Nothing gives String.Empty.
    ''' </summary>
    Public Function BytesVectorToMix(bytesVector As Byte()) As String
        Dim FullText As String = ""
        Dim SmallText As String = ""
        Dim WasAsciiChar As Boolean = False

        If (bytesVector Is Nothing) Then
            Return String.Empty
        End If
        Dim Length As Integer = bytesVector.Length

        For ByteIndex As Integer = 0 To Length - 1
            SmallText = ""
            ' Printable ASCII from space to tilde stays as text, except the double quote (34).
            ' That byte is written as hex so it cannot close a quoted run early.
            If bytesVector(ByteIndex) >= CByte(32) And bytesVector(ByteIndex) <= CByte(126) And bytesVector(ByteIndex) <> CByte(34) Then
                SmallText = Chr(bytesVector(ByteIndex))

                ' A quote opens only at the start of a text run; WasAsciiChar records whether the
                ' previous byte was text.
                If WasAsciiChar = False Then
                    SmallText = """" + SmallText
                End If
                WasAsciiChar = True
            Else
                ' Hex is padded to two digits, so 13 becomes D, then 0D, then 0x0D.
                SmallText = bytesVector(ByteIndex).ToString("X")

                If SmallText.Length = 1 Then
                    SmallText = "0" & SmallText
                End If
                SmallText = "0x" & SmallText

                ' Closes the open quoted run before the first hex byte that follows it.
                If WasAsciiChar Then
                    SmallText = """," & SmallText
                End If

                SmallText = SmallText & ","
                WasAsciiChar = False
            End If
            FullText &= SmallText
        Next

        ' A run of text at the very end is still open here and needs its closing quote.
        If WasAsciiChar Then
            FullText &= """"
        End If

        ' Only output that ends in a hex byte has a trailing comma to drop; for example, {1}
        ' yields 0x01 rather than 0x01,.
        If FullText.Length > 0 Then
            If (FullText(FullText.Length - 1) = ",") Then
                FullText = FullText.Remove(FullText.Length - 1)
            End If
        End If

        Return FullText
    End Function
    ''' <summary>
    ''' Formats every byte as a two-digit 0xHH code joined by commas, so {1,255} gives 0x01,0xFF.
    ''' Nothing gives Nothing, and an empty array gives an empty string.
    ''' </summary>
    Public Function BytesVectorToHex(bytesVector As Byte()) As String
        Dim NewCode As String = ""
        Dim Code As String
        If (bytesVector Is Nothing) Then
            Return Nothing
        End If
        For I As Integer = 0 To bytesVector.Length - 1
            Code = bytesVector(I).ToString("X")
            If (Code.Length = 1) Then
                Code = "0" + Code
            End If
            NewCode &= "0x" & Code & " "
        Next

        ' Spaces act as temporary separators. Trimming first and then turning them into commas
        ' leaves no trailing comma.
        NewCode = NewCode.Trim().Replace(" ", ",")

        Return NewCode
    End Function

    ''' <summary>
    ''' Joins decimal byte values with commas, so {1,255} gives 1,255. For an empty array NewCode
    ''' stays Nothing, the Trim call throws, and the Catch returns Nothing. A Nothing array also
    ''' returns Nothing.
    ''' </summary>
    Public Function BytesVectorToDecimal(bytesVector As Byte()) As String
        Dim NewCode As String = Nothing
        Dim Code As String
        Try
            If bytesVector IsNot Nothing Then
                For I As Integer = 0 To bytesVector.Length - 1
                    Code = bytesVector(I).ToString
                    NewCode &= Code & " "
                Next

                NewCode = NewCode.Trim().Replace(" ", ",")
            End If
        Catch ex As Exception
            NewCode = Nothing
        End Try
        Return NewCode
    End Function
    ''' <summary>
    ''' Validate the command name according to the 3.3 standards
    ''' </summary>
    ''' <param name="txtBox">Command name box</param>
    Public Sub ValidateCommandName(txtBox As KEdit)
        ' Both typed overloads hand the control to DoValidateCommandName, which works out the
        ' actual type itself.
        DoValidateCommandName(txtBox)
    End Sub

    ''' <summary>
    ''' Validate the command name according to the 3.3 standards
    ''' </summary>
    ''' <param name="txtBox">Command name box</param>
    Public Sub ValidateCommandName(txtBox As TextBox)
        DoValidateCommandName(txtBox)
    End Sub

    ''' <summary>
    ''' Validate the command name according to the 3.3 standards
    ''' </summary>
    ''' <param name="boxControl">Command name box</param>
    Public Sub DoValidateCommandName(boxControl As Object)
        ' Any exception is swallowed and the call simply returns.
        Try
            Dim infoTextBox As TextBox = TryCast(boxControl, TextBox)
            Dim infoKEdit As KEdit = TryCast(boxControl, KEdit)

            ' Controls of any other type are ignored.
            If infoTextBox Is Nothing AndAlso
             infoKEdit Is Nothing Then Return

            Dim nameLength As Integer = 16
            ' For a KEdit, the focus test looks at its child controls instead of the KEdit itself.
            Dim hasFocus As Boolean = If(infoTextBox IsNot Nothing,
                                         infoTextBox.Focused,
                                         infoKEdit.Controls.Cast(Of Control).Any(Function(x) x.Focused))

            Dim origText As String = If(infoTextBox IsNot Nothing, infoTextBox.Text, infoKEdit.EditText)

            ' Keeps only ASCII letters, digits and underscores, then cuts the result to 16
            ' characters, so "ab c#d" becomes "abcd". The regex check drops non-ASCII letters that
            ' Char.IsLetterOrDigit alone would accept.
            Dim newText As String = New String(origText.Where(
                                                Function(x)
                                                    Return (Char.IsLetterOrDigit(x) AndAlso System.Text.RegularExpressions.Regex.IsMatch(x, "^[a-zA-Z0-9]*$")) OrElse x = "_"
                                                End Function).
                                               Take(nameLength).ToArray())

            ' Correction happens only while the box has focus, so text set from code while it is
            ' unfocused is left as it is.
            If hasFocus AndAlso origText <> newText Then
                Dim propsBackColor As Color
                System.Media.SystemSounds.Beep.Play()      'Play Sound

                If (infoTextBox IsNot Nothing) Then
                    propsBackColor = infoTextBox.BackColor
                    infoTextBox.BackColor = Color.LightCoral
                Else
                    propsBackColor = infoKEdit.BackColor
                    infoKEdit.BackColor = Color.LightCoral
                End If

                ' This Static flag is shared by every call and every box, so only one flash timer
                ' runs at a time. Further invalid keystrokes within the 100 ms still turn the box
                ' red but start no new timer.
                Static ValidatingName As Boolean = False

                If ValidatingName = False Then     'start flashing
                    ValidatingName = True
                    ' System.Timers.Timer raises Elapsed on a worker thread, so the colour restore
                    ' is sent to the UI thread with BeginInvoke. Stopping the timer inside the
                    ' handler makes it fire once.
                    Dim timer As New Timers.Timer(100)
                    AddHandler timer.Elapsed, Sub()
                                                  timer.Stop()
                                                  ValidatingName = False
                                                  If (infoTextBox IsNot Nothing) Then
                                                      infoTextBox.BeginInvoke(Sub()
                                                                                  infoTextBox.BackColor = propsBackColor
                                                                              End Sub)
                                                  Else
                                                      infoKEdit.BeginInvoke(Sub()
                                                                                infoKEdit.BackColor = propsBackColor
                                                                            End Sub)
                                                  End If
                                              End Sub
                    timer.Start()      'stop flashing
                End If

                ' The caret moves back one place so it sits where the rejected character was, on
                ' the assumption that one character was removed.
                If (infoTextBox IsNot Nothing) Then
                    Dim selectionStart As Integer = infoTextBox.SelectionStart
                    infoTextBox.Text = newText     'Update text2

                    infoTextBox.SelectionStart = selectionStart - 1
                Else
                    Dim selectionStart As Integer = infoKEdit.SelectionStart
                    infoKEdit.EditText = newText     'Update text2

                    infoKEdit.SelectionStart = selectionStart - 1
                End If

            End If

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' Validate the command name according to the 3.3 standards
    ''' </summary>
    ''' <param name="name">Command name string to validate</param>
    ''' <returns>True if the name is valid, false otherwise.</returns>
    Public Function ValidateCommandName(name As String) As Boolean
        ' Rejects names over 16 characters first, then anything not made only of ASCII letters,
        ' digits and underscore; each rejection shows a dialog. An empty name fails the pattern
        ' because it needs at least one character. A Nothing name throws on Length and ends at the
        ' final Return False with no dialog.
        Try
            If name.Length > 16 Then
                MessageDialog.ShowDialog("Name cannot exceed 16 chars.", False)
                Return False
            End If

            'Carriage Return (CR), 
            'Line Feed (LF), 
            'Horizontal Tabulation (TAB), 
            'Space (SP),
            'Number sign (#), 
            'Less than (<), 
            'Greater than (>), 
            'Left curly bracket ({), 
            'Right curly bracket (}). 
            Dim pattern As String = "^[a-zA-Z0-9_]+$"

            Dim r As Regex = New Regex(pattern)

            If r.IsMatch(name) Then
                Return True
            Else
                MessageDialog.ShowDialog("Name can only contain Alpha Numeric and Underscore chars.", False)
                Return False
            End If
        Catch ex As Exception
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Two Nothing vectors count as equal and a single Nothing as unequal. Otherwise it compares
    ''' the lengths, then each byte in order, stopping at the first difference.
    ''' </summary>
    Public Function CompareByteVectors(ByRef vector1 As Byte(), ByRef vector2 As Byte()) As Boolean

        If (vector1 Is Nothing) Or (vector2 Is Nothing) Then
            If vector1 Is Nothing And vector2 Is Nothing Then
                Return True
            Else
                Return False
            End If
        End If

        If (vector1.Length <> vector2.Length) Then
            Return False
        End If

        For Index As Integer = 0 To vector1.Length - 1
            If (vector1(Index) <> vector2(Index)) Then
                Return False
            End If
        Next

        Return True

    End Function

    ''' <summary>
    ''' Renders the bytes with BytesVectorToMix, strips the quotes, and returns True only if every
    ''' space-separated piece is exactly four characters. For example, the text 0000 006D gives the
    ''' pieces 0000 and 006D, so the result is True. Empty or Nothing input, or any exception, gives
    ''' False.
    ''' </summary>
    Public Function IsProntoCommand(driversCommandBytes As Byte()) As Boolean
        Try
            Dim ZeroXFormat = BytesVectorToMix(driversCommandBytes)

            If (Not String.IsNullOrWhiteSpace(ZeroXFormat)) Then
                ZeroXFormat = ZeroXFormat.Replace("""", "")
                Dim All = ZeroXFormat.Split(" "c)
                Return All.All(Function(x) x.Length = 4)
            End If
        Catch
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Each word from ConvertFromRcToProntoUIntArray is printed as four uppercase hex digits,
    ''' separated by single spaces, so 109 becomes 006D.
    ''' </summary>
    Public Function ConvertFromRcToProntoString(bytes As Byte()) As String
        Dim data() = ConvertFromRcToProntoUIntArray(bytes)
        Dim prontoString As String = ""
        For Each ni In data
            prontoString += String.Format("{0} ", ni.ToString("X4"))
        Next
        Return prontoString.Trim
    End Function
    ''' <summary>
    ''' The payload starts after the third comma, and the last four bytes are dropped. For example,
    ''' with 20 bytes and the third comma at index 5, firstIdx is 6 and lastIdx is 10, so bytes 6 to
    ''' 15 are copied. Note that lastIdx is a count, not an index.
    ''' </summary>
    Private Function ConvertFromRcToProntoUIntArray(bytes As Byte()) As UInt16()
        Dim firstIdx = GetRowDataIndex(bytes) + 1
        Dim lastIdx = bytes.Count() - firstIdx - 4
        Dim newBytes(lastIdx - 1) As Byte
        Array.Copy(bytes, firstIdx, newBytes, 0, lastIdx)
        ' Expands the escaped 16-bit values before scaling.
        Dim rowData() = DecryptDataReceived(newBytes)

        Dim Frequency As Double = 2.631578947368421
        Dim PreambleJump As UInt16 = &H6D
        For i = 0 To rowData.Count - 1
            ' Each value is divided by Frequency and rounded, so 263 gives 99.94 and becomes 100.
            rowData(i) = Math.Round(rowData(i) / Frequency)
        Next

        ' Four header words come before the data: 0, PreambleJump, half the data count, and 0.
        ' Math.Round rounds halves to even, so 5 values give 2 and 7 values give 4.
        Dim toRetData(rowData.Length + 3) As UInt16
        toRetData(0) = 0
        toRetData(1) = PreambleJump
        toRetData(2) = Math.Round(rowData.Count / 2)
        toRetData(3) = 0
        For i = 0 To rowData.Count - 1
            toRetData(4 + i) = rowData(i)
        Next

        Return toRetData
    End Function
    ''' <summary>
    ''' Returns the index of the third comma byte, or 0 if there are fewer than three commas, in
    ''' which case the caller starts copying at index 1.
    ''' </summary>
    Private Function GetRowDataIndex(data As Byte()) As Integer
        Dim StartPacketByte As Byte = CByte(Asc(","))
        Dim CommaCounter As Integer = 0
        For i = 0 To data.Count - 1
            If data(i) = StartPacketByte Then
                CommaCounter += 1
            End If
            If CommaCounter = 3 Then
                Return i
            End If
        Next

        Return 0
    End Function

    ''' <summary>
    ''' An &amp;HFF byte followed by two more bytes marks a big-endian 16-bit value, so FF 01 2C
    ''' gives 300. Changing i inside the For loop skips the two bytes just used. An &amp;HFF too
    ''' close to the end is kept as the plain value 255.
    ''' </summary>
    Private Function DecryptDataReceived(bytes As Byte()) As UInt16()
        Dim BytesList As New List(Of UInt16)
        For i As Integer = 0 To bytes.Count - 1
            If bytes(i) = &HFF AndAlso i + 2 < bytes.Count Then
                BytesList.Add(CUShort(bytes(i + 1) * 256 + bytes(i + 2)))
                i += 2
            Else
                BytesList.Add(CUShort(bytes(i)))
            End If
        Next
        Return BytesList.ToArray
    End Function
End Module
