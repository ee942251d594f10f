/*
 * Declares three choices: the date only, the time only, or both.
 */
namespace TelreVio.Enums
{
	public enum GenericDateTimeType
	{
		UseDate,
		UseTime,
		UseDateAndTime
	}
}
