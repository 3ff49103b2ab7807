' Holds a before/after pair of driver file paths and backs up, restores or discards a copy of the
' file in an "Archive" folder beside NewName. MoveFileToArchive stores NewName's content under
' PrevName's file name. ReturnFileFromArchive copies that content back to the full PrevName path,
' and DeleteArchive removes the folder with everything in it. A restore therefore only finds a
' copy between a move and a delete.
Imports System.IO
Imports KConfigData

Public Class DriverFileChangeData


    Public Property ActionType As DriversTreeDlg.ItemActionType
    Public Property Level As KConfigData.DriverLevels
    Public Property PrevName As String
    Public Property NewName As String

    Private Const ARCHIVE As String = "Archive"

    Public Sub New(prevName As String, newName As String)
        Me.PrevName = prevName
        Me.NewName = newName
    End Sub

    Public Sub MoveFileToArchive()
        If Not String.IsNullOrWhiteSpace(PrevName) AndAlso Not String.IsNullOrWhiteSpace(NewName) AndAlso File.Exists(NewName) Then
            Dim archive_dir = Path.Combine(Path.GetDirectoryName(NewName), ARCHIVE)
            If Not Directory.Exists(archive_dir) Then
                Directory.CreateDirectory(archive_dir)
            End If
            Dim archive_name As String = Path.Combine(archive_dir, Path.GetFileName(PrevName))
            Try
                ' Overwrites an earlier archived copy with the same file name; copy failures are
                ' ignored.
                File.Copy(NewName, archive_name, True)
            Catch ex As Exception
            End Try
        End If
    End Sub

    Public Sub ReturnFileFromArchive()
        If Not String.IsNullOrWhiteSpace(PrevName) AndAlso Not String.IsNullOrWhiteSpace(NewName) Then
            Dim archive_dir = Path.Combine(Path.GetDirectoryName(NewName), ARCHIVE)
            If Directory.Exists(archive_dir) Then
                Dim archive_name As String = Path.Combine(archive_dir, Path.GetFileName(PrevName))
                If File.Exists(archive_name) Then
                    ' Unlike the other two methods, a failure here is not caught and reaches the
                    ' caller.
                    File.Copy(archive_name, PrevName, True)
                End If
            End If
        End If
    End Sub

    Public Sub DeleteArchive()
        If Not String.IsNullOrWhiteSpace(NewName) Then
            Dim archive_dir = Path.Combine(Path.GetDirectoryName(NewName), ARCHIVE)
            Try
                Directory.Delete(archive_dir, True)
            Catch ex As Exception
            End Try
        End If
    End Sub
End Class
