' A model class of the editor's control library, bound by the command info view (not part of this code base).
Namespace Global.WpfKConfigControls.DriverCommandInfo.Model

    ''' <summary>
    ''' The selected command: its name and syntax, the syntax's display format and state, and the set and clear actions.
    ''' </summary>
    Public Class DriverCommandInfoModel
        Public Event CommandSyntaxChangedEvent As EventHandler
        Public Event IsAsciiChangedEvent As EventHandler
        Public Event IsDecimalChangedEvent As EventHandler
        Public Event IsHexChangedEvent As EventHandler
        Public Event SetCommandChangedEvent As EventHandler
        Public Event ClearCommandChangedEvent As EventHandler
        Public Event DriverParamSetEvent As EventHandler

        Public Property CommandName As String
        Public Property CommandNameCaption As String
        Public Property CommandSyntaxCaption As String
        Public Property CommandSyntaxCurrentState As CommandSyntaxState
        Public Property IsCommandNameEditable As Boolean
        Public Property IsVisible As Boolean
        Public Property MaxCommandNameLength As Integer
        Public Property ParamList As List(Of String)
        Public Property ValidationFunc As Func(Of String, Boolean)

        Private _commandSyntax As String
        Public Property CommandSyntax As String
            Get
                Return _commandSyntax
            End Get
            Set(value As String)
                _commandSyntax = value
                RaiseEvent CommandSyntaxChangedEvent(Me, New EventArgs)
            End Set
        End Property

        Private _isAscii As Boolean
        Public Property IsAscii As Boolean
            Get
                Return _isAscii
            End Get
            Set(value As Boolean)
                _isAscii = value
                RaiseEvent IsAsciiChangedEvent(Me, New EventArgs)
            End Set
        End Property

        Private _isDecimal As Boolean
        Public Property IsDecimal As Boolean
            Get
                Return _isDecimal
            End Get
            Set(value As Boolean)
                _isDecimal = value
                RaiseEvent IsDecimalChangedEvent(Me, New EventArgs)
            End Set
        End Property

        Private _isHex As Boolean
        Public Property IsHex As Boolean
            Get
                Return _isHex
            End Get
            Set(value As Boolean)
                _isHex = value
                RaiseEvent IsHexChangedEvent(Me, New EventArgs)
            End Set
        End Property

        ''' <summary>
        ''' Stores the name and syntax in the command (the view's Set button).
        ''' </summary>
        Public Sub SetCommand()
            RaiseEvent SetCommandChangedEvent(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' Clears the command (the view's Clear button).
        ''' </summary>
        Public Sub ClearCommand()
            RaiseEvent ClearCommandChangedEvent(Me, New EventArgs)
        End Sub

        ''' <summary>
        ''' Opens the revision's parameter set (the view's parameters button).
        ''' </summary>
        Public Sub EditDriverParamSet()
            RaiseEvent DriverParamSetEvent(Me, New EventArgs)
        End Sub
    End Class
End Namespace
