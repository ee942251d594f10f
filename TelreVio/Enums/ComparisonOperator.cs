/*
 * Declares ten comparison kinds: equality, pattern matching, ordering and set membership.
 */
namespace TelreVio.Enums
{
	public enum ComparisonOperator
	{
		EqualsTo,
		NotEquals,
		Like,
		NotLike,
		GreaterThan,
		GreaterOrEquals, 
		LessThan,
		LessOrEquals,
		In,
		NotIn
	}
}
