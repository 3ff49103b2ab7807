' Stores one driver query entry: a result name, a list of operators, a status, the command text,
' an edited copy of that text and that edited text's syntax state. Each property setter stores its
' value and then raises its own change event, so listeners learn of every assignment. The
' constructor copies the supplied operator list and starts every string empty. Clone builds a new
' instance through the same constructor and setters.
Imports KConfigData
Imports WpfKConfigControls.DriverQueryDetails.Model

''' <summary>
''' This class implements a DriverQuery Item.
''' It contains a result name, an operator, a status and a set of data.
''' One resultname could be reported with multiple statuses, if
''' multiple operators will check for them.
''' </summary>
Public Class DriverQueryItemManager
    Implements IDriverQueryItem

    Private _resultName As String
    Private _operatorStatus As String
    Private _commandData As String
    Private _editCommandData As String

    Private _operatorList As List(Of String)
    ''' <summary>
    ''' The constructor never sets this field, so it keeps its type's default value until
    ''' EditCommandDataState is assigned.
    ''' </summary>
    Private _editCommandDataState As CommandSyntaxState

    ''' <summary>
    ''' Each event passes an empty EventArgs, so a handler must read the matching property to get
    ''' the new value.
    ''' </summary>
    Public Event ResultNameChanged As EventHandler Implements IDriverQueryItem.ResultNameChanged
    Public Event OperatorListChanged As EventHandler Implements IDriverQueryItem.OperatorListChanged
    Public Event OperatorStatusChanged As EventHandler Implements IDriverQueryItem.OperatorStatusChanged
    Public Event CommandDataChanged As EventHandler Implements IDriverQueryItem.CommandDataChanged
    Public Event EditCommandDataChanged As EventHandler Implements IDriverQueryItem.EditCommandDataChanged
    Public Event EditCommandDataStateChanged As EventHandler Implements IDriverQueryItem.EditCommandDataStateChanged


    Public Property ResultName() As String Implements IDriverQueryItem.ResultName
        Get
            Return _resultName
        End Get
        Set(ByVal value As String)
            _resultName = value
            ' There is no equality check, so assigning the same value again still raises the
            ' event.
            RaiseEvent ResultNameChanged(Me, New EventArgs())
        End Set
    End Property

    Public Property OperatorList() As List(Of String) Implements IDriverQueryItem.OperatorList
        Get
            ' Returns the stored list itself, so adding or removing items through it changes this
            ' item without raising OperatorListChanged.
            Return _operatorList
        End Get
        Set(ByVal value As List(Of String))
            ' Stores the given reference without copying it, unlike the constructor.
            _operatorList = value
            RaiseEvent OperatorListChanged(Me, New EventArgs())
        End Set
    End Property

    Public Property OperatorStatus() As String Implements IDriverQueryItem.OperatorStatus
        Get
            Return _operatorStatus
        End Get
        Set(ByVal value As String)
            _operatorStatus = value
            RaiseEvent OperatorStatusChanged(Me, New EventArgs())
        End Set
    End Property

    Public Property CommandData() As String Implements IDriverQueryItem.CommandData
        Get
            Return _commandData
        End Get
        Set(ByVal value As String)
            _commandData = value
            RaiseEvent CommandDataChanged(Me, New EventArgs())
        End Set
    End Property

    Public Property EditCommandData() As String Implements IDriverQueryItem.EditCommandData
        Get
            Return _editCommandData
        End Get
        Set(value As String)
            _editCommandData = value
            RaiseEvent EditCommandDataChanged(Me, New EventArgs())
        End Set
    End Property

    Public Property EditCommandDataState() As CommandSyntaxState Implements IDriverQueryItem.EditCommandDataState
        Get
            Return _editCommandDataState
        End Get
        Set(value As CommandSyntaxState)
            _editCommandDataState = value
            RaiseEvent EditCommandDataStateChanged(Me, New EventArgs())
        End Set
    End Property

    ''' <summary>
    ''' Standard Constructor for DriverQueryItemManager
    ''' </summary>
    Public Sub New(ByVal initOperatorList As List(Of String))
        ' The list is copied into a new List, so later changes to the caller's list do not reach
        ' this item. Assigning through the property raises OperatorListChanged, although no
        ' handler can be attached yet. A null argument makes the List constructor throw.
        OperatorList = New List(Of String)(initOperatorList)
        ' These are direct field writes, so no change events fire for the string properties during
        ' construction.
        _resultName = String.Empty
        _operatorStatus = String.Empty
        _commandData = String.Empty
        _editCommandData = String.Empty
    End Sub

    ''' <summary>
    ''' This routine creates an independent copy of this item.
    ''' No Reference to the original Manager Object is kept.
    ''' </summary>
    Public Function Clone() As IDriverQueryItem Implements IDriverQueryItem.Clone
        ' The constructor gives the clone its own copy of the operator list. Each initializer
        ' assignment then goes through a setter and raises that event on the new object before any
        ' caller can subscribe.
        Return New DriverQueryItemManager(Me.OperatorList) With
            {
                .ResultName = Me.ResultName,
                .OperatorStatus = Me.OperatorStatus,
                .CommandData = Me.CommandData,
                .EditCommandData = Me.EditCommandData,
                .EditCommandDataState = Me.EditCommandDataState
            }
    End Function

End Class
