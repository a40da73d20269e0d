/*
 * Tags variable value types; the nine aliases collapse onto the five base values, Str at 0 through
 * Bln at 4.
 */
namespace FoxCentral.Domain
{
    public enum CVariableDataType
    {
        Str,
        Int,
        Dbl,
        Dat,
        Bln,
        String = Str,
        Text = Str,
        Integer = Int,
        Number = Int,
        Double = Dbl,
        Decimal = Dbl,
        DateTime = Dat,
        Bool = Bln,
        Boolean = Bln,
    }
}
