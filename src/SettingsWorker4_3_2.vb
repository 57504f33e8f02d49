' Saves the DeveloperTools registry integer before a session, sets it to 0 for the session, and
' writes the saved value back afterwards. The saved value is kept in Shared fields, one for each
' RestoreMode, so every instance shares it and it is gone when the process ends. A restore for a
' mode does anything only after a backup for that mode and before RemoveBackupSettingsInner clears
' it.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 学科4用の設定処理を実行します。
''' </summary>
''' <remarks></remarks>
Public Class SettingsWorker4_3_2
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
        Dim rDeveloperTools = WordRegistry(Of Integer).DeveloperTools.GetRegistoryInfo()

        'バックアップ設定をメモリに保存します。
        Dim values As New Values() With {
                        .DeveloperTools = rDeveloperTools.Value
                    }
        ' A repeat backup for the same mode overwrites the slot. Other modes store nothing.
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
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(0)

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

        ' Example: if the backup read 1, restore writes 1 over the session's 0. With no snapshot,
        ' the 0 stays.
        If values Is Nothing Then Exit Sub

        'レジストリを上書きします。
        WordRegistry(Of Integer).DeveloperTools.SetValueToRegistry(values.DeveloperTools)

    End Sub

#End Region

    ''' <summary>
    ''' Word設定を一時保存する値クラスを表します。
    ''' </summary>
    ''' <remarks></remarks>
    Private Class Values
        ''' <summary>
        ''' Holds the integer returned by GetRegistoryInfo, written back unchanged on restore.
        ''' </summary>
        Public DeveloperTools As Integer
    End Class
End Class
