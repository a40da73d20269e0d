using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Web.DataServices.Comparers;
using Microsoft.AspNetCore.Mvc.Rendering;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.DataServices.Components.SelectLists.Bot;

/// <summary>
/// Lists enabled bots plus one "Any active" entry per machine that has at least one enabled bot.
/// </summary>
public class
    EnabledBotSelectListServiceFactory : ISelectListServiceFactory<Domain.Bot>
{
    public SelectListService<Domain.Bot> BuildSelectListService(
        IQueryable<Domain.Bot> dataQueryable)
    {
        //? Steps run in this order
        LinkedList<Func<List<Domain.Bot>, List<Domain.Bot>>>
            preProcessorSteps =
                new LinkedList<Func<List<Domain.Bot>, List<Domain.Bot>>>();
        LinkedList<Func<List<SelectListItem>, List<SelectListItem>>>
            postProcessorSteps =
                new LinkedList<Func<List<SelectListItem>, List<SelectListItem>>
                >();

        //! Run before mapping values and generating select item
        //! These steps use the base entity class
        preProcessorSteps.AddFirst(AddMachineBots);
        // Must run after AddMachineBots: the synthetic machine entries are not marked enabled and
        // survive only through the Id == 0 check.
        preProcessorSteps.AddLast(RemoveDisabledBots);

        //! Run after mapping values and generating select item
        //! At this point the SelectListItems exist, and we can sort more easily
        postProcessorSteps.AddFirst(Alphabetize);
        // OrderBy is a stable sort, so items the comparer ranks equal keep the alphabetical order
        // from the previous step.
        postProcessorSteps.AddLast(AllBotsToTop);

        return new SelectListService<Domain.Bot>(
            dataQueryable     //? queryable bots
          , GetBots       //? get generic list of bots
          , BuildSelectItemKey //? what should be the key/label for the the select list item
          , BuildSelectItemValue,   //! what should be the value for the select list item (must be unique)
            preProcessorSteps,
            postProcessorSteps
        );
    }

    public static Task<List<Domain.Bot>> GetBots(
        IQueryable<Domain.Bot> bots)
    {
        return bots.ToListAsync();
    }

    public static string BuildSelectItemKey(Domain.Bot bot)
    {
        // Shown text, for example machine "M1" with user "u" gives "M1-u"; machine entries show
        // "M1-Any active".
        return $"{bot.MachineName}-{bot.UserName}";
    }

    public static string BuildSelectItemValue(Domain.Bot bot)
    {
        // Value is machine name, separator constant, then bot id, for example "M1" + separator +
        // "7"; TryExtractBotId and ExtractMachineName split it back.
        return
            $"{bot.MachineName}{ValuePadding}{bot.Id}"; //! broken apart again with split
    }

    /// <summary>
    /// Id 0 in the value marks the per-machine "Any active" entry rather than a single bot.
    /// </summary>
    public static string BuildMachineBotSelectItemValue(string machineName)
    {
        return $"{machineName}{ValuePadding}0";
    }

    /// <summary>
    /// Disabled bots are ignored when grouping, so a machine whose bots are all disabled gets no
    /// machine entry.
    /// </summary>
    public static List<Domain.Bot> AddMachineBots(List<Domain.Bot> bots)
    {
        IEnumerable<Domain.Bot> machineBots =
            bots.Where(bot => bot.Enabled)
                .GroupBy(bot => bot.MachineName)
                .Select(machineGroup => new Domain.Bot
                {
                  MachineName = machineGroup.First().MachineName,
                  UserName = "Any active",
                  Id = 0
                });

        return bots.Concat(machineBots).ToList();
    }

    public static List<Domain.Bot> RemoveDisabledBots(List<Domain.Bot> bots)
    {
        return bots.Where(bot => bot.Enabled || bot.Id == 0).ToList();
    }

    public static List<SelectListItem> Alphabetize(
        List<SelectListItem> selectItems)
    {
        return selectItems.OrderBy(item => item.Text).ToList();
    }

    public static List<SelectListItem> AllBotsToTop(
        List<SelectListItem> selectItems)
    {
        return selectItems
           .OrderBy(item => item, new BotSelectListItemComparer()).ToList();
    }

    private const string ValuePadding =
        "f9697b91-f4a6-4dbb-a4cd-d274aad7a9fe";

    /// <summary>
    /// Throws when the separator is absent; returns false when the id part is 0, meaning a whole
    /// machine was chosen.
    /// </summary>
    public static bool TryExtractBotId(
        string botSelectItemValue, out int botId)
    {
        if (!botSelectItemValue.Contains(ValuePadding))
        {
            throw new InvalidOperationException(
                                                "Tried to extract a bot id from an invalid select item value");
        }

        string[] valueParts =
            botSelectItemValue.Split(ValuePadding); //! Hard-coded spacing value
        // int.Parse throws if the part after the separator is not an integer.
        botId = int.Parse(valueParts[1]);
        return botId != 0;
    }

    /// <summary>
    /// Returns the text before the first separator, the machine name used when the value was built.
    /// </summary>
    public static string ExtractMachineName(
        string botSelectItemValue)
    {
        if (!botSelectItemValue.Contains(ValuePadding))
        {
            throw new InvalidOperationException(
                                                "Tried to extract a bot id from an invalid select item value");
        }

        string[] valueParts =
            botSelectItemValue.Split(ValuePadding); //! Hard-coded spacing value
        return valueParts[0];
    }
}
