/*
 * Fills the job dropdown component with three select lists: bots, data sets and bot flows. Each
 * list is built against the job view model, so items matching the job come back preselected. The
 * three builds are awaited one after another, not concurrently. Only the data-set and bot-flow
 * lists get a leading "Not selected" entry; the bot list is left as built.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using FoxCentral.Domain;
using FoxCentral.Web.DataServices.Entities.Jobs;
using Microsoft.AspNetCore.Mvc.Rendering;

namespace FoxCentral.Web.DataServices.Components.SelectLists;

public class JobDropdownComponentLoader : IComponentLoader<IJobDropdownComponent, IJobViewModel>
{
    private readonly ViewModelSelectListService<Domain.Bot, IJobViewModel> enabledBotSelectListFactory;

    private readonly ViewModelSelectListService<Domain.JobData, IJobViewModel>
        dataSetSelectListFactory;

    private readonly ViewModelSelectListService<Project, IJobViewModel>
        botFlowSelectListFactory;

    public JobDropdownComponentLoader(
        ViewModelSelectListService<Domain.Bot, IJobViewModel>
            enabledBotSelectListFactory,
        ViewModelSelectListService<Domain.JobData, IJobViewModel>
            dataSetSelectListFactory,
        ViewModelSelectListService<Project, IJobViewModel>
            botFlowSelectListFactory)
    {
        this.enabledBotSelectListFactory = enabledBotSelectListFactory;
        this.dataSetSelectListFactory = dataSetSelectListFactory;
        this.botFlowSelectListFactory = botFlowSelectListFactory;
    }

    public async Task LoadComponent(IJobDropdownComponent dropdownComponent, IJobViewModel jobViewModel)
    {
        dropdownComponent.BotSelectList = await enabledBotSelectListFactory.BuildSelectList(jobViewModel);
        dropdownComponent.DataSetSelectList =
            await dataSetSelectListFactory.BuildSelectList(jobViewModel);
        // The placeholder is inserted after BuildSelectList has applied selection, so its Selected
        // flag stays false. It also stays at index 0 whatever order the built items came back in.
        AddNotSelected(dropdownComponent.DataSetSelectList);
        dropdownComponent.BotFlowSelectList =
            await botFlowSelectListFactory.BuildSelectList(jobViewModel);
        AddNotSelected(dropdownComponent.BotFlowSelectList);
    }

    private void AddNotSelected(List<SelectListItem> selectListItems)
    {
        // The value "-1" marks the placeholder; the real items here use entity ids as values.
        selectListItems.Insert(0, new SelectListItem("Not selected", "-1"));
    }
}
