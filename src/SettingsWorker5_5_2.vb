' Saves and restores the user's roaming Document Building Blocks folder around a test, leaving the
' built-in building blocks file out of both steps. The overridden hooks skip all work when the
' current test content's mode is M68. Otherwise they pick a backup root by RestoreMode: Before
' uses GetBackupPath and Work uses GetBackupWorkPath. Backup copies the folder into a same-named
' subfolder of that root, then deletes the live files except the built-in one. Restore clears the
' live folder the same way and copies the saved files back, so a backup in the same mode must have
' run first.
Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>Building Blocksフォルダーを操作するためのクラス(5.5.2)</summary>
Public Class SettingsWorker5_5_2
    Inherits AbstractSettingsWorker

#Region "定数"

    '** Building Blocks **
    ''' <summary>バックアップ・復元の対象外とする組み込みBuilding Blocksファイル名</summary>
    Private Const BuildingBlocksFileName As String = "Built-In Building Blocks.dotx"

#End Region

#Region "プロパティ"

    ''' <summary>
    ''' 無視ファイル名
    ''' </summary>
    ''' <returns></returns>
    Protected ReadOnly Property IgnoreBuildingBlocksFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

#End Region

#Region "メソッド"

    ''' <summary>内部処理：初期設定のバックアップを実行します。</summary>
    ''' <param name="mode">復元処理モード</param>
    Protected Overrides Sub BackupSettingsInner(ByVal mode As RestoreMode)

        ''Built-In Building Blocksはロールアウトしない。
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.M68 Then
            ' Under M68 the folder is neither copied nor cleared, and RestoreSettingsInner returns
            ' early on the same test.
            Return
        End If

        ' Building Blocks
        BackupBuildingBlocks(mode)
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        ' 必要に応じて拡張する
    End Sub


    ''' <summary>
    ''' 処理を実行します。
    ''' </summary>
    Protected Overrides Sub RemoveSettingsInner()
        ' 必要に応じて拡張する
    End Sub

    ''' <summary>内部処理：初期設定の復元を実行します。</summary>
    ''' <param name="mode">復元処理モード</param>
    Protected Overrides Sub RestoreSettingsInner(ByVal mode As RestoreMode)

        ' ※ モードに応じた復元設定を行う

        ''Built-In Building Blocksはロールアウトしない。
        If TestManager.Instance.CurrentTestContent.TestMode = TestMode.M68 Then
            Return
        End If

        ' Building Blocks
        RestoreBuildingBlocks(mode)
    End Sub

    ''' <summary>
    ''' Building Blocksファイルをバックアップします。
    ''' </summary>
    ''' <param name="mode"></param>
    ''' <remarks></remarks>
    Private Sub BackupBuildingBlocks(ByVal mode As RestoreMode)

        Dim backupTarget As DirectoryInfo = GetRoamingBuildingBlocksPath("16")

        ' Only Before and Work are handled; any other mode copies and deletes nothing.
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.Before
                BackupDirectory(backupTarget, IgnoreBuildingBlocksFileName)
            Case AbstractSettingsWorker.RestoreMode.Work
                BackupWorkDirectory(backupTarget, IgnoreBuildingBlocksFileName)
        End Select
    End Sub

    ''' <summary>
    ''' Building Blocksファイルの設定を復元します。
    ''' </summary>
    ''' <param name="mode"></param>
    ''' <remarks></remarks>
    Private Sub RestoreBuildingBlocks(ByVal mode As RestoreMode)

        Dim BackupPath As DirectoryInfo = Nothing

        ' 復元元のディレクトリを決定
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.Before
                ' The source is the root joined with the live folder's Name, so for the example
                ' path it is GetBackupPath()\16, the folder BackupDirectory wrote; Work mode reads
                ' GetBackupWorkPath()\16 instead.
                BackupPath = New DirectoryInfo(Path.Combine(GetBackupPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
            Case AbstractSettingsWorker.RestoreMode.Work
                BackupPath = New DirectoryInfo(Path.Combine(GetBackupWorkPath().FullName, GetRoamingBuildingBlocksPath("16").Name))
        End Select

        Dim restoreTarget As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        RestoreDirectory(BackupPath, restoreTarget, IgnoreBuildingBlocksFileName)
    End Sub


    ''' <summary>
    ''' Document Building Blocksフォルダーのパスを取得します。
    ''' </summary>
    ''' <param name="subFolder">追加するサブフォルダーのパス(Microsoft\Document Building Blocks\1041\[subFolder])</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetRoamingBuildingBlocksPath(ByVal subFolder As String) As DirectoryInfo
        Dim subPath As String = String.Empty

        ' Document Building Blocksへのパスを決定
        subPath = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)

        If String.IsNullOrEmpty(subPath) Then
            Return Nothing
        End If

        ' ROAMINGフォルダーを取得
        Dim roamingFolder As DirectoryInfo = New DirectoryInfo(System.Environment.GetFolderPath(System.Environment.SpecialFolder.ApplicationData))

        Return New DirectoryInfo(Path.Combine(roamingFolder.FullName, subPath))
    End Function

    ''' <summary>
    ''' フォルダーのバックアップを実行します。
    ''' </summary>
    Private Sub BackupDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)

        ' フォルダをバックアップ
        If target.Exists Then
            ' CopyDirectory copies recursively and includes the built-in file, so the backup holds
            ' the full folder even though restore never copies that file back; the destination is
            ' the backup root joined with target.Name.
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(GetBackupPath().FullName, target.Name))

            ' GetFiles lists only top-level files, so subfolders and the built-in file stay in the
            ' live folder while every other file is deleted.
            For Each file As System.IO.FileInfo In target.GetFiles
                If file.Name.Equals(ignoreFileName) Then
                    Continue For
                End If

                Try
                    file.Delete()
                Catch ex As IOException
                    ' 削除できない場合があるが、どうしようもないので捨てておく
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' フォルダーの作業用バックアップを実行します。
    ''' </summary>
    Private Sub BackupWorkDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)

        ' フォルダをバックアップ
        If target.Exists Then
            ' Same steps as BackupDirectory but under GetBackupWorkPath(), so the Work copy is
            ' kept apart from the Before copy.
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(GetBackupWorkPath().FullName, target.Name))

            For Each file As System.IO.FileInfo In target.GetFiles
                If file.Name.Equals(ignoreFileName) Then
                    Continue For
                End If

                Try
                    file.Delete()
                Catch ex As IOException
                    ' 削除できない場合があるが、どうしようもないので捨てておく
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    ''' バックアップからフォルダーを復元します。
    ''' </summary>
    Private Sub RestoreDirectory(ByVal backUp As DirectoryInfo, ByVal restoreTo As DirectoryInfo, ignoreFileName As String)

        ' 復元先に目的のフォルダが存在するかを確認
        If restoreTo.Exists Then
            ' 復元先のデータを初期化します。
            For Each file As System.IO.FileInfo In restoreTo.GetFiles
                ' The destination is emptied first, but for the built-in file, so that files made
                ' during the exercise do not survive the restore.
                If file.Name.Equals(ignoreFileName) Then
                    Continue For
                End If
                ' A failed delete is swallowed; the file stays, and a backed-up file with the same
                ' name then fails in CopyTo below and is skipped.
                Try
                    file.Delete()
                Catch ex As IOException
                End Try
            Next
        End If


        ' If no backup folder exists, for instance because the live folder was missing at backup
        ' time, the live folder is left cleared and not refilled.
        If backUp.Exists Then
            ' バックアップのファイルを復元先へコピーする
            For Each file As System.IO.FileInfo In backUp.GetFiles
                ' Skipping the built-in file keeps the live copy spared above as the one in place.
                If ignoreFileName.Equals(file.Name) Then
                    Continue For
                End If

                Try
                    ' CopyTo does not overwrite. An existing file, or a missing live folder,
                    ' raises an IOException-type error that is swallowed, so that file is not
                    ' restored. Subfolders in the backup are not copied back.
                    file.CopyTo(Path.Combine(restoreTo.FullName, file.Name))
                Catch ex As IOException
                    ' コピーできない場合があるが、どうしようもないので捨てておく
                End Try
            Next
        End If
    End Sub

#End Region

End Class
