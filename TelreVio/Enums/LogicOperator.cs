/*
 * Declares the two connectives; And, valued zero, is the type's default.
 */
namespace TelreVio.Enums
{
	public enum LogicOperator
	{
		And,
		Or
	}
}
