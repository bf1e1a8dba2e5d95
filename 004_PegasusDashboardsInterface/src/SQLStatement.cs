/*
 * Splits a SQL Select statement into clauses at fixed keyword delimiters, then rebuilds it with
 * chosen clauses kept, replaced or dropped. This produces the queries the dashboards run: chart
 * queries, reads of column values, metadata-only reads and per-user filters. The Statement setter
 * normalises the text so that Extract can find clauses with an ordinal split, and every
 * preparation routine ends in Amend, which puts the clauses back in a fixed order. User filters go
 * in the Where clause for SQL Server and in Having for FoxPro, as Globals.SqlServer decides.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Text.RegularExpressions;

namespace Pegasus.DashboardsInterface
{
    public class SQLStatement
    {
        #region Supporting Objects

        private string StoredStatement;

        /// <summary>
        /// Indexed by the Clause enum, so the two orders must match; each delimiter carries its own
        /// spaces, which lets Amend join clauses directly.
        /// </summary>
        private string[] Delimiters = { "Select ", " From ", " Where ", " Group By ", " Order By ", " Having " };
        private string[] QuasiNumerics = { "dpstrdolineprice", "formathistoricvalue", "rgexpquan", "rgstcalc", "sqfcval", "stg_strprice_c" };

        private enum Clause { Select, From, Where, Group, Order, Having, First = Select, Last = Having }

        public string Statement
        {
            get { return StoredStatement; }
            set 
            { 
                // Line feeds become spaces, and the first occurrence of each delimiter, found in
                // any case, is rewritten in the casing above: "select a" plus a line feed plus
                // "from t" becomes "Select a From t". Later occurrences keep their case, so
                // Extract's case-sensitive split ignores them.
                StoredStatement = value.Replace('\n', ' '); int Index;
                foreach (string Item in Delimiters) if((Index = StoredStatement.IndexOf(Item,StringComparison.OrdinalIgnoreCase)) > -1)
                        StoredStatement = StoredStatement.Remove(Index,Item.Length).Insert(Index,Item);
            }
        }
    
        /// <summary>
        /// For each clause, null keeps the existing text, empty drops it, and any other text
        /// replaces it; the output always follows Select, From, Where, Group, Having, Order order.
        /// </summary>
        private string Amend(string Select, string From, string Where, string Group, string Order, string Having)
        {
            // An empty statement gives empty output for every preparation.
            return Statement == string.Empty ? string.Empty :
                AmendClause(Clause.Select, Select) +
                AmendClause(Clause.From, From) +
                AmendClause(Clause.Where, Where) +
                AmendClause(Clause.Group, Group) +
                AmendClause(Clause.Having, Having) +
                AmendClause(Clause.Order, Order);
        }

        private string AmendClause(Clause Clause, string Amendment)
        {
            // Specified amendment string must be explicit for the purposes of removing any existing clause, be it of any length
            if (Amendment == string.Empty) return string.Empty;

            // But we don't want to append a null clause that isn't already present
            if (Amendment == null && Extract(Clause) == string.Empty) return string.Empty;
            // Each emitted clause is its delimiter followed by either the existing text or the new
            // text.
            return Delimiters[(int)Clause] + (Amendment == null ? Extract(Clause) : Amendment);
        }

        private string AppendClause(string Clause, string Appendix)
        {
            // Joins two conditions as Appendix And (Clause): ("x=1", "y=2") gives "y=2 And (x=1)".
            // When either is empty, the other is returned unchanged.
            return Appendix + (string.IsNullOrEmpty(Appendix) || string.IsNullOrEmpty(Clause) ? "" : " And (") + Clause + (string.IsNullOrEmpty(Appendix) || string.IsNullOrEmpty(Clause) ? "" : ")");
        }

        /// <summary>
        /// True only when the bracket count first balances at the last character, meaning one pair
        /// wraps the whole clause. "(a And b)" is true; "(a) And (b)" balances at index 2 and is
        /// false.
        /// </summary>
        private bool HasSpuriousBrackets(string Clause)
        {
            int Index = 0;
            int Open = 0;
            int Close = 0;
            for (; Index < Clause.Length; Index++)
            {
                Close += Clause[Index] == ')' ? 1 : 0;
                Open += Clause[Index] == '(' ? 1 : 0;
                if (Close == Open) break;
            }
            return Index == Clause.Length - 1;
        }

        private string RemoveClause(string Clause, string Item)
        {
            // Removes Item in the forms "(Item) And ", "Item And " and bare, then unwraps outer
            // brackets, which undoes AppendClause: "V And (x=1)" with Item V gives "x=1".
            return RemoveSpuriousBrackets(Clause.Replace("(" + Item + ") And ", "").Replace(Item + " And ", "").Replace(Item, "").Trim());
        }

        private string RemoveSpuriousBrackets(string Clause)
        {
            // The length guard matters because a single character balances at its own index and
            // would otherwise count as wrapped.
            while (HasSpuriousBrackets(Clause) && Clause.Length > 2)
                Clause = Clause.Substring(1, Clause.Length - 2).Trim();
            return Clause;
        }

        private string Extract(Clause Clause)
        {
            string Extraction = string.Empty;
            string Delimiter = Delimiters[(int)Clause];

            // The isolated SQL clause is prefixed by an ASCII char of 1
            foreach (string Part in Statement.Replace(Delimiter,Delimiter + (char)1).Split(Delimiters,StringSplitOptions.None))
            {
                if (!string.IsNullOrEmpty(Part) && Part[0] == (char)1)
                {
                    Extraction = Part.Substring(1);
                    break;
                }
            }
            return Extraction;
        }

        #endregion

        public SQLStatement(string Statement)
        {
            this.Statement = Statement;
        }

        #region Support Routines

        public ArrayList Aliases()
        {
            return Aliases(false);
        }

        public ArrayList Aliases(bool Searchable)
        {
            ArrayList Aliases = new ArrayList();
            foreach (string Field in Fields()) Aliases.Add(Searchable? FieldPart(Field,true).ToLower():FieldPart(Field,true));
            return Aliases;
        }

        public ArrayList Columns()
        {
            return Columns(false);
        }

        public ArrayList Columns(bool Searchable)
        {
            ArrayList Columns = new ArrayList();
            foreach(string Field in Fields()) Columns.Add(Searchable? FieldPart(Field,false).ToLower():FieldPart(Field,false));
            return Columns;
        }

        /// <summary>
        /// Splits at the last " as ", unless the text from there holds ")" or a quote, which puts
        /// the " as " inside a call or a literal. "Sum(x) as Total" gives Sum(x) and Total, while
        /// "Cast(x as int)" stays whole for both parts; the alias part is not trimmed.
        /// </summary>
        private string FieldPart(string Field, bool Second)
        {
            int Index = Field.LastIndexOf(" as ", StringComparison.OrdinalIgnoreCase);
            return Index >= 0 && !Field.Substring(Index).Contains(")") && !Field.Substring(Index).Contains("'") ?
                            (Second ? Field.Substring(Index+4) : Field.Substring(0, Index).Trim()) : Field;
        }

        private ArrayList Fields()
        {
            string Select = Extract(Clause.Select);
            
            ArrayList Columns = new ArrayList();
            string Column = "";

            int Depth = 0;
            int Quotes = 0;
            // Splits the select list at commas outside brackets and quotes: "a, f(b,c), 'x,y' as
            // z" gives three fields.
            for(int i = 0; i < Select.Length; i++)
            {
                Depth += Select[i] == '(' ? 1 : 0;
                Depth -= Select[i] == ')' ? 1 : 0;

                Quotes += Select[i] == '\'' ? 1 : 0;

                if (Select[i] == ',' && Depth == 0 && Quotes % 2 == 0) { Columns.Add(Column.Trim()); Column = ""; } else Column += Select[i];
            }
            Column = Column.Trim();
            if(Column != string.Empty) Columns.Add(Column);

            return Columns;
        }

        public string HavingClause()
        {
            return Extract(Clause.Having);
        }

        public string PreparedForChartUse()
        {
            string Select = Extract(Clause.Select);

            // For Sum and Avg columns, the first QuasiNumerics function found is swapped for its
            // x-suffixed variant in the select text; other columns are left as they are.
            foreach (string Column in Columns()) if (Column.Replace(" ", "").StartsWith("Sum(", true, null) || Column.Replace(" ", "").StartsWith("Avg(", true, null))
                    foreach (string Affix in QuasiNumerics) 
                    {
                        string Affixed = "pgfn" + Affix + "(";
                        if (Column.Contains(Affixed))
                        {
                            string Prefixed = Column.Replace(Affixed, "pgfn" + Affix + "x(");
                            Select = Select.Replace(Column, Prefixed);
                            break;
                        }
                    }

            string Where = Extract(Clause.Where);
            foreach (string Affix in QuasiNumerics) 
            {
                string Prefix = Globals.SqlServer()? "dbo." : "";
                string Param = "rgnumericvalue(" + Prefix + "pgfn" + Affix + "(";
                // In Where, rgnumericvalue wrapped around one of these functions becomes
                // pgfnnoaction wrapped around its x variant, with the dbo. prefix on SQL Server.
                if (Where.Contains(Param)) Where = Where.Replace(Param, Prefix + "pgfnnoaction(" + Prefix + "pgfn" + Affix + "x(");                
            }

            // FoxPro only: any existing view-privilege call is removed from Where and put back
            // first, joined by And, but only when the From clause uses the nacnt table.
            if (!Globals.SqlServer())
            {
                string ViewPriv = (Globals.SqlServer() ? "dbo." : "") + "pgfnviewpriv(nacnt.sq_private, @VIEWPRIV)" + (Globals.SqlServer() ? " = 1" : "");
                Where = AppendClause(RemoveClause(Where, ViewPriv), UsesTable("nacnt") ? ViewPriv : "");
            }

            // Only Select and Where change; the other clauses are kept.
            return Amend(Select, null, Where, null, null, null);
        }

        public string PreparedForChoicesRead(string Field)
        {
            // Gives "Select F From (original without Where, Order and Having) As SubQuery Group By
            // F Order By F", so each value of F comes back once, in sorted order.
            return Amend(Field, 
                "(" + 
                Amend(null, null, string.Empty, null, string.Empty, string.Empty) +
                ") As SubQuery", string.Empty, Field, Field, string.Empty);
        }

        public string PreparedForFieldsRead()
        {
            // A Where of 0=1 returns no rows but keeps the column metadata; Order and Having are
            // dropped and Group By is kept.
            return Amend(null,null,"0=1",null,string.Empty,string.Empty);
        }

        public string PreparedForUserFilters(string Alias, string Id)
        {
            string Filter = Extract(Globals.SqlServer()? Clause.Where : Clause.Having);

            int Placed = Filter.IndexOf(Extensions.FunctionName("pgfnuserfilter("));
            if (Placed >= 0)
            {
                // Last counts past the terminator; a failed IndexOf still gives 3 or 0, so the
                // check can pass only for SQL Server.
                int Last = Filter.IndexOf(Globals.SqlServer()? " = 1" : ")",Placed) + (Globals.SqlServer()? 4 : 1);
                if (Last > Placed)
                {
                    Filter = Filter.Remove(Placed, Last - Placed);
                    // Once the call is cut out, the rest starts with " And (" and ends with ")",
                    // as AppendClause put it: "F = 1 And (x=1)" becomes " And (x=1)" and then
                    // "x=1".
                    if (Filter.Length > 0) Filter = Filter.Substring(6);
                    if (Filter.Length > 0) Filter = Filter.Substring(0, Filter.Length - 1);
                }
            }

            if (!string.IsNullOrEmpty(Alias))
            {
                int ColumnIndex = Aliases(true).IndexOf(Alias.ToLower());
                // On SQL Server the alias is matched by position to its column expression, since
                // Where cannot refer to select aliases; FoxPro's Having uses the alias itself.
                string Column = Globals.SqlServer() && ColumnIndex >= 0 && ColumnIndex < Columns().Count ? Columns()[ColumnIndex].ToString() : Alias;
                // The new call goes first, for example dbo.pgfnuserfilter(col, 'id', 'Alias',
                // @USERID) = 1 And (rest).
                Filter = AppendClause(Filter, 
                    string.Format(Extensions.FunctionName("pgfnuserfilter(") + "{0}, '{1}', '{2}', @USERID){3}", 
                        Column, Id.Trim(), Alias,Globals.SqlServer()? " = 1":""));
            }

            // Writes the filter back into the clause it came from and keeps the other clause; an
            // empty filter drops that clause.
            return Amend(null, null, Globals.SqlServer() ? Filter : null, null, null, Globals.SqlServer() ? null : Filter);
        }

        public ArrayList Tables()
        {
            // The first word of each join segment is taken as a table name: "Nacnt n Inner Join
            // orders o On ..." gives nacnt and orders, in lower case.
            string[] Joins = Extract(Clause.From).ToLower().Replace(" join ", "|").Split('|');

            ArrayList Tables = new ArrayList();
            foreach (string Join in Joins)
                Tables.Add(Join.Split(' ')[0].Trim());

            return Tables;
        }

        public bool UsesTable(string Table)
        {
            return Tables().IndexOf(Table.ToLower()) >= 0;
        }

        public string UserFilterField()
        {
            string Filter = Extract(Globals.SqlServer() ? Clause.Where : Clause.Having);
            // Takes the text between pgfnuserfilter( and @USERID on SQL Server, or up to the first
            // comma on FoxPro; with no call present the result is empty.
            string[] Parts = Filter.Split(new string[] { "pgfnuserfilter(", Globals.SqlServer() ? "@USERID" : "," }, StringSplitOptions.None);
            string Field = Parts.GetUpperBound(0) > 0 ? Parts[1].Trim() : string.Empty;

            if (Globals.SqlServer())
            {
                // On SQL Server that text is "col, 'id', 'alias', ", and splitting at the quote
                // separators picks out alias, so both databases return the alias.
                Parts = Field.Split(new string[] { "', '", "'," }, StringSplitOptions.None);
                Field = Parts.GetUpperBound(0) > 0 ? Parts[1].Trim() : string.Empty;
            }
            return Field;
        }

        #endregion
    }
}
