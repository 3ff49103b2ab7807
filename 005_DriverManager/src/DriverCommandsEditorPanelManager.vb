' Holds the state of an editor panel for driver command groups: the group items, the current
' selection, and five flags for add, delete, edit, move down and move up. Each property setter
' stores its value and then raises its matching changed event, so a subscribed view can refresh.
' Nothing in this class sets the flags from the selection; they are set from outside.
' IsFirstItemSelected and IsLastItemSelected compare the selection with the ends of the list by
' reference.
Imports WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model

Public Class DriverCommandsEditorPanelManager
       Implements IEditorPanelModel

	Private _isAddingEnabled As Boolean
	Private _isDeletingEnabled As Boolean
    Private _isEditingEnabled As Boolean
	Private _isDownEnabled As Boolean
    Private _isUpEnabled As Boolean
	''' <summary>
	''' Starts as an empty list, but the Items setter stores Nothing for an empty or null list, so
	''' every reader checks for Nothing first.
	''' </summary>
	Private _items As New List(Of DriverCommandsGroupItemManager)
    Private _selectedItem As DriverCommandsGroupItemManager

	Public Event IsAddingEnabledChanged As EventHandler Implements IEditorPanelModel.IsAddingEnabledChanged
	Public Event IsDeletingEnabledChanged As EventHandler Implements IEditorPanelModel.IsDeletingEnabledChanged

    Public Event IsEditingEnabledChanged As EventHandler Implements IEditorPanelModel.IsEditingEnabledChanged

	Public Event IsDownEnabledChanged As EventHandler Implements IEditorPanelModel.IsDownEnabledChanged
	Public Event IsUpEnabledChanged As EventHandler Implements IEditorPanelModel.IsUpEnabledChanged

	Public Event ItemsChanged As EventHandler Implements IEditorPanelModel.ItemsChanged
    Public Event SelectedItemChanged As EventHandler Implements IEditorPanelModel.SelectedItemChanged

	''' <summary>
	''' This and the other flag setters raise their event on every assignment, even when the value
	''' is unchanged.
	''' </summary>
	Public Property IsAddingEnabled As Boolean Implements IEditorPanelModel.IsAddingEnabled
		Get
			Return _isAddingEnabled
		End Get
		Set(value As Boolean)
			_isAddingEnabled = value
			RaiseEvent IsAddingEnabledChanged(Me, New EventArgs)
		End Set
	End Property

	Public Property IsDeletingEnabled As Boolean Implements IEditorPanelModel.IsDeletingEnabled
		Get
			Return _isDeletingEnabled
		End Get
		Set(value As Boolean)
			_isDeletingEnabled = value
			RaiseEvent IsDeletingEnabledChanged(Me, New EventArgs)
		End Set
    End Property

    Public Property IsEditingEnabled As Boolean Implements IEditorPanelModel.IsEditingEnabled
        Get
            Return _isEditingEnabled
        End Get
        Set(value As Boolean)
            _isEditingEnabled = value
            RaiseEvent IsEditingEnabledChanged(Me, New EventArgs)
        End Set
    End Property

	Public Property IsDownEnabled As Boolean Implements IEditorPanelModel.IsDownEnabled
		Get
			Return _isDownEnabled
		End Get
		Set(value As Boolean)
			_isDownEnabled = value
			RaiseEvent IsDownEnabledChanged(Me, New EventArgs)
		End Set
	End Property

    Public Property IsUpEnabled As Boolean Implements IEditorPanelModel.IsUpEnabled
        Get
            Return _isUpEnabled
        End Get
        Set(value As Boolean)
            _isUpEnabled = value
            RaiseEvent IsUpEnabledChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property Items As List(Of IGroupItem) Implements IEditorPanelModel.Items
        Get
            ' Builds a new list on each call, so changing the result does not change _items; an
            ' empty list comes back as Nothing.
            If _items IsNot Nothing AndAlso _items.Count > 0 Then Return _items.Cast(Of IGroupItem).ToList
            Return Nothing
        End Get
        Set(value As List(Of IGroupItem))
            If value IsNot Nothing AndAlso value.Count > 0 Then
                ' Every element must be a DriverCommandsGroupItemManager; any other IGroupItem
                ' makes ToList throw InvalidCastException, leaving _items as it was and raising no
                ' event.
                _items = value.Cast(Of DriverCommandsGroupItemManager).ToList
            Else
                _items = Nothing
            End If
            RaiseEvent ItemsChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property SelectedItem As IGroupItem Implements IEditorPanelModel.SelectedItem
        Get
            Return _selectedItem
        End Get
        Set(value As IGroupItem)
            ' An item of another IGroupItem type is stored as Nothing, not rejected, and
            ' SelectedItemChanged is still raised.
            _selectedItem = TryCast(value, DriverCommandsGroupItemManager)
            RaiseEvent SelectedItemChanged(Me, New EventArgs)
        End Set
    End Property

    Public Sub New()
        ' Only adding starts enabled; the other four flags stay False. No handler is attached yet,
        ' so this event reaches no one.
        Me.IsAddingEnabled = True
    End Sub

	Public Function IsFirstItemSelected() As Boolean Implements IEditorPanelModel.IsFirstItemSelected
		Dim result As Boolean = False
        If _items IsNot Nothing AndAlso _items.Count > 0 AndAlso _selectedItem IsNot Nothing Then
            ' Compares by reference, so an equal but different object does not count. With one
            ' item, both this and IsLastItemSelected return True.
            result = _items.FirstOrDefault Is _selectedItem
        End If
		Return result
	End Function

	Public Function IsLastItemSelected() As Boolean Implements IEditorPanelModel.IsLastItemSelected
		Dim result As Boolean = False
        If _items IsNot Nothing AndAlso _items.Count > 0 AndAlso _selectedItem IsNot Nothing Then
            result = _items.LastOrDefault Is _selectedItem
        End If
		Return result
	End Function

End Class
