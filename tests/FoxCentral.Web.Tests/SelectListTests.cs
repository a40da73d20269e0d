/*
 * Builds a select list of data sets for a job view model and checks that the item for the model's
 * DataSetId is the one marked selected. The in-memory query is listed through Task.FromResult. The
 * data-set factory supplies the builders for each item's key and text.
 */
using FoxCentral.Domain;
using FoxCentral.Web.DataServices.Components.SelectLists;
using FoxCentral.Web.DataServices.Components.SelectLists.DataSet;
using FoxCentral.Web.Models.ViewModels;
using Xunit;

namespace FoxCentral.Web.Tests;

public class SelectListTests
{
    [Fact]
    public async Task TheJobsDataSetIsPreselected()
    {
        var dataSets = new[] { new JobData { Id = 1, DataSetTitle = "One" }, new JobData { Id = 2, DataSetTitle = "Two" } };
        var dataSetList = new SelectListService<JobData>(dataSets.AsQueryable(), query => Task.FromResult(query.ToList()),
            DataSetSelectListServiceFactory.BuildSelectItemKey, DataSetSelectListServiceFactory.BuildSelectItemValue);

        var items = await new DataSetViewModelSelectListServiceFactory(dataSetList).BuildSelectListService()
            .BuildSelectList(new JobViewModel { DataSetId = 2, BotFlowFileId = 1 });

        // Single requires exactly one selected item. Id 2 is "Two", so the BotFlowFileId of 1 does
        // not select data set 1.
        Assert.Equal("Two", items.Single(item => item.Selected).Text);
    }
}
