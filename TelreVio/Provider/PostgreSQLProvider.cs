/*
 * Supplies the PostgreSQL tokens: double quotes around table, field and alias names, single quotes
 * around string and date values, AS for aliases, % and _ as LIKE wildcards and a dot between
 * schema and object. The two clean methods call these token methods, so changing a quote character
 * also changes what they strip.
 */
using TelreVio.Enums;

namespace TelreVio.Provider
{
	public class PostgreSQLProvider : BaseProvider
	{
		public PostgreSQLProvider()
		{
		}

		public override string TableStartQualifier()
		{
			return "\"";
		}

		public override string TableEndQualifier()
		{
			return "\"";
		}

		public override string FieldStartQualifier()
		{
			return "\"";
		}

		public override string FieldEndQualifier()
		{
			return "\"";
		}

		public override string StringValueQualifier()
		{
			return "'";
		}

		public override string DateValueQualifier()
		{
			return "'";
		}

		public override string TableDeclareAsKeyword()
		{
			return "AS";
		}

		public override string FieldDeclareAsKeyword()
		{
			return "AS";
		}

		public override string TableAliasStartQualifier()
		{
			return "\"";
		}

		public override string TableAliasEndQualifier()
		{
			return "\"";
		}

		public override string FieldAliasStartQualifier()
		{
			return "\"";
		}

		public override string FieldAliasEndQualifier()
		{
			return "\"";
		}

		public override string ZeroOrMoreWildcardChar()
		{
			return "%";
		}

		public override string SingleCharWildcardChar()
		{
			return "_";
		}

		public override string EscapedZeroOrMoreWildcardChar()
		{
			// Backslash is PostgreSQL's default LIKE escape character, so \% matches a literal
			// percent sign and \_ a literal underscore.
			return @"\%";
		}

		public override string EscapedSingleCharWildcardChar()
		{
			return @"\_";
		}

		public override string ObjectDelimiter()
		{
			return ".";
		}

		/// <summary>
		/// Removes quote marks, the dot delimiter and the % wildcard from anywhere in the name, not
		/// just its ends, so "public"."users" becomes publicusers. An underscore is kept because
		/// SingleCharWildcardChar is not stripped. A null name throws on the first Replace call.
		/// </summary>
		public override string CleanFieldName(string fieldName)
		{
			string columnName = fieldName;
			columnName = columnName.Replace(this.FieldStartQualifier(), "");
			// Start and end qualifiers are the same double quote here, so the second Replace of
			// each pair finds nothing left; the pairs matter only if the two methods differ.
			columnName = columnName.Replace(this.FieldEndQualifier(), "");
			columnName = columnName.Replace(this.StringValueQualifier(), "");
			columnName = columnName.Replace(this.DateValueQualifier(), "");
			columnName = columnName.Replace(this.FieldAliasStartQualifier(), "");
			columnName = columnName.Replace(this.FieldAliasEndQualifier(), "");
			// Dropping the dot joins schema and object names, so the result can no longer be split
			// back into its parts.
			columnName = columnName.Replace(this.ObjectDelimiter(), "");
			columnName = columnName.Replace(this.ZeroOrMoreWildcardChar(), "");
			return columnName;
		}

		/// <summary>
		/// Does the same stripping as CleanFieldName but with the table and table-alias qualifiers,
		/// and leaves % in place.
		/// </summary>
		public override string CleanTableName(string tableName)
		{
			string strippedName = tableName;
			strippedName = strippedName.Replace(this.TableStartQualifier(), "");
			strippedName = strippedName.Replace(this.TableEndQualifier(), "");
			strippedName = strippedName.Replace(this.StringValueQualifier(), "");
			strippedName = strippedName.Replace(this.DateValueQualifier(), "");
			strippedName = strippedName.Replace(this.TableAliasStartQualifier(), "");
			strippedName = strippedName.Replace(this.TableAliasEndQualifier(), "");
			strippedName = strippedName.Replace(this.ObjectDelimiter(), "");
			return strippedName;
		}

		public override DatabaseDialect Dialect()
		{
			return DatabaseDialect.PostgreSQL;
		}
	}
}
