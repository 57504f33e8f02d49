' Saves the VBAWarnings registry integer before a session, sets it to the fixed value 3 for the
' session, and writes the saved value back afterwards. The saved value sits in Shared fields, one
' for each RestoreMode, so every instance shares it. It lives only in memory, so a restore works
' only after a backup in the same process for the same mode.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 学科３用の設定処理を実行します。
''' </summary>
''' <remarks></remarks>
Public Class SettingsWorker3_4_6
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
        Dim rVBAWarnings = WordRegistry(Of Integer).VBAWarnings.GetRegistoryInfo()

        'バックアップ設定をメモリに保存します。
        Dim values As New Values() With {
                        .VBAWarnings = rVBAWarnings.Value
                    }
        ' A second backup for a mode replaces the first. Modes other than User and Work keep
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
        WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(3)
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

        ' Example: a captured 2 replaces the 3 written by RemoveSettingsInner. With no snapshot,
        ' or after RemoveBackupSettingsInner, the 3 stays.
        If values Is Nothing Then Exit Sub

        'レジストリを上書きします。
        WordRegistry(Of Integer).VBAWarnings.SetValueToRegistry(values.VBAWarnings)
    End Sub

#End Region


    ''' <summary>
    ''' Word設定を一時保存する値クラスを表します。
    ''' </summary>
    ''' <remarks></remarks>
    Private Class Values
        Public VBAWarnings As Integer
    End Class

End Class
