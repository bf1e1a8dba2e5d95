Imports System.IO
Imports System.Text.RegularExpressions
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The client uninstall as the install host runs it: stubs/InstallUtil in its own process on a copy
''' of NorveTia.dll, with the regasm/regsvr32 recorders of stubs/winroot and its own profile folders.
''' Host and tests share one registry folder of their own, so the tests of this class run in turn.
''' </summary>
Public Class UninstallTests
    Implements IDisposable

    ''' <summary>
    ''' The uninstall must delete the whole client key and only the product's value under the
    ''' machine Run key. Both keys live in the private registry folder that UseOwnRegistry sets up.
    ''' </summary>
    Private Const ClientKey As String = "Software\GaltaLor Ltd\WinDIP Enterprise\Client"
    Private Const RunKey As String = "SOFTWARE\Microsoft\Windows\CurrentVersion\Run"
    Private Const Shortcut As String = "WinDIP Enterprise.lnk"
    ''' <summary>
    ''' Being Shared, this runs once, before any test instance is built. It sets MONO_REGISTRY_PATH
    ''' for this process, and RunHost passes the same folder to each host, so a key the host deletes
    ''' is gone when the test opens it.
    ''' </summary>
    Private Shared ReadOnly RegistryPath As String = UseOwnRegistry()

    ''' <summary>
    ''' Each test instance gets a new folder with a random name, so no file of one test can reach
    ''' another. Dispose deletes the folder.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "NorveTia.Tests." & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' The trailing slash matters: the host gets this as SI, and the log check escapes it verbatim.
    ''' A recorded line must read like regasm "Root/Server Files/name.dll" … /u.
    ''' </summary>
    Private ReadOnly ServerPath As String = Root & "/Server Files/"
    Private ReadOnly Product As String = Root & "/NorveTia.dll"
    ''' <summary>
    ''' RunHost points ALLUSERSPROFILE at Root/AllUsers, so this folder is the all-users desktop the
    ''' uninstall cleans.
    ''' </summary>
    Private ReadOnly Desktop As String = Root & "/AllUsers/Desktop"
    ' The code takes the Send To folder of a profile from the major OS version, as Mono reports it.
    Private ReadOnly SendTo As String = If(Environment.OSVersion.Version.Major > 5, "/AppData/Roaming/Microsoft/Windows/SendTo", "/SendTo")
    ''' <summary>
    ''' Holds the standard output followed by the standard error of the last host run. Asserts use
    ''' it as their failure message, and one test searches it for an exception name.
    ''' </summary>
    Private Output As String

    ''' <summary>
    ''' Gives each test run a new registry folder, so keys left by an earlier run are never seen.
    ''' </summary>
    Private Shared Function UseOwnRegistry() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "NorveTia.Tests.registry." & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", folder)
        Return folder
    End Function

    ''' <summary>
    ''' Builds the fixture files before each test: the server folder, a desktop with the product
    ''' shortcut and an unrelated one, one user profile, and a copy of the product assembly that the
    ''' host installs and uninstalls.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(ServerPath)
        Directory.CreateDirectory(Desktop)
        Directory.CreateDirectory(Root & "/Users/alice")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "NorveTia.dll"), Product)
        ' Empty files are enough, because the uninstall only has to delete the named shortcut.
        ' Other.lnk proves that nothing else on the desktop is removed.
        File.WriteAllText(Path.Combine(Desktop, Shortcut), "")
        File.WriteAllText(Path.Combine(Desktop, "Other.lnk"), "")
    End Sub

    ''' <summary>
    ''' Deletes the files only. The registry folder is not deleted; SetUpRegistry resets the keys at
    ''' the start of each test instead.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' DeleteSubKeyTree with False does not throw when the key is missing, so the first test on an
    ''' empty registry works. With withClientKey False, the key stays absent, so the uninstall's own
    ''' delete of it fails.
    ''' </summary>
    Private Sub SetUpRegistry(ByVal withClientKey As Boolean)
        Registry.LocalMachine.DeleteSubKeyTree(ClientKey, False)
        If withClientKey Then
            Using key = Registry.LocalMachine.CreateSubKey(ClientKey)
                key.SetValue("ClientPath", Root & "/Client/")
            End Using
        End If
        ' CreateSubKey opens the key if it already exists. Both values are written again, whatever
        ' an earlier test left there.
        Using run = Registry.LocalMachine.CreateSubKey(RunKey)
            run.SetValue("WinDIP Enterprise", "WinDIP.exe")
            run.SetValue("Other", "Other.exe")
        End Using
    End Sub

    ''' <summary>
    ''' Runs stubs/InstallUtil under mono with every argument quoted. For example, RunHost("/u",
    ''' Product) passes "/u" "Root/NorveTia.dll". It returns the host's exit code and stores its
    ''' text in Output.
    ''' </summary>
    Private Function RunHost(ByVal ParamArray args() As String) As Integer
        Dim winroot = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs from the test binaries one folder per pass, trimming the trailing slash first so
        ' GetDirectoryName drops a level, until it reaches the folder that holds stubs/winroot.
        While Not Directory.Exists(Path.Combine(winroot, "stubs/winroot"))
            winroot = Path.GetDirectoryName(winroot.TrimEnd("/"c))
        End While
        Dim start As New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstallUtil.exe") & """ """ & String.Join(""" """, args) & """")
        start.UseShellExecute = False
        start.RedirectStandardOutput = True
        start.RedirectStandardError = True
        start.EnvironmentVariables("MONO_REGISTRY_PATH") = RegistryPath
        ' MONO_IOMAP=all lets the Windows-style paths and mixed case the code uses resolve on the
        ' Unix file system.
        start.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The system root is the stub folder, whose regasm and regsvr32 recorders append one line
        ' per call to the WINROOT_LOG file.
        start.EnvironmentVariables("SYSTEMROOT") = Path.Combine(winroot, "stubs/winroot")
        start.EnvironmentVariables("WINROOT_LOG") = Root & "/winroot.log"
        ' All profile folders sit under Root/Users. The last test shows that the uninstall also
        ' reaches profiles beside the one named by userprofile.
        start.EnvironmentVariables("ALLUSERSPROFILE") = Root & "/AllUsers"
        start.EnvironmentVariables("userprofile") = Root & "/Users/alice"
        Using host = Process.Start(start)
            Output = host.StandardOutput.ReadToEnd() & host.StandardError.ReadToEnd()
            host.WaitForExit()
            Return host.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' The install passes CI, SI and NSI, which Install keeps in the saved state. The uninstall
    ''' then gets only /u, so it must find the paths in that state. Each run has to exit with 0.
    ''' </summary>
    Private Sub InstallThenUninstall()
        Assert.True(RunHost("/CI=" & Root & "/Client/", "/SI=" & ServerPath, "/NSI=" & Root & "/Network/", Product) = 0, Output)
        Assert.True(RunHost("/u", Product) = 0, Output)
    End Sub

    ''' <summary>
    ''' Checks a full run: nine recorded calls, six of them regasm, every one on a file in
    ''' ServerPath ending in /u. The client key must be gone, only the product's Run value removed
    ''' and only its shortcut deleted.
    ''' </summary>
    <Fact>
    Public Sub Uninstall_UnregistersControlsAndRemovesClientKeyRunValueAndShortcut()
        SetUpRegistry(True)

        InstallThenUninstall()

        Dim calls = File.ReadAllLines(Root & "/winroot.log")
        Assert.Equal(9, calls.Length)
        Assert.Equal(6, calls.Count(Function(c) c.StartsWith("regasm ")))
        Assert.All(calls, Sub(c) Assert.Matches("^(regasm|regsvr32) """ & Regex.Escape(ServerPath) & "[^""]+"" .*/u$", c))
        Assert.Null(Registry.LocalMachine.OpenSubKey(ClientKey))
        Using run = Registry.LocalMachine.OpenSubKey(RunKey)
            Assert.Equal({"Other"}, run.GetValueNames())
        End Using
        Assert.False(File.Exists(Path.Combine(Desktop, Shortcut)))
        Assert.True(File.Exists(Path.Combine(Desktop, "Other.lnk")))
    End Sub

    ''' <summary>
    ''' With /u alone and no earlier install, the saved state has no paths. The host run fails with
    ''' a NullReferenceException, no tool is started (no winroot.log appears), and the key, the Run
    ''' value and the shortcut all remain.
    ''' </summary>
    <Fact>
    Public Sub Uninstall_WithoutSavedState_RemovesNothing()
        SetUpRegistry(True)

        Assert.NotEqual(0, RunHost("/u", Product))

        Assert.Contains("NullReferenceException", Output)
        Assert.False(File.Exists(Root & "/winroot.log"))
        Using key = Registry.LocalMachine.OpenSubKey(ClientKey), run = Registry.LocalMachine.OpenSubKey(RunKey)
            Assert.NotNull(key)
            Assert.Contains("WinDIP Enterprise", run.GetValueNames())
        End Using
        Assert.True(File.Exists(Path.Combine(Desktop, Shortcut)))
    End Sub

    ''' <summary>
    ''' With the client key missing, the delete raises an ArgumentException. The uninstall writes it
    ''' to "Installation Faults.LOG" in the server path, under an "Unknown Error" heading, and still
    ''' goes on to remove the Run value.
    ''' </summary>
    <Fact>
    Public Sub Uninstall_FailingClientKeyDelete_IsLoggedInServerPathAndTheRunGoesOn()
        SetUpRegistry(False)

        InstallThenUninstall()

        Dim faults = File.ReadAllText(ServerPath & "Installation Faults.LOG")
        Assert.StartsWith("Unknown Error", faults)
        Assert.Contains("ArgumentException", faults)
        Using run = Registry.LocalMachine.OpenSubKey(RunKey)
            Assert.DoesNotContain("WinDIP Enterprise", run.GetValueNames())
        End Using
    End Sub

    ''' <summary>
    ''' Two profiles get the shortcut and an unrelated file in Send To. A third profile has no Send
    ''' To folder at all, and the run must still succeed.
    ''' </summary>
    <Fact>
    Public Sub Uninstall_RemovesTheShortcutFromEveryProfile_AndLeavesOtherFiles()
        SetUpRegistry(True)
        ' SendTo is built from the same OS-version rule as the code, so the files land where the
        ' uninstall looks for them.
        For Each profile In {"alice", "bob"}
            Directory.CreateDirectory(Root & "/Users/" & profile & SendTo)
            File.WriteAllText(Root & "/Users/" & profile & SendTo & "/" & Shortcut, "")
            File.WriteAllText(Root & "/Users/" & profile & SendTo & "/Other.lnk", "")
        Next
        Directory.CreateDirectory(Root & "/Users/carol")

        InstallThenUninstall()

        For Each profile In {"alice", "bob"}
            Assert.False(File.Exists(Root & "/Users/" & profile & SendTo & "/" & Shortcut), profile)
            Assert.True(File.Exists(Root & "/Users/" & profile & SendTo & "/Other.lnk"), profile)
        Next
    End Sub

End Class
