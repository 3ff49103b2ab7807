' The model interface of the editor's control library for reading an IR code; its WPF view is not
' part of this code base.
Imports KComm.Connections

Namespace Global.WpfKConfigControls.DriverReadIRCommand.Model

    ''' <summary>
    ''' The panel that reads an IR code from the connected device into the current command.
    ''' </summary>
    Public Interface IDriverReadIRCommandModel
        ''' <summary>
        ''' Both DriversCommandBytes and CurrentCommand are byte arrays, and only CurrentCommand has
        ''' a companion flag, IsCurrentCommandNotEmpty.
        ''' </summary>
        Property DriversCommandBytes As Byte()
        Property CurrentRevision As Revision
        ''' <summary>
        ''' As in DriverTestCommandManager, a command is either a revision's own Command or a shared
        ''' CommandId.
        ''' </summary>
        Property CurrentCommandNonShared As Command
        Property CurrentCommandShared As CommandsTreeXml.CommandId
        ''' <summary>
        ''' IsWaiting has an event so the view can follow a read in progress.
        ''' </summary>
        Property IsWaiting As Boolean
        Event IsWaitingChanged As EventHandler
        ''' <summary>
        ''' CurrentConnection has no change event; the view follows the link through the caption and
        ''' the connect and disconnect flags.
        ''' </summary>
        Property CurrentConnection As Connection
        Property ConnectionCaption As String
        Event ConnectionCaptionChanged As EventHandler
        Property IsConnectVisible As Boolean
        Event IsConnectVisibleChanged As EventHandler
        Property IsConnectEnabled As Boolean
        Event IsConnectEnabledChanged As EventHandler
        Property IsDisconnectVisible As Boolean
        Event IsDisconnectVisibleChanged As EventHandler
        Property IsDisconnectEnabled As Boolean
        Event IsDisconnectEnabledChanged As EventHandler
        ''' <summary>
        ''' IsCurrentCommandNotEmpty and CurrentCommand raise no events of their own.
        ''' </summary>
        Property IsCurrentCommandNotEmpty As Boolean
        Property CurrentCommand As Byte()
        Property IsCreateProntoCommandVisible As Boolean
        Event IsCreateProntoCommandVisibleChanged As EventHandler
        Property IsIRresultVisible As Boolean
        Event IsIRresultVisibleChanged As EventHandler
        Property IRresultCaption As String
        Event IRresultCaptionChanged As EventHandler
        Property CommandSyntax As String
        Event CommandSyntaxChanged As EventHandler
        Property IsHex As Boolean
        Event IsHexChanged As EventHandler
        Property IsDecimal As Boolean
        Event IsDecimalChanged As EventHandler
        Property IsAscii As Boolean
        Event IsAsciiChanged As EventHandler
        Property IsConvertProntoCommandEnabled As Boolean
        Event IsConvertProntoCommandEnabledChanged As EventHandler
        Property IsReadProntoCommandEnabled As Boolean
        Event IsReadProntoCommandEnabledChanged As EventHandler
        Property IsCommandControlEnabled As Boolean
        Event IsCommandControlEnabledChanged As EventHandler
        Property IsVisible As Boolean
        Event IsVisibleChanged As EventHandler
        ''' <summary>
        ''' RefreshPanel and the five action methods take no arguments and return nothing, so they
        ''' work through the properties above.
        ''' </summary>
        Sub RefreshPanel()
        Sub ConvertProntoCommand()
        Sub CreateProntoCommand()
        Sub ReadCommand()
        Sub Connect()
        Sub Disconnect()
    End Interface
End Namespace
