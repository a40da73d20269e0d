/*
 * Requirement satisfied by IsDesignerOrAdminHandler; the handler decides from the stored user
 * record, not from the IsDesignerOrAdmin flag.
 */
using Microsoft.AspNetCore.Authorization;

namespace FoxCentral.Infrastructure.Authentication;

public class IsDesignerOrAdminRequirement : IAuthorizationRequirement
{
    public bool IsDesignerOrAdmin { get; }
    
    public IsDesignerOrAdminRequirement(bool isDesignerOrAdmin)
    {
        this.IsDesignerOrAdmin = isDesignerOrAdmin;
    }
}
