/*
 * Checks the configured root admins against the database and the directory.
 */
namespace FoxCentral.Web.Helpers;

public interface IRootAdminCheckingHelper
{
    bool EnsureAdminUsersExistInDB();
    bool EnsureAdminUsersConfiguredInAppSettings();
}
