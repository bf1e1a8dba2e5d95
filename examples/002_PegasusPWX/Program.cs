// Example: plays the command service host's part for the Pegasus.PWX contracts.
// A command exported through MEF with [PWXCommand] is found with its metadata and run
// when a client calls IPWXMessage.RunCommand over net.tcp on 127.0.0.1 (both overloads).
using System;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Linq;
using System.ServiceModel;
using Pegasus.PWX;

/// <summary>
/// The export makes this class one of the commands that composition finds, and the attribute's
/// values are the metadata that RunCommand matches by Name.
/// </summary>
[Export(typeof(IPWXCommand))]
[PWXCommand(Name = "Reverse", Description = "Reverses the payload", ServerRole = StandardServerRole.Self,
    CallerRoles = StandardCallerRole.All, Channel = ChannelType.Fast, Timeout = 30)]
public class ReverseCommand : IPWXCommand
{
    public bool IsAvailable() { return true; }
    public string Execute(CommandPayload payload)
    {
        // A null String1 counts as empty, so only the id suffix comes back; "hello" becomes
        // "olleh".
        var chars = (payload.String1 ?? "").ToCharArray();
        Array.Reverse(chars);
        return new string(chars) + " (command id " + payload.CommandId + ")";
    }
}

/// <summary>
/// ServiceHost can be built from an existing object only in single instance mode, and Main hosts
/// the object that it composed.
/// </summary>
[ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
public class MessageService : IPWXMessage
{
    /// <summary>
    /// ImportMany collects every matching export in the catalog, and Lazy creates a command only
    /// when its Value is first read.
    /// </summary>
    [ImportMany]
    public Lazy<IPWXCommand, IPWXCommandData>[] Commands { get; set; }

    public string RunCommand(string command, string sender, string payload)
    {
        // The text overload wraps the string in a CommandPayload and then takes the same lookup
        // path.
        return RunCommand(command, sender, new CommandPayload(payload));
    }

    public string RunCommand(string command, string sender, CommandPayload payload)
    {
        // The first command whose Name matches exactly is used. An unknown or unavailable command
        // gets a Skip message instead of an exception.
        var found = Commands.FirstOrDefault(c => c.Metadata.Name == command);
        if (found == null || !found.Value.IsAvailable())
            return ProcessingError.Skip + ": no command " + command;
        Console.WriteLine("host: {0} asked for {1} ({2}, channel {3}) with payload '{4}'",
            sender, command, found.Metadata.Description, found.Metadata.Channel, payload);
        return found.Value.Execute(payload);
    }
}

public static class Program
{
    public static void Main(string[] args)
    {
        string address = "net.tcp://127.0.0.1:" + (args.Length > 0 ? args[0] : "8731") + "/PWX";
        var service = new MessageService();
        // Composition has to come before hosting, because Commands stays null until the parts are
        // composed.
        new CompositionContainer(new AssemblyCatalog(typeof(Program).Assembly)).ComposeParts(service);
        foreach (var c in service.Commands)
            Console.WriteLine("found command {0}: {1}, caller roles {2}", c.Metadata.Name, c.Metadata.Description, c.Metadata.CallerRoles);

        // Host and client share this binding object, so their settings match.
        var binding = new NetTcpBinding(SecurityMode.None);
        var host = new ServiceHost(service);
        host.AddServiceEndpoint(typeof(IPWXMessage), binding, address);
        host.Open();
        try
        {
            var factory = new ChannelFactory<IPWXMessage>(binding, new EndpointAddress(address));
            IPWXMessage client = factory.CreateChannel();
            // The client reaches the service in the same process through the TCP endpoint, once
            // with each overload and once with an unknown name.
            Console.WriteLine("RunCommandSimple:   " + client.RunCommand("Reverse", "example", "hello"));
            Console.WriteLine("RunCommandAdvanced: " + client.RunCommand("Reverse", "example", new CommandPayload(42, "world", new byte[] { 1 })));
            Console.WriteLine("unknown command:    " + client.RunCommand("Missing", "example", "x"));
            ((IClientChannel)client).Close();
            factory.Close();
        }
        finally
        {
            // The host is closed even when a client call throws.
            host.Close();
        }
    }
}
