/*
 * Process-wide static options read during rendering: the active provider and line-break
 * formatting.
 */
namespace TelreVio
{
    public class Settings
    {
        public Settings()
        {
        }

        public static TelreVio.Provider.BaseProvider Provider = new TelreVio.Provider.SQLiteProvider();

        public static bool BuildFormattedStatements = false;
    }
}
