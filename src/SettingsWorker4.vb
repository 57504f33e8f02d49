' Extends SettingsWorkerBase, calling the base implementation first in every hook and passing it
' the exam file name through IgnoreBuildingBlocksFileName. After the base call, the class
' snapshots AccessVBOM and RevModeBalloons into a Shared Values slot for each RestoreMode. It sets
' those entries to 1 and 2 for the session and writes the snapshot back on restore. The snapshot
' lives only in memory, so backup must come before restore in the same process.
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' 学科4用の設定処理を実行します。
''' </summary>
''' <remarks></remarks>
Public Class SettingsWorker4
    Inherits SettingsWorkerBase

    ''' <summary>
    ''' 処理対象から除外するビルディングブロックのファイル名です。
    ''' </summary>
    Const BuildingBlocksFileName As String = "Building Blocks_Mogi4.dotx"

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

#Region " Override Methods "

    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.BackupSettingsInner(mode) 'ver3 Building Blocks_Mogi4.dotx の保存
        'Word のレジストリをバックアップします。（ver3）

        'レジストリのバックアップを実行します。
        Dim rAccessVBOM = WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo()
        Dim rRevModeBalloons = WordRegistry(Of Integer).RevModeBalloons.GetRegistoryInfo()

        'バックアップ設定をメモリに保存します。
        Dim values As New Values() With {
                        .AccessVBOM = rAccessVBOM.Value,
                        .RevModeBalloons = rRevModeBalloons.Value
                    }
        ' The slot is Shared, so all instances see it, and a repeat backup for the same mode
        ' replaces it.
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
        ' Clearing the slot makes a later restore for this mode skip the registry writes, although
        ' the base restore still runs.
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
        ' Base settings come first. The fixed 1 and 2 overwrite the entries, and only the snapshot
        ' can bring back the earlier values.
        MyBase.RemoveSettingsInner()
        'レジストリに値を設定します。
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(1)
        WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(2)
    End Sub

    ''' <summary>
    ''' レジストリを元に戻します。
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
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

        ' Example: with AccessVBOM captured as 0, this restores 0 in place of the 1 set for the
        ' session. With no snapshot, both session values stay.
        If values Is Nothing Then Exit Sub

        'レジストリを上書きします。
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(values.AccessVBOM)
        WordRegistry(Of Integer).RevModeBalloons.SetValueToRegistry(values.RevModeBalloons)

    End Sub

#End Region



    ''' <summary>
    ''' Word設定を一時保存する値クラスを表します。
    ''' </summary>
    ''' <remarks></remarks>
    Private Class Values
        Public AccessVBOM As Integer
        Public RevModeBalloons As Integer
    End Class
End Class
