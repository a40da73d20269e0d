/*
 * Serves a JSON HTTP API over stored credentials. It lists credentials according to the requesting
 * user's role and returns single credentials with the password and additional-field values
 * decrypted through the encrypted-file service. It also lists the designers linked to credentials,
 * and creates, updates, re-permissions and deletes credentials. Most actions load a user by the id
 * in the route, branch on that user's UserRole, and query the Credentials,
 * CredentialsAdditionalField, CredentialUsers and FoxCentralUsers sets of one shared EF Core
 * context. Writes encrypt secrets before saving, fill in and store missing user names through the
 * full-user mapper, and end with an audit event carrying the caller's remote IP. Every action
 * catches any exception and answers 500 with a fixed message.
 */
using FoxCentral.Domain;
using FoxCentral.Domain.ErrorHandling;
using FoxCentral.Infrastructure.Common;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Infrastructure.Services;
using FoxCentral.Web.Api;
using FoxCentral.Web.Controllers;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using FoxCentral.Web.Services;
using Microsoft.AspNetCore.Http;
using Microsoft.AspNetCore.Mvc;
using Microsoft.EntityFrameworkCore;
using Microsoft.Extensions.Logging;
using System;
using System.Collections.Generic;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.Threading.Tasks;

namespace FoxCentral.Web.Api
{

  /// <summary>
  /// Every action sits under api/credentials, and all but the delete action carry the acting user's
  /// id as a route segment rather than taking it from the request's identity. Responses are
  /// declared as JSON.
  /// </summary>
  [Route("api/credentials")]
  [ApiController]
  [ExcludeFromCodeCoverage]
  [Produces("application/json")]
  public class CredentialsController : ControllerBase
  {
    /// <summary>
    /// One context instance serves the whole request. Each SaveChangesAsync commits everything
    /// tracked so far, including entities changed earlier in the same action.
    /// </summary>
    private readonly FoxCentralContext foxCentralContext;
    private readonly Microsoft.Extensions.Logging.ILogger<CredentialsController> logger;
    private readonly IEncryptedFileService encryptedFileService;
    /// <summary>
    /// Turns users into FullUserViewModel entries with first and last names. Callers that pass a
    /// one-user list read element 0, so for a single user the mapper must return at least one
    /// entry.
    /// </summary>
    private readonly IMapper<List<FoxCentralUser>, List<FullUserViewModel>> fullUserViewModelListMapper;
    private readonly IAuditLogService auditLogService;

    /// <summary>
    /// The logger factory, the encrypted-file service, the mapper and the audit service each throw
    /// ArgumentNullException when null. The logger is created from the factory instead of being
    /// injected directly.
    /// </summary>
    public CredentialsController(FoxCentralContext foxCentralContext,
      Microsoft.Extensions.Logging.ILoggerFactory loggerFactory,
      IEncryptedFileService encryptedFileService,
      IMapper<List<FoxCentralUser>, List<FullUserViewModel>> fullUserViewModelListMapper,
      IAuditLogService auditLogService
      )
    {
      this.foxCentralContext = foxCentralContext;
      this.logger = loggerFactory != null ? loggerFactory.CreateLogger<CredentialsController>() : throw new ArgumentNullException(nameof(loggerFactory));
      this.encryptedFileService = encryptedFileService ?? throw new ArgumentNullException(nameof(encryptedFileService));
      this.fullUserViewModelListMapper = fullUserViewModelListMapper ?? throw new ArgumentNullException(nameof(fullUserViewModelListMapper));
      this.auditLogService = auditLogService ?? throw new ArgumentNullException(nameof(auditLogService));
    }

    /// <summary>
    /// Lists credential metadata only: no password, and additional fields carry just their id and
    /// name. The route segment userId binds to the parameter UserId because route binding ignores
    /// case.
    /// </summary>
    [HttpGet("GetCredentialsByUser/{userId:int}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<ActionResult<IList<CredentialsViewModel>>> GetCredentialsByUser(int UserId)
    {
      try
      {
        // A missing user yields 404 before any role logic runs.
        var user = await this.foxCentralContext.FoxCentralUsers.FirstOrDefaultAsync(x => x.Id == UserId);

        if (user == null)
        {
          this.logger.LogInformation($"RPA Central User(FoxcentralUser) with id = {UserId}, was not found.");
          return this.NotFound("RPA Central User was not found.");
        }

        this.logger.LogInformation($"Received request to get Credentials for {user.UserName}");

        // The role decides the result set. Administrators see every credential, Designers see a
        // filtered set, and Participants and any other role get 403.
        switch (user.Role)
        {
          case UserRole.Administrator:
            this.logger.LogInformation("User is an Admin, Return all Credentials.");

            // The whole Select, including the nested AdditionalFields projection, is translated
            // into a database query, so only these columns are read. No Where clause is applied,
            // so all credentials are returned.
            var AdminCredentialList = await this.foxCentralContext.Credentials.Select(c => new CredentialsViewModel
            {
              Id = c.Id,
              Username = c.Username,
              Name = c.Name,
              Description = c.Description,
              CreatedBy = c.CreatedBy,
              CreatedDate = c.CreatedDate,
              EditedBy = c.EditedBy,
              LastEditedDate = c.LastEditedDate,
              AdditionalFields = c.AdditionalFields.Select(x => new AdditionalFieldViewModel
              {
                Id = x.Id,
                Name = x.Name
              }).ToList()
            }).ToListAsync();

            this.logger.LogInformation($"Successfully retrieved {AdminCredentialList.Count} Credentials.");
            return Ok(AdminCredentialList);

          case UserRole.Designer:
            // A credential is visible when AllDesignersAllowed is set, or when a CredentialUsers
            // row links it to this user (translated as an EXISTS subquery). Example: credential 7
            // with AllDesignersAllowed false and links (7,3) and (7,5) is returned for user 5 but
            // not for user 4.
            this.logger.LogInformation("User is a Designer, Return only Credentials the Designer has access to.");

            //if AllDesignerAllowed = true or 
            var UserCredentialList = await this.foxCentralContext
            .Credentials
            .Where(c => c.AllDesignersAllowed || this.foxCentralContext.CredentialUsers.Any(cu => cu.CredentialId == c.Id && cu.UserId == UserId))
            .Select(c => new CredentialsViewModel
            {
              Id = c.Id,
              Username = c.Username,
              Name = c.Name,
              Description = c.Description,
              CreatedBy = c.CreatedBy,
              CreatedDate = c.CreatedDate,
              EditedBy = c.EditedBy,
              LastEditedDate = c.LastEditedDate,
              AdditionalFields = c.AdditionalFields.Select(x => new AdditionalFieldViewModel
              {
                Id = x.Id,
                Name = x.Name
              }).ToList()
            }).ToListAsync();
            this.logger.LogInformation($"Successfully retrieved {UserCredentialList.Count} Credentials.");
            return Ok(UserCredentialList);

          // Participants are refused here with 403, unlike the name-based decrypted lookup, which
          // lets them through.
          case UserRole.Participant:
            this.logger.LogInformation("User is a Participant, Return no Credentials.");
            return this.StatusCode(StatusCodes.Status403Forbidden, "Access Denied for Participant role.");

          default:
            this.logger.LogInformation("User has an unknown role.");
            return this.StatusCode(StatusCodes.Status403Forbidden, "Access Denied for Unknown role.");
        }
      }
      catch (Exception ex)
      {
        this.logger.LogError($"The following Error occured while retrieving the Credentials for UserId = {UserId} :", ex);
        // Any failure, including a database error, collapses to this 500 with a fixed text, so no
        // exception detail reaches the client.
        return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while retrieving credentials.");
      }
    }

    /// <summary>
    /// Uses the same user lookup and role switch as the plain listing but projects into
    /// BotCredentialsViewModel with only the id, the name and the additional-field names. No
    /// password or field value is selected in this list.
    /// </summary>
    [HttpGet("GetDecryptedCredentialsByUser/{userId:int}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<ActionResult<IList<CredentialsViewModel>>> GetDecryptedCredentialsByUser(int UserId)
    {
      try
      {
        var user = await this.foxCentralContext.FoxCentralUsers.FirstOrDefaultAsync(x => x.Id == UserId);

        if (user == null)
        {
          this.logger.LogInformation($"RPA Central User(FoxcentralUser) with id = {UserId}, was not found.");
          return this.NotFound("RPA Central User was not found.");
        }

        this.logger.LogInformation($"Received request to get Credentials for {user.UserName}");

        switch (user.Role)
        {
          case UserRole.Administrator:
            this.logger.LogInformation("User is an Admin, Return all Credentials.");

            // Ok wraps the list as an object result, so the JSON follows the
            // BotCredentialsViewModel shape rather than the declared CredentialsViewModel type.
            var AdminCredentialList = await this.foxCentralContext.Credentials.Select(c => new BotCredentialsViewModel
            {
              Id = c.Id,
              Name = c.Name,
              AdditionalFields = c.AdditionalFields.Select(x => new AdditionalFieldViewModel
              {
                Id = x.Id,
                Name = x.Name
              }).ToList()
            }).ToListAsync();

            this.logger.LogInformation($"Successfully retrieved {AdminCredentialList.Count} Credentials.");
            return Ok(AdminCredentialList);

          // The Designer projection sets only Name on each additional field, so the field Id keeps
          // its default value in this response.
          case UserRole.Designer:
            this.logger.LogInformation("User is a Designer, Return only Credentials the Designer has access to.");

            //if AllDesignerAllowed = true or 
            var UserCredentialList = await this.foxCentralContext
            .Credentials
            .Where(c => c.AllDesignersAllowed || this.foxCentralContext.CredentialUsers.Any(cu => cu.CredentialId == c.Id && cu.UserId == UserId))
            .Select(c => new BotCredentialsViewModel
            {
              Id = c.Id,
              Name = c.Name,
              AdditionalFields = c.AdditionalFields.Select(x => new AdditionalFieldViewModel
              {
                Name = x.Name
              }).ToList()
            }).ToListAsync();
            this.logger.LogInformation($"Successfully retrieved {UserCredentialList.Count} Credentials.");
            return Ok(UserCredentialList);

          case UserRole.Participant:
            this.logger.LogInformation("User is a Participant, Return no Credentials.");
            return this.StatusCode(StatusCodes.Status403Forbidden, "Access Denied for Participant role.");

          default:
            this.logger.LogInformation("User has an unknown role.");
            return this.StatusCode(StatusCodes.Status403Forbidden, "Access Denied for Unknown role.");
        }
      }
      catch (Exception ex)
      {
        this.logger.LogError($"The following Error occured while retrieving the Credentials for UserId = {UserId} :", ex);
        return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while retrieving credentials.");
      }
    }

    /// <summary>
    /// Looks a credential up by id alone. UserId is used only in the error log, and no role or link
    /// check is made here.
    /// </summary>
    [HttpGet("GetCredentialByCredentialId/{userId:int}/{credentialId:int}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<ActionResult<CredentialsViewModel>> GetCredentialByCredentialId(int UserId, int CredentialId)
    {
      try
      {
        this.logger.LogInformation($"Received request to get Credentials with Id = {CredentialId}");

        // FirstOrDefaultAsync gives null when no row has this id, which leads to the 404 below.
        var credential = await foxCentralContext.Credentials.Where(c => c.Id == CredentialId)
          .Select(c => new CredentialsViewModel
          {
            Id = c.Id,
            Username = c.Username,
            Name = c.Name,
            Description = c.Description,
            CreatedBy = c.CreatedBy,
            CreatedDate = c.CreatedDate,
            EditedBy = c.EditedBy,
            LastEditedDate = c.LastEditedDate,
            AdditionalFields = c.AdditionalFields.Select(x => new AdditionalFieldViewModel
            {
              Id = x.Id,
              Name = x.Name
            }).ToList()
          }).FirstOrDefaultAsync();

        if (credential == null)
        {
          this.logger.LogError($"Credential with id = {CredentialId} was not found.");
          return this.NotFound("Credential was not found.");
        }

        return this.Ok(credential);
      }
      catch (Exception ex)
      {
        this.logger.LogError($"The following Error occured while retrieving the Credential with CredentialId = {CredentialId} and with UserId = {UserId} :", ex);
        return this.StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while retrieving the credential");
      }
    }

    /// <summary>
    /// Returns one credential with its password and field values decrypted. The route user must
    /// exist, must be the signed-in user, and must pass the role filter before the row is read.
    /// </summary>
    [HttpGet("GetDecryptedCredentialByCredentialId/{userId:int}/{credentialId:int}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(403)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<ActionResult<CredentialsViewModel>> GetDecryptedCredentialByCredentialId(int UserId, int CredentialId)
    {
      try
      {
        this.logger.LogInformation($"Received request to get Credentials with Id = {CredentialId}");

        // The user is only read here, so AsNoTracking keeps the entity out of the change tracker.
        var user = await this.foxCentralContext.FoxCentralUsers.AsNoTracking().FirstOrDefaultAsync(x => x.Id == UserId);

        if (user == null)
        {
          this.logger.LogInformation("RPA Central User(FoxCentralUser) with id = {UserId} was not found.", UserId);
          return this.NotFound("RPA Central User was not found.");
        }

        // The role and access below are the signed-in user's, so the id must be theirs.
        if (user.UserName != this.User.Identity?.Name)
        {
          // The comparison is an ordinal, case-sensitive string compare. Example: route id 12
          // whose UserName differs from User.Identity.Name, even only in letter case, gets 403. A
          // request with no identity name (null) also gets 403, because a user loaded here always
          // compares against null as different unless its UserName is null too.
          return this.StatusCode(StatusCodes.Status403Forbidden, "Access Denied.");
        }

        // The query starts as the single credential with this id. The role cases below can only
        // narrow it, so a designer without access ends with zero rows and a 404, not a 403.
        var baseQuery = foxCentralContext.Credentials.Where(c => c.Id == CredentialId);

        switch (user.Role)
        {
          // Administrators get no extra filter.
          case UserRole.Administrator:
            break;

          // Same visibility rule as the listings: the all-designers flag, or a CredentialUsers
          // link between this credential and this user.
          case UserRole.Designer:
            baseQuery = baseQuery
              .Where(c => c.AllDesignersAllowed || this.foxCentralContext.CredentialUsers.Any(cu => cu.CredentialId == c.Id && cu.UserId == UserId));
            break;

          // Participants add no filter, so their query is the same as an administrator's.
          case UserRole.Participant:
            break;

          // Roles outside the three known values stop here with 403 before any credential is read.
          default:
            this.logger.LogInformation("Access denied: unknown role for UserId = {UserId}", UserId);
            return this.StatusCode(StatusCodes.Status403Forbidden, "Access Denied for Unknown role.");
        }

        // DecryptPassword cannot be translated to SQL. EF Core runs it on the loaded ciphertext in
        // this final projection, once for the password and once per additional field.
        var credential = await baseQuery
          .Select(c => new BotCredentialsViewModel
          {
            Id = c.Id,
            Username = c.Username,
            Name = c.Name,
            Password = this.encryptedFileService.DecryptPassword(c.Password),
            AdditionalFields = c.AdditionalFields.Select(x => new AdditionalFieldViewModel
            {
              Id = x.Id,
              Name = x.Name,
              Value = this.encryptedFileService.DecryptPassword(x.Value),
            }).ToList()
          }).FirstOrDefaultAsync();

        // Null covers both a credential id that does not exist and one a designer may not see, so
        // the two cases cannot be told apart from the response.
        if (credential == null)
        {
          this.logger.LogError($"Credential with id = {CredentialId} was not found.");
          return this.NotFound("Credential was not found.");
        }

        return this.Ok(credential);
      }
      catch (Exception ex)
      {
        this.logger.LogError($"The following Error occured while retrieving the Credential with CredentialId = {CredentialId} and with UserId = {UserId} :", ex);
        return this.StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while retrieving the credential");
      }
    }

    // Get Decrypted Credential by Name for a specific User
    [HttpGet("GetDecryptedCredentialByCredentialName/{userId:int}/{credentialName}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(403)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<ActionResult<CredentialsViewModel>> GetDecryptedCredentialByCredentialName(int UserId, string CredentialName)
    {
      // Finds a credential by name without regard to case, then decrypts it in memory. It applies
      // the same user, identity and role checks as the id-based decrypted lookup.
      try
      {
        // The route value is required, but it may still be spaces only. Such a value gets 400
        // before any database access.
        if (string.IsNullOrWhiteSpace(CredentialName))
        {
          logger.LogWarning("Empty credential name provided by UserId = {UserId}", UserId);
          return BadRequest("Credential name is required.");
        }

        // Trims the name and lowercases it with the invariant culture. Example: "  Mail Bot "
        // becomes "mail bot", and that is what the stored names are compared against.
        var normalizedName = CredentialName.Trim().ToLowerInvariant();

        var user = await this.foxCentralContext.FoxCentralUsers.AsNoTracking().FirstOrDefaultAsync(x => x.Id == UserId);

        if (user == null)
        {
          logger.LogInformation("RPA Central User(FoxCentralUser) with id = {UserId} was not found.",
            UserId);
          return this.NotFound("RPA Central User was not found.");
        }

        // The role and access below are the signed-in user's, so the id must be theirs.
        if (user.UserName != this.User.Identity?.Name)
        {
          // Same ordinal, case-sensitive identity check as the id-based decrypted lookup: a
          // mismatch or a missing identity name gives 403.
          return this.StatusCode(StatusCodes.Status403Forbidden, "Access Denied.");
        }

        this.logger.LogInformation("GetDecryptedCredentialByCredentialName: request for '{CredentialName}' by {UserName} (Role: {Role})",
        CredentialName, user.UserName, user.Role);

        // The stored name is lowered in the query, but it is not trimmed, so a stored "Mail Bot "
        // does not match. Include loads the additional fields because the mapping to the result
        // happens in memory below, not inside the query. AsNoTracking keeps the loaded entities
        // out of the change tracker.
        var baseQuery = this.foxCentralContext.Credentials
        .AsNoTracking()
        .Include(c => c.AdditionalFields)
        .Where(c => c.Name.ToLower() == normalizedName);

        switch (user.Role)
        {
          case UserRole.Administrator:
            this.logger.LogInformation("User is an Admin, Return all Credentials.");
            break;

          case UserRole.Designer:
            this.logger.LogInformation("User is a Designer, Return only Credentials the Designer has access to.");

            //if AllDesignerAllowed = true or 
            baseQuery = baseQuery.
            Where(c => c.AllDesignersAllowed || this.foxCentralContext.CredentialUsers.Any(cu => cu.CredentialId == c.Id && cu.UserId == UserId));
            break;

          // Participants pass with no filter, so they can read any credential by name, decrypted.
          case UserRole.Participant:
            this.logger.LogInformation("User is a Participant, But Participant can retreive Credentials through a bot in Studio.");
            break;

          default:
            this.logger.LogInformation("Access denied: unknown role for UserId = {UserId}", UserId);
            return this.StatusCode(StatusCodes.Status403Forbidden, "Access Denied for Unknown role.");
        }

        // No ordering is applied. When several stored names lower to the same text, which of them
        // is returned is up to the database.
        var credential = await baseQuery.FirstOrDefaultAsync();

        // A name that does not exist and a name the designer filter removed both end here with the
        // same 404.
        if (credential == null)
        {
          logger.LogWarning("Credential with Name = '{CredentialName}' not found or not accessible to UserId = {UserId}.",
          CredentialName, UserId);
          return this.NotFound($"Credential with name '{CredentialName}' was not found.");
        }

        // The decryption happens in memory after the entity is loaded: the password and each
        // additional-field value are decrypted one by one. The ciphertext itself never appears in
        // the response.
        var result = new BotCredentialsViewModel
        {
          Id = credential.Id,
          Username = credential.Username,
          Name = credential.Name,
          Password = this.encryptedFileService.DecryptPassword(credential.Password),
          AdditionalFields = credential.AdditionalFields.Select(x => new AdditionalFieldViewModel
          {
            Id = x.Id,
            Name = x.Name,
            Value = this.encryptedFileService.DecryptPassword(x.Value),
          }).ToList()
        };

        logger.LogInformation("Credential '{CredentialName}' retrieved successfully for UserId = {UserId}.",
        CredentialName, UserId);
        return this.Ok(result);
      }
      catch (Exception ex)
      {
        // This handler passes the exception as the logger's exception argument, so the stack trace
        // goes to the log while the client still sees only the 500 text.
        logger.LogError(ex, "Error retrieving credential with Name = '{CredentialName}' for UserId = {UserId}",
          CredentialName, UserId);
        return this.StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while retrieving the credential.");
      }
    }

    /// <summary>
    /// Lists every Designer except the requester. It also fills in and stores missing first or last
    /// names before answering.
    /// </summary>
    [HttpGet("GetAllDesigners/{userId:int}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<ActionResult<FullUserViewModel>> GetAllDesigners(int userId)
    {
      try
      {
        this.logger.LogInformation($"Received request to get all the Designers.");
        var designers = await this.foxCentralContext.FoxCentralUsers
          .Where(x => x.Role == UserRole.Designer)
          .ToListAsync();

        var user = await this.foxCentralContext.FoxCentralUsers.FirstOrDefaultAsync(x => x.Id == userId);

        // The else branch runs both when the user is missing and when the user is not a Designer.
        // In either case the list stays unfiltered.
        if (user is not null && user.Role == UserRole.Designer)
        {
          var designer = designers.FirstOrDefault(d => d.Id == userId);

          // When the requester is not in the list, FirstOrDefault gives null and List.Remove(null)
          // just returns false, so nothing is removed and nothing throws.
          designers.Remove(designer);
        }
        else
        {
          this.logger.LogError($"The User with id = {userId} was not found.");
        }

        this.logger.LogInformation("Successfully retrieved all the Designers.");

        // The mapper is called only when at least one designer lacks a first or last name. It is
        // then called for the whole list, and its output becomes the response.
        if (designers.Any(x => x.FirstName == null || x.LastName == null))
        {
          var designersFromActiveDirectory = this.fullUserViewModelListMapper.Map(designers);

          // Names the mapper supplies are written back to the tracked user entities. Once saved,
          // the next call finds complete names and takes the cheaper branch below.
          foreach (var designer in designers)
          {
            if (designer.FirstName == null || designer.LastName == null)
            {
              var fullUserViewModel = designersFromActiveDirectory.FirstOrDefault(x => x.Id == designer.Id);
              if (fullUserViewModel != null)
              {
                designer.FirstName = fullUserViewModel.FirstName;
                designer.LastName = fullUserViewModel.LastName;
                this.foxCentralContext.FoxCentralUsers.Update(designer);
              }
            }
          }

          await this.foxCentralContext.SaveChangesAsync();

          // The response here is the mapper's output for all remaining designers, not view models
          // built from the stored entities.
          return Ok(designersFromActiveDirectory);
        }
        else
        {
          // With complete names, view models are built straight from the stored users, and IsValid
          // is set to true for each one.
          var designersList = designers.Select(d => new FullUserViewModel { UserName = d.UserName, Enabled = d.Enabled, Id = d.Id, Role = d.Role, FirstName = d.FirstName, LastName = d.LastName, IsValid = true }).ToList();
          return Ok(designersList);
        }
      }
      catch (Exception ex)
      {
        this.logger.LogError($"The following Error occured while retrieving all the Designers : {ex}");
        return this.StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while retrieving the designers.");
      }
    }

    /// <summary>
    /// Lists the users linked to one credential, minus the requester. The same name-filling step as
    /// GetAllDesigners is applied before returning.
    /// </summary>
    [HttpGet("GetAllDesignersByCredentialID/{userId:int}/{credentialId:int}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<ActionResult<FullUserViewModel>> GetAllDesignersByCredentialID(int userId, int credentialId)
    {
      try
      {
        this.logger.LogInformation($"Received request to get all the Designers.");
        var credential = await this.foxCentralContext.Credentials
          .FirstOrDefaultAsync(x => x.Id == credentialId);

        if (credential == null)
        {
          this.logger.LogError($"Credential with id = {credentialId} was not found.");
          return this.NotFound("Credential was not found.");
        }

        // With the all-designers flag set, the response is a single placeholder entry with Id -1
        // and user name "All Designers" instead of real users. Any CredentialUsers rows that still
        // exist are not read.
        if (credential.AllDesignersAllowed)
        {
          this.logger.LogInformation("All Designers have permissions to this Credential.");
          var userViewModel = new FullUserViewModel
          {
            Id = -1,
            UserName = "All Designers",
            Enabled = true,
            Role = UserRole.Designer
          };
          return this.Ok(new List<FullUserViewModel> { userViewModel });
        }

        List<CredentialUsers> credentialUsers = await this.foxCentralContext.CredentialUsers.Where(x => x.CredentialId == credentialId).ToListAsync();

        // A credential without links gives 200 with an empty list, not a 404.
        if (credentialUsers == null || credentialUsers.Count == 0)
        {
          this.logger.LogWarning($"No users found for credential ID {credentialId}. The credential was likely added by an admin.");
          return this.Ok(new List<FullUserViewModel> {});
        }

        // Step 2: Extract user IDs
        List<int> userIds = [.. credentialUsers.Select(cu => cu.UserId)];

        // Step 3: Fetch users matching those IDs
        var designers = await this.foxCentralContext.FoxCentralUsers.Where(u => userIds.Contains(u.Id)).ToListAsync();

        // The users are matched by id only, so this list holds every linked user whatever their
        // role, including the creator linked by CreateCredential. Contains over the id list is
        // translated to an IN condition.
        this.logger.LogInformation("Successfully retrieved {Count} designers for credential ID {CredentialId}", designers.Count, credentialId);

        var user = await this.foxCentralContext.FoxCentralUsers.FirstOrDefaultAsync(x => x.Id == userId);

        // The requester is removed only when they are a Designer. A missing requester or one with
        // another role leaves the list as it is.
        if (user is not null && user.Role == UserRole.Designer)
        {
          var designer = designers.FirstOrDefault(d => d.Id == userId);

          designers.Remove(designer);
        }
        else
        {
          this.logger.LogError($"The User with id = {userId} was not found.");
        }

        this.logger.LogInformation("Successfully retrieved all the Designers.");

        // Same name-filling step as GetAllDesigners: the mapper runs over the whole list when any
        // name is missing, the supplied names are stored, and the mapper output is returned.
        if (designers.Any(x => x.FirstName == null || x.LastName == null))
        {
          var designersFromActiveDirectory = this.fullUserViewModelListMapper.Map(designers);

          foreach (var designer in designers)
          {
            if (designer.FirstName == null || designer.LastName == null)
            {
              var fullUserViewModel = designersFromActiveDirectory.FirstOrDefault(x => x.Id == designer.Id);
              if (fullUserViewModel != null)
              {
                designer.FirstName = fullUserViewModel.FirstName;
                designer.LastName = fullUserViewModel.LastName;
                this.foxCentralContext.FoxCentralUsers.Update(designer);
              }
            }
          }

          await this.foxCentralContext.SaveChangesAsync();

          return Ok(designersFromActiveDirectory);
        }
        else
        {
          var designersList = designers.Select(d => new FullUserViewModel { UserName = d.UserName, Enabled = d.Enabled, Id = d.Id, Role = d.Role, FirstName = d.FirstName, LastName = d.LastName, IsValid = true }).ToList();
          return Ok(designersList);
        }
      }
      catch (Exception ex)
      {
        this.logger.LogError($"The following Error occured while retrieving all the Designers : {ex}");
        return this.StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while retrieving the credential");
      }
    }

    /// <summary>
    /// Creates a credential with encrypted secrets and links it to the creating user. Each
    /// SaveChangesAsync commits on its own, so an exception after the credential insert leaves the
    /// rows already saved in place while the request returns 500.
    /// </summary>
    [HttpPost("CreateCredential/{UserId:int}")]
    [ProducesResponseType(201)]
    [ProducesResponseType(400)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<ActionResult<CredentialsViewModel>> CreateCredential(int UserId, [FromBody] CredentialsViewModel CredentialsModel)
    {
      try
      {
        this.logger.LogInformation($"Received request to Create a Credential.");
        // A null body gives 400. Checks on individual properties are not made here.
        if (CredentialsModel == null)
        {
          this.logger.LogError("Invalid data received to Create Credential.");
          return this.BadRequest("Invalid data.");
        }

        var user = await this.foxCentralContext.FoxCentralUsers.FirstOrDefaultAsync(x => x.Id == UserId);

        if (user == null)
        {
          this.logger.LogError($"User with Id = {UserId} was not found.");
          return this.NotFound("User was not found.");
        }

        // String concatenation treats a null name part as empty. For example, FirstName "A" with
        // LastName null gives "A ", but that case is replaced by the branch below.
        string createdby = user.FirstName + " " + user.LastName;

        // When either name part is missing, the mapper is asked for the names. If it supplies
        // both, they are stored on the user and used as the creator name; otherwise the plain
        // UserName is used.
        if (user.FirstName == null || user.LastName == null)
        {
          var userList = new List<FoxCentralUser> { user };
          var userName = this.fullUserViewModelListMapper.Map(userList);

          if (userName[0].FirstName != null && userName[0].LastName != null)
          {
            createdby = userName[0].FirstName + " " + userName[0].LastName;
            user.FirstName = userName[0].FirstName;
            user.LastName = userName[0].LastName;
            this.foxCentralContext.FoxCentralUsers.Update(user);
            await this.foxCentralContext.SaveChangesAsync();
          }
          else
          {
            createdby = user.UserName;
          }
        }

        // Only the encrypted password is stored. CreatedDate is taken in UTC.
        var credential = new Credentials
        {
          Username = CredentialsModel.Username,
          Name = CredentialsModel.Name,
          Description = CredentialsModel.Description,
          Password = this.encryptedFileService.EncryptPassword(CredentialsModel.Password),
          CreatedBy = createdby,
          CreatedDate = DateTimeOffset.UtcNow
        };

        this.foxCentralContext.Credentials.Add(credential);
        // Saving here gives the credential its generated Id. The additional fields and the
        // permission link below need that Id as their foreign key.
        await this.foxCentralContext.SaveChangesAsync();

        // AdditionalFields must not be null: iterating a null list throws, and the request ends in
        // a 500 after the credential itself was already saved.
        foreach (var additionalField in CredentialsModel.AdditionalFields)
        {
          var newAdditionalField = new CredentialsAdditionalField
          {
            Name = additionalField.Name,
            Value = this.encryptedFileService.EncryptPassword(additionalField.Value),
            CredentialId = credential.Id
          };
          this.foxCentralContext.CredentialsAdditionalField.Add(newAdditionalField);
        }

        await this.foxCentralContext.SaveChangesAsync();
        this.logger.LogInformation($"Credential successfully created.");

        // Linking the creator means that, when the creator is a Designer, the new credential
        // passes the designer visibility filter even though AllDesignersAllowed stays false.
        var credentialUser = new CredentialUsers { CredentialId = credential.Id, UserId = UserId };
        this.foxCentralContext.CredentialUsers.Add(credentialUser);
        await this.foxCentralContext.SaveChangesAsync();
        this.logger.LogInformation($"User with id = {UserId} now has permissions to credential with id = {credential.Id}.");

        // The audit user name is the display name worked out above, not the identity name.
        // DetailOne is wrapped in literal quote characters.
        await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
          AuditLogKind = AuditLogEventKind.CredentialCreated,
          DetailOne = $"\"Credential Created. CredentialId: {credential.Id} CredentialName: {credential.Name}\"",
          IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
          Username = credential.CreatedBy,
        });

        // Answers 200 with a message, not the created credential or its Id.
        return this.Ok(new MessageReponse<string>("Credential created successfully."));
      }
      catch (Exception ex)
      {
        this.logger.LogError($"An error occurred while creating credential = {CredentialsModel} :", ex);
        return this.StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while creating the credential");
      }
    }

    /// <summary>
    /// Updates a credential's scalar fields and rebuilds all of its additional fields. The password
    /// is re-encrypted only when one is sent, and the editor's name and time are recorded.
    /// </summary>
    [HttpPut("UpdateCredential/{userId:int}/{credentialId:int}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(400)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<IActionResult> UpdateCredential(int UserId, int CredentialId, [FromBody] CredentialsViewModel CredentialsModel)
    {
      try
      {
        this.logger.LogInformation($"Received request to Update Credential with id = {CredentialId}.");
        if (CredentialsModel == null)
        {
          this.logger.LogError("Invalid data received.");
          return BadRequest("Invalid data.");
        }

        // FindAsync looks the credential up by primary key and tracks it, so the property changes
        // below are saved by later SaveChangesAsync calls.
        var credential = await foxCentralContext.Credentials.FindAsync(CredentialId);

        if (credential == null)
        {
          this.logger.LogError($"Credential with Id = {CredentialId} was not found.");
          return NotFound("Credential was not found.");
        }

        var user = await this.foxCentralContext.FoxCentralUsers.FirstOrDefaultAsync(x => x.Id == UserId);

        if (user == null)
        {
          this.logger.LogError($"User with Id = {UserId} was not found.");
          return NotFound("User was not found.");
        }

        // These values overwrite the stored ones as sent, including with null.
        credential.Username = CredentialsModel.Username;
        credential.Name = CredentialsModel.Name;
        credential.Description = CredentialsModel.Description;

        var existingAdditionalFields = await this.foxCentralContext.CredentialsAdditionalField.Where(x => x.CredentialId == CredentialId).ToListAsync();

        var updatedAdditionalFields = new List<CredentialsAdditionalField>();

        foreach (var additionalField in CredentialsModel.AdditionalFields)
        {
          CredentialsAdditionalField updatedAdditionalField;
          // Id -1 marks a field that is new in this request, and its value is encrypted.
          if (additionalField.Id == -1)
          {
            // New field
            updatedAdditionalField = new CredentialsAdditionalField
            {
              CredentialId = CredentialId,
              Name = additionalField.Name,
              Value = this.encryptedFileService.EncryptPassword(additionalField.Value)
            };
          }
          else
          {
            var existingField = existingAdditionalFields.FirstOrDefault(x => x.Id == additionalField.Id);
            // An empty or null value keeps the stored ciphertext, which is copied into a new row.
            // The id must belong to one of this credential's fields; otherwise existingField is
            // null, reading its Value throws, and the request ends in a 500.
            if (additionalField.Value == null || additionalField.Value == string.Empty)
            {
              updatedAdditionalField = new CredentialsAdditionalField
              {
                CredentialId = CredentialId,
                Name = additionalField.Name,
                Value = existingField.Value
              };
            }
            else
            {
              // Existing field with updated value
              updatedAdditionalField = new CredentialsAdditionalField
              {
                CredentialId = CredentialId,
                Name = additionalField.Name,
                Value = this.encryptedFileService.EncryptPassword(additionalField.Value)
              };
            }
          }
          // Every entry becomes a new row, whether it is new or existing. Example: stored field 10
          // "Token" plus the request [{Id 10, Value ""}, {Id -1, Name "Pin", Value "1234"}] gives
          // a re-added "Token" row with its old ciphertext and a new "Pin" row with "1234"
          // encrypted, both with fresh ids.
          updatedAdditionalFields.Add(updatedAdditionalField);
        }

        // Remove previous Additional Credentials
        foreach (var temp in existingAdditionalFields)
        {
          // Every stored field of this credential is removed, so any field left out of the request
          // is deleted.
          this.foxCentralContext.CredentialsAdditionalField.Remove(temp);
        }
        // Update Additional Credentials with passed Additional Credentials
        foreach (var updatedAdditionalField in updatedAdditionalFields)
        {
          this.foxCentralContext.CredentialsAdditionalField.Add(updatedAdditionalField);
        }
        // This single save commits the field deletes, the field inserts and the scalar changes on
        // the tracked credential together.
        await this.foxCentralContext.SaveChangesAsync();

        // A null password leaves the stored one untouched. Any other value, even an empty string,
        // is encrypted and replaces it.
        if (CredentialsModel.Password != null)
        // Update encrypted Password
        {
          credential.Password = this.encryptedFileService.EncryptPassword(CredentialsModel.Password);
        }

        // The editor name is worked out the same way as the creator name in CreateCredential.
        string editedBy = user.FirstName + " " + user.LastName;

        if (user.FirstName == null || user.LastName == null)
        {
          var userList = new List<FoxCentralUser> { user };
          var userName = this.fullUserViewModelListMapper.Map(userList);

          if (userName[0].FirstName != null && userName[0].LastName != null)
          {
            editedBy = userName[0].FirstName + " " + userName[0].LastName;
            user.FirstName = userName[0].FirstName;
            user.LastName = userName[0].LastName;
            this.foxCentralContext.FoxCentralUsers.Update(user);
            await this.foxCentralContext.SaveChangesAsync();
          }
          else
          {
            editedBy = user.UserName;
          }
        }

        credential.EditedBy = editedBy;
        credential.LastEditedDate = DateTimeOffset.UtcNow;

        // This save commits the new password, EditedBy and LastEditedDate.
        await this.foxCentralContext.SaveChangesAsync();
        this.logger.LogInformation($"Credential with id = {CredentialId} successfully updated.");

        // The audit entry says the password changed whenever one was sent, without recording its
        // value.
        var detailTwo = CredentialsModel.Password != null ? "Password was updated." : null;

        await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
          AuditLogKind = AuditLogEventKind.CredentialUpdated,
          DetailOne = $"\"Credential Updated. CredentialId: {credential.Id}, CredentialName: {credential.Name}, LastEditedDate: {credential.LastEditedDate}\"",
          DetailTwo = detailTwo,
          IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
          Username = editedBy,
        });

        return Ok(new MessageReponse<string>("Credential updated successfully."));
      }
      catch (Exception ex)
      {
        this.logger.LogError($"The following Error occured while Updating Credential with Id = {CredentialId} :", ex);
        return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while updating the credential.");
      }
    }

    /// <summary>
    /// The body is a JSON string holding either a comma-separated list of user ids or the keyword
    /// AllowAllDesigners. Each call replaces every link except the acting user's own link.
    /// </summary>
    [HttpPut("UpdateCredentialPermissions/{userId:int}/{credentialId:int}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(400)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<IActionResult> UpdateCredentialPermissions(int UserId, int CredentialId, [FromBody] string userIds)
    {
      try
      {
        string detailTwo = null;
        this.logger.LogInformation($"Received request to update permissions for Credential ID = {CredentialId}");

        var credential = await foxCentralContext.Credentials.FindAsync(CredentialId);

        if (credential == null)
        {
          return this.NotFound("Credential was not found.");
        }

        var user = await this.foxCentralContext.FoxCentralUsers.FirstOrDefaultAsync(x => x.Id == UserId);

        if (user == null)
        {
          this.logger.LogError($"User ID = {UserId} not found.");
          return this.NotFound("User was not found.");
        }

        string editedBy = user.FirstName + " " + user.LastName;

        // Splits on commas, drops empty pieces and trims the rest. Example: "3, 5,,7" gives "3",
        // "5" and "7", while a null or blank body gives an empty list.
        var userIdList = string.IsNullOrWhiteSpace(userIds)
          ? new List<string>()
          : userIds.Split(',', StringSplitOptions.RemoveEmptyEntries)
                   .Select(x => x.Trim())
                   .ToList();

        // The acting user's own link is excluded here, so it survives every branch. The other
        // links are marked Deleted, and whichever SaveChangesAsync runs next in the chosen branch
        // commits those deletes.
        var credentialUsers = await foxCentralContext.CredentialUsers
          .Where(x => x.CredentialId == CredentialId && x.UserId != UserId)
          .ToListAsync();

        foreach (var cu in credentialUsers)
        {
          foxCentralContext.Entry(cu).State = EntityState.Deleted;
        }

        // An empty list turns off the all-designers flag and leaves only the acting user's link,
        // if there is one.
        if (!userIdList.Any())
        {
          credential.AllDesignersAllowed = false;
          credential.LastEditedDate = DateTimeOffset.UtcNow;

          if (user.FirstName == null || user.LastName == null)
          {
            var userList = new List<FoxCentralUser> { user };
            var userName = this.fullUserViewModelListMapper.Map(userList);

            if (userName[0].FirstName != null && userName[0].LastName != null)
            {
              editedBy = userName[0].FirstName + " " + userName[0].LastName;
              user.FirstName = userName[0].FirstName;
              user.LastName = userName[0].LastName;
              this.foxCentralContext.FoxCentralUsers.Update(user);
              await this.foxCentralContext.SaveChangesAsync();
            }
            else
            {
              editedBy = user.UserName;
            }
          }

          credential.EditedBy = editedBy;
          await foxCentralContext.SaveChangesAsync();

          detailTwo = "All credential permissions removed except for the updating user.";

          await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
          {
            AuditLogKind = AuditLogEventKind.CredentialPermissionsUpdated,
            DetailOne = $"Credential Updated. CredentialId: {credential.Id}, CredentialName: {credential.Name}, LastEditedDate: {credential.LastEditedDate}",
            DetailTwo = detailTwo,
            IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = editedBy,
          });

          return Ok(new MessageReponse<string>("All existing credential permissions removed."));
        }

        // Only the first entry is checked for the keyword. Example: "AllowAllDesigners,4" sets the
        // flag, and id 4 is ignored while the other links are still deleted.
        if (userIdList[0].Equals("AllowAllDesigners", StringComparison.OrdinalIgnoreCase))
        {
          if (user.FirstName == null || user.LastName == null)
          {
            var userList = new List<FoxCentralUser> { user };
            var userName = this.fullUserViewModelListMapper.Map(userList);

            if (userName[0].FirstName != null && userName[0].LastName != null)
            {
              editedBy = userName[0].FirstName + " " + userName[0].LastName;
              user.FirstName = userName[0].FirstName;
              user.LastName = userName[0].LastName;
              this.foxCentralContext.FoxCentralUsers.Update(user);
              await this.foxCentralContext.SaveChangesAsync();
            }
            else
            {
              editedBy = user.UserName;
            }
          }

          // With the flag set, the designer filters let every designer see the credential, so the
          // links deleted above no longer matter for designers.
          credential.AllDesignersAllowed = true;
          credential.LastEditedDate = DateTimeOffset.UtcNow;
          credential.EditedBy = editedBy;
          await foxCentralContext.SaveChangesAsync();

          detailTwo = "Credential permission granted to all designers.";

          await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
          {
            AuditLogKind = AuditLogEventKind.CredentialPermissionsUpdated,
            DetailOne = $"Credential Updated. CredentialId: {credential.Id}, CredentialName: {credential.Name}, LastEditedDate: {credential.LastEditedDate}",
            DetailTwo = detailTwo,
            IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
            Username = editedBy,
          });

          return Ok(new MessageReponse<string>("All designers allowed. Existing assignments cleared."));
        }

        // An explicit id list turns the flag off, so from now on only linked users pass the
        // designer filter.
        credential.AllDesignersAllowed = false;

        foreach (var rawId in userIdList.Distinct())
        {
          // Defensive check: Only try to parse valid numeric strings
          if (int.TryParse(rawId, out var parsedId) == true && await foxCentralContext.FoxCentralUsers.AnyAsync(x => x.Id == parsedId) == true)
          {
            // A link is added only when the entry parses as an int and a user with that id exists.
            // Other entries are skipped without error, and each candidate costs one existence
            // query. Distinct removes repeated strings, so "5,5,7" adds links for 5 and 7.
            foxCentralContext.CredentialUsers.Add(new CredentialUsers
            {
              CredentialId = CredentialId,
              UserId = parsedId
            });
          }
        }

        credential.LastEditedDate = DateTimeOffset.UtcNow;

        // The name is rebuilt from the user's current names, then filled through the mapper when a
        // part is missing, as in the other branches.
        editedBy = user.FirstName + " " + user.LastName;

        if (user.FirstName == null || user.LastName == null)
        {
          var userList = new List<FoxCentralUser> { user };
          var userName = this.fullUserViewModelListMapper.Map(userList);

          if (userName[0].FirstName != null && userName[0].LastName != null)
          {
            editedBy = userName[0].FirstName + " " + userName[0].LastName;
            user.FirstName = userName[0].FirstName;
            user.LastName = userName[0].LastName;
            this.foxCentralContext.FoxCentralUsers.Update(user);
            await this.foxCentralContext.SaveChangesAsync();
          }
          else
          {
            editedBy = user.UserName;
          }
        }

        credential.EditedBy = editedBy;
        // This save commits the deletions, the new links, the flag and the editor fields together,
        // unless the name-filling step above already saved them.
        await foxCentralContext.SaveChangesAsync();

        // The audit detail lists the ids as received, including any that were skipped as
        // unparsable or unknown.
        detailTwo = "Credential access granted to user IDs: " + string.Join(", ", userIdList) + ".";

        await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
          AuditLogKind = AuditLogEventKind.CredentialPermissionsUpdated,
          DetailOne = $"Credential Updated. CredentialId: {credential.Id}, CredentialName: {credential.Name}, LastEditedDate: {credential.LastEditedDate}",
          DetailTwo = detailTwo,
          IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
          Username = editedBy,
        });

        return Ok(new MessageReponse<string>("Credential permissions updated successfully."));
      }
      catch (Exception ex)
      {
        this.logger.LogError(ex, $"Error occurred while updating credential ID = {CredentialId}");
        return this.StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while updating the credential.");
      }
    }

    /// <summary>
    /// Deletes a credential by id. It needs no user id, and the audit entry takes the user name
    /// from the request's identity.
    /// </summary>
    [HttpDelete("DeleteCredential/{CredentialId}")]
    [ProducesResponseType(200)]
    [ProducesResponseType(404)]
    [ProducesResponseType(500)]
    public async Task<IActionResult> DeleteCredential(int CredentialId)
    {
      try
      {
        this.logger.LogInformation($"Received request to Delete Credential with id = {CredentialId}.");
        // FindAsync loads and tracks the entity, which Remove then marks for deletion.
        var credential = await foxCentralContext.Credentials.FindAsync(CredentialId);

        if (credential == null)
        {
          this.logger.LogError($"Credential with Id = {CredentialId} was not found.");
          return NotFound("Credential not found.");
        }

        foxCentralContext.Credentials.Remove(credential);
        await foxCentralContext.SaveChangesAsync();
        this.logger.LogInformation($"Successfully Deleted Credential with id = {CredentialId}.");

        // The audit entry is written after the delete has been committed. The removed entity's Id
        // and Name are still readable in memory. The user name falls back to "Unknown" when the
        // request has no identity name.
        await this.auditLogService.SaveLogEventSentFromInternal(new AuditLogInternalEventDto
        {
          AuditLogKind = AuditLogEventKind.CredentialDeleted,
          DetailOne = $"Credential Deleted. CredentialId: {credential.Id}, CredentialName: {credential.Name}",
          DetailTwo = $"The credential was deleted from the system.",
          IpAddress = this.HttpContext.Connection.RemoteIpAddress?.ToString(),
          Username = this.User?.Identity?.Name ?? "Unknown",
        });

        return Ok(new MessageReponse<string>("Credential deleted successfully."));
      }
      catch (Exception ex)
      {
        this.logger.LogError($"The following Error occurred while Deleting Credential with Id = {CredentialId} :", ex);
        return StatusCode(StatusCodes.Status500InternalServerError, "An error occurred while deleting the credential.");
      }
    }

  }
}
