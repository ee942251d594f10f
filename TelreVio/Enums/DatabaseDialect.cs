/*
 * Names four SQL dialects; the providers here report three of them through Dialect.
 */
namespace TelreVio.Enums
{
	public enum DatabaseDialect
	{
		MSSQL,
		SQLite,
		MSACCESS,
		PostgreSQL
	}
}
