/*
 * Pairs the job-data select list service with a rule that marks the data-set item belonging to the
 * job view model as selected.
 */
using FoxCentral.Domain;
using FoxCentral.Web.DataServices.Entities.Jobs;

namespace FoxCentral.Web.DataServices.Components.SelectLists.DataSet;

public class
    DataSetViewModelSelectListServiceFactory : IViewModelSelectListServiceFactory
        <Domain.JobData, IJobViewModel>
{
    private readonly SelectListService<Domain.JobData> selectListService;

    public DataSetViewModelSelectListServiceFactory(
        SelectListService<Domain.JobData> selectListService)
    {
        this.selectListService = selectListService;
    }

    public ViewModelSelectListService<Domain.JobData, IJobViewModel>
        BuildSelectListService()
    {
        return new ViewModelSelectListService<Domain.JobData, IJobViewModel>(
            selectListService                //? JobData select service
          , IsSelected                          //? how are data sets compared to the job view model's data set id
        );
    }

    protected static bool IsSelected(
        Microsoft.AspNetCore.Mvc.Rendering.SelectListItem select,
        IJobViewModel viewModel)
    {
        // Values come from Id.ToString() in DataSetSelectListServiceFactory, so matching against
        // DataSetId.ToString() lines up. For example, a DataSetId of 7 selects the item whose
        // value is "7".
        return select.Value
            == viewModel.DataSetId.ToString();
    }
}
