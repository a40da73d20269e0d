/*
 * Requirement satisfied by IsParticipantOrAdminHandler from the stored user record; the handler
 * does not read the IsParticipantOrAdmin flag.
 */
using Microsoft.AspNetCore.Authorization;

namespace FoxCentral.Infrastructure.Authentication;

public class IsParticipantOrAdminRequirement : IAuthorizationRequirement
{
    public bool IsParticipantOrAdmin { get; }
    
    public IsParticipantOrAdminRequirement(bool isParticipantOrAdmin)
    {
        this.IsParticipantOrAdmin = isParticipantOrAdmin;
    }
}
