/*
 * Requirement carrying the bot-edition state that IsBotEditionHandler expects the product key
 * metadata to match.
 */
using Microsoft.AspNetCore.Authorization;

namespace FoxCentral.Infrastructure.Authentication;

public class IsBotEditionRequirement : IAuthorizationRequirement
{
    public bool IsBotEdition { get; }

    public IsBotEditionRequirement(bool isBotEdition)
    {
        this.IsBotEdition = isBotEdition;
    }
}
