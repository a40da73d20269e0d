/*
 * Builds a select list of published, non-deleted projects, labelled by their file's name and
 * valued by the project id. The filter is applied to the queryable before SelectListService runs
 * it, so the filtering happens in the query itself. No pre- or post-processing steps are passed,
 * so items keep the order the query returns.
 */
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using FoxCentral.Domain;
using Microsoft.EntityFrameworkCore;

namespace FoxCentral.Web.DataServices.Components.SelectLists.BotFlow;

public class BotFlowSelectListServiceFactory
    : ISelectListServiceFactory<Project>
{
    public SelectListService<Project> BuildSelectListService(
        IQueryable<Project> files)
    {
        return new SelectListService<Project>(
            FilterBotFlows(files)
          , GetBotFlows
          , BuildSelectItemKey
          , BuildSelectItemValue);
    }

    protected static IQueryable<Project>
        FilterBotFlows(IQueryable<Project> projects)
    {
        // BuildSelectItemKey dereferences botFlow.File, so the File navigation must be loaded with
        // the projects. Without Include, this query does not load it.
        return projects.Include(x => x.File)
                       .Where(x => x.IsPublished && !x.IsDeleted);
    }

    protected static Task<List<Project>> GetBotFlows(
        IQueryable<Project> botFlows)
    {
        return botFlows.ToListAsync();
    }

    protected static string BuildSelectItemKey(Project botFlow)
    {
        return botFlow.File.FileName;
    }

    protected static string BuildSelectItemValue(Project botFlow)
    {
        return botFlow.Id.ToString();
    }
}
