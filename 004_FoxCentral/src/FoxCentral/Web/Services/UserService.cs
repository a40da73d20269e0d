/*
 * Manages application users stored through an Entity Framework Core context: profile lookups,
 * listing, adding, role changes, deletion, per-user preferences, and access checks for botflow
 * jobs, projects and job instances. Entities are turned into view models by injected mappers, and
 * results flow back to callers only as those view models or as plain values. New usernames go
 * through three checks in order: a format check by the domain helper, a lookup through the
 * directory helper, then a duplicate check against the database. Every write changes tracked
 * entities first and then calls SaveChangesAsync once on the shared context.
 */
using System.ComponentModel.DataAnnotations;
using FoxCentral.Domain;
using FoxCentral.Domain.Specifications.FoxCentralUser;
using FoxCentral.Domain.Specifications.Job;
using FoxCentral.Domain.Specifications.JobBotflowUser;
using FoxCentral.Domain.Specifications.JobInstance;
using FoxCentral.Domain.Specifications.Project;
using FoxCentral.Infrastructure.DAL;
using FoxCentral.Infrastructure.Exceptions;
using FoxCentral.Infrastructure.Mappers;
using FoxCentral.Web.Constants;
using FoxCentral.Web.Helpers;
using FoxCentral.Web.Models;
using FoxCentral.Web.Models.Dtos;
using FoxCentral.Web.Models.ViewModels;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.Services;

/// <summary>
/// Holds no state of its own beyond the injected dependencies, so each call works only on what the
/// scoped context and helpers return.
/// </summary>
public class UserService : IUserService
{
    /// <summary>
    /// Shared by every method; SaveChangesAsync persists all tracked changes in the context, not
    /// only those made by the calling method.
    /// </summary>
    private readonly FoxCentralContext dbContext;
    /// <summary>
    /// The four mappers cover both directions between the user entity and the full view model, plus
    /// the lighter profile model and whole-list mapping.
    /// </summary>
    private readonly IMapper<FoxCentralUser, UserViewModel> userViewModelMapper;
    private readonly IMapper<List<FoxCentralUser>, List<FullUserViewModel>> fullUserViewModelListMapper;
    private readonly IMapper<FullUserViewModel, FoxCentralUser> fullUserToFoxCentralMapper;
    private readonly IMapper<FoxCentralUser, FullUserViewModel> foxCentralToFullUserMapper;
    /// <summary>
    /// Used only by the two username validation methods, to confirm the user exists there and to
    /// obtain the username form that gets stored.
    /// </summary>
    private readonly IActiveDirectoryContextHelper adContextHelper;
    /// <summary>
    /// Used only in IsUsernameComplete, where a successful split into user and domain is all that
    /// is required.
    /// </summary>
    private readonly IDomainHelper domainHelper;

    public UserService(FoxCentralContext dbContext, IMapper<List<FoxCentralUser>, List<FullUserViewModel>> fullUserViewModelListMapper, IMapper<FoxCentralUser, FullUserViewModel> foxCentralToFullUserMapper, IMapper<FullUserViewModel, FoxCentralUser> fullUserToFoxCentralMapper, IMapper<FoxCentralUser, UserViewModel> userViewModelMapper, IActiveDirectoryContextHelper adContextHelper, IDomainHelper domainHelper)
    {
        // Every dependency is checked here, so methods can use them without null checks.
        this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
        this.userViewModelMapper = userViewModelMapper ?? throw new ArgumentNullException(nameof(userViewModelMapper));
        this.fullUserViewModelListMapper = fullUserViewModelListMapper ?? throw new ArgumentNullException(nameof(fullUserViewModelListMapper));
        this.foxCentralToFullUserMapper = foxCentralToFullUserMapper ?? throw new ArgumentNullException(nameof(foxCentralToFullUserMapper));
        this.fullUserToFoxCentralMapper = fullUserToFoxCentralMapper ?? throw new ArgumentNullException(nameof(fullUserToFoxCentralMapper));
        this.adContextHelper = adContextHelper ?? throw new ArgumentNullException(nameof(adContextHelper));
        this.domainHelper = domainHelper ?? throw new ArgumentNullException(nameof(domainHelper));
    }

    /// <summary>
    /// logic to find out which user is logged on
    /// and getting its details to be viewed
    /// </summary>
    /// <param name="domain">url to domain controller</param>
    /// <param name="name">username</param>
    /// <returns>user view model</returns>
    /// <exception cref="NotFoundException">no user in the database with matching name and domain</exception>
    public async Task<UserViewModel> GetUserProfile(string domain, string name)
    {
        // A blank but non-null value also raises ArgumentNullException here, not
        // ArgumentException.
        if (string.IsNullOrWhiteSpace(domain))
        {
            throw new ArgumentNullException(nameof(domain));
        }

        if (string.IsNullOrWhiteSpace(name))
        {
            throw new ArgumentNullException(nameof(name));
        }

        // Matches on both the name and the domain passed in, not on the full username string used
        // elsewhere.
        FoxCentralUser? user = await this.dbContext.FoxCentralUsers
            .FirstOrDefaultAsync(new UserHasNameAndDomainSpecification(name, domain));

        if (user == null)
        {
            throw new NotFoundException("No userRoleDto with the provided name and domain found");
        }

        UserViewModel userViewModel = this.userViewModelMapper.Map(user);

        // The licensing model is read from a single feature row. If the row is missing or its
        // value does not parse as an int, the cast uses default, i.e. underlying value 0. For
        // example, a FeatureValue of "2" gives (LicensingModel)2, while "abc" gives
        // (LicensingModel)0.
        EditionFeature? feature = await this.dbContext.EditionFeatures
            .FirstOrDefaultAsync(x => x.FeatureId == FeatureId.LicensingModel);
        LicensingModel licModel = (LicensingModel)(feature != null && int.TryParse(feature.FeatureValue, out int licenseModel)
            ? licenseModel
            : default);
        userViewModel.LicenseModel = licModel;

        return userViewModel;
    }

    public async Task<List<FullUserViewModel>> GetUsers()
    {
        // Loads every user row with no filter or paging before mapping the whole list.
        List<FoxCentralUser> users = await this.dbContext.FoxCentralUsers.ToListAsync();

        return this.fullUserViewModelListMapper.Map(users);
    }

    public async Task<FullUserViewModel> GetFullUserProfile(string username)
    {
        if (string.IsNullOrWhiteSpace(username))
        {
            throw new ArgumentNullException(nameof(username));
        }

        FoxCentralUser? user = await this.GetUserByUsername(username);

        if (user is null)
        {
            // An unknown username is not an error here; callers get a model carrying only the
            // name, with IsValid false.
            return this.GetInvalidUser(username);
        }

        if (string.IsNullOrEmpty(user.FirstName) || string.IsNullOrEmpty(user.LastName))
        {
            // User firstname / lastname doesn't exist in FOX DB yet
            // Populate FirstName & LastName from Azure AD and save it in FOX DB
            FullUserViewModel? aadTargetUser = this.foxCentralToFullUserMapper.Map(user);
            // The names written to this tracked entity are what SaveChangesAsync stores. The
            // caller receives the mapper's output instead of a model rebuilt from the entity.
            FoxCentralUser dbTargetUser = await this.dbContext.FoxCentralUsers.FirstOrDefaultAsync(x => x.UserName == username);
            dbTargetUser.FirstName = aadTargetUser?.FirstName;
            dbTargetUser.LastName = aadTargetUser?.LastName;

            await this.dbContext.SaveChangesAsync();

            return aadTargetUser;
        }

        // Email is filled from UserName. IsValid is true only when the entity's own Validate
        // yields no results.
        return new FullUserViewModel
        {
            Id = user.Id,
            UserName = user.UserName,
            FirstName = user.FirstName,
            LastName = user.LastName,
            Email = user.UserName,
            IsValid = !user.Validate(new ValidationContext(user)).Any(),
            Enabled = user.Enabled,
            Role = user.Role
        };
    }

    /// <summary>
    /// Only UserName and IsValid are set, so Id, names, role and the other fields keep their
    /// defaults.
    /// </summary>
    private FullUserViewModel GetInvalidUser(string username)
    {
        return new FullUserViewModel
        {
            UserName = username,
            IsValid = false
        };
    }

    public async Task<FullUserViewModel> UpdateUserRole(UpdateUserRoleDto userRoleDto, string username)
    {
        userRoleDto = userRoleDto ?? throw new ArgumentNullException(nameof(userRoleDto));
        username = username ?? throw new ArgumentNullException(nameof(username));

        FoxCentralUser? user = await this.GetUserById(userRoleDto.UserId);
        if (user == null)
        {
            throw new NotFoundException("User does not exist");
        }
        // The comparison ignores case under the invariant culture, so "DOM\ann" and "dom\ANN"
        // count as the same user and the change is refused.
        if (string.Compare(user.UserName, username, StringComparison.InvariantCultureIgnoreCase) == 0)
        {
            throw new InvalidOperationException("User can not update self.");
        }

        user.Role = userRoleDto.UserRole;
        // Explicit job memberships are dropped on promotion because administrators pass every
        // access check without them. The removal and the role change are saved together by the
        // single SaveChangesAsync below.
        if (user.Role == UserRole.Administrator)
        {
            this.dbContext.JobBotflowUser.RemoveRange(this.dbContext.JobBotflowUser.Where(new JobBotflowUserHasUserIdSpecification(user.Id)));
        }

        await this.dbContext.SaveChangesAsync();

        return this.foxCentralToFullUserMapper.Map(user);
    }

    public async Task<FullUserViewModel> AddUser(FullUserViewModel user)
    {
        user = user ?? throw new ArgumentNullException(nameof(user));

        // Only Fail and Duplicate stop the add. On Success the submitted username is replaced by
        // the form returned from the directory lookup before mapping.
        ValidateUserResult verificationResult = await this.ValidateAndCleanUsername(user.UserName);
        switch (verificationResult.Status)
        {
            case ValidateUserStatus.Fail:
                throw new InvalidOperationException("Invalid username");
            case ValidateUserStatus.Duplicate:
                throw new InvalidOperationException("User already exists");
        }

        user.UserName = verificationResult.Username;

        FoxCentralUser foxUser = this.fullUserToFoxCentralMapper.Map(user);

        await this.dbContext.FoxCentralUsers.AddAsync(foxUser);

        await this.dbContext.SaveChangesAsync();

        return this.foxCentralToFullUserMapper.Map(foxUser);
    }

    public async Task DeleteUser(int toBeDeletedUserId, string currentUsername)
    {
        currentUsername = currentUsername ?? throw new ArgumentNullException(nameof(currentUsername));

        FoxCentralUser? targetUser;
        // An ArgumentOutOfRangeException raised during the lookup is reported to callers as a
        // not-found condition, the same as a missing row.
        try
        {
            targetUser = await this.GetUserById(toBeDeletedUserId);
        }
        catch (ArgumentOutOfRangeException)
        {
            throw new NotFoundException("User Id is out of range.");
        }
        if (targetUser == null)
        {
            throw new NotFoundException("No userRoleDto with the provided ID found");
        }
        if (string.Compare(targetUser.UserName, currentUsername, StringComparison.InvariantCultureIgnoreCase) == 0)
        {
            throw new InvalidOperationException("User can not delete self.");
        }

        // If the acting user has no row, the target's projects are left unassigned and the
        // deletion still goes ahead.
        FoxCentralUser? currentUser = await this.dbContext.FoxCentralUsers
            .FirstOrDefaultAsync(new UserHasUsernameSpecification(currentUsername));

        if (currentUser != null)
        {
            //Assign projects created by deleted user to the user performing the delete operation
            List<Project>? projects = this.dbContext.Projects.Where(new ProjectHasUserIdSpecification(toBeDeletedUserId)).ToList();
            foreach (Project project in projects)
            {
                project.UserId = currentUser.Id;
            }
        }

        this.dbContext.FoxCentralUsers.Remove(targetUser);

        await this.dbContext.SaveChangesAsync();
    }

    public async Task<ValidateUserResult> ValidateAndCleanUsername(string username)
    {
        // The status starts as Fail and is changed only after both the format check and the
        // directory check pass. Username is set only on Success, so a Duplicate result leaves it
        // unset.
        ValidateUserResult result = new ValidateUserResult
        {
            Status = ValidateUserStatus.Fail
        };

        if (this.IsUsernameComplete(username))
        {
            UserInfoDto userInfo = this.adContextHelper.GetUserInfo(username);
            if (userInfo.IsValid)
            {
                // The duplicate check uses the username as entered, not the directory-supplied
                // form that gets stored.
                result.Status = await this.IsUsernameDuplicate(username) ? ValidateUserStatus.Duplicate : ValidateUserStatus.Success;
                if (result.Status == ValidateUserStatus.Success)
                {
                    result.Username = userInfo.Username;
                }
            }
        }

        return result;
    }

    /// <summary>
    /// Runs the same three checks as ValidateAndCleanUsername in the same order, but returns only
    /// the status and never the cleaned username.
    /// </summary>
    public async Task<ValidateUserStatus> ValidateUsername(string username)
    {
        if (!this.IsUsernameComplete(username))
        {
            return ValidateUserStatus.Fail;
        }

        UserInfoDto userInfo = this.adContextHelper.GetUserInfo(username);
        if (!userInfo.IsValid)
        {
            return ValidateUserStatus.Fail;
        }

        bool isDuplicate = await this.IsUsernameDuplicate(username);
        return isDuplicate ? ValidateUserStatus.Duplicate : ValidateUserStatus.Success;
    }

    /// <summary>
    /// Returns null when no row matches; callers decide whether that is an error.
    /// </summary>
    public async Task<FoxCentralUser?> GetUserById(int id)
    {
        FoxCentralUser? existingUser = await this.dbContext.FoxCentralUsers
            .FirstOrDefaultAsync(new UserHasIdSpecification(id));

        return existingUser;
    }

    public async Task<FoxCentralUser?> GetUserByUsername(string username)
    {
        username = username ?? throw new ArgumentNullException(nameof(username));

        FoxCentralUser? existingUser = await this.dbContext.FoxCentralUsers
            .FirstOrDefaultAsync(new UserHasUsernameSpecification(username));

        return existingUser;
    }

    public async Task<bool> IsUserAllowedToAccessBotflow(Job job, string username)
    {
        job = job ?? throw new ArgumentNullException(nameof(job));

        if (string.IsNullOrWhiteSpace(username))
        {
            throw new ArgumentException($"'{nameof(username)}' cannot be null or empty.", nameof(username));
        }

        // The order matters: an unknown user is denied, then role and job flags may grant access,
        // and only after that is an explicit membership row looked up.
        FoxCentralUser? user = await this.GetUserByUsername(username);
        if (user == null)
        {
            return false;
        }

        if (this.IsUserAdminOrDoesBotflowAllowAllDesignersOrParticipants(user.Role, job))
        {
            return true;
        }

        JobBotflowUser? jobBotflowUser = await this.dbContext.JobBotflowUser
            .FirstOrDefaultAsync(new JobBotflowUserHasJobIdAndUserIdSpecification(job.Id, user.Id));

        return jobBotflowUser != null;
    }

    public async Task<bool> IsUserAllowedToAccessBotflowContent(Project project, string username)
    {
        project = project ?? throw new ArgumentNullException(nameof(project));

        if (string.IsNullOrWhiteSpace(username))
        {
            throw new ArgumentException($"'{nameof(username)}' cannot be null or empty.", nameof(username));
        }

        FoxCentralUser? user = await this.GetUserByUsername(username);

        if (user is null)
        {
            return false;
        }

        if (user.Role == UserRole.Administrator)
        {
            return true;
        }

        // Include is needed because the loop reads each job's JobBotflowUsers; without it the
        // explicit grants would not be loaded. A project with no jobs denies every
        // non-administrator.
        List<Job> jobs = await this.dbContext.Jobs
            .Where(new JobHasProjectIdSpecification(project.Id))
            .Include(j => j.JobBotflowUsers)
            .ToListAsync();

        // Access to the project is granted as soon as any one job grants it. For example, if only
        // the second of two jobs lists the user, the loop returns true on that job.
        foreach (Job job in jobs)
        {
            // Designer is matched to AllDesignersAllowed; every other non-Administrator role is
            // tested only against the flags shown here, unlike the shared helper below.
            if (user.Role == UserRole.Designer && job.AllDesignersAllowed)
            {
                return true;
            }

            if (user.Role == UserRole.Participant && job.AllParticipantsAllowed)
            {
                return true;
            }

            if (job.JobBotflowUsers.Select(ju => ju.UserId).Contains(user.Id))
            {
                return true;
            }
        }

        return false;
    }

    public async Task<bool> IsUserAllowedToAccessBotflowInstance(int instanceId, string username)
    {
        if (string.IsNullOrWhiteSpace(username))
        {
            throw new ArgumentException($"'{nameof(username)}' cannot be null or whitespace.", nameof(username));
        }

        // The Job navigation is included because both the helper and the membership query below
        // read instance.Job.
        JobInstance? instance = await this.dbContext.JobInstances.Include(i => i.Job)
            .FirstOrDefaultAsync(new JobInstanceHasIdSpecification(instanceId));
        // The instance is checked before the user, so an unknown instance throws NotFoundException
        // even when the user does not exist. An unknown user only gets false.
        if (instance == null)
        {
            throw new NotFoundException("Instance does not exist.");
        }

        FoxCentralUser? user = await this.GetUserByUsername(username);
        if (user == null)
        {
            return false;
        }

        if (this.IsUserAdminOrDoesBotflowAllowAllDesignersOrParticipants(user.Role, instance.Job))
        {
            return true;
        }

        JobBotflowUser? jobBotflowUser = await this.dbContext.JobBotflowUser
            .FirstOrDefaultAsync(new JobBotflowUserHasJobIdAndUserIdSpecification(instance.Job.Id, user.Id));

        return jobBotflowUser != null;
    }

    /// <summary>
    /// Administrator always passes; Designer is gated by AllDesignersAllowed; every other role, not
    /// only Participant, is gated by AllParticipantsAllowed.
    /// </summary>
    private bool IsUserAdminOrDoesBotflowAllowAllDesignersOrParticipants(UserRole userRole, Job job)
    {
        if (userRole == UserRole.Administrator)
        {
            return true;
        }

        // Example: with AllParticipantsAllowed true and AllDesignersAllowed false, a Participant
        // is granted access here, while a Designer falls through to false and needs an explicit
        // membership row.
        if (userRole == UserRole.Designer)
        {
            if (job.AllDesignersAllowed)
            {
                return true;
            }
        }
        else
        {
            if (job.AllParticipantsAllowed)
            {
                return true;
            }
        }

        return false;
    }

    private bool IsUsernameComplete(string username)
    {
        // The blank check short-circuits before the domain helper runs. The split-out user and
        // domain parts are discarded, since only success matters.
        return !string.IsNullOrWhiteSpace(username) && this.domainHelper.TryGetUserAndDomain(username, out _, out _);
    }

    private async Task<bool> IsUsernameDuplicate(string username)
    {
        // Uses the one-argument form of the specification from GetUserProfile, given the full
        // username string.
        FoxCentralUser? user = await this.dbContext.FoxCentralUsers
            .FirstOrDefaultAsync(new UserHasNameAndDomainSpecification(username));

        return user != null;
    }

    public async Task<string> GetUserPrefs(int userId)
    {
        // Any exception from the lookup, not only argument errors, is turned into
        // NotFoundException, the same as a missing user. The stored Prefs value is returned as is.
        FoxCentralUser user = null;
        try
        {
            user = await this.GetUserById(userId);
        }
        catch
        {
            throw new FoxCentral.Infrastructure.Exceptions.NotFoundException("User does not exist");
        }

        if (user == null)
        {
            throw new FoxCentral.Infrastructure.Exceptions.NotFoundException("User does not exist");
        }

        return user.Prefs;
    }

    public async Task<bool> UpdateUserPrefs(int userId, string userPrefs)
    {
        // Null is rejected, but an empty string is accepted and stored. The method either throws
        // or returns true; it never returns false.
        userPrefs = userPrefs ?? throw new ArgumentNullException(nameof(userPrefs));

        FoxCentralUser? user = null;
        try
        {
            user = await this.GetUserById(userId);
        }
        catch
        {
            throw new FoxCentral.Infrastructure.Exceptions.NotFoundException("User does not exist");
        }

        if (user == null)
        {
            throw new FoxCentral.Infrastructure.Exceptions.NotFoundException("User does not exist");
        }

        user.Prefs = userPrefs;
        await this.dbContext.SaveChangesAsync();

        return true;
    }
}
