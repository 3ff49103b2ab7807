' Converts driver command names between a form with spaces and " : " separators and an underscore
' form. It works on a single string, on a whole command tree that is then written back to an XML
' file, or on a driver hierarchy. The hierarchy overload renames commands in place and drops any
' whose new name collides within the same revision.
Imports KConfigData

Public Class DriverCommandNameUtl


    Public Shared Function ReplacedNonvalidSymbolsInCommanName(commanName As String) As String
        If Not String.IsNullOrWhiteSpace(commanName) Then
            ' The colon separator is replaced before plain spaces, because otherwise its spaces
            ' would already be underscores and " : " would never match; "Power : On" becomes
            ' "Power_On".
            commanName = commanName.Replace(" : ", "_")
            commanName = commanName.Replace("_-_", "_")
            commanName = commanName.Replace(" ", "_")
        End If

        Return commanName
    End Function

    Public Shared Function ReplacedSymbolsInCommanNameBack(commanName As String) As String
        If Not String.IsNullOrWhiteSpace(commanName) Then
            ' Double underscores are handled before single ones, so "A__B" gives "A : B" rather
            ' than "A  B".
            commanName = commanName.Replace("__", " : ")
            commanName = commanName.Replace("_", " ")
        End If

        Return commanName
    End Function
    Public Shared Sub ReplacedNonValidSymbolsInCommanNameAndSave(cmdTreeXml As CommandsTreeXml, driversTreeFilePath As String)
        For Each cmdGroup In cmdTreeXml.CommandGroups
            For Each cmd In cmdGroup.Commands
                cmd.Name = ReplacedNonvalidSymbolsInCommanName(cmd.Name)
            Next
        Next

        ' Only names are changed before writing; duplicates are kept in the saved file.
        CommandsTreeXml.CreateXml(driversTreeFilePath, cmdTreeXml)
    End Sub

    Public Shared Sub ReplacedNonvalidSymbolsInCommanName(drivers As Drivers)
        If drivers IsNot Nothing Then
            For Each vendor As Vendor In drivers.Vendors
                For Each device As Device In vendor.Devices
                    For Each revision As Revision In device.Revisions
                        ' Walks backwards so RemoveAt(i) does not shift commands still to be
                        ' visited. A command is dropped when, after its rename, another command in
                        ' the revision has the same name: for two commands both named "X", index 1
                        ' is removed and index 0 kept.
                        For i = revision.Commands.Count - 1 To 0 Step -1
                            Try
                                Dim cmd = revision.Commands(i)
                                Dim cmd_name = cmd.GetName()
                                cmd_name = ReplacedNonvalidSymbolsInCommanName(cmd_name)
                                cmd.SetName(cmd_name)
                                Try
                                    Dim matchedCommands = From x In revision.Commands Where x.GetName = cmd_name
                                    If matchedCommands.Count > 1 Then
                                        revision.Commands.RemoveAt(i)
                                    End If
                                Catch ex As Exception

                                End Try
                            Catch ex As Exception
                            End Try

                        Next
                    Next
                Next
            Next
        End If
    End Sub

End Class
