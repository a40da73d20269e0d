/*
 * Two string constants naming databases, each value equal to its member name.
 */
namespace FoxCentral.Domain.Constants
{
    public class DatabaseNames
    {
        public const string RPACentralWeb = "RPACentralWeb";
        public const string RPACentralKeys = "RPACentralKeys";
    }
}
