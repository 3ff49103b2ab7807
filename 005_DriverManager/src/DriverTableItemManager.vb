' Holds the state of one driver-table row (check flag, index, command text, level and minimum
' level) behind IDriverTableItem properties, each of which raises its own change event on
' assignment. Command text is stored only after CheckCommandSyntax converts it with
' KConfig3.Drivers.MixList2Bytes and classifies it as Empty, Valid or Invalid. That classification
' is kept in the syntax-state field and announced by its own event. Clone builds a copy through
' the same setters.
Imports KConfigData
Imports DriverManagerModel
Imports WpfKConfigControls
Imports WpfKConfigControls.DriverTableDetails.Model

Public Class DriverTableItemManager
    Implements IDriverTableItem

    ''' <summary>
    ''' Every property setter raises its event without an equality check, so assigning an unchanged
    ''' value still notifies listeners.
    ''' </summary>
    Public Event IsCheckedChanged As EventHandler Implements IDriverTableItem.IsCheckedChanged
    Public Event IndexChanged As EventHandler Implements IDriverTableItem.IndexChanged
    Public Event CommandDataChanged As EventHandler Implements IDriverTableItem.CommandDataChanged
    Public Event LevelChanged As EventHandler Implements IDriverTableItem.LevelChanged
    Public Event LevelMinimumChanged As EventHandler Implements IDriverTableItem.LevelMinimumChanged
    Public Event CommandSyntaxCurrentStateChanged As EventHandler Implements IDriverTableItem.CommandSyntaxCurrentStateChanged

    Private _isChecked As Boolean
    Private _index As Integer
    Private _level As Integer
    Private _levelMinimum As Integer
    Private _commandData As String
    ''' <summary>
    ''' Written by its property setter and also directly by CheckCommandSyntax, which raises the
    ''' change event itself.
    ''' </summary>
    Private _commandSyntaxCurrentState As KConfigData.CommandSyntaxState

    Public Property IsChecked As Boolean Implements IDriverTableItem.IsChecked
        Get
            Return _isChecked
        End Get
        Set(value As Boolean)
            _isChecked = value
            RaiseEvent IsCheckedChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property Index As Integer Implements IDriverTableItem.Index
        Get
            Return _index
        End Get
        Set(value As Integer)
            _index = value
            RaiseEvent IndexChanged(Me, New EventArgs)
        End Set
    End Property


    Public Property CommandData As String Implements IDriverTableItem.CommandData
        Get
            Return _commandData
        End Get
        Set(value As String)
            ' A rejected value leaves _commandData unchanged. CheckCommandSyntax has already set
            ' the state to Invalid (or left it Empty after an exception) and raised
            ' CommandSyntaxCurrentStateChanged, so a failed assignment fires the state event but
            ' not CommandDataChanged.
            If CheckCommandSyntax(value) Then
                _commandData = value

                RaiseEvent CommandDataChanged(Me, New EventArgs)
            End If
        End Set
    End Property
    Public Property CommandSyntaxCurrentState As KConfigData.CommandSyntaxState Implements IDriverTableItem.CommandSyntaxCurrentState
        Get
            Return _commandSyntaxCurrentState
        End Get
        Set(value As KConfigData.CommandSyntaxState)
            _commandSyntaxCurrentState = value

            RaiseEvent CommandSyntaxCurrentStateChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property Level As Integer Implements IDriverTableItem.Level
        Get
            Return _level
        End Get
        Set(value As Integer)
            _level = value

            RaiseEvent LevelChanged(Me, New EventArgs)
        End Set
    End Property

    Public Property LevelMinimum As Integer Implements IDriverTableItem.LevelMinimum
        Get
            Return _levelMinimum
        End Get
        Set(value As Integer)
            _levelMinimum = value

            RaiseEvent LevelMinimumChanged(Me, New EventArgs)
        End Set
    End Property
    ''' <summary>
    ''' CommandData goes through its setter, so the copy's syntax state is recomputed. LevelMinimum
    ''' is copied as well.
    ''' </summary>
    Public Function Clone() As IDriverTableItem Implements IDriverTableItem.Clone
        ' The syntax state is not in the initializer because it comes from the CommandData
        ' assignment. Events raised during initialization reach no handlers, since none are
        ' attached to the new object yet.
        Return New DriverTableItemManager With {.IsChecked = Me.IsChecked,
                                                .Index = Me.Index,
                                                .CommandData = Me.CommandData,
                                                .Level = Me.Level,
                                                .LevelMinimum = Me.LevelMinimum}
    End Function

    Public Function CheckCommandSyntax(commandStr As String) As Boolean
        Dim IsSyntaxVaild As Boolean = False
        ' Reset first so that a thrown exception leaves the state Empty and the result False.
        _commandSyntaxCurrentState = KConfigData.CommandSyntaxState.Empty

        Try

            ' Conversion runs before the blank check, so if it throws, even blank input returns
            ' False.
            Dim commandBytes() As Byte = KConfig3.Drivers.MixList2Bytes(commandStr, False, True)

            ' Teste, ob man die Größe der Daten noch in ein Kommando hineinschreiben kann (Voraussetzung für eine Adressierung)
            If commandBytes IsNot Nothing Then
                If commandBytes.Length > DriversGlobals.MAX_COMMAND_LENGTH Then
                    commandBytes = Nothing
                End If
            End If


            ' Blank text, or text made of exactly two double quotes, counts as valid and empty
            ' regardless of what the byte conversion produced.
            If String.IsNullOrWhiteSpace(commandStr) OrElse commandStr = """""" Then
                IsSyntaxVaild = True
                _commandSyntaxCurrentState = KConfigData.CommandSyntaxState.Empty
            Else
                ' Nothing here covers both a conversion that returned no bytes and a result
                ' discarded above for exceeding MAX_COMMAND_LENGTH.
                If (commandBytes Is Nothing) Then
                    IsSyntaxVaild = False
                    _commandSyntaxCurrentState = KConfigData.CommandSyntaxState.Invalid
                Else
                    IsSyntaxVaild = True
                    _commandSyntaxCurrentState = KConfigData.CommandSyntaxState.Valid
                End If
            End If
        Catch ex As Exception

        End Try

        ' Raised on every call, including after a caught exception, so listeners always see the
        ' newly computed state.
        RaiseEvent CommandSyntaxCurrentStateChanged(Me, New EventArgs)

        Return IsSyntaxVaild
    End Function
End Class
