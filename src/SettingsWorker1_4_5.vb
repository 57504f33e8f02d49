' Keeps Word's DeveloperTools registry value across a test. Backup snapshots it per mode,
' RemoveSettingsInner writes 0, and restore writes the snapshot back if one exists.
Imports Zalrovan.Mos.Mos2016.Core

Public Class SettingsWorker1_4_5
    Inherits AbstractSettingsWorker

#Region " Events "

    Private Class Values
        Public DeveloperTools As Integer
    End Class

#End Region

#Region " Fields "


    ''' <summary>
    ''' Shared per class, so every instance sees the same snapshots. A field is Nothing until a
    ''' backup in that mode and is cleared again by RemoveBackupSettingsInner.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values

#End Region

#Region " Methods "

    Protected Overrides Sub BackupSettingsInner(ByVal mode As RestoreMode)
        Dim bkDeveloperTools = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo()
        Dim bkValues = New Values() With _
            {
              .DeveloperTools = bkDeveloperTools.Value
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
        Select Case mode
            Case RestoreMode.User
                ' バックアップ値のクリア
                _userValues = Nothing
            Case RestoreMode.Work
                ' バックアップ値のクリア
                _workValues = Nothing
        End Select
    End Sub

    ''' <summary>
    ''' Writes 0 whether or not a snapshot exists.
    ''' </summary>
    Protected Overrides Sub RemoveSettingsInner()
        ' 試験対象とする設定値の初期化
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(0)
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
        ' Restoring after RemoveBackupSettingsInner in the same mode does nothing, because the
        ' field is then Nothing.
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(targetValues.DeveloperTools)
    End Sub

#End Region

End Class
