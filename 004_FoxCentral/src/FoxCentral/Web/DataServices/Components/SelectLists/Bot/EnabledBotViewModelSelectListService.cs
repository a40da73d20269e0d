/*
 * Pairs the injected bot select list service with IsSelected, so that each built item is marked
 * selected when it matches a bot assigned to the job view model. Every call to
 * BuildSelectListService returns a new wrapper, but all of them share the one underlying service
 * passed to the constructor.
 */
using System.Linq;
using FoxCentral.Web.DataServices.Entities.Jobs;

namespace FoxCentral.Web.DataServices.Components.SelectLists.Bot;

public class
    EnabledBotViewModelSelectListServiceFactory : IViewModelSelectListServiceFactory
        <Domain.Bot, IJobViewModel>
{
    private readonly SelectListService<Domain.Bot> selectListService;

    public EnabledBotViewModelSelectListServiceFactory(
        SelectListService<Domain.Bot> selectListService)
    {
        this.selectListService = selectListService;
    }

    public ViewModelSelectListService<Domain.Bot, IJobViewModel>
        BuildSelectListService()
    {
        return new ViewModelSelectListService<Domain.Bot, IJobViewModel>(
            selectListService   //? Bot list select service
          , IsSelected);          //? How are the assigned bot ids and service select comparable
    }

    protected static bool IsSelected(
        Microsoft.AspNetCore.Mvc.Rendering.SelectListItem select,
        IJobViewModel viewModel)
    {
        // With no assigned bots, no item is selected, and the Select call below is never reached
        // with a null source.
        if (viewModel.AssignedBots == null)
        {
            return false;
        }

        // An item counts as selected only when some assigned entry's ToString output equals its
        // Value exactly (case-sensitive ordinal string equality).
        return viewModel.AssignedBots.Select(x => x.ToString())
                        .Contains(select.Value);
    }
}
