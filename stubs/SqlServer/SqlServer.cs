// Stand-in for Microsoft SQL Server, for the parts that reach it through System.Data.SqlClient
// (005_DMInstall, 006_TorteRel, and 004 through stubs/OleDb). It is a small TDS 7.4 server on
// 127.0.0.1 that declines encryption, takes SQL logins only, keeps each database as a SQLite file
// in a data folder (master.sqlite holds the list of databases) and runs the few T-SQL forms those
// parts send (see TSql.cs).
// Usage: SqlServer <port, or 0 for a free one> <dataFolder> [user:password ...]
// Logins come from the command line and from the lines "user:password" of <dataFolder>/logins.txt.
// When it listens it prints one line: "SqlServer ready on 127.0.0.1,<port>". Stop it by killing it.
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Microsoft.Data.Sqlite;

namespace SqlServerStandIn
{
    internal static class Program
    {
        internal static readonly object Gate = new object();
        internal static string DataFolder;
        private static readonly Dictionary<string, string> Logins = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);

        private static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.Error.WriteLine("usage: SqlServer <port|0> <dataFolder> [user:password ...]");
                return 2;
            }
            DataFolder = Path.GetFullPath(args[1]);
            Directory.CreateDirectory(DataFolder);
            var lines = new List<string>(args[2..]);
            string loginFile = Path.Combine(DataFolder, "logins.txt");
            if (File.Exists(loginFile)) lines.AddRange(File.ReadAllLines(loginFile));
            foreach (string line in lines)
            {
                int colon = line.IndexOf(':');
                if (colon > 0) Logins[line.Substring(0, colon).Trim()] = line.Substring(colon + 1);
            }
            if (Logins.Count == 0)
            {
                Console.Error.WriteLine("SqlServer: no logins given (user:password on the command line or in logins.txt)");
                return 2;
            }
            Catalog.Init();

            var listener = new TcpListener(IPAddress.Loopback, int.Parse(args[0]));
            listener.Start();
            Console.WriteLine("SqlServer ready on 127.0.0.1," + ((IPEndPoint)listener.LocalEndpoint).Port);
            Console.Out.Flush();
            while (true)
            {
                TcpClient client = listener.AcceptTcpClient();
                new Thread(() => new Session(client).Run()) { IsBackground = true }.Start();
            }
        }

        internal static bool CheckLogin(string user, string password)
        {
            return Logins.TryGetValue(user, out string known) && known == password;
        }
    }

    /// <summary>The list of databases: master.sqlite's sysdatabases table, one file per database.</summary>
    internal static class Catalog
    {
        internal static string FileOf(string name) => Path.Combine(Program.DataFolder, name.ToLowerInvariant() + ".sqlite");

        internal static SqliteConnection OpenFile(string file)
        {
            var connection = new SqliteConnection(new SqliteConnectionStringBuilder { DataSource = file, Pooling = false }.ToString());
            connection.Open();
            return connection;
        }

        internal static void Init()
        {
            using SqliteConnection master = OpenFile(FileOf("master"));
            Run(master, "CREATE TABLE IF NOT EXISTS sysdatabases (dbid INTEGER PRIMARY KEY, name TEXT COLLATE NOCASE NOT NULL UNIQUE, crdate TEXT)");
            Run(master, "INSERT OR IGNORE INTO sysdatabases (name, crdate) VALUES ('master', datetime('now'))");
            foreach (string file in Directory.GetFiles(Program.DataFolder, "*.sqlite"))
                Run(master, "INSERT OR IGNORE INTO sysdatabases (name, crdate) VALUES (@name, datetime('now'))", Path.GetFileNameWithoutExtension(file));
        }

        /// <summary>The name as the list keeps it, or null when there is no such database.</summary>
        internal static string Find(string name)
        {
            using SqliteConnection master = OpenFile(FileOf("master"));
            using SqliteCommand command = master.CreateCommand();
            command.CommandText = "SELECT name FROM sysdatabases WHERE name = @name";
            command.Parameters.AddWithValue("@name", name);
            return command.ExecuteScalar() as string;
        }

        internal static void Create(string name)
        {
            if (name.Length == 0 || name.Length > 128 || name.IndexOfAny(new[] { '/', '\\', '\0', ':' }) >= 0 || name.StartsWith("."))
                throw new SqlError(102, "Incorrect syntax near '" + name + "'.");
            if (Find(name) != null)
                throw new SqlError(1801, "Database '" + name + "' already exists. Choose a different database name.");
            OpenFile(FileOf(name)).Dispose();
            using SqliteConnection master = OpenFile(FileOf("master"));
            Run(master, "INSERT INTO sysdatabases (name, crdate) VALUES (@name, datetime('now'))", name);
        }

        private static void Run(SqliteConnection connection, string sql, string name = null)
        {
            using SqliteCommand command = connection.CreateCommand();
            command.CommandText = sql;
            if (name != null) command.Parameters.AddWithValue("@name", name);
            command.ExecuteNonQuery();
        }
    }

    /// <summary>An error sent to the client as an ERROR token (number, class and text as SQL Server gives them).</summary>
    internal sealed class SqlError : Exception
    {
        internal readonly int Number;
        internal readonly byte Class;

        internal SqlError(int number, string message, byte errorClass = 16) : base(message)
        {
            Number = number;
            Class = errorClass;
        }
    }

    /// <summary>Builds a TDS token stream.</summary>
    internal sealed class Tokens
    {
        internal static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General_CI_AS
        internal readonly MemoryStream Stream = new MemoryStream();

        internal void Byte(int value) => Stream.WriteByte((byte)value);
        internal void UShort(int value) { Byte(value); Byte(value >> 8); }
        internal void Int(int value) { UShort(value); UShort(value >> 16); }
        internal void Long(long value) { Int((int)value); Int((int)(value >> 32)); }
        internal void Bytes(byte[] value) => Stream.Write(value, 0, value.Length);
        internal void BVarChar(string value) { Byte(value.Length); Bytes(Encoding.Unicode.GetBytes(value)); }
        internal void USVarChar(string value) { UShort(value.Length); Bytes(Encoding.Unicode.GetBytes(value)); }

        internal void EnvChange(int type, string newValue, string oldValue)
        {
            Byte(0xE3);
            UShort(3 + 2 * (newValue.Length + oldValue.Length));
            Byte(type);
            BVarChar(newValue);
            BVarChar(oldValue);
        }

        internal void Done(int token, int status, int command, long rows)
        {
            Byte(token);
            UShort(status);
            UShort(command);
            Long(rows);
        }

        internal void Error(SqlError error)
        {
            string server = "SqlServer";
            Byte(0xAA);
            UShort(4 + 1 + 1 + 2 + 2 * error.Message.Length + 1 + 2 * server.Length + 1 + 4);
            Int(error.Number);
            Byte(1);
            Byte(error.Class);
            USVarChar(error.Message);
            BVarChar(server);
            BVarChar("");
            // The line number here is always 1, and so is the state written above, whereas SQL
            // Server reports the state it raised and the line of the batch that failed.
            Int(1);
        }
    }

    /// <summary>One client connection: reads TDS messages, answers them.</summary>
    internal sealed class Session
    {
        private readonly TcpClient Client;
        private readonly NetworkStream Net;
        private int PacketSize = 4096;
        private byte PacketId;
        private SqliteConnection Db;
        private TSql Sql;

        internal Session(TcpClient client)
        {
            Client = client;
            Net = client.GetStream();
        }

        internal void Run()
        {
            try
            {
                while (true)
                {
                    byte[] message = Read(out int type);
                    if (message == null) break;
                    // Any other message type, such as a transaction manager request, gets an empty
                    // DONE and is otherwise ignored, whereas SQL Server would act on it.
                    if (type == 0x12) PreLogin();
                    else if (type == 0x10) { if (!Login(message)) break; }
                    else if (Sql == null) break;
                    else if (type == 0x01) Batch(message);
                    else if (type == 0x03) Rpc(message);
                    else if (type == 0x06) { var done = new Tokens(); done.Done(0xFD, 0x20, 0, 0); Send(done); }
                    else { var done = new Tokens(); done.Done(0xFD, 0, 0, 0); Send(done); }
                }
            }
            catch (IOException) { }
            catch (Exception e)
            {
                Console.Error.WriteLine("SqlServer: connection dropped: " + e);
            }
            finally
            {
                Db?.Dispose();
                Client.Close();
            }
        }

        /// <summary>Reads packets up to end-of-message and joins their data.</summary>
        private byte[] Read(out int type)
        {
            var message = new MemoryStream();
            byte[] header = new byte[8];
            type = 0;
            while (true)
            {
                if (!ReadFull(header)) return null;
                type = header[0];
                byte[] body = new byte[((header[2] << 8) | header[3]) - 8];
                if (!ReadFull(body)) return null;
                message.Write(body, 0, body.Length);
                if ((header[1] & 1) != 0) return message.ToArray();
            }
        }

        private bool ReadFull(byte[] buffer)
        {
            for (int done = 0; done < buffer.Length;)
            {
                int n = Net.Read(buffer, done, buffer.Length - done);
                if (n <= 0) return false;
                done += n;
            }
            return true;
        }

        /// <summary>Sends a token stream as type 4 (tabular result) packets.</summary>
        private void Send(Tokens tokens)
        {
            byte[] data = tokens.Stream.ToArray();
            // Packets never exceed 4096 bytes, whatever size Login agreed to and reported in its
            // ENVCHANGE, whereas SQL Server fills packets up to the negotiated size: a client that
            // asked for 8000 still gets 4096-byte packets, each carrying 4088 bytes of tokens.
            int chunk = Math.Min(PacketSize, 4096) - 8;
            int offset = 0;
            do
            {
                int n = Math.Min(chunk, data.Length - offset);
                bool last = offset + n == data.Length;
                byte[] packet = new byte[n + 8];
                packet[0] = 0x04;
                packet[1] = (byte)(last ? 1 : 0);
                packet[2] = (byte)((n + 8) >> 8);
                packet[3] = (byte)(n + 8);
                // Header bytes 4 and 5, the SPID, stay zero, whereas SQL Server puts the session's
                // id there.
                packet[6] = ++PacketId;
                Array.Copy(data, offset, packet, 8, n);
                Net.Write(packet, 0, packet.Length);
                offset += n;
            } while (offset < data.Length);
            Net.Flush();
        }

        /// <summary>Answers PRELOGIN: version, encryption not supported (so no TLS follows), no instance, no MARS.</summary>
        private void PreLogin()
        {
            var options = new List<(int Id, byte[] Data)>
            {
                (0, new byte[] { 11, 0, 0x0B, 0xB8, 0, 0 }),
                (1, new byte[] { 2 }),
                (2, new byte[] { 0 }),
                (3, new byte[0]),
                (4, new byte[] { 0 }),
            };
            var tokens = new Tokens();
            int offset = options.Count * 5 + 1;
            foreach (var (id, data) in options)
            {
                tokens.Byte(id);
                tokens.Byte(offset >> 8); tokens.Byte(offset);
                tokens.Byte(data.Length >> 8); tokens.Byte(data.Length);
                offset += data.Length;
            }
            tokens.Byte(0xFF);
            foreach (var (_, data) in options) tokens.Bytes(data);
            Send(tokens);
        }

        private static int UShortAt(byte[] data, int at) => data[at] | (data[at + 1] << 8);

        private static string TextAt(byte[] data, int field) =>
            Encoding.Unicode.GetString(data, UShortAt(data, field), 2 * UShortAt(data, field + 2));

        /// <summary>Answers LOGIN7: checks the SQL login and the database, then opens it.</summary>
        private bool Login(byte[] data)
        {
            string user = TextAt(data, 40);
            byte[] password = new byte[2 * UShortAt(data, 46)];
            for (int i = 0; i < password.Length; i++)
            {
                int b = data[UShortAt(data, 44) + i] ^ 0xA5;
                password[i] = (byte)(((b << 4) & 0xF0) | (b >> 4));
            }
            string database = TextAt(data, 68);
            // An empty database name opens master, whereas SQL Server opens the login's default
            // database; the logins here have none.
            if (database.Length == 0) database = "master";
            int requested = BitConverter.ToInt32(data, 8);
            bool integrated = (data[25] & 0x80) != 0;
            bool extensions = (data[27] & 0x10) != 0;

            var tokens = new Tokens();
            string found = null;
            lock (Program.Gate)
            {
                // Every login that asks for integrated security is refused, whereas SQL Server
                // would accept Windows authentication.
                if (integrated)
                    tokens.Error(new SqlError(18452, "Login failed. The login is from an untrusted domain and cannot be used with Windows authentication.", 14));
                else if (!Program.CheckLogin(user, Encoding.Unicode.GetString(password)))
                    tokens.Error(new SqlError(18456, "Login failed for user '" + user + "'.", 14));
                else if ((found = Catalog.Find(database)) == null)
                {
                    tokens.Error(new SqlError(4060, "Cannot open database \"" + database + "\" requested by the login. The login failed.", 11));
                    tokens.Error(new SqlError(18456, "Login failed for user '" + user + "'.", 14));
                }
                else
                {
                    Db = Catalog.OpenFile(Catalog.FileOf(found));
                    Sql = new TSql(Db, found);
                }
            }
            if (Sql == null)
            {
                tokens.Done(0xFD, 2, 0, 0);
                Send(tokens);
                return false;
            }

            tokens.EnvChange(1, found, "master");
            tokens.Byte(0xE3); tokens.UShort(8); tokens.Byte(7); tokens.Byte(5); tokens.Bytes(Tokens.Collation); tokens.Byte(0);
            if (requested >= 512 && requested <= 32767) PacketSize = requested;
            tokens.EnvChange(4, PacketSize.ToString(), "4096");
            string program = "SqlServer stand-in";
            tokens.Byte(0xAD);
            tokens.UShort(1 + 4 + 1 + 2 * program.Length + 4);
            tokens.Byte(1);
            tokens.Bytes(new byte[] { 0x74, 0x00, 0x00, 0x04 });
            tokens.BVarChar(program);
            tokens.Bytes(new byte[] { 11, 0, 0x0B, 0xB8 });
            if (extensions) tokens.Byte(0xAE); // FEATUREEXTACK acknowledging none of the asked features
            if (extensions) tokens.Byte(0xFF);
            tokens.Done(0xFD, 0, 0, 0);
            Send(tokens);
            return true;
        }

        /// <summary>SQL batch: ALL_HEADERS, then the UTF-16 text.</summary>
        private void Batch(byte[] data)
        {
            int headers = BitConverter.ToInt32(data, 0);
            Send(Sql.RunBatch(Encoding.Unicode.GetString(data, headers, data.Length - headers), new Dictionary<string, object>(), false));
        }

        /// <summary>RPC: only sp_executesql (proc id 10): @stmt, @params, then the values.</summary>
        private void Rpc(byte[] data)
        {
            int at = BitConverter.ToInt32(data, 0);
            int nameLength = UShortAt(data, at);
            at += 2;
            string procedure;
            if (nameLength == 0xFFFF)
            {
                int id = UShortAt(data, at);
                at += 2;
                procedure = id == 10 ? "sp_executesql" : "procedure id " + id;
            }
            else
            {
                procedure = Encoding.Unicode.GetString(data, at, 2 * nameLength);
                at += 2 * nameLength;
            }
            at += 2;

            var values = new List<(string Name, object Value)>();
            try
            {
                while (at < data.Length && data[at] != 0x80 && data[at] != 0xFF)
                {
                    int length = data[at++];
                    string name = Encoding.Unicode.GetString(data, at, 2 * length);
                    at += 2 * length + 1;
                    values.Add((name, TdsValue.Read(data, ref at)));
                }
                if (!procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase) || values.Count == 0 || !(values[0].Value is string))
                    throw new SqlError(2812, "Could not find stored procedure '" + procedure + "'.");
            }
            catch (SqlError error)
            {
                var tokens = new Tokens();
                tokens.Error(error);
                tokens.Done(0xFE, 2, 0, 0);
                Send(tokens);
                return;
            }
            var parameters = new Dictionary<string, object>(StringComparer.OrdinalIgnoreCase);
            // Only the values after @stmt and @params become parameters, each keyed by the name it
            // was sent with. The @params declarations are never read, whereas SQL Server checks
            // each value against them.
            for (int i = 2; i < values.Count; i++) parameters[values[i].Name] = values[i].Value;
            Send(Sql.RunBatch((string)values[0].Value, parameters, true));
        }
    }

    /// <summary>Reads the typed parameter values of an RPC request (TYPE_INFO and value).</summary>
    internal static class TdsValue
    {
        private static readonly DateTime Base1900 = new DateTime(1900, 1, 1);

        internal static object Read(byte[] d, ref int at)
        {
            int type = d[at++];
            switch (type)
            {
                case 0x1F: return null;
                case 0x30: case 0x32: case 0x34: case 0x38: case 0x7F: case 0x3B: case 0x3E: case 0x3D: case 0x3A: case 0x3C: case 0x7A:
                    return Fixed(type, d, ref at, FixedLength(type));
                case 0x26: case 0x68: case 0x6D: case 0x6F: case 0x6E: case 0x24:
                {
                    at++;
                    int length = d[at++];
                    return length == 0 ? null : Fixed(type, d, ref at, length);
                }
                case 0x6A: case 0x6C:
                {
                    at++;
                    at++;
                    int scale = d[at++];
                    int length = d[at++];
                    if (length == 0) return null;
                    byte[] magnitude = new byte[12];
                    Array.Copy(d, at + 1, magnitude, 0, Math.Min(12, length - 1));
                    var value = new decimal(BitConverter.ToInt32(magnitude, 0), BitConverter.ToInt32(magnitude, 4), BitConverter.ToInt32(magnitude, 8), d[at] == 0, (byte)scale);
                    at += length;
                    // The exact decimal built above is handed on as a double, whereas SQL Server
                    // keeps decimal and numeric values exact.
                    return (double)value;
                }
                case 0x28:
                {
                    int length = d[at++];
                    if (length == 0) return null;
                    int days = d[at] | (d[at + 1] << 8) | (d[at + 2] << 16);
                    at += 3;
                    return Stamp(DateTime.MinValue.AddDays(days));
                }
                case 0x2A:
                {
                    int scale = d[at++];
                    int length = d[at++];
                    if (length == 0) return null;
                    long time = 0;
                    for (int i = length - 4; i >= 0; i--) time = (time << 8) | d[at + i];
                    for (int i = scale; i < 7; i++) time *= 10;
                    int days = d[at + length - 3] | (d[at + length - 2] << 8) | (d[at + length - 1] << 16);
                    at += length;
                    return Stamp(DateTime.MinValue.AddDays(days).AddTicks(time));
                }
                case 0xA5: case 0xAD: case 0xA7: case 0xAF: case 0xE7: case 0xEF:
                {
                    int max = d[at] | (d[at + 1] << 8);
                    at += 2;
                    if (type == 0xA7 || type == 0xAF || type == 0xE7 || type == 0xEF) at += 5;
                    byte[] bytes;
                    if (max == 0xFFFF) bytes = Plp(d, ref at);
                    else
                    {
                        int length = d[at] | (d[at + 1] << 8);
                        at += 2;
                        if (length == 0xFFFF) return null;
                        bytes = d[at..(at + length)];
                        at += length;
                    }
                    return Decode(type, bytes);
                }
                case 0x22: case 0x23: case 0x63:
                {
                    at += 4;
                    if (type != 0x22) at += 5;
                    int length = BitConverter.ToInt32(d, at);
                    at += 4;
                    if (length == -1) return null;
                    byte[] bytes = d[at..(at + length)];
                    at += length;
                    return Decode(type, bytes);
                }
                default:
                    throw new SqlError(8016, "The stand-in does not take parameters of TDS type 0x" + type.ToString("X2") + ".");
            }
        }

        private static int FixedLength(int type) => type switch
        {
            0x30 or 0x32 => 1,
            0x34 => 2,
            0x38 or 0x3B or 0x3A or 0x7A => 4,
            _ => 8,
        };

        private static object Fixed(int type, byte[] d, ref int at, int length)
        {
            int start = at;
            at += length;
            switch (type)
            {
                case 0x32: case 0x68: return d[start] != 0 ? 1L : 0L;
                case 0x3B: return (double)BitConverter.ToSingle(d, start);
                case 0x3E: return BitConverter.ToDouble(d, start);
                case 0x6D: return length == 4 ? BitConverter.ToSingle(d, start) : BitConverter.ToDouble(d, start);
                case 0x3C: case 0x7A: case 0x6E:
                    return (length == 4 ? BitConverter.ToInt32(d, start) : ((long)BitConverter.ToInt32(d, start) << 32) | BitConverter.ToUInt32(d, start + 4)) / 10000.0;
                case 0x3D: case 0x3A: case 0x6F:
                    if (length == 4) return Stamp(Base1900.AddDays(BitConverter.ToUInt16(d, start)).AddMinutes(BitConverter.ToUInt16(d, start + 2)));
                    return Stamp(Base1900.AddDays(BitConverter.ToInt32(d, start)).AddMilliseconds(Math.Round(BitConverter.ToUInt32(d, start + 4) * 10 / 3.0)));
                case 0x24: return new Guid(d[start..(start + 16)]).ToString().ToUpperInvariant();
                default:
                    long value = 0;
                    for (int i = length - 1; i >= 0; i--) value = (value << 8) | d[start + i];
                    if (length < 8 && type != 0x30) value = (value << (64 - 8 * length)) >> (64 - 8 * length);
                    return value;
            }
        }

        private static byte[] Plp(byte[] d, ref int at)
        {
            if (BitConverter.ToInt64(d, at) == -1) { at += 8; return null; }
            at += 8;
            var bytes = new MemoryStream();
            while (true)
            {
                int length = BitConverter.ToInt32(d, at);
                at += 4;
                if (length == 0) return bytes.ToArray();
                bytes.Write(d, at, length);
                at += length;
            }
        }

        private static object Decode(int type, byte[] bytes)
        {
            if (bytes == null) return null;
            if (type == 0xE7 || type == 0xEF || type == 0x63) return Encoding.Unicode.GetString(bytes);
            if (type == 0xA7 || type == 0xAF || type == 0x23) return Encoding.Latin1.GetString(bytes);
            return bytes;
        }

        /// <summary>Dates are kept as text in SQLite, in this form.</summary>
        internal static string Stamp(DateTime value) => value.ToString("yyyy-MM-dd HH:mm:ss.fff", System.Globalization.CultureInfo.InvariantCulture);
    }
}
