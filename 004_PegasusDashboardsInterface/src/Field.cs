using System;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    /// <summary>
    /// A label and value pair for the data explorer; the parameterless constructor serves
    /// serialization.
    /// </summary>
    [Serializable]
    public class Field
    {
        // Explorer Field Label
        public String Label;

        // Explorer Field Value
        public String Value;

        // Creates a named Explorer Field 
        public Field()
        {
        }

        // Creates a named Explorer Field with its label and value
        public Field(String Label, String Value)
        {
            this.Label = Label;
            this.Value = Value;
        }
    }

}
