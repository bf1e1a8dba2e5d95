/*
 * Checks the plugin contracts of Pegasus.PWX by observing behavior rather than reading source.
 * Four small exported classes are loaded into a MEF container, and the test expects each attribute
 * value back through its typed metadata view. Other tests check the WCF service contract's
 * operations, the data-contract form of CommandPayload, LoggingCategory's text and levels, and
 * which exception details survive binary serialization.
 */
using System;
using System.ComponentModel.Composition;
using System.ComponentModel.Composition.Hosting;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Runtime.Serialization;
using System.Runtime.Serialization.Formatters.Binary;
using System.ServiceModel.Description;
using System.Text;
using Pegasus.PWX;
using Xunit;

namespace Pegasus.PWX.Tests
{
    /// <summary>
    /// The attribute values are chosen to differ from likely defaults, so each metadata assertion
    /// below can only pass if the value really flows through.
    /// </summary>
    [Export(typeof(IPWXCommand)), PWXCommand(Name = "Cmd", CallerRoles = StandardCallerRole.FromQueue, Channel = ChannelType.Slow, Timeout = 9, AllowWhenNotActivated = true)]
    public class TestCommand : IPWXCommand
    {
        public bool IsAvailable() { return true; }
        /// <summary>
        /// Relies on CommandPayload's string conversion: a payload built from "x" yields "ran x".
        /// </summary>
        public string Execute(CommandPayload payload) { return "ran " + payload; }
    }

    [Export(typeof(IPWXTimedCommand)), PWXTimedCommand(Name = "Timed", Schedule = 60, LogFailsOnly = true)]
    public class TestTimedCommand : IPWXTimedCommand
    {
        public bool IsAvailable() { return true; }
        public string Execute() { return "timed"; }
        public int? NextSchedule() { return null; }
        public string PayloadNote() { return ""; }
        public string CommandDescription() { return ""; }
    }

    [Export(typeof(IPWXApplication)), PWXApplication(Name = "App", Author = "Me", DefineUserRoles = "U")]
    public class TestApplication : IPWXApplication
    {
        public string CheckIfAvailable(string serverRole, string payload) { return serverRole; }
        public string Init(string payload) { return payload; }
    }

    [Export(typeof(IPWXEntityModelProvider)), PWXEntityModelProvider(Name = "Model", Description = "D")]
    public class TestModelProvider : IPWXEntityModelProvider
    {
        public IPWXEntityModel GetModel() { return null; }
        public string MakeDatabase(string sqlServer, string sqlDatabase, string security) { return sqlDatabase; }
    }

    public class ContractTests
    {
        [Fact]
        public void ServiceContractExposesBothRunCommandOperations()
        {
            // ContractDescription reflects over the service interface itself, so no host or
            // endpoint is needed.
            var contract = ContractDescription.GetContract(typeof(IPWXMessage));
            var simple = contract.Operations.Find("RunCommandSimple");
            var advanced = contract.Operations.Find("RunCommandAdvanced");
            Assert.Equal(2, contract.Operations.Count);
            // Body part index 2 is the third parameter of the request message; only its type
            // differs between the two operations.
            Assert.Equal(typeof(string), simple.Messages[0].Body.Parts[2].Type);
            Assert.Equal(typeof(CommandPayload), advanced.Messages[0].Body.Parts[2].Type);
        }

        [Fact]
        public void MefExportsSurfaceTheirAttributesThroughTheMetadataViews()
        {
            // The catalog holds just these four types, so each Single() below finds exactly one
            // export per contract and throws if a second one appears.
            var container = new CompositionContainer(new TypeCatalog(typeof(TestCommand), typeof(TestTimedCommand), typeof(TestApplication), typeof(TestModelProvider)));

            var command = container.GetExports<IPWXCommand, IPWXCommandData>().Single();
            Assert.Equal("Cmd", command.Metadata.Name);
            // The enum value FromQueue is expected to surface in the metadata view as the string
            // "Queue", not as the enum.
            Assert.Equal("Queue", command.Metadata.CallerRoles);
            Assert.Equal(ChannelType.Slow, command.Metadata.Channel);
            Assert.Equal(9, command.Metadata.Timeout);
            Assert.True(command.Metadata.AllowWhenNotActivated);
            Assert.Equal("ran x", command.Value.Execute(new CommandPayload("x")));

            var timed = container.GetExports<IPWXTimedCommand, IPWXTimedCommandData>().Single();
            Assert.Equal(60, timed.Metadata.Schedule);
            Assert.True(timed.Metadata.LogFailsOnly);

            var app = container.GetExports<IPWXApplication, IPWXApplicationData>().Single();
            Assert.Equal("Me", app.Metadata.Author);
            Assert.Equal("U", app.Metadata.DefineUserRoles);

            var provider = container.GetExports<IPWXEntityModelProvider, IPWXEntityModelProviderData>().Single();
            Assert.Equal("Model", provider.Metadata.Name);
            Assert.Equal("D", provider.Metadata.Description);
        }

        [Fact]
        public void CommandPayloadSerializesItsPrivateFieldsAndPrintsOnlyTheString()
        {
            var serializer = new DataContractSerializer(typeof(CommandPayload));
            var stream = new MemoryStream();
            // The single byte 7 is there to check array serialization: the serializer writes byte
            // arrays as base64, so { 7 } becomes "Bw==".
            serializer.WriteObject(stream, new CommandPayload("text", new byte[] { 7 }));
            string xml = Encoding.UTF8.GetString(stream.ToArray());
            Assert.Contains("<stringPayload1>text</stringPayload1>", xml);
            // No id was given, so the payload is expected to carry -1 as its command id.
            Assert.Contains("<commandId>-1</commandId>", xml);
            Assert.Contains("<byteArray1>Bw==</byteArray1>", xml);

            // WriteObject left the stream at its end; without rewinding, ReadObject would find
            // nothing to read.
            stream.Position = 0;
            var back = (CommandPayload)serializer.ReadObject(stream);
            Assert.Equal(-1, back.CommandId);
            // ToString gives only the string payload, not the bytes or the id.
            Assert.Equal("text", back.ToString());
            Assert.Equal(5, new CommandPayload(5, "s", null).CommandId);
            // A null string payload prints as null, not as an empty string.
            Assert.Null(new CommandPayload(null).ToString());
        }

        [Fact]
        public void LoggingCategoryGivesItsNameAndLevel()
        {
            Assert.Equal("Error while running Command", LoggingCategory.RunCommandError.ToString());
            Assert.Equal(EventLogEntryType.Error, LoggingCategory.MEFBadImageFormatError.Level);
            Assert.Equal(EventLogEntryType.Information, LoggingCategory.Opera3ExtractionInformation.Level);
            Assert.Equal(EventLogEntryType.Warning, LoggingCategory.Opera3AuditDLLWarning.Level);
        }

        /// <summary>
        /// Serializes and deserializes through a BinaryFormatter, rewinding in between, to expose
        /// which fields an exception keeps.
        /// </summary>
        private static T RoundTrip<T>(T exception)
        {
            var formatter = new BinaryFormatter();
            var stream = new MemoryStream();
            formatter.Serialize(stream, exception);
            stream.Position = 0;
            return (T)formatter.Deserialize(stream);
        }

        [Fact]
        public void ExceptionsCarryTheirDetailsAndKeepOnlyTheMessageThroughSerialization()
        {
            var modify = new PWXEntityModifyException("no save", "Customer", "A1", new InvalidOperationException("inner"));
            Assert.Equal("Customer", modify.EntityType);
            Assert.Equal("A1", modify.Keys);
            // After the round trip, the message and inner exception survive, but the entity type
            // and keys come back null, as the assertions below expect.
            var modifyBack = RoundTrip(modify);
            Assert.Equal("no save", modifyBack.Message);
            Assert.Equal("inner", modifyBack.InnerException.Message);
            Assert.Null(modifyBack.EntityType);
            Assert.Null(modifyBack.Keys);

            var set = new PWXPropertySetException("bad", "Name", "x");
            Assert.Equal("Name", set.Property);
            var setBack = RoundTrip(set);
            Assert.Equal("bad", setBack.Message);
            // The property value likewise comes back null after the round trip.
            Assert.Null(setBack.Value);

            Assert.Equal("plain", RoundTrip(new PWXException("plain")).Message);
        }
    }
}
