Imports System.IO
Imports Zalrovan.Mos.Mos2016.Core

Public Class SettingsWorker5_1_4
    Inherits AbstractSettingsWorker

    ''' <summary>
    ''' Restore joins these names to the backup folder directly, while backup uses the live file's
    ''' Name. Both resolve to the same file only while these constants match the names built by
    ''' GetNormalDotmInfo and GetMSO1033aclInfo.
    ''' </summary>
    Const NormalDotFileName As String = "Normal.dotm"
    Const AclFileName As String = "MSO1033.acl"

    ''' <summary>
    ''' バックアップ
    ''' </summary>
    ''' <param name="mode"></param>
    ''' <remarks></remarks>
    Protected Overrides Sub BackupSettingsInner(mode As RestoreMode)
        ' The delegate chosen from mode is invoked again at each use below rather than cached, so
        ' the folder is resolved afresh every time.
        Dim getBackupPathFunc As GetBackupPathMethod = Nothing
        Select Case mode
            Case RestoreMode.NoBackup
                getBackupPathFunc = AddressOf GetBackupPath
            Case RestoreMode.BackupWork
                getBackupPathFunc = AddressOf GetBackupWorkPath
        End Select

        Try
            Dim normalDotmFile As FileInfo = GetNormalDotmInfo()
            Dim backupNormalDotmFile As New FileInfo(Path.Combine(getBackupPathFunc.Invoke.FullName, normalDotmFile.Name))

            ' The old copy is deleted first, so when the live file is absent the backup folder
            ' ends up with no copy instead of a stale one; when it exists, CopyTo with True would
            ' overwrite anyway.
            If backupNormalDotmFile.Exists Then
                backupNormalDotmFile.Delete()
            End If

            If normalDotmFile.Exists() Then
                normalDotmFile.CopyTo(Path.Combine(getBackupPathFunc.Invoke.FullName, normalDotmFile.Name), True)
            End If

        Catch ex As IOException
            ' Only IOException is caught; after logging, the method still goes on to back up the
            ' acl file.
            LogUtility.WriteException(ex, TraceEventType.Error, "normalDotm backup")
        End Try


        Try
            Dim mso1033aclFile As FileInfo = GetMSO1033aclInfo()
            Dim backupMso1033aclFile As New FileInfo(Path.Combine(getBackupPathFunc.Invoke.FullName, mso1033aclFile.Name))

            If backupMso1033aclFile.Exists Then
                backupMso1033aclFile.Delete()
            End If

            If mso1033aclFile.Exists() Then
                mso1033aclFile.CopyTo(backupMso1033aclFile.FullName, True)
            End If

        Catch ex As IOException
            LogUtility.WriteException(ex, TraceEventType.Error, "mso1033acl backup")
        End Try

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

        Try
            Dim backupNormalDotmFile As New FileInfo(
                                Path.Combine(getBackupPathFunc.Invoke.FullName, NormalDotFileName))
            Dim normalDotmFile As FileInfo = GetNormalDotmInfo()

            ' The live file is deleted before the backup is checked, so when no backup copy exists
            ' restore leaves the file absent, matching the state that backup recorded.
            If normalDotmFile.Exists Then
                normalDotmFile.Delete()
            End If

            If backupNormalDotmFile.Exists Then
                backupNormalDotmFile.CopyTo(GetNormalDotmInfo.FullName, True)
            End If

        Catch ex As IOException
            LogUtility.WriteException(ex, TraceEventType.Error, "normalDotm restore")
        End Try

        Try
            Dim backupMso1033aclFile As New FileInfo(
                                Path.Combine(getBackupPathFunc.Invoke.FullName, AclFileName))
            Dim mso1033aclFile As FileInfo = GetMSO1033aclInfo()

            If mso1033aclFile.Exists Then
                mso1033aclFile.Delete()
            End If

            If backupMso1033aclFile.Exists Then
                backupMso1033aclFile.CopyTo(GetMSO1033aclInfo.FullName, True)
            End If

        Catch ex As IOException
            LogUtility.WriteException(ex, TraceEventType.Error, "mso1033acl restore")
        End Try


    End Sub

    ''' <summary>
    ''' Shared so code elsewhere in the assembly can find the live file without an instance; each
    ''' call returns a new FileInfo, so no file state is shared between calls.
    ''' </summary>
    Friend Shared Function GetNormalDotmInfo() As FileInfo
        Return New FileInfo(Path.Combine(GetTemplatePath.FullName, NormalDotFileName))
    End Function

    Friend Shared Function GetMSO1033aclInfo() As FileInfo
        Return New FileInfo(Path.Combine(GetRoamingOfficePath.FullName, AclFileName))
    End Function

    Private Shared Function GetTemplatePath() As DirectoryInfo
        Dim appData As DirectoryInfo = New DirectoryInfo(
                        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(appData.FullName, "Microsoft\Templates"))
    End Function

    Private Shared Function GetRoamingOfficePath() As DirectoryInfo
        Dim appData As DirectoryInfo = New DirectoryInfo(
                        Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData))
        Return New DirectoryInfo(Path.Combine(appData.FullName, "Microsoft\Office"))
    End Function
End Class
