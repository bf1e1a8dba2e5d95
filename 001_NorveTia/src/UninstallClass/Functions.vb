' Undoes a server install. Uninstall_Server builds an InstallState from the paths kept in the
' installer's saved state. It then unregisters the COM components, deletes the client registry
' key, removes the desktop and SendTo shortcuts and drops the Run entry, in that order. Each
' external tool is started through RunInstaller, which blocks until the tool exits. Most failures
' are swallowed or only logged, so a failed step does not stop the ones after it. Only
' Remove_Registry reports back, through Result and LastError on the state it returns.
Imports System.IO
Imports Microsoft.Win32
Imports System.Collections.Generic

Namespace UninstallClass

Public Class Functions

    Private Shared Function UnregisterClientControls(ByVal CurrentInstall As InstallState) As InstallState
        Dim NETFrameworkLocation As String
        Dim System32Folder As String

        ' Paths are built by plain concatenation, so ServerPath must end with a backslash for the
        ' file names below to fall inside it.
        NETFrameworkLocation = System.Environment.GetEnvironmentVariable("SYSTEMROOT") + "\Microsoft.net\Framework\v2.0.50727\"
        System32Folder = System.Environment.GetEnvironmentVariable("SYSTEMROOT") + "\System32\"

        ' On Error Resume Next makes any exception from RunInstaller, such as a tool that cannot
        ' be started, skip on to the next registration.
        On Error Resume Next
        ' regasm with /u removes the registration of a .NET assembly, and /silent and /nologo keep
        ' it quiet. regsvr32 /s /u does the same for the OCX controls further down.
        RunInstaller(NETFrameworkLocation + "regasm", """" & CurrentInstall.ServerPath + "WinDIP_Addin.dll"" /codebase /nologo /silent /u")
        RunInstaller(NETFrameworkLocation + "regasm", """" & CurrentInstall.ServerPath + "windip_plug_in.dll"" /codebase /nologo /silent /u")
        RunInstaller(NETFrameworkLocation + "regasm", """" & CurrentInstall.ServerPath + "addins.dll"" /codebase /nologo /silent /u")
        RunInstaller(NETFrameworkLocation + "regasm", """" & CurrentInstall.ServerPath + "WinDIP_Interface_For_Prospect.dll"" /codebase /nologo /silent /u")
        RunInstaller(NETFrameworkLocation + "regasm", """" & CurrentInstall.ServerPath + "WinDIPE EPR Plugin.dll"" /codebase /nologo /silent /u")
        RunInstaller(NETFrameworkLocation + "regasm", """" & CurrentInstall.ServerPath + "Toolkit.dll"" /codebase /nologo /silent /u")
        RunInstaller(System32Folder + "regsvr32", """" & CurrentInstall.ServerPath + "WinDIP.ocx"" /s /u")
        RunInstaller(System32Folder + "regsvr32", """" & CurrentInstall.ServerPath + "MSFLXGRD.OCX"" /s /u")
        RunInstaller(System32Folder + "regsvr32", """" & CurrentInstall.ServerPath + "MSMAPI32.OCX"" /s /u")

        On Error GoTo 0
        Return CurrentInstall
    End Function

    ''' <summary>
    ''' Starts the program hidden, with the temp folder as working directory, and polls every 100 ms
    ''' until it exits. Always returns ""; a program that cannot be started throws.
    ''' </summary>
    Private Shared Function RunInstaller(ByVal ProgramPath As String, ByVal Arguments As String) As String
        Dim ProcessDetails As System.Diagnostics.ProcessStartInfo = New System.Diagnostics.ProcessStartInfo()
        Dim installProcess As Diagnostics.Process = Nothing

        ProcessDetails.FileName = ProgramPath
        ProcessDetails.Arguments = Arguments
        ProcessDetails.CreateNoWindow = True
        ProcessDetails.WorkingDirectory = IO.Path.GetTempPath
        ProcessDetails.WindowStyle = System.Diagnostics.ProcessWindowStyle.Hidden
        Try
            installProcess = System.Diagnostics.Process.Start(ProcessDetails)
        Catch ex As Exception
            ' If the start fails, it is tried once more with no arguments, and a second failure
            ' passes to the caller.
            ProcessDetails.Arguments = ""
            installProcess = System.Diagnostics.Process.Start(ProcessDetails)
        End Try
        ' Blocking here keeps the registration tools from running side by side.
        While installProcess.HasExited = False
            Threading.Thread.Sleep(100)
        End While
        installProcess.Close()
        Return ""
    End Function


    Public Shared Sub Uninstall_Server(ByRef Context As System.Configuration.Install.InstallContext, ByRef SavedState As System.Collections.IDictionary)
        Dim CurrentInstall As New InstallState

        CurrentInstall.InstallType = "PDM"
        ' SavedState must hold the CI, SI and NSI entries. A missing entry is Nothing, and its
        ' ToString throws before any step runs.
        CurrentInstall.ClientPath = SavedState("CI").ToString
        CurrentInstall.ServerPath = SavedState("SI").ToString
        CurrentInstall.NetworkServerPath = SavedState("NSI").ToString

        UnregisterClientControls(CurrentInstall)
        Remove_Registry(CurrentInstall)
        Remove_Shortcuts()

        Try
            ' OpenSubKey returns Nothing when the Run key is missing, and the DeleteValue call
            ' then fails. That failure and any access error are caught and ignored. Passing False
            ' means a missing value is not treated as an error.
            Dim Key As Microsoft.Win32.RegistryKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey("SOFTWARE\Microsoft\Windows\CurrentVersion\Run", True)
            Key.DeleteValue(Common.ProductName, False)
            Key.Close()
        Catch ex As Exception

        End Try
    End Sub

    Private Shared Sub Remove_Shortcuts()

        Dim LinkDestFolder As String = Environment.GetEnvironmentVariable("ALLUSERSPROFILE") & "\Desktop"
        Dim WindowsClientVersion As Integer
        Dim SendToFolder As String
        Dim ProfilesFolder As String

        'DELETE SHORTCUTS
        Try
            File.Delete(Path.Combine(LinkDestFolder, Common.ProductName & ".lnk"))
        Catch startex As Exception

        End Try

        'this gets the current os version
        Try
            ' The major part of OSVersion decides the SendTo layout. "6.1.7601" gives 6, which
            ' takes the AppData path, while "5.1.2600" gives 5, which takes the older
            ' profile\SendTo path. If parsing fails the version is 0, which also takes the older
            ' path.
            WindowsClientVersion = My.Computer.Info.OSVersion.Split(".")(0)
        Catch igver As Exception
            WindowsClientVersion = 0
        End Try
        'if version is greater than 5 this is vista or later
        If WindowsClientVersion > 5 Then
            ' The parent of the current user's profile folder is taken as the folder that holds
            ' all profiles, so C:\Users\someone gives C:\Users, and each subfolder there is
            ' checked.
            ProfilesFolder = Path.GetDirectoryName(My.Application.GetEnvironmentVariable("userprofile"))
            For Each ProfileFolder In My.Computer.FileSystem.GetDirectories(ProfilesFolder, FileIO.SearchOption.SearchTopLevelOnly)
                SendToFolder = ProfileFolder & "\AppData\Roaming\Microsoft\Windows\SendTo"
                Try
                    If File.Exists(Path.Combine(SendToFolder, Common.ProductName & ".lnk")) Then
                        File.Delete(Path.Combine(SendToFolder, Common.ProductName & ".lnk"))
                    End If
                Catch ex As Exception

                End Try
            Next

        Else

            ProfilesFolder = Path.GetDirectoryName(My.Application.GetEnvironmentVariable("userprofile"))
            For Each ProfileFolder In My.Computer.FileSystem.GetDirectories(ProfilesFolder, FileIO.SearchOption.SearchTopLevelOnly)
                SendToFolder = ProfileFolder & "\SendTo"
                Try
                    If File.Exists(Path.Combine(SendToFolder, Common.ProductName & ".lnk")) Then
                        File.Delete(Path.Combine(SendToFolder, Common.ProductName & ".lnk"))
                    End If
                Catch ex As Exception

                End Try

            Next
        End If

    End Sub


    Private Shared Function Remove_Registry(ByVal CurrentInstall As InstallState) As InstallState
        Dim LogFile As String

        CurrentInstall.Result = 0
        CurrentInstall.LastError = Nothing

        Try

            ' DeleteSubKey throws ArgumentException when the key is absent and
            ' InvalidOperationException when it still has subkeys. Both fall to the last Catch and
            ' are only logged.
            Registry.LocalMachine.DeleteSubKey("Software\GaltaLor Ltd\WinDIP Enterprise\Client")

        Catch ex As System.Security.SecurityException
            ' The log is appended under ServerPath, which must exist and end with a separator.
            ' These three cases set Result to -1 and keep the exception in LastError.
            LogFile = CurrentInstall.ServerPath + "Installation Faults.LOG"
            File.AppendAllText(LogFile, "Unknown Error" + vbNewLine + ex.ToString + vbNewLine)
            CurrentInstall.Result = -1
            CurrentInstall.LastError = ex
        Catch ex As System.UnauthorizedAccessException
            LogFile = CurrentInstall.ServerPath + "Installation Faults.LOG"
            File.AppendAllText(LogFile, "Unknown Error" + vbNewLine + ex.ToString + vbNewLine)
            CurrentInstall.Result = -1
            CurrentInstall.LastError = ex
        Catch ex As System.IO.IOException
            LogFile = CurrentInstall.ServerPath + "Installation Faults.LOG"
            File.AppendAllText(LogFile, "Unknown Error" + vbNewLine + ex.ToString + vbNewLine)
            CurrentInstall.Result = -1
            CurrentInstall.LastError = ex
        Catch ex As Exception
            LogFile = CurrentInstall.ServerPath + "Installation Faults.LOG"
            File.AppendAllText(LogFile, "Unknown Error" + vbNewLine + ex.ToString + vbNewLine)
        End Try
        Return CurrentInstall
    End Function

End Class

End Namespace
