' Backs up and restores the Word building-blocks folder under the roaming application-data folder,
' subfolder 16, keeping one copy for each RestoreMode. When the current test content's TestMode is
' Test, neither backup nor restore touches anything. Backup copies the whole folder into the User
' or Work backup location, then deletes the live top-level files except the built-in
' building-blocks file. Restore clears the live folder except that file and copies the saved files
' back. The cleanup overrides do nothing, so backup copies stay on disk.
Option Strict On
Option Explicit On
Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
'''設定操作クラス
''' </summary>
''' <remarks></remarks>
Public Class SettingsWorker1_2_3
	Inherits AbstractSettingsWorker
	''' <summary>
	''' Compared with String.Equals, so only an exact, case-sensitive name match is protected from
	''' deletion and from being replaced.
	''' </summary>
	Private Const BuildingBlocksFileName As String = "Built-In Building Blocks.dotx"

	Protected ReadOnly Property IgnoreBuildingBlocksFileName As String
		Get
			Return BuildingBlocksFileName
		End Get
	End Property
	Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)

		'バックアップフォルダに移動（コピー）する
		If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Test Then
		Else
			'Building Blocksのみバックアップ
			BackupBuildingBlocks(mode)
		End If

	End Sub
	Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
	End Sub
	Protected Overrides Sub RemoveSettingsInner()
	End Sub

	Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
		If TestManager.Instance.CurrentTestContent.TestMode = TestMode.Test Then
		Else
			'Building Blocksのみリストア
			RestoreBuildingBlocks(mode)
		End If
	End Sub

	''' <summary>
	'''Building Blocksのバックアップ
	''' </summary>
	''' <param name="mode">処理中のバックアップフォルダ</param>
	''' <remarks></remarks>
	Private Sub BackupBuildingBlocks(ByVal mode As AbstractSettingsWorker.RestoreMode)
		'Building Blocksのバックアップフォルダを取得
		Dim target As DirectoryInfo
		' The folder may not exist; both backup helpers check Exists and then do nothing.
		target = GetRoamingBuildingBlocksPath("16")
		' A mode other than User or Work backs up nothing.
		Select Case mode
			Case RestoreMode.User
				BackupDirectory(target, IgnoreBuildingBlocksFileName)
			Case RestoreMode.Work
				BackupWorkDirectory(target, IgnoreBuildingBlocksFileName)
		End Select

	End Sub

	''' <summary>
	'''Building Blocksのリストア
	''' </summary>
	''' <param name="mode">処理中のリストアフォルダ</param>
	''' <remarks></remarks>
	Private Sub RestoreBuildingBlocks(ByVal mode As AbstractSettingsWorker.RestoreMode)
		' リストア元フォルダ
		Dim backUp As DirectoryInfo = Nothing
		Select Case mode
			Case RestoreMode.User
				' The backup subfolder is found by the live folder's last name segment, for
				' example 16, which is the name CopyDirectory gave it during backup.
				backUp = New DirectoryInfo(Path.Combine(MyBase.GetBackupPath.FullName, GetRoamingBuildingBlocksPath("16").Name))
			Case RestoreMode.Work
				backUp = New DirectoryInfo(Path.Combine(MyBase.GetBackupWorkPath.FullName, GetRoamingBuildingBlocksPath("16").Name))
		End Select
		' 戻す先のフォルダ
		Dim restoreTo As DirectoryInfo = GetRoamingBuildingBlocksPath("16")
		RestoreDirectory(backUp, restoreTo, IgnoreBuildingBlocksFileName)
	End Sub

	''' <summary>
	'''ローミングフォルダ\Microsoft\Document Building Blocks\1041\のフォルダ情報を返す
	''' </summary>
	''' <param name="subFolder">サブフォルダ名。Office2007の場合は12、Office2010の場合は14。</param>
	''' <returns></returns>
	''' <remarks></remarks>
	Friend Shared Function GetRoamingBuildingBlocksPath(ByVal subFolder As String) As DirectoryInfo
		Dim subPath As String = String.Empty
		' Example: subFolder "16" gives Microsoft\Document Building Blocks\1041\16, which is then
		' joined to the roaming application-data folder.
		subPath = String.Format("Microsoft\Document Building Blocks\1041\{0}", subFolder)
		If String.IsNullOrEmpty(subPath) Then
			Return Nothing
		End If
		Dim roamingSettingRoot As DirectoryInfo = New DirectoryInfo(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
		Return New DirectoryInfo(Path.Combine(roamingSettingRoot.FullName, subPath))
	End Function


	''' <summary>
	'''ディレクトリをバックアップフォルダにコピーする。その後、コピー元ファイルを消す。
	''' </summary>
	''' <param name="target">コピー対象ディレクトリ</param>
	''' <remarks></remarks>
	Private Sub BackupDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
		' フォルダとその下のファイルをコピーする
		If target.Exists Then
			' Without the overwrite flag, CopyDirectory throws an IOException when a same-named
			' file is already in the destination; this is not caught here, so the deletes below
			' are then skipped.
			My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(MyBase.GetBackupPath.FullName, target.Name))
			' GetFiles lists only top-level files, so subfolders stay in the live folder; a file
			' whose delete throws IOException is left and the loop continues.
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
	'''ディレクトリをバックアップフォルダにコピーする。その後、コピー元ファイルを消す。
	''' </summary>
	''' <param name="target">コピー対象ディレクトリ</param>
	''' <remarks></remarks>
	Private Sub BackupWorkDirectory(ByVal target As DirectoryInfo, ByVal ignoreFileName As String)
		' フォルダとその下のファイルをコピーする
		If target.Exists Then
			' Same steps as BackupDirectory, but the destination is the Work backup path.
			My.Computer.FileSystem.CopyDirectory(target.FullName, Path.Combine(MyBase.GetBackupWorkPath.FullName, target.Name))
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
	'''ディレクトリをリストアフォルダにコピーする。
	''' </summary>
	''' <param name="backUp">バックアップされているディレクトリ</param>
	''' <param name="restoreTo">戻す先のディレクトリ</param>
	''' <remarks></remarks>
	Private Sub RestoreDirectory(ByVal backUp As DirectoryInfo, ByVal restoreTo As DirectoryInfo, ByVal ignoreFileName As String)
		'Theme Font消える問題を修正(2018.9.20)
		If restoreTo.Exists Then
			' Clearing first lets the non-overwriting copy below place the saved files; the
			' protected file is skipped here and below, so it is never replaced from the backup.
			For Each fi As FileInfo In restoreTo.GetFiles
				If fi.Name.Equals(ignoreFileName) Then
					Continue For
				End If
				Try
					fi.Delete()
				Catch ex As IOException
				End Try
			Next
		End If

		' フォルダの下のファイルをコピーする
		If backUp.Exists Then
			For Each fi As FileInfo In backUp.GetFiles
				' 除外対象のファイルは上書きしない
				If ignoreFileName.Equals(fi.Name) Then
					Continue For
				End If
				Try
					' If restoreTo is missing, CopyTo throws DirectoryNotFoundException, which is
					' an IOException, so nothing is restored and no error surfaces; a file that
					' survived the delete stays unchanged.
					fi.CopyTo(Path.Combine(restoreTo.FullName, fi.Name))
				Catch ex As IOException
				End Try
			Next
		End If
	End Sub
End Class
