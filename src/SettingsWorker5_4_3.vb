Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core

''' <summary>
''' Backs up and restores the bibliography sources file kept under the roaming application data
''' folder.
''' </summary>
Public Class SettingsWorker5_4_3
    Inherits AbstractSettingsWorker

    Const SourceFileName As String = "Sources.xml"

    ''' <summary>
    ''' バックアップ
    ''' </summary>
    ''' <param name="mode"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub BackupSettingsInner(mode As RestoreMode)
        Dim getBackupPathFunc As GetBackupPathMethod = Nothing
        Select Case mode
            Case RestoreMode.NoBackup
                getBackupPathFunc = AddressOf GetBackupPath
            Case RestoreMode.BackupWork
                getBackupPathFunc = AddressOf GetBackupWorkPath
        End Select

        Dim sourceFile As FileInfo = GetSourceFileInfo()

        If sourceFile.Exists Then
            ' The file is moved, not copied, so it is absent from the bibliography folder
            ' until restore. FileInfo.MoveTo does not overwrite, so an earlier backup of that
            ' name, which restore leaves in place, is removed first.
            File.Delete(Path.Combine(getBackupPathFunc().FullName, sourceFile.Name))
            sourceFile.MoveTo(Path.Combine(getBackupPathFunc().FullName, sourceFile.Name))
        End If

    End Sub

    ''' <summary>
    ''' バックアップ削除
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RemoveBackupSettingsInner(mode As RestoreMode)
    End Sub

    ''' <summary>
    ''' 設定削除
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RemoveSettingsInner()
    End Sub

    ''' <summary>
    ''' 復元
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub RestoreSettingsInner(mode As RestoreMode)

        Dim getBackupPathFunc As GetBackupPathMethod = Nothing
        Select Case mode
            Case RestoreMode.NoBackup
                getBackupPathFunc = AddressOf GetBackupPath
            Case RestoreMode.BackupWork
                getBackupPathFunc = AddressOf GetBackupWorkPath
        End Select

        Dim backupFile As New FileInfo(
                            Path.Combine(getBackupPathFunc().FullName, SourceFileName))
        Dim sourceFile As FileInfo = GetSourceFileInfo()

        ' The live file is deleted first because CopyTo without overwrite throws if the
        ' destination exists. When there is no backup, the folder ends up with no sources
        ' file.
        If sourceFile.Exists Then
            sourceFile.Delete()
        End If

        If backupFile.Exists() Then
            ' The backup is copied, not moved, so it stays available for a later restore.
            backupFile.CopyTo(GetSourceFileInfo.FullName)
        End If

    End Sub

    ''' <summary>
    ''' Only builds the path. Nothing is created, so Exists may be False.
    ''' </summary>
    Friend Shared Function GetSourceFileInfo() As FileInfo
        Return New FileInfo(Path.Combine(GetBibliographyPath.FullName, SourceFileName))
    End Function

    Private Shared Function GetBibliographyPath() As DirectoryInfo
        Dim appData As DirectoryInfo = New DirectoryInfo(
                        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(appData.FullName, "Microsoft\Bibliography"))
    End Function

End Class
