/*
 * Declares four join kinds: inner, outer, left and right.
 */
namespace TelreVio.Enums
{
	public enum JoinType
	{
		InnerJoin,
		OuterJoin,
		LeftJoin,
		RightJoin
	}
}
