' Extends SettingsWorkerBase with three Word registry values, AccessVBOM, DeveloperTools and
' RevModeBalloons, and replaces the ignored building-blocks file name with its own. Each override
' runs the base step first and then handles the three values. Backup snapshots them into a shared
' field per mode, RemoveSettingsInner writes 1, 1 and 2, and restore writes the snapshot back when
' one exists.
Imports Zalrovan.Mos.Mos2016.Core

Public Class SettingsWorker2
    Inherits SettingsWorkerBase

#Region " Events "

    ''' <summary>
    ''' Snapshot of the three integer values read at backup time.
    ''' </summary>
    Private Class Values
        Public AccessVBOM As Integer
        Public DeveloperTools As Integer
        Public RevModeBalloons As Integer
    End Class

#End Region

#Region " Fields "

    ''' <summary>
    ''' This is returned by the overridden IgnoreBuildingBlocksFileName in place of the base's name.
    ''' </summary>
    Private Const BuildingBlocksFileName As String = "Building Blocks_Mogi2.dotx"

    ''' <summary>
    ''' Shared per class, so these snapshots are kept apart from those of other workers that read
    ''' the same values. Nothing means no backup in that mode.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values

#End Region

#Region " Properties "

    Protected Overrides ReadOnly Property IgnoreBuildingBlocksFileName As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

#End Region

#Region " Methods "

    Protected Overrides Sub BackupSettingsInner(ByVal mode As RestoreMode)
        ' The base backup runs first, before the three values are read.
        MyBase.BackupSettingsInner(mode)

        Dim backupedAccessVBOM = WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo()
        Dim backupedDeveloperTools = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo()
        Dim backupedRevModeBalloons = WordRegistry(Of Integer).RevModeBalloons.GetRegistoryInfo()

        Dim bkValues = New Values() With _
            {
              .AccessVBOM = backupedAccessVBOM.Value,
              .DeveloperTools = backupedDeveloperTools.Value,
              .RevModeBalloons = backupedRevModeBalloons.Value
            }

        Select Case mode
            Case RestoreMode.User
                ' このクラスが表す設定値を、ユーザ設定値のバックアップ対象とする
                _userValues = bkValues

            Case RestoreMode.Work
                ' このクラスの設定値をテスト用設定値のバックアップ対象とする
                _workValues = bkValues

        End Select
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As RestoreMode)
        ' The base step runs before this class clears its own snapshot, in both modes.
        MyBase.RemoveBackupSettingsInner(mode)
        Select Case mode
            Case RestoreMode.User
                ' バックアップ値のクリア
                _userValues = Nothing
            Case RestoreMode.Work
                ' バックアップ値のクリア
                _workValues = Nothing
        End Select
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
        ' The base removal runs first; the three values are then set whether or not a snapshot
        ' exists.
        MyBase.RemoveSettingsInner()

        ' 試験対象とする設定値の初期化
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(1) ' 'オン
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(1) ' 'オン
        WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(2)

    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As RestoreMode)
        ' The base restore runs even when no snapshot exists, because the Nothing check comes
        ' after it.
        MyBase.RestoreSettingsInner(mode)

        Dim targetValues As Values = Nothing
        Select Case mode
            Case RestoreMode.User
                targetValues = _userValues

            Case RestoreMode.Work
                targetValues = _workValues

        End Select

        ' 復元対象値が保存されていない場合は、何もしない。
        If targetValues Is Nothing Then Exit Sub

        ' All three values come from one snapshot, so they are restored together or not at all.
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(targetValues.AccessVBOM)
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(targetValues.DeveloperTools)
        WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(targetValues.RevModeBalloons)
    End Sub

#End Region

End Class
