' Captures two WordRegistry integers, AutosaveInterval and KeepUnsavedChanges, before a session,
' sets both to 0 for it, and writes the captured values back afterwards. The snapshot sits in
' Shared fields, one per RestoreMode, so every instance shares it and it lasts only as long as the
' process. BackupSettingsInner must run for a mode before RestoreSettingsInner can restore it, and
' RemoveBackupSettingsInner discards it.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 学科３用の設定処理を実行します。
''' </summary>
''' <remarks></remarks>
Public Class SettingsWorker3_3_4
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' ユーザーの Word 設定を一時保存します。
    ''' </summary>
    Private Shared _userValues As Values
    ''' <summary>
    ''' 編集用の Word 設定を一時保存します。
    ''' </summary>
    Private Shared _workValues As Values

#Region " Override Methods "

    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        'レジストリのバックアップを実行します。
        Dim rAutosaveInterval = WordRegistry(Of Integer).AutosaveInterval.GetRegistoryInfo()
        Dim rKeepUnsavedChanges = WordRegistry(Of Integer).KeepUnsavedChanges.GetRegistoryInfo()

        'バックアップ設定をメモリに保存します。
        Dim values As New Values() With {
                        .AutosaveInterval = rAutosaveInterval.Value,
                        .KeepUnsavedChanges = rKeepUnsavedChanges.Value
                    }
        ' A repeat backup for the same mode overwrites the earlier snapshot. Other modes store
        ' nothing.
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
        'レジストリに値を設定します。
        WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(0)
        ' Example: if the backup read 10 and 1, the registry holds 0 and 0 until restore writes 10
        ' and 1 back.
        WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(0)
    End Sub

    ''' <summary>
    ''' レジストリを元に戻します。
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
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

        ' With no snapshot (never taken or already removed), the registry keeps the 0 values that
        ' RemoveSettingsInner wrote.
        If values Is Nothing Then Exit Sub
        'レジストリを上書きします。
        WordRegistry(Of Integer).AutosaveInterval.SetValueToRegistry(values.AutosaveInterval)
        WordRegistry(Of Integer).KeepUnsavedChanges.SetValueToRegistry(values.KeepUnsavedChanges)
    End Sub

#End Region


    ''' <summary>
    ''' Word設定を一時保存する値クラスを表します。
    ''' </summary>
    ''' <remarks></remarks>
    Private Class Values
        Public AutosaveInterval As Integer
        Public KeepUnsavedChanges As Integer
    End Class

End Class
