/*
 * Shared helpers: conversions of strings and lists used for settings and SQL metadata, and XML
 * loading and saving of settings objects. Lists travel as separator-led strings, built by AsString
 * and read back by AsArrayList. Load and Save name both the file and the XML root after the
 * object's type and reuse one cached serializer for each type, so an object must be loaded with
 * the same type it was saved as.
 */
using System;
using System.Collections;
using System.IO;
using System.Linq;
using System.Xml;
using System.Xml.Serialization;
using System.Text;
using System.Data;
using System.Data.OleDb;

namespace Pegasus.DashboardsInterface
{
    internal static class Extensions
	{
	    #region Extension Methods

		public static ArrayList AsArrayList(this string String)
        {
            ArrayList ArrayList = new ArrayList();
            if (!string.IsNullOrEmpty(String))
            {
                // The first character is the separator, so "|a| b" gives a and b; null or empty
                // input gives an empty list.
                string[] Array = String.Substring(1).Split(String[0]);
                for (int i = 0; i <= Array.GetUpperBound(0); i++) ArrayList.Add(Array[i].Trim());
            }
            return ArrayList;
        }

        public static string AsString(this ArrayList ArrayList)
        {
            // The default token is the character with code 1. With Count 1 and Ignore 1 no entry
            // is skipped, since i % 1 is always 0.
            return AsString(ArrayList, (char)1, 1, 1);
        }

        public static string AsString(this ArrayList ArrayList, Char Token)
        {
            return AsString(ArrayList, Token, 1, 1);
        }

        public static string AsString(this ArrayList ArrayList, Char Token, int Count, int Ignore)
        {
            string String = string.Empty;
            for (int i = 0; i < ArrayList.Count; i++)
            {
                // Skips index i when i % Count equals Ignore: with Count 2, Ignore 1 and the token
                // ',', the list [a,b,c,d] gives ",a,c".
                i += i % Count == Ignore ? 1 : 0;
                if (i < ArrayList.Count) String += string.Format("{0}{1}", Token, ArrayList[i]);
            }
            return String;
        }

        public static string AdjacentEntry(this ArrayList ArrayList, string Entry)
        {
            return AdjacentEntry(ArrayList, Entry, false);
        }

        public static string AdjacentEntry(this ArrayList ArrayList, string Entry, bool Previous)
        {
            // An absent entry has no neighbour.
            int EntryPosition = ArrayList.IndexOf(Entry) + (Previous ? -1 : 1);
            // For [a,b,c], the entry b gives c, or a with Previous; the first and last entries
            // have no neighbour on their outer side.
            return ArrayList.Contains(Entry) && EntryPosition >= 0 && EntryPosition < ArrayList.Count ? ArrayList[EntryPosition].ToString() : string.Empty;
        }
        
		public static string DashboardsDataType(this string SimpleDataType)
        {
            // Maps the C, N and D codes from SimpleDataType to type names; anything else gives
            // unknown.
            switch (SimpleDataType)
            {
                case "C": return "string";
                case "N": return "number";
                case "D": return "datetime";
                default: return "unknown";
            }
        }

        public static string ExtractDetail(this string String, char Separator, int Detail)
        {
            string[] Details = String.Split(Separator);
            // Detail is zero-based and a missing part gives an empty string: "a;b" with ';' and 2
            // gives empty.
            if (Details.GetUpperBound(0) < Detail) return string.Empty;
            else return Details[Detail].Trim();
        }

        public static string FunctionName(this string String)
        {
            // Adds the dbo. prefix for SQL Server; null or empty input gives an empty string.
            return string.IsNullOrEmpty(String) ? "" : (Globals.SqlServer() ? "dbo." : "") + String;
        }

        public static string GridTitle(this string String)
        {
            System.Text.StringBuilder Title = new StringBuilder(string.Empty);
            if (String != null)
            {
                char[] Chars = String.ToCharArray();
                bool Separator = true;
                // Drops underscores and capitalises the first letter and each letter after an
                // underscore, leaving the other letters as they are: "order_total" gives
                // OrderTotal.
                for (int i = 0; i <= Chars.GetUpperBound(0); i++)
                    if (Chars[i] == '_') Separator = true;
                    else
                    {
                        Title.Append((i == 0 || Separator) ? Char.ToUpper(Chars[i]) : Chars[i]);
                        Separator = false;
                    }
            }
            return Title.ToString();
        }

        public static bool IsCustomId(this string Id)
        {
            // Ids are classed by their first character: a letter means custom, 1 to 5 means new,
            // and 6 or 7 means standard; null or empty is none of these.
            return string.IsNullOrEmpty(Id) ? false : Char.IsLetter(Id[0]);
        }

        public static bool IsNewId(this string Id)
        {
            return string.IsNullOrEmpty(Id) ? false : (Id[0] >= '1' && Id[0] <= '5');
        }

        public static bool IsStandardId(this string Id)
        {
            return string.IsNullOrEmpty(Id) ? false : (Id[0] >= '6' && Id[0] <= '7');
        }

        public static string NormaliseLineFeeds(this string String)
        {
            // Each line feed becomes a carriage return, so a CR LF pair becomes two carriage
            // returns.
            return String.Replace('\n', '\r');
        }

        public static string Proper(this string String)
        {
            return string.IsNullOrEmpty(String) ? "" : String.Substring(0, 1).ToUpper() + String.Substring(1).ToLower();
        }

        public static void Say(this object Object)
        {
            // The bars around the value make leading and trailing spaces visible on the console.
            Console.WriteLine("|" + (Object == null ? "" : Object.ToString()) + "|");
        }

        public static string SimpleDataType(this OleDbDataReader Reader, int Index)
        {
            // Reduces OLE DB type names to C, N or D; any other type is treated as C.
            switch (Reader.GetDataTypeName(Index))
            {
                case "DBTYPE_CHAR": return "C";
                case "DBTYPE_CY":
                case "DBTYPE_I4":
                case "DBTYPE_NUMERIC": return "N";
                case "DBTYPE_DBDATE":
                case "DBTYPE_DBTIMESTAMP": return "D";
            }
            return "C";
        }
         
		public static string ToText(this object Object)
        {
            // Uses the type's default root element, unlike Save, which names the root after the
            // type.
            XmlSerializer XmlSerializer = new XmlSerializer(Object.GetType());
            TextWriter TextWriter = new StringWriter();
            XmlSerializer.Serialize(TextWriter, Object);
            TextWriter.Close();
            return TextWriter.ToString();
        }
		
	    #endregion
	}

    internal static class Utilities
    {  
        // A serializer made with a root attribute is not cached by the framework: one per type is kept here.
        static readonly Hashtable Serializers = new Hashtable();

        static XmlSerializer Serializer(Type Type, XmlRootAttribute XmlRoot)
        {
            // Keyed by type alone, which is enough because the root name is always the type name.
            return (XmlSerializer)(Serializers[Type] ?? (Serializers[Type] = new XmlSerializer(Type, XmlRoot)));
        }

		internal static object Load(Type Type, string DataPath)
        {
            return Load(Type, DataPath, false);
        }

        internal static object Load(Type Type, string FilePath, bool PathIsFile)
        {
            // The default path is the directory plus the type name with an .xml extension, for
            // example Defaults.xml.
            string OurPath = PathIsFile? FilePath : Path.ChangeExtension(Path.Combine(FilePath, Type.Name), "xml");
            // A missing file gives null instead of an exception.
            if (!File.Exists(OurPath)) return null;

            XmlRootAttribute XmlRoot = new XmlRootAttribute(Type.Name);
            XmlSerializer XmlSerializer = Serializer(Type, XmlRoot);
            FileStream FileStream = null;
            try
            {
                FileStream = new FileStream(OurPath, FileMode.Open, FileAccess.Read, FileShare.Read);
                XmlReaderSettings Settings = new XmlReaderSettings();
                // DTDs are skipped and no external resolver is used while reading.
                Settings.DtdProcessing = DtdProcessing.Ignore;
                Settings.XmlResolver = null;
                using (XmlReader Reader = XmlReader.Create(FileStream, Settings))
                    return XmlSerializer.Deserialize(Reader);
            }
            catch (FileNotFoundException e)
            {
                // A file removed between the existence check and the open is reported as a plain
                // IOException.
                throw new IOException(e.Message);
            }
            finally
            {
                if (FileStream != null) FileStream.Close();
            }
        }

        internal static void Save(object Object, string DataPath)
        {
            Save(Object, DataPath, false);
        }

        internal static void Save(object Object, string FilePath, bool PathIsFile)
        {
            XmlRootAttribute XmlRoot = new XmlRootAttribute(Object.GetType().Name);
            XmlSerializer XmlSerializer = Serializer(Object.GetType(), XmlRoot);
            FileStream FileStream = null;
            string OurPath = PathIsFile? FilePath : Path.ChangeExtension(Path.Combine(FilePath, Object.GetType().Name), "xml");
            try
            {
                FileInfo FileInfo = new FileInfo(OurPath);
                // A read-only target is reported with its path.
                if (FileInfo.Exists && FileInfo.IsReadOnly)
                    throw new IOException("Cannot save to read-only file: " + OurPath);
                // FileMode.Create truncates an existing file, so the file holds only this object.
                FileStream = new FileStream(OurPath, FileMode.Create, FileAccess.Write, FileShare.None);
                XmlSerializer.Serialize(FileStream, Object);
            }
            finally
            {
                if (FileStream != null) FileStream.Close();
            }
        }
    }
}
