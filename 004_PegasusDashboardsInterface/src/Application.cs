/*
 * Holds the application's parameter list; the Create constructor seeds the list with USERID and
 * VIEWPRIV.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace Pegasus.DashboardsInterface
{
    [Serializable]
    public class Application
    {      
        public Parameters Parameters;

        public Application() { }

        public Application(bool Create)
        {
            Parameters = new Parameters();
            Parameters.ParamList = new List<Param>();
            // Each Param gets the session input mode and uses the same text for its id and names;
            // these match the @USERID and @VIEWPRIV markers in the SQL text.
            Parameters.ParamList.Add(new Param("USERID"));
            Parameters.ParamList.Add(new Param("VIEWPRIV"));
        }
    }
}
