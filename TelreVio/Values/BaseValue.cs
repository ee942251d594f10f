namespace TelreVio.Values
{
    /// <summary>
    /// Base for the different Values 
    /// </summary>
    public abstract class BaseValue : TelreVio.Expressions.BaseExpression
    {
    }
}
