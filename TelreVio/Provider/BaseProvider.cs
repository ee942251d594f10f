/*
 * Declares the per-dialect tokens a provider supplies: identifier and alias quote marks, value
 * quote marks, AS keywords, LIKE wildcards and their escaped forms, the object delimiter, two
 * name-cleaning routines and a DatabaseDialect tag.
 */
using TelreVio.Enums;

namespace TelreVio.Provider
{
	public abstract class BaseProvider
	{
		public abstract string TableStartQualifier();
		public abstract string TableEndQualifier();
		public abstract string FieldStartQualifier();
		public abstract string FieldEndQualifier();
		public abstract string StringValueQualifier();
		public abstract string DateValueQualifier();
		public abstract string TableDeclareAsKeyword();
		public abstract string FieldDeclareAsKeyword();
		public abstract string TableAliasStartQualifier();
		public abstract string TableAliasEndQualifier();
		public abstract string FieldAliasStartQualifier();
		public abstract string FieldAliasEndQualifier();
		public abstract string ZeroOrMoreWildcardChar();
		public abstract string SingleCharWildcardChar();
		public abstract string EscapedZeroOrMoreWildcardChar();
		public abstract string EscapedSingleCharWildcardChar();
		public abstract string ObjectDelimiter();
		/// <summary>
		/// The clean methods take a possibly quoted name and return it with dialect-specific marks
		/// removed.
		/// </summary>
		public abstract string CleanFieldName(string fieldName);
		public abstract string CleanTableName(string tableName);
		public abstract DatabaseDialect Dialect();
	}
}
