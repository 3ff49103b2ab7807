' Holds one group item for the driver commands editor: its text, checked state and whether it may
' be erased. Each setter stores the new value and then raises the matching changed event with the
' item itself as sender. The event fires even when the value is unchanged, so a listener sees
' every assignment.
Imports WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model

Public Class DriverCommandsGroupItemManager
    Implements IGroupItem

    ''' <summary>
    ''' Nothing until Text is first assigned.
    ''' </summary>
    Private _text As String
    Private _isChecked As Boolean
    Private _isErasable As Boolean

    Public Event TextChanged As EventHandler Implements IGroupItem.TextChanged
    Public Event IsCheckedChanged As EventHandler Implements IGroupItem.IsCheckedChanged
    Public Event IsErasableChanged As EventHandler Implements IGroupItem.IsErasableChanged

    Public Property Text As String Implements IGroupItem.Text
        Get
            Return _text
        End Get
        Set(value As String)
            _text = value
            RaiseEvent TextChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsChecked As Boolean Implements IGroupItem.IsChecked
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            _isChecked = value
            RaiseEvent IsCheckedChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property IsErasable As Boolean Implements IGroupItem.IsErasable
        Get
            Return _isErasable
        End Get
        Set(value As Boolean)
            _isErasable = value
            RaiseEvent IsErasableChanged(Me, New EventArgs)
        End Set
    End Property

End Class
