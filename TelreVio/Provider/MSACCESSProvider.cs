/*
 * Supplies Access's pieces of SQL text as overrides of BaseProvider. These are square brackets
 * around table, field and alias names, single quotes around string and date values, and the AS
 * keyword. It also supplies the * and ? wildcards with bracketed escapes and a dot between object
 * parts. The two Clean methods strip those same pieces from a name through chained Replace calls,
 * so changing any qualifier here also changes what cleaning removes. The class holds no fields.
 */
using TelreVio.Enums;

namespace TelreVio.Provider
{
	public class MSACCESSProvider : BaseProvider
	{
		public MSACCESSProvider ()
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
			return "[";
		}

		public override string TableAliasEndQualifier ()
		{
			return "]";
		}

		public override string FieldAliasStartQualifier ()
		{
			return "[";
		}

		public override string FieldAliasEndQualifier ()
		{
			return "]";
		}

		// Wildcard Overriding

		public override string ZeroOrMoreWildcardChar ()
		{
			// Access LIKE matches any run of characters with an asterisk, where the other
			// providers use a percent sign.
			return "*";
		}

		public override string SingleCharWildcardChar ()
		{
			// Access matches one character with "?" rather than "_".
			return "?";
		}

		public override string EscapedZeroOrMoreWildcardChar ()
		{
			// Inside an Access LIKE pattern a bracketed wildcard stands for itself, so [*] matches
			// a literal asterisk and [?] a literal question mark.
			return "[*]";
		}

		public override string EscapedSingleCharWildcardChar ()
		{
			return "[?]";
		}

		// Separator and Delimiter Overriding
		public override string ObjectDelimiter ()
		{
			return ".";
		}

		// differentiate different Database Dialect 
		public override DatabaseDialect Dialect ()
		{
			return DatabaseDialect.MSACCESS;
		}

		// Cleaning utility
		public override string CleanFieldName (string fieldName)
		{
			// Each Replace below removes every occurrence, not just those at the ends. A null name
			// throws at the first call. Each qualifier must be non-empty, because String.Replace
			// rejects an empty search string.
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
			
			// Traced: [Orders].[Total] loses its brackets, then its dot, and comes back as
			// OrdersTotal.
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
			
			return cleanTableName;
		}
	}
}
