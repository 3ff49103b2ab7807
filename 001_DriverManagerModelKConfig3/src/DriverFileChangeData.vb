' Keeps a driver file's previous and new path so the file at the new path can be copied into an
' "Archive" folder beside it, copied back over the previous path, and the folder removed later.
' Each method derives the same folder from NewName's directory and the entry name from PrevName's
' file name, so ReturnFileFromArchive finds nothing unless MoveFileToArchive ran first.
Imports System.IO

Public Class DriverFileChangeData

#Region "Private Consts"

    Private Const ARCHIVE As String = "Archive"

#End Region

#Region "Prop"

    Public Property ActionType As DriversTreeDlg.ItemActionType
    Public Property Level As KConfigData.DriverLevels
    Public Property PrevName As String
    Public Property NewName As String

#End Region

    Public Sub New(prevName As String, newName As String)
        Me.PrevName = prevName
        Me.NewName = newName
    End Sub

    Public Sub MoveFileToArchive()
        If Not String.IsNullOrWhiteSpace(PrevName) AndAlso
           Not String.IsNullOrWhiteSpace(NewName) AndAlso
           File.Exists(NewName) Then

            Dim archiveDir = Path.Combine(Path.GetDirectoryName(NewName), ARCHIVE)

            If Not Directory.Exists(archiveDir) Then
                Directory.CreateDirectory(archiveDir)
            End If

            ' For example, NewName "lib\new.cfg" and PrevName "old\a.cfg" give
            ' "lib\Archive\a.cfg"; an earlier copy there is overwritten.
            Dim archiveName = Path.Combine(archiveDir, Path.GetFileName(PrevName))

            Try
                File.Copy(NewName, archiveName, True)
            Catch ex As Exception
            End Try
        End If
    End Sub

    ''' <summary>
    ''' The target is the full PrevName path, which is overwritten; copy errors here are not caught.
    ''' </summary>
    Public Sub ReturnFileFromArchive()
        If Not String.IsNullOrWhiteSpace(PrevName) AndAlso
           Not String.IsNullOrWhiteSpace(NewName) Then

            Dim archiveDir = Path.Combine(Path.GetDirectoryName(NewName), ARCHIVE)

            If Directory.Exists(archiveDir) Then
                Dim archiveName = Path.Combine(archiveDir, Path.GetFileName(PrevName))

                If File.Exists(archiveName) Then
                    File.Copy(archiveName, PrevName, True)
                End If
            End If
        End If
    End Sub

    Public Sub DeleteArchive()
        If Not String.IsNullOrWhiteSpace(NewName) Then
            Dim archiveDir = Path.Combine(Path.GetDirectoryName(NewName), ARCHIVE)
            Try
                ' Recursive, and a missing folder or a failed delete is ignored.
                Directory.Delete(archiveDir, True)
            Catch ex As Exception
            End Try
        End If
    End Sub

End Class
