Imports System.Security.Cryptography
Imports System.IO

Public Class Encryption
    ''' <summary>
    ''' Password text from which the AES key and IV are derived for encrypted loads and saves. It
    ''' keeps its initial value until Init runs, so Init must be called before any encrypted
    ''' LoadFile or SaveFile.
    ''' </summary>
    Shared specialFileName As String = String.Empty

    'calculate a 256 bit key for AES-256 out of the password
    Private Shared Function CreateKey(strPassword As String) As Byte()
        ' Each character's Asc code is cast to a byte, so a character whose code is above 255
        ' makes CByte throw. The SHA-512 digest is 64 bytes, and its first 32 become the key.
        Dim chrData() As Char = strPassword.ToCharArray
        Dim intLength As Integer = chrData.GetUpperBound(0)
        Dim bytDataToHash(intLength) As Byte

        For i = 0 To chrData.GetUpperBound(0)
            bytDataToHash(i) = CByte(Asc(chrData(i)))
        Next

        Dim hash As New SHA512Managed()
        Dim hashValue() As Byte = hash.ComputeHash(bytDataToHash)

        Dim bytResult(31) As Byte
        For i = 0 To 31
            bytResult(i) = hashValue(i)
        Next

        Return bytResult
    End Function

    'calculate a 128 bit key for the initialization vector out of the password
    Private Shared Function CreateIV(strPassword As String) As Byte()
        Dim chrData() As Char = strPassword.ToCharArray
        Dim intLength As Integer = chrData.GetUpperBound(0)
        Dim bytDataToHash(intLength) As Byte

        For i = 0 To chrData.GetUpperBound(0)
            bytDataToHash(i) = CByte(Asc(chrData(i)))
        Next

        Dim hash As New SHA512Managed()
        Dim hashValue() As Byte = hash.ComputeHash(bytDataToHash)

        Dim bytResult(15) As Byte
        ' Takes digest bytes 32 to 47, so the IV never overlaps the key bytes from CreateKey even
        ' though both come from one hash of the same password.
        For i = 32 To 47
            bytResult(i - 32) = hashValue(i)
        Next

        Return bytResult
    End Function

    ''' <summary>
    ''' Rebuilds the password one letter at a time. Resetting it to empty first stops repeated calls
    ''' from appending twice.
    ''' </summary>
    Public Shared Sub Init()
        specialFileName = ""
        specialFileName += "P"
        specialFileName += "A"
        specialFileName += "S"
        specialFileName += "S"
        specialFileName += "W"
        specialFileName += "O"
        specialFileName += "R"
        specialFileName += "D"
        specialFileName += "_"
        specialFileName += "K"
        specialFileName += "E"
        specialFileName += "Y"
    End Sub

    ''' <summary>
    ''' Tries the encrypted format first and, if that fails, reads the file raw without decryption.
    ''' Returns Nothing only when both attempts fail; otherwise it returns a stream positioned at 0.
    ''' </summary>
    Public Shared Function LoadFile(fileName As String) As MemoryStream
        Dim ms As New MemoryStream()

        ' When reading, only the length of the header text matters: that many bytes are skipped
        ' before the ciphertext.
        If Not Encryption.LoadFile(fileName, "DRIVER_FILE_KEY_PLACEHOLDER", ms) Then
            ' A fresh stream keeps anything written by the failed attempt out of the raw read.
            ms = New MemoryStream()
            If Not Encryption.LoadFile(fileName, "", ms, True) Then
                ms = Nothing
            End If
        End If

        Return ms
    End Function

    ''' <summary>
    ''' In decrypt mode, everything after the header is buffered in memory and decrypted only after
    ''' the file is closed. In raw mode every byte, header included, goes straight to outputStream.
    ''' Returns False if opening or reading throws, or if decryption fails.
    ''' </summary>
    Public Shared Function LoadFile(fileName As String, fileHeader As String, outputStream As Stream, Optional skipDecryption As Boolean = False) As Boolean
        Dim fs As FileStream = Nothing

        Dim wholeSteam As New MemoryStream


        Try
            fs = New FileStream(fileName, FileMode.Open)

            If skipDecryption = False Then
                Dim fh As String = String.Empty

                ' Moves the file position past as many bytes as fileHeader has characters.
                For i = 0 To fileHeader.Length - 1
                    fh &= Chr(fs.ReadByte())
                Next
            End If

            Dim block(4096 - 1) As Byte
            Dim ofs As Integer = 0
            Dim size As Integer = 4096
            Dim tsize As Integer = outputStream.Length

            ' Copies in 4096-byte chunks, shrinking the last chunk to whatever remains in the
            ' file.
            While (fs.Position < fs.Length)
                If (size > fs.Length - fs.Position) Then
                    size = fs.Length - fs.Position
                End If

                fs.Read(block, ofs, size)
                If skipDecryption Then
                    outputStream.Write(block, 0, size)
                    outputStream.Flush()
                Else
                    wholeSteam.Write(block, 0, size)
                    wholeSteam.Flush()
                End If
            End While

        Catch ex As Exception
            Return False
        Finally
            If (fs IsNot Nothing) Then
                fs.Close()

            End If
        End Try

        ' Rewinds the buffer so decryption reads from its first byte.
        wholeSteam.Seek(0, SeekOrigin.Begin)

        If skipDecryption = False Then

            ' A wrong password or damaged data makes decryption fail inside EncryptOrDecrypt,
            ' which reports it here as False.
            If EncryptOrDecrypt(wholeSteam, specialFileName, CryptoAction.ActionDecrypt, outputStream) = False Then
                Return False
            End If
        End If

        wholeSteam.Close()
        ' Callers receive the output positioned at the start, ready to read.
        outputStream.Seek(0, SeekOrigin.Begin)
        Return True

    End Function

    ''' <summary>
    ''' Encrypts the whole input from its start into memory, then writes the header text byte by
    ''' byte followed by the ciphertext, replacing any existing file. On success the input stream is
    ''' closed, so callers must not reuse it; if encryption fails it stays open.
    ''' </summary>
    Public Shared Function SaveFile(fileName As String, fileHeader As String, inputStream As Stream) As Boolean
        'Declare the streams and the file
        Dim encryptedBuffer As New MemoryStream()

        inputStream.Seek(0, SeekOrigin.Begin)

        ' Encrypt the selected file.
        If (EncryptOrDecrypt(inputStream, specialFileName, CryptoAction.ActionEncrypt, encryptedBuffer) = False) Then
            Return False
        End If

        inputStream.Close()

        Dim fs As FileStream = Nothing
        ' Now that we have the file encrypted in the buffer, we can save it.
        encryptedBuffer.Seek(0, SeekOrigin.Begin)
        Try
            fs = New FileStream(fileName, FileMode.Create)

            ' Each header character is written as its Asc code, one byte each, which matches the
            ' number of bytes LoadFile skips.
            For i = 0 To fileHeader.Length - 1
                fs.WriteByte(Asc(fileHeader(i)))
            Next

            Dim block(4096 - 1) As Byte
            Dim ofs As Integer = 0
            Dim size As Integer = 4096
            Dim tsize As Integer = encryptedBuffer.Length

            ' Chunked copy of the ciphertext, mirroring the read loop in LoadFile.
            While (encryptedBuffer.Position < encryptedBuffer.Length)
                If (size > encryptedBuffer.Length - encryptedBuffer.Position) Then
                    size = encryptedBuffer.Length - encryptedBuffer.Position
                End If
                encryptedBuffer.Read(block, ofs, size)
                fs.Write(block, 0, size)
                fs.Flush()
            End While

        Catch ex As Exception
            Return False
        Finally
            If fs IsNot Nothing Then
                fs.Close()


            End If
        End Try

        Return True

    End Function

    ''' <summary>
    ''' Derives the key and IV from password, then pushes the input, from its current position,
    ''' through a Rijndael CryptoStream in write mode into the output. The output is truncated
    ''' first, so it must be seekable. With a 32-byte key and the default 128-bit block, this is
    ''' AES-256 in the default CBC mode with PKCS7 padding.
    ''' </summary>
    Public Shared Function EncryptOrDecrypt(ByRef strInputStream As System.IO.Stream,
                                            password As String,
                                            Direction As CryptoAction,
                                            ByRef strOutputStream As System.IO.Stream) As Boolean
        Dim bytKey() As Byte = CreateKey(password)
        Dim bytIV() As Byte = CreateIV(password)

        Dim Counter As Long
        Dim FileSize As Long
        Dim intReadSize As Integer


        Try
            Dim bytBuffer(4096) As Byte

            Counter = 0
            FileSize = strInputStream.Length


            ' Use RijndaelManaged to encrypt the input.
            ' GetDecryptor works for both directions.
            Dim objCSP As New System.Security.Cryptography.RijndaelManaged
            Dim csDecrypted As CryptoStream

            objCSP.Padding = PaddingMode.PKCS7

            'truncate the output stream to 0 bytes
            strOutputStream.SetLength(0)
            Select Case Direction
                Case CryptoAction.ActionEncrypt
                    csDecrypted = New CryptoStream(strOutputStream, objCSP.CreateEncryptor(bytKey, bytIV), CryptoStreamMode.Write)

                Case CryptoAction.ActionDecrypt
                    csDecrypted = New CryptoStream(strOutputStream, objCSP.CreateDecryptor(bytKey, bytIV), CryptoStreamMode.Write)

                Case Else
                    Throw New ArgumentException()
            End Select

            ' Read returns the number of bytes it actually read, and only that many are passed on.
            While (strInputStream.Position < strInputStream.Length)
                intReadSize = strInputStream.Read(bytBuffer, 0, 4096)
                csDecrypted.Write(bytBuffer, 0, intReadSize)
                csDecrypted.Flush()
                Counter += intReadSize
            End While

            ' Writes the final padded block; when decrypting, this is where the padding check
            ' catches a wrong key or damaged data. The CryptoStream is not disposed, because
            ' disposing it would close strOutputStream, which LoadFile still seeks afterwards.
            csDecrypted.FlushFinalBlock()

        Catch When Err.Number = 53
            Return False
        Catch excpt As Exception
            Return False

        End Try

        Return True

    End Function

    ''' <summary>
    ''' Values 1 and 2 choose the encryptor or decryptor in EncryptOrDecrypt; any other value is
    ''' rejected there.
    ''' </summary>
    Public Enum CryptoAction
        '''<summary>
        '''	Data will be encrypted.
        '''</summary>
        ActionEncrypt = 1

        '''<summary>
        '''	Data will be decrypted.
        '''</summary>
        ActionDecrypt = 2
    End Enum

    ''' <summary>
    ''' XML-serializes the Drivers object through a DES encrypting CryptoStream straight into the
    ''' file, replacing any existing file. Leaving the inner Using first flushes the final padded
    ''' block before the file closes. Exceptions reach the caller.
    ''' </summary>
    Public Shared Sub NewEncryptAndSerialize(filename As String, driversObject As Drivers)

        'Create a DES crypto service provider
        Dim NewDESProvider As New DESCryptoServiceProvider
        'Create a file stream using System.IO
        Using fileStream As FileStream = System.IO.File.Open(filename, FileMode.Create)

            ' The  KEY and The  IV must be 8 bytes each
            Dim KeyOrIV As Byte() = System.Text.Encoding.ASCII.GetBytes("64bitPas")
            ' DES needs an 8-byte key and IV, so only the first eight characters of this text form
            ' the IV.
            Dim InitVectorString = System.Text.Encoding.ASCII.GetBytes("InitVector".Substring(0, 8))

            'Create a crypto stream from the file stream and crypto service provider
            Using cryptoStream As CryptoStream = New CryptoStream(fileStream, NewDESProvider.CreateEncryptor(KeyOrIV, InitVectorString), CryptoStreamMode.Write)


                Dim xmlSerializer As New System.Xml.Serialization.XmlSerializer(GetType(Drivers))
                'Serialize the drivers object to the file stream via the crypto stream
                xmlSerializer.Serialize(cryptoStream, driversObject)
            End Using

        End Using

    End Sub

    ''' <summary>
    ''' Reads a file written by NewEncryptAndSerialize using the same key and IV, decrypting as the
    ''' XmlSerializer reads. TryCast gives Nothing if the result is not Drivers. File, decryption
    ''' and XML errors reach the caller as exceptions.
    ''' </summary>
    Public Shared Function NewDecryptAndDeserialize(filename As String) As Drivers

        'Create a DES crypto service provider
        Dim NewDESProvider As New DESCryptoServiceProvider
        'Create a file stream using System.IO
        Using fileStream As FileStream = System.IO.File.Open(filename, FileMode.Open)

            ' The  KEY and The  IV must be 8 bytes each
            Dim KeyOrIV As Byte() = System.Text.Encoding.ASCII.GetBytes("64bitPas")
            Dim InitVectorString = System.Text.Encoding.ASCII.GetBytes("InitVector".Substring(0, 8))


            'Create a crypto stream from the file stream and crypto service provider
            Using cryptoStream As CryptoStream = New CryptoStream(fileStream, NewDESProvider.CreateDecryptor(KeyOrIV, InitVectorString), CryptoStreamMode.Read)

                'Define the type of serializer to use
                Dim dt As New System.Xml.Serialization.XmlSerializer(GetType(Drivers))
                'Deserialize the crypto stream into a drivers object
                Return TryCast(dt.Deserialize(cryptoStream), Drivers)
            End Using

        End Using

    End Function

End Class
