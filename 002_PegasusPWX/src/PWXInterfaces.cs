/*
 * Defines the shared contracts for PWX commands, applications and entity models. A WCF service
 * contract accepts a command name, a sender, and either a plain string or a serializable
 * CommandPayload. Plug-in interfaces cover applications, commands, timed commands and entity
 * models. Each has a MEF metadata attribute whose properties mirror a matching *Data interface,
 * the shape MEF uses to surface export metadata as a typed view. Failures are raised through three
 * serializable exception types, and log entries use a fixed set of LoggingCategory instances.
 * Statuses and roles travel as short string constants grouped in const-only structs.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Composition;
using System.Diagnostics;
using System.Runtime.Serialization;
using System.ServiceModel;

namespace Pegasus.PWX
{
    /// <summary>
    /// Carries a command's data across the WCF boundary; DataContractSerializer writes the three
    /// private fields rather than the properties.
    /// </summary>
    [DataContract]
    public sealed class CommandPayload
    {
        /// <summary>
        /// Because DataMember sits on the fields, the wire names are the field names
        /// (stringPayload1, byteArray1, commandId), so renaming a field changes the contract seen
        /// by callers.
        /// </summary>
        [DataMember]
        private string stringPayload1;
        [DataMember]
        private byte[] byteArray1;
        /// <summary>
        /// Starts at -1 so that payloads built with either of the first two constructors carry no
        /// id; only the three-argument constructor stores a real one.
        /// </summary>
        [DataMember]
        private int commandId = -1;

        public string String1 { get { return stringPayload1; } set { stringPayload1 = value; } }
        public byte[] ByteArray1 { get { return byteArray1; } set { byteArray1 = value; } }
        public int CommandId { get { return commandId; } set { commandId = value; } }

        public CommandPayload(string string1value)
        {
            stringPayload1 = string1value;
        }

        public CommandPayload(string string1value, byte[] byteArray1value)
        {
            stringPayload1 = string1value;
            byteArray1 = byteArray1value;
        }

        /// <summary>
        /// The queueMessageId argument is what ends up in CommandId; the name of the parameter and
        /// the property differ but hold the same value.
        /// </summary>
        public CommandPayload(int queueMessageId, string string1value, byte[] byteArray1value)
        {
            commandId = queueMessageId;
            stringPayload1 = string1value;
            byteArray1 = byteArray1value;
        }

        /// <summary>
        /// Returns only the string part, ignoring the byte array and id; it is null if the payload
        /// was built with a null string.
        /// </summary>
        public override string ToString()
        {
            return stringPayload1;
        }
    }

    /// <summary>
    /// Thrown when an entity change fails and records which entity type and key string were
    /// involved; the first two constructors leave EntityType and Keys null.
    /// </summary>
    [Serializable]
    public class PWXEntityModifyException : Exception
    {
        public PWXEntityModifyException() { }

        public PWXEntityModifyException(string message)
            : base(message) { }

        public PWXEntityModifyException(string message, string entityType, string keys)
            : base(message)
        {
            EntityType = entityType;
            Keys = keys;
        }

        public PWXEntityModifyException(string message, string entityType, string keys, Exception inner)
            : base(message, inner)
        {
            EntityType = entityType;
            Keys = keys;
        }

        /// <summary>
        /// Private setters mean these values can only be supplied through the constructors.
        /// </summary>
        public string EntityType { get; private set; }
        public string Keys { get; private set; }

        protected PWXEntityModifyException(SerializationInfo info, StreamingContext context)
            : base(info, context) { }
    }

    /// <summary>
    /// General-purpose PWX exception with no extra fields; only the message and an optional inner
    /// exception are kept.
    /// </summary>
    [Serializable]
    public class PWXException : Exception
    {
        public PWXException() { }

        public PWXException(string message)
            : base(message) { }

        public PWXException(string message, Exception inner)
            : base(message, inner) { }

        protected PWXException(SerializationInfo info, StreamingContext context)
            : base(info, context) { }
    }

    /// <summary>
    /// Records the property name and value as strings, the same pair that IPWXEntity.PropertySet
    /// and IPWXRequestEntity.PropertySet take, so a failed set can be reported with both.
    /// </summary>
    [Serializable]
    public class PWXPropertySetException : Exception
    {
        public PWXPropertySetException() { }

        public PWXPropertySetException(string message)
            : base(message) { }

        public PWXPropertySetException(string message, string property, string value)
            : base(message)
        {
            Property = property;
            Value = value;
        }

        public PWXPropertySetException(string message, string property, string value, Exception inner)
            : base(message, inner)
        {
            Property = property;
            Value = value;
        }

        public string Property { get; private set; }
        public string Value { get; private set; }

        protected PWXPropertySetException(SerializationInfo info, StreamingContext context)
            : base(info, context) { }
    }

    /// <summary>
    /// MetadataAttribute makes MEF expose these public properties as export metadata. Implementing
    /// IPWXEntityModelProviderData keeps the property names aligned with the metadata view, so a
    /// rename in one must be made in the other.
    /// </summary>
    [MetadataAttribute, AttributeUsage(AttributeTargets.Class)]
    public class PWXEntityModelProviderAttribute : Attribute, IPWXEntityModelProviderData
    {
        public string Name { get; set; }
        public string Description { get; set; }
    }

    /// <summary>
    /// Export metadata for an application part, shaped by IPWXApplicationData; the role definitions
    /// are plain strings with no format checked here.
    /// </summary>
    [MetadataAttribute, AttributeUsage(AttributeTargets.Class)]
    public class PWXApplicationAttribute : Attribute, IPWXApplicationData
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public string Author { get; set; }
        public string DefineUserRoles { get; set; }
        public string DefineServerRoles { get; set; }
    }

    /// <summary>
    /// Export metadata for a command part, shaped by IPWXCommandData. Properties left unset in the
    /// attribute keep their type defaults: Channel becomes ChannelType.Fast, because it is the
    /// first enum member with value 0, Timeout becomes 0 and AllowWhenNotActivated becomes false.
    /// </summary>
    [MetadataAttribute, AttributeUsage(AttributeTargets.Class)]
    public class PWXCommandAttribute : Attribute, IPWXCommandData
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public string ServerRole { get; set; }
        public string CallerRoles { get; set; }
        public string DomainGroup { get; set; }
        public ChannelType Channel { get; set; }
        public int Timeout { get; set; }
        public bool AllowWhenNotActivated { get; set; }
    }

    /// <summary>
    /// Export metadata for a timed command, shaped by IPWXTimedCommandData; an unset Schedule is 0
    /// and both flags default to false.
    /// </summary>
    [MetadataAttribute, AttributeUsage(AttributeTargets.Class)]
    public class PWXTimedCommandAttribute : Attribute, IPWXTimedCommandData
    {
        public string Name { get; set; }
        public string Description { get; set; }
        public string ServerRole { get; set; }
        public int Schedule { get; set; }
        public bool AllowWhenNotActivated { get; set; }
        public bool LogFailsOnly { get; set; }
    }

    /// <summary>
    /// Closed set of log categories: the constructor is private, so the static fields below are the
    /// only instances. Compare them by reference, use ToString for the text and Level for the event
    /// log severity.
    /// </summary>
    public sealed class LoggingCategory
    {
        private readonly int value;
        private readonly string name;
        private readonly EventLogEntryType level;

        private LoggingCategory(int value, string name, EventLogEntryType level)
        {
            this.value = value;
            this.name = name;
            this.level = level;
        }

        public override string ToString()
        {
            return name;
        }

        // Errors
        public EventLogEntryType Level { get { return level; } }
        /// <summary>
        /// The numeric codes are grouped loosely by hundreds, but severity is set per instance. For
        /// example 1200 and 1201 sit among the information codes yet are Error, and 2999 sits among
        /// the warnings yet is Information. Code that needs severity must read Level, not infer it
        /// from the number.
        /// </summary>
        public static readonly LoggingCategory RunCommandError = new LoggingCategory(10, "Error while running Command", EventLogEntryType.Error);
        public static readonly LoggingCategory ServiceConfigMissingError = new LoggingCategory(20, "ServiceConfig.xml could not be found", EventLogEntryType.Error);
        public static readonly LoggingCategory ServiceConfigFaultyError = new LoggingCategory(30, "Error while processing ServiceConfig.xml", EventLogEntryType.Error);
        public static readonly LoggingCategory StorageMigrationError = new LoggingCategory(40, "Error while updating Storage database", EventLogEntryType.Error);

        // Information
        public static readonly LoggingCategory ApplicationLoad = new LoggingCategory(1000, "Application Loaded", EventLogEntryType.Information);
        public static readonly LoggingCategory CommandLoad = new LoggingCategory(1100, "Commands Loaded", EventLogEntryType.Information);
        public static readonly LoggingCategory TimedCommandLoad = new LoggingCategory(1150, "Timed Commands Loaded", EventLogEntryType.Information);
        public static readonly LoggingCategory MEFReflectionTypeLoadError = new LoggingCategory(1200, "Unable to load from DLL (Incorrect MEF Export)", EventLogEntryType.Error);
        public static readonly LoggingCategory MEFBadImageFormatError = new LoggingCategory(1201, "Unable to load from DLL (Not a valid .NET assembly)", EventLogEntryType.Error);

        // Warnings
        public static readonly LoggingCategory Opera3DataUnavailableWarning = new LoggingCategory(2000, "Unable to read data from Opera 3", EventLogEntryType.Warning);
        public static readonly LoggingCategory VFP3NoCompaniesWarning = new LoggingCategory(2100, "No Opera 3 companies have been subscribed to PWX", EventLogEntryType.Warning);
        public static readonly LoggingCategory SQL3NoCompaniesWarning = new LoggingCategory(2200, "No Opera 3 SQL companies have been subscribed to PWX", EventLogEntryType.Warning);
        public static readonly LoggingCategory Opera3AttachmentUnavailableWarning = new LoggingCategory(2300, "Unable to load file attachment", EventLogEntryType.Warning);
        public static readonly LoggingCategory Opera3AttachmentTooLargeWarning = new LoggingCategory(2310, "File attachment is too large", EventLogEntryType.Warning);

        /// <summary>
        /// Declaration order has no effect; 2999 is listed before 2500 and each field is still a
        /// separate instance.
        /// </summary>
        public static readonly LoggingCategory Opera3ExtractionInformation = new LoggingCategory(2999, "Information", EventLogEntryType.Information);
        public static readonly LoggingCategory Opera3AuditDLLWarning = new LoggingCategory(2500, "Problem with Audit DLL", EventLogEntryType.Warning);
    }

    /// <summary>
    /// Single-letter change request codes; each letter must stay unique within this struct. Since R
    /// is Ready, Rejected uses J and Deleted uses X.
    /// </summary>
    public struct ChangeRequestStatuses
    {
        public const string Ready = "R";               // ready to start 
        public const string Accepted = "A";            // active at last check (no guarantee of state once user acts or script runs), generateXML has been run
        public const string Rejected = "J";            // rejected, either by user or script
        public const string Deleted = "X";             // deleted/cleared without acceptance or rejection
        public const string InUse = "I";               // a person or script is processing this
        public const string Failed = "F";              // script or person processing has failed
        public const string Leaver = "L";              // employee has left
        public const string Deceased = "D";            // employee has died
    }

    /// <summary>
    /// Fast is value 0, so it is what a command gets when its attribute does not set Channel.
    /// </summary>
    public enum ChannelType
    {
        Fast,
        FastLogFailsOnly,
        FastNoLogging,
        Slow
    }

    public struct DatabasePurpose
    {
        public const string Storage ="Storage";     // For loading from Storage Server
        public const string WebConfig = "WebConfig";   // For WCF service Web.Config file
        public const string Sync = "Sync";          // For Sync process to keep this database up-to-date
    }

    /// <summary>
    /// Uses the same A, P and F letters as QueueStatus for active, passed and failed.
    /// </summary>
    public struct DirectStatus
    {
        public const string Active = "A";
        public const string Passed = "P";
        public const string Failed = "F";
    }

    public struct EntityModelType
    {
        public const string Complete = "Complete";
    }

    /// <summary>
    /// Application entry points; both methods return their result as a string rather than throwing
    /// or returning a structured type.
    /// </summary>
    public interface IPWXApplication
    {
        string CheckIfAvailable(string serverRole, string payload);
        string Init(string payload);
    }

    public interface IPWXApplicationData
    {
        string Name { get; }
        string Description { get; }
        string Author { get; }
        string DefineUserRoles { get; }
        string DefineServerRoles { get; }
    }

    /// <summary>
    /// A command reports whether it can run through IsAvailable and returns its result as a string
    /// from Execute, taking the same CommandPayload type that the WCF contract receives.
    /// </summary>
    public interface IPWXCommand
    {
        bool IsAvailable();
        string Execute(CommandPayload payload);
    }

    public interface IPWXCommandData
    {
        string Name { get; }
        string Description { get; }
        string ServerRole { get; }
        string CallerRoles { get; }
        string DomainGroup { get; }
        ChannelType Channel { get; }
        int Timeout { get; }
        bool AllowWhenNotActivated { get; }
    }

    public interface IPWXEntity
    {
        void PropertySet(string property, string value);
        string PropertyGet(string property);
    }

    /// <summary>
    /// Entity model contract: Connect takes server, database and security strings, and most other
    /// operations take or return strings. Entities are addressed by a type name plus a single keys
    /// string.
    /// </summary>
    public interface IPWXEntityModel
    {
        void Connect(string serverName, string databaseName, string security);
        IPWXEntity GetEntity(string entityType, string keys, bool forReadOnly);
        bool UpdateEntityFromXML(string entityType, string keys, System.Xml.XmlNode itemNode); // For loading entities from Storage Server
        bool DeleteEntity(string entityType, string keys); // For loading entities from Storage Server
        void UpdateDatabase();
        void SetBulkMode(bool bulkModeOn);
        void PurgeExcludedData(List<string> toPurge, List<string> toKeep); // For pruning the PWXModel Sync database
        string GetChangeRequestsAsXML(string keys);
        string SetChangeRequestStatuses(string statuses);
        string ResetChangeRequestStatuses(string keys);
        string GetChangeRequestsSummary(string keys);
        string HasChangeRequests(string keys);
        string UpdateAttachment(string keys, string mimeType, string extension, byte[] contents);
        string AddMessageBatch(string service, string origin, string senderAddress, string senderDisplay, string transport, string messageProfile);
        /// <summary>
        /// Two AddMessageItem overloads: this one takes a holdUntil time, while the next records an
        /// already-sent item with its sentAt time and status text.
        /// </summary>
        string AddMessageItem(string recipientAddresses, int recipientCount, string subject, string body, DateTime holdUntil);
        string AddMessageItem(string recipientAddresses, int recipientCount, string subject, string body, DateTime sentAt, string status, string statusText, string statusSummary);
        string UpdateMessageItem(int itemID, DateTime sentAt, string status, string statusText, string statusSummary);
        string UpdateMessageBatch(int batchID);
        string CancelMessageBatch(int batchID);
        string ResendMessageBatch(int batchID, bool includeSent, bool includeCancelled);
        string PurgeMessages(string transport, DateTime cutoffDate);
        List<string> GetWorkflowMessages(int maxCount);
        string UpdateWorkflowMessage(int messageID, string status, string statusText);
        string RetryWorkflowMessage(int messageID);
        string PurgeWorkflowMessages(DateTime cutoffDate);
        string AddWorkflowMessage(string command, string payload);
        string OperaProgressTimesheet(int sectionId, DateTime cutoff, string actionForFirstPart, string userName, string reason);
    }

    public interface IPWXEntityModelProvider
    {
        /// <summary>
        /// Provider for an entity model: GetModel returns an IPWXEntityModel, and MakeDatabase
        /// takes SQL server, database and security strings and returns a string result.
        /// </summary>
        IPWXEntityModel GetModel();
        string MakeDatabase(string sqlServer, string sqlDatabase, string security);
    }

    public interface IPWXEntityModelProviderData
    {
        string Name { get; }
        string Description { get; }
    }

    /// <summary>
    /// WCF does not allow two operations with the same name, so each RunCommand overload is given
    /// its own wire name through OperationContract Name.
    /// </summary>
    [ServiceContract]
    public interface IPWXMessage
    {
        [OperationContract(Name = "RunCommandSimple")]
        string RunCommand(string command, string sender, string payload);

        /// <summary>
        /// Operations using this overload serialize CommandPayload through its DataContract, so its
        /// DataMember fields form part of this service's contract.
        /// </summary>
        [OperationContract(Name = "RunCommandAdvanced")]
        string RunCommand(string command, string sender, CommandPayload payload);
    }

    /// <summary>
    /// Request entity contract in which PropertySet and PropertyGet take an extra context object
    /// alongside the property name.
    /// </summary>
    public interface IPWXRequestEntity
    {
        string GetEntityItemTypeName();
        string GetEntityKeyValue();
        int GetEntityCompanyId();
        void SetAllNavigationProperties();
        void SetAllNavigationObjects(object context);
        void PropertySet(string property, string value, object context);
        string PropertyGet(string property, object context);
        string PropertyGetProductValue(string property);
        string PropertyGetFullDescription(string property);
        string GetAuditKeyValue();
        string GetAuditCompanyName();
    }

    /// <summary>
    /// Unlike IPWXCommand, Execute takes no payload. NextSchedule returns a nullable int, so an
    /// implementation may return no value.
    /// </summary>
    public interface IPWXTimedCommand
    {
        bool IsAvailable();
        string Execute();
        int? NextSchedule();
        string PayloadNote();
        string CommandDescription();
    }

    public interface IPWXTimedCommandData
    {
        string Name { get; }
        string Description { get; }
        string ServerRole { get; }
        int Schedule { get; }
        bool AllowWhenNotActivated { get; }
        bool LogFailsOnly { get; }
    }

    /// <summary>
    /// Messaging statuses, where X means Cancelled; the same letter means Deleted in
    /// ChangeRequestStatuses and Aborted in QueueTaskStatus.
    /// </summary>
    public struct MessagingStatus
    {
        public const string Ready = "R";
        public const string Passed = "P";
        public const string Failed = "F";
        public const string Cancelled = "X";
    }

    /// <summary>
    /// Single-letter transport codes: S for SMTP and G for the MSGRAPH transport.
    /// </summary>
    public struct MessagingTransport
    {
        public const string SMTP = "S";
        public const string MSGRAPH = "G";
    }

    public struct OperaVariant
    {
        public const string SQL3 = "SQL3";
        public const string VFP3 = "VFP3";
    }

    /// <summary>
    /// Each marker starts with '*' and is compared as a whole string.
    /// </summary>
    public struct ProcessingError
    {
        public const string Skip = "*Skip";                 // Item should be skipped
        public const string Rethrow = "*Rethrow";           // Exception should be rethrown by code catching it
        public const string Stopping = "*Service is stopping"; // Special error marker for ServiceModule.cs
    }

    /// <summary>
    /// Adds S for Suspended to the shared R, A, P, F set.
    /// </summary>
    public struct QueueStatus
    {
        public const string Ready = "R";
        public const string Active = "A";
        public const string Passed = "P";
        public const string Failed = "F";
        public const string Suspended = "S";
    }

    /// <summary>
    /// Shares R, A, P and F with QueueStatus. The extra W, H and X codes apply only to the task
    /// kinds named in the comment below, so a status must be checked against the struct that owns
    /// its column.
    /// </summary>
    public struct QueueTaskStatus
    {
        // High-level statuses
        public const string Ready = "R";
        public const string Active = "A";
        public const string Passed = "P";
        public const string Failed = "F";
        // Specific statuses allowed only for direct email/SMS messages and other tasks that work with any status
        public const string Warning = "W";
        public const string OnHold = "H";
        public const string Aborted = "X";
    }

    /// <summary>
    /// The Opera3SQL and Opera3VFP values equal OperaVariant.SQL3 and OperaVariant.VFP3 exactly.
    /// </summary>
    public struct ShortServerRole
    {
        // For short PWX DB version name
        public const string Storage = "Storage";
        public const string Sync = "Sync";
        public const string Opera3SQL = "SQL3";
        public const string Opera3VFP = "VFP3";
        public const string Web = "Web";
    }
    
    /// <summary>
    /// Caller role strings; FromQueue's value is "Queue", not "FromQueue", so comparisons must use
    /// the constant rather than the member name.
    /// </summary>
    public struct StandardCallerRole 
    {
        public const string Private = "Private"; // Only PWX System database can send commands to external software
        public const string ClientDLL = "ClientDLL"; // Can be called by external software (Sales.DLL/Other DLLs)
        public const string Config = "Config"; // Process ServiceConfig.xml file and shared Config resources
        public const string All = "All";
        public const string FromQueue = "Queue"; // Can only be called internally via Async Queue_Table entry for processing at a later date
        public const string Relay = "Relay"; // Only accepted as an original caller, never as an actual outgoing one
    }

    /// <summary>
    /// Long display names, some containing spaces. Storage here is "Storage Server" while
    /// ShortServerRole.Storage is "Storage", so values from the two structs cannot be used in place
    /// of each other.
    /// </summary>
    public struct StandardServerRole
    {
        public const string Self = "Self";
        public const string All = "All";
        public const string Direct = "Direct";
        public const string Storage = "Storage Server";
        public const string Sync = "Sync Server";
        public const string Opera3SQL = "Opera 3 Server (SQL)";
        public const string Opera3VFP = "Opera 3 Server";
        public const string Web = "Web Server";
        public const string SalesApp = "Sales App"; // Since Sales.exe shares same 'Called from' roles as service, use another type name within custom roles
    }

    /// <summary>
    /// A single U code covers both updating an existing item and creating a new one.
    /// </summary>
    public struct StorageActions
    {
        public const string UpdateOrCreate = "U";
        public const string Delete = "D";
    }

    /// <summary>
    /// Protocol codes: TCP for NetTCP and NUL for the null transport.
    /// </summary>
    public struct TransportProtocols
    {
        public const string NetTCP = "TCP";
        public const string NullTransport = "NUL";
    }
}
