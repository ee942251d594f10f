/*
 * Each pass builds one select that joins two aliased tables, filters and orders them, plus an
 * insert, an update and a delete on Users, and prints each one's Build output under a line naming
 * the provider's dialect. The Table and statement objects are made anew in each pass, so nothing
 * built for one provider is rendered for another.
 */
using System;
using TelreVio;
using TelreVio.Clauses;
using TelreVio.Enums;
using TelreVio.Expressions;
using TelreVio.Provider;
using TelreVio.Statements;
using TelreVio.Values;

// Renders the same four statements for every provider. TelreVio reads the static Settings.Provider
// when it builds, so it is set before each provider's statements are made.
class Program
{
    /// <summary>
    /// Binds a column name to a table so that the select can say which of its two joined tables the
    /// column belongs to; the insert, update and delete name only one table, so they use bare Field
    /// objects.
    /// </summary>
    static Field F(Table table, string name) { return new Field(name) { Table = table }; }

    static void Main()
    {
        // One fixed Guid serves both the insert's value and the update's where, so both statements
        // print the same value for each provider.
        System.Guid id = new System.Guid("0f8fad5b-d9cb-469f-a165-70867728950e");
        foreach (BaseProvider provider in new BaseProvider[] { new MSSQLProvider(), new SQLiteProvider(), new MSACCESSProvider(), new PostgreSQLProvider() })
        {
            Settings.Provider = provider;
            Console.WriteLine("-- " + provider.Dialect());

            Table u = new Table("Users", "u"), a = new Table("UserAbsences", "a");
            SelectStatement select = new SelectStatement().AddField(F(u, "Name")).AddField(F(a, "DateFrom")).AddTable(u)
                .AddJoin(JoinType.InnerJoin, a, new Comparison(LogicOperator.And, F(a, "UserID"), ComparisonOperator.EqualsTo, F(u, "ID")))
                .AddOrderBy(F(a, "DateFrom"), SortingType.Ascending);
            select.AddWhere(F(u, "Active"), ComparisonOperator.EqualsTo, new TelreVio.Values.Boolean(true));
            select.AddWhere(F(a, "DateFrom"), ComparisonOperator.GreaterOrEquals, new DateAndTime(new DateTime(2026, 12, 1, 8, 0, 0)));
            Console.WriteLine(select.Build());

            InsertStatement insert = new InsertStatement().AddTable("Users").AddPair(new Field("ID"), new TelreVio.Values.Guid(id))
                .AddPair(new Field("WinLogin"), new Text("oneil")).AddPair(new Field("Name"), new Text("Pat O'Neil"))
                .AddPair(new Field("Active"), new TelreVio.Values.Boolean(true));
            Console.WriteLine(insert.Build());

            // The name holds an apostrophe, so the printed statements show how each provider
            // writes a quote inside text.
            UpdateStatement update = new UpdateStatement().AddTable("Users").AddPair(new Field("Name"), new Text("Pat O'Neill"));
            update.AddWhere("ID", ComparisonOperator.EqualsTo, new TelreVio.Values.Guid(id));
            Console.WriteLine(update.Build());

            DeleteStatement delete = new DeleteStatement().AddTable("Users");
            delete.AddWhere("Active", ComparisonOperator.EqualsTo, new TelreVio.Values.Boolean(false));
            // This call passes LogicOperator.Or, which the select's and the update's AddWhere
            // calls leave out, and it pairs Like with a wildcard text, so the output shows each
            // dialect's pattern syntax.
            delete.AddWhere(LogicOperator.Or, new Field("WinLogin"), ComparisonOperator.Like, new WildcardText("test*"));
            Console.WriteLine(delete.Build());
            Console.WriteLine();
        }
    }
}
