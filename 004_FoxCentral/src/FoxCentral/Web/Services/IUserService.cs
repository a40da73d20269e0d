/*
 * Declares async user operations: profile lookup, listing, adding, deleting, role changes,
 * username validation and cleaning, lookup by id or username, botflow access checks, and reading
 * and writing a per-user preference string. Every member returns a Task.
 */
using FoxCentral.Domain;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;

namespace FoxCentral.Web.Services
{
    public interface IUserService
    {
        Task<UserViewModel> GetUserProfile(string domain, string name);

        Task<List<FullUserViewModel>> GetUsers();

        Task<FullUserViewModel> GetFullUserProfile(string username);

        Task<FullUserViewModel> AddUser(FullUserViewModel user);

        Task DeleteUser(int toBeDeletedUserId, string currentUsername);

        Task<FullUserViewModel> UpdateUserRole(UpdateUserRoleDto userRoleDto, string username);

        Task<ValidateUserStatus> ValidateUsername(string username);

        Task<FoxCentralUser> GetUserById(int id);

        Task<FoxCentralUser> GetUserByUsername(string username);

        /// <summary>
        /// The three access checks take their target in different forms: a Job object, a Project
        /// object, or a bare instance id.
        /// </summary>
        Task<bool> IsUserAllowedToAccessBotflow(Job job, string username);

        Task<bool> IsUserAllowedToAccessBotflowContent(Project project, string username);

        Task<bool> IsUserAllowedToAccessBotflowInstance(int instanceId, string username);

        Task<ValidateUserResult> ValidateAndCleanUsername(string username);

        Task<string> GetUserPrefs(int userId);
        Task<bool> UpdateUserPrefs(int userId, string userPrefs);
    }
}
