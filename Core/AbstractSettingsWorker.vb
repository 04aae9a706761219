Imports System.IO

''' <summary>Where a backup is kept: the plain backup, or the backup of the candidate's work.</summary>
Public Enum RestoreMode
    NoBackup
    BackupWork
End Enum

''' <summary>
''' Backs up and restores Word's own settings files around a task. Each worker keeps its backups
''' in folders of its own under LocalApplicationData\Zalrovan\Mos2016.
''' </summary>
Public MustInherit Class AbstractSettingsWorker

    Protected Delegate Function GetBackupPathMethod() As DirectoryInfo

    Public Sub BackupSettings(mode As RestoreMode)
        BackupSettingsInner(mode)
    End Sub

    Public Sub RestoreSettings(mode As RestoreMode)
        RestoreSettingsInner(mode)
    End Sub

    Public Sub RemoveBackupSettings(mode As RestoreMode)
        RemoveBackupSettingsInner(mode)
    End Sub

    Public Sub RemoveSettings()
        RemoveSettingsInner()
    End Sub

    Protected MustOverride Sub BackupSettingsInner(mode As RestoreMode)
    Protected MustOverride Sub RestoreSettingsInner(mode As RestoreMode)
    Protected MustOverride Sub RemoveBackupSettingsInner(mode As RestoreMode)
    Protected MustOverride Sub RemoveSettingsInner()

    ''' <summary>The folder of this worker's backup; it exists when returned.</summary>
    Protected Function GetBackupPath() As DirectoryInfo
        Return GetFolder("Backup")
    End Function

    ''' <summary>The folder of this worker's backup of the work; it exists when returned.</summary>
    Protected Function GetBackupWorkPath() As DirectoryInfo
        Return GetFolder("BackupWork")
    End Function

    Private Function GetFolder(kind As String) As DirectoryInfo
        Return Directory.CreateDirectory(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Zalrovan", "Mos2016", kind, Me.GetType().Name))
    End Function

End Class
