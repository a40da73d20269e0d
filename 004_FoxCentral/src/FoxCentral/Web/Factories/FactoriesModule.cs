/*
 * An empty class with no members or behaviour.
 */
namespace FoxCentral.Web.Factories
{
    public class FactoriesModule
    {
    }
}
