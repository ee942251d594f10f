/*
 * Checks TelreVio's SQL builder against exact text for each dialect. Each test picks a provider
 * with Use, assembles a statement from fields, tables, values and clauses through chained Add
 * calls, and compares Build's output verbatim, down to double and trailing spaces. Theories run
 * the same statement once per dialect. This shows where dialects differ: identifier quoting with
 * brackets or double quotes, alias quoting, date and time literals, LIKE wildcards and function
 * names.
 */
using System;
using TelreVio;
using TelreVio.Clauses;
using TelreVio.Enums;
using TelreVio.Expressions;
using TelreVio.Provider;
using TelreVio.Statements;
using TelreVio.Values;
using Xunit;
using Boolean = TelreVio.Values.Boolean;
using Guid = TelreVio.Values.Guid;

// TelreVio renders through the static Settings.Provider, so every test sets it before it builds.
public class TelreVioTests
{
    /// <summary>
    /// A fixed GUID text, which the expected strings show rendered as a plain quoted string.
    /// </summary>
    const string Id = "0f8fad5b-d9cb-469f-a165-70867728950e";
    /// <summary>
    /// The hour 13 and the nonzero seconds make 24-hour formatting and seconds visible in every
    /// expected literal.
    /// </summary>
    static readonly DateTime At = new DateTime(2026, 12, 15, 13, 4, 9);

    static void Use(string provider)
    {
        // Any name other than the first three, "PostgreSQL" included, falls through to
        // PostgreSQLProvider; the BaseProvider cast gives the chained conditional a common type.
        Settings.Provider = provider == "MSSQL" ? new MSSQLProvider() : provider == "SQLite" ? new SQLiteProvider()
            : provider == "MSACCESS" ? (BaseProvider)new MSACCESSProvider() : new PostgreSQLProvider();
    }

    /// <summary>
    /// Setting Table makes the field render qualified by the table's alias, e.g. [o].[id] rather
    /// than [orders].[id].
    /// </summary>
    static Field F(string name, Table table) { return new Field(name) { Table = table }; }

    // A field of an aliased table is written with the alias (Field.cs slip).
    [Theory]
    [InlineData("MSSQL", "SELECT [o].[id], [c].[name] AS 'customer' FROM [orders] AS 'o' INNER JOIN [customers] AS 'c' ON ([c].[id] = [o].[customer_id]) WHERE ([o].[total] > 10) ORDER BY [o].[id] DESC")]
    [InlineData("SQLite", "SELECT [o].[id], [c].[name] AS 'customer' FROM [orders] AS 'o' INNER JOIN [customers] AS 'c' ON ([c].[id] = [o].[customer_id]) WHERE ([o].[total] > 10) ORDER BY [o].[id] DESC")]
    [InlineData("MSACCESS", "SELECT [o].[id], [c].[name] AS [customer] FROM [orders] AS [o] INNER JOIN [customers] AS [c] ON ([c].[id] = [o].[customer_id]) WHERE ([o].[total] > 10) ORDER BY [o].[id] DESC")]
    [InlineData("PostgreSQL", "SELECT \"o\".\"id\", \"c\".\"name\" AS \"customer\" FROM \"orders\" as \"o\" INNER JOIN \"customers\" as \"c\" ON (\"c\".\"id\" = \"o\".\"customer_id\") WHERE (\"o\".\"total\" > 10) ORDER BY \"o\".\"id\" DESC")]
    public void SelectWithJoinWhereOrder(string provider, string expected)
    {
        Use(provider);
        Table o = new Table("orders", "o"), c = new Table("customers", "c");
        // The second Field argument is the column alias, rendered as AS 'customer' or, for
        // MSACCESS, AS [customer].
        SelectStatement s = new SelectStatement().AddField(F("id", o)).AddField(new Field("name", "customer") { Table = c }).AddTable(o)
            .AddJoin(JoinType.InnerJoin, c, new Comparison(LogicOperator.And, F("id", c), ComparisonOperator.EqualsTo, F("customer_id", o)))
            .AddOrderBy(F("id", o), SortingType.Descending);
        // The WHERE is added after the ORDER BY, yet Build still writes SELECT, FROM, JOIN, WHERE,
        // ORDER BY in that order; Numeric(10) renders unquoted.
        s.AddWhere(F("total", o), ComparisonOperator.GreaterThan, new Numeric(10));
        Assert.Equal(expected, s.Build());
    }

    // PostgreSQL writes a date-time as a TIMESTAMP literal, not SQLite's Datetime(...); a German culture
    // (date separator ".") changes no literal.
    [Theory]
    [InlineData("MSSQL", "INSERT INTO [users] ([id], [name], [active], [created])  VALUES ('" + Id + "', 'O''Neil', 1, '2026/12/15 13:04:09') ")]
    [InlineData("SQLite", "INSERT INTO [users] ([id], [name], [active], [created])  VALUES ('" + Id + "', 'O''Neil', 1, Datetime('2026-12-15 13:04:09')) ")]
    [InlineData("MSACCESS", "INSERT INTO [users] ([id], [name], [active], [created])  VALUES ('" + Id + "', 'O''Neil', 1, '2026/12/15 13:04:09') ")]
    [InlineData("PostgreSQL", "INSERT INTO \"users\" (\"id\", \"name\", \"active\", \"created\")  VALUES ('" + Id + "', 'O''Neil', 1, TIMESTAMP '2026-12-15 13:04:09') ")]
    public void Insert(string provider, string expected)
    {
        Use(provider);
        // Text doubles an embedded quote (O'Neil becomes 'O''Neil'), and Boolean true renders as 1
        // in all four dialects.
        InsertStatement s = new InsertStatement().AddTable("users").AddPair(new Field("id"), new Guid(Id)).AddPair(new Field("name"), new Text("O'Neil"))
            .AddPair(new Field("active"), new Boolean(true)).AddPair(new Field("created"), new DateAndTime(At));
        System.Globalization.CultureInfo culture = System.Threading.Thread.CurrentThread.CurrentCulture;
        // The culture is switched before Build because formatting happens there, and the finally
        // block restores it so later code on this thread is unaffected.
        System.Threading.Thread.CurrentThread.CurrentCulture = new System.Globalization.CultureInfo("de-DE");
        try { Assert.Equal(expected, s.Build()); }
        finally { System.Threading.Thread.CurrentThread.CurrentCulture = culture; }
    }

    [Theory]
    [InlineData("MSSQL", "UPDATE [users] SET [name]='Ann', [visits]=3 WHERE ([id] = '" + Id + "')")]
    [InlineData("PostgreSQL", "UPDATE \"users\" SET \"name\"='Ann', \"visits\"=3 WHERE (\"id\" = '" + Id + "')")]
    public void Update(string provider, string expected)
    {
        Use(provider);
        UpdateStatement s = new UpdateStatement().AddTable("users").AddPair(new Field("name"), new Text("Ann")).AddPair(new Field("visits"), new Numeric(3));
        // The string overload of AddWhere takes a bare column name.
        s.AddWhere("id", ComparisonOperator.EqualsTo, new Guid(Id));
        Assert.Equal(expected, s.Build());
    }

    // The wildcards * and ? become each dialect's own, a literal _ is escaped where it is a wildcard;
    // SQLite names its escape character.
    [Theory]
    [InlineData("MSSQL", "DELETE FROM [users] WHERE ([visits] = 0) OR ([name] LIKE 'A_[_]%')")]
    [InlineData("SQLite", "DELETE FROM [users] WHERE ([visits] = 0) OR ([name] LIKE 'A_\\_%' ESCAPE '\\')")]
    [InlineData("MSACCESS", "DELETE FROM [users] WHERE ([visits] = 0) OR ([name] LIKE 'A?_*')")]
    public void Delete(string provider, string expected)
    {
        Use(provider);
        DeleteStatement s = new DeleteStatement().AddTable("users");
        // The first condition carries no logic operator; the second is joined to it with Or.
        s.AddWhere("visits", ComparisonOperator.EqualsTo, new Numeric(0));
        // Traced for MSSQL: A stays, ? becomes _, the literal _ becomes [_], and * becomes %,
        // giving 'A_[_]%'; MSACCESS keeps ? and * because they are its own wildcards.
        s.AddWhere(LogicOperator.Or, new Field("name"), ComparisonOperator.Like, new WildcardText("A?_*"));
        Assert.Equal(expected, s.Build());
    }

    // Three statements: a space before each UNION (UnionStatement slip).
    [Fact]
    public void Union()
    {
        Use("SQLite");
        // Each call builds a fresh SelectStatement, so the three parts share no state.
        Func<string, SelectStatement> sel = t => new SelectStatement().AddField("id").AddTable(t);
        // UnionType.All renders UNION ALL, while Distinct renders a bare UNION.
        UnionStatement u = new UnionStatement(sel("a"), UnionType.All, sel("b")).AddStatement(UnionType.Distinct, sel("c"));
        Assert.Equal("SELECT [id] FROM [a] UNION ALL SELECT [id] FROM [b] UNION SELECT [id] FROM [c]", u.Build());
    }

    [Theory]
    [InlineData("SQLite", "SELECT CASE WHEN [total] > 100 THEN 'big' ELSE 'small' END AS 'k' FROM [orders]")]
    [InlineData("PostgreSQL", "SELECT CASE WHEN \"total\" > 100 THEN 'big' ELSE 'small' END AS \"k\" FROM \"orders\"")]
    public void CaseEndsWithEnd(string provider, string expected)
    {
        Use(provider);
        SelectStatement s = new SelectStatement().AddTable("orders");
        // The name given to AddCase becomes the alias after END, and the compared value renders
        // unquoted.
        s.AddCase("k").AddWhen("total", ComparisonOperator.GreaterThan, new Numeric(100), new Text("big")).AddElse(new Text("small"));
        Assert.Equal(expected, s.Build());
    }

    [Fact]
    public void OuterJoinIsFullOuterJoin()
    {
        Use("PostgreSQL");
        // An empty third Field argument produces no AS clause, so the fields render as "a"."id"
        // and "b"."id".
        SelectStatement s = new SelectStatement().AddField("x").AddTable("a")
            .AddJoin(JoinType.OuterJoin, new Table("b"), new Comparison(LogicOperator.And, new Field("a", "id", ""), ComparisonOperator.EqualsTo, new Field("b", "id", "")));
        Assert.Equal("SELECT \"x\" FROM \"a\" FULL OUTER JOIN \"b\" ON (\"a\".\"id\" = \"b\".\"id\")", s.Build());
    }

    // Functions per dialect (current time, time of day, 64-bit cast), a concatenated part in the select list, and
    // values made from a column or a time text.
    [Theory]
    [InlineData("MSSQL", "SELECT (GETDATE()), (right(convert(varchar(20),[d],0),7)), (CAST([n] AS BIGINT)), [total] / 100 FROM [t] "
        + "WHERE ([a] = [b]) AND ([g] = [h]) AND ([e] > '14:05:09')")]
    [InlineData("SQLite", "SELECT (datetime('now', 'localtime')), (strftime('%H:%M:%S', [d])), (CAST([n] AS INTEGER)), [total] / 100 FROM [t] "
        + "WHERE ([a] = [b]) AND ([g] = [h]) AND ([e] > Time('14:05:09'))")]
    [InlineData("MSACCESS", "SELECT (Now()), (cstr(format([d],\"HH:MM:SS\"))), (CLng([n])), [total] / 100 FROM [t] "
        + "WHERE ([a] = [b]) AND ([g] = [h]) AND ([e] > '14:05:09')")]
    [InlineData("PostgreSQL", "SELECT (current_timestamp), (CAST(\"d\" AS TIME)), (CAST(\"n\" AS BIGINT)), \"total\" / 100 FROM \"t\" "
        + "WHERE (\"a\" = \"b\") AND (\"g\" = \"h\") AND (\"e\" > TIME '14:05:09')")]
    public void FunctionsAndValuesFromColumnsOrText(string provider, string expected)
    {
        Use(provider);
        // Each function renders in its own parentheses in the select list.
        SelectStatement s = new SelectStatement().AddTable("t").AddFields(new TelreVio.Functions.DateTime.Now(),
            new TelreVio.Functions.DateTime.TimePart(new Field("d")), new TelreVio.Functions.Convert.CLong(new Field("n")));
        // The concatenated text is appended verbatim after the field with one space, giving
        // [total] / 100.
        s.AddField(new Field("total").AddConcatExpression("/ 100"));
        // A Text built from a Field renders the column, [b], not a quoted literal; Guid does the
        // same on the next line.
        s.AddWhere("a", ComparisonOperator.EqualsTo, new Text(new Field("b")));
        s.AddWhere("g", ComparisonOperator.EqualsTo, new Guid(new Field("h")));
        // A time built from text becomes Time('...') in SQLite and TIME '...' in PostgreSQL, and
        // stays a plain quoted string in MSSQL and MSACCESS.
        s.AddWhere("e", ComparisonOperator.GreaterThan, new Time("14:05:09"));
        Assert.Equal(expected, s.Build());
    }

    // A subquery as a table: in parentheses, and PostgreSQL keeps its literals' case.
    [Fact]
    public void SubqueryTable()
    {
        Use("PostgreSQL");
        // The table name Users renders lowercased as "users", while the field Name and the literal
        // 'Ann' keep their case.
        SelectStatement sub = new SelectStatement().AddField("id").AddTable("Users");
        sub.AddWhere("Name", ComparisonOperator.EqualsTo, new Text("Ann"));
        // A Table built from a statement renders the subquery in parentheses, followed by its
        // alias.
        Assert.Equal("SELECT \"id\" FROM (SELECT \"id\" FROM \"users\" WHERE (\"Name\" = 'Ann')) AS \"S\"",
            new SelectStatement().AddField("id").AddTable(new Table(sub, "S")).Build());
    }

    // PostgreSQL: date_part takes unit names, and date / time values are typed literals.
    [Fact]
    public void PostgreSqlDateFunctionsAndLiterals()
    {
        Use("PostgreSQL");
        Field d = new Field("d");
        // DatePart renders as date_trunc('day', ...) and TimePart as CAST(... AS TIME), not as
        // date_part calls.
        SelectStatement s = new SelectStatement().AddTable("t").AddFields(new TelreVio.Functions.DateTime.Year(d), new TelreVio.Functions.DateTime.Month(d),
            new TelreVio.Functions.DateTime.Day(d), new TelreVio.Functions.DateTime.Hour(d), new TelreVio.Functions.DateTime.Minute(d),
            new TelreVio.Functions.DateTime.Second(d), new TelreVio.Functions.DateTime.DatePart(d), new TelreVio.Functions.DateTime.TimePart(d));
        // Date, DateAndTime and Time, all made from the same DateTime, render as DATE, TIMESTAMP
        // and TIME literals; Time keeps only the time of day.
        s.AddWhere("day", ComparisonOperator.EqualsTo, new Date(At));
        s.AddWhere("d", ComparisonOperator.LessThan, new DateAndTime(At));
        s.AddWhere("tod", ComparisonOperator.GreaterThan, new Time(At));
        // A function can stand on the left side of a condition; Time(12, 0, 0) takes hour, minute
        // and second.
        s.AddWhere(new TelreVio.Functions.DateTime.TimePart(d), ComparisonOperator.GreaterOrEquals, new Time(12, 0, 0));
        Assert.Equal("SELECT (date_part('year', \"d\")), (date_part('month', \"d\")), (date_part('day', \"d\")), (date_part('hour', \"d\")), "
            + "(date_part('minute', \"d\")), (date_part('second', \"d\")), (date_trunc('day', \"d\")), (CAST(\"d\" AS TIME)) FROM \"t\" "
            + "WHERE (\"day\" = DATE '2026-12-15') AND (\"d\" < TIMESTAMP '2026-12-15 13:04:09') AND (\"tod\" > TIME '13:04:09') "
            + "AND (CAST(\"d\" AS TIME) >= TIME '12:00:00')", s.Build());
    }
}
