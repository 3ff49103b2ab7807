Imports System.ComponentModel
Imports System.Text
Imports DriverManagerModel.KConfig3
Imports KComm
Imports KComm.Connections
Imports WpfKConfigControls


Public Class DriverReadIRCommandManager
    Implements DriverReadIRCommand.Model.IDriverReadIRCommandModel

    ''' <summary>
    ''' This marker is passed to SendWaitResponseBuffer, and it must also appear in the reply
    ''' text for a read to succeed.
    ''' </summary>
    Const IRCP As String = "IRCP"

    Dim _mainDirectory As String
    ''' <summary>
    ''' Timer that allows the panel to display the result during a given time.
    ''' </summary>
    Private _tmr As Timer
#Region "Public Event"
    ''' <summary>
    ''' Delegates the ConnectionChanged event Signature
    ''' </summary>
    ''' <param name="connect">object to be used</param>
    Public Delegate Sub ConnectionChangedEventHandler(ByVal connect As Connection)

    ''' <summary>
    ''' Event to indicate to the parent that a connection state has been changed
    ''' </summary>
    ''' <remarks>
    ''' This event is raised, the parent must check the value of the current connection
    ''' to detect if it is connected or disconnected
    ''' </remarks>
    Public Event ConnectionChanged As ConnectionChangedEventHandler

    ''' <summary>
    ''' Delegates the TreeChanged event Signature
    ''' </summary>
    Public Delegate Sub TreeChangedEventHandler(ByVal maintainselection As Boolean)
    ''' <summary>
    ''' Event to notify the parent that the tree has changed
    ''' </summary>
    Public Event TreeChanged As TreeChangedEventHandler
#End Region

#Region "Variables and constants"
    ''' <summary>
    ''' Property that holds the bytes of the driver command.
    ''' </summary>
    Public Property DriversCommandBytes() As Byte() Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.DriversCommandBytes
        Get
            Return _driversCommandBytes
        End Get
        Set(ByVal value As Byte())
            _driversCommandBytes = value
            ' The Create Pronto button is shown only when bytes are present and not already in
            ' Pronto format; Nothing hides it.
            IsCreateProntoCommandVisible = (_driversCommandBytes IsNot Nothing AndAlso Not DriversGlobals.IsProntoCommand(_driversCommandBytes))
        End Set
    End Property

    Private _driversCommandBytes As Byte()

    ''' <summary>
    ''' Current Driver Revision in the Application.
    ''' </summary>
    Public Property CurrentRevision() As Revision Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.CurrentRevision
        Get
            Return _currentRevision
        End Get
        Set(ByVal value As Revision)
            _currentRevision = value
        End Set
    End Property

    Private _currentRevision As Revision

    ''' <summary>
    ''' Returns the Command Object from the Current Driver Revision corresponding to the non shared Command tree node that is being used to set the Action.
    ''' </summary>
    Public Property CurrentCommandNonShared() As Command Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.CurrentCommandNonShared
        Get
            Return _currentCommandNonShared
        End Get
        Set(ByVal value As Command)
            _currentCommandNonShared = value
        End Set
    End Property

    ''' <summary>
    ''' Returns the Command information corresponding to the shared Command tree node that is being used to set the Action.
    ''' </summary>
    Public Property CurrentCommandShared() As CommandsTreeXml.CommandId Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.CurrentCommandShared
        Get
            Return _currentCommandShared
        End Get
        Set(ByVal value As CommandsTreeXml.CommandId)
            _currentCommandShared = value
        End Set
    End Property

    Private _connectionCaption As String
#End Region
    Private _isWaiting As Boolean

    Public Property IsWaiting() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsWaiting
        Get
            Return _isWaiting
        End Get
        Set(ByVal value As Boolean)
            _isWaiting = value
            ' These setters raise their change event on every assignment, even when the value
            ' is unchanged.
            RaiseEvent IsWaitingChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Public Event IsWaitingChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsWaitingChanged

#Region "Device Connection"
    ''' <summary>
    ''' Property that holds the current Connection setup used for communication with de device.
    ''' </summary>
    Public Property CurrentConnection() As Connection Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.CurrentConnection
        Get
            Return _currentConnection
        End Get
        Set(ByVal value As Connection)
            _currentConnection = value
            ' Only the Connect button visibility follows the new value. The Disconnect button
            ' and the caption keep their previous state.
            IsConnectVisible = _currentConnection Is Nothing OrElse Not _currentConnection.isConnected
        End Set
    End Property
    Private _currentConnection As Connection

    ''' <summary>
    ''' Returns or sets the Connection Caption to be displayed in a TextBlock
    ''' </summary>
    Public Property ConnectionCaption() As String Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.ConnectionCaption
        Get
            Return _connectionCaption
        End Get
        Set(ByVal value As String)
            _connectionCaption = value
            RaiseEvent ConnectionCaptionChangedEvent(Me, New EventArgs)
        End Set
    End Property
    Public Event ConnectionCaptionChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.ConnectionCaptionChanged

    ''' <summary>
    ''' Returns or sets the Device Connect Button Visibility.
    ''' </summary>
    Public Property IsConnectVisible() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsConnectVisible
        Get
            Return _isConnectVisible
        End Get
        Set(ByVal value As Boolean)
            _isConnectVisible = value
            RaiseEvent IsConnectVisibleChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _isConnectVisible As Boolean
    Public Event IsConnectVisibleChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsConnectVisibleChanged

    ''' <summary>
    ''' Returns or sets the Device Connect Button Enabled.
    ''' </summary>
    Public Property IsConnectEnabled() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsConnectEnabled
        Get
            Return _isConnectEnabled
        End Get
        Set(ByVal value As Boolean)
            _isConnectEnabled = value
            RaiseEvent IsConnectEnabledChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _isConnectEnabled As Boolean
    Public Event IsConnectEnabledChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsConnectEnabledChanged

    ''' <summary>
    ''' Returns or sets the Device Disconnect Button Visibility.
    ''' </summary>
    Public Property IsDisconnectVisible() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsDisconnectVisible
        Get
            Return _isDisconnectVisible
        End Get
        Set(ByVal value As Boolean)
            _isDisconnectVisible = value
            RaiseEvent IsDisconnectVisibleChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _isDisconnectVisible As Boolean
    Public Event IsDisconnectVisibleChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsDisconnectVisibleChanged
    ''' <summary>
    ''' Returns or sets the Device Disconnect Button Enabled.
    ''' </summary>
    Public Property IsDisconnectEnabled() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsDisconnectEnabled
        Get
            Return _isDisconnectEnabled
        End Get
        Set(ByVal value As Boolean)
            _isDisconnectEnabled = value
            RaiseEvent IsDisconnectEnabledChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _isDisconnectEnabled As Boolean
    Public Event IsDisconnectEnabledChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsDisconnectEnabledChanged
#End Region

#Region "Read IR Command"
    ''' <summary>
    ''' Holds the Current Command used in the Driver.
    ''' </summary>
    Private _currentCommand() As Byte

    ''' <summary>
    ''' Set from outside. It only chooses which confirmation question ReadCommand asks.
    ''' </summary>
    Public Property IsCurrentCommandNotEmpty As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsCurrentCommandNotEmpty

    ''' <summary>
    ''' Returns or sets the Current IR Command used in the driver.
    ''' </summary>
    Public Property CurrentCommand() As Byte() Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.CurrentCommand
        Get
            Return _currentCommand
        End Get
        Set(ByVal value As Byte())
            _currentCommand = value
        End Set
    End Property

    ''' <summary>
    ''' Returns or sets the Create Pronto Command Button Visibility.
    ''' </summary>
    Public Property IsCreateProntoCommandVisible() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsCreateProntoCommandVisible
        Get
            Return _isCreateProntoCommandVisible
        End Get
        Set(ByVal value As Boolean)
            _isCreateProntoCommandVisible = value
            RaiseEvent IsCreateProntoCommandVisibleChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _isCreateProntoCommandVisible As Boolean
    Public Event IsCreateProntoCommandVisibleChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsCreateProntoCommandVisibleChanged

    ''' <summary>
    ''' Returns or sets the IR receiver result panel Visibility
    ''' </summary>
    Public Property IsIRresultVisible() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsIRresultVisible
        Get
            Return _isIRresultVisible
        End Get
        Set(ByVal value As Boolean)
            _isIRresultVisible = value
            RaiseEvent IsIRresultVisibleChangedEvent(Me, New EventArgs)
            ' Only showing the panel starts the timer; hiding it leaves the timer alone, and
            ' the Tick handler stops the timer itself.
            If _isIRresultVisible Then
                ' The timer is first activated in case it is not active.
                _tmr.Start()
            End If

        End Set
    End Property

    Private _isIRresultVisible As Boolean
    Public Event IsIRresultVisibleChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsIRresultVisibleChanged

    ''' <summary>
    ''' Returns or sets the IR receiver result panel Caption
    ''' </summary>
    Public Property IRresultCaption() As String Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IRresultCaption
        Get
            Return _irResultCaption
        End Get
        Set(ByVal value As String)
            _irResultCaption = value
            RaiseEvent IRresultCaptionChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _irResultCaption As String
    Public Event IRresultCaptionChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IRresultCaptionChanged

    ''' <summary>
    ''' Returns or sets the Command Syntax string.
    ''' </summary>
    Public Property CommandSyntax() As String Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.CommandSyntax
        Get
            Return _commandSyntax
        End Get
        Set(ByVal value As String)
            _commandSyntax = value
            RaiseEvent CommandSyntaxChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _commandSyntax As String
    Public Event CommandSyntaxChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.CommandSyntaxChanged



    ''' <summary>
    ''' Returns or sets whether the Hex_String has been selected
    ''' </summary>
    Public Property IsHex() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsHex
        Get
            Return _isHex
        End Get
        Set(ByVal value As Boolean)
            _isHex = value
            RaiseEvent IsHexChangedEvent(Me, New EventArgs)
            ' The text is re-rendered only when a flag is turned on. Turning a flag off raises
            ' the event and does nothing else; the other two flags are not cleared here.
            If _isHex Then
                FormatChanged()
            End If

        End Set
    End Property

    Private _isHex As Boolean
    Public Event IsHexChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsHexChanged

    ''' <summary>
    ''' Returns or sets whether the Decimal has been selected
    ''' </summary>
    Public Property IsDecimal() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsDecimal
        Get
            Return _isDecimal
        End Get
        Set(ByVal value As Boolean)
            _isDecimal = value
            RaiseEvent IsDecimalChangedEvent(Me, New EventArgs)
            If _isDecimal Then
                FormatChanged()
            End If

        End Set
    End Property

    Private _isDecimal As Boolean
    Public Event IsDecimalChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsDecimalChanged

    ''' <summary>
    ''' Returns or sets whether the ASCII has been selected
    ''' </summary>
    Public Property IsAscii() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsAscii
        Get
            Return _isAscii
        End Get
        Set(ByVal value As Boolean)
            _isAscii = value
            RaiseEvent IsAsciiChangedEvent(Me, New EventArgs)
            If _isAscii Then
                FormatChanged()
            End If

        End Set
    End Property

    Private _isAscii As Boolean
    Public Event IsAsciiChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsAsciiChanged

    Public Delegate Sub CreateProntoCommandRequestEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Event to tell the parent that the pronto create command is being executed.
    ''' </summary>
    Public Event CreateProntoCommandRequest As CreateProntoCommandRequestEventHandler

    Public Delegate Sub ConvertProntoCommandRequestEventHandler(ByVal sender As Object, ByVal e As System.EventArgs)
    ''' <summary>
    ''' Event to tell the parent that the pronto Convert Command is being executed.
    ''' </summary>
    Public Event ConvertProntoCommandRequest As ConvertProntoCommandRequestEventHandler

    ''' <summary>
    ''' Returns or sets whether the Convert Pronto Button is enabled.
    ''' </summary>
    Public Property IsConvertProntoCommandEnabled() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsConvertProntoCommandEnabled
        Get
            Return _isConvertProntoCommandEnabled
        End Get
        Set(ByVal value As Boolean)
            _isConvertProntoCommandEnabled = value
            RaiseEvent IsConvertProntoCommandEnabledChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _isConvertProntoCommandEnabled As Boolean

    Public Event IsConvertProntoCommandEnabledChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsConvertProntoCommandEnabledChanged

    ''' <summary>
    ''' Returns or sets whether the Read Pronto Command button is enabled.
    ''' </summary>
    Public Property IsReadProntoCommandEnabled() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsReadProntoCommandEnabled
        Get
            Return _isReadProntoCommandEnabled
        End Get
        Set(ByVal value As Boolean)
            _isReadProntoCommandEnabled = value
            RaiseEvent IsReadProntoCommandEnabledChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _isReadProntoCommandEnabled As Boolean

    Public Event IsReadProntoCommandEnabledChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsReadProntoCommandEnabledChanged

    ''' <summary>
    ''' Property that holds the IR Command control enabled value.
    ''' </summary>
    Public Property IsCommandControlEnabled() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsCommandControlEnabled
        Get
            Return _isCommandControlEnabled
        End Get
        Set(ByVal value As Boolean)
            _isCommandControlEnabled = value
            RaiseEvent IsCommandControlEnabledChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _isCommandControlEnabled As Boolean
    Public Event IsCommandControlEnabledChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsCommandControlEnabledChanged
#End Region
    ''' <summary>
    ''' Selected Shared Command from tree
    ''' </summary>
    Private _currentCommandShared As CommandsTreeXml.CommandId

    ''' <summary>
    ''' Selected Non Shared command from Action Tree
    ''' </summary>
    Private _currentCommandNonShared As Command

    ''' <summary>
    ''' Returns or sets the control Visibility.
    ''' </summary>
    Public Property IsVisible() As Boolean Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsVisible
        Get
            Return _isVisible
        End Get
        Set(ByVal value As Boolean)
            _isVisible = value
            RaiseEvent IsVisibleChangedEvent(Me, New EventArgs)
        End Set
    End Property

    Private _isVisible As Boolean
    Public Event IsVisibleChangedEvent As EventHandler Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.IsVisibleChanged

    ''' <summary>
    ''' The timer must exist before anything sets IsIRresultVisible to True, because that setter
    ''' calls _tmr.Start.
    ''' </summary>
    Public Sub New()
        Init()
        InitResultTimer()
        EnableControls(True)
    End Sub

    Private Sub Init()
        ConnectionCaption = "None"
        IsConnectVisible = True
    End Sub

    ''' <summary>
    ''' Private method to initialize the result timer. 
    ''' </summary>
    Private Sub InitResultTimer()
        _tmr = New Timer
        ' The result panel stays up for 4000 ms, that is 4 seconds, after it is shown.
        _tmr.Interval = 4000
        AddHandler _tmr.Tick, Sub()
                                  ' Stop the timer to avoid re-enter.
                                  _tmr.Stop()
                                  ' Delete IRR result caption
                                  IsIRresultVisible = False
                              End Sub
    End Sub

    ''' <summary>
    ''' Public function to initialize the driver panel used in the read IR functionality.
    ''' </summary>
    Public Sub InitTestPanel(ByVal mainDirectory As String, ByVal currentConnection As Connection)
        _mainDirectory = mainDirectory
        ' The field is set directly, skipping the CurrentConnection setter. IsConnectVisible
        ' is then recalculated only through ConnectDevice, and only when the connection is
        ' already live.
        _currentConnection = currentConnection
        ' Verify if the connection is already present in the Main Program and view it
        ' For the Test Panel
        If _currentConnection IsNot Nothing AndAlso _currentConnection.isConnected Then
            ConnectDevice(True)
        End If
    End Sub

    ''' <summary>
    ''' Public function to reset the panel once a reload has been performed.
    ''' </summary>
    Public Sub RefreshPanel() Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.RefreshPanel
        ' With the syntax cleared, format switches do nothing until a new command is read.
        CommandSyntax = String.Empty
    End Sub

    ''' <summary>
    ''' Public function to Convert the current IR Command entered in the IR command control to Pronto Format.
    ''' </summary>
    Public Sub ConvertProntoCommand() Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.ConvertProntoCommand
        ' The conversion is done by subscribers of this event; with none attached, the call
        ' has no effect.
        RaiseEvent ConvertProntoCommandRequest(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Public function to Create the Pronto Command from the existing command into the IR command control.
    ''' </summary>
    Public Sub CreateProntoCommand() Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.CreateProntoCommand
        ' The command is created by subscribers of this event; with none attached, the call
        ' has no effect.
        RaiseEvent CreateProntoCommandRequest(Me, New EventArgs)
    End Sub

    ''' <summary>
    ''' Public function to read an IR command from the device.
    ''' </summary>
    Public Sub ReadCommand() Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.ReadCommand
        Dim rpt As Boolean
        Dim msgRead, msgRptRead As String
        msgRptRead = "Do you want to override the current IR Command?"
        msgRead = "Do you want to read IR Command?"
        rpt = IsCurrentCommandNotEmpty
        ' Nothing happens unless the dialog delegate is set and returns True.
        ' IsCurrentCommandNotEmpty only picks which question is asked.
        If DriversGlobals.GetDialogMessageResult IsNot Nothing AndAlso DriversGlobals.GetDialogMessageResult.Invoke(String.Empty, If(rpt, msgRptRead, msgRead)) Then
            ' Check if there is a current connection
            If _currentConnection Is Nothing OrElse Not _currentConnection.isConnected Then
                Connect()
            End If
            ' Check if we have a current connection
            If _currentConnection IsNot Nothing AndAlso _currentConnection.isConnected Then
                ' The request is the command text followed by a carriage return.
                Dim ircpCommand As String = "#IRCP" & Chr(&HD)
                Try
                    Dim bytes() As Byte = {}
                    Dim response As String = _currentConnection.SendWaitResponse(ircpCommand)
                    ' The device must answer READY before the read starts. "ERR " with its
                    ' trailing space is taken to mean the device lacks the feature, and
                    ' anything else means no usable answer. Exceptions from the send,
                    ' including a Nothing reply, are reported by the outer Catch.
                    If response.Contains("READY") Then
                        ' Report to the user act
                        IsWaiting = True
                        ' Disable controls to avoid sending concurrent commands
                        EnableControls(False)
                        ' Save current waiting state from KCONNECT before executing the command
                        Dim currWaitState As Boolean = _currentConnection.IsDistrictReturn
                        ' Enable waitstate
                        _currentConnection.IsDistrictReturn = True
                        ' Read the IR command in background
                        Dim worker As New BackgroundWorker
                        AddHandler worker.DoWork, Sub()
                                                      ' This runs on a worker thread, and bytes is
                                                      ' captured by the lambda, so the buffer returned
                                                      ' here is what the completion handler parses. If
                                                      ' this call throws, bytes is still the empty
                                                      ' starting array.
                                                      bytes = _currentConnection.SendWaitResponseBuffer(bytes, IRCP, 70)
                                                  End Sub
                        ' When the worker is started from the UI thread, this handler runs
                        ' back on that thread, so the setters below raise their change events
                        ' there.
                        AddHandler worker.RunWorkerCompleted, Sub()
                                                                  Try
                                                                      ' Re-enabling the controls and restoring the wait
                                                                      ' state come before any parsing. A failure in the
                                                                      ' parsing below is reported by the Catch, and
                                                                      ' this order means it can never leave the panel
                                                                      ' disabled or the connection in the forced wait
                                                                      ' state.
                                                                      EnableControls(True)
                                                                      IsWaiting = False
                                                                      ' Restore the previous waiting state
                                                                      If _currentConnection IsNot Nothing Then
                                                                          _currentConnection.IsDistrictReturn = currWaitState
                                                                      End If
                                                                      Dim result As String = Encoding.ASCII.GetString(bytes).ToUpper
                                                                      ' Success needs OK and the marker and no ERR
                                                                      ' anywhere in the upper-cased reply; ERR wins even
                                                                      ' if OK is also present. A reply with neither gets
                                                                      ' the no-response message, including the empty
                                                                      ' buffer left when DoWork throws.
                                                                      If result.Contains("OK") AndAlso result.Contains(IRCP) AndAlso Not result.Contains("ERR") Then
                                                                          ' One past the third comma is the first data byte.
                                                                          Dim dataIndex As Integer = GetRowDataIndex(bytes) + 1
                                                                          If dataIndex > 1 Then
                                                                              ' The last five bytes of the reply are excluded from
                                                                              ' the data. Example: a 30-byte reply whose third
                                                                              ' comma is at index 12 gives dataIndex 13 and
                                                                              ' dataLength 30 - 13 - 5 = 12, so bytes 13 to 24 are
                                                                              ' copied. A length of zero gives an empty array; a
                                                                              ' negative one makes this declaration throw, and the
                                                                              ' Catch below reports that.
                                                                              Dim dataLength As Integer = bytes.Length - dataIndex - 5
                                                                              Dim resultBytes(dataLength - 1) As Byte
                                                                              Array.Copy(bytes, dataIndex, resultBytes, 0, dataLength)
                                                                              ' The received bytes are always shown in the mixed
                                                                              ' form, whatever format flag is currently set.
                                                                              CommandSyntax = DriversGlobals.BytesVectorToMix(resultBytes, True)
                                                                              ReviewResult(resultBytes)
                                                                          End If
                                                                      ElseIf result.Contains("ERR") Then
                                                                          If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(String.Empty, "Failed to get IR from device.")
                                                                      Else
                                                                          If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(String.Empty, "No response from the device.")
                                                                      End If
                                                                  Catch ex As System.Exception
                                                                      If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(String.Empty, "Failed to get IR from device.")
                                                                  End Try
                                                              End Sub
                        ' RunWorkerAsync returns at once. The controls stay disabled and
                        ' IsWaiting stays True until the completion handler runs.
                        worker.RunWorkerAsync()
                    ElseIf response.Contains("ERR ") Then
                        If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(String.Empty, "Connected Device does not support Read IR Feature. Please try another device.")
                        Exit Sub
                    Else
                        If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(String.Empty, "Failed to get response from device, try reseting device.")
                        Exit Sub
                    End If

                Catch ex As System.Exception
                    If DriversGlobals.ShowMessage IsNot Nothing Then DriversGlobals.ShowMessage.Invoke(String.Empty, "Failed to get response from device, try reseting device.")
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Public function to connect the device when there is no current connection.
    ''' </summary>
    Public Sub Connect() Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.Connect
        Try
            ' Any exception from connecting is swallowed, so a failed connect leaves the panel
            ' as it was.
            If _currentConnection Is Nothing OrElse Not _currentConnection.isConnected Then
                ConnectDevice(True)
            End If
        Catch ex As System.Exception

        End Try
    End Sub

    ''' <summary>
    ''' Public function to disconnect the device.
    ''' </summary>
    Public Sub Disconnect() Implements WpfKConfigControls.DriverReadIRCommand.Model.IDriverReadIRCommandModel.Disconnect
        ConnectDevice(False)
    End Sub
#Region "Results"
    ''' <summary>
    ''' Updates the IR command control result with the given byte array.
    ''' </summary>
    Private Sub ReviewResult(ByVal resultBytes() As Byte)
        ' Stores the received bytes in the current revision under the selected command. A
        ' shared selection takes precedence over a non-shared one. Bytes identical to the
        ' existing ones leave the revision untouched and raise no TreeChanged. A missing or
        ' different command is written, and TreeChanged asks the parent to keep its selection.
        Dim currentIRCommand() As Byte = Nothing
        Dim commandName As String = String.Empty
        If _currentCommandShared IsNot Nothing Then
            If _currentCommandShared.CommandInfoIR IsNot Nothing AndAlso _currentCommandShared.CommandInfoIR.Bytes IsNot Nothing Then
                currentIRCommand = _currentCommandShared.CommandInfoIR.Bytes
            End If
            commandName = _currentCommandShared.Name
        ElseIf _currentCommandNonShared IsNot Nothing Then
            Dim currCommand As Command
            currCommand = _currentRevision.GetCommandByName(_currentCommandNonShared.Description, True, False, True)
            If currCommand IsNot Nothing AndAlso currCommand.Bytes IsNot Nothing Then
                currentIRCommand = currCommand.Bytes
            End If
            commandName = _currentCommandNonShared.Description
        End If

        ' Showing the result panel also starts the timer that hides it again.
        IsIRresultVisible = True
        Dim changeIRresultMessage As Boolean = False
        If currentIRCommand Is Nothing Then
            IRresultCaption = "IR Command has been stored"
            changeIRresultMessage = True
        ElseIf CompareBytes(currentIRCommand, resultBytes) Then
            IRresultCaption = "The received IR Command is the same as the current one"
        Else
            IRresultCaption = "IR Command has been stored overriding the current one"
            changeIRresultMessage = True
        End If
        If changeIRresultMessage Then
            ' There is a change in the current command of the Shared or Non Shared command.
            Dim commandDetail As Command
            ' The lookup is by name on both paths, because for a shared command the existing
            ' bytes were read from CommandInfoIR rather than from the revision. A name not yet
            ' in the revision is added as a new command.
            commandDetail = _currentRevision.GetCommandByName(commandName, True, False, True)
            If commandDetail Is Nothing Then
                ' It is a New Shared Command without action.
                Dim newDriverFile As DriverFile
                newDriverFile = New DriverFile
                newDriverFile.Commands = New List(Of DriverManagerModel.KConfig3.Command)
                If _currentCommandShared IsNot Nothing Then
                    commandDetail = New Command(_currentCommandShared.Name)
                    commandDetail.IsIR = True
                ElseIf _currentCommandNonShared IsNot Nothing Then
                    commandDetail = New Command(_currentCommandNonShared)
                End If
                ' A separate copy is stored so the command never shares its array with
                ' resultBytes.
                commandDetail.Bytes = New Byte(resultBytes.Length - 1) {}
                Array.Copy(resultBytes, commandDetail.Bytes, resultBytes.Length)
                newDriverFile.Commands.Add(commandDetail)
                _currentRevision.AddCommands(newDriverFile)
            Else
                commandDetail.Bytes = New Byte(resultBytes.Length - 1) {}
                Array.Copy(resultBytes, commandDetail.Bytes, resultBytes.Length)
            End If
            RaiseEvent TreeChanged(True)
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when both arrays are non-Nothing, have equal length and match byte by
    ''' byte. Two empty arrays count as equal, and Nothing on either side counts as different.
    ''' </summary>
    Public Function CompareBytes(ByVal expected() As Byte, ByVal result() As Byte) As Boolean
        If (expected IsNot Nothing And result IsNot Nothing) Then
            If expected.Length = result.Length Then
                For i As Integer = 0 To expected.Length - 1
                    If expected(i) <> result(i) Then
                        Return False
                    End If
                Next
            Else
                Return False
            End If
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' With True, the connection dialog opens only when there is no live connection. The
    ''' buttons and caption change only if the result is connected. With False, any live
    ''' connection is closed and the panel is reset.
    ''' </summary>
    Private Sub ConnectDevice(ByVal connect As Boolean)
        If connect Then
            Try
                ' Get the current connection
                If _currentConnection Is Nothing OrElse Not _currentConnection.isConnected Then
                    ' ConnectionChanged is raised with whatever the dialog returned, including
                    ' Nothing, so handlers must check the value themselves.
                    _currentConnection = DriverViewUtl.GetConnectionDialog.Invoke(_currentConnection)
                    'Verify if the main program needs to establish the connection
                    RaiseEvent ConnectionChanged(_currentConnection)
                End If
                ' Verify if the connection could be Established
                If _currentConnection IsNot Nothing AndAlso _currentConnection.isConnected Then
                    IsConnectVisible = False
                    IsDisconnectVisible = True
                    ConnectionCaption = _currentConnection.ToString
                End If
            Catch ex As System.Exception
            End Try
        Else
            'verify if there is a current connection
            If _currentConnection IsNot Nothing AndAlso _currentConnection.isConnected Then
                ' The event follows Disconnect, so handlers see isConnected as False. It also
                ' comes before the field is cleared, so handlers still receive the object.
                _currentConnection.Disconnect()
                ' Notify the main program
                RaiseEvent ConnectionChanged(_currentConnection)
            End If
            ConnectionCaption = "None"
            IsConnectVisible = True
            IsDisconnectVisible = False
            ' Clearing the reference makes the next ReadCommand or Connect open the dialog
            ' again.
            _currentConnection = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Private function to get the index of the start of the response data from the response command.
    ''' </summary>
    Private Function GetRowDataIndex(ByVal bytes() As Byte) As Integer
        ' Scans for the four marker values, then counts commas starting at the byte after the
        ' marker's first byte; the index of the third comma is returned. Example: a marker at
        ' index 2 and commas at 6, 8 and 10 return 10, and the caller starts the data at 11.
        Dim commaCode As Byte = &H2C
        Dim commaCount As Integer = 0
        Dim ircp() As Integer = {&H49, &H52, &H43, &H50}
        Dim ircpStarted As Boolean = False
        Dim i As Integer

        For i = 0 To bytes.Length - 1
            If ircpStarted Then
                If bytes(i) = commaCode Then
                    commaCount += 1
                End If
                ' We need three commas to get the start of the data
                If commaCount = 3 Then
                    Return i
                End If
            Else
                ' A marker is tested only where at least one byte would follow its four bytes;
                ' in a 10-byte buffer the last start tried is index 5. Once matched, the flag
                ' stays set for the rest of the scan.
                If i < bytes.Length - 4 Then
                    ' so far if there is not enough characters remaining then do nothing and continue
                    ircpStarted = bytes(i) = ircp(0) AndAlso bytes(i + 1) = ircp(1) AndAlso bytes(i + 2) = ircp(2) AndAlso bytes(i + 3) = ircp(3)
                End If
            End If
        Next
        ' Zero means no marker, or fewer than three commas after it. The caller adds one and
        ' ignores any index not above 1, so this case stores nothing and shows no message.
        Return 0
    End Function
#End Region

    ''' <summary>
    ''' Private method that allows changing the format of the IR command
    ''' </summary>
    Private Sub FormatChanged()
        ' Re-renders CommandSyntax by parsing the current text back to bytes and writing it
        ' out in the selected format. An empty syntax, or a Nothing result from the parse,
        ' leaves the text unchanged. Hex is checked before Decimal, and Decimal before ASCII,
        ' so when more than one flag is set the earlier one wins.
        Dim rowSintax As String
        Dim bytes() As Byte
        rowSintax = CommandSyntax
        If Not String.IsNullOrEmpty(rowSintax) Then
            ' No error trapping is needed here as the bytes could be parsed because of the initial check
            bytes = Drivers.MixList2Bytes(rowSintax, False, True)
            If bytes Is Nothing Then
                Exit Sub
            End If
            If IsHex Then
                CommandSyntax = DriversGlobals.BytesVectorToHex(bytes)
            ElseIf IsDecimal Then
                CommandSyntax = DriversGlobals.BytesVectorToDecimal(bytes)
            ElseIf IsAscii Then
                CommandSyntax = DriversGlobals.BytesVectorToMix(bytes, True)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Private method to enable or disable all the controls in the panel while
    ''' a command is being sent.
    ''' </summary>
    Private Sub EnableControls(ByVal isEnabled As Boolean)
        ' Only the enabled state changes here; visibility flags are left alone. The
        ' constructor enables everything, and a read disables everything until it completes.
        IsConvertProntoCommandEnabled = isEnabled
        IsReadProntoCommandEnabled = isEnabled
        IsConnectEnabled = isEnabled
        IsDisconnectEnabled = isEnabled
        IsCommandControlEnabled = isEnabled
    End Sub

End Class
