/*
 * Makes sure every administrator user name from the route authorization configuration exists in
 * the database as an enabled administrator. EnsureAdminUsersConfiguredInAppSettings reports
 * whether any names are configured. EnsureAdminUsersExistInDB creates, promotes or re-enables
 * users and saves once at the end.
 */
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Settings;

using FoxCentral.Web.StateManagement;

using FoxCentral.Domain;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.Helpers
{
    public class RootAdminCheckingHelper : IRootAdminCheckingHelper
    {
        private readonly FoxCentralContext context;
        private readonly IStateManagerClient stateManagerClient;
        public List<string> RootAdmins { get; }

        public RootAdminCheckingHelper(FoxCentralContext context, IStateManagerClient stateManagerClient, RouteAuthorizationConfiguration routeAuthorizationConfiguration)
        {
            this.context = context;
            this.stateManagerClient = stateManagerClient;

            RootAdmins = routeAuthorizationConfiguration.AdminUsers;
        }

        public bool EnsureAdminUsersConfiguredInAppSettings()
        {
            // Null and empty lists both count as not configured.
            if (RootAdmins == null || RootAdmins.Count == 0)
            {
                return false;
            }

            return true;
        }

        public bool EnsureAdminUsersExistInDB()
        {
            try
            {
                bool updated = false;
                // A null list throws here, and the catch turns that into false. Lookups query the
                // database, so a name listed twice is not matched against a user added earlier in
                // this loop and still unsaved.
                foreach (var admin in RootAdmins)
                {
                    var user = context.FoxCentralUsers.FirstOrDefault(u => u.UserName == admin);
                    if (user == null)
                    {
                        var foxUser = new FoxCentralUser()
                        {
                            UserName = admin,
                            Role = UserRole.Administrator,
                            Enabled = true
                        };
                        context.FoxCentralUsers.Add(foxUser);
                        // Blocks on the state manager update for each new user before SaveChanges;
                        // if saving later fails, this update has already run.
                        stateManagerClient.AddAdminUser().UpdateStateAsync().GetAwaiter().GetResult();
                        updated = true;
                        continue;
                    }

                    // Promoting a non-administrator also enables it, so a disabled user listed as
                    // an admin ends up active.
                    if (user.Role != UserRole.Administrator)
                    {
                        user.Role = UserRole.Administrator;
                        user.Enabled = true;
                        context.Update(user);
                        updated = true;
                        continue;
                    }

                    if (user.Role == UserRole.Administrator && !user.Enabled)
                    {
                        user.Enabled = true;
                        context.Update(user);
                        updated = true;
                        continue;
                    }
                }

                if (updated)
                {
                    context.SaveChanges();
                }
            }
            catch (Exception)
            {
                return false;
            }

            return true;
        }
    }
}
