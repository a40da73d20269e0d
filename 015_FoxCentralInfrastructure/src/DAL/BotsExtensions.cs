/*
 * Extension methods that make Entity Framework Core bot queries eager-load a related collection
 * together with each item's nested entity.
 */
using FoxCentral.Domain;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Infrastructure.DAL;

public static class BotsExtensions
{
    internal static IQueryable<Bot> IncludeJobs(this IQueryable<Bot> bots) =>
        bots.Include(x => x.Jobs).ThenInclude(x => x.Job);

    internal static IQueryable<Bot> IncludeBotEvents(this IQueryable<Bot> bots) =>
        bots.Include(x => x.BotEvents).ThenInclude(x => x.FoxEvent);
}
