/*
 * Contract to run a command or a PowerShell script file.
 */
namespace FoxCentral.Infrastructure.Services;

public interface IProcessService
{
    void ExecuteCommand(string command);
    void ExecutePowershellScriptFile(string scriptFilePath, string args = null);
}
