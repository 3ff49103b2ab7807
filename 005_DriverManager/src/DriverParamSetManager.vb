''' <summary>
''' Carries a driver parameter set, and ShowDialog stores Cancel in DialogResult and returns it.
''' </summary>
Public Class DriverParamSetManager
    Public Event ShowDialogEvent(sender As Object, e As EventArgs)
    Public Property ParamSet As KConfigData.DriverParams.DriverParamSet
    Public Property DialogResult As DialogResult

    Public Function ShowDialog() As DialogResult
        ' Stored first, so the property and the return value always agree.
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Return Me.DialogResult
    End Function
End Class
