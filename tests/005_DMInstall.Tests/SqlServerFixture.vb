Imports System.IO

''' <summary>Starts stubs/SqlServer on a free port with a data folder of its own; Dispose stops it.</summary>
Public NotInheritable Class SqlServerFixture
    Implements IDisposable

    ''' <summary>
    ''' Each fixture gets its own folder under the temp path, named with a new GUID, so two fixtures
    ''' never share data files.
    ''' </summary>
    Public ReadOnly DataFolder As String = Path.Combine(Path.GetTempPath(), "sqlserver-" & Guid.NewGuid().ToString("N"))
    Public ReadOnly Server As String ' "127.0.0.1,<port>"
    Private ReadOnly Proc As Process

    Public Sub New()
        ' If several builds of SqlServer.dll sit under the bin folder, the most recently written
        ' one is used; First throws when none is found.
        Dim Dll As String = Directory.GetFiles(Repository("stubs/SqlServer/bin"), "SqlServer.dll", SearchOption.AllDirectories).
            OrderByDescending(Function(F) File.GetLastWriteTimeUtc(F)).First()
        ' The arguments are port 0, the data folder and a user:password pair; standard output is
        ' redirected so the constructor can read the address the process reports.
        Proc = Process.Start(New ProcessStartInfo("dotnet", """" & Dll & """ 0 """ & DataFolder & """ sa:Secret1") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Blocks until the process writes its first line, so the constructor returns only after
        ' the server has reported that it is ready.
        Dim Line As String = Proc.StandardOutput.ReadLine()
        If Line Is Nothing OrElse Not Line.StartsWith("SqlServer ready on ") Then Throw New InvalidOperationException("SqlServer stand-in did not start: " & Line)
        Server = Line.Substring("SqlServer ready on ".Length)
    End Sub

    ''' <summary>The folder of the repository that holds <paramref name="relative"/>, found upwards from the test's bin.</summary>
    Public Shared Function Repository(ByVal relative As String) As String
        Dim Root As String = AppDomain.CurrentDomain.BaseDirectory
        ' Climbs one parent at a time from the test's bin folder; TrimEnd removes a trailing "/"
        ' so that GetDirectoryName returns the parent rather than the same folder.
        Do Until Directory.Exists(Path.Combine(Root, relative))
            Root = Path.GetDirectoryName(Root.TrimEnd("/"c))
        Loop
        Return Path.Combine(Root, relative)
    End Function

    Public Function ConnectionString(ByVal Database As String) As String
        ' The user and password here match the pair passed to the process when it was started.
        Return "SERVER=" & Server & ";DATABASE=" & Database & ";UID=sa;PWD=Secret1"
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Kill throws InvalidOperationException when the process has already exited; catching
            ' it lets the data folder still be deleted.
            Proc.Kill()
            Proc.WaitForExit(5000)
        Catch ex As InvalidOperationException
        End Try
        Try
            Directory.Delete(DataFolder, True)
        Catch ex As IOException
        End Try
    End Sub
End Class
