Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Windows.Forms
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Form1 as the program builds it, shown under Xvfb, its handlers pressed as the user presses them.
''' A timer reads and closes each dialog the form opens. The registry is a folder of this test run,
''' shared by the tests of this class, which run in turn.
''' </summary>
Public Class Form1Tests
    Implements IDisposable, IClassFixture(Of SqlServerStandIn)

    ' Named as Form1 opens it: Mono keeps one key object per name, with or without the last "\".
    Private Const ClientKey As String = "SOFTWARE\GaltaLor Ltd\WinDIP Enterprise\Client\"
    ''' <summary>
    ''' A Shared initializer runs before the first constructor, so MONO_REGISTRY_PATH is already set
    ''' when the class first touches Registry.
    ''' </summary>
    Private Shared ReadOnly RegistryFolder As String = UseOwnRegistry()

    ''' <summary>
    ''' The trailing "/" lets file names be appended directly, as in Root &amp; "toolkit.dll".
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "TorteRel.Tests." & Guid.NewGuid().ToString("N")) & "/"
    Private ReadOnly Form As New TorteRel.Form1
    ''' <summary>
    ''' Rows 0 to 4 are the client, server, CASPOL, main SQL and company checks, in the order the
    ''' tests assert their results.
    ''' </summary>
    Private ReadOnly Checks As ListView
    Private ReadOnly Sql As SqlServerStandIn

    ''' <summary>
    ''' SettingRow gives the environment table one row; without it the read check on that database
    ''' fails, as EmptyEnvironmentIsAReadFailure shows.
    ''' </summary>
    Private Const EnvironmentTable As String = "CREATE TABLE [environment] ([userid] nvarchar(50), [envvariable] nvarchar(50), [envvalue] nvarchar(255))"
    Private Const SettingRow As String = "INSERT INTO [environment] ([userid], [envvariable], [envvalue]) VALUES ('', 'Version', '1')"
    Private Const DepartmentsTable As String = "CREATE TABLE [departments] ([description] nvarchar(50), [connectionstring] nvarchar(255))"

    Private Shared Function UseOwnRegistry() As String
        Dim folder = Path.Combine(Path.GetTempPath(), "TorteRel.Tests.registry." & Guid.NewGuid().ToString("N"))
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", folder)
        Return folder
    End Function

    ''' <summary>A complete client install whose ini points at a port where nothing listens.</summary>
    Public Sub New(ByVal sql As SqlServerStandIn)
        Me.Sql = sql
        Directory.CreateDirectory(Root)
        File.WriteAllText(Root & "toolkit.dll", "")
        ' Nothing listens on port 1, so unless a test calls UseMainDatabase, the main SQL
        ' connection check fails.
        WriteIni("SERVER=127.0.0.1,1;DATABASE=main;UID=sa;PWD=x;")
        ' The registry folder is shared by every test in the class, so the key is cleared first to
        ' drop values an earlier test changed; False means a missing key is not an error.
        Registry.LocalMachine.DeleteSubKeyTree(ClientKey, False)
        ' These four values together make the client check pass; each ClientFaultsHaveTheirNumbers
        ' case alters exactly one of them.
        SetClient("Install Location", Root)
        SetClient("Install Progress", "9")
        SetClient("Installed", "true")
        SetClient("ALVAVAN Install", "true")
        Form.Show()
        Checks = CType(Form.Controls.Find("lstChecks", True)(0), ListView)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
        Directory.Delete(Root, True)
    End Sub

    Private Sub SetClient(ByVal name As String, ByVal value As String)
        Using key = Registry.LocalMachine.CreateSubKey(ClientKey)
            key.SetValue(name, value)
        End Using
    End Sub

    ''' <summary>The ini as the server install writes it: the encrypted connection string.</summary>
    Private Sub WriteIni(ByVal connection As String)
        ' The ini holds the connection string encrypted with DM_Install's
        ' InstallerSecurity.Encrypt, the same call used for company connection strings.
        File.WriteAllText(Root & "windip_enterprise.ini", DM_Install.InstallerSecurity.Encrypt(connection))
    End Sub

    ''' <summary>A new database on the stand-in holding the given tables; returns its connection string.</summary>
    Private Function Database(ByVal ParamArray statements() As String) As String
        ' A GUID name keeps each test's databases apart, because the class fixture shares one
        ' server process across all tests of the class.
        Dim name = "db" & Guid.NewGuid().ToString("N")
        ' CREATE DATABASE runs against master because the new database does not exist yet; each
        ' later statement opens its own connection to the new database.
        Execute(Sql.Address & "DATABASE=master;", "CREATE DATABASE [" & name & "]")
        For Each statement In statements
            Execute(Sql.Address & "DATABASE=" & name & ";", statement)
        Next
        Return Sql.Address & "DATABASE=" & name & ";"
    End Function

    Private Sub Execute(ByVal connection As String, ByVal statement As String, ByVal ParamArray values() As Object)
        Using db As New SqlConnection(connection)
            db.Open()
            Using command As New SqlCommand(statement, db)
                ' Values are bound by position as @p0, @p1 and so on, matching the placeholders
                ' written in the statement.
                For i = 0 To values.Length - 1
                    command.Parameters.AddWithValue("@p" & i, values(i))
                Next
                command.ExecuteNonQuery()
            End Using
        End Using
    End Sub

    ''' <summary>Points the ini at a new main database that lists the given companies (name, connection string).</summary>
    Private Sub UseMainDatabase(ByVal withSetting As Boolean, ByVal ParamArray companies() As String)
        Dim main = Database(EnvironmentTable, DepartmentsTable)
        If withSetting Then Execute(main, SettingRow)
        ' The companies array alternates a name and a connection string, so it is read in steps of
        ' 2; for example {"Demo Co", cs} inserts one row with cs encrypted.
        For i = 0 To companies.Length - 1 Step 2
            Execute(main, "INSERT INTO [departments] ([description], [connectionstring]) VALUES (@p0, @p1)", companies(i), DM_Install.InstallerSecurity.Encrypt(companies(i + 1)))
        Next
        ' Rewriting the ini replaces the port 1 default, so the main connection now reaches this
        ' database.
        WriteIni(main)
    End Sub

    ''' <summary>Calls one of Form1's event handlers; returns the text of each dialog it opened.</summary>
    Private Function Press(ByVal handler As String, Optional ByVal e As EventArgs = Nothing) As List(Of String)
        Dim seen As New List(Of String)
        ' This is a Windows Forms timer, so Tick runs on the UI thread; the modal loop of a dialog
        ' keeps pumping messages, which lets Tick close dialogs while Invoke below is still
        ' blocked inside the handler.
        Using closer As New Timer With {.Interval = 50}
            AddHandler closer.Tick,
                Sub()
                    ' ToArray takes a snapshot because Close changes Application.OpenForms during
                    ' the loop.
                    For Each dialog As Form In Application.OpenForms.Cast(Of Form).ToArray()
                        If dialog Is Form Then Continue For
                        Dim issue = TryCast(dialog, TorteRel.frmIssue)
                        If issue IsNot Nothing Then
                            ' For an issue dialog the text is its number and its issue joined by
                            ' ": ", for example "0: There was an issue checking the client
                            ' installation.".
                            seen.Add(issue.IssueNo & ": " & issue.Issue)
                        Else
                            ' A message box: Mono's form keeps its text in this field.
                            seen.Add(CStr(dialog.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(dialog)))
                        End If
                        dialog.Close()
                    Next
                End Sub
            closer.Start()
            ' The handlers are non-public, so they are found by reflection and called with the
            ' form as sender; Invoke returns only after the handler finishes.
            GetType(TorteRel.Form1).GetMethod(handler, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, New Object() {Form, If(e, EventArgs.Empty)})
        End Using
        Return seen
    End Function

    Private Function Start() As String
        ' Single throws unless a run opens exactly one dialog, which is the summary message.
        Return Press("btnStart_Click").Single()
    End Function

    ''' <summary>Moves the pointer over a row and clicks it; returns the dialogs the click opened.</summary>
    Private Function ClickRow(ByVal row As Integer) As List(Of String)
        Dim bounds = Checks.Items(row).Bounds
        ' The click handler receives only EventArgs.Empty, so this earlier move is what places the
        ' pointer over the row: 200 pixels in from the row's left edge, at half its height (a row
        ' with top 40 and height 20 gives y = 50).
        Press("lstChecks_MouseMove", New MouseEventArgs(MouseButtons.None, 0, bounds.Left + 200, bounds.Top + bounds.Height \ 2, 0))
        Return Press("lstChecks_Click")
    End Function

    Private Function Result(ByVal row As Integer) As String
        Return Checks.Items(row).SubItems(1).Text
    End Function

    <Fact>
    Public Sub OpensWithFiveUncheckedRows()
        Assert.Equal(5, Checks.Items.Count)
        For Each row As ListViewItem In Checks.Items
            Assert.Equal("Unchecked...", row.SubItems(1).Text)
            ' Across these tests, ImageIndex 0 marks a passed row, 1 a failed row, and 2 a row
            ' that is unchecked or skipped.
            Assert.Equal(2, row.ImageIndex)
        Next
    End Sub

    <Fact>
    Public Sub AllChecksPassWithTheirCompanies()
        ' The company database holds its own environment row, so every check on it passes.
        UseMainDatabase(True, "Demo Co", Database(EnvironmentTable, SettingRow))

        Assert.Equal("All checks passed.", Start())

        Assert.Equal({"Client installation check passed.", "Server installation check passed.", "CASPOL Security check skipped.", "Main SQL connection check passed.", "SQL companys check passed."},
                     Enumerable.Range(0, 5).Select(Function(row) Result(row)))
        Assert.Equal({0, 0, 2, 0, 0}, Checks.Items.Cast(Of ListViewItem).Select(Function(row) row.ImageIndex))
    End Sub

    <Fact>
    Public Sub FailedRowStopsTheRestAndOpensItsIssue()
        ' Without the client key the first check fails, and every later row reports "Check
        ' Stopped.".
        Registry.LocalMachine.DeleteSubKeyTree(ClientKey, False)

        Assert.StartsWith("Some checks have failed", Start())

        Assert.Equal("Client installation was found to have faults.", Result(0))
        Assert.Equal(1, Checks.Items(0).ImageIndex)
        For row = 1 To 4
            Assert.Equal("Check Stopped.", Result(row))
        Next
        Assert.StartsWith("0: There was an issue checking the client installation.", ClickRow(0).Single())
        ' Moving the pointer over a failed row sets the form's cursor to Hand.
        Assert.Equal(Cursors.Hand, Form.Cursor)
    End Sub

    <Theory>
    <InlineData("Install Location", "/no/such/folder/", "1: The client points to a Pegasus Document Management server installation location which is not valid.")>
    <InlineData("Install Progress", "7", "2: The client does not appear to be installed correctly. The last successful installation stage was 7")>
    <InlineData("Installed", "false", "3: The client installation has not been finished.")>
    <InlineData("ALVAVAN Install", "False", "4: The client installation is not set as a ALVAVAN install.")>
    Public Sub ClientFaultsHaveTheirNumbers(ByVal name As String, ByVal value As String, ByVal issue As String)
        SetClient(name, value)
        Start()
        Assert.Equal(issue & vbCrLf, ClickRow(0).Single())
    End Sub

    <Theory>
    <InlineData("toolkit.dll", "5: ")>
    <InlineData("windip_enterprise.ini", "6: ")>
    Public Sub MissingServerFilesHaveTheirNumbers(ByVal file As String, ByVal issue As String)
        ' Deleting a server file fails row 1 while the client check on row 0 still passes; rows
        ' after the failure stop.
        IO.File.Delete(Root & file)
        Start()
        Assert.Equal("Client installation check passed.", Result(0))
        Assert.Equal(issue & "The Pegasus Document Management server installation is missing vital files (" & file & ")." & vbCrLf, ClickRow(1).Single())
        Assert.Equal("Check Stopped.", Result(3))
    End Sub

    <Fact>
    Public Sub UnreachableServerFailsTheMainConnection()
        Start()
        ' Skipping the CASPOL check does not stop the run, so the main connection is still
        ' attempted and fails on port 1.
        Assert.Equal("CASPOL Security check skipped.", Result(2))
        Assert.StartsWith("8: Failed to connect to the SQL server", ClickRow(3).Single())
        Assert.Equal("Check Stopped.", Result(4))
    End Sub

    <Fact>
    Public Sub EmptyEnvironmentIsAReadFailure()
        UseMainDatabase(False)
        Start()
        Assert.Equal("9: Failed to read rows from the database" & vbCrLf & vbCrLf, ClickRow(3).Single())
    End Sub

    <Fact>
    Public Sub NoDepartmentsHaveNoCompanyToFail()
        UseMainDatabase(True)
        Assert.Equal("All checks passed.", Start())
        Assert.Equal("SQL companys check passed.", Result(4))
    End Sub

    <Fact>
    Public Sub BrokenCompanyIsNamedWhileTheNextIsStillTested()
        ' The Broken Co database has no tables, so the read, insert, update and delete checks all
        ' fail; Empty Co has an empty environment table, so only its read fails, and it is still
        ' reported after Broken Co.
        UseMainDatabase(True, "Broken Co", Database(), "Empty Co", Database(EnvironmentTable))
        Start()

        Dim issue = ClickRow(4).Single()
        For Each failure In {"read rows from", "insert rows into", "update rows in", "delete rows from"}
            Assert.Contains("Failed to " & failure & " the database [Broken Co]", issue)
        Next
        Assert.EndsWith(vbCrLf & "Failed to read rows from the database [Empty Co]" & vbCrLf & vbCrLf, issue)
    End Sub

    <Fact>
    Public Sub PassedRowIsNoLongerClickable()
        Registry.LocalMachine.DeleteSubKeyTree(ClientKey, False)
        Start()
        SetClient("Install Location", Root)
        ' Start runs a second time after the client key is restored, so row 0 now passes.
        Start()

        Assert.Equal("Client installation check passed.", Result(0))
        ' A passed row opens no dialog when clicked and leaves the cursor at Default.
        Assert.Empty(ClickRow(0))
        Assert.Equal(Cursors.Default, Form.Cursor)
    End Sub

    <Fact>
    Public Sub WrongPasskeyRevealsNothing()
        Form.Controls.Find("txtPassKey", True)(0).Text = "guess"
        Assert.Equal("The correct passkey must be entered before any secure data can be revealed", Press("btnReveal_Click").Single())
        Assert.Equal("", Form.Controls.Find("txtConnection", True)(0).Text)
    End Sub

End Class

''' <summary>stubs/SqlServer in its own process for the tests of a class, started when first asked for.</summary>
Public Class SqlServerStandIn
    Implements IDisposable

    Private Server As Process
    Private mAddress As String
    Private ReadOnly Data As String = Path.Combine(Path.GetTempPath(), "TorteRel.Tests.sql." & Guid.NewGuid().ToString("N"))

    ''' <summary>"SERVER=127.0.0.1,port;UID=..;PWD=..;" without a database.</summary>
    Public Function Address() As String
        ' The server process starts on the first call; every later call returns the cached
        ' mAddress.
        If Server Is Nothing Then
            Dim folder = AppDomain.CurrentDomain.BaseDirectory
            While Not Directory.Exists(Path.Combine(folder, "stubs/SqlServer/bin"))
                folder = Path.GetDirectoryName(folder.TrimEnd("/"c))
            End While
            ' This takes the first SqlServer.dll found; SqlServerFixture takes the newest.
            Dim dll = Directory.GetFiles(Path.Combine(folder, "stubs/SqlServer/bin"), "SqlServer.dll", SearchOption.AllDirectories).First()
            Dim start As New ProcessStartInfo("dotnet", """" & dll & """ 0 """ & Data & """ sa:Stand1n")
            start.UseShellExecute = False
            start.RedirectStandardOutput = True
            Server = Process.Start(start)
            mAddress = "SERVER=" & Server.StandardOutput.ReadLine().Split(" "c).Last() & ";UID=sa;PWD=Stand1n;"
        End If
        Return mAddress
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' If Address was never called, there is no process and no data folder to remove.
        If Server IsNot Nothing Then
            Server.Kill()
            ' Waiting with no timeout lets the process fully exit before its data folder is
            ' deleted.
            Server.WaitForExit()
            Server.Dispose()
            Directory.Delete(Data, True)
        End If
    End Sub

End Class
