/*
 * Declares two sort directions; Ascending, valued zero, is the type's default.
 */
namespace TelreVio.Enums
{
	public enum SortingType
	{
		Ascending,
		Descending
	}
}
