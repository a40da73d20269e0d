/*
 * Appends a request event to the stored user whose name matches the event data, then saves it
 * through the injected context.
 */
using FoxCentral.Infrastructure.DAL;
using Microsoft.EntityFrameworkCore;
using System.Threading.Tasks;

namespace FoxCentral.Infrastructure.Services.UserEvents;

public class UserEventService : IUserEventService
{
    private readonly FoxCentralContext dbContext;

    public UserEventService(FoxCentralContext dbContext)
    {
        this.dbContext = dbContext;
    }

    public async Task LogUserEvent(IUserEventData userEventData)
    {
        // Null data or an empty name returns without querying; a whitespace-only name passes this
        // check and simply finds no user.
        if (userEventData == null || string.IsNullOrEmpty(userEventData.UserName))
        {
            return;
        }

        var userName = userEventData.UserName;

        var user = await this.dbContext.FoxCentralUsers.FirstOrDefaultAsync(x => x.UserName == userName);
        // An unknown user name is ignored silently, and nothing is saved.
        if (user == null)
        {
            return;
        }

        user.AddUserEvent(
            userEventData.RequestPath,
            userEventData.RequestMethod,
            userEventData.ConnectionIpAddress,
            userEventData.ConnectionMachineName,
            userEventData.ElapsedMilliseconds);
        // Persists the event added to the tracked user; when several users share the name, only
        // the first match receives it.
        await dbContext.SaveChangesAsync();
    }
}
