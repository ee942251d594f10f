namespace TelreVio.Statements
{
    /// <summary>
    /// Base for the different Statements 
    /// </summary>
    public abstract class BaseStatement : TelreVio.Expressions.BaseExpression
    {
        /// <summary>
        /// Builds the statement 
        /// </summary>
        /// <returns>The string representing the value returned by the statement</returns>
        public string Build()
        {
            // Builds with whatever provider is currently set in Settings.Provider, so the same
            // statement can yield different text depending on global state at call time.
            return this.ExpressionValue();
        }

        /// <summary>
        /// Builds the statement for the selected provider
        /// </summary>
        /// <param name="Provider">The provider used for building the statement</param>
        /// <returns>The string representing the value returned by the statement</returns>
        public string Build(TelreVio.Provider.BaseProvider Provider)
        {
            // Swaps the global provider for the duration of the build and then restores it, also
            // when ExpressionValue throws.
            Provider.BaseProvider previousProvider = TelreVio.Settings.Provider;
            TelreVio.Settings.Provider = Provider;
            try
            {
                return ExpressionValue();
            }
            finally
            {
                TelreVio.Settings.Provider = previousProvider;
            }
        }

    }
}
