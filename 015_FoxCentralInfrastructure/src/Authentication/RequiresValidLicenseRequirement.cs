/*
 * Requirement satisfied by IsLicensedUserHandler when both keys are configured and the license
 * reports valid.
 */
using Microsoft.AspNetCore.Authorization;

namespace FoxCentral.Infrastructure.Authentication;

public class RequiresValidLicenseRequirement : IAuthorizationRequirement
{
    public bool IsLicensed { get; }

    public RequiresValidLicenseRequirement(bool isLicensed)
    {
        this.IsLicensed = isLicensed;
    }
}
