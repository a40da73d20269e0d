/*
 * Caches two connection strings and three database server values (server name, username,
 * password), each backed by its own local-machine credential store entry. The constructor loads
 * all five entries in order. The setters update the cache first and then save each entry, and the
 * clear methods blank the cache and delete the entries. The getters and the Is...Set checks read
 * only the cached fields and never the store.
 */
using CredentialManagement;

namespace FoxCentral.Infrastructure.Common.Providers;

public class SqlConfigurationProvider : ISqlConfigurationProvider
{
    private string _rpacWebConnectionString;
    private string _rpacKeysConnectionString;
    private string _rpacDbServerName;
    private string _rpacDbUsername;
    private string _rpacDbPassword;

    /// <summary>
    /// Entries load one after another, so the first Load that throws skips the remaining entries.
    /// That failure is rethrown as one exception carrying only its message.
    /// </summary>
    public SqlConfigurationProvider()
    {
        try
        {
            using var cred1 = CreateCredential("Cytemex.RPA.RPACentral.RPACentralWebConnectionString", "RPACentralWebConnectionString");
            cred1.Load();
            _rpacWebConnectionString = cred1.Password;
            
            using var cred2 = CreateCredential("Cytemex.RPA.RPACentral.RPACentralKeysConnectionString", "RPACentralKeysConnectionString");
            cred2.Load();
            _rpacKeysConnectionString = cred2.Password;
            
            using var cred4 = CreateCredential("Cytemex.RPA.RPACentral.RpacDbServerName", "RpacDbServerName");
            cred4.Load();
            _rpacDbServerName = cred4.Password;
            
            using var cred5 = CreateCredential("Cytemex.RPA.RPACentral.RpacDbUsername", "RpacDbUsername");
            cred5.Load();
            _rpacDbUsername = cred5.Password;
            
            using var cred6 = CreateCredential("Cytemex.RPA.RPACentral.RpacDbPassword", "RpacDbPassword");
            cred6.Load();
            _rpacDbPassword = cred6.Password;
        }
        catch (Exception ex)
        {
            throw new Exception($"Failed to load SQL config from credential store. Error: {ex.Message}.");
        }
    }

    /// <summary>
    /// Each entry is identified by its target. The username repeats the last segment of the target,
    /// and the Password field carries the stored value.
    /// </summary>
    private Credential CreateCredential(string target, string username) =>
        new()
        {
            Target = target, Username = username, PersistanceType = PersistanceType.LocalComputer,
        };

    /// <summary>
    /// Only the two connection strings are blanked and removed, and the server info is left
    /// untouched.
    /// </summary>
    public void ClearRpacDbConnectionStrings()
    {
        _rpacWebConnectionString = string.Empty;
        _rpacKeysConnectionString = string.Empty;
        
        using var cred1 = CreateCredential("Cytemex.RPA.RPACentral.RPACentralWebConnectionString", "RPACentralWebConnectionString");
        cred1.Delete();
        
        using var cred2 = CreateCredential("Cytemex.RPA.RPACentral.RPACentralKeysConnectionString", "RPACentralKeysConnectionString");
        cred2.Delete();
    }
    
    /// <summary>
    /// Counterpart of ClearRpacDbConnectionStrings for the three server values, leaving the
    /// connection strings as they are.
    /// </summary>
    public void ClearRpacDbServerInfo()
    {
        _rpacDbServerName = string.Empty;
        _rpacDbUsername = string.Empty;
        _rpacDbPassword = string.Empty;
        
        using var cred1 = CreateCredential("Cytemex.RPA.RPACentral.RpacDbServerName", "RpacDbServerName");
        cred1.Delete();
        
        using var cred2 = CreateCredential("Cytemex.RPA.RPACentral.RpacDbUsername", "RpacDbUsername");
        cred2.Delete();
        
        using var cred3 = CreateCredential("Cytemex.RPA.RPACentral.RpacDbPassword", "RpacDbPassword");
        cred3.Delete();
    }

    /// <summary>
    /// The tuples are ordered (web, keys) and (server, username, password), and they hold empty
    /// strings after the matching Clear.
    /// </summary>
    public (string, string) GetRpacDbConnectionStrings() => (_rpacWebConnectionString, _rpacKeysConnectionString);
    public (string, string, string) GetRpacDbServerInfo() => (_rpacDbServerName, _rpacDbUsername, _rpacDbPassword);

    /// <summary>
    /// Both strings must be non-blank, so a set web string with a keys string of "  " gives false.
    /// </summary>
    public bool IsRpacDbConnectionStringsSet() => 
        !string.IsNullOrWhiteSpace(_rpacWebConnectionString) && 
        !string.IsNullOrWhiteSpace(_rpacKeysConnectionString);

    public bool IsRpacDbServerInfoSet() =>
        !string.IsNullOrWhiteSpace(_rpacDbServerName) &&
        !string.IsNullOrWhiteSpace(_rpacDbUsername) &&
        !string.IsNullOrWhiteSpace(_rpacDbPassword);

    /// <summary>
    /// The cache takes all three values before any save. If a later Save throws, the cache holds
    /// the new values while the store holds only those saved so far.
    /// </summary>
    public void SetRpacDbServerInfo(string serverName, string username, string password)
    {
        _rpacDbServerName = serverName;
        _rpacDbUsername = username;
        _rpacDbPassword = password;
        
        using var cred1 = CreateCredential("Cytemex.RPA.RPACentral.RpacDbServerName", "RpacDbServerName");
        cred1.Password = serverName;
        cred1.Save();
        
        using var cred2 = CreateCredential("Cytemex.RPA.RPACentral.RpacDbUsername", "RpacDbUsername");
        cred2.Password = username;
        cred2.Save();
        
        using var cred3 = CreateCredential("Cytemex.RPA.RPACentral.RpacDbPassword", "RpacDbPassword");
        cred3.Password = password;
        cred3.Save();
    }

    /// <summary>
    /// Same order as SetRpacDbServerInfo: the cache first, then the web entry, then the keys entry.
    /// </summary>
    public void SetRpacConnectionStrings(string rpacWebDbConnectionString, string rpacKeysDbConnectionString)
    {
        _rpacWebConnectionString = rpacWebDbConnectionString;
        _rpacKeysConnectionString = rpacKeysDbConnectionString;
        
        using var cred1 = CreateCredential("Cytemex.RPA.RPACentral.RPACentralWebConnectionString", "RPACentralWebConnectionString");
        cred1.Password = rpacWebDbConnectionString;
        cred1.Save();
        
        using var cred2 = CreateCredential("Cytemex.RPA.RPACentral.RPACentralKeysConnectionString", "RPACentralKeysConnectionString");
        cred2.Password = rpacKeysDbConnectionString;
        cred2.Save();
    }

    /// <summary>
    /// Same test as IsRpacDbConnectionStringsSet with the operands swapped, so the two always
    /// agree.
    /// </summary>
    public bool IsAdvancedSqlConfigured() =>
        !string.IsNullOrWhiteSpace(_rpacKeysConnectionString)
        && !string.IsNullOrWhiteSpace(_rpacWebConnectionString);
}
