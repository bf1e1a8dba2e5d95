' Removes a server installation. Uninstall_Server builds a state object from the installer's saved
' dictionary and then runs, in order, service stop, service unregistration, client control
' unregistration, registry key removal and file removal. External tools are launched as hidden
' processes and waited on by polling, and their exit codes are never read. Each step resets Result
' and LastError on the shared state object at its start, and failures are appended to a fault log
' in the server folder rather than raised. File and folder removal asks the user to retry or
' cancel through a message box on each failure, so the uninstall needs an interactive desktop.
Imports System.ServiceProcess
Imports Microsoft.Win32
Imports System.Windows.Forms

Namespace UninstallClass
Public Class Functions
    ''' <summary>
    ''' Runs installutil /uninstall on one service executable in the network server folder and
    ''' blocks until it exits. NetworkServerPath is joined to the file name without a separator, so
    ''' it must end with one. Result always ends as Success here because nothing checks the tool's
    ''' outcome, and an exception from Process.Start propagates to the caller.
    ''' </summary>
    Private Shared Function UninstallService(ByVal CurrentInstall As InstallState, ByVal Service As String) As InstallState
        ' Uninstall a DM service
        Dim DotNetPath As String
        Dim Startinfo As ProcessStartInfo
        Dim pUninstaller As System.Diagnostics.Process

        DotNetPath = System.Environment.GetEnvironmentVariable("SYSTEMROOT") & "\Microsoft.net\Framework\v2.0.50727\"
        Startinfo = New System.Diagnostics.ProcessStartInfo

        CurrentInstall.Result = InstallClass.InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Startinfo.WorkingDirectory = System.IO.Path.GetTempPath
        Startinfo.FileName = DotNetPath & "installutil"
        Startinfo.Arguments = "/uninstall """ & CurrentInstall.NetworkServerPath & Service & """"
        Startinfo.CreateNoWindow = True
        Startinfo.WindowStyle = ProcessWindowStyle.Hidden

        pUninstaller = Process.Start(Startinfo)

        ' Polls every 100 ms until the process has exited, then releases the handle with Close.
        While pUninstaller.HasExited = False
            Threading.Thread.Sleep(100)
        End While
        pUninstaller.Close()

        Return CurrentInstall
    End Function
    ''' <summary>
    ''' Deletes the network share with net share /DELETE. The share name depends on InstallType, and
    ''' Uninstall_Server sets that to "PDM", which selects the first name.
    ''' </summary>
    Private Shared Function RemoveShares(ByVal CurrentInstall As InstallState) As InstallState
        ' Remove old shares and share permissions
        CurrentInstall.Result = InstallClass.InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            If CurrentInstall.InstallType = "PDM" Then
                RunInstaller("net", "share ""Document Management"" /DELETE")
            Else
                RunInstaller("net", "share ""WinDIP Enterprise"" /DELETE")
            End If

        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)
            CurrentInstall.Result = InstallClass.InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        End Try

        Return CurrentInstall
    End Function
    ''' <summary>
    ''' Returns every folder below Folder. Each level's immediate children come first, then the
    ''' recursive result for each child is appended. Inside an array-returning function, the name
    ''' with an argument list is a recursive call, while GetDirectories.Length reads the return
    ''' variable. For example, a root holding A and B, where A holds A1, yields A, B, A1. A folder
    ''' with no children yields an empty array, because ReDim to -1 gives zero elements.
    ''' </summary>
    Private Shared Function GetDirectories(ByVal Folder As String) As String()
        Dim aDirectories() As String
        Dim aSubDirectories() As String
        Dim iStart As Integer = 0

        aDirectories = System.IO.Directory.GetDirectories(Folder)
        ReDim Preserve GetDirectories(aDirectories.Length - 1)
        aDirectories.CopyTo(GetDirectories, iStart)
        ' iStart marks where the next block is copied, and it moves to the new end after each
        ' append.
        iStart = GetDirectories.Length
        For Each sDirectory As String In aDirectories
            aSubDirectories = GetDirectories(sDirectory)
            If aSubDirectories.Length > 0 Then
                ReDim Preserve GetDirectories(GetDirectories.Length - 1 + aSubDirectories.Length)
                aSubDirectories.CopyTo(GetDirectories, iStart)
                iStart = GetDirectories.Length
            End If
        Next
    End Function
    ''' <summary>
    ''' Unregisters .NET assemblies with regasm /u and COM controls with regsvr32 /s /u, all from
    ''' ServerPath. On Error Resume Next lets a failure in one call move on to the next, so one
    ''' missing file does not stop the rest. Result is left at whatever the caller had.
    ''' </summary>
    Private Shared Function UnregisterClientControls(ByVal CurrentInstall As InstallState) As InstallState
        ' Unregister WinDIP client ActiveX/OCX components
        Dim DotNetPath As String
        Dim System32Path As String
        DotNetPath = System.Environment.GetEnvironmentVariable("SYSTEMROOT") & "\Microsoft.net\Framework\v2.0.50727\"
        System32Path = System.Environment.GetEnvironmentVariable("SYSTEMROOT") & "\System32\"
        On Error Resume Next

        RunInstaller(DotNetPath & "regasm", """" & CurrentInstall.ServerPath & "WinDIP_Addin.dll"" /codebase /nologo /silent /u")
        RunInstaller(DotNetPath & "regasm", """" & CurrentInstall.ServerPath & "windip_plug_in.dll"" /codebase /nologo /silent /u")
        RunInstaller(DotNetPath & "regasm", """" & CurrentInstall.ServerPath & "addins.dll"" /codebase /nologo /silent /u")
        RunInstaller(DotNetPath & "regasm", """" & CurrentInstall.ServerPath & "WinDIP_Interface_For_Prospect.dll"" /codebase /nologo /silent /u")
        RunInstaller(DotNetPath & "regasm", """" & CurrentInstall.ServerPath & "WinDIPE EPR Plugin.dll"" /codebase /nologo /silent /u")
        RunInstaller(DotNetPath & "regasm", """" & CurrentInstall.ServerPath & "Toolkit.dll"" /codebase /nologo /silent /u")

        RunInstaller(System32Path & "regsvr32", """" & CurrentInstall.ServerPath & "WinDIP.ocx"" /s /u")
        RunInstaller(System32Path & "regsvr32", """" & CurrentInstall.ServerPath & "MSFLXGRD.OCX"" /s /u")
        RunInstaller(System32Path & "regsvr32", """" & CurrentInstall.ServerPath & "MSMAPI32.OCX"" /s /u")

        On Error GoTo 0

        Return CurrentInstall
    End Function
    ''' <summary>
    ''' Starts a hidden process in the temporary folder and blocks until it exits, polling every 100
    ''' ms. If the first start throws, it tries once more with no arguments. The return value is
    ''' always an empty string, and no exit code is read.
    ''' </summary>
    Private Shared Function RunInstaller(ByVal ProgramPath As String, ByVal Arguments As String) As String
        Dim pInfo As New ProcessStartInfo
        Dim pInstaller As System.Diagnostics.Process = Nothing

        pInfo.FileName = ProgramPath
        pInfo.Arguments = Arguments
        pInfo.CreateNoWindow = True
        pInfo.WorkingDirectory = System.IO.Path.GetTempPath
        pInfo.WindowStyle = ProcessWindowStyle.Hidden
        Try
            pInstaller = Process.Start(pInfo)
        Catch ex As Exception
            Try
                pInfo.Arguments = ""
                pInstaller = Process.Start(pInfo)
            Catch ex1 As Exception

            End Try
        End Try

        While pInstaller.HasExited = False
            Threading.Thread.Sleep(100)
        End While
        pInstaller.Close()

        RunInstaller = ""
    End Function

    ''' <summary>
    ''' Entry point, called with the installer context and the saved-state dictionary. The keys SD,
    ''' SI, NSI and SC must each be present with a non-null value, or ToString throws before any
    ''' step runs. InstallType is set to "PDM" here rather than read from the saved state.
    ''' </summary>
    Public Shared Sub Uninstall_Server(ByRef Context As System.Configuration.Install.InstallContext, ByRef SavedState As IDictionary)
        Dim CurrentInstall As New InstallState

        CurrentInstall.InstallType = "PDM"
        CurrentInstall.SourcePath = SavedState("SD").ToString
        CurrentInstall.ServerPath = SavedState("SI").ToString
        CurrentInstall.NetworkServerPath = SavedState("NSI").ToString
        CurrentInstall.SQLConnection = SavedState("SC").ToString

        ' Services are stopped and unregistered before their files are deleted, because a running
        ' service's executable is held open and deleting it would fail. Return values are ignored,
        ' but the state object is shared, so its fields still change.
        Stop_Services(CurrentInstall)
        Unregister_Services(CurrentInstall)
        UnregisterClientControls(CurrentInstall)
        Remove_Registry(CurrentInstall)
        Remove_Files(CurrentInstall)
    End Sub
    ''' <summary>
    ''' Stops each running service whose display name begins with a fixed prefix, compared in upper
    ''' case. Stop only requests the stop and does not wait for it to finish. The Try sits inside
    ''' the loop, so a failure is logged and the loop continues; LastError then names the last
    ''' service that failed.
    ''' </summary>
    Private Shared Function Stop_Services(ByVal CurrentInstall As InstallState) As InstallState
        Dim oService As ServiceController

        CurrentInstall.Result = InstallClass.InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        ' Find and stop any running services whose names start with 'WINDIP'.
        For Each oService In ServiceController.GetServices
            Try
                If oService.DisplayName.ToUpper.StartsWith("WINDIP") Then
                    If oService.Status = ServiceProcess.ServiceControllerStatus.Running Then oService.Stop()
                End If
            Catch ex As Exception
                System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)
                CurrentInstall.Result = InstallClass.InstallState.eResult.Failure
                CurrentInstall.LastError = New Exception("Failed to stop service [" & oService.DisplayName & "]")
            End Try
        Next
        Return CurrentInstall

    End Function
    
    ''' <summary>
    ''' Deletes one server key under LocalMachine. DeleteSubKey throws if the key still has subkeys
    ''' or does not exist. Those exceptions fall to the last catch, which logs them but leaves
    ''' Result as Success, whereas security, access and IO errors also mark Failure.
    ''' </summary>
    Private Shared Function Remove_Registry(ByVal CurrentInstall As InstallState) As InstallState

        ' Remove the server registry key
        'Initialize variables.
        CurrentInstall.Result = InstallClass.InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        Try
            Registry.LocalMachine.DeleteSubKey("Software\GaltaLor Ltd\WinDIP Enterprise\Server")
        Catch ex As Security.SecurityException
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)
            CurrentInstall.Result = InstallClass.InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        Catch ex As UnauthorizedAccessException
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)
            CurrentInstall.Result = InstallClass.InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        Catch ex As System.IO.IOException
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)
            CurrentInstall.Result = InstallClass.InstallState.eResult.Failure
            CurrentInstall.LastError = ex
        Catch ex As Exception
            System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)
        End Try

        Return CurrentInstall
    End Function
    ''' <summary>
    ''' Unregisters a fixed list of six service executables one at a time. Each call overwrites
    ''' Result, so the value left reflects only the last call.
    ''' </summary>
    Private Shared Function Unregister_Services(ByVal CurrentInstall As InstallState) As InstallState

        ' Un-install the services
        CurrentInstall.Result = InstallClass.InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        CurrentInstall = UninstallService(CurrentInstall, "we_services.exe")
        CurrentInstall = UninstallService(CurrentInstall, "WinDIP Services Monitor.exe")
        CurrentInstall = UninstallService(CurrentInstall, "windip_messaging_service.exe")
        CurrentInstall = UninstallService(CurrentInstall, "WinDIP_OCR_Service.exe")
        CurrentInstall = UninstallService(CurrentInstall, "XMLTransferService.exe")
        CurrentInstall = UninstallService(CurrentInstall, "WinDIPJournalService.exe")

        Return CurrentInstall

    End Function
    ''' <summary>
    ''' Removes the share, then every folder under ServerPath, then the top-level files. Files whose
    ''' full path contains DM_INSTALL, in any case, are kept. ServerPath itself is not deleted,
    ''' because only its contents are listed.
    ''' </summary>
    Private Shared Function Remove_Files(ByVal CurrentInstall As InstallState) As InstallState
        Dim aFiles() As String
        Dim bFailed As Boolean
        Dim sError As String
        Dim aFolders() As String

        CurrentInstall.Result = InstallClass.InstallState.eResult.Success
        CurrentInstall.LastError = Nothing

        RemoveShares(CurrentInstall)
        Try
            'Remove Folders:
            aFolders = GetDirectories(CurrentInstall.ServerPath)
            ' The extra slot stays Nothing. Directory.Exists returns False for it, so nothing is
            ' deleted for that entry.
            ReDim Preserve aFolders(aFolders.Length)
            ' Parents come before their subfolders in the list, so the recursive delete of a
            ' parent usually removes later entries already, and the Exists check then skips them.
            For iFolder As Integer = 0 To aFolders.Length - 1
                ' Repeats on the same folder while the user chooses Retry. Success or Cancel
                ' leaves through Exit Do and moves on, so a cancelled folder stays in place.
                Do
                    bFailed = False
                    Try
                        If System.IO.Directory.Exists(aFolders(iFolder)) Then System.IO.Directory.Delete(aFolders(iFolder), True)
                    Catch ex As Exception
                        System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)
                        bFailed = True
                        sError = ex.Message
                    End Try
                    If bFailed Then
                        Dim bRetry As Boolean = MessageBox.Show("There was an issue removing the directory [" & aFolders(iFolder) & "]" & vbCrLf & "Please make sure everyone is logged out of Pegasus Document Managment" & vbCrLf & "and you have the necessary file permissions", "Directory Removal Issue", MessageBoxButtons.RetryCancel, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Retry
                        If bRetry = True Then Continue Do
                    End If
                    Exit Do
                Loop
            Next
            'Remove Files:
            aFiles = System.IO.Directory.GetFiles(CurrentInstall.ServerPath)
            For iFile As Integer = 0 To aFiles.Length - 1
                Do
                    bFailed = False
                    Try
                        ' Like with *DM_INSTALL* matches that text anywhere in the upper-cased
                        ' full path, including the ServerPath part, so a server folder whose path
                        ' contains it keeps every file.
                        If Not aFiles(iFile).ToUpper Like "*DM_INSTALL*" Then System.IO.File.Delete(aFiles(iFile))
                    Catch ex As Exception
                        System.IO.File.AppendAllText(CurrentInstall.ServerPath & "Installation Faults.LOG", "Unknown Error" & vbCrLf & ex.ToString & vbCrLf)
                        bFailed = True
                        sError = ex.Message
                    End Try
                    If bFailed Then
                        Dim bRetry As Boolean = MessageBox.Show("There was an issue removing the file [" & aFiles(iFile) & "]" & vbCrLf & "Please make sure everyone is logged out of Pegasus Document Managment" & vbCrLf & "and you have the necessary file permissions", "File Removal Issue", MessageBoxButtons.RetryCancel, MessageBoxIcon.Warning) = Windows.Forms.DialogResult.Retry
                        If bRetry = True Then Continue Do
                    End If
                    Exit Do
                Loop
            Next
        Catch ex As Exception
            'Again, we don't really care.
        End Try

        Return CurrentInstall

    End Function
End Class
End Namespace
