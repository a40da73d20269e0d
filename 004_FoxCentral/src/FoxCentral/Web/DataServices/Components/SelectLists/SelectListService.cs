/*
 * Turns an entity queryable into a list of SelectListItems. It runs the query delegate, then
 * passes the entity list through each pre-processing step in linked-list order. Next it maps every
 * entity to an item, with the key mapper giving the text and the value mapper giving the value.
 * Finally it feeds the items through each post-processing step. Both step lists are optional: the
 * four-argument constructor leaves them null, and they are skipped. Each BuildSelectList call
 * reruns the query and builds fresh items.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc.Rendering;

namespace FoxCentral.Web.DataServices.Components.SelectLists;

public class SelectListService<TEntity>
{
    protected readonly IQueryable<TEntity> DataSource;
    protected readonly Func<IQueryable<TEntity>, Task<List<TEntity>>> DataQuery;
    protected readonly Func<TEntity, string> SelectKeyMapper;
    protected readonly Func<TEntity, string> SelectValueMapper;

    /// <summary>
    /// Steps run from first to last node, so their order matters;
    /// EnabledBotSelectListServiceFactory uses AddFirst and AddLast to fix that order.
    /// </summary>
    protected readonly LinkedList<Func<List<TEntity>, List<TEntity>>>
        PreProcessorSteps;

    protected readonly
        LinkedList<Func<List<SelectListItem>, List<SelectListItem>>>
        PostProcessorSteps;

    public SelectListService(
        IQueryable<TEntity> dataSource,
        Func<IQueryable<TEntity>, Task<List<TEntity>>> dataQuery,
        Func<TEntity, string> selectKeyMapper,
        Func<TEntity, string> selectValueMapper)
    {
        DataSource = dataSource;
        DataQuery = dataQuery;
        SelectKeyMapper = selectKeyMapper;
        SelectValueMapper = selectValueMapper;
    }

    public SelectListService(
        IQueryable<TEntity> dataSource,
        Func<IQueryable<TEntity>, Task<List<TEntity>>> dataQuery,
        Func<TEntity, string> selectKeyMapper,
        Func<TEntity, string> selectValueMapper,
        LinkedList<Func<List<TEntity>, List<TEntity>>> preProcessSteps,
        LinkedList<Func<List<SelectListItem>, List<SelectListItem>>>
            postProcessSteps)
    {
        DataSource = dataSource;
        DataQuery = dataQuery;
        SelectKeyMapper = selectKeyMapper;
        SelectValueMapper = selectValueMapper;
        PreProcessorSteps = preProcessSteps;
        PostProcessorSteps = postProcessSteps;
    }

    public virtual async Task<List<SelectListItem>> BuildSelectList()
    {
        List<TEntity> data = await DataQuery(DataSource);
        if (PreProcessorSteps != null)
        {
            foreach (var step in PreProcessorSteps)
            {
                // Each step gets the previous step's output. In the bot factory, AddMachineBots
                // adds entries with Id 0 before RemoveDisabledBots runs, and those entries survive
                // because that filter keeps Id 0.
                data = step(data);
            }
        }

        // SelectListItem(text, value): the key mapper supplies the displayed Text and the value
        // mapper supplies Value.
        List<SelectListItem> selectItems = data.Select(x =>
            new SelectListItem(SelectKeyMapper(x), SelectValueMapper(x))
        ).ToList();

        if (PostProcessorSteps != null)
        {
            foreach (var step in PostProcessorSteps)
            {
                selectItems = step(selectItems);
            }
        }

        return selectItems;
    }
}
