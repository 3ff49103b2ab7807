' The model interface of the editor's control library for the test command panel; its WPF view is
' not part of this code base.
Namespace Global.WpfKConfigControls.DriverTestCommand.Model

    ''' <summary>
    ''' The panel for trying the current command on the connected device.
    ''' </summary>
    Public Interface IDriverTestCommandModel
        Property IsVisible As Boolean
        Property Response As String
        Event IsVisibleChanged As EventHandler
        Event ResponseChanged As EventHandler
        Sub SendCommand()
    End Interface
End Namespace
