' Part of the working replacement of the framework assembly (see Registry.vb): the base of the
' settings workers, which save the user's settings, set those of a task and put them back.
Imports System.IO

Public MustInherit Class AbstractSettingsWorker
    ''' <summary>Whose settings a backup holds: the user's, or the ones a task was worked with.</summary>
    Public Enum RestoreMode
        User = 0
        Work = 1
        ''' <summary>Another name for User: the same backup.</summary>
        Before = User
    End Enum

    Public Sub BackupSettings(mode As RestoreMode)
        BackupSettingsInner(mode)
    End Sub

    Public Sub RemoveSettings()
        RemoveSettingsInner()
    End Sub

    Public Sub RestoreSettings(mode As RestoreMode)
        RestoreSettingsInner(mode)
    End Sub

    ''' <summary>Lets the worker drop what it keeps, then deletes its own backup folder of the mode.</summary>
    Public Sub RemoveBackupSettings(mode As RestoreMode)
        RemoveBackupSettingsInner(mode)
        Dim folder = GetBackupFolder(mode)
        If folder.Exists Then folder.Delete(True)
    End Sub

    Protected MustOverride Sub BackupSettingsInner(mode As RestoreMode)
    Protected MustOverride Sub RemoveSettingsInner()
    Protected MustOverride Sub RestoreSettingsInner(mode As RestoreMode)
    Protected MustOverride Sub RemoveBackupSettingsInner(mode As RestoreMode)

    ''' <summary>The folder of the user's settings backup, created when missing.</summary>
    Protected Function GetBackupPath() As DirectoryInfo
        Return Directory.CreateDirectory(GetBackupFolder(RestoreMode.User).FullName)
    End Function

    ''' <summary>The folder of the task settings backup, created when missing.</summary>
    Protected Function GetBackupWorkPath() As DirectoryInfo
        Return Directory.CreateDirectory(GetBackupFolder(RestoreMode.Work).FullName)
    End Function

    ''' <summary>Each worker has a folder of its own, so that removing one backup leaves the others.</summary>
    Private Function GetBackupFolder(mode As RestoreMode) As DirectoryInfo
        Return New DirectoryInfo(Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "Zalrovan", "Mos2016", "Backup", If(mode = RestoreMode.Work, "Work", "User"), Me.GetType().Name))
    End Function
End Class
