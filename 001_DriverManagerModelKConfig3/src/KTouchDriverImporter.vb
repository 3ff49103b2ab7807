Imports System.Xml.Linq
Imports CommandsTreeXml

''' <summary>
''' Imports one device's command set from an XML file into the driver library as a new KTouch
''' device with a single revision "A".
''' </summary>
Public Class KTouchDriverImporter
    ''' <summary>
    ''' Holds one imported code: a name made unique against existing commands, the command text
    ''' rewritten into driver list form, and the bytes built from that text.
    ''' </summary>
    Private Class KTouchDriverData
        ''' <summary>
        ''' Gets or sets the name
        ''' </summary>
        Property Name As String

        ''' <summary>
        ''' Gets or sets the command
        ''' </summary>
        Property Command As String

        ''' <summary>
        ''' Gets or sets the bytes
        ''' </summary>
        Property Bytes As Byte()

        ''' <summary>
        ''' Default constructor
        ''' </summary>
        ''' <param name="name">Name of the driver</param>
        ''' <param name="command">Command of the driver</param>
        ''' <param name="commandNameList">List of the command names, used to create unique names for the commands</param>
        Sub New(ByVal name As String, ByVal command As String, ByVal commandNameList As List(Of String))
            ' Any exception is swallowed, so properties not yet assigned keep their defaults.
            ' Bytes stays Nothing when the command is blank or the conversion fails.
            Try
                '' Set the unique name
                Me.Name = GetUniqueName(name, commandNameList)
                If commandNameList IsNot Nothing Then commandNameList.Add(Me.Name)

                '' Set the command
                Me.Command = command

                '' If the command in hexa is not empty the we will update the command to a valid strinf for driver creation
                If (Not String.IsNullOrWhiteSpace(Me.Command)) Then
                    ' Bytes are built from the rewritten text, not the raw value, so the
                    ' rewrite has to run first.
                    UpdateCommand()

                    '' Set Bytes from the command
                    Me.Bytes = Drivers.MixList2Bytes(Me.Command, False, True)
                End If
            Catch ex As Exception

            End Try
        End Sub

        ''' <summary>
        ''' This method will take the raw command and update to a valid one
        ''' </summary>
        Private Sub UpdateCommand()
            ' Hex-escaped command: each escape becomes a byte, and any text after its two hex
            ' digits becomes a quoted string. For example, \x02ON\x03 becomes 0x02,"ON",0x03.
            If (Me.Command.StartsWith("\x") OrElse Me.Command.StartsWith("\X")) Then
                ' Only the case of the leading escape is used to split, so an escape of the
                ' other case stays inside the text.
                Dim frmt = If(Me.Command.StartsWith("\x"), "\x", "\X")
                Dim splt = Me.Command.Split({frmt}, StringSplitOptions.None)
                Me.Command = String.Empty

                For i = 0 To splt.Length - 1
                    If Not String.IsNullOrWhiteSpace(splt(i)) Then
                        Try
                            ' The two characters after the escape are taken as the hex byte. A
                            ' single character is padded, so \x5 becomes 0x05.
                            If (splt(i).Length >= 2) Then
                                Me.Command = Me.Command & "0x" & splt(i)(0) & splt(i)(1)
                            ElseIf (splt(i).Length >= 1) Then
                                Me.Command = Me.Command & "0x0" & splt(i)(0)
                            End If

                            If (splt(i).Length > 2) Then
                                Me.Command = Me.Command & ",""" & splt(i).Substring(2) & """"
                            End If

                            ' The empty piece before the first escape is skipped, so no
                            ' leading comma is written.
                            If (i < splt.Length - 1) Then
                                Me.Command = Me.Command & ","
                            End If
                        Catch ex As Exception

                        End Try

                    End If
                Next
            Else
                ' Plain-text command: the whole value is quoted, and a trailing CR or CR LF
                ' escape is moved out of the quotes as separate bytes.
                Dim newCmd = """"

                If Me.Command.ToLower.EndsWith("\x0d") Then
                    Dim cr = String.Empty

                    If Me.Command.EndsWith("\x0D") Then
                        cr = "\x0D"
                    End If

                    If Me.Command.EndsWith("\X0D") Then
                        cr = "\X0D"
                    End If

                    If Me.Command.EndsWith("\x0d") Then
                        cr = "\x0d"
                    End If

                    ' For example, PWR ON\x0D becomes "PWR ON",0x0D.
                    newCmd = newCmd & ReplaceLastOccurrence(Me.Command, cr, String.Empty) & """,0x0D"
                ElseIf Me.Command.ToLower.EndsWith("\x0d\x0a") Then
                    Dim cr = String.Empty

                    If Me.Command.EndsWith("\x0D\x0A") Then
                        cr = "\x0D\x0A"
                    End If

                    If Me.Command.EndsWith("\X0D\X0A") Then
                        cr = "\X0D\X0A"
                    End If

                    If Me.Command.EndsWith("\x0d\x0a") Then
                        cr = "\x0d\x0a"
                    End If

                    ' For example, MUTE\x0d\x0a becomes "MUTE",0x0D,0x0A.
                    newCmd = newCmd & ReplaceLastOccurrence(Me.Command, cr, String.Empty) & """,0x0D,0x0A"
                Else
                    newCmd = newCmd & Me.Command & """"
                End If

                ' This test reads the original command, because Me.Command is replaced only
                ' below. Escaped spaces become real spaces inside the quotes.
                If (Me.Command.ToLower.StartsWith("y\x20")) Then
                    newCmd = newCmd.Replace("\x20", " ")
                End If

                Me.Command = newCmd
            End If
        End Sub

        ''' <summary>
        ''' Replace the last occurrence of input substring with the replace value
        ''' </summary>
        ''' <param name="source">String to be searched</param>
        Private Function ReplaceLastOccurrence(ByVal source As String, ByVal find As String, ByVal replace As String) As String
            ' Only the last match is removed, so an identical escape earlier in the text is
            ' kept.
            Dim place = source.LastIndexOf(find)

            If (Not place = -1) Then
                Return source.Remove(place, find.Length).Insert(place, replace)
            End If
            Return source
        End Function

        ''' <summary>
        ''' Will try to create a unique name for the imported driver's name
        ''' </summary>
        ''' <param name="name">Name of the driver that we want to copy/import</param>
        ''' <param name="commandNameList">List with the command name that we want to use to check for duplicate names</param>
        Private Function GetUniqueName(ByVal name As String, ByVal commandNameList As List(Of String)) As String
            ' A null or blank name is returned unchanged and is not checked for duplicates.
            Dim finalName = name

            '' If the name is not empty then do the checking
            If (Not String.IsNullOrWhiteSpace(finalName)) Then
                '' First replace the spaces in the original name with _
                finalName = finalName.Replace(" ", "_")

                '' Also replace - with Minus and + with Plus
                finalName = finalName.Replace("+", "Plus")
                ' For example, "Vol +" becomes "Vol_Plus".
                finalName = finalName.Replace("-", "Minus")

                '' While we still have a command with the same name then we will add _ to the original name and thus avoiding duplicate names
                If (Not commandNameList Is Nothing AndAlso commandNameList.Count > 0) Then
                    ' Underscores are appended until no existing command has this name, e.g.
                    ' Power, Power_, Power__.
                    While (commandNameList.Any(Function(x) x = finalName))
                        finalName = finalName & "_"
                    End While
                End If
            End If

            Return finalName
        End Function
    End Class

    ''' <summary>
    ''' Callback that takes a default extension and a file filter and returns the chosen path. A
    ''' blank result means no file was chosen.
    ''' </summary>
    Property ShowOpenFileDialog As Func(Of String, String, String)

    ''' <summary>
    ''' Returns Nothing when no callback is set or no file was chosen.
    ''' </summary>
    Public Function ImportDriver() As Tuple(Of String, String)
        '' If the correct functions are set then we try to import the driver name
        If (Not Me.ShowOpenFileDialog Is Nothing) Then
            Dim fileName = Me.ShowOpenFileDialog("xml", "Driver Files (*.xml)|*.xml")

            If (Not String.IsNullOrWhiteSpace(fileName)) Then
                Return ImportDriver(fileName)
            End If
        End If

        Return Nothing
    End Function


    Public Function ImportDriver(ByVal fileName As String) As Tuple(Of String, String)
        ' Any exception returns Nothing, including a missing Device element or a missing
        ' vendor or name attribute.
        Try
            '' Read the XML file that corespond to the fileName
            Dim xmlDoc = XDocument.Load(fileName)

            '' Get the vendor, model and device type
            Dim vendorName = xmlDoc.Element("Device").Attribute("vendor").Value
            ' The name attribute is used when there is no model attribute.
            Dim modelName = If(xmlDoc.Element("Device").Attributes().Any(Function(x) x.Name = "model"), _
                               xmlDoc.Element("Device").Attribute("model").Value, xmlDoc.Element("Device").Attribute("name").Value)
            Dim deviceType = "Generic"

            '' Get the device type
            Try
                ' The type attribute is optional. Without it the device type stays "Generic".
                deviceType = xmlDoc.Element("Device").Attribute("type").Value
            Catch ex As Exception

            End Try

            '' Get all the commands from the tree
            Dim commandNames = (From cg In Drivers.GetInstance.GetCommandsTreeXml.CommandGroups
                                From ci In cg.Commands
                                Select ci.Name).ToList

            '' Get the commands from XML
            Dim commandData = (From element In xmlDoc.Descendants("Code")
                               Select New KTouchDriverData(element.Attribute("name").Value, element.Value, commandNames)).ToList()

            '' Create node
            Dim newNode = New DriverTreeNode(vendorName)

            '' Get the unique model name
            modelName = DriverUtl.GetUniqueDeviceName(newNode, modelName)

            '' Set in node
            newNode.strDevice = modelName

            '' Create Vendor if needed
            If (newNode.GetVendor Is Nothing) Then
                ' The vendor must exist before the next step, because AddDevice is called on
                ' GetVendor.
                Drivers.GetInstance.AddVendor(New DriverFile() With {.Vendor = vendorName})
            End If

            '' Add Model if does not exist
            newNode.GetVendor.AddDevice(New DriverFile() With {.Device = modelName, .DeviceType = deviceType, .IsKTouch = True})

            '' Create new driver file
            Dim newDriver As New DriverFile() With {.DeviceType = deviceType, .Revision = "A", .IsKTouch = True}

            '' Set Commands in drivers
            newDriver.Commands = (From x In commandData
                                  Select cmd = CreateNewCommand(x.Name, x.Bytes) _
                                  Where Not cmd Is Nothing
                                  ).ToList

            '' Create new revision
            Dim rev = newNode.GetDevice.AddRevision(newDriver)

            '' write the revision to disk
            DriverUtl.WriteRevisionInDriverDir(newNode.GetVendor, newNode.GetDevice, rev, DriverUtl.GetConfigDriversDrvDir)

            '' Return the name of the vendor and the device
            Return New Tuple(Of String, String)(vendorName, modelName)
        Catch ex As Exception

        End Try

        Return Nothing
    End Function


    ''' <summary>
    ''' Returns Nothing on failure. The caller drops Nothing entries, so one bad code does not
    ''' stop the import.
    ''' </summary>
    Private Function CreateNewCommand(ByVal name As String, ByVal bytes As Byte()) As Command
        Try
            '' Create the new command
            Dim newCommand = New Command(name, bytes)

            '' Check to see if we have a pronto hexa in bytes
            If (DriversGlobals.IsProntoCommand(newCommand.Bytes)) Then
                '' Set as a IR command and not a serial reply command
                newCommand.IsIR = True
                ' Pronto data is sent as IR, so the command must not be treated as a serial
                ' reply.
                newCommand.IsSerialReply = False
            End If

            '' Return the new command
            Return newCommand
        Catch ex As Exception

        End Try

        Return Nothing
    End Function

End Class
