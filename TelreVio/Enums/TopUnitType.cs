/*
 * Declares whether a top limit counts records or a percentage; Records is the default.
 */
namespace TelreVio.Enums
{
	public enum TopUnitType
	{
		Records,
		Percent
	}
}
