/*
 * Gives the data-type select component four fixed options whose values are the strings "0" to "3".
 * The column-options view model passed in is never read, and the work completes synchronously.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using FoxCentral.Web.DataServices.Entities.JobData;
using Microsoft.AspNetCore.Mvc.Rendering;

namespace FoxCentral.Web.DataServices.Components.JobData;

public class
    DataTypeSelectComponentLoader : IComponentLoader<IDataTypeSelectComponent,
        IJobDataColumnOptionsViewModel>
{
    public Task LoadComponent(IDataTypeSelectComponent component,
                              IJobDataColumnOptionsViewModel viewModel)
    {
        // Assigning a new list replaces any options already on the component rather than adding to
        // them.
        component.DataTypeSelect = new List<SelectListItem>
        {
          new SelectListItem("String", "0"),
          new SelectListItem("Int", "1"),
          new SelectListItem("Boolean", "2"),
          new SelectListItem("Date", "3")
        };
        return Task.CompletedTask;
    }
}
