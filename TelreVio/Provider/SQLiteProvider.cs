/*
 * Supplies SQLite's pieces of SQL text as overrides of BaseProvider. These are square brackets for
 * table and field names, single quotes for aliases and for string and date values, and the AS
 * keyword. It also supplies the % and _ wildcards and backslash-prefixed escapes. The Clean
 * methods remove those qualifiers and the dot delimiter from a name with chained Replace calls, so
 * they track any change to the qualifier methods. The class holds no fields.
 */
using TelreVio.Enums;

namespace TelreVio.Provider
{
	public class SQLiteProvider : BaseProvider
	{
		public SQLiteProvider ()
		{
		}

		// Naming Qualifier Overriding

		public override string TableStartQualifier ()
		{
			// SQLite accepts square-bracket identifier quoting, so the same bracket form the
			// Access and SQL Server providers use works here too.
			return "[";
		}

		public override string TableEndQualifier ()
		{
			return "]";
		}

		public override string FieldStartQualifier ()
		{
			return "[";
		}

		public override string FieldEndQualifier ()
		{
			return "]";
		}

		// assume that most dialect would be using single quote for String
		public override string StringValueQualifier ()
		{
			return "'";
		}

		public override string DateValueQualifier ()
		{
			return "'";
		}
		
		public override string TableDeclareAsKeyword ()
		{
			return "AS";
		}

		public override string FieldDeclareAsKeyword ()
		{
			return "AS";
		}

		public override string TableAliasStartQualifier ()
		{
			return "'";
		}

		public override string TableAliasEndQualifier ()
		{
			return "'";
		}

		public override string FieldAliasStartQualifier ()
		{
			return "'";
		}

		public override string FieldAliasEndQualifier ()
		{
			return "'";
		}

		// Wildcard Overriding

		public override string ZeroOrMoreWildcardChar ()
		{
			return "%";
		}

		public override string SingleCharWildcardChar ()
		{
			return "_";
		}

		public override string EscapedZeroOrMoreWildcardChar ()
		{
			// The C# literal is a backslash followed by a percent sign. SQLite LIKE has no default
			// escape character, so this form matches a literal % only when the statement names the
			// backslash in an ESCAPE clause.
			return "\\%";
		}

		public override string EscapedSingleCharWildcardChar ()
		{
			return "\\_";
		}

		// Separator and Delimiter Overriding
		public override string ObjectDelimiter ()
		{
			return ".";
		}

		// differentiate different Database Dialect 
		public override DatabaseDialect Dialect ()
		{
			return DatabaseDialect.SQLite;
		}

		// Cleaning utility
		public override string CleanFieldName (string fieldName)
		{
			// Every occurrence of each qualifier is removed, and a null name throws at the first
			// Replace. An empty qualifier would also make Replace throw.
			string cleanFieldName = fieldName;
			
			// clear the field start and end qualifier
			cleanFieldName = cleanFieldName.Replace (FieldStartQualifier (), "");
			cleanFieldName = cleanFieldName.Replace (FieldEndQualifier (), "");
			cleanFieldName = cleanFieldName.Replace (StringValueQualifier (), "");
			cleanFieldName = cleanFieldName.Replace (DateValueQualifier (), "");
			
			// clear the field alias
			cleanFieldName = cleanFieldName.Replace (FieldAliasStartQualifier (), "");
			cleanFieldName = cleanFieldName.Replace (FieldAliasEndQualifier (), "");
			
			// clear the delimiter
			cleanFieldName = cleanFieldName.Replace (ObjectDelimiter (), "");
			
			return cleanFieldName;
		}
		
		public override string CleanTableName (string tableName)
		{
			string cleanTableName = tableName;
			
			cleanTableName = cleanTableName.Replace (TableStartQualifier (), "");
			cleanTableName = cleanTableName.Replace (TableEndQualifier (), "");
			cleanTableName = cleanTableName.Replace (StringValueQualifier (), "");
			cleanTableName = cleanTableName.Replace (DateValueQualifier (), "");
			
			cleanTableName = cleanTableName.Replace (TableAliasStartQualifier (), "");
			cleanTableName = cleanTableName.Replace (TableAliasEndQualifier (), "");
			
			// clear the delimiter
			cleanTableName = cleanTableName.Replace (ObjectDelimiter (), "");
			
			// Traced: main.[users] yields mainusers, since the brackets go first and the dot is
			// then dropped with no separator left in its place.
			return cleanTableName;
		}
	}
}
