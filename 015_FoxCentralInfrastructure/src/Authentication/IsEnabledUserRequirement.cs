/*
 * Requirement satisfied by IsEnabledUserHandler when the requesting user's record exists and is
 * enabled.
 */
using Microsoft.AspNetCore.Authorization;

namespace FoxCentral.Infrastructure.Authentication;

public class IsEnabledUserRequirement : IAuthorizationRequirement
{
    public bool IsEnabled { get; }
    
    public IsEnabledUserRequirement(bool isEnabled)
    {
        this.IsEnabled = isEnabled;
    }
}
