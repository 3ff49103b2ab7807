Imports KComm.Connections
Imports WpfKConfigControls.DriverTestCommand.Model

''' <summary>
''' The editor's panel for trying a command on a connected device: the editors hand it the command's
''' bytes and the revision's settings, and SendCommand sends the bytes through the current link and
''' keeps the device's reply.
''' </summary>
Public Class DriverTestCommandManager
    Implements IDriverTestCommandModel

    Public Delegate Sub ConnectionChangedEventHandler(ByVal connect As Connection)
    Public Delegate Sub TreeChangedEventHandler(ByVal maintainselection As Boolean)
    ''' <summary>
    ''' Raised with the link that the connection dialog returned.
    ''' </summary>
    Public Event ConnectionChanged As ConnectionChangedEventHandler
    ''' <summary>
    ''' Raised when a reply was kept in the tested command of the revision.
    ''' </summary>
    Public Event TreeChanged As TreeChangedEventHandler
    Public Event IsVisibleChanged As EventHandler Implements IDriverTestCommandModel.IsVisibleChanged
    Public Event ResponseChanged As EventHandler Implements IDriverTestCommandModel.ResponseChanged

    Private _isVisible As Boolean
    Private _response As String

    Public Property CurrentCommand As Byte()
    Public Property CurrentCommandShared As CommandsTreeXml.CommandId
    Public Property CurrentCommandNonShared As Command
    Public Property CurrentRoot As TreeRoots
    Public Property CurrentRevision As Revision
    Public Property CurrentConnection As Connection
    Public Property EthernetProps As EthernetProperties
    Public Property SerialProps As SerialParams
    Public Property Query As Query
    ''' <summary>
    ''' The reply to the last command sent, as bytes.
    ''' </summary>
    Public Property ResponseBytes As Byte()

    Public Property IsVisible As Boolean Implements IDriverTestCommandModel.IsVisible
        Get
            Return _isVisible
        End Get
        Set(value As Boolean)
            _isVisible = value
            RaiseEvent IsVisibleChanged(Me, New EventArgs)
        End Set
    End Property

    ''' <summary>
    ''' The reply to the last command sent, in the editor's mixed text and byte form.
    ''' </summary>
    Public Property Response As String Implements IDriverTestCommandModel.Response
        Get
            Return _response
        End Get
        Set(value As String)
            _response = value
            RaiseEvent ResponseChanged(Me, New EventArgs)
        End Set
    End Property

    Public Sub InitTestPanel(ByVal driversPath As String, ByVal connection As Connection)
        CurrentConnection = connection
        IsVisible = False
    End Sub

    ''' <summary>
    ''' Without a live link the connection dialog is asked for one first; with none, nothing is sent.
    ''' </summary>
    Public Sub SendCommand() Implements IDriverTestCommandModel.SendCommand
        If CurrentCommand Is Nothing OrElse CurrentCommand.Length = 0 Then Return
        If (CurrentConnection Is Nothing OrElse Not CurrentConnection.isConnected) AndAlso DriverViewUtl.GetConnectionDialog IsNot Nothing Then
            CurrentConnection = DriverViewUtl.GetConnectionDialog.Invoke(CurrentConnection)
            RaiseEvent ConnectionChanged(CurrentConnection)
        End If
        If CurrentConnection Is Nothing OrElse Not CurrentConnection.isConnected Then Return

        ResponseBytes = CurrentConnection.SendWaitResponseBuffer(CurrentCommand, Nothing, DriversGlobals.QUERY_TIME_OUT)
        Response = DriversGlobals.BytesVectorToMix(ResponseBytes)
        If CurrentCommandNonShared IsNot Nothing Then
            CurrentCommandNonShared.ResponseBytes = ResponseBytes
            RaiseEvent TreeChanged(True)
        End If
    End Sub
End Class
