/*
 * Bot queries and updates on the EF Core context. Several reads project bots to RpaBotDto without
 * tracking, while others return Bot entities. Bot and role updates go through one stored procedure
 * text with a JSON payload. Deletion support counts where a machine is used and removes it from
 * the job allow-lists.
 */
using FoxCentral.Domain.Dtos;
using FoxCentral.Web.Models.Dtos;
using Microsoft.Data.SqlClient;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.Repository;

public partial class FoxRepository
{
    public async Task<User?> IsUserNotExist(string username)
    {
        // Returns the user with exactly that username, or null when there is none.
        return await Context.Users.Where(s => s.Username == username)
            .FirstOrDefaultAsync();
    }

    public async Task<IReadOnlyList<RpaBotDto>> GetAllComputersAssociatedLicenseTableData()
    {
        // Same query as GetBotDetails: non-archived bots without tracking, with FromRpaWeb set to
        // false.
        return await Context.Bots.AsNoTracking().Where(x => !x.IsArchived)
            .Select(u => new RpaBotDto
            {
                Id = u.Id,
                Name = u.Name,
                RoleName = u.RoleName,
                MachineName = u.MachineName,
                Status = u.Status,
                LastSeen = u.LastSeen,
                IsConnected = u.IsConnected,
                FromRpaWeb = false,
                EnabledFlag = u.EnabledFlag
            }).ToListAsync();
    }


    public async Task<IReadOnlyList<RpaBotDto>> GetBotDetails()
    {
        return await Context.Bots.AsNoTracking().Where(x => !x.IsArchived)
            .Select(u => new RpaBotDto
            {
                Id = u.Id,
                Name = u.Name,
                RoleName = u.RoleName,
                MachineName = u.MachineName,
                Status = u.Status,
                LastSeen = u.LastSeen,
                IsConnected = u.IsConnected,
                FromRpaWeb = false,
                EnabledFlag = u.EnabledFlag
            }).ToListAsync();
    }

    public async Task<IReadOnlyList<Bot>> GetOnlyStandardBots()
    {
        // The role must be exactly "Standard"; the entities come back tracked.
        return await Context.Bots.Where(b => b.RoleName.Equals("Standard") && !b.IsArchived).Select(b => b)
            .ToListAsync();
    }

    public async Task<int> GetCountOfFoxBotsConnected()
    {
        // Counts connected, non-archived bots inside the database query.
        return await Context.Bots.Where(b => b.IsConnected && !b.IsArchived).Select(b => b).CountAsync();
    }

    public async Task<int> UpdateBot(UpdateBotDto toBeUpdatedBot)
    {
        var parameters = new List<SqlParameter>();

        // The DTO's JSON and the method name are sent as typed parameters to the SQL held in
        // _sprStr.
        var jsonQuery = toBeUpdatedBot.ToJson();

        var sqlParameter = new SqlParameter
        {
            ParameterName = "@jsonQ",
            DbType = System.Data.DbType.String,
            Value = jsonQuery
        };

        parameters.Add(sqlParameter);

        parameters.Add(new SqlParameter
        {
            ParameterName = "@method",
            DbType = System.Data.DbType.String,
            Value = "UPDATE"
        });

        // Returns the affected-row count; GrantBotAccess treats zero as a bot that does not exist.
        return await Context.Database.ExecuteSqlRawAsync(_sprStr, parameters);
    }

    public async Task<int> UpdateBotRole(UpdateBotRoleDto objBotRole)
    {
        var parameters = new List<SqlParameter>();


        // Same stored procedure and UPDATE method as UpdateBot, but carrying the role DTO's JSON.
        var sqlParameter = new SqlParameter
        {
            ParameterName = "@jsonQ",
            DbType = System.Data.DbType.String,
            Value = objBotRole.ToJson()
        };

        parameters.Add(sqlParameter);

        parameters.Add(new SqlParameter
        {
            ParameterName = "@method",
            DbType = System.Data.DbType.String,
            Value = "UPDATE"
        });


        return await Context.Database.ExecuteSqlRawAsync(_sprStr, parameters);
    }

    public async Task<RpaBotDto?> GetBotById(int computerId)
    {
        // Includes archived bots; returns null when no id matches.
        return await Context.Bots.AsNoTracking().Where(b => b.Id == computerId)
            .Select(u => new RpaBotDto
            {
                Id = u.Id,
                Name = u.Name,
                RoleName = u.RoleName,
                MachineName = u.MachineName,
                Status = u.Status,
                LastSeen = u.LastSeen,
                IsConnected = u.IsConnected,
                EnabledFlag = u.EnabledFlag
            }).FirstOrDefaultAsync();
    }

    public async Task<RpaBotDto?> GetBotByMachineNameAndUserName(string machineName, string username)
    {
        // SingleOrDefault gives null for no match, and throws if the same machine and user pair
        // appears twice.
        return await Context.Bots.AsNoTracking().Where(b => b.MachineName.Equals(machineName) &&
                                                            b.Username.Equals(username))
            .Select(u => new RpaBotDto
            {
                Id = u.Id,
                Name = u.Name,
                RoleName = u.RoleName,
                MachineName = u.MachineName,
                Status = u.Status,
                LastSeen = u.LastSeen,
                IsConnected = u.IsConnected,
                EnabledFlag = u.EnabledFlag
            }).SingleOrDefaultAsync();
    }

    public async Task<Bot?> GetBotByMachineName(string machineName)
    {
        // Also matches archived bots, returns an entity that is not tracked, and throws when two
        // bots share the machine name.
        return await Context.Bots.AsNoTracking().Where(b => b.MachineName.Equals(machineName))
            .Select(u => u).SingleOrDefaultAsync();
    }

    public async Task<int> GetCountOfFoxBots()
    {
        return await Context.Bots.Where(b => !b.IsArchived).Select(b => b).CountAsync();
    }

    public async Task<Bot?> GetBotByIdWithNoNoTracking(int computerId)
    {
        // There is no AsNoTracking here, so the context tracks the returned entity.
        return await Context.Bots.Where(b => b.Id == computerId)
            .Select(u => u).FirstOrDefaultAsync();
    }

    public async Task<RpaBotDto?> IsMachineExist(string machinename)
    {
        // Returns the first bot with that machine name, archived or not, as a DTO, or null if
        // there is none.
        return await Context.Bots.AsNoTracking().Where(s => s.MachineName == machinename)
            .Select(u => new RpaBotDto
            {
                Id = u.Id,
                Name = u.Name,
                RoleName = u.RoleName,
                MachineName = u.MachineName,
                Status = u.Status,
                LastSeen = u.LastSeen,
                IsConnected = u.IsConnected,
                EnabledFlag = u.EnabledFlag
            }).FirstOrDefaultAsync();
    }

    public async Task<int> IsInstalledComputerIsInInstanceActivityTable(string machineName)
    {
        // Counts the work items with any event that names this machine; a nonzero count makes
        // DeleteBot archive the bot instead of removing it.
        return await (from wi in Context.WorkItems
            where wi.WorkEvents.SelectMany(we => we.WorkEventComputers)
                .Any(c => c.Name.Equals(machineName))
            select wi.Id).CountAsync();
    }

    public async Task<int> IsMachineIsInstanceJob(string machineName)
    {
        // Counts the job instances whose allowed computers include this machine.
        return await Context.JobInstances.Where(ji => ji.AllowedComputers.Any(c => c.Name.Equals(machineName))).Select(ji => ji.Id)
            .CountAsync();
    }

    public async Task RemoveBotFromJobInstances(string machinename)
    {
        // Removes the machine from both the job and the job instance allow-lists, then saves both
        // removals in one call.
        var allowedComputers = Context.JobAllowedComputers.Where(a => a.Computer.Equals(machinename));
        Context.JobAllowedComputers.RemoveRange(allowedComputers);
        var instanceAllowedComputers = Context.JobInstanceAllowedComputers.Where(a => a.Computer.Equals(machinename));
        Context.JobInstanceAllowedComputers.RemoveRange(instanceAllowedComputers);
        await Context.SaveChangesAsync();
    }

    public async Task<int> GetBotAssignedJobInstance(int id)
    {
        // Passed as a parameter named botID to the SQL held in _getBotAssignedJobInstance.
        var parameters = new SqlParameter("botID", id);

        var query = _getBotAssignedJobInstance;
        var jobInstanceId =
        (await Context.GetBotAssignedJobInstances.FromSqlRaw(query, parameters).ToListAsync())
            .FirstOrDefault()?.Id;
       // With no row the result is 0, so 0 means no assigned instance.
       return jobInstanceId ?? 0;
    }

    public async Task<Bot> GetBotByMachineName(string machineName, string username)
    {
        // Returns a tracked entity for the user and machine pair; the first match wins, and no
        // match gives null.
        return await Context.Bots.Where(b => b.Username.Equals(username) && b.MachineName.Equals(machineName))
            .Select(b => b).FirstOrDefaultAsync();
    }

    public async Task<bool> AreBotsInNonTerminalJobInstance(IEnumerable<int> botIds)
    {
        // Made into an array once, so the query's Contains works against a fixed list.
        var botIdsArray = botIds as int[] ?? botIds.ToArray();
        var jobInstancesForBots = await Context.JobInstances
            .Where(ji => ji.AllowedComputers.Any(bot => botIdsArray.Contains(bot.Id)))
            .ToListAsync();
        // Status filtering happens in memory, after loading every instance that allows any of the
        // bots.
        var count = jobInstancesForBots
            .Where(ji => ji.InstanceStatus != InstanceStatus.Terminated && ji.InstanceStatus != InstanceStatus.Completed)
            .ToList().Count;

        // True when at least one such instance is neither Terminated nor Completed; an empty id
        // list gives false.
        return count >= 1;
    }
}
