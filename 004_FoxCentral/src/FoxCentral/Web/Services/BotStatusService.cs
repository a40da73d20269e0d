/*
 * Picks out, from the bots currently connected, those whose latest recorded activity suggests they
 * need attention. FilterBotsForStatusCheckAsync loads the connected bots and, for each one, pairs
 * its newest status event with its newest work event. It drops any bot whose status event is
 * missing or not older than the check time. IsWorkingBotThatHasExceededCheckInTime then screens
 * the remaining pairs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Domain.Dtos;
using FoxCentral.Infrastructure.DAL;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.Services
{
    /// <summary>
    /// Service for checking the status of bots
    /// </summary>
    public class BotStatusService : IBotStatusService
    {
        /// <summary>
        /// Supplied by the constructor and used for every query; each loaded bot costs up to two
        /// further queries, run one after another.
        /// </summary>
        private readonly FoxCentralContext dbContext;

        public BotStatusService(FoxCentralContext dbContext)
        {
            this.dbContext = dbContext ?? throw new ArgumentNullException(nameof(dbContext));
        }

        /// <inheritdoc />
        public async Task<IEnumerable<BotAggregateStatusDto>> FilterBotsForStatusCheckAsync(
            HashSet<int> connectedBotIds,
            DateTimeOffset lastCheckTime)
        {
            if (connectedBotIds == null)
            {
                throw new ArgumentNullException(nameof(connectedBotIds));
            }
            // default is DateTimeOffset.MinValue, and every status event time is at or after that,
            // so every bot would be skipped by the cutoff test below.
            if (lastCheckTime == default)
            {
                throw new ArgumentException(nameof(lastCheckTime));
            }
            
            // Only bots whose Id is in the set are loaded; ids with no matching bot produce no
            // entry.
            var bots = await dbContext.Bots
                .Where(bot => connectedBotIds.Contains(bot.Id))
                .ToListAsync();
                
            var statuses = new List<BotAggregateStatusDto>();

            foreach (var bot in bots)
            {
                var botStatusEvent = await dbContext.BotEvents
                    .Include(be => be.FoxEvent)
                    .Where(be => be.BotId == bot.Id)
                    .OrderByDescending(be => be.FoxEvent.EventTime)
                    .FirstOrDefaultAsync();
                        
                // A bot whose newest status event is at or after lastCheckTime has reported
                // recently, so it is left out before its work events are queried.
                if(botStatusEvent == null || botStatusEvent.FoxEvent.EventTime >= lastCheckTime)
                {
                    continue;
                }
                        
                var botStatusEventDto = new BotStatusEventDto
                {
                    BotId = botStatusEvent.BotId,
                    FoxEvent = new BotFoxEventDto
                    {
                        BotEventId = botStatusEvent.Id,
                        EventTime = botStatusEvent.FoxEvent.EventTime,
                        BotId = botStatusEvent.BotId,
                        EventType = botStatusEvent.BotEventType
                    },
                    UserName = bot.UserName,
                    MachineName = bot.MachineName
                };
                
                var botWorkEvent = await dbContext.WorkEvents
                    .Include(we => we.FoxEvent)
                    .Where(we => we.BotId == bot.Id)
                    .OrderByDescending(we => we.FoxEvent.EventTime)
                    .FirstOrDefaultAsync();    
                        
                // A bot with no work events is still reported, with a null work event, and the
                // predicate below always keeps it.
                if(botWorkEvent == null)
                {
                    statuses.Add(
                        new BotAggregateStatusDto
                        {
                            BotWorkEvent = null,
                            BotStatusEvent = botStatusEventDto.FoxEvent,
                            UserName = botStatusEventDto.UserName,
                            MachineName = botStatusEventDto.MachineName
                        });
                    continue;
                }
                        
                statuses.Add(new BotAggregateStatusDto
                    {
                        BotWorkEvent = new BotWorkEventDto
                        {
                            BotEventId = botWorkEvent.Id,
                            EventTime = botWorkEvent.FoxEvent.EventTime,
                            BotId = botWorkEvent.BotId,
                            EventType = botWorkEvent.Status
                        },
                        BotStatusEvent = botStatusEventDto.FoxEvent,
                        UserName = botStatusEventDto.UserName,
                        MachineName = botStatusEventDto.MachineName
                    });
            }

            // The Where is deferred, so the predicate runs each time the caller enumerates the
            // result, not inside this method.
            return statuses.Where(dto => IsWorkingBotThatHasExceededCheckInTime(dto, lastCheckTime));
        }
        
        
        /// <summary>
        /// Returns true when the status type is not Healthy, Running or InitializingSucceeded, when
        /// there is no work event, or when the newest work event is older than the status event or
        /// lastCheckTime. For example, with lastCheckTime 12:00 and a Running status at 11:00, a
        /// work event at 11:30 is still before 12:00, so the bot is kept; only a work event at or
        /// after 12:00 drops it.
        /// </summary>
        protected bool IsWorkingBotThatHasExceededCheckInTime(
            BotAggregateStatusDto statusDto,
            DateTimeOffset lastCheckTime)
        {
            return (statusDto.BotStatusEvent.EventType is not (BotEventType.Healthy or BotEventType.Running or BotEventType.InitializingSucceeded) ||
                   (statusDto.BotWorkEvent == null ||
                   statusDto.BotWorkEvent.EventTime < statusDto.BotStatusEvent.EventTime ||
                    statusDto.BotWorkEvent.EventTime < lastCheckTime));
        }
    }
}
