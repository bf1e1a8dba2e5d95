Imports System.IO
Imports System.Reflection
Imports Microsoft.Win32
Imports Xunit
Imports DM_Install.InstallClass

''' <summary>
''' The rules the install stages rest on, called in the installer's own (private) functions.
''' </summary>
<Collection("Registry")>
Public Class InstallerRulesTests
    ''' <summary>
    ''' Tests that use this folder create it and delete it themselves.
    ''' </summary>
    Private ReadOnly ServerPath As String = Path.Combine(Path.GetTempPath(), "DMInstall.Tests." & Guid.NewGuid().ToString("N")) & "/"

    ''' <summary>
    ''' Invokes a private Shared function of Functions by name. Invoke wraps any exception in
    ''' TargetInvocationException, so the inner exception is thrown again, and callers see its own
    ''' type.
    ''' </summary>
    Friend Shared Function Run(Of T)(ByVal name As String, ByVal ParamArray args() As Object) As T
        Try
            Return CType(GetType(Functions).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Static).Invoke(Nothing, args), T)
        Catch ex As TargetInvocationException
            Throw ex.InnerException
        End Try
    End Function

    ''' <summary>
    ''' Encrypt keeps the length, so five characters give five. It changes the text, and Decrypt
    ''' restores characters above 127 such as ä, þ and €.
    ''' </summary>
    <Fact>
    Public Sub EncryptThenDecrypt_GivesTheTextBack_AlsoAbove127()
        For Each Value In {"SERVER=S1;DATABASE=DM;UID=sa;PWD=Pässwörd;", "þý€ ~"}
            Dim Encrypted = InstallerSecurity.Encrypt(Value)

            Assert.NotEqual(Value, Encrypted)
            Assert.Equal(Value.Length, Encrypted.Length)
            Assert.Equal(Value, InstallerSecurity.Decrypt(Encrypted))
        Next
        Assert.Equal("", InstallerSecurity.Decrypt(""))
    End Sub

    ''' <summary>
    ''' A saved archive loads back its two documents in order, with all 256 byte values and UTF-8
    ''' text intact. A plain text file makes Load throw.
    ''' </summary>
    <Fact>
    Public Sub Archive_SavedThenLoaded_GivesTheDocumentsAndPropertiesBack_ANonArchiveFailsTheLoad()
        Directory.CreateDirectory(ServerPath)
        Dim Bytes = Enumerable.Range(0, 256).Select(Function(b) CByte(b)).ToArray()
        Dim Saved As New DocumentSecurity.InformationLoader With {.Filename = ServerPath & "a.SP"}
        Saved.DocumentSecurityInformation.Documents.Properties.Add(New DocumentSecurity.DocumentProperty("Folder_0", "Icons"))
        Saved.AddDocument(Bytes, "one.bin").Properties.Add(New DocumentSecurity.DocumentProperty("NAME", "SWNvbnNcYS5pY28="))
        Saved.AddDocument(Text.Encoding.UTF8.GetBytes("zwei €"), "two.bin")
        Saved.Save()

        Dim Loaded As New DocumentSecurity.InformationLoader With {.Filename = ServerPath & "a.SP"}
        Loaded.Load()

        Dim Docs = Loaded.DocumentSecurityInformation.Documents.Items.Cast(Of DocumentSecurity.File).ToArray()
        Assert.Equal(2, Docs.Length)
        Assert.Equal(Bytes, Docs(0).Data)
        Assert.Equal("zwei €", Text.Encoding.UTF8.GetString(Docs(1).Data))
        ' Save puts the Encryption and Filename properties ahead of the NAME property the caller
        ' added.
        Assert.Equal({"Encryption=Simple", "Filename=one.bin", "NAME=SWNvbnNcYS5pY28="}, Docs(0).Properties.Cast(Of DocumentSecurity.DocumentProperty).Select(Function(p) p.Name & "=" & p.Value))
        Assert.Equal("two.bin", Docs(1).Filename)
        Assert.Equal("", Loaded.DocumentSecurityInformation.FileInformation.Password)
        File.WriteAllText(ServerPath & "b.SP", "not an archive")
        Dim NotAnArchive As New DocumentSecurity.InformationLoader With {.Filename = ServerPath & "b.SP"}
        Assert.ThrowsAny(Of Exception)(Sub() NotAnArchive.Load())
        Directory.Delete(ServerPath, True)
    End Sub

    ''' <summary>
    ''' With no value the state is Clean. The number 9 gives Upgrade, the string "5" gives Fix, and
    ''' "x" gives Clean. Every case returns Success.
    ''' </summary>
    <Fact>
    Public Sub CheckRegistry_TellsCleanUpgradeAndFix_FromTheInstallProgress()
        ' Keys are Object so that both an Integer and a String value are tried. The key "" means
        ' no value is written.
        Dim Cases As New Dictionary(Of Object, InstallState.eInstallState) From {
            {"", InstallState.eInstallState.Clean}, {9, InstallState.eInstallState.Upgrade},
            {"5", InstallState.eInstallState.Fix}, {"x", InstallState.eInstallState.Clean}}
        For Each Entry In Cases
            Registry.LocalMachine.DeleteSubKeyTree(TestRegistry.ServerKey, False)
            If Not Entry.Key.Equals("") Then Registry.LocalMachine.CreateSubKey(TestRegistry.ServerKey).SetValue("Install Progress", Entry.Key)

            Dim Checked = Run(Of InstallState)("Check_Registry", New InstallState With {.ServerPath = Path.GetTempPath()})

            Assert.Equal(Entry.Value, Checked.State)
            Assert.Equal(InstallState.eResult.Success, CType(Checked.Result, InstallState.eResult))
        Next
    End Sub

    ''' <summary>
    ''' A CREATE TABLE becomes a create guarded by sysobjects, plus one ALTER-or-ADD per column. The
    ''' column rewrite drops IDENTITY (1, 1), which leaves two spaces in "int  NOT NULL".
    ''' </summary>
    <Fact>
    Public Sub RewriteStatement_MakesTheGuardedCreateAndOneAddOrAlterPerColumn()
        Dim Statements = Run(Of String())("RewriteStatement", "CREATE TABLE [dbo].[Queue] ( [QueueID] int IDENTITY (1, 1) NOT NULL , [Name] nvarchar (50) NULL )")

        Assert.Equal({
            "IF NOT EXISTS (SELECT name FROM sysobjects WHERE id=object_id(N'[dbo].[Queue]')) EXECUTE sp_executesql N'CREATE TABLE [dbo].[Queue] ( [QueueID] int IDENTITY (1, 1) NOT NULL , [Name] nvarchar (50) NULL )'",
            "IF EXISTS (SELECT name FROM syscolumns WHERE id=object_id(N'[dbo].[Queue]') AND name='QueueID') EXECUTE sp_executesql N'ALTER TABLE [dbo].[Queue] ALTER COLUMN [QueueID] int  NOT NULL' ELSE EXECUTE sp_executesql N'ALTER TABLE [dbo].[Queue] ADD [QueueID] int  NOT NULL'",
            "IF EXISTS (SELECT name FROM syscolumns WHERE id=object_id(N'[dbo].[Queue]') AND name='Name') EXECUTE sp_executesql N'ALTER TABLE [dbo].[Queue] ALTER COLUMN [Name] nvarchar (50) NULL' ELSE EXECUTE sp_executesql N'ALTER TABLE [dbo].[Queue] ADD [Name] nvarchar (50) NULL'"}, Statements)
    End Sub

    ''' <summary>
    ''' DELETE and DROP are refused in any case and after IF. In a PDM install, inserts into Users
    ''' or departments_access and the CURRENT_DEPARTMENT update are refused only in the main script;
    ''' they are accepted in numbered scripts and when InstallType is not PDM. REMOVE FROM is
    ''' accepted.
    ''' </summary>
    <Fact>
    Public Sub ExecuteStatment_BlocksDeletesAlways_AndThePdmOnlyInsertsInTheMainScriptOnly()
        Dim Main As New InstallState With {.InstallType = "PDM", .CurrentScript = "\\S\DM\Scripts\WinDIP_Enterprise.sql"}
        Dim Numbered As New InstallState With {.InstallType = "PDM", .CurrentScript = "\\S\DM\Scripts\PDM1.sql"}
        Dim NotPdm As New InstallState With {.CurrentScript = Main.CurrentScript}
        Dim Pdm = {"INSERT INTO Users (userid) VALUES ('A')", "insert into departments_access VALUES (1)", "UPDATE environment SET envvalue='x' WHERE envvariable='CURRENT_DEPARTMENT'"}

        For Each Blocked In {"DELETE FROM t", "delete  t", "IF 1=1 DROP TABLE t"}
            Assert.False(Run(Of Boolean)("ExecuteStatment", Numbered, Blocked), Blocked)
        Next
        For Each Statement In Pdm
            Assert.False(Run(Of Boolean)("ExecuteStatment", Main, Statement), Statement)
            Assert.True(Run(Of Boolean)("ExecuteStatment", Numbered, Statement), Statement)
            Assert.True(Run(Of Boolean)("ExecuteStatment", NotPdm, Statement), Statement)
        Next
        Assert.True(Run(Of Boolean)("ExecuteStatment", Main, "REMOVE FROM t WHERE k='a'"))
    End Sub

    ''' <summary>
    ''' Parts are matched by the start of their key, ignoring case. "Data Source" and " Server" with
    ''' a leading space are skipped, so "server=S1" wins. The value is everything after the first
    ''' "=", so "Db=1". "User ID" is never read.
    ''' </summary>
    <Fact>
    Public Sub SqlProperties_TakeTheFirstPartWhoseKeyOpensIt_InAnyCase_AndNoLoginUnderIntegratedSecurity()
        Dim State As New InstallState With {.SQLConnection = "Data Source=X; Server=Skipped;server=S1;SERVER=S2;database=Db=1;uid=U;pwd=P;User ID=Other"}

        Assert.Equal("S1", State.SQLServer)
        Assert.Equal("Db=1", State.SQLDatabase)
        Assert.Equal("U", State.SQLUser)
        Assert.Equal("P", State.SQLPassword)
        ' Only "Integrated security=TRUE" written without spaces empties the user and password.
        ' With spaces around "=", the login stays.
        State.SQLConnection = "Server=S1;Integrated security=TRUE;UID=U;PWD=P"
        Assert.Equal("", State.SQLUser)
        Assert.Equal("", State.SQLPassword)
        State.SQLConnection = "Server=S1;Integrated Security = True;UID=U;PWD=P"
        Assert.Equal("U", State.SQLUser)
        Assert.Equal("", New InstallState With {.SQLConnection = "Data Source=S1"}.SQLServer)
    End Sub

    ''' <summary>
    ''' The copy of Missing.dll fails, and its Retry/Cancel box is answered with Cancel. The step
    ''' must fail with "File copy error", log the file name and skip the icon move that comes after
    ''' it.
    ''' </summary>
    <Fact>
    Public Sub UpdateOldFiles_CancelledCopy_FailsTheStepAndSkipsTheRest()
        Directory.CreateDirectory(ServerPath & "Icons/PDM")
        File.WriteAllText(ServerPath & "Icons/PDM/b.ico", "icon")
        Dim State As New InstallState With {.ServerPath = ServerPath, .NetworkServerPath = ServerPath, .FileList = {New [Property]("Name_1", "Missing.dll")}}
        ' Cancel on the Retry/Cancel box the failed copy shows, sent to the box itself: a window of
        ' another test run on the same display may have the focus.
        Dim Answer = Process.Start("xdotool", "search --sync --onlyvisible --name ""File Copy Issue"" key --window %1 Escape")
        Try
            State = Run(Of InstallState)("Update_Old_Files", State)
        Finally
            ' Kills xdotool if no box appeared within five seconds, so it does not outlive the
            ' test.
            If Not Answer.WaitForExit(5000) Then Answer.Kill()
        End Try
        Assert.Equal(InstallState.eResult.Failure, CType(State.Result, InstallState.eResult))
        Assert.StartsWith("File copy error", State.LastError.Message)
        Assert.False(File.Exists(ServerPath & "Icons/b.ico"))
        Assert.Contains("Missing.dll", File.ReadAllText(ServerPath & "Installation Faults.LOG"))
        Directory.Delete(ServerPath, True)
    End Sub
End Class
