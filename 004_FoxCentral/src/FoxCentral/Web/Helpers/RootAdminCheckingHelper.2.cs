/*
 * Checks the root admins listed in the application options in two ways. EnsureAdminUsersExistInDB
 * requires each listed admin to match a stored user by full name, email and employee id.
 * EnsureAdminUsersConfiguredInAppSettings first gathers directory entries for each admin, keyed by
 * the trimmed first and last names joined with %. It reads them from the domain when the machine
 * is joined to one, and from the local machine otherwise. It then requires a matching email,
 * source and validation-bypass flag, and logs the outcome.
 */
using FoxCentral.Web.ActiveDirectory;
using FoxCentral.Web.Providers;
using FoxCentral.Web.StartupConfiguration.Config.AppSettings;
using Microsoft.Extensions.Options;

namespace FoxCentral.Web.Helpers;

public class RootAdminCheckingHelper : IRootAdminCheckingHelper
{
    private readonly ApplicationInfoOptions _applicationInfoOptions;
    private readonly IUserService _userService;
    private readonly IADGroupAccountReader _adGroupAccountReader;
    private readonly IDomainHelper _domainHelper;
    private readonly IAppLogger _appLogger;
    private readonly IActiveDirectoryContextHelper _adContextHelper;
    private readonly IApplicationContext _context;

    public RootAdminCheckingHelper(
        IOptions<ApplicationInfoOptions> applicationInfoAccessor,
        IUserService userService,
        IADGroupAccountReader adGroupAccountReader,
        IDomainHelper domainHelper,
        IAppLogger appLogger, IActiveDirectoryContextHelper adContextHelper, IApplicationContext context)
    {
        _userService = userService;
        _applicationInfoOptions = applicationInfoAccessor.Value;
        _adGroupAccountReader = adGroupAccountReader;
        _domainHelper = domainHelper;
        _appLogger = appLogger;
        _adContextHelper = adContextHelper;
        _context = context;
    }

    public bool EnsureAdminUsersExistInDB()
    {
        var validFlag = true;
        // Waits synchronously on the user query through Result; root admins themselves are left
        // out of the users compared.
        var (usersFromDb, headers) = _userService.GetAllUsers(includeRootAdmins: false).Result;
        foreach (var adminUser in _applicationInfoOptions.RootAdminsList)
        {
            var (nameFoundInDb, emailFoundInDb, employeeIdFoundInDb) = FindMatchingUser(adminUser, usersFromDb, headers);

            // Any single mismatch makes the result false, but the loop carries on; an empty admin
            // list returns true.
            if (!nameFoundInDb || !emailFoundInDb || !employeeIdFoundInDb)
                validFlag = false;
        }

        return validFlag;
    }

    public bool EnsureAdminUsersConfiguredInAppSettings()
    {
        var failures = new List<string>();

        // Built once before the loop; every admin's entries come from this one map.
        var listOfUsers = GetUsers();
        
        lock (listOfUsers)
        {
            foreach (var rootAdmin in _applicationInfoOptions.RootAdminsList)
            {
                // The key format must match GetUsers: trimmed first and last names joined by %,
                // e.g. "First%Last".
                var fullName = rootAdmin.FirstName.Trim() + "%" + rootAdmin.LastName.Trim();
                // An admin with no key or an empty list adds no failure; only entries that were
                // found but all mismatch count as a failure.
                if (listOfUsers.TryGetValue(fullName, out var userInfoList) && userInfoList.Count > 0)
                    if (!UserInfoListContains(userInfoList, rootAdmin))
                        failures.Add("Email (or ADFS or SelfHosted or MachineValidationBypass) mismatch for \"" +
                                     fullName + "\"");
            }
        }

        return ReportMappingStatus(failures);
    }

    private Dictionary<string, List<UserInfoObj>> GetUsers()
    {
        // Keys ignore case, so "first%last" and "First%Last" share one entry.
        var users = new Dictionary<string, List<UserInfoObj>>(StringComparer.OrdinalIgnoreCase);
        
        if (_domainHelper.IsMachineOnDomain())
        {
            // On a domain, each admin is searched as "First Last" through one domain context,
            // which is disposed when this branch ends.
            var domain = _domainHelper.TryGetDomainName();

            using var principalContext = new System.DirectoryServices.AccountManagement.PrincipalContext(
                System.DirectoryServices.AccountManagement.ContextType.Domain, domain);
            
            foreach (var rootAdmin in _applicationInfoOptions.RootAdminsList)
            {
                var fullName = rootAdmin.FirstName.Trim() + "%" + rootAdmin.LastName.Trim();
                var adQuery = rootAdmin.FirstName + " " + rootAdmin.LastName;

                var adUser = _adContextHelper.GetUserInfo(adQuery, principalContext);
                if (adUser is not null)
                {
                    // A direct directory hit is recorded with source ADFS and the bypass off, and
                    // the group fallback below is skipped.
                    var adUserInfo = new UserInfoObj
                    {
                        FirstName = adUser.GivenName,
                        LastName = adUser.Surname,
                        Email = adUser.EmailAddress,
                        id = adUser.EmployeeId,
                        source = "ADFS",
                        IsMachineValidationBypassEnabled = false
                    };

                    if (!users.ContainsKey(fullName))
                        users.Add(fullName, new List<UserInfoObj>());

                    users[fullName].Add(adUserInfo);
                    continue;
                }

                // Without a direct hit, every member of the MainUsers and strictUsers groups is
                // filed under this admin's key, whatever that member's own name; a null group
                // result counts as empty.
                List<System.DirectoryServices.AccountManagement.UserPrincipal> uList =
                    _adGroupAccountReader.ReadGroupMembers("MainUsers",
                            _context.ApplicationInfo.WorkingDirectory!)
                        ?.ToList()
                    ?? [];
                uList.AddRange(
                    _adGroupAccountReader.ReadGroupMembers("strictUsers",
                            _context.ApplicationInfo.WorkingDirectory!) ?? new List<System.DirectoryServices.AccountManagement.UserPrincipal>());
                
                foreach (var user in uList)
                {
                    if (user == null) continue;
                    
                    // A null email becomes an empty string here, unlike the other branches, which
                    // copy it as it is.
                    var userEmail = user.EmailAddress ?? string.Empty;
                    
                    var uInfo = new UserInfoObj
                    {
                        FirstName = user.GivenName,
                        LastName = user.Surname,
                        Email = userEmail,
                        id = user.EmployeeId,
                        source = "ADFS",
                        IsMachineValidationBypassEnabled = false
                    };
                    
                    if (!users.ContainsKey(fullName))
                        users.Add(fullName, new List<UserInfoObj>());
                    
                    users[fullName].Add(uInfo);
                }
            }
        }
        else
        {
            // https://learn.microsoft.com/en-us/dotnet/api/system.directoryservices.accountmanagement.contexttype?view=dotnet-plat-ext-6.0
            using var principalContext = new System.DirectoryServices.AccountManagement.PrincipalContext(
                System.DirectoryServices.AccountManagement.ContextType.Machine);
            
            // Off the domain, the local machine context is searched by first name only.
            foreach (var rootAdmin in _applicationInfoOptions.RootAdminsList)
            {
                var fullName = rootAdmin.FirstName.Trim() + "%" + rootAdmin.LastName.Trim();

                var user = _adContextHelper.GetUserInfo(rootAdmin.FirstName, principalContext);
                if (user == null)
                {
                    // With no local match, every strictUsers member is filed under this admin's
                    // key as Self-Hosted; a null result adds nothing.
                    var strUserList = _adGroupAccountReader.ReadGroupMembers("strictUsers",
                        _context.ApplicationInfo.WorkingDirectory);
                    if (strUserList != null)
                    {
                        foreach (var suser in strUserList)
                        {
                            if (suser == null)
                                continue;

                            var userInfo = new UserInfoObj
                            {
                                FirstName = suser.GivenName,
                                LastName = suser.Surname,
                                Email = suser.EmailAddress,
                                id = suser.EmployeeId,
                                source = "Self-Hosted",
                                IsMachineValidationBypassEnabled =
                                    _applicationInfoOptions.MacValidationBypass
                            };

                            if (!users.ContainsKey(fullName))
                                users.Add(fullName, [])
                                    ;

                            users[fullName].Add(userInfo);
                        }
                    }
                }
                else
                {
                    // A local match is recorded as Self-Hosted, with the bypass flag taken from
                    // the options.
                    var userInfo = new UserInfoObj
                    {
                        FirstName = user.GivenName,
                        LastName = user.Surname,
                        Email = user.EmailAddress,
                        id = user.EmployeeId,
                        source = "Self-Hosted",
                        IsMachineValidationBypassEnabled =
                            _applicationInfoOptions.MacValidationBypass
                    };

                    if (!users.ContainsKey(fullName))
                        users.Add(fullName, []);

                    users[fullName].Add(userInfo);
                }
            }
        }

        return users;
    }

    private static bool UserInfoListContains(IReadOnlyList<UserInfoObj> userInfoList, RootAdmin rootAdmin)
    {
        // Matches on exact, case-sensitive email, the source label and the bypass flag; names are
        // not compared, since the list already belongs to one admin.
        return userInfoList.Any(u =>
            u.Email == rootAdmin.Email &&
            u.source == rootAdmin.source &&
            u.IsMachineValidationBypassEnabled == rootAdmin.MacValidationBypass);
    }

    private bool ReportMappingStatus(IList<string> failures)
    {
        // Any failure makes the report an ERROR and the result false; no failures gives an INFO
        // report.
        var isError = failures.Count > 0;
        var reportType = isError ? "ERROR" : "INFO";
        string reportMessage;

        if (isError)
        {
            var header = "Failed to fully map users.\r\n\r\nPlease check appSettings.json\r\n\r\n";
            // Each failure goes on its own line, prefixed by "& ".
            var failureInfo = string.Join("", failures.Select(r => $"\r\n& {r}"));
            reportMessage = header + failureInfo;
        }
        else
        {
            // E.g. three listed admins give "Mapped and validated 3 root admins".
            reportMessage = $"Mapped and validated {_applicationInfoOptions.RootAdminsList.Length} root admins";
        }

        // Logged through the app logger whether or not any failure occurred.
        _appLogger.LogDbWhenSqlConnectionOpen(reportType, reportMessage);

        return !isError;
    }

    private static (bool nameFound, bool emailFound, bool employeeIdFound) FindMatchingUser(RootAdmin adminUser, IEnumerable<User> usersFromDb, string[] headers)
    {
        bool nameFoundInDb, emailFoundInDb, employeeIdFoundInDb;
        string adminUserFullName = adminUser.FirstName + " " + adminUser.LastName;
        // Takes the first stored user whose first and last names, joined by a space, exactly equal
        // the admin's.
        var userFound = usersFromDb.FirstOrDefault(u => u.FirstName + " " + u.LastName == adminUserFullName);
        if(userFound is not null)
        {
            nameFoundInDb = true;

            if(userFound.Email == adminUser.Email)
            {
                emailFoundInDb = true;
            }
            else
            {
                emailFoundInDb = false;
            }

            if(userFound.EmployeeId == adminUser.EmployeeId)
            {
                employeeIdFoundInDb = true;
            }
            else
            {
                employeeIdFoundInDb = false;
            }
        }
        else
        {
            // With no name match, all three checks report not found.
            nameFoundInDb = false;
            emailFoundInDb = false;
            employeeIdFoundInDb = false;
        }
        return (nameFoundInDb, emailFoundInDb, employeeIdFoundInDb);
    }
}
