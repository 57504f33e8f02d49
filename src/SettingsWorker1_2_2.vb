' Saves and restores the Word building-blocks folder under the roaming application-data profile
' around a test, and changes no other setting. Backup copies the whole folder into the user or
' work backup root, then deletes its top-level files except the protected template. Restore
' empties the live folder the same way and copies the backed-up top-level files back. The backup
' copy carries the live folder's last name segment, so a restore finds files only after a backup
' in the same mode.
Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core

Public Class SettingsWorker1_2_2
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' File name skipped by every delete and every restore copy below, so this template stays in
    ''' the live folder the whole time.
    ''' </summary>
    Private Const BuildingBlocksFileName As String = "Built-In Building Blocks.dotx"

    Protected ReadOnly Property IgnoreBuildingBlocksFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

    ''' <summary>
    ''' The folder is copied and emptied in both modes; no registry value is saved.
    ''' </summary>
    Protected Overrides Sub BackupSettingsInner(ByVal mode As RestoreMode)
        ' 組み込みドキュメントパーツのコピー　テストモードによらず行う。
        BackupBuildingBlocks(mode)
        ' その他の設定値に変更なし
    End Sub

    ''' <summary>
    ''' The class keeps no in-memory snapshot, so there is nothing to clear here.
    ''' </summary>
    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As RestoreMode)
        ' その他の設定値に変更なし
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
        ' その他の設定値に変更なし
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As RestoreMode)
        ' 組み込みドキュメントパーツの復元
        RestoreBuildingBlocks(mode)
        ' その他の設定値に変更なし
    End Sub
    Private Sub BackupBuildingBlocks(ByVal mode As RestoreMode)
        Dim targetPath As DirectoryInfo = GetRoamingBuildingBlocksPath("16")

        ' A mode other than User or Work leaves the folder untouched.
        Select Case mode
            Case RestoreMode.User
                BackupDirectory(targetPath, IgnoreBuildingBlocksFileName)
            Case RestoreMode.Work
                BackupWorkDirectory(targetPath, IgnoreBuildingBlocksFileName)
        End Select

    End Sub

    Private Sub RestoreBuildingBlocks(ByVal mode As RestoreMode)
        Dim backPath As DirectoryInfo = Nothing
        Select Case mode
            Case RestoreMode.User
                ' The backup folder carries the live folder's name, e.g. <backup root>\16, which
                ' is where BackupDirectory or BackupWorkDirectory copied it.
                backPath = New DirectoryInfo(Path.Combine(GetBackupPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
            Case RestoreMode.Work
                backPath = New DirectoryInfo(Path.Combine(GetBackupWorkPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
        End Select

        Dim targetPath As DirectoryInfo = GetRoamingBuildingBlocksPath("16")

        RestoreDirectory(backPath, targetPath, IgnoreBuildingBlocksFileName)
    End Sub

    ''' <summary>
    ''' Combines the roaming ApplicationData folder with a fixed relative path ending in subFolder;
    ''' "16" gives &lt;ApplicationData&gt;\Microsoft\Document Building Blocks\1041\16, whether or
    ''' not that folder exists.
    ''' </summary>
    Friend Shared Function GetRoamingBuildingBlocksPath(ByVal subFolder As String) As DirectoryInfo
        Dim targetFolderName As String = String.Empty
        targetFolderName = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)

        If String.IsNullOrEmpty(targetFolderName) Then
            Return Nothing
        End If

        Dim roamingFolder As DirectoryInfo = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(roamingFolder.FullName, targetFolderName))

    End Function

    Private Sub BackupDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
        If target.Exists Then
            ' CopyDirectory also copies subfolders and the protected file. It does not overwrite,
            ' so an existing destination file raises an IOException outside the Try, and then
            ' nothing is deleted.
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(GetBackupPath().FullName, target.Name))
            ' Only top-level files are deleted; subfolders stay in place.
            For Each fi As FileInfo In target.GetFiles()
                ' String.Equals is ordinal and case-sensitive, so the same name in different case
                ' is deleted.
                If fi.Name.Equals(ignoreFileName) Then
                    Continue For
                End If
                Try
                    fi.Delete()
                Catch ex As IOException
                End Try
            Next
        End If
    End Sub

    Private Sub BackupWorkDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
        If target.Exists Then
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(GetBackupWorkPath().FullName, target.Name))
            For Each fi As FileInfo In target.GetFiles()
                If fi.Name.Equals(ignoreFileName) Then
                    Continue For
                End If
                Try
                    fi.Delete()
                Catch ex As IOException

                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Every top-level file but the ignored one is deleted, so files added during the task do not
    ''' survive the restore.
    ''' </summary>
    Private Sub RestoreDirectory(ByVal backUp As DirectoryInfo, ByVal restoreTo As DirectoryInfo, ByVal ignoreFileName As String)
        'フォルダを復元するときは、一旦空にする
        If restoreTo.Exists Then
            For Each fi As FileInfo In restoreTo.GetFiles()
                If fi.Name.Equals(ignoreFileName) Then
                    Continue For
                End If
                ' A file that cannot be deleted stays. The later CopyTo of the same name then
                ' fails and is skipped, so the live version is kept.
                Try
                    fi.Delete()
                Catch ex As IOException
                End Try
            Next
        End If

        ' With no backup folder, for example because the live folder did not exist at backup time,
        ' the live folder is only emptied.
        If backUp.Exists Then
            For Each fi As FileInfo In backUp.GetFiles()
                ' The ignored name is never copied back: the live one was left in place.
                If ignoreFileName.Equals(fi.Name) Then
                    Continue For
                End If
                Try
                    ' CopyTo does not overwrite. If restoreTo is missing, it throws
                    ' DirectoryNotFoundException, which is an IOException, so each copy is
                    ' skipped.
                    fi.CopyTo(Path.Combine(restoreTo.FullName, fi.Name))
                Catch ex As IOException
                End Try
            Next
        End If
    End Sub

End Class
