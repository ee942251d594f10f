namespace TelreVio.Enums
{
	/// <summary>
	/// Decides whether combining two result sets removes repeated rows.
	/// </summary>
	public enum UnionType
	{
		Distinct,	// Duplicated record will be removed
		All			// Duplicated record will be remained
	}
}
