Imports KComm.Connections
Imports KConfigData.DriverParams
Imports WpfKConfigControls.DriverEditorDialogs.DriverCommandsTreeEditor.Model

''' <summary>
''' The editor's view helpers: the rules for command names and syntax, and the dialogs that the
''' program's views hand in, as they do DriversGlobals' callbacks.
''' </summary>
Public Module DriverViewUtl

    ''' <summary>
    ''' Opens the connection dialog for the current link and returns the link chosen.
    ''' </summary>
    Public Property GetConnectionDialog As Func(Of Connection, Connection)
    ''' <summary>
    ''' Shows the command tree editor; True when the user saved.
    ''' </summary>
    Public Property GetDriverCommandsTreeEditorDialogResult As Func(Of IDriverCommandsTreeEditorModel, Boolean)
    ''' <summary>
    ''' Shows the parameter set editor and returns the set to keep, or Nothing when cancelled.
    ''' </summary>
    Public Property GetDriverParamSetDialogResult As Func(Of DriverParamSet, DriverParamSet)

    ''' <summary>
    ''' The command syntax without its [prm:Name] parameters, as "0x01,,0x0D" for "0x01,[prm:Vol],0x0D".
    ''' </summary>
    Public Function GetCommandSyntaxWithoutParams(ByVal commandSyntax As String) As String
        If String.IsNullOrEmpty(commandSyntax) Then Return commandSyntax
        For Each paramName In DriverParam.GetCommandParams(commandSyntax)
            commandSyntax = commandSyntax.Replace(DriverParam.PARAM_BEGIN & paramName & DriverParam.PARAM_END, String.Empty)
        Next
        Return commandSyntax
    End Function

    ''' <summary>
    ''' True for a command syntax whose text, parameters aside, reads as bytes.
    ''' </summary>
    Public Function GetValidationFunc() As Func(Of String, Boolean)
        Return Function(commandSyntax)
                   If String.IsNullOrWhiteSpace(commandSyntax) Then Return False
                   Dim withoutParams = GetCommandSyntaxWithoutParams(commandSyntax)
                   Return String.IsNullOrWhiteSpace(withoutParams.Replace(",", "")) OrElse Drivers.MixList2Bytes(withoutParams, False, True) IsNot Nothing
               End Function
    End Function

    ''' <summary>
    ''' The code's rule for a command name (as DriversGlobals.ValidateCommandName of the editor has it):
    ''' letters, digits and underscore only and, when limited, no more than MAX_COMMAND_NAME_LENGTH
    ''' characters; a name that breaks a rule is reported. An empty name is left to the caller.
    ''' </summary>
    Public Function ValidateCommandName(ByVal commandName As String, ByVal limitLength As Boolean) As Boolean
        If String.IsNullOrEmpty(commandName) Then Return True
        If limitLength AndAlso commandName.Length > DriversGlobals.MAX_COMMAND_NAME_LENGTH Then
            DriversGlobals.ShowMessage?.Invoke("Command Name Error", "Name cannot exceed " & DriversGlobals.MAX_COMMAND_NAME_LENGTH & " chars.")
            Return False
        End If
        If Not Text.RegularExpressions.Regex.IsMatch(commandName, "^[a-zA-Z0-9_]+$") Then
            DriversGlobals.ShowMessage?.Invoke("Command Name Error", "Name can only contain Alpha Numeric and Underscore chars.")
            Return False
        End If
        Return True
    End Function
End Module
