/*
 * Reads column metadata and the values of one column for a dashboard query, through a single OLE
 * DB connection built from Globals.ConnectionString. Choices and ReadFields each remember the
 * inputs of their last read and query only when those inputs change. Field, Fields, LastField and
 * Type answer from the field and type lists that ReadFields fills, so ReadFields must run first.
 */
using System;
using System.Collections;
using System.Data;
using System.Data.OleDb;

namespace Pegasus.DashboardsInterface
{
    public class DataDetails
    {
        #region Support Objects

        private OleDbConnection OleDbConnection;

        private string ChoiceField;
        private string ChoiceSQL;
        private string FieldSQL;

        private ArrayList ChoiceArrayList = new ArrayList();
        private ArrayList FieldArrayList = new ArrayList();
        private ArrayList TypeArrayList = new ArrayList();

        #endregion

        public DataDetails()
        {
            // Created once for each instance; each read opens and closes it.
            OleDbConnection = new OleDbConnection(Globals.ConnectionString());
        }

        #region Support Routines

        public ArrayList Choices(string Field, string SQL)
        {
            // The non-short-circuit | makes both assignments run, so both remembered values are
            // updated even when only the field changed. A repeat call with the same field and SQL
            // skips the query.
            if (ChoiceField != (ChoiceField = Field) | ChoiceSQL != (ChoiceSQL = SQL))
            {
                SQLStatement Statement = new SQLStatement(SQL);
                OleDbCommand OleDbCommand = OleDbConnection.CreateCommand();
                // The query returns the grouped, sorted values of Field taken from the statement,
                // as built by SQLStatement.PreparedForChoicesRead.
                OleDbCommand.CommandText = Statement.PreparedForChoicesRead(Field);
                // The connection is opened and closed around each read, also when it fails; a
                // failed read is run again on the next call.
                try
                {
                    OleDbConnection.Open();
                    OleDbDataReader OleDbDataReader = OleDbCommand.ExecuteReader();
                    ChoiceArrayList.Clear();
                    while (OleDbDataReader.Read())
                    {
                        // Nulls, and values that are empty after trimming, are left out.
                        if (!OleDbDataReader.IsDBNull(0))
                        {
                            string Value = OleDbDataReader.GetValue(0).ToString().Trim();
                            if (Value != "") ChoiceArrayList.Add(Value);
                        }
                    }
                }
                catch
                {
                    ChoiceField = ChoiceSQL = null;
                    throw;
                }
                finally
                {
                    OleDbConnection.Close();
                }
            }
            // The same list instance is always returned, and the next changed read clears and
            // refills it.
            return ChoiceArrayList;
        }

        public void ReadFields(string SQL)
        {
            ReadFields(SQL,string.Empty,string.Empty);
        }

        public void ReadFields(string SQL, string Fields, string Types)
        {
            // The metadata query runs only when SQL differs from the last call and at least one of
            // Fields and Types is empty.
            if (FieldSQL != (FieldSQL = SQL))
            {
				if (string.IsNullOrEmpty(Fields) || string.IsNullOrEmpty(Types))
				{
					FieldArrayList.Clear();
					TypeArrayList.Clear();
					// Blank SQL leaves both lists empty.
					if (SQL.Trim() != string.Empty)
					{
						SQLStatement Statement = new SQLStatement(SQL);
						OleDbCommand OleDbCommand = OleDbConnection.CreateCommand();
						// The 0=1 filter returns no rows, yet the reader still exposes the name
						// and type of each column.
						OleDbCommand.CommandText = Statement.PreparedForFieldsRead();
						try
						{
							OleDbConnection.Open();
							OleDbDataReader OleDbDataReader = OleDbCommand.ExecuteReader();
							for (int Index = 0; Index < OleDbDataReader.FieldCount; Index++)
							{
								FieldArrayList.Add(OleDbDataReader.GetName(Index));
								// Types are stored as the C, N or D codes given by SimpleDataType.
								TypeArrayList.Add(OleDbDataReader.SimpleDataType(Index));
							}
						}
						catch
						{
							// A failed read is run again on the next call.
							FieldSQL = null;
							throw;
						}
						finally
						{
							OleDbConnection.Close();
						}
					}
				}
		    }
			// Explicit lists override whatever was read, on every call. Each is a separator-led
			// string parsed by AsArrayList; for example "|Name|Total" gives Name and Total.
			if (!string.IsNullOrEmpty(Fields)) FieldArrayList = Fields.AsArrayList();
    		if (!string.IsNullOrEmpty(Types)) TypeArrayList = Types.AsArrayList();
	    }

        public string Field(int Field)
        {
            // Positions at or past the end give an empty string instead of throwing.
            if (Field >= FieldArrayList.Count) return string.Empty;
            return FieldArrayList[Field].ToString();
        }

        public ArrayList Fields()
        {
            return FieldArrayList;
        }

        public string LastField()
        {
            if (FieldArrayList.Count > 0) return Field(FieldArrayList.Count - 1);
            return string.Empty;
        }

        public string Type(int Type)
        {
            if (Type >= TypeArrayList.Count) return string.Empty;
            return TypeArrayList[Type].ToString();
        }

        #endregion
    }
}
