/*
 * Serves HTTP endpoints for user accounts: profiles, the user list, adding and deleting users,
 * role changes, username checks and per-user preferences. Each action hands the work to
 * IUserService. NotFoundException from the service becomes 404 and InvalidOperationException
 * becomes 400, though not every action catches them. Adding, deleting and role changes write an
 * audit log entry only after the service call succeeds, recording the caller's name and remote IP.
 * Adding users and changing roles are refused unless the host machine is on a domain. Preference
 * endpoints resolve a target user id and let callers reach only their own preferences unless the
 * Administrator policy passes.
 */
using FoxCentral.Domain;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Mvc;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json;
using System.Diagnostics.CodeAnalysis;



namespace FoxCentral.Web.Api
{
    [ApiController]
    [Produces("application/json")]
    [Route("api/users")]
    [ExcludeFromCodeCoverage]
    public class UsersController : ControllerBase
    {
        private IUserService userService;
        private readonly IDomainHelper domainHelper;
        private readonly IAuditLogService auditLogService;

        /// <summary>
        /// All three dependencies are required; a null one fails construction at once.
        /// </summary>
        public UsersController(IUserService userService, IDomainHelper domainHelper, IAuditLogService auditLogService)
        {
            this.userService = userService ?? throw new ArgumentNullException(nameof(userService));
            this.domainHelper = domainHelper ?? throw new ArgumentNullException(nameof(domainHelper));
            this.auditLogService = auditLogService ?? throw new ArgumentNullException(nameof(auditLogService));
        }

        /// <summary>
        /// Both route segments go unchanged to the service; a lookup miss comes back as 404 with
        /// the service's message.
        /// </summary>
        [HttpGet("domain/{domain}/name/{name}")]
        [Authorize(Policy = "ValidLicense")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        public async Task<ActionResult<UserViewModel>> GetUserProfile(string domain, string name)
        {
            try
            {
                var user = await userService.GetUserProfile(domain, name);
                return Ok(user);
            }
            catch (NotFoundException notFoundException)
            {
                return NotFound(notFoundException.Message);
            }
        }


        /// <summary>
        /// With several Authorize attributes, every listed policy must pass, so this needs both a
        /// valid license and an administrator.
        /// </summary>
        [HttpGet]
        [Authorize(Policy = "ValidLicense")]
        [Authorize(Policy = "Administrator")]
        [ProducesResponseType(200)]
        public async Task<ActionResult<List<FullUserViewModel>>> Get()
        {
            var users = await userService.GetUsers();
            return Ok(users);
        }

        [HttpGet("{username}")]
        [Authorize(Policy = "ValidLicense")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        public async Task<ActionResult<FullUserViewModel>> GetFullUserProfile(string username)
        {
            // Unlike GetCurrentFullUserProfile, this action has no catch block, so exceptions from
            // the service are not turned into 404 here.
            var user = await userService.GetFullUserProfile(username);
            return Ok(user);
        }

        [HttpGet("currentuser")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        public async Task<ActionResult<FullUserViewModel>> GetCurrentFullUserProfile()
        {
            // The profile is always the caller's own, taken from the authenticated principal's
            // name rather than from the route.
            var username = User.Identity.Name;

            try
            {
                var user = await userService.GetFullUserProfile(username);
                return Ok(user);
            }
            catch (NotFoundException notFoundException)
            {
                return NotFound(notFoundException.Message);
            }
        }

        [HttpPost]
        [Authorize(Policy = "Administrator")]
        [Authorize(Policy = "ValidLicense")]
        [ProducesResponseType(200)]
        [ProducesResponseType(400)]
        public async Task<ActionResult<FullUserViewModel>> AddUser(FullUserViewModel user)
        {
            // NOTE: Adding users will always be supported when an app instance is connected to
            // an active directory domain. Users can be added locally using the "standard" user mode.
            // However, we don't allow adds when the RPA host machine is NOT joined to a domain.
            // This is a corner case where an app instance could use the local "embedded" user mode
            // and some of the domain mode features.  To protect us from the app instance
            // performing an operation that the old authentication code can't reproduce when we
            // implement the AD version (adding and domain users in our example), we block the
            // operation with this refusal:
            //
            // This prevents hybrid user states and removes any confusion we might have with
            // that control-flow landmine.
            // 
            if (!domainHelper.IsMachineOnDomain())
            {
                return BadRequest("RPA Central hosting machine is not on a domain. Adding users is not allowed.");
            }

            try
            {
                // The user is added first, so a failed add (InvalidOperationException) skips the
                // audit entry and returns 400. DetailTwo serializes the submitted model with
                // Newtonsoft and doubles each double quote before wrapping it in quotes; for
                // example {"a":1} is stored as "{""a"":1}".
                var result = await userService.AddUser(user);

                // Save the audit log entry
                await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                {
                    AuditLogKind = AuditLogEventKind.UserCreated,
                    DetailOne = $"\"UserId: {result.Id} Username: {result.UserName}\"",
                    DetailTwo = "\"Schedule updated.  New value: " + JsonConvert.SerializeObject(user).Replace("\"", "\"\"") + "\"",
                    IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                    Username = User.Identity.Name

                });

                // Returns the service's result, which supplied the Id and UserName for the audit
                // entry.
                return Ok(result);
            }
            catch (InvalidOperationException invalidOperationException)
            {
                return BadRequest(invalidOperationException.Message);
            }
        }

        [HttpDelete("{userId}")]
        [Authorize(Policy = "Administrator")]
        [Authorize(Policy = "ValidLicense")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<ActionResult> DeleteUser(int userId)
        {
            // The acting administrator's name goes to DeleteUser along with the target id.
            var username = User.Identity.Name;

            try
            {
                // The name is read before DeleteUser runs so that the audit entry can still name
                // the removed user; reversing the order would look up a deleted record.
                string usernameToBeDeleted = (await userService.GetUserById(userId)).UserName;
                await userService.DeleteUser(userId, username);

                // Save the audit log entry
                await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                {
                    AuditLogKind = AuditLogEventKind.UserDeleted,
                    DetailOne = $"UserId: {userId} Username: {usernameToBeDeleted}",
                    IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                    Username = User.Identity.Name
                });

                // Success returns 204 with no body.
                return NoContent();
            }
            catch (NotFoundException notFoundException)
            {
                return NotFound(notFoundException.Message);
            }
            catch (InvalidOperationException invalidOperationException)
            {
                return BadRequest(invalidOperationException.Message);
            }
        }

        [HttpPut("update-role")]
        [Authorize(Policy = "Administrator")]
        [Authorize(Policy = "ValidLicense")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<ActionResult<FullUserViewModel>> UpdateRole([FromBody] UpdateUserRoleDto userRoleDto)
        {
            // The same domain check as in AddUser, done before any service call.
            if (!domainHelper.IsMachineOnDomain())
            {
                return BadRequest(
                    "RPAC hosting machine is not on a domain. Updating users is not allowed.");
            }

            var username = User.Identity.Name;
            try
            {
                // The role is updated first; the audit entry then looks up the user again by id to
                // record the username with the new role value.
                var result = await userService.UpdateUserRole(userRoleDto, username);

                // Save the audit log entry
                await auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
                {
                    AuditLogKind = AuditLogEventKind.UserRoleChanged,
                    DetailOne = $"\"UserId: {userRoleDto.UserId} Username: {(await userService.GetUserById(userRoleDto.UserId)).UserName}\"",
                    DetailTwo = $"\"Value: {userRoleDto.UserRole}\"",
                    IpAddress = HttpContext.Connection.RemoteIpAddress?.ToString(),
                    Username = User.Identity.Name
                });
                return Ok(result);
            }
            catch (NotFoundException)
            {
                // Unlike the other handlers, this 404 carries no message.
                return NotFound();
            }
            catch (InvalidOperationException invalidOperationException)
            {
                return BadRequest(invalidOperationException.Message);
            }

        }

        [HttpPost("validate-username")]
        [Authorize(Policy = "Administrator")]
        [Authorize(Policy = "ValidLicense")]
        [ProducesResponseType(200)]
        [ProducesResponseType(400)]
        public async Task<IActionResult> ValidateUsername([FromBody] string username)
        {
            // Success gives 200, Duplicate gives "User already exists", and every other status
            // falls to "Invalid username".
            var result = await userService.ValidateUsername(username);

            return result switch
            {
                ValidateUserStatus.Success => Ok(),
                ValidateUserStatus.Duplicate => BadRequest("User already exists"),
                _ => BadRequest("Invalid username"),
            };
        }

        [HttpGet("prefs")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<ActionResult<string>> GetUserPrefs([FromQuery]string? userId)
        {

            // Picks the target id: a blank query means the caller's own id; a value that isn't an
            // integer gives 400; otherwise the caller must pass CanAccessUserPrefs or gets 403.
            // For example, "7" sent by user 7 passes, while "7" sent by user 3 needs the
            // Administrator policy.
            int id = 0;
            // if no user id was found
            if (string.IsNullOrWhiteSpace(userId))
            {
                // grab the current user via the username then get the prefs for that user
                id = (await userService.GetUserByUsername(User.Identity.Name)).Id;
            }
            // else check if valid int
            else if (!int.TryParse(userId, out id))
            {
                // bad request
                return BadRequest();
            }
            else if (!await CanAccessUserPrefs(id))
            {
                return Forbid();
            }

            try
            {
                // Runs only after an id has been resolved and, for an explicit id, access has been
                // granted.
                var result = await userService.GetUserPrefs(id);
                return Ok(result);


            }
            catch (NotFoundException exception)
            {
                return NotFound(exception.Message);
            }
        }


        [HttpPut("prefs")]
        [ProducesResponseType(200)]
        [ProducesResponseType(404)]
        [ProducesResponseType(400)]
        public async Task<ActionResult<string>> UpdateUserPrefs([FromBody] UpdateUserPrefsDto userPrefsDto)
        {
            // A null UserId in the body means the caller's own preferences; an explicit id must
            // pass the same access check as GetUserPrefs.
            int id = 0;
            // if no user id was found
            if (userPrefsDto.UserId is null)
            {
                // grab the current user via the username then update the prefs for that user
                id = (await userService.GetUserByUsername(User.Identity.Name)).Id;
            }
            else
            {
                id = userPrefsDto.UserId.Value;
                if (!await CanAccessUserPrefs(id))
                {
                    return Forbid();
                }
            }

            // check if prefs are valid
            if (string.IsNullOrWhiteSpace(userPrefsDto.UserPrefs))
            {
                return BadRequest();
            }

            try
            {
                await userService.UpdateUserPrefs(id, userPrefsDto.UserPrefs);
                return Ok();
            }
            catch (NotFoundException exception)
            {
                return NotFound(exception.Message);
            }
            catch
            {
                return BadRequest();
            }
        }

        /// <summary>
        /// Returns true when the id is the caller's own; otherwise it evaluates the Administrator
        /// policy on demand. If the caller's user is not found, the null-conditional gives null,
        /// which never equals an int, so only administrators pass.
        /// </summary>
        private async Task<bool> CanAccessUserPrefs(int id)
        {
            var currentUserId = (await userService.GetUserByUsername(User.Identity.Name))?.Id;
            if (currentUserId == id)
            {
                return true;
            }

            // The authorization service is taken from the request's services here instead of being
            // injected through the constructor.
            var authorizationService = HttpContext.RequestServices.GetRequiredService<IAuthorizationService>();
            return (await authorizationService.AuthorizeAsync(User, "Administrator")).Succeeded;
        }
    }
}
