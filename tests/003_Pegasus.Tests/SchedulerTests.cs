/*
 * Runs the Command, Messaging and Tasks client classes against a real scheduler server process on
 * a loopback port. SchedulerFixture is created once and shared by every test in SchedulerTests
 * through IClassFixture. It seeds a data folder with batch lines, points the Mono registry at a
 * private folder, starts the server and writes the server's net.tcp address to the "Client Target"
 * setting. The server's standard output is gathered into one log, and tests poll it with
 * WaitForLog to check what the server received. Tests that change Client Target or move the data
 * folder put them back in finally blocks, because later tests read the same setting and folder.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Microsoft.Win32;
using Pegasus.SchedulerInterface;
using Xunit;

/// <summary>
/// Starts the scheduler service stand-in on 127.0.0.1 with a seeded data folder, and points
/// "Client Target" at it in a registry of its own.
/// </summary>
public sealed class SchedulerFixture : IDisposable
{
    /// <summary>
    /// A new folder under the temp path for each fixture instance. Dispose deletes it recursively,
    /// along with the data, the registry and any tool files the tests write there.
    /// </summary>
    public readonly string Root = Path.Combine(Path.GetTempPath(), "pegasus003-" + Guid.NewGuid().ToString("N"));
    public string DataFolder => Path.Combine(Root, "data");
    public readonly string Target;
    /// <summary>
    /// Every process started by StartServer, including extra servers that tests start, so that
    /// Dispose can kill all of them.
    /// </summary>
    readonly List<Process> servers = new List<Process>();
    /// <summary>
    /// Written by the output handler on another thread and read by WaitForLog. Both take a lock on
    /// this object.
    /// </summary>
    readonly StringBuilder log = new StringBuilder();

    public SchedulerFixture()
    {
        Directory.CreateDirectory(DataFolder);
        // Each line holds a batch number, an item id, a status letter and a detail. The tests
        // expect batch 1 to count as F=2,S=1 and batch 2 to hold one F item, PAY001.
        File.WriteAllLines(Path.Combine(DataFolder, "batches.txt"), new[] { "1,INV001,S,Sent", "1,INV002,F,Timeout", "1,INV003,F,Rejected", "2,PAY001,F,Timeout" });
        // Mono reads its registry from this folder, so SetSetting writes under Root rather than to
        // a machine-wide store. The variable has to be set before the first SetSetting call.
        Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
        Target = StartServer("2.20.00");
        SetSetting("Client Target", Target);
    }

    public string StartServer(string version)
    {
        // Port 0 lets the OS choose a free port. The listener is stopped at once so that the
        // server can bind the same number.
        var listener = new TcpListener(IPAddress.Loopback, 0);
        listener.Start();
        int port = ((IPEndPoint)listener.LocalEndpoint).Port;
        listener.Stop();
        var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SchedulerServer.exe");
        // The server is given three arguments: the port, the version string that GetVersion later
        // reports, and the data folder.
        var start = new ProcessStartInfo("mono", $"\"{exe}\" {port} {version} \"{DataFolder}\"") { UseShellExecute = false, RedirectStandardOutput = true };
        // Mono's net.tcp host holds a pool thread per open session and grows its pool slowly on a
        // busy machine: let it start threads at once.
        start.EnvironmentVariables["MONO_THREADS_PER_CPU"] = "50";
        var server = Process.Start(start);
        servers.Add(server);
        // e.Data is null when the stream ends, and AppendLine(null) only adds a newline.
        server.OutputDataReceived += (sender, e) => { lock (log) log.AppendLine(e.Data); };
        server.BeginOutputReadLine();
        // Startup blocks until the server logs its listening line, so no test connects before the
        // port is open.
        Assert.True(WaitForLog("listening on net.tcp://127.0.0.1:" + port), "the stand-in did not start");
        return "net.tcp://127.0.0.1:" + port + "/Scheduler";
    }

    public bool WaitForLog(string text)
    {
        // Polls 150 times and sleeps 200 ms after each miss, which is about 30 seconds in all. The
        // log accumulates across tests, so text that an earlier test produced also matches.
        for (int i = 0; i < 150; i++, Thread.Sleep(200))
            lock (log)
                if (log.ToString().Contains(text))
                    return true;
        return false;
    }

    /// <summary>
    /// Registry.SetValue creates the key if it is missing. The tests change Client Target and
    /// ToolsPath through this method.
    /// </summary>
    public void SetSetting(string name, string value) => Registry.SetValue(@"HKEY_LOCAL_MACHINE\SOFTWARE\Pegasus\Scheduler", name, value);

    public void Dispose()
    {
        foreach (var server in servers)
            server.Kill();
        Directory.Delete(Root, true);
    }
}

public class SchedulerTests : IClassFixture<SchedulerFixture>
{
    readonly SchedulerFixture fixture;

    public SchedulerTests(SchedulerFixture fixture) => this.fixture = fixture;

    [Fact]
    public void Send_RunsANamedCommandWithItsParameters()
    {
        var command = new Command();
        command.AddNamedParam("Company", "Z");
        Assert.True(command.Send("Reports.MtdVat.Print"));
        Assert.True(command.Success());
        // The one parameter counted here is Company.
        Assert.Equal("Reports.MtdVat.Print run with 1 parameters.", command.MessageText());
    }

    [Fact]
    public void Send_AddsTheSevenAFHParametersForAuthenticationAndMtdVat_ReplacingThemOnASecondSend()
    {
        foreach (var name in new[] { "MtdVat.Submit", "Authentication.Login" })
        {
            var command = new Command();
            command.AddNamedParam("Company", "Z");
            // The same Command sends twice. A count of 8 (Company plus seven added parameters)
            // rather than 15 shows that the second Send replaces the added parameters instead of
            // appending them again.
            Assert.True(command.Send(name), command.MessageText());
            Assert.True(command.Send(name));
            Assert.Equal(name + " run with 8 parameters.", command.MessageText());
        }
        // Only the start of the user-agent value is checked, because the rest depends on the
        // machine.
        Assert.True(fixture.WaitForLog("Override.AFH.Gov-Client-User-Agent = os-family=Windows&os-version=Microsoft%20Windows&device-manufacturer="));
    }

    [Fact]
    public void Send_ClosesItsSession()
    {
        Assert.True(new Command().Send("Reports.Close"));
        Assert.True(fixture.WaitForLog("Session of Reports.Close closed"), "the stand-in saw no end of the session");
    }

    [Fact]
    public void NotConfiguredService_FailsCommandsAndGivesError3()
    {
        // Moving the data folder away makes the service report itself as not configured. The
        // finally block moves it back for the tests that follow.
        Directory.Move(fixture.DataFolder, fixture.DataFolder + ".off");
        try
        {
            var command = new Command();
            Assert.False(command.Send("Reports.Print"));
            Assert.Equal("The scheduler is not configured.", command.MessageText());
            var messaging = new Messaging();
            Assert.False(messaging.IsConfigured());
            Assert.Equal(3, messaging.LastErrorNumber);
        }
        finally { Directory.Move(fixture.DataFolder + ".off", fixture.DataFolder); }
    }

    [Fact]
    public void Messaging_ConnectsToTheServiceAndReadsIt()
    {
        var messaging = new Messaging();
        Assert.True(messaging.Connect());
        Assert.Equal("2.20.00", messaging.GetVersion());
        Assert.True(messaging.IsConfigured());
        Assert.NotNull(messaging.NewMessage("<message/>"));
        Assert.Equal(0, messaging.LastErrorNumber);
    }

    [Fact]
    public void ConvertFile_WritesTheOutput()
    {
        var input = Path.Combine(fixture.Root, "in.txt");
        File.WriteAllText(input, "Total 5");
        Assert.True(new Messaging().ConvertFile(input, input + ".out"));
        Assert.Equal("Total 5", File.ReadAllText(input + ".out"));
    }

    [Fact]
    public void BatchCalls_ReadTheBatches()
    {
        var messaging = new Messaging();
        Assert.Equal("F=2,S=1", messaging.GetBatchStatusCounts(1));
        Assert.Equal("INV002,INV003", messaging.GetBatchItems(1, "F"));
        Assert.Equal("F,Timeout", messaging.GetItemDetails(1, "INV002"));
        Assert.Equal(0, messaging.LastErrorNumber);
    }

    [Fact]
    public void ResendMessages_SetsItemsBackToReady()
    {
        var messaging = new Messaging();
        // The argument is batch:item, and "1" is the count of items resent. The item is then read
        // back under status R.
        Assert.Equal("1", messaging.ResendMessages("2:PAY001"));
        Assert.Equal("PAY001", messaging.GetBatchItems(2, "R"));
    }

    [Fact]
    public void MessagingFailures_GiveTheirErrorNumbers()
    {
        var messaging = new Messaging();
        // A missing input file gives 2002. Each later failing call returns its own text starting
        // with "*" and leaves its own number, 2003 to 2006.
        Assert.False(messaging.ConvertFile(Path.Combine(fixture.Root, "none.txt"), Path.Combine(fixture.Root, "none.out")));
        Assert.Equal(2002, messaging.LastErrorNumber);
        Assert.Equal("*Error while getting batch status counts", messaging.GetBatchStatusCounts(9));
        Assert.Equal(2003, messaging.LastErrorNumber);
        Assert.Equal("Unknown batch 9.", messaging.LastErrorText);
        Assert.Equal("*Error while getting batch items", messaging.GetBatchItems(9, "F"));
        Assert.Equal(2004, messaging.LastErrorNumber);
        Assert.Equal("*Error while getting item details", messaging.GetItemDetails(1, "NONE"));
        Assert.Equal(2005, messaging.LastErrorNumber);
        Assert.Equal("*Error while resending messages", messaging.ResendMessages("9:INV001"));
        Assert.Equal(2006, messaging.LastErrorNumber);
    }

    [Fact]
    public void EmptyClientTarget_GivesNoDefinedTargetServer()
    {
        // With an empty target, GetVersion fails with error 2 and returns "", and no connection is
        // attempted.
        fixture.SetSetting("Client Target", "");
        try
        {
            var messaging = new Messaging();
            Assert.Equal("", messaging.GetVersion());
            Assert.Equal(2, messaging.LastErrorNumber);
            Assert.Equal("No defined target server to connect to", messaging.LastErrorText);
        }
        finally { fixture.SetSetting("Client Target", fixture.Target); }
    }

    [Fact]
    public void Tasks_ConnectsAndMakesANewTask()
    {
        var tasks = new Tasks();
        Assert.True(tasks.Connect("SQL3", "MANAGER"));
        Assert.NotNull(tasks.NewTask());
        Assert.Equal(0, tasks.LastErrorNumber);
    }

    [Fact]
    public void TasksFailures_GiveTheirErrorNumbers_SeenThroughEveryInstance()
    {
        var tasks = new Tasks();
        // NewTask before any Connect gives 1001.
        Assert.Null(tasks.NewTask());
        Assert.Equal(1001, tasks.LastErrorNumber);
        Assert.False(tasks.Connect("VFP", "X"));
        // The number is read from a new Messaging instance, which shows that the last error is
        // shared across instances and classes.
        Assert.Equal(1002, new Messaging().LastErrorNumber);
        Assert.False(tasks.Connect("VFP3", ""));
        Assert.Equal(1003, new Tasks().LastErrorNumber);

        // The second server reports the older version 2.10.00. Messaging still connects to it, but
        // Tasks.Connect then fails with 1005. This server keeps running until Dispose.
        fixture.SetSetting("Client Target", fixture.StartServer("2.10.00"));
        try
        {
            Assert.True(new Messaging().Connect());
            Assert.False(tasks.Connect("VFP3", "MANAGER"));
            Assert.Equal(1005, tasks.LastErrorNumber);
        }
        finally { fixture.SetSetting("Client Target", fixture.Target); }
    }

    [Fact]
    public void IsEditorAvailable_NeedsTheEditorAtRelease143_AndLeavesThePreviousError()
    {
        var tools = Directory.CreateDirectory(Path.Combine(fixture.Root, "tools")).FullName;
        var pegrel = Path.Combine(tools, "Pegrel.txt");
        fixture.SetSetting("ToolsPath", tools);
        // The release file gives VERNO 1.43.00, which is the version the test requires.
        // ScheduleEditor.exe does not exist yet, so the first check is false.
        File.WriteAllText(pegrel, "[ReleaseInformation]\r\nRELNO=2\r\nVERNO=1.43.00\r\n");
        var tasks = new Tasks();
        Assert.False(tasks.IsEditorAvailable());
        File.WriteAllText(Path.Combine(tools, "ScheduleEditor.exe"), "");
        Assert.True(tasks.IsEditorAvailable());

        File.WriteAllText(pegrel, "[ReleaseInformation]\r\nVERNO=1.42.99\r\n");
        // This Connect fails with 1002. The IsEditorAvailable call that follows returns false for
        // VERNO 1.42.99 and leaves that number in place.
        tasks.Connect("VFP", "X");
        Assert.False(tasks.IsEditorAvailable());
        Assert.Equal(1002, tasks.LastErrorNumber);
    }
}
