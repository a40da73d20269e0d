// Stand-in for System.DirectoryServices.AccountManagement: a domain context and its users from the
// directory file (see Directory.cs).
namespace System.DirectoryServices.AccountManagement
{
    public enum ContextType
    {
        Machine = 0,
        Domain = 1,
        ApplicationDirectory = 2
    }

    public class PrincipalServerDownException : Exception
    {
        public PrincipalServerDownException(string message) : base(message)
        {
        }
    }

    public class PrincipalContext : IDisposable
    {
        internal DirectoryFile Directory { get; }

        public ContextType ContextType { get; }

        public string Name { get; }

        public PrincipalContext(ContextType contextType, string name)
        {
            ContextType = contextType;
            Name = name;
            Directory = DirectoryFile.Read();
            // As with a domain whose controller can't be reached.
            if (contextType == ContextType.Domain && !string.Equals(name, Directory.Domain, StringComparison.OrdinalIgnoreCase))
            {
                throw new PrincipalServerDownException($"The server could not be contacted for domain '{name}'.");
            }
        }

        public void Dispose()
        {
        }
    }

    public class UserPrincipal : IDisposable
    {
        private UserPrincipal(string domain, DirectoryServices.DirectoryUser user)
        {
            GivenName = user.GivenName;
            Surname = user.Surname;
            EmailAddress = user.EmailAddress;
            SamAccountName = user.SamAccountName;
            Sid = new AccountSid(domain + "\\" + user.SamAccountName);
        }

        public string GivenName { get; }

        public string Surname { get; }

        public string EmailAddress { get; }

        public string SamAccountName { get; }

        public AccountSid Sid { get; }

        /// <summary>Finds a user by "DOMAIN\name" or "name" in the context's domain; null when none.</summary>
        public static UserPrincipal FindByIdentity(PrincipalContext context, string identityValue)
        {
            var name = identityValue ?? throw new ArgumentNullException(nameof(identityValue));
            var slash = name.IndexOf('\\');
            if (slash >= 0)
            {
                if (!string.Equals(name.Substring(0, slash), context.Directory.Domain, StringComparison.OrdinalIgnoreCase))
                {
                    return null;
                }
                name = name.Substring(slash + 1);
            }
            // Only a bare or DOMAIN\-prefixed account name is matched, and the first of several
            // matches is taken, whatever the context type; the real FindByIdentity also accepts
            // forms such as a UPN or SID and throws on multiple matches.
            var user = context.Directory.Users.FirstOrDefault(u => string.Equals(u.SamAccountName, name, StringComparison.OrdinalIgnoreCase));
            return user == null ? null : new UserPrincipal(context.Directory.Domain, user);
        }

        public void Dispose()
        {
        }
    }

    /// <summary>A user's security identifier; it translates to the account name DOMAIN\name.</summary>
    public class AccountSid
    {
        private readonly string accountName;

        internal AccountSid(string accountName)
        {
            this.accountName = accountName;
        }

        /// <summary>The account name (off Windows System.Security.Principal's NTAccount can't be made).</summary>
        public AccountName Translate(Type targetType)
        {
            // The target type is ignored and the account name always comes back, where the real
            // SecurityIdentifier translates to the type asked for.
            return new AccountName(accountName);
        }
    }

    /// <summary>An account name DOMAIN\name.</summary>
    public class AccountName
    {
        private readonly string value;

        internal AccountName(string value)
        {
            this.value = value;
        }

        public string Value => value;

        public override string ToString() => value;
    }
}
