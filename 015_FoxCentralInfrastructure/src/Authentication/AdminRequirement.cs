/*
 * Authorization requirement that IsAdminHandler succeeds only when the requesting user's stored
 * role is Administrator.
 */
using Microsoft.AspNetCore.Authorization;

namespace FoxCentral.Infrastructure.Authentication;

public class AdminRequirement : IAuthorizationRequirement
{
    public bool IsAdmin { get; }

    public AdminRequirement(bool isAdmin)
    {
        this.IsAdmin = isAdmin;
    }
}
