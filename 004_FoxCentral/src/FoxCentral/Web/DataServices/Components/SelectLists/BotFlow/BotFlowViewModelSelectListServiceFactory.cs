/*
 * Wraps a SelectListService<Project> it is given into a view-model select list. An item is
 * preselected when its submitted value matches the job view model's BotFlowFileId.
 */
using FoxCentral.Domain;
using FoxCentral.Web.DataServices.Entities.Jobs;

namespace FoxCentral.Web.DataServices.Components.SelectLists.BotFlow;

public class BotFlowViewModelSelectListServiceFactory
    : IViewModelSelectListServiceFactory
        <Project, IJobViewModel>
{
    private readonly SelectListService<Project> selectListService;

    public BotFlowViewModelSelectListServiceFactory(
        SelectListService<Project> selectListService)
    {
        this.selectListService = selectListService;
    }

    public ViewModelSelectListService<Project, IJobViewModel>
        BuildSelectListService()
    {
        return new ViewModelSelectListService<Project, IJobViewModel>(
            selectListService
          , IsSelected);
    }

    /// <summary>
    /// Preselects the project whose Id string equals the view model's BotFlowFileId string.
    /// </summary>
    protected static bool IsSelected(
        Microsoft.AspNetCore.Mvc.Rendering.SelectListItem select,
        IJobViewModel viewModel)
    {
        // The match is by string. An item with Value "7" is selected when BotFlowFileId is 7, so
        // the inner service's value builder must produce the same ToString form.
        return select.Value == viewModel.BotFlowFileId.ToString();
    }
}
