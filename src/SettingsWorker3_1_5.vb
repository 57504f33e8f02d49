' Moves the files of one roaming building-block folder aside for a test session and brings them
' back afterwards, unless the current test is in Review mode. BackupSettingsInner copies the
' folder under a User or Work backup root and deletes the live files other than the one named by
' IgnoreBuildingBlocksFileName. RestoreSettingsInner deletes the live files again, except that
' one, and copies the backup back in. Nothing is kept in memory, and both removal hooks are empty,
' so the backup stays on disk.
Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 学科３用の設定処理を実行します。
''' </summary>
''' <remarks></remarks>
Public Class SettingsWorker3_1_5
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' Matched against FileInfo.Name with ordinal, case-sensitive String.Equals in every pass
    ''' below.
    ''' </summary>
    Const BuildingBlocksFileName As String = "Built-In Building Blocks.dotx"

    ''' <summary>
    ''' 処理対象から除外するビルディングブロックのファイル名を取得します。
    ''' </summary>
    ''' <remarks></remarks>
    Protected ReadOnly Property IgnoreBuildingBlocksFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

#Region " Override Methods "

    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        ' The same Review check guards RestoreSettingsInner, so in Review the live folder is
        ' neither emptied nor rewritten. The mode is read at call time, so if it changes between
        ' backup and restore, only one of the two runs.
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Review Then Return
        BackupBuildingBlocks(mode)
    End Sub

    ''' <summary>
    ''' バックアップした設定を削除します。
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
    End Sub

    ''' <summary>
    ''' Empty: this worker writes no fixed session values, and emptying the folder during backup is
    ''' its only change.
    ''' </summary>
    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Review Then Return
        RestoreBuildingBlocks(mode)
    End Sub

#End Region

#Region " Private Methods "

    ''' <summary>
    ''' Modes other than User and Work do nothing.
    ''' </summary>
    Private Sub BackupBuildingBlocks(ByVal mode As AbstractSettingsWorker.RestoreMode)

        'ドキュメントビルディングブロックの内容を保存します。
        Dim buildingBlocksTypeFolder As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                BackupDirectory(buildingBlocksTypeFolder, IgnoreBuildingBlocksFileName)
            Case AbstractSettingsWorker.RestoreMode.Work
                BackupWorkDirectory(buildingBlocksTypeFolder, IgnoreBuildingBlocksFileName)
        End Select
    End Sub

    Private Sub RestoreBuildingBlocks(ByVal mode As AbstractSettingsWorker.RestoreMode)
        '実行時のパスを取得する
        Dim backupPath As DirectoryInfo = Nothing
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                ' The backup subfolder is named after the live folder. For a live folder ending in
                ' \1041\16, this gives GetBackupPath()\16.
                backupPath = New DirectoryInfo(Path.Combine(GetBackupPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
            Case AbstractSettingsWorker.RestoreMode.Work
                backupPath = New DirectoryInfo(Path.Combine(GetBackupWorkPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
        End Select
        Dim runWordPath As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        RestoreDirectory(backupPath, runWordPath, IgnoreBuildingBlocksFileName)
    End Sub

    ''' <summary>
    ''' The argument is the last path segment, so "16" gives
    ''' &lt;ApplicationData&gt;\Microsoft\Document Building Blocks\1041\16. The folder may not
    ''' exist, and callers test Exists.
    ''' </summary>
    Friend Shared Function GetRoamingBuildingBlocksPath(ByVal subFolder As String) As DirectoryInfo
        'フォルダパスを特定します。
        Dim folder As String = String.Empty
        folder = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)
        If String.IsNullOrEmpty(folder) Then Return Nothing

        'フォルダのパスを組み立てます。
        Dim appData As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(appData.FullName, folder))
    End Function

    ''' <summary>
    ''' 対象ディレクトリからすべてのファイルをバックアップフォルダにコピーします。
    ''' </summary>
    ''' <param name="target"></param>
    ''' <remarks></remarks>
    Private Sub BackupDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
        ' If the live folder is missing, nothing is copied or deleted.
        If target.Exists = True Then

            ' 実行時ファイルをバックアップフォルダに保存します。
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(GetBackupPath().FullName, target.Name))

            ' Only top-level files are deleted, so subfolders copied by CopyDirectory also stay
            ' live. IOException on a locked file is swallowed and the file remains.
            For Each file As FileInfo In target.GetFiles

                If file.Name.Equals(ignoreFileName) Then
                    '除外するファイルだけは削除しない。

                Else
                    'それ以外はオリジナルを削除します。
                    Try
                        file.Delete()
                    Catch ex As IOException
                    End Try
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' 対象ディレクトリからすべてのファイルを作業用バックアップフォルダにコピーします。
    ''' </summary>
    ''' <param name="target"></param>
    ''' <remarks></remarks>
    Private Sub BackupWorkDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
        ' Identical to BackupDirectory except that it uses the GetBackupWorkPath root.
        If target.Exists = True Then

            '対象フォルダのファイルを作業用バックアップフォルダに保存します。
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(GetBackupWorkPath().FullName, target.Name))

            For Each file As FileInfo In target.GetFiles

                If file.Name.Equals(ignoreFileName) Then
                    '除外するファイルだけは削除しない。

                Else
                    'それ以外はオリジナルを削除します。
                    Try
                        file.Delete()
                    Catch ex As IOException
                    End Try
                End If
            Next

        End If
    End Sub

    ''' <summary>
    ''' ディレクトリにあるファイルを別の場所に復元します。
    ''' </summary>
    ''' <param name="backUp"></param>
    ''' <param name="restoreTo"></param>
    ''' <remarks></remarks>
    Private Sub RestoreDirectory(ByVal backUp As DirectoryInfo, ByVal restoreTo As DirectoryInfo, ByVal ignoreFileName As String)
        ' Clearing comes first because CopyTo below is called without overwrite and throws for an
        ' existing name.
        If restoreTo.Exists Then
            For Each file As FileInfo In restoreTo.GetFiles
                If file.Name.Equals(ignoreFileName) Then
                    Continue For
                End If
                Try
                    file.Delete()
                Catch ex As IOException
                End Try
            Next
        End If

        If backUp.Exists() Then
            For Each file As FileInfo In backUp.GetFiles
                If ignoreFileName.Equals(file.Name) Then
                    '除外するファイルだけは上書き復元しない。
                Else
                    'それ以外は上書き復元する。
                    Try
                        ' Example: if a live file could not be deleted above, its CopyTo throws
                        ' IOException, which is swallowed, and the live version is kept. A missing
                        ' restoreTo folder fails the same way, because DirectoryNotFoundException
                        ' is an IOException.
                        file.CopyTo(Path.Combine(restoreTo.FullName, file.Name))
                    Catch ex As IOException
                    End Try
                End If
            Next
        End If

    End Sub

#End Region

End Class
