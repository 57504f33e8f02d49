' Keeps one extra registry value, AccessVBOM, alongside the shared Word settings backup, with a
' separate copy for each RestoreMode. Each override runs the base step first and then handles the
' registry value, so in backup, cleanup and restore the files are always handled before the
' registry. The saved values live in Shared fields, so a backup taken through one instance is
' visible to every other instance in the same process, but only in memory.
Option Strict On
Option Explicit On
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
'''設定操作クラス（vol.1用）
''' </summary>
''' <remarks></remarks>
Public Class SettingsWorker1
    Inherits SettingsWorkerBase
    ''' <summary>
    ''' Returned through IgnoreBuildingBlocksFileName; the base class's building-block helpers keep
    ''' a file with exactly this name.
    ''' </summary>
    Private Const BuildingBlocksFileName As String = "Building Blocks_Mogi1.dotx"

    ''' <summary>
    '''バックアップファイル保持クラス
    ''' </summary>
    ''' <remarks></remarks>
    Private Class Values
        Public AccessVBOM As Integer
    End Class

    ''' <summary>
    ''' Shared so backup and restore need not use the same instance; Nothing means no User backup is
    ''' held, either because none was taken or because RemoveBackupSettingsInner cleared it.
    ''' </summary>
    Private Shared _userValues As Values
    Private Shared _workValues As Values

    Protected Overrides ReadOnly Property IgnoreBuildingBlocksFileName() As String
        Get
            Return BuildingBlocksFileName
        End Get
    End Property

    Protected Overrides Sub BackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.BackupSettingsInner(mode)
        Dim accessVbomInfo As RegistoryInfo(Of Integer) = WordRegistry(Of Integer).AccessVBOM.GetRegistoryInfo
        Dim backupValues As Values = New Values With {.AccessVBOM = accessVbomInfo.Value}
        Select Case mode
            ' If mode is neither User nor Work, the value just read is discarded.
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = backupValues
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = backupValues
        End Select
    End Sub

    Protected Overrides Sub RemoveBackupSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.RemoveBackupSettingsInner(mode)
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                _userValues = Nothing
            Case AbstractSettingsWorker.RestoreMode.Work
                _workValues = Nothing
        End Select
    End Sub

    Protected Overrides Sub RemoveSettingsInner()
        MyBase.RemoveSettingsInner()
        ' Writes 1 whatever value was saved; a later restore puts the saved value back only while
        ' a backup is still held.
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(1)
    End Sub

    Protected Overrides Sub RestoreSettingsInner(ByVal mode As AbstractSettingsWorker.RestoreMode)
        MyBase.RestoreSettingsInner(mode)
        Dim backupValues As Values = Nothing
        Select Case mode
            Case AbstractSettingsWorker.RestoreMode.User
                backupValues = _userValues
            Case AbstractSettingsWorker.RestoreMode.Work
                backupValues = _workValues
        End Select
        ' With no backup held for this mode, the registry is left as it is.
        If backupValues Is Nothing Then Exit Sub
        WordRegistry(Of Integer).AccessVBOM.SetValueToRegistry(backupValues.AccessVBOM)
    End Sub
End Class
