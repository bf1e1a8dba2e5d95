// Stand-in for the scheduler service: a console host of Pegasus.Scheduler.ISchedulerMessage over
// WCF net.tcp (security none) on 127.0.0.1, working from its own data folder.
//   SchedulerServer <port> <version> <data folder>
// Serves net.tcp://127.0.0.1:<port>/Scheduler until it is stopped (Ctrl+C or kill).
// - GetServiceVersion answers the version given; IsConfigured is "True" while the data folder exists.
// - RunCommand logs the command and its parameters here and answers success, or failure when not
//   configured; it logs "Session of <command> closed" when the client closes that session.
// - ConvertFile re-encodes a Windows-1252 text file as UTF-8 (the real conversion is not known).
// - The batch calls read and update <data folder>/batches.txt, one item a line:
//   <batch id>,<reference>,<status letter>,<details>   (R ready, S sent, F failed)
//   ResendMessages takes "<batch id>:<reference>" pairs separated by ";" and sets them back to R.
//   An unknown batch or reference is a fault.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceModel;
using System.ServiceModel.Channels;
using System.ServiceModel.Description;
using System.Text;
using System.Threading;
using Pegasus.Scheduler;

namespace SchedulerServer
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Single, IncludeExceptionDetailInFaults = true)]
    class SchedulerService : ISchedulerMessage
    {
        readonly string version;
        readonly string dataFolder;

        public SchedulerService(string version, string dataFolder)
        {
            this.version = version;
            this.dataFolder = dataFolder;
        }

        string BatchesFile => Path.Combine(dataFolder, "batches.txt");

        public string GetServiceVersion() => version;

        public string IsConfigured() => Directory.Exists(dataFolder).ToString();

        public SimpleMessage RunCommand(string commandName, NamedStringsMessage parameters)
        {
            var items = parameters?.Items ?? new Dictionary<string, string>();
            Console.WriteLine("RunCommand " + commandName);
            // Mono raises Closed on its inner session channel only (its wrapper is looked through by reflection).
            var session = (ICommunicationObject)OperationContext.Current.Channel;
            session = session.GetType().GetField("channel", System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance)?.GetValue(session) as ICommunicationObject ?? session;
            session.Closed += (sender, e) => Console.WriteLine("Session of " + commandName + " closed");
            foreach (var item in items)
                Console.WriteLine("  " + item.Key + " = " + item.Value);

            if (!Directory.Exists(dataFolder))
                return new SimpleMessage { Success = false, MessageText = "The scheduler is not configured." };
            return new SimpleMessage { Success = true, MessageText = commandName + " run with " + items.Count + " parameters." };
        }

        public string ConvertFile(string fileNameIn, string fileNameOut)
        {
            Console.WriteLine("ConvertFile " + fileNameIn + " -> " + fileNameOut);
            if (!File.Exists(fileNameIn))
                return "Input file not found: " + fileNameIn;
            try
            {
                File.WriteAllText(fileNameOut, File.ReadAllText(fileNameIn, Encoding.GetEncoding(1252)), new UTF8Encoding(false));
                return true.ToString();
            }
            catch (Exception e) { return e.Message; }
        }

        class Item
        {
            public int Batch;
            public string Reference, Status, Details;
        }

        List<Item> ReadBatches()
        {
            if (!File.Exists(BatchesFile))
                return new List<Item>();
            return File.ReadAllLines(BatchesFile).Where(l => l.Trim() != string.Empty)
                .Select(l => l.Split(new[] { ',' }, 4))
                .Select(f => new Item { Batch = int.Parse(f[0]), Reference = f[1].Trim(), Status = f[2].Trim(), Details = f.Length > 3 ? f[3] : string.Empty })
                .ToList();
        }

        List<Item> BatchItems(List<Item> all, int batchId)
        {
            var items = all.Where(i => i.Batch == batchId).ToList();
            if (items.Count == 0)
                throw new FaultException("Unknown batch " + batchId + ".");
            return items;
        }

        Item FindItem(List<Item> all, int batchId, string reference)
        {
            return BatchItems(all, batchId).FirstOrDefault(i => i.Reference == reference)
                ?? throw new FaultException("Unknown reference " + reference + " in batch " + batchId + ".");
        }

        public string GetBatchStatusCounts(int batchId)
        {
            return string.Join(",", BatchItems(ReadBatches(), batchId).GroupBy(i => i.Status).OrderBy(g => g.Key)
                .Select(g => g.Key + "=" + g.Count()));
        }

        public string GetBatchItems(int batchId, string statusCode)
        {
            return string.Join(",", BatchItems(ReadBatches(), batchId)
                .Where(i => string.IsNullOrEmpty(statusCode) || i.Status == statusCode).Select(i => i.Reference));
        }

        public string GetItemDetails(int batchId, string reference)
        {
            var item = FindItem(ReadBatches(), batchId, reference);
            return item.Status + "," + item.Details;
        }

        public string ResendMessages(string batchesAndReferences)
        {
            Console.WriteLine("ResendMessages " + batchesAndReferences);
            var all = ReadBatches();
            var chosen = batchesAndReferences.Split(new[] { ';' }, StringSplitOptions.RemoveEmptyEntries)
                .Select(pair => pair.Split(':'))
                .Select(pair => FindItem(all, int.Parse(pair[0]), pair[1].Trim()))
                .ToList();
            foreach (var item in chosen)
                item.Status = "R";
            File.WriteAllLines(BatchesFile, all.Select(i => i.Batch + "," + i.Reference + "," + i.Status + "," + i.Details));
            return chosen.Count.ToString();
        }
    }

    static class Program
    {
        static int Main(string[] args)
        {
            if (args.Length != 3 || !int.TryParse(args[0], out int port))
            {
                Console.Error.WriteLine("usage: SchedulerServer <port> <version> <data folder>");
                return 2;
            }

            var address = "net.tcp://127.0.0.1:" + port + "/Scheduler";
            var host = new ServiceHost(new SchedulerService(args[1], Path.GetFullPath(args[2])));
            host.AddServiceEndpoint(typeof(ISchedulerMessage), new NetTcpBinding(SecurityMode.None), address);
            // Every client channel holds a session here until the client closes it.
            host.Description.Behaviors.Add(new ServiceThrottlingBehavior { MaxConcurrentSessions = 10000, MaxConcurrentCalls = 100 });
            host.Open();
            NudgeAcceptLoop(host.ChannelDispatchers[0].Listener);
            DropClosingChannels(host.ChannelDispatchers[0].Listener);
            Console.WriteLine("Scheduler stand-in " + args[1] + " listening on " + address);
            Thread.Sleep(Timeout.Infinite);
            return 0;
        }

        /// <summary>
        /// Mono's net.tcp listener checks its queue of accepted clients and only then adds the wait
        /// handle its accept loop sleeps on, so a client queued in between is never taken: the loop
        /// sleeps and that client waits for ever. A thread of our own wakes the loop while a client
        /// sits queued (the loop checks the queue again when woken).
        /// </summary>
        static void NudgeAcceptLoop(object listener)
        {
            const System.Reflection.BindingFlags Private = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;
            listener = listener.GetType().GetField("inner_listener", Private)?.GetValue(listener) ?? listener; // the transaction-flow wrapper
            var clients = listener.GetType().GetField("accepted_clients", Private)?.GetValue(listener) as System.Collections.ICollection;
            var handles = listener.GetType().GetField("accept_handles", Private)?.GetValue(listener) as IList<ManualResetEvent>;
            if (clients == null || handles == null)
                return;
            new Thread(() =>
            {
                for (; ; Thread.Sleep(50))
                    if (clients.Count > 0)
                        foreach (var handle in handles.ToArray())
                            handle.Set();
            }) { IsBackground = true }.Start();
        }

        /// <summary>
        /// Before Mono's net.tcp listener hands out a client it asks each channel it has handed out for
        /// its remote end, and it lists a channel until that channel has closed: a channel whose client
        /// has just closed the session has disposed its socket by then, the question throws and the new
        /// client is lost (it waits for ever). The list is swapped for one that lets a channel go as soon
        /// as it starts closing.
        /// </summary>
        static void DropClosingChannels(object listener)
        {
            const System.Reflection.BindingFlags Private = System.Reflection.BindingFlags.NonPublic | System.Reflection.BindingFlags.Instance;
            listener = listener.GetType().GetField("inner_listener", Private)?.GetValue(listener) ?? listener; // the transaction-flow wrapper
            var channels = listener.GetType().GetField("accepted_channels", Private);
            if (channels?.FieldType == typeof(SynchronizedCollection<IDuplexSessionChannel>))
                channels.SetValue(listener, new ChannelsLeftWhenClosing());
        }

        class ChannelsLeftWhenClosing : SynchronizedCollection<IDuplexSessionChannel>
        {
            protected override void InsertItem(int index, IDuplexSessionChannel item)
            {
                base.InsertItem(index, item);
                item.Closing += (sender, e) => Remove(item);
            }
        }
    }
}
