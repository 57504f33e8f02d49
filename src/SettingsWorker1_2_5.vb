' Keeps Word's AutosaveInterval and KeepUnsavedChanges registry values across a test and, in user
' mode, also guards the roaming building-blocks folder. BackupSettingsInner snapshots both values
' into a shared field per mode. For User mode outside the EvaluateTool test mode, it also copies
' and empties the folder. RemoveSettingsInner writes 0 to both values and RestoreSettingsInner
' writes a snapshot back. The folder is put back by RemoveBackupSettingsInner instead, so a user
' backup must come before its removal for the files to return.
Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core

Public Class SettingsWorker1_2_5
    Inherits AbstractSettingsWorker

#Region " Events "

    ''' <summary>
    ''' Snapshot of the two integer values read at backup time.
    ''' </summary>
    Private Class Values
        Public AutosaveInterval As Integer
        Public KeepUnsavedChanges As Integer
    End Class

#End Region

#Region " Fields "

    Private Const BuildingBlocksFileName As String = "Built-In Building Blocks.dotx"

    ''' <summary>
    ''' Shared across all instances of this class. Nothing means no snapshot for that mode, and a
    ''' later backup in the same mode replaces the earlier one.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values

#End Region

#Region " Properties "

    Protected ReadOnly Property IgnoreBuildingBlocksFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

#End Region

#Region " 共通メソッド "

    Protected Overrides Sub BackupSettingsInner(ByVal mode As RestoreMode)
        Dim autosaveInterval = WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo()
        Dim keeps = WordRegistry(Of Integer).KeepUnsavedChanges.GetRegistoryInfo()
        Dim bkValues = New Values() With _
            {
              .AutosaveInterval = autosaveInterval.Value,
              .KeepUnsavedChanges = keeps.Value
            }

        Select Case mode
            Case RestoreMode.User
                ' このクラスが表す設定値を、ユーザ設定値のバックアップ対象とする
                _userValues = bkValues

                ' The snapshot is stored before this check, so EvaluateTool still keeps the
                ' registry values and only skips the folder copy.
                If TestManager.Instance.CurrentTestContent.TestMode = TestMode.EvaluateTool Then Exit Sub

                ' この設定項目については、'組み込みドキュメントパーツのコピー'の機能が必要なテストモードと同じ対応とする。
                BackupBuildingBlocks(mode)

            ' Work mode saves the values only; the folder is not touched.
            Case RestoreMode.Work
                ' このクラスの設定値をテスト用設定値のバックアップ対象とする
                _workValues = bkValues

        End Select
    End Sub

    ''' <summary>
    ''' Clearing a user snapshot also restores the building-blocks folder, because
    ''' RestoreSettingsInner handles registry values only.
    ''' </summary>
    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As RestoreMode)
        Select Case mode
            Case RestoreMode.User
                ' バックアップ値のクリア
                _userValues = Nothing

                ' Mirrors the check in BackupSettingsInner, so the folder is restored only when
                ' the current test mode is not EvaluateTool, as it was when the folder was
                ' emptied.
                If TestManager.Instance.CurrentTestContent.TestMode = TestMode.EvaluateTool Then Exit Sub

                ' この設定項目については、'組み込みドキュメントパーツのコピー'の機能が必要なテストモードと同じ対応とする。
                RestoreBuildingBlocks(mode)

            Case RestoreMode.Work
                ' バックアップ値のクリア
                _workValues = Nothing

        End Select
    End Sub

    ''' <summary>
    ''' Writes 0 to both values whether or not a snapshot exists; the folder is left as it is.
    ''' </summary>
    Protected Overrides Sub RemoveSettingsInner()
        ' 試験対象とする設定値の初期化
        WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(0)
        WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(0)
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As RestoreMode)
        Dim targetValues As Values = Nothing
        Select Case mode
            Case RestoreMode.User
                targetValues = _userValues
            Case RestoreMode.Work
                targetValues = _workValues
        End Select

        ' 復元対象値が保存されていない場合は、何もしない。
        If targetValues Is Nothing Then Exit Sub

        ' Only registry values are written here; the folder is restored in
        ' RemoveBackupSettingsInner.
        WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(targetValues.AutosaveInterval)
        WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(targetValues.KeepUnsavedChanges)

    End Sub

    Private Sub BackupBuildingBlocks(ByVal mode As RestoreMode)
        Dim targetPath As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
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
                ' The backup folder path is <backup root>\16, the same name BackupDirectory used
                ' for its copy.
                backPath = New DirectoryInfo(Path.Combine(GetBackupPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
            Case RestoreMode.Work
                backPath = New DirectoryInfo(Path.Combine(GetBackupWorkPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
        End Select

        Dim targetPath As DirectoryInfo = GetRoamingBuildingBlocksPath("16")

        RestoreDirectory(backPath, targetPath, IgnoreBuildingBlocksFileName)
    End Sub

    ''' <summary>
    ''' The path rule matches the other workers: "16" gives
    ''' &lt;ApplicationData&gt;\Microsoft\Document Building Blocks\1041\16, whether or not that
    ''' folder exists.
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
            ' CopyDirectory also copies subfolders and the protected file. An existing destination
            ' file raises an IOException outside the Try, and then nothing is deleted.
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(GetBackupPath().FullName, target.Name))
            ' Only top-level files are deleted, and a delete that fails with an IOException is
            ' skipped.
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

    Private Sub RestoreDirectory(ByVal backUp As DirectoryInfo, ByVal restoreTo As DirectoryInfo, ByVal ignoreFileName As String)
        ' Every top-level file but the ignored one is deleted before the backup is copied in.
        If restoreTo.Exists Then
            For Each fi As FileInfo In restoreTo.GetFiles()
                If fi.Name.Equals(ignoreFileName) Then
                    Continue For
                End If
                Try
                    fi.Delete()
                Catch ex As IOException

                End Try
            Next
        End If

        ' Without a backup folder, the live folder is only emptied.
        If backUp.Exists Then
            For Each fi As FileInfo In backUp.GetFiles()
                If ignoreFileName.Equals(fi.Name) Then
                    Continue For
                End If
                Try
                    ' CopyTo does not overwrite, so a file whose delete failed keeps its live
                    ' version. If restoreTo is missing, each CopyTo throws
                    ' DirectoryNotFoundException, an IOException, so nothing is copied.
                    fi.CopyTo(Path.Combine(restoreTo.FullName, fi.Name))
                Catch ex As IOException

                End Try
            Next
        End If
    End Sub

#End Region

End Class
