Imports System.Configuration.Install
Imports System.Data.SqlClient
Imports System.IO
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' The server install and uninstall as the install host runs them: stubs/InstallUtil in its own
''' process on DM_Install.dll copied into the install folder, with stubs/ServiceProcess on
''' MONO_PATH, the recorders of stubs/winroot and stubs/SqlServer. SI is given in UNC form,
''' "\\tmp\...\Server\", which MONO_IOMAP maps back to the folder. Server_Install pumps window
''' messages, so the run needs a display (xvfb-run).
''' </summary>
<Collection("Registry")>
Public Class InstallHostTests
    Implements IClassFixture(Of SqlServerFixture), IDisposable

    ''' <summary>
    ''' The fixture is shared by all tests of the class. It gives the server name and a connection
    ''' string for any database name.
    ''' </summary>
    Private ReadOnly Sql As SqlServerFixture
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "DMInstall.Tests." & Guid.NewGuid().ToString("N"))
    Private ReadOnly ServerPath As String = Root & "/Server/"
    ''' <summary>
    ''' A backslash is put in front, and the slashes become backslashes. For example,
    ''' /tmp/DMInstall.Tests.x/Server/ becomes \\tmp\DMInstall.Tests.x\Server\, which MONO_IOMAP
    ''' maps back to the folder.
    ''' </summary>
    Private ReadOnly UncServerPath As String = "\" & ServerPath.Replace("/", "\")
    ''' <summary>
    ''' The installer assembly sits inside the folder it installs into. The uninstall test expects
    ''' it to be the only entry left there.
    ''' </summary>
    Private ReadOnly Product As String = ServerPath & "DM_Install.dll"
    Private ReadOnly Connection As String
    Private Output As String

    ''' <summary>The old files are named in capitals: the backup picks files by patterns such as *.DLL, which match case-sensitively under Mono.</summary>
    Public Sub New(ByVal sql As SqlServerFixture)
        Me.Sql = sql
        ' A new database name per test instance, so two installs never share tables.
        Connection = sql.ConnectionString("DM" & Guid.NewGuid().ToString("N"))
        ' Removes the server key left by an earlier test. The Registry collection keeps the
        ' classes that use this key from running in parallel.
        Registry.LocalMachine.DeleteSubKeyTree(TestRegistry.ServerKey, False)
        Directory.CreateDirectory(ServerPath & "Icons")
        ' These old files must end up in the backup archive, and the install must replace them.
        File.WriteAllText(ServerPath & "TOOLKIT.DLL", "old toolkit")
        File.WriteAllText(ServerPath & "Icons/OLD.ICO", "old icon")
        File.WriteAllText(ServerPath & "readme.txt", "old readme")
        File.Copy(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "DM_Install.dll"), Product)
        ' The pack the host reads from SD. The main script creates two tables and inserts two
        ' environment rows, and PDM1.sql adds a third row. TOOLKIT.DLL replaces the old one, the
        ' icon sits under Icons\PDM, and the three service executables are two-byte stubs.
        MakeServicePack(Root & "/Source/Release.SP", New Dictionary(Of String, String) From {
            {"Scripts\WinDIP_Enterprise.sql", "CREATE TABLE [dbo].[environment] ( [userid] nvarchar (50) NULL , [envvariable] nvarchar (50) NULL , [envvalue] nvarchar (255) NULL )" & vbCrLf & "GO" & vbCrLf &
                "CREATE TABLE [dbo].[departments] ( [departmentid] nvarchar (10) NULL , [description] nvarchar (50) NULL , [connectionstring] nvarchar (255) NULL )" & vbCrLf & "GO" & vbCrLf &
                "INSERT INTO environment (userid, envvariable, envvalue) VALUES ('SYSTEM', 'VERSION', '1.10')" & vbCrLf & "GO" & vbCrLf &
                "INSERT INTO environment (userid, envvariable, envvalue) VALUES ('SYSTEM', 'SUPPORT_EMAIL_ADDRESS', 'a@b.c')" & vbCrLf & "GO" & vbCrLf},
            {"Scripts\PDM1.sql", "INSERT INTO environment (userid, envvariable, envvalue) VALUES ('SYSTEM', 'PDM1', '1')" & vbCrLf & "GO" & vbCrLf},
            {"TOOLKIT.DLL", "new toolkit"}, {"Icons\PDM\a.ico", "new icon"},
            {"we_services.exe", "MZ"}, {"WinDIP Services Monitor.exe", "MZ"}, {"WinDIP_OCR_Service.exe", "MZ"}})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Root, True)
    End Sub

    ''' <summary>Packs the files as WriteOutFiles does: each a "guid.bin" document whose NAME is the base64 of its relative path.</summary>
    Private Shared Sub MakeServicePack(ByVal fileName As String, ByVal files As Dictionary(Of String, String))
        ' The source folder does not exist at the first call. A second call writes over the pack
        ' with the same name, which the upgrade step of the first test relies on.
        Directory.CreateDirectory(Path.GetDirectoryName(fileName))
        Dim Pack As New DocumentSecurity.InformationLoader With {.Filename = fileName}
        For Each Entry In files
            ' AddDocument returns the new document, and the NAME property is added to it. The
            ' random .bin name keeps document names unique.
            Pack.AddDocument(Text.Encoding.UTF8.GetBytes(Entry.Value), Guid.NewGuid().ToString & ".bin").Properties.Add(
                New DocumentSecurity.DocumentProperty("NAME", Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(Entry.Key))))
        Next
        Pack.Save()
    End Sub

    ''' <summary>
    ''' Unlike the client tests, this starts the running runtime itself, always appends Product as
    ''' the last argument, reads both streams while the host runs, and kills the host after 120
    ''' seconds.
    ''' </summary>
    Private Function RunHost(ByVal ParamArray args() As String) As Integer
        Dim Winroot = SqlServerFixture.Repository("stubs/winroot")
        Dim Start As New ProcessStartInfo(Process.GetCurrentProcess().MainModule.FileName, """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "InstallUtil.exe") & """ """ & String.Join(""" """, args) & """ """ & Product & """")
        Start.UseShellExecute = False
        Start.RedirectStandardOutput = True
        Start.RedirectStandardError = True
        Start.EnvironmentVariables("MONO_REGISTRY_PATH") = TestRegistry.Folder
        Start.EnvironmentVariables("MONO_IOMAP") = "all"
        ' The host loads the System.ServiceProcess stub from the folder of the first build found
        ' under stubs/ServiceProcess/bin. ServiceStatus reads that stub's per-service files from
        ' WINROOT_SERVICES.
        Start.EnvironmentVariables("MONO_PATH") = Path.GetDirectoryName(Directory.GetFiles(SqlServerFixture.Repository("stubs/ServiceProcess/bin"), "System.ServiceProcess.dll", SearchOption.AllDirectories)(0))
        Start.EnvironmentVariables("SYSTEMROOT") = Winroot
        ' The stub System32 goes ahead of the real PATH, so tools started by name resolve to the
        ' recorders.
        Start.EnvironmentVariables("PATH") = Winroot & "/System32:" & Environment.GetEnvironmentVariable("PATH")
        Start.EnvironmentVariables("WINROOT_LOG") = Root & "/winroot.log"
        Start.EnvironmentVariables("WINROOT_SERVICES") = Root & "/services"
        Using Host = Process.Start(Start)
            ' Both pipes are drained at once through tasks, so neither fills up while the host
            ' writes to the other. Result waits for each task after the exit.
            Dim Errors = Host.StandardError.ReadToEndAsync(), Out = Host.StandardOutput.ReadToEndAsync()
            If Not Host.WaitForExit(120000) Then Host.Kill()
            Output = Out.Result & Errors.Result
            Return Host.ExitCode
        End Using
    End Function

    ''' <summary>
    ''' SI is passed without its trailing backslash. The function returns every line of winroot.log,
    ''' and the recorders append, so a second Install returns the calls of both runs.
    ''' </summary>
    Private Function Install() As String()
        Assert.True(RunHost("/SD=" & Root & "/Source", "/SI=" & UncServerPath.TrimEnd("\"c), "/SC=" & Connection) = 0, Output)
        Return File.ReadAllLines(Root & "/winroot.log")
    End Function

    ''' <summary>
    ''' The second line of the service's file holds its state, such as "Running" or "Stopped".
    ''' </summary>
    Private Function ServiceStatus(ByVal name As String) As String
        Return File.ReadAllLines(Root & "/services/" & name)(1)
    End Function

    ''' <summary>
    ''' Checks the files, backup, INI, registry, database and tool calls of a first install. A
    ''' second install over it must then repeat the same calls and add a second backup.
    ''' </summary>
    <Fact>
    Public Sub Install_ThroughTheHost_PutsTheServerInPlace_AndAgainIsAnUpgradeThatRunsEveryStep()
        Dim Calls = Install()

        Assert.Equal("new toolkit", File.ReadAllText(ServerPath & "TOOLKIT.DLL"))
        ' The icon packed as Icons\PDM\a.ico lands directly in Icons.
        Assert.Equal("new icon", File.ReadAllText(ServerPath & "Icons/a.ico"))
        Assert.False(Directory.Exists(ServerPath & "Service Pack"))
        ' Encrypt gives the same text each time, so the INI file can be compared with a new
        ' encryption of the connection string.
        Assert.Equal(InstallerSecurity.Encrypt(Connection), File.ReadAllText(ServerPath & "WinDIP_Enterprise.INI"))
        Assert.Equal(Connection, InstallerSecurity.Decrypt(File.ReadAllText(ServerPath & "WinDIP_Enterprise.INI")))
        ' PDM.DAT receives the VERSION value that the main script inserted.
        Assert.Equal("1.10", File.ReadAllText(ServerPath & "PDM.DAT"))
        ' Single() requires exactly one backup archive after the first install. Its NAME
        ' properties decode back to the saved relative paths.
        Dim Backup As New DocumentSecurity.InformationLoader With {.Filename = Directory.GetFiles(ServerPath & "Backup").Single()}
        Backup.Load()
        Dim Saved = Backup.DocumentSecurityInformation.Documents.Items.Cast(Of DocumentSecurity.File).ToDictionary(
            Function(d) Text.Encoding.UTF8.GetString(Convert.FromBase64String(d.Properties.Cast(Of DocumentSecurity.DocumentProperty).Single(Function(p) p.Name = "NAME").Value)),
            Function(d) Text.Encoding.UTF8.GetString(d.Data))
        Assert.Equal("old toolkit", Saved.Single(Function(s) s.Key.EndsWith("TOOLKIT.DLL")).Value)
        Assert.Equal("old icon", Saved.Single(Function(s) s.Key.EndsWith("OLD.ICO")).Value)
        Using Key = Registry.LocalMachine.OpenSubKey(TestRegistry.ServerKey)
            ' After a full install, Install Progress is 9, which Check_Registry reads as an
            ' upgrade. Install Location gets back the trailing backslash that SI was given
            ' without.
            Assert.Equal(9, Key.GetValue("Install Progress"))
            Assert.Equal(UncServerPath, Key.GetValue("Install Location"))
            Assert.Equal(Connection, InstallerSecurity.Decrypt(CStr(Key.GetValue("Connection String"))))
        End Using
        Using Db As New SqlConnection(Connection), Query As New SqlCommand("SELECT envvariable FROM environment ORDER BY envvariable", Db)
            Db.Open()
            Using Rows = Query.ExecuteReader()
                Dim Names As New List(Of String)
                While Rows.Read()
                    Names.Add(Rows.GetString(0))
                End While
                ' Only PDM1 and VERSION are expected, so the second insert of the main script must
                ' leave no row.
                Assert.Equal({"PDM1", "VERSION"}, Names)
            End Using
        End Using
        ' Mono's Process.Start splits the arguments as a shell does, so "\\tmp\" reaches the tools as
        ' "\tmp\" (and the recorder's echo may then turn "\t" or "\a" into a control character): the UNC root is matched loosely.
        Dim Folder = Path.GetFileName(Root) & "\Server"
        ' The recorded order: first the caspol code group is removed, then added with FullTrust
        ' for the install URL, then the folder is shared.
        Assert.Equal("caspol -q -m -rg WinDIP_DM", Calls(0))
        Assert.Matches("^caspol -q -m -ag 1 -url [^ ]*mp\* FullTrust -exclusive on -levelfinal on -n WinDIP_DM -d ""WinDIP Enterprise""$", Calls(1))
        Assert.True(Calls(2) Like "net share ""Document Management=*mp\" & Folder & """ /unlimited /cache:none", Calls(2))
        Assert.Equal(6, Calls.Count(Function(c) c Like "regasm *" & Folder & "*.dll* /codebase /nologo /silent"))
        ' ToUpper on both sides makes this match ignore case.
        Assert.Equal(3, Calls.Count(Function(c) c.ToUpper Like "REGSVR32 *" & Folder.ToUpper & "*.OCX /S"))
        Assert.True(Calls(Calls.Length - 3) Like "installutil ""*\" & Folder & "\WinDIP Services Monitor.exe""", Calls(Calls.Length - 3))
        Assert.Equal("Running", ServiceStatus("WinDIP Services Monitor"))
        Assert.Equal("Running", ServiceStatus("WinDIP_OCR_Service"))
        Assert.Equal("Stopped", ServiceStatus("we_services"))

        ' The new pack holds only TOOLKIT.DLL. Take and Skip each equal the first run's calls, so
        ' the second run logged the same sequence again, neither more nor less.
        MakeServicePack(Root & "/Source/Release.SP", New Dictionary(Of String, String) From {{"TOOLKIT.DLL", "newer toolkit"}})
        Dim Again = Install()

        Assert.Equal("newer toolkit", File.ReadAllText(ServerPath & "TOOLKIT.DLL"))
        Assert.Equal(Calls, Again.Take(Calls.Length))
        Assert.Equal(Calls, Again.Skip(Calls.Length))
        Assert.Equal(2, Directory.GetFiles(ServerPath & "Backup").Length)
    End Sub

    <Fact>
    Public Sub Uninstall_ThroughTheHost_RemovesServicesShareKeyAndFiles_ButTheInstallersOwn()
        ' The number of install lines, so that only the uninstall's calls are checked.
        Dim Installed = Install().Length

        Assert.True(RunHost("/u") = 0, Output)

        Dim Calls = File.ReadAllLines(Root & "/winroot.log").Skip(Installed).ToArray()
        ' Six service uninstalls and nine /u calls, as many as the six regasm and three regsvr32
        ' calls of the install. Deleting the share comes last, no service file is left, the key is
        ' gone and only the installer assembly stays in the folder.
        Assert.Equal(6, Calls.Count(Function(c) c.StartsWith("installutil /uninstall ")))
        Assert.Equal(9, Calls.Count(Function(c) c.EndsWith(" /u")))
        Assert.Equal("net share ""Document Management"" /DELETE", Calls.Last())
        Assert.Empty(Directory.GetFiles(Root & "/services"))
        Assert.Null(Registry.LocalMachine.OpenSubKey(TestRegistry.ServerKey))
        Assert.Equal({Product}, Directory.GetFileSystemEntries(ServerPath))
    End Sub

    ''' <summary>
    ''' Calls Install_Server in this process with a wrong password. It must throw InstallException,
    ''' log the login failure in the fault log and create no Backup folder.
    ''' </summary>
    <Fact>
    Public Sub Install_WithBadConnection_AbortsBeforeAnyStage()
        Dim Context As New InstallContext()
        Context.Parameters("SD") = Root & "/Source"
        Context.Parameters("SI") = UncServerPath
        Context.Parameters("SC") = "SERVER=" & Sql.Server & ";DATABASE=DM;UID=sa;PWD=wrong"

        Dim Failure = Assert.Throws(Of InstallException)(Sub() InstallClass.Functions.Install_Server(Context, New Hashtable()))

        Assert.StartsWith("Failed to connect to SQL server", Failure.Message)
        Assert.Contains("Login failed for user 'sa'", File.ReadAllText(ServerPath & "Installation Faults.LOG"))
        Assert.False(Directory.Exists(ServerPath & "Backup"))
    End Sub
End Class
