// Example: plays the COM caller's part (an accounts system or a script) for the scheduler client
// library. The service is found through HKLM\SOFTWARE\Pegasus\Scheduler "Client Target".
//   PegasusExample [batch id]
using System;
using Pegasus.SchedulerInterface;

static class Program
{
    static void Main(string[] args)
    {
        foreach (var name in new[] { "Reports.Print", "MtdVat.SubmitReturn" })
        {
            var command = new Command();
            command.AddNamedParam("Company", "Z");
            command.Send(name);
            Console.WriteLine(name + ": Success=" + command.Success() + " MessageText=" + command.MessageText());
        }

        var messaging = new Messaging();
        Console.WriteLine("Messaging.Connect: " + messaging.Connect() + " " + messaging.LastErrorNumber + " " + messaging.LastErrorText);
        Console.WriteLine("GetVersion: " + messaging.GetVersion());
        Console.WriteLine("GetBatchStatusCounts: " + messaging.GetBatchStatusCounts(args.Length > 0 ? int.Parse(args[0]) : 1) + " " + messaging.LastErrorNumber + " " + messaging.LastErrorText);

        var tasks = new Tasks();
        Console.WriteLine("Tasks.Connect: " + tasks.Connect("SQL3", "MANAGER") + " " + tasks.LastErrorNumber + " " + tasks.LastErrorText);
        Console.WriteLine("NewTask: " + (tasks.NewTask() != null ? "a task" : "none") + " " + tasks.LastErrorNumber + " " + tasks.LastErrorText);
    }
}
