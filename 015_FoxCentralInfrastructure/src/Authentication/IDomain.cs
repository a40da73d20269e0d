/*
 * Abstraction over the joined domain's name lookup, implemented by Domain on Windows.
 */
namespace FoxCentral.Infrastructure.Authentication;

public interface IDomain
{
    public string GetComputerDomain();
}
