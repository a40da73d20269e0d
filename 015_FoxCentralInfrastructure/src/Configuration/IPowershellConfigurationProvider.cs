/*
 * Supplies the file system path of the PowerShell executable to run.
 */
using FoxCentral.Infrastructure.Configuration;

namespace FoxCentral.Infrastructure.Configuration;

public interface IPowershellConfigurationProvider
{
    string GetPowershellExePath();
}
