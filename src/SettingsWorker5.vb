' Snapshot Word settings for each restore mode and put them back later. SettingsWorker5 adds three
' registry values to the base worker's backup, removal and restore. On restore it also deletes a
' theme file from the document resources and from the roaming themes folder. SettingsWorker5_3_4
' and SettingsWorker5_4_3 run the same snapshot-and-write cycle for other registry values only.
' Each of these classes keeps one Shared snapshot for User mode and one for Work mode, so a
' restore writes values only after a backup for that mode has run and RemoveBackupSettingsInner
' has not cleared it since. SettingsWorker5_5_3 instead moves the top-level files of the roaming
' building blocks folder into a backup folder and copies them back on restore, skipping one named
' file at every step.
Option Strict On

Imports Zalrovan.Mos.Mos2016.Core
Imports Zalrovan.Mos.Mos2016.Core.User32APIUtility
Imports Zalrovan.Mos.Mos2016.Core.FileUtility

''' <summary>
''' Each overriding Sub calls its base version first, so the base work is done before any registry
''' value is read or written.
''' </summary>
Public Class SettingsWorker5
    Inherits SettingsWorkerBase

    ''' <summary>
    ''' Kept in place by the backup and restore of the base class, because
    ''' IgnoreBuildingBlocksFileName returns this name.
    ''' </summary>
    Private Const BuildingBlocksFileName As String = "Building Blocks_Mogi5.dotx"
    ''' <summary>
    ''' Name of the theme file that RestoreSettingsInner deletes, first from the document resources
    ''' and then from the roaming themes folder.
    ''' </summary>
    Private Const ThemeFileName As String = "イベント.thmx"

    ''' <summary>
    ''' 除外ビルディング ブロック ファイル名
    ''' </summary>
    ''' <returns></returns>
    Protected Overrides ReadOnly Property IgnoreBuildingBlocksFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

    ''' <summary>
    ''' バックアップ（レジストリまで）
    ''' </summary>
    ''' <param name="mode"></param>
    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.BackupSettingsInner(mode)

        'レジストリ対応 '201606
        'レジストリに対するバックアップ
        Dim rAccessVBOM = WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo()
        Dim rDeveloperTools = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo()
        Dim rRevModeBalloons = WordRegistry(Of Integer).RevModeBalloons.GetRegistoryInfo()

        Dim registryValues As New Values With {.AccessVBOM = rAccessVBOM.Value, .DeveloperTools = rDeveloperTools.Value, .RevModeBalloons = rRevModeBalloons.Value}

        ' A mode other than User or Work leaves both snapshots unchanged, so the values just read
        ' are dropped. A second backup in the same mode replaces the earlier snapshot.
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = registryValues
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = registryValues
        End Select
    End Sub

    ''' <summary>
    ''' バックアップファイル削除（レジストリまで）
    ''' </summary>
    ''' <param name="mode"></param>
    Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        MyBase.RemoveBackupSettingsInner(mode)
        ' Clearing the snapshot makes a later RestoreSettingsInner for this mode skip both the
        ' registry writes and the theme deletions.
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = Nothing
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = Nothing
        End Select
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
        MyBase.RemoveSettingsInner()

        'デフォルトの設定
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(1)
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(1)
        WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(2)
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.RestoreSettingsInner(mode)

        ' Stays Nothing for a mode other than User or Work, which ends the restore right after the
        ' base restore.
        Dim registryValues As Values = Nothing
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                registryValues = _userValues
            Case AbstractSettingsWorker.RestoreMode.Work
                registryValues = _workValues
        End Select

        ' With no snapshot the method returns here, so the theme file deletions below also run
        ' only when a backup exists for this mode.
        If registryValues Is Nothing Then Return

        ' The snapshot is not cleared after use, so repeated restores in the same mode write the
        ' same values again.
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(registryValues.AccessVBOM)
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(registryValues.DeveloperTools)
        WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(registryValues.RevModeBalloons)


        ' A missing file is skipped in both places, so the restore does not depend on the theme
        ' having been installed.
        deleteThemeFile(ThemeFileName)
        deleteTargetFile(GetRoamingThemePath.FullName, ThemeFileName)

    End Sub


    ''' <summary>
    ''' Resolves the bare file name through ResourceFileInDocument and deletes the result only if it
    ''' exists. An IOException, such as a file in use, is swallowed so the restore carries on. Other
    ''' exceptions, for example UnauthorizedAccessException, are not caught here.
    ''' </summary>
    Protected Sub deleteThemeFile(ByVal SubDocFileName As String)
        Dim resourceFileInfo As IO.FileInfo = ResourceFileInDocument(New IO.FileInfo(SubDocFileName))

        If resourceFileInfo.Exists Then
            Try
                resourceFileInfo.Delete()
            Catch ex As IO.IOException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Same rule as deleteThemeFile, but for TargetFolderPath\SubDocFileName. For example,
    ''' "...\Document Themes" plus the theme name.
    ''' </summary>
    Protected Sub deleteTargetFile(ByVal TargetFolderPath As String, ByVal SubDocFileName As String)
        Dim targetFileInfo As IO.FileInfo = New IO.FileInfo(IO.Path.Combine(TargetFolderPath, SubDocFileName))

        If targetFileInfo.Exists Then
            Try
                targetFileInfo.Delete()
            Catch ex As IO.IOException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' Plain holder for one snapshot. The code only compares it against Nothing to decide whether a
    ''' backup exists for a mode.
    ''' </summary>
    Private Class Values
        Public AccessVBOM As Integer
        Public DeveloperTools As Integer
        Public RevModeBalloons As Integer
    End Class

    ''' <summary>
    ''' Shared, so every instance of SettingsWorker5 sees the same snapshot and it outlives the
    ''' instance that took it. User and Work are kept apart.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values

    ''' <summary>
    ''' Builds the path from the ApplicationData special folder, e.g.
    ''' &lt;ApplicationData&gt;\Microsoft\Templates\Document Themes. The folder need not exist,
    ''' because deleteTargetFile checks only the file.
    ''' </summary>
    Private Shared Function GetRoamingThemePath() As IO.DirectoryInfo

        Dim roamingDirectoryInfo As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New IO.DirectoryInfo(IO.Path.Combine(roamingDirectoryInfo.FullName, "Microsoft\Templates\Document Themes"))
    End Function


End Class

''' <summary>
''' Backs up and restores only the VBAWarnings value. It has its own Values class and Shared
''' snapshots, separate from those of SettingsWorker5.
''' </summary>
Public Class SettingsWorker5_3_4
    Inherits AbstractSettingsWorker
    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)

        ' There is no base call, because this class derives from AbstractSettingsWorker directly
        ' and does only the registry work.
        Dim rVBAWarnings = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo()

        Dim registryValues As New Values With {.VBAWarnings = rVBAWarnings.Value}

        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = registryValues
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = registryValues
        End Select
    End Sub

    ''' <summary>
    ''' レジストリ用の動作
    ''' </summary>
    Private Class Values
        Public VBAWarnings As Integer
    End Class

    ''' <summary>
    ''' レジストリ用記憶値
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values

    ''' <summary>
    ''' バックアップファイル削除（レジストリまで）
    ''' </summary>
    ''' <param name="mode"></param>
    Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = Nothing
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = Nothing
        End Select
    End Sub

    Protected Overrides Sub RemoveSettingsInner()

        ' Writes a fixed value and leaves the snapshots, so a later restore still applies the
        ' saved value.
        WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(2)

    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim registryValues As Values = Nothing
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                registryValues = _userValues
            Case AbstractSettingsWorker.RestoreMode.Work
                registryValues = _workValues
        End Select

        ' No snapshot for this mode means nothing is written.
        If registryValues Is Nothing Then Return

        WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(registryValues.VBAWarnings)

    End Sub
End Class


''' <summary>
''' Same snapshot-and-restore cycle as SettingsWorker5_3_4, applied to the AutosaveInterval and
''' KeepUnsavedChanges values.
''' </summary>
Public Class SettingsWorker5_4_3
    Inherits AbstractSettingsWorker
    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim rAutosaveInterval = WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo()
        Dim rKeepUnsavedChanges = WordRegistry(Of Integer).KeepUnsavedChanges.GetRegistoryInfo()

        Dim registryValues As New Values With {.AutosaveInterval = rAutosaveInterval.Value, .KeepUnsavedChanges = rKeepUnsavedChanges.Value}

        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = registryValues
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = registryValues
        End Select
    End Sub

    ''' <summary>
    ''' レジストリ用の動作
    ''' </summary>
    Private Class Values
        Public AutosaveInterval As Integer
        Public KeepUnsavedChanges As Integer
    End Class
    ''' <summary>
    ''' レジストリ用記憶値
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values

    ''' <summary>
    ''' バックアップファイル削除（レジストリまで）
    ''' </summary>
    ''' <param name="mode"></param>
    Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = Nothing
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = Nothing
        End Select
    End Sub

    Protected Overrides Sub RemoveSettingsInner()

        ' Fixed values are written regardless of any snapshot, and the snapshots are kept for a
        ' later restore.
        WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(10)
        WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(1)

    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim registryValues As Values = Nothing
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                registryValues = _userValues
            Case AbstractSettingsWorker.RestoreMode.Work
                registryValues = _workValues
        End Select

        If registryValues Is Nothing Then Return

        WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(registryValues.AutosaveInterval)
        WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(registryValues.KeepUnsavedChanges)

    End Sub
End Class


''' <summary>
''' Works on the roaming building blocks folder for subfolder "16". It moves that folder's top-level
''' files into a backup folder and later copies them back, except the file named by
''' BuildingBlocksFileName.
''' </summary>
Public Class SettingsWorker5_5_3
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' 除外ビルディング ブロック ファイル名
    ''' </summary>
    ''' <returns></returns>
    Private Const BuildingBlocksFileName As String = "Built-In Building Blocks.dotx"
    ''' <summary>
    ''' Not an override here. It only supplies the name that the backup, delete and copy loops below
    ''' skip.
    ''' </summary>
    Protected ReadOnly Property IgnoreBuildingBlocksFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        ' ビルディング ブロック
        BackupBuildingBlocks(mode)
    End Sub

    ''' <summary>
    ''' Does nothing, so the folders written by BackupDirectory and BackupWorkDirectory stay on
    ''' disk.
    ''' </summary>
    Protected Overrides Sub RemoveBackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
        '特になし
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        'リストア関数呼び出し
        RestoreBuildingBlocks(mode)
    End Sub

    ' 以下、メソッド
    Private Sub BackupBuildingBlocks(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim target As IO.DirectoryInfo

        ' Both modes read from the same folder. Only the destination, under GetBackupPath or under
        ' GetBackupWorkPath, differs.
        target = GetRoamingBuildingBlocksPath("16")

        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                BackupDirectory(target, IgnoreBuildingBlocksFileName)
            Case AbstractSettingsWorker.RestoreMode.Work
                BackupWorkDirectory(target, IgnoreBuildingBlocksFileName)
        End Select
    End Sub

    Private Sub RestoreBuildingBlocks(ByVal mode As AbstractSettingsWorker.RestoreMode)
        Dim backupDirectoryInfo As IO.DirectoryInfo = Nothing

        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                ' The backup folder is the backup root plus the building blocks folder's own name,
                ' e.g. GetBackupPath plus \16. That is where BackupDirectory copied it.
                backupDirectoryInfo = New IO.DirectoryInfo(IO.Path.Combine(GetBackupPath.FullName, GetRoamingBuildingBlocksPath("16").Name))
            Case AbstractSettingsWorker.RestoreMode.Work
                backupDirectoryInfo = New IO.DirectoryInfo(IO.Path.Combine(GetBackupWorkPath.FullName, GetRoamingBuildingBlocksPath("16").Name))
        End Select

        Dim restoreDirectoryInfo As IO.DirectoryInfo = GetRoamingBuildingBlocksPath("16")

        RestoreDirectory(backupDirectoryInfo, restoreDirectoryInfo, IgnoreBuildingBlocksFileName)
    End Sub

    ''' <summary>
    ''' ビルディング ブロックのパスを取得する
    ''' </summary>
    ''' <param name="subFolder"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetRoamingBuildingBlocksPath(ByVal subFolder As String) As IO.DirectoryInfo
        Dim subPath As String = String.Empty
        ' With subFolder "16" this gives Microsoft\Document Building Blocks\1041\16, which is then
        ' placed under the ApplicationData special folder.
        subPath = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)
        If String.IsNullOrEmpty(subPath) Then Return Nothing

        Dim roamingDirectoryInfo As New IO.DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New IO.DirectoryInfo(IO.Path.Combine(roamingDirectoryInfo.FullName, subPath))
    End Function

    ''' <summary>
    ''' Copies the whole folder, subfolders included, to the backup root under the folder's own
    ''' name. It then deletes each top-level file except ignoreFileName, so the backup acts as a
    ''' move for those files while subfolders stay in place. If CopyDirectory throws, nothing here
    ''' catches it and no file is deleted.
    ''' </summary>
    Private Sub BackupDirectory(ByVal target As IO.DirectoryInfo, ByVal ignoreFileName As String)
        If target.Exists Then

            '' 移動元にしたいフォルダとファイル名 を指定する
            My.Computer.FileSystem.CopyDirectory(target.FullName, IO.Path.Combine(GetBackupPath.FullName, target.Name))

            For Each file In target.GetFiles
                If file.Name.Equals(ignoreFileName) Then Continue For

                Try
                    file.Delete()
                Catch ex As IO.IOException
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' Same steps as BackupDirectory, but writes under GetBackupWorkPath, which keeps the Work
    ''' backup apart from the User one.
    ''' </summary>
    Private Sub BackupWorkDirectory(ByVal target As IO.DirectoryInfo, ByVal ignoreFileName As String)
        If target.Exists Then

            '' 移動元にしたいフォルダとファイル名 を指定する
            My.Computer.FileSystem.CopyDirectory(target.FullName, IO.Path.Combine(GetBackupWorkPath.FullName, target.Name))

            For Each file In target.GetFiles
                If file.Name.Equals(ignoreFileName) Then Continue For

                Try
                    file.Delete()
                Catch ex As IO.IOException
                End Try
            Next
        End If
    End Sub

    Private Sub RestoreDirectory(ByVal backUp As IO.DirectoryInfo, ByVal restoreTo As IO.DirectoryInfo, ByVal ignoreFileName As String)
        ' Every top-level file but ignoreFileName is removed first.
        If restoreTo.Exists Then

            ' This clearing runs even when backUp does not exist, leaving only ignoreFileName in
            ' restoreTo.
            For Each restoreToFile In restoreTo.GetFiles
                If restoreToFile.Name.Equals(ignoreFileName) Then
                    Continue For
                End If
                Try
                    restoreToFile.Delete()
                Catch ex As IO.IOException
                End Try
            Next
        End If

        ' Only top-level files of the backup are copied back, so subfolders captured by
        ' CopyDirectory are not restored. CopyTo does not overwrite: a name still present in
        ' restoreTo, e.g. one whose delete failed above, raises an IOException that is swallowed,
        ' and the old file stays. If restoreTo does not exist, each copy fails with
        ' DirectoryNotFoundException, which is also an IOException, so nothing is restored.
        If backUp.Exists Then

            For Each backupFile In backUp.GetFiles
                If ignoreFileName.Equals(backupFile.Name) Then Continue For

                Try
                    backupFile.CopyTo(IO.Path.Combine(restoreTo.FullName, backupFile.Name))
                Catch ex As IO.IOException
                End Try
            Next
        End If
    End Sub

End Class
