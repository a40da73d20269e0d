/*
 * Wraps a SelectListService and sets each built item's Selected flag from a caller-supplied
 * predicate tested against a view model.
 */
using System;
using System.Collections.Generic;
using System.Threading.Tasks;
using Microsoft.AspNetCore.Mvc.Rendering;

namespace FoxCentral.Web.DataServices.Components.SelectLists;

public class ViewModelSelectListService<TEntity, TViewModel>
{
    private readonly SelectListService<TEntity> entitySelectListService;

    private readonly Func<SelectListItem, TViewModel, bool> selected;

    public ViewModelSelectListService(
        SelectListService<TEntity> entitySelectListService,
        Func<SelectListItem, TViewModel, bool> selected)
    {
        this.entitySelectListService = entitySelectListService;
        this.selected = selected;
    }

    public virtual async Task<List<SelectListItem>> BuildSelectList(
        TViewModel vm)
    {
        List<SelectListItem> selectItems =
            await entitySelectListService.BuildSelectList();

        // With a null view model the predicate is never called, and items keep whatever Selected
        // value the underlying service produced.
        if (vm != null)
        {
            foreach (SelectListItem selectItem in selectItems)
            {
                // The predicate is called once per item. Its result overwrites the flag, so an
                // item can be set to unselected as well as selected.
                selectItem.Selected = selected(selectItem, vm);
            }
        }

        return selectItems;
    }
}
