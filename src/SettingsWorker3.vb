' Prepares and undoes exam-session settings through two workers built on the
' AbstractSettingsWorker hooks. SettingsWorker3 always calls its SettingsWorkerBase parent first.
' It then captures three WordRegistry integers into a Shared Values slot for each RestoreMode and
' overwrites them with fixed session values. On restore it writes the captured numbers back and
' deletes the theme file from two folders. SettingsWorker3_1_4 works on files instead: it moves
' the files of one roaming building-block folder into a backup folder for the mode, keeps one
' named file in place, and copies the files back on restore. For SettingsWorker3, a restore
' without an earlier backup for the same mode writes nothing.
Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 学科３用の設定処理を実行します。
''' </summary>
''' <remarks></remarks>
Public Class SettingsWorker3
    Inherits SettingsWorkerBase

    ''' <summary>
    ''' Exam template file name. IgnoreBuildingBlocksFileName hands it to the base class as the
    ''' building-block file to leave out.
    ''' </summary>
    Const BuildingBlocksFileName As String = "Building Blocks_Mogi3.dotx"
    ''' <summary>
    ''' RestoreSettingsInner deletes this theme from both the document resource location and the
    ''' roaming Document Themes folder. Nothing in this class copies it to either place.
    ''' </summary>
    Const ThemeFileName As String = "卒業論文.thmx"

    ''' <summary>
    ''' ユーザーの Word 設定を一時保存します。
    ''' </summary>
    Private Shared _userValues As Values
    ''' <summary>
    ''' 編集用の Word 設定を一時保存します。
    ''' </summary>
    Private Shared _workValues As Values

#Region " プロパティ "

    ''' <summary>
    ''' 処理対象から除外するビルディングブロックのファイル名を取得します。
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides ReadOnly Property IgnoreBuildingBlocksFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The base class does its part first, then three registry integers are snapshotted. The
    ''' snapshot is held only in memory, in a Shared field, so every SettingsWorker3 instance shares
    ''' it and it is lost when the process ends.
    ''' </summary>
    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.BackupSettingsInner(mode) 'ver3 Building Blocks_Mogi3.dotx の保存

        'レジストリのバックアップを実行します。
        Dim rAccessVBOM = WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo()
        Dim rDeveloperTools = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo()
        Dim rRevModeBalloons = WordRegistry(Of Integer).RevModeBalloons.GetRegistoryInfo()

        'バックアップ設定をメモリに保存します。
        Dim values As New Values() With {
                        .AccessVBOM = rAccessVBOM.Value,
                        .DeveloperTools = rDeveloperTools.Value,
                        .RevModeBalloons = rRevModeBalloons.Value
                    }
        ' The mode picks the slot, and a second backup for the same mode replaces the first. Any
        ' other RestoreMode builds the snapshot and stores nothing.
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = values
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = values
        End Select
    End Sub

    ''' <summary>
    ''' バックアップした設定を削除します。
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        ' Base cleanup runs before the slot is cleared. After this, RestoreSettingsInner for the
        ' same mode returns at its Nothing check and leaves the registry and theme files
        ' untouched.
        MyBase.RemoveBackupSettingsInner(mode)

        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = Nothing
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' レジストリを設定します。
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RemoveSettingsInner()
        ' Base settings go first, then fixed session values overwrite the three entries. The
        ' earlier values are not kept here, so BackupSettingsInner must already have run for them
        ' to come back.
        MyBase.RemoveSettingsInner()

        'レジストリに値を設定します。
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(1)
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(1)
        WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(2)
    End Sub

    ''' <summary>
    ''' レジストリを元に戻します。
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        ' The base restore always runs, even when this class then finds no snapshot or gets an
        ' unhandled mode and returns.
        MyBase.RestoreSettingsInner(mode)

        'バックアップ設定をメモリから取り出します。
        Dim values As Values
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                values = _userValues
            Case AbstractSettingsWorker.RestoreMode.Work
                values = _workValues
            Case Else
                Return
        End Select

        ' A missing snapshot (never taken, or cleared by RemoveBackupSettingsInner) ends the
        ' method here, so the theme file deletion below is skipped as well.
        If values Is Nothing Then Exit Sub

        'レジストリを上書きします。
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(values.AccessVBOM)
        ' Example: if the backup read DeveloperTools as 0 and RemoveSettingsInner wrote 1, this
        ' line puts 0 back. Captured values are written verbatim, without range checks.
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(values.DeveloperTools)
        WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(values.RevModeBalloons)

        Dim fileName As String = ThemeFileName

        ' The same bare file name is removed from two places: the path that
        ' FileUtility.ResourceFileInDocument derives from it, and the roaming Document Themes
        ' folder.
        deleteDocFile(fileName)
        deleteTargetFile(GetRoamingThemePath().FullName, fileName)
    End Sub

    ''' <summary>
    ''' ドキュメント内のファイルを削除します。
    ''' </summary>
    ''' <param name="SubDocFileName">対象の削除するファイル名</param>
    ''' <remarks></remarks>
    Protected Sub deleteDocFile(ByVal SubDocFileName As String)
        'テーマファイルを削除します。
        Dim file = FileUtility.ResourceFileInDocument(New FileInfo(SubDocFileName))
        If file.Exists Then
            ' Only IOException, for example from a file held open, is swallowed, so the restore
            ' carries on. Other exceptions from Delete, such as UnauthorizedAccessException, reach
            ' the caller.
            Try
                file.Delete()
            Catch ex As IOException
            End Try
        End If
    End Sub

    ''' <summary>
    ''' ターゲットファイルを削除します
    ''' </summary>
    ''' <param name="TargetFolderPath">対象フォルダのパス</param>
    ''' <param name="SubDocFileName">対象の削除するファイル名</param>
    ''' <remarks></remarks>
    Protected Sub deleteTargetFile(ByVal TargetFolderPath As String, ByVal SubDocFileName As String)
        'テーマファイルを削除します。
        Dim file As New FileInfo(Path.Combine(TargetFolderPath, SubDocFileName))
        If file.Exists Then
            ' Same handling as deleteDocFile. The full path is the folder argument joined with the
            ' file name by Path.Combine.
            Try
                file.Delete()
            Catch ex As IOException
            End Try
        End If
    End Sub

#Region " Private Methods "
    ''' <summary>
    ''' Builds &lt;ApplicationData&gt;\Microsoft\Templates\Document Themes for the current user. The
    ''' folder is neither checked nor created; deleteTargetFile copes with its absence through the
    ''' Exists test.
    ''' </summary>
    Private Shared Function GetRoamingThemePath() As DirectoryInfo
        Dim roaming As New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(roaming.FullName, "Microsoft\Templates\Document Themes"))
    End Function

#End Region

    ''' <summary>
    ''' Word設定を一時保存する値クラスを表します。
    ''' </summary>
    ''' <remarks></remarks>
    Private Class Values
        ''' <summary>
        ''' Each field holds whatever GetRegistoryInfo returned for its entry. A field never
        ''' assigned stays at the Integer default of 0.
        ''' </summary>
        Public AccessVBOM As Integer
        Public DeveloperTools As Integer
        Public RevModeBalloons As Integer
    End Class

End Class

''' <summary>
''' Inherits AbstractSettingsWorker directly and keeps no state in memory. The backup lives on disk
''' under GetBackupPath or GetBackupWorkPath, so it outlives the process.
''' </summary>
Public Class SettingsWorker3_1_4
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' Compared with FileInfo.Name using String.Equals, which is ordinal and case-sensitive. A file
    ''' named in all lower case would not match, and would be moved out like the rest.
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

    ''' <summary>
    ''' Backup and restore are the only hooks that do work. Both removal hooks are empty, so the
    ''' copied backup folder stays on disk after a restore.
    ''' </summary>
    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        BackupBuildingBlocks(mode)
    End Sub

    ''' <summary>
    ''' バックアップした設定を削除します。
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        RestoreBuildingBlocks(mode)
    End Sub


#End Region

#Region " Private Methods "

#Region " 追加: ドキュメント ビルディング ブロック の保存・復元 "

    ''' <summary>
    ''' Any mode other than User or Work falls through the Select and nothing is copied or deleted.
    ''' </summary>
    Private Sub BackupBuildingBlocks(ByVal mode As AbstractSettingsWorker.RestoreMode)

        'ドキュメントビルディングブロックの内容を保存します。
        Dim buildingBlocksTypeFolder As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                BackupDirectory(buildingBlocksTypeFolder, IgnoreBuildingBlocksFileName) 'ver3 無視してバックアップ
            Case AbstractSettingsWorker.RestoreMode.Work
                BackupWorkDirectory(buildingBlocksTypeFolder, IgnoreBuildingBlocksFileName) 'ver3 全てバックアップ
        End Select
    End Sub

    Private Sub RestoreBuildingBlocks(ByVal mode As AbstractSettingsWorker.RestoreMode)
        '実行時のパスを取得する
        Dim backupPath As DirectoryInfo = Nothing
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                ' The backup subfolder takes its name from the live folder. For
                ' <ApplicationData>\Microsoft\Document Building Blocks\1041\16 this gives
                ' GetBackupPath()\16, where BackupDirectory copied it.
                backupPath = New DirectoryInfo(Path.Combine(GetBackupPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
            Case AbstractSettingsWorker.RestoreMode.Work
                backupPath = New DirectoryInfo(Path.Combine(GetBackupWorkPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
        End Select
        Dim runWordPath As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        RestoreDirectory(backupPath, runWordPath, IgnoreBuildingBlocksFileName) 'ver3 指定したファイルを除いてバックアップフォルダから復元
    End Sub

    ''' <summary>
    ''' Friend and Shared, so other code in the assembly can find the same folder without an
    ''' instance. The argument becomes the last path segment: "16" gives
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
        ' If the live folder is missing, nothing is copied or deleted and no backup folder is
        ' made.
        If target.Exists = True Then

            ' 実行時ファイルをバックアップフォルダに保存します。
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(GetBackupPath().FullName, target.Name))

            ' CopyDirectory copied the whole tree, including the ignored file and any subfolders,
            ' but this loop deletes only top-level files. The live folder ends up holding just the
            ' ignored file and its subfolders.
            For Each file As FileInfo In target.GetFiles

                If file.Name.Equals(ignoreFileName) Then
                    '除外するファイルだけは削除しない。
                    'あった場合はスルー

                Else
                    'それ以外はオリジナルを削除します。
                    Try
                        ' A locked file raises IOException and stays in place; its copy is already
                        ' in the backup.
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
        ' Same as BackupDirectory, but the copy goes under GetBackupWorkPath, which keeps the Work
        ' snapshot apart from the User one.
        If target.Exists = True Then

            'ver3 対象フォルダのファイルを作業用バックアップフォルダに保存します。
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(GetBackupWorkPath().FullName, target.Name))

            For Each file As FileInfo In target.GetFiles

                If file.Name.Equals(ignoreFileName) Then
                    '除外するファイルだけは削除しない。
                    'あった場合はスルー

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
        ' Restore runs in two passes: clear the live folder except for the ignored file, then copy
        ' in from the backup. Clearing first matters because CopyTo is called without overwrite
        ' and throws for a name that already exists.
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
                ' The ignored file is never copied back, so the live copy is whatever was there
                ' during the session.
                If ignoreFileName.Equals(file.Name) Then
                    '除外するファイルだけは上書き復元しない。
                    'あった場合はスルー
                Else
                    'それ以外は上書き復元する。
                    Try
                        ' If a live file survived the first pass because it was locked, CopyTo
                        ' throws IOException and that backup copy is skipped. If restoreTo does
                        ' not exist, the DirectoryNotFoundException is also an IOException, so
                        ' nothing is copied.
                        file.CopyTo(Path.Combine(restoreTo.FullName, file.Name))
                    Catch ex As IOException
                    End Try
                End If
            Next
        End If

    End Sub

#End Region

#End Region

End Class
