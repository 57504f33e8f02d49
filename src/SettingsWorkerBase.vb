' Saves and restores a user's Word customisations: Normal.dotm, theme colors, theme fonts and
' Quick Styles. These are moved between the live roaming application-data folders and the backup
' path supplied by the base class. Backup runs the four items in a fixed order; each folder item
' is copied into a same-named backup subfolder, then its live top-level files are deleted.
' Normal.dotm is copied only if no backup copy exists yet. Restore empties each live folder and
' moves the saved files back, so folder backups are used up, whereas the Normal.dotm backup is
' copied and remains. The mode argument is ignored, since every step uses GetBackupPath.
Option Strict On
Option Explicit On
Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core
Imports System.Reflection


''' <summary>
'''設定操作クラス（MOSWord2016, 2016Ex共通）
''' </summary>
''' <remarks></remarks>
Public MustInherit Class SettingsWorkerBase
    Inherits AbstractSettingsWorker
    Private Const NormalDotmFileName As String = "Normal.dotm"

    ''' <summary>
    ''' Name of a file that the building-block helpers leave in place during backup and do not bring
    ''' back during restore.
    ''' </summary>
    Protected MustOverride ReadOnly Property IgnoreBuildingBlocksFileName As String

    ''' <summary>
    ''' mode is not used, so a Work backup writes into the same folders as a User backup and
    ''' overwrites the folder copies; only Normal.dotm keeps its first backup.
    ''' </summary>
    Protected Overrides Sub BackupSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        'バックアップフォルダに移動（コピー）する

        '◆バックアップ対象

        'Normal.dotm
        BackupNormaldotm()
        'Theme Colors
        BackupThemeColors()
        'Theme Fonts
        BackupThemeFonts()

        'Quick Styles
        BackupQuickStyles()

    End Sub
    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    ''' <summary>
    ''' Folder contents are moved out of the backup, so a second restore without a fresh backup
    ''' empties the live folders and puts nothing back, while Normal.dotm is still restored from its
    ''' kept copy.
    ''' </summary>
    Protected Overrides Sub RestoreSettingsInner(mode As AbstractSettingsWorker.RestoreMode)
        '設定をバックアップフォルダから戻す

        '◆バックアップ対象

        'Normal.dotm
        RestoreNormaldotm()
        'Theme Colors
        RestoreThemeColors()
        'Theme Fonts
        RestoreThemeFonts()

        'Quick Styles
        RestoreQuickStyles()

    End Sub

#Region "Building Blocks"

    ''' <summary>
    '''Building Blocksのバックアップ
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BackupBuildingBlocks()
        'Building Blocksのバックアップフォルダを取得
        Dim target As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        BackupDirectory(target, IgnoreBuildingBlocksFileName)
    End Sub

    ''' <summary>
    '''Building Blocksのリストア
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RestoreBuildingBlocks()
        ' Any exception while restoring is logged as a warning and does not propagate to the
        ' caller.
        Dim backUp As DirectoryInfo = New DirectoryInfo(Path.Combine(MyBase.GetBackupPath.FullName, GetRoamingBuildingBlocksPath("16").Name))
        Dim restoreTo As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
        Try
            If restoreTo Is Nothing Then
                restoreTo.Create()
            End If
            RestoreDirectory(backUp, restoreTo, IgnoreBuildingBlocksFileName)
        Catch ex As Exception
            'MosWin2016のBuilding Blocksは無視するので、ログをワーニングに変更(2018.10.16 MosWin2016とコードが異なるため)
            LogUtility.WriteEntry(System.Reflection.MethodBase.GetCurrentMethod, "Building Blocksのリストア先が見つかりません。", Diagnostics.TraceEventType.Warning)
        End Try
    End Sub

    ''' <summary>
    '''ローミングフォルダ\Microsoft\Document Building Blocks\1041\のフォルダ情報を返す
    ''' </summary>
    ''' <param name="subFolder">サブフォルダ名。Office2007の場合は12、Office2010の場合は14。</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Friend Shared Function GetRoamingBuildingBlocksPath(ByVal subFolder As String) As DirectoryInfo
        Dim subPath As String = String.Empty
        ' Example: "16" yields Microsoft\Document Building Blocks\1041\16 under roaming
        ' application data.
        subPath = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)
        If String.IsNullOrEmpty(subPath) Then
            Return Nothing
        End If
        Dim roamingSettingRoot As DirectoryInfo = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(roamingSettingRoot.FullName, subPath))
    End Function

#End Region

#Region "Normal.dotm"

    ''' <summary>
    '''Normal.dotmのバックアップ
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BackupNormaldotm()
        Try
            Dim normalDotm As FileInfo = GetNormalDotmInfo()
            ' The backup copy keeps the live file name, so restore can find it by
            ' NormalDotmFileName.
            Dim normalDotmBak As String = Path.Combine(MyBase.GetBackupPath.FullName, normalDotm.Name)
            Dim info As FileInfo = New FileInfo(normalDotmBak)
            'バックアップフォルダにファイルがあれば（前回のバックアップデータ）上書きしない
            If normalDotm.Exists AndAlso Not info.Exists Then
                ' The overwrite flag has no effect because the target was just found absent; the
                ' check above keeps the earliest backup across repeated cycles, since restore
                ' never deletes it.
                normalDotm.CopyTo(Path.Combine(MyBase.GetBackupPath.FullName, normalDotm.Name), True)
            End If
        Catch ex As IOException
            ' Only IOException is caught; an UnauthorizedAccessException, for example, reaches the
            ' caller.
            LogUtility.WriteException(ex, TraceEventType.Error, "normalDotm backup")
        End Try
    End Sub

    ''' <summary>
    '''Normal.dotmのリストア
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RestoreNormaldotm()
        Try
            ' Uses the fixed file name, which matches the name BackupNormaldotm used, because
            ' GetNormalDotmInfo is built from the same constant.
            Dim normalDotmBackup As FileInfo = New FileInfo(Path.Combine(MyBase.GetBackupPath.FullName, NormalDotmFileName))
            Dim restoreFile As FileInfo = GetNormalDotmInfo()
            'htm = http://www.atmarkit.co.jp/ait/articles/0801/21/news080_2.html
            If restoreFile.Exists Then
                ' Deleted first, so when no backup copy exists the live Normal.dotm is simply
                ' removed and nothing replaces it.
                restoreFile.Delete()
            End If
            If normalDotmBackup.Exists Then
                ' Copying rather than moving keeps the backup file, so it can be used by later
                ' restores.
                normalDotmBackup.CopyTo(GetNormalDotmInfo.FullName, True)
            End If
        Catch ex As IOException
            LogUtility.WriteException(ex, TraceEventType.Error, "normalDotm restore")
        End Try
    End Sub

    ''' <summary>
    '''Normal.dotmのフォルダ情報を返す
    ''' </summary>
    ''' <returns>ファイル情報</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetNormalDotmInfo() As FileInfo
        ' htm = http://msdn.microsoft.com/ja-jp/library/office/ff744433.aspx
        ' ローミングプロファイル
        'C:\Users\スタッフ１\AppData\Roaming\Microsoft\Templates
        Return New FileInfo(Path.Combine(GetTemplatePath.FullName, NormalDotmFileName))
    End Function

#End Region

#Region "テーマ カラー"

    ''' <summary>
    '''テーマ カラーのバックアップ
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BackupThemeColors()
        ' Passing Nothing as the ignored name means fi.Name.Equals(Nothing) is always false, so
        ' every live top-level file is deleted after the copy.
        Dim target As DirectoryInfo = GetRoamingThemeColorsPath()
        BackupDirectory(target, Nothing)
    End Sub

    ''' <summary>
    '''テーマ カラーのリストア
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RestoreThemeColors()
        Dim backUp As DirectoryInfo = New DirectoryInfo(Path.Combine(MyBase.GetBackupPath.FullName, GetRoamingThemeColorsPath.Name))
        Dim restoreTo As DirectoryInfo = GetRoamingThemeColorsPath()
        ' With Nothing as the ignored name, every saved file is moved back.
        RestoreDirectory(backUp, restoreTo, Nothing)
    End Sub

    ''' <summary>
    '''ローミングフォルダにあるテーマカラーフォルダの情報を返す
    ''' </summary>
    ''' <returns>フォルダ情報</returns>
    ''' <remarks></remarks>
    Private Shared Function GetRoamingThemeColorsPath() As DirectoryInfo
        ' htm = http://msdn.microsoft.com/ja-jp/library/office/ff744433.aspx
        ' ローミングプロファイル
        Dim roamingSettingRoot As DirectoryInfo = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        ' Example: the roaming application-data folder joined with Microsoft\Templates\Document
        ' Themes\Theme Colors.
        Return New DirectoryInfo(Path.Combine(roamingSettingRoot.FullName, "Microsoft\Templates\Document Themes\Theme Colors"))
    End Function


#End Region

#Region "テーマ フォント"

    ''' <summary>
    '''テーマ フォントのバックアップ
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BackupThemeFonts()
        Dim target As DirectoryInfo = GetRoamingThemeFontsPath()
        ' As with theme colors, no file is spared from deletion.
        BackupDirectory(target, Nothing)
    End Sub

    ''' <summary>
    '''テーマ フォントのリストア
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RestoreThemeFonts()
        ' The backup subfolder is named Theme Fonts, the last segment of the live path.
        Dim backUp As DirectoryInfo = New DirectoryInfo(Path.Combine(MyBase.GetBackupPath.FullName, GetRoamingThemeFontsPath.Name))
        Dim restoreTo As DirectoryInfo = GetRoamingThemeFontsPath()
        RestoreDirectory(backUp, restoreTo, Nothing)
    End Sub

    ''' <summary>
    '''ローミングフォルダにあるテーマフォントフォルダの情報を返す
    ''' </summary>
    ''' <returns>フォルダ情報</returns>
    ''' <remarks></remarks>
    Private Shared Function GetRoamingThemeFontsPath() As DirectoryInfo
        ' htm = http://msdn.microsoft.com/ja-jp/library/office/ff744433.aspx
        ' ローミングプロファイル
        Dim roamingSettingRoot As DirectoryInfo = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(roamingSettingRoot.FullName, "Microsoft\Templates\Document Themes\Theme Fonts"))
    End Function

#End Region

#Region "Quick Styles"


    ''' <summary>
    '''クイックスタイルのバックアップ
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub BackupQuickStyles()
        Dim target As DirectoryInfo = GetRoamingQuickStylesPath()
        ' No file is spared from deletion.
        BackupDirectory(target, Nothing)
    End Sub

    ''' <summary>
    '''クイックスタイルのリストア
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub RestoreQuickStyles()
        Dim backUp As DirectoryInfo = New DirectoryInfo(Path.Combine(MyBase.GetBackupPath.FullName, GetRoamingQuickStylesPath.Name))
        Dim restoreTo As DirectoryInfo = GetRoamingQuickStylesPath()
        RestoreDirectory(backUp, restoreTo, Nothing)
    End Sub

    ''' <summary>
    '''ローミングフォルダにあるクイックスタイルフォルダの情報を返す
    ''' </summary>
    ''' <returns>フォルダ情報</returns>
    ''' <remarks></remarks>
    Friend Shared Function GetRoamingQuickStylesPath() As DirectoryInfo
        ' htm = http://msdn.microsoft.com/ja-jp/library/office/ff744433.aspx
        ' ローミングプロファイル
        Dim roamingSettingRoot As DirectoryInfo = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        ' Quick Styles sit directly under Microsoft, not under Templates like the theme folders.
        Return New DirectoryInfo(Path.Combine(roamingSettingRoot.FullName, "Microsoft\QuickStyles"))
    End Function

#End Region

#Region "Extention"

    ''' <summary>
    '''ディレクトリをバックアップフォルダにコピーする。その後、コピー元ファイルを消す。
    ''' </summary>
    ''' <param name="target">コピー対象ディレクトリ</param>
    ''' <remarks></remarks>
    Private Sub BackupDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
        ' フォルダとその下のファイルをコピーする
        If target.Exists Then
            ' Overwrite is on, so files from an earlier backup in the same subfolder are replaced,
            ' and files present only in the backup stay; an exception here is not caught and skips
            ' the deletes.
            My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(MyBase.GetBackupPath.FullName, target.Name), True)
            ' GetFiles covers top-level files only, so live subfolders survive; a delete that
            ' throws IOException is skipped silently.
            For Each fi As FileInfo In target.GetFiles
                ' 除外対象のファイルを消さない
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
    '''ディレクトリをリストアフォルダに移動する。
    ''' </summary>
    ''' <param name="backUp">バックアップされているディレクトリ</param>
    ''' <param name="restoreTo">戻す先のディレクトリ</param>
    ''' <remarks></remarks>
    Private Sub RestoreDirectory(ByVal backUp As DirectoryInfo, ByVal restoreTo As DirectoryInfo, ByVal ignoreFileName As String)
        'Theme Font消える問題を修正(2018.9.20)
        If restoreTo.Exists Then
            ' Every live file is deleted here, with no check against ignoreFileName; failed
            ' deletes are ignored.
            For Each fi As FileInfo In restoreTo.GetFiles
                Try
                    fi.Delete()
                Catch ex As IOException
                End Try
            Next
        End If

        ' バックアップフォルダのファイルを戻す
        If backUp.Exists Then
            ' MoveTo throws IOException if a same-named file survived the delete or restoreTo is
            ' missing (DirectoryNotFoundException); that file then stays in the backup folder.
            For Each fi As FileInfo In backUp.GetFiles
                ' 除外対象のファイルは上書きしない
                If fi.Name.Equals(ignoreFileName) Then
                    Continue For
                End If
                Try
                    fi.MoveTo(Path.Combine(restoreTo.FullName, fi.Name))
                Catch ex As IOException
                End Try
            Next
        End If
    End Sub

    ''' <summary>
    '''テンプレートデフォルトパスを返す
    ''' </summary>
    ''' <returns>フォルダパス</returns>
    ''' <remarks></remarks>
    Private Shared Function GetTemplatePath() As DirectoryInfo
        ' The folder GetNormalDotmInfo joins with Normal.dotm.
        Dim roamingSettingRoot As DirectoryInfo = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(roamingSettingRoot.FullName, "Microsoft\Templates"))
    End Function


#End Region

End Class
