/*
 * Supplies SQL Server's pieces of SQL text as overrides of BaseProvider. These are square brackets
 * around table and field names, single quotes around aliases and around string and date values,
 * and the AS keyword. It also supplies the % and _ wildcards with bracketed escapes.
 * CleanFieldName and CleanTableName strip those pieces and the dot delimiter from a name by
 * chained Replace calls, so they follow whatever the qualifier methods return. The class holds no
 * fields.
 */
using TelreVio.Enums;

namespace TelreVio.Provider
{
	public class MSSQLProvider : BaseProvider
	{
		public MSSQLProvider ()
		{
		}

		// Naming Qualifier Overriding

		public override string TableStartQualifier ()
		{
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
			// Aliases take single quotes, not brackets, so they equal StringValueQualifier and are
			// already gone once the string-qualifier step of the Clean methods has run.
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
			// SQL Server LIKE treats a bracketed wildcard as a literal, so '50[%]' matches the
			// text 50% and [_] matches a real underscore.
			return "[%]";
		}

		public override string EscapedSingleCharWildcardChar ()
		{
			return "[_]";
		}

		// Separator and Delimiter Overriding
		public override string ObjectDelimiter ()
		{
			return ".";
		}

		// differentiate different Database Dialect 
		public override DatabaseDialect Dialect ()
		{
			return DatabaseDialect.MSSQL;
		}

		// Cleaning utility
		public override string CleanFieldName (string fieldName)
		{
			// Every occurrence is removed, not only leading or trailing ones. A null name throws
			// on the first Replace, and an empty qualifier would make Replace throw.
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
			
			// Traced: dbo.[Price] 'Cost' becomes dbo.Price 'Cost' after the brackets go, dbo.Price
			// Cost after the quotes go, and dboPrice Cost after the dot goes; spaces are kept.
			return cleanTableName;
		}
	}
}
