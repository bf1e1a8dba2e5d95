using System;
using System.Data.OleDb;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    /// <summary>
    /// A named value used when processing SQL; the parameterless constructor is for serialization.
    /// </summary>
    [Serializable]
    public class Param
    {
        // ID of the value when processing the SQL
        public string Id;

        // Value Name for reader display
        public string Name;

        // Input mode
        public string InputMode;

        // Value Name for reader input
        public string InputName;

        // SQL variable name prior to returning the value as input
        public string SQLVarName;

        public Param()
        {
            ;// empty constructor for serialization
        }

        public Param(string Value)
        {
            // One name fills the id and every name field, and input comes from the session.
            Id = Name = InputName = SQLVarName = Value;
            InputMode = "session";
        }
    }
}
