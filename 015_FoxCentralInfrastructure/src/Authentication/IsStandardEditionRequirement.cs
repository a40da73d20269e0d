/*
 * Requirement carrying the standard-edition state that IsStandardEditionHandler expects the
 * product key metadata to report.
 */
using Microsoft.AspNetCore.Authorization;

namespace FoxCentral.Infrastructure.Authentication;

public class IsStandardEditionRequirement : IAuthorizationRequirement
{
    public bool IsStandardEdition { get; }

    public IsStandardEditionRequirement(bool isStandardEdition)
    {
        this.IsStandardEdition = isStandardEdition;
    }
}
